Imports System.Runtime.InteropServices

''' <summary>
''' Module members are shared and visible across the namespace without qualification. This module
''' holds the WinSCard and kernel32 declarations with their constants and structures, plus two
''' formatting helpers.
''' </summary>
Module modICCWinCard

    Public Const DEFAULT_BUFFER_SIZE = 255
    ''' <summary>
    ''' These structures start zero-filled. Nothing in this module sets dwProtocol or cbPciLength.
    ''' </summary>
    Public SCARD_PCI_T1 As SCARD_IO_REQUEST
    Public SCARD_PCI_T0 As SCARD_IO_REQUEST
    Public SCARD_PCI_RAW As SCARD_IO_REQUEST

    '---- Attribute Row Formatting (GlobalPlatform Card Specification - Card Terminal Interface v 1.5.0 Public Review) ---
    Public Const SHOW_ACTUAL_BYTES As Byte = 0
    ''' <summary>
    ''' show_byte_array_as takes one of these as show_as and branches on it. Values without a
    ''' dedicated branch fall to the numeric path.
    ''' </summary>
    Public Const SHOW_AS_LONG As Byte = 1
    Public Const SHOW_AS_CHANNEL_ID As Byte = 2
    Public Const SHOW_AS_HEX As Byte = 3
    Public Const SHOW_AS_IFD_VERSION As Byte = 4
    Public Const SHOW_AS_CHARS As Byte = 5
    Public Const SHOW_AS_ERROR_ENCODING As Byte = 6
    Public Const SHOW_AS_MECH As Byte = 7
    Public Const SHOW_AS_DWORD As Byte = 8
    Public Const SHOW_AS_YES_NO As Byte = 9
    Public Const SHOW_AS_CARD_PRESENCE As Byte = 10
    Public Const SHOW_AS_CARD_TYPE As Byte = 11
    Public Const SHOW_AS_PROTOCOL_TYPES As Byte = 12
    Public Const SHOW_AS_CURRENT_PROTOCOL As Byte = 13

    '--- Scopes ---
    Public Const SCARD_SCOPE_USER As Long = &H0                         '   The context is a user context, and any   database operations are performed within the context of the user.

    Public Const SCARD_SCOPE_TERMINAL As Long = &H1                     '   The context is that of the current  terminal, and any   database operations are performed within the context of that terminal.

    Public Const SCARD_SCOPE_SYSTEM As Long = &H2
    ' The context is the system context, and  any database operations are performed within the context of the system.

    '--- Misc Constants ---
    Public Const SCARD_AUTOALLOCATE As Long = -1                        '   this value can be passed as the length of a buffer parameter, and the only other parameter passed will be a pointer to a byte pointer. In this case the function will fill in the byte pointer with the address of a reception buffer. This buffer is allocated with a call to the WinScard.DllAllocateMem method. This buffer must be freed by the caller with a call to WinScard.DllFreeMem.

    Public Const SCARD_PROVIDER_PRIMARY As Long = &H1                   '  	Primary Provider

    Public Const SCARD_PROVIDER_CSP As Long = &H2                       '   Cryptographic Service Provider

    '--- Share Modes ---
    Public Const SCARD_SHARE_EXCLUSIVE As Long = &H1                    '   This application is not willing to share this card with other applications.

    Public Const SCARD_SHARE_SHARED As Long = &H2                       '   This application is willing to share this card with other applications.

    Public Const SCARD_SHARE_DIRECT As Long = &H3          'This application demands direct control of the reader, so it is not available to other applications.

    '--- Protocol Masks ---
    Public Const SCARD_PROTOCOL_UNDEFINED As Long = &H0                 '   There is not yet an active protocol.

    Public Const SCARD_PROTOCOL_T0 As Long = &H1                        '   T=0 is the active protocol.

    Public Const SCARD_PROTOCOL_T1 As Long = &H2                        '   T=1 is the active protocol.

    Public Const SCARD_PROTOCOL_RAW As Long = &H10000                   '   Raw is the active protocol.

    ''' <summary>
    ''' Equals SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1 (1 Or 2 = 3).
    ''' </summary>
    Public Const SCARD_PROTOCOL_Tx As Long = &H3                        '   T=0 or T=1 is the active protocol.

    ''' <summary>
    ''' &amp;H80000000 without a suffix is the Integer -2147483648. The Long constant keeps that
    ''' negative value, not 2147483648.
    ''' </summary>
    Public Const SCARD_PROTOCOL_DEFAULT As Long = &H80000000             '   Use implicit PTS.

    ''' <summary>
    ''' Same value as SCARD_PROTOCOL_UNDEFINED, so a zero read back cannot tell the two apart.
    ''' </summary>
    Public Const SCARD_PROTOCOL_OPTIMAL As Long = &H0

    '--- Disposition ---
    Public Const SCARD_LEAVE_CARD As Long = &H0                         '   Don't do anything special on close

    Public Const SCARD_RESET_CARD As Long = &H1                         '   Reset the card on close

    Public Const SCARD_UNPOWER_CARD As Long = &H2                       '   Power down the card on close

    Public Const SCARD_EJECT_CARD As Long = &H3

    Public Const FILE_DEVICE_SMARTCARD As Long = &H31                   '  	 for	smart	card	control codes

    Public Const IOCTL_SMARTCARD_POWER As Long = &H35                   '  	Smartcard Power control code

    Public Const IOCTL_SMARTCARD_GET_ATTRIBUTE As Long = &H39           '  	Smartcard Get Attribute code

    Public Const IOCTL_SMARTCARD_SET_ATTRIBUTE As Long = &H3D           '  	Smartcard Set Attribute code

    Public Const IOCTL_SMARTCARD_CONFISCATE As Long = &H41              '  	Smartcard Confiscate code

    Public Const IOCTL_SMARTCARD_TRANSMIT As Long = &H45                '  	Smartcard Transmit code

    Public Const IOCTL_SMARTCARD_EJECT As Long = &H49                   '  	Smartcard Eject code

    Public Const IOCTL_SMARTCARD_SWALLOW As Long = &H4D                 '  	Smartcard Swallow code

    Public Const IOCTL_SMARTCARD_IS_PRESENT As Long = &H59              '  	Smartcard Is Present code

    Public Const IOCTL_SMARTCARD_IS_ABSENT As Long = &H5D               '  	Smartcard Is Absent code

    Public Const IOCTL_SMARTCARD_SET_PROTOCOL As Long = &H61            '  	Smartcard Set Protocol code

    Public Const IOCTL_SMARTCARD_GET_STATE As Long = &H69               '  	Smartcard Get State code

    Public Const IOCTL_SMARTCARD_GET_LAST_ERROR As Long = &H6D          '  	Smartcard Get Last Error code

    Public Const FILE_ANY_ACCESS As Long = 0

    Public Const FILE_READ_ACCESS As Long = &H1                         '   file & pipe permissions

    Public Const FILE_WRITE_ACCESS As Long = &H2

    Public Const METHOD_BUFFERED As Long = 0

    Public Const METHOD_IN_DIRECT As Long = 1

    Public Const METHOD_OUT_DIRECT As Long = 2

    Public Const METHOD_NEITHER As Long = 3

    ''' <summary>
    ''' The value follows the Windows CTL_CODE layout. Device &amp;H31 (FILE_DEVICE_SMARTCARD) sits
    ''' in bits 16 and up, and function &amp;H800 is shifted left by 2, with METHOD_BUFFERED and
    ''' FILE_ANY_ACCESS. Each following code adds 4, which is one function step.
    ''' </summary>
    Public Const IOCTL_PSCR_COMMAND As Long = &H312000                  '  	Returns version information from the driver 3219456

    Public Const IOCTL_GET_VERSIONS As Long = &H312004                  '  Returns version information from the driver 3219460

    Public Const IOCTL_SET_TIMEOUT As Long = &H312008                   '  	Sets comm timeout 3219464

    Public Const IOCTL_RESET_INTERFACE As Long = &H31200C               '  	Resets the card interface 3219468

    Public Const IOCTL_GET_CONFIGURATION As Long = &H312010             '  Gets reader configuration 3219472

    Public Const IOCTL_SCM_PINPAD As Long = &H312014                    '  	send reader configuration 3219476

    Public Const IOCTL_SCM_SET_P As Long = &H312044

    Public Const IOCTL_SCM_GET_P As Long = &H312048

    Public Const IOCTL_GET_DEVICE_NAME As Long = &H312080               '  	Returns device name from the driver

    Public Const SCARD_CLASS_VENDOR_INFO As Long = &H10000              '   Vendor information definitions 

    Public Const SCARD_CLASS_COMMUNICATIONS As Long = &H20000           '   Communication definitions 

    Public Const SCARD_CLASS_PROTOCOL As Long = &H30000                 '   Protocol definitions 

    Public Const SCARD_CLASS_POWER_MGMT As Long = &H40000               '   Power Management definitions 

    Public Const SCARD_CLASS_SECURITY As Long = &H50000                 '   Security Assurance definitions 

    Public Const SCARD_CLASS_MECHANICAL As Long = &H60000               '   Mechanical characteristic definitions 

    Public Const SCARD_CLASS_VENDOR_DEFINED As Long = &H70000           '   Vendor specific definitions 

    Public Const SCARD_CLASS_IFD_PROTOCOL As Long = &H80000             '   Interface Device Protocol options 

    Public Const SCARD_CLASS_ICC_STATE As Long = &H90000                '   ICC State specific definitions 

    Public Const SCARD_CLASS_SYSTEM As Long = &H7FFF0000                '   reserved for future use and testing. 

    '--- Tags for Device Attributes ---
    Public Const SCARD_ATTR_VENDOR_NAME As Long = SCARD_CLASS_VENDOR_INFO + &H100         '   Vendor name. Web-ICC Null terminates.

    ''' <summary>
    ''' Each attribute tag is its class in the upper word plus an index in the lower word. This one
    ''' is &amp;H10000 + &amp;H101 = 65793.
    ''' </summary>
    Public Const SCARD_ATTR_VENDOR_IFD_TYPE As Long = SCARD_CLASS_VENDOR_INFO + &H101    '   Vendor-supplied interface device type (model designation of reader). Web-ICC Null terminates.

    Public Const SCARD_ATTR_VENDOR_IFD_VERSION As Long = SCARD_CLASS_VENDOR_INFO + &H102 '   Vendor-supplied interface device version. Web-ICC four bytes.  DWORD in the form 0xMMmmbbbb where MM = major version, mm = minor version, and bbbb = build number.

    Public Const SCARD_ATTR_VENDOR_IFD_SERIAL_NO As Long = SCARD_CLASS_VENDOR_INFO + &H103 '   Vendor-supplied interface device serial number.

    Public Const SCARD_ATTR_CHANNEL_ID As Long = (SCARD_CLASS_COMMUNICATIONS + &H110)    '   Communication channel identifier (DWORD)
    '   The least significant two bytes indicate the physical channel used by the interface device to communicate with the card.
    '   Web-ICC: On a single-card reader (such as a PCMCIA card), this will have the value 1.
    '   Web-ICC: On a multi-card reader (such as a JanusRC), the most significant two bytes will have the value 1, and the least significant two bytes are the number of the connection used to communicate with the card (starting from 1).

    Public Const SCARD_ATTR_PROTOCOL_TYPES As Long = (SCARD_CLASS_PROTOCOL) + &H120        ' (DWORD )  One of the currently defined protocol types.

    Public Const SCARD_ATTR_DEFAULT_CLK As Long = (SCARD_CLASS_PROTOCOL) + &H121

    Public Const SCARD_ATTR_MAX_CLK As Long = (SCARD_CLASS_PROTOCOL) + &H122

    Public Const SCARD_ATTR_DEFAULT_DATA_RATE As Long = (SCARD_CLASS_PROTOCOL) + &H123

    Public Const SCARD_ATTR_MAX_DATA_RATE As Long = (SCARD_CLASS_PROTOCOL) + &H124

    Public Const SCARD_ATTR_MAX_IFSD As Long = (SCARD_CLASS_PROTOCOL) + &H125		'	(DWORD )	Maximum size, in bytes, of the information field for the device input to the card. Web-ICC: 3 bytes

    Public Const SCARD_ATTR_POWER_MGMT_SUPPORT As Long = (SCARD_CLASS_POWER_MGMT) + &H131  ' (DWORD) Flag that indicates whether the interface device is capable of card power management. 0x0000 = no automatic power management, 0x0001 = automatic power management. This component will enable this, e.g., send the GetStatus commands. Web-ICC returns 1

    Public Const SCARD_ATTR_USER_TO_CARD_AUTH_DEVICE As Long = (SCARD_CLASS_SECURITY) + &H140	' (DWORD) 

    Public Const SCARD_ATTR_USER_AUTH_INPUT_DEVICE As Long = (SCARD_CLASS_SECURITY) + &H142		'	(DWORD ) 

    Public Const SCARD_ATTR_CHARACTERISTICS As Long = (SCARD_CLASS_MECHANICAL) + &H150		'	(DWORD ) 

    '--- Vendor-supplied Attributes ---

    Public Const SCARD_ATTR_CURRENT_PROTOCOL_TYPE As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H201		'	(DWORD )  The following data rates will follow this value: 0x0001 = T=0, 0x0002 = T=1 524801

    Public Const SCARD_ATTR_CURRENT_CLK As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H202		'	(DWORD )  Current clock rate, in kHz. Web-ICC: not returned 524802

    Public Const SCARD_ATTR_CURRENT_F As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H203		'	(DWORD )  Clock rate conversion factor. 524803

    Public Const SCARD_ATTR_CURRENT_D As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H204		'	(DWORD )  Bit rate conversion factor. 524804

    Public Const SCARD_ATTR_CURRENT_N As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H205		'(DWORD )  One byte DWORD. Extra guard time, in work etu Web-ICC: 0

    Public Const SCARD_ATTR_CURRENT_W As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H206		'	(DWORD )  14 bytes DWORD.  One byte DWORD. Card wait time, in work etu Web-ICC: Not returned. 524806

    Public Const SCARD_ATTR_CURRENT_IFSC As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H207		'(DWORD )  14 bytes DWORD.  Four byte DWORD. 524807

    Public Const SCARD_ATTR_CURRENT_IFSD As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H208		'(DWORD )  14 bytes DWORD.  Four byte DWORD. Size of the terminal's information field. Web-ICC: 3 bytes 524808

    Public Const SCARD_ATTR_CURRENT_BWT As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H209		'(DWORD )  14 bytes DWORD.  Four byte DWORD. Block wait time 524809

    Public Const SCARD_ATTR_CURRENT_CWT As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H20A		'	(DWORD )  14 bytes DWORD.  Four byte DWORD. 524810

    Public Const SCARD_ATTR_CURRENT_EBC_ENCODING As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H20B		'	Error Block Control: 0x00 = LRC, 0x01 = CRC. 524811

    Public Const SCARD_ATTR_EXTENDED_BWT As Long = (SCARD_CLASS_IFD_PROTOCOL) + &H20C		'	(DWORD )  14 bytes DWORD.  Four byte DWORD. 524812

    '--- Vendor-supplied Attributes ---

    Public Const SCARD_ATTR_ICC_PRESENCE As Long = (SCARD_CLASS_ICC_STATE) + &H300		'	(BYTE )  Current state of ICC in reader, not software: 0x00 = no ICC present, 0x01 = ICC inserted, 0x02=ICC in position but has been swallowed into smart card reader. 590592

    Public Const SCARD_ATTR_ICC_INTERFACE_STATUS As Long = (SCARD_CLASS_ICC_STATE) + &H301      '590593

    Public Const SCARD_ATTR_CURRENT_IO_STATE As Long = (SCARD_CLASS_ICC_STATE) + &H302     '	(BYTE )  Current state of I/O interface connected to ICC.  1 byte. Don't know what it represents; always returns 00 590594

    Public Const SCARD_ATTR_ATR_STRING As Long = (SCARD_CLASS_ICC_STATE) + &H303          '	(BYTE )  Complete ICC answer to reset. 590595

    Public Const SCARD_ATTR_ICC_TYPE_PER_ATR As Long = (SCARD_CLASS_ICC_STATE) + &H304        ' 590596

    Public Const SCARD_ATTR_ESC_RESET As Long = (SCARD_CLASS_VENDOR_DEFINED) + &HA000		'	(BYTE [] )  Return 0 length string. 

    Public Const SCARD_ATTR_ESC_CANCEL As Long = (SCARD_CLASS_VENDOR_DEFINED) + &HA003		'	(BYTE [] )  Return 0 length string. 

    Public Const SCARD_ATTR_ESC_AUTHREQUEST As Long = (SCARD_CLASS_VENDOR_DEFINED) + &HA005		'	(BYTE [] )  Return 0 length string. 

    Public Const SCARD_ATTR_MAXINPUT As Long = (SCARD_CLASS_VENDOR_DEFINED) + &HA007

    Public Const SCARD_ATTR_DEVICE_UNIT As Long = (SCARD_CLASS_SYSTEM) + &H1		'	(DWORD )  If multiple devices are of the same device type, they can be differentiated by device unit.

    Public Const SCARD_ATTR_DEVICE_IN_USE As Long = (SCARD_CLASS_SYSTEM) + &H2

    Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_A As Long = (SCARD_CLASS_SYSTEM) + &H3

    Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_A As Long = (SCARD_CLASS_SYSTEM) + &H4

    Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_W As Long = (SCARD_CLASS_SYSTEM) + &H5

    Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_W As Long = (SCARD_CLASS_SYSTEM) + &H6

    Public Const SCARD_ATTR_SUPRESS_T1_IFS_REQUEST As Long = (SCARD_CLASS_SYSTEM) + &H7

    '--- Return Codes ---

    Public Const SCARD_S_SUCCESS As Long = 0

    ''' <summary>
    ''' The literal has no type suffix, so VB reads &amp;H80100001 as an Integer. The constant
    ''' therefore holds -2146435071, not 2148532225. That equals an Integer return code with the
    ''' same bits. The same applies to every code from here through SCARD_W_CACHE_ITEM_TOO_BIG.
    ''' </summary>
    Public Const SCARD_F_INTERNAL_ERROR& = &H80100001     '2148532225     'An internal consistency check failed.

    Public Const SCARD_E_CANCELLED& = &H80100002          '2148532226     'The action was canceled by an SCardCancel request.

    Public Const SCARD_E_INVALID_HANDLE& = &H80100003     '2148532227     'The supplied handle was invalid.

    Public Const SCARD_E_INVALID_PARAMETER& = &H80100004  '2148532228     'One or more of the supplied parameters could not be properly interpreted.

    Public Const SCARD_E_INVALID_TARGET& = &H80100005     '2148532229     'Registry startup information is missing or invalid.

    Public Const SCARD_E_NO_MEMORY& = &H80100006          '2148532230     'Not enough memory available to complete this command.

    Public Const SCARD_F_WAITED_TOO_LONG& = &H80100007    '2148532231    ' "An internal consistency timer has expired.

    Public Const SCARD_E_INSUFFICIENT_BUFFER& = &H80100008    '2148532232     'The data buffer to receive returned data is too small for the returned data.

    Public Const SCARD_E_UNKNOWN_READER& = &H80100009         '2148532233      'The specified reader name is not recognized.

    Public Const SCARD_E_TIMEOUT& = &H8010000A            '2148532234     'The user-specified timeout value has expired.

    Public Const SCARD_E_SHARING_VIOLATION& = &H8010000B      '2148532235    ' "The smart card cannot be accessed because of other outstanding connections.

    Public Const SCARD_E_NO_SMARTCARD& = &H8010000C       '2148532236     'The operation requires a smart card, but no smart card is currently in the device.

    Public Const SCARD_E_UNKNOWN_CARD& = &H8010000D           '2148532237      'The specified smart card name is not recognized.

    Public Const SCARD_E_CANT_DISPOSE& = &H8010000E       '2148532238     'The system could not dispose of the media in the requested manner.

    Public Const SCARD_E_PROTO_MISMATCH& = &H8010000F     '2148532239     'The requested protocols are incompatible with the protocol currently in use with the card."

    Public Const SCARD_E_NOT_READY& = &H80100010          '2148532240     'The reader, or card is not ready to accept commands."

    Public Const SCARD_E_INVALID_VALUE& = &H80100011      '2148532241     'One or more of the supplied parameters values could not be properly interpreted."

    Public Const SCARD_E_SYSTEM_CANCELLED& = &H80100012   ' 2148532242    ' "The action was canceled by the system, presumably to log off or shut down."

    Public Const SCARD_F_COMM_ERROR& = &H80100013         '2148532243     'An internal communications error has been detected."

    Public Const SCARD_F_UNKNOWN_ERROR& = &H80100014      '2148532244     'An internal error has been detected, but the source is unknown."

    Public Const SCARD_E_INVALID_ATR& = &H80100015        '2148532245     'An ATR obtained from the registry is not a valid ATR string."

    Public Const SCARD_E_NOT_TRANSACTED& = &H80100016     '2148532246     'An attempt was made to end a non-existent transaction."

    Public Const SCARD_E_READER_UNAVAILABLE& = &H80100017     '2148532247      'The specified reader is not currently available for use."

    Public Const SCARD_P_SHUTDOWN& = &H80100018               '2148532248    '  "The operation has been aborted to allow the server application to exit."

    Public Const SCARD_E_PCI_TOO_SMALL& = &H80100019          '2148532249    '  "The PCI Receive buffer was too small."

    Public Const SCARD_E_READER_UNSUPPORTED& = &H8010001A     '2148532250     'The reader driver does not meet minimal requirements for support."

    Public Const SCARD_E_DUPLICATE_READER& = &H8010001B       '2148532251       "The reader driver did not produce a unique reader name."

    Public Const SCARD_E_CARD_UNSUPPORTED& = &H8010001C       '2148532252   '   "The smart card does not meet minimal requirements for support."

    Public Const SCARD_E_NO_SERVICE& = &H8010001D         '2148532253    '  "The Smart card resource manager is not running."

    Public Const SCARD_E_SERVICE_STOPPED& = &H8010001E       '2148532254      'The Smart card resource manager has shut down."

    Public Const SCARD_E_UNEXPECTED& = &H8010001F         '2148532255   '   "An unexpected card error has occurred."

    Public Const SCARD_E_ICC_INSTALLATION& = &H80100020   '2148532256  '  "No primary provider can be found for the smart card."

    Public Const SCARD_E_ICC_CREATEORDER& = &H80100021     '2148532257    '  "The requested order of object creation is not supported."

    Public Const SCARD_E_UNSUPPORTED_FEATURE& = &H80100022   '2148532258     'This smart card does not support the requested feature."

    Public Const SCARD_E_DIR_NOT_FOUND& = &H80100023         '2148532259   '  "The identified directory does not exist in the smart card."

    Public Const SCARD_E_FILE_NOT_FOUND& = &H80100024      ' 2148532260   '  "The identified file does not exist in the smart card."

    Public Const SCARD_E_NO_DIR& = &H80100025         '2148532261   '   "The supplied path does not represent a smart card directory."

    Public Const SCARD_E_NO_FILE& = &H80100026           '2148532262           "The supplied path does not represent a smart card file."

    Public Const SCARD_E_NO_ACCESS& = &H80100027       '2148532263   '  "Access is denied to this file."

    Public Const SCARD_E_WRITE_TOO_MANY& = &H80100028      '2148532264    '  "The smart card does not have enough memory to store the information."

    Public Const SCARD_E_BAD_SEEK& = &H80100029           '2148532265  '    "There was an error trying to set the smart card file object pointer."

    Public Const SCARD_E_INVALID_CHV& = &H8010002A        '2148532266      'The supplied PIN is incorrect."

    Public Const SCARD_E_UNKNOWN_RES_MNG& = &H8010002B       '2148532267   '   "An unrecognized error code was returned from a layered component."

    Public Const SCARD_E_NO_SUCH_CERTIFICATE& = &H8010002C    '2148532268    '  "The requested certificate does not exist."

    Public Const SCARD_E_CERTIFICATE_UNAVAILABLE& = &H8010002D  '2148532269 '    "The requested certificate could not be obtained."

    Public Const SCARD_E_NO_READERS_AVAILABLE& = &H8010002E    '2148532270            "Cannot find a smart card reader."

    Public Const SCARD_E_COMM_DATA_LOST& = &H8010002F     '2148532271   '   "A communications error with the smart card has been detected. Retry the operation."

    Public Const SCARD_E_NO_KEY_CONTAINER& = &H80100030   '2148532272     'The requested key container does not exist on the smart card."

    '---Warnings--- 

    Public Const SCARD_W_UNSUPPORTED_CARD& = &H80100065    '2148532325         "The reader cannot communicate with the smart card, due to ATR configuration conflicts.

    Public Const SCARD_W_UNRESPONSIVE_CARD& = &H80100066    '2148532326    '  "The smart card is not responding to a reset."

    Public Const SCARD_W_UNPOWERED_CARD& = &H80100067       '2148532327   '   "Power has been removed from the smart card, so that further communication is not possible."

    Public Const SCARD_W_RESET_CARD& = &H80100068            '2148532328            "The smart card has been reset, so any shared state information is invalid."

    Public Const SCARD_W_REMOVED_CARD& = &H80100069        '2148532329   '   "The smart card has been removed, so that further communication is not possible."

    Public Const SCARD_W_SECURITY_VIOLATION& = &H8010006A    '2148532330       "Access was denied because of a security violation."

    Public Const SCARD_W_WRONG_CHV& = &H8010006B           '2148532331       "The card cannot be accessed because the wrong PIN was presented."

    Public Const SCARD_W_CHV_BLOCKED& = &H8010006C           '2148532332         "The card cannot be accessed because the maximum number of PIN entry attempts have been reached."

    Public Const SCARD_W_EOF& = &H8010006D               '2148532333   '   "The end of the smart card file has been reached."

    Public Const SCARD_W_CANCELLED_BY_USER& = &H8010006E        '2148532334   '   "The action was canceled by the user."

    Public Const SCARD_W_CARD_NOT_AUTHENTICATED& = &H8010006F    '2148532335              "No PIN was presented to the smart card."

    ''' <summary>
    ''' This is an error code listed among the warnings. Its value follows SCARD_E_NO_KEY_CONTAINER
    ''' in the error range.
    ''' </summary>
    Public Const SCARD_E_SERVER_TOO_BUSY& = &H80100031   '2148532273  '  "The Smart card resource manager is too busy to complete this operation."

    Public Const SCARD_W_CACHE_ITEM_NOT_FOUND& = &H80100070   '2148532336    '  "The smart card resource manager has attempted to access a item in the cache, but the item was not found in the cache."

    Public Const SCARD_W_CACHE_ITEM_STALE& = &H80100071         '2148532337       "The smart card resource manager has attempted to access a item in the cache, but the data for the item in the cache is stale data."

    Public Const SCARD_W_CACHE_ITEM_TOO_BIG& = &H80100072   '2148532338      'The smart card resource manager has attempted to update a item in the cache, but the data for the item is larger than the maximum size supported by the cache."

    Public Const NO_ERROR As Long = 0

    Public Const ERROR_SUCCESS As Long = 0

    Public Const ERROR_INVALID_FUNCTION As Long = 1

    Public Const ERROR_FILE_NOT_FOUND As Long = 2

    Public Const ERROR_PATH_NOT_FOUND As Long = 3

    Public Const ERROR_TOO_MANY_OPEN_FILES As Long = 4

    Public Const ERROR_ACCESS_DENIED As Long = 5

    Public Const ERROR_INVALID_HANDLE As Long = 6

    Public Const ERROR_ARENA_TRASHED As Long = 7

    Public Const ERROR_NOT_ENOUGH_MEMORY As Long = 8

    Public Const ERROR_INVALID_BLOCK As Long = 9

    Public Const ERROR_BAD_ENVIRONMENT As Long = 10

    Public Const ERROR_BAD_FORMAT As Long = 11

    Public Const ERROR_INVALID_ACCESS As Long = 12

    Public Const ERROR_INVALID_DATA As Long = 13

    Public Const ERROR_OUTOFMEMORY As Long = 14

    Public Const ERROR_INVALID_DRIVE As Long = 15

    Public Const ERROR_CURRENT_DIRECTORY As Long = 16

    Public Const ERROR_NOT_SAME_DEVICE As Long = 17

    Public Const ERROR_NO_MORE_FILES As Long = 18

    Public Const ERROR_WRITE_PROTECT As Long = 19

    Public Const ERROR_BAD_UNIT As Long = 20

    Public Const ERROR_NOT_READY As Long = 21

    Public Const ERROR_BAD_COMMAND As Long = 22

    Public Const ERROR_CRC As Long = 23

    Public Const ERROR_BAD_LENGTH As Long = 24

    Public Const ERROR_SEEK As Long = 25

    Public Const ERROR_NOT_DOS_DISK As Long = 26

    Public Const ERROR_SECTOR_NOT_FOUND As Long = 27

    Public Const ERROR_OUT_OF_PAPER As Long = 28

    Public Const ERROR_WRITE_FAULT As Long = 29

    Public Const ERROR_READ_FAULT As Long = 30

    Public Const ERROR_GEN_FAILURE As Long = 31

    Public Const ERROR_SHARING_VIOLATION As Long = 32

    Public Const ERROR_LOCK_VIOLATION As Long = 33

    Public Const ERROR_WRONG_DISK As Long = 34

    Public Const ERROR_SHARING_BUFFER_EXCEEDED As Long = 36

    Public Const ERROR_HANDLE_EOF As Long = 38

    Public Const ERROR_HANDLE_DISK_FULL As Long = 39

    Public Const ERROR_NOT_SUPPORTED As Long = 50

    Public Const ERROR_REM_NOT_LIST As Long = 51

    Public Const ERROR_DUP_NAME As Long = 52

    Public Const ERROR_BAD_NETPATH As Long = 53

    Public Const ERROR_NETWORK_BUSY As Long = 54

    Public Const ERROR_DEV_NOT_EXIST As Long = 55

    Public Const ERROR_TOO_MANY_CMDS As Long = 56

    Public Const ERROR_ADAP_HDW_ERR As Long = 57

    Public Const ERROR_BAD_NET_RESP As Long = 58

    Public Const ERROR_UNEXP_NET_ERR As Long = 59

    Public Const ERROR_BAD_REM_ADAP As Long = 60

    Public Const ERROR_PRINTQ_FULL As Long = 61

    Public Const ERROR_NO_SPOOL_SPACE As Long = 62

    Public Const ERROR_PRINT_CANCELLED As Long = 63

    Public Const ERROR_NETNAME_DELETED As Long = 64

    Public Const ERROR_NETWORK_ACCESS_DENIED As Long = 65

    Public Const ERROR_BAD_DEV_TYPE As Long = 66

    Public Const ERROR_BAD_NET_NAME As Long = 67

    Public Const ERROR_TOO_MANY_NAMES As Long = 68

    Public Const ERROR_TOO_MANY_SESS As Long = 69

    Public Const ERROR_SHARING_PAUSED As Long = 70

    Public Const ERROR_REQ_NOT_ACCEP As Long = 71

    Public Const ERROR_REDIR_PAUSED As Long = 72

    Public Const ERROR_FILE_EXISTS As Long = 80

    Public Const ERROR_CANNOT_MAKE As Long = 82

    Public Const ERROR_FAIL_I24 As Long = 83

    Public Const ERROR_OUT_OF_STRUCTURES As Long = 84

    Public Const ERROR_ALREADY_ASSIGNED As Long = 85

    Public Const ERROR_INVALID_PASSWORD As Long = 86

    Public Const ERROR_INVALID_PARAMETER As Long = 87

    Public Const ERROR_NET_WRITE_FAULT As Long = 88

    Public Const ERROR_NO_PROC_SLOTS As Long = 89

    Public Const ERROR_TOO_MANY_SEMAPHORES As Long = 100

    Public Const ERROR_EXCL_SEM_ALREADY_OWNED As Long = 101

    Public Const ERROR_SEM_IS_SET As Long = 102

    Public Const ERROR_TOO_MANY_SEM_REQUESTS As Long = 103

    Public Const ERROR_INVALID_AT_INTERRUPT_TIME As Long = 104

    Public Const ERROR_SEM_OWNER_DIED As Long = 105

    Public Const ERROR_SEM_USER_LIMIT As Long = 106

    Public Const ERROR_DISK_CHANGE As Long = 107

    Public Const ERROR_DRIVE_LOCKED As Long = 108

    Public Const ERROR_BROKEN_PIPE As Long = 109

    Public Const ERROR_OPEN_FAILED As Long = 110

    Public Const ERROR_BUFFER_OVERFLOW As Long = 111

    Public Const ERROR_DISK_FULL As Long = 112

    Public Const ERROR_NO_MORE_SEARCH_HANDLES As Long = 113

    Public Const ERROR_INVALID_TARGET_HANDLE As Long = 114

    Public Const ERROR_INVALID_CATEGORY As Long = 117

    Public Const ERROR_INVALID_VERIFY_SWITCH As Long = 118

    Public Const ERROR_BAD_DRIVER_LEVEL As Long = 119

    Public Const ERROR_CALL_NOT_IMPLEMENTED As Long = 120

    Public Const ERROR_SEM_TIMEOUT As Long = 121

    Public Const ERROR_INSUFFICIENT_BUFFER As Long = 122

    Public Const ERROR_INVALID_NAME As Long = 123

    Public Const ERROR_INVALID_LEVEL As Long = 124

    Public Const ERROR_NO_VOLUME_LABEL As Long = 125

    Public Const ERROR_MOD_NOT_FOUND As Long = 126

    Public Const ERROR_PROC_NOT_FOUND As Long = 127

    Public Const ERROR_WAIT_NO_CHILDREN As Long = 128

    Public Const ERROR_CHILD_NOT_COMPLETE As Long = 129

    Public Const ERROR_DIRECT_ACCESS_HANDLE As Long = 130

    Public Const ERROR_NEGATIVE_SEEK As Long = 131

    Public Const ERROR_SEEK_ON_DEVICE As Long = 132

    Public Const ERROR_IS_JOIN_TARGET As Long = 133

    Public Const ERROR_IS_JOINED As Long = 134

    Public Const ERROR_IS_SUBSTED As Long = 135

    Public Const ERROR_NOT_JOINED As Long = 136

    Public Const ERROR_NOT_SUBSTED As Long = 137

    Public Const ERROR_JOIN_TO_JOIN As Long = 138

    Public Const ERROR_SUBST_TO_SUBST As Long = 139

    Public Const ERROR_JOIN_TO_SUBST As Long = 140

    Public Const ERROR_SUBST_TO_JOIN As Long = 141

    Public Const ERROR_BUSY_DRIVE As Long = 142

    Public Const ERROR_SAME_DRIVE As Long = 143

    Public Const ERROR_DIR_NOT_ROOT As Long = 144

    Public Const ERROR_DIR_NOT_EMPTY As Long = 145

    Public Const ERROR_IS_SUBST_PATH As Long = 146

    Public Const ERROR_IS_JOIN_PATH As Long = 147

    Public Const ERROR_PATH_BUSY As Long = 148

    Public Const ERROR_IS_SUBST_TARGET As Long = 149

    Public Const ERROR_SYSTEM_TRACE As Long = 150

    Public Const ERROR_INVALID_EVENT_COUNT As Long = 151

    Public Const ERROR_TOO_MANY_MUXWAITERS As Long = 152

    Public Const ERROR_INVALID_LIST_FORMAT As Long = 153

    Public Const ERROR_LABEL_TOO_LONG As Long = 154

    Public Const ERROR_TOO_MANY_TCBS As Long = 155

    Public Const ERROR_SIGNAL_REFUSED As Long = 156

    Public Const ERROR_DISCARDED As Long = 157

    Public Const ERROR_NOT_LOCKED As Long = 158

    Public Const ERROR_BAD_THREADID_ADDR As Long = 159

    Public Const ERROR_BAD_ARGUMENTS As Long = 160

    Public Const ERROR_BAD_PATHNAME As Long = 161

    Public Const ERROR_SIGNAL_PENDING As Long = 162

    Public Const ERROR_MAX_THRDS_REACHED As Long = 164

    Public Const ERROR_LOCK_FAILED As Long = 167

    Public Const ERROR_BUSY As Long = 170

    Public Const ERROR_CANCEL_VIOLATION As Long = 173

    Public Const ERROR_ATOMIC_LOCKS_NOT_SUPPORTED As Long = 174

    Public Const ERROR_INVALID_SEGMENT_NUMBER As Long = 180

    Public Const ERROR_INVALID_ORDINAL As Long = 182

    Public Const ERROR_ALREADY_EXISTS As Long = 183

    Public Const ERROR_INVALID_FLAG_NUMBER As Long = 186

    Public Const ERROR_SEM_NOT_FOUND As Long = 187

    Public Const ERROR_INVALID_STARTING_CODESEG As Long = 188

    Public Const ERROR_INVALID_STACKSEG As Long = 189

    Public Const ERROR_INVALID_MODULETYPE As Long = 190

    Public Const ERROR_INVALID_EXE_SIGNATURE As Long = 191

    Public Const ERROR_EXE_MARKED_INVALID As Long = 192

    Public Const ERROR_BAD_EXE_FORMAT As Long = 193

    Public Const ERROR_ITERATED_DATA_EXCEEDS_64k As Long = 194

    Public Const ERROR_INVALID_MINALLOCSIZE As Long = 195

    Public Const ERROR_DYNLINK_FROM_INVALID_RING As Long = 196

    Public Const ERROR_IOPL_NOT_ENABLED As Long = 197

    Public Const ERROR_INVALID_SEGDPL As Long = 198

    Public Const ERROR_AUTODATASEG_EXCEEDS_64k As Long = 199

    Public Const ERROR_RING2SEG_MUST_BE_MOVABLE As Long = 200

    '--- Reader States ---

    Public Const SCARD_STATE_UNAWARE As Long = &H0

    ''' <summary>
    ''' These are bit flags. A returned state combines several of them, e.g. PRESENT Or INUSE =
    ''' &amp;H120, so test them with And, not with =.
    ''' </summary>
    Public Const SCARD_STATE_IGNORE As Long = &H1

    Public Const SCARD_STATE_CHANGED As Long = &H2

    Public Const SCARD_STATE_UNKNOWN As Long = &H4

    Public Const SCARD_STATE_UNAVAILABLE As Long = &H8

    Public Const SCARD_STATE_EMPTY As Long = &H10

    Public Const SCARD_STATE_PRESENT As Long = &H20

    Public Const SCARD_STATE_ATRMATCH As Long = &H40

    Public Const SCARD_STATE_EXCLUSIVE As Long = &H80

    Public Const SCARD_STATE_INUSE As Long = &H100

    Public Const SCARD_STATE_MUTE As Long = &H200

    Public Const SCARD_STATE_UNPOWERED As Long = &H400

    '--- Card States ---

    Public Const SCARD_UNKNOWN As Long = 0

    ''' <summary>
    ''' These card states are sequential values, not flags. Compare them with =.
    ''' </summary>
    Public Const SCARD_ABSENT As Long = 1

    Public Const SCARD_PRESENT As Long = 2

    Public Const SCARD_SWALLOWED As Long = 3

    Public Const SCARD_POWERED As Long = 4

    Public Const SCARD_NEGOTIABLE As Long = 5

    Public Const SCARD_SPECIFIC As Long = 6

    '--- Dialog Flags ---

    Public Const SC_DLG_MINIMAL_UI As Long = &H1

    Public Const SC_DLG_NO_UI As Long = &H2

    Public Const SC_DLG_FORCE_UI As Long = &H4

    '--- File Access ---

    Public Const FILE_SHARE_READ As Long = &H1

    Public Const FILE_SHARE_WRITE As Long = &H2

    Public Const OPEN_EXISTING As Long = 3

    Public Const FILE_ATTRIBUTE_NORMAL As Long = &H80

    ''' <summary>
    ''' This holds -2147483648 because the literal is an Integer. Or with GENERIC_WRITE gives
    ''' -1073741824, whose low 32 bits are &amp;HC0000000.
    ''' </summary>
    Public Const GENERIC_READ As Long = &H80000000

    Public Const GENERIC_WRITE As Long = &H40000000

    '--- Functions ---

    Public Declare Function SCardAccessStartedEvent Lib "winscard.dll" Alias "SCardAccessStartedEvent" () As Long

    ''' <summary>
    ''' A Declare with no Ansi or Unicode keyword marshals String as ANSI. That matches entry points
    ''' with the A suffix, such as this one.
    ''' </summary>
    Public Declare Function SCardAddReaderToGroup Lib "winscard.dll" Alias "SCardAddReaderToGroupA" (ByVal hContext As Long, ByVal szReaderName As String, ByVal szGroupName As String) As Long

    Public Declare Function SCardBeginTransaction Lib "winscard.dll" Alias "SCardBeginTransaction" (ByVal hCard As Integer) As Long

    Public Declare Function SCardCancel Lib "winscard.dll" Alias "SCardCancel" (ByVal hContext As Integer) As Long

    ''' <summary>
    ''' phCard receives the card handle and pdwActiveProtocol the negotiated protocol. The handle is
    ''' given back with SCardDisconnect and an SCARD_*_CARD disposition.
    ''' </summary>
    Public Declare Function SCardConnect Lib "winscard.dll" Alias "SCardConnectA" (ByVal hContext As Integer, ByVal szReader As String, ByVal dwShareMode As IntPtr, ByVal dwPreferredProtocols As IntPtr, ByRef phCard As IntPtr, ByRef pdwActiveProtocol As IntPtr) As Integer
    Public Declare Function SCardControl Lib "winscard.dll" Alias "SCardControl" (ByVal hCard As Long, ByVal dwControlCode As Long, ByRef lpInBuffer As Long, ByVal nInBufferSize As Long, ByRef lpOutBuffer As Long, ByVal nOutBufferSize As Long, ByRef lpBytesReturned As Long) As Long
    Public Declare Function SCardDisconnect Lib "winscard.dll" Alias "SCardDisconnect" (ByVal hCard As Integer, ByVal dwDisposition As IntPtr) As Long

    Public Declare Function SCardEndTransaction Lib "winscard.dll" Alias "SCardEndTransaction" (ByVal hCard As IntPtr, ByVal dwDisposition As IntPtr) As Long

    ''' <summary>
    ''' phContext receives the context handle. It is released with SCardReleaseContext. dwScope
    ''' takes one of the SCARD_SCOPE_* values.
    ''' </summary>
    Public Declare Function SCardEstablishContext Lib "winscard.dll" Alias "SCardEstablishContext" (ByVal dwScope As UInteger, ByVal pvReserved1 As IntPtr, ByVal pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    Public Declare Function SCardForgetCardType Lib "winscard.dll" Alias "SCardForgetCardTypeA" (ByVal hContext As Long, ByVal szCardName As String) As Long

    Public Declare Function SCardForgetReader Lib "winscard.dll" Alias "SCardForgetReaderA" (ByVal hContext As Long, ByVal szReaderName As String) As Long

    Public Declare Function SCardForgetReaderGroup Lib "winscard.dll" Alias "SCardForgetReaderGroupA" (ByVal hContext As Long, ByVal szGroupName As String) As Long

    ''' <summary>
    ''' Releases a buffer that WinSCard allocated when SCARD_AUTOALLOCATE was passed as a length.
    ''' </summary>
    Public Declare Function SCardFreeMemory Lib "winscard.dll" Alias "SCardFreeMemory" (ByVal hContext As Long, ByVal pvMem As Long) As Long

    ''' <summary>
    ''' dwAttrId takes an SCARD_ATTR_* tag. pcbAttrLen is the buffer size on entry and the returned
    ''' byte count on exit. The bytes and length then go to show_byte_array_as in a ByteArray.
    ''' </summary>
    Public Declare Function SCardGetAttrib Lib "winscard.dll" Alias "SCardGetAttrib" (ByVal hCard As IntPtr, ByVal dwAttrId As Integer, ByVal pbAttr() As Byte, ByRef pcbAttrLen As Integer) As Integer

    Public Declare Function SCardGetCardTypeProviderName Lib "winscard.dll" Alias "SCardGetCardTypeProviderNameA" (ByVal hContext As Long, ByVal szCardName As String, ByVal dwProviderId As Long, ByVal szProvider As String, ByRef pcchProvider As Long) As Long

    Public Declare Function SCardGetProviderId Lib "winscard.dll" Alias "SCardGetProviderIdA" (ByVal hContext As Long, ByVal szCard As String, ByRef pguidProviderId As GUID) As Long

    ''' <summary>
    ''' This blocks until some reader's state differs from its dwCurrentState or dwTimeout
    ''' milliseconds pass. New states come back in dwEventState.
    ''' </summary>
    Public Declare Function SCardGetStatusChange Lib "winscard.dll" Alias "SCardGetStatusChangeA" (ByVal hContext As IntPtr, ByVal dwTimeout As Integer, <[In], Out> ByVal rgReaderStates() As SCARD_READERSTATE, ByVal cReaders As Integer) As Integer

    Public Declare Function SCardIntroduceCardType Lib "winscard.dll" Alias "SCardIntroduceCardTypeA" (ByVal hContext As Long, ByVal szCardName As String, ByRef pguidPrimaryProvider As GUID, ByRef pguidInterfaces As GUID, ByVal dwInterfaceCount As Long, ByVal pbAtr As ByteArray, ByVal pbAtrMask As ByteArray, ByVal cbAtrLen As Long) As Long

    Public Declare Function SCardIntroduceReader Lib "winscard.dll" Alias "SCardIntroduceReaderA" (ByVal hContext As Long, ByVal szReaderName As String, ByVal szDeviceName As String) As Long

    Public Declare Function SCardIntroduceReaderGroup Lib "winscard.dll" Alias "SCardIntroduceReaderGroupA" (ByVal hContext As Long, ByVal szGroupName As String) As Long

    Public Declare Function SCardIsValidContext Lib "winscard.dll" Alias "SCardIsValidContext" (ByVal hContext As Long) As Long

    Public Declare Function SCardListCards Lib "winscard.dll" Alias "SCardListCardsA" (ByVal hContext As Long, ByVal pbAtr As ByteArray, ByVal rgguidInterfaces As Long, ByVal cguidInterfaceCount As Long, ByVal mszCards As String, ByRef pcchCards As Long) As Long

    Public Declare Function SCardListInterfaces Lib "winscard.dll" Alias "SCardListInterfacesA" (ByVal hContext As Long, ByVal szCard As String, ByRef pguidInterfaces As GUID, ByRef pcguidInterfaces As Long) As Long

    Public Declare Function SCardListReaderGroups Lib "winscard.dll" Alias "SCardListReaderGroupsA" (ByVal hContext As Long, ByVal mszGroups As String, ByRef pcchGroups As Long) As Long

    ''' <summary>
    ''' Passing Nothing for mszGroups lists all readers. Reader names come back in one string
    ''' separated by null characters, and pcchReaders gives the length in characters.
    ''' </summary>
    Public Declare Function SCardListReaders Lib "winscard.dll" Alias "SCardListReadersA" (ByVal hContext As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal mszGroups As String, ByVal mszReaders As String, ByRef pcchReaders As IntPtr) As Integer

    Public Declare Function SCardLocateCards Lib "winscard.dll" Alias "SCardLocateCardsA" (ByVal hContext As IntPtr, ByVal mszCards As String, <[In], Out> ByVal rgReaderStates() As SCARD_READERSTATE, ByVal cReaders As Integer) As Integer

    Public Declare Function SCardLocateCardsByATR Lib "winscard.dll" Alias "SCardLocateCardsByATRA" (ByVal hContext As IntPtr, ByVal rgAtrMasks() As SCARD_ATRMASK, ByVal cAtrs As Integer, <[In], Out> ByVal rgReaderStates() As SCARD_READERSTATE, ByVal cReaders As Integer) As Integer

    Public Declare Function SCardReconnect Lib "winscard.dll" Alias "SCardReconnect" (ByVal hCard As Long, ByVal dwShareMode As Long, ByVal dwPreferredProtocols As Long, ByVal dwInitialization As Long, ByRef pdwActiveProtocol As Long) As Long

    Public Declare Function SCardReleaseContext Lib "winscard.dll" Alias "SCardReleaseContext" (ByVal hContext As Integer) As Long

    Public Declare Sub SCardReleaseStartedEvent Lib "winscard.dll" Alias "SCardReleaseStartedEvent" (ByVal hStartedEventHandle As Long)

    Public Declare Function SCardRemoveReaderFromGroup Lib "winscard.dll" Alias "SCardRemoveReaderFromGroupA" (ByVal hContext As Long, ByVal szReaderName As String, ByVal szGroupName As String) As Long

    Public Declare Function SCardSetAttrib Lib "winscard.dll" Alias "SCardSetAttrib" (ByVal hCard As Long, ByVal dwAttrId As Long, ByVal pbAttr As ByteArray, ByVal cbAttrLen As Long) As Long

    Public Declare Function SCardSetCardTypeProviderName Lib "winscard.dll" Alias "SCardSetCardTypeProviderNameA" (ByVal hContext As Long, ByVal szCardName As String, ByVal dwProviderId As Long, ByVal szProvider As String) As Long

    Public Declare Function SCardState Lib "winscard.dll" Alias "SCardState" (ByVal hCard As Long, ByRef pdwState As Long, ByRef pdwProtocol As Long, ByRef pbAtr As ByteArray, ByRef pcbAtrLen As Long) As Long

    Public Declare Function SCardStatus Lib "winscard.dll" Alias "SCardStatusA" (ByVal hCard As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal szReaderName As String, ByRef pcchReaderLen As IntPtr, ByRef pdwState As IntPtr, ByRef pdwProtocol As IntPtr, ByVal pbAtr As ByteArray, ByRef pcbAtrLen As IntPtr) As Integer

    ''' <summary>
    ''' pcbRecvLength is the receive buffer size on entry and the received byte count on exit.
    ''' pioSendPci must carry the protocol that is active on hCard.
    ''' </summary>
    Public Declare Function SCardTransmit Lib "winscard.dll" (ByVal hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, ByVal pbSendBuffer() As Byte, ByVal cbSendLength As Integer, ByRef pioRecvPci As SCARD_IO_REQUEST, ByVal pbRecvBuffer() As Byte, ByRef pcbRecvLength As IntPtr) As Integer
    ''' <summary>
    ''' Same native SCardTransmit as above, declared with a different parameter shape.
    ''' </summary>
    Public Declare Function SCardTransmitLong Lib "winscard.dll" Alias "SCardTransmit" (ByVal hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, ByRef pbSendBuffer As Byte, ByVal cbSendLength As Integer, ByVal pioRecvPci As IntPtr, ByRef pbRecvBuffer As Byte, ByRef pcbRecvLength As Integer) As Integer

    Public Declare Function SCardUIDlgSelectCard Lib "scarddlg.dll" Alias "SCardUIDlgSelectCardA" (ByRef pDlgStruc As OPENCARDNAMEA_EX) As Long


    Public Declare Function SCardComand Lib "SCard32.dll" Alias "SCardComand" (ByRef Handle As Long, ByRef cmd As String, ByRef CmdLen As Long, ByRef DataIn As String, ByRef DataInLen As Long, ByRef DataOut As String, ByRef DataOutLen As Long) As Long
    ''' <summary>
    ''' Blocks the calling thread for dwMilliseconds.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Long)
    Public Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Long
    Public Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Long) As Long
    Public Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Long, ByVal lpProcName As String) As Long
    ''' <summary>
    ''' RtlMoveMemory copies Length bytes and allows overlapping source and destination. Length must
    ''' not exceed the size of either array.
    ''' </summary>
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination() As Byte, ByRef Source() As Byte, ByVal Length As Long)

    Public Declare Function ReadFile Lib "kernel32" Alias "ReadFile" (ByVal hFile As Long, ByRef lpBuffer As ByteArray, ByVal nNumberOfBytesToRead As Long, ByRef lpNumberOfBytesRead As Long, ByRef lpOverlapped As OVERLAPPED) As Long  'overlapped strutcture   recieves number of bytes read
    Public Declare Function WriteFile Lib "kernel32" Alias "WriteFile" (ByVal hFile As Long, ByRef lpBuffer As ByteArray, ByVal nNumberOfBytesToWrite As Long, ByRef lpNumberOfBytesWritten As Long, ByRef lpOverlapped As OVERLAPPED) As Long    'overlapped strutcture   recieves number of bytes written
    ''' <summary>
    ''' Returns the handle that ReadFile, WriteFile and the comm calls take, and that CloseHandle
    ''' releases. OPEN_EXISTING and the GENERIC_* and FILE_SHARE_* constants above are the usual
    ''' arguments.
    ''' </summary>
    Public Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Long, ByVal dwShareMode As Long, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Long, ByVal dwFlagsAndAttributes As Long, ByVal hTemplateFile As Long) As Long
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Long) As Long
    Public Declare Function SetCommState Lib "kernel32" (ByVal hFile As Long, ByRef lpDCB As DCB) As Long
    Public Declare Function GetCommState Lib "kernel32" (ByVal hFile As Long, ByRef lpDCB As DCB) As Long
    Public Declare Function GetCommTimeouts Lib "kernel32" (ByVal hFile As Long, ByRef lpCommTimeouts As COMMTIMEOUTS) As Long
    Public Declare Function GetLastError Lib "kernel32" () As Long
    Public Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Long, ByRef lpSource() As Byte, ByVal dwMessageId As Long, ByVal dwLanguageId As Long, ByVal lpBuffer As String, ByVal nSize As Long, ByVal Arguments As Long) As Long
    Public Declare Function BuildCommDCB Lib "kernel32" Alias "BuildCommDCBA" (ByVal lpDef As String, ByRef lpDCB As DCB) As Long
    ''' <summary>
    ''' Field order is the native layout the dialog reads, so do not reorder or insert fields.
    ''' dwStructSize must hold the structure's size before the call.
    ''' </summary>
    Public Structure OPENCARDNAMEA_EX
        Dim dwStructSize As Long
        Dim hSCardContext As Long
        Dim hwndOwner As Long
        Dim dwFlags As Long
        Dim lpstrTitle As String
        Dim lpstrSearchDesc As String
        Dim hIcon As Long
        Dim pOpenCardSearchCriteria As OPENCARD_SEARCH_CRITERIA
        Dim lpfnConnect As Long
        Dim pvUserData As Long
        Dim dwShareMode As Long
        Dim dwPreferredProtocols As Long
        Dim lpstrRdr As String
        Dim nMaxRdr As Long
        Dim lpstrCard As String
        Dim nMaxCard As Long
        Dim dwActiveProtocol As Long
        Dim hCardHandle As Long
    End Structure

    ''' <summary>
    ''' Field order is the native layout. dwStructSize must be set as in OPENCARDNAMEA_EX.
    ''' </summary>
    Public Structure OPENCARD_SEARCH_CRITERIA
        Dim dwStructSize As Long
        Dim lpstrGroupNames As String
        Dim nMaxGroupNames As Long
        Dim rgguidInterfaces As Long
        Dim cguidInterfaces As Long
        Dim lpstrCardNames As String
        Dim nMaxCardNames As Long
        Dim lpfnCheck As Long
        Dim lpfnConnect As Long
        Dim lpfnDisconnect As Long
        Dim pvUserData As Long
        Dim dwShareMode As Long
        Dim dwPreferredProtocols As Long
    End Structure


    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Long
        Dim lpSecurityDescriptor As Long
        Dim bInheritHandle As Long
    End Structure

    Public Structure OVERLAPPED
        Dim Internal As Long
        Dim InternalHigh As Long
        Dim Offset As Long
        Dim OffsetHigh As Long
        Dim hEvent As Long
    End Structure

    ''' <summary>
    ''' Field order is the native DCB layout, and fBitFields packs the DCB flag bits into one field.
    ''' DCBlength must hold the structure's size.
    ''' </summary>
    Public Structure DCB
        Dim DCBlength As Integer
        Dim BaudRate As Integer
        Dim fBitFields As Integer
        Dim wReserved As Short
        Dim XonLim As Short
        Dim XoffLim As Short
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBits As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim wReserved1 As Short
    End Structure
    Public Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Long
        Dim ReadTotalTimeoutMultiplier As Long
        Dim ReadTotalTimeoutConstant As Long
        Dim WriteTotalTimeoutMultiplier As Long
        Dim WriteTotalTimeoutConstant As Long
    End Structure

    Public Structure VERSION_CONTROL
        Dim SmclibVersion As Long
        Dim DriverMajor As Byte
        Dim DriverMinor As Byte
        Dim FirmwareMajor As Byte
        Dim FirmwareMinor As Byte
        Dim UpdateKey As Byte
    End Structure
    ''' <summary>
    ''' The caller sets dwCurrentState and the call returns dwEventState. Feeding dwEventState back
    ''' as the next dwCurrentState makes the next call wait for a further change.
    ''' </summary>
    Public Structure SCARD_READERSTATE

        Public szReader As String       'reader name
        Public pvUserData As IntPtr     'not used
        Public dwCurrentState As Integer 'current state (user sets)
        Public dwEventState As Integer  'current state (driver returns)
        Public cbAtr As Integer         'bytes returned in the ATR
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Public rgbAtr() As Byte 'ATR

    End Structure

    ''' <summary>
    ''' cbPciLength is the structure's size in bytes, 8 for these two Integers. dwProtocol takes
    ''' SCARD_PROTOCOL_T0 or SCARD_PROTOCOL_T1.
    ''' </summary>
    Public Structure SCARD_IO_REQUEST
        Dim dwProtocol As Integer
        Dim cbPciLength As Integer
    End Structure
    ''' <summary>
    ''' These fields are the ISO 7816 header bytes CLA, INS, P1, P2 and P3, in that order.
    ''' </summary>
    Public Structure SCARD_T0_Command    'actually it is not a specification of a command
        Dim bCla As Byte
        Dim bIns As Byte
        Dim bP1 As Byte
        Dim bP2 As Byte
        Dim bP3 As Byte
    End Structure

    ''' <summary>
    ''' bSw1 and bSw2 hold the two status bytes the card returns after a command.
    ''' </summary>
    Public Structure SCARD_T0_REQUEST
        Dim ioRequest As SCARD_IO_REQUEST
        Dim bSw1 As Byte
        Dim bSw2 As Byte
        Dim CmdBytes As SCARD_T0_Command
    End Structure

    Public Structure SCARD_T1_REQUEST
        Dim ioRequest As SCARD_IO_REQUEST
    End Structure

    '--- GUID ---

    Public Structure GUID

        Dim Data1 As Integer
        Dim Data2 As Short
        Dim Data3 As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Data4() As Byte

    End Structure

    '--- ATR Mask ---

    Public Structure SCARD_ATRMASK

        Public cbAtr As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Public rgbAtr() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)> Public rgbMask() As Byte

    End Structure


    ''' <summary>
    ''' display_mode is a Byte, like the SHOW_* constants and the show_as argument.
    ''' </summary>
    Public Structure SCARD_ATTRIBUTE

        Public id As Long
        Public name As String
        Public display_mode As Byte

    End Structure


    ''' <summary>
    ''' The Bytes array is Nothing until allocated. show_byte_array_as indexes it directly, so the
    ''' caller must size it to at least the length passed.
    ''' </summary>
    Public Structure ByteArray
        Public Bytes() As Byte
    End Structure

    ''' <summary>
    ''' Formats the first array_length bytes of byte_array as text in the style that show_as
    ''' selects. It returns Nothing when array_length is 0 or less. Otherwise it reads Bytes(0)
    ''' through Bytes(array_length - 1), so Bytes must hold at least that many elements. Any show_as
    ''' without a dedicated branch, SHOW_AS_LONG included, takes the little-endian numeric path at
    ''' the end.
    ''' </summary>
    Public Function show_byte_array_as(ByRef byte_array As ByteArray, ByRef array_length As Long, Optional ByVal show_as As Byte = SHOW_AS_LONG, Optional ByVal add_spaces As Boolean = False) As String
        Dim ary_long As Long
        Dim ary_str As String
        Dim temp_byte As Byte
        Dim i As Long
        Dim temp_long As Long


        If array_length > 0 Then

            'if we want to show byte by byte
            If show_as = SHOW_AS_HEX Then
                ' Bytes print in stored order. Example: {&H3B, &H0A} gives "3B0A", or "3B 0A" with
                ' add_spaces once the trailing space is trimmed.
                For i = 0 To array_length - 1
                    temp_byte = byte_array.Bytes(i)
                    ' Hex drops leading zeros, so values below 16 get a "0" to keep every byte two
                    ' digits wide. Example: 10 becomes "0A", not "A".
                    If temp_byte < 16 Then ary_str = ary_str & "0"

                    ary_str = ary_str & Hex(temp_byte)

                    If add_spaces Then ary_str = ary_str & " "
                Next i

            ElseIf show_as = SHOW_AS_CHARS Then

                ' Every byte up to array_length becomes one character. The caller's length
                ' therefore decides whether a terminating zero byte ends up in the text, because
                ' Trim removes only spaces.
                For i = 0 To array_length - 1

                    'convert to string (this also works...better remember)
                    ary_str = ary_str & Chr(byte_array.Bytes(i))

                    If add_spaces Then ary_str = ary_str & " "
                Next i

            ElseIf show_as = SHOW_AS_YES_NO Then

                ' Only the first byte counts. Any nonzero value reads as "Yes", and later bytes
                ' are ignored.
                If byte_array.Bytes(0) = 0 Then
                    ary_str = "No"
                Else
                    ary_str = "Yes"
                End If

            ElseIf show_as = SHOW_AS_CARD_TYPE Then

                ' Only the first byte is examined. Values above 2 are all reported as RFU.
                Select Case byte_array.Bytes(0)

                    Case 0
                        ary_str = "unknown type"

                    Case 1
                        ary_str = "7816 Asynchronous"

                    Case 2
                        ary_str = "7816 Synchronous"

                    Case Else
                        ary_str = "RFU"

                End Select

            ElseIf show_as = SHOW_AS_CARD_PRESENCE Then

                ' Only the first byte is examined. Value 3 has no case of its own and falls to
                ' "unknown".
                Select Case byte_array.Bytes(0)

                    Case 0
                        ary_str = "card is not present"

                    Case 1
                        ary_str = "card is present, but not swallowed"

                    Case 2
                        ary_str = "card is present"

                    Case 4
                        ary_str = "card is confiscated"

                    Case Else
                        ary_str = "unknown"

                End Select

            ElseIf show_as = SHOW_ACTUAL_BYTES Then

                ' Bytes print from the highest index down, in decimal. Str puts a space before
                ' each value, so output is separated even without add_spaces. Example: {&H0A,
                ' &H01} gives "1 10" after the final Trim.
                For i = array_length - 1 To 0 Step -1

                    'convert to string (this also works...better remember)
                    ary_str = ary_str & (Str(byte_array.Bytes(i)))

                    If add_spaces Then ary_str = ary_str & " "
                Next i
            ElseIf show_as = SHOW_AS_IFD_VERSION Then

                ' The bytes from the top index down to index 2 print as hex, most significant
                ' first, each followed by a dot. Bytes 1 and 0 then form a 16-bit build number.
                ' Example: {&H34, &H12, &H02, &H01} gives "1.2.1234". At least two bytes are
                ' needed, because Bytes(1) and Bytes(0) are always read.
                For i = array_length - 1 To 2 Step -1

                    'convert to string (this also works...better remember)
                    ary_str = ary_str & Trim(Str(Hex(byte_array.Bytes(i)))) & "."

                Next i

                ' Bytes(1) is the high byte of the build. Example: &H12 * 256 + &H34 = &H1234. Hex
                ' does not pad, so a build of &H0034 prints as "34".
                temp_long = (byte_array.Bytes(1) * 256.0) + (byte_array.Bytes(0))
                ary_str = ary_str & Trim(Str(Hex(temp_long)))

            Else

                'if we want to show long data types

                'lowest to highest
                For i = 0 To array_length - 1

                    ' Byte 0 is least significant. Example: {&H01, &H00, &H02, &H00} gives 1 + 2 *
                    ' 65536 = 131073.
                    ary_long = ary_long + byte_array.Bytes(i) * (2 ^ (i * 8))
                Next i

                'convert to string (this also works...better remember)
                ary_str = Str(ary_long)

                ' Only 0 and 1 get a name. Any other value keeps the decimal text.
                If show_as = SHOW_AS_ERROR_ENCODING Then
                    If ary_long = &H0 Then
                        ary_str = "LRC (longitudinal redundancy check)"
                    ElseIf ary_long = &H1 Then
                        ary_str = "CRC (cyclical redundancy check)"
                    End If
                End If

                If show_as = SHOW_AS_MECH Then
                    Dim swallow, eject, capture As String
                    swallow = "NO"
                    eject = "NO"
                    capture = "NO"
                    If (ary_long And &H1L) <> 0 Then
                        swallow = "YES"
                    End If
                    If (ary_long And &H2L) <> 0 Then
                        eject = "YES"
                    End If
                    If (ary_long And &H4L) <> 0 Then
                        capture = "YES"
                    End If
                    ary_str = "Card swallowing [" + swallow + "] Card ejection [" + eject + "] Card capture [" + capture + "]"
                End If

                ' The value is padded to 8 hex digits. Example: 256 becomes "0x00000100".
                If show_as = SHOW_AS_DWORD Then
                    ary_str = Trim(Str(Hex(ary_long)))
                    While (Len(ary_str) < 8)
                        ary_str = "0" + ary_str
                    End While
                    ary_str = "0x" + ary_str
                End If

                ' This matches exact values only, so the combined mask 3 (T=0 and T=1) reports
                ' "Unknown".
                If show_as = SHOW_AS_CURRENT_PROTOCOL Then
                    If ary_long = SCARD_PROTOCOL_T0 Then
                        ary_str = "T=0"
                    ElseIf ary_long = SCARD_PROTOCOL_T1 Then
                        ary_str = "T=1"
                    Else
                        ary_str = "Unknown"
                    End If
                End If

                ' This matches the whole value, so any extra bit reports "Unknown". For example,
                ' SCARD_PROTOCOL_RAW added to T=1 gives &H10002. A zero matches
                ' SCARD_PROTOCOL_UNDEFINED, the same value as SCARD_PROTOCOL_OPTIMAL.
                If show_as = SHOW_AS_PROTOCOL_TYPES Then
                    Select Case (ary_long)
                        Case SCARD_PROTOCOL_UNDEFINED 'No protocol supported
                            ary_str = "T=0 Not Supported, T=1 Not Supported"
                        Case SCARD_PROTOCOL_T0
                            'T=0 supported
                            ary_str = "T=0 Supported, T=1 Not Supported"
                        Case SCARD_PROTOCOL_T1
                            'T=1 supported
                            ary_str = "T=0 Not Supported, T=1 Supported"
                        Case SCARD_PROTOCOL_Tx
                            'T=0 and T=1 supported
                            ary_str = "T=0 Supported, T=1 Supported"
                        Case Else
                            ary_str = "Unknown"

                    End Select
                End If

                Dim vendor_friendly_name As String
                Dim part1 As Double
                Dim part2 As Double
                ' The channel is decoded only when exactly 4 bytes came back. With any other
                ' length, the decimal text from Str stays. The upper 16 bits select the channel
                ' type and the lower 16 bits give the port or device number.
                If show_as = SHOW_AS_CHANNEL_ID And array_length = 4 Then
                    ary_str = Trim(Str(Hex(ary_long)))

                    'make sure we have 8 digits (leading zero's where necessary)
                    While (Len(ary_str) < 8)
                        ary_str = "0" + ary_str
                    End While

                    ' Val accepts the "&H" prefix and parses the rest as hex. The result is a
                    ' Double, compared below against the single-bit type values 1 through 64.
                    part1 = Val("&H" & Mid(ary_str, 1, 4))

                    'get the connection number
                    part2 = Val("&H" & Mid(ary_str, 5, 4))

                    Select Case (part1)
                        Case 1
                            vendor_friendly_name = "Serial, port " & Hex(part2)

                        Case 2
                            vendor_friendly_name = "Parallel, port " & Hex(part2)

                        Case 4
                            vendor_friendly_name = "PS/2"

                        Case 8
                            vendor_friendly_name = "SCSI, SCSI ID " & Hex(part2)

                        Case 16
                            vendor_friendly_name = "IDE, device number " & Hex(part2)

                        Case 32
                            vendor_friendly_name = "USB, device number " & Hex(part2)

                        Case 64
                            vendor_friendly_name = "PCMCIA"

                        Case Else
                            ' For channel types not listed, the whole padded 8-digit value is
                            ' shown, so neither half is lost.
                            vendor_friendly_name = "Unknown Channel, 0x" & ary_str
                    End Select

                    ary_str = vendor_friendly_name

                End If

            End If

            ' Trim strips the leading space that Str adds and the trailing space left by
            ' add_spaces.
            show_byte_array_as = Trim(ary_str)

        End If

    End Function

    ''' <summary>
    ''' Expands each hex digit into four binary digits. Example: "3B" becomes "00111011". Only the
    ''' characters 0-9 and uppercase A-F produce output. Lowercase letters and other characters add
    ''' nothing, and no error is raised.
    ''' </summary>
    Public Function hex_2_binary(ByVal sHex As String) As String
        Dim x As Integer
        Dim sBin As String
        sBin = ""
        ' Nothing compares equal to "" here, so both Nothing and an empty string return an empty
        ' result.
        If sHex <> "" Then
            For x = 1 To Len(Trim(sHex))
                Select Case (Mid(Trim(sHex), x, 1))
                    Case "0"    '= 30 binary = 0000
                        sBin = sBin & "0000"
                    Case "1"    '= 31 binary = 0001
                        sBin = sBin & "0001"
                    Case "2"    '= 32 binary = 0010
                        sBin = sBin & "0010"
                    Case "3"    '= 33 binary = 0011
                        sBin = sBin & "0011"
                    Case "4"    '= 34 binary = 0100
                        sBin = sBin & "0100"
                    Case "5"    '= 35 binary = 0101
                        sBin = sBin & "0101"
                    Case "6"    '= 36 binary = 0110
                        sBin = sBin & "0110"
                    Case "7"    '= 37 binary = 0111
                        sBin = sBin & "0111"
                    Case "8"    '= 38 binary = 1000
                        sBin = sBin & "1000"
                    Case "9"    '= 39 binary = 1001
                        sBin = sBin & "1001"
                    Case "A"    '= 41 binary = 1010
                        sBin = sBin & "1010"
                    Case "B"    '= 42 binary = 1011
                        sBin = sBin & "1011"
                    Case "C"    '= 43 binary = 1100
                        sBin = sBin & "1100"
                    Case "D"    '= 44 binary = 1101
                        sBin = sBin & "1101"
                    Case "E"    '= 45 binary = 1110
                        sBin = sBin & "1110"
                    Case "F"    '= 46 binary = 1111
                        sBin = sBin & "1111"
                End Select
            Next x
        End If
        hex_2_binary = sBin

    End Function

End Module

' Drives a smart card through the PC/SC API: it opens a system-scope context, lists readers,
' connects to one, and exchanges APDUs written as hex strings, with the status bytes of each reply
' left in SW1 and SW2. Callers fill the public i-prefixed fields (reader name, PIN, transaction
' values), call a public method, then read results from the o-prefixed fields and check
' oErrorCode. Each public method clears oErrorCode on entry and sets it to a "Method-Reason" text
' on failure. The usual order is EstablishCardReader, ConnectCard, SelectAPID and VerifyPIN, then
' the read, update and GenerateTAC calls, and DisconnectCard or ReleaseContext last. The handles
' context_handle and card_handle, the last PC/SC result in ErrorCode, and SW1/SW2 are shared state
' that each step reads after the step before it.
Imports System.Windows
Imports Microsoft.Win32.SafeHandles
Imports System.Text
Imports System.Security.Permissions
Imports Hex2Byte
Imports Hex2Byte.HexByte
Public Class ICCCard
    ''' <summary>
    ''' Inputs set by the caller before a call: the reader to connect to, the card type (checked by
    ''' GenerateTAC), PINs, and the itac fields from which GenerateTAC builds its data string.
    ''' </summary>
    Public iCardReaderName As String = "", iCardType As String = ""
    Public iTermMac As String = "", iTransActNo As String = "", iYYYYMMDDHHMMSS As String = "", iPIN As String = "", iNewPIN As String = ""
    Public itacAtmTrxNo, itacPCode As String, itacYYYYMMDDHHMMSS As String = "", itacHostTerm, itacTermMac As String
    Public itacPBActNo, itacTransActno, itacTrxAmt, itacStoreID, itacTaxKind, itacTaxSeqno As String
    Public itacRN, itacIDNo As String
    Public iC4AuthCode As String = "", iOpenDate As String = ""
    ''' <summary>
    ''' Outputs filled by the public methods: the reader list, the parsed issuer and account
    ''' numbers, the random number, the TAC pieces, the last status words and the error text.
    ''' </summary>
    Public oCardReaderCnt As Integer
    Public oCardReaderName(9) As String
    Public oIssueBank, oIssueRemark, oIssueRemark1 As String
    ''' <summary>
    ''' Eight slots each, matching the eight account entries that ParseEF1001 and ParseEF1002
    ''' allocate (indexes 0 to 7).
    ''' </summary>
    Public oPBActNo(7), oTransActNo(7) As String
    Public oCardConnectFlag As String
    Public oYYYYMMDD As String = ""
    Public oRN As String = ""
    Public otacSlen, otacLength As Integer
    Public otacTrxSeqHex, otacTrxSeqDec, otacTLenTac, otacTlen, otacTac, otacTac2, otacTac3, otacUnpackTac As String
    Public oSW1, oSW2, oSW12 As String
    Public oErrorCode As String = ""
    ''' <summary>
    ''' Parsed form of the data read by ParseEF1001: the issuer text, a 30-byte remark and up to
    ''' eight account strings.
    ''' </summary>
    Public Structure IssuerInfoFile
        Public Issuer As String
        Public IssueBank As String
        Public Remark() As Byte
        Public SRemark As String
        Public PBAccount() As String
        Public PBActCnt As Integer
        Public RemarkString As String
    End Structure
    ''' <summary>
    ''' Account strings read by ParseEF1002, with TransActnoCnt counting the non-empty entries
    ''' stored.
    ''' </summary>
    Public Structure TransactionAccountFile
        Public TransActno() As String
        Public TransActnoCnt As Integer
    End Structure
    ''' <summary>
    ''' Per-record fields read by ParseEF1080; Cnt is the number of records read before the first
    ''' failed read.
    ''' </summary>
    Public Structure TransactionLogFile
        Public Seqno() As String
        Public TrxInfo() As String
        Public Tac() As String
        Public Cnt As Integer
    End Structure
    ''' <summary>
    ''' Fields split out of the card's reply by GenerateTAC and copied one by one into the otac
    ''' outputs.
    ''' </summary>
    Public Structure TacResult
        Public Slen As Integer
        Public tlength As Integer
        Public TrxSeqHex As String
        Public TrxSeqDec As String
        Public TLenTac As String
        Public Tlen As String
        Public Tac As String
        Public Tac2 As String
        Public UnpackTac As String
    End Structure
    Dim wkVersion As String = "1234567890ABCDEF"
    ''' <summary>
    ''' Result of the most recent PC/SC call. Most callers test it together with SW1 after each
    ''' APDU.
    ''' </summary>
    Dim ErrorCode As String = ""
    Dim pConnectCard As String = ""
    ''' <summary>
    ''' Reader names taken from the PC/SC list, at most nine filled, in the order the service
    ''' reports them.
    ''' </summary>
    Dim CardListArray(9) As String
    Dim CardListArrayCnt As Integer
    Dim CardConnectFlag As String = ""
    Dim current_reader_name As String
    Dim reader_is_connected As String
    ''' <summary>
    ''' Unused locals of the status calls and the ATR buffer share these names. The fields hold
    ''' connection state between calls.
    ''' </summary>
    Dim recvLength As Long
    Dim currently_active_protocol As Long
    Dim scard_status_result As Long
    Dim readers_display_names As String
    Dim readers_display_names_length As Long
    Dim card_state As Long
    Dim card_protocol As Long
    Dim atr_string_byte_array As ByteArray
    Dim atr_string_byte_array_length As Long
    Dim wkByte() As Byte
    ''' <summary>
    ''' Cached results of the last ParseEF1001, ParseEF1002 and ParseEF1080, overwritten on each
    ''' parse.
    ''' </summary>
    Public ICCEF1001 As IssuerInfoFile
    Public ICCEF1002 As TransactionAccountFile
    Public ICCEF1080 As TransactionLogFile
    Public ICC_RN As String
    Public ICC_Term_No As String
    Public ICC_Term_Unit As String
    Public ICC_TRXTAC As String
    Public ICC_PSEQ As String
    Public ICC_PDATE As String
    Public ICCTrxAmt As String
    Public TermUnit, TermNo As String
    Public ICCTAC As TacResult
    ''' <summary>
    ''' Status bytes of the last APDU reply. TransmitAPDU zeroes them before each send, so a send
    ''' that gets no reply leaves SW1 at 0 and fails every "SW1 &lt;&gt; &amp;H90" test.
    ''' </summary>
    Public SW1, SW2 As Byte
    Public SW12 As String
    ''' <summary>
    ''' Plug-and-reinsert state: a timer, a countdown that starts at 30, and Y/N flags that all
    ''' start at "N".
    ''' </summary>
    Dim PlugAndInsertTimer As New System.Timers.Timer
    Dim PlugAndInsertCnt As Integer = 30
    Dim flgPlugOut As String = "N"
    Dim flgReInsert As String = "N"
    Dim flgProc As String = "N"

    ''' <summary>
    ''' Counts readers. The result is left in oCardReaderCnt and oCardReaderName, and the returned
    ''' string carries nothing. The list is blanked first because LoadCardListArray only writes the
    ''' slots it fills.
    ''' </summary>
    Public Function GetCardReaderCnt() As String
        On Error GoTo recover
        oErrorCode = ""
        For i As Integer = 0 To 9
            CardListArray(i) = ""
        Next
        pConnectCard = ""
        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        ' No card is wanted here, so any card handle left over from the reader setup is dropped.
        DisconnectCard()
        Return ""
recover:
        oErrorCode = "GetCardReaderCnt-Internal Error"
        Return GetCardReaderCnt
    End Function
    ''' <summary>
    ''' Opens a fresh context and reader list, then connects exclusively to iCardReaderName with T=0
    ''' or T=1. It returns "Y" on success, "N" with oErrorCode set on failure, and the previous flag
    ''' if no reader was listed or no context exists.
    ''' </summary>
    Public Function ConnectCard(strCheck As String) As String
        On Error GoTo recover
        oErrorCode = ""
        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        If Len(CardListArray(0)) > 0 Then
            reader_is_connected = True
        Else
            reader_is_connected = False
        End If
        'end of EstablishCardReader()
        current_reader_name = iCardReaderName
        ' The reader is tried only if the list has at least one name and a context was opened. The
        ' name used is the caller's iCardReaderName, not the first listed reader.
        If reader_is_connected And context_handle <> 0 Then
            ' Both are reset so that the values PC/SC writes back are the only ones left.
            ' TransmitAPDU later builds its protocol header from currently_active_protocol.
            card_handle = 0
            currently_active_protocol = -1
            ' Other applications cannot use the card while this handle is open.
            ErrorCode = SCardConnect(context_handle,
                                    current_reader_name, SCARD_SHARE_EXCLUSIVE,
                                    SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1, card_handle,
                                    currently_active_protocol)
            If ErrorCode <> SCARD_S_SUCCESS Then
                If strCheck = "Y" Then
                End If
                ConnectCard = False
                CardConnectFlag = "N"
                oErrorCode = "ConnectCard-CardConnect Error!"
            Else
                ConnectCard = True
                CardConnectFlag = "Y"
            End If
        End If
        oCardConnectFlag = CardConnectFlag
        Return (CardConnectFlag)
recover:
        oErrorCode = "ConnectCard-Internal Error"
        Return ConnectCard
    End Function
    ''' <summary>
    ''' Direct-mode connect used for status queries. It reuses the existing context and reader list
    ''' instead of opening new ones, so EstablishCardReader must already have run. On failure it
    ''' leaves CardConnectFlag empty and oErrorCode unset, so callers test the flag.
    ''' </summary>
    Public Function ConnectCardS(strCheck As String) As String
        On Error GoTo recover
        oErrorCode = ""
        If Len(CardListArray(0)) > 0 Then
            reader_is_connected = True
        Else
            reader_is_connected = False
        End If
        'end of EstablishCardReader()
        current_reader_name = iCardReaderName
        If reader_is_connected And context_handle <> 0 Then
            ' Any earlier card connection is closed first so that the new handle replaces it.
            DisconnectCard()
            card_handle = 0
            currently_active_protocol = -1
            ' A direct connection with no protocol opens the reader even with no card present, so
            ' status queries work on an empty reader.
            ErrorCode = SCardConnect(context_handle,
                                    current_reader_name, SCARD_SHARE_DIRECT,
                                    SCARD_PROTOCOL_UNDEFINED, card_handle,
                                    currently_active_protocol)
            If ErrorCode <> SCARD_S_SUCCESS Then
                If strCheck = "Y" Then
                End If
                ConnectCardS = False
                CardConnectFlag = ""
            Else
                ConnectCardS = True
                CardConnectFlag = "Y"
            End If
        End If
        oCardConnectFlag = CardConnectFlag
        Return (CardConnectFlag)
recover:
        oErrorCode = "ConnectCard-Internal Error"
        Return ConnectCardS
    End Function
    ''' <summary>
    ''' Answers whether a card sits in iCardReaderName: "Y" if the card is negotiable or specific,
    ''' "N" if absent, "" for any other state or on error. It rebuilds the context and list, then
    ''' opens a direct connection so the query works on an empty reader.
    ''' </summary>
    Public Function ConnectGetStatus() As String
        On Error GoTo recover
        oErrorCode = ""
        Dim rtnStr As String = ""
        Dim connect_status_result As Long
        Dim szReaderName As String
        Dim PcchReaderLen As Long
        Dim dwState As Long = 0
        Dim dwProtocol As Long
        Dim pbAtr As ByteArray
        Dim pcbAtrLen As Long
        DisconnectCard()
        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        'end of EstablishCardReader()
        If Len(CardListArray(0)) > 0 Then
            reader_is_connected = True
        Else
            reader_is_connected = False
        End If
        current_reader_name = iCardReaderName
        ' Forced to True regardless of the list check above, so ConnectCardS tries the connection
        ' even if that check found no reader.
        reader_is_connected = True
        ConnectCardS("Y")
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        ' Both lengths start at the buffer size. PC/SC treats them as capacities on input and
        ' writes back the actual lengths.
        PcchReaderLen = DEFAULT_BUFFER_SIZE
        pcbAtrLen = DEFAULT_BUFFER_SIZE
        ' A space-filled buffer with a closing NUL gives SCardStatus room to write the reader
        ' name.
        szReaderName = Space(PcchReaderLen) & Chr(&H0)
        connect_status_result = SCardStatus(card_handle,
                              szReaderName, PcchReaderLen,
                            dwState, dwProtocol,
                            pbAtr, pcbAtrLen)
        If connect_status_result <> SCARD_S_SUCCESS Then
            oErrorCode = "ConnectGetStatus-ScardStatus Error"
        Else
            ' An absent card gives "N", a negotiable or specific one "Y", and any other state
            ' gives empty.
            Select Case dwState
                Case SCARD_ABSENT
                    rtnStr = "N"
                Case SCARD_SWALLOWED
                Case SCARD_NEGOTIABLE
                    rtnStr = "Y"
                Case SCARD_SPECIFIC
                    rtnStr = "Y"
                Case Else
                    rtnStr = ""
            End Select
        End If
        Return rtnStr
recover:
        oErrorCode = "ConnectGetStatus-Internal Error"
        Return ConnectGetStatus
    End Function
    ''' <summary>
    ''' Like DisconnectCard, but the card is reset rather than powered down. A nonzero disconnect
    ''' result is reported through oErrorCode.
    ''' </summary>
    Public Function ResetCard() As String
        On Error GoTo recover
        oErrorCode = ""
        If card_handle <> 0 Then
            ' Cancels any pending wait on the context before the handle is released.
            ErrorCode = SCardCancel(context_handle)
            ErrorCode = SCardDisconnect(card_handle, SCARD_RESET_CARD)
            If ErrorCode <> SCARD_S_SUCCESS Then
                oErrorCode = "ResetCard-ScardDisconnect Error"
                Return ""
            End If
        End If
        CardConnectFlag = ""
        Return ""
recover:
        oErrorCode = "ResetCard-Internal Error"
        Return ResetCard
    End Function
    ''' <summary>
    ''' Blanks the reader list, rebuilds it, then runs GetCardStatus on each listed reader in turn.
    ''' Each run direct-connects and drops the previous connection, so the last listed reader is
    ''' left connected. The status values are not kept.
    ''' </summary>
    Public Function EstablishCardConneciton() As String
        On Error GoTo recover
        oErrorCode = ""
        Dim i As Integer = 0
        For i = 0 To 9
            CardListArray(i) = ""
        Next
        pConnectCard = "Y"
        EstablishCardReader()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        i = 0
        For i = 0 To 9
            If Len(CardListArray(i)) > 0 Then
                current_reader_name = CardListArray(i)
                reader_is_connected = True
                oErrorCode = ""
                Dim rtnConnectStatus = GetCardStatus()
                If Len(oErrorCode) > 0 Then
                Else
                End If
            End If
        Next
        Return ""
recover:
        oErrorCode = "EstablishCardConneciton-Internal Error"
        Return EstablishCardConneciton
    End Function
    ''' <summary>
    ''' Opens a new context through EstablishReader, fills CardListArray from SCardListReaders,
    ''' makes the first reader current, and copies all ten slots to oCardReaderName. oCardReaderCnt
    ''' counts the slots that are not blank.
    ''' </summary>
    Public Function EstablishCardReader() As String
        On Error GoTo recover
        oErrorCode = ""
        EstablishReader()
        If ErrorCode <> 0 Then
            oErrorCode = "EstablishCardReader-Establish CardReader Error"
            Return ""
        End If
        ' The list comes back as NUL-separated names in a space-filled buffer of
        ' DEFAULT_BUFFER_SIZE characters, which LoadCardListArray splits.
        Dim pcsc_data_length As Long = DEFAULT_BUFFER_SIZE
        Dim pcsc_data_list As String = Space(pcsc_data_length)
        ErrorCode = SCardListReaders(context_handle,
                                         vbNullString, pcsc_data_list, pcsc_data_length)
        If ErrorCode <> 0 Then
            oErrorCode = "EstablishCardReader-SCardLIstReader Error"
            Return ""
        End If
        LoadCardListArray(pcsc_data_list)
        oErrorCode = ""
        If Len(CardListArray(0)) > 0 Then
            current_reader_name = CardListArray(0)
            reader_is_connected = True
        End If
        Dim i As Integer = 0
        oCardReaderCnt = 0
        ' All ten slots are copied, so entries left from an earlier, longer list also reach
        ' oCardReaderName and are counted unless the caller blanked the array first.
        For i = 0 To UBound(CardListArray)
            oCardReaderName(i) = CardListArray(i)
            If Len(Trim(oCardReaderName(i))) > 0 Then
                oCardReaderCnt = oCardReaderCnt + 1
            End If

        Next
        Return ""
recover:
        oErrorCode = "EstablishCardReader-Internal Error"
        Return EstablishCardReader
    End Function
    ''' <summary>
    ''' Releases any previous card and context first, so repeated calls do not leave handles open.
    ''' </summary>
    Private Sub EstablishReader()
        On Error GoTo recover
        oErrorCode = ""
        ReleaseContext()
        ' The protocol headers for T=0, T=1 and raw are rebuilt on each call, each with its own
        ' structure size as the header length.
        SCARD_PCI_T0.dwProtocol = SCARD_PROTOCOL_T0
        SCARD_PCI_T0.cbPciLength = Len(SCARD_PCI_T0)
        SCARD_PCI_T1.dwProtocol = SCARD_PROTOCOL_T1
        SCARD_PCI_T1.cbPciLength = Len(SCARD_PCI_T1)
        SCARD_PCI_RAW.dwProtocol = SCARD_PROTOCOL_RAW
        SCARD_PCI_RAW.cbPciLength = Len(SCARD_PCI_RAW)
        ErrorCode = SCardEstablishContext(SCARD_SCOPE_SYSTEM,
                        0, 0, context_handle)
        If ErrorCode = 0 Then
            Return
        Else
            oErrorCode = "EstablishReader-SCardEstablishContext Error"
        End If
        Exit Sub
recover:
        oErrorCode = "EstablishReader-Internal Error"
    End Sub
    ''' <summary>
    ''' Runs ParseEF1001 alone. Results are in ICCEF1001 and the oIssue/oPBActNo fields, and
    ''' failures show only in oErrorCode.
    ''' </summary>
    Public Function Read_EF1001()
        On Error GoTo recover
        oErrorCode = ""
        ParseEF1001()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        Return ""
recover:
        oErrorCode = "Read_EF1001-Internal Error"
        Return Read_EF1001
    End Function
    ''' <summary>
    ''' Parses the issuer file, then the account file, stopping at the first failure. oErrorCode
    ''' then names the stage that failed.
    ''' </summary>
    Public Function Read_EF1001_EF1002()
        On Error GoTo recover
        oErrorCode = ""
        ' The card must already be connected, and for ParseEF1001 the PIN-protected data may need
        ' a prior VerifyPIN. Both parsers select the application themselves.
        ParseEF1001()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        oErrorCode = ""
        ParseEF1002()
        If Len(oErrorCode) > 0 Then
            Return ""
        End If
        Return ""
recover:
        oErrorCode = "Read_EF1001_EF1002-Internal Error"
        Return Read_EF1001_EF1002
    End Function
    ''' <summary>
    ''' Direct-connects to current_reader_name and returns the raw PC/SC card state. The Select Case
    ''' picks no branch action, so the value is only passed on. It returns 0 with oErrorCode set if
    ''' the direct connect fails.
    ''' </summary>
    Public Function GetCardStatus() As Integer
        On Error GoTo recover
        oErrorCode = ""
        Dim connect_status_result As Long
        Dim szReaderName As String
        Dim PcchReaderLen As Long
        Dim dwState As Long
        Dim dwProtocol As Long
        Dim pbAtr As ByteArray
        Dim pcbAtrLen As Long
        ConnectCardS("Y")
        If Not (CardConnectFlag = "Y") Then
            oErrorCode = "GetCardStstus-ConnectCardS Error"
            Return GetCardStatus
        End If
        PcchReaderLen = DEFAULT_BUFFER_SIZE
        pcbAtrLen = DEFAULT_BUFFER_SIZE
        connect_status_result = SCardStatus(card_handle,
                            szReaderName, PcchReaderLen,
                            dwState, dwProtocol,
                            pbAtr, pcbAtrLen)
        If connect_status_result <> SCARD_S_SUCCESS Then
            oErrorCode = "GetCardStstus-ScardStatus Error"
        Else
            Select Case dwState
                Case SCARD_ABSENT
                Case SCARD_PRESENT
                Case SCARD_SWALLOWED
                Case SCARD_POWERED
                Case SCARD_NEGOTIABLE
                Case SCARD_SPECIFIC
            End Select
        End If
        Return (dwState)
recover:
        oErrorCode = "GetCardStstus-Internal Error"
        Return GetCardStatus
    End Function
    ''' <summary>
    ''' Releases the card handle with the card powered down and clears CardConnectFlag. Errors from
    ''' the PC/SC calls are not reported.
    ''' </summary>
    Public Function DisconnectCard() As String
        On Error GoTo recover
        oErrorCode = ""
        If card_handle <> 0 Then
            ErrorCode = SCardCancel(context_handle)
            ' The context stays open for the next connect.
            ErrorCode = SCardDisconnect(card_handle, SCARD_UNPOWER_CARD)
        End If
        CardConnectFlag = ""
        Return ""
recover:
        oErrorCode = "Disconnected-Internal Error"
        Return DisconnectCard
    End Function
    ''' <summary>
    ''' Closes the card, then the context. A failed disconnect is reported, but a failed context
    ''' release is ignored by resetting ErrorCode to 0, so EstablishReader can always go on to open
    ''' a new context.
    ''' </summary>
    Public Sub ReleaseContext()
        On Error GoTo recover
        oErrorCode = ""
        If card_handle <> 0 Then
            ErrorCode = SCardCancel(context_handle)
            ErrorCode = SCardDisconnect(card_handle, SCARD_UNPOWER_CARD)
            If ErrorCode <> SCARD_S_SUCCESS Then
                oErrorCode = "ReleaseContext-ScardDisconnect Error"
            End If
        End If
        If context_handle <> 0 Then
            ErrorCode = SCardReleaseContext(context_handle)
            If ErrorCode <> 0 Then
                ErrorCode = 0
            End If
        End If
        Exit Sub
recover:
        oErrorCode = "ReleaseContext-Internal Error"
    End Sub
    ''' <summary>
    ''' Splits the PC/SC multi-string on NUL, skips blank pieces, and stores at most nine names from
    ''' slot 0. For example "R1" NUL "R2" NUL NUL gives slots 0 and 1 and a count of 2. Slots past
    ''' the count are not cleared here.
    ''' </summary>
    Private Sub LoadCardListArray(ReaderList As String)
        On Error GoTo recover
        oErrorCode = ""
        Dim rdr As Long
        Dim n As Integer
        CardListArrayCnt = 0
        Dim ss() As String = Split(ReaderList, Chr(&H0))
        n = 0
        For rdr = 0 To UBound(ss)
            If Trim(ss(rdr)) <> "" Then
                CardListArray(n) = ss(rdr)
                n = n + 1
            End If
            ' Stops once nine names are stored, which keeps slot 9 of the ten-slot array unfilled.
            If n > 8 Then
                Exit For
            End If
        Next
        CardListArrayCnt = n
recover:
    End Sub
    ''' <summary>
    ''' Sends with check on, the form used by every command except GenerateRN.
    ''' </summary>
    Private Function TransmitAPDUA(apdu As String) As Byte()
        Return TransmitAPDU(apdu, True)
    End Function
    ''' <summary>
    ''' Sends a hex-string APDU on card_handle and returns the reply data without the two trailing
    ''' status bytes, which go to SW1 and SW2. It returns Nothing if SCardTransmit fails. The check
    ''' flag decides only whether oErrorCode is set on that failure.
    ''' </summary>
    Private Function TransmitAPDU(apdu As String, check As Boolean) As Byte()
        On Error GoTo recover
        oErrorCode = ""
        Dim APDULen As Long
        Dim rcvByteLen As Long
        Dim lenOfRead As Long
        ' A 260-byte reply buffer holds up to 256 data bytes, the status pair, and some spare.
        Dim rcvByte() As Byte = New Byte(259) {}
        ErrorCode = 0
        SW1 = 0
        SW2 = 0
        Dim pioSendPci As SCARD_IO_REQUEST
        ' The send header names the protocol that the connection uses.
        pioSendPci.dwProtocol = currently_active_protocol
        pioSendPci.cbPciLength = Len(pioSendPci)
        Dim pioRecvPci As SCARD_IO_REQUEST
        pioRecvPci.dwProtocol = pioSendPci.dwProtocol
        pioRecvPci.cbPciLength = Len(pioRecvPci)
        Dim rcvRecord() As Byte
        Dim sendApdu() As Byte
        sendApdu = HexByte.HexToBytes(apdu)
        APDULen = sendApdu.Length
        ' rcvByteLen goes in as the buffer capacity and comes back as the number of bytes
        ' received.
        rcvByteLen = rcvByte.Length
        ErrorCode = SCardTransmit(card_handle,
                                 pioSendPci, sendApdu, APDULen,
                                 pioRecvPci, rcvByte, rcvByteLen)
        ' The status words are the last two bytes received. For example, 10 bytes back gives
        ' lenOfRead 8, SW1 = byte 8 and SW2 = byte 9.
        If rcvByteLen >= 2 Then
            lenOfRead = rcvByteLen - 2
            SW1 = rcvByte(lenOfRead)
            SW2 = rcvByte(lenOfRead + 1)
        End If
        If ErrorCode <> SCARD_S_SUCCESS Then
            If check = False Then
                Return TransmitAPDU
            End If
            oErrorCode = "TransmitAPDU-ScardTransmit Error"
            Return TransmitAPDU
        End If
        ' A reply made of status bytes only still returns a two-byte array whose first byte is 0,
        ' never an empty one.
        If lenOfRead = 0 Then
            ReDim rcvRecord(1)
            rcvRecord(0) = &H0
        Else
            ReDim rcvRecord(lenOfRead - 1)
            Dim n As Long
            For n = 0 To lenOfRead - 1
                rcvRecord(n) = rcvByte(n)
            Next
        End If
        Return (rcvRecord)
recover:
        oErrorCode = "TransmitAPDU-Internal Error"
        Return TransmitAPDU
    End Function
    ''' <summary>
    ''' Selects strEFID inside whatever application is currently selected, then reads record number
    ''' strRec. A failed select returns Nothing and sets oErrorCode.
    ''' </summary>
    Private Function ReadRecordEFID(strEFID As String, strRec As Integer) As Byte()
        On Error GoTo recover
        oErrorCode = ""
        SelectEF(strEFID)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "ReadRecordEFID-SelectEF Error"
            Return ReadRecordEFID
        End If
        Return (ReadRecord(strRec))
recover:
        oErrorCode = "ReadRecordEFID-Internal Error"
        Return ReadRecordEFID
    End Function
    ''' <summary>
    ''' The file ID must be four hex digits (two bytes) to match the length byte 02 in the header.
    ''' </summary>
    Private Sub SelectEF(strEFID As String)
        TransmitAPDUA("00A4" & "02" & "00" & "02" & strEFID)
    End Sub
    ''' <summary>
    ''' The record number is sent as two hex digits. For example, record 10 gives Hex "A", padded to
    ''' "0A", and the command "00B20A0400".
    ''' </summary>
    Private Function ReadRecord(reccnt As Integer) As Byte()
        Dim tmpStr As String
        tmpStr = Hex(reccnt)
        tmpStr = tmpStr.PadLeft(2, "0")
        Return (TransmitAPDUA("00B2" & tmpStr & "0400"))
    End Function
    ''' <summary>
    ''' A fixed read that always asks for record 01 with an open length. It returns whatever data
    ''' the currently selected file gives.
    ''' </summary>
    Private Function ReadAllRecord() As Byte()
        Return (TransmitAPDUA("00B2010500"))
    End Function
    ''' <summary>
    ''' Selects the application, then the file, then runs ReadAllRecord. The first failed step sets
    ''' oErrorCode and returns Nothing, and the caller still sees the SW1 of that step.
    ''' </summary>
    Private Function ReadAllRecordEFID(strEFID As String) As Byte()
        On Error GoTo recover
        oErrorCode = ""
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "ReadAllRecordEDIF-SelectAPID Error"
            Return ReadAllRecordEFID
        End If
        SelectEF(strEFID)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "ReadAllRecordEDIF-SelectEF Error"
            Return ReadAllRecordEFID
        End If
        Return (ReadAllRecord())
recover:
        oErrorCode = "ReadAllRecordEDIF-Internal Error"
        Return ReadAllRecordEFID
    End Function
    ''' <summary>
    ''' Writes hex data to a record of the currently selected file. The record number and the length
    ''' are turned into two hex digits each. For example, UpdateRecord(1, 8, pin) sends "00D2010408"
    ''' followed by the 16-digit pin. data must hold exactly lc bytes as hex.
    ''' </summary>
    Private Sub UpdateRecord(recno As String, lc As String, data As String)
        Dim tmpStr, tmpLc As String
        tmpStr = Hex(recno)
        tmpStr = tmpStr.PadLeft(2, "0")
        tmpLc = Hex(lc)
        tmpLc = tmpLc.PadLeft(2, "0")
        TransmitAPDUA("00D2" & tmpStr & "04" & tmpLc & data)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "Updaterecord-UpdateRecord Error"
        End If
    End Sub
    ''' <summary>
    ''' Local time as 14 digits, for example "20240131235959" for 31 January 2024 at 23:59:59.
    ''' </summary>
    Private Function YYYYMMDDHHMMSS() As String
        Return (Format(Now, "yyyyMMddHHmmss"))
    End Function
    ''' <summary>
    ''' Pads the PIN with F to 16 hex digits (8 bytes, matching the length byte 08). For example,
    ''' "1234" becomes "1234FFFFFFFFFFFF". On failure it stores the status words and returns an
    ''' error text, or "Card Locked" when oSW12 equals "10232". It returns "" on success.
    ''' </summary>
    Public Function VerifyPIN(strPIN As String) As String
        On Error GoTo recover
        oErrorCode = ""
        Dim tmpPIN As String
        tmpPIN = strPIN
        tmpPIN = tmpPIN.PadRight(16, "F")
        TransmitAPDUA("0020001008" & tmpPIN)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            psSW1 = SW1
            psSW2 = SW2
            Me.oSW1 = psSW1
            Me.oSW2 = psSW2
            ' Here oSW12 is the two values of oSW1 and oSW2 joined as strings, not a fixed
            ' four-digit hex pair. The "10232" test below depends on that form.
            Me.oSW12 = Me.oSW1 & Me.oSW2
            VerifyPIN = "VerifyPin Error"
            oErrorCode = "VerifyPIN-VerifyPin Error"
            If Me.oSW12 = "10232" Then
                VerifyPIN = "Card Locked"
                oErrorCode = "Card Locked"
            End If
            Return (VerifyPIN)
        End If
        VerifyPIN = ""
        oErrorCode = ""
        Return VerifyPIN
recover:
        oErrorCode = "VerifyPIN-Internal Error"
        Return VerifyPIN
    End Function

    ''' <summary>
    ''' Sends a PIN verify with no data field. On failure the status words are formatted as
    ''' two-digit hex, so oSW12 reads like "6983". "6620" is reported as "Card Locked".
    ''' </summary>
    Public Function VerifyPIN2() As String
        On Error GoTo recover
        oErrorCode = ""
        TransmitAPDUA("80200010")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            Dim tmpByte(0) As Byte
            tmpByte(0) = SW1
            oSW1 = HexByte.BytesToHex(tmpByte)
            tmpByte(0) = SW2
            Me.oSW2 = HexByte.BytesToHex(tmpByte)
            ' Each byte becomes two hex digits here, so oSW12 is always four characters, unlike in
            ' VerifyPIN.
            Me.oSW12 = Mid(Me.oSW1, 1, 2) & Mid(Me.oSW2, 1, 2)
            psSW1 = ""
            psSW2 = ""
            psSW12 = ""
            ReDim tmpByte(0)
            tmpByte(0) = SW1
            psSW1 = HexByte.BytesToHex(tmpByte)
            tmpByte(0) = SW2
            psSW2 = HexByte.BytesToHex(tmpByte)
            psSW12 = Mid(psSW1, 1, 2) & Mid(psSW2, 1, 2)
            VerifyPIN2 = "VerifyPin2 Error"
            oErrorCode = "VerifyPIN2-VerifyPin Error"
            If Me.oSW12 = "6620" Then
                VerifyPIN2 = "Card Locked"
                oErrorCode = "Card Locked"
            End If
            Return (VerifyPIN2)
        End If
        VerifyPIN2 = ""
        oErrorCode = ""
        Return VerifyPIN2
recover:
        oErrorCode = "VerifyPIN2-Internal Error"
        Return VerifyPIN2
    End Function
    ''' <summary>
    ''' Selects file 00C2 in the current application and overwrites record 1 with the new PIN,
    ''' padded with F to 8 bytes. It returns "" on success and "ChangePIN Error" if the update
    ''' fails.
    ''' </summary>
    Public Function ChangePIN(strPIN As String) As String
        On Error GoTo recover
        oErrorCode = ""
        SelectEF("00C2")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ChangePIN = "ChangePIN Error"
            oErrorCode = "ChangePIN-ChangePIN Error"
            Return ""
        End If
        Dim tmpPIN As String
        tmpPIN = strPIN
        tmpPIN = tmpPIN.PadRight(16, "F")
        ' UpdateRecord sets oErrorCode itself. This check only replaces the text with this
        ' method's own.
        UpdateRecord(1, 8, tmpPIN)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ChangePIN = "ChangePIN Error"
            oErrorCode = "ChangePIN-ChangePIN Error"
            Return (ChangePIN)
        End If
        ChangePIN = ""
        oErrorCode = ""
        Return ChangePIN
recover:
        oErrorCode = "ChangePIN-Internal Error"
        Return ChangePIN
    End Function
    ''' <summary>
    ''' Selects the application and file 00C2, then sends the same verify command as VerifyPIN with
    ''' a fixed 8-byte value. The result shows only in oErrorCode, because every path here returns
    ''' "".
    ''' </summary>
    Public Function ChangePIN2() As String
        On Error GoTo recover
        oErrorCode = ""
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "ChangePIN2-SelectAPID Error"
            Return ""
        End If
        SelectEF("00C2")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ChangePIN2 = "ChangePin2 Error"
            oErrorCode = "ChangePIN2-ChangePin Error"
            Return ""
        End If
        Dim tmpPIN As String
        tmpPIN = "F0F0F0F0F0F0F0F0"
        TransmitAPDUA("0020001008" & tmpPIN)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ChangePIN2 = "ChangePIN2 Error"
            oErrorCode = "ChangePIN2-ChangePIN2 Error"
        Else
            ChangePIN2 = ""
            oErrorCode = ""
        End If
        Return ""
recover:
        oErrorCode = "ChangePIN2-Internal Error"
        Return ChangePIN2
    End Function
    ''' <summary>
    ''' Selects the application and asks the card for 8 bytes. The reply is returned as 16 hex
    ''' digits and also kept in oRN.
    ''' </summary>
    Public Function GenerateRN() As String
        On Error GoTo recover
        oErrorCode = ""
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "GenerateRN-SelectAPID Error"
            Return ""
        End If
        Dim rtnRN() As Byte
        ' Sent with check off, so a transmit failure leaves oErrorCode empty until the test below
        ' sets this method's own text.
        rtnRN = TransmitAPDU("0086000008", False)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "GenerateRN-TransmitAPDU Error"
            Return ""
        End If
        oRN = HexByte.BytesToHex(rtnRN)
        Return HexByte.BytesToHex(rtnRN)
recover:
        oErrorCode = "GenerateRN-Internal Error"
        Return GenerateRN
    End Function
    ''' <summary>
    ''' Sends the data string to the card and returns the reply as hex. strLen becomes the length
    ''' byte, for example 40 characters gives "28", and the trailing "00" asks for a reply of any
    ''' length. strLen counts characters, so it matches the hex data only while the encoding is one
    ''' byte per character.
    ''' </summary>
    Private Function WriteRecordWSNumTac(strLen As Integer, strData As String) As String
        On Error GoTo recover
        oErrorCode = ""
        Dim strLenHex As String
        Dim rtnRecord As String
        Dim rtnByte As Byte()
        strLenHex = Hex(strLen)
        strLenHex = strLenHex.PadLeft(2, "0")
        rtnByte = TransmitAPDUA("00E2" & "10" & "80" & strLenHex & strData & "00")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "WriteRecordSNumTac-TransmitAPDU Error"
            Return ""
        End If
        rtnRecord = HexByte.BytesToHex(rtnByte)
        Return (rtnRecord)
recover:
        oErrorCode = "WriteRecordSNumTac-Internal Error"
        Return WriteRecordWSNumTac
    End Function
    ''' <summary>
    ''' Reads the issuer file and walks it as tag-length-value items. Tag 1 fills Issuer, tag 2
    ''' fills Remark, and every other tag with a nonzero length goes into the next PBAccount slot.
    ''' It then copies the results to oIssueBank, oIssueRemark, oIssueRemark1 and oPBActNo.
    ''' </summary>
    Private Function ParseEF1001() As String
        On Error GoTo recover
        oErrorCode = ""
        Dim tmpData() As Byte
        Dim lenst As Integer
        Dim a, b, c As Long
        Dim x As Integer = 0
        Me.ICCEF1001.Issuer = ""
        ReDim Me.ICCEF1001.PBAccount(7)
        ReDim Me.ICCEF1001.Remark(29)
        For b = 0 To 7
            Me.ICCEF1001.PBAccount(b) = ""
        Next
        ' The 30 remark bytes start as &H40, so SRemark is always 60 hex digits and bytes the card
        ' does not send keep that value.
        For b = 0 To 29
            Me.ICCEF1001.Remark(b) = &H40
        Next
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "ParseEF1001-SelectAPID Error"
            Return ""
        End If
        tmpData = ReadAllRecordEFID("1001")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "ParseEF1001-ReadAllRecordEFID Error"
            Return ""
        End If
        ' The loop stops one short of the end so that the length byte at a + 1 is always in range.
        For a = 0 To UBound(tmpData) - 1
            Select Case tmpData(a)
                Case &H1    '發卡行代碼
                    lenst = tmpData(a + 1)
                    c = a + 2
                    For b = 0 To lenst - 1
                        Me.ICCEF1001.Issuer = Me.ICCEF1001.Issuer & Chr((tmpData(c + b)))
                    Next
                Case &H2    '備註
                    lenst = tmpData(a + 1)
                    ReDim wkByte(lenst - 1)
                    c = a + 2
                    For b = 0 To lenst - 1
                        Me.ICCEF1001.Remark(b) = tmpData(c + b)
                    Next
                Case Else
                    lenst = tmpData(a + 1)
                    If lenst <> 0 Then
                        ReDim wkByte(lenst - 1)
                        c = a + 2
                        For b = 0 To lenst - 1
                            Me.ICCEF1001.PBAccount(x) = Me.ICCEF1001.PBAccount(x) & Chr(tmpData(c + b))
                        Next
                        x = x + 1
                        Me.ICCEF1001.PBActCnt = x
                    End If
            End Select
            ' Together with the loop's own step of 1 this moves to the next tag. For example, tag
            ' 01 at a = 0 with length 3 puts the next tag at a = 5.
            a = a + lenst + 1
        Next
        Me.ICCEF1001.SRemark = HexByte.BytesToHex(Me.ICCEF1001.Remark)
        Me.ICCEF1001.IssueBank = Me.ICCEF1001.Issuer
        Me.oIssueBank = Me.ICCEF1001.IssueBank
        Me.oIssueRemark = Me.ICCEF1001.SRemark
        Me.oIssueRemark1 = unPack(Me.oIssueRemark)
        ' Runs of sixteen zeros are removed from each account, so a slot filled with zeros becomes
        ' empty.
        For a = 0 To UBound(Me.ICCEF1001.PBAccount)
            Me.oPBActNo(a) = Replace(Me.ICCEF1001.PBAccount(a), "0000000000000000", "")
        Next
        Return ""
recover:
        oErrorCode = "ParseEF1001-Internal Error"
        Return ParseEF1001
    End Function
    ''' <summary>
    ''' Reads the account file as tag-length-value items. Each item with a nonzero length goes into
    ''' the next TransActno slot whatever its tag, and the oTransActNo outputs are built from those
    ''' slots.
    ''' </summary>
    Private Function ParseEF1002() As String
        On Error GoTo recover
        oErrorCode = ""
        Dim tmpData() As Byte
        Dim lenst As Integer
        Dim a, b, c As Long
        Dim x As Integer = 0
        ReDim Me.ICCEF1002.TransActno(7)
        For b = 0 To 7
            Me.ICCEF1002.TransActno(b) = ""
        Next
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ParseEF1002 = "ParseEF1002 Error"
            oErrorCode = "ParseEF1002-SelectAPID Error"
            Return (ParseEF1002)
        End If
        tmpData = ReadAllRecordEFID("1002")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ParseEF1002 = "ParseEF1002 Error"
            oErrorCode = "ParseEF1002-ReadAllRecordEFID Error"
            Return (ParseEF1002)
        End If
        For a = 0 To UBound(tmpData) - 1
            If tmpData(a) = &H1 Then    '帳戶資料

            End If
            lenst = tmpData(a + 1)
            If lenst <> 0 Then
                ReDim wkByte(lenst - 1)
                c = a + 2
                For b = 0 To lenst - 1
                    Me.ICCEF1002.TransActno(x) = Me.ICCEF1002.TransActno(x) & Chr(tmpData(c + b))
                Next
                x = x + 1
                Me.ICCEF1002.TransActnoCnt = x
            End If
            a = a + lenst + 1
        Next
        ' Keeps the first three characters and everything from the ninth on, dropping characters 4
        ' to 8. For example, "ABCDEFGHIJ" becomes "ABCIJ". Runs of nineteen zeros are then
        ' removed.
        For a = 0 To UBound(Me.ICCEF1002.TransActno)
            Dim a0, b0, c0 As String
            a0 = ""
            b0 = Mid$(Me.ICCEF1002.TransActno(a), 1, 3)
            c0 = Mid$(Me.ICCEF1002.TransActno(a), 9)
            a0 = b0 & c0
            Me.oTransActNo(a) = Replace(a0, "0000000000000000000", "")
        Next
        Return ""
recover:
        oErrorCode = "ParseEF1002-Internal Error"
        Return ParseEF1002
    End Function
    ''' <summary>
    ''' Selects the application and the log file, then reads records 1 to 15 until one fails. In
    ''' each record a length byte at offset 2 gives Seqno, the next length byte gives TrxInfo, and a
    ''' two-byte big-endian length gives the Tac bytes, which are kept as hex.
    ''' </summary>
    Public Function ParseEF1080() As String
        On Error GoTo recover
        oErrorCode = ""
        Dim tmpdata0() As Byte
        Dim tmpdata1() As Byte
        Dim lenst As Integer
        Dim leny As Long
        Dim a, b As Long
        Dim c As Long
        Dim x As Integer = 0
        ' The arrays hold 16 entries but only indexes 0 to 14 are cleared and filled.
        ReDim Me.ICCEF1080.Seqno(15)
        ReDim Me.ICCEF1080.TrxInfo(15)
        ReDim Me.ICCEF1080.Tac(15)
        Me.ICCEF1080.Cnt = 0
        For a = 0 To 14
            Me.ICCEF1080.Seqno(a) = ""
            Me.ICCEF1080.TrxInfo(a) = ""
            Me.ICCEF1080.Tac(a) = ""
        Next
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ParseEF1080 = "ParseEF1080 Error"
            oErrorCode = "ParseEF1008-SelectAPID Error"
            Return (ParseEF1080)
        End If
        SelectEF("1080")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            ParseEF1080 = "ParseEF1080 Error"
            oErrorCode = "ParseEF1008-ReadAllRecordEFID Error"
            Return (ParseEF1080)
        End If
        For a = 0 To 14
            tmpdata0 = ReadRecord(a + 1)
            ' A failed read ends the scan without setting oErrorCode, so running out of records is
            ' not reported as an error.
            If ErrorCode <> 0 Or SW1 <> &H90 Then
                Exit For
            End If
            c = 2
            lenst = tmpdata0(c)
            ReDim tmpdata1(lenst - 1)
            For b = 0 To lenst - 1
                leny = c + b + 1
                tmpdata1(b) = tmpdata0(leny)
            Next
            Me.ICCEF1080.Seqno(a) = Encoding.Default.GetString(tmpdata1)
            c = c + lenst + 1
            lenst = tmpdata0(c)
            ReDim tmpdata1(lenst - 1)
            For b = 0 To lenst - 1
                leny = c + b + 1
                tmpdata1(b) = tmpdata0(leny)
            Next
            Me.ICCEF1080.TrxInfo(a) = Encoding.Default.GetString(tmpdata1)
            c = c + lenst + 1
            ' The TAC length takes two bytes, high byte first. For example, 01 04 gives 260, and
            ' the data starts two bytes after c.
            lenst = tmpdata0(c) * 256 + tmpdata0(c + 1)
            ReDim tmpdata1(lenst - 1)
            For b = 0 To lenst - 1
                leny = c + b + 2
                tmpdata1(b) = tmpdata0(leny)
            Next
            Me.ICCEF1080.Tac(a) = HexByte.BytesToHex(tmpdata1)
            x = x + 1
        Next
        Me.ICCEF1080.Cnt = x
        Return ""
recover:
        oErrorCode = "ParseEF1008-Internal Error"
        Return ParseEF1080
    End Function

    ''' <summary>
    ''' Builds a plain-text transaction string whose layout depends on itacAtmTrxNo, then selects
    ''' the application and verifies iPIN unless iCardType is "NO2". It sends the string's hex form
    ''' to the card and splits the hex reply into the ICCTAC and otac fields. It returns length plus
    ''' TAC, or "" with oErrorCode set.
    ''' </summary>
    Public Function GenerateTAC() As String
        On Error GoTo Exitit
        oErrorCode = ""
        Dim ip00 As Double = 0
        Dim iPAmt0, iPamt1, iPcode0, iPdate0, iTermUnit0, iHostTerm0, iPTermNo0, iPAtmTrxNo0, iPMac0, iPActno0 As String
        Dim iPactno1, iPStoreid0, iPtaxkind0, iPretstr0, iIDno0, iPtaxseqno0, iPnewValue As String
        iPamt0 = ""
        iPamt1 = ""
        iPcode0 = ""
        iPdate0 = ""
        iTermUnit0 = ""
        iHostTerm0 = ""
        iPTermNo0 = ""
        iPAtmTrxNo0 = ""
        iPMac0 = ""
        iPActno0 = ""
        iPactno1 = ""
        iPStoreid0 = ""
        iPtaxkind0 = ""
        iPretstr0 = ""
        iIDno0 = ""
        iPtaxseqno0 = ""
        ' The amount becomes whole cents. For example, "12.5" gives 1250, then "00000000001250"
        ' once padded to 14 digits. A value that is not numeric counts as 0.
        If IsNumeric(Me.itacTrxAmt) Then
            ip00 = Math.Round(Me.itacTrxAmt * 100)
        Else
            ip00 = 0
        End If
        iPamt0 = ip00
        If iPamt0 = "" Then
            iPamt0 = "0"
        End If
        iPamt1 = iPamt0.PadLeft(14, "0")
        If Me.itacHostTerm = "" Then
            Me.ICC_Term_Unit = Space(7)
            Me.ICC_Term_No = Space(6)
        End If
        iPTermNo0 = ""
        iPTermNo0 = Me.itacHostTerm
        iPdate0 = ""
        iPdate0 = Me.itacYYYYMMDDHHMMSS
        oYYYYMMDD = iPdate0
        iPMac0 = ""
        iPMac0 = Me.itacTermMac
        iPActno0 = ""
        iPActno0 = Me.itacPBActNo
        iPactno1 = ""
        iPactno1 = Mid$(Me.itacTransActno, 4, 16)
        If Me.itacStoreID = Nothing Then
            Me.itacStoreID = ""
        End If
        iPamt0 = Me.itacStoreID
        iPStoreid0 = iPamt0.PadLeft(30, "0")
        iPtaxkind0 = ""
        If Me.itacTaxKind = Nothing Then
            Me.itacTaxKind = ""
        End If
        iPamt0 = Me.itacTaxKind
        iPtaxkind0 = iPamt0.PadLeft(5, "0")
        iPretstr0 = ""
        ' An ID longer than 8 characters has its leading letter turned into digits by SetNewIDNo.
        ' A shorter one gets three spaces appended.
        If Len(Me.itacIDNo) > 8 Then
            iIDno0 = SetNewIDNo(Me.itacIDNo)
        Else
            iIDno0 = Me.itacIDNo & "   "
        End If
        iPtaxseqno0 = ""
        If Me.itacTaxSeqno = Nothing Then
            Me.itacTaxSeqno = ""
        End If
        iPnewValue = ""
        ' For tax kinds starting "15" the ID fills the 16-digit sequence field. Otherwise
        ' itacTaxSeqno does. Both are left-padded with zeros.
        If (Mid(Me.itacTaxKind, 1, 2) = "15") Then
            iPnewValue = iIDno0.PadLeft(16, "0")
        Else
            iPnewValue = Me.itacTaxSeqno
        End If
        iPtaxseqno0 = iPnewValue.PadLeft(16, "0")
        iPretstr0 = ""
        ' Only these six transaction numbers are known. Any other value sets an error before the
        ' card is touched. Case 02621 uses the fixed code "2510" instead of itacPCode.
        Select Case Me.itacAtmTrxNo
            Case "02621"
                iPretstr0 = iPretstr0 & "2510" & iPamt1 & iPTermNo0 & iPMac0 & iPdate0 & iPActno0
            Case "02622"
                iPretstr0 = iPretstr0 & itacPCode & iPamt1 & iPTermNo0 & iPMac0 & iPdate0 & iPactno1 & iPActno0
            Case "02623"
                iPretstr0 = iPretstr0 & itacPCode & iPamt1 & iPTermNo0 & iPMac0 & iPdate0 & iPtaxkind0 & iPActno0 & iPtaxseqno0
            Case "02624"
                iPretstr0 = iPretstr0 & itacPCode & iPamt1 & iPTermNo0 & iPMac0 & iPdate0 & iPActno0
            Case "02670"
                If itacPCode = "2590" Or itacPCode = "2591" Then
                    iPretstr0 = iPretstr0 & itacPCode & iPActno0 & iPMac0 & iPActno0
                Else
                    iPretstr0 = iPretstr0 & itacPCode & iPMac0 & iPActno0
                End If
            Case "02672"
                If itacPCode = "2590" Or itacPCode = "2591" Then
                    iPretstr0 = iPretstr0 & itacPCode & iPActno0 & iPMac0 & iPActno0
                Else
                    iPretstr0 = iPretstr0 & itacPCode & iPMac0 & iPActno0
                End If
            Case Else
                oErrorCode = "GenerateTAC-Tac AtmTrxNo Error"
                Return ""
        End Select
        Dim tmpStr0, tmpStr1, tmpStr2 As String
        tmpStr0 = ""
        tmpStr0 = HexByte.BytesToHex(System.Text.Encoding.Default.GetBytes(iPretstr0))
        SelectAPID()
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "GenerateTAC-SelectAPID Error"
            Return ""
        End If
        ' For the "NO2" type no PIN is sent, and the oErrorCode test below then sees only the
        ' cleared value from SelectAPID.
        If iCardType <> "NO2" Then
            VerifyPIN(Me.iPIN)
        End If
        If Len(oErrorCode) > 0 Then
            oErrorCode = "GenerateTAC-TAC VerifyPIN Error"
            Return ""
        End If
        tmpStr1 = ""
        tmpStr1 = WriteRecordWSNumTac(Len(iPretstr0), tmpStr0)
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "GenerateTAC-WriteRecordSNumTac Error=" & ErrorCode & "/" & SW1
            Return ""
        End If
        ' The reply is read as hex text: digits 1-2 as Slen, digits 3-18 (8 bytes) as the
        ' sequence, and digits 19-22 as a length read as a decimal number. A hex digit A-F in
        ' those numeric fields makes CInt fail and jumps to Exitit.
        Me.ICCTAC.Slen = CInt(Mid$(tmpStr1, 1, 2))
        ICCTAC.TrxSeqHex = Mid$(tmpStr1, 3, 16)
        Dim temStr2 As String
        temStr2 = ""
        temStr2 = Mid$(tmpStr1, 3, 16)
        temStr2 = System.Text.Encoding.Default.GetString(HexToBytes(temStr2))
        ICCTAC.TrxSeqDec = temStr2
        tmpStr0 = ""
        tmpStr0 = Mid$(tmpStr1, 19, 4)
        Me.ICCTAC.tlength = CInt(tmpStr0)
        ' Tlen is that length plus 2, written as four hex digits. For example, "0016" gives 16,
        ' then 18, then "0012". Tac is Tlen followed by the reply from digit 23 on.
        tmpStr0 = Hex(CInt(tmpStr0) + 2)
        tmpStr2 = ""
        tmpStr2 = tmpStr0.PadLeft(4, "0")
        Me.ICCTAC.Tlen = tmpStr2
        Me.ICCTAC.Tac = tmpStr2 & Mid$(tmpStr1, 23)
        Me.ICCTAC.Tac2 = Mid$(tmpStr1, 23)
        Me.otacSlen = Me.ICCTAC.Slen
        Me.otacLength = Me.ICCTAC.tlength
        Me.otacTrxSeqHex = Me.ICCTAC.TrxSeqHex
        Me.otacTrxSeqDec = Me.ICCTAC.TrxSeqDec
        Me.otacTLenTac = Me.ICCTAC.TLenTac
        Me.otacTlen = Me.ICCTAC.Tlen
        Me.otacTac = Me.ICCTAC.Tac
        Me.otacTac2 = Me.ICCTAC.Tac2
        ' otacTac3 gives the TAC hex digits through unPack, with A-F turned into ":" to "?".
        Me.otacTac3 = unPack(Me.otacTac2)
        Return (Me.ICCTAC.Tac)
Exitit:
        oErrorCode = "GenerateTAC-Internal Error"
        Return GenerateTAC
    End Function
    ''' <summary>
    ''' Selects the card application by its fixed identifier. Nearly every card operation calls this
    ''' first, and callers test SW1 afterwards because this method does not.
    ''' </summary>
    Public Function SelectAPID() As String
        On Error GoTo recover
        oErrorCode = ""
        TransmitAPDUA("00A4" & "040008" & "A00000017295000100")
        Return ""
recover:
        oErrorCode = "SelectAPIDC-Internal Error"
        Return SelectAPID
    End Function
    ''' <summary>
    ''' Sends iC4AuthCode, as hex, after a header whose length byte 08 expects 8 bytes. The card's
    ''' answer shows only in ErrorCode, SW1 and SW2.
    ''' </summary>
    Public Function TermAuthC4() As String
        On Error GoTo recover
        oErrorCode = ""
        TransmitAPDUA("0082" & "002008" & iC4AuthCode)
        Return ""
recover:
        oErrorCode = "TermAuthC4-Internal Error"
        Return TermAuthC4
    End Function
    ''' <summary>
    ''' Writes up to eight account strings from iTransActNo, split on "~", to records 1 to 8 of file
    ''' 1002 in the current application. Exactly eight parts are required (seven separators). Empty
    ''' parts are skipped and leave that record as it was.
    ''' </summary>
    Public Function UpdateEF1002() As String
        On Error GoTo recover
        oErrorCode = ""
        Dim tmpStr() As String
        If Len(iTransActNo) = 0 Then
            oErrorCode = "UpdateEF1002-No iTransActNo"
            Return ""
        End If
        tmpStr = Split(iTransActNo, "~")
        If UBound(tmpStr) <> 7 Then
            oErrorCode = "UpdateEF1002-Max 8 TransActNo"
            Return ""
        End If
        SelectEF("1002")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "UpdateEF1002-SelectEF1002 Error"
            Return ""
        End If
        For ii As Integer = 0 To UBound(tmpStr)
            If Len(tmpStr(ii)) <> 0 Then
                Dim ttdata As String
                ttdata = HexByte.BytesToHex(System.Text.Encoding.Default.GetBytes(tmpStr(ii)))
                ' Each record is written with length &H18, so each part should encode to 24 bytes.
                ' The loop stops at the first failed record, and records already written stay
                ' changed.
                UpdateRecord(ii + 1, &H18, ttdata)
                If Len(oErrorCode) Then
                    Return ""
                End If
            End If
        Next
        Return ""
recover:
        oErrorCode = "UpdateEF1002-Internal Error"
        Return UpdateEF1002
    End Function
    ''' <summary>
    ''' Writes iOpenDate to record 1 of file 0002 with a 4-byte length. The value is sent as-is as
    ''' hex, so it must be 8 hex digits. A failed write shows only in oErrorCode.
    ''' </summary>
    Public Function UpdateEF0002() As String
        On Error GoTo recover
        oErrorCode = ""
        If Len(iOpenDate) = 0 Then
            oErrorCode = "UpdateEF0002-No OpenDate"
            Return ""
        End If
        SelectEF("0002")
        If ErrorCode <> 0 Or SW1 <> &H90 Then
            oErrorCode = "UpdateEF0002-SelectEF1002 Error"
            Return ""
        End If
        UpdateRecord(1, 4, iOpenDate)
        If Len(oErrorCode) Then

        End If
        Return ""
recover:
        oErrorCode = "UpdateEF0002-Internal Error"
        Return UpdateEF0002
    End Function
    ''' <summary>
    ''' Reads record iRecNo of file 0002 from the current application and drops the first four hex
    ''' digits (two bytes) of the reply. For example, "0204AABBCCDD" gives "AABBCCDD".
    ''' </summary>
    Public Function ReadEF0002(iRecNo As Integer) As String
        oErrorCode = ""
        Dim tmpBuffer() As Byte
        Dim rtnData As String
        tmpBuffer = ReadRecordEFID("0002", iRecNo)
        If Len(oErrorCode) Then
            Return ""
        End If
        rtnData = Mid$(HexByte.BytesToHex(tmpBuffer), 5)
        Return rtnData
    End Function

    ''' <summary>
    ''' Maps each hex digit to one character: 0-9 stay the same, A to F become ":" to "?". For
    ''' example, "3A" gives "3:". Only upper-case digits match.
    ''' </summary>
    Public Function unPack(iOldHex As String) As String
        Dim unPackstr, iOldHex0, Bin1 As String
        Dim i As Integer
        Dim OneChar As String = ""
        unPackstr = ""
        iOldHex0 = iOldHex
        For i = 1 To Len(iOldHex0)
            Bin1 = Mid(iOldHex0, i, 1)
            Select Case Bin1
                Case "0"
                    OneChar = "0"
                Case "1"
                    OneChar = "1"
                Case "2"
                    OneChar = "2"
                Case "3"
                    OneChar = "3"
                Case "4"
                    OneChar = "4"
                Case "5"
                    OneChar = "5"
                Case "6"
                    OneChar = "6"
                Case "7"
                    OneChar = "7"
                Case "8"
                    OneChar = "8"
                Case "9"
                    OneChar = "9"
                Case "A"
                    OneChar = ":"
                Case "B"
                    OneChar = ";"
                Case "C"
                    OneChar = "<"
                Case "D"
                    OneChar = "="
                Case "E"
                    OneChar = ">"
                Case "F"
                    OneChar = "?"
            End Select
            unPackstr = unPackstr & OneChar
        Next
        Return (unPackstr)
    End Function
    ''' <summary>
    ''' The reverse of unPack: 0-9 stay the same, ":" to "?" become A to F. For example, "3:" gives
    ''' "3A".
    ''' </summary>
    Public Function Pack(iOldHex As String) As String
        Dim packstr, iOldHex0, Bin1 As String
        Dim i As Integer
        Dim OneChar As String = ""
        packstr = ""
        iOldHex0 = iOldHex
        For i = 1 To Len(iOldHex0)
            Bin1 = Mid(iOldHex0, i, 1)
            Select Case Bin1
                Case "0"
                    OneChar = "0"
                Case "1"
                    OneChar = "1"
                Case "2"
                    OneChar = "2"
                Case "3"
                    OneChar = "3"
                Case "4"
                    OneChar = "4"
                Case "5"
                    OneChar = "5"
                Case "6"
                    OneChar = "6"
                Case "7"
                    OneChar = "7"
                Case "8"
                    OneChar = "8"
                Case "9"
                    OneChar = "9"
                Case ":"
                    OneChar = "A"
                Case ";"
                    OneChar = "B"
                Case "<"
                    OneChar = "C"
                Case "="
                    OneChar = "D"
                Case ">"
                    OneChar = "E"
                Case "?"
                    OneChar = "F"
            End Select
            packstr = packstr & OneChar
        Next
        Return (packstr)
    End Function
    ''' <summary>
    ''' Turns a leading letter into a two-digit code and keeps up to nine following characters. For
    ''' example, "A123456789" gives "10123456789". A first character not in the table returns the
    ''' input unchanged.
    ''' </summary>
    Private Function SetNewIDNo(wIDNo As String)
        Dim sIDNo As String
        sIDNo = wIDNo
        SetNewIDNo = sIDNo
        Dim StrAlpha As String
        Dim StrNumber As String
        StrAlpha = Mid(sIDNo, 1, 1)
        StrNumber = Mid(sIDNo, 2, 9)
        Select Case StrAlpha
            Case "A"
                SetNewIDNo = "10" & StrNumber
            Case "B"
                SetNewIDNo = "11" & StrNumber
            Case "C"
                SetNewIDNo = "12" & StrNumber
            Case "D"
                SetNewIDNo = "13" & StrNumber
            Case "E"
                SetNewIDNo = "14" & StrNumber
            Case "F"
                SetNewIDNo = "15" & StrNumber
            Case "G"
                SetNewIDNo = "16" & StrNumber
            Case "H"
                SetNewIDNo = "17" & StrNumber
            Case "J"
                SetNewIDNo = "18" & StrNumber
            Case "K"
                SetNewIDNo = "19" & StrNumber
            Case "L"
                SetNewIDNo = "20" & StrNumber
            Case "M"
                SetNewIDNo = "21" & StrNumber
            Case "N"
                SetNewIDNo = "22" & StrNumber
            Case "P"
                SetNewIDNo = "23" & StrNumber
            Case "Q"
                SetNewIDNo = "24" & StrNumber
            Case "R"
                SetNewIDNo = "25" & StrNumber
            Case "S"
                SetNewIDNo = "26" & StrNumber
            Case "T"
                SetNewIDNo = "27" & StrNumber
            Case "U"
                SetNewIDNo = "28" & StrNumber
            Case "V"
                SetNewIDNo = "29" & StrNumber
            Case "X"
                SetNewIDNo = "30" & StrNumber
            Case "Y"
                SetNewIDNo = "31" & StrNumber
            Case "W"
                SetNewIDNo = "32" & StrNumber
            Case "Z"
                SetNewIDNo = "33" & StrNumber
            Case "I"
                SetNewIDNo = "34" & StrNumber
            Case "O"
                SetNewIDNo = "35" & StrNumber
        End Select
    End Function

End Class

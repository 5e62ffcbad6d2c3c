Option Strict Off
Option Explicit On


Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Security.Cryptography.X509Certificates

Namespace CertService
''' <summary>
''' Wraps CryptoAPI certificate calls and the .NET X509Store behind ICertService. Stores and
''' certificate contexts pass in and out as raw handles. Encrypt, decrypt and sign results land in
''' fields that are read back through the properties. A failure is reported by a False, zero or
''' empty return, with text in mErrorCode. Native buffers are pinned through VarPtr and released by
''' FreePins, and that pin list lives in a field. Because of this shared per-call state, calls on
''' one instance must not overlap.
''' </summary>
Public Class clsCert
    Implements ICertService

    ''' <summary>
    ''' PROV_RSA_FULL is the provider type that every CryptAcquireContextA call in this class
    ''' passes.
    ''' </summary>
    Private Const PROV_RSA_FULL As Integer = 1     'CSP 类型
    Private Const MS_DEF_PROV As String = "Microsoft Base Cryptographic Provider v1.0"  '使用一个基于标准算法的 CSP 实现
    Private Const MS_ENHANCE_PROV As String = "Microsoft Enhanced Cryptographic Provider v1.0" '使用一个防御性较强的可提供 40 位加密的 CSP 实现
    Private Const MS_STRONG_PROV As String = "Microsoft Strong Cryptographic Provider" '使用一个防御性较强的可提供 128 位加密的 CSP 实现

    ' Provider types
    Private Const PROV_RSA_SCHANNEL As Long = 12  'used for RSA encryption
    ' Provider names
    Private Const MS_DEF_RSA_SCHANNEL_PROV As String = "Microsoft RSA Schannel Cryptographic Provider"

    Private Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000
    Private Const CRYPT_NEWKEYSET = &H8
    Private Const CRYPT_DELETEKEYSET As Integer = &H10&
    Private Const CRYPT_MACHINE_KEYSET As Integer = &H20
    ''' <summary>
    ''' Name of the key container that EncryptMessage opens or creates, and then removes through
    ''' DeleteKeyContainer on both its success and failure paths.
    ''' </summary>
    Private m_KeyContainer As String = "Cert"
    ''' <summary>
    ''' m_KEYSETm opens an existing machine-level container. m_KEYSET adds CRYPT_NEWKEYSET to create
    ''' one, which is the fallback when opening fails. m_KEYSETd adds CRYPT_DELETEKEYSET, which
    ''' makes CryptAcquireContextA destroy the container rather than hand back a working context.
    ''' </summary>
    Private m_KEYSETm As Integer = CRYPT_MACHINE_KEYSET
    Private m_KEYSET As Integer = CRYPT_MACHINE_KEYSET Or CRYPT_NEWKEYSET
    Private m_KEYSETd As Integer = CRYPT_MACHINE_KEYSET Or CRYPT_DELETEKEYSET
    ''' <summary>
    ''' Provider name for CryptAcquireContextA. It is left as Nothing, which marshals as a null
    ''' pointer, so the API uses the default provider of the PROV_RSA_FULL type.
    ''' </summary>
    Private m_CSP As String = Nothing
    '--- CRYPT_DECODE_MSG_TYPE -----------
    'dwMsgEncodingType FLAG
    Private Const X509_ASN_ENCODING As Long = &H1
    ''' <summary>
    ''' The find and message calls add X509_ASN_ENCODING and PKCS_7_ASN_ENCODING together.
    ''' OpenMemoryStore passes X509_ASN_ENCODING alone.
    ''' </summary>
    Private Const PKCS_7_ASN_ENCODING As Long = &H10000
    'dwFindType FLAG
    Private Const CERT_FIND_ANY As Integer = 0
    Private Const CERT_FIND_EXISTING As Integer = 13 * 65536
    Private Const CERT_FIND_ISSUER_OF As Integer = 12 * 65536
    Private Const CERT_FIND_ISSUER_STR As Integer = 7 * 65536 + 4
    Private Const CERT_FIND_KEY_SPEC As Integer = 9 * 65536
    Private Const CERT_FIND_PROPERTY As Integer = 5 * 65536
    ''' <summary>
    ''' FindCert and GetSignCert search with this find type, passing the text to look for as
    ''' pvFindPara; the store returns the first certificate whose subject name contains that text.
    ''' </summary>
    Private Const CERT_FIND_SUBJECT_STR As Integer = 7 * 65536 + 7

    Private Const CERT_CLOSE_STORE_CHECK_FLAG As Integer = &H2
    ''' <summary>
    ''' CloseStore passes this force flag, which frees every context still obtained from the store,
    ''' so handles found in it must not be used after CloseStore.
    ''' </summary>
    Private Const CERT_CLOSE_STORE_FORCE_FLAG As Integer = &H1

    ''' <summary>
    ''' Add disposition used by AddContextToStore and SetCertSerialToStore: a matching certificate
    ''' already in the store is replaced instead of the add failing.
    ''' </summary>
    Private Const CERT_STORE_ADD_REPLACE_EXISTING As Integer = &H3

    ''' <summary>
    ''' Context-type mask for CertAddSerializedElementToStore, limiting the accepted serialized
    ''' element to a certificate.
    ''' </summary>
    Private Const CERT_STORE_CERTIFICATE_CONTEXT_FLAG As Integer = 2

    ''' <summary>
    ''' SignMessage uses this SHA-256 OID as its hash algorithm; EncryptMessage uses the AES-256-CBC
    ''' OID on the next line as its content cipher.
    ''' </summary>
    Private Const szOID_NIST_sha256 As String = "2.16.840.1.101.3.4.2.1"
    Private Const szOID_NIST_AES256_CBC As String = "2.16.840.1.101.3.4.1.42"
    Private Const ERROR_MORE_DATA As Long = 234&
    Private Const CRYPT_E_NO_KEY_PROPERTY As Long = &H8009200B
    ''' <summary>
    ''' Makes PFXExportCertStoreEx include private keys in the exported blob.
    ''' </summary>
    Private Const EXPORT_PRIVATE_KEYS = &H4
    ''' <summary>
    ''' Predefined store-provider identifiers are small integers passed in the pointer-typed
    ''' lpszStoreProvider argument of CertOpenStore.
    ''' </summary>
    Private Const CERT_STORE_PROV_MEMORY = &H2
    Private Const CERT_STORE_PROV_SYSTEM = &HA

    Private Const CERT_STORE_PROV_SMART_CARD = &HF
    Private Const CERT_STORE_DELETE_FLAG = &H10
    ''' <summary>
    ''' RemoveStore adds CERT_STORE_DELETE_FLAG to this location so CertUnregisterSystemStore
    ''' deletes the current-user store rather than only unregistering it.
    ''' </summary>
    Private Const CERT_SYSTEM_STORE_CURRENT_USER As Integer = &H10000

    ''' <summary>
    ''' Managed mirror of the native certificate context layout; the methods of this class pass
    ''' contexts only as bare handles.
    ''' </summary>
    Structure CERT_CONTEXT
        Dim dwCertEncodingType As Integer
        Dim pbCertEncoded As IntPtr
        Dim cbCertEncoded As Integer
        Dim pCertInfo As IntPtr
        Dim hCertStore As IntPtr
    End Structure

    'CERT_EXTENSION structure
    Structure CERT_EXTENSION
        Dim pszObjId As IntPtr
        Dim fCritical As Boolean
        Dim Value As CRYPT_INTEGER_BLOB
    End Structure

    'CERT_INFO structure
    Structure CERT_INFO
        Dim dwVersion As Integer
        Dim SerialNumber As CRYPT_INTEGER_BLOB
        Dim SignatureAlgorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim Issuer As CRYPT_INTEGER_BLOB
        Dim NotBefore As FILETIME
        Dim NotAfter As FILETIME
        Dim Subject As CRYPT_INTEGER_BLOB
        Dim SubjectPublicKeyInfo As CERT_PUBLIC_KEY_INFO
        Dim IssuerUniqueId As CRYPT_BIT_BLOB
        Dim SubjectUniqueId As CRYPT_BIT_BLOB
        Dim cExtension As Integer
        Dim rgExtension As CERT_EXTENSION

    End Structure


    'CERT_PUBLIC_KEY_INFO structure
    Structure CERT_PUBLIC_KEY_INFO
        Dim Algorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim PublicKey As CRYPT_BIT_BLOB
    End Structure

    'CRYPT_ALGORITHM_IDENTIFIER structure
    Structure CRYPT_ALGORITHM_IDENTIFIER
        Dim pszObjId As String
        Dim Parameters As CRYPT_INTEGER_BLOB
    End Structure

    'CRYPT_BIT_BLOB structure
    Structure CRYPT_BIT_BLOB
        Dim cbData As Integer
        Dim pbData As IntPtr
        Dim cUnusedBits As Integer
    End Structure

    '加密编码头结构
    Structure CRYPT_DATA_BLOB
        ''' <summary>
        ''' Length-plus-pointer blob handed to the PFX functions. pbData holds an address from
        ''' VarPtr, so the bytes stay fixed in memory only until FreePins runs.
        ''' </summary>
        Dim cbData As Integer
        Dim pbData As IntPtr
    End Structure
    Structure CRYPT_DATA_BLOB_B
        Dim cbData As Integer
        Dim pbData As Byte()
    End Structure

    'CRYPT_DECRYPT_MESSAGE_PARA structure
    'used in CryptDecryptMessage to store the application parameter
    Structure CRYPT_DECRYPT_MESSAGE_PARA
        ''' <summary>
        ''' cbSize is filled with Marshal.SizeOf of the whole structure just before the call, as
        ''' DecryptMessage does; the API reads it to check the layout it was given.
        ''' </summary>
        Dim cbSize As Integer
        Dim dwMsgAndCertEncodingType As Integer
        Dim cCertStore As Integer
        Dim rghCertStore As IntPtr
        Dim dwFlags As Integer
    End Structure


    'CRYPT_ENCRYPT_MESSAGE_PARA structure
    'used in CryptEncryptMessage to store the application parameter
    Structure CRYPT_ENCRYPT_MESSAGE_PARA
        ''' <summary>
        ''' EncryptMessage fills this structure and sets cbSize last from Marshal.SizeOf; unset
        ''' fields stay zero, meaning no auxiliary info and no flags.
        ''' </summary>
        Dim cbSize As Integer
        Dim dwMsgEncodingType As Integer
        Dim hCryptProv As Integer
        Dim ContentEncryptionAlgorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim pvEncryptionAuxInfo As Integer
        Dim dwFlags As Integer
        Dim dwInnerContentType As Integer
    End Structure

    Structure CRYPT_INTEGER_BLOB
        Dim cbData As Integer
        Dim pbData As Integer
    End Structure


    'CRYPT_KEY_PROV_INFO structure

    Structure CRYPT_KEY_PROV_INFO
        Dim pwszContainerName As Long
        Dim pwszProvName As Long
        Dim dwProvType As Long
        Dim dwFlags As Long
        Dim cProvParam As Long
        Dim rgProvParam As Long
        Dim dwKeySpec As Long
    End Structure

    'CRYPT_SIGN_MESSAGE_PARA
    'used in CryptSignMessage to store the application parameters
    Structure CRYPT_SIGN_MESSAGE_PARA
        ''' <summary>
        ''' SignMessage fills this structure; the rgpMsgCert field carries the address of a pinned
        ''' one-element array holding the signing context, so the signer certificate travels inside
        ''' the signed message.
        ''' </summary>
        Dim cbSize As Integer
        Dim dwMsgEncodingType As Integer
        Dim pSigningCert As Integer
        Dim HashAlgorithm As CRYPT_ALGORITHM_IDENTIFIER
        Dim pvHashAuxInfo As Integer
        Dim cMsgCert As Integer
        Dim rgpMsgCert As Integer
        Dim cMsgCrl As Integer
        Dim rgpMsgCrl As Integer
        Dim cAuthAttr As Integer
        Dim rgAuthAttr As Integer
        Dim cUnauthAttr As Integer
        Dim rgUnauthAttr As Integer
        Dim dwFlags As Integer
        Dim dwInnerContentType As Integer
    End Structure

    'CRYPT_VERIFY_MESSAGE_PARA
    Structure CRYPT_VERIFY_MESSAGE_PARA
        ''' <summary>
        ''' With pfnGetSignerCertificate and pvGetArg left at zero, CryptVerifyMessageSignature
        ''' looks for the signer among the certificates carried in the signed message itself.
        ''' </summary>
        Dim cbSize As Integer
        Dim dwMsgAndCertEncodingType As Integer
        Dim hCryptProv As IntPtr
        Dim pfnGetSignerCertificate As IntPtr
        Dim pvGetArg As IntPtr
    End Structure

    Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    '--- Declarations ---------------------
    Private Declare Function CryptAcquireContextA Lib "Advapi32.dll" _
    (ByRef hProv As IntPtr, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal pszContainer As String, _
    <MarshalAs(UnmanagedType.LPStr)> ByVal pszProvider As String, _
    ByVal dwProvType As Integer, _
    ByVal dwFlags As Integer) As Boolean

    ''' <summary>
    ''' RemoveStore calls this with a pinned pointer to the store name after emptying the store.
    ''' </summary>
    Private Declare Function CertUnregisterSystemStore Lib "Crypt32.dll" (ByVal pvSystemStore As IntPtr, ByVal dwFlags As Integer) As Boolean


    ''' <summary>
    ''' OpenMemoryStore calls this with the memory-provider identifier and no parameter.
    ''' </summary>
    Private Declare Function CertOpenStore Lib "Crypt32.dll" _
    (ByVal lpszStoreProvider As IntPtr, _
    ByVal dwMsgAndCertEncodingType As Integer, _
    ByVal hCryptProv As IntPtr, _
    ByVal dwFlags As Integer, _
    ByVal pvPara As IntPtr) As IntPtr

    Private Declare Function CryptReleaseContext Lib "Advapi32.dll" _
        (ByVal hProv As IntPtr, ByVal dwFlags As Integer) As Boolean


    ''' <summary>
    ''' Returns the store handle as Long. VBByRefStr marshals the store name as an ANSI string
    ''' passed by reference, so callers can hand over a plain String.
    ''' </summary>
    Private Declare Function CertOpenSystemStoreA Lib "Crypt32.dll" (ByVal hProv As IntPtr, _
      <MarshalAs(UnmanagedType.VBByRefStr)> ByRef szSubsystemProtocol As String) As Long

    Private Declare Function CertCloseStore Lib "Crypt32.dll" _
        (ByVal hCertStore As IntPtr, _
        ByVal dwFlags As Integer) As Long

    ''' <summary>
    ''' pvFindPara takes the search text as an ANSI string for CERT_FIND_SUBJECT_STR. A zero
    ''' pPrevCertContext starts the search at the first certificate. The returned context belongs to
    ''' the caller, who releases it with CertFreeCertificateContext.
    ''' </summary>
    Public Declare Function CertFindCertificateInStore Lib "Crypt32.dll" _
    (ByVal hCertStore As IntPtr, _
    ByVal dwCertEncodingType As Integer, _
    ByVal dwFindFlags As Integer, _
    ByVal dwFindType As Integer,
    <MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvFindPara As String, _
    ByVal pPrevCertContext As IntPtr) As IntPtr

    ''' <summary>
    ''' Releases one reference to a context returned by find or duplicate calls.
    ''' </summary>
    Public Declare Function CertFreeCertificateContext Lib "Crypt32.dll" (ByVal hCertContext As IntPtr) As Long

    ''' <summary>
    ''' Writes a certificate together with its stored properties as one serialized element.
    ''' GetCertSerialFromContext first calls it with no buffer to learn the size, then again with a
    ''' buffer of that size.
    ''' </summary>
    Public Declare Function CertSerializeCertificateStoreElement Lib "Crypt32.dll" (ByVal pCertContext As Long, ByVal dwFlags As Long, ByVal pbElement() As Byte, ByRef pcbElement As Long) As Long
    ' Encode
    Public Declare Function CryptEncryptMessage Lib "Crypt32.DLL" _
    (ByVal pEncryptPara As CRYPT_ENCRYPT_MESSAGE_PARA, ByVal cRecipientCert As Integer, _
    ByRef rgpRecipientCert As IntPtr, ByVal pbToBeEncrypted As Byte(), ByVal cbToBeEncrypted As Integer, _
    ByVal pbEncryptedBlob As Byte(), ByRef pcbEncryptedBlob As Integer) _
    As Long

    ' DeEncode

    Public Declare Function CryptDecryptMessage Lib "Crypt32.DLL" _
    (ByVal pDecryptPara As CRYPT_DECRYPT_MESSAGE_PARA, ByVal pbEncryptedBlob As Byte(), _
    ByVal cbEncryptedBlob As Integer, ByVal pbDecrypted As Byte(), _
    ByVal pcbDecrypted As Integer, ByVal ppXchgCert As IntPtr) As Long
    ''' <summary>
    ''' Alias of the same export, declared with pcbDecrypted ByRef so the needed or written length
    ''' comes back to the caller; DecryptMessage uses this form for its size-then-data calls.
    ''' </summary>
    Public Declare Function CryptDecryptMessageA Lib "Crypt32.DLL" Alias "CryptDecryptMessage" _
     (ByVal pDecryptPara As CRYPT_DECRYPT_MESSAGE_PARA, ByVal pbEncryptedBlob As Byte(), _
     ByVal cbEncryptedBlob As Integer, ByVal pbDecrypted As Byte(),  _
       ByRef pcbDecrypted As Integer, ByVal ppXchgCert As IntPtr) As Long



    ' Sign

    Public Declare Function CryptSignMessage Lib "Crypt32.dll" _
    (ByVal pSignPara As CRYPT_SIGN_MESSAGE_PARA, ByVal fDetachedSignature As Integer, _
    ByVal cToBeSigned As Integer, ByVal rgpbToBeSigned As Byte(), ByVal rgcbToBeSigned As Integer, _
    ByVal pbSignedBlob As Byte(),  _
        ByRef pcbSignedBlob As Integer) As Long

    ' Verify Sign
    Public Declare Function CryptVerifyMessageSignature Lib "Crypt32.dll" _
    (ByVal pVerifyPara As CRYPT_VERIFY_MESSAGE_PARA, ByVal dwSignerIndex As Integer, _
    ByVal pbSignedBlob As Byte(), ByVal cbSignedBlob As Integer, ByVal pbDecoded As Byte(), _
    ByRef pcbDecoded As Integer, ByVal ppSignerCert As IntPtr) _
    As Long

    ' Import and Export Pfx
    Public Declare Function PFXIsPFXBlob Lib "Crypt32.dll" (ByRef pPfx As CRYPT_DATA_BLOB) As Long

    ''' <summary>
    ''' The password goes in as an address produced by VarPtr, pinned until the calling method runs
    ''' FreePins.
    ''' </summary>
    Public Declare Function PFXVerifyPassword Lib "Crypt32.dll" (ByRef pPfx As CRYPT_DATA_BLOB, ByVal szPassword As Long, ByVal dwFlags As Integer) As Long

    ''' <summary>
    ''' Returns the handle of a new store holding the imported certificates, typed as Long; zero
    ''' means the import failed.
    ''' </summary>
    Public Declare Function PFXImportCertStore Lib "Crypt32.dll" (ByRef pPfx As CRYPT_DATA_BLOB, ByVal szPassword As IntPtr, ByVal dwFlags As IntPtr) As Long

    ''' <summary>
    ''' Called twice by ExportPFXCert: first with a null pbData so pPFX.cbData receives the needed
    ''' size, then with a buffer of that size.
    ''' </summary>
    Public Declare Function PFXExportCertStoreEx Lib "Crypt32.dll" _
        (ByVal hStore As IntPtr, ByRef pPFX As CRYPT_DATA_BLOB, _
        ByVal szPassword As Long, ByVal pvPara As IntPtr, ByVal dwFlags As Integer) As Long

    ''' <summary>
    ''' The last argument is an out-pointer for a context to the added copy; passing zero asks for
    ''' none.
    ''' </summary>
    Public Declare Function CertAddCertificateContextToStore Lib "Crypt32.dll" _
        (ByVal hCertStore As IntPtr, _
        ByVal pCertContext As IntPtr, _
        ByVal dwAddDisposition As Integer, _
        ByVal ppStoreContext As IntPtr) As Boolean


    ''' <summary>
    ''' The API releases the passed context whether or not the delete succeeds, so the caller must
    ''' not free or reuse that handle afterwards.
    ''' </summary>
    Public Declare Function CertDeleteCertificateFromStore Lib "Crypt32.dll" _
        (ByVal pCertContext As IntPtr) As Boolean

    ''' <summary>
    ''' Adds a reference to the same context, so each duplicate needs its own
    ''' CertFreeCertificateContext.
    ''' </summary>
    Public Declare Function CertDuplicateCertificateContext Lib "Crypt32.dll" _
        (ByVal pCertContext As IntPtr) As IntPtr

    ''' <summary>
    ''' SetCertSerialToStore uses this to turn a serialized element from
    ''' CertSerializeCertificateStoreElement back into a certificate in a store.
    ''' </summary>
    Public Declare Function CertAddSerializedElementToStore Lib "Crypt32.dll" _
        (ByVal hCertStore As IntPtr, _
        ByVal pbElement() As Byte, _
        ByVal cbElement As Integer, _
        ByVal dwAddDisposition As Integer, _
        ByVal dwFlags As Integer, _
        ByVal dwContextTypeFlags As Integer, _
        ByVal pdwContextType As IntPtr, _
        ByVal ppvContext As IntPtr) As Boolean

    Private mErrorMsg As String
    ''' <summary>
    ''' Prefix most methods put in front of their error text; it is set at method entry, so it names
    ''' the method that failed.
    ''' </summary>
    Private mRoutine As String
    ''' <summary>
    ''' Last store handle opened by OpenStore, OpenMemoryStore or GetSignCert, exposed through
    ''' oCertStore. The class never closes it by itself, so the caller passes it to CloseStore.
    ''' </summary>
    Private mCertStore As Long
    ''' <summary>
    ''' Context found by GetSignCert, exposed through oCertContext for EncryptMessage or
    ''' SignMessage.
    ''' </summary>
    Private mCertContext As Long
    ''' <summary>
    ''' Upper-case hex of the last enveloped message; EncryptMessage clears it on entry, so a failed
    ''' call leaves it empty.
    ''' </summary>
    Private mEncryptMessage As String
    ''' <summary>
    ''' Text recovered by the last successful DecryptMessage; cleared on entry.
    ''' </summary>
    Private mDecryptMessage As String
    ''' <summary>
    ''' Upper-case hex of the last signed message from SignMessage; cleared on entry.
    ''' </summary>
    Private mSignMessage As String
    ''' <summary>
    ''' Empty after a successful call of most methods and holding the failure text otherwise;
    ''' callers read it through oErrorCode right after a False, zero or empty return.
    ''' </summary>
    Private mErrorCode As String
    ''' <summary>
    ''' Context pointer shared by FindCert and GetSignCert; each call overwrites it.
    ''' </summary>
    Private hCertCtxPtr As Long
    ''' <summary>
    ''' Handles pinned by VarPtr during the current call. FreePins releases them, so any native call
    ''' that uses a pinned address must run before FreePins.
    ''' </summary>
    Private mPins As New List(Of GCHandle)

    ''' <summary>
    ''' Each of these properties has an empty setter, so assignments are ignored and the values
    ''' change only through the methods that fill the backing fields.
    ''' </summary>
    Public Property oCertStore As IntPtr Implements ICertService.oCertStore
        Get
            oCertStore = mCertStore
        End Get
        Set(ByVal value As IntPtr)

        End Set
    End Property

    Public Property oCertContext As IntPtr Implements ICertService.oCertContext
        Get
            oCertContext = mCertContext
        End Get
        Set(ByVal value As IntPtr)

        End Set
    End Property

    Public Property oEncryptMessage As String Implements ICertService.oEncryptMessage
        Get
            oEncryptMessage = mEncryptMessage
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property oDecryptMessage As String Implements ICertService.oDecryptMessage
        Get
            oDecryptMessage = mDecryptMessage
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property oSignMessage As String Implements ICertService.oSignMessage
        Get
            oSignMessage = mSignMessage
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property oErrorCode As String Implements ICertService.oErrorCode
        Get
            oErrorCode = mErrorCode
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Opens a current-user system store by name, for example "MY". It keeps the handle in
    ''' mCertStore and returns it. Zero means failure, with mErrorCode set.
    ''' </summary>
    Public Function OpenStore(ByVal iStoreName As String) As IntPtr Implements ICertService.OpenStore
        mRoutine = "OpenStore-"
        mErrorCode = ""
        mCertStore = 0
        Try
            mCertStore = CertOpenSystemStoreA(0, iStoreName)
            If mCertStore = 0 Then
                mErrorCode = mRoutine & "-Open Store Error"
                Return System.IntPtr.Zero
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "-Open Store Error=" & ex.Message
            Return System.IntPtr.Zero
        End Try
        OpenStore = mCertStore
    End Function

    ''' <summary>
    ''' A nonzero API result becomes True; an exception during the call leaves False with the
    ''' message in mErrorCode.
    ''' </summary>
    Public Function CloseStore(ByVal iCertStore As IntPtr) As Boolean Implements ICertService.CloseStore
        mRoutine = "CloseStore-"
        mErrorCode = ""
        CloseStore = False
        Try
            CloseStore = CertCloseStore(iCertStore, CERT_CLOSE_STORE_FORCE_FLAG)
        Catch ex As Exception
            CloseStore = False
            mErrorCode = mRoutine & "-Close Store Error=" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Empties the named current-user store through X509Store, then deletes the store itself
    ''' through CertUnregisterSystemStore. It returns the API result.
    ''' </summary>
    Public Function RemoveStore(ByVal iStoreName As String) As Boolean Implements ICertService.RemoveStore
        mRoutine = "RemoveStore-"
        mErrorCode = ""
        RemoveStore = False
        Try
            Dim myStore As New X509Store(iStoreName, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadWrite)
            Dim oCertElement As X509Certificate2
            ' The certificates are copied into a new collection before enumerating, so Remove on
            ' the store does not change the sequence being walked.
            Dim myX509Enumerator As X509Certificate2Enumerator = New X509Certificate2Collection(myStore.Certificates).GetEnumerator
            While myX509Enumerator.MoveNext()
                oCertElement = myX509Enumerator.Current
                myStore.Remove(oCertElement)
            End While
            myStore.Close()
            myStore = Nothing

            ' The name is pinned through VarPtr and stays pinned until FreePins in the Finally
            ' block. An access violation here is caught and ignored, which leaves the False
            ' assigned at the start as the result.
            RemoveStore = CertUnregisterSystemStore(VarPtr(iStoreName), CERT_SYSTEM_STORE_CURRENT_USER + CERT_STORE_DELETE_FLAG)
            If Not RemoveStore Then
                mErrorCode = mRoutine & "CertUnregisterSystemStore Error=" & Err.LastDllError
            End If
        Catch ex As AccessViolationException

            ' Ignore AccessViolationException


        Catch ex As Exception
            RemoveStore = False
            mErrorCode = mRoutine & "RemoveStore Error=" & ex.Message
        Finally
            FreePins()
        End Try
    End Function


    ''' <summary>
    ''' Creates an empty in-memory store that lives only as long as its handle. Contexts can be
    ''' gathered into it with AddContextToStore, and it can be handed to ExportPFXCert.
    ''' </summary>
    Public Function OpenMemoryStore() As IntPtr Implements ICertService.OpenMemoryStore
        mRoutine = "OpenMemoryStore-"
        mErrorCode = ""
        mCertStore = 0
        Try
            mCertStore = CertOpenStore(CERT_STORE_PROV_MEMORY, X509_ASN_ENCODING, 0, 0, 0)
            If mCertStore = 0 Then
                mErrorCode = mRoutine & "-CertOpenStore Error=" & Err.LastDllError
                Return System.IntPtr.Zero
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "-OpenMemoryStore Error=" & ex.Message
            Return System.IntPtr.Zero
        End Try
        OpenMemoryStore = mCertStore
    End Function


    ''' <summary>
    ''' Despite its name, this returns the certificate serialized as a store element, that is the
    ''' encoding plus its properties, as upper-case hex. SetCertSerialToStore reverses it. The
    ''' certificate's serial number comes from GetCertSerialNumber instead.
    ''' </summary>
    Public Function GetCertSerialFromContext(ByVal iCertContext As IntPtr) As String Implements ICertService.GetCertSerialFromContext
        GetCertSerialFromContext = ""
        mRoutine = "GetCertSerialFromStore-"
        mErrorCode = ""
        Try
            Dim lngDataLen As Long
            If CertSerializeCertificateStoreElement(iCertContext, 0, Nothing, lngDataLen) = 0 Then
                mErrorCode = mRoutine & "CertSerializeCertificateStoreElement-Get Size Error=" & Err.LastDllError
                Return ""
            End If
            ' A zero size would make the ReDim below create an array with upper bound -1 that the
            ' second call could not fill, so it is treated as a failure.
            If lngDataLen = 0 Then
                mErrorCode = mRoutine & "CertSerializeCertificateStoreElement-Get Size Error=" & Err.LastDllError
                Return ""
            End If
            Dim arrData() As Byte
            ReDim arrData(lngDataLen - 1)
            If CertSerializeCertificateStoreElement(iCertContext, 0, arrData, lngDataLen) = 0 Then
                mErrorCode = mRoutine & "CertSerializeCertificateStoreElement-Get Data Error=" & Err.LastDllError
                Return ""
            End If
            GetCertSerialFromContext = BytesToHex(arrData)
        Catch ex As Exception
            mErrorCode = mRoutine & "GetCertSerialFromStore Error=" & Err.LastDllError
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Decodes hex produced by GetCertSerialFromContext and adds the element to the given store,
    ''' replacing any matching certificate already there.
    ''' </summary>
    Public Function SetCertSerialToStore(ByVal iCertStore As IntPtr, ByVal iCertSerial As String) As Boolean Implements ICertService.SetCertSerialToStore
        mRoutine = "SetCertSerialToStore-"
        mErrorCode = ""

        ' HexToBytes returns Nothing for lower-case or non-hex text. The Length read on the next
        ' line then throws before the Try starts, so such input raises to the caller instead of
        ' setting mErrorCode.
        Dim arrData() As Byte = HexToBytes(iCertSerial)
        Dim lngDataLen As Long = arrData.Length
        Try
            If CertAddSerializedElementToStore(iCertStore, arrData, lngDataLen, CERT_STORE_ADD_REPLACE_EXISTING, 0, CERT_STORE_CERTIFICATE_CONTEXT_FLAG, Nothing, Nothing) = 0 Then
                mErrorCode = mRoutine & "CertAddSerializedElementToStore Error=" & Err.LastDllError
                Return False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "SetCertSerialToStore Error=" & Err.LastDllError
            Return False
        End Try
        SetCertSerialToStore = True
    End Function

    Public Function FreeCertContext(ByVal iCertContext As IntPtr) As Boolean Implements ICertService.FreeCertContext
        mRoutine = "FreeCertContext-"
        mErrorCode = ""
        FreeCertContext = False
        Try
            ' A nonzero API result becomes True.
            FreeCertContext = CertFreeCertificateContext(iCertContext)
        Catch ex As Exception
            FreeCertContext = False
            mErrorCode = mRoutine & "Free CertContext Error=" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Wraps the native context in an X509Certificate2 and returns its serial number as the hex
    ''' string that class produces; an empty result means the wrap failed.
    ''' </summary>
    Public Function GetCertSerialNumber(ByVal iCertContext As IntPtr) As String Implements ICertService.GetCertSerialNumber
        mRoutine = "GteCertSerialNumber-"
        mErrorCode = ""
        GetCertSerialNumber = ""
        Try
            Dim cert As X509Certificate2 = New X509Certificate2(iCertContext)
            GetCertSerialNumber = cert.SerialNumber
        Catch ex As Exception
            mErrorCode = "GetCertSerialNumber Error=" + ex.Message
            Return ""
        End Try
        Return GetCertSerialNumber
    End Function

    ''' <summary>
    ''' Returns the DER encoding as Base64, not hex as most other methods here do, so AddX509ToStore
    ''' cannot take this output directly.
    ''' </summary>
    Public Function GetCertRawData(ByVal iCertContext As IntPtr) As String Implements ICertService.GetCertRawData
        mRoutine = "GteCertRawData-"
        mErrorCode = ""
        GetCertRawData = ""
        Try
            Dim cert As X509Certificate2 = New X509Certificate2(iCertContext)
            GetCertRawData = Convert.ToBase64String(cert.RawData)
        Catch ex As Exception
            mErrorCode = "GetCertRawData Error=" + ex.Message
            Return ""
        End Try
        Return GetCertRawData
    End Function


    ''' <summary>
    ''' iX509 must be upper-case hex of an encoded certificate. Invalid hex yields Nothing, the
    ''' X509Certificate2 constructor then throws, and the method returns False with mErrorCode set.
    ''' </summary>
    Public Function AddX509ToStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean Implements ICertService.AddX509ToStore
        Dim myStore As X509Store
        mRoutine = "AddX509ToStore-"
        mErrorCode = ""
        AddX509ToStore = False
        Try
            Dim binaryData() As Byte = HexToBytes(iX509)
            Dim myCert = New X509Certificate2(binaryData)
            myStore = New X509Store(iStoreName, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadWrite)
            myStore.Add(myCert)
            myStore.Close()
            AddX509ToStore = True
        Catch ex As Exception
            AddX509ToStore = False
            mErrorCode = mRoutine & "AddX509ToStore Error=" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Decodes the same hex form as AddX509ToStore and removes the matching certificate from the
    ''' named current-user store.
    ''' </summary>
    Public Function RemoveX509FromStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean Implements ICertService.RemoveX509FromStore
        Dim myStore As X509Store
        mRoutine = "RemoveX509FromStore-"
        mErrorCode = ""
        RemoveX509FromStore = False
        Try
            Dim binaryData() As Byte = HexToBytes(iX509)
            Dim myCert = New X509Certificate2(binaryData)
            myStore = New X509Store(iStoreName, StoreLocation.CurrentUser)
            myStore.Open(OpenFlags.ReadWrite)
            myStore.Remove(myCert)
            myStore.Close()
            RemoveX509FromStore = True
        Catch ex As Exception
            RemoveX509FromStore = False
            mErrorCode = mRoutine & "RemoveX509FromStore Error=" & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' Copies a context into a store with replace-existing semantics. A zero store handle is
    ''' rejected before the native call. Both exits free cntxPtr when it holds a context, so neither
    ''' path keeps a reference.
    ''' </summary>
    Public Function AddContextToStore(ByVal iCertStore As IntPtr, ByVal iCertContext As IntPtr) As Boolean Implements ICertService.AddContextToStore
        Dim cntxPtr As IntPtr

        Try
            mRoutine = "AddContextToStore-"
            mErrorCode = ""
            If iCertStore = 0 Then
                mErrorCode = mRoutine & "CertOpenSystemStore Error=" & Err.LastDllError
                GoTo L0
            End If
            If Not CertAddCertificateContextToStore(iCertStore, iCertContext, CERT_STORE_ADD_REPLACE_EXISTING, cntxPtr) Then
                mErrorCode = mRoutine & "CertAddCertificateContextToStore Error=" & Err.LastDllError
                GoTo L0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "AddContextToStore Error=" & ex.Message
            GoTo L0
        End Try
        If cntxPtr <> 0 Then FreeCertContext(cntxPtr)
        Return True

L0:     If cntxPtr <> 0 Then FreeCertContext(cntxPtr)
        Return False
    End Function

    ''' <summary>
    ''' On every path the API consumes the passed context, so the caller must drop the handle
    ''' whether True or False comes back.
    ''' </summary>
    Public Function DeleteContextFromStore(ByVal iCertContext As IntPtr) As Boolean Implements ICertService.DeleteContextFromStore
        mRoutine = "DeleteContextFromStore-"
        mErrorCode = ""
        Try

            If Not CertDeleteCertificateFromStore(iCertContext) Then
                mErrorCode = mRoutine & "CertDeleteCertificateFromStore Error=" & Err.LastDllError
                GoTo L0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "DeleteContextFromStore Error=" & ex.Message
            GoTo L0
        End Try
        Return True

L0:     Return False
    End Function

    ''' <summary>
    ''' Returns a new reference to the same certificate, which the caller frees separately with
    ''' FreeCertContext; zero means failure.
    ''' </summary>
    Public Function DuplicateContext(ByVal iCertContext As IntPtr) As IntPtr Implements ICertService.DuplicateContext
        Dim hRes As IntPtr
        Try
            hRes = CertDuplicateCertificateContext(iCertContext)
            If hRes = 0 Then
                mErrorCode = mRoutine & "CertDuplicateCertificateContext Error=" & Err.LastDllError
                GoTo L0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "DuplicateContext Error=" & ex.Message
            GoTo L0
        End Try
        DuplicateContext = hRes
        Exit Function
L0:     DuplicateContext = 0
    End Function


    ''' <summary>
    ''' Returns the first certificate in the store whose subject contains iCertName, or zero. The
    ''' caller owns the result and releases it with FreeCertContext while the store is still open.
    ''' </summary>
    Public Function FindCert(ByVal iCertStore As IntPtr, ByVal iCertName As String) As IntPtr Implements ICertService.FindCert
        mRoutine = "FindCert-"
        mErrorCode = ""
        Try
            hCertCtxPtr = CertFindCertificateInStore(iCertStore, X509_ASN_ENCODING + PKCS_7_ASN_ENCODING, 0, CERT_FIND_SUBJECT_STR, iCertName, 0)
            If hCertCtxPtr = 0 Then
                mErrorCode = mRoutine & "FindCert Error=" & Err.LastDllError
                GoTo L0
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "CertFindCertificateInStore Error=" & Err.LastDllError
            GoTo L0
        End Try
        FindCert = hCertCtxPtr
        Exit Function
L0:     FindCert = 0
    End Function

    ''' <summary>
    ''' Opens the named store into mCertStore, finds the first certificate whose subject contains
    ''' pszCertName, and keeps it in mCertContext. Both stay open after a True result, read through
    ''' oCertStore and oCertContext. When no certificate matches, the store handle stays in
    ''' mCertStore all the same.
    ''' </summary>
    Public Function GetSignCert(ByVal pszStoreName As String, ByVal pszCertName As String) As Boolean Implements ICertService.GetSignCert
        '----------------------------------------------------------------
        Try
            mRoutine = "GetSignCert-"
            mErrorCode = ""
            '1-----Open CertSotre
            mCertStore = CertOpenSystemStoreA(0, pszStoreName)
            If mCertStore = 0 Then
                mErrorCode = mRoutine & "CertOprnSystemStore-Open CertStore Error"
                GetSignCert = False
                Exit Function
            End If

            '2--------Find Cert
            hCertCtxPtr = CertFindCertificateInStore(mCertStore, X509_ASN_ENCODING + PKCS_7_ASN_ENCODING, 0, CERT_FIND_SUBJECT_STR, pszCertName, 0)
            If hCertCtxPtr = 0 Then
                mErrorCode = mRoutine & "CertFindCertificateInStore-Get Cert Error=" & Err.LastDllError
                GetSignCert = False
                Exit Function
            End If
            mCertContext = hCertCtxPtr
        Catch ex As Exception
            mErrorCode = mRoutine & "CertFindCertificateInStore-Get Cert Error=" & ex.Message
            GetSignCert = False
            Exit Function
        End Try
        GetSignCert = True
    End Function

    ''' <summary>
    ''' The returned value comes only from X509Certificate2.Verify. The chain built afterwards feeds
    ''' console diagnostics and does not change the result. An exception after Verify keeps whatever
    ''' Verify returned.
    ''' </summary>
    Public Function CertX509Verify(ByVal iCertContext As IntPtr) As Boolean Implements ICertService.CertX509Verify
        Dim result As Boolean = False
        mRoutine = "CertX509Verify-"
        mErrorCode = ""
        Try
            Dim myCert As X509Certificate2 = New X509Certificate2(iCertContext)
            result = myCert.Verify()

            Dim myChain As X509Chain = New X509Chain
            myChain.Build(myCert)

            ' Display chain information
            Console.WriteLine("Chain Information")
            ' Set after Build has run, so it shows up only in the printed policy lines, not in the
            ' chain that was already built.
            myChain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            Console.WriteLine("Chain revocation flag: {0}", myChain.ChainPolicy.RevocationFlag)
            Console.WriteLine("Chain revocation mode: {0}", myChain.ChainPolicy.RevocationMode)
            Console.WriteLine("Chain verification flag: {0}", myChain.ChainPolicy.VerificationFlags)
            Console.WriteLine("Chain verification time: {0}", myChain.ChainPolicy.VerificationTime)
            Console.WriteLine("Chain status length: {0}", myChain.ChainStatus.Length)
            Console.WriteLine("Chain application policy count: {0}", myChain.ChainPolicy.ApplicationPolicy.Count)
            Console.WriteLine("Chain certificate policy count: {0} {1}", myChain.ChainPolicy.CertificatePolicy.Count, Environment.NewLine)

            ' Display chain element information
            Console.WriteLine("Chain Element Information")
            Console.WriteLine("Number of chain elements: {0}", myChain.ChainElements.Count)
            Console.WriteLine("Chain elements synchronized? {0} {1}", myChain.ChainElements.IsSynchronized, Environment.NewLine)

            Dim element As X509ChainElement

            For Each element In myChain.ChainElements
                Console.WriteLine("Element issuer name: {0}", element.Certificate.Issuer)
                Console.WriteLine("Element certificate valid until: {0}", element.Certificate.NotAfter)
                Console.WriteLine("Element certificate is valid: {0}", element.Certificate.Verify())
                Console.WriteLine("Element error status length: {0}", element.ChainElementStatus.Length)
                Console.WriteLine("Element information: {0}", element.Information)
                Console.WriteLine("Number of element extensions: {0}{1}", element.Certificate.Extensions.Count, Environment.NewLine)

                ' Per-element status codes are printed only when the chain as a whole reports more
                ' than one status entry.
                If myChain.ChainStatus.Length > 1 Then
                    Dim index As Integer
                    For index = 0 To element.ChainElementStatus.Length - 1
                        Console.WriteLine(element.ChainElementStatus(index).Status)
                        Console.WriteLine(element.ChainElementStatus(index).StatusInformation)
                    Next index
                End If
            Next element

        Catch e As Exception
            mErrorCode = "CertX509Verify Error=" & e.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Acquires a machine key container and envelopes iMsg for the recipient certificate
    ''' iCertContext with AES-256-CBC. It stores the upper-case hex of the result in
    ''' mEncryptMessage. On both exits it deletes the container and releases the provider context.
    ''' </summary>
    Public Function EncryptMessage(ByVal iCertContext As IntPtr, ByVal iMsg As String) As Boolean Implements ICertService.EncryptMessage
        '-------------------------------------------------------------------------------
        mRoutine = "EncryptMessage-"
        mErrorCode = ""
        mEncryptMessage = ""
        Dim hCryptProv As Long
        Try
            ' Only t(0) is used: passing it ByRef hands the API the address of that element, which
            ' is the one-entry recipient array that the count of 1 describes.
            Dim t(1) As IntPtr
            Dim pbToBeEncrypted() As Byte
            Dim hRes As Long
            Dim EncryptPara As CRYPT_ENCRYPT_MESSAGE_PARA
            Dim pbEncrypt() As Byte

            ' First tries to open an existing container. If that fails, it creates one with
            ' m_KEYSET, and only a failure of both attempts is an error.
            If Not CryptAcquireContextA(hCryptProv, m_KeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSETm) Then
                If Not CryptAcquireContextA(hCryptProv, m_KeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSET) Then
                    mErrorCode = mRoutine & "-CryptProvider Error=" & Err.LastDllError
                    GoTo L0
                End If

            End If

            t(0) = iCertContext

            ' Initialize encrypted message parameter
            EncryptPara.dwMsgEncodingType = X509_ASN_ENCODING + PKCS_7_ASN_ENCODING
            EncryptPara.hCryptProv = hCryptProv
            EncryptPara.ContentEncryptionAlgorithm.pszObjId = szOID_NIST_AES256_CBC
            EncryptPara.cbSize = Marshal.SizeOf(EncryptPara)
            ' Message bytes come from Encoding.Default. DecryptMessage decodes with the same
            ' encoding, so text outside that code page does not survive the round trip.
            pbToBeEncrypted = EncodingGetBytes(iMsg)    '加密信息
            Dim pcbToBeEncrypted As Long = pbToBeEncrypted.Length    '加密信息长度
            Dim pcbEncryptedBlob As Long = 0
            hRes = CryptEncryptMessage(EncryptPara, 1, t(0), pbToBeEncrypted, pcbToBeEncrypted, Nothing, pcbEncryptedBlob)

            ' The first call passes no output buffer and only reports the needed length. A length
            ' still at zero means that call failed, so there is nothing to allocate.
            If pcbEncryptedBlob = 0 Then
                mErrorCode = mRoutine & "CryptSignMessage-Get Data Size Error=" & Err.LastDllError
                GoTo L0
            End If
            ReDim pbEncrypt(pcbEncryptedBlob - 1)
            hRes = CryptEncryptMessage(EncryptPara, 1, t(0), pbToBeEncrypted, pcbToBeEncrypted, pbEncrypt, pcbEncryptedBlob)

            If hRes = 0 Then
                mErrorCode = mRoutine & "CryptSignMessage-Get Data Error=" & Err.LastDllError
                GoTo L0
            End If

            mEncryptMessage = BytesToHex(pbEncrypt)

        Catch ex As Exception
            mErrorCode = mRoutine & "CryptSignMessage Error=" & ex.Message
            GoTo L0
        End Try
        ' DeleteKeyContainer runs before the context is released, and the same pair of steps
        ' repeats on the failure path below.
        DeleteKeyContainer(m_KeyContainer)
        CryptReleaseContext(hCryptProv, 0)
        Return True
L0:     DeleteKeyContainer(m_KeyContainer)
        CryptReleaseContext(hCryptProv, 0)
        Return False
    End Function

    ''' <summary>
    ''' Takes hex from EncryptMessage and a store that holds the recipient certificate with its
    ''' private key, for example from OpenStore("MY") or ImportPFXCert. The recovered text goes to
    ''' mDecryptMessage.
    ''' </summary>
    Public Function DecryptMessage(ByVal iCertStore As IntPtr, ByVal iMsg As String) As Boolean Implements ICertService.DecryptMessage
        mRoutine = "DecryptMessage-"
        mErrorCode = ""
        mDecryptMessage = ""
        Try

            ' One-element array of store handles. Its pinned address becomes rghCertStore,
            ' matching the cCertStore count of 1, and it stays pinned until FreePins in Finally.
            Dim t() As IntPtr = New IntPtr(0) {}
            Dim DecryptPara As CRYPT_DECRYPT_MESSAGE_PARA

            Dim plEncryptedBlob As Byte()            '传入解密信息
            Dim pbEncrypt() As Byte = HexToBytes(iMsg)    '解密信息
            ' Two hex characters make one byte, so 512 hex characters give a 256-byte blob.
            Dim cbEncryptedBlob As Integer = Len(iMsg) / 2
            DecryptPara.dwMsgAndCertEncodingType = X509_ASN_ENCODING + PKCS_7_ASN_ENCODING
            DecryptPara.cCertStore = 1
            t(0) = iCertStore
            DecryptPara.rghCertStore = VarPtr(t(0))
            DecryptPara.dwFlags = 0
            DecryptPara.cbSize = Marshal.SizeOf(DecryptPara)
            Dim pEncrypt As IntPtr
            pEncrypt = VarPtr(pbEncrypt)
            Dim pIntDecrypt As Integer = 0
            Dim hRes As Long
            ' Size call: with no output buffer, the API writes only the needed plaintext length
            ' into pIntDecrypt.
            hRes = CryptDecryptMessageA(DecryptPara, pbEncrypt, cbEncryptedBlob, Nothing, pIntDecrypt, 0)
            If pIntDecrypt = 0 Then                 '获取解密内容大小失败
                mErrorCode = mRoutine & "CryptDecryptMessage Data Size Error=" & Err.LastDllError
                GoTo L0
            End If

            ReDim plEncryptedBlob(pIntDecrypt - 1)
            hRes = CryptDecryptMessageA(DecryptPara, pbEncrypt, cbEncryptedBlob, plEncryptedBlob, pIntDecrypt, 0)
            If hRes = 0 Then
                '获取解密信息失败
                mErrorCode = mRoutine & "CryptDecryptMessage-Get Data  Error=" & Err.LastDllError
                GoTo L0
            End If

            ' EncodingGetString turns NUL bytes into spaces and trims the ends, so trailing zero
            ' padding in the buffer disappears from the result.
            mDecryptMessage = EncodingGetString(plEncryptedBlob)               '解密还原信息

            DecryptMessage = True

        Catch ex As Exception
            mErrorCode = mRoutine & "CryptDecryptMessage Error=" & ex.Message
            GoTo L0
        Finally
            ' Runs on every exit, including the GoTo out of the Catch, after both native calls
            ' have finished with the pinned handle array.
            FreePins()
        End Try
        Return True
L0:     Return False
    End Function

    ''' <summary>
    ''' Signs iMsg with the certificate context given as a Long and SHA-256. The signing certificate
    ''' is included in the message, so VerifyMessage can find the signer without a separate store.
    ''' The result goes to mSignMessage as upper-case hex. This method is not part of ICertService.
    ''' </summary>
    Public Function SignMessage(ByVal iCertContext As Long, ByVal iMsg As String) As Boolean
        Dim SignPara As CRYPT_SIGN_MESSAGE_PARA
        Dim signedblob() As Byte
        Dim l_signedblob As Long

        Dim Signer(1) As Long
        Dim Signer_p(1) As Long

        ' Any runtime error jumps to L0, which releases the pins and returns False.
        On Error GoTo L0
        mRoutine = "SignMessage-"
        mErrorCode = ""
        mSignMessage = ""

        Dim plBytes() As Byte = EncodingGetBytes(iMsg)
        Dim l_plData As Long = plBytes.Length

        SignPara.dwMsgEncodingType = X509_ASN_ENCODING + PKCS_7_ASN_ENCODING
        SignPara.pSigningCert = CInt(iCertContext)
        SignPara.HashAlgorithm.pszObjId = szOID_NIST_sha256
        SignPara.pvHashAuxInfo = 0
        SignPara.cMsgCert = 1
        Signer(0) = iCertContext
        ' rgpMsgCert points at the pinned Signer array, whose first slot holds the same context as
        ' pSigningCert.
        SignPara.rgpMsgCert = VarPtr(Signer(0))
        SignPara.cMsgCrl = 0
        SignPara.cAuthAttr = 0
        SignPara.cUnauthAttr = 0
        SignPara.dwFlags = 0
        SignPara.dwInnerContentType = 0
        SignPara.cbSize = Marshal.SizeOf(SignPara)

        Signer_p(0) = VarPtr(Signer(0))
        Dim mRet As Long = CryptSignMessage(SignPara, 1, 0, plBytes, l_plData, Nothing, l_signedblob)

        ' The first call only reports the signed blob size in l_signedblob. Zero means failure,
        ' and each return path runs FreePins itself because this method has no Finally.
        If l_signedblob = 0 Then
            mErrorCode = mRoutine & "CryptSignMessage Data Size Error=" & Err.LastDllError
            FreePins()
            Return False
        End If

        ReDim signedblob(l_signedblob - 1)

        mRet = CryptSignMessage(SignPara, 1, 0, plBytes, l_plData, signedblob, l_signedblob)
        If mRet = 0 Then

            mErrorCode = mRoutine & "CryptSignMessage Get Data  Error=" & Err.LastDllError
            FreePins()
            Return False
        End If

        mSignMessage = BytesToHex(signedblob)
        FreePins()
        Return True
L0:     FreePins()
        Return False
    End Function

    ''' <summary>
    ''' Checks the signature of hex produced by SignMessage, using the signer certificate carried in
    ''' the message. pbDecoded stays Nothing, so only validity is checked and the content is not
    ''' extracted. It returns True only when the API returns nonzero.
    ''' </summary>
    Public Function VerifyMessage(ByVal iMsg As String) As Boolean Implements ICertService.VerifyMessage
        Dim VerifyPara As CRYPT_VERIFY_MESSAGE_PARA
        Dim pbDataLen As Integer
        Dim hCryptProv As IntPtr
        Dim t(1) As IntPtr
        Dim bVerified As Boolean = False            '验证标识
        Dim pbDecoded() As Byte = Nothing

        Try

            ' Container name and provider name are both m_CSP, which is Nothing, so the default
            ' container of the default PROV_RSA_FULL provider is opened, or created on the second
            ' attempt.
            If Not CryptAcquireContextA(hCryptProv, m_CSP, m_CSP, PROV_RSA_FULL, m_KEYSETm) Then
                If Not CryptAcquireContextA(hCryptProv, m_CSP, m_CSP, PROV_RSA_FULL, m_KEYSET) Then
                    mErrorCode = mRoutine & "-CryptProvider Error=" & Err.LastDllError
                    GoTo L0
                End If

            End If
            Dim pbSigned() As Byte = HexToBytes(iMsg)
            Dim cbSigned As Integer = Len(iMsg) / 2
            VerifyPara.dwMsgAndCertEncodingType = X509_ASN_ENCODING + PKCS_7_ASN_ENCODING
            VerifyPara.hCryptProv = hCryptProv
            VerifyPara.pfnGetSignerCertificate = 0
            VerifyPara.pvGetArg = 0
            VerifyPara.cbSize = Marshal.SizeOf(VerifyPara)
            Dim mRet As Long = CryptVerifyMessageSignature(VerifyPara, 0, pbSigned, cbSigned, pbDecoded, pbDataLen, 0)
            If mRet Then
                bVerified = True
            Else
                bVerified = False
                mErrorCode = mRoutine & "CryptVerifyMessageSignature Get Data  Error=" & Err.LastDllError
                GoTo L0
            End If
            CryptReleaseContext(hCryptProv, 0)
        Catch ex As Exception
            mErrorCode = mRoutine & "CryptVerifyMessageSignature Error=" & ex.Message
            GoTo L0
        End Try
        Return bVerified
L0:     CryptReleaseContext(hCryptProv, 0)
        Return False
    End Function

    ''' <summary>
    ''' Reads the whole file and asks PFXIsPFXBlob whether the bytes have PFX format; the password
    ''' is not checked here.
    ''' </summary>
    Public Function PFXIsBlob(ByVal iPFXBlobFile As String) As Boolean Implements ICertService.PFXIsBlob
        mRoutine = "PFXIsBlob-"
        mErrorCode = ""
        PFXIsBlob = False
        Dim blob As CRYPT_DATA_BLOB
        Try   ' Only certificate container files have the .PFX extension
            Dim byteArray() As Byte = GetFileBytes(iPFXBlobFile)     ' Read the certificate container into memory
            blob.cbData = byteArray.Length
            ' The array is pinned and its address goes in the blob, and FreePins in Finally runs
            ' only after PFXIsPFXBlob has read it.
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr  ' Verify the contents of the CRYPT_DATA_BLOB structure
            PFXIsBlob = PFXIsPFXBlob(blob)
            If Not PFXIsBlob Then
                mErrorCode = mRoutine & "PFSIsPFXBlob Error=" & Err.LastDllError
                Return False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "PFXIsBlob Error=" & ex.Message
            Return False
        Finally
            FreePins()
        End Try
    End Function

    ''' <summary>
    ''' Same check for hex input. Invalid hex gives Nothing from HexToBytes, the Length read throws,
    ''' and the method returns False.
    ''' </summary>
    Public Function PFXIsBlobHex(ByVal iPFXBlobHex As String) As Boolean Implements ICertService.PFXIsBlobHex
        mRoutine = "PFXIsBlob-"
        mErrorCode = ""
        PFXIsBlobHex = False
        Dim blob As CRYPT_DATA_BLOB
        Try   ' Only certificate container files have the .PFX extension
            Dim byteArray() As Byte = HexToBytes(iPFXBlobHex)
            blob.cbData = byteArray.Length
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr  ' Verify the contents of the CRYPT_DATA_BLOB structure
            PFXIsBlobHex = PFXIsPFXBlob(blob)
            If Not PFXIsBlobHex Then
                mErrorCode = mRoutine & "PFSIsPFXBlobHex Error=" & Err.LastDllError
                Return False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "PFXIsBlobHex Error=" & ex.Message
            Return False
        Finally
            FreePins()
        End Try
    End Function

    ''' <summary>
    ''' Reads a PFX file and asks PFXVerifyPassword whether iPassWord opens it. The password string
    ''' is pinned and passed by address.
    ''' </summary>
    Public Function VerifyPFXPassword(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As Boolean Implements ICertService.VerifyPFXPassword
        mRoutine = "VerifyPFXPassword-"
        mErrorCode = ""
        VerifyPFXPassword = False
        Dim blob As CRYPT_DATA_BLOB
        Try   ' Get and store the password 
            ' Only certificate container files have the .PFX extension
            '本版检证的个人证书是pfx 格式
            Dim byteArray() As Byte = GetFileBytes(iPFXBlobFile)     ' Read the certificate container into memory
            blob.cbData = byteArray.Length
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr  ' Verify the contents of the CRYPT_DATA_BLOB structure
            Dim password() As Byte = EncodingGetBytes(iPassWord)
            Dim pwdPtr As IntPtr = VarPtr(iPassWord)
            VerifyPFXPassword = PFXVerifyPassword(blob, pwdPtr, 0)
            If Not VerifyPFXPassword Then
                mErrorCode = mRoutine & "PFXVerifyPassword Error=" & Err.LastDllError
                Return False
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "VerifyPFXPassword Error=" & ex.Message
            Return False
        Finally
            FreePins()
        End Try
    End Function
    ''' <summary>
    ''' Imports a PFX file into a new temporary store and returns its handle, or zero with
    ''' mErrorCode set. Certificates are then found with FindCert, and the store is closed with
    ''' CloseStore.
    ''' </summary>
    Public Function ImportPFXCert(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As IntPtr Implements ICertService.ImportPFXCert
        Dim blob As CRYPT_DATA_BLOB
        mRoutine = "ImportPFXCert-"
        mErrorCode = ""
        Dim retPtr As IntPtr
        Try   ' Only certificate container files have the .PFX extension
            Dim byteArray() As Byte = GetFileBytes(iPFXBlobFile)     ' Read the certificate container into memory
            blob.cbData = byteArray.Length
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr     ' Get or store the password 
            Dim password() As Byte = EncodingGetBytes(iPassWord)
            Dim pwdPtr As IntPtr = VarPtr(iPassWord)

            ' With dwFlags zero, CRYPT_EXPORTABLE is not set, so the imported private keys are not
            ' marked exportable.
            retPtr = PFXImportCertStore(blob, pwdPtr, 0)
            If retPtr = 0 Then
                mErrorCode = mRoutine & "PFXImportCertStore Error=" & Err.LastDllError
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & " ImportPFXCert Error=" & ex.Message
            Return 0
        Finally
            FreePins()
        End Try

        Return retPtr

    End Function
    ''' <summary>
    ''' Same import as ImportPFXCert, starting from bytes already in memory; the caller's array
    ''' itself is pinned for the call.
    ''' </summary>
    Public Function ImportPFXCertFromBytes(ByVal iPFXBlobBytes() As Byte, ByVal iPassWord As String) As IntPtr Implements ICertService.ImportPFXCertFromBytes
        Dim blob As CRYPT_DATA_BLOB
        mRoutine = "ImportPFXCertFromBytes-"
        mErrorCode = ""
        Dim retPtr As IntPtr
        Try   ' Only certificate container files have the .PFX extension
            Dim byteArray() As Byte = iPFXBlobBytes
            blob.cbData = byteArray.Length
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr     ' Get or store the password 
            Dim password() As Byte = EncodingGetBytes(iPassWord)
            Dim pwdPtr As IntPtr = VarPtr(iPassWord)

            retPtr = PFXImportCertStore(blob, pwdPtr, 0)
            If retPtr = 0 Then
                mErrorCode = mRoutine & "PFXImportCertStore Error=" & Err.LastDllError
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & " ImportPFXCert Error=" & ex.Message
            Return 0
        Finally
            FreePins()
        End Try

        Return retPtr

    End Function
    ''' <summary>
    ''' Hex variant of the import. Invalid hex gives Nothing, the Length read throws, and the Catch
    ''' returns zero.
    ''' </summary>
    Public Function ImportPFXCertFromHex(ByVal iPFXBlobHex As String, ByVal iPassWord As String) As IntPtr Implements ICertService.ImportPFXCertFromHex
        Dim blob As CRYPT_DATA_BLOB
        mRoutine = "ImportPFXCertFromHex-"
        mErrorCode = ""
        Dim retPtr As Long
        Try   ' Only certificate container files have the .PFX extension
            Dim byteArray() As Byte = HexToBytes(iPFXBlobHex)
            blob.cbData = byteArray.Length
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr     ' Get or store the password 
            Dim password() As Byte = EncodingGetBytes(iPassWord)
            Dim pwdPtr As IntPtr = VarPtr(iPassWord)

            retPtr = PFXImportCertStore(blob, pwdPtr, 0)
            If retPtr = 0 Then
                mErrorCode = mRoutine & "PFXImportCertStore Error=" & Err.LastDllError
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & " ImportPFXCertHex Error=" & ex.Message
            Return 0
        Finally
            FreePins()
        End Try

        Return retPtr

    End Function

    ''' <summary>
    ''' Exports a store as PFX with private keys and returns it as upper-case hex, or Nothing if an
    ''' exception is thrown. A failed API call is reported only through mErrorCode. For example, a
    ''' failed size call leaves cbData at 0, the array gets no elements, and "" is returned.
    ''' </summary>
    Public Function ExportPFXCert(ByVal iCertStore As IntPtr, ByVal iPassword As String) As String Implements ICertService.ExportPFXCert
        Dim blob As CRYPT_DATA_BLOB
        mRoutine = "ExportPFXCert-"
        mErrorCode = ""
        Try
            blob.cbData = 0
            blob.pbData = Nothing
            Dim password() As Byte = EncodingGetBytes(iPassword)
            Dim pwdPtr As IntPtr = VarPtr(iPassword)
            If PFXExportCertStoreEx(iCertStore, blob, pwdPtr, 0, EXPORT_PRIVATE_KEYS) = 0 Then
                mErrorCode = mRoutine & "PFXExportCertStoreEx Get Size Error=" & Err.LastDllError
            End If
            ' Sized from the length the first call wrote into blob.cbData, then pinned so the
            ' second call can fill it.
            Dim byteArray(blob.cbData - 1) As Byte
            Dim ptr As IntPtr = VarPtr(byteArray)
            blob.pbData = ptr
            If PFXExportCertStoreEx(iCertStore, blob, pwdPtr, 0, EXPORT_PRIVATE_KEYS) = 0 Then
                mErrorCode = mRoutine & "PFXExportCertStoreEx Get Data Error=" & Err.LastDllError
            End If
            Return BytesToHex(byteArray)
        Catch ex As Exception
            mErrorCode = mRoutine & "ExportPFXCert Error=" & ex.Message
            Return Nothing
        Finally
            FreePins()
        End Try
    End Function

    ''' <summary>
    ''' Opens the named machine-level container. Only if it exists does it acquire again with the
    ''' delete flag, which destroys it. The return value is CryptReleaseContext's Boolean widened to
    ''' Long and made a string, so it reads "-1" for True and "0" for False. When deletion fails, it
    ''' returns Nothing without that release.
    ''' </summary>
    Public Function DeleteKeyContainer(ByVal strKeyContainer As String) As String Implements ICertService.DeleteKeyContainer
        Dim hProv As IntPtr = IntPtr.Zero
        On Error GoTo l0
        ' This local hides the mRoutine field, so calling here does not alter the prefix of the
        ' method that called it.
        Dim mRoutine As String = "DeleteKeyContainer"
        mErrorCode = ""
        If CryptAcquireContextA(hProv, strKeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSETm) Then
            If Not CryptAcquireContextA(hProv, strKeyContainer, m_CSP, PROV_RSA_FULL, m_KEYSETd) Then
                mErrorCode = mRoutine + "-CryptProvider Error2=" & Err.LastDllError
                Exit Function
            Else
                mErrorCode = ""
            End If
        End If
' Reached by falling through or through On Error, so the release happens whether or not the
' container existed.
l0:     Dim mRet As Long = CryptReleaseContext(hProv, 0)
        Return CStr(mRet)
    End Function

    ''' <summary>
    ''' Reads a whole file, looping because Read may return fewer bytes than asked. An empty file
    ''' gives an empty array. Any failure gives Nothing and leaves mErrorCode empty.
    ''' </summary>
    Public Function ReadPFXBlob(ByVal strPath As String) As Byte() Implements ICertService.ReadPFXBlob
        mErrorCode = ""
        Try
            Using fs As New FileStream(strPath, FileMode.Open, FileAccess.Read)
                Dim bytes(fs.Length - 1) As Byte
                Dim byteLen As Integer = fs.Length
                Dim byteCount As Integer = 0
                While byteLen > 0
                    Dim n As Integer = fs.Read(bytes, byteCount, byteLen)
                    If n = 0 Then Exit While
                    byteCount += n
                    byteLen -= n
                End While
                Return bytes
            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same read, returned as upper-case hex. On failure it returns "" and mErrorCode holds the
    ''' bare exception message without a routine prefix.
    ''' </summary>
    Public Function ReadPFXBlobToHex(ByVal strPath As String) As String Implements ICertService.ReadPFXBlobToHex
        mErrorCode = ""
        ReadPFXBlobToHex = ""
        Try
            Using fs As New FileStream(strPath, FileMode.Open, FileAccess.Read)
                Dim bytes(fs.Length - 1) As Byte
                Dim byteLen As Integer = fs.Length
                Dim byteCount As Integer = 0
                While byteLen > 0
                    Dim n As Integer = fs.Read(bytes, byteCount, byteLen)
                    If n = 0 Then Exit While
                    byteCount += n
                    byteLen -= n
                End While
                ReadPFXBlobToHex = BytesToHex(bytes)
            End Using
        Catch ex As Exception
            mErrorCode = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Replaces any existing file with the given bytes; arrData is passed ByRef but is not changed.
    ''' </summary>
    Public Function WritePFXBlob(ByVal strPath As String, ByRef arrData() As Byte) As Boolean Implements ICertService.WritePFXBlob
        mRoutine = " WritePFXBlob-"
        mErrorCode = ""
        Try
            If File.Exists(strPath) Then
                File.Delete(strPath)
            End If
            Dim fs As New FileStream(strPath, FileMode.Create)
            fs.Write(arrData, 0, arrData.Length)
            fs.Close()
        Catch ex As Exception
            mErrorCode = mRoutine & "WritePFXBlob Error=" & ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' StreamWriter writes UTF-8 and WriteLine appends a line break. ReadFile reads back only the
    ''' first line, so single-line text such as hex round-trips without the break.
    ''' </summary>
    Public Function WriteFile(ByVal iPath As String, ByVal iMsg As String) As Boolean Implements ICertService.WriteFile
        mRoutine = "WriteFile-"
        mErrorCode = ""
        Try
            Using mSw As New StreamWriter(iPath)
                mSw.WriteLine(iMsg)
            End Using
        Catch ex As Exception
            mErrorCode = mRoutine & "WriteFile Error=" & ex.Message
            GoTo L0
        End Try
        Return True
L0:     Return False
    End Function

    ''' <summary>
    ''' Returns the first line only. An empty file gives Nothing from ReadLine rather than "", and
    ''' an error gives "" with mErrorCode set.
    ''' </summary>
    Public Function ReadFile(ByVal iPath As String) As String Implements ICertService.ReadFile
        mRoutine = "ReadFile-"
        mErrorCode = ""
        Try

            Dim mSr As StreamReader
            mSr = New StreamReader(iPath)
            Dim s As String = mSr.ReadLine
            mSr.Close()
            Return s
        Catch ex As Exception
            mErrorCode = mRoutine & "ReadFile Error=" & ex.Message
            GoTo L0
        End Try
L0:     Return ""
    End Function
    ''以下是公共函数

    Public Function BytesToHex(ByVal byte_array() As Byte) As String Implements ICertService.BytesToHex
        ' Two upper-case digits per byte, so {10, 255} becomes "0AFF". The builder is sized to
        ' exactly that length.
        Dim hash As New StringBuilder(byte_array.Length * 2)
        For Each b As Byte In byte_array
            hash.Append(b.ToString("X02"))
        Next
        BytesToHex = hash.ToString
    End Function
    ''' <summary>
    ''' Accepts only digits and upper-case A to F; any other character, including lower case, makes
    ''' the result Nothing. An odd length drops the last digit, so "ABC" gives {&amp;HAB}, and ""
    ''' gives an empty array.
    ''' </summary>
    Public Function HexToBytes(ByVal HexString As String) As Byte() Implements ICertService.HexToBytes
        Dim b() As Byte
        Dim kmax, I, j As Double
        Dim tempstr As String
        kmax = Len(HexString)
        For I = 1 To kmax
            tempstr = Mid(HexString, I, 1)
            Select Case tempstr
                Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "A", "B", "C", "D", "E", "F"
                Case Else
                    Return Nothing
            End Select
        Next
        kmax = Len(HexString) \ 2
        ReDim b(kmax - 1)
        j = 0
        For I = 1 To kmax
            ' Under Option Strict Off, a string such as "&H1F" converts implicitly to the Byte 31.
            b(j) = "&H" & Mid(HexString, (I * 2 - 1), 2)
            j = j + 1
        Next
        HexToBytes = b
    End Function
    ''' <summary>
    ''' Changes the caller's array in place: each NUL byte becomes a space, then Trim strips spaces
    ''' at both ends. For example, {72, 105, 0, 0} gives "Hi", while a NUL in the middle stays as a
    ''' space.
    ''' </summary>
    Public Function EncodingGetString(ByRef strBytes() As Byte) As String Implements ICertService.EncodingGetString
        Dim I As Integer
        For I = 0 To UBound(strBytes)
            If (strBytes(I) = 0) Then
                strBytes(I) = Asc(" ")
            End If
        Next
        Return Trim(System.Text.Encoding.Default.GetString(strBytes))
    End Function
    ''' <summary>
    ''' Encoding.Default depends on the runtime: the system ANSI code page on .NET Framework and
    ''' UTF-8 on newer .NET. EncodingGetString must decode with the same encoding.
    ''' </summary>
    Public Function EncodingGetBytes(ByVal strString As String) As Byte() Implements ICertService.EncodingGetBytes
        Return System.Text.Encoding.Default.GetBytes(strString)
    End Function
    ''' <summary>
    ''' Opens the file with FileMode.Open and the constructor's default read-write access, then
    ''' fills the buffer with a single Read call. Callers run it inside their Try, so a missing or
    ''' read-only file ends up in their Catch.
    ''' </summary>
    Public Function GetFileBytes(ByVal ifilename As String) As Byte()

        Dim fs As FileStream = New FileStream(ifilename, FileMode.Open)
        Dim fLen As Integer = fs.Length
        Dim cryptByte(fLen - 1) As Byte
        fs.Seek(0, SeekOrigin.Begin)

        fs.Read(cryptByte, 0, fLen)

        fs.Close()
        Return cryptByte
    End Function

    ''' <summary>
    ''' Pins the object, records the handle in mPins, and returns the address of its data, which is
    ''' the first element for an array. The address stays valid only until FreePins, so callers keep
    ''' the pin alive across the native call and release it afterwards.
    ''' </summary>
    Private Function VarPtr(ByVal e As Object) As IntPtr
        Dim gch As GCHandle = GCHandle.Alloc(e, GCHandleType.Pinned)
        Dim pobj As IntPtr = gch.AddrOfPinnedObject()
        mPins.Add(gch)
        Return pobj
    End Function

    ''' <summary>
    ''' Frees every pinned handle from the current call and empties the list, so the next call
    ''' starts with no pins.
    ''' </summary>
    Private Sub FreePins()
        For Each gch As GCHandle In mPins
            gch.Free()
        Next
        mPins.Clear()
    End Sub
End Class
End Namespace

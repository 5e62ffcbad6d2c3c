Namespace CertService
    ''' <summary>
    ''' The calls of the certificate library, as clsCert implements them.
    ''' </summary>
    Public Interface ICertService
        Property oCertStore As IntPtr
        ''' <summary>
        ''' GetSignCert sets this to the context it found; the tests pass it on to
        ''' DeleteContextFromStore.
        ''' </summary>
        Property oCertContext As IntPtr
        ''' <summary>
        ''' EncryptMessage leaves its result here as hex of DER bytes; the tests decode it with
        ''' HexToBytes and openssl cms.
        ''' </summary>
        Property oEncryptMessage As String
        ''' <summary>
        ''' DecryptMessage leaves the plain text here; the tests find it empty after a failed
        ''' decrypt.
        ''' </summary>
        Property oDecryptMessage As String
        Property oSignMessage As String
        ''' <summary>
        ''' Empty after a call that succeeded; otherwise text that names the failing call, such as
        ''' "FindCert Error=".
        ''' </summary>
        Property oErrorCode As String
        ''' <summary>
        ''' The tests open names that do not exist yet and then add certificates to them, so opening
        ''' a new name gives a usable store.
        ''' </summary>
        Function OpenStore(ByVal iStoreName As String) As IntPtr
        Function CloseStore(ByVal iCertStore As IntPtr) As Boolean
        Function RemoveStore(ByVal iStoreName As String) As Boolean
        Function OpenMemoryStore() As IntPtr
        Function GetCertSerialFromContext(ByVal iCertContext As IntPtr) As String
        ''' <summary>
        ''' Takes the string from GetCertSerialFromContext. The certificate then turns up in
        ''' FindCert, but decrypting with that store fails for lack of a key.
        ''' </summary>
        Function SetCertSerialToStore(ByVal iCertStore As IntPtr, ByVal iCertSerial As String) As Boolean
        Function FreeCertContext(ByVal iCertContext As IntPtr) As Boolean
        Function GetCertSerialNumber(ByVal iCertContext As IntPtr) As String
        Function GetCertRawData(ByVal iCertContext As IntPtr) As String
        ''' <summary>
        ''' iX509 is the hex of a DER certificate, as ReadPFXBlobToHex gives it from a .der file.
        ''' </summary>
        Function AddX509ToStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean
        Function RemoveX509FromStore(ByVal iStoreName As String, ByVal iX509 As String) As Boolean
        Function AddContextToStore(ByVal iCertStore As IntPtr, ByVal iCertContext As IntPtr) As Boolean
        Function DeleteContextFromStore(ByVal iCertContext As IntPtr) As Boolean
        Function DuplicateContext(ByVal iCertContext As IntPtr) As IntPtr
        Function FindCert(ByVal iCertStore As IntPtr, ByVal iCertName As String) As IntPtr
        ''' <summary>
        ''' Finds the certificate by store name and subject, returns whether it is there, and sets
        ''' oCertContext.
        ''' </summary>
        Function GetSignCert(ByVal pszStoreName As String, ByVal pszCertName As String) As Boolean
        Function CertX509Verify(ByVal iCertContext As IntPtr) As Boolean
        ''' <summary>
        ''' Encrypts for the certificate in the context. The tests show that text with non-ASCII
        ''' characters decrypts back unchanged.
        ''' </summary>
        Function EncryptMessage(ByVal iCertContext As IntPtr, ByVal iMsg As String) As Boolean
        ''' <summary>
        ''' Succeeds only when the store holds the certificate together with its private key.
        ''' </summary>
        Function DecryptMessage(ByVal iCertStore As IntPtr, ByVal iMsg As String) As Boolean
        ''' <summary>
        ''' iMsg is the hex of a DER signed message with the content inside it; a changed byte makes
        ''' the check fail.
        ''' </summary>
        Function VerifyMessage(ByVal iMsg As String) As Boolean
        Function PFXIsBlob(ByVal iPFXBlobFile As String) As Boolean
        Function PFXIsBlobHex(ByVal iPFXBlobHex As String) As Boolean
        Function VerifyPFXPassword(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As Boolean
        Function ImportPFXCert(ByVal iPFXBlobFile As String, ByVal iPassWord As String) As IntPtr
        Function ImportPFXCertFromBytes(ByVal iPFXBlobBytes() As Byte, ByVal iPassWord As String) As IntPtr
        Function ImportPFXCertFromHex(ByVal iPFXBlobHex As String, ByVal iPassWord As String) As IntPtr
        ''' <summary>
        ''' Returns the PFX as hex; openssl opens it with the same password and refuses a wrong one.
        ''' </summary>
        Function ExportPFXCert(ByVal iCertStore As IntPtr, ByVal iPassword As String) As String
        Function DeleteKeyContainer(ByVal strKeyContainer As String) As String
        Function ReadPFXBlob(ByVal strPath As String) As Byte()
        Function ReadPFXBlobToHex(ByVal strPath As String) As String
        ''' <summary>
        ''' The tests use the bytes of HexToBytes here to write ExportPFXCert's output to a file.
        ''' </summary>
        Function WritePFXBlob(ByVal strPath As String, ByRef arrData() As Byte) As Boolean
        Function WriteFile(ByVal iPath As String, ByVal iMsg As String) As Boolean
        ''' <summary>
        ''' Gives an empty string for a missing file.
        ''' </summary>
        Function ReadFile(ByVal iPath As String) As String
        Function BytesToHex(ByVal byte_array() As Byte) As String
        ''' <summary>
        ''' Gives Nothing for text that is not hex, such as "00GG".
        ''' </summary>
        Function HexToBytes(ByVal HexString As String) As Byte()
        Function EncodingGetString(ByRef strBytes() As Byte) As String
        Function EncodingGetBytes(ByVal strString As String) As Byte()
    End Interface
End Namespace

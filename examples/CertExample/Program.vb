''' <summary>
''' Runs the certificate library on the files it is given and prints what each step gave:
''' CertExample.exe PFX PASSWORD SUBJECT SIGNED.der CERT.der
''' </summary>
Module Program
    Sub Main(args() As String)
        ' Any other argument count prints the usage line and ends the process with exit code 2,
        ' before any certificate call.
        If args.Length <> 5 Then
            Console.WriteLine("usage: CertExample.exe PFX PASSWORD SUBJECT SIGNED.der CERT.der")
            Environment.Exit(2)
        End If
        Dim pfx = args(0), password = args(1), subject = args(2)
        Dim cert As ICertService = New clsCert

        ' A zero handle means the import failed and oErrorCode holds the reason. The rest of the
        ' steps need this store and the context found in it, so the program stops there.
        Dim pfxStore = cert.ImportPFXCert(pfx, password)
        Show("ImportPFXCert", pfxStore <> IntPtr.Zero, cert)
        If pfxStore = IntPtr.Zero Then Return
        Dim context = cert.FindCert(pfxStore, subject)
        Show("FindCert " & subject, context <> IntPtr.Zero, cert)
        If context = IntPtr.Zero Then Return
        Dim myStore = cert.OpenStore("MY")
        ' Putting the context into the user's MY store lets the decrypt step below, which opens MY
        ' afresh, find a certificate that carries the private key.
        Show("AddContextToStore MY", cert.AddContextToStore(myStore, context), cert)

        Show("EncryptMessage", cert.EncryptMessage(context, "Hello from CertExample"), cert)
        ' oEncryptMessage is hex text, so only its first 48 characters are printed.
        Console.WriteLine("  " & Left(cert.oEncryptMessage, 48) & "...")
        Show("DecryptMessage from MY", cert.DecryptMessage(cert.OpenStore("MY"), cert.oEncryptMessage), cert)
        Console.WriteLine("  " & cert.oDecryptMessage)

        ' VerifyMessage takes hex text, so the signed file is read through ReadPFXBlobToHex.
        Show("VerifyMessage " & Path.GetFileName(args(3)), cert.VerifyMessage(cert.ReadPFXBlobToHex(args(3))), cert)

        ' The export comes back as hex. It is turned into bytes and written to a temp file, and
        ' the password is then checked against that file, so the export is tested as a round trip.
        Dim exported = cert.ExportPFXCert(pfxStore, password)
        Dim exportedFile = Path.Combine(Path.GetTempPath(), "CertExample-export.pfx")
        cert.WritePFXBlob(exportedFile, cert.HexToBytes(exported))
        Show("ExportPFXCert, then VerifyPFXPassword", cert.VerifyPFXPassword(exportedFile, password), cert)
        Console.WriteLine("  " & exportedFile)

        Dim x509 = cert.ReadPFXBlobToHex(args(4))
        ' The same hex is used to add the certificate and then remove it again.
        Show("AddX509ToStore MY " & Path.GetFileName(args(4)), cert.AddX509ToStore("MY", x509), cert)
        Show("RemoveX509FromStore MY", cert.RemoveX509FromStore("MY", x509), cert)
    End Sub

    ''' <summary>
    ''' The error text comes from the one shared instance, so it reflects the call just made.
    ''' </summary>
    Private Sub Show(ByVal iStep As String, ByVal iResult As Boolean, ByVal iCert As ICertService)
        Console.WriteLine(iStep & ": " & If(iResult, "OK", "FAILED " & iCert.oErrorCode))
    End Sub
End Module

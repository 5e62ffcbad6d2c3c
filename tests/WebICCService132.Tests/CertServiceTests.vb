''' <summary>
''' The certificate library through ICertService, on the Crypt32 stand-in (stubs/crypt32), with a
''' key, certificate, PFX and signed message that openssl makes in a temp folder. System stores
''' get names of their own and are removed again.
''' </summary>
Public Class CertServiceTests
    Private Const Password As String = "pfx-Pass1"
    Private Const Message As String = "Message for the certificate tests"
    ''' <summary>
    ''' Eight hex characters from a new GUID keep the subject and store names of this run apart from
    ''' any other.
    ''' </summary>
    Private Shared ReadOnly Id As String = System.Guid.NewGuid.ToString("N").Substring(0, 8)
    Private Shared ReadOnly Subject As String = "CertTest " & Id
    ''' <summary>
    ''' Shared fields are set in textual order, so MakeFiles already sees Id and Subject; moving
    ''' this line above them would use empty values.
    ''' </summary>
    Private Shared ReadOnly Folder As String = MakeFiles()

    Private Shared Function MakeFiles() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "cert" & Id)
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "msg.txt"), Message)
        ' These make a self-signed key and certificate, the same certificate as DER, a PFX under
        ' Password, and a DER signed message that holds its content (-nodetach).
        For Each args In {"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 2 -subj ""/CN=" & Subject & "/O=Tests""",
                          "x509 -in cert.pem -outform DER -out cert.der",
                          "pkcs12 -export -inkey key.pem -in cert.pem -out user.pfx -passout pass:" & Password,
                          "smime -sign -nodetach -outform DER -in msg.txt -signer cert.pem -inkey key.pem -out signed.der"}
            ' A failure here happens while the class is being set up, so every test in the class
            ' fails.
            Assert.Equal(0, OpenSsl(dir, args))
        Next
        Return dir
    End Function

    Private Shared Function OpenSsl(ByVal dir As String, ByVal args As String) As Integer
        ' Standard error is redirected and read to its end before WaitForExit, so a full pipe
        ' cannot stall openssl and its messages stay out of the test output.
        Dim psi As New Diagnostics.ProcessStartInfo("openssl", args) With {.UseShellExecute = False, .WorkingDirectory = dir, .RedirectStandardError = True}
        Using p = Diagnostics.Process.Start(psi)
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Private Shared Function FilePath(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    Private Shared Function NewCert() As CertService.ICertService
        Return New CertService.clsCert
    End Function

    <Fact>
    Public Sub ImportPFXCertFromFileBytesAndHexGivesAStoreWhereFindCertFindsIt()
        Dim c = NewCert()
        ' File, bytes and hex each give a store in which the subject is found.
        For Each store In {c.ImportPFXCert(FilePath("user.pfx"), Password),
                           c.ImportPFXCertFromBytes(File.ReadAllBytes(FilePath("user.pfx")), Password),
                           c.ImportPFXCertFromHex(c.ReadPFXBlobToHex(FilePath("user.pfx")), Password)}
            Assert.NotEqual(IntPtr.Zero, store)
            Assert.NotEqual(IntPtr.Zero, c.FindCert(store, Subject))
        Next
    End Sub

    <Fact>
    Public Sub ImportWithAWrongPasswordAndFindOfAnAbsentSubjectFail()
        Dim c = NewCert()
        Assert.Equal(IntPtr.Zero, c.ImportPFXCert(FilePath("user.pfx"), "wrong"))
        Assert.Contains("PFXImportCertStore Error=", c.oErrorCode)
        ' The second import uses the right password, so only the missing subject makes FindCert
        ' fail.
        Assert.Equal(IntPtr.Zero, c.FindCert(c.ImportPFXCert(FilePath("user.pfx"), Password), "No such subject"))
        Assert.Contains("FindCert Error=", c.oErrorCode)
    End Sub

    <Fact>
    Public Sub PFXIsBlobAndVerifyPFXPasswordTellPFXAndPassword()
        Dim c = NewCert()
        Assert.True(c.PFXIsBlob(FilePath("user.pfx")))
        Assert.True(c.PFXIsBlobHex(c.ReadPFXBlobToHex(FilePath("user.pfx"))))
        ' A DER certificate is not taken for a PFX, either as a file or as hex.
        Assert.False(c.PFXIsBlob(FilePath("cert.der")))
        Assert.False(c.PFXIsBlobHex(c.ReadPFXBlobToHex(FilePath("cert.der"))))
        Assert.True(c.VerifyPFXPassword(FilePath("user.pfx"), Password))
        Assert.False(c.VerifyPFXPassword(FilePath("user.pfx"), "wrong"))
        Assert.Contains("PFXVerifyPassword Error=", c.oErrorCode)
    End Sub

    <Fact>
    Public Sub ExportPFXCertGivesAPFXThatOpensslReadsWithThePassword()
        Dim c = NewCert()
        Dim exported = c.ExportPFXCert(c.ImportPFXCert(FilePath("user.pfx"), Password), Password)
        Assert.Equal("", c.oErrorCode)
        c.WritePFXBlob(FilePath("export.pfx"), c.HexToBytes(exported))
        Assert.Equal(0, OpenSsl(Folder, "pkcs12 -in export.pfx -passin pass:" & Password & " -nodes -out export.pem"))
        Dim pem = File.ReadAllText(FilePath("export.pem"))
        Assert.Contains("CN = " & Subject, pem)
        Assert.Contains("PRIVATE KEY", pem)
        ' openssl refuses the export with a wrong password, so the password really protects it.
        Assert.NotEqual(0, OpenSsl(Folder, "pkcs12 -in export.pfx -passin pass:wrong -nodes -out wrong.pem"))
    End Sub

    <Fact>
    Public Sub AddContextToStoreKeepsItForANewClsCertUntilDeleteContextFromStore()
        Dim storeName = "CertTestCtx" & Id
        Dim c = NewCert()
        Dim context = c.FindCert(c.ImportPFXCert(FilePath("user.pfx"), Password), Subject)
        ' The context is added to a store named for this run. A second instance then finds it
        ' through GetSignCert and deletes it, and a third no longer finds it.
        Assert.True(c.AddContextToStore(c.OpenStore(storeName), context))
        Assert.NotEqual(IntPtr.Zero, c.FindCert(c.OpenStore(storeName), Subject))
        Dim other = NewCert()
        Assert.True(other.GetSignCert(storeName, Subject))
        Assert.True(other.DeleteContextFromStore(other.oCertContext))
        Assert.False(NewCert().GetSignCert(storeName, Subject))
        Assert.True(c.RemoveStore(storeName))
    End Sub

    <Fact>
    Public Sub AddX509ToStoreGivesACertificateThatGetSignCertFindsUntilRemoved()
        Dim storeName = "CertTestX509" & Id
        Dim c = NewCert()
        Dim x509 = c.ReadPFXBlobToHex(FilePath("cert.der"))
        Assert.True(c.AddX509ToStore(storeName, x509))
        Assert.True(NewCert().GetSignCert(storeName, Subject))
        Assert.True(c.RemoveX509FromStore(storeName, x509))
        Assert.False(NewCert().GetSignCert(storeName, Subject))
        Assert.True(c.AddX509ToStore(storeName, x509))
        Assert.True(c.RemoveStore(storeName), c.oErrorCode)
        ' On Mono a user store is a folder under .mono/certs; RemoveStore must leave no folder
        ' behind.
        Assert.False(Directory.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "certs", storeName)))
    End Sub

    <Fact>
    Public Sub EncryptMessageGivesWhatOpensslAndDecryptMessageOnTheKeysStoreTurnBack()
        Dim storeName = "CertTestKey" & Id
        Dim c = NewCert()
        Dim context = c.FindCert(c.ImportPFXCert(FilePath("user.pfx"), Password), Subject)
        Assert.True(c.EncryptMessage(context, Message), c.oErrorCode)
        File.WriteAllBytes(FilePath("enc.der"), c.HexToBytes(c.oEncryptMessage))
        ' openssl decrypts the output as DER CMS with the key, so the hex in oEncryptMessage is a
        ' standard enveloped message.
        Assert.Equal(0, OpenSsl(Folder, "cms -decrypt -inform DER -in enc.der -inkey key.pem -recip cert.pem -out dec.txt"))
        Assert.Equal(Message, File.ReadAllText(FilePath("dec.txt")))
        ' The store gets the context with its key, so the second instance can decrypt from it.
        c.AddContextToStore(c.OpenStore(storeName), context)
        Dim other = NewCert()
        Assert.True(other.DecryptMessage(other.OpenStore(storeName), c.oEncryptMessage), other.oErrorCode)
        Assert.Equal(Message, other.oDecryptMessage)
        ' The round trip with Chinese text shows that encrypting and decrypting use the same text
        ' encoding.
        Assert.True(c.EncryptMessage(context, "中文訊息 " & Message), c.oErrorCode)
        Assert.True(other.DecryptMessage(other.OpenStore(storeName), c.oEncryptMessage), other.oErrorCode)
        Assert.Equal("中文訊息 " & Message, other.oDecryptMessage)
        c.RemoveStore(storeName)
    End Sub

    <Fact>
    Public Sub DecryptMessageFailsWhenNoStoreHoldsTheKey()
        Dim c = NewCert()
        Assert.True(c.EncryptMessage(c.FindCert(c.ImportPFXCert(FilePath("user.pfx"), Password), Subject), Message))
        Dim withoutKey = c.OpenMemoryStore()
        ' Through its serial the memory store gets the certificate but no private key, so
        ' decrypting must fail.
        c.SetCertSerialToStore(withoutKey, c.GetCertSerialFromContext(c.FindCert(c.ImportPFXCert(FilePath("user.pfx"), Password), Subject)))
        Assert.False(c.DecryptMessage(withoutKey, c.oEncryptMessage))
        Assert.Contains("CryptDecryptMessage Data Size Error=", c.oErrorCode)
        Assert.Equal("", c.oDecryptMessage)
    End Sub

    <Fact>
    Public Sub VerifyMessageTellsAnOpensslSignedMessageFromAChangedOne()
        Dim c = NewCert()
        Dim signed = File.ReadAllBytes(FilePath("signed.der"))
        Assert.True(c.VerifyMessage(c.BytesToHex(signed)), c.oErrorCode)
        ' Hex search finds the message bytes inside the signed DER, and dividing by 2 turns the
        ' character index into a byte index. Flipping one bit there changes the signed content.
        Dim at = c.BytesToHex(signed).IndexOf(c.BytesToHex(Text.Encoding.ASCII.GetBytes(Message))) \ 2
        Assert.True(at > 0)
        signed(at) = signed(at) Xor CByte(1)
        Assert.False(c.VerifyMessage(c.BytesToHex(signed)))
        Assert.Contains("CryptVerifyMessageSignature", c.oErrorCode)
    End Sub

    <Fact>
    Public Sub CertSerialFromAContextSetIntoAMemoryStoreIsFoundThere()
        Dim c = NewCert()
        Dim serial = c.GetCertSerialFromContext(c.FindCert(c.ImportPFXCert(FilePath("user.pfx"), Password), Subject))
        Assert.NotEqual("", serial)
        Dim store = c.OpenMemoryStore()
        Assert.True(c.SetCertSerialToStore(store, serial), c.oErrorCode)
        Assert.NotEqual(IntPtr.Zero, c.FindCert(store, Subject))
    End Sub

    <Fact>
    Public Sub FileAndHexHelpersRoundTrip()
        Dim c = NewCert()
        Assert.True(c.WriteFile(FilePath("line.txt"), "one line"))
        Assert.Equal("one line", c.ReadFile(FilePath("line.txt")))
        ' A missing file reads as an empty string, not an exception.
        Assert.Equal("", c.ReadFile(FilePath("missing.txt")))
        Assert.Equal("00FF10", c.BytesToHex({0, 255, 16}))
        Assert.Equal(New Byte() {0, 255, 16}, c.HexToBytes("00FF10"))
        ' Text that is not hex gives Nothing rather than an exception.
        Assert.Null(c.HexToBytes("00GG"))
    End Sub
End Class

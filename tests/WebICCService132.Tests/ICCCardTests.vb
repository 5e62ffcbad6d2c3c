''' <summary>
''' ICCCard's other public calls, in this process on the card stand-in with one reader.
''' </summary>
Public Class ICCCardTests
    Implements IDisposable
    ''' <summary>
    ''' Each test gets its own folder and copy of the sample card, because xUnit makes a new
    ''' instance for each test.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "icc" & System.Guid.NewGuid.ToString("N"))
    Private ReadOnly mCard As String = Path.Combine(mFolder, "Reader A.card")
    Private ReadOnly mICC As New ICCCard

    Public Sub New()
        Directory.CreateDirectory(mFolder)
        File.Copy(Path.Combine(ProgramHost.BinDir, "sample.card"), mCard)
        ' The card file is named after the reader set below. The environment variable applies to
        ' the whole process, which is why the assembly runs its tests one at a time.
        Environment.SetEnvironmentVariable("WINSCARD_READERS", mCard)
        mICC.iCardReaderName = "Reader A"
        ' ConnectCard answers "Y" when connected, and the applet is selected before any card
        ' command runs.
        Assert.Equal("Y", mICC.ConnectCard("Y"))
        mICC.SelectAPID()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mICC.ReleaseContext()
        Directory.Delete(mFolder, True)
    End Sub

    <Fact>
    Public Sub ChangePIN2VerifiesTheDefaultPin()
        ' ChangePIN2 fails while the PIN is anything else, and passes once the PIN is
        ' F0F0F0F0F0F0F0F0.
        mICC.ChangePIN2()
        Assert.Equal("ChangePIN2-ChangePIN2 Error", mICC.oErrorCode)
        mICC.ChangePIN("F0F0F0F0F0F0F0F0")
        mICC.ChangePIN2()
        Assert.Equal("", mICC.oErrorCode)
    End Sub

    <Fact>
    Public Sub ResetCardEndsTheConnection()
        mICC.ResetCard()
        Assert.Equal("", mICC.oErrorCode)
        mICC.GenerateRN()
        ' After the reset, the next command fails as early as selecting the applet.
        Assert.Equal("GenerateRN-SelectAPID Error", mICC.oErrorCode)
    End Sub

    <Fact>
    Public Sub EstablishCardConnecitonAndGetCardStatusSeeTheCard()
        mICC.EstablishCardConneciton()
        Assert.Equal(1, mICC.oCardReaderCnt)
        ' 6 and 1 are the PC/SC card states SCARD_SPECIFIC and SCARD_ABSENT: ready for use, then
        ' no card once the file is renamed.
        Assert.Equal(6, mICC.GetCardStatus())
        File.Move(mCard, mCard & ".out")
        Assert.Equal(1, mICC.GetCardStatus())
    End Sub

    <Fact>
    Public Sub TermAuthC4AndReadEF1001TalkToTheCard()
        mICC.iC4AuthCode = "0011223344556677"
        mICC.TermAuthC4()
        ' 0x90 is the SW1 byte of a successful ISO 7816 response.
        Assert.Equal(&H90, mICC.SW1)
        mICC.Read_EF1001()
        Assert.Equal("0040000", mICC.oIssueBank)
        Assert.Equal("0040009876543210", mICC.oPBActNo(1))
    End Sub

    <Fact>
    Public Sub UpdateEF1002WritesTheGivenAccountsOnly()
        ' A list of two entries is refused.
        mICC.iTransActNo = "a~b"
        mICC.UpdateEF1002()
        Assert.Equal("UpdateEF1002-Max 8 TransActNo", mICC.oErrorCode)
        ' With eight "~"-separated fields, only the non-empty first field is written, so the
        ' second account is left as it was.
        mICC.iTransActNo = "004000000040005555555555~~~~~~~"
        mICC.UpdateEF1002()
        Assert.Equal("", mICC.oErrorCode)
        mICC.Read_EF1001_EF1002()
        Assert.Equal("0040040005555555555", mICC.oTransActNo(0))
        Assert.Equal("0040040009876543210", mICC.oTransActNo(1))
    End Sub

    <Fact>
    Public Sub UpdateEF0002AndReadEF0002KeepTheOpenDate()
        ' Reads the open date from EF0002, which UpdateEF0002 refuses to write while iOpenDate is
        ' unset.
        Assert.Equal("20261215", mICC.ReadEF0002(1))
        mICC.UpdateEF0002()
        Assert.Equal("UpdateEF0002-No OpenDate", mICC.oErrorCode)
        mICC.iOpenDate = "20270101"
        mICC.UpdateEF0002()
        Assert.Equal("", mICC.oErrorCode)
        Assert.Contains("EF0002=20270101", File.ReadAllText(mCard))
    End Sub

    <Fact>
    Public Sub PackUndoesUnPack()
        ' unPack maps each hex digit to the character at "0" plus its value, so A becomes ":" and
        ' F becomes "?"; Pack reverses this.
        Assert.Equal("4:0?", mICC.unPack("4A0F"))
        Assert.Equal("4A0F", mICC.Pack("4:0?"))
    End Sub

    <Fact>
    Public Sub MechanismAttributeNamesEachMechanismByItsOwnBit()
        Dim swallowOnly As New modICCWinCard.ByteArray With {.Bytes = {&H1, 0, 0, 0}}
        ' The first byte set to 1 marks only swallowing, so each mechanism is tested on its own
        ' bit.
        Assert.Equal("Card swallowing [YES] Card ejection [NO] Card capture [NO]", show_byte_array_as(swallowOnly, 4, SHOW_AS_MECH))
    End Sub

    <Fact>
    Public Sub NativeStructuresKeepTheWindowsLayout()
        Assert.Equal(28, Runtime.InteropServices.Marshal.SizeOf(GetType(modICCWinCard.DCB)))
        Assert.Equal(16, Runtime.InteropServices.Marshal.SizeOf(GetType(modICCWinCard.GUID)))
        ' Two pointer-sized fields plus 48 bytes, so the size depends on whether the process is
        ' 32- or 64-bit.
        Assert.Equal(IntPtr.Size * 2 + 48, Runtime.InteropServices.Marshal.SizeOf(GetType(modICCWinCard.SCARD_READERSTATE)))
        Assert.Equal(76, Runtime.InteropServices.Marshal.SizeOf(GetType(modICCWinCard.SCARD_ATRMASK)))
    End Sub
End Class

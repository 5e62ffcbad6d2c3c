Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' The card commands, posted to the running program with two readers, each holding a fresh copy of
''' the sample card (stubs/winscard/sample.card).
''' </summary>
Public Class CardTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own host, which Dispose
    ''' releases.
    ''' </summary>
    Private ReadOnly mHost As New ProgramHost()
    ''' <summary>
    ''' The issuer remark the sample card answers, as hex digits.
    ''' </summary>
    Private Const Remark As String = "0123456789ABCDEF0123456789ABCD404040404040404040404040404040"

    Public Sub Dispose() Implements IDisposable.Dispose
        mHost.Dispose()
    End Sub

    ''' <summary>
    ''' Asserts a TRUE result and puts the whole answer in the failure message. It returns the
    ''' answer so that callers can read its message through ProgramHost.Msg.
    ''' </summary>
    Private Function Ok(command As String, commandString As String, Optional sessionID As String = "") As JObject
        Dim answer = mHost.Send(command, commandString, sessionID)
        Assert.True("TRUE" = answer("result").ToString(), command & ": " & answer.ToString())
        Return answer
    End Function

    ''' <summary>
    ''' Returns the error code so that callers can compare its exact text, prefixes included.
    ''' </summary>
    Private Function Fails(command As String, commandString As String) As String
        Dim answer = mHost.Send(command, commandString)
        Assert.Equal("ERROR", answer("result").ToString())
        Return answer("ErrorCode").ToString()
    End Function

    ''' <summary>
    ''' Renaming the card file takes the card out: afterwards ConnectGetStatus answers "N" and
    ''' ConnectCard fails.
    ''' </summary>
    Private Sub Pull(reader As String)
        File.Move(mHost.CardFile(reader), mHost.CardFile(reader) & ".out")
    End Sub

    Private Sub Reinsert(reader As String)
        File.Move(mHost.CardFile(reader) & ".out", mHost.CardFile(reader))
    End Sub

    ''' <summary>
    ''' Only AtmTrxNo, PIN, PCode and SessionCD change between calls. The defaults hold the card's
    ''' right PIN, so a test passes only the part it tests.
    ''' </summary>
    Private Shared Function Tac(atmTrxNo As String, Optional pin As String = "1234", Optional pCode As String = "2520", Optional sessionCD As String = "") As String
        Return New JObject From {{"PIN", pin}, {"CardType", "NO1"}, {"AtmTrxNo", atmTrxNo}, {"PCode", pCode},
            {"YYYYMMDDHHMMSS", "20261215123000"}, {"HostTerm", "T01"}, {"TermMac", "MAC1"}, {"PBActNo", "0040001234567890"},
            {"TransActNo", "0040040009876543210"}, {"TrxAmt", "123.45"}, {"StoreID", "S9"}, {"TaxKind", "15001"},
            {"TaxSeqNo", "77"}, {"RN", "00"}, {"IDNo", "A123456789"}, {"SessionCD", sessionCD}}.ToString()
    End Function

    <Fact>
    Public Sub GetCardReaderCntNamesBothReaders()
        ' Each reader name is followed by "^", the last one included.
        Dim msg = ProgramHost.Msg(Ok("GetCardReaderCnt", ""))
        Assert.Equal("2", msg("CardReaderCnt").ToString())
        Assert.Equal("Reader A^Reader B^", msg("CardReaderName").ToString())
    End Sub

    <Fact>
    Public Sub ConnectCardByNameAndReadCardInfoAnswerTheCardsIssuerAndAccounts()
        ' Connecting and reading answer the same card fields, and each list field ends with "^".
        For Each msg In {ProgramHost.Msg(Ok("ConnectCardByName", "Reader B")), ProgramHost.Msg(Ok("ReadCardInfo", ""))}
            Assert.Equal("0040000", msg("IssueBank").ToString())
            Assert.Equal(Remark, msg("IssueRemark").ToString())
            ' The unPack form of the remark: hex digits A to F become ":" to "?", as
            ' PackUndoesUnPack asserts.
            Assert.Equal("0123456789:;<=>?0123456789:;<=404040404040404040404040404040", msg("IssueRemark1").ToString())
            Assert.Equal("0040001234567890^0040009876543210^", msg("PBActNo").ToString())
            Assert.Equal("0040040001234567890^0040040009876543210^", msg("TransActNo").ToString())
        Next
        ' With no reader name the error is refused at the start and carries the command name as
        ' its prefix.
        Assert.Equal("ConnectCardByName-No CardReaderName", Fails("ConnectCardByName", ""))
    End Sub

    <Fact>
    Public Sub ConnectCardByNameWorksACardThatNegotiatesT0()
        ' An extra PROTOCOL=T0 line in the card file makes the card negotiate T0, and the same
        ' data still comes back.
        File.AppendAllText(mHost.CardFile("Reader B"), "PROTOCOL=T0" & vbLf)
        Assert.Equal("0040000", ProgramHost.Msg(Ok("ConnectCardByName", "Reader B"))("IssueBank").ToString())
    End Sub

    <Fact>
    Public Sub ConnectCardNeedsACardInTheReader()
        Assert.Equal("Y", ProgramHost.Msg(Ok("ConnectCard", "Reader A"))("CardConnectFlag").ToString())
        Pull("Reader A")
        ' The command name appears twice in the prefix when the error comes from inside the
        ' connect.
        Assert.Equal("ConnectCard-ConnectCard-CardConnect Error!", Fails("ConnectCard", "Reader A"))
        Assert.Equal("ConnectCard-No CardReaderName", Fails("ConnectCard", ""))
    End Sub

    <Fact>
    Public Sub DisConnectCardAndReleaseContextEndTheConnection()
        ' Either way of ending the connection leaves ReadCardInfo failing inside ParseEF1001.
        For Each name In {"DisConnectCard", "ReleaseContext"}
            Ok("ConnectCard", "Reader A")
            Ok("ReadCardInfo", "")
            Ok(name, "")
            Assert.StartsWith("ReadCardInfo-ParseEF1001-", Fails("ReadCardInfo", ""))
        Next
    End Sub

    <Fact>
    Public Sub VerifyPINPassesTheRightPinAndLocksAfterTheRetries()
        Ok("ConnectCardByName", "Reader A")
        Ok("VerifyPIN", "1234")
        ' After three wrong tries even the right PIN is answered "Card Locked", and the card file
        ' records TRIES=0.
        For i = 1 To 3
            Assert.Equal("VerifyPIN-VerifyPin Error", Fails("VerifyPIN", "9999"))
        Next
        Assert.Equal("Card Locked", Fails("VerifyPIN", "1234"))
        Assert.Contains("TRIES=0", File.ReadAllText(mHost.CardFile("Reader A")))
    End Sub

    <Fact>
    Public Sub VerifyPIN2TellsVerifiedFromNot()
        Ok("ConnectCardByName", "Reader A")
        ' VerifyPIN2 fails until VerifyPIN has passed on this connection.
        Assert.Equal("VerifyPIN2-VerifyPIN2-VerifyPin Error", Fails("VerifyPIN2", ""))
        Ok("VerifyPIN", "1234")
        Ok("VerifyPIN2", "")
    End Sub

    <Fact>
    Public Sub ChangePINMakesTheNewPinTheOneThatPasses()
        Ok("ConnectCardByName", "Reader A")
        Ok("VerifyPIN", "1234")
        Ok("ChangePIN", "5678")
        ' The new PIN is stored padded with F to 16 hex digits: "5678" and twelve F.
        Assert.Contains("EF00C2=5678FFFFFFFFFFFF", File.ReadAllText(mHost.CardFile("Reader A")))
        Ok("VerifyPIN", "5678")
        Fails("VerifyPIN", "1234")
    End Sub

    <Fact>
    Public Sub GenerateRNAnswersNewRandomHex()
        Ok("ConnectCardByName", "Reader A")
        Dim first = ProgramHost.Msg(Ok("GenerateRN", ""))("RN").ToString()
        ' 16 upper-case hex digits are 8 bytes, and two calls in a row differ.
        Assert.Matches("^[0-9A-F]{16}$", first)
        Assert.NotEqual(first, ProgramHost.Msg(Ok("GenerateRN", ""))("RN").ToString())
    End Sub

    ''' <summary>
    ''' Each AtmTrxNo puts its own fields into the block the card logs; ParseEF1080 lists the
    ''' records with the sequence numbers and TACs that GenerateTAC answered.
    ''' </summary>
    <Fact>
    Public Sub GenerateTACLogsEachTransactionKindAndParseEF1080ListsThem()
        ' An amount of 123.45 appears as the 14 digits 00000000012345. head is the amount,
        ' HostTerm, TermMac and the timestamp from Tac, in that order.
        Dim amt = "00000000012345", head = amt & "T01MAC120261215123000"
        ' Each block starts with the PCode that gets logged. 02621 logs 2510 even though Tac sends
        ' 2520, and 02670 and 02672 log only PCode, TermMac and the account.
        Dim blocks As New Dictionary(Of String, String) From {
            {"02621", "2510" & head & "0040001234567890"},
            {"02622", "2520" & head & "0040009876543210" & "0040001234567890"},
            {"02623", "2520" & head & "15001" & "0040001234567890" & "0000010123456789"},
            {"02624", "2520" & head & "0040001234567890"},
            {"02670", "2520MAC10040001234567890"},
            {"02672", "2520MAC10040001234567890"}}
        Ok("ConnectCardByName", "Reader A")
        Dim expected = ""
        Dim seq = 0
        For Each kind In blocks
            Dim msg = ProgramHost.Msg(Ok("GenerateTAC", Tac(kind.Key)))
            seq += 1
            ' On a fresh card the sequence counts up from 1, eight digits with leading zeros, e.g.
            ' 00000001 for the first TAC.
            Assert.Equal(seq.ToString("00000000"), msg("tacTrxSeqDec").ToString())
            Assert.Equal("8", msg("tacLength").ToString())
            Assert.Matches("^[0-9A-F]{16}$", msg("tacTAC2").ToString())
            ' tacTAC is "000A" followed by the 16-digit tacTAC2; tacLength is its 8 bytes.
            Assert.Equal("000A" & msg("tacTAC2").ToString(), msg("tacTAC").ToString())
            ' Each TrxInfo entry is "sequence,block,TAC2" ended by "~", in the order the TACs were
            ' made.
            expected &= msg("tacTrxSeqDec").ToString() & "," & kind.Value & "," & msg("tacTAC2").ToString() & "~"
        Next
        Dim log = ProgramHost.Msg(Ok("ParseEF1080", ""))
        ' Six kinds gave six records.
        Assert.Equal("6", log("Count").ToString())
        Assert.Equal(expected, log("TrxInfo").ToString())
    End Sub

    <Fact>
    Public Sub GenerateTACRefusesAnUnknownKindAndAWrongPinWithoutLogging()
        Ok("ConnectCardByName", "Reader A")
        Assert.Equal("GenerateTAC-GenerateTAC-Tac AtmTrxNo Error", Fails("GenerateTAC", Tac("09999")))
        Assert.Equal("GenerateTAC-GenerateTAC-TAC VerifyPIN Error", Fails("GenerateTAC", Tac("02621", "9999")))
        ' Neither refused call wrote a record.
        Assert.Equal("0", ProgramHost.Msg(Ok("ParseEF1080", ""))("Count").ToString())
    End Sub

    <Fact>
    Public Sub GenerateTACWithSessionCDRefusesAnotherSession()
        Ok("ConnectCardByName", "Reader A")
        ' With SessionCD "Y" the answer carries a 14-digit session ID. The PCode 2590 passed here
        ' is what gets logged, unlike 02621 above.
        Dim session = ProgramHost.Msg(Ok("GenerateTAC", Tac("02670", pCode:="2590", sessionCD:="Y")))("tacSessionID").ToString()
        Assert.Matches("^\d{14}$", session)
        Assert.Contains("25900040001234567890MAC10040001234567890", ProgramHost.Msg(Ok("ParseEF1080", ""))("TrxInfo").ToString())
        ' The session ID from GenerateTAC is accepted, and any other one is refused with an empty
        ' ResponseMsg.
        Ok("ParseEF1080", "", session)
        Dim answer = mHost.Send("ParseEF1080", "", "other")
        Assert.Equal("ERROR", answer("result").ToString())
        Assert.Equal("請檢查是否其他人使用中(SessionID不同)", answer("ErrorCode").ToString())
        Assert.Equal("", answer("ResponseMsg").ToString())
        ' The answer is not checked; the count that stays at 1 shows this call from the other
        ' session logged nothing.
        mHost.Send("GenerateTAC", Tac("02621"), "other")
        Assert.Equal("1", ProgramHost.Msg(Ok("ParseEF1080", "", session))("Count").ToString())
    End Sub

    <Fact>
    Public Sub ConnectGetStatusTellsWhetherACardIsIn()
        Assert.Equal("Y", ProgramHost.Msg(Ok("ConnectGetStatus", "Reader B"))("CardStatus").ToString())
        Pull("Reader B")
        Assert.Equal("N", ProgramHost.Msg(Ok("ConnectGetStatus", "Reader B"))("CardStatus").ToString())
    End Sub

    <Fact>
    Public Sub PlugOutAndReInsertSeesTheCardPulledAndPutBack()
        ' PlugOutAndReInsert waits for the card to be pulled and put back, so it runs on another
        ' task while the test pulls and reinserts 3 seconds apart.
        Dim answer = Threading.Tasks.Task.Run(Function() mHost.Send("PlugOutAndReInsert", "Reader A"))
        Thread.Sleep(3000)
        Pull("Reader A")
        Thread.Sleep(3000)
        Reinsert("Reader A")
        Assert.Equal("YES", ProgramHost.Msg(answer.Result)("PlugOutAndReInsert").ToString())
        ' Without a pull in between, the same command answers "NO".
        Assert.Equal("NO", ProgramHost.Msg(Ok("PlugOutAndReInsert", "Reader A"))("PlugOutAndReInsert").ToString())
    End Sub

    <Fact>
    Public Sub CheckLoginPBActNoAnswersTheAccountOnlyWhenTheCardHasIt()
        ' 0040009876543210 is the card's second account, so it is echoed back. An account that is
        ' not on the card gives an empty LoginPBActNo, yet the result is still TRUE.
        Dim login = Function(actNo As String) New JObject From {{"CardReaderName", "Reader A"}, {"PBActNo", actNo}}.ToString()
        Assert.Equal("0040009876543210", ProgramHost.Msg(Ok("CheckLoginPBActNo", login("0040009876543210")))("LoginPBActNo").ToString())
        Assert.Equal("", ProgramHost.Msg(Ok("CheckLoginPBActNo", login("0040005555555555")))("LoginPBActNo").ToString())
        Assert.Equal("CheckLoginPBActNo-No CardReaderName", Fails("CheckLoginPBActNo", "{""CardReaderName"":"""",""PBActNo"":""1""}"))
    End Sub
End Class

Imports Newtonsoft.Json.Linq

Public Class ServiceTests
    Implements IClassFixture(Of ProgramHost)
    Private ReadOnly mHost As ProgramHost

    Public Sub New(host As ProgramHost)
        mHost = host
    End Sub

    <Fact>
    Public Sub StartBringsUpBothListenersAndWritesTheLog()
        For Each url In {ProgramHost.HttpUrl, ProgramHost.HttpsUrl}
            Dim answer = ProgramHost.Post(url, "")
            Assert.Equal("TRUE", answer("result").ToString())
            Assert.Equal("Test18443", answer("ResponseMsg").ToString())
        Next
        Dim log = File.ReadAllText(mHost.LogFile)
        Assert.Contains("StartProc", log)
        Assert.Contains("listener2.BeginGetContext", log)
        Assert.Contains("Listener2Callback", log)
        Assert.DoesNotContain("Exception", log)
    End Sub

    <Fact>
    Public Sub EchoTestAnswersItsStringAndFallsBackOnBadBodies()
        Dim answer = mHost.Send("EchoTest", "abc")
        Assert.Equal("TRUE", answer("result").ToString())
        Assert.Equal("abc", answer("ResponseMsg").ToString())
        answer = ProgramHost.Post(ProgramHost.HttpsUrl, "not json")
        Assert.Equal("TRUE", answer("result").ToString())
        Assert.Equal("Test", answer("ResponseMsg").ToString())
        answer = mHost.Send("Nope", "")
        Assert.Equal("ERROR", answer("result").ToString())
        Assert.Equal("Command Error", answer("ErrorCode").ToString())
    End Sub
End Class

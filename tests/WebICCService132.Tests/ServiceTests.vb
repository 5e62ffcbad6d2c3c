Imports System.Net.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Through IClassFixture, xUnit creates one ProgramHost for all tests in this class, passes it to
''' each test instance's constructor, and disposes it after the last test.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of ProgramHost)
    Private ReadOnly mHost As ProgramHost

    Public Sub New(host As ProgramHost)
        mHost = host
    End Sub

    <Fact>
    Public Sub StartBringsUpBothListenersAndWritesTheLog()
        ' An empty body gets the same TRUE answer and test message from both listeners.
        For Each url In {ProgramHost.HttpUrl, ProgramHost.HttpsUrl}
            Dim answer = ProgramHost.Post(url, "")
            Assert.Equal("TRUE", answer("result").ToString())
            Assert.Equal("Test18443", answer("ResponseMsg").ToString())
        Next
        Dim log = File.ReadAllText(mHost.LogFile)
        Assert.Contains("StartProc", log)
        Assert.Contains("listener2.BeginGetContext", log)
        Assert.Contains("Listener2Callback", log)
        ' None of the preceding requests may have logged an exception.
        Assert.DoesNotContain("Exception", log)
    End Sub

    <Fact>
    Public Sub EchoTestAnswersItsStringAndFallsBackOnBadBodies()
        Dim answer = mHost.Send("EchoTest", "abc")
        Assert.Equal("TRUE", answer("result").ToString())
        Assert.Equal("abc", answer("ResponseMsg").ToString())
        ' A body that is not JSON is not rejected; the HTTPS listener still answers TRUE with its
        ' plain test message.
        answer = ProgramHost.Post(ProgramHost.HttpsUrl, "not json")
        Assert.Equal("TRUE", answer("result").ToString())
        Assert.Equal("Test", answer("ResponseMsg").ToString())
        ' An unknown command yields ERROR with a command error code instead of an echo.
        answer = mHost.Send("Nope", "")
        Assert.Equal("ERROR", answer("result").ToString())
        Assert.Equal("Command Error", answer("ErrorCode").ToString())
    End Sub

    <Fact>
    Public Sub OnlyTheBanksPageGetsAnAnswer()
        Dim bank = New ClassLibrary1.ProductionCode().GetAllowOrigin()
        For Each origin In {"https://other.example", bank}
            Using client As New HttpClient
                Dim request As New HttpRequestMessage(HttpMethod.Post, ProgramHost.HttpUrl) With {.Content = New StringContent("{""Command"":""EchoTest"",""CommandString"":""abc""}")}
                request.Headers.Add("Origin", origin)
                Dim response = client.SendAsync(request).Result
                ' The first argument compares the origins, so the echoed "abc" must appear for the
                ' bank's origin and must be absent for any other.
                Assert.Equal(origin = bank, response.Content.ReadAsStringAsync().Result.Contains("abc"))
                ' Whichever origin asked, the response carries exactly one
                ' Access-Control-Allow-Origin value, and it is the bank's.
                Assert.Equal(bank, response.Headers.GetValues("Access-Control-Allow-Origin").Single())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ListenerOneStillAnswersAfterAClientDropsItsConnection()
        Using client As New Net.Sockets.Socket(Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
            client.Connect("localhost", 18080)
            client.Send(Text.Encoding.ASCII.GetBytes("POST / HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & "Content-Length: 2" & vbCrLf & vbCrLf & "{}"))
            ' Linger on with a zero timeout makes disposing the socket reset the connection
            ' instead of closing it gracefully, before any reply is read.
            client.LingerState = New Net.Sockets.LingerOption(True, 0)
        End Using
        ' The pause gives the listener time to meet the reset connection before the next request
        ' checks that it still answers.
        Threading.Thread.Sleep(1000)
        Assert.Equal("abc", mHost.Send("EchoTest", "abc")("ResponseMsg").ToString())
    End Sub
End Class

Imports System.Diagnostics
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts the built program as its users do (mono WebICCService132.exe, on the display of the
''' test run) with one fresh copy of the sample card a reader, and posts JSON to it.
''' </summary>
Public Class ProgramHost
    Implements IDisposable
    Public Const HttpUrl As String = "http://localhost:18080/"
    Public Const HttpsUrl As String = "https://localhost:18443/"
    ''' <summary>
    ''' Each host gets its own temporary folder, named with a new GUID in "N" format (32 hex digits,
    ''' no dashes), so card copies from separate hosts never collide; Dispose deletes it with
    ''' everything in it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "icc" & System.Guid.NewGuid.ToString("N"))
    Public Shared ReadOnly BinDir As String = Path.GetDirectoryName(GetType(ProgramHost).Assembly.Location)
    ''' <summary>
    ''' The tests read the started program's log from this path beside the test assemblies.
    ''' </summary>
    Public ReadOnly LogFile As String = Path.Combine(BinDir, "WebICCService132.log")
    Private ReadOnly mProcess As Process

    Public Sub New()
        ' By default the program sees two readers, each backed by its own copy of the sample card.
        Me.New("Reader A", "Reader B")
    End Sub

    Friend Sub New(ParamArray readers() As String)
        Directory.CreateDirectory(Folder)
        For Each r In readers
            ' File.Copy is called without overwrite, so a reader name given twice throws here. For
            ' example, "Reader A" becomes "Reader A.card" inside Folder.
            File.Copy(Path.Combine(BinDir, "sample.card"), CardFile(r))
        Next
        ' The old log is removed before the start, so the log tests read only lines written by
        ' this run.
        File.Delete(LogFile)
        ' The exe path is quoted so a BinDir containing spaces still reaches mono as one argument.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(BinDir, "WebICCService132.exe") & """")
        ' UseShellExecute must be False for the EnvironmentVariables set on the next line to reach
        ' the child process.
        psi.UseShellExecute = False
        ' The child gets every card path, colon-separated and in reader order, for example
        ' "<Folder>/Reader A.card:<Folder>/Reader B.card".
        psi.EnvironmentVariables("WINSCARD_READERS") = String.Join(":", readers.Select(Function(r) CardFile(r)))
        mProcess = Process.Start(psi)
        ' The constructor polls the HTTPS listener up to 120 times with 250 ms pauses, about 30
        ' seconds plus request time. Any exception, such as a refused connection or an answer that
        ' is not JSON, counts as not yet ready.
        For i = 1 To 120
            Try
                Post(HttpsUrl, "")
                Exit For
            Catch ex As Exception
                Thread.Sleep(250)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The same name-to-path mapping feeds both the card copy and the environment variable, so a
    ''' test can find the file behind any reader.
    ''' </summary>
    Public Function CardFile(reader As String) As String
        Return Path.Combine(Folder, reader & ".card")
    End Function

    ''' <summary>Posts a body and returns the program's JSON answer.</summary>
    Public Shared Function Post(url As String, body As String) As JObject
        Using client As New HttpClient
            client.Timeout = TimeSpan.FromSeconds(60)
            ' ConnectionClose makes every Post open a fresh connection instead of reusing one.
            client.DefaultRequestHeaders.ConnectionClose = True
            ' This blocks on .Result. JObject.Parse throws if the answer is not JSON, which the
            ' startup poll depends on.
            Return JObject.Parse(client.PostAsync(url, New StringContent(body)).Result.Content.ReadAsStringAsync().Result)
        End Using
    End Function

    ''' <summary>Sends one command; ResponseMsg is parsed when it holds JSON.</summary>
    Public Function Send(command As String, commandString As String, Optional sessionID As String = "") As JObject
        ' Commands go to the plain HTTP listener as one JSON object with the keys Command,
        ' CommandString and SessionID; an omitted session is sent as an empty string.
        Return Post(HttpUrl, New JObject From {{"Command", command}, {"CommandString", commandString}, {"SessionID", sessionID}}.ToString())
    End Function

    Public Shared Function Msg(answer As JObject) As JObject
        ' ResponseMsg arrives as text; this parses that text again as a nested JSON object and
        ' throws when it is not JSON.
        Return JObject.Parse(answer("ResponseMsg").ToString())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is waited on until it has ended, and only then is its card folder deleted.
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

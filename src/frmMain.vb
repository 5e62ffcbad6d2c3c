Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Timers
Imports ClassLibrary1
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Runs as a tray-resident form that hosts one or two local HTTP listeners, turns each JSON request
''' body into a command name and command string, and answers with a JSON envelope built from
''' smart-card operations on a shared ICCCard instance. Startup goes Load, then ReleaseContext, then
''' StartProc, then ServiceStart, where worker threads arm the listeners; checkLocal then posts an
''' empty body to the local port to confirm a TRUE echo. Each listener callback stores the parsed
''' request in form fields and calls SetResponseMsg. SetResponseMsg checks the session, dispatches
''' to one handler, and serializes mErrorCode and mResponseMsg into mResponseJson, which the
''' callback writes back. Closing the window only hides it; the tray menu's close item stops the
''' threads and really exits.
''' </summary>
Public Class frmMain
    ''' <summary>
    ''' Single card object shared by every command handler across requests; handlers set its i*
    ''' inputs, call a method, then read its o* outputs and treat a non-empty oErrorCode as failure.
    ''' </summary>
    Private mICC As New ICCCard
    Private mSSL As New clsSSL
    Dim HttpThread1 As Thread
    Dim HttpThread2 As Thread
    ''' <summary>
    ''' Listeners are created once here; HttpListenerEx1 and HttpListenerEx2 only create new ones
    ''' when these are Nothing.
    ''' </summary>
    Dim listener1 As New HttpListener()
    Dim listener2 As New HttpListener()
    Dim mProd As New ProductionCode
    ''' <summary>
    ''' Written by the listener callbacks from the request's Command field and read by
    ''' SetResponseMsg's Select Case.
    ''' </summary>
    Dim mCommand As String = ""
    ''' <summary>
    ''' Raw argument for the chosen command: a reader name, a PIN, plain text, or a nested JSON
    ''' string for GenerateTAC and CheckLoginPBActNo.
    ''' </summary>
    Dim mCommandString As String = ""
    Dim mRequestJson As String = ""
    Dim mRoutine As String = ""
    ''' <summary>
    ''' Reset at the start of PlugOutAndReInsert and set by the timer routine when the
    ''' plug-out/re-insert cycle ends, so the waiting request can return early.
    ''' </summary>
    Dim PlugOutDone As New ManualResetEvent(False)
    ''' <summary>
    ''' Polls the reader once per second during PlugOutAndReInsert; its Elapsed handler is added and
    ''' removed per request.
    ''' </summary>
    Dim mPlugOutTimer As New Timers.Timer
    ''' <summary>
    ''' Empty after a handler means success; SetResponseMsg maps it to result TRUE, anything else to
    ''' ERROR.
    ''' </summary>
    Dim mErrorCode As String = ""
    ''' <summary>
    ''' Handler payload, usually an indented JSON string, placed under ResponseMsg in the envelope.
    ''' </summary>
    Dim mResponseMsg As String = ""
    ''' <summary>
    ''' Final response body the callbacks send; cleared to empty when the Origin check fails.
    ''' </summary>
    Dim mResponseJson As String = ""
    ''' <summary>
    ''' Set to "NO" for empty-body probes; GenerateTAC reads SessionCD from its own arguments and
    ''' issues a new session only when it is "Y".
    ''' </summary>
    Dim mSessionCD As String = ""
    ''' <summary>
    ''' SessionID from the current request, empty when the request carries none.
    ''' </summary>
    Dim sSessionID As String = ""
    ''' <summary>
    ''' Session last issued by a successful GenerateTAC with SessionCD "Y"; later requests that send
    ''' a SessionID must match it.
    ''' </summary>
    Dim mSessionID As String = ""
    ''' <summary>
    ''' "Y" while RestartService runs, so a second click during a restart does nothing.
    ''' </summary>
    Dim flgRestart As String = ""
    ''' <summary>
    ''' Only tsmiClose sets this, letting FormClosing allow the close instead of hiding to the tray.
    ''' </summary>
    Dim bolClose As Boolean = False
    Dim bolLoaded As Boolean = False
    Dim logfile As String
    ''' <summary>
    ''' Set to "N" when a plug-out wait begins and to "Y" when the polling routine finishes it.
    ''' </summary>
    Dim flgFinish As String = "N"

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Mono raises Load again each time ShowInTaskbar makes it recreate the window.
        If bolLoaded Then Exit Sub
        bolLoaded = True
        ' Window title is unit name, product name and application version; the tray tooltip omits
        ' the version.
        Me.Text = mProd.strUnitName & mProd.strProdName & "　V" & Application.ProductVersion
        Me.niMain.Text = mProd.strUnitName & mProd.strProdName
        ' Trailing backslash lets the log file name be appended directly to build logfile.
        mProd.mProgPath = Application.StartupPath & "\"
        logfile = mProd.mProgPath & mProd.mLogName
        ' Clears any card context left from before startup, before the listeners begin taking card
        ' commands.
        ReleaseContext()
        ' Returns only after HttpThread2 has joined, so the second listener has started or failed
        ' before checkLocal probes the local port.
        StartProc()

        ' A False result only appends a failure line to the message box; the listeners keep
        ' running.
        If checkLocal() = False Then
            txtMsg.Text &= Now().ToString("yyyy/MM/dd HH:mm:ss") & " 安控程式啟動失敗！" & vbCrLf
        End If
        ' Starts hidden in the tray: icon shown, window minimized, removed from the taskbar and
        ' made invisible.
        Me.niMain.Visible = True
        Me.WindowState = FormWindowState.Minimized
        Me.ShowInTaskbar = False
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Unless bolClose is set, a close request is cancelled and the window is hidden, so the
    ''' listeners stay up behind the tray icon.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If bolClose = False Then
            Me.niMain.Visible = True
            Me.WindowState = FormWindowState.Minimized
            Me.ShowInTaskbar = False
            Me.Visible = False
            e.Cancel = True
        Else
            e.Cancel = False
        End If
    End Sub

    ''' <summary>
    ''' Restarts the listeners and card context; RestartService itself ignores repeated clicks while
    ''' a restart is running.
    ''' </summary>
    Private Sub btnRestart_Click(sender As Object, e As EventArgs) Handles btnRestart.Click
        RestartService()
    End Sub
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.niMain.Visible = True
        Me.WindowState = FormWindowState.Minimized
        Me.ShowInTaskbar = False
        Me.Visible = False
    End Sub
    ''' <summary>
    ''' Left click restores the window and hides the tray icon; right click opens the context menu.
    ''' </summary>
    Private Sub niMain_MouseClick(sender As Object, e As MouseEventArgs) Handles niMain.MouseClick
        Select Case e.Button
            Case MouseButtons.Left
                niMain.Visible = False
                Me.Show()
                Me.WindowState = FormWindowState.Normal
                Me.ShowInTaskbar = True
                Me.Visible = True
            Case MouseButtons.Right
                cmsMain.Show()
        End Select
    End Sub

    Private Sub tsmiDisplay_Click(sender As Object, e As EventArgs) Handles tsmiDisplay.Click
        niMain.Visible = False
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
        Me.Visible = True
    End Sub

    ''' <summary>
    ''' bolClose must be True before Me.Close so FormClosing does not cancel; ServiceStop aborts the
    ''' listener threads first.
    ''' </summary>
    Private Sub tsmiClose_Click(sender As Object, e As EventArgs) Handles tsmiClose.Click
        bolClose = True
        ServiceStop()
        niMain.Visible = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Uses a separate ICCCard instance to disconnect and release, independent of mICC, then
    ''' replaces the message box text before starting the service; any exception is logged only.
    ''' </summary>
    Private Sub StartProc()
        Try
            mProd.writeLog(logfile, "StartProc")
            Dim oICC As New ICCCard
            oICC.DisconnectCard()
            oICC.ReleaseContext()
            txtMsg.Text = Now().ToString("yyyy/MM/dd HH:mm:ss") & " 安控程式啟動..." & vbCrLf
            ServiceStart()
        Catch ex As Exception
            mProd.writeLog(logfile, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The first listener runs only when the bank code is not "BANK"; the second always runs. Only
    ''' the second thread is joined, and that join returns as soon as HttpListenerEx2 has armed its
    ''' listener.
    ''' </summary>
    Private Sub ServiceStart()
        Try
            mProd.writeLog(logfile, "ServiceStart")
            If mProd.GetBankCD <> "BANK" Then
                HttpThread1 = New Thread(AddressOf Http_thread1)
                HttpThread1.Start()
            End If
            HttpThread2 = New Thread(AddressOf Http_thread2)
            HttpThread2.Start()
            HttpThread2.Join()
        Catch ex As Exception
            mProd.writeLog(logfile, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Aborts whichever listener threads are alive and drops the references; exceptions from Abort
    ''' are swallowed.
    ''' </summary>
    Private Sub ServiceStop()
        Try
            If HttpThread1 Is Nothing = False Then
                If HttpThread1.IsAlive Then
                    HttpThread1.Abort()
                End If
            End If
            HttpThread1 = Nothing
            If HttpThread2 Is Nothing = False Then
                If HttpThread2.IsAlive Then
                    HttpThread2.Abort()
                End If
            End If
            HttpThread2 = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Thread entry that reads the configured prefix and hands it to HttpListenerEx1 as a
    ''' one-element array.
    ''' </summary>
    Private Sub Http_thread1()
        Dim prefix1 As String = mProd.GetHttpPrefix1
        Dim prefixes As String() = New String() {prefix1}
        HttpListenerEx1(prefixes)
    End Sub
    Private Sub Http_thread2()
        Dim prefix2 As String = mProd.GetHttpPrefix2
        Dim prefixes As String() = New String() {prefix2}
        HttpListenerEx2(prefixes)
    End Sub


    ''' <summary>
    ''' Stops the listener if it is already listening, adds the prefixes, starts it, then blocks on
    ''' the first BeginGetContext wait handle, so this thread lives until the first request arrives.
    ''' Later requests are re-armed inside Listener1Callback. An empty prefix array throws, and the
    ''' exception is caught and logged.
    ''' </summary>
    Public Sub HttpListenerEx1(prefixes As String())
        Try
            If listener1.IsListening Then
                listener1.Stop()
            End If
            If listener1 Is Nothing Then
                listener1 = New HttpListener()
            End If
            If HttpListener.IsSupported = False Then
                Return
            End If
            If prefixes Is Nothing Or prefixes.Length = 0 Then
                Throw New Exception("prefixes")
            End If
            For Each s As String In prefixes
                listener1.Prefixes.Add(s)
            Next
            listener1.Start()
            listener1.BeginGetContext(AddressOf Listener1Callback, listener1).AsyncWaitHandle.WaitOne()
        Catch ex As Exception
            ' ThreadAbortException is expected when ServiceStop aborts this thread, so it is not
            ' logged.
            If Not TypeOf ex Is ThreadAbortException Then mProd.writeLog(logfile, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Handles one request per call and re-arms BeginGetContext at the end. If the listener has
    ''' stopped it returns without re-arming, which ends the accept loop.
    ''' </summary>
    Public Sub Listener1Callback(result As IAsyncResult)
        Try
            Dim myListener As HttpListener = CType(result.AsyncState, HttpListener)
            If listener1.IsListening = False Then
                Return
            End If
            Dim context As HttpListenerContext
            context = myListener.EndGetContext(result)
            Dim request As HttpListenerRequest = context.Request
            Dim reqstream As Stream = request.InputStream
            Dim encoding As System.Text.Encoding = request.ContentEncoding
            Dim reader As New StreamReader(reqstream, encoding)
            Dim requestBody As String = reader.ReadToEnd()

            ' An empty or whitespace body is treated as a probe: EchoTest replies "Test" plus the
            ' binding port, which is what checkLocal sends.
            If Trim(requestBody) = "" Then
                mCommand = "EchoTest"
                mCommandString = "Test" & mProd.GetCertBindingPort

                mSessionCD = "NO"
            Else
                Dim jsonParams As New JObject
                Try
                    ' A body that is not JSON, or lacks Command or CommandString, throws here and
                    ' falls back to an EchoTest that replies with plain "Test".
                    jsonParams = JsonConvert.DeserializeObject(requestBody)
                    mCommand = jsonParams("Command").ToString
                    mCommandString = jsonParams("CommandString").ToString
                    sSessionID = ""
                    ' A missing or empty SessionID leaves sSessionID empty, which makes
                    ' SetResponseMsg skip the session check.
                    If String.IsNullOrEmpty(jsonParams("SessionID")) = False Then
                        sSessionID = jsonParams("SessionID").ToString
                    End If
                Catch ex As Exception
                    mCommand = "EchoTest"
                    mCommandString = "Test"
                End Try
            End If
            ' Requests without an Origin header, such as non-browser callers and checkLocal, are
            ' allowed; browser requests must match the configured origin exactly.
            Dim bolAllow As Boolean = request.Headers("Origin") Is Nothing OrElse request.Headers("Origin") = mProd.GetAllowOrigin
            ' Rejected origins never reach a card handler; they get an empty body.
            If bolAllow Then Call SetResponseMsg() Else mResponseJson = ""
            Dim responseString As String = mResponseJson

            Dim response As HttpListenerResponse = context.Response
            If Not bolAllow Then response.StatusCode = 403
            response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept, X-Requested-With")
            response.AddHeader("Access-Control-Allow-Methods", "GET, POST")
            response.AddHeader("Access-Control-Max-Age", "60000")
            ' Allow-Origin is always the configured origin, whatever origin the request came from.
            response.AppendHeader("Access-Control-Allow-Origin", mProd.GetAllowOrigin)

            ' Content length is the UTF-8 byte count, not the character count, so non-ASCII error
            ' texts are sized correctly.
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(responseString)
            response.ContentLength64 = buffer.Length

            Dim output As Stream = response.OutputStream
            output.Write(buffer, 0, buffer.Length)
            output.Close()
            ' Re-arming here and in the Catch keeps the listener accepting after both successful
            ' and failed requests.
            listener1.BeginGetContext(AddressOf Listener1Callback, listener1)
        Catch ex As Exception
            listener1.BeginGetContext(AddressOf Listener1Callback, listener1)
        End Try
    End Sub

    ''' <summary>
    ''' Same setup as HttpListenerEx1 but it returns right after arming the first BeginGetContext,
    ''' so ServiceStart's Join on this thread returns promptly.
    ''' </summary>
    Public Sub HttpListenerEx2(ByVal prefixes As String())
        Try
            If listener2.IsListening Then
                listener2.Stop()
            End If
            If listener2 Is Nothing Then
                listener2 = New HttpListener()
            End If
            If HttpListener.IsSupported = False Then
                Return
            End If
            If prefixes Is Nothing Or prefixes.Length = 0 Then
                Throw New Exception("prefixes")
            End If
            For Each s As String In prefixes
                listener2.Prefixes.Add(s)
            Next
            listener2.Start()
            listener2.BeginGetContext(AddressOf Listener2Callback, listener2)
            mProd.writeLog(logfile, "listener2.BeginGetContext")
        Catch ex As Exception
            mProd.writeLog(logfile, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same request flow as Listener1Callback, plus a log line per callback, parse errors written
    ''' to the log, and keep-alive on the response.
    ''' </summary>
    Public Sub Listener2Callback(result As IAsyncResult)
        Try
            mProd.writeLog(logfile, "Listener2Callback")
            Dim myListener As HttpListener = CType(result.AsyncState, HttpListener)
            If listener2.IsListening = False Then
                Return
            End If
            Dim context As HttpListenerContext
            context = myListener.EndGetContext(result)
            Dim request As HttpListenerRequest = context.Request
            Dim reqstream As Stream = request.InputStream
            Dim encoding As System.Text.Encoding = request.ContentEncoding
            Dim reader As New StreamReader(reqstream, encoding)
            Dim requestBody As String = reader.ReadToEnd()
            If Trim(requestBody) = "" Then
                mCommand = "EchoTest"
                mCommandString = "Test" & mProd.GetCertBindingPort
                mSessionCD = "NO"
            Else
                Dim jsonParams As New JObject
                Try
                    jsonParams = JsonConvert.DeserializeObject(requestBody)
                    mCommand = jsonParams("Command").ToString
                    mCommandString = jsonParams("CommandString").ToString

                    sSessionID = ""
                    If String.IsNullOrEmpty(jsonParams("SessionID")) = False Then
                        sSessionID = jsonParams("SessionID").ToString
                    End If
                Catch ex As Exception
                    mCommand = "EchoTest"
                    mCommandString = "Test"
                    mProd.writeLog(logfile, ex.ToString)
                End Try
            End If
            Dim bolAllow As Boolean = request.Headers("Origin") Is Nothing OrElse request.Headers("Origin") = mProd.GetAllowOrigin
            If bolAllow Then Call SetResponseMsg() Else mResponseJson = ""
            Dim responseString As String = mResponseJson

            Dim response As HttpListenerResponse = context.Response
            If Not bolAllow Then response.StatusCode = 403
            response.AddHeader("Access-Control-Allow-Headers", "Content-Type, Accept, X-Requested-With")
            response.AddHeader("Access-Control-Allow-Methods", "GET, POST")
            response.AddHeader("Access-Control-Max-Age", "60000")
            response.AppendHeader("Access-Control-Allow-Origin", mProd.GetAllowOrigin)
            response.KeepAlive = True
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(responseString)
            response.ContentLength64 = buffer.Length
            Dim output As Stream = response.OutputStream
            output.Write(buffer, 0, buffer.Length)
            output.Close()

            listener2.BeginGetContext(AddressOf Listener2Callback, listener2)
        Catch ex As Exception
            listener2.BeginGetContext(AddressOf Listener2Callback, listener2)
            mProd.writeLog(logfile, ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Central dispatcher for both listeners. A request with a non-empty SessionID that differs
    ''' from mSessionID fails before any card call; for example, SessionID "X" while mSessionID is
    ''' still empty fails. Handlers fill mResponseMsg and mErrorCode, and these are wrapped as
    ''' result, ResponseMsg and ErrorCode.
    ''' </summary>
    Private Sub SetResponseMsg()

        Dim dictAPI = New Dictionary(Of String, String)
        Dim sFieldName = ""
        Dim sFieldValue = ""

        mErrorCode = ""
        mResponseMsg = ""

        If sSessionID <> "" Then
            If sSessionID <> mSessionID Then
                mErrorCode = "請檢查是否其他人使用中(SessionID不同)"
            End If
        End If
        If mErrorCode = "" Then
            ' Each command accepts either its ICC code or its name, for example "ICC03070" and
            ' "VerifyPIN" both run VerifyPIN; unknown names set "Command Error".
            Select Case mCommand
                Case "EchoTest"
                    EchoTest()
                Case "ICC03010", "GetCardReaderCnt"
                    GetCardReaderCnt()
                Case "ICC03020", "ConnectCardByName"
                    ConnectCardByName()
                Case "ICC03030", "ConnectCard"
                    ConnectCard()
                Case "ICC03040", "ReadCardInfo"
                    ReadCardInfo()
                Case "ICC03050", "DisConnectCard"
                    DisConnectCard()
                Case "ICC03060", "ReleaseContext"
                    ReleaseContext()
                Case "ICC03070", "VerifyPIN"
                    VerifyPIN()
                Case "ICC03080", "VerifyPIN2"
                    VerifyPIN2()
                Case "ICC03090", "ChangePIN"
                    ChangePIN()
                Case "ICC03110", "GenerateRN"
                    GenerateRN()
                Case "ICC03120", "GenerateTAC"
                    GenerateTAC()
                Case "ICC03130", "ConnectGetStatus"
                    ConnectGetStatus()
                Case "ICC03140", "PlugOutAndReInsert"
                    PlugOutAndReInsert()
                Case "ICC03150", "CheckLoginPBActNo"
                    CheckLoginPBActNo()
                Case "ParseEF1080"
                    ParseEF1080()
                Case Else
                    mErrorCode = "Command Error"

            End Select
        End If

        ' Whitespace-only error text is trimmed to empty and so reports TRUE.
        If Trim(mErrorCode) = "" Then
            sFieldName = "result"
            sFieldValue = "TRUE"
        Else
            sFieldName = "result"
            sFieldValue = "ERROR"
        End If
        dictAPI.Add(sFieldName, sFieldValue)

        sFieldName = "ResponseMsg"
        sFieldValue = mResponseMsg
        dictAPI.Add(sFieldName, sFieldValue)

        sFieldName = "ErrorCode"
        sFieldValue = mErrorCode
        dictAPI.Add(sFieldName, sFieldValue)

        ' ResponseMsg is usually itself JSON text, so it appears in the envelope as an escaped
        ' string inside the outer object.
        Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
        mResponseJson = resJson

    End Sub
    ''' <summary>
    ''' Releases the card context, aborts the listener threads and runs the startup sequence again.
    ''' It runs on the UI thread, so the one-second sleep before clearing flgRestart freezes the
    ''' window briefly, and errors are discarded.
    ''' </summary>
    Private Sub RestartService()
        If flgRestart <> "Y" Then
            flgRestart = "Y"
            Try
                ReleaseContext()
                ServiceStop()
                StartProc()

                If checkLocal() = False Then
                    txtMsg.Text &= Now().ToString("yyyy/MM/dd HH:mm:ss") & " 安控程式啟動失敗！" & vbCrLf
                End If
            Catch ex As Exception

            End Try
            Threading.Thread.Sleep(1000)
            flgRestart = "N"
        End If
    End Sub
    Private Function LoadCertificate() As Boolean
        Dim IsOK As Boolean = False
        Try
            IsOK = True
        Catch ex As Exception
            txtMsg.Text = "LoadCertificate失敗：" & ex.Message & ")"
            IsOK = False
        End Try

        Return IsOK
    End Function

    Function checkLocal() As Boolean
        Using client As New HttpClient
            Dim result As Boolean = False
            Try
                Dim Url As Uri = New Uri("https://localhost:" & mProd.GetCertBindingPort)
                Dim content As StringContent = New StringContent("", System.Text.Encoding.UTF8, "application/json")
                Dim ResultReponse As String = client.PostAsync(Url, content).Result.Content.ReadAsStringAsync.Result()
                Dim jsonResp As New JObject
                jsonResp = JsonConvert.DeserializeObject(ResultReponse)
                Dim result2 As String = jsonResp("result").ToString
                If result2 = "TRUE" Then
                    result = True
                End If
            Catch ex As Exception
                mProd.writeLog(logfile, ex.ToString)
            End Try
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Echoes the command string back as ResponseMsg, so a probe receives "Test" plus the port.
    ''' </summary>
    Private Sub EchoTest()
        Dim sTemp As String = ""

        mErrorCode = ""

        sTemp = mCommandString

        mResponseMsg = sTemp
    End Sub

    ''' <summary>
    ''' Releases the context before enumerating readers, so the card state from earlier requests is
    ''' dropped. Non-empty reader names are joined with a trailing "^": names {"A","","B"} give
    ''' "A^B^". A Nothing name array makes UBound throw, reported as ExceptError.
    ''' </summary>
    Private Sub GetCardReaderCnt()
        mRoutine = "GetCardReaderCnt-"

        mErrorCode = ""
        mResponseJson = ""
        Try
            ReleaseContext()
            mICC.GetCardReaderCnt()
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "CardReaderCnt"
            sFieldValue = mICC.oCardReaderCnt
            dictAPI.Add(sFieldName, sFieldValue)

            Dim j As Integer = 0
            Dim sCardReaderName As String = ""
            For j = 0 To UBound(mICC.oCardReaderName)
                If Len(mICC.oCardReaderName(j)) <> 0 Then
                    sCardReaderName &= mICC.oCardReaderName(j) & "^"
                End If
            Next

            sFieldName = "CardReaderName"
            sFieldValue = sCardReaderName
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Connects to the named reader, reads EF1001/EF1002 and generates a random number, then
    ''' returns issuer fields and account lists. An empty reader name fails before any card call.
    ''' </summary>
    Private Sub ConnectCardByName()
        mRoutine = "ConnectCardByName-"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            Dim sCardReaderName As String = mCommandString
            Select Case sCardReaderName
                Case ""
                    mErrorCode = mRoutine & "No CardReaderName"
                    Exit Sub
                Case Else

            End Select

            mICC.iCardReaderName = sCardReaderName
            mICC.ConnectCard(sCardReaderName)
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If
            mICC.Read_EF1001_EF1002()
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If
            ' An error from GenerateRN does not stop the reply; the issuer and account data are
            ' still returned.
            mICC.GenerateRN()
            If Len(mICC.oErrorCode) > 0 Then
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "IssueBank"
            sFieldValue = mICC.oIssueBank
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "IssueRemark"
            sFieldValue = mICC.oIssueRemark
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "IssueRemark1"
            sFieldValue = mICC.oIssueRemark1
            dictAPI.Add(sFieldName, sFieldValue)


            Dim i As Integer = 0
            Dim sPBActNo As String = ""
            ' Non-empty account numbers are joined with a trailing "^", for example "111^222^"; an
            ' array of only empty entries gives "".
            For i = 0 To UBound(mICC.oPBActNo)
                If Len(mICC.oPBActNo(i)) <> 0 Then
                    sPBActNo &= mICC.oPBActNo(i) & "^"
                End If
            Next

            sFieldName = "PBActNo"
            sFieldValue = sPBActNo
            dictAPI.Add(sFieldName, sFieldValue)

            Dim sTransActNo As String = ""
            For i = 0 To UBound(mICC.oTransActNo)
                If Len(mICC.oTransActNo(i)) <> 0 Then
                    sTransActNo &= mICC.oTransActNo(i) & "^"
                End If
            Next

            sFieldName = "TransActNo"
            sFieldValue = sTransActNo
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Only connects to the named reader and returns its connect flag; it reads no card files.
    ''' </summary>
    Private Sub ConnectCard()
        mRoutine = "ConnectCard-"
        mResponseMsg = ""
        mErrorCode = ""

        Try

            Dim sCardReaderName As String = mCommandString
            Select Case sCardReaderName
                Case ""
                    mErrorCode = mRoutine & "No CardReaderName"
                    Exit Sub
                Case Else

            End Select

            mICC.iCardReaderName = sCardReaderName
            mICC.ConnectCard(sCardReaderName)
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "CardConnectFlag"
            sFieldValue = mICC.oCardConnectFlag
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reads EF1001/EF1002 without connecting first, so it works on whatever connection mICC holds
    ''' from earlier requests; the reply has the same fields as ConnectCardByName.
    ''' </summary>
    Private Sub ReadCardInfo()
        mRoutine = "ReadCardInfo-"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            mICC.Read_EF1001_EF1002()
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "IssueBank"
            sFieldValue = mICC.oIssueBank
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "IssueRemark"
            sFieldValue = mICC.oIssueRemark
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "IssueRemark1"
            sFieldValue = mICC.oIssueRemark1
            dictAPI.Add(sFieldName, sFieldValue)

            Dim i As Integer = 0
            Dim sPBActNo As String = ""
            For i = 0 To UBound(mICC.oPBActNo)
                If Len(mICC.oPBActNo(i)) <> 0 Then
                    sPBActNo &= mICC.oPBActNo(i) & "^"
                End If
            Next

            sFieldName = "PBActNo"
            sFieldValue = sPBActNo
            dictAPI.Add(sFieldName, sFieldValue)

            Dim sTransActNo As String = ""
            For i = 0 To UBound(mICC.oTransActNo)
                If Len(mICC.oTransActNo(i)) <> 0 Then
                    sTransActNo &= mICC.oTransActNo(i) & "^"
                End If
            Next

            sFieldName = "TransActNo"
            sFieldValue = sTransActNo
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Disconnect errors are not reported, so this command always answers TRUE with an empty
    ''' ResponseMsg.
    ''' </summary>
    Private Sub DisConnectCard()
        mRoutine = "DisConnectCard-"
        mResponseMsg = ""
        mErrorCode = ""

        mICC.DisconnectCard()

        If Len(mICC.oErrorCode) > 0 Then
        End If

    End Sub

    ''' <summary>
    ''' Also called at load, by GetCardReaderCnt and by RestartService. It clears mResponseMsg and
    ''' mErrorCode and never reports a card error.
    ''' </summary>
    Private Sub ReleaseContext()
        mRoutine = "ReleaseContext-"
        mResponseMsg = ""
        mErrorCode = ""

        mICC.ReleaseContext()

        If Len(mICC.oErrorCode) > 0 Then
        End If

    End Sub

    ''' <summary>
    ''' The PIN is the raw command string. Card errors are returned without the routine prefix, and
    ''' mRoutine has no trailing "-", so exceptions read "VerifyPINExceptError=...".
    ''' </summary>
    Private Sub VerifyPIN()
        Dim sPIN As String = ""

        mRoutine = "VerifyPIN"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            sPIN = mCommandString
            mICC.iPIN = sPIN

            mICC.VerifyPIN(sPIN)

            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mICC.oErrorCode
                Exit Sub
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Ignores the command string: iPIN is set to an empty string and VerifyPIN2 is called with no
    ''' argument.
    ''' </summary>
    Private Sub VerifyPIN2()
        Dim sPIN As String = ""

        mRoutine = "VerifyPIN2-"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            mICC.iPIN = sPIN

            mICC.VerifyPIN2()

            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The new PIN is the raw command string and is passed both as iNewPIN and as the argument.
    ''' </summary>
    Private Sub ChangePIN()
        Dim sNewPIN As String = ""

        mRoutine = "ChangePIN-"
        mResponseMsg = ""
        mErrorCode = ""

        sNewPIN = mCommandString

        Try
            mICC.iNewPIN = sNewPIN

            mICC.ChangePIN(sNewPIN)

            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as ChangePIN but calls ChangePIN2 without an argument, leaving the card object to
    ''' read iNewPIN.
    ''' </summary>
    Private Sub ChangePIN2()
        Dim sNewPIN As String = ""

        mRoutine = "ChangePIN2-"
        mResponseMsg = ""
        mErrorCode = ""

        sNewPIN = mCommandString

        Try
            mICC.iNewPIN = sNewPIN

            mICC.ChangePIN2()

            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the card's random number as RN; other handlers may also change mICC's RN state,
    ''' since ConnectCardByName calls GenerateRN too.
    ''' </summary>
    Private Sub GenerateRN()
        mRoutine = "GenerateRN-"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            mICC.GenerateRN()

            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "RN"
            sFieldValue = mICC.oRN
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The command string is a nested JSON object. Every field except SessionCD and IDNo is
    ''' required; a missing one throws on .ToString and is reported as ExceptError before any card
    ''' call. The fields are copied into mICC's itac* inputs, then GenerateTAC runs, and its outputs
    ''' are returned.
    ''' </summary>
    Private Sub GenerateTAC()
        mRoutine = "GenerateTAC-"
        mResponseMsg = ""
        mErrorCode = ""

        Dim sPIN As String = ""
        Dim sCardType As String = ""
        Dim sAtmTrxNo As String = ""
        Dim sPCode As String = ""
        Dim sYYYYMMDDHHMMSS As String = ""
        Dim sHostTerm As String = ""
        Dim sTermMac As String = ""
        Dim sPBActNo As String = ""
        Dim sTransActNo As String = ""
        Dim sTrxAmt As String = ""
        Dim sStoreID As String = ""
        Dim sTaxKind As String = ""
        Dim sTaxSeqNo As String = ""
        Dim sRN As String = ""
        Dim sIDNo As String = ""

        Try

            Dim jsonParams As New JObject
            jsonParams = JsonConvert.DeserializeObject(mCommandString)
            ' Cleared first so a "Y" from an earlier TAC request cannot issue a session for this
            ' one.
            mSessionCD = ""
            If String.IsNullOrEmpty(jsonParams("SessionCD")) = False Then
                mSessionCD = jsonParams("SessionCD").ToString
            End If
            sPIN = jsonParams("PIN").ToString
            sCardType = jsonParams("CardType").ToString
            sAtmTrxNo = jsonParams("AtmTrxNo").ToString
            sPCode = jsonParams("PCode").ToString
            sYYYYMMDDHHMMSS = jsonParams("YYYYMMDDHHMMSS").ToString
            sHostTerm = jsonParams("HostTerm").ToString
            sTermMac = jsonParams("TermMac").ToString
            sPBActNo = jsonParams("PBActNo").ToString
            sTransActNo = jsonParams("TransActNo").ToString
            sTrxAmt = jsonParams("TrxAmt").ToString
            sStoreID = jsonParams("StoreID").ToString
            sTaxKind = jsonParams("TaxKind").ToString
            sTaxSeqNo = jsonParams("TaxSeqNo").ToString
            sRN = jsonParams("RN").ToString
            If String.IsNullOrEmpty(jsonParams("IDNo")) = False Then
                sIDNo = jsonParams("IDNo").ToString
            End If

            mICC.iPIN = sPIN
            mICC.iCardType = sCardType
            mICC.itacAtmTrxNo = sAtmTrxNo
            mICC.itacPCode = sPCode
            mICC.itacYYYYMMDDHHMMSS = sYYYYMMDDHHMMSS
            mICC.itacHostTerm = sHostTerm
            mICC.itacTermMac = sTermMac
            mICC.itacPBActNo = sPBActNo
            mICC.itacTransActno = sTransActNo
            mICC.itacTrxAmt = sTrxAmt
            mICC.itacStoreID = sStoreID
            mICC.itacTaxKind = sTaxKind
            mICC.itacTaxSeqno = sTaxSeqNo
            mICC.itacRN = sRN
            mICC.itacIDNo = sIDNo


            mICC.GenerateTAC()

            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""
            ' A session is issued only after the TAC succeeds; the 14-digit yyyyMMddHHmmss
            ' timestamp becomes mSessionID, which every later request that sends a SessionID must
            ' match.
            If mSessionCD = "Y" Then
                sFieldName = "tacSessionID"
                sFieldValue = Format(Now, "yyyyMMddHHmmss")
                dictAPI.Add(sFieldName, sFieldValue)
                mSessionID = sFieldValue
            End If

            sFieldName = "tacSLen"
            sFieldValue = mICC.otacSlen
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacLength"
            sFieldValue = mICC.otacLength
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacTrxSeqHex"
            sFieldValue = mICC.otacTrxSeqHex
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacTrxSeqDec"
            sFieldValue = mICC.otacTrxSeqDec
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacTLenTac"
            sFieldValue = mICC.otacTLenTac
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacTAC"
            sFieldValue = mICC.otacTac
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacTAC2"
            sFieldValue = mICC.otacTac2
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacTAC3"
            sFieldValue = mICC.otacTac3
            dictAPI.Add(sFieldName, sFieldValue)

            sFieldName = "tacUnpackTAC"
            sFieldValue = mICC.otacUnpackTac
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Queries the reader named by the command string and returns CardStatus. Card errors are not
    ''' reported, so the status string is returned as it came back.
    ''' </summary>
    Public Sub ConnectGetStatus()
        Dim sCardReaderName As String = ""
        Dim sCardStatus As String = ""

        mRoutine = "ConnectGetStatus-"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            sCardReaderName = mCommandString
            mICC.iCardReaderName = sCardReaderName
            sCardStatus = mICC.ConnectGetStatus()
            If Len(mICC.oErrorCode) > 0 Then
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "CardStatus"
            sFieldValue = sCardStatus
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Polls the reader every second and blocks the calling listener thread until the card has been
    ''' removed and re-inserted, or until the budget runs out. That listener serves no other request
    ''' meanwhile, because it re-arms only after responding. It replies "YES" after a full cycle and
    ''' "NO" otherwise.
    ''' </summary>
    Public Sub PlugOutAndReInsert()
        mRoutine = "PlugOutAndReInsert"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            PublicWork.pCardReaderName = mCommandString
            PublicWork.pflgPlugOut = "N"
            PublicWork.pflgReInsert = "N"
            flgFinish = "N"
            PublicWork.pflgPlugOutAndReInsert = "NO"
            ' Thirty one-second ticks give about 30 seconds of polling; the 33-second wait leaves
            ' a margin for ticks that run late.
            PublicWork.pPlugAndInsertCnt = 30
            PlugOutDone.Reset()
            Dim myHandler As ElapsedEventHandler = Sub()
                                                       SetPlugoutAndReInsert()
                                                   End Sub
            mPlugOutTimer.Interval = 1000
            mPlugOutTimer.Enabled = True
            AddHandler mPlugOutTimer.Elapsed, myHandler
            ' Keeps the timer reachable while this method waits on PlugOutDone.
            GC.KeepAlive(mPlugOutTimer)

            PlugOutDone.WaitOne(33000)
            ' Stops the timer and removes the handler, so the next call's AddHandler does not
            ' stack a second handler.
            mPlugOutTimer.Stop()
            mPlugOutTimer.Enabled = False
            RemoveHandler mPlugOutTimer.Elapsed, myHandler

            Dim sflgPlugOutAndReInsert As String = ""
            sflgPlugOutAndReInsert = PublicWork.pflgPlugOutAndReInsert

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "PlugOutAndReInsert"
            sFieldValue = sflgPlugOutAndReInsert
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' One timer tick of the plug-out state machine; pflgProc skips a tick while the previous one
    ''' is still running, and skipped ticks do not count. Status "N" means no card. Example with
    ''' statuses Y, Y, N, N, Y: plug-out is seen on tick 3, re-insert on tick 5, giving "YES". When
    ''' the count drops below 1, the wait ends and the result stays "NO".
    ''' </summary>
    Private Sub SetPlugoutAndReInsert()
        Dim sCardReaderName As String = ""
        sCardReaderName = PublicWork.pCardReaderName
        If PublicWork.pflgProc <> "Y" Then
            PublicWork.pflgProc = "Y"
            If PublicWork.pflgPlugOut = "N" Then
                If ConnectGetStatus(sCardReaderName) = "N" Then
                    PublicWork.pflgPlugOut = "Y"
                Else
                    PublicWork.pflgPlugOut = "N"
                End If
            End If
            ' Runs on the same tick as a fresh plug-out detection, but that second status query is
            ' normally still "N", so re-insertion needs a later tick.
            If PublicWork.pflgPlugOut = "Y" Then
                If ConnectGetStatus(sCardReaderName) = "N" Then
                    PublicWork.pflgReInsert = "N"
                Else
                    PublicWork.pflgReInsert = "Y"
                End If
            End If
            If PublicWork.pflgPlugOut = "Y" And PublicWork.pflgReInsert = "Y" Then
                PublicWork.pflgPlugOutAndReInsert = "YES"
                flgFinish = "Y"
                PlugOutDone.Set()
            End If
            ' Decremented on every processed tick, including the one that succeeded; after 30
            ' ticks the waiter is released.
            PublicWork.pPlugAndInsertCnt = PublicWork.pPlugAndInsertCnt - 1
            If PublicWork.pPlugAndInsertCnt < 1 Then
                PlugOutDone.Set()
                flgFinish = "Y"
            End If
            PublicWork.pflgProc = "N"
        End If
    End Sub

    ''' <summary>
    ''' Tries to connect before reading status, and repeats the status query after a successful
    ''' connect. The value returned always comes from a final ConnectGetStatus call, even when the
    ''' connect failed.
    ''' </summary>
    Private Function ConnectGetStatus(iCardReaderName As String) As String
        Dim sCardReaderName As String = ""
        sCardReaderName = iCardReaderName
        mICC.iCardReaderName = sCardReaderName
        mICC.ConnectCard(sCardReaderName)
        If Len(mICC.oErrorCode) > 0 Then
        Else
            mICC.iCardReaderName = sCardReaderName
            mICC.ConnectGetStatus()
            If Len(mICC.oErrorCode) > 0 Then
            End If
        End If

        Return mICC.ConnectGetStatus()

    End Function

    ''' <summary>
    ''' The command string is JSON with CardReaderName and PBActNo. The handler connects, reads the
    ''' card, and returns the login account trimmed when it equals any non-empty trimmed card
    ''' account, otherwise "". For example, card accounts {"123 ",""} and login " 123" give "123".
    ''' </summary>
    Private Sub CheckLoginPBActNo()
        mRoutine = "CheckLoginPBActNo-"
        mResponseMsg = ""
        mErrorCode = ""

        Dim sCardReaderName As String = ""
        Dim sLoginPBActno As String = ""

        Try
            Dim jsonParams As New JObject
            jsonParams = JsonConvert.DeserializeObject(mCommandString)
            sCardReaderName = jsonParams("CardReaderName").ToString()
            sLoginPBActno = jsonParams("PBActNo").ToString()

            Select Case sCardReaderName
                Case ""
                    mErrorCode = mRoutine & "No CardReaderName"
                    Exit Sub
                Case Else

            End Select

            mICC.iCardReaderName = sCardReaderName
            mICC.ConnectCard(sCardReaderName)
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If
            mICC.Read_EF1001_EF1002()
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""
            Dim sReturnPBActno As String = ""

            For i = 0 To UBound(mICC.oPBActNo)
                If Len(mICC.oPBActNo(i)) <> 0 Then
                    If Trim(mICC.oPBActNo(i)) = Trim(sLoginPBActno) Then
                        sReturnPBActno = Trim(sLoginPBActno)
                        Exit For
                    End If
                End If
            Next

            sFieldName = "LoginPBActNo"
            sFieldValue = sReturnPBActno
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the record count and every record as "seqno,info,tac~". A count of 2 gives
    ''' "s0,i0,t0~s1,i1,t1~", and a count of 0 skips the loop, giving an empty TrxInfo.
    ''' </summary>
    Private Sub ParseEF1080()
        mRoutine = "ParseEF1080-"
        mResponseMsg = ""
        mErrorCode = ""

        Try
            mICC.ParseEF1080()
            If Len(mICC.oErrorCode) > 0 Then
                mErrorCode = mRoutine & mICC.oErrorCode
                Exit Sub
            End If

            Dim dictAPI As New Dictionary(Of String, String)
            Dim sFieldName As String = ""
            Dim sFieldValue As String = ""

            sFieldName = "Count"
            sFieldValue = mICC.ICCEF1080.Cnt
            dictAPI.Add(sFieldName, sFieldValue)

            Dim i As Integer = 0
            Dim sTrxInfo As String = ""
            For i = 0 To mICC.ICCEF1080.Cnt - 1
                sTrxInfo &= mICC.ICCEF1080.Seqno(i) & ","
                sTrxInfo &= mICC.ICCEF1080.TrxInfo(i) & ","
                sTrxInfo &= mICC.ICCEF1080.Tac(i) & "~"
            Next

            sFieldName = "TrxInfo"
            sFieldValue = sTrxInfo
            dictAPI.Add(sFieldName, sFieldValue)

            Dim resJson = JsonConvert.SerializeObject(dictAPI, Formatting.Indented)
            mResponseMsg = resJson
        Catch ex As Exception
            mErrorCode = mRoutine & "ExceptError=" & ex.Message
        End Try
    End Sub
End Class

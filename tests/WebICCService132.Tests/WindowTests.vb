Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The window and tray menu, on frmMain run in this process as the program runs it.
''' </summary>
Public Class WindowTests
    Implements IDisposable
    ''' <summary>
    ''' The form is created and run on mUI; tests reach its members through OnUI.
    ''' </summary>
    Private ReadOnly mForm As frmMain
    Private ReadOnly mUI As Thread

    Public Sub New()
        ' The form is ready once its thread first waits for messages: Mono still places the
        ' window after Load, and a call from here then could run on this thread beside it.
        Dim loaded As New ManualResetEvent(False)
        ' Application.Idle fires on the UI thread once its message queue is empty, which sets the
        ' event this constructor waits on.
        Dim idle As EventHandler = Sub() loaded.Set()
        mUI = New Thread(Sub()
                             Dim form As New frmMain
                             ' The handler is attached before Application.Run, so the very first
                             ' idle moment is caught.
                             AddHandler Application.Idle, idle
                             Application.Run(form)
                             RemoveHandler Application.Idle, idle
                         End Sub)
        ' Windows Forms needs a single-threaded apartment thread.
        mUI.SetApartmentState(ApartmentState.STA)
        mUI.Start()
        ' The fixture fails if the form's thread has not gone idle within 30 seconds.
        Assert.True(loaded.WaitOne(30000))
        ' The form is created inside the lambda, so it is looked up by its Name, which must be
        ' "frmMain".
        mForm = CType(Application.OpenForms("frmMain"), frmMain)
    End Sub

    Private Function OnUI(Of T)(f As Func(Of T)) As T
        ' Invoke runs f on the form's thread and blocks until it returns; the boxed result is cast
        ' back to T.
        Return CType(mForm.Invoke(f), T)
    End Function

    <Fact>
    Public Sub StartsHiddenInTheTrayWithTheSelfCheckPassed()
        Assert.False(OnUI(Function() mForm.ShowInTaskbar))
        Assert.True(OnUI(Function() mForm.niMain.Visible))
        Assert.Contains("安控程式啟動...", OnUI(Function() mForm.txtMsg.Text))
        Assert.DoesNotContain("安控程式啟動失敗", OnUI(Function() mForm.txtMsg.Text))
    End Sub

    <Fact>
    Public Sub TrayMenuShowsTheWindowAndCloseButtonOrClosingHidesIt()
        Assert.True(OnUI(Function() mForm.tsmiDisplay.Text = "顯示畫面"))
        ' RunClick and RunClose return True only so they fit the Func(Of T) that OnUI takes.
        OnUI(Function() RunClick(mForm.tsmiDisplay))
        Assert.True(OnUI(Function() mForm.Visible))
        OnUI(Function() RunClick(mForm.btnClose))
        Assert.False(OnUI(Function() mForm.Visible))
        OnUI(Function() RunClick(mForm.tsmiDisplay))
        ' Closing while the window is shown must only hide it, so the form stays undisposed.
        OnUI(Function() RunClose())
        Assert.False(OnUI(Function() mForm.Visible))
        Assert.False(mForm.IsDisposed)
    End Sub

    <Fact>
    Public Sub RestartBringsTheListenersBack()
        OnUI(Function() RunClick(mForm.btnRestart))
        For Each url In {ProgramHost.HttpUrl, ProgramHost.HttpsUrl}
            Assert.Equal("Test18443", ProgramHost.Post(url, "")("ResponseMsg").ToString())
        Next
    End Sub

    <Fact>
    Public Sub CloseComponentEndsTheProgram()
        ' The listening thread is fetched before the form closes so it can still be joined
        ' afterwards.
        Dim listening = Field(Of Thread)("HttpThread1")
        OnUI(Function() RunClick(mForm.tsmiClose))
        ' Application.Run returns when the form ends, so the UI thread finishes.
        Assert.True(mUI.Join(10000))
        Assert.True(mForm.IsDisposed)
        Assert.True(listening.Join(5000))
        Assert.False(mForm.niMain.Visible)
    End Sub

    Private Function Field(Of T)(name As String) As T
        ' The name must match a non-public instance field of frmMain.
        Return CType(GetType(frmMain).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(mForm), T)
    End Function

    Private Function RunClick(item As Object) As Boolean
        ' Because item is typed Object, this call is late-bound, so menu items and buttons both
        ' work here.
        item.PerformClick()
        Return True
    End Function

    Private Function RunClose() As Boolean
        mForm.Close()
        Return True
    End Function

    ''' <summary>Ends the form and frees the ports that its listeners hold in this process.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The close item is clicked only if the test has not already ended the form.
        If Not mForm.IsDisposed Then OnUI(Function() RunClick(mForm.tsmiClose))
        mUI.Join(10000)
        For Each name In {"listener1", "listener2"}
            ' The listener fields are read straight from the ended form and closed.
            Field(Of HttpListener)(name).Close()
        Next
    End Sub
End Class

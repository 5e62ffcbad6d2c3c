Imports System.IO

Namespace Global.ClassLibrary1
    ''' <summary>
    ''' The bank's production settings: names shown on the window and tray, the log file, and the
    ''' two local listeners. Listener 1 is plain HTTP; listener 2 is HTTPS on the port that the
    ''' certificate is bound to, and the only one when the bank code is "BANK".
    ''' </summary>
    Public Class ProductionCode
        Public strUnitName As String = "WebATM"
        Public strProdName As String = "安控元件"
        Public mProgPath As String = ""
        Public mLogName As String = "WebICCService132.log"
        Private mBankCD As String = "WEBATM"
        Private mHttpPort As String = "18080"
        Private mCertBindingPort As String = "18443"
        Private mAllowOrigin As String = "https://webatm.bank.example"

        Public Function GetBankCD() As String
            Return mBankCD
        End Function

        Public Function GetHttpPrefix1() As String
            Return "http://localhost:" & mHttpPort & "/"
        End Function

        Public Function GetHttpPrefix2() As String
            Return "https://localhost:" & GetCertBindingPort() & "/"
        End Function

        Public Function GetCertBindingPort() As String
            Return mCertBindingPort
        End Function

        ''' <summary>
        ''' The origin of the bank's web page: the only page whose requests the listeners carry out.
        ''' </summary>
        Public Function GetAllowOrigin() As String
            Return mAllowOrigin
        End Function

        ''' <summary>
        ''' Appends one time-stamped line to the log file; the listener threads write to it too.
        ''' </summary>
        Public Sub writeLog(iFile As String, iText As String)
            SyncLock Me
                File.AppendAllText(iFile, Now().ToString("yyyy/MM/dd HH:mm:ss") & " " & iText & vbCrLf)
            End SyncLock
        End Sub
    End Class
End Namespace

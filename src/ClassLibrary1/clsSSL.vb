Namespace Global.ClassLibrary1
    ''' <summary>
    ''' frmMain keeps one; the certificate of the HTTPS listener is bound to its port outside the
    ''' program.
    ''' </summary>
    Public Class clsSSL
    End Class
End Namespace

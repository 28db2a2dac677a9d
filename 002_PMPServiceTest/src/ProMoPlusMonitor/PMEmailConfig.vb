Namespace Global.ProMoPlusMonitor
    ''' <summary>
    ''' The SMTP settings of the service's mails. Password is held encrypted (LorsaTro.Common.Crypto),
    ''' as the settings file and the form keep it.
    ''' </summary>
    <Serializable()>
    Public Class PMEmailConfig
        Public Property UserName As String = ""
        Public Property Password As String = ""
        Public Property Server As String = ""
        Public Property Port As Integer = 25
        Public Property StartTLS As Boolean
    End Class
End Namespace

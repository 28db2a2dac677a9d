Namespace Global.ProMoPlus.Common
    ''' <summary>
    ''' A database connection as stored in PMUserSettings.xml and in the template names: the
    ''' address, database, login and password fields hold encrypted text. DatabaseType is the
    ''' LorsaTro.Data.EProvider value (0 SQL Server, the index of the Connect dialog's list).
    ''' Remote_Replicate tells that the fields are already encrypted.
    ''' </summary>
    <Serializable()>
    Public Class PMConfig
        Public DatabaseType As Integer
        Public Remote_Address As String
        Public Remote_Database As String
        Public Remote_Login As String
        Public Remote_Password As String
        Public Remote_Replicate As Boolean
        Public Remote_AutoLoad As Boolean
        Public WindowsAuthentication As Boolean
    End Class
End Namespace

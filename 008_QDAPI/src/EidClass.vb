' The check that allows an encrypted public article database to be opened (namespace EidClass).
' The authority that grants it cannot be reached from here: the check always refuses.
Namespace EidClass

    Public Class CheckEIDAuth
        Public FileName As String
        Public ProductID As String
        Public Caller As String

        ''' <summary>
        ''' "YES" allows the database, "NO" refuses silently, any other text is shown and refuses.
        ''' </summary>
        Public Function CheckAuth() As String
            Return "The authorisation of " & FileName & " cannot be checked."
        End Function
    End Class

End Namespace

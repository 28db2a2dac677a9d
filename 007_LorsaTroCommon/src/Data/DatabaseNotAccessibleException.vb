Namespace Global.LorsaTro.Data

    ''' <summary>
    ''' Thrown by ConnectionManager.OpenConnection when the database cannot be opened; the
    ''' provider's error is the inner exception.
    ''' </summary>
    Public Class DatabaseNotAccessibleException
        Inherits ApplicationException
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace

''' <summary>
''' An exception whose parameterless constructor always supplies one fixed message saying the domain
''' cannot be accessed.
''' </summary>
Public Class DomainNotAccessibleException
    Inherits ApplicationException
    Public Sub New()
        MyBase.New("Domain is not accessible.")
    End Sub
End Class

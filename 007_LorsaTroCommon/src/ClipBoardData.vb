''' <summary>
''' Carries two parallel two-dimensional string grids plus their row and column counts.
''' </summary>
Public Class ClipBoardData

    Public NbRows As Integer
    Public NbCols As Integer
    Public Values As String(,)
    Public Comments As String(,)

End Class

' Extension methods that let grid code address cells and columns by their displayed position
' rather than by column object.
Imports DevExpress.XtraGrid.Views.Grid

Module GridExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function Item(ByVal gw As GridView, ByVal rowIdx As Integer, ByVal colIdx As Integer) As Object
        Return gw.GetRowCellValue(rowIdx, gw.Columns.Where(Function(c) c.VisibleIndex = colIdx).FirstOrDefault)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IndexByName(ByVal gw As GridView, ByVal fieldName As String) As Integer
        Try
            Return gw.Columns(fieldName).VisibleIndex
        Catch ex As Exception
            ' Any failure while looking up the column returns -1 instead of raising an exception.
            Return -1
        End Try
    End Function
End Module

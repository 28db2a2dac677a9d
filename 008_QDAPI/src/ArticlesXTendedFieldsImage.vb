' Holds an array of extended article field records, resized through SetSize.
Option Compare Binary
Option Explicit On
Namespace QDAPI
Public Class ArticlesXTendedFieldsImage
    Structure FieldsImage
        Dim RowId As Long
        Dim InternalFieldName As String
        Dim DisplayedFieldName As String
        Dim FieldBehavior As String
        Dim UseWhat As QDAPI.ArticleDatabase.FormatInXtendedFieldNames
    End Structure
    Public ArticlesXtendedFields() As FieldsImage

    Sub SetSize(Size As Integer)
        ' ReDim gives indexes 0 to Size, so Size+1 empty entries, and discards earlier contents.
        ReDim ArticlesXtendedFields(Size)
    End Sub

End Class
End Namespace

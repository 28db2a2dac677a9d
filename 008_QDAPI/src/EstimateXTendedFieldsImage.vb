' Holds an array of field position and name pairs; SetSize reallocates it with indexes 0 to Size.
Option Compare Binary
Option Explicit On
Namespace QDAPI
Public Class EstimateXTendedFieldsImage
    Structure FieldsImage
        Dim FieldPosition As Integer
        Dim FieldName As String
    End Structure
    Public EstimateXtendedFields() As FieldsImage

    Sub SetSize(Size As Integer)
        ReDim EstimateXtendedFields(Size)
    End Sub

End Class
End Namespace

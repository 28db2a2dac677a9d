' Holds an array of buffer records, each an id with a description and a reference, sized through
' SetSize.
Option Explicit On
Option Compare Binary
Namespace QDAPI
Public Class BufferImage
    Structure BuffImage
        Dim BufferID As Integer
        Dim BufferDescription As String
        Dim BufferReference As String
    End Structure

    Public Buffers() As BuffImage

    Sub SetSize(Size As Integer)
        ReDim Buffers(Size)
    End Sub

End Class
End Namespace

Imports System.IO
Imports System.Text
Public Class PathSanitizer

    Private Shared ReadOnly invalidFilenameChars() As Char
    Private Shared ReadOnly invalidPathChars() As Char

    ''' <summary>
    ''' BinarySearch in Sanitize needs sorted arrays. Sorting once here keeps lookups correct.
    ''' </summary>
    Shared Sub New()
        invalidFilenameChars = Path.GetInvalidFileNameChars()
        invalidPathChars = Path.GetInvalidPathChars()
        Array.Sort(invalidFilenameChars)
        Array.Sort(invalidPathChars)
    End Sub

    ''' <summary>
    ''' Only shared members are used, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function SanitizeFilename(ByVal input As String, ByVal errorChar As Char) As String
        Return Sanitize(input, invalidFilenameChars, errorChar)
    End Function

    Public Shared Function SanitizePath(ByVal input As String, ByVal errorChar As Char) As String
        Return Sanitize(input, invalidPathChars, errorChar)
    End Function

    ''' <summary>
    ''' Replaces each invalid character one for one, so length is kept, e.g. SanitizeFilename("a:b",
    ''' "_"c) gives "a_b".
    ''' </summary>
    Private Shared Function Sanitize(ByVal input As String, ByVal invalidChars() As Char, ByVal errorChar As Char) As String
        ' null always sanitizes to null
        If input Is Nothing Then
            Return Nothing
        End If
        Dim result As StringBuilder = New StringBuilder()

        For Each characterToTest As Char In input
            ' we binary search for the character in the invalid set. This should
            ' be lightning fast.
            If Array.BinarySearch(invalidChars, _
             characterToTest) >= 0 Then
                ' we found the character in the array of invalid characters.
                result.Append(errorChar)
            Else
                ' the character was not found in invalid, so it is valid.
                result.Append(characterToTest)
            End If
        Next

        ' we're done.
        Return result.ToString()
    End Function
End Class

' Stores a boolean flag inside free-text field comment text as a bracketed marker. The flag is
' True whenever the marker appears anywhere in the comment.
Namespace QDAPI
Public Class FieldComment

    Public Const MARKER_SHOW_BY_DEFAULT_IN_CONVERTER = "[SHOW_BY_DEFAULT_IN_CONVERTER]"

    Public Shared Function GetShowByDefaultInConverterFlag(comment As String) As Boolean
        Return IsMarkerInComment(comment, MARKER_SHOW_BY_DEFAULT_IN_CONVERTER)
    End Function

    Public Shared Function SetShowByDefaultInConverterFlag(comment As String, value As Boolean) As String
        Return SetMarkerInComment(comment, MARKER_SHOW_BY_DEFAULT_IN_CONVERTER, value)
    End Function

    ''' <summary>
    ''' The comment must not be Nothing, because calling Contains on it would raise a
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Function IsMarkerInComment(comment As String, marker As String) As Boolean
        Return comment.Contains(marker)
    End Function

    Private Shared Function SetMarkerInComment(comment As String, marker As String, value As Boolean) As String
        If value Then
            If Not IsMarkerInComment(comment, marker) Then
                ' The marker is prepended only when absent, so "Cost" becomes
                ' "[SHOW_BY_DEFAULT_IN_CONVERTER]Cost" and setting True again changes nothing.
                comment = marker & comment
            End If
        ElseIf IsMarkerInComment(comment, marker) Then
            ' Replace strips every occurrence, wherever it sits in the text.
            comment = comment.Replace(marker, "")
        End If

        Return comment
    End Function

End Class
End Namespace

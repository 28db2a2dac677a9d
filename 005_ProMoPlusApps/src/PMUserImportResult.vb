''' <summary>
''' Pairs a user ID with that user's import outcome, and formats both for display.
''' </summary>
Public Class PMUserImportResult

    Public UserID As String
    Public ImportResult As PMUserImportResultEnum

    Public Overrides Function ToString() As String
        Return $"User {UserID} - {ImportResult}"
    End Function

End Class

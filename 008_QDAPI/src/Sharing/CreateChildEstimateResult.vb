' Result of creating a child estimate: owner, error code and message.
Namespace QDAPI.Sharing
    Public Class CreateChildEstimateResult

        Public Property Owner As String
        Public ErrorID As Qdv.UserApi.ErrorIDs = Nothing
        Public Property Message As String

    End Class
End Namespace

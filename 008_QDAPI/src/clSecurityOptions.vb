' Keeps two security options for an estimate, using the same "#name#" storage in the estimate's
' information store as the calculation flags. The constructor sets defaults, where identification
' on import starts True only for a newly created estimate. It then loads each stored value,
' writing the default back with a forced SetFlag if loading throws. SetFlag writes only when the
' value changes or forced is True.
Namespace QDAPI
Public Class clSecurityOptions
    Private flags(FL.LastField) As Boolean
    Private estimate As QDAPI.Estimate
    Public Enum FL
        RequireIdentificationWhenImportingSettings
        ReferencesToHiddenSheetsAndFieldsNotAllowedInOverHeadReportsForUsers
        LastField
    End Enum
    Public Function GetFlag(ByVal flagId As FL) As Boolean
        Return flags(flagId)
    End Function
    Public Sub SetFlag(ByVal flagId As FL, ByVal value As Boolean, Optional ByVal forced As Boolean = False)
        If flags(flagId) <> value Or forced = True Then
            flags(flagId) = value
            Dim flagName As String = "#" & flagId.ToString & "#"
            estimate.AllowWritingPrivateVariables = True
            estimate.SetInformation(flagName, CLng(value), "", False, Not forced)
            estimate.AllowWritingPrivateVariables = False
        End If
    End Sub
    Public Sub New(ByVal estimate As QDAPI.Estimate, ByVal NewCreatedEstimate As Boolean)
        Me.estimate = estimate
        flags(FL.RequireIdentificationWhenImportingSettings) = NewCreatedEstimate
        flags(FL.ReferencesToHiddenSheetsAndFieldsNotAllowedInOverHeadReportsForUsers) = True
        ' The loop names the first and last real flags explicitly, so a flag added to FL must also
        ' be covered by this range.
        For i As FL = FL.RequireIdentificationWhenImportingSettings To FL.ReferencesToHiddenSheetsAndFieldsNotAllowedInOverHeadReportsForUsers
            Dim flagName As String = "#" & i.ToString & "#"
            Try
                flags(i) = CBool(estimate.GetInformationValue(flagName, False))
            Catch ex As Exception
                SetFlag(i, flags(i), True)
            End Try
        Next
    End Sub
End Class
End Namespace

' Sharing operations on an estimate: creating child estimates for a set of owners, writing a file
' for a parent, and importing a shared child estimate.
Imports System.Collections.Generic
Imports LorsaTro.Common
Imports Qdv.CommonApi
Imports Qdv.CommonApi.Sharing

Namespace QDAPI.Sharing
Public Interface IEstimateSharing
    Function CreateChildEstimates(owners As IEnumerable(Of String), sharingOptions As TaskSharingOptions, plannerOptions As PlannerSharingOptions, outputFolder As String, silentMode As Boolean) As IEnumerable(Of CreateChildEstimateResult)

    Function CreateFileForParent(SourceEstimate As Estimate, ParentFileName As String, InternalUsage As Boolean, silentMode As Boolean) As Boolean
    ''' <summary>
    ''' Same parameters as CreateFileForParent but returns no Boolean, so success isn't reported by
    ''' a return value.
    ''' </summary>
    Sub CreateFileForParentWithExceptions(SourceEstimate As Estimate, ParentFileName As String, InternalUsage As Boolean, silentMode As Boolean)
    ''' <summary>
    ''' Transparency and Name are ByRef, so the import can write values back to the caller.
    ''' </summary>
    Sub ImportSharedEstimate(childEstimateFile As String, syncMode As Estimate.ESynchroMode, silentImportOptions As ChildEstimateImportOptions, promptForSyncMode As Estimate.PromptSynchroMode, silentMode As Boolean, ByRef Transparency As Boolean, ByRef Name As String)

End Interface
End Namespace

' Callback contracts that callers implement, so saving and template-repair code can report
' failures and ask whether to continue.
Imports ProMoPlus.Common
Public Interface ISavingProjectClient
    Function ContinueOnBeforeSavingProjectFailure(ex As Exception) As Boolean
    Sub AfterSavingProjectFailureInfo(ex As Exception)
    Sub GetProjectDocumentsFailureInfo(ex As Exception)
    Sub UpdatePMProjectAfterSavingProjectFailedInfo(ex As Exception)
End Interface

Public Interface IRepairTemplateClient
    Function CanAddPMMenuSheetPrompt() As Boolean
End Interface

' Declares what an estimate form offers macros and the user API: computing and reindexing,
' repainting and refreshing views, updating rows and sets, versioning, Word and Excel output,
' project data transfer and connection handling. Several calls hand extra results back through
' ByRef arguments, such as lists of global variables in error. Sharing operations are reached
' through the Sharing property.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Elegant.Ui
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports SpreadsheetGear
Imports QDAPI.Sharing

Namespace QDAPI
Public Interface IMacrosFrmEstimate

    ReadOnly Property Sharing As IEstimateSharing
    ''' <summary>
    ''' MacroButtonNewData is ByRef, so an implementation may replace the caller's value.
    ''' </summary>
    Sub AdaptMacroButton(ByVal MacroButtonNumber As Integer, ByRef MacroButtonNewData As Estimate.ButtonMacros)
    Sub EditBoQ(ByVal RowInExpanded As Integer, ByVal ColInExpanded As Integer, ByVal Value As String)
    Sub DisplayAnomalyList(ByVal Anomalies As Dictionary(Of String, String))
    Function UserComputeAll(Optional ByVal ForceComputation As Boolean = False, Optional ByVal ForceSynchroManagement As Boolean = False) As Integer
    ''' <summary>
    ''' Unlike UserComputeAll, both flags are required; ErrorGlobalVars is optional and ByRef, so
    ''' callers wanting its content must pass their own variable.
    ''' </summary>
    Function ComputeAll(ByVal Forced As Boolean, ByVal ForcedSynchroToPM As Boolean, Optional ByVal DoNoFireUserEvents As Boolean = False, Optional ByRef ErrorGlobalVars As List(Of String) = Nothing) As Integer
    Function ReIndexAll(ByVal ForcedSynchroWithPM As Boolean, Optional ByRef ErrorGlobalVars As List(Of String) = Nothing) As Integer
    Sub RepaintCurrentView(ByVal ReinitCols As Boolean, ByVal InvalidateData As Boolean, Optional ByVal AllowPostPone As Boolean = True)
    Sub RefreshValidationListsInWBS()
    ''' <summary>
    ''' MessageStack is a ByRef array, so the implementation can hand back an array of a different
    ''' size.
    ''' </summary>
    Sub RunExcelInternalMacroFromUserAPI(ByVal MacroName As String, ByVal IsStoredToEstimate As Boolean, ByRef MessageStack As String())
    ''' <summary>
    ''' IExportType defaults to WithFormulas (an Excel report with its formulas); ProfileInfo may be omitted as Nothing.
    ''' </summary>
    Function GetReport(ByVal MyAPI As Common, ByVal es As Estimate, ByVal EstimateFile As String, ByVal Profile As String, Optional ByVal ProfileInfo As Dictionary(Of String, Object) = Nothing, Optional ByVal IExportType As IExportType = IExportType.WithFormulas) As IWorkbook
    Function GetGanttDataGrid() As KS.Gantt.GanttDataGrid
    Property _CalledFromMacros As Boolean

    Function GetActiveMinuteWorkbook(ByVal WithoutHiddenColumns As Boolean) As IWorkbook
        ''' <summary>
        ''' Every argument is optional, RowNumber defaulting to -1, so callers pass by name only
        ''' what they use.
        ''' </summary>
        Function MoveCursorToMinuteRowColumn(Optional ByVal HexID As String = "", Optional ByVal RowNumber As Integer = -1, Optional ByVal ColumnID As String = "") As String
        ''' <summary>
        ''' CheckFields and RestrictToDatabases default to Nothing, so implementations must accept a
        ''' missing list.
        ''' </summary>
        Sub UpdateRows(ByVal EntireEstimate As Boolean, ByVal FieldsToBeUpdated As List(Of String), Optional ByVal CheckFields As List(Of String) = Nothing, Optional RestrictToDatabases As List(Of String) = Nothing)

        Function UpdateSets(ByVal EntireEstimate As Boolean, Optional RestrictToDatabases As List(Of String) = Nothing, Optional ByVal KeepUpdateWhenBlankFields As Boolean = True, Optional DestroyPossibleBoQreferences As Boolean = False) As IWorkbook
        ''' <summary>
        ''' Same options as UpdateSets, but scoped by TaskIndex and FromRow to ToRow instead of
        ''' EntireEstimate; both default KeepUpdateWhenBlankFields to True.
        ''' </summary>
        Function UpdateSetsExtended(ByVal TaskIndex As String, ByVal FromRow As Integer, ByVal ToRow As Integer, Optional RestrictToDatabases As List(Of String) = Nothing, Optional ByVal KeepUpdateWhenBlankFields As Boolean = True, Optional DestroyPossibleBoQreferences As Boolean = False) As IWorkbook

        ''' <summary>
        ''' CreateNewVersion and CreateNewProgress share one signature, so calling the wrong one
        ''' still compiles.
        ''' </summary>
        Function CreateNewVersion(ByVal ClosingComment As String, ByVal OpeningComment As String, ByVal SaveBoQ As Boolean, ByVal SaveWordTemplates As Boolean) As Boolean
        Function CreateNewProgress(ByVal ClosingComment As String, ByVal OpeningComment As String, ByVal SaveBoQ As Boolean, ByVal SaveWordTemplates As Boolean) As Boolean
    Function FreezeVersion(ByVal ClosingComment As String) As Boolean

    Sub CheckRepaintReport()
    Sub CancelCheckRepaintReport()
    Sub SetVatRate(ByVal VatRate As Double)

    Function CreateWordDocument(ByVal SourceFile As String, ByVal TargetFile As String, Optional ByVal RenderThroughWordAnyway As Boolean = False, Optional ByVal MacroToBeExecuted As String = "", Optional ByVal Version As Integer = 0) As String
    Function ExtractWordTemplate(ByVal NameOfWordTemplate As String, ByVal FullPathToOutputFile As String, Optional ByVal Version As Integer = 0) As String

    Function FireUserEvent(ByVal EventName As String) As Boolean

    Function ReadProjectDataFromUserAPI() As Boolean
    ''' <summary>
    ''' GlobalVariablesInError is optional and ByRef, like ErrorGlobalVars in ComputeAll.
    ''' </summary>
    Function WriteProjectDataFromUserAPI(Optional ByRef GlobalVariablesInError As List(Of String) = Nothing) As Boolean

    Function IsConnectedToManagement() As Boolean
    Sub DisconnectFromBase(WithMessages As Boolean)
    Sub RefreshTreeViewAfterRemovalOfDbOfEstimate()
    Sub CloseAndRelease()

    Property DataSourceFileName As String
    Property DataSourceCaller As DataSourceOrigin
    Property DataSourceCallingReportFileName As String


    Sub SetUseTargetValue(ByVal UseTargetValue As Boolean)
    Function GetTheTargetValueFlag() As Boolean

    Sub UserComputeCostsOnly()
    Sub ComputeCosts()

    Function ChangeCalculationMode(ByVal CalculationMode As Integer, ByVal WhatToDoWithFactors As Integer) As String
    Function ForceSellingPrices(ByVal ForceWhat As Estimate.ForceWhat, ByVal NoMessageAndNoSave As Boolean) As Boolean

    Sub RefreshCurrentView()
    Sub RefreshCash()

    Sub EnsureCorrectOverhead()
    Sub InsertSetAtRow(ByVal PathNumber As Integer, ByVal DatabaseName As String, ByVal TaskIndex As String, ByVal LineNumber As Integer, ByVal ReferenceOfSetAsString As String, ByVal QuantityOfSet As Double)

    Sub ActivateTheTab(ByVal TabIndex As Integer)

    ''' <summary>
    ''' EditorBrowsableState.Never hides this member from IntelliSense in other projects, but it
    ''' stays public and callable.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Sub FillInWBSColumnInExpanded(ByVal columnID As String)
    ''' <summary>
    ''' Returns raw bytes, unlike GetActiveMinuteWorkbook, which returns an IWorkbook.
    ''' </summary>
    Function GetActiveNomenclaturesWorkbook() As Byte()
    ''' <summary>
    ''' Typed Object, so nothing at compile time limits what is passed.
    ''' </summary>
    Sub AssignFormToEditUnderExcel(formToBeEdited As Object)
End Interface
End Namespace

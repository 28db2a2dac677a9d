''' <summary>
''' The customer's Excel-editor library (type Customize_Excel_Editor.Customize_Excel_Editor in
''' bin\Customize_Excel_Editor.dll) implements it; UCC loads it and the Excel editor drives it.
''' </summary>
Public Interface IExcelEditor
    Property Properties As Dictionary(Of String, Object)
    Property MasterCalculationFileName As String
    Property MasterInputFileName As String
    Property XLE_ConsolidationWorbookName As String
    Property XLE_InputWorkbookNamePrefix As String
    Property XLE_GlobalPassword As String
    Property XLE_ConsolidationWorkbook As IWorkbook
    Property XLE_Currencies As Dictionary(Of String, PMCurrency)
    Property XLE_OrganisationOfBUs As BUOrganisation()
    Property XLE_ProMoPlusAPI As ProMoPlusAPI
    Property XLE_ProjectDirectory As String
    Property XLE_TreeView As TreeView
    Property XLE_VersionAsLetter As String
    Property XLE_WorkbookSet As IWorkbookSet
    Property XLE_WorkbookView As SpreadsheetGear.Windows.Forms.WorkbookView
    Property XLE_leadBUCode As String
    Property XLE_salesComBUCode As String
    ''' <summary>One entry a BU of the tree; entry 0 is the consolidation ("MAIN").</summary>
    ReadOnly Property TreeImage As BUInTree()
    ReadOnly Property NeedARebuild As Boolean
    Sub Init()
    Function CheckRulesAnWarn() As Boolean
    Function GetWorkbookStatus(wbk As IWorkbook) As Integer
    Sub RebuildTreeOrganization(wbk As IWorkbook)
    Function RestoreInputWorkbook(source As IWorkbook, destination As IWorkbook, bu As BUInTree, resetFactorsToDefault As Boolean) As String
    Sub RestoreCalculationWorkbook(source As IWorkbook, destination As IWorkbook)
    Sub RangeSelectionChangedInWorkbooks()
    Sub StoreConfigurationAsValuesForComparison()
    Sub UpdateConsolidationWorkbookFromProMoPlusImage()
    Sub UpdateProMoPlusImageFromCalculationWorkbook()
    Sub BeginProjectSaving(number As String)
    ''' <summary>Adds the project fields that the saving writes back (returnfield_* columns).</summary>
    Sub SetProjectReturnFields(returnFields As Dictionary(Of String, Object))
End Interface

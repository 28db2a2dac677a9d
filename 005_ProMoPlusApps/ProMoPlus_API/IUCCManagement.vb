''' <summary>
''' What the Excel editor (UCCService.Excel_Editor) asks of the PM program: the UCC project, its
''' workbook locks, its BUs and currencies. ProMoPlus.Apps.UCC implements it.
''' </summary>
Public Interface IUCCManagement
    ''' <summary>
    ''' Returns its answer only through the ByRef arguments: whether the project exists, whether it
    ''' is locked, and by whom and since when.
    ''' </summary>
    Sub CheckEUCCProject(projectID As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String, ByRef editingDate As Date)
    Sub CheckEUCCProjectBU(projectID As Integer, BUid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String, ByRef editingDate As Date)
    Function GetChangeUserName() As String
    Sub LoadAllWorkbooks(pid As Integer, projectDir As String, loadCalcWbk As Boolean)
    Function LoadCurrentProject() As Boolean
    ''' <summary>
    ''' Both lock functions return a Boolean and also fill the same ByRef outputs that describe any
    ''' current holder.
    ''' </summary>
    Function LockCalculationWorkbook(pid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String) As Boolean
    Function LockInputWorkbook(pid As Integer, BUid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef beingEditedBy As String) As Boolean
    Sub RefreshCalculationWorkbookLock(projectID As Integer)
    Sub RefreshInputWorkbookLock(projectID As Integer, BUid As Integer)
    Sub Save(pid As Integer, projectDir As String, wbkStatusList As Dictionary(Of String, Integer))
    ''' <summary>
    ''' Unlike the other unlock methods, this one takes a row ID rather than a project ID.
    ''' </summary>
    Sub UnLockCalculationWorkbook(rowID As Integer)
    Sub UnLockInputWorkbook(pid As Integer, BUid As Integer)
    ''' <summary>
    ''' When the lock fails, lockedBUcode names the BU whose input workbook is held, next to the
    ''' holder's name.
    ''' </summary>
    Function LockAllInputWorkbooks(pid As Integer, ByRef projectExists As Boolean, ByRef isLocked As Boolean, ByRef lockedBUcode As String, ByRef beingEditedBy As String) As Boolean
    Sub UnLockAllInputWorkbooks(pid As Integer)
    Property Properties As Dictionary(Of String, Object)
    Property ProjectReturnFields As Dictionary(Of String, Object)
    Property OrganisationOfBUs As BUOrganisation()
    Property LeadBUCode As String
    Property SalesComBUCode As String
    ''' <summary>
    ''' Hands the Excel editor the customer library through the IExcelEditor contract.
    ''' </summary>
    Function GetCustomizeLibrary() As IExcelEditor
    Property IsProjectActive As Boolean
    Property ProjectVerLetter As String
    Property ProjectLastChange As Date
    ReadOnly Property IsCurrentProjectValid As Boolean
    Function ProjectDirectory() As String
    Function GetServerDate() As Date
    Function GetCurrencies() As Dictionary(Of String, PMCurrency)
    Function CalculationWorkbookExists(pid As Integer) As Boolean
    Function CanSaveCalculationWorkbook(pid As Integer, isNew As Boolean) As Boolean
    Function CanSaveInputWorkbook(BUcode As String, projectAdminCanSaveThisBU As Boolean) As Boolean
    WriteOnly Property EEP As String
    ''' <summary>
    ''' Unlike IExcelEditor.BeginProjectSaving, this call also takes the custom properties for the
    ''' saving.
    ''' </summary>
    Sub BeginProjectSaving(number As String, customProperties As Dictionary(Of String, Object))
End Interface

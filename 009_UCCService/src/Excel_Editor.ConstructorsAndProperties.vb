' Sets up the SpreadsheetGear editor form, connects it to a project's UCC management object, and
' handles workbook locks. The constructors store the project id, management interface and master
' workbook file names, and choose between test mode and live mode. AssignComponentsToExcelEditor
' passes the form's views, workbook set, currencies and project settings to the customize library,
' then initializes it. GetLockOnWorkbook asks the management object for a lock on either the
' consolidation workbook or a BU input workbook, and starts the editing timer. ReleaseAllLocks
' walks the tree image and releases each loaded workbook, then the consolidation workbook.
Imports System.Data.SqlClient

Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Windows.Forms
Imports System.Drawing.Printing
Imports System.Math
Imports System.IO
Imports ProMoPlus_API


' ======================================================================================================
' ------------------------------------------------------------------------------------------------------
'
' A BASIC GRID AND MENUESYSTEM FOR IMPLEMENTING A EXCEL EDITOR AND USE WITH SPREADSHEETGEAR
'
' ------------------------------------------------------------------------------------------------------
' =====================================================================================================
Partial Public Class Excel_Editor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Started after every non-test lock attempt, whether or not the lock was obtained. Its
    ''' interval of 180000 ms (3 minutes) is set only by the live constructor.
    ''' </summary>
    Private WithEvents _timerEditing As New System.Windows.Forms.Timer()

    ''' <summary>
    ''' Test-mode constructor: because Test_Environment is True, GetLockOnWorkbook returns True
    ''' without contacting any management object, and the temp directory is the fixed path below.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        MenuClass = New Menus(Me)
        Test_Environment = True
        _localTempDir = "c:\temp"
    End Sub

    Public Sub New(pid As Integer, UCCmgmt As ProMoPlus_API.IUCCManagement, calcWbkFileName As String, inputWbkFileName As String)
        ' Delegates with initUI set to True, so the form components and menus are always built.
        Me.New(True, pid, UCCmgmt, calcWbkFileName, inputWbkFileName)
    End Sub

    ''' <summary>
    ''' When initUI is False, InitializeComponent and the Menus instance are skipped. UCCmgmt must
    ''' be non-null, because the lines after the assignment call it directly.
    ''' </summary>
    Public Sub New(initUI As Boolean, pid As Integer, UCCmgmt As ProMoPlus_API.IUCCManagement, calcWbkFileName As String, inputWbkFileName As String)
        If initUI Then
            InitializeComponent()
            MenuClass = New Menus(Me)
        End If
        _projectRowID = pid
        _UCCmgmt = UCCmgmt
        _localTempDir = _UCCmgmt.ProjectDirectory()
        _masterCalcWbkFileName = calcWbkFileName
        _masterInputWbkFileName = inputWbkFileName
        Test_Environment = False
        _timerEditing.Interval = 180000
        CusExcel = _UCCmgmt.GetCustomizeLibrary()
    End Sub

    ''' <summary>
    ''' Every XLE_ and master-file property is assigned before .Init() is called, so Init sees the
    ''' complete set.
    ''' </summary>
    Private Sub AssignComponentsToExcelEditor()
        Dim ProjectDir As String = GetProjectDir()
        ProMoPlusAPI = New ProMoPlus_API.ProMoPlusAPI(ProjectDir)
        ListSeparator = ProMoPlusAPI.System_ListSparator
        DecimalMark = ProMoPlusAPI.System_DecimalMark
        With Me.CusExcel
            .XLE_ProjectDirectory = ProjectDir
            .XLE_VersionAsLetter = Me.ProjectVerLetter
            .XLE_WorkbookView = Me.WorkbookView1
            .XLE_TreeView = Me.TreeView1
            .XLE_WorkbookSet = Me.WorkbookSet
            .XLE_ConsolidationWorkbook = CalculationWorkbook
            .XLE_ProMoPlusAPI = Me.ProMoPlusAPI
            .MasterCalculationFileName = _masterCalcWbkFileName
            .MasterInputFileName = _masterInputWbkFileName
            .Properties = _UCCmgmt.Properties
            .XLE_leadBUCode = Me._UCCmgmt.LeadBUCode
            .XLE_salesComBUCode = Me._UCCmgmt.SalesComBUCode
            .XLE_Currencies = Me.Currencies
            .XLE_OrganisationOfBUs = Me._UCCmgmt.OrganisationOfBUs
            .Init()
        End With

    End Sub

    Public Property Name_Of_Current_User As String
        Get
            Return NameOfCurrentUser
        End Get
        Set(value As String)
            NameOfCurrentUser = value
        End Set
    End Property

    Public Property Project_Unique_ID As String
        Get
            Return ProjectUniqueID
        End Get
        Set(value As String)
            ProjectUniqueID = value
        End Set
    End Property

    Public Property Root_Temp_Directory As String
        Get
            Return RootTempDirectory
        End Get
        Set(value As String)
            RootTempDirectory = value
        End Set
    End Property

    Public Property UserBranchAccessList As List(Of String)
        Get
            Return _userBranchAccessList
        End Get
        Set(value As List(Of String))
            _userBranchAccessList = value
        End Set
    End Property

    Public Property Caller_Is_A_Project_Admin As Boolean
        Get
            Return CallerIsAProjectAdmin
        End Get
        Set(value As Boolean)
            CallerIsAProjectAdmin = value
        End Set
    End Property

    Public Property Caller_Is_UCC_admin As Boolean
        Get
            Return CallerIsUCCAdmin
        End Get
        Set(value As Boolean)
            CallerIsUCCAdmin = value
        End Set
    End Property

    Public Property For_Creation As Boolean
        Get
            Return ForCreation
        End Get
        Set(value As Boolean)
            ForCreation = value
        End Set
    End Property

    Public Property Currencies As Dictionary(Of String, ProMoPlus_API.PMCurrency)
        Get
            Return _currencies
        End Get
        Set(value As Dictionary(Of String, ProMoPlus_API.PMCurrency))
            _currencies = value
        End Set
    End Property

    Public ReadOnly Property ProjectIsActive As Boolean
        Get
            ' Active only when the management object reports the project active and the
            ' "#IsProjectLocked#" entry is either absent or false. A missing key therefore counts
            ' as unlocked.
            Return _UCCmgmt.IsProjectActive AndAlso Not (_UCCmgmt.Properties.ContainsKey("#IsProjectLocked#") AndAlso _UCCmgmt.Properties("#IsProjectLocked#"))
        End Get
    End Property

    Public ReadOnly Property ProjectVerLetter As String
        Get
            Return _UCCmgmt.ProjectVerLetter
        End Get
    End Property

    ''' <summary>
    ''' In live mode, all workbooks are reloaded first. The workbook name then selects the lock
    ''' kind: the consolidation name requests the calculation lock, and input-prefixed names request
    ''' a BU lock. Any other name returns False, yet still starts the timer. On failure,
    ''' ErrorMessage is appended to the lock-owner message and then cleared; on success it is left
    ''' unchanged.
    ''' </summary>
    Private Function GetLockOnWorkbook(WorkbookName As String, ByRef ErrorMessage As String) As Boolean
        If Test_Environment Then
            Return True
        End If
        _UCCmgmt.LoadAllWorkbooks(_projectRowID, GetProjectDir(), True)
        Dim LockedBy As String = ""
        Dim IsLockedByOther As Boolean
        Dim LockObtained As Boolean
        Dim Exists As Boolean
        If WorkbookName = CusExcel.XLE_ConsolidationWorbookName Then
            LockObtained = _UCCmgmt.LockCalculationWorkbook(_projectRowID, Exists, IsLockedByOther, LockedBy)
            If Not LockObtained Then
                If Not Exists Then
                    MessageBox.Show("The project was already deleted.", "", MessageBoxButtons.OK)
                ElseIf IsLockedByOther Then
                    MsgBox("The workbook " & WorkbookView1.ActiveWorkbook.Name & " is locked by " & LockedBy & "!" & If(ErrorMessage <> "", vbCrLf & vbCrLf & ErrorMessage, ""), MsgBoxStyle.Exclamation, "Cannot get lock on this workbook!")
                End If
                ErrorMessage = ""
            End If
        ElseIf WorkbookName.StartsWith(CusExcel.XLE_InputWorkbookNamePrefix) Then
            ' The BU code is the file name without its extension, minus its first two characters.
            ' For example, "IN0815.xlsx" becomes "IN0815" and then "0815".
            Dim BUFileName As String = Path.GetFileNameWithoutExtension(WorkbookName)
            Dim BUOrg As ProMoPlus_API.BUOrganisation = GetBUOrgByCode(BUFileName.Substring(2))
            ' A BUID of 0 means no BU matched the code. No lock is requested, so the function
            ' returns False without showing a message.
            If BUOrg.BUID <> 0 Then
                LockObtained = _UCCmgmt.LockInputWorkbook(_projectRowID, BUOrg.BUID, Exists, IsLockedByOther, LockedBy)
                If Not LockObtained Then
                    If Not Exists Then
                        MessageBox.Show("The BU " & BUOrg.TerrangaCode & " was already removed from this project.", "", MessageBoxButtons.OK)
                    ElseIf IsLockedByOther Then
                        MsgBox("The workbook " & WorkbookView1.ActiveWorkbook.Name & " is locked by " & LockedBy & "!" & If(ErrorMessage <> "", vbCrLf & vbCrLf & ErrorMessage, ""), MsgBoxStyle.Exclamation, "Cannot get lock on this workbook!")
                    End If
                    ErrorMessage = ""
                End If
            End If
        End If
        ' Runs after both branches, so the timer restarts on every lock attempt in live mode.
        _timerEditing.Start()
        Return LockObtained
    End Function

    Private Sub ReleaseAllLocks()
        ' If any release throws, the remaining releases in this call are still attempted, and no
        ' error reaches the caller.
        Try
            Dim ErrorMessage As String = ""
            ' Index 0 of TreeImage is skipped, and so are entries without a loaded workbook. Each
            ' release has its own Try, so one failure does not stop the others.
            For i As Integer = 1 To CusExcel.TreeImage.Length - 1
                If Not IsNothing(CusExcel.TreeImage(i).Workbook) Then
                    Try
                        ReleaseLockOnWorkbook(CusExcel.TreeImage(i).Workbook.Name, ErrorMessage)
                    Catch
                    End Try
                End If
            Next
            ' The consolidation workbook is released separately after the loop, in its own Try, so
            ' a failure inside the loop cannot prevent this release.
            Try
                ReleaseLockOnWorkbook(CusExcel.XLE_ConsolidationWorbookName, ErrorMessage)
            Catch
            End Try
        Catch ex As Exception
        End Try
    End Sub

End Class

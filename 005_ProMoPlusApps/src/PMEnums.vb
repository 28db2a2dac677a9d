' The PM enums that 002, 004, 005 and 009 name as ProMoPlus.Apps.X. Names of one value mean the
' same thing; where the code reads a value back as a table name or a control prefix (ToString), that
' name is the one ToString gives for the value.

''' <summary>
''' The list windows and the tables they show. A member naming a table equals the table name.
''' </summary>
Public Enum ListTableEnum
    TABLE_Users = 0
    users = 0
    Reports = 1
    xlreports = 1
    Report = 1
    Documents = 2
    Document = 2
    embededdocuments = 2
    DocumentManagement = 2
    FORMS = 2
    StaffManagement2 = 3
    ntaccount = 3
    PM_DOMAIN_ACCESS = 3
    ListeDesGroupements = 3
    UsersForAdmin = 4
    CalledFromDictionaryForm = 5
    XLISTTABLE = 5
    Groups = 6
    TABLE_Teams = 7
    BUSINESS_UNITS = 8
    XLISTELEMSTATES = 9
    ControlValue = 10
    CarbonForm = 11
    CarbonFormValues = 12
    CarbonListTable = 13
    PopulateGroupUsers = 14
    ShowList = 15
    SelectUser = 16
    UCC = 17
    WD = 18
    Commerciaux = 19
    ListeDesContacts = 20
    ListeProduit = 21
End Enum

''' <summary>
''' Rights of a user on a list (list_permissions.settings, users_branch_access.settings), in the
''' order of the user dialog's boxes.
''' </summary>
<Flags()>
Public Enum PMListPermission
    OrganizeStructure = 1
    Create = 2
    Update = 4
    Remove = 8
    AssignCategory = 16
    Export = 32
    Add = Create
    AddRecords = Create
    CreateData = Create
    lpCreate = Create
    Create_New_Project_or_Estimate = Create
    UpdateRecords = Update
    Change = Update
    ChangePermissions = Update
    AssignProjectCategory = AssignCategory
    ExportData = Export
    CreateReport = Export
End Enum

''' <summary>
''' Rights of a user on the program (users.settings); an administrator holds the first four (15).
''' </summary>
<Flags()>
Public Enum PMUserPermission
    OtherUsers = 1
    Projects = 2
    Filters = 4
    Summary = 8
    CanSeeAccountingExports = 16
    CanManageOtherUsers = OtherUsers
    UpdateDeleteUsers = OtherUsers
    CanSeeNotAssignedFiles = Projects
    SeeProjects = Projects
    FullScreen = Projects
    CanManageFilters = Filters
    SeeFilters = Filters
    CanManageBalances = Summary
    SeeBalance = Summary
End Enum

''' <summary>
''' Rights of a user on the workbooks of a BU in a UCC project (eucc_projects_bu_access.settings),
''' in the order of the BU access dialog's boxes: view project, view workbook, update project,
''' update workbook.
''' </summary>
<Flags()>
Public Enum PMWorkbookPermission
    View = 1
    Create = 2
    Update = 4
    Remove = 8
    CreateNewStandardWB = Create
    UpdateProject = Update
    UpdateWorkbook = Remove
End Enum

''' <summary>
''' users.user_type: a password user, a Windows group, a Windows user.
''' </summary>
Public Enum PMUserType
    Application = 1
    NTGroup = 2
    WindowsAuthentication = 3
    OraUser = Application
    Admin = Application
    ADGroup = NTGroup
    WindowsAuth = WindowsAuthentication
    WinAuth = WindowsAuthentication
End Enum

''' <summary>
''' The kind of a template control, read from the prefix of its name (TEXTBOX_xxx).
''' UCC_ACCESS_BUTTON is the BU tree (its codes "id;parentid"), whose menu opens the BUs' user access.
''' </summary>
Public Enum PMControlType
    TEXTBOX = 0
    BUILT = 1
    ComboBox = 2
    COMBOLIST = 2
    LIST = 2
    CALENDAR = 3
    AddListAuto = 4
    MULTIPLELIST = 4
    OptionButton = 5
    CHECKBOX = 5
    ListView = 6
    CHECKEDLISTBOX = 6
    NomenclatureTree = 7
    TREEVIEW = 7
    UCC_ACCESS_BUTTON = 7
End Enum

''' <summary>
''' The type of a template column: "type_" and the tables sheet's kind of field. A control bound to
''' no template column (the built-in number and group) keeps the default, text.
''' </summary>
Public Enum PMColumnType
    type_varchar
    type_integer
    type_date
    type_boolean
    type_float
    type_tablelink
    type_multipletablelink
    type_memo
    PM_ORIGINE_LIST = type_tablelink
    ColumnType_FK = type_tablelink
    Combo_Array_ForeignTable_number = type_tablelink
End Enum

''' <summary>
''' The type of a template validation: "type_" and the message box icon it shows; a Stop
''' validation also stops the saving.
''' </summary>
Public Enum PMValidationType
    type_Information
    type_Warning
    type_Error
    type_Stop
    ValidationStopSave = type_Stop
End Enum

''' <summary>
''' embededdocuments.document_type and xlreports.document_type.
''' </summary>
Public Enum DocumentType
    NativeReport = 1
    ReportDoc = 2
    PersonalReport = 3
    ZipFile = 4
    Document = 5
    DirectoryLink = 6
    Directory = DirectoryLink
End Enum

''' <summary>
''' The document types that a list window opens: a stored report, a stored (zipped) document.
''' </summary>
Public Enum DocTypeID
    Report = DocumentType.ReportDoc
    Document = DocumentType.ZipFile
End Enum

''' <summary>
''' How the quick search compares a column with the searched value.
''' </summary>
Public Enum QuickSearchOperator
    StartsWith
    Contains
    EndsWith
    Equal
End Enum

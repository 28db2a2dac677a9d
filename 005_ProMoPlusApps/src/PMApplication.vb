' Represents one named PM application, whose folder sits under the user's roaming application
' data, and the work done around it. It loads and saves PMUserSettings.xml, opens the database
' connection from the decrypted settings, reads the settings table, logs users on and answers
' permission checks. It also maintains the template workbooks. The constructor requires the folder
' to exist. Init must then read the settings table before UCC is used or LogOn checks the version,
' because LoadSettings fills the database version that CheckPMversion compares against. Templates
' are kept as password-zipped .dat files: GetTemplateFileName extracts them to temporary copies,
' and PublishTemplatesExtended produces them with the same password derivation.
Imports System.IO
Imports ProMoPlus.Common
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports System.Data.Common
Imports Microsoft.VisualBasic.FileIO
Imports System.Diagnostics
Imports SpreadsheetGear
Imports System.Globalization
Imports ProMoPlus_API.ProMoPlusAPI

Public Class PMApplication
    ''' <summary>
    ''' Validation messages collected by AddNotPassedValidation. The list is created on first use,
    ''' so Nothing and an empty list both mean that nothing failed.
    ''' </summary>
    Public NotPassedValidationsList As List(Of String)
    ''' <summary>
    ''' Placeholder directory helper, built with an empty name. The two-argument constructor
    ''' replaces it through InitActiveDirectory with one that carries the domain settings.
    ''' </summary>
    Public AD As New ActiveDirectory("")
    Private Const ApplicationDataDir As String = "ProMoPlus"
    Public Const MainTableName As String = "projects"
    Public UCC As UCC
    ''' <summary>
    ''' Value of the STATUSMODIFY setting read by LoadSettings, to be read as a ModifyNumberOption.
    ''' It stays 0 (noChange) when the settings table has no such row.
    ''' </summary>
    Public GLB_StatusModify As Integer = 0
    ''' <summary>
    ''' Value of the DOCSORLINKS setting, filled by LoadSettings; it stays 0 when the row is absent.
    ''' </summary>
    Public GLB_LinksOrDocuments As Integer = 0
    ''' <summary>
    ''' Allowed document extensions, produced by splitting on ";". Neither the default list nor the
    ''' one from the settings table is trimmed, so entries can carry surrounding spaces, as in " pdf
    ''' ".
    ''' </summary>
    Public GLB_DOC_ALLOWED_EXTENSIONS() As String
    ''' <summary>
    ''' Maximum zip size from the DOC_MAX_ZIP_FILESIZE setting. LoadSettings resets it to 10 before
    ''' reading the table.
    ''' </summary>
    Public GLB_DOC_MAX_ZIP_FILESIZE As Integer
    Public Const DOC_ALLOWED_EXTENSIONS As String = "DOC_ALLOWED_EXTENSIONS"
    Public Const DOC_DISALLOWED_EXTENSIONS As String = "DOC_DISALLOWED_EXTENSIONS"
    Public Const DOC_MAX_ZIP_FILESIZE As String = "DOC_MAX_ZIP_FILESIZE"
    Public Const DOCSORLINKS As String = "DOCSORLINKS"

    Private _PMappName As String = "default"
    Private _conMgr As ConnectionManager
    Private _userSettings As PMUserSettings
    Private _currentUser As New PMUser
    Private _pmDesc As PMDescriptor
    ''' <summary>
    ''' Shared workbook master password, set only through the MWP property. Both the zip password
    ''' for the .dat files and its decryption derive from it, so InitProMoPlus must run before any
    ''' template is published or extracted.
    ''' </summary>
    Private Shared _wbkMP As String
    Private _UCCEnabled As Boolean
    Private _UCCpsw As String
    Private _useUTCtimes As Boolean
    Private _changeTrackingEnabled As Boolean
    Private _QDVFunctionsEnabled As Boolean = True
    ''' <summary>
    ''' Database version read from the PROMOPLUS_VERSION setting. It stays 0 until LoadSettings
    ''' runs, and then CheckPMversion fails for any real program version.
    ''' </summary>
    Private _PMdbVersion As Double
    Private _isInitialized As Boolean
    Private _PMusers As List(Of PMUser)
    ''' <summary>
    ''' Path of the temporary copy extracted from TEMPLATE.dat; it is cached until that file
    ''' disappears.
    ''' </summary>
    Private _excelTemplateFileName As String
    ''' <summary>
    ''' Path of the temporary copy extracted from Master_CALCULATION.dat. Close deletes that file.
    ''' </summary>
    Private _masterCalcWbkFileName As String
    ''' <summary>
    ''' Path of the temporary copy extracted from Master_INPUT.dat. Close deletes that file.
    ''' </summary>
    Private _masterInputWbkFileName As String
    Private _projectCreationDateEnabled As Boolean
    Private _PMEstimateWorkflowEnabled As Boolean
    Private _domainEnabled As Boolean = True
    ''' <summary>
    ''' Created lazily by the PMNumber property.
    ''' </summary>
    Private _PMNumber As PMNumber

    ''' <summary>
    ''' How a project number follows the change of the data it is made of (settings.STATUSMODIFY,
    ''' GLB_StatusModify): noChange (0) asks the user, the others renumber.
    ''' </summary>
    Public Enum ModifyNumberOption
        noChange = 0
        allProjects = 1
        noProject = 2
        NewNumber = 3
    End Enum

    ''' <summary>
    ''' The groups that the users list shows for the users added to and removed from the PM; Nothing
    ''' when the PM has none.
    ''' </summary>
    Public AddedUsersPMGroup As PMGroup
    Public RemovedUsersPMGroup As PMGroup

    ''' <summary>
    ''' Binds the instance to an existing application folder. It creates nothing except the Filters
    ''' subfolder.
    ''' </summary>
    Public Sub New(PMappName As String)
        ' A name without its PMapp<name> folder is rejected before any state is set, so no
        ' half-built instance escapes.
        If Not PMappExists(PMappName) Then
            Throw New PMApplicationNotExistsException(PMappName)
        Else
            Me._PMappName = PMappName
            ' IMPORTANT TO SUPPORT LIBRARIES...
            If Not Directory.Exists(GetPMappDirectory() + "\Filters") Then
                Directory.CreateDirectory(GetPMappDirectory() + "\Filters")
            End If
            ' be carefull while excuting the application, except the first time to create the application   
            ProMoPlus.Common.CommonUtility.C_LOG_FILE = GetPMappDirectory() + "\PM_log.txt"
            ' Settings are loaded last, because loading depends on _PMappName being set for
            ' GetPMappDirectory.
            Me._userSettings = LoadUserSettings()
        End If
    End Sub

    ''' <summary>
    ''' The main program's form: with domainEnabled False, the directory is not asked.
    ''' </summary>
    Public Sub New(PMappName As String, domainEnabled As Boolean)
        ' The chained constructor runs first, so _userSettings is loaded when DomainSettings is
        ' read below.
        Me.New(PMappName)
        _domainEnabled = domainEnabled
        ' Rebuilds AD with the domain flag just stored; the flag has to be assigned first for the
        ' new helper to see it.
        InitActiveDirectory(_userSettings.DomainSettings)
    End Sub

    Public Sub InitActiveDirectory(domainSettings As DomainSettings)
        AD = New ActiveDirectory("", _domainEnabled, domainSettings)
    End Sub

    ''' <summary>
    ''' The user settings (PMUserSettings.xml), under the name the main program gives them.
    ''' </summary>
    Public ReadOnly Property AppSettings() As PMUserSettings
        Get
            Return _userSettings
        End Get
    End Property

    Public Sub SaveAppSettings()
        SaveUserSettings()
    End Sub

    ''' <summary>
    ''' The numbering rules (table rules), read when first asked for, once connected.
    ''' </summary>
    Public ReadOnly Property PMNumber() As PMNumber
        Get
            ' Created on first access only. Later accesses return the same rules object, even
            ' after reconnecting.
            If _PMNumber Is Nothing Then
                _PMNumber = New PMNumber(Me)
            End If
            Return _PMNumber
        End Get
    End Property

    ''' <summary>
    ''' Child estimates are shown when projects has the column ewf_parent_projectid.
    ''' </summary>
    Public ReadOnly Property PMEstimateWorkflowEnabled() As Boolean
        Get
            Return _PMEstimateWorkflowEnabled
        End Get
    End Property

    Public Function GetPMappReportsDirectory() As String
        Return GetPMappDirectory() + "\Reports"
    End Function

    Public Function IsAddedUsersPMGroup(id As String) As Boolean
        ' False when no such group exists, so a caller never has to check for Nothing itself.
        Return AddedUsersPMGroup IsNot Nothing AndAlso AddedUsersPMGroup.ID = id
    End Function

    Public Function IsRemovedUsersPMGroup(id As String) As Boolean
        Return RemovedUsersPMGroup IsNot Nothing AndAlso RemovedUsersPMGroup.ID = id
    End Function

    ''' <summary>
    ''' The SIDs of the Windows groups that are PM users.
    ''' </summary>
    Public Function GetPMNTGroupSIDList() As List(Of String)
        ' Collects the SID of every users row whose user_type is PMUserType.NTGroup, as text; the
        ' list is empty when there are none.
        Dim sids As New List(Of String)
        ' The shared master connection manager is disposed when this Using block ends, as it is in
        ' the other database methods here.
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            masterCon.OpenConnection()
            Using qCom As DbCommand = masterCon.CreateCommand("SELECT sid FROM users WHERE user_type = @user_type")
                masterCon.AddParameter(qCom, "@user_type", DbType.Int32, CInt(PMUserType.NTGroup))
                Using reader As DbDataReader = qCom.ExecuteReader
                    While reader.Read
                        sids.Add(reader("sid").ToString)
                    End While
                End Using
            End Using
        End Using
        Return sids
    End Function

    ''' <summary>
    ''' The tree controls read list_tree each time they are shown, so no tree item is kept here
    ''' that a change of the dictionary list would leave stale.
    ''' </summary>
    Public Sub InvalidateTreeItems()
    End Sub

    Public Property PMappName() As String
        Get
            Return _PMappName
        End Get
        Set(ByVal value As String)
            _PMappName = value
        End Set
    End Property

    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Return _isInitialized
        End Get
    End Property

    Public ReadOnly Property PMDescriptor() As PMDescriptor
        Get
            Return _pmDesc
        End Get
    End Property

    Public ReadOnly Property ConMgr() As LorsaTro.Data.ConnectionManager
        Get
            Return _conMgr
        End Get
    End Property

    Public ReadOnly Property UserSettings() As PMUserSettings
        Get
            Return _userSettings
        End Get
    End Property

    Public ReadOnly Property CurrentUser() As PMUser
        Get
            Return _currentUser
        End Get
    End Property

    Public ReadOnly Property TemplateFileName() As String
        Get
            ' Extracts again when no copy exists yet or when the cached temporary file was
            ' deleted. The result is Nothing when neither TEMPLATE.dat nor TEMPLATE.xlsx is
            ' present.
            If _excelTemplateFileName Is Nothing OrElse Not File.Exists(_excelTemplateFileName) Then
                _excelTemplateFileName = GetTemplateFileName(0)
            End If
            Return _excelTemplateFileName
        End Get
    End Property

    Public ReadOnly Property TemplateDatFileName() As String
        Get
            Return GetPMappDirectory() + "\TEMPLATE.dat"
        End Get
    End Property

    Public ReadOnly Property Provider() As EProvider
        Get
            Return UserSettings.ConnectionConfig.DatabaseType
        End Get
    End Property

    Public ReadOnly Property UCCEnabled() As Boolean
        Get
            Return Me._UCCEnabled
        End Get
    End Property

    Public ReadOnly Property UseUTCTimes() As Boolean
        Get
            Return Me._useUTCtimes
        End Get
    End Property

    Public ReadOnly Property QDVFunctionsEnabled() As Boolean
        Get
            Return Me._QDVFunctionsEnabled
        End Get
    End Property

    Public ReadOnly Property ProjectCreationDateEnabled() As Boolean
        Get
            Return Me._projectCreationDateEnabled
        End Get
    End Property

    Public Function GetPMappDirectory() As String
        ' Example: for the name "Default" this is the roaming application data folder +
        ' "\ProMoPlus\PMappDefault".
        Return PMApplication.GetPMappDirectory(Me._PMappName)
    End Function

    Public Sub InitializePMDescriptor(lightInitialization As Boolean)
        ' Close runs first. It closes the previous descriptor workbook, deletes that workbook's
        ' file and the extracted master copies, and closes both connection managers.
        Me.Close()
        _pmDesc = New PMDescriptor(Me)
        ' The new descriptor is published globally before InitializePM, so code reached during
        ' initialisation that reads PMGlobal.PMDesc sees the new one.
        PMGlobal.PMDesc = _pmDesc
        _pmDesc.InitializePM(lightInitialization)
        ' The connection is rebuilt only after initialisation, since the Close above closed it.
        PMGlobal.MasterConMgr = Me.CreatePMAppConnection
    End Sub

    Private Function LoadUserSettings() As PMUserSettings
        Dim CMgr As PMUserSettings

        ' The path is always <application folder>\PMUserSettings.xml. The counterpart
        ' SaveUserSettings writes to the same file.
        CMgr = PMUserSettingsLoader.Deserialize(Me.GetPMappDirectory() + "\PMUserSettings.xml")

        ' Without a remote database name, the settings are returned exactly as stored.
        If CMgr.ConnectionConfig.Remote_Database IsNot Nothing Then
            ' The plain address, database and login are encrypted once. Remote_Replicate is then
            ' set, so that later loads skip this step; the change only persists when
            ' SaveUserSettings writes the settings back. The password is not touched here.
            If Not CMgr.ConnectionConfig.Remote_Replicate OrElse
            CMgr.ConnectionConfig.Remote_Database.ToLower = "eucc" Then
                ' password exception added so that 'eucc' admin can transfer projects to EUCC db
                ' encrypt db info in PMUserSettings.xml
                With CMgr.ConnectionConfig
                    .Remote_Address = Crypto.EncryptData(.Remote_Address)
                    .Remote_Database = Crypto.EncryptData(.Remote_Database)
                    .Remote_Login = Crypto.EncryptData(.Remote_Login)
                End With
                With CMgr.LicensingConfig
                    .Remote_Address = Crypto.EncryptData(.Remote_Address)
                    .Remote_Database = Crypto.EncryptData(.Remote_Database)
                    .Remote_Login = Crypto.EncryptData(.Remote_Login)
                End With
                ' This marks the values as encrypted. CreatePMAppConnection decrypts all four
                ' connection values on every connect.
                CMgr.ConnectionConfig.Remote_Replicate = True
            End If
        End If
        Return CMgr
    End Function
    Public Sub SaveUserSettings()
        Call PMUserSettingsLoader.Serialize(UserSettings, Me.GetPMappDirectory() + "\PMUserSettings.xml")
    End Sub

    ''' <summary>
    ''' For application users, login and password are checked. For other user types the login
    ''' argument is taken as a SID and the password is not used.
    ''' </summary>
    Public Sub LogOn(login As String, password As String, userType As PMUserType, Optional checkVersion As Boolean = True)
        ' The comparison uses _PMdbVersion, so Init must have run first. Otherwise the stored
        ' version is 0 and the check throws.
        If checkVersion Then
            Me.CheckPMversion()
        End If
        ' A fresh PMUser replaces the previous one before loading, so a failed load does not leave
        ' the former user in place.
        _currentUser = New PMUser
        If userType = PMUserType.Application Then
            _currentUser.LoadUserByLogin(login, password, userType)
        Else
            _currentUser.LoadUserBySID(login, userType)
        End If
        ' Full-screen detail stays on only if the setting was already on and the new user holds
        ' the Projects permission. It is never switched on here.
        _userSettings.FullScreenDetail = UserSettings.FullScreenDetail AndAlso _
            _currentUser.HasUserPermission(PMUserPermission.Projects)
    End Sub

    ''' <summary>
    ''' logoutOidc: the main program's single sign-on session; the PM library holds none.
    ''' </summary>
    Public Sub Logout(Optional logoutOidc As Boolean = False)
        ' The cached users list is dropped, so the next user does not see a list built for the
        ' previous one.
        _currentUser = New PMUser
        _PMusers = Nothing
    End Sub

    Public Function ListPermissionGranted(source As String, listPerm As PMListPermission) As Boolean
        ' Admins pass everything. Any user may use xlreports. embededdocuments is allowed with the
        ' Projects user permission even without a list permission; every other source needs an
        ' explicit list permission.
        Return _currentUser.IsAdmin OrElse _
            _currentUser.HasListPermission(source, listPerm) OrElse _
            source = ListTableEnum.xlreports.ToString OrElse _
            (source = ListTableEnum.embededdocuments.ToString AndAlso _
                _currentUser.HasUserPermission(PMUserPermission.Projects))
    End Function

    ''' <summary>
    ''' Warning: any change in the logic of this function should also be done for the function CanUpdateProject
    ''' </summary>    
    Public Function ProjectPermissionGranted(source As String, listPerm As PMListPermission, projectLevelID As String) As Boolean
        ' isn't a PM admin ?
        ' is establishing permission for own level project ? 
        ' If root user updates the SH, accept
        If _currentUser.IsAdmin _
        OrElse projectLevelID Like _currentUser.UserLevelID & "*" _
        OrElse _currentUser.HasAllBranchAccess _
        OrElse Me.UCCEnabled Then ' if Excel_Editor enabled, check BU permissions after
            ' Reached for admins, for users who have access to every branch, when UCC is enabled,
            ' and for projects under the user's own level. Like with "*" is a prefix test: user
            ' level "00010002" matches project level "000100020003".
            Return Me.ListPermissionGranted(source, listPerm)
        End If

        'PM_366_Saving_project_from_an_applied_constraint_with_a_project_associated_to_another
        Dim projectBUbranch As PMBranch = _currentUser.BranchAccessList.Where(Function(b As PMBranch) b.TreeID = projectLevelID).Select(Function(b As PMBranch) b).FirstOrDefault

        ' Otherwise only an entry in the user's branch access list whose TreeID equals the project
        ' level exactly grants access, and only if its settings contain every bit of listPerm.
        ' With no such entry, the function reaches its end and returns the Boolean default, False.
        If projectBUbranch IsNot Nothing AndAlso (projectBUbranch.Settings And listPerm) = listPerm Then
            Return True
        End If

    End Function

    Public Function UserPermissionGranted(source As String, listPerm As PMListPermission, levelID As String) As Boolean
        ' Admins may act on any level, including their own.
        If _currentUser.IsAdmin Then
            Return True
        End If
        ' Rule 1 (the level is strictly below the user's own): the list permission decides.
        ' Equality is excluded, so user level "0001" grants "00010005" but not "0001" itself.
        If levelID Like _currentUser.UserLevelID & "*" AndAlso levelID <> _currentUser.UserLevelID Then
            Return Me.ListPermissionGranted(source, listPerm)
        ElseIf levelID Like _currentUser.ParentLevelID & "*" AndAlso levelID <> _currentUser.ParentLevelID Then
            Return Me.ListPermissionGranted(source, listPerm) AndAlso _
                _currentUser.HasUserPermission(PMUserPermission.OtherUsers)
        End If
        ' Any level outside both subtrees, including the user's own exact level, is refused.
        Return False ' O: strict control of 'Other users can be included ...'
    End Function

    Public Function BUPermissionGranted(wbkPerm As PMWorkbookPermission) As Boolean
        ' Users with access to every branch pass without a project being loaded.
        If _currentUser.HasAllBranchAccess Then
            Return True
        End If
        ' Every other check needs the current project's business-unit branches, so nothing is
        ' granted when no project is loaded.
        If Not Module1.PMDesc.CurrentProject.IsLoaded Then
            Return False
        End If
        ' Updating additionally requires the current user to be project admin. The
        ' HasAllBranchAccess test repeats the case already returned above.
        If wbkPerm = PMWorkbookPermission.UpdateProject AndAlso Not _currentUser.HasAllBranchAccess _
        AndAlso Not Module1.PMDesc.CurrentProject.CurrentUserIsProjectAdmin Then
            Return False
        End If
        ' The first branch of the user that belongs to the project and grants wbkPerm to this user
        ' ID is enough.
        For Each bu As PMBranch In _currentUser.BranchAccessList
            If Module1.PMDesc.CurrentProject.BUBranches.ContainsKey(bu.BUID) Then
                If bu.HasListPermission(_currentUser.ID, wbkPerm) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Equivalence between roles, tasks, access level rules
    ''' Cannot read a project which is not under the user users access a level rule:
    ''' Read project projects not branch of user SID user cannot read the projects
    ''' Warning: any change in the logic of this function should also be done for the function CanUpdateProject
    ''' </summary>
    ''' <param name="projectLevelID"></param>
    Public Function CanReadProject(projectLevelID As String) As Boolean
        ' Example: an access level of "0001" allows reading "00010007" and "0001", but not "0002".
        Return _currentUser.IsAuthenticated AndAlso projectLevelID Like _currentUser.AccessLevelID & "*"
    End Function

    Public Function CanAddProject(projectLevelID As String) As Boolean
        ' Authentication is tested before the permission rules, so an anonymous user never reaches
        ' ProjectPermissionGranted.
        Return _currentUser.IsAuthenticated AndAlso
        Me.ProjectPermissionGranted(PMApplication.MainTableName, PMListPermission.Create, projectLevelID)
    End Function

    ''' <summary>
    ''' Equivalence between roles, tasks, access level rules
    ''' cannot update (project) branch which not branch of projects to be loaded (PMuser + project) (PMGlobal.ActivePMApp.CanUpdateProject(projectLevelId))
    ''' </summary>
    ''' <param name="projectLevelID"></param>
    Public Function CanUpdateProject(projectLevelID As String) As Boolean
        ' The last term reads as "UCC disabled, or business-unit update permission granted", so
        ' with UCC on both the list rules and BUPermissionGranted must pass.
        Return _currentUser.IsAuthenticated AndAlso
            Me.ProjectPermissionGranted(PMApplication.MainTableName, PMListPermission.Update, projectLevelID) AndAlso
            Not (Me.UCCEnabled AndAlso Not Me.BUPermissionGranted(PMWorkbookPermission.UpdateProject))
    End Function

    ' PM_12881 Can delete project without Excel_Editor PERMISSION PROJECT edit
    Public Function CanDeleteProject(projectLevelID As String) As Boolean
        ' Uses the Remove list permission, with the same UCC business-unit condition as
        ' CanUpdateProject, which is checked against UpdateProject.
        Return Me.ProjectPermissionGranted(PMApplication.MainTableName, PMListPermission.Remove, projectLevelID) AndAlso _
            Not (Me.UCCEnabled AndAlso Not Me.BUPermissionGranted(PMWorkbookPermission.UpdateProject))
    End Function

    ''' <summary>
    ''' Closes both the global and the instance connection managers before replacing them, so at
    ''' most one manager built by this method stays open.
    ''' </summary>
    Public Function CreatePMAppConnection() As ConnectionManager
        If PMGlobal.MasterConMgr IsNot Nothing Then
            PMGlobal.MasterConMgr.CloseConnection(True)
        End If
        If _conMgr IsNot Nothing Then
            _conMgr.CloseConnection(True)
        End If
        ' Stored values are encrypted (see LoadUserSettings) and decrypted here. With Windows
        ' authentication the login is passed as an empty string; the decrypted password is passed
        ' in both cases.
        With Me.UserSettings.ConnectionConfig
            _conMgr = New ConnectionManager(.DatabaseType, Crypto.DecryptData(.Remote_Address),
            Crypto.DecryptData(.Remote_Database),
            If(.WindowsAuthentication, "", Crypto.DecryptData(.Remote_Login)),
            Crypto.DecryptData(.Remote_Password), .WindowsAuthentication)
        End With
        ' The shared manager and ConMgr become the same object. Methods using either of them
        ' therefore share its connection and transaction.
        PMGlobal.MasterConMgr = _conMgr
        Return _conMgr
    End Function

    ''' <summary>
    ''' Replaces TEMPLATE.xlsx in the application folder with the given file and brings the result
    ''' up to the current template version.
    ''' </summary>
    Public Sub ChangeTemplate(newTemplateFileName As String)
        Dim currentTemplateFileName As String = Me.UserTemplateFileName
        If File.Exists(currentTemplateFileName) Then
            ' The current template is kept as a timestamped copy with the suffix ".yyMMdd_HHmmss",
            ' so earlier templates are never overwritten.
            File.Copy(currentTemplateFileName, currentTemplateFileName + String.Format(".{0}", Date.Now.ToString("yyMMdd_HHmmss")), True)
        End If
        File.Copy(newTemplateFileName, currentTemplateFileName, True)
        ' This must come after the copy, because UpgradeTemplate opens UserTemplateFileName, which
        ' is now the new file.
        UpgradeTemplate()
    End Sub

    Public Shared Function GetPMappDirectory(appName As String) As String
        Return GetRootApplicationDataDir() + "\PMapp" + appName
    End Function

    Public Shared Function GetRootApplicationDataDir() As String
        ' Example: the roaming application data folder + "\ProMoPlus". Every application folder is
        ' a PMapp<name> child of it.
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ApplicationDataDir
    End Function

    ''' <summary>
    ''' Creates the folder layout of a new application. Folders that already exist are left as they
    ''' are, so a second call is harmless.
    ''' </summary>
    Public Shared Sub CreatePMApp(appName As String)
        WriteToLog("->CreatePMApp")
        Dim appDir As String = GetPMappDirectory(appName) + "\"
        Dim installDir As String = GetInstallationDirectory()
        If Not Directory.Exists(appDir) Then
            Directory.CreateDirectory(appDir)
        End If
        If Not Directory.Exists(appDir + "Reports") Then
            Directory.CreateDirectory(appDir + "Reports")
        End If
        If Not Directory.Exists(appDir + "Filters") Then
            ' A Filters folder shipped under the installation's Customize\PMapp<name> folder seeds
            ' the new application's filters. Without it, an empty Filters folder is created.
            Dim customRefFiltersDir As String = installDir + "\Customize\PMapp" + appName + "\Filters"
            If Directory.Exists(customRefFiltersDir) Then

                My.Computer.FileSystem.CopyDirectory(customRefFiltersDir, appDir + "Filters")
            Else
                Directory.CreateDirectory(appDir + "Filters")
            End If
        End If
        WriteToLog("<-CreatePMApp")
    End Sub

    Public Shared Sub DeletePMapp(appName As String)
        ' An empty name is refused. Without that check the path would be the root folder +
        ' "\PMapp", which is not an application folder of any named application.
        If String.IsNullOrEmpty(appName) Then
            Throw New ArgumentNullException
        End If
        ' The deletion is recursive, so every template, report and filter of the application is
        ' removed.
        Directory.Delete(PMApplication.GetPMappDirectory(appName), True)
    End Sub

    Public Shared Function PMappExists(appName As String) As Boolean
        Return Directory.Exists(PMApplication.GetPMappDirectory(appName))
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Public Shared Function GetInstallationDirectory() As String
        ' This is the folder of the running executable.
        Dim installDir As String = My.Application.Info.DirectoryPath
        Dim exeFileName As String = installDir + "\ProMoPlus.exe"
        ' if executable not found in install dir, probably debugging PM in projectsmonitor3 dir in dev studio
        If Not File.Exists(exeFileName) AndAlso
           installDir.ToLower Like "*\projectsmonitor3\*" Then
            ' Under a development source tree without a built executable next to it, the path
            ' climbs four levels into bin\x86\Debug.
            installDir += "\..\..\..\..\bin\x86\Debug"
        End If
        Return installDir
    End Function

    ''' <summary>
    ''' Call this once at start-up: it sets the password state that template publishing and
    ''' extraction need.
    ''' </summary>
    Public Shared Sub InitProMoPlus(mp As String, mwp As String)
        Dim rootDir As String = PMApplication.GetRootApplicationDataDir() + "\"
        ' The root folder and the Default application are created only on first run. An existing
        ' root is not checked for a Default application.
        If Not Directory.Exists(rootDir) Then
            Directory.CreateDirectory(rootDir)
            PMApplication.CreatePMApp("Default")
        End If

        ' Must precede Crypto.Init and any template extraction, since both the zip password and
        ' its decryption derive from _wbkMP.
        PMApplication.MWP = mwp
        Crypto.Init(mp)
    End Sub

    Private Shared Sub deleteSourceFileIfDestFileExists(sourceFile As String, destFile As String)
        ' The source is removed only when the destination also exists, so a file is never lost
        ' when no copy is present.
        If File.Exists(sourceFile) AndAlso File.Exists(destFile) Then
            File.Delete(sourceFile)
        End If
    End Sub
    ''' <summary>
    ''' Rename the current PMapp
    ''' </summary>
    ''' <param name="newPMappName">New application name</param>
    Public Shared Sub RenamePMapp(oldPMname As String, newPMappName As String)
        ' The new name is checked first, so an existing application is never overwritten. The old
        ' folder is then renamed to PMapp<new name>.
        If PMappExists(newPMappName) Then
            Throw New PMApplicationAlreadyExistsException
        Else
            FileIO.FileSystem.RenameDirectory(GetPMappDirectory(oldPMname), "PMapp" + newPMappName)
        End If
    End Sub

    Public Shared Function GetPMApplicationList() As List(Of String)
        Dim PMappNameList As New List(Of String)
        Dim rootDir As New DirectoryInfo(GetRootApplicationDataDir)
        For Each dir As DirectoryInfo In rootDir.GetDirectories("PMapp*")
            ' Substring(5) strips the "PMapp" prefix: "PMappDefault" gives "Default".
            PMappNameList.Add(dir.Name.Substring(5))
        Next
        Return PMappNameList
    End Function

    ''' <summary>
    ''' Launches a separate program process for the named application. The name is quoted, so names
    ''' containing spaces pass as one argument.
    ''' </summary>
    Public Shared Sub StartPMapp(PMappName As String, parameters As String)
        Dim installationDir As String = GetInstallationDirectory()
        ' A path joined with "\" would give a Mono-run ProMoPlus.exe the parent folder as its own, and Mono
        ' reads "\PMapp" as an escaped "PMapp"; the program takes "/PMapp" alike.
        Process.Start(Path.Combine(installationDir, "ProMoPlus.exe"), "/PMapp=""" + PMappName + """ " + parameters)
    End Sub

    Public Shared Function CurrentUserIsInRole(roleName As String) As Boolean
        Dim windowsPrincipal = New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
        Return windowsPrincipal.IsInRole(roleName)
    End Function

    Public Shared Function IsCurrentUserInGroup(groupSID As String) As Boolean
        Dim groups As Security.Principal.IdentityReferenceCollection = ActiveDirectory.CurrentWindowsIdentity.Groups
        ' Compares the exact SID strings of the current Windows identity's groups; names and
        ' case-insensitive forms do not match.
        Dim group As Security.Principal.IdentityReference = groups.Where(
                Function(sc As Security.Principal.IdentityReference) sc.Value = groupSID).Select(
                Function(sc As Security.Principal.IdentityReference) sc).FirstOrDefault
        Return group IsNot Nothing
    End Function

    Public Shared ReadOnly Property IsBeta() As Boolean
        Get
            Return LicenseVersion.IsBeta()
        End Get
    End Property

    Public Shared ReadOnly Property CurrentPMVersion() As String
        Get
            ' Only major and minor, as "major.minor". CheckPMversion parses this text as a number.
            Return LicenseVersion.GetMajorVersion.ToString & "." & LicenseVersion.GetMinorVersion.ToString
        End Get
    End Property

    Public Shared ReadOnly Property VersionCompleteAndBetaMention() As String
        Get
            Dim beta As String = ""
            ' The " Beta" suffix is added only to this form; VersionComplete never carries it.
            If IsBeta Then
                beta = " Beta"
            End If
            Return LicenseVersion.GetMajorVersion.ToString & "." & _
                            LicenseVersion.GetMinorVersion.ToString & "." & LicenseVersion.GetMinorSubVersion.ToString & beta
        End Get
    End Property

    Public Shared ReadOnly Property VersionComplete() As String
        Get
            Return LicenseVersion.GetMajorVersion.ToString & "." & _
                            LicenseVersion.GetMinorVersion.ToString & "." & LicenseVersion.GetMinorSubVersion.ToString
        End Get
    End Property

    Public Sub CheckPMversion()
        ' The string is parsed with the invariant culture, so "3.26" gives 3.26 on any system
        ' locale.
        Dim currentVerNo As Double = Convert.ToDouble(PMApplication.CurrentPMVersion, CultureInfo.InvariantCulture)
        ' Any difference, older or newer, throws. A database at 3.25 blocks program version 3.26.
        If Me._PMdbVersion <> currentVerNo Then
            Throw New PMApplicationInvalidVersionException(currentVerNo, Me._PMdbVersion)
        End If
    End Sub

    Public Sub CreateSQLFile()
        Dim dbLogin As String
        With Me.UserSettings.ConnectionConfig
            ' With Windows authentication a fixed marker is encrypted and passed in place of a
            ' login. Otherwise the stored login, already encrypted, is passed as it is.
            If .WindowsAuthentication Then
                dbLogin = Crypto.EncryptData("_USE_WIN_AUTH_")
            Else
                dbLogin = .Remote_Login
            End If
            CreatePMDatabase.CreateSQLScript(Me, .Remote_Database, dbLogin, My.Settings.DSP, .DatabaseType)
        End With
    End Sub

    ''' <summary>
    ''' Each failure's message is recorded. Nothing is thrown here, so validation can continue over
    ''' all checks before CheckValidations reports.
    ''' </summary>
    Public Sub AddNotPassedValidation(ex As PMValidationException)
        If Me.NotPassedValidationsList Is Nothing Then
            Me.NotPassedValidationsList = New List(Of String)
        End If
        Me.NotPassedValidationsList.Add(ex.Message)
    End Sub

    Public Sub CheckValidations()
        ' A single exception stands for all recorded failures; the individual messages stay in
        ' NotPassedValidationsList.
        If Me.NotPassedValidationsList IsNot Nothing AndAlso Me.NotPassedValidationsList.Count > 0 Then
            Throw New PMValidationException(My.Resources.FailedTemplateValidations)
        End If
    End Sub

    Public Shared Sub CheckIsPMTemplate(fileName As String)
        Dim wbk As IWorkbook = Nothing
        Try
            If Not File.Exists(fileName) Then
                Throw New PMInvalidTemplateException(fileName)
            End If
            wbk = SpreadsheetGear.Factory.GetWorkbook(fileName, Globalization.CultureInfo.CurrentCulture)
            ' A valid template needs all four worksheets: General Settings, tables, Projects and
            ' Filters. The workbook is closed in the Finally block whether or not the check
            ' passes.
            If wbk Is Nothing OrElse wbk.Worksheets("General Settings") Is Nothing OrElse
             wbk.Worksheets("tables") Is Nothing OrElse wbk.Worksheets("Projects") Is Nothing OrElse
             wbk.Worksheets("Filters") Is Nothing Then
                Throw New PMInvalidTemplateException(wbk.FullName)
            End If
        Finally
            ProMoPlus.Common.CommonUtility.SafeCloseWorkbook(wbk)
        End Try
    End Sub

    ''' <summary>
    ''' Steps the user template from its stored version up to version 4, saving only when a step
    ''' changed it.
    ''' </summary>
    Public Sub UpgradeTemplate()
        Dim templateWbk As IWorkbook = Factory.GetWorkbook(Me.UserTemplateFileName, Globalization.CultureInfo.CurrentCulture)
        Dim wbkNeedsSaving As Boolean
        Dim templateVersion As Double = PMDescriptor.GetPMTemplateVersion(templateWbk)
        ' Any version below 4 is treated as 3, so the loop always runs the 3 step and then the 4
        ' step. Example: version 2 gives 3, then count 3 repairs and reshapes, then count 4 does
        ' nothing.
        If templateVersion < 4 Then
            templateVersion = 3
        End If
        ' A template already at 4 or above runs only the empty 4 step, or no step at all, and is
        ' not saved.
        For count As Double = templateVersion To 4
            Select Case count
                ' RepairTemplate receives the open workbook, so it neither saves nor closes it,
                ' and the changes below are saved together with it.
                Case 3
                    RepairTemplate(templateWbk)
                    Dim counts As IWorksheet = templateWbk.Worksheets("Controls")
                    With counts.Range("B1")
                        Try
                            LorsaTro.Common.CommonUtility.SafeUnMergeRange(.EntireColumn.EntireMergeArea)
                        Catch ex As Exception

                        End Try
                        .EntireColumn.ClearContents()
                        .Formula = "For future use"
                        .EntireColumn.Hidden = True
                    End With
                    Dim dataFormatsSht As IWorksheet = templateWbk.Worksheets("tables")
                    dataFormatsSht.Range("K2").Formula = "Field format (Numbers: US number format (#,##0.00), Dates: ShortDate/LongDate)"
                    ' Rows from index 3 to the last used row of tables: the field type in column
                    ' index 2 chooses the default data format written to column index 10.
                    For i As Integer = 3 To RangeLastRow(dataFormatsSht.UsedRange)
                        Dim fd As String = dataFormatsSht.Range(i, 2).Formula
                        Dim fieldType As String = If(fd Is Nothing, "", fd).ToLower
                        Dim dataFormat As IRange = dataFormatsSht.Range(i, 10)
                        Select Case fieldType
                            Case "date"
                                dataFormat.Formula = "ShortDate"
                            Case "float"
                                dataFormat.Formula = "#,##0.00"
                            Case "integer"
                                dataFormat.Formula = "##0"
                            Case "boolean"
                                dataFormat.Value = True
                            Case "text", "varchar"
                                dataFormat.Formula = "@" 'text
                            Case Else
                                dataFormat.Formula = ""
                        End Select
                    Next

                    ' Inserting a row and a column at the origin shifts each of the three sheets'
                    ' content one cell down and right.
                    Dim projectsSht As IWorksheet = templateWbk.Worksheets("Projects")
                    projectsSht.Range(0, 0).EntireRow.Insert()
                    projectsSht.Range(0, 0).EntireColumn.Insert()
                    Dim filtersSht As IWorksheet = templateWbk.Worksheets("Filters")
                    filtersSht.Range(0, 0).EntireRow.Insert()
                    filtersSht.Range(0, 0).EntireColumn.Insert()
                    Dim balanceSht As IWorksheet = templateWbk.Worksheets("Balance")
                    balanceSht.Range(0, 0).EntireRow.Insert()
                    balanceSht.Range(0, 0).EntireColumn.Insert()
                    ' The version mark is written last, so a failure before this point leaves the
                    ' template at its old version to be retried.
                    SetWorkbookDefinedName(templateWbk, "TEMPLATE_VERSION", 4)
                    wbkNeedsSaving = True
                Case 4
            End Select
        Next
        ' Only the version 3 step sets this flag. Otherwise the workbook is closed without saving.
        If wbkNeedsSaving Then
            templateWbk.Save()
        End If
        templateWbk.Close()
    End Sub

    Public Sub RepairTemplate(Optional templateWbk As IWorkbook = Nothing)
        Dim mustCloseTemplate As Boolean
        ' When a caller passes an open workbook, the caller owns it; only a workbook opened here
        ' is saved and closed here.
        mustCloseTemplate = (templateWbk Is Nothing)
        If mustCloseTemplate Then
            templateWbk = Factory.GetWorkbook(Me.UserTemplateFileName, Globalization.CultureInfo.CurrentCulture)
        End If

        Dim genSheet As IWorksheet = templateWbk.Worksheets("General Settings")
        genSheet.Range("C3").HorizontalAlignment = HAlign.Center
        genSheet.Range("A3").Formula = "Template version"
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "TEMPLATE_VERSION", "='General Settings'!$C$3")
        ' The label cell tells whether these rows were added earlier. Only when it is missing are
        ' three rows inserted, which keeps the repair from adding duplicate rows.
        If genSheet.Range("A17").Formula <> "Full Path to Template" Then
            genSheet.Range("A17:A19").EntireRow.Insert()
            genSheet.Range("A17").Formula = "Full Path to Template"
            genSheet.Range("A17").ClearComments()
            genSheet.Range("A17").AddComment("Receives the full path to the template, addressed with a formula which selects the template from various criterias being in the Excel file for example")
            genSheet.Range("A18").Formula = "Path to Estimate to be created"
            genSheet.Range("A18").ClearComments()
            genSheet.Range("A18").AddComment("Receives the full path to the estimate to be created with a formula also or fixed")
            genSheet.Range("A19").Formula = "File Name of Estimate to be created"
            genSheet.Range("A19").ClearComments()
            genSheet.Range("A19").AddComment("Receives the file name to be created")
        End If
        ' The NT group pattern row is likewise inserted once, after the three rows above, which
        ' shift it to A20.
        If genSheet.Range("A20").Formula <> "NT group pattern" Then
            genSheet.Range("A20").EntireRow.Insert()
            genSheet.Range("A20").Formula = "NT group pattern"
        End If

        'template repair 3.0, DEV with Version 3.6 (add new settings)
        ' CHANGE_TRACKING_ENABLED can only be disabled on restore
        InsertNewSetting(genSheet, "Change tracking for PMPService enabled", _
                         "A53", "PM_CHANGE_TRACKING_ENABLED", False)
        ' These settings are checked in increasing row order. Each insert pushes later rows down,
        ' so every following label is expected one row further down.
        InsertNewSetting(genSheet, "Excel_Editor enabled", "A54", "PM_UCC_ENABLED", False)
        InsertNewSetting(genSheet, "Use UTC times", "A55", "PM_USE_UTC_TIMES", False)
        InsertNewSetting(genSheet, "Excel_Editor psw", "A56", "PM_UCC_PSW", "")
        InsertNewSetting(genSheet, "Enable QDV functions", "A57", "PM_QDV_FUNCTIONS_ENABLED", True)
        InsertNewSetting(genSheet, "Enable Quick Find", "A58", "PM_QUICKFIND_ENABLED", True)
        InsertNewSetting(genSheet, "Enable Quick Filter", "A59", "PM_QUICKFILTER_ENABLED", True)
        InsertNewSetting(genSheet, "Enable Quick Filter + Current Filter", "A60", "PM_QUICKFILTER_PLUS_CURRENTFILTER_ENABLED", True)

        ' Names are deleted at both sheet and workbook scope and then recreated at workbook scope,
        ' so stale definitions of either scope cannot shadow the new ones.
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(genSheet, "BridgeFullPathToTemplate")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(genSheet, "BridgePathToEstimate")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(genSheet, "BridgeFileNameOfEstimate")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(genSheet, "NTGroupPattern")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "BridgeFullPathToTemplate")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "BridgePathToEstimate")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "BridgeFileNameOfEstimate")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "NTGroupPattern")
        ' Each of these names points at column C of the label rows fixed above, rows 17 to 20.
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "BridgeFullPathToTemplate", "='General Settings'!$C$17")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "BridgePathToEstimate", "='General Settings'!$C$18")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "BridgeFileNameOfEstimate", "='General Settings'!$C$19")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "NTGroupPattern", "='General Settings'!$C$20")


        'v3.26 
        Dim pmSheet As IWorksheet = templateWbk.Worksheets("PM")
        ' The PM sheet is created when missing and always made visible, because the login names
        ' below refer to cells A1 to A6 on it.
        If pmSheet Is Nothing Then
            pmSheet = templateWbk.Worksheets.Add
            pmSheet.Name = "PM"
        End If
        pmSheet.Visible = SheetVisibility.Visible
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(pmSheet, "PMLogin")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(pmSheet, "PMLoginIsAdmin")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(pmSheet, "PMLoginGroupID")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(pmSheet, "PMLoginGroupName")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(pmSheet, "PMInRestrictedMode")
        ProMoPlus.Common.CommonUtility.DeleteWorksheetName(pmSheet, "PMNTAccount")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "PMLogin")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "PMLoginIsAdmin")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "PMLoginGroupID")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "PMLoginGroupName")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "PMInRestrictedMode")
        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, "PMNTAccount")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "PMLogin", "=PM!$A$1")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "PMLoginIsAdmin", "=PM!$A$2")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "PMLoginGroupID", "=PM!$A$3")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "PMLoginGroupName", "=PM!$A$4")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "PMInRestrictedMode", "=PM!$A$5")
        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, "PMNTAccount", "=PM!$A$6")
        'projects template
        Dim prjSheet As IWorksheet = templateWbk.Worksheets("tables")
        ' Headers for the extra columns O to R of tables; the copy below gives them the look of
        ' column N.
        prjSheet.Range("O2").Formula = "Serie name"
        prjSheet.Range("P2").Formula = "Computed expression"
        prjSheet.Range("Q2").Formula = "Virtual expression"
        prjSheet.Range("R2").Formula = "Is Quick Search enabled" & vbCrLf & "(1 or yes; 0 or no)"
        ' Copies rows 1 to 3 of column N, with all formatting, across columns O to R.
        prjSheet.Range("N1:N3").Copy(prjSheet.Range("O1:R3"), PasteType.All, PasteOperation.None, False, False)
        prjSheet.Range("R2").EntireColumn.HorizontalAlignment = HAlign.Left

        ' Unhides columns D to Z of Validations and writes the language header row, with colours
        ' copied from A1.
        Dim validationSheet As IWorksheet = templateWbk.Worksheets("Validations")
        With validationSheet
            .Range("D:Z").EntireColumn.Hidden = False
            .Range("D1").Value = "Native language"
            .Range("D2").Value = "English"
            .Range("E2").Value = "French"
            .Range("F2").Value = "Spanish"
            .Range("G2").Value = "Dutch"
            .Range("H2").Value = "Italian"
            .Range("I2").Value = "German"
            .Range("J2").Value = "Chinese"
            .Range("D1:J2").Interior.Color = .Range("A1").Interior.Color
        End With

        ' Declarations on the projects and filters sheets get their trailing ";" before the
        ' control names are built.
        UpdateControlDeclarations(templateWbk.Worksheets(PMDescriptor.ViewModeE.projects.ToString))
        UpdateControlDeclarations(templateWbk.Worksheets(PMDescriptor.ViewModeE.filters.ToString))

        ' True builds the _VALUE, _OLDVALUE and _ISCHANGED names for every control.
        AddControlNames(templateWbk, True)
        PMDescriptor.SetDefaultProjectExcelNames(templateWbk)
        PMDescriptor.SetDefaultModeExcelNames(templateWbk)

        ' Saved and closed only when the workbook was opened here.
        If mustCloseTemplate Then
            templateWbk.Save()
            templateWbk.Close()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a labelled setting row whose value cell, in column C of the same row, gets the
    ''' workbook-scope name given in name.
    ''' </summary>
    Private Sub InsertNewSetting(wsht As IWorksheet, desc As String, address As String, name As String, value As Object)
        ' An existing label at that address means the setting is already there, and nothing
        ' changes, not even its value.
        If wsht.Range(address).Formula <> desc Then
            wsht.Range(address).EntireRow.Insert()
            wsht.Range(address).Formula = desc
            wsht.Range(address).HorizontalAlignment = HAlign.General
            ProMoPlus.Common.CommonUtility.DeleteWorksheetName(wsht, name)
            ProMoPlus.Common.CommonUtility.DeleteWorkbookName(wsht.Workbook, name)
            ' Row is zero-based and "+" binds tighter than "&", so the number is computed first.
            ' For "A54", Row is 53 and the name refers to "$C$54".
            ProMoPlus.Common.CommonUtility.AddWorkbookName(wsht.Workbook, name, "='General Settings'!$C$" & wsht.Range(address).Row + 1)
            ' The default value is written through the new name, so it lands in column C of the
            ' inserted row.
            wsht.Workbook.Names(name).RefersToRange.Value = value
            wsht.Workbook.Names(name).RefersToRange.HorizontalAlignment = HAlign.Center
        End If
    End Sub

    ''' <summary>
    ''' Application users are recorded by login and directory users by their NT name. Any failure
    ''' gives "N/A", so an audit column is never left without a value.
    ''' </summary>
    Public Function GetChangeUserName() As String
        Try
            Return If(CurrentUser.UserType = PMUserType.Application, CurrentUser.Login, AD.CurrentUserNTName)
        Catch ex As Exception
            Return "N/A"
        End Try
    End Function

    Public Function GetPMLoginName() As String
        Try
            ' For directory users the account name is looked up from the SID, falling back to the
            ' stored login when the lookup returns Nothing. Errors give "N/A".
            Return If(CurrentUser.UserType = PMUserType.Application, CurrentUser.Login, If(ActiveDirectory.GetAccountNameFromSID(CurrentUser.SID), CurrentUser.Login))
        Catch ex As Exception
            Return "N/A"
        End Try
    End Function

    ''' <summary>
    ''' Records a folder link for a project as an embededdocuments row of document_type 6.
    ''' </summary>
    Public Sub AddDirectory(id As Integer, dirName As String, whoown As String)
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                ' Duplicate check: the same folder path on the same project throws instead of
                ' adding a second link.
                Using qCom As DbCommand = .CreateCommand("SELECT id FROM embededdocuments WHERE filepath = @filepath AND estimatenumber = @id AND document_type = 6")
                    .AddParameter(qCom, "@filepath", DbType.String, 255, dirName)
                    .AddParameter(qCom, "@id", DbType.Int32, 0, id)
                    Dim docID As Object = qCom.ExecuteScalar
                    If docID IsNot Nothing Then
                        Throw New PMProjectDirectoryLinkAlreadyExistsException(dirName)
                    Else
                        Using iCom As DbCommand = .CreateCommand("INSERT INTO embededdocuments (whoown,estimatenumber,filename,reportchunk,size,iszipped,filepath,username,document_type,lastchguser) " + _
                                                                 "VALUES (@whoown,@id,@filename,1,0,'no',@filepath,@username,6,@lastchguser)")
                            .AddParameter(iCom, "@whoown", DbType.String, 50, whoown)
                            .AddParameter(iCom, "@id", DbType.Int32, 0, id)
                            ' The file name stored is the last segment of the path, so a path
                            ' ending in \Drawings is stored as "Drawings". The size is 0 and the
                            ' row is not marked as zipped.
                            .AddParameter(iCom, "@filename", DbType.String, 255, New DirectoryInfo(dirName).Name)
                            .AddParameter(iCom, "@filepath", DbType.String, 255, dirName)
                            .AddParameter(iCom, "@username", DbType.String, 50, Me.GetChangeUserName)
                            .AddParameter(iCom, "@lastchguser", DbType.String, 50, Me.GetChangeUserName)
                            iCom.ExecuteNonQuery()
                        End Using
                    End If
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The document row; withContent is the main program's form of the call, the row is read
    ''' without its stored data either way (GetProjectDocument reads it).
    ''' </summary>
    Public Function GetEmbeddedDocument(docID As Integer, Optional withContent As Boolean = False) As EmbeddedDocument
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                Using qCom As DbCommand = .CreateCommand("SELECT whoown, estimatenumber, filename, filepath, document_type FROM embededdocuments WHERE id = @id")
                    .AddParameter(qCom, "@id", DbType.Int32, 0, docID)
                    Using docCmd As DbDataReader = qCom.ExecuteReader
                        ' The row is read by id. Nothing is returned when no such row exists.
                        If docCmd.Read Then
                            Return New EmbeddedDocument With {.Whoown = docCmd("whoown"), .ProjectID = docCmd("estimatenumber"), _
                            .FileName = docCmd("filename"), .FilePath = docCmd("filepath"), _
                            .DocumentType = docCmd("document_type")}
                        Else
                            Return Nothing
                        End If
                    End Using
                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Only the project, folder path and owner are used, so every added document is stored as a
    ''' folder link.
    ''' </summary>
    Public Sub AddProjectDocument(doc As EmbeddedDocument)
        AddDirectory(doc.ProjectID, doc.FilePath, doc.Whoown)
    End Sub

    ''' <summary>
    ''' A document stored with a project, written to a temporary folder (unzipped when it was
    ''' stored zipped); returns the path of the file.
    ''' </summary>
    Public Function GetProjectDocument(docID As Integer) As String
        ' docID must name an existing row, because the result of the lookup is used directly.
        Dim doc As EmbeddedDocument = GetEmbeddedDocument(docID)
        ' Each document gets its own temporary folder, named with a "ProjectsMonitor~" prefix
        ' followed by the document id. A second call overwrites the earlier copy.
        Dim tmpDir As String = Path.Combine(Path.GetTempPath(), "ProjectsMonitor~" & docID.ToString)
        Directory.CreateDirectory(tmpDir)
        Dim docFileName As String = Path.Combine(tmpDir, doc.FileName)
        Dim dataFileName As String = docFileName & ".zip"
        Dim isZipped As Boolean
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            masterCon.OpenConnection()
            ' Every row of the project with this file name is one chunk. Ordering by reportchunk
            ' rebuilds the content in sequence.
            Using qCom As DbCommand = masterCon.CreateCommand("SELECT datareport, iszipped FROM embededdocuments WHERE estimatenumber = @id AND filename = @filename ORDER BY reportchunk")
                masterCon.AddParameter(qCom, "@id", DbType.Int32, doc.ProjectID)
                masterCon.AddParameter(qCom, "@filename", DbType.String, 255, doc.FileName)
                Using reader As DbDataReader = qCom.ExecuteReader, data As FileStream = File.Create(dataFileName)
                    While reader.Read
                        ' The zip flag is taken from the rows as they are read, so the last row
                        ' decides it.
                        isZipped = reader("iszipped").ToString = "yes"
                        If Not IsDBNull(reader("datareport")) Then
                            Dim chunk As Byte() = CType(reader("datareport"), Byte())
                            data.Write(chunk, 0, chunk.Length)
                        End If
                    End While
                End Using
            End Using
        End Using
        ' Zipped content is extracted into the same folder under the document's name. Otherwise
        ' the raw data is copied to that name.
        If isZipped Then
            ZipUtility.UnZip(dataFileName, tmpDir, doc.FileName, Nothing)
        Else
            File.Copy(dataFileName, docFileName, True)
        End If
        ' Only the intermediate data file is removed. The returned document stays in the temporary
        ' folder.
        ProMoPlus.Common.CommonUtility.SafeDeleteFile(dataFileName)
        Return docFileName
    End Function

    ''' <summary>
    ''' Unlinks the estimate of the project; with keepEstimate, its file is kept renamed to
    ''' backupName beside it.
    ''' </summary>
    Public Sub DeleteEstimate(projectID As Integer, keepEstimate As Boolean, estimatePath As String, backupName As String)
        ' The estimate file is renamed only when keepEstimate is set and the file exists. In every
        ' case the project's lastqdvpath is cleared, which unlinks it.
        If keepEstimate AndAlso File.Exists(estimatePath) Then
            File.Move(estimatePath, Path.Combine(Path.GetDirectoryName(estimatePath), backupName))
        End If
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            masterCon.OpenConnection()
            Using qCom As DbCommand = masterCon.CreateCommand("UPDATE projects SET lastqdvpath = '' WHERE id = @id")
                masterCon.AddParameter(qCom, "@id", DbType.Int32, projectID)
                qCom.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Makes every control declaration on a sheet end with ";".
    ''' </summary>
    Public Shared Sub UpdateControlDeclarations(wsht As IWorksheet)
        Dim lastList As String
        Dim ctrlRng As IRange = wsht.UsedRange
        For ctrlRow As Integer = 0 To ctrlRng.RowCount - 1
            For ctrlCol As Integer = 0 To ctrlRng.ColumnCount - 1
                lastList = ctrlRng(ctrlRow, ctrlCol).Text
                If Not String.IsNullOrEmpty(lastList) Then
                    lastList = lastList.Trim.ToUpper
                    ' A cell counts as a declaration when its trimmed, upper-cased text starts
                    ' with one of the control keywords.
                    If (lastList.StartsWith("TEXTBOX") OrElse lastList.StartsWith("BUILT") OrElse lastList.StartsWith("COMBOLIST") _
                        OrElse lastList.StartsWith("CALENDAR") OrElse lastList.StartsWith("MULTIPLELIST") OrElse lastList.StartsWith("CHECKBOX") _
                        OrElse lastList.StartsWith("CHECKEDLISTBOX")) AndAlso Not lastList.EndsWith(";") Then
                        ' The original case is kept, so " combolist:x " becomes "combolist:x;". A
                        ' cell already ending in ";" is left as it is.
                        ctrlRng(ctrlRow, ctrlCol).Value = ctrlRng(ctrlRow, ctrlCol).Text.Trim + ";"
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds onto the template control rows the workbook names which will be used accross the application, also for formulas
    ''' </summary>
    ''' <param name="templateWbk">Template workbook path</param>
    ''' <remarks></remarks>
    Public Shared Sub AddControlNames(templateWbk As IWorkbook, addControlValueExcelNames As Boolean)
        Try
            Dim controls As IRange = templateWbk.Worksheets("Controls").Range
            Dim ctrlName As String
            ' Row index 3 is the fourth sheet row, and it runs to the last used row of Controls.
            ' Column A holds the control name.
            For ctrlRow As Integer = 3 To RangeLastRow(templateWbk.Worksheets("Controls").UsedRange)
                ctrlName = controls(ctrlRow, 0).Text

                ' Create for each control (in Controls worksheet) a workbook name
                'Remark: IF THERE IS AN ERROR WITH COMMONUTILITY, it may mean you didn't update 'Controls'
                ' Actually, numeric or empty control names break this code => MUST be updated in Controls ws, BUT also for SUB views
                If Not String.IsNullOrEmpty(ctrlName) Then
                    ctrlName = ctrlName.Trim.ToUpper
                    ' Example: control "title" on sheet row 6 gets TITLE_VALUE for D6,
                    ' TITLE_OLDVALUE for V6 and TITLE_ISCHANGED for W6.
                    If addControlValueExcelNames Then 'Template:version 3.0+
                        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, ctrlName + "_VALUE")
                        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, ctrlName + "_OLDVALUE")
                        ProMoPlus.Common.CommonUtility.DeleteWorkbookName(templateWbk, ctrlName + "_ISCHANGED")
                        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, ctrlName + "_VALUE", "='Controls'!" + controls(ctrlRow, 3).Address)
                        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, ctrlName + "_OLDVALUE", "='Controls'!" + controls(ctrlRow, 21).Address)
                        ProMoPlus.Common.CommonUtility.AddWorkbookName(templateWbk, ctrlName + "_ISCHANGED", "='Controls'!" + controls(ctrlRow, 22).Address)
                        ' The change flag compares the current and old values case-sensitively.
                        ' ListSeparator keeps the formula valid in locales that use ";" between
                        ' arguments.
                        controls(ctrlRow, 22).Formula = "=NOT(EXACT(" & ctrlName & "_VALUE" & ListSeparator & ctrlName & "_OLDVALUE))"
                    Else
                        ' Without value names, the same test is written with plain cell addresses.
                        controls(ctrlRow, 22).Formula = "=NOT(EXACT(" & controls(ctrlRow, 3).Address & ListSeparator & controls(ctrlRow, 21).Address & "))"
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are reported without being rethrown, so RepairTemplate goes on after a failed
            ' control row.
            HandleGeneralError(ex, False, "")
        End Try
    End Sub

    Public Function BeginProjectUpdate(projectID As Integer) As Boolean
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                ' Takes the edit lock only for an active project whose last stamp is more than 6
                ' minutes old, in one atomic update. Example: stamped 5 minutes ago gives no row
                ' and False; 7 minutes ago gives the lock.
                Using qCom As DbCommand = .CreateCommand( _
                    String.Format("UPDATE projects SET being_edited_by = @being_edited_by, editing_date_time = {0} " + _
                                  "WHERE id = @id and isactive = 1 and {1}(minute,editing_date_time,{0}) > 6", .GetDateFncName, .GetDateDiffFncName))
                    .AddParameter(qCom, "@being_edited_by", DbType.String, 50, Me.GetChangeUserName())
                    .AddParameter(qCom, "@id", DbType.Int32, 0, projectID)
                    ' True only when exactly this project's row was updated.
                    Dim affectedRows As Integer = qCom.ExecuteNonQuery()
                    Return affectedRows = 1
                End Using
            End With
        End Using
    End Function

    Public Sub EndProjectUpdate(projectID As Integer)
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                Using qCom As DbCommand = .CreateCommand("UPDATE projects SET being_edited_by = default, editing_date_time = default WHERE id = @id")
                    .AddParameter(qCom, "@being_edited_by", DbType.String, 50, Me.GetChangeUserName())
                    .AddParameter(qCom, "@id", DbType.Int32, 0, projectID)
                    qCom.ExecuteNonQuery()
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Refreshes the stamp with no condition, so regular calls keep an edit lock from expiring
    ''' after 6 minutes.
    ''' </summary>
    Public Sub UpdateProjectUpdate(projectID As Integer)
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                Using qCom As DbCommand = .CreateCommand(String.Format("UPDATE projects SET being_edited_by = @being_edited_by, editing_date_time = {0} WHERE id = @id", .GetDateFncName))
                    .AddParameter(qCom, "@being_edited_by", DbType.String, 50, Me.GetChangeUserName())
                    .AddParameter(qCom, "@id", DbType.Int32, 0, projectID)
                    qCom.ExecuteNonQuery()
                End Using
            End With
        End Using
    End Sub

    Public Sub CheckProject(projectID As Integer, ByRef projectExists As Boolean, ByRef isActive As Boolean, ByRef isLocked As Boolean,
                            ByRef beingEditedBy As String, ByRef editingDate As Date)
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                ' The 6-minute rule matches BeginProjectUpdate: IsLocked is 1 when the stamp is 6
                ' minutes old or newer.
                Using qReader As DbDataReader = .GetDataReader(
                        String.Format("SELECT isactive, being_edited_by, editing_date_time, " + _
                                      "case when {1}(minute,editing_date_time,{2}) > 6 then 0 else 1 end as IsLocked " + _
                                      "FROM projects WHERE id = {0}", projectID, .GetDateDiffFncName, .GetDateFncName))
                    ' When the project is absent, every output gets a neutral value instead of
                    ' keeping what the caller passed in.
                    projectExists = qReader.Read()
                    If projectExists Then
                        isActive = qReader("isactive")
                        isLocked = qReader("IsLocked")
                        beingEditedBy = qReader("being_edited_by")
                        editingDate = qReader("editing_date_time")
                    Else
                        isActive = False
                        isLocked = False
                        beingEditedBy = ""
                        editingDate = Nothing
                    End If
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Lists the system tables. MainTableName stands for projects.
    ''' </summary>
    Public Shared Function IsBuiltInTable(tblName As String) As Boolean
        Select Case tblName
            Case "document_type", "embededdocuments", "list_permissions", "list_relations", _
            "list_tree", "list_values", MainTableName, "rules", "settings", "upgrade", "users", "xlreports"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' System columns of projects that user-defined fields must not reuse.
    ''' </summary>
    Public Shared Function IsBuiltInColumn(columnName As String) As Boolean
        Select Case columnName
            Case "number", "whoown", "creationdate", "project_creationdate", "lastqdvpath", "lastchguser", "lastchgdate", "projectid", "projectver", "isactive", _
                "being_edited_by", "editing_date_time", "projectver_letter", "ltlabel"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Converts stored Windows logins of user types 2 and 3 into SIDs.
    ''' </summary>
    Private Sub UpgradeUsersChangeLoginToSID(pConMgr As ConnectionManager)
        Try
            Using pConMgr
                With pConMgr
                    .OpenConnection()
                    Try
                        ' Only rows whose sid does not start with "S-" are converted, so a second
                        ' run finds nothing left to do.
                        Using users As DataTable = .GetDataTable2("select id, username, login, user_type, sid from users where user_type in (2,3) and sid not like 'S-%'")
                            If users.Rows.Count > 0 Then
                                Using updUsers As DbCommand = .CreateCommand("update users set login = @login, sid = @sid where id = @id")
                                    .AddParameter(updUsers, "@id", DbType.Int32, 0, 0)
                                    .AddParameter(updUsers, "@login", DbType.String, 50, "")
                                    .AddParameter(updUsers, "@sid", DbType.String, 250, "")
                                    For Each userRow As DataRow In users.Rows
                                        Dim username As String = userRow("username")
                                        Dim login As String = userRow("login")
                                        Dim id As Integer = userRow("id")
                                        Dim userType As Integer = userRow("user_type")
                                        Dim sid As String = Nothing
                                        ' A login that is already a SID is reused. Otherwise the
                                        ' login is resolved, then the user name, and rows still
                                        ' unresolved are skipped.
                                        If login.StartsWith("S-") Then
                                            sid = login
                                        Else
                                            sid = AD.GetSIDFromLogin(login, userType)
                                            If sid Is Nothing Then
                                                sid = AD.GetSIDFromLogin(username, userType)
                                            End If
                                        End If
                                        If sid IsNot Nothing Then
                                            updUsers.Parameters("@id").Value = id
                                            ' The login column receives the user name once the SID
                                            ' is stored.
                                            updUsers.Parameters("@login").Value = username
                                            updUsers.Parameters("@sid").Value = sid
                                            updUsers.ExecuteNonQuery()
                                        End If
                                    Next
                                End Using
                            End If
                        End Using
                    Catch ex As Exception
                        HandleGeneralError(ex, False, "")
                    End Try
                End With
            End Using
        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
    End Sub

    Public Sub InsertNewProjectVersion(projectGuid As Guid, projectVer As Integer, tran As DbTransaction)
        ' Runs in the caller's transaction on ConMgr, so CreatePMAppConnection must have built
        ' that manager first.
        Using tCom As DbCommand = Me.ConMgr.CreateCommand("dbo.InsertNewProjectVersion", tran)
            tCom.CommandType = CommandType.StoredProcedure
            Me.ConMgr.AddParameter(tCom, "@projectID", DbType.Guid, projectGuid)
            Me.ConMgr.AddParameter(tCom, "@projectVer", DbType.Int32, projectVer)
            tCom.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Must run once after connecting and before permission or version checks.
    ''' </summary>
    Public Sub Init()
        ' Settings come first: UCC below needs _UCCpsw, and _UCCEnabled affects the permission
        ' checks.
        LoadSettings()
        ' A new UCC object replaces any earlier one on every call.
        UCC = New UCC(Me, _UCCpsw)
        ' PM_370 COM99
        _isInitialized = True
    End Sub

    Private Sub LoadSettings()
        ' The defaults are set before reading, so a settings table without these rows still leaves
        ' usable values.
        GLB_DOC_ALLOWED_EXTENSIONS = "xls* ; doc* ; pdf ; txt".Split(";")
        GLB_DOC_MAX_ZIP_FILESIZE = 10
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            masterCon.OpenConnection()
            ' Optional features are detected from whether the column exists in projects.
            _projectCreationDateEnabled = masterCon.ColumnExists(MainTableName, "project_creationdate")
            _PMEstimateWorkflowEnabled = masterCon.ColumnExists(MainTableName, "ewf_parent_projectid")
            Using quser As DbDataReader = masterCon.GetDataReader("select * from settings")
                While quser.Read()
                    ' Names are matched case-insensitively. Unknown names are ignored, and
                    ' duplicate rows leave the last value read.
                    Select Case quser("variablename").ToString.ToUpper
                        Case "CHANGE_TRACKING_ENABLED"
                            _changeTrackingEnabled = CInt(quser("variablevalue")) = 1
                        Case "USE_UTC_TIMES"
                            _useUTCtimes = CInt(quser("variablevalue")) = 1
                        Case "UCC_ENABLED"
                            _UCCEnabled = CInt(quser("variablevalue")) = 1
                        Case "UCC_PSW"
                            _UCCpsw = quser("variabletext").ToString()
                        Case "HIDEQDVESTIMATEBUTTONS"
                            ' The setting hides QDV functions, so the value 1 turns them off and
                            ' any other value leaves them on.
                            _QDVFunctionsEnabled = Not CInt(quser("variablevalue")) = 1
                        Case "STATUSMODIFY"
                            ' These assignments convert the database value implicitly, so a NULL
                            ' or non-numeric value throws.
                            GLB_StatusModify = quser("variablevalue")
                        Case DOCSORLINKS
                            GLB_LinksOrDocuments = quser("variablevalue")
                        Case DOC_ALLOWED_EXTENSIONS
                            GLB_DOC_ALLOWED_EXTENSIONS = quser("variabletext").ToString.Split(";")
                        Case DOC_MAX_ZIP_FILESIZE
                            GLB_DOC_MAX_ZIP_FILESIZE = quser("variablevalue")
                        Case "PROMOPLUS_VERSION"
                            _PMdbVersion = quser("variablevalue")
                    End Select
                End While
            End Using
        End Using
    End Sub

    Public ReadOnly Property CustomizeLibraryFileName() As String
        Get
            ' With a debugger attached and certain account names, a development build of the
            ' library is used instead.
            If Debugger.IsAttached Then
                If Environment.UserName = "devuser1" Then
                    Return "C:\Pro\7.00 sources files\Shared\QDV\Customize_Excel_Editor\bin\x86\Debug\Customize_Excel_Editor.dll"
                ElseIf Environment.UserName = "devuser2" Then
                    Return "C:\QDV7\Customize_Excel_Editor\bin\x86\Debug\Customize_Excel_Editor.dll"
                End If
            End If
            ' Normally the library is the bin subfolder's Customize_Excel_Editor.dll.
            Return Me.GetPMappDirectory + "\bin\Customize_Excel_Editor.dll"
        End Get
    End Property

    ''' <summary>
    ''' Fills PM users from the logins listed in the Users sheet and writes a result for each row
    ''' back into the same workbook.
    ''' </summary>
    Public Sub ImportUsersFromAD(fileName As String)
        Dim wbk As IWorkbook = Nothing
        Try
            wbk = SpreadsheetGear.Factory.GetWorkbook(fileName, Globalization.CultureInfo.CurrentCulture)
            ' A workbook without a Users sheet throws PMInvalidTemplateException.
            If wbk IsNot Nothing AndAlso wbk.Worksheets("Users") IsNot Nothing Then
                Dim rowIndex As Integer = 1
                Dim dataSht As IWorksheet = wbk.Worksheets("Users")
                wbk.Save()
                dataSht.Range("C:I").ClearContents()
                dataSht.Range("1:1").Font.Bold = True
                dataSht.Range(0, 2).Value = "Result"
                dataSht.Range(0, 3).Value = "Name"
                dataSht.Range(0, 4).Value = "DisplayName"
                dataSht.Range(0, 5).Value = "SamAccountName"
                dataSht.Range(0, 6).Value = "EmailAddress"
                dataSht.Range(0, 7).Value = "DistinguishedName"
                dataSht.Range(0, 8).Value = "UserPrincipalName"

                ' Rebuilds the connection from the settings before any rows are added.
                CreatePMAppConnection()

                Using masterCon As ConnectionManager = Module1.MasterConMgr
                    With masterCon
                        .OpenConnection()
                        Using tran As DbTransaction = .BeginTransaction
                            Using iCom As DbCommand = .CreateCommand("PM_AddUser", tran)
                                iCom.CommandType = CommandType.StoredProcedure
                                .AddParameter(iCom, "@userName", DbType.String, 50, "")
                                .AddParameter(iCom, "@login", DbType.String, 50, "")
                                ' Every user is added with user type 3 and takes its business unit
                                ' from column B.
                                .AddParameter(iCom, "@user_type", DbType.Int32, 0, 3)
                                .AddParameter(iCom, "@sid", DbType.String, 250, "")
                                .AddParameter(iCom, "@BUcode", DbType.String, 50, "")
                                .AddParameter(iCom, "@ReturnValue", DbType.Int32, -1)
                                iCom.Parameters("@ReturnValue").Direction = ParameterDirection.ReturnValue

                                ' Starts from the second row and stops at the first empty cell in
                                ' column A. A blank-text login is skipped without stopping the
                                ' loop.
                                While dataSht.Range(rowIndex, 0).Value IsNot Nothing
                                    Dim login As String = dataSht.Range(rowIndex, 0).Value
                                    If Not String.IsNullOrEmpty(login) Then
                                        Dim user As DirectoryServices.AccountManagement.UserPrincipal = AD.FindNTUser(login)
                                        If user IsNot Nothing Then
                                            Try
                                                dataSht.Range(rowIndex, 3).Value = user.Name
                                                dataSht.Range(rowIndex, 4).Value = user.DisplayName
                                                dataSht.Range(rowIndex, 5).Value = user.SamAccountName
                                                dataSht.Range(rowIndex, 6).Value = user.EmailAddress
                                                dataSht.Range(rowIndex, 7).Value = user.DistinguishedName
                                                dataSht.Range(rowIndex, 8).Value = user.UserPrincipalName
                                                iCom.Parameters("@userName").Value = If(user.DisplayName, user.Name)
                                                iCom.Parameters("@login").Value = user.Name
                                                iCom.Parameters("@sid").Value = user.Sid.ToString
                                                ' An empty column B sends "" as the business unit
                                                ' code.
                                                iCom.Parameters("@BUcode").Value = If(CStr(dataSht.Range(rowIndex, 1).Value), "")
                                                iCom.ExecuteNonQuery()
                                                Dim countValue As Integer = iCom.Parameters("@ReturnValue").Value
                                                ' The procedure returns 0 for a newly added user and
                                                ' any other value for one that already exists.
                                                If countValue = 0 Then
                                                    dataSht.Range(rowIndex, 2).Value = "IMPORTED"
                                                Else
                                                    dataSht.Range(rowIndex, 2).Value = "ALREADY EXISTS IN ProMo+"
                                                End If
                                            Catch ex As Exception
                                                ' A failure for one user is written in the Result
                                                ' column, and the import goes on with the next row.
                                                dataSht.Range(rowIndex, 2).Value = "ERROR: " + ex.Message
                                            End Try
                                        Else
                                            dataSht.Range(rowIndex, 2).Value = "NOT FOUND IN AD"
                                        End If
                                    End If
                                    rowIndex += 1
                                End While
                                wbk.Save()
                            End Using
                            ' All rows are committed together, after the workbook with the results
                            ' has been saved.
                            tran.Commit()
                        End Using
                    End With
                End Using
            Else
                Throw New PMInvalidTemplateException(wbk.FullName)
            End If
        Finally
            ProMoPlus.Common.CommonUtility.SafeCloseWorkbook(wbk)
        End Try

    End Sub

    Public Sub PublishUpgrade(version As String, upgradeType As String, fullFileName As String, sourceURI As String)
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                ' INSTALLPM packages use id 1002 and every other upgrade type uses 1003, so each
                ' type keeps one row.
                Dim id As Integer = If(upgradeType = "INSTALLPM", 1002, 1003)
                ' Deleting and then inserting in one command replaces the previous package of that
                ' type.
                Using qcmd As DbCommand = .CreateCommand("delete from upgrade where id = @id; insert into upgrade (id,version,remotelink,application) values (@id,@version,@remotelink,@application)")
                    qcmd.CommandTimeout = 120
                    .AddParameter(qcmd, "@id", DbType.Int32, 0, id)
                    .AddParameter(qcmd, "@version", DbType.String, 50, version)
                    .AddParameter(qcmd, "@remotelink", DbType.String, 255, sourceURI)
                    .AddParameter(qcmd, "@application", DbType.Binary, LorsaTro.Common.CommonUtility.GetFileBytes(fullFileName))
                    qcmd.ExecuteNonQuery()
                End Using
            End With
        End Using
    End Sub

    Public Function LoadUpgrades(upgradeID As Integer, fileName As String) As Boolean
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            masterCon.OpenConnection()
            Using qcmd As DbCommand = masterCon.CreateCommand("select application from upgrade where id = @id")
                qcmd.CommandTimeout = 120
                masterCon.AddParameter(qcmd, "@id", DbType.Int32, 0, upgradeID)
                Using qReader As DbDataReader = qcmd.ExecuteReader
                    If qReader.Read Then
                        ' The stored package is written to fileName. False means that no package
                        ' exists for upgradeID.
                        File.WriteAllBytes(fileName, qReader("application"))
                        Return True
                    End If
                End Using
            End Using
        End Using
        Return False
    End Function
    ''' <summary>
    ''' Gets the PM version in the SH and returns the value, in the default culture format
    ''' </summary>
    ''' <returns>Default culture format PM version string</returns>
    ''' <remarks> culture configuration in Windows is so specific to current Excel sheetcode has to ensure no issues are caused</remarks>
    Public Function GetCompanyPMVersion() As String
        ' "0" is returned when no descriptor workbook is open.
        If _pmDesc IsNot Nothing AndAlso _pmDesc.Workbook IsNot Nothing Then
            Dim verNo As Object = ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(_pmDesc.Workbook, "CompanyPMversion", 0D)
            ' A numeric version is formatted with two decimals and a period, so 3.5 gives "3.50".
            If TypeOf verNo Is Double Then
                Return Convert.ToDouble(verNo).ToString("0.00", CultureInfo.InvariantCulture)
            Else
                ' A text version only has its comma turned into a period: "3,26" becomes "3.26".
                Return verNo.ToString.Replace(",", ".")
            End If
        Else
            Return "0"
        End If
    End Function

    Public Function IsReservedWord(identifer As String) As Boolean
        Return ConnectionManager.IsReservedWord(identifer)
    End Function

    Public Shared WriteOnly Property MWP() As String
        Set(ByVal value As String)
            ' A fixed suffix is appended to the given value. Only this setter writes the shared
            ' password.
            _wbkMP = value & "<WORKBOOK_PASSWORD_SUFFIX>"
        End Set
    End Property

    '    ----- Correction pour la génération correcte du fichier PMCUSTOMIZATION.zip -----

    Public Sub PublishTemplates()
        PublishTemplatesExtended()
    End Sub

    ''' <summary>
    ''' Zips TEMPLATE.xlsx, Master_CALCULATION.xlsx and Master_INPUT.xlsx into password-protected
    ''' .dat files.
    ''' </summary>
    Public Sub PublishTemplatesExtended(Optional ByVal PublishDirectory As String = "", Optional ByVal TargetDirectory As String = "")
        Dim Zip_element_Name As String = ""
        If PublishDirectory = "" Then ' runs as a function
            Zip_element_Name = Me.GetPMappDirectory + "\"
        Else
            Zip_element_Name = PublishDirectory + "\"
        End If

        ' The .dat files are written in the same folder as their .xlsx sources.
        TargetDirectory = Zip_element_Name
        Dim wbkFullName As String
        Dim zipFileName As String
        wbkFullName = Zip_element_Name + "TEMPLATE.xlsx"
        zipFileName = TargetDirectory + "TEMPLATE.dat"
        Dim PMappWorkingDir As String = ""
        If PublishDirectory = "" Then ' runs as a function
            PMappWorkingDir = GetPMappDirectory()
        Else
            PMappWorkingDir = PublishDirectory
        End If
        ' This password derivation must stay identical to the one in GetTemplateFileName, or
        ' published .dat files cannot be extracted.
        Dim masterZipPassword As String = Crypto.EncryptData(_wbkMP, _wbkMP.Substring(0, 4) + "<ZIP_KEY_SUFFIX>")
        ' A missing source workbook is skipped silently. A failed zip throws.
        If File.Exists(wbkFullName) Then
            If Not ZipUtility.NewZip(zipFileName, New String() {wbkFullName}, "", masterZipPassword, CL_Method.Deflated) Then
                Throw New ApplicationException("Publishing of Template failed.")
            End If
        End If
        wbkFullName = Zip_element_Name + "Master_CALCULATION.xlsx"
        zipFileName = TargetDirectory + "Master_CALCULATION.dat"
        If File.Exists(wbkFullName) Then
            If Not ZipUtility.NewZip(zipFileName, New String() {wbkFullName}, "", masterZipPassword, CL_Method.Deflated) Then
                Throw New ApplicationException("Publishing of Master_CALCULATION failed.")
            End If
        End If
        wbkFullName = Zip_element_Name + "Master_INPUT.xlsx"
        zipFileName = TargetDirectory + "Master_INPUT.dat"
        If File.Exists(wbkFullName) Then
            If Not ZipUtility.NewZip(zipFileName, New String() {wbkFullName}, "", masterZipPassword, CL_Method.Deflated) Then
                Throw New ApplicationException("Publishing of Master_INPUT failed.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the customization package and stores it in the upgrade table.
    ''' </summary>
    Public Sub PublishCustomization(templateVersionNo As Decimal, companyLogo As String, companyDoc As String)
        ' The connection settings and version are written into the template before it is zipped,
        ' so the package carries them.
        SaveConfigToTemplate(Me.UserSettings.ConnectionConfig, Me.UserTemplateFileName, templateVersionNo)
        Me.PublishTemplates
        ' The package is built in the system temp folder, and any earlier package there is deleted
        ' first.
        Dim pmCustomizeFile As String = Path.GetTempPath() + "PMCUSTOMIZATION.ZIP"
        LorsaTro.Common.CommonUtility.SafeDeleteFile(pmCustomizeFile, True)
        ' Relative entries such as "Images\*.*" and "bin\..." resolve against the application
        ' folder passed as the base. The package fails when the zip fails or no file results.
        If Not ZipUtility.NewZip(pmCustomizeFile, New String() {Me.TemplateDatFileName,
            "Images\*.*", companyLogo, companyDoc,
            Me.GetPMappDirectory + "\Master_CALCULATION.dat",
            Me.GetPMappDirectory + "\Master_INPUT.dat",
            "bin\Customize_Excel_Editor.dll"}, Me.GetPMappDirectory, Nothing, CL_Method.Deflated) OrElse
            Not File.Exists(pmCustomizeFile) Then
            Throw New ApplicationException("Creation of ProMo+ Customization package failed.")
        End If
        ' PMCUSTOMIZATION is not INSTALLPM, so the package is stored under upgrade id 1003.
        Me.PublishUpgrade(Convert.ToString(templateVersionNo, CultureInfo.InvariantCulture), "PMCUSTOMIZATION", pmCustomizeFile, "")
        ' The .dat files are removed after packaging. Later template reads then fall back to the
        ' .xlsx copies.
        Me.DeleteDatTemplates()
    End Sub


    Public Shared Sub SaveConfigToTemplate(PMcfg As PMConfig, templateFileName As String, Optional templateVersionNo As Decimal? = Nothing)
        Dim wbk As IWorkbook = Nothing
        Try
            wbk = Factory.GetWorkbook(templateFileName, Globalization.CultureInfo.CurrentCulture)
            With PMcfg
                ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(wbk, "DatabaseType", CType(.DatabaseType, EProvider).ToString)
                ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(wbk, "server", .Remote_Address)
                ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(wbk, "Database", .Remote_Database)
                ' With Windows authentication, the workbook receives the plain marker text instead
                ' of the stored login.
                ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(wbk, "pmuser", If(.WindowsAuthentication, "_USE_WIN_AUTH_", .Remote_Login))
                ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(wbk, "password", .Remote_Password)
                If templateVersionNo IsNot Nothing Then
                    ProMoPlus.Common.CommonUtility.SetWorkbookDefinedName(wbk, "CompanyPMversion", templateVersionNo)
                End If
            End With
            wbk.Save()
        Finally
            ProMoPlus.Common.CommonUtility.SafeCloseWorkbook(wbk)
        End Try
    End Sub

    ''' <summary>
    ''' i chooses the workbook: 0 for the template, 1 for the calculation master, anything else for
    ''' the input master.
    ''' </summary>
    Private Function GetTemplateFileName(i As Integer) As String
        Dim installDir As String = GetPMappDirectory()
        Dim datTemplateFile As String
        Select Case i
            Case 0
                ' An existing cached copy is returned without extracting again. The calculation
                ' master has no such check and is always extracted again.
                If Me._excelTemplateFileName IsNot Nothing AndAlso File.Exists(Me._excelTemplateFileName) Then
                    Return Me._excelTemplateFileName
                Else
                    datTemplateFile = "TEMPLATE.dat"
                End If
            Case 1
                datTemplateFile = "Master_CALCULATION.dat"
            Case Else
                If Me._masterInputWbkFileName IsNot Nothing AndAlso File.Exists(Me._masterInputWbkFileName) Then
                    Return Me._masterInputWbkFileName
                Else
                    datTemplateFile = "Master_INPUT.dat"
                End If
        End Select
        Dim fullPathToDatTemplateFile As String = installDir + "\" + datTemplateFile
        Dim tmpTemplateFile As String
        If File.Exists(fullPathToDatTemplateFile) Then
            ' handle TEMPLATE.dat file
            tmpTemplateFile = LorsaTro.Common.CommonUtility.GetQdvTempFileName("tmp", "QDVTempFiles", "QDVtemp_", False)
            ' Extracted to a new temporary file under the same password as
            ' PublishTemplatesExtended. Nothing is returned when extraction fails.
            If ZipUtility.UnZip(fullPathToDatTemplateFile, IO.Path.GetDirectoryName(tmpTemplateFile), IO.Path.GetFileName(tmpTemplateFile),
              Crypto.EncryptData(_wbkMP, _wbkMP.Substring(0, 4) + "<ZIP_KEY_SUFFIX>")) Then
                Return tmpTemplateFile
            Else
                Return Nothing
            End If
        Else
            ' Without a .dat file, a temporary copy of the same-named .xlsx is used; Nothing is
            ' returned when that is absent too.
            Dim tmpXLSTemplateFile As String = Path.ChangeExtension(fullPathToDatTemplateFile, "xlsx")
            If File.Exists(tmpXLSTemplateFile) Then
                ' for debugging
                Return LorsaTro.Common.CommonUtility.GetTempFileCopy(tmpXLSTemplateFile)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' The copy is extracted again when it has never been extracted or its temporary file has been
    ''' deleted.
    ''' </summary>
    Public ReadOnly Property MasterCalcWbkFileName() As String
        Get
            If _masterCalcWbkFileName Is Nothing OrElse Not File.Exists(_masterCalcWbkFileName) Then
                _masterCalcWbkFileName = GetTemplateFileName(1)
            End If
            Return _masterCalcWbkFileName
        End Get
    End Property
    ''' <summary>
    ''' The input master is cached the same way; GetTemplateFileName returns an existing copy
    ''' instead of extracting again.
    ''' </summary>
    Public ReadOnly Property MasterInputWbkFileName() As String
        Get
            If _masterInputWbkFileName Is Nothing OrElse Not File.Exists(_masterInputWbkFileName) Then
                _masterInputWbkFileName = GetTemplateFileName(2)
            End If
            Return _masterInputWbkFileName
        End Get
    End Property

    ''' <summary>
    ''' Releases what the instance holds; InitializePMDescriptor calls it before building a new
    ''' descriptor.
    ''' </summary>
    Public Sub Close()
        If _pmDesc IsNot Nothing AndAlso _pmDesc.Workbook IsNot Nothing Then
            ' The name is read before closing, because the file is deleted after the workbook is
            ' closed.
            Dim tmpWbkFullName As String = _pmDesc.Workbook.FullName
            ProMoPlus.Common.CommonUtility.SafeCloseWorkbook(_pmDesc.Workbook)
            ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpWbkFullName)
        End If
        ' The extracted master copies are temporary files, so they are deleted. Their cached paths
        ' are kept, and the properties extract again when the files are missing.
        ProMoPlus.Common.CommonUtility.SafeDeleteFile(_masterCalcWbkFileName)
        ProMoPlus.Common.CommonUtility.SafeDeleteFile(_masterInputWbkFileName)
        ' PM_1009 COM99 close to avoid miss use
        If PMGlobal.MasterConMgr IsNot Nothing Then
            PMGlobal.MasterConMgr.CloseConnection(True)
        End If
        If _conMgr IsNot Nothing Then
            _conMgr.CloseConnection(True)
        End If
        ' Each subfolder of the UCC folder is cleaned and then removed if no files remain in it.
        If Me.UCC IsNot Nothing AndAlso Directory.Exists(Me.UCC.ProjectDirectory + "\UCC\") Then
            Try
                For Each dir As String In Directory.GetDirectories(Me.UCC.ProjectDirectory + "\UCC\")
                    LorsaTro.Common.CommonUtility.CleanDirectory("*", dir, CL_DirectoryAttributes.Directories)
                    Dim dirInfo As New DirectoryInfo(dir)
                    ' Only folders whose files are all gone are removed, so a failed clean never
                    ' deletes remaining content.
                    If dirInfo.GetFiles.Length = 0 Then ' last chance protection
                        Directory.Delete(dir)
                    End If
                Next
            Catch ex As Exception
                HandleGeneralError(ex, False, "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The editable template, TEMPLATE.xlsx in the application folder; the extracted copies are
    ''' separate temporary files.
    ''' </summary>
    Public ReadOnly Property UserTemplateFileName() As String
        Get
            Return Me.GetPMappDirectory + "\TEMPLATE.xlsx"
        End Get
    End Property

    ''' <summary>
    ''' Copies only when the destination is missing or older by UTC last-write time. A missing
    ''' source does nothing.
    ''' </summary>
    Private Sub CopyNewerFile(sourceFileName As String, destFileName As String)
        If Not File.Exists(sourceFileName) Then
            Return
        ElseIf Not File.Exists(destFileName) OrElse
            New FileInfo(sourceFileName).LastWriteTimeUtc > New FileInfo(destFileName).LastWriteTimeUtc Then
            File.Copy(sourceFileName, destFileName, True)
        End If
    End Sub

    ''' <summary>
    ''' The password is stored encrypted in the UCC_PSW settings row and in memory, so Init must
    ''' have created UCC first.
    ''' </summary>
    Public Sub SetEEP(psw As String)
        psw = Crypto.EncryptData(psw)
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                Using updEEP As DbCommand = _
                    .CreateCommand("update settings set variabletext = @eep where variablename = 'UCC_PSW'")
                    .AddParameter(updEEP, "@eep", DbType.String, 255, psw)
                    updEEP.ExecuteNonQuery()
                    ' Memory is updated only after the database write succeeds.
                    _UCCpsw = psw
                    Me.UCC.EEP = psw
                End Using
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Fills the TreeView with the user branches under the given access level and returns them by
    ''' tree ID. Checked nodes mark branches the user can access.
    ''' </summary>
    Public Function LoadUserBranchAccessTree(uid As Integer, userLevelID As String, currentUserAccessLevelID As String, tw As TreeView) As Dictionary(Of String, PMBranch)
        Dim result As Dictionary(Of String, PMBranch)
        Try
            result = New Dictionary(Of String, PMBranch)
            ' A branch counts as accessible when it has an explicit access row or lies within the
            ' user's own branch (whoown). Its permission bits then come from the user's projects
            ' list permission or from the access row.
            Dim cmdText As XElement = <a><![CDATA[
SELECT a.id, a.label, case when uba.uid is not null or a.id like u.whoown + '%' then 1 else 0 end as HasUserAccess, isnull(case when a.id like u.whoown + '%' then (select settings from list_permissions where uid=u.id and source='projects') else uba.settings end,0) as settings
FROM list_tree a 
join users u on u.id = @uid
left join users_branch_access uba on uba.bid = a.id and uba.uid = u.id
WHERE a.source = 'users' and a.id like @userAccessLevelID 
ORDER BY a.id
]]></a>
            Dim cmdSQLText As String = cmdText.Value
            tw.BeginUpdate()
            Dim node As TreeNode
            tw.Nodes.Clear()
            Using cnt As ConnectionManager = Module1.MasterConMgr
                cnt.OpenConnection()
                Using cmd As DbCommand = cnt.CreateCommand(cmdSQLText)
                    cnt.AddParameter(cmd, "@uid", DbType.Int32, uid)
                    cnt.AddParameter(cmd, "@userAccessLevelID", DbType.String, 50, currentUserAccessLevelID + "%")
                    Using dr As DbDataReader = cmd.ExecuteReader
                        Dim treeID As String
                        While dr.Read
                            treeID = dr("id").ToString
                            If Not String.IsNullOrEmpty(treeID) Then
                                ' A tree ID grows by 4 characters per level, so the parent of
                                ' "00010002" is "0001". Because of ORDER BY id, a parent is always
                                ' added before its children.
                                Dim parentLevelID As String = treeID.Substring(0, treeID.Length - 4)
                                Dim treeNodes As TreeNode() = tw.Nodes.Find(parentLevelID, True)
                                If treeNodes.Count > 0 Then
                                    node = treeNodes(0).Nodes.Add(treeID, dr("label").ToString)
                                Else
                                    ' When no parent node is found, the branch is added at the top
                                    ' level.
                                    node = tw.Nodes.Add(treeID, dr("label").ToString)
                                End If
                            Else
                                ' The empty ID is the root, labelled with the "all" resource text.
                                node = tw.Nodes.Add("", My.Resources.Tous)
                            End If

                            ' A duplicate tree ID throws, because Dictionary.Add rejects repeated
                            ' keys.
                            result.Add(treeID, New PMBranch(treeID, dr("label").ToString, -1, Nothing, Nothing, dr("settings")))
                            node.Checked = dr("HasUserAccess")
                            If node.Checked Then
                                ' Permission text is shown only on checked nodes; create is listed
                                ' only for branches under userLevelID.
                                node.Text += "     " + GetPermText(True, dr("settings"), treeID.StartsWith(userLevelID))
                            End If
                            ' Tag keeps the initial checked state, so callers can find what the
                            ' user changed.
                            node.Tag = node.Checked
                        End While
                    End Using
                End Using
            End Using
            Return result
        Finally
            ' The tree is expanded and the update ended even when loading fails.
            tw.ExpandAll()
            tw.EndUpdate()
        End Try
    End Function

    Private Shared Function GetPermText(hasViewPerm As Boolean, perm As Integer, addCreatePerm As Boolean) As String
        If hasViewPerm Then
            ' Example: update and remove bits with addCreatePerm False give "[V-ED]"; all bits
            ' with addCreatePerm True give "[VCED]".
            Return "[V" + If(addCreatePerm AndAlso HasListPermission(perm, PMListPermission.Create), "C", "-") +
                                If(HasListPermission(perm, PMListPermission.Update), "E", "-") +
                                If(HasListPermission(perm, PMListPermission.Remove), "D]", "-]")
        Else
            Return ""
        End If
    End Function

    Private Shared Function HasListPermission(perm As Integer, listPerm As PMListPermission) As Boolean
        ' True only when every bit of listPerm is set in perm.
        Return (perm And listPerm) = listPerm
    End Function

    ''' <summary>
    ''' Writes the edited branch access of one user, in one transaction.
    ''' </summary>
    Public Sub SaveUserBranchAccessList(uid As Integer, branchList As Dictionary(Of String, Boolean), branchSettings As Dictionary(Of String, Integer))
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                ' Either every change is committed or none is, since Commit is reached only after
                ' the loop.
                Using tran As DbTransaction = .BeginTransaction
                    Using delUserTreeBranch As DbCommand = _
                        .CreateCommand("delete from users_branch_access where uid = @uid and bid = @bid", tran)
                        ' for a unknow reason, very difficult to reproduce
                        ' A few users received all branches assigned through this method
                        ' the select check "select * from users_branch_access" is a turbo fix
                        .AddParameter(delUserTreeBranch, "@uid", DbType.Int32, uid)
                        .AddParameter(delUserTreeBranch, "@bid", DbType.String, "")
                        Using addUserTreeBranchAccess As DbCommand = .CreateCommand("insert into users_branch_access (uid,bid,source,settings) select @uid, @bid, 'users', @settings where not exists(select * from users_branch_access where uid = @uid and bid = @bid)", tran)
                            .AddParameter(addUserTreeBranchAccess, "@uid", DbType.Int32, uid)
                            .AddParameter(addUserTreeBranchAccess, "@bid", DbType.String, "")
                            .AddParameter(addUserTreeBranchAccess, "@settings", DbType.Byte, 0)
                            Using updUserTreeBranchAccess As DbCommand = .CreateCommand("update users_branch_access set settings = @settings where uid = @uid and bid = @bid", tran)
                                .AddParameter(updUserTreeBranchAccess, "@uid", DbType.Int32, uid)
                                .AddParameter(updUserTreeBranchAccess, "@bid", DbType.String, "")
                                .AddParameter(updUserTreeBranchAccess, "@settings", DbType.Byte, 0)
                                For Each branchEntry As KeyValuePair(Of String, Boolean) In branchList
                                    If branchEntry.Value Then
                                        ' if checked in TreeView, Then either the BU branch doesn't exists either it already exists
                                        ' in both cases, possible branch settings change
                                        updUserTreeBranchAccess.Parameters("@bid").Value = branchEntry.Key
                                        updUserTreeBranchAccess.Parameters("@settings").Value = branchSettings(branchEntry.Key)
                                        ' An update first; when it touches no row, an insert
                                        ' guarded by "not exists" adds the row. Each checked
                                        ' branch must have a key in branchSettings.
                                        If updUserTreeBranchAccess.ExecuteNonQuery = 0 Then ' record did not exist
                                            addUserTreeBranchAccess.Parameters("@bid").Value = branchEntry.Key
                                            addUserTreeBranchAccess.Parameters("@settings").Value = branchSettings(branchEntry.Key)
                                            addUserTreeBranchAccess.ExecuteNonQuery()
                                        End If
                                    Else
                                        ' Uncheck during edition, delete the record for the record not existing situation
                                        delUserTreeBranch.Parameters("@bid").Value = branchEntry.Key
                                        ' An unchecked branch loses its access row. Deleting a row
                                        ' that does not exist does nothing.
                                        delUserTreeBranch.ExecuteNonQuery()
                                    End If
                                Next
                            End Using
                        End Using
                    End Using
                    ' Commit is the last step, after every branch has been processed.
                    tran.Commit()
                End Using
            End With
        End Using
    End Sub

    Public Sub DeleteListCategory(id As String, source As String)
        ' we assume here that the category is the first 4 characters of the id
        Dim whoown As String = ""
        ' With an ID longer than 4 characters, the items move to the first 4 characters:
        ' "00010002" moves them to "0001". A shorter ID moves them to "".
        If id.Length > 4 Then
            whoown = id.Substring(0, 4)
        End If
        ' the table name cannot be passed as a parameter: accept plain identifiers only
        If Not source.All(Function(ch As Char) Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then
            Throw New ArgumentException("Invalid list source name.", "source")
        End If
        ' The three steps share one transaction, so a failure leaves the category and its items
        ' unchanged.
        Using masterCon As ConnectionManager = Module1.MasterConMgr
            With masterCon
                .OpenConnection()
                Using tran As DbTransaction = .BeginTransaction
                    ' first, push the elements up to the parent in the tree (change whoown)
                    Using updCat As DbCommand = .CreateCommand(
                        String.Format("UPDATE {0} SET whoown = @whoown WHERE whoown LIKE @idPattern", source), tran)
                        ' Every item owned by the category or by any category below it is moved to
                        ' the new owner.
                        .AddParameter(updCat, "@whoown", DbType.String, whoown)
                        .AddParameter(updCat, "@idPattern", DbType.String, id + "%")
                        updCat.ExecuteNonQuery()
                    End Using
                    ' same for personal settings in users_branch_access 
                    If source = ListTableEnum.users.ToString Then
                        ' For the users source, access rows of the removed branches are also
                        ' deleted and their projects moved to the new owner.
                        Using updCat As DbCommand = .CreateCommand(
                            "DELETE FROM users_branch_access WHERE bid LIKE @idPattern; UPDATE projects SET whoown = @whoown WHERE whoown LIKE @idPattern", tran)
                            .AddParameter(updCat, "@whoown", DbType.String, whoown)
                            .AddParameter(updCat, "@idPattern", DbType.String, id + "%")
                            updCat.ExecuteNonQuery()
                        End Using
                    End If
                    ' then delete the category (list_tree records)
                    Using delCat As DbCommand = .CreateCommand(
                        "DELETE FROM list_tree WHERE source = @source AND id LIKE @idPattern", tran)
                        .AddParameter(delCat, "@source", DbType.String, source)
                        ' The category and all categories below it are deleted, because the prefix
                        ' pattern matches every sub-ID.
                        .AddParameter(delCat, "@idPattern", DbType.String, id + "%")
                        delCat.ExecuteNonQuery()
                    End Using
                    tran.Commit()
                End Using
            End With
        End Using

    End Sub

    ''' <summary>
    ''' Copies the stored workbooks, checksum and status from one project to another.
    ''' </summary>
    Public Sub CopyUCCWorkbooks(sourcePID As Integer, destPID As Integer)
        Dim copyuCCProjectSql As String
        ' The second statement copies the input workbooks per business unit, matched by bu_id.
        ' Business units that the destination lacks are skipped.
        Dim xupcpsql As XElement = <a><![CDATA[
update uccp_dest
set uccp_dest.calculationworkbook = uccp_source.calculationworkbook, uccp_dest.filechecksum = uccp_source.filechecksum, uccp_dest.status = uccp_source.status
from eucc_projects uccp_dest join eucc_projects uccp_source on uccp_dest.pid = @destPID and uccp_source.pid = @sourcePID

update uccp_dest
set uccp_dest.inputworkbook = uccp_source.inputworkbook, uccp_dest.filechecksum = uccp_source.filechecksum, uccp_dest.status = uccp_source.status
from eucc_projects_bu uccp_dest join eucc_projects_bu uccp_source on uccp_dest.bu_id = uccp_source.bu_id
where uccp_dest.pid = @destPID and uccp_source.pid = @sourcePID
]]></a>
        copyuCCProjectSql = xupcpsql.Value
        ' Runs in ConMgr's current transaction, so the copy commits or rolls back with the
        ' caller's work.
        Using upcpCmd As DbCommand = _conMgr.CreateCommand(copyuCCProjectSql, _conMgr.Transaction)
            _conMgr.AddParameter(upcpCmd, "@sourcePID", DbType.Int32, sourcePID)
            _conMgr.AddParameter(upcpCmd, "@destPID", DbType.Int32, destPID)
            upcpCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Removes the three .dat files from the application folder after packaging. The .xlsx sources
    ''' remain.
    ''' </summary>
    Private Sub DeleteDatTemplates()
        LorsaTro.Common.CommonUtility.SafeDeleteFile(Me.TemplateDatFileName, False)
        LorsaTro.Common.CommonUtility.SafeDeleteFile(Me.GetPMappDirectory + "\Master_CALCULATION.dat", False)
        LorsaTro.Common.CommonUtility.SafeDeleteFile(Me.GetPMappDirectory + "\Master_INPUT.dat", False)
    End Sub
End Class

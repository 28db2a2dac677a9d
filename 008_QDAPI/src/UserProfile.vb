' Loads, evaluates and saves one profile's access rights for an estimate stored in SQLite. The
' constructor reads global feature flags from UserProfileNames and per-tab, per-sheet and
' per-column Profile rows from UserProfileCols (levels 1, 2 and 3). It then cuts most write rights
' when the estimate counts as frozen. Lookups fall back from column to sheet to tab to an
' all-allowed default, and hits from the dictionaries or the default pass through the frozen
' reduction. CreateProfileList turns the flags into a list of disabled feature names and state
' markers, and Store writes the dictionaries and flags back by trying an update first and
' inserting when it touches no row.
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports LorsaTro
Imports LorsaTro.Common
Imports LorsaTro.Common.BasicFunctions

Namespace QDAPI
''' <summary>
''' Each instance is built for one ProfileID and keeps the estimate reference; later lookups and
''' every rebuild of the disabled list read the estimate's state again, so the result depends on
''' that state at call time.
''' </summary>
Public Class UserProfile
    ''' <summary>
    ''' Names of switched-off features plus role and version markers; CreateProfileList rebuilds it
    ''' from scratch, so it never carries stale entries.
    ''' </summary>
    Private _ProfileInfo As List(Of String)
    ''' <summary>
    ''' Tab-level rights keyed by TabID alone; loaded from level-1 rows, and SetTabProfile adds or
    ''' replaces entries.
    ''' </summary>
    Private TabProfiles As New Dictionary(Of String, Profile)
    ''' <summary>
    ''' Sheet-level rights keyed as "TabID_SheetID1_SheetID2_SheetID3", the layout built both by the
    ''' level-2 query and by SetSheetProfile; for example, tab O, sheet MATERIAL and two empty IDs
    ''' give "O_MATERIAL__".
    ''' </summary>
    Private SheetProfiles As New Dictionary(Of String, Profile)
    ''' <summary>
    ''' Column-level rights keyed by all seven IDs joined with underscores; a column saved with
    ''' empty sheet IDs gets a key such as "P____A_B_C", which the four-argument lookups rebuild
    ''' with a literal four underscores.
    ''' </summary>
    Private ColumnProfiles As New Dictionary(Of String, Profile)
    ''' <summary>
    ''' Supplies the database connection and the version state (frozen, progress statement,
    ''' disconnection, planner settings) that the constructor and later lookups read.
    ''' </summary>
    Private estimate As Estimate
    ''' <summary>
    ''' True only when the constructor was told to consider frozen versions and the estimate was
    ''' frozen, had a progress statement, or was disconnected with an unregistered child; most write
    ''' rights are cut while it is set.
    ''' </summary>
    Private FrozenVersion As Boolean = False
    ''' <summary>
    ''' Feature flags start at these defaults. The constructor overwrites them from the admin block,
    ''' the UserProfileNames row or the no-row branch, and any flag those steps skip keeps its
    ''' default.
    ''' </summary>
    Public Admin As Boolean = False
    Public Model As Boolean = False
    Public Permissions As Boolean = False
    Public Breakdown As Boolean = True
    Public Links As Boolean = True
    Public Numbering As Boolean = True
    Public Prefix As Boolean = True
    Public Scenarios As Boolean = True
    Public Sharing As Boolean = True
    Public TechDoc As Boolean = True
    Public TechDocEditing As Boolean = True
    Public Versions As Boolean = True
    Public GlobalVars As Boolean = False
    Public GlobalVarsDisplay As Boolean = True
    Public ForcedSellingWBS As Boolean = True
    Public ForcedSellingMinutes As Boolean = True
    Public SetAsOption As Boolean = True
    Public SetByTotal As Boolean = True
    Public ProjectData As Boolean = True
    Public TruePlanning As Boolean = True
    Public RunMacros As Boolean = True
    Public EditMacros As Boolean = True
    Public RunRequests As Boolean = True
    Public EditRequests As Boolean = True
    Public EditEvents As Boolean = True
    Public ExcelMacros As Boolean = True
    Public BuiltInFunctions As Boolean = True
    Public CreateAndEditCashCurves As Boolean = True
    Public ExportOverhead As Boolean = False
    Public Roundings As Boolean = False
    Public StorePassWord As Boolean = True
    Public DbaseSettings As Boolean = False
    Public DisplayOptions As Boolean = False
    Public EditingOptions As Boolean = False
    Public VAT As Boolean = False
    Public Curves As Boolean = False
    Public PageSettings As Boolean = False
    Public ImportOverheadSheets As Boolean = False
    ''' <summary>
    ''' Defaults to allowed; only a non-admin with exactly one stored UserProfileNames row has it
    ''' narrowed.
    ''' </summary>
    Private _EditAnalyticalReportsAndDataSources As Boolean = True

    Public Property EditAnalyticalReportsAndDataSources As Boolean
        Get
            Return _EditAnalyticalReportsAndDataSources
        End Get
        Set(value As Boolean)
            _EditAnalyticalReportsAndDataSources = value
        End Set
    End Property

    ''' <summary>
    ''' Password holds the decrypted text in memory and is encrypted again only when Store writes
    ''' it; StoreThisPassword is set by the constructor and not read anywhere in this class.
    ''' </summary>
    Public ProfileID As String = ""
    Public FullName As String = ""
    Public Password As String = ""
    Public NTGroup As String = ""
    Public StoreThisPassword As String = ""

    ''' <summary>
    ''' Rebuilds the list on each read so it reflects the current flags and estimate state, then
    ''' returns a copy so callers cannot change the internal list.
    ''' </summary>
    Public ReadOnly Property ProfileInfo As List(Of String)
        Get
            CreateProfileList()
            Return New List(Of String)(_ProfileInfo)
        End Get
    End Property

    ''' <summary>
    ''' Converts one UserProfileCols row to a Profile. Only the stored integer 1 counts as True, so
    ''' 0, 2 or -1 all mean denied. CStr fails on a database null, so each of the seven ID columns
    ''' must hold text.
    ''' </summary>
    Private Function GetProfileFromDataRow(drow As DataRow) As Profile
        Return New Profile() With
        {
            .TabID = CStr(drow("TabID")),
            .SheetID1 = CStr(drow("SheetID1")),
            .SheetID2 = CStr(drow("SheetID2")),
            .SheetID3 = CStr(drow("SheetID3")),
            .ColumnID1 = CStr(drow("ColumnID1")),
            .ColumnID2 = CStr(drow("ColumnID2")),
            .ColumnID3 = CStr(drow("ColumnID3")),
            .Editable = (drow("Editable") = 1),
            .Visible = (drow("Visible") = 1),
            .Formatting = (drow("Formatting") = 1),
            .RowHandling = (drow("RowHandling") = 1)
        }
    End Function

    ''' <summary>
    ''' Rights are resolved in a fixed order: admin defaults, then the three UserProfileCols levels,
    ''' then the UserProfileNames row, then the disabled list. FrozenVersion is computed first
    ''' because every later step reads it.
    ''' </summary>
    Public Sub New(ProfileID As String, estimate As Estimate, ConsiderFrozenVersions As Boolean, StoreThisPassword As String)
        Me.ProfileID = ProfileID
        Me.estimate = estimate
        ' Example: with ConsiderFrozenVersions True and ProgressStatement 2, the version counts as
        ' frozen. With ConsiderFrozenVersions False, nothing is treated as frozen even for a
        ' frozen estimate; Clone builds its copy that way.
        FrozenVersion = ConsiderFrozenVersions AndAlso (estimate.VersionFrozen OrElse estimate.ProgressStatement > 0 OrElse (estimate.DisconnectedFromPM AndAlso Not estimate.ChildIsRegistered))
        Me.StoreThisPassword = StoreThisPassword
        ' Only the exact ID "Admin" gets this block. Permissions and ExportOverhead stay on even
        ' when frozen, while the editing-type rights follow the frozen state.
        If ProfileID = "Admin" Then
            Admin = True
            Model = Not FrozenVersion
            Permissions = True
            ExportOverhead = True
            RunMacros = Not FrozenVersion
            EditMacros = Not FrozenVersion
            RunRequests = Not FrozenVersion
            EditRequests = Not FrozenVersion
            EditEvents = Not FrozenVersion
            ExcelMacros = Not FrozenVersion
            BuiltInFunctions = Not FrozenVersion
            CreateAndEditCashCurves = Not FrozenVersion
            GlobalVarsDisplay = True
            Roundings = Not FrozenVersion
            DbaseSettings = Not FrozenVersion
            DisplayOptions = Not FrozenVersion
            EditingOptions = Not FrozenVersion
            VAT = Not FrozenVersion
            Curves = Not FrozenVersion
            PageSettings = Not FrozenVersion
            GlobalVars = Not FrozenVersion
            ImportOverheadSheets = Not FrozenVersion
        Else
            Admin = False
        End If

        ' Level-1 rows carry tab rights. The same command and parameter are reused for the next
        ' three queries, and only the command text changes.
        Dim Cmd As New SQLiteCommand("Select * from UserProfileCols Where ProfileID = @ProfileID  AND level = 1", estimate.EstimateConnection)
        Cmd.Parameters.AddWithValue("@ProfileID", ProfileID)
        Dim adp As New SQLiteDataAdapter(Cmd)
        Dim tbl As New DataTable
        adp.Fill(tbl)

        For Each drow As DataRow In tbl.Rows
            Dim TabProfile As Profile = GetProfileFromDataRow(drow)

            ' When several rows share a TabID, the first row read is kept and the rest are
            ' skipped.
            If Not TabProfiles.ContainsKey(CStr(drow("TabID"))) Then TabProfiles.Add(CStr(drow("TabID")), TabProfile)
        Next

        ' The ID column is concatenated in SQL in the same underscore layout that GetSheetProfile
        ' and SetSheetProfile build in code, so loaded keys and lookup keys agree.
        Cmd.CommandText = "Select TabID || '_' || SheetID1 || '_' || SheetID2 || '_' || SheetID3 as ID, * from UserProfileCols Where ProfileID = @ProfileID  AND level = 2"
        adp = New SQLiteDataAdapter(Cmd)
        tbl = New DataTable
        adp.Fill(tbl)

        For Each drow As DataRow In tbl.Rows
            Dim SheetProfile As Profile = GetProfileFromDataRow(drow)
            If Not SheetProfiles.ContainsKey(CStr(drow("ID"))) Then SheetProfiles.Add(CStr(drow("ID")), SheetProfile)
        Next

        ' Same for columns with seven parts; a column row whose sheet IDs are empty gets the key
        ' that the four-argument column lookups build.
        Cmd.CommandText = "Select TabID || '_' || SheetID1 || '_' || SheetID2 || '_' || SheetID3 || '_' || ColumnID1 || '_' || ColumnID2 || '_' || ColumnID3 as ID, * from UserProfileCols Where ProfileID = @ProfileID  AND level = 3"
        adp = New SQLiteDataAdapter(Cmd)
        tbl = New DataTable
        adp.Fill(tbl)

        For Each drow As DataRow In tbl.Rows
            Dim ColumnProfile As Profile = GetProfileFromDataRow(drow)
            If Not ColumnProfiles.ContainsKey(CStr(drow("ID"))) Then ColumnProfiles.Add(CStr(drow("ID")), ColumnProfile)
        Next

        ' Global flags are read only when exactly one row matches; zero or several rows fall
        ' through to the Else branch.
        Cmd.CommandText = "Select * from UserProfileNames Where ProfileID = @ProfileID"
        adp = New SQLiteDataAdapter(Cmd)
        tbl = New DataTable
        adp.Fill(tbl)
        If tbl.Rows.Count = 1 Then
            ' Breakdown, TechDoc, TechDocEditing and Versions ignore the frozen state, while the
            ' other flags in this block are also forced off when frozen.
            Breakdown = (tbl.Rows(0)("Breakdown") = 1)
            Links = (tbl.Rows(0)("Links") = 1) And (Not FrozenVersion)
            Numbering = (tbl.Rows(0)("Numbering") = 1) And (Not FrozenVersion)
            Prefix = (tbl.Rows(0)("Prefix") = 1) And (Not FrozenVersion)
            Scenarios = (tbl.Rows(0)("Scenarios") = 1) And (Not FrozenVersion)
            Sharing = (tbl.Rows(0)("Sharing") = 1) And (Not FrozenVersion)
            TechDoc = (tbl.Rows(0)("TechDoc") = 1)
            TechDocEditing = (tbl.Rows(0)("TechDocEditing") = 1)
            Versions = (tbl.Rows(0)("Versions") = 1)
            GlobalVars = (tbl.Rows(0)("GlobalVars") = 1) And (Not FrozenVersion)
            ' Comes from the same GlobalVars column but is not cut by the frozen state, so a
            ' frozen version keeps GlobalVarsDisplay on while GlobalVars is off.
            GlobalVarsDisplay = (tbl.Rows(0)("GlobalVars") = 1)
            ForcedSellingWBS = (tbl.Rows(0)("ForcedSellingWBS") = 1) And (Not FrozenVersion)
            ForcedSellingMinutes = (tbl.Rows(0)("ForcedSellingMinutes") = 1) And (Not FrozenVersion)
            SetAsOption = (tbl.Rows(0)("SetAsOption") = 1) And (Not FrozenVersion)
            SetByTotal = (tbl.Rows(0)("SetByTotal") = 1) And (Not FrozenVersion)
            ProjectData = (tbl.Rows(0)("ProjectData") = 1) And (Not FrozenVersion)
            TruePlanning = (tbl.Rows(0)("TruePlanning") = 1) And (Not FrozenVersion)

            ' Admins keep the values set in the admin block; only non-admins take macro and option
            ' rights from the row.
            If Not Admin Then
                Dim MacroSetting As Integer = CInt(tbl.Rows(0)("Macros"))
                ' Macros column: 1 grants all eight macro rights and 0 grants none. Any other
                ' value is a bit set where 2, 4, 8, 16, 32, 64, 128 and 256 stand for the rights
                ' in the order listed below. Store writes the same encoding.
                Select Case MacroSetting
                    Case 1
                        RunMacros = Not FrozenVersion
                        EditMacros = Not FrozenVersion
                        RunRequests = Not FrozenVersion
                        EditRequests = Not FrozenVersion
                        EditEvents = Not FrozenVersion
                        ExcelMacros = Not FrozenVersion
                        BuiltInFunctions = Not FrozenVersion
                        CreateAndEditCashCurves = Not FrozenVersion
                    Case 0
                        RunMacros = False
                        EditMacros = False
                        RunRequests = False
                        EditRequests = False
                        EditEvents = False
                        ExcelMacros = False
                        BuiltInFunctions = False
                        CreateAndEditCashCurves = False
                    Case Else
                        ' Not FrozenVersion becomes -1 or 0 in this integer And, so a bit survives
                        ' only when the version is not frozen, and a nonzero result converts to
                        ' True. Example: Macros 10 (2+8), unfrozen, gives RunMacros and
                        ' RunRequests True, while 10 And 4 is 0, so EditMacros is False.
                        RunMacros = MacroSetting And 2L And (Not FrozenVersion)
                        EditMacros = MacroSetting And 4L And (Not FrozenVersion)
                        RunRequests = MacroSetting And 8L And (Not FrozenVersion)
                        EditRequests = MacroSetting And 16L And (Not FrozenVersion)
                        EditEvents = MacroSetting And 32L And (Not FrozenVersion)
                        ExcelMacros = MacroSetting And 64L And (Not FrozenVersion)
                        BuiltInFunctions = MacroSetting And 128L And (Not FrozenVersion)
                        CreateAndEditCashCurves = MacroSetting And 256L And (Not FrozenVersion)
                End Select
                ' Taken as stored, without the frozen cut applied to the option flags below.
                ExportOverhead = (tbl.Rows(0)("ExportOverhead") = 1)
                Roundings = (tbl.Rows(0)("Roundings") = 1) And (Not FrozenVersion)
                DbaseSettings = (tbl.Rows(0)("DbaseSettings") = 1) And (Not FrozenVersion)
                DisplayOptions = (tbl.Rows(0)("DisplayOptions") = 1) And (Not FrozenVersion)
                EditingOptions = (tbl.Rows(0)("EditingOptions") = 1) And (Not FrozenVersion)
                VAT = (tbl.Rows(0)("VAT") = 1) And (Not FrozenVersion)
                Curves = (tbl.Rows(0)("Curves") = 1) And (Not FrozenVersion)
                PageSettings = (tbl.Rows(0)("PageSettings") = 1) And (Not FrozenVersion)
                ImportOverheadSheets = (tbl.Rows(0)("ImportOverheadSheets") = 1) And (Not FrozenVersion)

                EditAnalyticalReportsAndDataSources = (tbl.Rows(0)("EditAnalyticalReportsAndDataSources") = 1) And (Not FrozenVersion)
            End If
            StorePassWord = (tbl.Rows(0)("StorePassword") = 1)
            FullName = CStr(tbl.Rows(0)("FullName"))
            ' The stored password is encrypted; it is kept decrypted here, and Store encrypts it
            ' again.
            Password = Crypto.DecryptData(CStr(tbl.Rows(0)("Password")))
            NTGroup = CStr(tbl.Rows(0)("NTGroup"))
        Else
            ' Without a single stored row, these rights are allowed unless the version is frozen.
            ' Admin flags, Breakdown, TechDoc, TechDocEditing, Versions, GlobalVars and the option
            ' flags keep their earlier values, and the name fields stay empty.
            Links = Not FrozenVersion
            Numbering = Not FrozenVersion
            Prefix = Not FrozenVersion
            Scenarios = Not FrozenVersion
            Sharing = Not FrozenVersion
            ForcedSellingWBS = Not FrozenVersion
            ForcedSellingMinutes = Not FrozenVersion
            SetAsOption = Not FrozenVersion
            SetByTotal = Not FrozenVersion
            ProjectData = Not FrozenVersion
            TruePlanning = Not FrozenVersion
            RunMacros = Not FrozenVersion
            EditMacros = Not FrozenVersion
            RunRequests = Not FrozenVersion
            EditRequests = Not FrozenVersion
            EditEvents = Not FrozenVersion
            ExcelMacros = Not FrozenVersion
            BuiltInFunctions = Not FrozenVersion
            CreateAndEditCashCurves = Not FrozenVersion
        End If
        ' Builds the list once here; ProfileInfo rebuilds it anyway on each read.
        CreateProfileList()
    End Sub

    ''' <summary>
    ''' First adds the name of each feature flag that is off, then role, project-data and version
    ''' markers; entries appear in the order of these checks.
    ''' </summary>
    Private Sub CreateProfileList()
        _ProfileInfo = New List(Of String)
        If Not Breakdown Then _ProfileInfo.Add("Breakdown")
        If Not Links Then _ProfileInfo.Add("Links")
        If Not Model Then _ProfileInfo.Add("Model")
        If Not Numbering Then _ProfileInfo.Add("Numbering")
        If Not Prefix Then _ProfileInfo.Add("Prefix")
        If Not Scenarios Then _ProfileInfo.Add("Scenarios")
        If Not Sharing Then _ProfileInfo.Add("Sharing")
        If Not TechDoc Then _ProfileInfo.Add("TechDoc")
        If Not TechDocEditing Then _ProfileInfo.Add("TechDocEditing")
        If Not Versions Then _ProfileInfo.Add("Versions")
        If Not GlobalVars Then _ProfileInfo.Add("GlobalVars")
        If Not GlobalVarsDisplay Then _ProfileInfo.Add("GlobalVarsDisplay")
        If Not ForcedSellingWBS Then _ProfileInfo.Add("ForcedSellingWBS")
        If Not ForcedSellingMinutes Then _ProfileInfo.Add("ForcedSellingMinutes")
        If Not Permissions Then _ProfileInfo.Add("Permissions")
        If Not SetAsOption Then _ProfileInfo.Add("SetAsOption")
        If Not SetByTotal Then _ProfileInfo.Add("SetByTotal")
        If Not TruePlanning Then _ProfileInfo.Add("TruePlanning")

        If Not RunMacros Then _ProfileInfo.Add("RunMacros")
        If Not EditMacros Then _ProfileInfo.Add("EditMacros")
        If Not RunRequests Then _ProfileInfo.Add("RunRequests")
        If Not EditRequests Then _ProfileInfo.Add("EditRequests")
        If Not EditEvents Then _ProfileInfo.Add("EditEvents")
        If Not ExcelMacros Then _ProfileInfo.Add("ExcelMacros")
        If Not BuiltInFunctions Then _ProfileInfo.Add("BuiltInFunctions")
        If Not CreateAndEditCashCurves Then _ProfileInfo.Add("CreateAndEditCashCurves")

        If Not ExportOverhead Then _ProfileInfo.Add("ExportOverhead")
        If Not Roundings Then _ProfileInfo.Add("Roundings")
        If Not DbaseSettings Then _ProfileInfo.Add("DbaseSettings")
        If Not DisplayOptions Then _ProfileInfo.Add("DisplayOptions")
        If Not EditingOptions Then _ProfileInfo.Add("EditingOptions")
        If Not VAT Then _ProfileInfo.Add("VAT")
        If Not Curves Then _ProfileInfo.Add("Curves")
        If Not PageSettings Then _ProfileInfo.Add("PageSettings")
        If Not StorePassWord Then _ProfileInfo.Add("StorePassword")
        If Not ImportOverheadSheets Then _ProfileInfo.Add("ImportOverheadSheets")

        If Not EditAnalyticalReportsAndDataSources Then _ProfileInfo.Add("EditAnalyticalReportsAndDataSources")

        ' An admin gets "User". A non-admin gets "Admin", and also "User" when frozen, so a frozen
        ' non-admin carries both markers.
        If Admin Then
            _ProfileInfo.Add("User")
        Else
            _ProfileInfo.Add("Admin")
            If FrozenVersion Then _ProfileInfo.Add("User")
        End If

        ' "ProjectData" is added when any one of these holds: the profile denies it, the estimate
        ' disallows the menu button, ProjectManagementDisabled is set, or the API reports
        ' NotInDomain.
        If Not ProjectData OrElse Not estimate.MenuButtonAllowed OrElse ProjectManagementDisabled OrElse estimate.MyAPI.NotInDomain Then _ProfileInfo.Add("ProjectData")

        ' These markers read estimate state directly rather than FrozenVersion, so they appear
        ' even for a profile built without considering frozen versions. A progress statement adds
        ' both markers, while a frozen version or a disconnected one with an unregistered child
        ' adds only NotFrozenVersion.
        If estimate.ProgressStatement > 0 Then
            _ProfileInfo.Add("NotOldVersion")
            _ProfileInfo.Add("NotFrozenVersion")
        ElseIf estimate.VersionFrozen Then
            _ProfileInfo.Add("NotFrozenVersion")
        ElseIf estimate.DisconnectedFromPM AndAlso Not estimate.ChildIsRegistered Then
            _ProfileInfo.Add("NotFrozenVersion")
        End If

        ' With any nonzero IdiqMode, Links and ForcedSellingWBS are forced into the list, and the
        ' Contains checks keep either name from appearing twice.
        If estimate.IdiqMode <> 0 Then
            If Not _ProfileInfo.Contains("Links") Then
                _ProfileInfo.Add("Links")
            End If

            If Not _ProfileInfo.Contains("ForcedSellingWBS") Then
                _ProfileInfo.Add("ForcedSellingWBS")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Profile is a structure, so the argument is a copy and clearing its write rights never
    ''' changes a stored dictionary entry. Visible is left unchanged, so a frozen version stays
    ''' viewable.
    ''' </summary>
    Private Function ReduceRightsForVersions(profile As Profile) As Profile
        If FrozenVersion Then
            profile.Editable = False
            profile.Formatting = False
            profile.RowHandling = False
        End If
        Return profile
    End Function

    ''' <summary>
    ''' A stored tab entry is returned as is, apart from the frozen cut. An unknown tab gets the
    ''' all-allowed default, except tab O, which is read-only unless the caller marks it as a user
    ''' sheet. Example: GetTabProfile("O") with no entry returns Visible True and Editable False.
    ''' </summary>
    Public Function GetTabProfile(TabID As String, Optional UserSheet As Boolean = False) As Profile
        If TabProfiles.ContainsKey(TabID) Then
            Return ReduceRightsForVersions(TabProfiles(TabID))
        Else
            Dim Profile As New Profile
            Profile.SetDefault()
            If (TabID = "O") And (Not UserSheet) Then Profile.Editable = False
            Return ReduceRightsForVersions(Profile)
        End If
    End Function

    Public Function GetSheetProfile(TabID As String, SheetId1 As String, SheetId2 As String, SheetId3 As String, Optional BasedOnColumns As Boolean = False) As Profile
        ' Planner sheet P on tab P, when the estimate has a user path and transparency, is
        ' read-only unless the estimate's PlannerEditingEnabled value is nonzero; this check runs
        ' before any stored sheet profile is consulted.
        If estimate.UserPath <> "" AndAlso estimate.Transparency AndAlso TabID = "P" AndAlso SheetId1 = "P" Then
            Dim PlannerEditingWasEnabled As Boolean = False
            Try
                PlannerEditingWasEnabled = (estimate.GetInformationValue(UCase("PlannerEditingEnabled"), False) <> 0.0)
            Catch ex As System.Exception
                ' If reading the value throws, it is written back as 0 and the flag stays False,
                ' so the sheet is returned read-only.
                estimate.SetInformation("PlannerEditingEnabled", 0.0, "", False, True)
            End Try
            ' This profile is built fresh and skips the frozen reduction, because its write rights
            ' are already off.
            If Not PlannerEditingWasEnabled Then
                Dim Profile As New Profile
                Profile.SetDefault()
                Profile.Formatting = False
                Profile.Editable = False
                Profile.RowHandling = False
                Return Profile
            End If
        End If
        ' Key layout must match the level-2 query and SetSheetProfile.
        Dim SheetKey As String = TabID & "_" & SheetId1 & "_" & SheetId2 & "_" & SheetId3
        If SheetProfiles.ContainsKey(SheetKey) Then
            ' Reading the dictionary yields a copy of the structure, so the column-based
            ' adjustments below change only this result.
            Dim SheetProfile As Profile = SheetProfiles(SheetKey)
            If BasedOnColumns Then
                ' For these overhead sheets, editing requires both Definition and Mnemonics to be
                ' editable (plus Rates for the workforce-type sheets), and formatting requires
                ' both to allow it. A column without its own entry falls back to this method
                ' without BasedOnColumns, which returns the stored sheet profile.
                If TabID = "O" Then
                    Select Case SheetId1
                        Case "MATERIAL", "TIMEFRAMEM", "LIST BOX", "WORKFORCE", "TIMEFRAMEW", "CURRENCIES"
                            ' Starts from allowed, not from the stored sheet values, so column
                            ' entries that allow editing decide the result even when the sheet row
                            ' denies it.
                            SheetProfile.Editable = True
                            SheetProfile.Formatting = True
                            'find out whether the user may edit and format the definition and mnemonics column
                            If Not GetColumnProfile(TabID, SheetId1, SheetId2, SheetId3, "Definition", "", "").Editable Then SheetProfile.Editable = False
                            If Not GetColumnProfile(TabID, SheetId1, SheetId2, SheetId3, "Mnemonics", "", "").Editable Then SheetProfile.Editable = False
                            If Not GetColumnProfile(TabID, SheetId1, SheetId2, SheetId3, "Definition", "", "").Formatting Then SheetProfile.Formatting = False
                            If Not GetColumnProfile(TabID, SheetId1, SheetId2, SheetId3, "Mnemonics", "", "").Formatting Then SheetProfile.Formatting = False
                            Select Case SheetId1
                                Case "WORKFORCE", "TIMEFRAMEW", "CURRENCIES"
                                    If Not GetColumnProfile(TabID, SheetId1, SheetId2, SheetId3, "Rates", "", "").Editable Then SheetProfile.Editable = False
                            End Select
                    End Select
                End If
            End If
            Return ReduceRightsForVersions(SheetProfile)
        ElseIf TabID = "O" Then
            Return GetTabProfile(TabID, (SheetId3 = "USER" OrElse SheetId1 = "SUMMARY"))
        Else
            Return GetTabProfile(TabID, False)
        End If
    End Function

    Public Function ExistsColumnProfile(TabID As String, ColumnId1 As String, ColumnID2 As String, ColumnID3 As String) As Boolean
        ' Finds only column entries saved with empty sheet IDs; an entry stored under a specific
        ' sheet does not match this key.
        Dim key As String = TabID & "____" & ColumnId1 & "_" & ColumnID2 & "_" & ColumnID3
        Return ColumnProfiles.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Column lookup without sheet IDs. On a miss, tabs P and C fall back to their sheet profile
    ''' with empty sheet IDs, and every other tab falls back to its tab profile.
    ''' </summary>
    Public Function GetColumnProfile(TabID As String, ColumnId1 As String, ColumnID2 As String, ColumnID3 As String) As Profile
        Dim key As String = TabID & "____" & ColumnId1 & "_" & ColumnID2 & "_" & ColumnID3
        If ColumnProfiles.ContainsKey(key) Then
            Return ReduceRightsForVersions(ColumnProfiles(key))
        Else
            Select Case TabID
                Case "P", "C"
                    Return GetSheetProfile(TabID, "", "", "")
                Case Else
                    Return GetTabProfile(TabID)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Full seven-part lookup; on a miss it falls back to the sheet profile, which in turn falls
    ''' back to the tab profile or the default.
    ''' </summary>
    Public Function GetColumnProfile(TabID As String, SheetId1 As String, SheetId2 As String, SheetId3 As String, ColumnId1 As String, ColumnID2 As String, ColumnID3 As String) As Profile
        Dim key As String = TabID & "_" & SheetId1 & "_" & SheetId2 & "_" & SheetId3 & "_" & ColumnId1 & "_" & ColumnID2 & "_" & ColumnID3
        If ColumnProfiles.ContainsKey(key) Then
            Return ReduceRightsForVersions(ColumnProfiles(key))
        Else
            Return GetSheetProfile(TabID, SheetId1, SheetId2, SheetId3)
        End If
    End Function

    ''' <summary>
    ''' Changes memory only; nothing reaches the database until Store runs.
    ''' </summary>
    Public Sub SetTabProfile(Profile As Profile)
        If TabProfiles.ContainsKey(Profile.TabID) Then
            TabProfiles(Profile.TabID) = Profile
        Else
            TabProfiles.Add(Profile.TabID, Profile)
        End If
    End Sub

    ''' <summary>
    ''' The key is built from the profile's own IDs, so the profile must carry the tab and sheet IDs
    ''' it describes.
    ''' </summary>
    Public Sub SetSheetProfile(Profile As Profile)
        Dim key As String = Profile.TabID & "_" & Profile.SheetID1 & "_" & Profile.SheetID2 & "_" & Profile.SheetID3
        If SheetProfiles.ContainsKey(key) Then
            SheetProfiles(key) = Profile
        Else
            SheetProfiles.Add(key, Profile)
        End If
    End Sub

    ''' <summary>
    ''' Same seven-part key as the level-3 query; a null ID concatenates as empty text, so it
    ''' matches an empty ID.
    ''' </summary>
    Public Sub SetColumnProfile(Profile As Profile)
        Dim key As String = Profile.TabID & "_" & Profile.SheetID1 & "_" & Profile.SheetID2 & "_" & Profile.SheetID3 & "_" & Profile.ColumnID1 & "_" & Profile.ColumnID2 & "_" & Profile.ColumnID3
        If ColumnProfiles.ContainsKey(key) Then
            ColumnProfiles(key) = Profile
        Else
            ColumnProfiles.Add(key, Profile)
        End If
    End Sub

    ''' <summary>
    ''' The constructor runs first with an empty ProfileID and ConsiderFrozenVersions False, so it
    ''' still queries the database; the initializer then overwrites flags, dictionaries and
    ''' identity. The copy's FrozenVersion is False and its StoreThisPassword is empty. The
    ''' dictionaries are new instances, and because Profile is a structure their entries are copies
    ''' too.
    ''' </summary>
    Public Function Clone() As UserProfile
        Dim NewProfile As New UserProfile("", estimate, False, "") With {
            .TabProfiles = New Dictionary(Of String, Profile)(TabProfiles),
            .SheetProfiles = New Dictionary(Of String, Profile)(SheetProfiles),
            .ColumnProfiles = New Dictionary(Of String, Profile)(ColumnProfiles),
            .Admin = Admin,
            .Model = Model,
            .Breakdown = Breakdown,
            .Links = Links,
            .Numbering = Numbering,
            .Prefix = Prefix,
            .Scenarios = Scenarios,
            .Sharing = Sharing,
            .TechDoc = TechDoc,
            .TechDocEditing = TechDocEditing,
            .Versions = Versions,
            .GlobalVars = GlobalVars,
            .GlobalVarsDisplay = GlobalVarsDisplay,
            .ForcedSellingWBS = ForcedSellingWBS,
            .ForcedSellingMinutes = ForcedSellingMinutes,
            .Permissions = Permissions,
            .SetAsOption = SetAsOption,
            .SetByTotal = SetByTotal,
            .ProjectData = ProjectData,
            .TruePlanning = TruePlanning,
            .RunMacros = RunMacros,
            .EditMacros = EditMacros,
            .RunRequests = RunRequests,
            .EditRequests = EditRequests,
            .EditEvents = EditEvents,
            .ExcelMacros = ExcelMacros,
            .BuiltInFunctions = BuiltInFunctions,
            .CreateAndEditCashCurves = CreateAndEditCashCurves,
            .ExportOverhead = ExportOverhead,
            .Roundings = Roundings,
            .DbaseSettings = DbaseSettings,
            .DisplayOptions = DisplayOptions,
            .EditingOptions = EditingOptions,
            .VAT = VAT,
            .Curves = Curves,
            .PageSettings = PageSettings,
            .StorePassWord = StorePassWord,
            .ImportOverheadSheets = ImportOverheadSheets,
            .EditAnalyticalReportsAndDataSources = EditAnalyticalReportsAndDataSources,
            .ProfileID = ProfileID,
            .FullName = FullName,
            .Password = Password,
            .NTGroup = NTGroup
    }
        Return NewProfile
    End Function

    ''' <summary>
    ''' Writes every in-memory profile and the global flags. Each row is first tried as an update
    ''' and inserted only when the update changed nothing, so repeated calls do not add duplicate
    ''' rows.
    ''' </summary>
    Public Sub Store()
        Dim Cmd As New SQLiteCommand("", estimate.EstimateConnection)
        ' Parameters are declared once on this shared command and reassigned for each row; a clone
        ' made for an insert carries the values set at that moment.
        AddParameter2Cmd(Cmd, "@Visible", DbType.Int32, 4, 0)
        AddParameter2Cmd(Cmd, "@Editable", DbType.Int32, 4, 0)
        AddParameter2Cmd(Cmd, "@Formatting", DbType.Int32, 4, 0)
        AddParameter2Cmd(Cmd, "@RowHandling", DbType.Int32, 4, 0)
        AddParameter2Cmd(Cmd, "@ProfileID", DbType.String, 8, ProfileID)
        AddParameter2Cmd(Cmd, "@TabID", DbType.String, 8, "")
        AddParameter2Cmd(Cmd, "@SheetID1", DbType.String, 8, "")
        AddParameter2Cmd(Cmd, "@SheetID2", DbType.String, 8, "")
        AddParameter2Cmd(Cmd, "@SheetID3", DbType.String, 8, "")
        AddParameter2Cmd(Cmd, "@ColumnID1", DbType.String, 8, "")
        AddParameter2Cmd(Cmd, "@ColumnID2", DbType.String, 8, "")
        AddParameter2Cmd(Cmd, "@ColumnID3", DbType.String, 8, "")

        ' Tab rows match on ProfileID, TabID and level 1 only; the sheet and column parameters go
        ' unused by this text.
        Cmd.CommandText = "Update UserProfileCols Set Visible = @Visible, Editable = @Editable, Formatting = @Formatting, RowHandling = @RowHandling WHERE ProfileID = @ProfileID And TabID = @TabID And Level = 1"
        For Each TabProfile As Profile In TabProfiles.Values
            Cmd.Parameters("@TabID").Value = TabProfile.TabID
            Cmd.Parameters("@Visible").Value = If(TabProfile.Visible, 1, 0)
            Cmd.Parameters("@Editable").Value = If(TabProfile.Editable, 1, 0)
            Cmd.Parameters("@Formatting").Value = If(TabProfile.Formatting, 1, 0)
            Cmd.Parameters("@RowHandling").Value = If(TabProfile.RowHandling, 1, 0)
            ' Zero changed rows means no row exists yet. The clone keeps the current parameter
            ' values, and its insert leaves the sheet and column IDs out.
            If Cmd.ExecuteNonQuery = 0 Then
                Dim NewCmd As SQLiteCommand = Cmd.Clone
                NewCmd.CommandText = "Insert Into UserProfileCols (ProfileID, Level, TabID, Visible, Editable, Formatting, RowHandling) Values (@ProfileID, 1, @TabID, @Visible,  @Editable,  @Formatting, @RowHandling)"
                NewCmd.ExecuteNonQuery()
            End If
        Next

        ' Sheet rows also match the three sheet IDs, which the loop sets for each profile.
        Cmd.CommandText = "Update UserProfileCols Set Visible = @Visible, Editable = @Editable, Formatting = @Formatting, RowHandling = @RowHandling WHERE ProfileID = @ProfileID And TabID = @TabID And Level = 2 And SheetID1 = @SheetID1 And SheetID2 = @SheetID2 And SheetID3 = @SheetID3"
        For Each SheetProfile As Profile In SheetProfiles.Values
            Cmd.Parameters("@TabID").Value = SheetProfile.TabID
            Cmd.Parameters("@SheetID1").Value = SheetProfile.SheetID1
            Cmd.Parameters("@SheetID2").Value = SheetProfile.SheetID2
            Cmd.Parameters("@SheetID3").Value = SheetProfile.SheetID3
            Cmd.Parameters("@Visible").Value = If(SheetProfile.Visible, 1, 0)
            Cmd.Parameters("@Editable").Value = If(SheetProfile.Editable, 1, 0)
            Cmd.Parameters("@Formatting").Value = If(SheetProfile.Formatting, 1, 0)
            Cmd.Parameters("@RowHandling").Value = If(SheetProfile.RowHandling, 1, 0)
            If Cmd.ExecuteNonQuery = 0 Then
                Dim NewCmd As SQLiteCommand = Cmd.Clone
                NewCmd.CommandText = "Insert Into UserProfileCols (ProfileID, Level, TabID, SheetID1, SheetID2, SheetID3, Visible, Editable, Formatting, RowHandling) Values (@ProfileID, 2, @TabID, @SheetID1, @SheetID2, @SheetID3, @Visible,  @Editable,  @Formatting, @RowHandling)"
                NewCmd.ExecuteNonQuery()
            End If
        Next

        ' Column rows match all six IDs; values left from the sheet loop are overwritten for each
        ' column profile before execution.
        Cmd.CommandText = "Update UserProfileCols Set Visible = @Visible, Editable = @Editable, Formatting = @Formatting, RowHandling = @RowHandling WHERE ProfileID = @ProfileID And TabID = @TabID And Level = 3 And SheetID1 = @SheetID1 And SheetID2 = @SheetID2 And SheetID3 = @SheetID3 And ColumnID1 = @ColumnID1 And ColumnID2 = @ColumnID2 And ColumnID3 = @ColumnID3"
        For Each ColumnProfile As Profile In ColumnProfiles.Values
            Cmd.Parameters("@TabID").Value = ColumnProfile.TabID
            Cmd.Parameters("@SheetID1").Value = ColumnProfile.SheetID1
            Cmd.Parameters("@SheetID2").Value = ColumnProfile.SheetID2
            Cmd.Parameters("@SheetID3").Value = ColumnProfile.SheetID3
            Cmd.Parameters("@ColumnID1").Value = ColumnProfile.ColumnID1
            Cmd.Parameters("@ColumnID2").Value = ColumnProfile.ColumnID2
            Cmd.Parameters("@ColumnID3").Value = ColumnProfile.ColumnID3
            Cmd.Parameters("@Visible").Value = If(ColumnProfile.Visible, 1, 0)
            Cmd.Parameters("@Editable").Value = If(ColumnProfile.Editable, 1, 0)
            Cmd.Parameters("@Formatting").Value = If(ColumnProfile.Formatting, 1, 0)
            Cmd.Parameters("@RowHandling").Value = If(ColumnProfile.RowHandling, 1, 0)
            If Cmd.ExecuteNonQuery = 0 Then
                Dim NewCmd As SQLiteCommand = Cmd.Clone
                NewCmd.CommandText = "Insert Into UserProfileCols (ProfileID, Level, TabID, SheetID1, SheetID2, SheetID3, ColumnID1, ColumnID2, ColumnID3, Visible, Editable, Formatting, RowHandling) Values (@ProfileID, 3, @TabID, @SheetID1, @SheetID2, @SheetID3, @ColumnID1, @ColumnID2, @ColumnID3, @Visible,  @Editable,  @Formatting, @RowHandling)"
                NewCmd.ExecuteNonQuery()
            End If
        Next

        ' A fresh command is used for the global row, so none of the earlier parameters carry
        ' over.
        Cmd = New SQLiteCommand("Update UserProfileNames Set FullName = @FullName, Password = @Password, NTGroup = @NTGroup, Model = @Model, Breakdown = @Breakdown, Links = @Links , Numbering = @Numbering , Prefix = @Prefix , Scenarios = @Scenarios , Sharing = @Sharing , TechDoc = @TechDoc , TechDocEditing = @TechDocEditing , Versions = @Versions, GlobalVars = @GlobalVars, ForcedSellingWBS = @ForcedSellingWBS, ForcedSellingMinutes = @ForcedSellingMinutes, Permissions = @Permissions, SetAsOption = @SetAsOption, SetByTotal = @SetByTotal, ProjectData = @ProjectData, TruePlanning = @TruePlanning, ExportOverhead = @ExportOverhead, StorePassWord = @StorePassWord, Macros = @Macros, Roundings = @Roundings, DbaseSettings = @DbaseSettings, DisplayOptions = @DisplayOptions, EditingOptions = @EditingOptions, VAT = @VAT, Curves = @Curves, PageSettings = @PageSettings, ImportOverheadSheets = @ImportOverheadSheets, EditAnalyticalReportsAndDataSources = @EditAnalyticalReportsAndDataSources WHERE ProfileID = @ProfileID",
           estimate.EstimateConnection)

        AddParameter2Cmd(Cmd, "@ProfileID", DbType.String, 8, ProfileID)
        AddParameter2Cmd(Cmd, "@FullName", DbType.String, 8, FullName)
        ' Encrypted on write, mirroring the decryption in the constructor.
        AddParameter2Cmd(Cmd, "@Password", DbType.String, 8, Crypto.EncryptData(Password))
        AddParameter2Cmd(Cmd, "@NTGroup", DbType.String, 8, NTGroup)
        AddParameter2Cmd(Cmd, "@Model", DbType.Int32, 4, If(Model, 1, 0))
        AddParameter2Cmd(Cmd, "@Breakdown", DbType.Int32, 4, If(Breakdown, 1, 0))
        AddParameter2Cmd(Cmd, "@Links", DbType.Int32, 4, If(Links, 1, 0))
        AddParameter2Cmd(Cmd, "@Numbering", DbType.Int32, 4, If(Numbering, 1, 0))
        AddParameter2Cmd(Cmd, "@Prefix", DbType.Int32, 4, If(Prefix, 1, 0))
        AddParameter2Cmd(Cmd, "@Scenarios", DbType.Int32, 4, If(Scenarios, 1, 0))
        AddParameter2Cmd(Cmd, "@Sharing", DbType.Int32, 4, If(Sharing, 1, 0))
        AddParameter2Cmd(Cmd, "@TechDoc", DbType.Int32, 4, If(TechDoc, 1, 0))
        AddParameter2Cmd(Cmd, "@TechDocEditing", DbType.Int32, 4, If(TechDocEditing, 1, 0))
        AddParameter2Cmd(Cmd, "@Versions", DbType.Int32, 4, If(Versions, 1, 0))
        ' GlobalVarsDisplay has no column of its own; on load it is taken from this GlobalVars
        ' value.
        AddParameter2Cmd(Cmd, "@GlobalVars", DbType.Int32, 4, If(GlobalVars, 1, 0))
        AddParameter2Cmd(Cmd, "@ForcedSellingWBS", DbType.Int32, 4, If(ForcedSellingWBS, 1, 0))
        AddParameter2Cmd(Cmd, "@ForcedSellingMinutes", DbType.Int32, 4, If(ForcedSellingMinutes, 1, 0))
        AddParameter2Cmd(Cmd, "@Permissions", DbType.Int32, 4, If(Permissions, 1, 0))
        AddParameter2Cmd(Cmd, "@SetAsOption", DbType.Int32, 4, If(SetAsOption, 1, 0))
        AddParameter2Cmd(Cmd, "@SetByTotal", DbType.Int32, 4, If(SetByTotal, 1, 0))
        AddParameter2Cmd(Cmd, "@ProjectData", DbType.Int32, 4, If(ProjectData, 1, 0))
        AddParameter2Cmd(Cmd, "@TruePlanning", DbType.Int32, 4, If(TruePlanning, 1, 0))
        AddParameter2Cmd(Cmd, "@ExportOverhead", DbType.Int32, 4, If(ExportOverhead, 1, 0))
        AddParameter2Cmd(Cmd, "@Roundings", DbType.Int32, 4, If(Roundings, 1, 0))
        AddParameter2Cmd(Cmd, "@DbaseSettings", DbType.Int32, 4, If(DbaseSettings, 1, 0))
        AddParameter2Cmd(Cmd, "@DisplayOptions", DbType.Int32, 4, If(DisplayOptions, 1, 0))
        AddParameter2Cmd(Cmd, "@EditingOptions", DbType.Int32, 4, If(EditingOptions, 1, 0))
        AddParameter2Cmd(Cmd, "@VAT", DbType.Int32, 4, If(VAT, 1, 0))
        AddParameter2Cmd(Cmd, "@Curves", DbType.Int32, 4, If(Curves, 1, 0))
        AddParameter2Cmd(Cmd, "@PageSettings", DbType.Int32, 4, If(PageSettings, 1, 0))
        AddParameter2Cmd(Cmd, "@StorePassWord", DbType.Int32, 4, If(StorePassWord, 1, 0))
        ' Encodes the eight macro rights in the format the constructor reads. Example: only
        ' RunMacros and RunRequests on gives 2 + 8 = 10, all on gives 1, and all off gives 0. A
        ' mixed set always has at least one bit of 2 or higher, so it never equals 0 or 1.
        Dim MacroSetting As Integer = 0
        If RunMacros AndAlso EditMacros AndAlso RunRequests AndAlso EditRequests AndAlso EditEvents AndAlso ExcelMacros AndAlso BuiltInFunctions AndAlso CreateAndEditCashCurves Then
            MacroSetting = 1
        ElseIf Not RunMacros AndAlso Not EditMacros AndAlso Not RunRequests AndAlso Not EditRequests AndAlso Not EditEvents AndAlso Not ExcelMacros AndAlso Not BuiltInFunctions AndAlso Not CreateAndEditCashCurves Then
            MacroSetting = 0
        Else
            If RunMacros Then MacroSetting += 2
            If EditMacros Then MacroSetting += 4
            If RunRequests Then MacroSetting += 8
            If EditRequests Then MacroSetting += 16
            If EditEvents Then MacroSetting += 32
            If ExcelMacros Then MacroSetting += 64
            If BuiltInFunctions Then MacroSetting += 128
            If CreateAndEditCashCurves Then MacroSetting += 256
        End If
        AddParameter2Cmd(Cmd, "@Macros", DbType.Int32, 4, MacroSetting)
        AddParameter2Cmd(Cmd, "@ImportOverheadSheets", DbType.Int32, 4, If(ImportOverheadSheets, 1, 0))
        AddParameter2Cmd(Cmd, "@EditAnalyticalReportsAndDataSources", DbType.Int32, 4, If(EditAnalyticalReportsAndDataSources, 1, 0))

        ' No row for this ProfileID existed, so the clone inserts one with the same parameter
        ' values.
        If Cmd.ExecuteNonQuery = 0 Then
            Dim NewCmd As SQLiteCommand = Cmd.Clone
            NewCmd.CommandText = "Insert Into UserProfileNames (ProfileID, FullName, Password, NTGroup, Model, Breakdown, Links, Numbering, Prefix, Scenarios, Sharing, TechDoc, TechDocEditing, Versions, GlobalVars, ForcedSellingWBS, ForcedSellingMinutes, Permissions, SetAsOption, SetByTotal, ProjectData, TruePlanning, ExportOverhead, StorePassWord, Macros, Roundings, DbaseSettings, DisplayOptions, EditingOptions, VAT, Curves, PageSettings, ImportOverheadSheets, EditAnalyticalReportsAndDataSources) Values (@ProfileID, @FullName, @Password, @NTGroup, @Model, @Breakdown, @Links, @Numbering, @Prefix, @Scenarios,  @Sharing,  @TechDoc, @TechDocEditing, @Versions, @GlobalVars, @ForcedSellingWBS, @ForcedSellingMinutes, @Permissions, @SetAsOption, @SetByTotal, @ProjectData, @TruePlanning, @ExportOverhead, @StorePassWord, @Macros, @Roundings, @DbaseSettings, @DisplayOptions, @EditingOptions, @VAT, @Curves, @PageSettings, @ImportOverheadSheets, @EditAnalyticalReportsAndDataSources)"
            NewCmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Tabs other than O depend only on their tab flag. Tab O also needs at least one overhead
    ''' worksheet not marked Hidden whose sheet profile is visible, so a workbook with no such sheet
    ''' makes the tab invisible.
    ''' </summary>
    Public Function TabVisible(TabID As String) As Boolean
        If TabID <> "O" Then Return GetTabProfile(TabID).Visible
        If Not GetTabProfile(TabID).Visible Then Return False
        Dim wb As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
        For Each Sheet As SpreadsheetGear.IWorksheet In wb.Worksheets
            If Sheet.Visible <> SpreadsheetGear.SheetVisibility.Hidden Then
                If GetSheetProfile(Sheet).Visible Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Identifies the worksheet through metadata cells. User sheets and sheets marked CASHDATA use
    ''' the sheet name with content type USER; other sheets take name, version ID and content type
    ''' from IV2, IV4 and IV3. The lookup always runs against tab O.
    ''' </summary>
    Public Function GetSheetProfile(sheet As SpreadsheetGear.IWorksheet, Optional BasedOnColumns As Boolean = False) As Profile
        Dim SheetName As String = ""
        Dim WbsVersionID As String = ""
        Dim ContentType As String = ""
        If Estimate.IsUserSheet(sheet) OrElse sheet.Cells("IV2").Text = "CASHDATA" Then
            SheetName = sheet.Name
            ContentType = "USER"
        Else
            SheetName = sheet.Cells("IV2").Text
            WbsVersionID = sheet.Cells("IV4").Text
            ContentType = sheet.Cells("IV3").Text
        End If
        Dim Profile As Profile = GetSheetProfile("O", SheetName, WbsVersionID, ContentType, BasedOnColumns)
        ' An unprotected user sheet is made editable and formattable, overriding the stored
        ' profile, when the estimate has no progress statement, is not frozen, and is not
        ' disconnected with an unregistered child. This reads estimate state directly rather than
        ' FrozenVersion.
        If Estimate.IsUserSheet(sheet) AndAlso Not sheet.ProtectContents AndAlso estimate.ProgressStatement = 0 AndAlso Not estimate.VersionFrozen Then
            If Not estimate.DisconnectedFromPM OrElse estimate.ChildIsRegistered Then
                Profile.Editable = True
                Profile.Formatting = True
            End If
        End If
        Return Profile
    End Function

    ''' <summary>
    ''' Value type: each read from a dictionary, each argument and each return is a copy, so
    ''' changing a returned Profile never updates this UserProfile; the Set methods are needed for
    ''' that.
    ''' </summary>
    Public Structure Profile
        Public TabID As String
        Public SheetID1 As String
        Public SheetID2 As String
        Public SheetID3 As String
        Public ColumnID1 As String
        Public ColumnID2 As String
        Public ColumnID3 As String
        Public Editable As Boolean
        Public Visible As Boolean
        Public Formatting As Boolean
        Public RowHandling As Boolean

        ''' <summary>
        ''' Editing also requires visibility, so an area that is editable but hidden reports False.
        ''' </summary>
        Public ReadOnly Property EditAllowed As Boolean
            Get
                Return (Editable And Visible)
            End Get
        End Property
        ''' <summary>
        ''' Row handling counts only where editing is also allowed.
        ''' </summary>
        Public ReadOnly Property RowsAllowed As Boolean
            Get
                Return Editable And RowHandling
            End Get
        End Property
        ''' <summary>
        ''' A new Profile starts with every right False and null IDs; the fallbacks call this to
        ''' grant everything before narrowing.
        ''' </summary>
        Public Sub SetDefault()
            Editable = True
            Visible = True
            Formatting = True
            RowHandling = True
        End Sub
    End Structure
End Class
End Namespace

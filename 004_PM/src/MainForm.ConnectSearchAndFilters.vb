Imports System.IO
Imports ProMoPlus.Apps
Imports LorsaTro.Common
Imports LorsaTro.Data

Partial Public Class MainForm

#Region "Current row"
    ''' <summary>
    ''' The id of the focused projects row, -1 when none.
    ''' </summary>
    Friend ReadOnly Property CurrentProjectID As Integer
        Get
            Dim row As DataRow = If(dgMain.FocusedRowHandle > -1, dgMain.GetDataRow(dgMain.FocusedRowHandle), Nothing)
            If row Is Nothing OrElse IsDBNull(row("id")) Then Return -1
            Return CInt(row("id"))
        End Get
    End Property

    Friend ReadOnly Property CurrentProjectNumber As String
        Get
            Dim row As DataRow = If(dgMain.FocusedRowHandle > -1, dgMain.GetDataRow(dgMain.FocusedRowHandle), Nothing)
            If row Is Nothing OrElse IsDBNull(row("Lnumber")) Then Return ""
            Return CStr(row("Lnumber"))
        End Get
    End Property

    ''' <summary>
    ''' The name of the filter selected in the filter list, "" when none.
    ''' </summary>
    Friend ReadOnly Property FilterName As String
        Get
            Return If(cmbFilters.SelectedItem Is Nothing, "", CStr(cmbFilters.SelectedItem))
        End Get
    End Property

    Private Sub OnCurrentRowChanged()
        If _loadingData OrElse _formState <> FormState.Ready Then Exit Sub
        Select Case PMDesc.ViewMode
            Case PMDescriptor.ViewModeE.projects
                If _editMode = FormMode.View Then DisplayProject(CurrentProjectID)
            Case PMDescriptor.ViewModeE.balance
                timerBalanceData.Start()
        End Select
        AdjustMenu()
    End Sub

    ''' <summary>
    ''' Menus that depend on the loaded rows and on the user's permissions.
    ''' </summary>
    Private Sub AdjustMenu()
        Dim hasRows As Boolean = dgMain.RowCount > 0
        MNUXport2XL.Enabled = hasRows AndAlso PermissionGranted(PMDesc.MainTableName, PMListPermission.ExportData, False)
        MNUDocs.Enabled = hasRows AndAlso dgMain.FocusedRowHandle > -1
        MNURefresh.Enabled = True
        SwitchEditPanel()
    End Sub
#End Region

#Region "Start"
    Private Sub AddCommandHandlers()
        AddHandler PM.ApplicationCommands.RefreshCommand.Executed, AddressOf RefreshData
        AddHandler PM.ApplicationCommands.CreateNewProjectVersionCommand.Executed, AddressOf CreateNewProjectVersion
    End Sub

    ''' <summary>
    ''' The window starts disconnected: only the connection settings, connect and exit work
    ''' until Connect succeeds.
    ''' </summary>
    Private Sub InitializeControls()
        _enableQuickSearch = True
        _quickFindEnabled = True
        _quickFilterEnabled = True
        _enableQDVEstimateFunctions = True

        AddHandler MNUConnect.Click, AddressOf BackstageViewButtonConnect_Activate
        AddHandler MNUDeconnect.Click, AddressOf BackstageViewButtonDisconnect_Activate
        AddHandler MNUConnectSettings.Click, AddressOf BackstageViewButtonSettings_Activate
        AddHandler MyLicence.Click, AddressOf MyLicence_Activate
        AddHandler Button5.Click, AddressOf ButtonHelpPageHelp_Activate
        AddHandler Button6.Click, AddressOf whatsnew_Activate
        AddHandler Button7.Click, AddressOf MNUAbout_Activate
        AddHandler Button8.Click, AddressOf MyLicence_Activate
        AddHandler ButtonHelpPageWhatsNew.Click, AddressOf whatsnew_Activate
        AddHandler ButtonHelpPageContactUs.Click, Sub() OpenURL(My.Settings.ContactUsAddress)
        AddHandler ButtonHelpPageBug.Click, Sub() OpenURL(My.Settings.BugReportAddress)
        AddHandler ButtonHelpPageMeeting.Click, Sub() OpenURL(My.Settings.MeetingAddress)
        AddHandler ButtonHelpPageShareScreen.Click, Sub() OpenURL(My.Settings.ShareScreenAddress)

        SetUserMenu(False)
        CloseTheConnection()
    End Sub

    ''' <summary>
    ''' One entry for each list window the menus open, so that reading ListTables(key) finds it,
    ''' and one button of the lists group for each list table of the template.
    ''' </summary>
    Private Sub InitTableButtons()
        For Each key As String In [Enum].GetNames(GetType(ListTableEnum)).Concat(PMDesc.PMtables.Keys)
            If Not ListTables.ContainsKey(key) Then ListTables.Add(key, Nothing)
        Next
        For Each v As ListTableEnum In [Enum].GetValues(GetType(ListTableEnum))
            If Not ListTables.ContainsKey(v.ToString) Then ListTables.Add(v.ToString, Nothing)
        Next
        For Each tbl As PMTable In PMDesc.PMtables.Values
            If tbl.IsInternalTable OrElse tbl.IsVirtualTable OrElse tbl.TableName = PMDesc.MainTableName Then Continue For
            Dim btn As New Elegant.Ui.Button With {.Text = tbl.ShownFieldName, .Tag = tbl.TableName, .Name = "BTN_" & tbl.TableName}
            btn.ScreenTip.Text = tbl.ShownFieldName
            AddHandler btn.Click, AddressOf MNUListTable_Activate
            GrpLists.Controls.Add(btn)
        Next
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            My.Forms.About.CloseMe()
            ' The delayed start (update options, backstage) runs first, so that the connection
            ' below ends on the home page.
            If TimerDelayLoad.Enabled Then TimerDelayLoad_Tick(Me, EventArgs.Empty)
            If UserSettings.ConnectRemember Then
                Connect()
            Else
                ToolBar1.BackstageViewVisible = True
                BackstageView1.Visible = True
            End If
            If _formState = FormState.Ready AndAlso Not UserSettings.WhatsNewRead Then
                UserSettings.WhatsNewRead = True
                whatsnew_Activate(Me, EventArgs.Empty)
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub BackstageViewButtonConnect_Activate(sender As Object, e As EventArgs) Handles BackstageViewButtonConnect.Click
        Connect()
    End Sub

    ''' <summary>
    ''' Logs on (the Logme dialog unless the credentials are remembered), checks that the login
    ''' is not in use and that the licence has room for it, then loads the projects.
    ''' </summary>
    Friend Function Connect() As Boolean
        Try
            Me.Cursor = Cursors.WaitCursor
            If MasterConMgr Is Nothing Then PMapp.CreatePMAppConnection()
            MasterConMgr.OpenConnection()
            If Not PMapp.IsInitialized Then PMapp.Init()

            If Not UserSettings.ConnectRemember OrElse String.IsNullOrEmpty(UserSettings.ConnectLogin) Then
                Me.Cursor = Cursors.Default
                Using dlg As New Logme
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
                End Using
                Me.Cursor = Cursors.WaitCursor
            End If

            Try
                PMapp.LogOn(UserSettings.ConnectLogin, UserSettings.ConnectPassword, UserSettings.UserType)
            Catch ex As UserNotExistsException
                ' An unknown login is refused as a wrong password is.
            End Try
            If Not CurrentUser.IsAuthenticated Then
                PMapp.Logout()
                ' A refused logon is not remembered: the next Connect asks for it again.
                UserSettings.ConnectRemember = False
                MessageBox.Show(My.Resources.PasAutorise, My.Resources.ErreurDeConnexion, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If
            If Not IsLoginConnected(UserSettings.ConnectLogin, UserSettings.UserType) OrElse Not CheckNumberOfLicenses(False, GLB_ThePMCustomer) Then
                PMapp.Logout()
                Return False
            End If

            ' The template's QDV functions setting, as the database holds it (HIDEQDVESTIMATEBUTTONS).
            _enableQDVEstimateFunctions = PMapp.QDVFunctionsEnabled
            If Not _enableQDVEstimateFunctions Then MNUQDV.Visible = False
            PMDesc.PostInitializePM()
            AddHandler PMDesc.PMControlValueChanged, AddressOf Me.PMControlValueChanged
            AddHandler PMDesc.PMScanRowsAndColumnsChanged, AddressOf Me.PMScanRowsAndColumnsChanged

            HomeTab.Enabled = True
            Toolbar2.Enabled = True
            MNUDisplay.Enabled = True
            MNUAdmin.Enabled = True
            SplitContTop.Panel2.Visible = True
            SetUserMenu(True)
            SetAdminMenu(CurrentUser.IsAdmin)
            _lastLoggedUserIsAdmin = CurrentUser.IsAdmin
            MyLicence.Enabled = True
            HideSBControl(Panel8, Not CurrentUser.IsAdmin)
            HideSBControl(SeparatorLicense, Not CurrentUser.IsAdmin)
            CustomerIdentifier.Text = GLB_ThePMCustomer
            CustomerIdentifier.Visible = True

            _formState = FormState.Ready
            BTNFullScreenDetail.Pressed = UserSettings.FullScreenDetail
            SwitchMode(PMDescriptor.ViewModeE.projects)
            If UserSettings.DefaultFilter <> "" AndAlso cmbFilters.Items.Contains(UserSettings.DefaultFilter) Then cmbFilters.SelectedItem = UserSettings.DefaultFilter
            LoadData(GetFilterCondition())
            DisplayProject(CurrentProjectID)
            SetEditProjectPermissions()

            settings.IsActive = True
            timerLastBatch_Tick(Me, EventArgs.Empty)
            timerLastBatch.Start()
            SelectHomePage()
            Return True
        Catch ex As DatabaseNotAccessibleException
            MessageBox.Show(String.Format(My.Resources.ImpossibleDAcccderPrincipal, Crypto.DecryptData(PMapp.AppSettings.ConnectionConfig.Remote_Address), Environment.NewLine) & vbNewLine & vbNewLine & ex.Message, My.Resources.ErreurDeConnexion, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Heartbeat of the connected user: the licence count of simultaneous users and
    ''' IsLoginConnected read last_batch.
    ''' </summary>
    Private Sub timerLastBatch_Tick(sender As Object, e As EventArgs) Handles timerLastBatch.Tick
        Try
            If settings.IsActive Then
                MasterConMgr.ExecuteNonQuery(String.Format(SQL.USERS_upd_last_batch, MasterConMgr.GetDateFncName(), SQLString(CurrentUser.Login)))
            End If
        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
    End Sub
#End Region

#Region "Quick search"
    ''' <summary>
    ''' The quick-search columns chosen: the one of cmbQuickColumnName, or all of them.
    ''' </summary>
    Private Function QuickSearchColumns() As List(Of PMColumn)
        Return PMDesc.PMcolumns.Values.Concat(PMDesc.PMInternalColumns.Values).Where(Function(c) c.IsQuickSearchEnabled AndAlso c.TableName = PMDesc.MainTableName AndAlso
                                                 (cmbQuickColumnName.SelectedIndex <= 0 OrElse c.ShownFieldName = CStr(cmbQuickColumnName.SelectedItem))).ToList()
    End Function

    Private Function QuickSearchOperatorChosen() As QuickSearchOperator
        Dim op As QuickSearchOperator = _quickFindDefaultCondition
        If cmbQuickOperator.SelectedItem IsNot Nothing Then [Enum].TryParse(CStr(cmbQuickOperator.SelectedItem), op)
        Return op
    End Function

    ''' <summary>
    ''' The LIKE pattern of the searched text for the operator, with the given wildcard.
    ''' </summary>
    Private Function QuickSearchPattern(wildcard As String) As String
        Dim value As String = cmbSearchValue.Text.Trim
        Select Case QuickSearchOperatorChosen()
            Case QuickSearchOperator.Contains : Return wildcard & value & wildcard
            Case QuickSearchOperator.EndsWith : Return wildcard & value
            Case QuickSearchOperator.Equal : Return value
            Case Else : Return value & wildcard
        End Select
    End Function

    ''' <summary>
    ''' The condition on the database: any chosen column of the project like the searched text.
    ''' </summary>
    Private Function QuickSearchCondition() As String
        ' A parameter that the connection keeps for the filter, named anew so that a search within
        ' the filter keeps the value of the search before it.
        Dim pattern As String = MasterConMgr.GetParameterName("quicksearch" & MasterConMgr.FilterParameters.Count)
        MasterConMgr.FilterParameters(pattern) = QuickSearchPattern("%")
        Return "(" & String.Join(" OR ", QuickSearchColumns().Select(Function(c) "p." & c.ColumnName & " LIKE " & pattern)) & ")"
    End Function

    Private Sub RunDefaultQuickSearch()
        If _quickFindEnabled Then btnQuickFind_Activate(Me, EventArgs.Empty) Else btnQuickSearch_Activate(Me, EventArgs.Empty)
    End Sub

    Private Sub MNUQuickSearch_ButtonClick(sender As Object, e As EventArgs) Handles MNUQuickSearch.ButtonClick
        RunDefaultQuickSearch()
    End Sub

    Private Sub cmbSearchValue_KeyDown(sender As Object, e As KeyEventArgs) Handles cmbSearchValue.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            RunDefaultQuickSearch()
        End If
    End Sub

    ''' <summary>
    ''' Focuses the next loaded row, after the focused one, whose chosen columns match.
    ''' </summary>
    Private Sub btnQuickFind_Activate(sender As Object, e As EventArgs) Handles btnQuickFind.Click
        If cmbSearchValue.Text.Trim = "" OrElse dgMain.RowCount = 0 Then Exit Sub
        Dim pattern As String = QuickSearchPattern("*").ToLower
        Dim aliases As List(Of String) = QuickSearchColumns().Select(Function(c) c.SerieValueColumnAlias).ToList()
        For i As Integer = 1 To dgMain.RowCount
            Dim handle As Integer = (Math.Max(dgMain.FocusedRowHandle, 0) + i) Mod dgMain.RowCount
            Dim row As DataRow = dgMain.GetDataRow(handle)
            If aliases.Any(Function(a) row.Table.Columns.Contains(a) AndAlso Not IsDBNull(row(a)) AndAlso row(a).ToString.ToLower Like pattern) Then
                dgMain.FocusedRowHandle = handle
                Exit Sub
            End If
        Next
    End Sub

    Private Sub btnQuickSearch_Activate(sender As Object, e As EventArgs) Handles btnQuickSearch.Click
        If cmbSearchValue.Text.Trim <> "" Then LoadData(QuickSearchCondition()) : DisplayProject(CurrentProjectID)
    End Sub

    Private Sub btnQuickSearchWithFilter_Activate(sender As Object, e As EventArgs) Handles btnQuickSearchWithFilter.Click
        If cmbSearchValue.Text.Trim <> "" Then LoadData(If(CurrentFilter = "", "", "(" & CurrentFilter & ") AND ") & QuickSearchCondition()) : DisplayProject(CurrentProjectID)
    End Sub

    ''' <summary>
    ''' Keeps, among the loaded rows, those whose chosen columns match: the database is not read.
    ''' </summary>
    Private Sub btnQuickCurrentFilter_Activate(sender As Object, e As EventArgs) Handles btnQuickCurrentFilter.Click
        Dim dv As DataView = TryCast(GridControl1.DataSource, DataView)
        If dv Is Nothing Then Exit Sub
        Dim pattern As String = QuickSearchPattern("*").Replace("'", "''")
        dv.RowFilter = If(cmbSearchValue.Text.Trim = "", "", String.Join(" OR ", QuickSearchColumns().Where(Function(c) dv.Table.Columns.Contains(c.SerieValueColumnAlias)).
            Select(Function(c) "Convert([" & c.SerieValueColumnAlias & "], 'System.String') LIKE '" & pattern & "'")))
        _quickFilterWithCurrentFilter = dv.RowFilter <> ""
    End Sub
#End Region

#Region "Updates"
    Private Const UpdateRegistryKey As String = "SOFTWARE\PROMOPLUS\MAIN"

    Private Function ReadUpdateAddressFromRegistry() As String
        Dim found As Boolean
        Return CStr(If(CommonUtility.AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateAddress", found), ""))
    End Function

    ''' <summary>
    ''' UpdateStatus: 0 official versions with a prompt, 1 official and beta, 2 manual
    ''' installation only, 3 no updates.
    ''' </summary>
    Private Sub ReadUpdateStatusFromRegistry()
        Dim found As Boolean
        Dim status As Integer
        If Integer.TryParse(CStr(CommonUtility.AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateStatus", found)), status) AndAlso status >= 0 AndAlso status <= 3 Then
            ComboBoxUpdateSelectedItem = status
        End If
        DontFireComboBoxUpdateEvent = True
        ComboBoxUpdate.SelectedIndex = ComboBoxUpdateSelectedItem
        DontFireComboBoxUpdateEvent = False
    End Sub

    Private Sub ComboBoxUpdate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxUpdate.SelectedIndexChanged
        If DontFireComboBoxUpdateEvent OrElse ComboBoxUpdate.SelectedIndex < 0 Then Exit Sub
        Try
            ComboBoxUpdateSelectedItem = ComboBoxUpdate.SelectedIndex
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(UpdateRegistryKey)
                key.SetValue("UpdateStatus", ComboBoxUpdateSelectedItem, Microsoft.Win32.RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Once a session, with the official update options, the updater looks for a new version
    ''' in the tray (any mode but /UI).
    ''' </summary>
    Private Sub TimerCheckUpdates_Tick(sender As Object, e As EventArgs) Handles TimerCheckUpdates.Tick
        TimerCheckUpdates.Stop()
        Try
            If ComboBoxUpdateSelectedItem > 1 OrElse Not CheckOnceInSession() Then Exit Sub
            Dim updater As String = Path.Combine(CommonUtility.ApplicationStartupPath(), "CheckUpdatesPM.exe")
            If File.Exists(updater) Then Process.Start(updater, "/9 /" & UserSettings.Language.ToUpper & " /TRAY")
        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
    End Sub
    ''' <summary>
    ''' The updater with its window, at once, whatever the update option.
    ''' </summary>
    Private Sub ButtonUpdateNow01_Activate(sender As Object, e As EventArgs) Handles ButtonUpdateNow01.Click
        Try
            UpdateWasRequestedInThisSession = True
            Process.Start(Path.Combine(CommonUtility.ApplicationStartupPath(), "CheckUpdatesPM.exe"), "/9 /" & UserSettings.Language.ToUpper & " /UI")
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub
#End Region

#Region "Filters"
    Private Function GetFiltersDirectory() As String
        Dim dir As String = Path.Combine(PMapp.GetPMappDirectory(), "Filters")
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' The filter files of the PMapp directory, by name.
    ''' </summary>
    Private Sub LoadFilters()
        _changingFilter = True
        Try
            cmbFilters.Items.Clear()
            For Each f As String In Directory.GetFiles(GetFiltersDirectory(), "*.xml").OrderBy(Function(n) n)
                cmbFilters.Items.Add(Path.GetFileNameWithoutExtension(f))
            Next
        Finally
            _changingFilter = False
        End Try
    End Sub

    Private Sub cmbFilter_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _changingFilter OrElse _formState <> FormState.Ready OrElse cmbFilters.SelectedItem Is Nothing Then Exit Sub
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim filter As PMFilter = PMFilterLoader.Deserialize(Path.Combine(GetFiltersDirectory(), FilterName & ".xml"))
            PMDesc.ResetControls(False)
            For Each fc As FilterControl In filter.FilterControls
                If fc.Codes.Count > 0 Then PMDesc.AddUserValues(PMDesc.GetPMControldByName(fc.ControlName), fc.Codes, fc.Values, False)
            Next
            LoadData(GetFilterCondition())
            DisplayProject(CurrentProjectID)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The condition of the filled filter controls, on the projects alias p or the alias of the
    ''' linked table.
    ''' </summary>
    Private Function GetFilterCondition() As String
        Dim conditions As New List(Of String)
        For Each ctl As PMControl In PMDesc.ViewControlList(PMDescriptor.ViewModeE.filters, False)
            If Not ctl.IsFilterControl OrElse ctl.IsEmpty Then Continue For
            Dim owner As String = If(String.IsNullOrEmpty(ctl.TableName) OrElse ctl.TableName = PMDesc.MainTableName, "p", ctl.TableAlias)
            Dim field As String = If(String.IsNullOrEmpty(ctl.FilterField), ctl.ColumnName, ctl.FilterField)
            conditions.Add(owner & "." & field & ctl.FilterCondition)
        Next
        Return String.Join(" AND ", conditions)
    End Function

    Private Sub AddFilter()
        Dim name As String = Trim(InputBox(My.Resources.FILTER_LIST, Text))
        If name = "" Then Exit Sub
        PMFilterLoader.Serialize(New PMFilter, Path.Combine(GetFiltersDirectory(), name & ".xml"))
        LoadFilters()
        cmbFilters.SelectedItem = name
    End Sub

    Private Sub DeleteFilter()
        If FilterName = "" OrElse MsgBox(My.Resources.ConfirmezVousLoperation, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, FilterName) <> MsgBoxResult.Yes Then Exit Sub
        ProMoPlus.Common.CommonUtility.SafeDeleteFile(Path.Combine(GetFiltersDirectory(), FilterName & ".xml"))
        LoadFilters()
    End Sub

    ''' <summary>
    ''' Stores the filter controls' values in the selected filter, then loads the projects that
    ''' meet them.
    ''' </summary>
    Private Sub ApplyFilter()
        If FilterName <> "" Then
            Dim filter As New PMFilter
            For Each ctl As PMControl In PMDesc.ViewControlList(PMDescriptor.ViewModeE.filters, False)
                If ctl.IsFilterControl AndAlso Not ctl.IsEmpty Then filter.FilterControls.Add(New FilterControl(ctl.ControlName, ctl.Codes.ToList, ctl.Values.ToList))
            Next
            PMFilterLoader.Serialize(filter, Path.Combine(GetFiltersDirectory(), FilterName & ".xml"))
        End If
        LoadData(GetFilterCondition())
        DisplayProject(CurrentProjectID)
    End Sub

    ''' <summary>
    ''' The selected filter is the one applied at the next connection.
    ''' </summary>
    Private Sub btnSetDefFilter_Activate(sender As Object, e As EventArgs) Handles btnSetDefFilter.Click
        UserSettings.DefaultFilter = FilterName
        PMapp.SaveUserSettings()
    End Sub

    Private Sub btnNoFilter_Activate(sender As Object, e As EventArgs) Handles btnNoFilter.Click
        Try
            _changingFilter = True
            cmbFilters.SelectedIndex = -1
            _changingFilter = False
            PMDesc.ResetControls(False)
            LoadData("")
            ' The focused row may stay the first one, whose change no event tells: its project is read as at the start.
            DisplayProject(CurrentProjectID)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub LoadSearchColumnNames()
        cmbQuickColumnName.Items.Clear()
        cmbQuickColumnName.Items.Add(QuickFindAllColumnsColumnId)
        For Each col As PMColumn In PMDesc.PMcolumns.Values.Concat(PMDesc.PMInternalColumns.Values)
            If col.IsQuickSearchEnabled AndAlso col.TableName = PMDesc.MainTableName Then cmbQuickColumnName.Items.Add(col.ShownFieldName)
        Next
        cmbQuickColumnName.SelectedIndex = 0
        cmbQuickOperator.Items.Clear()
        For Each op As String In [Enum].GetNames(GetType(QuickSearchOperator))
            cmbQuickOperator.Items.Add(op)
        Next
        cmbQuickOperator.SelectedItem = _quickFindDefaultCondition.ToString
    End Sub
#End Region

#Region "Projects"
    ''' <summary>
    ''' empty: a blank project with the default values; otherwise a copy of the displayed one,
    ''' which keeps its values. Either gets a new number from the numbering rules.
    ''' </summary>
    Private Sub AddProject(empty As Boolean)
        Try
            _sourcePID = If(empty, -1, CurrentProjectID)
            _sourceQdvPath = If(empty, "", PMDesc.CurrentProject.lastqdvpath)
            PMDesc.SetWorkbookMode(If(empty, PMDescriptor.PMProjectStatus.PMNewProject, PMDescriptor.PMProjectStatus.PMNewCopyProject))
            If empty Then PMDesc.SetDefaultValues(PMDescriptor.ViewModeE.projects)
            _editMode = FormMode.Insert
            BuildNumEstimate()
            SwitchEditPanel()
            btnApply.Enabled = True
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub EditProject()
        PMDesc.SetWorkbookMode(PMDescriptor.PMProjectStatus.PMEditProject)
        _editMode = FormMode.Update
        _timerEditing.Start()
        SwitchEditPanel()
    End Sub

    ''' <summary>
    ''' Returns False when the data is not valid or the save fails, so the edit goes on.
    ''' </summary>
    Private Function SaveProject() As Boolean
        Try
            ' ValidateUCCData checks the lead BU of the sheet, which LoadProject reads only for a loaded project.
            Dim leadBU As PMControl = PMDesc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, "EUCC_PROJECT_LEADBU", "")))
            If PMapp.UCCEnabled AndAlso leadBU IsNot Nothing AndAlso Not leadBU.IsEmpty Then PMDesc.CurrentProject.LeadBUID = CInt(leadBU.Code) : PMDesc.CurrentProject.LeadBUCode = CStr(leadBU.Value)
            If Not ValidateUserData(PMDesc.PMValidations) OrElse (PMapp.UCCEnabled AndAlso Not ValidateUCCData()) Then Return False
            Dim insert As Boolean = _editMode = FormMode.Insert
            Dim id As Integer = If(insert, -1, CurrentProjectID)
            ' A new project's number holds "-#..." until it is saved: the numbering rules then give it its sequence.
            If insert AndAlso CStr(PMDesc.GetBuiltInIDControl.Value).Contains("-#") Then BuildNumEstimate(True)
            PMDesc.SaveProject(insert, id, PMDesc.CurrentProject.lastchgdate, _sourcePID)
            _timerEditing.Stop()
            If Not insert Then PMapp.EndProjectUpdate(id)
            _editMode = FormMode.View
            _sourcePID = -1
            _sourceQdvPath = ""
            PMDesc.SetWorkbookMode(PMDescriptor.PMProjectStatus.View)
            If insert Then
                Dim number As String = CStr(PMDesc.GetBuiltInIDControl.Value)
                ReLoadData()
                SelectRowByNumber(dgMain, number)
            Else
                UpdateProjectFields()
            End If
            SwitchEditPanel()
            Return True
        Catch ex As ProjectChangedException
            MessageBox.Show(My.Resources.MsgBox_RecordChangedOrDeleted)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
        Return False
    End Function

    Private Sub DeleteProject()
        Try
            If CurrentProjectID = -1 OrElse MsgBox(My.Resources.ConfirmezVousLoperation, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, CurrentProjectNumber) <> MsgBoxResult.Yes Then Exit Sub
            PMDesc.DeleteProject(PMDesc.CurrentProject)
            ReLoadData()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' The business units' access to the workbooks of the displayed project (UCC).
    ''' </summary>
    Private Sub UserAccess()
        Try
            Dim ctl As PMControl = PMDesc.GetPMControl(ww.RangeSelection)
            If ctl Is Nothing OrElse ctl.Type <> PMControlType.UCC_ACCESS_BUTTON Then Exit Sub
            With PMDesc.CurrentProject
                Dim dlg As New BUUserAccess(ctl, CStr(ctl.Code), .id, .BUBranches, _editMode = FormMode.Insert, _editMode <> FormMode.View, .LeadBUID)
                dlg.ShowDialog(Me)
            End With
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub
#End Region

#Region "Customization"
    ''' <summary>
    ''' Publishes the customization of the PMapp (template, images, filters, reports, logo and
    ''' documentation) as upgrade 1003: the other users' programs unzip it at their next start
    ''' when its version is newer than theirs.
    ''' </summary>
    Private Sub MNUInstallCustomization_Activate(sender As Object, e As EventArgs) Handles MNUInstallCustomization.Click
        Try
            If Not CurrentUser.IsAdmin Then Exit Sub
            Dim version As String = Trim(InputBox(MNUInstallCustomization.Text, Text, PMapp.GetCompanyPMVersion()))
            If version = "" Then Exit Sub
            Dim remoteLink As String = Trim(InputBox(My.Resources.UpdateFrom, Text, ""))
            ' Missing files and folders are left out by NewZip.
            Dim entries As String() = {"TEMPLATE.*", "Images\*", "Filters\*", "Reports\*", getCompanyLogo(), getCompanyDoc()}
            Dim zipFile As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName(".zip", "QDVTempFiles", "PMCUSTOMIZATION_", False)
            Me.Cursor = Cursors.WaitCursor
            If ZipUtility.NewZip(zipFile, entries, PMapp.GetPMappDirectory(), Nothing, CL_Method.Deflated) Then
                PMapp.PublishUpgrade(version, "PMCUSTOMIZATION", zipFile, remoteLink)
                MessageBox.Show(My.Resources.INFO22, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ProMoPlus.Common.CommonUtility.SafeDeleteFile(zipFile)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
#End Region

#Region "ISavingProjectClient"
    Public Function ContinueOnBeforeSavingProjectFailure(ex As Exception) As Boolean Implements ISavingProjectClient.ContinueOnBeforeSavingProjectFailure
        Return MsgBox(ex.Message & vbCrLf & My.Resources.QUESTION_CONTINUE_SAVING, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, Text) = MsgBoxResult.Yes
    End Function

    Public Sub AfterSavingProjectFailureInfo(ex As Exception) Implements ISavingProjectClient.AfterSavingProjectFailureInfo
        Utility.HandleGeneralError(ex, True, "")
    End Sub

    Public Sub GetProjectDocumentsFailureInfo(ex As Exception) Implements ISavingProjectClient.GetProjectDocumentsFailureInfo
        Utility.HandleGeneralError(ex, True, "")
    End Sub

    Public Sub UpdatePMProjectAfterSavingProjectFailedInfo(ex As Exception) Implements ISavingProjectClient.UpdatePMProjectAfterSavingProjectFailedInfo
        Utility.HandleGeneralError(ex, True, "")
    End Sub
#End Region

End Class

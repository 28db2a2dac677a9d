' Handles the main form's menus and toolbar buttons for switching between the current-project,
' filter and balance views, for the full-screen layouts and the display options, and for list
' windows, and it loads the project grid. Mode handlers call SwitchMode, which changes
' PMDesc.ViewMode, keeps the splitter position, refreshes the project or balance data and then
' updates buttons and layout. ReLoadData remembers the focused project number in
' _currentProjectNumber and calls LoadData, which rebinds the grid, restores sort and selection
' and attaches a handler to the new bindMgr. SwitchEditPanel enables controls from _editMode and
' the view mode, and the validation functions return False to stop a save.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Columns
Imports ProMoPlus.Apps
Imports PM.PM.Common
Imports ProMoPlus.Common
Imports LorsaTro.Common
Imports LorsaTro.Common.CommonUtility
Imports LorsaTro.Data
Imports LorsaTro.Oidc
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Data
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Windows.Forms

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IPMControlValue
    Implements ISavingProjectClient

    ''' <summary>
    ''' Shows the License dialog modally; any exception is passed to HandleGeneralError.
    ''' </summary>
    Private Sub MyLicence_Activate(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim f As New License
            f.ShowDialog()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the documents list modally, so the code below runs only after it closes and can
    ''' refresh the focused grid row with the current document state from embededdocuments.
    ''' </summary>
    Private Sub MNUDocs_Activate(sender As Object, e As EventArgs) Handles MNUDocs.Click
        Try
            ' The dictionary entry goes in by reference, so a window created by DisplayListWindow
            ' is written back into ListTables.
            DisplayListWindow(ListTables(ListTableEnum.Documents.ToString), ListTableEnum.Documents, My.Resources.DocumentsAssociesAuProjetSelectionne, True, ListTableEnum.Documents.ToString(), False, Nothing)

            Dim tb = CType(dgMain.DataSource, DataView).Table
            If PMapp.UserSettings.DisplayHasDocument Then
                Dim index = tb.Columns.IndexOf("HasDocument")
                ConnectionOpen()

                ' Writes 'x' into the row's HasDocument column when at least one embedded document
                ' exists for the project, otherwise an empty string.
                CType(bindMgr.Current, DataRowView).Row(index) = MasterConMgr.GetScalarValue(String.Format($"SELECT CASE WHEN EXISTS(SELECT * FROM embededdocuments ed WHERE ed.estimatenumber = {CurrentProjectID}) THEN 'x' ELSE '' END"), Nothing)
                ConnectionClose()
            End If
            If PMapp.UserSettings.DisplayNumberOfDocuments Then
                Dim index = tb.Columns.IndexOf("NumberOfDocuments")
                ConnectionOpen()
                ' Counts only documents with reportchunk=1, so the NumberOfDocuments column shows
                ' that count rather than the number of all stored rows.
                CType(bindMgr.Current, DataRowView).Row(index) = MasterConMgr.GetScalarValue($"SELECT COUNT(*) FROM embededdocuments ed WHERE ed.estimatenumber = {CurrentProjectID} and reportchunk=1", Nothing)
                ConnectionClose()
            End If

            ' Drops the stored window so the next call builds a new documents list instead of
            ' reusing this one.
            ListTables(ListTableEnum.Documents.ToString()) = Nothing
        Catch ex As Exception
            ' Closes the connection here as well, so a failed query between ConnectionOpen and
            ' ConnectionClose does not leave it open.
            ConnectionClose()
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Create is preferred over open; when neither button is enabled the click does nothing.
    ''' </summary>
    Private Sub MNUQDV_Activate(sender As Object, e As EventArgs) Handles MNUQDV.ButtonClick
        If btnCreateEstimate.Enabled Then
            btnCreateEstimate_Activate(btnCreateEstimate, Nothing)
        ElseIf btnOpenEstimate.Enabled Then
            btnOpenEstimate_Activate(btnOpenEstimate, Nothing)
        End If
    End Sub

    Private Sub BTNFullScreen_Activate(sender As Object, e As EventArgs) Handles BTNFullScreen.Click
        Try
            SwitchReadOnlyFullScreen(BTNFullScreen.Pressed)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub BTNFullScreenDetail_Activate(sender As Object, e As EventArgs) Handles BTNFullScreenDetail.Click
        Try
            ' Read-only full screen is switched off first, so it and detail full screen are never
            ' active together.
            BTNFullScreen.Pressed = False
            SwitchReadOnlyFullScreen(BTNFullScreen.Pressed)
            SwitchFullScreenDetail(BTNFullScreenDetail.Pressed)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub BTNVersionsAllRowsAndColumns_PressedChanged(sender As Object, e As EventArgs) Handles BTNVersionsAllRowsAndColumns.PressedChanged
        PMDesc.DisplayAllRowsAndColumnsForVersions = BTNVersionsAllRowsAndColumns.Pressed
    End Sub

    ''' <summary>
    ''' Read-only full screen collapses the second panel of SplitContTop and both hides and disables
    ''' Toolbar2; passing False restores them.
    ''' </summary>
    Private Sub SwitchReadOnlyFullScreen(switchOn As Boolean)
        SplitContTop.Panel2Collapsed = switchOn
        Toolbar2.Enabled = Not switchOn
        Toolbar2.Visible = Not switchOn
    End Sub
    Private Sub SwitchFullScreenDetail(switchOn As Boolean)
        ' The splitter distance is saved only on entry, so the layout from before full screen is
        ' kept and is not overwritten by the full-screen layout on exit.
        If switchOn Then SaveSplitterDistance()
        SetSplitterDistance(switchOn)
        ResizeControls()
        SplitContTop.IsSplitterFixed = switchOn
    End Sub

    ''' <summary>
    ''' Shared by the menu item and the status bar button; the wait cursor is reset in Finally even
    ''' if the switch fails.
    ''' </summary>
    Private Sub MNUProjets_Activate(sender As Object, e As EventArgs) Handles MNUProjets.Click, btnStatusBarProjects.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            SwitchMode(PMDescriptor.ViewModeE.CurrentPM)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub MNUFilters_Activate(sender As Object, e As EventArgs) Handles MNUFilters.Click, btnStatusBarFilter.Click
        Try
            SwitchMode(PMDescriptor.ViewModeE.FilterPM)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUBilans_Activate(sender As Object, e As EventArgs) Handles MNUBilans.Click, btnStatusBarSummary.Click
        Try
            SwitchMode(PMDescriptor.ViewModeE.BalancePM)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the sender's Tag as the ListTables key and its ScreenTip text as the window caption.
    ''' </summary>
    Private Sub MNUListTable_Activate(sender As Object, e As EventArgs)

        Dim ltCtl As ListTable
        Dim dico = ListTables
        Dim tableName = CType(CType(sender, System.Windows.Forms.Control).Tag, String)
        ltCtl = dico(tableName)

        DisplayListWindow(ltCtl, GetListTableType(CStr(CType(sender, System.Windows.Forms.Control).Tag)), CType(sender, Elegant.Ui.ButtonBase).ScreenTip.Text, False, CStr(CType(sender, System.Windows.Forms.Control).Tag), False, Nothing)
        ' Stores the window back, because DisplayListWindow may have replaced the reference with a
        ' new one.
        dico(tableName) = ltCtl
    End Sub

    Private Sub MNUResetDefaults_Activate(sender As Object, e As EventArgs) Handles MNUResetDefaults.Click
        Try
            DeleteGridColumnsSettings(PMDesc.MainTableName)
            ' Reloads without storing column settings; storing them first would write the current
            ' layout back and undo the reset.
            ReLoadData(False)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUDisplayTooltips_Activate(sender As Object, e As EventArgs) Handles MNUDisplayTooltips.Click
        UserSettings.DisplayTooltips = MNUDisplayTooltips.Pressed
    End Sub
    Private Sub MNUDisplayOneListOnly_Activate(sender As Object, e As EventArgs) Handles MNUDisplayOneListOnly.Click
        UserSettings.DisplayOneListOnly = MNUDisplayOneListOnly.Pressed
    End Sub
    Private Sub MNUCloseListOnSelectData_Activate(sender As Object, e As EventArgs) Handles MNUCloseListOnSelectData.Click
        UserSettings.CloseListOnSelectData = MNUCloseListOnSelectData.Pressed
    End Sub

    Private Sub MNUDisplayHasDocument_Activate(sender As Object, e As EventArgs) Handles MNUDisplayHasDocument.Click
        Try
            SetDisplayDocuments(MNUDisplayHasDocument.Pressed, False)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUDisplayNumberOfDocuments_Activate(sender As Object, e As EventArgs) Handles MNUDisplayNumberOfDocuments.Click
        Try
            SetDisplayDocuments(False, MNUDisplayNumberOfDocuments.Pressed)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the two document columns mutually exclusive: switching one on unpresses the other menu
    ''' item and clears its setting. Each handler passes False for the other option, so switching
    ''' one off leaves both off. For example, pressing NumberOfDocuments calls (False, True), which
    ''' clears DisplayHasDocument and unpresses its menu item. The project query is then rebuilt and
    ''' the data reloaded so the grid gains or loses the column.
    ''' </summary>
    Private Sub SetDisplayDocuments(hasDocument As Boolean, numberOfDocuments As Boolean)
        UserSettings.DisplayHasDocument = hasDocument
        If hasDocument Then
            MNUDisplayNumberOfDocuments.Pressed = False
            UserSettings.DisplayNumberOfDocuments = False
        End If
        UserSettings.DisplayNumberOfDocuments = numberOfDocuments
        If numberOfDocuments Then
            MNUDisplayHasDocument.Pressed = False
            UserSettings.DisplayHasDocument = False
        End If
        PMDesc.UpdateProjectSelectQuery()
        ReLoadData()
    End Sub

    Private Sub SwitchMode(vm As PMDescriptor.ViewModeE)
        ' Full screen is offered only in the current-project view and only to users with the
        ' FullScreen permission.
        BTNFullScreen.Enabled = vm = PMDescriptor.ViewModeE.CurrentPM AndAlso CurrentUser.HasUserPermission(PMUserPermission.FullScreen)

        SwitchReadOnlyFullScreen(vm = PMDescriptor.ViewModeE.CurrentPM AndAlso BTNFullScreen.Pressed)

        ' Multiple selection is allowed only in the balance view.
        dgMain.OptionsSelection.MultiSelect = vm = PMDescriptor.ViewModeE.BalancePM

        ' The splitter is saved before ViewMode changes and set again afterwards, and only once
        ' the form is Ready, so no layout is stored or applied while the form is still starting
        ' up.
        If _formState = FormState.Ready Then SaveSplitterDistance()

        PMDesc.ViewMode = vm
        If _formState = FormState.Ready Then SetSplitterDistance(BTNFullScreenDetail.Pressed)

        ' Errors from displaying the project or resetting balance data are caught here, so the
        ' button, layout and scroll updates below still run.
        Try
            If vm = PMDescriptor.ViewModeE.CurrentPM Then
                DisplayProject(CurrentProjectID)
            End If

            If vm = PMDescriptor.ViewModeE.BalancePM Then
                ResetBalanceData()
            Else
                ' Leaving the balance view stops the balance refresh timer.
                timerBalanceData.Stop()
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try

        AdjustEditButtons()
        ResizeControls()
        ' The worksheet is scrolled back to its top-left cell and its context menu is rebuilt for
        ' the current selection.
        ww.ActiveWorksheetWindowInfo.Panes(0).ScrollRow = 0
        ww.ActiveWorksheetWindowInfo.Panes(0).ScrollColumn = 0
        SetPMControlContextMenu(ww.RangeSelection)
    End Sub

    ''' <summary>
    ''' Rebinds the project grid for a row filter. _loadingData stays True for the whole load and is
    ''' reset in Finally, but exceptions are not caught here and reach the caller.
    ''' </summary>
    Private Sub LoadData(rowFilter As String)
        Try
            Dim sortingColumnName As String
            Dim sortOrder As ColumnSortOrder
            _loadingData = True
            ' Keeps the grid's first sorted column. If the grid has none, it uses the saved
            ' "projects" window settings, and if those are missing it sorts by creationdate.
            If dgMain.SortedColumns.Count > 0 Then
                sortingColumnName = dgMain.SortedColumns(0).FieldName
                sortOrder = dgMain.SortedColumns(0).SortOrder
            Else
                Dim ws = LoadWindowSettings("projects")
                sortingColumnName = If(ws IsNot Nothing AndAlso Not String.IsNullOrEmpty(ws.SortedColumnName), ws.SortedColumnName, "creationdate")
                sortOrder = CType(If(ws IsNot Nothing, ws.SortOrder, 2), ColumnSortOrder)
            End If
            Dim dt As DataTable
            Dim dt_versions As DataTable
            Dim dt_childEstimates As DataTable

            Using cm As ConnectionManager = MasterConMgr
                cm.OpenConnection()
                dt = PMDesc.LoadProjects(cm, rowFilter, True)
                ' The "where 1=2" condition is never true, so the versions and child-estimate
                ' tables get the main table's columns but no rows.
                dt_versions = cm.GetDataTable2(PMDesc.PMtables(PMDesc.MainTableName).DisplayRequest & " where 1=2")
                dt_childEstimates = cm.GetDataTable2(PMDesc.PMtables(PMDesc.MainTableName).DisplayRequest & " where 1=2")
            End Using
            Dim ds As New DataSet
            'Create DataSet
            ds.EnforceConstraints = False

            ' The relations below look the tables up by these names.
            dt.TableName = "projects"
            dt_versions.TableName = "versions"

            ds.Tables.Add(dt)
            ds.Tables.Add(dt_versions)

            Dim key1 As DataColumn = ds.Tables("projects").Columns("projectid")
            Dim child1 As DataColumn = ds.Tables("versions").Columns("projectid")
            ' The last argument, False, creates no constraints, and together with
            ' EnforceConstraints = False, duplicate or orphan rows raise no errors.
            ds.Relations.Add(My.Resources.ProjectVersionsGridName, key1, child1, False)

            ' Child estimates are linked only when the estimate workflow is on; they join to their
            ' parent through ewf_parent_projectid instead of projectid.
            If PMapp.PMEstimateWorkflowEnabled Then
                dt_childEstimates.TableName = "childEstimates"
                ds.Tables.Add(dt_childEstimates)
                Dim key2 As DataColumn = ds.Tables("projects").Columns("projectid")
                Dim child2 As DataColumn = ds.Tables("childEstimates").Columns("ewf_parent_projectid")
                ds.Relations.Add(My.Resources.ChildEstimatesGridName, key2, child2, False)
            End If

            Dim dv = New DataView(dt) ' De-coupling
            GridControl1.DataSource = dv

            ' Columns are rebuilt from the new source before InitializeGrid configures them. The
            ' loaded-version and loaded-child caches are cleared because the new detail tables
            ' start empty.
            dgMain.PopulateColumns()
            InitializeGrid()
            _loadedProjectVersions.Clear()
            _loadedChildEstimates.Clear()

            dgMain.SortInfo.ClearAndAddRange(New GridColumnSortInfo() {New GridColumnSortInfo(dgMain.Columns(sortingColumnName), sortOrder)})
            ' If the remembered column gave no sort, the grid falls back to creationdate
            ' descending.
            If dgMain.SortInfo.Count = 0 Then
                dgMain.SortInfo.ClearAndAddRange(New GridColumnSortInfo() {New GridColumnSortInfo(dgMain.Columns(ProjectCols.creationdate), ColumnSortOrder.Descending)})
            End If

            GridControl1.Select()
            ' The label's resource key is built from the upper-cased mode name, so CurrentPM reads
            ' key LABEL_VIEW_MODE_CURRENTPM, followed by the row count in brackets.
            lblViewMode.Text = GetResourceString("LABEL_VIEW_MODE_" & PMDesc.ViewMode.ToString.ToUpper) & " (" & dgMain.RowCount & ")"

            ' Reselects the project remembered by ReLoadData. If that number is no longer among
            ' the rows, the current project is shown through DisplayProject; with no remembered
            ' number the first row gets focus.
            If Not String.IsNullOrEmpty(_currentProjectNumber) Then
                If Not SelectRowByNumber(dgMain, _currentProjectNumber) Then
                    DisplayProject(CurrentProjectID)
                End If
            Else
                dgMain.FocusedRowHandle = 0
            End If
            ' Cleared so that a later load does not reselect this project again.
            _currentProjectNumber = ""

            ' The binding manager belongs to the new DataView, so it is fetched again and its
            ' CurrentChanged handler is attached after each load.
            bindMgr = Me.BindingContext.Item(GridControl1.DataSource)
            AddHandler bindMgr.CurrentChanged, AddressOf Me.bindMgr_CurrentChanged

            ' Stored so that ReLoadData can apply the same filter again.
            CurrentFilter = rowFilter
            AdjustMenu()
        Finally
            _loadingData = False
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid with the current filter, timing the run through logger. By default the
    ''' column layout is saved first so the rebuilt grid can restore it.
    ''' </summary>
    Private Sub ReLoadData(Optional storeColumnsSettings As Boolean = True)
        Using New TimeReport("ReLoadData", logger)
            If storeColumnsSettings Then
                StoreGridColumnsSettings(PMDesc.MainTableName, dgMain)
            End If
            ' In the balance view the focused project is not remembered, so LoadData does not
            ' reselect it.
            If PMDesc.ViewMode <> PMDescriptor.ViewModeE.BalancePM Then
                _currentProjectNumber = CurrentProjectNumber
            End If
            LoadData(CurrentFilter)

            ' After the reload, the current-project view shows the project again and reapplies
            ' edit permissions; the balance view recomputes its data.
            Select Case PMDesc.ViewMode
                Case PMDescriptor.ViewModeE.CurrentPM
                    DisplayProject(CurrentProjectID)
                    SetEditProjectPermissions()
                Case PMDescriptor.ViewModeE.BalancePM
                    ResetBalanceData()
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Fills the built-in number control with a generated project number and does nothing when the
    ''' descriptor has no such control. In Insert mode an empty current number is passed along with
    ''' the insert flag; otherwise the current project's number is used. The value of the built-in
    ''' USERGROUP control and buildMaxNumber are also passed. When BuildPMNumber returns Nothing the
    ''' control is left unchanged.
    ''' </summary>
    Private Sub BuildNumEstimate(Optional buildMaxNumber As Boolean = False)
        Try
            Dim ctlNumber = PMDesc.GetBuiltInIDControl

            If ctlNumber Is Nothing Then Exit Sub

            Dim numEstimate = PMapp.PMNumber.BuildPMNumber(_editMode = FormMode.Insert, If(_editMode = FormMode.Insert, "", PMDesc.CurrentProject.number), PMDesc.GetBuiltInUSERGROUPControl.Value, buildMaxNumber)

            If numEstimate IsNot Nothing Then ctlNumber.AddValue(numEstimate, numEstimate, False, True)

        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub


    ''' <summary>
    ''' Shows a list window, creating one when none exists and reusing it otherwise. listWindow is
    ''' ByRef so that a newly created window reaches the caller, which stores it in ListTables. A
    ''' modal window blocks until it is closed. The cursor is reset in Finally.
    ''' </summary>
    Private Sub DisplayListWindow(ByRef listWindow As ListTable, calledFromForm As ListTableEnum, text As String, modalWindow As Boolean,
                                  listTableName As String, Optional isAdmin As Boolean = False, Optional parentControl As PMControl = Nothing)
        Dim isWindowMode As Boolean

        Try
            Me.Cursor = Cursors.WaitCursor

            ' Unless called from UCC, the WD list and the child tables of the project close any
            ' open instance first, so they are built again for the current context.
            If calledFromForm <> ListTableEnum.UCC AndAlso (listTableName = ListTableEnum.WD.ToString OrElse (PMDesc.ListChildPMTables().Contains(listTableName))) Then
                If Not ListTables.Item(listTableName) Is Nothing Then ListTables.Item(listTableName).CloseForm()
            End If

            isWindowMode = False
            ' An exception while checking the existing window is ignored and leaves isWindowMode
            ' False, so a new window is created.
            Try
                If Not listWindow Is Nothing AndAlso Not listWindow.IsDisposed Then isWindowMode = True
            Catch
            End Try

            ' With the one-list option on, every other visible list window is hidden before a
            ' non-modal list opens; modal lists leave the others as they are.
            If UserSettings.DisplayOneListOnly AndAlso Not modalWindow Then
                For Each lt In ListTables
                    If lt.Value IsNot Nothing AndAlso lt.Value.Visible Then
                        lt.Value.Hide()
                    End If
                Next
            End If

            If Not isWindowMode Then
                listWindow = New ListTable(calledFromForm, listTableName, isAdmin, Me)

                ' StaffManagement2 windows get their caption and data from LoadNTAccountData;
                ' other windows use the given text.
                If calledFromForm <> ListTableEnum.StaffManagement2 Then
                    listWindow.Text = text
                    If parentControl IsNot Nothing Then
                        ' The parent ID is the Code of the matching control in the current-project
                        ' view, and its Number and ID are added to the caption.
                        Dim c = PMDesc.GetPMControldByColumnName(parentControl.ColumnName, PMDescriptor.ViewModeE.CurrentPM)
                        Dim num = c.Number
                        listWindow.ParentID = c.Code
                        listWindow.Text &= " " & String.Format(My.Resources.SubFormText_ParentNumberID, num, listWindow.ParentID.ToString)
                    End If
                Else
                    LoadNTAccountData(listWindow, parentControl)
                End If

                listWindow.Owner = Me
                listWindow.TopMost = False
                If modalWindow Then
                    listWindow.ShowDialog()
                Else
                    listWindow.Show()
                End If
            Else
                ' A reused window is restored if minimized, kept within the screen bounds, made
                ' visible and focused.
                If listWindow.WindowState = FormWindowState.Minimized Then
                    listWindow.WindowState = FormWindowState.Normal
                End If
                listWindow.Bounds = ConstrainToScreen(listWindow.Bounds)
                listWindow.Visible = True
                listWindow.Select()
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Takes the NT group names from the control when one is given, otherwise from the
    ''' StaffManagement2 table definition. The caption shows their count and the comma-joined names,
    ''' so groups A and B give the count 2 and "A,B". It then loads the window's data.
    ''' </summary>
    Private Sub LoadNTAccountData(listWindow As ListTable, ctl As PMControl)
        With listWindow
            If ctl Is Nothing Then
                .NTAccountGroupNames = PMDesc.PMtables(ListTableEnum.StaffManagement2.ToString).NTGroupNames
            Else
                .NTAccountGroupNames = ctl.NTGroupNames
            End If
            Dim groups = String.Join(",", .NTAccountGroupNames)
            .Text = String.Format(My.Resources.NTAccountFormText, .NTAccountGroupNames.Count, groups)
            .LoadData("", False, "", False)
        End With
    End Sub

    ''' <summary>
    ''' Returns True when no tree control is named by the workbook name EUCC_TREEVIEW_BU. Otherwise
    ''' each tree key is split into a node ID and a parent ID, and the check passes at the first
    ''' node matching the project's lead BU whose parent is not -1 and is a participating BU for
    ''' UCC. If no node qualifies, a message is shown and False is returned.
    ''' </summary>
    Private Function ValidateUCCData() As Boolean
        Dim treeCtl = PMDesc.GetPMControldByName(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, "EUCC_TREEVIEW_BU", ""))
        If treeCtl IsNot Nothing Then
            Dim tbuID = PMDesc.CurrentProject.LeadBUID
            Dim pbuID, cbuID As Integer
            Dim isValidParentBU = False
            For Each item As KeyValuePair(Of Object, Object) In CType(treeCtl.CodesAndValues, Dictionary(Of Object, Object))
                TreeViewUtility.GetTreeIDandParentID(CStr(item.Key), cbuID, pbuID)
                If cbuID = tbuID AndAlso pbuID <> -1 AndAlso UCC.IsParticipatingBU(pbuID) Then
                    isValidParentBU = True
                    Exit For
                End If
            Next
            If Not isValidParentBU Then
                MessageBox.Show($"The Lead BU '{PMDesc.CurrentProject.LeadBUCode}' must be participating BU unit.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return False
            End If
        End If
        Return True
    End Function


    ''' <summary>
    ''' First check: the first mandatory control in the current-project view with an empty Code
    ''' stops the save. Its cell is activated and the message uses the column's shown field name
    ''' when the column has an ID, otherwise the column name.
    ''' </summary>
    Private Function ValidateUserData(dic As Dictionary(Of String, PMValidation)) As Boolean
        Try
            For Each ctl In PMDesc.ViewControlList(PMDescriptor.ViewModeE.CurrentPM, False)
                If ctl.Mandatory = True AndAlso String.IsNullOrEmpty(ctl.Code) Then
                    Dim desc = ctl.ColumnName
                    Dim col = PMDesc.GetPMColumn(desc)
                    If Not String.IsNullOrEmpty(col.ColumnId) Then desc = col.ShownFieldName
                    ctl.Cell.Activate()
                    MessageBox.Show(String.Format(My.Resources.MandatoryFieldIsEmpty, desc), "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Next
            Dim icn As MessageBoxIcon
            ' Each validation whose Result is True is shown. The icon comes from the part of the
            ' type name after its first underscore, parsed without regard to case; with no
            ' underscore IndexOf gives -1, so the whole name is parsed. Only ValidationStopSave
            ' stops the save; the other types only inform. Any exception, including a failed
            ' parse, returns False.
            For Each dicValid In PMDesc.PMvalidations.Values
                If dicValid.Result = True Then
                    icn = [Enum].Parse(GetType(MessageBoxIcon), dicValid.Type.ToString.Substring(dicValid.Type.ToString.IndexOf("_") + 1), True)
                    MessageBox.Show(dicValid.Message, dicValid.Name, MessageBoxButtons.OK, icn)
                    If dicValid.Type = PMValidationType.ValidationStopSave Then
                        Return False
                    End If
                End If
            Next
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sets the enabled state of the edit and navigation controls from _editMode, the view mode and
    ''' the user's permissions.
    ''' </summary>
    Private Sub SwitchEditPanel()
        Try

            Dim selectedRows As Boolean
            Dim projectView As Boolean

            selectedRows = dgMain.FocusedRowHandle > -1
            projectView = PMDesc.ViewMode = PMDescriptor.ViewModeE.CurrentPM
            ' In the current-project view the grid and ToolBar1 are disabled during Insert or
            ' Update, so the focused project cannot change while it is being edited.
            If projectView Then
                Select Case _editMode
                    Case FormMode.Insert
                        GridControl1.Enabled = False
                        ToolBar1.Enabled = False
                    Case FormMode.Update
                        GridControl1.Enabled = False
                        ToolBar1.Enabled = False
                    Case FormMode.View
                        GridControl1.Enabled = True
                        ToolBar1.Enabled = True
                End Select
            End If
            SetEditProjectPermissions()
            ' Add is always enabled in the filter view; otherwise it needs View mode and create
            ' permission. Add-copy also needs a focused row.
            btnAdd.Enabled = (_editMode = FormMode.View AndAlso PermissionGranted(PMDesc.MainTableName, PMListPermission.CreateData, False)) OrElse PMDesc.ViewMode = PMDescriptor.ViewModeE.FilterPM

            btnAddCopy.Enabled = (_editMode = FormMode.View AndAlso PermissionGranted(PMDesc.MainTableName, PMListPermission.CreateData, False)) AndAlso selectedRows

            btnEdit.Pressed = Not (_editMode = FormMode.View)
            btnApply.Enabled = PMDesc.ViewMode = PMDescriptor.ViewModeE.FilterPM

            If _enableQuickSearch Then
                ' Quick search is shown only in the current-project view while not editing.
                Dim quickSearchIsEnabled = (projectView AndAlso _editMode = FormMode.View)
                gbQuickSearch.Visible = quickSearchIsEnabled
                gbQuickSearch.Enabled = quickSearchIsEnabled
            End If

            ' The project sheet is made editable while inserting or updating, and always in the
            ' filter view.
            PMDesc.EnableProjectView(_editMode <> FormMode.View OrElse PMDesc.ViewMode = PMDescriptor.ViewModeE.FilterPM)

            ' Each mode's menu item is disabled while that mode is active. Filters and Summary
            ' also need View mode and the matching user permission, and Summary needs a focused
            ' row. The status bar buttons copy these states.
            MNUProjets.Enabled = PMDesc.ViewMode <> PMDescriptor.ViewModeE.CurrentPM
            MNUFilters.Enabled = _editMode = FormMode.View AndAlso PMDesc.ViewMode <> PMDescriptor.ViewModeE.FilterPM AndAlso CurrentUser.HasUserPermission(PMUserPermission.Filters)
            MNUBilans.Enabled = _editMode = FormMode.View AndAlso PMDesc.ViewMode <> PMDescriptor.ViewModeE.BalancePM AndAlso selectedRows AndAlso CurrentUser.HasUserPermission(PMUserPermission.Summary)
            btnStatusBarProjects.Enabled = MNUProjets.Enabled
            btnStatusBarFilter.Enabled = MNUFilters.Enabled
            btnStatusBarSummary.Enabled = MNUBilans.Enabled
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

End Class

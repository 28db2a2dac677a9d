' Handles the main form's project grid, spreadsheet view and menu events. The toolbar buttons
' branch on the descriptor's view mode (list, filter or custom filter) to add, copy, edit, delete
' or apply projects or filters. The form's edit mode (view, insert or update) decides which
' buttons are enabled and whether control changes are passed on. In custom-filter mode, grid
' selections paste balance data: a one-shot timer defers the paste during multi-cell or shift
' selections, and an all-rows array is cached for reuse when nothing is selected. Separate
' routines compare upgrade-table versions with local ones to download and apply updates, and
' toggle the admin menu controls as a group.
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Mask
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports ProMoPlus.Apps.My.Resources
Imports PublicFunctions
Imports r = PM.My.Resources
Imports Microsoft.VisualBasic.ApplicationServices
Imports LorsaTro.Common
Imports ProMoPlus.Apps
Imports System.Data.Common
Imports Microsoft.VisualBasic.Devices
Imports API
Imports DevExpress.XtraExport.Implementation
Imports SpreadsheetGear.Shapes
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports System.Runtime
Imports SpreadsheetGear
Imports DevExpress.Data.Filtering
Imports Elegant.Ui
Imports DevExpress.XtraEditors.ViewInfo
Imports System.Globalization

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IPMControlValue, ISavingProjectClient

#Region "Project grid events"
    ''' <summary>
    ''' Reacts to a changed spreadsheet control, but only for project controls outside view mode;
    ''' the bare Catch discards any exception, so a failed refresh does not interrupt the user's
    ''' edit.
    ''' </summary>
    Private Sub PMControlValueChanged(ctl As PMControl)
        Try

            If ctl.IsProjectControl AndAlso _editMode <> FormMode.View Then
                ' A non-empty business-unit control, other than the access button type, adds its
                ' code and number to the tree-view control whose name is read from the workbook's
                ' EUCC_TREEVIEW_BU defined name.
                If ctl.TableName = "eucc_bu" AndAlso Not ctl.IsEmpty AndAlso ctl.Type <> PMControlType.UCC_ACCESS_BUTTON Then
                    'update treeview
                    Dim ctlTree As PMControl = PMDesc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(PMDesc.Workbook, "EUCC_TREEVIEW_BU", "")))
                    If ctlTree IsNot Nothing Then
                        ' The control named by the config workbook's lead-business-unit defined
                        ' name is added with parent id 0; every other business unit gets -2.
                        Dim parentId As Integer = If(ctl.ControlName = CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(cfgWBook, "EUCC_PROJECT_LEADBU", "")), 0, -2)
                        PMDesc.AddPMControlValue(ctlTree.Cell, CInt(ctl.Code), ctl.Number, parentId, Nothing)
                    End If
                End If
                'build list of spreadgear controls that are affected by the current change 
                If (ctl.Type = PMControlType.LIST AndAlso ctl.TableName <> PMDesc.MainTableName) OrElse ctl.IsBuiltInGroupControl Then
                    ' Collects every other non-empty range-lookup control that shares the changed
                    ' control's list id; for the built-in group control, any project control that
                    ' is a range lookup also qualifies, whatever its list id.
                    Dim l As List(Of PMControl) = (From c As PMControl In PMDesc.PMcontrols.Values
                                                   Where
                                                       Not c.Equals(ctl) _
                                                       AndAlso (c.ListID = ctl.ListID OrElse (ctl.IsBuiltInGroupControl AndAlso c.IsProjectControl)) _
                                                       AndAlso Not c.IsEmpty _
                                                       AndAlso c.IsRangeLookup).ToList()
                    For Each c In l
                        c.AddValue(Nothing, Nothing, False, True)
                    Next
                    ' The estimate number is rebuilt when inserting, or when updating with any
                    ' modify option other than NewNumber.
                    If _editMode = FormMode.Insert OrElse PMapp.GLB_StatusModify <> PMApplication.ModifyNumberOption.NewNumber Then

                        BuildNumEstimate()
                    End If
                End If
                ' Any handled change enables Apply, because AdjustEditButtons leaves it disabled
                ' in list view.
                btnApply.Enabled = True
            End If
        Catch
        End Try
    End Sub

    Private Sub ResizeControls()
        ' _resizing blocks re-entry while the layout changes raise further resize events, and
        ' nothing runs until the form state is Ready.
        If _resizing OrElse _formState <> FormState.Ready Then Exit Sub
        Try
            _resizing = True
            ' Closes any pending cell edit on the workbook view before the controls are moved.
            ww.CancelEditMode()
            SuspendLayout()
            AdjustControlLocations()

        Catch ex As Exception
            HandleGeneralError(ex)
        Finally
            ' Layout resumes and the guard is cleared in Finally, so an error in
            ' AdjustControlLocations neither leaves layout suspended nor blocks later resizes.
            ResumeLayout()
            _resizing = False
        End Try
    End Sub
    Private Sub Placelogo()
    End Sub

    Private Sub btnAdd_Activate(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' In list view Add creates a project by passing True to AddProject; in filter view it adds
        ' a filter; custom-filter mode does nothing.
        Select Case PMDesc.ViewMode
            Case PMDescriptor.ViewModeE.LIST
                AddProject(True)
            Case PMDescriptor.ViewModeE.FILTER
                AddFilter()
        End Select
    End Sub

    Private Sub btnAddCopy_Activate(sender As Object, e As EventArgs) Handles btnAddCopy.Click
        ' Add-copy acts only in list view and passes False, where the plain Add button passes
        ' True.
        Select Case PMDesc.ViewMode
            Case PMDescriptor.ViewModeE.LIST
                AddProject(False)
        End Select
    End Sub

    ''' <summary>
    ''' Leaves edit mode by stopping the editing timer and releasing the project through
    ''' EndProjectUpdate. Errors there are reported but not rethrown, so the workbook and the form
    ''' still return to view mode and the edit panel is switched back.
    ''' </summary>
    Private Sub CancelEditing(projectID As Integer)
        _timerEditing.Stop()
        Try
            PMapp.EndProjectUpdate(projectID)
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
        PMDesc.SetWorkbookMode(PMDescriptor.PMProjectStatus.View)
        _editMode = FormMode.View
        SwitchEditPanel()
    End Sub

    ''' <summary>
    ''' The edit button works as a toggle: in insert or update mode it offers to discard the changes
    ''' and reload the project; in view mode it tries to start editing.
    ''' </summary>
    Private Sub btnEdit_Activate(sender As Object, e As EventArgs) Handles btnEdit.Click
        Try
            Cursor = Cursors.WaitCursor
            Dim projectID = CurrentProjectID

            Select Case _editMode
                Case FormMode.Insert, FormMode.Update
                    If MessageBox.Show(R.MsgBoxCancelChangesQ, "ProMoPlus", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        CancelEditing(projectID)
                        DisplayProject(projectID)
                    End If
                Case Else
                    ' -1 means no project is focused; Finally still resets the button's pressed
                    ' state and the cursor.
                    If projectID = -1 Then
                        Exit Sub
                    End If

                    ' Editing starts only if the current project is unchanged or reloads
                    ' successfully, and BeginProjectUpdate then grants the update. Because of
                    ' AndAlso, BeginProjectUpdate is not called when the reload fails. Otherwise
                    ' CheckProject handles the project.
                    If (Not PMDesc.CurrentProject.IsProjectChanged OrElse DisplayProject(projectID)) AndAlso PMapp.BeginProjectUpdate(projectID) Then
                        EditProject()
                    Else
                        CheckProject(projectID)
                    End If
            End Select
            ' The context menu depends on edit mode, so it is rebuilt for the current selection
            ' after the mode may have changed.
            SetPMControlContextMenu(ww.RangeSelection)
        Catch ex As Exception
            HandleGeneralError(ex, True)
        Finally
            ' Mirrors the resulting mode, so a declined cancel, a refused edit or an error leaves
            ' the button showing the true state.
            btnEdit.Pressed = _editMode <> FormMode.View
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Edit and Apply, this handler catches no exception; Finally only restores the cursor.
    ''' </summary>
    Private Sub btnDelete_Activate(sender As Object, e As EventArgs) Handles btnDelete.Click
        Try
            Cursor = Cursors.WaitCursor
            Select Case PMDesc.ViewMode
                Case PMDescriptor.ViewModeE.LIST
                    DeleteProject()
                Case PMDescriptor.ViewModeE.FILTER
                    DeleteFilter()
            End Select
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnApply_Activate(sender As Object, e As EventArgs) Handles btnApply.Click
        Try
            Cursor = Cursors.WaitCursor
            Select Case PMDesc.ViewMode
                Case PMDescriptor.ViewModeE.LIST
                    ' Saving changes the edit mode, so the context menu is recomputed for the
                    ' current selection afterwards.
                    SaveProject()
                    SetPMControlContextMenu(ww.RangeSelection)
                Case PMDescriptor.ViewModeE.FILTER
                    ApplyFilter()
            End Select
        Catch ex As Exception
            HandleGeneralError(ex, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Sets toolbar visibility from the view mode. Custom-filter mode hides Add, Delete and Apply,
    ''' Add-copy and Edit appear only in list view, and the filter buttons and panel appear only in
    ''' filter view.
    ''' </summary>
    Private Sub AdjustEditButtons()
        Dim vm = PMDesc.ViewMode
        Dim isListView = vm = PMDescriptor.ViewModeE.LIST
        btnAdd.Visible = vm <> PMDescriptor.ViewModeE.CUSTFILTER
        btnAddCopy.Visible = vm = PMDescriptor.ViewModeE.LIST
        btnEdit.Visible = vm = PMDescriptor.ViewModeE.LIST
        btnDelete.Visible = vm <> PMDescriptor.ViewModeE.CUSTFILTER
        btnApply.Visible = vm <> PMDescriptor.ViewModeE.CUSTFILTER
        ' Apply starts enabled only in filter view; in list view PMControlValueChanged enables it
        ' once a control value changes.
        btnApply.Enabled = vm = PMDescriptor.ViewModeE.FILTER
        btnSetDefFilter.Visible = vm = PMDescriptor.ViewModeE.FILTER
        btnNoFilter.Visible = vm = PMDescriptor.ViewModeE.FILTER
        PanelFilter.Visible = vm = PMDescriptor.ViewModeE.FILTER

        ' The quick-search and estimate groups are touched only when their features are enabled,
        ' and are shown only in list view.
        If _enableQuickSearch Then
            MNUQuickSearch.Visible = isListView
            gbQuickSearch.Visible = isListView
        End If
        If _enableQDVEstimateFunctions Then
            gbQDV.Visible = PMDesc.ViewMode = PMDescriptor.ViewModeE.LIST
            MNUQDV.Visible = gbQDV.Visible

        End If
        ' Resource keys are built by appending the upper-cased mode name; for example, the LIST
        ' mode reads LABEL_VIEW_MODE_LIST, and with 12 grid rows the label becomes that text
        ' followed by " (12)".
        lblViewMode.Text = [String].Concat(Utility.GetResourceString([String].Concat("LABEL_VIEW_MODE_", vm.ToString().ToUpper())), " (", dgMain.RowCount.ToString(), ")")
        ' Tooltips are skipped in custom-filter mode, where those buttons are hidden.
        If vm <> PMDescriptor.ViewModeE.CUSTFILTER Then
            btnAdd.ScreenTip.Text = Utility.GetResourceString([String].Concat("BUTTON_ADD_TOOLTIP_", vm.ToString().ToUpper()))
            btnAddCopy.ScreenTip.Text = Utility.GetResourceString([String].Concat("BUTTON_ADDCOPY_TOOLTIP_", vm.ToString().ToUpper()))
            btnEdit.ScreenTip.Text = Utility.GetResourceString([String].Concat("BUTTON_EDIT_TOOLTIP_", vm.ToString().ToUpper()))
            btnDelete.ScreenTip.Text = Utility.GetResourceString([String].Concat("BUTTON_DELETE_TOOLTIP_", vm.ToString().ToUpper()))
            btnApply.ScreenTip.Text = Utility.GetResourceString([String].Concat("BUTTON_APPLY_TOOLTIP_", vm.ToString().ToUpper()))
        End If
        SwitchEditPanel()
    End Sub

    ''' <summary>
    ''' Derives the enabled state of the edit, delete and estimate actions from the user's rights on
    ''' the business unit of the built-in user-group control and from whether a loaded project is
    ''' focused in the main view.
    ''' </summary>
    Private Sub SetEditProjectPermissions()
        Dim isProjectSelected As Boolean = dgMain.FocusedRowHandle > -1 AndAlso PMDesc.CurrentProject.IsLoaded AndAlso GridControl1.FocusedView Is dgMain
        Dim BUCode As String = CStr(PMDesc.GetBuiltInUSERGROUPControl().Code)
        ' Edit stays enabled in any edit mode so it can cancel; in view mode it needs update
        ' rights and a selected project.
        btnEdit.Enabled = _editMode <> FormMode.View OrElse (PMapp.CanUpdateProject(BUCode) AndAlso isProjectSelected)
        ' Delete needs view mode, delete rights and a selected project, except in filter view,
        ' where it is enabled so filters can be deleted.
        btnDelete.Enabled = (_editMode = FormMode.View AndAlso PMapp.CanDeleteProject(BUCode) AndAlso isProjectSelected) _
            OrElse PMDesc.ViewMode = PMDescriptor.ViewModeE.FILTER

        ' Inserting a project version requires the UCC flag, a selection, all-branch access or
        ' project-admin rights, and an active project.
        MNUInsertProjectVersion.Enabled = (PMapp.UCCEnabled AndAlso isProjectSelected AndAlso
                     (PMapp.CurrentUser.HasAllBranchAccess OrElse PMDesc.CurrentProject.CurrentUserIsProjectAdmin) AndAlso
                      PMDesc.CurrentProject.isactive)
        MNUQDV.Enabled = MNUQDV.Visible AndAlso _editMode = FormMode.View AndAlso
        ProjectPermissionGranted(PMDesc.MainTableName, PMListPermission.Create_New_Project_or_Estimate, BUCode) AndAlso dgMain.FocusedRowHandle > -1 AndAlso PMDesc.CurrentProject.IsLoaded
        ' Create and Open depend on the project's stored estimate path: an empty path enables
        ' Create, any other value enables Open and the delete-link action.
        btnCreateEstimate.Enabled = MNUQDV.Enabled AndAlso String.IsNullOrEmpty(PMDesc.CurrentProject.lastqdvpath)
        btnOpenEstimate.Enabled = MNUQDV.Enabled AndAlso Not btnCreateEstimate.Enabled
        btnLinkToEstimate.Enabled = MNUQDV.Enabled
        btnDeleteLinkOrEstimate.Enabled = btnOpenEstimate.Enabled
        gbQDV.Visible = MNUQDV.Visible
        ' The menu icon follows the enabled action, preferring Create, and is cleared when neither
        ' applies.
        If btnCreateEstimate.Enabled OrElse btnOpenEstimate.Enabled Then
            MNUQDV.DefaultSmallImage = If(btnCreateEstimate.Enabled, btnCreateEstimate.DefaultSmallImage, btnOpenEstimate.DefaultSmallImage)
        Else
            MNUQDV.DefaultSmallImage = Nothing
        End If

        BTNEUCC.Enabled = PMapp.UCCEnabled AndAlso PMapp.BUPermissionGranted(PMWorkbookPermission.CreateNewStandardWB)
    End Sub
    Private Sub InitializeGrid()
        ' The column array must be filled for the main table before the grid is initialised from
        ' it.
        FillProjectGridColumns(ArrayQUO, PMDesc.MainTableName)
        InitializeProjectGrid(dgMain, ArrayQUO, True)
    End Sub

    Private Sub timerBalanceData_Tick(sender As Object, e As EventArgs) Handles timerBalanceData.Tick
        Try
            ProMoPlus.Common.CommonUtility.WriteToLog("timerBalanceData")
            ' Stopping on the first tick makes the timer one-shot, so each Start leads to a single
            ' deferred update.
            timerBalanceData.Stop()
            UpdateProjectBalanceData()
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the cached all-rows array and the displayed flag, so the next update pastes all rows
    ''' again without reusing old data.
    ''' </summary>
    Private Sub ResetBalanceData()
        projectAllData = Nothing
        _balanceAllDisplayed = False
        UpdateProjectBalanceData()
    End Sub

    ''' <summary>
    ''' Pastes balance data for the selected grid rows, or for every row when nothing is selected;
    ''' the all-rows paste reuses projectAllData when it is already set.
    ''' </summary>
    Private Sub UpdateProjectBalanceData()

        Dim vData As Object(,) = Nothing
        Dim dv As DataView = Utility.GetDataTableOfSelectedRows(dgMain)
        If dv.Count = 0 Then
            ' With nothing selected and all rows already shown, the paste would repeat, so it is
            ' skipped.
            If _balanceAllDisplayed Then Return
            dv = CType(dgMain.DataSource, DataView)
            vData = projectAllData
            _balanceAllDisplayed = True
        Else
            _balanceAllDisplayed = False
        End If
        PMDesc.PasteProjectBalanceData(dv, vData)
        ' Keeps the array used for the first all-rows paste as the cache; a selected-rows paste
        ' never changes it.
        If _balanceAllDisplayed AndAlso projectAllData Is Nothing Then
            projectAllData = vData
        End If
    End Sub

    Private Sub bindMgr_CurrentChanged(sender As Object, e As EventArgs)
        OnCurrentRowChanged()
    End Sub

    ''' <summary>
    ''' In custom-filter mode, a key released with Shift held defers the balance update through the
    ''' timer rather than pasting on every step of the selection.
    ''' </summary>
    Private Sub dgMain_KeyUp(sender As Object, e As KeyEventArgs) Handles dgMain.KeyUp
        If PMDesc.ViewMode = PMDescriptor.ViewModeE.CUSTFILTER Then
            If e.Shift Then
                timerBalanceData.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Behaviour depends on the view mode: a double-click starts editing in list view, a left press
    ''' cancels a pending balance update in custom-filter mode, and in the other modes a click on a
    ''' hyperlink cell opens its URL.
    ''' </summary>
    Private Sub dgMain_MouseDown(sender As Object, e As MouseEventArgs) Handles dgMain.MouseDown
        Try
            If PMDesc.ViewMode = PMDescriptor.ViewModeE.LIST AndAlso btnEdit.Enabled AndAlso e.Button = MouseButtons.Left AndAlso e.Clicks = 2 AndAlso _editMode = FormMode.View Then
                Dim info As GridHitInfo = dgMain.CalcHitInfo(e.Location)
                ' Only a double-click on the row outside its cells starts editing, which leaves
                ' double-clicks on cells to the grid.
                If info.InRow AndAlso Not info.InRowCell Then
                    btnEdit_Activate(Nothing, Nothing)
                End If
            ElseIf PMDesc.ViewMode = PMDescriptor.ViewModeE.CUSTFILTER Then
                If e.Button = MouseButtons.Left Then
                    timerBalanceData.Stop()
                End If
            Else
                Dim info As GridHitInfo = dgMain.CalcHitInfo(e.Location)
                If info.InRowCell Then
                    Dim col As GridColumn = info.Column
                    ' The field name is an alias; the resolved column descriptor decides whether
                    ' the cell is a hyperlink, and an empty ColumnId skips it.
                    Dim pmc = PMDesc.GetPMColumnNameByAlias(info.Column.FieldName)
                    If Not [String].IsNullOrEmpty(pmc.ColumnId) AndAlso pmc.IsHyperlink Then
                        Try
                            Cursor = Cursors.WaitCursor
                            ' Reads the clicked row's value at the column's visible index and
                            ' opens it as a URL.
                            OpenURL(CStr(GridExtensions.Item(dgMain, info.RowHandle, col.VisibleIndex)))
                        Finally
                            Cursor = Cursors.Default
                        End Try
                    End If

                End If
            End If
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True)
        End Try
    End Sub

    Private Sub dgMain_MouseUp(sender As Object, e As MouseEventArgs) Handles dgMain.MouseUp
        Try
            If PMDesc.ViewMode = PMDescriptor.ViewModeE.CUSTFILTER AndAlso e.Button = MouseButtons.Left Then
                ' A multi-cell selection defers the paste to the timer; a single-cell click pastes
                ' at once unless all rows are already shown.
                If dgMain.GetSelectedCells().Count > 1 Then
                    timerBalanceData.Start()
                Else
                    If _balanceAllDisplayed Then Return
                    UpdateProjectBalanceData()
                End If
            End If
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True)
        End Try
    End Sub

#End Region

#Region "Sheet view events"

    Private Sub SplitContTop_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles SplitContTop.SplitterMoved
        Try
            If _formState <> FormState.Ready Then Return
            ' Limits the lower panel to the current view's height plus 10 pixels; past that, the
            ' splitter is moved to leave the view height plus a 5-pixel margin. Example: container
            ' 800, view 200 and splitter width 4 give a distance of 800-200-4-5 = 591.
            If SplitContTop.Panel2.Height > PMDesc.ViewHeight(PMDesc.ViewMode) + 10 Then
                SplitContTop.SplitterDistance = CInt(SplitContTop.Height - PMDesc.ViewHeight(PMDesc.ViewMode) - SplitContTop.SplitterWidth - 5)
            End If
            ResizeControls()
        Catch
        End Try
    End Sub
    Private Sub ww_RangeSelectionChanging(sender As System.Object, e As SpreadsheetGear.Windows.Forms.RangeSelectionChangingEventArgs) Handles ww.RangeSelectionChanging
        Try
            ' The menu is set for the range about to be selected; in custom-filter mode the change
            ' is then cancelled, so the sheet selection stays fixed.
            SetPMControlContextMenu(e.RangeSelection)
            If PMDesc.ViewMode = PMDescriptor.ViewModeE.CUSTFILTER Then
                e.Cancel = True
            End If
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub
    'to check context menu while click on spreadsheet zone
    Private Sub SetPMControlContextMenu(rng As IRange)
        Dim pmc As PMControl = PMDesc.GetPMControl(rng)
        'to enable context menu with all modification propaerties to basic project builders
        ww.ContextMenuStrip = If(ww.EnabledEditMode AndAlso pmc IsNot Nothing AndAlso pmc.Enabled AndAlso (Not pmc.IsBuiltInControl),
                                 ContextMenuStrip1, Nothing)
        If ww.ContextMenuStrip IsNot Nothing Then
            OpenListToolStripMenuItem.Visible = (pmc.TableName <> PMDesc.MainTableName)
            UserAccessToolStripMenuItem.Visible = PMapp.UCCEnabled AndAlso pmc.Type = PMControlType.UCC_ACCESS_BUTTON
        Else
            ' Outside edit mode, non-built-in controls get the second menu with the same
            ' visibility rules; any other case keeps no menu.
            If ww.EnabledEditMode = False AndAlso pmc IsNot Nothing AndAlso Not pmc.IsBuiltInControl Then
                'to enable open list reference while table is not publish
                ww.ContextMenuStrip = ContextMenuStrip2
                OpenListToolStripMenuItem2.Visible = (pmc.TableName <> PMDesc.MainTableName)
                UserAccessToolStripMenuItem2.Visible = PMapp.UCCEnabled AndAlso pmc.Type = PMControlType.UCC_ACCESS_BUTTON
            End If
        End If
    End Sub

    Private Sub ww_ScrollPositionChanged(sender As System.Object, e As SpreadsheetGear.Windows.Forms.ScrollPositionChangedEventArgs) Handles ww.ScrollPositionChanged
        Try
            'due to spreadsheetgear behaviour we have to clean current control value when currenet selection in out of current control value selection
            ww.MyControlLostFocus(Nothing, Nothing)
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub
#End Region


#Region "Top menu events (including subsequent events)"

    Private Sub MnuLang_Activate(sender As System.Object, e As System.EventArgs) Handles ButtonILEnglish.Click, ButtonILFrench.Click
        Try
            ' The interface language buttons act as a radio group: all are released, then the
            ' clicked one is pressed.
            ButtonILEnglish.Pressed = False
            ButtonILFrench.Pressed = False
            CType(sender, Elegant.Ui.ToggleButton).Pressed = True

            Dim lang = CStr(CType(sender, Elegant.Ui.ToggleButton).Tag)
            ' The Tag holds the interface language, and its first two characters become the
            ' application language.
            Dim pmlang As String = CStr(CType(sender, Elegant.Ui.ToggleButton).Tag).Substring(0, 2)
            ' Settings are saved, and the restart message shown, only when either value differs
            ' from the stored one.
            If lang <> UserSettings.Language Or pmlang <> UserSettings.PMappLanguage Then
                UserSettings.Language = lang
                UserSettings.PMappLanguage = pmlang
                PMapp.SaveUserSettings()
                MessageBox.Show(R.AppRestartNeeded, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' The template language buttons form their own radio group and change only the application
    ''' language, leaving the interface language as it is.
    ''' </summary>
    Private Sub MTemplateLang_Activate(sender As System.Object, e As System.EventArgs) Handles ButtonTLDutch.Click, ButtonTLGerman.Click,
                                       ButtonTLChinese.Click, ButtonTLEnglish.Click, ButtonTLFrench.Click, ButtonTLItalien.Click, ButtonTLPortugese.Click,
                                       ButtonTLSpanish.Click
        Try
            Dim btns() As ToggleButton = {ButtonTLEnglish, ButtonTLFrench, ButtonTLSpanish, ButtonTLDutch, ButtonTLItalien,
                ButtonTLGerman, ButtonTLPortugese, ButtonTLChinese}
            For Each btn As ToggleButton In btns
                btn.Pressed = False
            Next
            CType(sender, Elegant.Ui.ToggleButton).Pressed = True
            Dim pmlang As String = CStr(CType(sender, Elegant.Ui.ToggleButton).Tag)
            If pmlang <> UserSettings.PMappLanguage Then
                UserSettings.PMappLanguage = CStr(CType(sender, Elegant.Ui.ToggleButton).Tag)
                PMapp.SaveUserSettings()
                MessageBox.Show(R.AppRestartNeeded, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub

#End Region

    Private Sub UpgradeAppAndCustomization(Optional ByVal restartPMCustomizationUpdate As Boolean = False)

        Dim restartAfterUpdate As Boolean
        Dim restartPromopluNeeded As Boolean
        Dim updatestatus As Boolean
        ' Entries are checked in order: customization (id 1003) against the company version, then
        ' the installer (id 1002) against the application version.
        Dim ar As String() = {"PMCUSTOMIZATION", "INSTALLPM"}
        Dim id As Integer() = {1003, 1002}
        Dim lversion As String() = {PMapp.GetCompanyPMVersion(), PMApplication.VersionComplete}

        For i As Integer = 0 To ar.Length - 1
            Dim availver As String = CStr(PMapp.ConMgr.ExecuteScalar("select version from upgrade where id = " & id(i), Nothing))
            ' A missing row returns Nothing and skips that entry.
            If availver IsNot Nothing Then
                Dim avMajorMinorVersion As Double, avBuildVersion As Integer, cMajorMinorVer As Double, cBuildVersion As Integer
                parseVersionNumbers(availver, avMajorMinorVersion, avBuildVersion)
                parseVersionNumbers(lversion(i), cMajorMinorVer, cBuildVersion)
                WriteToLog(String.Format("    AppAutoUpdate [{0}], available version: {1}, current version: {2}", ar(i), availver, lversion(i)))
                ' Compares major.minor as a number first, then the build. Example: local 5.2.10
                ' and available 5.2.12 give 5.2 = 5.2 and 10 < 12, so the upgrade is loaded.
                If cMajorMinorVer < avMajorMinorVersion OrElse (cMajorMinorVer = avMajorMinorVersion AndAlso cBuildVersion < avBuildVersion) Then
                    restartAfterUpdate = True
                    Dim remoteLink As String = CStr(PMapp.ConMgr.ExecuteScalar("select remotelink from upgrade where id = " & id(i), Nothing))
                    Dim isCustomization As Boolean = ar(i) = "PMCUSTOMIZATION"
                    ' Downloads to a temp file whose extension and prefix depend on the entry:
                    ' .zip for customization, .exe for the installer.
                    Dim destination As String = LorsaTro.Common.CommonUtility.GetQdvTempFileName(If(isCustomization, ".zip", ".exe"), "QDVTempFiles", If(isCustomization, "PMCustomization_", "INSTALLPM_"), False)
                    ' ApplyUpgrades runs only after LoadUpgrade succeeds; a failure stops the
                    ' loop, so no later entry is tried.
                    updatestatus = LoadUpgrade(id(i), ar(i), remoteLink, destination, lversion(i), availver) AndAlso ApplyUpgrades(ar(i), destination)
                    If Not updatestatus Then
                        Exit For
                    Else
                        If ar(i) <> "INSTALLPM" Then
                            _PMCustomizationIsInstalled = True
                        Else
                            restartPromopluNeeded = True
                        End If
                    End If
                End If
            End If
        Next

        If restartAfterUpdate Then
            ' Exits the application after an installer upgrade, after a failed upgrade, or when
            ' the caller asks for it; a successful customization-only upgrade continues running.
            If restartPromopluNeeded OrElse Not updatestatus OrElse restartPMCustomizationUpdate Then
                WriteToLog("    RestartAfterUpdate")
                Application.Exit()
                End
            End If
        End If
        ' Reloads the descriptor whenever the customization flag is set, whether this run set it
        ' or it was already set.
        If _PMCustomizationIsInstalled Then PMapp.InitializePMDescriptor(False)

    End Sub

    ''' <summary>
    ''' The pattern matches any string with at least two dots, and the split is made at the last
    ''' one: "5.2.10" gives 5.2 and 10, while "5.2" gives 5.2 and build 0. Invariant culture keeps
    ''' "." as the decimal separator under any user locale.
    ''' </summary>
    Private Sub parseVersionNumbers(completeVersion As String, ByRef majorMinorVerNo As Double, ByRef buildVerNo As Integer)
        If completeVersion Like "*.*.*" Then
            majorMinorVerNo = Convert.ToDouble(completeVersion.Substring(0, completeVersion.LastIndexOf(".")), CultureInfo.InvariantCulture)
            buildVerNo = Integer.Parse(completeVersion.Substring(completeVersion.LastIndexOf(".") + 1))
        Else
            majorMinorVerNo = Convert.ToDouble(completeVersion, CultureInfo.InvariantCulture)
            buildVerNo = 0
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables every admin control in the array together; when enabling, MNUSetEEP then
    ''' follows PMapp.UCCEnabled rather than the argument.
    ''' </summary>
    Private Sub SetAdminMenu(enabled As Boolean)
        Dim ar As System.Windows.Forms.Control() = {MNUConfiguration,
            MNUReports,
            MNUInstallCustomization,
            Panel8,
            SeparatorLicense,
            MNUSetEEP,
            Label13,
            Label14}
        For Each r As System.Windows.Forms.Control In ar
            r.Enabled = enabled
        Next
        If enabled Then
            MNUSetEEP.Enabled = PMapp.UCCEnabled
        End If
    End Sub

End Class

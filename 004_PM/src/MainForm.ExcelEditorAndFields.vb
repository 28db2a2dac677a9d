' Supports the main form's project sheet and grid. It moves between cell-bound PMControls by
' TabIndex, checks and periodically refreshes a project's editing state, and feeds values from
' lists or the tree view into the selected range. It also opens the workbook editor, creates new
' project versions and rebuilds the project grid's column descriptors. After the editor saves, its
' returned field values are written into the current grid row (through bindMgr) and into the
' matching detail controls. Most paths are gated on _editMode or PMDesc.ViewMode, and the shared
' state they rely on is the current binding row and PMDesc.CurrentProject.
Imports Elegant.Ui
Imports ProMoPlus.Apps
Imports UCCService
Imports CubicOrange.Windows.Forms.ActiveDirectory
Imports LorsaTro.Data
Imports SpreadsheetGear
Imports LorsaTro.Common
Imports System.Windows.Forms
Imports LorsaTro.ManagementBridge
Imports ProMoPlus.Common
Imports Common = ProMoPlus.Common
Imports ProMoPlus_API
Imports System.IO
Imports Stimulsoft.Base
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Components
Imports IdentityModel.OidcClient
Imports LorsaTro.Oidc


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IPMControlValue, ISavingProjectClient


    ''' <summary>
    ''' Moves activation to the neighbouring control by TabIndex and wraps around at either end.
    ''' Only controls bound to a cell with a non-negative row and column are candidates, and the
    ''' current control is always excluded. Example: eligible TabIndexes 1, 4 and 7 with the current
    ''' control at 7. Going forward, nothing is above 7, so the wrap query picks 1. Going backward
    ''' from 1, the wrap picks 7. If the active cell has no control, nothing happens.
    ''' </summary>
    Private Sub TabToNextPMControl(forward As Boolean)
        Dim currentPMCtl As PMControl = PMDesc.GetPMControl(ww.ActiveCell)
        If currentPMCtl IsNot Nothing Then
            Dim newPMCtl As PMControl = Nothing
            ' Runs the lost-focus handler first so the value being edited in the current control
            ' is committed before another cell is activated.
            ww.MyControlLostFocus(Nothing, Nothing) 'force control value update
            If forward Then
                ' The comparison is strict, so another control with the same TabIndex as the
                ' current one is skipped here and can only be reached through the wrap query.
                newPMCtl = (From c As PMControl In PMDesc.PMcontrols.Values
                            Where c.TabIndex > currentPMCtl.TabIndex AndAlso Not c Is currentPMCtl AndAlso c.Cell IsNot Nothing AndAlso c.Cell.Row >= 0 AndAlso c.Cell.Column >= 0
                            Order By c.TabIndex
                            ).FirstOrDefault()
                ' The wrap query still excludes the current control, so with a single eligible
                ' control newPMCtl stays Nothing and the selection does not move.
                If newPMCtl Is Nothing Then
                    'jump to the first control
                    newPMCtl = (From c In PMDesc.PMcontrols.Values
                                Where Not c Is currentPMCtl AndAlso
                                      c.Cell IsNot Nothing AndAlso
                                      c.Cell.Row >= 0 AndAlso c.Cell.Column >= 0
                                Order By c.TabIndex
                                ).FirstOrDefault()
                End If
            Else
                newPMCtl = (From c In PMDesc.PMcontrols.Values
                            Where c.TabIndex < currentPMCtl.TabIndex AndAlso Not c Is currentPMCtl AndAlso c.Cell IsNot Nothing AndAlso c.Cell.Row >= 0 AndAlso c.Cell.Column >= 0
                            Order By c.TabIndex Descending
                            ).FirstOrDefault()
                If newPMCtl Is Nothing Then
                    'jump to the last control
                    newPMCtl = (From c In PMDesc.PMcontrols.Values
                                Where Not c Is currentPMCtl AndAlso
                                      c.Cell IsNot Nothing AndAlso
                                      c.Cell.Row >= 0 AndAlso c.Cell.Column >= 0
                                Order By c.TabIndex Descending
                                ).FirstOrDefault()
                End If
            End If
            If newPMCtl IsNot Nothing Then
                newPMCtl.Cell.Activate() 'go to the next non-blank control
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queries the project's state through ByRef outputs and shows one message for the first
    ''' condition that applies, checked in this order: missing, inactive, being edited. It reports
    ''' only through message boxes and returns nothing to the caller.
    ''' </summary>
    Private Sub CheckProject(projectID As Integer)
        Dim exists As Boolean
        Dim isActive As Boolean
        Dim isBeingEdited As Boolean
        Dim editingUser As String = ""
        Dim editingDate As DateTime
        PMApp.CheckProject(projectID, exists, isActive, isBeingEdited, editingUser, editingDate)
        If Not exists Then
            MessageBox.Show(My.Resources.MsgBox_ProjectNotExists)
            Return
        End If
        If Not isActive Then
            MessageBox.Show(My.Resources.MsgBoxProjectIsNotActiveAnymore)
            Return
        End If
        If isBeingEdited Then
            MessageBox.Show(String.Format(My.Resources.MsgBoxProjectIsBeingEditedBy, editingUser), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped before the update call so ticks cannot overlap while the call runs. It
    ''' is restarted only while the form is still in Update mode, and only after the call succeeds,
    ''' so an exception or a mode change ends the refresh cycle.
    ''' </summary>
    Private Sub _timerEditing_Tick(sender As Object, e As EventArgs) Handles _timerEditing.Tick
        Try
            _timerEditing.Stop()
            If _editMode = FormMode.Update Then
                PMApp.UpdateProjectUpdate(CurrentProjectID)
                _timerEditing.Start()
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a list value only in Update or Insert mode, or when the descriptor is in Order view.
    ''' PMDesc must then confirm that the selected range can take a value from that list. parentId
    ''' takes part only in that check.
    ''' </summary>
    Private Sub AddPMControlValue(listTableName As String, id As Integer, number As String, parentId As Integer, listTable As ListTable) Implements IPMControlValue.AddPMControlValue
        If _editMode = FormMode.Update OrElse _editMode = FormMode.Insert OrElse PMDesc.ViewMode = PMDescriptor.ViewModeE.Order Then
            If PMDesc.CanPMControlReceiveValue(listTableName, number, parentId, Nothing, ww.RangeSelection) Then
                PMDesc.AddPMControlValue(ww.RangeSelection, id, number, 0, listTable)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The string-id overload uses the same mode gate but has no CanPMControlReceiveValue check, so
    ''' id and text go straight to the selected range.
    ''' </summary>
    Private Sub AddPMControlValue(listTableName As String, id As String, text As String, listTable As ListTable) Implements IPMControlValue.AddPMControlValue
        If _editMode = FormMode.Update OrElse _editMode = FormMode.Insert OrElse PMDesc.ViewMode = PMDescriptor.ViewModeE.Order Then
            PMDesc.AddPMControlValue(ww.RangeSelection, id, text)
        End If
    End Sub

    ''' <summary>
    ''' Switches to Proposal view before PMDesc.CurrentProject is read, so the editor opens on the
    ''' project as seen in that view. The wait cursor is reset in Finally even if opening fails.
    ''' </summary>
    Private Sub BTNEUCC_Activate(sender As Object, e As EventArgs) Handles BTNEUCC.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            If PMDesc.ViewMode <> PMDescriptor.ViewModeE.Proposal Then
                SwitchMode(PMDescriptor.ViewModeE.Proposal)
            End If
            OpenExcelEditor(PMDesc.CurrentProject)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub ww_TreeViewKeyUp(sender As Object, e As KeyEventArgs) Handles ww.TreeViewKeyUp
        Try
            ' Delete removes a node only when UCC is enabled and EnabledEditMode is set.
            ' RemoveSelectedNode still refuses internal items.
            If PMApp.UCCEnabled AndAlso ww.EnabledEditMode AndAlso e.KeyCode = Keys.Delete Then
                RemoveSelectedNode(CType(sender, TreeView))
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' A drop onto the tree is handled like any other change to the control's value.
    ''' </summary>
    Private Sub ww_TreeViewDragDrop(sender As Object, e As DragEventArgs, PMctl As PMControl) Handles ww.TreeViewDragDrop
        PMControlValueChanged(PMctl)
    End Sub

    ''' <summary>
    ''' The remove menu item is enabled only for nodes that are not internal items. The node Name
    ''' must parse as an integer, otherwise CInt throws here, and this handler has no Try.
    ''' </summary>
    Private Sub ww_TreeViewAfterSelect(rng As IRange, sender As Object, e As TreeViewEventArgs) Handles ww.TreeViewAfterSelect
        Dim tw As TreeView = CType(sender, TreeView)
        Dim pmctl As PMControl = PMDesc.GetPMControl(ww.ActiveCell)
        If tw.SelectedNode IsNot Nothing AndAlso pmctl IsNot Nothing Then
            Dim buId As String = tw.SelectedNode.Name
            RemoveSelectedItemToolStripMenuItem.Enabled = Not TreeViewUtility.IsInternalTreeItem(CInt(buId))
        End If
    End Sub

    ''' <summary>
    ''' Runs only for a loaded project. The order of steps is: check whether a calculation workbook
    ''' exists, load the UCC project, validate, seed the return fields, configure the editor, load
    ''' any stored workbooks into the editor's project directory, then close the connection and show
    ''' the modal dialog. If validation fails, the method returns early and the Using block still
    ''' disposes the connection.
    ''' </summary>
    Private Sub OpenExcelEditor(PMproj As PMProject)
        If PMproj.IsLoaded Then
            Dim uccMgr As UCC = PMApp.UCC
            Using conMgr As ConnectionManager = MasterConMgr
                conMgr.OpenConnection()
                ' Computed before LoadCurrentProject. It is True when no calculation workbook is
                ' stored for this id, and in that case the LoadAllWorkbooks step below is skipped.
                Dim forCreation As Boolean = Not uccMgr.CalculationWorkbookExists(PMproj.id)
                uccMgr.LoadCurrentProject()
                If Not ValidateUCCData() Then
                    Return
                End If
                Dim returnFields As New Dictionary(Of String, Object)
                For Each fieldName As String In PMDesc.ProjectReturnFields
                    ' Each configured return field starts out as Nothing so the editor can fill in
                    ' values. Afterwards only non-Nothing entries are copied back. Dictionary.Add
                    ' throws if ProjectReturnFields contains a duplicate name.
                    returnFields.Add(fieldName, Nothing)
                Next
                uccMgr.ProjectReturnFields = returnFields
                Using editor As New Excel_Editor(PMproj.id, uccMgr, PMApp.MasterCalcWbkFileName, PMApp.MasterInputWbkFileName)
                    editor.Name_Of_Current_User = uccMgr.GetChangeUserName()
                    editor.Project_Unique_ID = PMproj.projectid.ToString()
                    editor.Root_Temp_Directory = "UCC"
                    editor.For_Creation = forCreation
                    editor.Currencies = uccMgr.GetCurrencies()
                    editor.Caller_Is_UCC_admin = PMApp.CurrentUser.HasAllBranchAccess
                    editor.UserBranchAccessList = PMApp.CurrentUser.CanUpdateWorkbookBUCodeList
                    editor.Caller_Is_A_Project_Admin = PMproj.CurrentUserIsProjectAdmin
                    If Not forCreation Then
                        uccMgr.LoadAllWorkbooks(PMproj.id, editor.GetProjectDir(), True)
                    End If
                    ' The connection is closed before ShowDialog, so no connection is held open
                    ' while the user works in the modal editor.
                    conMgr.CloseConnection(False)
                    editor.ShowDialog()
                    ' Returned fields are applied to the grid row and the detail controls only
                    ' when the calculation workbook was saved. Cancelling the editor leaves both
                    ' unchanged.
                    If editor.IsCalculationWorkbookSaved Then
                        UpdateGridProjectReturnFields(CType(uccMgr.ProjectReturnFields, Dictionary(Of String, Object)))
                        UpdateDetailProjectReturnFields(CType(uccMgr.ProjectReturnFields, Dictionary(Of String, Object)))
                    End If
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, with No as the default, then inserts the new version inside a
    ''' transaction and commits it before reloading. After ReLoadData it toggles the master-row
    ''' expansion of the focused grid row. The final message takes the number from the project
    ''' captured before the reload but reads projectver from PMDesc.CurrentProject afterwards.
    ''' </summary>
    Private Sub CreateNewProjectVersion(sender As Object, e As CommandExecutedEventArgs)
        Try
            If PMDesc.ViewMode <> PMDescriptor.ViewModeE.Proposal Then
                SwitchMode(PMDescriptor.ViewModeE.Proposal)
            End If
            Dim pmproj As PMProject = PMDesc.CurrentProject
            If Not pmproj.IsLoaded Then
                Return
            End If
            If MessageBox.Show(String.Format(My.Resources.MsgBox_CreateNewProjectVersion, pmproj.number), My.Resources.NewProjectVersion, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                Me.Cursor = Cursors.WaitCursor
                Using conMgr As ConnectionManager = MasterConMgr
                    conMgr.OpenConnection()
                    Dim view As DevExpress.XtraGrid.Views.Grid.GridView
                    Dim rowHandle As Integer
                    ' If InsertNewProjectVersion throws, Commit is skipped, the transaction is
                    ' disposed uncommitted, and the general error handler runs without a reload.
                    Using trans As System.Data.Common.DbTransaction = conMgr.BeginTransaction()
                        PMApp.InsertNewProjectVersion(pmproj.projectid, -1, trans)
                        trans.Commit()
                    End Using
                    ReLoadData(True)
                    view = CType(GridControl1.FocusedView, DevExpress.XtraGrid.Views.Grid.GridView)
                    rowHandle = view.FocusedRowHandle
                    ' Toggles rather than sets the expansion, so an already expanded row
                    ' collapses.
                    view.SetMasterRowExpanded(rowHandle, Not view.GetMasterRowExpanded(rowHandle))
                End Using
                MessageBox.Show(String.Format(My.Resources.MsgBox_NewProjectVersionCreated, pmproj.number, CommonUtility.GetSpreadsheetLetters(PMDesc.CurrentProject.projectver)), "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Internal tree items are never removed. In Update mode, if the query finds a matching
    ''' eucc_projects_bu row for this BU and project, the user must confirm. Otherwise, including in
    ''' Insert mode, the node is removed without asking.
    ''' </summary>
    Private Sub RemoveSelectedNode(tw As TreeView)
        Dim pmctl As PMControl = PMDesc.GetPMControl(ww.ActiveCell)
        Dim remove As Boolean
        If tw.SelectedNode IsNot Nothing AndAlso pmctl IsNot Nothing Then
            Dim buId As String = tw.SelectedNode.Name
            If Not TreeViewUtility.IsInternalTreeItem(buId) Then
                If _editMode = FormMode.Update AndAlso
                    MasterConMgr.ExecuteScalar("select id from eucc_projects_bu where bu_id = " & CInt(buId).ToString() & " and inputworkbook <> 0x and pid = " & CurrentProjectID.ToString) IsNot Nothing Then
                    remove = MessageBox.Show(My.Resources.MsgBoxRemoveBUAndWorkbook, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
                Else
                    remove = True
                End If

                If remove Then
                    'remove the selected node
                    tw.SelectedNode.Remove()
                    'save the current tree view for the TreeView PMControl receiving values from UCC
                    MyWorkbookView.SaveTree(tw, pmctl)
                    ' Raised after SaveTree, so the change handler runs once the stored tree no
                    ' longer contains the node.
                    Me.PMControlValueChanged(pmctl)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The confirmation defaults to No. Cancelling the input box yields an empty string, which
    ''' takes the same rejection path as an empty entry. Errors are shown as a plain message rather
    ''' than going through the general handler.
    ''' </summary>
    Private Sub MNUSetEEP_Click(sender As Object, e As EventArgs) Handles MNUSetEEP.Click
        Try
            If MessageBox.Show("You will NOT be able to open any already saved workbooks after password change. Are you sure you want to continue?", "Excel Editor password change", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                Dim password As String = InputBox("Excel Editor password: ", "Excel Editor", "", -1, -1)
                If Not String.IsNullOrEmpty(password) Then
                    Me.Cursor = Cursors.WaitCursor
                    PMApp.SetEEP(password)
                    MessageBox.Show("Your Excel Editor password has been successfully saved.", "Excel Editor password", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("The Excel Editor password cannot be empty.", "Excel Editor password", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "ProMo+")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Enabled and Visible are always set together. Passing hideControl False shows and enables the
    ''' control.
    ''' </summary>
    Private Sub HideSBControl(btn As System.Windows.Forms.Control, Optional hideControl As Boolean = True)
        btn.Enabled = Not hideControl
        btn.Visible = Not hideControl
    End Sub

    ''' <summary>
    ''' EndCurrentEdit commits any pending edit on the bound row before the returned values are
    ''' written. Only non-Nothing values are written, and only to columns that have a ColumnId and
    ''' whose alias exists in the table. BeginUpdate and EndUpdate bracket the writes, and EndUpdate
    ''' runs in Finally.
    ''' </summary>
    Private Sub UpdateGridProjectReturnFields(projectFields As Dictionary(Of String, Object))
        dgMain.BeginUpdate()
        Try
            bindMgr.EndCurrentEdit()
            Dim drv As DataRowView = bindMgr.Current
            Dim tbl As DataTable = drv.DataView.Table
            For Each kv As KeyValuePair(Of String, Object) In projectFields
                If kv.Value IsNot Nothing Then
                    Dim pmcol As PMColumn = PMDesc.GetPMColumn(kv.Key)
                    If pmcol.ColumnId IsNot Nothing AndAlso tbl.Columns.Contains(pmcol.ColumnAlias) Then
                        drv.Item(pmcol.ColumnAlias) = kv.Value
                    End If
                End If
            Next

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex)
        Finally
            dgMain.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Each returned field is matched to the Proposal-view control for that column name. Fields
    ''' without a matching control, or with a Nothing value, are skipped. The grid is not touched
    ''' here.
    ''' </summary>
    Private Sub UpdateDetailProjectReturnFields(projectFields As Dictionary(Of String, Object))
        ww.BeginUpdate()
        Try
            For Each kv As KeyValuePair(Of String, Object) In projectFields
                If kv.Value IsNot Nothing Then
                    Dim pmctl As PMControl = PMDesc.GetPMControldByColumnName(kv.Key, PMDescriptor.ViewModeE.Proposal)
                    If pmctl IsNot Nothing Then
                        pmctl.AddValue(kv.Value, kv.Value, False, True)
                    End If
                End If
            Next
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex)
        Finally
            ww.EndUpdate()
        End Try
    End Sub

    'Get all values for visible controls of the current PM View
    Private Sub UpdateProjectFields()
        ' Copies every visible Proposal-view control value into the current binding row, then the
        ' main project fields, then refreshes the series values.
        Try
            'update all values in the DataRow of visible controls
            bindMgr.EndCurrentEdit()
            Dim drv As DataRowView = bindMgr.Current
            Dim tbl As DataTable = drv.DataView.Table
            For Each ctl As PMControl In PMDesc.ViewControlList(PMDescriptor.ViewModeE.Proposal, True)
                Dim pmcol As PMColumn = ctl.PMColumn
                If pmcol.ColumnId IsNot Nothing AndAlso tbl.Columns.Contains(pmcol.ColumnAlias) Then
                    ' Nothing is stored as DBNull because a DataRow does not accept Nothing for
                    ' value-type columns.
                    drv.Item(pmcol.ColumnAlias) = If(ctl.Value, DBNull.Value)
                End If
            Next
            'update main fields in the DataRow:
            ' id, create_uid and change_uid will NOT be updated as they do not change
            Dim pmproj As PMProject = PMDesc.CurrentProject
            ' Only internal columns of the main table whose alias exists are considered, and only
            ' the listed column names are written. lastchguser is taken from the current user at
            ' this moment, not from the project object.
            For Each pmcol As PMColumn In PMDesc.PMInternalColumns.Values
                If pmcol.TableName = PMDesc.MainTableName AndAlso
                    tbl.Columns.Contains(pmcol.ColumnAlias) Then
                    Select Case pmcol.ColumnName
                        Case "number"
                            drv.Item(pmcol.ColumnAlias) = pmproj.number
                        Case ListCols.lastchgdate
                            drv.Item(pmcol.ColumnAlias) = pmproj.lastchgdate
                        Case ListCols.lastchguser
                            drv.Item(pmcol.ColumnAlias) = PMApp.GetChangeUserName()
                        Case "projectver_letter"
                            ' The numeric project version is stored as spreadsheet-style letters
                            ' in the projectver_letter column.
                            drv.Item(pmcol.ColumnAlias) = GetSpreadsheetLetters(pmproj.projectver)
                        Case "lastqdvpath"
                            drv.Item(pmcol.ColumnAlias) = pmproj.lastqdvpath
                    End Select
                End If
            Next

            'Update the series identifier
            'Note: we use a dataview and not the dgView itself to update the value on the focused row
            PMDesc.UpdateSerieValues(tbl, drv.Row)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The path is written only if the lastqdvpath alias exists in the bound table; otherwise the
    ''' call changes nothing. Errors go to the general handler.
    ''' </summary>
    Private Sub UpdateEstimatePath(estimatePath As String)
        Try
            'update the estimate path absolute in the DataRow 
            bindMgr.EndCurrentEdit()
            Dim drv As DataRowView = bindMgr.Current
            Dim tbl As DataTable = drv.DataView.Table
            Dim pmcol As PMColumn = PMDesc.PMInternalColumns("projects.lastqdvpath")
            If tbl.Columns.Contains(pmcol.ColumnAlias) Then
                drv.Item(pmcol.ColumnAlias) = estimatePath
            End If

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears and rebuilds the descriptor list in a fixed order: id, number and version letter,
    ''' then the configured project columns with a name and a DisplayOrder above 0, in PMcolumns
    ''' enumeration order, then seven internal columns, then the optional document columns.
    ''' </summary>
    Private Sub FillProjectGridColumns(ArrayQUO As List(Of FieldDescriptor), windowName As String)
        ArrayQUO.Clear()
        AddFieldDescriptorToArray(ArrayQUO, "id", True, "id", 0,
                                  HorizontalAlignment.Center, "", True, 0, windowName, Nothing, 0)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.number"), True, windowName)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.projectver_letter"), True, windowName)
        ' col starts at 3 to count id, number and version letter.
        Dim col As Integer = 3
        For Each pmcol As PMColumn In PMDesc.PMcolumns.Values
            If pmcol.IsProjectColumn AndAlso Not String.IsNullOrEmpty(pmcol.ColumnName) AndAlso pmcol.DisplayOrder > 0 Then
                AddFieldDescriptorToArray(ArrayQUO, pmcol, True, windowName)

                col += 1
            End If
        Next

        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.creationdate"), True, windowName)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.project_creationdate"), True, windowName)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.lastchgdate"), True, windowName)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.lastchguser"), True, windowName)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.lastqdvpath"), True, windowName)

        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.whoown"), True, windowName)
        AddFieldDescriptorToArray(ArrayQUO, PMDesc.PMInternalColumns("projects.ltlabel"), True, windowName)
        ' Adds 7 for the internal columns added above. With 5 project columns, col is 3 + 5 + 7 =
        ' 15, so HasDocument gets position 15 and NumberOfDocuments gets 16. If HasDocument is
        ' off, NumberOfDocuments gets 15 instead.
        col += 7

        If PMApp.UserSettings.DisplayHasDocument Then
            AddFieldDescriptorToArray(ArrayQUO, "HasDocument", False, My.Resources.ColumnHasDocument, 150,
                                  HorizontalAlignment.Center, "", True, col, windowName, Nothing, 0, True)
            col += 1
        End If
        If PMApp.UserSettings.DisplayNumberOfDocuments Then
            AddFieldDescriptorToArray(ArrayQUO, "NumberOfDocuments", False, My.Resources.ColumnNumberOfDocuments, 150,
                                  HorizontalAlignment.Center, "", True, col, windowName, Nothing, 0, True)
            col += 1
        End If

    End Sub

    ''' <summary>
    ''' Both user-access menu items run the same UserAccess routine.
    ''' </summary>
    Private Sub UserAccessToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UserAccessToolStripMenuItem.Click, UserAccessToolStripMenuItem2.Click
        UserAccess()
    End Sub


End Class

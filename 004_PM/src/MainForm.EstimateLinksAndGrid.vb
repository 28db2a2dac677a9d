' Event handlers and helpers for the main form: context-menu actions on the PM controls of the
' worksheet `ww`, the estimate buttons for the current project, the `dgMain` grid events,
' disconnection and the split-panel layout. Most actions read the control under the active cell
' through `PMDesc` and then change its values or open a list window. The estimate buttons act on
' `PMDesc.CurrentProject`, then usually refresh the form through `DisplayProject`,
' `UpdateProjectFields` and `SetEditProjectPermissions`, in that order. The splitter code shares
' `UserSettings.SplitterDistanceList` between `SetSplitterDistance`, `SaveSplitterDistance` and
' `DisConnect`. Most handlers send failures to `HandleGeneralError` rather than letting them
' escape.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Data.SqlClient
Imports System.Reflection.MethodInfo
Imports DevExpress.Data
Imports DevExpress.XtraGrid.Views.Grid
Imports Elegant.Ui
Imports ProMoPlus.Apps
Imports ProMoPlus.Common
Imports LorsaTro.Common
Imports System.Threading
Imports LorsaTro.ManagementBridge
Imports CommonUtility = LorsaTro.Common.CommonUtility

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IPMControlValue
    Implements ISavingProjectClient

#Region "Methods"


    ''' <summary>
    ''' Switches the menus between the connected state (`enabled` = True) and the disconnected
    ''' state.
    ''' </summary>
    Private Sub SetUserMenu(enabled As Boolean)
        ' Settings and Connect are usable only while disconnected, which is the opposite of the
        ' buttons in the next loop.
        For Each c As Control In New Control() {BackstageViewButtonSettings, BackstageViewButtonConnect}
            c.Enabled = Not enabled
        Next
        For Each c As Control In New Control() {BackstageViewButtonExit, BackstageViewButtonDisconnect, MNURefresh, MNUPasswords}
            c.Enabled = enabled
        Next
        ' Overrides the value set in the loop above, so Passwords is enabled only for a connected
        ' Admin user.
        MNUPasswords.Enabled = enabled AndAlso PMapp.CurrentUser.UserType = PMUserType.Admin
    End Sub

    Private Function CheckOnceInSession() As Boolean

        Return True

    End Function

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles ContextMenuStrip1.Opening

        Try
            ' Looks up the PM control under the current range selection; when there is none, the
            ' item keeps its previous visibility.
            Dim control = PMDesc.GetPMControl(ww.RangeSelection)
            If CObj(control) IsNot Nothing Then
                ' Remove is offered only for multiple-list controls, and only while a PM control
                ' is active.
                RemoveSelectedItemToolStripMenuItem.Visible = control.IsMultipleList AndAlso ww.IsPMControlActive
            End If

        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True)
        End Try


    End Sub

    Private Sub ClearContentsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ClearContentsToolStripMenuItem.Click
        Try
            ' Works on the control under the active cell, after ending any in-cell edit.
            Dim pmCtrl As PMControl = PMDesc.GetPMControl(ww.ActiveCell)
            If CObj(pmCtrl) IsNot Nothing Then
                ww.CancelEditMode()
                ' Confirmation is asked only when a multiple-list control holds more than one
                ' code; single-value controls and lists with 0 or 1 code are cleared at once.
                If Not pmCtrl.IsMultipleList OrElse pmCtrl.Codes.Count <= 1 OrElse MessageBox.Show(My.Resources.RemoveAllItems, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' The new value set is the control's default code and value when it has a
                    ' default code, and empty otherwise.
                    Dim codevalues As New Dictionary(Of Object, Object)
                    If CObj(pmCtrl.DefaultCode) IsNot Nothing Then
                        codevalues.Add(pmCtrl.DefaultCode, pmCtrl.DefaultValue)
                    End If
                    PMDesc.AddUserValues(pmCtrl, codevalues.Keys.ToList, codevalues.Values.ToList, False)

                End If
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try

    End Sub
    Private Sub RemoveSelectedItemToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveSelectedItemToolStripMenuItem.Click
        Try


            ' Removal needs UCC enabled, edit mode on and an active control that is a TreeView; in
            ' any other case the click does nothing.
            If PMapp.UCCEnabled AndAlso ww.EnabledEditMode AndAlso CObj(ww.ActivePMControl) IsNot Nothing AndAlso TypeOf ww.ActivePMControl Is TreeView Then
                RemoveSelectedNode(DirectCast(ww.ActivePMControl, TreeView))
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try

    End Sub
    Private Sub OpenListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OpenListToolStripMenuItem.Click, OpenListToolStripMenuItem2.Click
        Try
            Dim pmCtrl As PMControl = PMDesc.GetPMControl(ww.ActiveCell)
            ' A list window is opened only for a control whose table name is set and is not the
            ' main table, or for a built-in group control.
            If CObj(pmCtrl) IsNot Nothing AndAlso (If(Not String.IsNullOrEmpty(pmCtrl.TableName), pmCtrl.TableName <> PMDesc.MainTableName, False) OrElse pmCtrl.IsBuiltInGroupControl) Then
                Select Case pmCtrl.Type
                    ' Check boxes and option buttons have no list to open.
                    Case PMControlType.CheckBox, PMControlType.OptionButton
                    Case PMControlType.ComboBox
                        ' Combo boxes always open the Commerciaux user list, and pass along
                        ' whether the control is a filter.
                        DisplayListWindow(ListTables(ListTableEnum.Commerciaux.ToString), ListTableEnum.Commerciaux, My.Resources.ListeDesUtilisateurs, False, ListTableEnum.Commerciaux.ToString, pmCtrl.IsFilterControl, Nothing)
                    Case PMControlType.AddListAuto
                        ' For a virtual table the control itself is passed as the parent;
                        ' otherwise its ParentControl is passed.
                        DisplayListWindow(ListTables(pmCtrl.TableName), GetListTableType(pmCtrl.TableName), PMDesc.PMtables(pmCtrl.TableName).ShownFieldName, False, pmCtrl.TableName, False, If(PMDesc.PMtables(pmCtrl.TableName).IsVirtualTable, pmCtrl, pmCtrl.ParentControl))
                    Case PMControlType.NomenclatureTree
                        DisplayListWindow(ListTables(pmCtrl.TableName), GetListTableType(pmCtrl.TableName), PMDesc.PMtables(pmCtrl.TableName).ShownFieldName, False, pmCtrl.TableName, False, Nothing)
                    Case PMControlType.ListView
                        ' Grouping tables use a per-control key from GetListTableKey, so different
                        ' group-name sets get separate list entries.
                        DisplayListWindow(ListTables(GetListTableKey(pmCtrl.TableName, pmCtrl)), GetListTableType(pmCtrl.TableName), PMDesc.PMtables(pmCtrl.TableName).ShownFieldName, False, pmCtrl.TableName, False, pmCtrl.ParentControl)
                End Select
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub


    Private Sub updateLastBatch(isActive As Boolean)
        Try
            ' Stops the batch timer before the active flag is changed, so the timer does not fire
            ' during the change.
            timerLastBatch.Stop()
            settings.IsActive = isActive
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the login may connect. Only Admin users are checked; every other user type
    ''' gets True without a query.
    ''' </summary>
    Private Function IsLoginConnected(login As String, userType As PMUserType) As Boolean
        WriteToLog("->CheckCurrentLogin")
        Try
            ' An Admin login counts as connected when its last_batch is at most 2 minutes old. For
            ' example, a batch 1 minute ago gives a count of 1, so the method returns False and
            ' shows the message.
            Dim userNotConnected As Boolean = If(userType = PMUserType.Admin, CInt(MasterConMgr.GetScalarValue($"SELECT COUNT(*) FROM users WHERE {MasterConMgr.GetDateDiffFncName()}(minute,last_batch,{MasterConMgr.GetDateFncName()}) <= 2 AND login = {SQLString(login)}")) = 0, True)
            If Not userNotConnected Then MessageBox.Show(String.Format(My.Resources.MsgBoxUserAlreadyConnected, login), My.Resources.MsgBoxUserAlreadyConnectedTitle)
            Return userNotConnected

        Catch ex As Exception
            HandleGeneralError(ex, True)
        Finally
            WriteToLog("<-CheckCurrentLogin")
        End Try
        ' Reached only after an exception, so a failed check refuses the login.
        Return False
    End Function

    Private Sub btnCreateEstimate_Activate(sender As Object, e As EventArgs) Handles btnCreateEstimate.Click

        Try
            Me.Cursor = Cursors.WaitCursor

            ' In both branches the project is shown again, so the fields and permissions reflect
            ' the current estimate link.
            If Not PMDesc.CurrentProject.HasProjectEstimate Then
                CreateEstimate(PMDesc.CurrentProject.projectid, "")
                ' The project is read again with its link, so that its estimate can be opened.
                DisplayProject(PMDesc.CurrentProject.id)
                UpdateProjectFields()
                SetEditProjectPermissions()
            Else
                DisplayProject(PMDesc.CurrentProject.id)
                UpdateProjectFields()
                SetEditProjectPermissions()
                ' The message is shown after the refresh, so the form is already up to date behind
                ' it.
                MessageBox.Show(My.Resources.ProjectAlreadyHasEstimate, Me.ProductName)
            End If

        Catch ex As Exception
            HandleGeneralError(ex, True)
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub btnLinkToEstimate_Activate(sender As Object, e As EventArgs) Handles btnLinkToEstimate.Click
        Try
            Dim dr As DialogResult = DialogResult.Yes
            ' An empty path means the user selected nothing, and the handler does nothing.
            Dim estimatefp As String = MgmtUtility.SelectEstimate()
            If Not String.IsNullOrEmpty(estimatefp) Then
                Dim previousEstimate As String = GetProjectEstimate(CurrentProjectID)
                Dim oldEstimatePath As String = ""
                ' The user is asked to replace the link only when the project already points at a
                ' different estimate. Re-selecting the same path links again without asking, with
                ' an empty old path.
                If (Not String.IsNullOrEmpty(previousEstimate) AndAlso Not CommonUtility.IsSamePath(previousEstimate, estimatefp)) Then
                    dr = MessageBox.Show(String.Format(My.Resources.MsgBox_LinkEstimate_ProjectRefersToEstimate, previousEstimate, estimatefp), My.Resources.MsgBox_LinkEstimate_Title, MessageBoxButtons.YesNo)
                    oldEstimatePath = previousEstimate
                End If
                Dim proj = PMDesc.CurrentProject
                If dr = Windows.Forms.DialogResult.Yes Then
                    LinkToEstimate(proj.id, proj.projectid, estimatefp, oldEstimatePath)
                    DisplayProject(proj.id)
                    UpdateProjectFields()
                    SetEditProjectPermissions()

                End If

            End If

        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try

    End Sub

    Private Sub btnOpenEstimate_Activate(sender As Object, e As EventArgs) Handles btnOpenEstimate.Click
        Try
            OpenEstimate(PMDesc.CurrentProject.lastqdvpath)
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub
    Private Sub btnDeleteLinkOrEstimate_Activate(sender As Object, e As EventArgs) Handles btnDeleteLinkOrEstimate.Click
        Try
            Cursor = Cursors.WaitCursor
            ' Cancel does nothing. No sets `keepEstimate`; Yes clears it.
            Dim dr As DialogResult = MessageBox.Show(My.Resources.EstimateOrLinkDeleteQuestion, Application.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If dr <> Windows.Forms.DialogResult.Cancel Then
                Dim backupName As String = ""
                Dim keepEstimate As Boolean = dr = DialogResult.No
                Dim estimatepath As String = PMDesc.CurrentProject.lastqdvpath
                ' With `keepEstimate` and an existing file, a backup name is built from the file
                ' name without extension, a bracketed yyMMdd_HHmmss stamp and ".qdv.old".
                If keepEstimate AndAlso IO.File.Exists(estimatepath) Then
                    backupName = $"{IO.Path.GetFileNameWithoutExtension(estimatepath)}[{Date.Now.ToString("yyMMdd_HHmmss")}].qdv.old"
                    dr = MessageBox.Show(String.Format(My.Resources.EstimateDeleteQuestion, IO.Path.GetFileName(estimatepath), backupName), Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If dr = DialogResult.No Then
                        ' Answering No here aborts before anything is deleted; Finally still
                        ' restores the cursor.
                        Return
                    End If
                End If
                PMapp.DeleteEstimate(CurrentProjectID, keepEstimate, estimatepath, backupName)
                MessageBox.Show(If(keepEstimate, My.Resources.EstimateDeleted, My.Resources.EstimateLinkDeleted), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The path is cleared on the in-memory project and in the displayed field, so the
                ' buttons' permissions are recomputed without it.
                PMDesc.CurrentProject.lastqdvpath = ""
                UpdateEstimatePath("")
                SetEditProjectPermissions()

            End If
        Catch ex As Exception
            HandleGeneralError(ex, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub dgMain_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgMain.SelectionChanged
        Try
            ' Balance data is reloaded only in Balance view, with exactly one selected cell, when
            ' not all balances are displayed and the balance timer is not running.
            If PMDesc.ViewMode = PMDescriptor.ViewModeE.Balance AndAlso dgMain.GetSelectedCells.Count = 1 AndAlso Not _balanceAllDisplayed AndAlso Not timerBalanceData.Enabled Then UpdateProjectBalanceData()
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub


    ''' <summary>
    ''' The versions of a project, or its child estimates, are read into their table (which LoadData
    ''' leaves empty) the first time its row is expanded.
    ''' </summary>
    Private Sub dgMain_MasterRowExpanding(sender As Object, e As MasterRowCanExpandEventArgs) Handles dgMain.MasterRowExpanding
        Try
            Dim project As DataRow = dgMain.GetDataRow(e.RowHandle)
            Dim relation As DataRelation = project.Table.ChildRelations(e.RelationIndex)
            Dim isVersions As Boolean = relation.RelationName = My.Resources.ProjectVersionsGridName
            ' Each relation has its own list of loaded project ids, so versions and child
            ' estimates each load once per project.
            Dim loaded As List(Of String) = If(isVersions, _loadedProjectVersions, _loadedChildEstimates)
            If loaded.Contains(project("projectid").ToString()) Then Return
            Dim children As DataTable = relation.ChildTable
            Using cm As LorsaTro.Data.ConnectionManager = MasterConMgr
                cm.OpenConnection()
                ' The main table's display request gets a WHERE clause. Versions are all rows
                ' sharing the same projectid; child estimates are the active rows whose
                ' ewf_parent_projectid is this project.
                Using cmd As System.Data.Common.DbCommand = cm.CreateCommand(PMDesc.PMtables(PMDesc.MainTableName).DisplayRequest & If(isVersions, " WHERE p.projectid = @projectid", " WHERE p.isactive = 1 AND p.ewf_parent_projectid = @projectid"))
                    cm.AddParameter(cmd, "@projectid", DbType.Guid, project("projectid"))
                    Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader()
                        children.Load(reader)
                    End Using
                End Using
            End Using
            ' The version letter, as LoadProjects gives it to the projects.
            If Not children.Columns.Contains(ProjectCols.VersionLetter) Then children.Columns.Add(ProjectCols.VersionLetter, GetType(String))
            ' Recomputes the letter for every row in the child table, including rows loaded for
            ' earlier projects.
            For Each dr As DataRow In children.Rows
                dr(ProjectCols.VersionLetter) = CommonUtility.GetSpreadsheetLetters(CInt(dr(ProjectCols.Version)))
            Next
            ' The id is recorded only after a successful load, so a failed load is tried again on
            ' the next expansion.
            loaded.Add(project("projectid").ToString())
        Catch ex As Exception
            HandleGeneralError(ex, True)
        End Try
    End Sub

    Private Sub dgMain_RowStyle(sender As Object, e As RowStyleEventArgs) Handles dgMain.RowStyle

        ' Rows with handle -1 are left unstyled.
        If e.RowHandle <> -1 Then
            Try
                Dim highlighting As PMHighlighting = Nothing
                Dim match As Boolean
                ' Tries the highlighting rules in order and stops at the first match, so
                ' `highlighting` still holds the matching rule after the loop.
                For Each highlighting In PMDesc.PMhighlighting
                    Dim colNom As String = highlighting.ColumnName
                    Dim column = (From col In PMDesc.PMcolumns.Values Where col.ColumnName = colNom).FirstOrDefault()
                    If Not String.IsNullOrEmpty(column.ColumnName) Then
                        Dim cellValue As Object = dgMain.GetDataRow(e.RowHandle).Item(column.SerieValueColumnAlias)
                        ' A DBNull cell leaves `match` unchanged; since earlier non-matches exit
                        ' only on True, `match` is still False here.
                        If Not TypeOf cellValue Is DBNull Then match = Compare(cellValue, highlighting.Value, highlighting.ValueTo, highlighting.RuleOperator.ToLower())
                        If match Then Exit For
                    End If
                Next

                If match Then
                    e.Appearance.BackColor = highlighting.BackColor
                    e.Appearance.ForeColor = highlighting.ForeColor
                End If
            Catch ex As Exception
                HandleGeneralError(ex, True)
            End Try

        End If
    End Sub

    Private Sub dgMain_CustomDrawCell(sender As Object, e As DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventArgs) Handles dgMain.CustomDrawCell
        ' Dates equal to 1/1/1900 are drawn in the background color and the event is marked
        ' handled, so such cells show no visible date.
        If TypeOf e.CellValue Is DateTime AndAlso Convert.ToDateTime(CObj(e.CellValue)) = #1/1/1900# Then
            Dim color As Color = e.Appearance.BackColor
            e.Appearance.ForeColor = color
            e.Handled = True
        End If
    End Sub


    Private Sub DisConnect()
        Try
            updateLastBatch(False)
            ' On SQL Server all connection pools are cleared before the master connection is
            ' closed.
            If MasterConMgr.Provider = LorsaTro.Data.EProvider.SQLSERVER Then SqlConnection.ClearAllPools()
            MasterConMgr.CloseConnection(True)
            ' User settings are stored only when the form reached the Ready state.
            If _formState = FormState.Ready Then
                'store user's settings
                StoreGridColumnsSettings(PMDesc.MainTableName, dgMain)
                ' Saves the first sorted column and its order; with no sort, the field is Nothing
                ' and the order defaults to Descending.
                StoreWindowSettings(PMDesc.MainTableName, Me, If(dgMain.SortedColumns.Count > 0, dgMain.SortedColumns(0).FieldName, Nothing), If(dgMain.SortedColumns.Count > 0, dgMain.SortedColumns(0).SortOrder, ColumnSortOrder.Descending), False)
                'save Split distance
                If UserSettings.SplitterDistanceList.Count > PMDesc.ViewMode Then SaveSplitterDistance()
                ' Whether full-screen detail is on is saved, so the next session can start in the
                ' same mode.
                UserSettings.FullScreenDetail = BTNFullScreenDetail.Pressed
                'delete saved credential 
                If Not UserSettings.ConnectRemember Then
                    ' Saved credentials are erased unless the user chose to be remembered.
                    UserSettings.ConnectLogin = ""
                    UserSettings.ConnectPassword = ""
                End If

                PMapp.SaveUserSettings()

            End If
        Catch
        End Try


    End Sub
    Private Sub OpenURL(urlAdr As String)

        Try
            ' An empty address is ignored.
            If Not String.IsNullOrEmpty(urlAdr) Then Process.Start(urlAdr)
        Catch ex As Exception
            ' Only a Win32Exception triggers a second try with iexplore; other failures, and a
            ' failing retry, are ignored.
            If TypeOf ex Is Win32Exception Then
                Try
                    Process.Start("iexplore", urlAdr)
                Catch
                End Try
            End If
        End Try

    End Sub

    Private Sub SetSplitterDistance(fullScreen As Boolean)
        ' Nothing is laid out while minimized, because the panel heights are not usable then.
        If Me.WindowState = FormWindowState.Minimized Then Exit Sub
        If fullScreen Then
            ' Full screen leaves the bottom pane the view's own height. For example, with Height
            ' 800, ViewHeight 600 and SplitterWidth 4, the distance is 191; it is never below 30.
            SplitContTop.SplitterDistance = Math.Max(CInt(SplitContTop.Height - PMDesc.ViewHeight(PMDesc.ViewMode) - SplitContTop.SplitterWidth - 5), 30)
        Else
            ' The list keeps one slot per view mode for a normal window and another, 3 further on,
            ' for a maximized one. For example, view mode 1 uses slot 1 normal and slot 4
            ' maximized.
            Dim pos As Integer = If(Me.WindowState = FormWindowState.Normal, PMDesc.ViewMode, PMDesc.ViewMode + 3)
            ' The stored value is the bottom pane's height, so it is kept when the form is
            ' resized. For example, Height 800 with a stored 300 gives a distance of 500; a result
            ' of 0 or less falls back to 200.
            Dim spd As Integer = SplitContTop.Height - UserSettings.SplitterDistanceList(pos)
            SplitContTop.SplitterDistance = If(spd > 0, spd, 200)
        End If
        Try
            ' Keeps the focused row on screen after the grid changes size; any failure here is
            ' ignored.
            dgMain.MakeRowVisible(dgMain.FocusedRowHandle)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SaveSplitterDistance()
        ' In full screen the layout comes from the view height, so nothing is saved.
        If BTNFullScreenDetail.Pressed Then Exit Sub
        Dim pos As Integer = If(Me.WindowState = FormWindowState.Normal, PMDesc.ViewMode, PMDesc.ViewMode + 3)
        ' Stores height minus distance, the same measure SetSplitterDistance reads back.
        UserSettings.SplitterDistanceList(pos) = SplitContTop.Height - SplitContTop.SplitterDistance
    End Sub

    Private Sub MainForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If _formState = FormState.Ready AndAlso SplitContTop.Panel2.Visible Then
            ' The splitter is reset only when the window state actually changes to a state other
            ' than Minimized. For example, going from Normal to Maximized switches to the
            ' maximized slot.
            If _lastWindowState <> WindowState AndAlso WindowState <> FormWindowState.Minimized Then SetSplitterDistance(BTNFullScreenDetail.Pressed)
            _lastWindowState = WindowState
        End If

    End Sub

    Private Function GetListTableType(listTableName As String) As ListTableEnum

        ' Matches on the enum names as strings. Commerciaux maps to ListeDesContacts, and any
        ' unknown name falls back to ListeProduit.
        Select Case listTableName
            Case ListTableEnum.ListeDesGroupements.ToString
                Return ListTableEnum.ListeDesGroupements
            Case ListTableEnum.Commerciaux.ToString
                Return ListTableEnum.ListeDesContacts
            Case Else
                Return ListTableEnum.ListeProduit
        End Select

    End Function
    Private Function GetListTableKey(listTableName As String, PMctl As PMControl) As String
        If listTableName = ListTableEnum.ListeDesGroupements.ToString Then
            ' The key joins the table name and the control's NT group names. For example, groups A
            ' and B give "ListeDesGroupements-A,B".
            Dim ntgrouping As String = String.Join(",", PMctl.NTGroupNames)
            Dim key As String = listTableName & "-" & ntgrouping
            ' Registers the key with a Nothing entry, so the lookup by this key in the list window
            ' call finds an entry.
            If Not ListTables.ContainsKey(key) Then ListTables.Add(key, Nothing)
            Return key
        Else
            Return listTableName
        End If
    End Function

    Private Function DisplayProject(id As Integer) As Boolean 'id est l'identifiant de la table projects
        Try
            PMDesc.DisplayProject(id)
            ' In full-screen detail the splitter is recomputed, because the height depends on the
            ' current view.
            If BTNFullScreenDetail.Pressed Then SetSplitterDistance(BTNFullScreenDetail.Pressed)
            Return True
        Catch ex As ProjectNotExistsException
            ' A missing project gets a plain message and a False result instead of the general
            ' error handler.
            MessageBox.Show(My.Resources.MsgBox_ProjectNotExists)
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True)
        End Try
        Return False
    End Function

    Private Sub PMScanRowsAndColumnsChanged()
        ' Painting is suspended during the resize, and EndUpdate in Finally resumes it even if the
        ' resize throws.
        ww.BeginUpdate()
        Try
            ResizeControls()

            ' The first pane is scrolled back to the top-left cell after the layout changes.
            ww.ActiveWorksheetWindowInfo.Panes(0).ScrollRow = 0
            ww.ActiveWorksheetWindowInfo.Panes(0).ScrollColumn = 0
        Finally
            ww.EndUpdate()
        End Try
    End Sub

    Private Function GetProjectIDQuery() As String
        ' SQL Server uses TOP 1; other providers use LIMIT 1. {0} is the id, filled in with
        ' String.Format.
        Return If(MasterConMgr.Provider = LorsaTro.Data.EProvider.SQLSERVER, "SELECT TOP 1 projectid FROM projects WHERE id = {0}", "SELECT projectid FROM projects WHERE id = {0} LIMIT 1")
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        Try
            If ww.Focused AndAlso e.KeyCode = Keys.Tab Then
                ' Tab moves to the next PM control and Shift+Tab to the previous one, instead of
                ' the form's normal tab order.
                TabToNextPMControl(Not ((e.KeyData And Keys.Shift) = Keys.Shift))
                e.Handled = True
                ' Gives the focus back to the worksheet if moving between controls took it away.
                If Not ww.Focused Then ww.Select()
            Else
                MyBase.OnKeyDown(e)
            End If
        Catch ex As Exception
            HandleGeneralError(ex)
        End Try
    End Sub

#End Region

#Region "Properties"



#End Region

End Class

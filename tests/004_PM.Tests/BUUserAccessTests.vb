Imports PM

''' <summary>
''' The BU user access dialog (BUUserAccess), opened as a user opens it: the menu of the project
''' sheet's BU tree (the UCC access control), with the Excel editor enabled.
''' </summary>
<Collection("MainForm")>
Public Class BUUserAccessTests

    ''' <summary>
    ''' The main window is shared with the other "MainForm" tests, so each test starts from
    ''' ShowConnected.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' The BU tree's cell selected and its menu shown, as a right-click does; User access opens the
    ''' dialog, whose steps then run.
    ''' </summary>
    Private Sub UserAccess(item As ToolStripMenuItem, steps As Action(Of BUUserAccess))
        Dim desc As PMDescriptor = MainModule.PMDesc
        Dim sheet As MyWorkbookView = _fx.Form.SplitContTop.Panel2.Controls.OfType(Of MyWorkbookView).Single()
        ' The defined name EUCC_TREEVIEW_BU gives the control name of the BU tree; its merged cell
        ' is selected so that the menu opens on that cell.
        sheet.RangeSelection = desc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(desc.Workbook, "EUCC_TREEVIEW_BU", ""))).Cell.MergeArea
        ' Showing the context menu updates the visibility of its items the way a right-click does,
        ' which the assert below depends on.
        sheet.ContextMenuStrip.Show(sheet, Drawing.Point.Empty)
        Try
            Assert.True(item.Visible, "User access is hidden.")
            ModalWindow.WhileOpen(Of BUUserAccess)(Sub() item.PerformClick(), steps)
        Finally
            ' The menu may already be gone, hence the null-conditional Close.
            sheet.ContextMenuStrip?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A new project led by a BU with a user: in the dialog the BU's "All users access" is cleared and
    ''' the user's "Update workbook"; Apply saves it, and the dialog of the saved project shows it.
    ''' </summary>
    <Fact>
    Public Sub UserAccess_OfTheBUTree_RestrictsAUser_SavedWithTheProject()
        Dim app As PMApplication = MainModule.PMapp
        ' The user row's whoown refers to list_tree id '0901', and the dialog then lists this user
        ' under the new BU, as asserted below.
        MainFormFixture.Query("INSERT INTO eucc_bu (bu_code, bu_name) VALUES ('AC', 'Access branch'); INSERT INTO list_tree (id, source, label) VALUES ('0901', 'users', 'BUAC');" &
                              "INSERT INTO users (whoown, username, login, administrator) VALUES ('0901', 'Ann Clerk', 'aclerk', 'FALSE')")
        Dim bu As Integer = CInt(MainFormFixture.Query("SELECT id FROM eucc_bu WHERE bu_code = 'AC'"))
        Dim uid As Integer = CInt(MainFormFixture.Query("SELECT id FROM users WHERE login = 'aclerk'"))
        MainFormFixture.Query("UPDATE settings SET variablevalue = 1 WHERE variablename = 'UCC_ENABLED'")
        app.Init()
        ' The number stays empty if Apply never succeeds, so the project DELETE in Finally matches
        ' nothing.
        Dim number As String = ""
        Try
            Dim desc As PMDescriptor = MainModule.PMDesc
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(_fx.Form.btnAdd)
            desc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Access works", "Access works")
            ' The lead BU takes the BU id with its code, and the tree cell takes the id followed
            ' by ";0".
            desc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(desc.Workbook, "EUCC_PROJECT_LEADBU", ""))).AddValue(bu, "AC")
            desc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(desc.Workbook, "EUCC_TREEVIEW_BU", ""))).AddValue(bu & ";0", "Access branch")
            UserAccess(_fx.Form.UserAccessToolStripMenuItem,
                Sub(dlg)
                    ' Tree nodes are keyed by the BU id, so Find locates the new BU's node.
                    dlg.TreeView1.SelectedNode = dlg.TreeView1.Nodes.Find(CStr(bu), True).Single()
                    Assert.Equal({"Ann Clerk"}, dlg.lwPermissions.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                    MainFormFixture.Click(dlg.chkAllUsersAccess)
                    dlg.lwPermissions.Items(0).Selected = True
                    MainFormFixture.Click(dlg.chkUpdateWorkbook)
                    MainFormFixture.Click(dlg.OK_Button)
                End Sub)
            MainFormFixture.Click(_fx.Form.btnApply)
            Assert.Empty(MainFormFixture.Messages)
            number = _fx.Form.CurrentProjectNumber
            ' The saved access row holds the View, Create and Update flags combined.
            Assert.Equal(CInt(PMWorkbookPermission.View Or PMWorkbookPermission.Create Or PMWorkbookPermission.Update),
                         CInt(MainFormFixture.Query($"SELECT settings FROM eucc_projects_bu_access WHERE bu_id = {bu} AND uid = {uid}")))

            _fx.NoFilter()
            ' The filter is cleared so the saved project can be focused; its dialog is then opened
            ' through the menu item for a saved project.
            _fx.Focus(number)
            Dim marks As String() = Nothing
            UserAccess(_fx.Form.UserAccessToolStripMenuItem2,
                Sub(dlg)
                    dlg.TreeView1.SelectedNode = dlg.TreeView1.Nodes.Find(CStr(bu), True).Single()
                    Assert.False(dlg.chkAllUsersAccess.Checked)
                    ' The first sub-item is the user name and is skipped, leaving one mark per
                    ' permission column.
                    marks = dlg.lwPermissions.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(s) s.Text).ToArray()
                End Sub)
            Assert.Equal({"x", "x", "x", ""}, marks)
        Finally
            ' If the form is still editing, Edit is clicked with Yes answered to its prompt, so
            ' the unsaved project is dropped before the cleanup.
            If _fx.Form.btnApply.Enabled Then MainFormFixture.AnswerYes = True : MainFormFixture.Click(_fx.Form.btnEdit) : MainFormFixture.AnswerYes = False
            MainFormFixture.Query("UPDATE settings SET variablevalue = 0 WHERE variablename = 'UCC_ENABLED'")
            app.Init()
            ' The rows are deleted from the access and link rows up to the project, the BU, the
            ' user and the tree node, so no reference to them is left behind.
            MainFormFixture.Query($"DELETE FROM eucc_projects_bu_access WHERE bu_id = {bu}; DELETE FROM eucc_projects_bu WHERE bu_id = {bu}; DELETE FROM list_relations WHERE lid = {bu};" &
                                  $"DELETE FROM projects WHERE number = '{number}'; DELETE FROM eucc_bu WHERE id = {bu}; DELETE FROM users WHERE id = {uid}; DELETE FROM list_tree WHERE id = '0901'")
            _fx.NoFilter()
        End Try
    End Sub
End Class

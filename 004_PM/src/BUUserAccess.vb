' Implements a dialog for editing which users may view, create, update or remove workbooks in each
' business unit (BU) branch of a project. LoadTree builds the BU tree, and selecting a node loads
' that branch's users into lwPermissions, with one "x" column per permission. The four check boxes
' edit the selected user's row and write each change into the branch through SetPermission. All
' edits stay in the PMBranch objects in _branches until OK applies them or Cancel reverts them.
' The shared inprogress flag stops check-box and selection handlers from reacting to changes made
' by code.
Imports System.ComponentModel
Imports ProMoPlus.Apps
Imports PM.MainModule

Public Class BUUserAccess

    Private Enum FormMode
        View
        Modif
        Create
    End Enum

    Private _formMode As FormMode
    Private _currentBranch As PMBranch
    Private _formState As FormState

    ''' <summary>
    ''' The order matters: index i pairs with _listPermCheckBoxes(i) and with list column i + 1, and
    ''' the check-box Tag values are 1-based positions in this array.
    ''' </summary>
    Private _listPermissions As PMWorkbookPermission() = {PMWorkbookPermission.View, PMWorkbookPermission.Create,
                                          PMWorkbookPermission.Update, PMWorkbookPermission.Remove}

    Private _listPermCheckBoxes As CheckBox()

    Private _pid As Integer
    Private inprogress As Boolean
    ''' <summary>
    ''' Branches keyed by BU id, supplied by the caller and exposed again through Branches, so the
    ''' caller sees every pending permission edit.
    ''' </summary>
    Private _branches As Dictionary(Of Integer, PMBranch)
    Private _isNew As Boolean
    Private _editMode As Boolean

    ''' <summary>
    ''' Create new form
    ''' </summary>
    ''' <param name="PMctl"></param>
    ''' <param name="lastSelectedCode"></param>
    Public Sub New(PMctl As PMControl, lastSelectedCode As String,
                   pid As Integer, branches As Dictionary(Of Integer, PMBranch), isNew As Boolean, editMode As Boolean, leadBUID As Integer)
        Call InitializeComponent()
        ' Pairs by position with _listPermissions, so chkViewWorkbook stands for Create,
        ' chkUpdateProject for Update and chkUpdateWorkbook for Remove.
        _listPermCheckBoxes = {chkViewProject, chkViewWorkbook, chkUpdateProject, chkUpdateWorkbook}
        _pid = pid
        _branches = branches
        _isNew = isNew
        _editMode = editMode
        ' Selecting a node inside LoadTree raises AfterSelect, so the first branch is loaded
        ' before the form is shown.
        LoadTree(TreeView1, PMctl, lastSelectedCode, leadBUID)

        ' In read-only mode OK is hidden, and only Cancel, which reverts nothing in that mode, can
        ' close the dialog.
        OK_Button.Visible = _isNew OrElse _editMode
        If Not _isNew AndAlso Not _editMode Then
            Text += " [Read only]"
        End If

        ' Set last, so lwPermissions_SelectedIndexChanged ignores the selections made while
        ' LoadTree runs.
        _formState = FormState.Ready
    End Sub

    Public ReadOnly Property Branches As Dictionary(Of Integer, PMBranch)
        Get
            Return _branches
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' Commits the pending edits of every branch held in the dictionary, not only those of the
        ' branch shown now.
        For Each branch In _branches.Values
            branch.ApplyChanges()
        Next

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click

        If _isNew OrElse _editMode Then
            'annule access modifications
            For Each branch In _branches.Values
                branch.RevertChanges()
            Next
        End If

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub LoadTree(tw As TreeView, ctl As PMControl, lastSelectedCode As String, leadBUID As Integer)
        tw.BeginUpdate()
        Dim participatingNode = tw.Nodes.Add("0", "Participating")
        Dim nonParticipatingNode = tw.Nodes.Add("-2", "Non participating")

        Dim uid As Integer
        Dim cid As Integer
        ' The first pass puts each entry with uid >= 1 under one of the two root nodes, chosen by
        ' UCC.IsParticipatingBU for its cid. The second pass is needed because a parent node may
        ' not exist yet when its child is read.
        For Each item As KeyValuePair(Of Object, Object) In CType(ctl.CodesAndValues, Dictionary(Of Object, Object))
            Call TreeViewUtility.GetTreeIDandParentID(CStr(item.Key), uid, cid)
            If uid >= 1 Then
                'userAccess
                Dim c As TreeNode
                If UCC.IsParticipatingBU(cid) Then
                    c = participatingNode.Nodes.Add(CStr(uid), CStr(item.Value))
                Else
                    c = nonParticipatingNode.Nodes.Add(CStr(uid), CStr(item.Value))
                End If

                If uid = leadBUID Then
                    c.NodeFont = New Drawing.Font(tw.Font, FontStyle.Bold)
                End If
            End If
        Next

        For Each item As KeyValuePair(Of Object, Object) In CType(ctl.CodesAndValues, Dictionary(Of Object, Object))
            Call TreeViewUtility.GetTreeIDandParentID(CStr(item.Key), uid, cid)
            ' Moves each child under the node keyed by its cid. Find searches the whole tree, so
            ' both nodes must have been added in the first pass.
            If uid >= 1 AndAlso cid > 0 Then
                Dim node() As TreeNode = tw.Nodes.Find(CStr(uid), True)
                Dim parentNode() As TreeNode = tw.Nodes.Find(CStr(cid), True)
                If node.Count > 0 AndAlso parentNode.Count > 0 Then
                    participatingNode.Nodes.Remove(node(0))
                    parentNode(0).Nodes.Add(node(0))
                End If
            End If
        Next

        tw.ExpandAll()

        ' Falls back to the "Participating" root when no node is keyed by leadBUID.
        Dim selectNode = tw.Nodes.Find(CStr(leadBUID), True)
        If selectNode.Count > 0 Then
            tw.SelectedNode = selectNode(0)
        Else
            tw.SelectedNode = tw.Nodes.Item(0)
        End If

        tw.EndUpdate()

    End Sub

    Private Sub LoadUsers()

        ' The True argument's meaning lies in PMBranch; the rows are built in the order the call
        ' returns them.
        Dim users As List(Of PMUser) = _currentBranch.GetBranchUsers(True)

        Try
            lwPermissions.BeginUpdate()
            lwPermissions.Items.Clear()
            For Each user In users
                Dim lvi As ListViewItem = lwPermissions.Items.Add(user.UserName)
                lvi.Tag = user.ID
                For Each perm In _listPermissions
                    ' Adds one sub-item per permission, so SubItems(i + 1) holds the mark for
                    ' _listPermissions(i).
                    lvi.SubItems.Add(PermissionMark(_currentBranch.HasListPermission(user.ID, perm)))
                Next
                If user.ID = MainModule.CurrentUser.ID Then
                    lvi.ForeColor = Color.Blue
                End If
                lvi = Nothing
            Next

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            lwPermissions.EndUpdate()
        End Try
    End Sub

    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect

        Try

            Me.Cursor = Cursors.WaitCursor
            inprogress = True

            ' Node names hold ids, so the root nodes ("0", "-2") also go through this check before
            ' being treated as BUs.
            Dim isBU As Boolean = Not TreeViewUtility.IsInternalTreeItem(CInt(TreeView1.SelectedNode.Name))

            If isBU Then 'is BU
                Dim selectedBUID As Integer = CInt(TreeView1.SelectedNode.Name)

                If Not _branches.ContainsKey(selectedBUID) Then
                    ' After this add, the code reads the branch from _branches, so it relies on
                    ' that dictionary already containing the key.
                    MainModule.PMDesc.CurrentProject.BUBranches.Add(selectedBUID, PMBranch.GetBUBranch(MainModule.PMapp.ConMgr, selectedBUID))
                End If
                _currentBranch = _branches.Item(selectedBUID)

                ' Permissions are loaded lazily, once per branch and only for an existing project
                ' (_pid). A new project has nothing stored to load yet.
                If Not _isNew AndAlso Not _currentBranch.IsPermissionLoaded Then
                    _currentBranch.LoadListPermissions(_pid)
                End If

                ' inprogress is True here, so chkAllUsersAccess_CheckedChanged returns at once and
                ' does not grant full access just because a branch was shown.
                chkAllUsersAccess.Checked = _currentBranch.AllUsersAccess

                LoadUsers()

            Else
                _currentBranch = Nothing
                lwPermissions.Items.Clear()
                chkAllUsersAccess.Checked = False

            End If

            lwPermissions.Enabled = isBU

            SetPermissionsControls()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            inprogress = False
            ' Selecting the first row here fills the check boxes through
            ' lwPermissions_SelectedIndexChanged once inprogress is cleared.
            If lwPermissions.Items.Count > 0 Then
                lwPermissions.Items.Item(0).Selected = True
            End If

            Me.Cursor = Cursors.Default
        End Try

    End Sub


    Private Sub chkListPermission_CheckedChanged(sender As Object, e As EventArgs) Handles chkViewProject.CheckedChanged, chkViewWorkbook.CheckedChanged, chkUpdateProject.CheckedChanged, chkUpdateWorkbook.CheckedChanged
        ' Returns when code set the check box, for example from
        ' lwPermissions_SelectedIndexChanged, so a display refresh is not written back into the
        ' branch.
        If lwPermissions.SelectedItems.Count = 0 OrElse inprogress Then Exit Sub

        Try
            inprogress = True
            Dim checkBoxIndex As Integer = CInt(CType(sender, CheckBox).Tag)
            Dim perm = _listPermissions(checkBoxIndex - 1)
            Dim isChecked As Boolean = CType(sender, CheckBox).Checked
            SetPermission(perm, isChecked)

            ' Unchecking View clears the other three permissions, and unchecking Create also
            ' clears Remove. For example, a user with all four marks who loses View ends with four
            ' empty columns.
            If perm = PMWorkbookPermission.View AndAlso Not isChecked Then
                SetPermission(PMWorkbookPermission.Create, False)
                SetPermission(PMWorkbookPermission.Update, False)
                SetPermission(PMWorkbookPermission.Remove, False)
            ElseIf perm = PMWorkbookPermission.Create AndAlso Not isChecked Then
                SetPermission(PMWorkbookPermission.Remove, False)
            End If

            ' View gates Create and Update, and Create gates Remove, matching the cascade above.
            chkViewWorkbook.Enabled = chkViewProject.Checked
            chkUpdateProject.Enabled = chkViewProject.Checked
            chkUpdateWorkbook.Enabled = chkViewWorkbook.Checked

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            inprogress = False
        End Try

    End Sub

    Private Sub SetPermission(perm As PMWorkbookPermission, hasPerm As Boolean)
        Dim colIndex As Integer = Array.IndexOf(_listPermissions, perm)
        _listPermCheckBoxes(colIndex).Checked = hasPerm

        ' Changes only the first selected row; SelectedItems(0).Tag holds the user id stored by
        ' LoadUsers.
        lwPermissions.SelectedItems(0).SubItems(colIndex + 1).Text = PermissionMark(hasPerm)
        _currentBranch.SetListPermission(CInt(lwPermissions.SelectedItems(0).Tag), perm, hasPerm)

    End Sub
    Private Function PermissionMark(value As Boolean) As String
        ' lwPermissions_SelectedIndexChanged compares the column text with this mark to rebuild
        ' the check boxes, so the text is the state it reads back.
        If Not value Then Return ""
        Return "x"
    End Function

    Private Sub btnAllPermissions_Click(sender As Object, e As EventArgs) Handles btnAllPermissions.Click
        SetPermissions(True)
    End Sub

    Private Sub btnNonePermissions_Click(sender As Object, e As EventArgs) Handles btnNonePermissions.Click
        SetPermissions(False)
    End Sub

    Private Sub SetPermissions(value As Boolean)
        For Each cb In _listPermCheckBoxes
            ' Runs in array order, and each change fires chkListPermission_CheckedChanged, which
            ' enables the dependent boxes. Checking View first enables Create and Update, and
            ' Create then enables Remove, so all four end checked.
            cb.Checked = If(value, cb.Enabled, False)
        Next
    End Sub

    Private Sub btnFullAccess_Click(sender As Object, e As EventArgs) Handles btnFullAccess.Click
        SetFullAccess(True)
    End Sub

    Private Sub btnNoAccess_Click(sender As Object, e As EventArgs) Handles btnNoAccess.Click
        SetFullAccess(False)
    End Sub

    Private Sub SetFullAccess(value As Boolean)

        Try
            lwPermissions.BeginUpdate()
            For Each lvi As ListViewItem In lwPermissions.Items
                Dim uid As Integer = CInt(lvi.Tag)
                ' When revoking, the signed-in user's row is skipped, so nobody removes their own
                ' access here.
                If uid = MainModule.CurrentUser.ID AndAlso Not value Then Continue For
                For Each perm In _listPermissions
                    _currentBranch.SetListPermission(uid, perm, value)
                Next
                For i As Integer = 1 To lvi.SubItems.Count - 1
                    lvi.SubItems(i).Text = PermissionMark(_currentBranch.HasListPermission(uid, _listPermissions(i - 1)))
                Next
            Next

            lwPermissions.EndUpdate()
            ' Called directly so the check boxes and group title show the selected row's new
            ' marks.
            lwPermissions_SelectedIndexChanged(Nothing, Nothing)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try

    End Sub

    Private Sub lwPermissions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lwPermissions.SelectedIndexChanged

        If _formState <> FormState.Ready Then Exit Sub
        If lwPermissions.SelectedItems.Count = 0 OrElse inprogress Then Exit Sub

        Try
            inprogress = True
            Dim lwi As ListViewItem = lwPermissions.SelectedItems(0)

            gbListPermissions.Text = lwi.SubItems(0).Text
            For i As Integer = 0 To _listPermCheckBoxes.Length - 1
                ' Sets the check boxes while inprogress is True, so their handlers do not call
                ' SetPermission.
                _listPermCheckBoxes(i).Checked = (lwi.SubItems(i + 1).Text = PermissionMark(True))
            Next
            lwi = Nothing

            SetPermissionsControls()


        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            inprogress = False
        End Try


    End Sub

    Private Sub chkAllUsersAccess_CheckedChanged(sender As Object, e As EventArgs) Handles chkAllUsersAccess.CheckedChanged

        Try
            If inprogress Then Exit Sub

            inprogress = True

            If _currentBranch IsNot Nothing Then
                _currentBranch.AllUsersAccess = chkAllUsersAccess.Checked
                ' Any change of the all-users flag, on or off, first grants every listed user all
                ' four permissions.
                SetFullAccess(True)
                SetPermissionsControls()
            End If


        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            inprogress = False
        End Try

    End Sub

    Private Sub SetPermissionsControls()
        Dim enabled As Boolean = (_isNew OrElse _editMode) AndAlso _currentBranch IsNot Nothing AndAlso
                                  Not _currentBranch.AllUsersAccess AndAlso lwPermissions.SelectedItems.Count > 0
        ' AndAlso stops before SelectedItems(0) when nothing is selected. Users cannot edit their
        ' own row, though Full and No access stay enabled.
        gbListPermissions.Enabled = enabled AndAlso CInt(lwPermissions.SelectedItems(0).Tag) <> MainModule.CurrentUser.ID
        btnFullAccess.Enabled = enabled
        btnNoAccess.Enabled = enabled

        chkAllUsersAccess.Enabled = (_isNew OrElse _editMode) AndAlso _currentBranch IsNot Nothing

        ' Repeats the gating rule because refreshing the check boxes leaves their Enabled state
        ' unchanged.
        chkViewWorkbook.Enabled = chkViewProject.Checked
        chkUpdateProject.Enabled = chkViewProject.Checked
        chkUpdateWorkbook.Enabled = chkViewWorkbook.Checked

    End Sub
End Class

' Lets one user edit another user's access to a tree of branches, along with per-branch list
' permissions kept as integer bitmasks. LoadUserBranchAccessTree must run after the constructor to
' fill TreeView1 and _branches. After that, the check, button and checkbox handlers edit node
' check states and _listPermissions. btnOK_Click saves only the nodes whose check state or bitmask
' differs from what was loaded. Nodes whose id starts with _thisUserLevelID are locked checked and
' shown dark gray, and _loading and _checkChildren stop handlers from reacting to changes the code
' itself makes.
Imports LorsaTro.Data
Imports ProMoPlus.Apps

Public Class UserBranchAccessForm
    Private _uid As Integer
    Private _login As String
    Private _currentUserAccessLevelID As String
    ''' <summary>
    ''' Branch-id prefix of the edited user's own level: nodes whose name starts with it are locked
    ''' by SetBranchPermission, and only they show the Create letter.
    ''' </summary>
    Private _thisUserLevelID As String
    Private _loading As Boolean
    ''' <summary>
    ''' chkListPermission_CheckedChanged reads a checkbox's Tag as a 1-based position in this array.
    ''' </summary>
    Private _PMlistPermissions() As PMListPermission = {PMListPermission.OrganizeStructure, PMListPermission.Create, PMListPermission.Update, PMListPermission.Remove, PMListPermission.AssignProjectCategory, PMListPermission.Export}
    ''' <summary>
    ''' Working bitmask per branch id, compared with _branches(id).Settings to find changed nodes;
    ''' entries appear when a node is set, checked or first shown in the panel.
    ''' </summary>
    Private _listPermissions As New Dictionary(Of String, Integer)
    Private _listPermCheckBoxes As CheckBox()
    ''' <summary>
    ''' Loaded branches keyed by tree node name; UpdateNodeText and GetChangedNodes index it
    ''' directly, so every node name must be a key.
    ''' </summary>
    Private _branches As Dictionary(Of String, PMBranch)

    Public Sub New(uid As Integer, login As String, currentUserAccessLevelID As String, thisUserLevelID As String)
        InitializeComponent()
        _listPermCheckBoxes = {chkOrganizeStructure, chkCreate, chkUpdate, chkRemove, chkAssignCategory, chkExport}
        _uid = uid
        _login = login
        _currentUserAccessLevelID = currentUserAccessLevelID
        _thisUserLevelID = thisUserLevelID

        ' Editing is read-only when the edited user is on the caller's own level or is the caller;
        ' OK is hidden so nothing can be saved.
        If _thisUserLevelID = _currentUserAccessLevelID OrElse uid = CurrentUser.ID Then
            TreeView1.Enabled = False
            btnFullAccess.Enabled = False
            btnSelectNone.Enabled = False
            btnOK.Visible = False
            gbListPermissions.Enabled = False
        End If

        Me.Text = Me.Text & " - " & login
        lblBUList.Text = login & " - Branch access:"

        ' Update and Remove can be granted only if the caller holds them on projects;
        ' SetPermissions uses Enabled to leave them unchecked.
        chkUpdate.Enabled = CurrentUser.HasListPermission("projects", PMListPermission.Update)
        chkRemove.Enabled = CurrentUser.HasListPermission("projects", PMListPermission.Remove)
    End Sub

    Public Sub LoadUserBranchAccessTree()
        Try
            ' Kept set while the tree is filled so AfterCheck ignores the loader's check changes.
            _loading = True

            _branches = PMapp.LoadUserBranchAccessTree(_uid, _thisUserLevelID, _currentUserAccessLevelID, TreeView1)
            ' Re-applies the locked state to the own-level node and its subtree; _branches must
            ' contain _thisUserLevelID or the lookup throws.
            SetBranchPermission(_thisUserLevelID, True, CInt(_branches(_thisUserLevelID).Settings))

            FillBranchAccessListBox(lstBranchAccess, _uid, _thisUserLevelID)
        Finally
            _loading = False
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            Me.Cursor = Cursors.WaitCursor

            Dim branchList = New Dictionary(Of String, Boolean)
            ' Walks the whole tree depth-first; GetChangedChildren covers every level below the
            ' roots.
            GetChangedNodes(branchList, TreeView1.Nodes)

            ' Nothing is sent when nothing changed, but the dialog still closes with OK; if saving
            ' throws, the error handler runs and the form stays open.
            If branchList.Count > 0 Then
                PMapp.SaveUserBranchAccessList(_uid, branchList, _listPermissions)
            End If

            Me.DialogResult = DialogResult.OK
            Me.Close()

        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub GetChangedNodes(branchList As Dictionary(Of String, Boolean), nodes As TreeNodeCollection)
        For Each tn As TreeNode In nodes
            ' AndAlso binds tighter than OrElse: a node counts as changed if its check state
            ' differs from the loaded state in Tag, or if it has a working bitmask that differs
            ' from its loaded settings. Dictionary.Add throws on a repeated node name.
            If CBool(tn.Tag) <> tn.Checked OrElse _listPermissions.ContainsKey(tn.Name) AndAlso _listPermissions(tn.Name) <> _branches(tn.Name).Settings Then
                branchList.Add(tn.Name, tn.Checked)
            End If

            GetChangedChildren(branchList, tn)
        Next
    End Sub

    ''' <summary>
    ''' Same test as GetChangedNodes, applied recursively to each child of rootNode.
    ''' </summary>
    Private Sub GetChangedChildren(branchList As Dictionary(Of String, Boolean), rootNode As TreeNode)
        For Each tn As TreeNode In rootNode.Nodes
            If CBool(tn.Tag) <> tn.Checked OrElse _listPermissions.ContainsKey(tn.Name) AndAlso _listPermissions(tn.Name) <> _branches(tn.Name).Settings Then
                branchList.Add(tn.Name, tn.Checked)
            End If

            GetChangedChildren(branchList, tn)
        Next
    End Sub

    Private Sub btnFullAccess_Click(sender As Object, e As EventArgs) Handles btnFullAccess.Click
        Try
            ' _loading keeps AfterCheck and the checkbox handler from reacting while the whole
            ' tree is rewritten; BeginUpdate defers redraw until EndUpdate.
            _loading = True
            TreeView1.BeginUpdate()

            ' Nodes(0) is taken as the root, so the tree must not be empty; locked nodes return to
            ' loaded settings, others gain Update and Remove as far as the caller holds them.
            SetBranchPermission(TreeView1.Nodes(0), True, 12)
            SetPermissionPanel(TreeView1.SelectedNode)
        Finally
            _loading = False
            TreeView1.EndUpdate()
        End Try
    End Sub

    Private Sub btnSelectNone_Click(sender As Object, e As EventArgs) Handles btnSelectNone.Click
        Try
            _loading = True
            TreeView1.BeginUpdate()

            ' Revoking clears Update and Remove on every unlocked node without checking the
            ' caller's rights; other bits stay.
            SetBranchPermission(TreeView1.Nodes(0), False, 0)
            SetPermissionPanel(TreeView1.SelectedNode)
        Finally
            _loading = False
            TreeView1.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Set while AfterCheck runs, because setting Checked inside it raises AfterCheck again.
    ''' </summary>
    Private _checkChildren As Boolean

    Private Sub TreeView1_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterCheck
        If Not _loading AndAlso Not _checkChildren Then
            _checkChildren = True
            Try
                ' A locked, dark gray node cannot be unchecked, so the click is reversed.
                If e.Node.ForeColor = Color.DarkGray AndAlso Not e.Node.Checked Then
                    e.Node.Checked = True
                End If

                Dim name As String = e.Node.Name
                Dim hasPerm = e.Node.Checked
                If hasPerm AndAlso name <> "" Then
                    ' Unlocked descendants gain Update and Remove within the caller's rights; the
                    ' node itself is then reduced by the step below.
                    SetBranchPermission(e.Node, True, PMListPermission.Update)
                End If

                ' Outside the user's own level, whatever bits the node had are discarded. A checked node ends with exactly
                ' Update, and an unchecked one with 0. Unchecking does not cascade to child nodes;
                ' only checking does.
                If Not name.StartsWith(_thisUserLevelID) Then
                    _listPermissions(name) = 0
                    SetListPermission(name, PMListPermission.Update, hasPerm)
                End If

                ' The panel is refreshed for the selected node, which may differ from e.Node.
                SetPermissionPanel(TreeView1.SelectedNode)
                UpdateNodeText(e.Node)
            Catch ex As Exception
                ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True, "")
            Finally
                _checkChildren = False
            End Try

        End If
    End Sub

    Private Sub SetBranchPermission(id As String, hasPerm As Boolean, permissions As Integer)
        ' Searches all levels; only the first match is used, and an unknown id does nothing.
        Dim nodes = TreeView1.Nodes.Find(id, True)
        If nodes.Count > 0 Then
            SetBranchPermission(nodes(0), hasPerm, permissions)
        End If
    End Sub

    Private Sub SetBranchPermission(tn As TreeNode, hasPerm As Boolean, permissions As Integer)
        Dim id = tn.Name
        ' Tag True matches the forced check, so a locked node can be saved only if its bitmask
        ' changed.
        If id.StartsWith(_thisUserLevelID) Then
            tn.Checked = True
            tn.ForeColor = Color.DarkGray
            tn.Tag = True
            _listPermissions(id) = CInt(_branches(id).Settings)
        Else
            tn.Checked = hasPerm
            ' Only Update and Remove are touched and other bits are kept; granting skips a flag
            ' the caller lacks, revoking always clears it, so a caller with Update but not Remove
            ' grants Update alone.
            For Each pm As PMListPermission In {PMListPermission.Update, PMListPermission.Remove}
                If Not hasPerm OrElse CurrentUser.HasListPermission("projects", pm) Then
                    SetListPermission(id, pm, hasPerm)
                End If
            Next
        End If

        UpdateNodeText(tn)

        ' Recursion applies the same state to the entire subtree.
        For Each childNode As TreeNode In tn.Nodes
            SetBranchPermission(childNode, hasPerm, permissions)
        Next
    End Sub

    ''' <summary>
    ''' Shared so it can fill any list box from the stored access list; the Create letter appears
    ''' only for branches under userLevelID.
    ''' </summary>
    Public Shared Sub FillBranchAccessListBox(lst As ListBox, uid As Integer, userLevelID As String)
        Try
            lst.BeginUpdate()
            lst.Items.Clear()
            Dim pmBranches = PMUser.GetBranchAccessList(uid, userLevelID)
            For Each pm As PMBranch In pmBranches
                lst.Items.Add(pm.TreeLabel & vbTab & vbTab & GetPermText(True, pm.Settings, pm.TreeID.StartsWith(userLevelID)))
            Next
        Finally
            lst.EndUpdate()
        End Try
    End Sub

    Private Sub TreeView1_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles TreeView1.AfterSelect
        ' Stops the checkbox handler from writing back while the panel shows the new node's bits.
        _loading = True

        Try
            SetPermissionPanel(TreeView1.SelectedNode)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            _loading = False
        End Try

    End Sub

    Private Function HasListPermission(source As String, listPerm As PMListPermission) As Boolean
        ' An unknown source reads as no permission.
        Return _listPermissions.ContainsKey(source) AndAlso (_listPermissions(source) And listPerm) = listPerm
    End Function

    Private Shared Function HasListPermission(perm As Integer, listPerm As PMListPermission) As Boolean
        ' True only when every bit of listPerm is set in perm.
        Return (perm And listPerm) = listPerm
    End Function

    Public Sub SetListPermission(source As String, listPerm As PMListPermission, hasPermission As Boolean)
        ' Granting creates an entry holding only that flag if none exists; revoking on a missing
        ' entry creates nothing.
        If hasPermission Then
            If Not _listPermissions.ContainsKey(source) Then
                _listPermissions.Add(source, listPerm)
            Else
                _listPermissions(source) = _listPermissions(source) Or listPerm
            End If
        Else
            If _listPermissions.ContainsKey(source) Then
                _listPermissions(source) = _listPermissions(source) And Not listPerm
            End If
        End If
    End Sub

    Private Sub chkListPermission_CheckedChanged(sender As Object, e As EventArgs) Handles chkExport.CheckedChanged, chkAssignCategory.CheckedChanged, chkCreate.CheckedChanged, chkUpdate.CheckedChanged, chkOrganizeStructure.CheckedChanged, chkRemove.CheckedChanged
        ' Edits only the selected node's bitmask, and is skipped while the panel or tree is being
        ' set by code.
        If Not _loading AndAlso TreeView1.SelectedNode IsNot Nothing Then
            _loading = True

            Try
                Dim chk As CheckBox = CType(sender, CheckBox)
                Dim permId = CInt(chk.Tag)
                Dim hasPerm = chk.Checked
                ' A Tag of 1 maps to the first array element, OrganizeStructure.
                SetListPermission(TreeView1.SelectedNode.Name, _PMlistPermissions(permId - 1), hasPerm)

                UpdateNodeText(TreeView1.SelectedNode)
            Catch ex As Exception
                Utility.HandleGeneralError(ex, True, "")
            Finally
                _loading = False
            End Try
        End If
    End Sub

    Private Sub btnAllPermissions_Click(sender As Object, e As EventArgs) Handles btnAllPermissions.Click
        SetPermissions(True)
    End Sub

    Private Sub btnNonePermissions_Click(sender As Object, e As EventArgs) Handles btnNonePermissions.Click
        SetPermissions(False)
    End Sub

    Private Sub SetPermissions(value As Boolean)
        For Each chk In _listPermCheckBoxes
            ' Each change fires chkListPermission_CheckedChanged, which writes the bit to the
            ' selected node; disabled boxes stay unchecked when selecting all.
            chk.Checked = If(value, chk.Enabled, False)
        Next
    End Sub

    Private Sub SetPermissionPanel(tn As TreeNode)
        If tn Is Nothing Then Return
        Dim source As String = tn.Name
        ' Bits for a node not yet in the dictionary are read from users_branch_access once and
        ' then cached.
        If Not _listPermissions.ContainsKey(source) Then
            Dim perm = MasterConMgr.GetScalarValue("select settings from users_branch_access where uid = " & CStr(_uid) & " and bid = " & SQLString(source), Nothing)
            _listPermissions.Add(source, CInt(perm))
        End If

        ' View mirrors the node's check state; Update and Remove come from the working bitmask.
        If tn.Checked Then
            chkView.Checked = True
            chkUpdate.Checked = HasListPermission(source, PMListPermission.Update)
            chkRemove.Checked = HasListPermission(source, PMListPermission.Remove)

            ' Editable only for a checked, unlocked node with a non-empty name; Like with a
            ' trailing * acts as a prefix test.
            gbListPermissions.Enabled = Not source Like _thisUserLevelID & "*" AndAlso source <> ""
        Else
            chkView.Checked = False
            chkUpdate.Checked = False
            chkRemove.Checked = False

            gbListPermissions.Enabled = False
        End If
    End Sub

    Private Shared Function GetPermText(hasViewPerm As Boolean, perm As Integer, addCreatePerm As Boolean) As String
        If hasViewPerm Then
            ' Builds, for example, [V-ED] for an unlocked branch with Update and Remove, or [VCE-]
            ' for a locked one with Create and Update; an unchecked node gets an empty string.
            Return "[V" & If(addCreatePerm AndAlso HasListPermission(perm, PMListPermission.Create), "C", "-") & If(HasListPermission(perm, PMListPermission.Update), "E", "-") & If(HasListPermission(perm, PMListPermission.Remove), "D]", "-]")
        Else
            Return ""
        End If
    End Function

    Private Sub UpdateNodeText(node As TreeNode)
        Dim id = node.Name
        ' Needs the node's id in both _branches and _listPermissions; five spaces separate the
        ' label from the flags.
        node.Text = _branches(id).TreeLabel & "     " & GetPermText(node.Checked, _listPermissions(id), id.StartsWith(_thisUserLevelID))
    End Sub

End Class

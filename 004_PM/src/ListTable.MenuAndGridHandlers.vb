Imports System.Data.Common
Imports ProMoPlus.Apps

Partial Friend Class ListTable

    ''' <summary>
    ''' Users are shown for the selected category (0), for the whole database (1), or for every
    ''' category the user may reach (2, IsAccessibleByMode).
    ''' </summary>
    Private Sub InitBranchOptions()
        cmbBranch.Items.Clear()
        cmbBranch.Items.AddRange(New Object() {My.Resources.Categorie, My.Resources.TouteLaBase, My.Resources.Tous})
        cmbBranch.SelectedIndex = 0
        cmbBranch.Visible = CalledFromForm = ListTableEnum.USERS
    End Sub

    Private Sub cmbBranch_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbBranch.SelectedIndexChanged
        If DataV IsNot Nothing Then ReLoadData()
    End Sub

    ''' <summary>
    ''' The buttons of the list kind, enabled by the user's permissions on the list.
    ''' </summary>
    Private Sub InitMenu()
        Dim isReports As Boolean = _listTableName = ListTableEnum.xlreports.ToString
        Dim isDocuments As Boolean = _listTableName = ListTableEnum.embededdocuments.ToString
        Dim isUsers As Boolean = _listTableName = ListTableEnum.users.ToString
        btnCreateRepOrDoc.Visible = isReports OrElse isDocuments
        MnuNewReport.Visible = isReports
        MnuReportFields.Visible = isReports
        btnOpenBlankReportDesigner.Visible = isReports
        btnEditReportInDesigner.Visible = isReports
        NMnuNewDir.Visible = isDocuments
        NMnuSaveDoc.Visible = isDocuments
        NMnuNewCopy.Visible = isUsers
        NMnuBranchAccessList.Visible = isUsers
        NMnuImportFromExcel.Visible = Not (isReports OrElse isDocuments OrElse isUsers)
        NMNUEXportXL.Enabled = PermissionGranted(_listTableName, PMListPermission.Export, False)
        Dim organize As Boolean = PermissionGranted(_listTableName, PMListPermission.OrganizeStructure, False)
        NMnuNewCategory.Enabled = organize
        NMnuEditCategory.Enabled = organize
        NMnuDeleteCategory.Enabled = organize
        SetButtons()
    End Sub

    ''' <summary>
    ''' New, edit and delete while viewing; apply while a row is inserted or updated.
    ''' </summary>
    Private Sub SetButtons()
        Dim viewing As Boolean = _editMode = FormMode.View
        NMnuNew.Enabled = viewing AndAlso PermissionGranted(_listTableName, PMListPermission.Create, False)
        NMnuNewCopy.Enabled = NMnuNew.Enabled
        NMnuDelete.Enabled = viewing AndAlso PermissionGranted(_listTableName, PMListPermission.Remove, False)
        NMnuEdit.Enabled = PermissionGranted(_listTableName, PMListPermission.Update, False)
        NMnuEdit.Pressed = Not viewing
        MnuApply.Enabled = Not viewing
        TreeView1.Enabled = viewing
        If DataV IsNot Nothing Then
            DataV.AllowEdit = Not viewing
            ' Apply saves the one row that New added or Edit changes: the grid offers no new-row line.
            DataV.AllowNew = False
        End If
    End Sub

    Private Sub AdjustCategoryMenu()
        Dim organize As Boolean = _editMode = FormMode.View AndAlso TreeView1.SelectedNode IsNot Nothing AndAlso PermissionGranted(_listTableName, PMListPermission.OrganizeStructure, False)
        NMnuNewCategory.Enabled = organize
        NMnuEditCategory.Enabled = organize AndAlso TreeView1.SelectedNode.Parent IsNot Nothing
        NMnuDeleteCategory.Enabled = NMnuEditCategory.Enabled
    End Sub

    ''' <summary>
    ''' The grid's columns: those of the list table in the template, then the internal ones.
    ''' </summary>
    Private Sub FillGridColumns(isCarbon As Boolean)
        ArrayFormatGrid.Clear()
        Dim pos As Integer = 0
        AddFieldDescriptorToArray(ArrayFormatGrid, "id", True, "id", 0, HorizontalAlignment.Left, "", True, pos, _listTableName, Nothing, 0, False)
        pos += 1
        For Each col As PMColumn In PMDesc.PMcolumns.Values.Where(Function(c) c.TableName = _listTableName)
            AddFieldDescriptorToArray(ArrayFormatGrid, col, isCarbon, _listTableName)
        Next
        ' Reports and documents show the name and kind that FillReportsDataTable selects; the type
        ' number chooses how an item opens.
        If CalledFromForm = ListTableEnum.Reports OrElse CalledFromForm = ListTableEnum.Documents Then
            For Each itemCol As String In {"ItemName", "TYPENAME", "document_type"}
                AddFieldDescriptorToArray(ArrayFormatGrid, itemCol, itemCol = "document_type", GetResourceString("Column" & itemCol), If(itemCol = "ItemName", 250, 100), HorizontalAlignment.Left, "", True, ArrayFormatGrid.Count, _listTableName, Nothing, 0, False)
            Next
        End If
        pos = ArrayFormatGrid.Count
        For Each internalCol As String In {"Lnumber", "ltlabel", "FieldsDisplayed", "creationdate", "lastchguser", "lastchgdate"}
            If ArrayFormatGrid.Exists(Function(f) f.Name = internalCol) Then Continue For
            ' The number of a list table shows as the template's number column, caption and place included.
            If internalCol = "Lnumber" AndAlso PMDesc.PMInternalColumns.ContainsKey(_listTableName & ".number") Then
                AddFieldDescriptorToArray(ArrayFormatGrid, PMDesc.PMInternalColumns(_listTableName & ".number"), isCarbon, _listTableName)
                Continue For
            End If
            Dim hidden As Boolean = internalCol = "Lnumber" OrElse internalCol = "FieldsDisplayed"
            AddFieldDescriptorToArray(ArrayFormatGrid, internalCol, hidden, If(internalCol = "creationdate", My.Resources.DateDeCreation, If(internalCol = "ltlabel", My.Resources.Categorie, If(internalCol = "lastchgdate", My.Resources.LastChangeDate, If(internalCol = "lastchguser", My.Resources.Utilisateur, internalCol)))), If(hidden, 0, 100), HorizontalAlignment.Left, "", True, pos, _listTableName, Nothing, 0, False)
            pos += 1
        Next
    End Sub

    Private Function GetCurrentGridColValue(col As String) As String
        ' An empty cell (the new-row line's) gives Nothing, which the callers' CInt reads as 0.
        Dim value As String = Utility.GetGridColValue(dgList, dgList.CurrentRowIndex, col)
        Return If(value = "", Nothing, value)
    End Function

    Private Sub SelectRowByID(id As Integer)
        If DataV Is Nothing OrElse id < 0 Then Exit Sub
        ' A saved row can move in the sort, and Mono's grid repaints only its current and selected
        ' rows after the reset: every row is painted again.
        dgList.Invalidate()
        For i As Integer = 0 To DataV.Count - 1
            If Not IsDBNull(DataV(i)("id")) AndAlso CInt(DataV(i)("id")) = id Then
                dgList.CurrentRowIndex = i
                Exit For
            End If
        Next
    End Sub

    Private Sub PositionChanged(sender As Object, e As EventArgs)
        If _editMode = FormMode.View Then SetButtons()
    End Sub

    ''' <summary>
    ''' Back to viewing, the edited rows dropped.
    ''' </summary>
    Private Sub CancelEdit(reload As Boolean)
        ' Viewing first: a new row taken back afterwards leaves no current row behind the grid's end.
        _editMode = FormMode.View
        SetButtons()
        If DataV IsNot Nothing Then DataV.Table.RejectChanges()
        If reload Then ReLoadData()
    End Sub

    ''' <summary>
    ''' A copy of template, or a blank user, when the licence has room for one more.
    ''' </summary>
    Private Sub NewUser(template As PMUser)
        Try
            Dim customer As String = ""
            If Not CheckNumberOfLicenses(True, customer) Then Exit Sub
            Dim u As PMUser = If(template Is Nothing, New PMUser(), New PMUser(template))
            u.UserLevelID = GetListFilter()
            Dim EditDlg As New EditUser(u, FormMode.Insert)
            If EditDlg.ShowDialog() = DialogResult.OK Then
                u.LastChgUser = PMapp.GetChangeUserName()
                u.Save()
                _editedID = u.ID
                LoadData(GetListFilter(), False, searchTextBox.Text, _searchInAllColumns)
                SelectRowByIDorFirstRow(_editedID)
            End If
        Catch ex As DbException
            HandleSqlException(ex)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub HandleSqlException(ex As DbException)
        MessageBox.Show(My.Resources.ImpossibleDAppliquerLesModifications & vbCrLf & vbCrLf & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub Search(sender As Object, e As Elegant.Ui.CommandExecutedEventArgs)
        If Not ContainsFocus Then Exit Sub
        _searchInAllColumns = False
        LoadData(GetListFilter(), False, searchTextBox.Text, False)
    End Sub

    Private Sub SearchInAllColumns(sender As Object, e As Elegant.Ui.CommandExecutedEventArgs)
        If Not ContainsFocus Then Exit Sub
        _searchInAllColumns = True
        LoadData(GetListFilter(), False, searchTextBox.Text, True)
    End Sub

    Private Sub searchTextBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            LoadData(GetListFilter(), False, searchTextBox.Text, _searchInAllColumns)
        End If
    End Sub

#Region "Menu and grid handlers"
    ''' <summary>
    ''' Users: a new user; reports and documents: a file; other lists: a new row in the selected
    ''' category, saved by Apply.
    ''' </summary>
    Private Sub NMnuNew_Activate(sender As Object, e As EventArgs) Handles NMnuNew.Click
        Try
            If _listTableName = ListTableEnum.users.ToString Then
                NewUser(Nothing)
            ElseIf _listTableName = ListTableEnum.xlreports.ToString OrElse _listTableName = ListTableEnum.embededdocuments.ToString Then
                AddReportOrDoc()
            ElseIf DataV IsNot Nothing Then
                ' Inserting first: the position handler then leaves AllowNew as it is set here.
                _editMode = FormMode.Insert
                DataV.AllowNew = True
                Dim row As DataRowView = DataV.AddNew()
                row("id") = -1
                row("whoown") = If(TreeView1.SelectedNode Is Nothing, "", CStr(TreeView1.SelectedNode.Tag))
                ' The row joins the table now, so SetButtons can take the grid's new-row line away.
                row.EndEdit()
                _editedID = -1
                SetButtons()
                For i As Integer = 0 To DataV.Count - 1
                    If DataV(i).Row Is row.Row Then bindMgr.Position = i
                Next
            End If
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Users open their dialog; other lists are edited in the grid until pressed again, which
    ''' applies the changes.
    ''' </summary>
    Private Sub NMnuEdit_Activate(sender As Object, e As EventArgs) Handles NMnuEdit.Click
        Try
            If _listTableName = ListTableEnum.users.ToString Then
                EditUser()
            ElseIf _editMode = FormMode.View Then
                If getSelectedItemID(dgList) = -1 Then Exit Sub
                _editMode = FormMode.Update
                _editedID = getSelectedItemID(dgList)
            ElseIf Not Apply() Then
                CancelEdit(True)
            End If
            SetButtons()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub NMnuDelete_Activate(sender As Object, e As EventArgs) Handles NMnuDelete.Click
        Try
            If _listTableName = ListTableEnum.xlreports.ToString OrElse _listTableName = ListTableEnum.embededdocuments.ToString Then
                DeleteReportOrDoc()
                Exit Sub
            End If
            Dim id As Integer = getSelectedItemID(dgList)
            If id = -1 OrElse MsgBox(My.Resources.ConfirmezVousLoperation, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Text) <> MsgBoxResult.Yes Then Exit Sub
            PMDesc.DeleteListItem(id, CalledFromForm, _listTableName, GetGridColDateValue(dgList, dgList.CurrentRowIndex, "lastchgdate"))
            ReLoadData()
        Catch ex As PMListItemInUseException
            MessageBox.Show(My.Resources.SuppressionImpossible & vbCrLf & My.Resources.ListItemInUse, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Catch ex As DbException
            HandleSqlException(ex)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' A sub-category of the selected one: its id adds the next free 4-digit group to the parent's.
    ''' </summary>
    Private Sub NMnuNewCategory_Activate(sender As Object, e As EventArgs) Handles NMnuNewCategory.Click
        Try
            Dim parent As TreeNode = TreeView1.SelectedNode
            If parent Is Nothing Then Exit Sub
            Dim parentID As String = CStr(parent.Tag)
            Dim nextGroup As Integer = 1
            For Each child As TreeNode In parent.Nodes
                Dim tag As String = CStr(child.Tag)
                If tag.Length = parentID.Length + 4 Then nextGroup = Math.Max(nextGroup, CInt(tag.Substring(parentID.Length)) + 1)
            Next
            Dim newID As String = parentID & nextGroup.ToString("0000")
            Dim label As String = My.Resources.Categorie & " " & nextGroup
            Using cmd As DbCommand = MasterConMgr.CreateCommand(SQL.INSERTTREE)
                CommandAddParameter(cmd, "?id", newID)
                CommandAddParameter(cmd, "?source", _listTableName)
                CommandAddParameter(cmd, "?label", label)
                cmd.ExecuteNonQuery()
            End Using
            Dim node As TreeNode = parent.Nodes.Add(newID, label)
            node.Tag = newID
            TreeView1.SelectedNode = node
            TreeView1.LabelEdit = True
            node.BeginEdit()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub NMnuEditCategory_Activate(sender As Object, e As EventArgs) Handles NMnuEditCategory.Click
        If TreeView1.SelectedNode Is Nothing Then Exit Sub
        TreeView1.LabelEdit = True
        TreeView1.SelectedNode.BeginEdit()
    End Sub

    ''' <summary>
    ''' An empty category and its sub-categories; one that still holds rows stays.
    ''' </summary>
    Private Sub NMnuDeleteCategory_Activate(sender As Object, e As EventArgs) Handles NMnuDeleteCategory.Click
        Try
            Dim node As TreeNode = TreeView1.SelectedNode
            If node Is Nothing OrElse node.Parent Is Nothing Then Exit Sub
            Dim tag As String = CStr(node.Tag)
            Using cmd As DbCommand = MasterConMgr.CreateCommand($"SELECT COUNT(*) FROM {_listTableName} WHERE whoown LIKE ?tag")
                CommandAddParameter(cmd, "?tag", tag & "%")
                If CInt(cmd.ExecuteScalar()) > 0 Then
                    MessageBox.Show(My.Resources.SuppressionImpossible, node.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            End Using
            If MsgBox(My.Resources.ConfirmezVousLoperation, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, node.Text) <> MsgBoxResult.Yes Then Exit Sub
            Using cmd As DbCommand = MasterConMgr.CreateCommand("DELETE FROM list_tree WHERE source = ?source AND id LIKE ?id")
                CommandAddParameter(cmd, "?source", _listTableName)
                CommandAddParameter(cmd, "?id", tag & "%")
                cmd.ExecuteNonQuery()
            End Using
            PopulateTreeView(False)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub NMNUEXportXL_Activate(sender As Object, e As EventArgs) Handles NMNUEXportXL.Click
        Try
            If PermissionGranted(_listTableName, PMListPermission.Export) Then XLRoutines.CSVExport(Text, dgList, SQLQuery, True, False)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub RefreshDisplay_Activate(sender As Object, e As EventArgs) Handles RefreshDisplay.Click
        ReLoadData()
    End Sub

    Private Sub ResetDefaults_Activate(sender As Object, e As EventArgs) Handles ResetDefaults.Click
        Try
            DeleteGridColumnsSettings(_listTableName)
            InitializeGrid()
            ReLoadData()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' The row under the pointer becomes the dragged object; Timer1 starts the drag if the
    ''' button is still down.
    ''' </summary>
    Private Sub dgList_MouseDown(sender As Object, e As MouseEventArgs) Handles dgList.MouseDown
        Dim hit As DataGrid.HitTestInfo = dgList.HitTest(e.X, e.Y)
        ' The new-row line (*) holds no item yet: its id is DBNull.
        If e.Button <> MouseButtons.Left OrElse hit.Row < 0 OrElse _editMode <> FormMode.View OrElse IsDBNull(dgList(hit.Row, 0)) Then Exit Sub
        PMDescriptor.DraggingObject.TheDraggedCustomerRow = hit.Row
        PMDescriptor.DraggingObject.ChildListItemID = CInt(dgList(hit.Row, 0))
        PMDescriptor.DraggingObject.ChildListNumber = Utility.GetGridColValue(dgList, hit.Row, "Lnumber")
        Dim parentIdx As Integer = dgList.IndexByName("ParentID")
        PMDescriptor.DraggingObject.ChildListParentID = If(parentIdx > -1 AndAlso Not IsDBNull(dgList(hit.Row, parentIdx)), CInt(dgList(hit.Row, parentIdx)), 0)
        PMDescriptor.DraggingObject.ChildListFieldsDisplayed = Utility.GetGridColValue(dgList, hit.Row, "FieldsDisplayed")
        PMDescriptor.DraggingObject.DraggingFromWhichForm = _listTableName
        PMDescriptor.DraggingObject.DraggingSource = Me
        Timer1.Interval = 150
        Timer1.Start()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        If Control.MouseButtons = MouseButtons.Left AndAlso PMDescriptor.DraggingObject.TheDraggedCustomerRow > -1 Then dgList.DoDragDrop(dgList, DragDropEffects.Copy)
    End Sub

    ''' <summary>
    ''' A list opened to pick a value sends the clicked row to the detail sheet.
    ''' </summary>
    Private Sub dgList_MouseUp(sender As Object, e As MouseEventArgs) Handles dgList.MouseUp
        Timer1.Stop()
        Dim row As Integer = PMDescriptor.DraggingObject.TheDraggedCustomerRow
        PMDescriptor.DraggingObject.TheDraggedCustomerRow = -1
        PMDescriptor.DraggingObject.DraggingFromWhichForm = String.Empty
        If row > -1 AndAlso _PMControlValue IsNot Nothing AndAlso e.Button = MouseButtons.Left AndAlso e.Clicks > 1 Then
            AddPMControlValue(CInt(dgList(row, 0)), Utility.GetGridColValue(dgList, row, "Lnumber"))
            If UserSettings.CloseListOnSelectData Then Hide()
        End If
        PMDescriptor.DraggingObject.ChildListItemID = -1
    End Sub

    Private Sub TreeView1_MouseDown(sender As Object, e As MouseEventArgs) Handles TreeView1.MouseDown
        Dim node As TreeNode = TreeView1.GetNodeAt(e.X, e.Y)
        If node IsNot Nothing Then TreeView1.SelectedNode = node
        CurrentyDraggingTree = False
        AdjustCategoryMenu()
    End Sub
#End Region

End Class

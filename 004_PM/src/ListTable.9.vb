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
        If DataV IsNot Nothing Then DataV.AllowEdit = Not viewing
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
        pos = ArrayFormatGrid.Count
        For Each internalCol As String In {"Lnumber", "ltlabel", "FieldsDisplayed", "creationdate", "lastchguser", "lastchgdate"}
            If ArrayFormatGrid.Exists(Function(f) f.Name = internalCol) Then Continue For
            Dim hidden As Boolean = internalCol = "Lnumber" OrElse internalCol = "FieldsDisplayed"
            AddFieldDescriptorToArray(ArrayFormatGrid, internalCol, hidden, If(internalCol = "creationdate", My.Resources.DateDeCreation, If(internalCol = "ltlabel", My.Resources.Categorie, internalCol)), If(hidden, 0, 100), HorizontalAlignment.Left, "", True, pos, _listTableName, Nothing, 0, False)
            pos += 1
        Next
    End Sub

    Private Function GetCurrentGridColValue(col As String) As String
        Return Utility.GetGridColValue(dgList, dgList.CurrentRowIndex, col)
    End Function

    Private Sub SelectRowByID(id As Integer)
        If DataV Is Nothing OrElse id < 0 Then Exit Sub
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
        If DataV IsNot Nothing Then DataV.Table.RejectChanges()
        _editMode = FormMode.View
        SetButtons()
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

End Class

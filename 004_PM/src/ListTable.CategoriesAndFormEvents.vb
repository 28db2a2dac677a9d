' Handles the list form's category tree and the life cycle of its edited records. Dropping grid
' rows on a tree node sets their whoown category. Dropping one tree node on another renumbers the
' category ids in list_tree and rewrites the whoown values that point to them. Category ids are
' chains of 4-digit groups: a node's Tag is its parent's Tag plus its own group, so tree tags,
' list_tree ids and whoown columns must change together. Apply is shared by the Apply menu and the
' closing prompt, while CloseForm, FormClosing and VisibleChanged decide whether a window is
' hidden for reuse or really closed.
Imports System.Data.Common
Imports LorsaTro.Data
Imports ProMoPlus.Apps
Imports LorsaTro.Common

Partial Friend Class ListTable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the report-field dialog modally over the shared PMcolumns collection, and reports any
    ''' error instead of passing it to the menu.
    ''' </summary>
    Private Sub MnuReportFields_Activate(sender As Object, e As EventArgs) Handles MnuReportFields.Click
        Try
            Dim frmReportFields As New ReportFields(PMDesc.PMcolumns)
            frmReportFields.ShowDialog()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Called with the tree node a grid row was dropped on. The node's Tag, a category id, becomes
    ''' the whoown of the dragged record, or of every selected record when the dragged row is part
    ''' of the selection. batchMode records whether an update was confirmed and is passed to
    ''' RestoreNodePosition at the end, even when the connection could not be opened.
    ''' </summary>
    Private Sub AssignCategory(ByVal targetNode As TreeNode)
        Dim CMD As DbCommand
        Dim myDA As DbDataAdapter
        Dim dt As DataTable
        Dim DTV As DataView
        Dim intI, intI1 As Integer
        Dim strTemp, displayText As String
        Dim intId As Integer
        Dim batchMode As Boolean

        CMD = MasterConMgr.CreateCommand()
        myDA = MasterConMgr.CreateDataAdapter()

        dt = New DataTable
        ' Column 0 of the grid holds the record id, and the dragged row index comes from the
        ' shared drag state.
        intId = dgList(PMDescriptor.DraggingObject.TheDraggedCustomerRow, 0)

        If ConnectionOpen() Then
            CMD.Connection = Master()
            CMD.CommandText = String.Format("SELECT * FROM {0} WHERE id = {1}", _listTableName, Format(Convert.ToInt32(intId), "0"))
            myDA.SelectCommand = CMD
            myDA.Fill(dt)
            DTV = New DataView(dt)
            DTV.RowFilter = ""
            DTV.Sort = ""
            ' Only a record found exactly once goes on to the prompt; zero or several matches end
            ' in a Beep with nothing changed.
            If DTV.Count = 1 Then
                Select Case CalledFromForm
                    Case ListTableEnum.TABLE_Users, ListTableEnum.TABLE_Teams
                        strTemp = DTV(0).Row.Item("whoown")
                        displayText = DTV(0).Row.Item("username")
                        ' When the dragged row is among the selected rows, the prompt speaks of
                        ' all selected records, which matches the batch branch below.
                        If dgList.IsSelected(PMDescriptor.DraggingObject.TheDraggedCustomerRow) Then
                            intI1 = MsgBox(String.Format(My.Resources.CetteOperationVaAffecterLaCategorieRTousLesUtilisateurs, targetNode.Text) & vbNewLine & vbNewLine &
                                        My.Resources.ConfirmezVousLoperation,
                                        MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.AffectationDUneCategorie)
                        Else
                            intI1 = MsgBox(String.Format(My.Resources.INFO11, targetNode.Text, displayText) & vbNewLine & vbNewLine &
                                        My.Resources.ConfirmezVousLoperation,
                                        MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.AffectationDUneCategorie)
                        End If

                    Case Else
                        strTemp = DTV(0).Row.Item("whoown")
                        displayText = DTV(0).Row.Item("number")
                        If dgList.IsSelected(PMDescriptor.DraggingObject.TheDraggedCustomerRow) Then
                            intI1 = MsgBox(String.Format(My.Resources.INFO1, targetNode.Text) & vbNewLine & vbNewLine &
                                    My.Resources.ConfirmezVousLoperation,
                                    MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.AffectationDUneCategorie)
                        Else
                            intI1 = MsgBox(String.Format(My.Resources.INFO2, targetNode.Text, displayText) & vbNewLine & vbNewLine &
                                    My.Resources.ConfirmezVousLoperation,
                                    MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.AffectationDUneCategorie)
                        End If

                End Select
                ' A No answer leaves batchMode False and skips every update, but the connection is
                ' still closed below.
                If intI1 = MsgBoxResult.Yes Then
                    batchMode = True
                    If Not dgList.IsSelected(PMDescriptor.DraggingObject.TheDraggedCustomerRow) Then
                        CMD.Connection = Master()
                        ' Single-record path: only the dragged row's whoown changes. On failure
                        ' the connection is closed before the exception is rethrown to the caller.
                        CMD.CommandText = String.Format("UPDATE {0} SET whoown = {1} WHERE id = {2}", _listTableName, SQLString(targetNode.Tag), Format(Convert.ToInt32(intId), "0"))
                        Try
                            CMD.ExecuteNonQuery()
                        Catch
                            ConnectionClose()
                            Throw
                        End Try
                    Else
                        Try
                            ' Batch path: walks every grid row and re-reads each selected record
                            ' before updating it. An error stops the loop and is reported here
                            ' instead of being passed to the caller.
                            For intI = 0 To dgList.RowsCount - 1
                                If dgList.IsSelected(intI) Then
                                    intId = dgList(intI, 0)
                                    CMD.Connection = Master()
                                    CMD.CommandText = String.Format("SELECT * FROM {0} WHERE id = {1}", _listTableName, Format(Convert.ToInt32(intId), "0"))
                                    myDA.SelectCommand = CMD
                                    myDA.Fill(dt)
                                    DTV = New DataView(dt)
                                    DTV.RowFilter = ""
                                    DTV.Sort = ""
                                    If DTV.Count >= 1 Then
                                        CMD.Connection = Master()
                                        Select Case CalledFromForm
                                            Case ListTableEnum.TABLE_Users, ListTableEnum.TABLE_Teams
                                                strTemp = DTV(0).Row.Item("whoown")
                                                displayText = DTV(0).Row.Item("username")
                                            Case Else
                                                strTemp = DTV(0).Row.Item("whoown")
                                                displayText = DTV(0).Row.Item("number")
                                        End Select
                                        CMD.CommandText = String.Format("UPDATE {0} SET whoown = {1} WHERE id = {2}", _listTableName, SQLString(targetNode.Tag), Format(Convert.ToInt32(intId), "0"))
                                        CMD.ExecuteNonQuery()
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                            HandleGeneralError(ex, True, "")
                        End Try
                    End If
                End If
            Else
                Beep()
            End If
            ' Reached on every path that opened the connection, including the declined and
            ' not-found cases.
            ConnectionClose()
        Else
            'is not open, shut it down
            Outl.CloseTheConnection()
        End If
        RestoreNodePosition(batchMode)
    End Sub

    ''' <summary>
    ''' Moves sourceNode under targetNode and renumbers the category ids stored in list_tree. For
    ''' users and teams, a second Yes/No/Cancel prompt (Cancel is the default) decides whether the
    ''' main table's whoown values follow the renumbering too (batchMode). Other lists only update
    ''' list_tree and the list table. Declining any prompt jumps to CancelReorg with nothing
    ''' changed.
    ''' </summary>
    Private Sub OrganizeStructure(ByVal sourceNode As TreeNode, ByVal targetNode As TreeNode)
        Dim TempPrefix, newPrefix, inserted, oldPrefix As String
        Dim intMax1, intJ, intI, intI1, p As Integer
        Dim dt As DataTable
        Dim DTV As DataView
        Dim batchMode As Boolean
        Dim TV As TreeView = TreeView1

        dt = New DataTable
        batchMode = False
        If CalledFromForm = ListTableEnum.TABLE_Users Or CalledFromForm = ListTableEnum.TABLE_Teams Then
            p = MsgBox(String.Format(My.Resources.INFO14, sourceNode.Text, targetNode.Text) & vbNewLine & vbNewLine &
                    My.Resources.ConfirmezVousLoperation,
                    MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.QUESTION1)
            If p = MsgBoxResult.Yes Then
                p = MsgBox(My.Resources.QUESTION2 & vbNewLine & vbNewLine &
                    My.Resources.INFO15 & vbNewLine & vbNewLine &
                    My.Resources.QUESTION3,
                    MsgBoxStyle.YesNoCancel + MsgBoxStyle.Exclamation + MsgBoxStyle.DefaultButton3, My.Resources.QUESTION4)
                If p = MsgBoxResult.Yes Then
                    batchMode = True
                ElseIf p = MsgBoxResult.No Then
                    batchMode = False
                Else
                    GoTo CancelReorg
                End If
            Else
                GoTo CancelReorg
            End If
        Else
            p = MsgBox(String.Format(My.Resources.INFO16, sourceNode.Text, targetNode.Text) & vbNewLine & vbNewLine &
                My.Resources.ConfirmezVousLoperation,
                MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Resources.QUESTION5)
            If p <> MsgBoxResult.Yes Then
                GoTo CancelReorg
            End If
        End If

        ' The tree is rearranged first, so sourceNode.Parent below already reflects the new
        ' position.
        sourceNode.Remove()
        If targetNode Is Nothing Then
            TV.Nodes.Add(sourceNode)
        Else
            targetNode.Nodes.Add(sourceNode)
        End If
        sourceNode.EnsureVisible()
        TV.SelectedNode = sourceNode

        Dim parentNode As TreeNode = sourceNode.Parent
        Dim newParentPrefix, prefix As String
        ' prefix keeps the node's old id, which is needed to find its rows in list_tree before the
        ' Tag is overwritten at the end.
        prefix = sourceNode.Tag


        If Len(parentNode.Tag) >= 4 Then
            'parentNode belongs to the hierarchical group
            newParentPrefix = parentNode.Tag
        Else
            'parentNode is the root
            newParentPrefix = ""
        End If
        'The moved node gets the first free number among the children of its new parent
        '(a gap left by a deleted child), otherwise the greatest existing child number + 1.
        'intJ stores the previous child number, intI1 the number given to the moved node (newPrefix)
        Dim intGroupLen = 4
        intMax1 = 0
        intI1 = 0
        intJ = 0
        Dim cnx As ConnectionManager = MasterConMgr
        ' All reads and updates below run in one transaction that is committed only after every id
        ' and whoown statement has run; an exception before Commit leaves it uncommitted.
        Using cnx
            cnx.OpenConnection()
            Using tsc As DbTransaction = cnx.BeginTransaction()
                Using cmdT As DbCommand = cnx.CreateCommand("", tsc)
                    'Find the existing child items of the new parent
                    If Trim(newParentPrefix) <> "" Then
                        cmdT.CommandText = $"SELECT * FROM list_tree WHERE source = '{_listTableName.ToString()}' AND id LIKE {SQLString(Trim(newParentPrefix & "%"))}  AND id <> '' ORDER BY id"
                    Else
                        ' At root level every row of this source is read, and the length check
                        ' below then keeps only the 4-character top-level ids.
                        cmdT.CommandText = $"SELECT label, id FROM list_tree WHERE source = '{_listTableName.ToString()}' AND id <> '' ORDER BY id"
                    End If
                    Using myDA As DbDataAdapter = cnx.CreateDataAdapter()
                        'Load existing record
                        myDA.SelectCommand = cmdT
                        myDA.Fill(dt)
                        DTV = New DataView(dt)
                        DTV.RowFilter = ""
                        DTV.Sort = ""
                        For intI = 0 To DTV.Count - 1
                            'Find the number of each direct child of the target node
                            If Len(DTV(intI).Row.Item("id")) = Len(Trim(newParentPrefix)) + intGroupLen Then
                                ' The last 4 characters are the child's own group number,
                                ' converted to Integer on assignment.
                                intMax1 = Strings.Right(DTV(intI).Row.Item("id"), intGroupLen)
                                ' Example: with new parent 0002 and children 00020001 and
                                ' 00020003, the first child sets intJ to 1. The second has 3 > 2,
                                ' so intI1 becomes 2 and the moved node gets 0002. With children
                                ' 0001 and 0002 there is no gap, so intI1 stays 0 and later
                                ' becomes intMax1 + 1 = 3.
                                If intI1 = 0 AndAlso intMax1 > intJ + 1 Then intI1 = intJ + 1
                                intJ = intMax1
                            End If
                        Next
                        ' Also covers a parent with no children: intMax1 stays 0, so the first
                        ' number is 1, formatted as 0001.
                        If intI1 = 0 Then intI1 = intMax1 + 1
                        newPrefix = Format(intI1, "0000")
                        'Find the moved node and its children
                        If Trim(newParentPrefix) <> "" Then
                            cmdT.CommandText = $"SELECT * FROM list_tree WHERE source = '{_listTableName.ToString()}' AND id LIKE {SQLString(prefix & "%")}  AND id <> '' ORDER BY id"
                        Else
                            ' At root level all rows are read again; the Left test below narrows
                            ' them to the moved subtree.
                            cmdT.CommandText = $"SELECT label, id FROM list_tree WHERE source = '{_listTableName.ToString()}' AND id <> '' ORDER BY id"
                        End If
                        'Load existing record
                        myDA.SelectCommand = cmdT
                        myDA.Fill(dt)
                        DTV = New DataView(dt)
                        DTV.RowFilter = ""
                        DTV.Sort = ""
                        For intI = 0 To DTV.Count - 1
                            ' Matches the moved node itself and every descendant, since they all
                            ' start with its old id.
                            If Strings.Left(DTV(intI).Row.Item("id"), Len(prefix)) = prefix Then
                                'The node is the moved node or one of its children
                                inserted = DTV(intI).Row.Item("id")
                                ' Descendants keep the part of their id after the old prefix.
                                ' Example: moving 0001 to become child 0002 of parent 0002 turns
                                ' 00010005 into 000200020005, and 0001 itself into 00020002.
                                If Len(inserted) > Len(prefix) Then
                                    oldPrefix = Trim(Mid(inserted, Len(prefix) + 1, 255))
                                    TempPrefix = Trim(newParentPrefix) & newPrefix & oldPrefix
                                Else
                                    TempPrefix = Trim(newParentPrefix) & newPrefix
                                End If
                                DTV(intI).Row.Item("id") = TempPrefix
                                ' Update the id in the tree table and the whoown fields of the list table
                                cmdT.CommandText = String.Format("UPDATE list_tree SET id = {1} WHERE source = {0} AND id = {2}", SQLString(_listTableName), SQLString(TempPrefix), SQLString(inserted))
                                cmdT.ExecuteNonQuery()
                                ' Records of this list that referenced the old id are moved to the
                                ' new one, so their category membership is kept.
                                cmdT.CommandText = String.Format("UPDATE {0} SET whoown = {1} WHERE whoown LIKE {2}", _listTableName, SQLString(TempPrefix), SQLString(inserted))
                                cmdT.ExecuteNonQuery()
                                If batchMode Then
                                    'also update the whoown fields of the main table
                                    cmdT.CommandText = String.Format("UPDATE {0} SET whoown = {1} WHERE whoown = {2}", PMDesc.MainTableName, SQLString(TempPrefix), SQLString(inserted))
                                    cmdT.ExecuteNonQuery()

                                End If

                            End If
                        Next
                        ' The tree tags are rewritten after the database statements, to the same
                        ' ids written to list_tree.
                        sourceNode.Tag = Trim(newParentPrefix) & newPrefix
                        RetagSubCategories(sourceNode)
                    End Using
                End Using
                tsc.Commit()
            End Using
        End Using
        ' Skips the CancelReorg label, which only serves as the target of the declined prompts.
        Exit Sub

CancelReorg:
    End Sub

    ''' <summary>
    ''' The sub-categories of a moved category take its new id before their own 4-digit group, as
    ''' in list_tree.
    ''' </summary>
    Private Sub RetagSubCategories(node As TreeNode)
        ' Depth-first, so each child is retagged before its own children read its Tag. Example: a
        ' parent now tagged 00020002 with a child tagged 00010005 gives 000200020005.
        For Each child As TreeNode In node.Nodes
            child.Tag = CStr(node.Tag) & Strings.Right(CStr(child.Tag), 4)
            RetagSubCategories(child)
        Next
    End Sub

    Private Sub MnuApply_Activate(sender As Object, e As EventArgs) Handles MnuApply.Click
        ' The Boolean result is ignored here, because Apply already shows its own failure
        ' messages.
        Apply()
    End Sub


    ''' <summary>
    ''' Saves the current grid record and returns True only when the save path finished with no row
    ''' errors; every failure shows a message and returns False. FormClosing uses the result to
    ''' decide whether the window may close.
    ''' </summary>
    Private Function Apply() As Boolean
        Try
            Me.Cursor = Cursors.WaitCursor

            With dgList
                ' Pushes the cell being edited into the bound row before it is read; without this
                ' the last typed value would be missing from the changes.
                .EndEdit(.TableStyles(0).GridColumnStyles(.CurrentCell.ColumnNumber), .CurrentCell.RowNumber, False)
            End With

            Dim dataRv As DataRowView = CType(bindMgr.Current, DataRowView)

            'In case of non-numbered user records, Lnumber will be empty string and never saved to DB
            'making conflicts with duplicate field. So we avoid saving such record.
            If String.IsNullOrEmpty(dataRv.Item("Lnumber").ToString()) AndAlso
               Not PMDesc.PMtables(_listTableName).UseAutoNumbering Then
                ' Nothing is saved and the form stays in edit mode.
                MessageBox.Show(My.Resources.MsgBox_EmptyNumber, PMDesc.PMInternalColumns(_listTableName & ".number").ShownFieldName,
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            bindMgr.EndCurrentEdit()
            ' Rows with column errors block saving; the method then falls through and returns
            ' False.
            If DataV.Table.GetErrors.Count = 0 Then
                Dim dt As DataTable
                dt = DataV.Table.GetChanges
                ' With no pending changes nothing is sent, but the form still returns to view
                ' mode.
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    ' The grid's lastchgdate for the current row is sent with the changes. A
                    ' record changed or deleted in the meantime surfaces as the
                    ' ProjectChangedException caught below.
                    PMDesc.SaveListItem(_listTableName, _editMode = FormMode.Insert, dataRv.Item("id"), dt, GetGridColDateValue(dgList, dgList.CurrentRowIndex, "lastchgdate"))
                    ' SaveListItem leaves the saved values in the change table. Copying them back
                    ' lets the grid show the assigned id, number and audit fields of a new record.
                    dataRv.Item("id") = dt.Rows(0).Item("id")
                    dataRv.Item("Lnumber") = dt.Rows(0).Item("Lnumber")
                    dataRv.Item("FieldsDisplayed") = dt.Rows(0).Item("FieldsDisplayed")
                    dataRv.Item(ListCols.creationdate) = dt.Rows(0).Item(ListCols.creationdate)
                    dataRv.Item(ListCols.lastchgdate) = dt.Rows(0).Item(ListCols.lastchgdate)
                    dataRv.Item(ListCols.lastchguser) = dt.Rows(0).Item(ListCols.lastchguser)
                    bindMgr.EndCurrentEdit()
                    ' AcceptChanges clears the pending state, so the next GetChanges does not send
                    ' this edit again.
                    DataV.Table.AcceptChanges()
                End If

                _editMode = FormMode.View
                DataV.AllowEdit = False
                SetButtons()

                ' The row is reselected by id because an inserted row's id is only known after
                ' saving.
                SelectRowByIDorFirstRow(CInt(dataRv.Item("id")))
            End If
            If DataV.Table.GetErrors.Count = 0 Then Return True
        Catch ex As ProjectChangedException
            MessageBox.Show(My.Resources.MsgBox_RecordChangedOrDeleted)
        Catch ex As DbException
            HandleSqlException(ex)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' After a failed save while still editing, the grid moves back to the edited record if the
        ' current row drifted away from it.
        If _editMode <> FormMode.View AndAlso CInt(CType(bindMgr.Current, DataRowView).Item("id")) <> _editedID Then
            SelectRowByID(_editedID)
        End If
        Return False
    End Function

    Private Sub ListTable_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If searchTextBox.Visible Then
            ' Selecting the whole text means that typing after the window is reactivated replaces
            ' the previous search.
            searchTextBox.SelectAll()
            searchTextBox.Focus()
        End If
    End Sub

    Private Sub ListTable_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Layout is stored under the key "<calling form>.<table>", the same key ListTable_Load
            ' reads, so each calling context keeps its own settings per table. A grid with no data
            ' source stores an empty sort.
            StoreGridColumnsSettings(_listTableName, dgList)
            StoreWindowSettings(String.Format("{0}.{1}", CalledFromForm, _listTableName), Me,
                                If(dgList.DataSource Is Nothing, "", CType(dgList.DataSource, DataView).Sort),
                                DevExpress.Data.ColumnSortOrder.Descending, _searchInAllColumns AndAlso PMDesc.MemorizeSearchOptionsForChildTables)
            PMapp.SaveUserSettings()
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub ListTable_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Unsaved edits offer Yes (save, and close only if Apply succeeds), No (discard) or Cancel
        ' (stay open).
        If _editMode <> FormMode.View Then
            Select Case MessageBox.Show(My.Resources.MsgBoxApplyChangesQ, Text, MessageBoxButtons.YesNoCancel)
                Case Windows.Forms.DialogResult.Yes
                    e.Cancel = Not Apply()
                Case Windows.Forms.DialogResult.No
                    CancelEdit(True)
                Case Windows.Forms.DialogResult.Cancel
                    e.Cancel = True
            End Select
        End If

        ' When the user closes a non-modal window with _hideWindow set, the window is only hidden
        ' and the instance is kept. The teams list is always really closed, and CloseForm clears
        ' _hideWindow to force a real close.
        If Not e.Cancel AndAlso e.CloseReason = CloseReason.UserClosing AndAlso Not Modal AndAlso _hideWindow AndAlso
           CalledFromForm <> ListTableEnum.TABLE_Teams Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Public Sub CloseForm()
        Try
            ' Cleared first so FormClosing does not turn this close into a hide; the unsaved-edit
            ' prompt still runs.
            _hideWindow = False
            Me.Close()
        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
    End Sub

    Private Sub NMnuNewCopy_Activate(sender As Object, e As EventArgs) Handles NMnuNewCopy.Click
        NewUser(SelectedUser)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has no current row, and NewUser then receives Nothing.
    ''' </summary>
    Private Function SelectedUser() As PMUser
        '-1 should not happen as menu should be disabled if no record is selected
        Dim dgRowIndex As Integer = dgList.CurrentRowIndex

        Dim Usr As PMUser = Nothing
        If dgRowIndex > -1 Then Usr = New PMUser(CInt(dgList(dgRowIndex, 0)))

        Return Usr
    End Function

    ''' <summary>
    ''' Adds one ribbon button per child table of this list. Each table name is registered in
    ''' ListTables with no window yet, and the window is created on the first click. The button Tag
    ''' carries the table name that MNUListTable_Activate reads back.
    ''' </summary>
    Private Sub InitTableButtons()
        Try
            For Each tblName As String In PMDesc.ListChildPMTables(_listTableName)
                Dim pmTbl As PMTable = PMDesc.PMtables(tblName)
                ListTables.Add(tblName, Nothing)
                getUserImage(pmTbl.Image, "PM.defaultItem.png")
                Dim btn As Elegant.Ui.Button = New Elegant.Ui.Button
                With btn
                    .Text = pmTbl.ShownFieldName
                    .ScreenTip.Caption = pmTbl.ShownFieldName
                    .ScreenTip.Text = pmTbl.ShownFieldName
                    .SmallImages.SetImage(Elegant.Ui.ButtonState.Normal, My.Resources.User_Blue)
                    .Tag = pmTbl.TableName
                End With

                AddHandler btn.Click, AddressOf MNUListTable_Activate
                RibbonGroupLists.Controls.Add(btn)
            Next

        Catch ex As Exception
            HandleGeneralError(ex, False, "")
        End Try
        ' Logged even when building the buttons failed.
        WriteToLog("<-InitTableButtons")

    End Sub

    ''' <summary>
    ''' listWindow is ByRef. MNUListTable_Activate passes a ListTables entry, and VB writes the new
    ''' window back into that entry after the call, so a later open or VisibleChanged can find and
    ''' close it.
    ''' </summary>
    Private Sub DisplayListWindow(ByRef listWindow As ListTable, callingForm As ListTableEnum, captionText As String,
                                  modalWindow As Boolean, listTableName As String, Optional isAdmin As Boolean = False)
        Try
            'Close any existing child window for the same child table
            If ListTables(listTableName) IsNot Nothing Then ListTables(listTableName).CloseForm()

            listWindow = New ListTable(callingForm, listTableName, isAdmin, Nothing)
            ' The parent id is column 0 of this grid's current row.
            listWindow.ParentID = dgList(dgList.CurrentRowIndex, 0)

            listWindow.Text = captionText & " " + String.Format(My.Resources.SubFormText_ParentNumberID, GetCurrentGridColValue("Lnumber"),
                                                         listWindow.ParentID.ToString())

            ' Owned by this form, so the child window stays tied to the form that opened it.
            listWindow.Owner = Me
            listWindow.TopMost = False
            listWindow.Show()

        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub MNUListTable_Activate(ByVal sender As Object, ByVal e As EventArgs)
        ' sender is a ribbon button built in InitTableButtons: its Tag is the child table name and
        ' its screen tip supplies the caption.
        DisplayListWindow(ListTables(CStr(CType(sender, Control).Tag)), ListTableEnum.ShowList,
                          CType(sender, Elegant.Ui.ButtonBase).ScreenTip.Text, False, CStr(CType(sender, Control).Tag))
    End Sub

    Private Sub ListTable_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Reads the settings under the same key that FormClosed writes.
        WindowUtility.ApplyWindowSettings(LoadWindowSettings($"{CalledFromForm}.{_listTableName}"), Me)

        'Initial placing of the search text box
        Dim searchLocation = Me.PointToClient(txtSearch.Parent.PointToScreen(txtSearch.Location))
        searchTextBox.Size = TextBoxSearchPanel.Size
        searchTextBox.Location = searchLocation

        AddHandler searchTextBox.KeyDown, AddressOf searchTextBox_KeyDown

        Me.Controls.Add(searchTextBox)
        searchTextBox.BringToFront()
        searchTextBox.Focus()
        txtSearch.Visible = False
        CustomizeMenu()
    End Sub

    Private Sub ListTable_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        'Close all opened child windows as they might be displaying outdated data (e.g. when the MainTable is reloaded with a new scenario
        'and previously opened child window belongs to another scenario)
        For Each listWindow As ListTable In ListTables.Values
            ' VisibleChanged fires when the form is shown as well as when it is hidden, so
            ' children are closed in both cases; entries that were never opened are Nothing and
            ' are skipped.
            If listWindow IsNot Nothing Then listWindow.CloseForm()
        Next
    End Sub

    Private Function GetListFilter() As String
        ' Returns the selected tree node's category id as the list filter. User-selection mode and
        ' the case with no selected node both give an empty filter.
        If CalledFromForm = ListTableEnum.SelectUser Then
            Return ""
        ElseIf TreeView1.SelectedNode IsNot Nothing Then
            Return TreeView1.SelectedNode.Tag
        Else
            Return ""
        End If
    End Function


    Private Sub SelectRowByIDorFirstRow(id As Integer)
        ' Clears the current highlight and moves to the record with the given id. The resulting
        ' current row, if any, is then highlighted so it shows as selected.
        UnSelectCurrentGridRow(dgList)
        SelectRowByID(id)

        If dgList.CurrentRowIndex > -1 AndAlso
           Not dgList.IsSelected(dgList.CurrentRowIndex) Then
            dgList.Select(dgList.CurrentRowIndex)
        End If
    End Sub

End Class

' Loads the rows of a list form into the grid and keeps the category tree beside it in step with
' the grid. LoadData chooses a sort and turns the search text into a LIKE condition. It then
' builds a query for the kind of form, or hands the work to the report/form or domain-access
' fillers, and binds the result to dgList. The tree events drive it: selecting a node reloads the
' grid filtered by that node's Tag, and renaming a node writes to list_tree. Drag-and-drop either
' assigns a grid row to a category or moves a tree branch, and IsTreeViewDropAllowed decides
' whether a drop is allowed. Drag state lives in the shared DraggingObject fields and the
' CurrentyDraggingTree flag, which MouseUp and DragEnter reset so that a finished or refused drag
' does not block the reloads that AfterSelect performs.
Imports ProMoPlus.Common
Imports ProMoPlus.Apps
Imports ProMoPlus.Apps.PMDescriptor
Imports ColumnDragDataGrid
Imports LorsaTro.Data
Imports LorsaTro.Common

Partial Friend Class ListTable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' PassedFilter is the whoown value of the selected tree node, used as a prefix unless
    ''' UniqueMode is on. filterToUse is the search box text. filterInAllColumns widens the search
    ''' from the sorted column to every column of the table. Any error is reported here, and the
    ''' Finally block restores the cursor on every path.
    ''' </summary>
    Public Sub LoadData(ByVal PassedFilter As String, ByVal FillTree As Boolean, filterToUse As String, Optional filterInAllColumns As Boolean = False)
        Try
            Cursor = Cursors.WaitCursor
            Dim sqlLocalStr As String = ""
            Dim sqlTestStr As String = ""
            Dim sqlTestCol As String = ""
            Dim dt As DataTable = Nothing
            ' This is the fallback sort, used when no saved setting exists and when the saved sort
            ' cannot be applied. Users and business units sort by the alias of the users.login
            ' column, reports and forms by Lnumber, and domain access by login.
            Dim defaultSortTest As String = "creationdate DESC"
            If CalledFromForm = ProMoPlus.Apps.ListTableEnum.USERS OrElse CalledFromForm = ProMoPlus.Apps.ListTableEnum.BUSINESS_UNITS Then
                defaultSortTest = PMDesc.PMcolumns("users.login").ColumnAlias
            ElseIf CalledFromForm = ProMoPlus.Apps.ListTableEnum.REPORTS OrElse CalledFromForm = ProMoPlus.Apps.ListTableEnum.FORMS Then
                defaultSortTest = "Lnumber"
            ElseIf CalledFromForm = ProMoPlus.Apps.ListTableEnum.PM_DOMAIN_ACCESS Then
                defaultSortTest = "login"
            End If
            Dim cs As String
            ' On a reload the existing view keeps its current sort, so clicking tree nodes does
            ' not lose the user's column choice. Only the first load reads the saved window
            ' settings, keyed as "CalledFromForm.listTableName", and only then is
            ' _searchInAllColumns taken from them.
            If Not DataV Is Nothing Then
                cs = DataV.Sort
            Else
                Dim ws As WindowSetting = LoadWindowSettings(String.Format("{0}.{1}", CalledFromForm, _listTableName))
                cs = If(Not ws Is Nothing AndAlso
                        Not String.IsNullOrEmpty(ws.SortedColumnName), ws.SortedColumnName, defaultSortTest)
                _searchInAllColumns = Not ws Is Nothing AndAlso ws.SearchInAllColumns
            End If

            If filterToUse <> "" Then
                ' The search is matched against the sort column, so when no view exists yet or the
                ' sort is blank the search text is dropped entirely.
                If DataV Is Nothing = True OrElse
                    Trim(DataV.Sort) = "" Then
                    filterToUse = ""
                ElseIf filterInAllColumns Then

                    ' Each '*' becomes '%' and a trailing '%' is appended, so the search text
                    ' "ab*c" gives the pattern "ab%c%", a prefix match that allows wildcards.
                    Dim ss As String = SQLString(filterToUse.Replace("*", "%") & "%")

                    For Each col As PMColumn In PMDesc.PMcolumns.Values
                        If col.TableName = _listTableName Then
                            sqlTestStr = sqlTestStr & String.Format("p.{0} LIKE {1} OR ", col.ColumnName, ss)
                        End If
                    Next

                    ' Each matching column adds "p.col LIKE pattern OR ". The Substring call
                    ' removes the last four characters, which are the final " OR ", and p.number
                    ' is always placed first inside the parentheses.
                    sqlTestStr = String.Concat("(p.number LIKE ", ss, " OR ", sqlTestStr.Substring(0, sqlTestStr.Length - 4), ")")
                Else
                    ' The column to search follows the sort. Number sorts search p.number.
                    ' Tree-label sorts search the joined label, where a null label is replaced by
                    ' the same resource text the grid shows, so matching works against the visible
                    ' value.
                    If DataV.Sort.ToLower Like "*number*" Then
                        sqlTestCol = "p.number"
                    End If
                    If DataV.Sort.ToLower Like "*ltlabel*" Then
                        sqlTestCol = "ISNULL(tr.label," & SQLString(My.Resources.Tous) & ")"
                    End If
                    If String.IsNullOrEmpty(sqlTestCol) Then
                        sqlTestCol = "p." & PMDesc.GetPMColumnNameByAlias(DataV.Sort).ColumnName
                    End If
                    ' When the alias lookup returns no column name, the sort string itself is
                    ' used, with " DESC" (five characters) stripped off, so "login DESC" becomes
                    ' "p.login".
                    If sqlTestCol = "p." Then
                        If DataV.Sort.ToUpper.EndsWith(" DESC") Then
                            sqlTestCol = "p." & DataV.Sort.Substring(0, DataV.Sort.Length - 5)
                        Else
                            sqlTestCol = "p." & DataV.Sort
                        End If
                    End If

                    sqlTestStr = sqlTestCol & " LIKE " & SQLString(filterToUse.Replace("*", "%") & "%")
                End If
            End If
            ' Clears any recorded grid-row drag before the grid is rebuilt, because the old row
            ' index would no longer point at the same record.
            DraggingObject.TheDraggedCustomerRow = -1
            DraggingObject.DraggingFromWhichForm = String.Empty

            Select Case CalledFromForm
                Case ProMoPlus.Apps.ListTableEnum.XLISTTABLE
                    ' The list-of-lists form only shows the tree, so it leaves before any grid
                    ' binding takes place.
                    If FillTree Then Call PopulateTreeView(True)
                    Exit Sub
                    '----------Reports/Forms table----------
                Case ProMoPlus.Apps.ListTableEnum.REPORTS, ProMoPlus.Apps.ListTableEnum.FORMS
                    Call FillReportsDataTable(PassedFilter, FillTree, filterToUse, dt)
                    '-----------PM_DOMAIN_ACCESS---------
                Case ProMoPlus.Apps.ListTableEnum.PM_DOMAIN_ACCESS
                    Call FillNTAccountDataTable(cs, filterToUse, dt)
                ' Starts "SQLQuery where (" with the access-level prefix and the node filter. The
                ' filter is an exact match in UniqueMode and a prefix LIKE otherwise. The opening
                ' parenthesis stays open until the closing ")" is appended further down.
                Case Else
                    '----------Other tables----------
                    sqlLocalStr = SQLQuery & " where (" & _
                        buildSQLWhereConditions(False, True,
                                                If(_accessLevelID = "", "", String.Format("p.whoown like {0}", SQLString(_accessLevelID & "%"))),
                                                String.Format("p.whoown {0} {1}", If(UniqueMode, "=", "like"), SQLString(PassedFilter & If(UniqueMode, "", "%"))))

                    If CalledFromForm = ProMoPlus.Apps.ListTableEnum.USERS Then
                        ' ACCOUNTS
                        '-------------Check this for accessible users only---------------
                        If IsAccessibleByMode = False Then
                            ' A non-admin with user-management permission who views an added-users
                            ' or removed-users group gets the whole where clause replaced, so
                            ' every user under that group is shown. A non-admin without that
                            ' permission has users at their own level hidden, except their own
                            ' account.
                            If CurrentUser.IsAdmin = False Then
                                '----- only populate children of selected pmGroup
                                If CurrentUser.HasUserPermission(ProMoPlus.Apps.PMUserPermission.UpdateDeleteUsers) Then
                                    If PMapp.IsAddedUsersPMGroup(PassedFilter) OrElse
                                        PMapp.IsRemovedUsersPMGroup(PassedFilter) Then
                                        sqlLocalStr = SQLQuery & String.Format(" WHERE ((p.whoown LIKE {0})", SQLString(PassedFilter & If(UniqueMode, "", "%")))
                                    End If
                                Else
                                    sqlLocalStr &= String.Format(" AND (p.whoown <> {0} or p.id = {1})", SQLString(CurrentUser.UserLevelID), CurrentUser.ID)
                                End If
                            End If
                        Else
                            sqlLocalStr = SQLQuery
                            Dim t As String = PassedFilter
                            ' Tags are treated as chains of four-character segments, and the loop
                            ' collects the filter and each ancestor. For "00010002", the loop adds
                            ' "00010002" and then "0001", and stops once t is empty, giving the
                            ' empty tag plus both quoted values.
                            Dim lst As String = "''"        'Including the "all branch"
                            Do Until t.Length < 4
                                lst &= ", " & SQLString(t)
                                t = t.Substring(0, t.Length - 4)
                            Loop
                            ' Besides users in this branch or its ancestors, administrators are
                            ' listed, as well as users granted access to this branch, or to the
                            ' empty branch, through users_branch_access.
                            sqlLocalStr &= String.Format(" where ((p.whoown in ({0}) or p.administrator='TRUE' or p.id in (select uid from users_branch_access uba where uba.bid = {1} or uba.bid = ''))", lst, SQLString(PassedFilter))
                        End If
                    ElseIf CalledFromForm = ProMoPlus.Apps.ListTableEnum.BUSINESS_UNITS Then
                        sqlLocalStr = SQLQuery & " where (1=1"

                        ' Non-admins without all-branch access see only the branches granted to
                        ' them, those under their own level prefix, or everything when they hold a
                        ' grant for the empty branch.
                        If CurrentUser.IsAdmin = False AndAlso Not CurrentUser.HasAllBranchAccess Then
                            sqlLocalStr &= String.Format(" AND (p.whoown in (select b.bid from users_branch_access b where b.uid = {0})" _
                                                         & " or p.whoown like {1}" _
                                                         & " or exists(select * from users_branch_access c where c.uid = {0} and c.bid = '') )", CurrentUser.ID, SQLString(CurrentUser.UserLevelID & "%"))
                        End If
                    End If

                    If Not String.IsNullOrEmpty(sqlTestStr) Then
                        sqlLocalStr &= " AND " & sqlTestStr
                    End If

                    ' When the form is opened for a parent record, each origin-list column of this
                    ' table must equal ParentID.
                    If ParentID > -1 Then
                        For Each col As PMColumn In PMDesc.PMcolumns.Values.Where(Function(c)
                                                                                      Return c.TableName = _listTableName AndAlso
                                                                                              c.ColumnType = ProMoPlus.Apps.PMColumnType.PM_ORIGINE_LIST
                                                                                  End Function).ToList()
                            sqlLocalStr &= String.Format(" AND p.{0} = {1}", col.ColumnName, ParentID.ToString())
                        Next
                    End If
                    sqlLocalStr &= ")"
                    ' MySQL has no TOP, so the cap is moved to a LIMIT placed after the closing
                    ' parenthesis of the where clause.
                    If MasterConMgr.Provider = EProvider.MySql Then
                        sqlLocalStr = sqlLocalStr.Replace("TOP 300000", "") & " LIMIT 300000"
                    End If
                    FillListDataTable(sqlLocalStr, dt)

            End Select

            '---FILL THE GRID (and also the treeview)
            DataV = New DataView(dt)

            ' A saved sort may name a column that is absent from the result, and setting it
            ' throws, so the default sort is used instead.
            Try
                DataV.Sort = cs
            Catch
                DataV.Sort = defaultSortTest
            End Try

            'Get list(s) of values for columns that need them (given that PMseries corresponds
            'to list tables' ID, not name, list fields won't get a picklist dropdown here upon edit
            'because their PMcolumns entry does not include a SerieName
            Dim serieList As New Dictionary(Of String, Dictionary(Of String, String))
            ' Only columns that carry a SerieName get a dropdown list. The lists are keyed by
            ' column alias, which is how the grid looks them up.
            Dim LtCols As IEnumerable(Of PMColumn) = From c In PMDesc.PMcolumns.Values
                         Where Not String.IsNullOrEmpty(c.SerieName)
                         Select c
            For Each c As PMColumn In LtCols
                serieList.Add(c.ColumnAlias, PMDesc.PMseries.Item(c.SerieName))
            Next c

            With dgList
                .DataSource = DataV
                .ColumnHeadersVisible = True
                .ComboBoxSeries = serieList
                .Visible = True
            End With

            If FillTree Then Call PopulateTreeView(True)

            '-- positioning the dgList at the current object's number to follow TreeView selection
            '-- Apparently, the following code block needs to stay here rather than
            '-- earlier, otherwise positioning does not work
            '-- properly and everything in the grid gets selected instead of only 1 row
            ' The grid's own context: under Mono the split container holds one of its own, not the form's.
            bindMgr = dgList.BindingContext(dgList.DataSource)
            ' The binding manager comes from the grid's own binding context, so its position
            ' events match the rows shown in dgList.
            AddHandler bindMgr.PositionChanged, AddressOf PositionChanged

            ' Called once directly so that the dependent display follows the current row right
            ' after loading, even though no position change has fired yet.
            Call PositionChanged(Nothing, Nothing)
            ' Element-state lists are shown read-only, with adding, editing and deleting all
            ' turned off on the view.
            If CalledFromForm = ProMoPlus.Apps.ListTableEnum.XLISTELEMSTATES Then
                With DataV
                    .AllowNew = False
                    .AllowEdit = False
                    .AllowDelete = False
                End With
            End If

            If _editMode = FormMode.View Then
                Utility.SelectCurrentGridRow(dgList)
            End If
        Catch qde As DomainNotAccessibleException
            ' A domain-access failure gets its own warning message instead of the general error
            ' handler.
            MessageBox.Show(
                My.Resources.MsgBox_DomainIsNotAccessible, My.Resources.MsgBox_DomainIsNotAccessible_Title,
                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
    '-----------------------------------------------------
    Private Sub FillListDataTable(ByVal cmdText As String, ByRef dt As DataTable)
        ' dt is passed ByRef and replaced with the query result. Each configured field present in
        ' the result then gets its default value, so rows added in the grid start with the
        ' configured defaults. Names that are empty or absent are skipped.
        dt = MasterConMgr.GetDataTableFromAdapter(cmdText)
        For Each fd As FieldDescriptor In ArrayFormatGrid
            If Not String.IsNullOrEmpty(fd.Name) AndAlso dt.Columns.Contains(fd.Name) Then
                dt.Columns(fd.Name).DefaultValue = fd.DefaultValue
            End If
        Next
    End Sub
    '---------------------------------------------------------------------------------------------
    Private Sub TreeView1_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.NodeLabelEditEventArgs) _
            Handles TreeView1.AfterLabelEdit
        ' Renaming of a tree item

        Try
            ' A Nothing label means the edit ended without a change, so label editing is simply
            ' switched off. An empty label is refused and editing restarts on the node.
            If Not e.Label Is Nothing Then
                If e.Label.Length > 0 Then
                    ' Verify that the submitted name does not 
                    ' include any of the invalid characters.
                    If e.Label.IndexOfAny(New Char() {"@"c, "."c, ","c, "!"c}) = -1 Then
                        ' Stop editing without canceling the label change.
                        e.Node.EndEdit(False)

                        ' The rename is stored in list_tree, keyed by this table's name as source
                        ' and by the selected node's Tag as id. The label is trimmed first.
                        Using cnmgr As ConnectionManager = MasterConMgr
                            cnmgr.OpenConnection()
                            Using cmd As System.Data.Common.DbCommand = cnmgr.CreateCommand(String.Format("UPDATE list_tree SET label = {1} WHERE source = {0} AND " _
                                                                & " id = {2}", SQLString(_listTableName), SQLString(Trim(e.Label)),
                                                                 SQLString(CStr(TreeView1.SelectedNode.Tag))))
                                cmd.ExecuteNonQuery()
                            End Using
                        End Using

                        ' Label editing is switched off after every rename, so the next rename has
                        ' to enable it again.
                        TreeView1.LabelEdit = False
                    Else
                        ' Cancel the edit and leave the node in edit mode
                        ' because of the invalid character In the label.
                        e.CancelEdit = True
                        MessageBox.Show(My.Resources.UnCategorieNePeutPasComporterLesCaractcres,
                                        My.Resources.CaratcresInterdits, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        e.Node.BeginEdit()
                    End If
                Else
                    e.CancelEdit = True
                    MessageBox.Show(My.Resources.UnCategorieDoitImperativementComporterUnTexte,
                                    My.Resources.TexteManquant, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    e.Node.BeginEdit()
                End If
            Else
                TreeView1.LabelEdit = False
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    '----------
    Private Sub dgList_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles dgList.CurrentCellChanged
        Try
            ' In view mode the whole row is selected to follow the current cell, matching what
            ' LoadData does after binding.
            If _editMode = FormMode.View Then
                Utility.SelectCurrentGridRow(dgList)
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    '------------ this is a custom sub
    Public Sub RestoreNodePosition(ByVal Redisplay As Boolean)
        ' Sometimes, the current list position is lost when the grid is redisplayed
        ' this sub restores postion to the last selected item

        Try
            ' The list-of-lists form has no grid to restore, so it returns at once.
            If CalledFromForm = ProMoPlus.Apps.ListTableEnum.XLISTTABLE Then
                Exit Sub
            End If
            If Not LastDisplayedNode Is Nothing Then
                ' The root node, or a node with an empty tag, is reselected without a reload
                ' unless UniqueMode is on. Setting SelectedNode raises AfterSelect when the
                ' selection changes, and that handler reloads the grid on its own unless a tree
                ' drag is under way.
                If (CStr(LastDisplayedNode.Tag) = "" Or LastDisplayedNode Is TreeView1.Nodes(0)) And
                        UniqueMode = False Then
                    Redisplay = False
                End If
                TreeView1.SelectedNode = LastDisplayedNode
                Dim filter As String = Trim(CStr(LastDisplayedNode.Tag))
                If Redisplay Then
                    Call LoadData(filter, False, "", False)
                End If
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    '-----------------------------------------------------
    Private Sub TreeView1_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) _
                Handles TreeView1.ItemDrag

        Try
            ' A normal node drag is a Move. From the list-of-lists tree the node is offered as a
            ' Copy, and its origin is recorded in DraggingObject so another form can take it.
            ' CurrentyDraggingTree stops AfterSelect from reloading while the drag is on.
            Dim Effect As DragDropEffects = DragDropEffects.Move

            If CalledFromForm = ProMoPlus.Apps.ListTableEnum.XLISTTABLE AndAlso
                    TreeView1.SelectedNode IsNot Nothing Then
                'Put the dragged node into PMDescriptor along with the origin
                LastDisplayedNode = TreeView1.SelectedNode
                DraggingObject.TheDraggedCustomerRow = -1
                DraggingObject.ChildListItemID = -1
                DraggingObject.ChildListFieldsDisplayed = "SOMETHING"
                DraggingObject.DraggingFromWhichForm = ProMoPlus.Apps.ListTableEnum.XLISTTABLE.ToString
                DraggingObject.DraggingSource = Me
                CurrentyDraggingTree = True
                Effect = DragDropEffects.Copy
            End If
            DoDragDrop(e.Item, Effect)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    '-----------------------------------------------------
    Private Sub TreeView1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) _
        Handles TreeView1.DragEnter
        Try

            ' The list-of-lists tree accepts no drops, which matches the result of
            ' IsTreeViewDropAllowed for that form.
            If CalledFromForm = ProMoPlus.Apps.ListTableEnum.XLISTTABLE Then
                Exit Sub
            End If

            ' A grid row enters as a Copy and a tree node as a Move. Any other data clears the
            ' shared drag state, so a stale row index cannot cause a later drop to be taken as a
            ' row assignment.
            If e.Data.GetDataPresent("ColumnDragDataGrid.ColumnDragDataGrid", True) Then
                e.Effect = DragDropEffects.Copy
                CurrentyDraggingTree = True
            ElseIf e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True) Then
                e.Effect = DragDropEffects.Move
                CurrentyDraggingTree = True
            Else
                e.Effect = DragDropEffects.None
                CurrentyDraggingTree = False
                DraggingObject.TheDraggedCustomerRow = -1
                DraggingObject.DraggingFromWhichForm = String.Empty
                DraggingObject.ChildListItemID = -1
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    '-----------------------------------------------------
    Private Sub TreeView1_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TreeView1.DragOver

        Try

            Dim targetNode As TreeNode = Nothing

            If Not IsTreeViewDropAllowed(e, targetNode) Then
                e.Effect = DragDropEffects.None
            ElseIf e.Data.GetDataPresent("ColumnDragDataGrid.ColumnDragDataGrid", True) Then
                e.Effect = DragDropEffects.Copy
            Else
                ' Walks from the target up to the root. Finding the dragged node on that path
                ' means a drop onto itself or one of its descendants, which would make the branch
                ' its own parent, so it is refused.
                Dim droppedNode As TreeNode = CType(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
                Do Until targetNode Is Nothing
                    If targetNode Is droppedNode Then
                        e.Effect = DragDropEffects.None
                        Exit Sub
                    End If
                    targetNode = targetNode.Parent
                Loop
                e.Effect = DragDropEffects.Move
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    '-----------------------------------------------------
    Private Sub TreeView1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) _
        Handles TreeView1.DragDrop

        Try
            Dim targetNode As TreeNode = Nothing
            If Not IsTreeViewDropAllowed(e, targetNode) Then Exit Sub
            ' A grid drop counts as a category assignment only while a dragged row is recorded.
            ' Otherwise the data is handled as a tree-node move.
            If e.Data.GetDataPresent("ColumnDragDataGrid.ColumnDragDataGrid", True) And
                   DraggingObject.TheDraggedCustomerRow > -1 Then
                AssignCategory(targetNode)
            Else
                Dim droppedNode As TreeNode = CType(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
                OrganizeStructure(droppedNode, targetNode)
                ' After the list-of-lists tree is reorganised, the application's cached tree items
                ' are marked invalid.
                If _listTableName = ProMoPlus.Apps.ListTableEnum.XLISTTABLE.ToString Then PMapp.InvalidateTreeItems()
            End If

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    '-----------------------------------------------------
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) _
                Handles TreeView1.AfterSelect

        Try
            ' Selecting a node reloads the grid for that node's tag with the current search text.
            ' This is skipped while CurrentyDraggingTree is set, so selection changes during a
            ' drag do not reload.
            If CalledFromForm = ProMoPlus.Apps.ListTableEnum.REPORTS Then
                AdjustCategoryMenu()
            End If
            If (Not TreeView1.SelectedNode Is Nothing) AndAlso Not CurrentyDraggingTree Then
                Dim filter As String = Trim(CStr(TreeView1.SelectedNode.Tag))
                LoadData(filter, False, searchTextBox.Text, False)
                LastDisplayedNode = TreeView1.SelectedNode
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub TreeView1_MouseUp(sender As Object, e As MouseEventArgs) Handles TreeView1.MouseUp
        ' Any mouse release on the tree ends the drag state, including CurrentyDraggingTree, so
        ' AfterSelect can reload again.
        CurrentyDraggingTree = False
        DraggingObject.TheDraggedCustomerRow = -1
        DraggingObject.DraggingFromWhichForm = String.Empty
        DraggingObject.ChildListItemID = -1
    End Sub

    Private Function IsTreeViewDropAllowed(e As DragEventArgs, ByRef targetNode As TreeNode) As Boolean

        ' Drag coordinates are in screen space. They are converted to client coordinates to find
        ' the node under the cursor, which becomes the target.
        Dim pt As Point = TreeView1.PointToClient(New Point(e.X, e.Y))
        targetNode = TreeView1.GetNodeAt(pt)

        Dim isDraggingList As Boolean = e.Data.GetDataPresent("ColumnDragDataGrid.ColumnDragDataGrid", True)

        If (Not isDraggingList AndAlso Not e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True)) OrElse
                targetNode Is Nothing Then Return False

        ' Node moves are refused when the dragged node's tag is empty, when it equals the target's
        ' tag, or when either side is the added-users or removed-users group.
        Dim targetNodeTag As String = targetNode.Tag.ToString()
        If Not isDraggingList Then

            Dim droppedNode As TreeNode = CType(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
            Dim droppedNodeGroupName As String = droppedNode.Tag.ToString()
            If droppedNode Is Nothing OrElse droppedNodeGroupName = "" OrElse droppedNodeGroupName = targetNodeTag OrElse
                        PMapp.IsAddedUsersPMGroup(droppedNodeGroupName) OrElse PMapp.IsRemovedUsersPMGroup(droppedNodeGroupName) OrElse
                        PMapp.IsAddedUsersPMGroup(targetNodeTag) OrElse PMapp.IsRemovedUsersPMGroup(targetNodeTag) Then Return False

        End If

        Select Case CalledFromForm
            Case ProMoPlus.Apps.ListTableEnum.XLISTTABLE
                Return False

            ' Moving a user row needs update permission on both the row's current whoown group and
            ' the target group. Moving a node needs permission to add records. Report drops are
            ' always allowed, and other lists need update permission for rows or add permission
            ' for nodes.
            Case ProMoPlus.Apps.ListTableEnum.USERS
                If isDraggingList Then
                    Return UserPermissionGranted(_listTableName, ProMoPlus.Apps.PMListPermission.UpdateRecords, GetCurrentGridColValue("whoown")) AndAlso
                                UserPermissionGranted(_listTableName, ProMoPlus.Apps.PMListPermission.UpdateRecords, targetNodeTag)
                Else
                    Return PermissionGranted(_listTableName, ProMoPlus.Apps.PMListPermission.AddRecords, False)
                End If

            Case ProMoPlus.Apps.ListTableEnum.REPORTS
                Return True

            Case Else
                Return PermissionGranted(_listTableName, If(isDraggingList, ProMoPlus.Apps.PMListPermission.UpdateRecords, ProMoPlus.Apps.PMListPermission.AddRecords), False)

        End Select

    End Function

    ''' <summary>
    ''' Editing another user's account needs ChangePermissions, while a user's own account can
    ''' always be edited. After OK, the user is stamped with the change user and saved, the grid
    ''' reloads for the last displayed node, and the edited ID is selected again.
    ''' </summary>
    Private Sub EditUser()
        Dim u As PMUser = SelectedUser()
        If u IsNot Nothing Then

            Select Case CalledFromForm
                Case ProMoPlus.Apps.ListTableEnum.USERS, ProMoPlus.Apps.ListTableEnum.XLISTTABLE
                    If u.ID <> CurrentUser.ID AndAlso Not PermissionGranted(_listTableName, ProMoPlus.Apps.PMListPermission.ChangePermissions, False) Then
                        MsgBox(My.Resources.INFO22, MsgBoxStyle.Information, "")
                        Return
                    End If
            End Select

            Dim EditDlg As New EditUser(u, FormMode.Update)
            If EditDlg.ShowDialog() = DialogResult.OK Then
                u.LastChgUser = PMapp.GetChangeUserName()
                u.Save()

                _editedID = u.ID
                LoadData(Trim(CStr(LastDisplayedNode.Tag)), False, "", False)
                SelectRowByIDorFirstRow(_editedID)
            End If
        End If

        ' Releases the Edit menu button once the dialog has closed or no user was selected.
        NMnuEdit.Pressed = False
    End Sub

End Class

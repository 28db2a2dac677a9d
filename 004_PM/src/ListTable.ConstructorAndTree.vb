' Builds the list form: the constructor stores the caller kind, table name, admin flag and control
' value, sets up handlers, buttons and menu, then chooses by caller kind whether to build grid
' columns, fill the branch tree or call LoadData directly. InitializeGrid turns the field
' descriptors in ArrayFormatGrid into grid column styles and derives SQLQuery from the table's
' display request. PopulateTreeView reads the list_tree rows for this table whose IDs start with
' the access-level prefix and nests them by ID length, four characters per level, under one root
' node. The access-level fields set in the constructor must be in place before PopulateTreeView
' runs, since they supply both the query filter and the root node.
Imports System.Data.Common
Imports NLog
Imports ProMoPlus.Apps
Imports LorsaTro.Data
Imports LorsaTro.Common.Data

Partial Friend Class ListTable
    Inherits System.Windows.Forms.Form

    Private TheDocIdentifier As Integer = 0
    ''' <summary>
    ''' Column descriptors that InitializeGrid sorts by Position and turns into grid columns;
    ''' entries with an empty Name are skipped there.
    ''' </summary>
    Private ArrayFormatGrid As New List(Of FieldDescriptor)
    Private searchTextBox As New System.Windows.Forms.TextBox()
    Private ListTables As New Dictionary(Of String, ListTable)
    Private Shadows _PMControlValue As IPMControlValue
    ''' <summary>
    ''' Key of the current table: it selects the PMDesc.PMtables entry whose display request builds
    ''' SQLQuery, and it filters list_tree rows by source.
    ''' </summary>
    Private Shadows _listTableName As String

    ''' <summary>
    ''' Order matters here: handlers, branch options, buttons and menu are set up before any data is
    ''' read, and the access level is narrowed before PopulateTreeView uses it for the query and the
    ''' root node.
    ''' </summary>
    Sub New(ByVal CalledFromForm As ListTableEnum, ByVal listTableName As String, ByVal isAdmin As Boolean, ByVal PMControlValue As IPMControlValue)
        MyBase.New()
        InitializeComponent()
        Me.CalledFromForm = CalledFromForm
        _listTableName = listTableName
        _isAdmin = isAdmin
        _PMControlValue = PMControlValue
        AddCommandHandlers()
        InitBranchOptions()
        InitTableButtons()
        InitMenu()

        Me.dgList.ShowColumnWhileDragging = False
        ' Keeps the selected branch highlighted even when the tree loses focus.
        TreeView1.HideSelection = False

        If CurrentUser.IsAdmin = False Then
            ' VB binds And tighter than Or, so this reads PopulateGroupUsers Or (ControlValue And
            ' Not isAdmin); every operand is evaluated because Or and And do not short-circuit.
            If (CalledFromForm = ListTableEnum.PopulateGroupUsers Or CalledFromForm = ListTableEnum.ControlValue And Not isAdmin) Then
                _accessLevelID = CurrentUser.UserLevelID
                _accessLevel = CurrentUser.UserLevel
            End If
        End If

        ' ControlValue callers get no grid column styles and no SQLQuery from InitializeGrid.
        If CalledFromForm <> ListTableEnum.ControlValue Then InitializeGrid()

        ' CarbonFormValues callers get neither the tree nor a data load here; CarbonListTable
        ' callers skip the tree and call LoadData instead.
        If CalledFromForm <> ListTableEnum.CarbonFormValues AndAlso CalledFromForm <> ListTableEnum.CarbonListTable Then   'faire l'affichage global
            PopulateTreeView(True)
        Else
            If CalledFromForm = ListTableEnum.CarbonListTable Then
                LoadData("", False, "", False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the column styles of the grid's first table style from ArrayFormatGrid;
    ''' FillGridColumns is called first with a flag that is True only for CarbonForm and
    ''' CarbonFormValues callers.
    ''' </summary>
    Private Sub InitializeGrid()
        FillGridColumns(CalledFromForm = ListTableEnum.CarbonForm OrElse CalledFromForm = ListTableEnum.CarbonFormValues)
        Dim grid As DataGridTableStyle = dgList.TableStyles(0)
        grid.GridColumnStyles.Clear()
        For Each field As FieldDescriptor In ArrayFormatGrid.OrderBy(Function(f) f.Position)
            If Not String.IsNullOrEmpty(field.Name) Then
                Dim c As New HeaderAndDataAlignColumn(field.FieldSize, dgList.TableStyles(0).SelectionBackColor, dgList.TableStyles(0).SelectionForeColor, field.IsHyperlink, False)
                With c
                    .MappingName = field.Name
                    If Not field.Hidden Then
                        .HeaderText = field.ShownName
                        .Width = field.Width
                    Else
                        .HeaderText = ""
                        .Width = 0
                    End If
                    .Alignment = field.Alignment
                    .DataAlignment = field.Alignment
                    .Format = field.Format
                    .ReadOnly = field.IsReadOnly
                    ' Null values show as blank cells rather than the grid's default null text.
                    .NullText = ""
                End With
                grid.GridColumnStyles.Add(c)
            End If
        Next
        ' DisplayRequest is used as a format string whose {0} placeholder receives the column
        ' expression p.id.
        SQLQuery = String.Format(PMDesc.PMtables(_listTableName).DisplayRequest, "p.id")
    End Sub

    Dim _editMode As FormMode = FormMode.View

    Friend ParentID As Integer = -1

    ''' <summary>
    ''' Prefix that tree IDs must start with; for non-admin users opening group users, or control
    ''' values without the admin flag, the constructor sets it to the user's level ID, and
    ''' PopulateTreeView uses it for the LIKE filter and the root node's tag.
    ''' </summary>
    Private _accessLevelID As String = ""

    ''' <summary>
    ''' Text of the tree's root node, replaced by the user's level name in the same cases as the
    ''' prefix.
    ''' </summary>
    Private _accessLevel As String = My.Resources.Tous

    Private _hideWindow As Boolean = True

    ''' <summary>
    ''' Builds the branch tree in one pass over rows ordered by ID: each row's depth is its ID
    ''' length minus the prefix length, in steps of four, and the row is attached under the node
    ''' most recently added at the level above.
    ''' </summary>
    Private Sub PopulateTreeView(ByVal SetDefault As Boolean)
        Dim dt As New DataTable, drv As DataView, i As Integer
        Dim ID As String, Label As String
        ' Index of the last node added at each depth; a deeper row is placed under the chain these
        ' indexes name, so parents must arrive before their children.
        Dim Node1 As Integer, Node2 As Integer, Node3 As Integer, node4 As Integer, node5 As Integer, node6 As Integer, node7 As Integer, node8 As Integer, node9 As Integer
        Dim DefaultNodePath As String = ""
        TreeView1.LabelEdit = False
        Using con As ConnectionManager = MasterConMgr
            con.OpenConnection()
            ' ORDER BY id sorts a parent's ID before the longer IDs it prefixes, so parents are
            ' added first; the LIKE prefix limits rows to the access level's subtree.
            Using cmd As DbCommand = con.CreateCommand($"SELECT * FROM list_tree WHERE source = {SQLString(_listTableName.ToString)} AND id LIKE {SQLString(_accessLevelID & "%")}  AND id <> '' ORDER BY id")
                Using da As DbDataAdapter = con.CreateDataAdapter()
                    da.SelectCommand = cmd
                    da.Fill(dt)
                End Using
            End Using
        End Using
        drv = New DataView(dt)

        ' BeginUpdate suspends redrawing while nodes are rebuilt, and the Finally below runs
        ' EndUpdate even if a step throws.
        TreeView1.BeginUpdate()
        Try
            TreeView1.Nodes.Clear()
            Dim nodes As TreeNodeCollection = TreeView1.Nodes
            TreeView1.Sorted = True

            ' Single root for the access level; each row that matches a depth case becomes its
            ' descendant.
            Dim level0 As TreeNode = AddTreeNode(_accessLevel, _accessLevelID)
            Dim ParentAccessLevel As String = _accessLevelID
            Dim defaultNode As TreeNode = level0

            For i = 0 To drv.Table.Rows.Count - 1
                ID = Trim(drv(i).Row("id"))
                Label = Trim(drv(i).Row("label"))
                ' Example: with prefix 0001, ID 00010003 gives 8 - 4 = 4 and goes directly under
                ' the root, while 000100030002 gives 12 - 4 = 8 and goes under the last 4-deep
                ' node. Differences other than 4 to 40 in steps of 4 match no case and the row is
                ' dropped.
                Select Case Len(ID) - Len(ParentAccessLevel)
                    Case 4
                        Try
                            Node1 = level0.Nodes.Add(New TreeNode(Label))
                            ' The Tag holds the row's full ID, not just its own four-character
                            ' segment.
                            level0.Nodes(Node1).Tag = ID
                            ' defaultNode stays the root unless a row's ID equals DefaultNodePath.
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1)
                            End If
                        Catch ex As Exception   'si on a une erreur on va la passer car cela signifie qu'on a un noeud en double
                        End Try
                    Case 8
                        Try
                            ' The parent is whichever node Node1 names after the latest 4-deep
                            ' row; any exception here is swallowed and the row skipped.
                            Node2 = level0.Nodes(Node1).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 12
                        Try
                            Node3 = level0.Nodes(Node1).Nodes(Node2).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 16
                        Try
                            node4 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 20
                        Try
                            node5 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 24
                        Try
                            node6 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 28
                        Try
                            node7 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 32
                        Try
                            node8 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8)
                            End If

                        Catch ex As Exception
                        End Try
                    Case 36
                        Try
                            node9 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Nodes(node9).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Nodes(node9)
                            End If
                        Catch ex As Exception
                        End Try
                    Case 40
                        Try
                            ' Deepest level handled: ten steps of four characters below the
                            ' prefix.
                            Dim node10 = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Nodes(node9).Nodes.Add(New TreeNode(Label))
                            level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Nodes(node9).Nodes(node10).Tag = ID
                            If ID = DefaultNodePath Then
                                defaultNode = level0.Nodes(Node1).Nodes(Node2).Nodes(Node3).Nodes(node4).Nodes(node5).Nodes(node6).Nodes(node7).Nodes(node8).Nodes(node9).Nodes(node10)
                            End If
                        Catch ex As Exception
                        End Try
                End Select
            Next

            ' Group-user callers with an access level and the accounting-exports permission also
            ' get the added-users and removed-users groups from PMapp as extra top-level nodes
            ' beside the root, each tagged with its group ID.
            If CalledFromForm = ListTableEnum.PopulateGroupUsers AndAlso _accessLevelID <> "" AndAlso CurrentUser.HasUserPermission(PMUserPermission.CanSeeAccountingExports) Then
                If PMapp.AddedUsersPMGroup IsNot Nothing Then
                    AddTreeNode(PMapp.AddedUsersPMGroup.Name, PMapp.AddedUsersPMGroup.ID)
                End If
                If PMapp.RemovedUsersPMGroup IsNot Nothing Then
                    AddTreeNode(PMapp.RemovedUsersPMGroup.Name, PMapp.RemovedUsersPMGroup.ID)
                End If
            End If

            ' Selects the root, or the node matching DefaultNodePath, before drawing resumes.
            TreeView1.SelectedNode = defaultNode            'selectionne le noeud lui même
        Finally
            TreeView1.EndUpdate()
        End Try
        ' Expands the node at index 0 of the top level so its first level of children is visible.
        TreeView1.Nodes(0).Expand()
    End Sub

    ''' <summary>
    ''' Adds a top-level node with the given text and tag and returns it so the caller can attach
    ''' children to it.
    ''' </summary>
    Private Function AddTreeNode(ByVal text As String, ByVal tag As String) As TreeNode
        Dim node As New TreeNode(text)
        node.Tag = tag
        TreeView1.Nodes.Add(node)
        Return node
    End Function

End Class

Imports PM

''' <summary>
''' The category tree of a list window (the BUs list of the ribbon): rename, move and delete a
''' category, and rows given a category by dragging them onto the tree.
''' </summary>
<Collection("MainForm")>
Public Class ListCategoryTests

    ''' <summary>
    ''' Given by xUnit. ListImportTests and ListPickTests also build this class around their own
    ''' fixture to reuse OpenList.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    Friend Function OpenList(table As String) As ListTable
        ' Each list button in GrpLists carries its table name in Tag. First throws if no button
        ' matches.
        Dim button As Control = _fx.Form.GrpLists.Controls.Cast(Of Control).First(Function(c) CStr(c.Tag) = table)
        MainFormFixture.Click(button)
        ' Gives the window time to open before it is looked up.
        _fx.Pump(300)
        ' Picks the last visible ListTable whose caption equals the button's text, so the newest
        ' window wins when an older one with the same caption is still open.
        Return Application.OpenForms.OfType(Of ListTable).Last(Function(f) f.Visible AndAlso f.Text = button.Text)
    End Function

    ''' <summary>
    ''' Raises a control's event as Windows Forms does, through its protected On method.
    ''' </summary>
    Friend Shared Sub Raise(ctl As Control, onMethod As String, args As EventArgs)
        ' GetMethod asks for exactly one parameter of args' runtime type. The args must therefore
        ' be of the exact type the On method declares, such as MouseEventArgs for OnMouseDown or
        ' DragEventArgs for OnDragDrop.
        ctl.GetType().GetMethod(onMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(ctl, {args})
    End Sub

    ''' <summary>
    ''' A new category under the root, named as typed into its label.
    ''' </summary>
    Private Function NewCategory(lt As ListTable, label As String) As TreeNode
        ' Selecting the root makes it the parent of the new category. The test relies on the menu
        ' leaving the new node selected and in label edit.
        lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
        MainFormFixture.Click(lt.NMnuNewCategory)
        Dim node As TreeNode = lt.TreeView1.SelectedNode
        Rename(lt, node, label)
        Return node
    End Function

    ''' <summary>
    ''' Types a label into the edit box of a node being edited and ends the edit.
    ''' </summary>
    Private Sub Rename(lt As ListTable, node As TreeNode, label As String)
        ' The label edit box is found as the first TextBox child of the tree.
        Dim box As TextBox = lt.TreeView1.Controls.OfType(Of TextBox).First()
        box.Text = label
        ' False commits the edit rather than cancelling it. The pump lets the label-edit handling
        ' and its database write finish before the caller reads list_tree.
        node.EndEdit(False)
        _fx.Pump(100)
    End Sub

    Private Shared Function Label(tag As String) As String
        ' Returns the stored label, or Nothing when no row has that id; the delete and move tests
        ' assert Null on that. The tag is placed straight into the SQL.
        Return CStr(MainFormFixture.Query($"SELECT label FROM list_tree WHERE source = 'eucc_bu' AND id = '{tag}'"))
    End Function

    ''' <summary>
    ''' A drop onto a tree node at its place on the screen.
    ''' </summary>
    Friend Shared Sub DropOn(lt As ListTable, target As TreeNode, data As DataObject)
        ' Aims 2 px inside the node's left edge, at half its height. For example Bounds X=40,
        ' Y=18, Height=16 gives the client point (42, 26). It is converted to screen coordinates
        ' because DragEventArgs carries screen coordinates.
        Dim pt As Drawing.Point = lt.TreeView1.PointToScreen(New Drawing.Point(target.Bounds.X + 2, target.Bounds.Y + target.Bounds.Height \ 2))
        ' Key state 0, every effect allowed, Move as the effect.
        Raise(lt.TreeView1, "OnDragDrop", New DragEventArgs(data, 0, pt.X, pt.Y, DragDropEffects.All, DragDropEffects.Move))
    End Sub

    <Fact>
    Public Sub EditCategory_RenamesIt_AndRefusesForbiddenCharacters()
        Dim lt As ListTable = OpenList("eucc_bu")
        Try
            Dim node As TreeNode = NewCategory(lt, "North")
            ' The tag is read after the rename; it is the category's id in list_tree.
            Dim tag As String = CStr(node.Tag)
            Assert.Equal("North", Label(tag))

            ' Cleared so that Single sees only the refusal message.
            MainFormFixture.Messages.Clear()
            lt.TreeView1.SelectedNode = node
            MainFormFixture.Click(lt.NMnuEditCategory)
            ' The dot makes the label refused, with one message, and the stored label stays
            ' "North". The next rename, with a space, is accepted.
            Rename(lt, node, "North.East")
            Assert.Equal("A category cannot hold these characters", MainFormFixture.Messages.Single())
            Assert.Equal("North", Label(tag))
            Rename(lt, node, "North East")
            Assert.Equal("North East", Label(tag))
        Finally
            ' Closed in Finally so that a failed assert does not leave the window open for later
            ' tests.
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub PressOnACategory_SelectsIt_AndOnlyASubCategoryCanBeRenamedOrDeleted()
        Dim lt As ListTable = OpenList("eucc_bu")
        Try
            Dim node As TreeNode = NewCategory(lt, "Pressed")
            ' Presses the root first, then the new sub-category. Both allow a new category, but
            ' only the sub-category enables edit and delete.
            For Each n As TreeNode In {lt.TreeView1.Nodes(0), node}
                Dim b As Drawing.Rectangle = n.Bounds
                Raise(lt.TreeView1, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, b.X + 2, b.Y + b.Height \ 2, 0))
                Assert.Same(n, lt.TreeView1.SelectedNode)
                Assert.True(lt.NMnuNewCategory.Enabled)
                Assert.Equal(n Is node, lt.NMnuEditCategory.Enabled)
                Assert.Equal(n Is node, lt.NMnuDeleteCategory.Enabled)
            Next
        Finally
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub DeleteCategory_IsRefusedWhileItHoldsRows_ThenDeletedOnceConfirmed()
        Dim lt As ListTable = OpenList("eucc_bu")
        Try
            Dim node As TreeNode = NewCategory(lt, "Closed")
            Dim tag As String = CStr(node.Tag)
            ' A BU row whose whoown is the category's tag makes the category hold rows. Its
            ' deletion is then refused with one message and the label remains.
            MainFormFixture.Query($"INSERT INTO eucc_bu (number, bu_code, whoown) VALUES ('BU-DEL', 'DEL', '{tag}')")
            MainFormFixture.Messages.Clear()
            lt.TreeView1.SelectedNode = node
            MainFormFixture.Click(lt.NMnuDeleteCategory)
            Assert.Equal("Deletion failed", MainFormFixture.Messages.Single())
            Assert.Equal("Closed", Label(tag))

            ' With the row gone and Yes answered, the delete can go through.
            MainFormFixture.Query("DELETE FROM eucc_bu WHERE number = 'BU-DEL'")
            MainFormFixture.AnswerYes = True
            ' The node is looked up again among the root's direct children by its tag.
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) CStr(n.Tag) = tag)
            MainFormFixture.Click(lt.NMnuDeleteCategory)
            ' Both the list_tree row and the tree node are gone.
            Assert.Null(Label(tag))
            Assert.DoesNotContain(tag, lt.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) CStr(n.Tag)))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub MoveCategory_ByDrag_RenumbersItUnderTheTarget_WithItsRowsAndSubCategories()
        Dim lt As ListTable = OpenList("eucc_bu")
        Try
            ' Target and Moved both sit under the root. Child is made under Moved, and its tag is
            ' taken to be Moved's tag followed by "0001", as the BU-CHD row below assumes.
            Dim target As TreeNode = NewCategory(lt, "Target")
            Dim moved As TreeNode = NewCategory(lt, "Moved")
            Dim oldTag As String = CStr(moved.Tag)
            lt.TreeView1.SelectedNode = moved
            MainFormFixture.Click(lt.NMnuNewCategory)
            Dim child As TreeNode = lt.TreeView1.SelectedNode
            Rename(lt, child, "Child")
            MainFormFixture.Query($"INSERT INTO eucc_bu (number, bu_code, whoown) VALUES ('BU-MOV', 'MOV', '{oldTag}'), ('BU-CHD', 'CHD', '{oldTag}0001')")

            MainFormFixture.AnswerYes = True
            ' Answering Yes confirms the move. The DataObject wraps the dragged node itself.
            DropOn(lt, target, New DataObject(moved))
            ' Target has no sub-category, so Moved takes the first number under it. For example,
            ' if Target's tag is "0003", Moved becomes "00030001" and Child "000300010001".
            Dim newTag As String = CStr(target.Tag) & "0001"
            Assert.Same(target, moved.Parent)
            Assert.Equal(newTag, CStr(moved.Tag))
            Assert.Equal(newTag & "0001", CStr(child.Tag))
            Assert.Equal("Moved", Label(newTag))
            Assert.Equal("Child", Label(newTag & "0001"))
            ' The old id no longer exists, and the rows of both categories point to the new tags.
            Assert.Null(Label(oldTag))
            Assert.Equal(newTag, CStr(MainFormFixture.Query("SELECT whoown FROM eucc_bu WHERE number = 'BU-MOV'")))
            Assert.Equal(newTag & "0001", CStr(MainFormFixture.Query("SELECT whoown FROM eucc_bu WHERE number = 'BU-CHD'")))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub MovedCategory_TakesTheGapThatADeletedSubCategoryLeft()
        Dim lt As ListTable = OpenList("eucc_bu")
        ' Set before the loop so that the deletion of "Two" is confirmed.
        MainFormFixture.AnswerYes = True
        Try
            Dim parent As TreeNode = NewCategory(lt, "Parent")
            ' The three sub-categories are taken to get the suffixes 0001, 0002 and 0003 in turn.
            For Each name As String In {"One", "Two", "Three"}
                lt.TreeView1.SelectedNode = parent
                MainFormFixture.Click(lt.NMnuNewCategory)
                Rename(lt, lt.TreeView1.SelectedNode, name)
            Next
            lt.TreeView1.SelectedNode = parent.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Two")
            MainFormFixture.Click(lt.NMnuDeleteCategory)
            Dim moved As TreeNode = NewCategory(lt, "Moved in")
            DropOn(lt, lt.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) CStr(n.Tag) = CStr(parent.Tag)), New DataObject(moved))
            ' With the parent's tag "0005", deleting Two frees "00050002". The moved category
            ' fills that gap instead of taking "00050004".
            Assert.Equal(CStr(parent.Tag) & "0002", CStr(moved.Tag))
            Assert.Equal("Moved in", Label(CStr(parent.Tag) & "0002"))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub Rows_DraggedOntoACategory_AreAssignedToIt()
        Dim lt As ListTable = OpenList("eucc_bu")
        Try
            Dim target As TreeNode = NewCategory(lt, "Assigned")
            ' An empty whoown puts the BU in no category. The refresh with the root selected
            ' brings it into the grid.
            MainFormFixture.Query("INSERT INTO eucc_bu (number, bu_code, whoown) VALUES ('BU-ASG', 'ASG', '')")
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.RefreshDisplay)
            Dim dv As DataView = CType(lt.dgList.DataSource, DataView)
            Dim row As Integer = Enumerable.Range(0, dv.Count).Single(Function(i) CStr(dv(i)("Lnumber")) = "BU-ASG")
            ' The cell of the row's Lnumber column, addressed with the index plus one, as ClickRow
            ' in ListPickTests also does.
            Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(row, lt.dgList.IndexByName("Lnumber") + 1)
            ' The mouse-down on the row records it for the drag. The drop below carries only the
            ' grid, not the row.
            Raise(lt.dgList, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0))

            MainFormFixture.AnswerYes = True
            DropOn(lt, target, New DataObject(lt.dgList))
            Assert.Equal(CStr(target.Tag), CStr(MainFormFixture.Query("SELECT whoown FROM eucc_bu WHERE number = 'BU-ASG'")))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub
End Class

Imports PM

''' <summary>
''' A value picked in a list window for the selected control of the project sheet being edited.
''' </summary>
<Collection("MainForm")>
Public Class ListPickTests

    ''' <summary>
    ''' Given by xUnit. Lists are opened through ListCategoryTests, and its Raise helper is reused.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' A click on a grid row, as the grid gets it (clicks = 2 for the second click of a double-click).
    ''' </summary>
    Friend Shared Sub ClickRow(lt As ListTable, number As String, clicks As Integer)
        ' Single throws unless exactly one row of the view has that number.
        Dim dv As DataView = CType(lt.dgList.DataSource, DataView)
        Dim row As Integer = Enumerable.Range(0, dv.Count).Single(Function(i) CStr(dv(i)("Lnumber")) = number)
        ' The same args go to OnMouseDown and OnMouseUp, so a press and release at one point make
        ' up the click.
        Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(row, lt.dgList.IndexByName("Lnumber") + 1)
        Dim args As New MouseEventArgs(MouseButtons.Left, clicks, cell.X + 2, cell.Y + 2, 0)
        ListCategoryTests.Raise(lt.dgList, "OnMouseDown", args)
        ListCategoryTests.Raise(lt.dgList, "OnMouseUp", args)
    End Sub

    ''' <summary>
    ''' The edit of the project is left without saving, as the edit button does once confirmed.
    ''' </summary>
    Private Sub CancelEdit()
        ' Apply is enabled only during an edit. Only then is the edit button clicked, with its
        ' confirmation answered Yes, and the answer is reset afterward.
        MainFormFixture.AnswerYes = True
        If _fx.Form.btnApply.Enabled Then MainFormFixture.Click(_fx.Form.btnEdit)
        MainFormFixture.AnswerYes = False
    End Sub

    <Fact>
    Public Sub DoubleClickedRow_FillsTheSelectedControl_OfTheEditedProject()
        MainFormFixture.Query("INSERT INTO customers (number, customer_name) VALUES ('CU-PICK', 'Pick Ltd')")
        ' The id is kept to compare with the code the control receives.
        Dim id As Integer = CInt(MainFormFixture.Query("SELECT id FROM customers WHERE number = 'CU-PICK'"))
        MainFormFixture.Query("INSERT INTO projects (number, title) VALUES ('P-PICK1', 'Picked')")
        ' Clears any filter so the new project is in the grid to be focused.
        _fx.NoFilter()
        _fx.Focus("P-PICK1")
        ' The list is opened first: the ribbon's list buttons are off while a project is edited.
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("customers")
        MainFormFixture.Click(_fx.Form.btnEdit)
        Dim customer As PMControl = MainModule.PMDesc.GetPMControldByName("TEXTBOX_CUSTOMER")
        ' Selecting the control's cell makes it the control that a pick from the list fills.
        customer.Cell.Select()
        Try
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.RefreshDisplay)
            ' A single click leaves the control empty. The second click, with clicks = 2, fills it
            ' with the customer name as its value and the id as its code.
            ClickRow(lt, "CU-PICK", 1)
            Assert.True(customer.IsEmpty)
            ClickRow(lt, "CU-PICK", 2)
            Assert.Equal("Pick Ltd", CStr(customer.Value))
            Assert.Equal(id, CInt(customer.Code))
        Finally
            ' Leaves the edit unsaved, so the project is not changed and the form is out of edit
            ' mode for later tests.
            CancelEdit()
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub PressOnARow_RecordsItForADrag_UntilTheDragTimerFindsTheButtonUp()
        MainFormFixture.Query("INSERT INTO customers (number, customer_name) VALUES ('CU-PRESS', 'Press Ltd')")
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("customers")
        Try
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.RefreshDisplay)
            Dim dv As DataView = CType(lt.dgList.DataSource, DataView)
            Dim row As Integer = Enumerable.Range(0, dv.Count).Single(Function(i) CStr(dv(i)("Lnumber")) = "CU-PRESS")
            Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(row, lt.dgList.IndexByName("Lnumber") + 1)
            ' The press stores the row's number and the list's table in the shared
            ' PMDescriptor.DraggingObject and starts Timer1.
            ListCategoryTests.Raise(lt.dgList, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0))
            Assert.Equal("CU-PRESS", PMDescriptor.DraggingObject.ChildListNumber)
            Assert.Equal("customers", PMDescriptor.DraggingObject.DraggingFromWhichForm)
            Assert.True(lt.Timer1.Enabled)
            ' No real mouse button is held during the pump, so the timer is expected to stop
            ' within 400 ms.
            _fx.Pump(400)
            Assert.False(lt.Timer1.Enabled)
            ListCategoryTests.Raise(lt.dgList, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0))
            ' After the release, the recorded row is reset to -1.
            Assert.Equal(-1, PMDescriptor.DraggingObject.TheDraggedCustomerRow)
        Finally
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub RowDraggedOntoAControl_FillsIt()
        MainFormFixture.Query("INSERT INTO customers (number, customer_name) VALUES ('CU-DRAG', 'Drag Ltd')")
        MainFormFixture.Query("INSERT INTO projects (number, title) VALUES ('P-PICK2', 'Picked')")
        _fx.NoFilter()
        _fx.Focus("P-PICK2")
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("customers")
        MainFormFixture.Click(_fx.Form.btnEdit)
        Dim customer As PMControl = MainModule.PMDesc.GetPMControldByName("TEXTBOX_CUSTOMER")
        Try
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.RefreshDisplay)
            Dim dv As DataView = CType(lt.dgList.DataSource, DataView)
            Dim row As Integer = Enumerable.Range(0, dv.Count).Single(Function(i) CStr(dv(i)("Lnumber")) = "CU-DRAG")
            Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(row, lt.dgList.IndexByName("Lnumber") + 1)
            ListCategoryTests.Raise(lt.dgList, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0))

            ' The sheet view is read through MainForm's non-public property "ww".
            Dim sheet As MyWorkbookView = CType(GetType(MainForm).GetProperty("ww", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(_fx.Form), MyWorkbookView)
            Dim x, y As Double
            ' Gets the customer cell's position in the view's coordinates. The point 3 px inside
            ' it is turned into screen coordinates, used as the cursor position, and passed in the
            ' drop args.
            sheet.RangeToLocation(customer.Cell.Row, customer.Cell.Column, x, y)
            Cursor.Position = sheet.PointToScreen(New Drawing.Point(CInt(x) + 3, CInt(y) + 3))
            ' Key state 1 and the Copy effect. The data is the grid, and the row comes from the
            ' press above.
            ListCategoryTests.Raise(sheet, "OnDragDrop", New DragEventArgs(New DataObject(lt.dgList), 1, Cursor.Position.X, Cursor.Position.Y, DragDropEffects.All, DragDropEffects.Copy))
            Assert.Equal("Drag Ltd", CStr(customer.Value))
        Finally
            ' Runs even after a failed assert, so neither the edit nor the list window is left
            ' open.
            CancelEdit()
            lt.CloseForm()
        End Try
    End Sub
End Class

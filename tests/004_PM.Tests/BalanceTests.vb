Imports PM

''' <summary>
''' The balance view: the rows that the user selects in the grid, and the template's total over them.
''' </summary>
<Collection("MainForm")>
Public Class BalanceTests

    ''' <summary>
    ''' The shared window fixture of the "MainForm" collection.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    Private Shared Function BalanceNumbers() As String()
        Dim bd As SpreadsheetGear.IWorksheet = MainModule.cfgWBook.Worksheets("Balance_Data")
        ' Range(3, 10) covers rows 3 to 12 of column 0, so at most ten numbers are read. Empty
        ' cells are dropped and the rest are sorted, so the result compares to Numbers regardless
        ' of row order.
        Return Enumerable.Range(3, 10).Select(Function(r) CStr(bd.Cells(r, 0).Value)).Where(Function(n) n <> "").OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function BalanceTotal() As Double
        ' The template's total, which the tests compare to the sum of the budgets of the same
        ' rows.
        Return CDbl(MainModule.cfgWBook.Worksheets("Balance").Cells(1, 2).Value)
    End Function

    Private Shared Sub Mouse(grid As DataGridView, method As String, cell As Drawing.Rectangle)
        ' Calls the protected Control handler by reflection, with a click count of 1 for press and
        ' release and 0 for a move. The point is 5 px into the cell at half its height. For
        ' example, a cell at x 40, y 20 with height 22 gives (45, 31).
        GetType(Control).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, If(method = "OnMouseMove", 0, 1), cell.X + 5, cell.Y + cell.Height \ 2, 0)})
    End Sub

    Private Shared Function Numbers(grid As DataGridView, ParamArray rows As Integer()) As String()
        ' Reads Lnumber from each row's bound DataRowView and sorts the values, so they compare to
        ' BalanceNumbers.
        Return rows.Select(Function(r) CStr(CType(grid.Rows(r).DataBoundItem, DataRowView)("Lnumber"))).OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function Budget(numbers As String()) As Double
        ' The numbers are joined into a SQL IN list. For example, {"P-0001", "P-0002"} gives
        ' ('P-0001', 'P-0002'). Only active projects are summed.
        Return CDbl(MainFormFixture.Query("SELECT sum(budget) FROM projects WHERE isactive = 1 AND number IN ('" & String.Join("', '", numbers) & "')"))
    End Function

    <Fact>
    Public Sub Balance_OfTheRowsSelectedWithTheMouse_PastesThemAndTotalsTheirBudget()
        ' The budgets total 100 + 30 + 5 = 135, which is why the total over all rows must be at
        ' least 135.
        MainFormFixture.Query("UPDATE projects SET budget = 100 WHERE number = 'P-0002'; UPDATE projects SET budget = 30 WHERE number = 'P-0003'; UPDATE projects SET budget = 5 WHERE number = 'P-0001'")
        _fx.NoFilter()
        MainFormFixture.Click(_fx.Form.MNUBilans)
        ' Pumping messages lets the balance view fill its sheets before they are read.
        _fx.Pump(300)
        Try
            ' Every loaded project at first, and the sum of their budgets.
            Assert.Equal(_fx.Form.dgMain.RowCount, BalanceNumbers().Length)
            Dim all As Double = BalanceTotal()
            Assert.True(all >= 135)

            ' The first two rows selected by a drag of the mouse from one cell to the other.
            Dim grid As DataGridView = _fx.Form.GridControl1.Controls.OfType(Of DataGridView).First()
            ' The first visible column in display order, so every simulated press lands on a shown
            ' cell.
            Dim column As Integer = grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).First().Index
            Mouse(grid, "OnMouseDown", grid.GetCellDisplayRectangle(column, 0, False))
            Mouse(grid, "OnMouseMove", grid.GetCellDisplayRectangle(column, 1, False))
            Mouse(grid, "OnMouseUp", grid.GetCellDisplayRectangle(column, 1, False))
            ' Gives the selection time to reach the balance sheets before they are read.
            _fx.Pump(1000)
            Assert.Equal(Numbers(grid, 0, 1), BalanceNumbers())
            Assert.Equal(Budget(Numbers(grid, 0, 1)), BalanceTotal())

            ' The second and third rows: a press on the second, then Shift with the down arrow.
            Mouse(grid, "OnMouseDown", grid.GetCellDisplayRectangle(column, 1, False))
            Mouse(grid, "OnMouseUp", grid.GetCellDisplayRectangle(column, 1, False))
            For Each press As String In {"OnKeyDown", "OnKeyUp"}
                ' Shift+Down extends the selection from row 1 to row 2.
                GetType(Control).GetMethod(press, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New KeyEventArgs(Keys.Down Or Keys.Shift)})
            Next
            _fx.Pump(1000)
            Assert.Equal(Numbers(grid, 1, 2), BalanceNumbers())
            Assert.Equal(Budget(Numbers(grid, 1, 2)), BalanceTotal())

            ' One cell again: the whole grid.
            Mouse(grid, "OnMouseDown", grid.GetCellDisplayRectangle(column, 0, False))
            Mouse(grid, "OnMouseUp", grid.GetCellDisplayRectangle(column, 0, False))
            ' After a single-cell click, the count and total must again match those taken before
            ' any selection.
            _fx.Pump(300)
            Assert.Equal(_fx.Form.dgMain.RowCount, BalanceNumbers().Length)
            Assert.Equal(all, BalanceTotal())
        Finally
            ' Switching back to the projects view leaves the main window as the other tests expect
            ' it.
            MainFormFixture.Click(_fx.Form.MNUProjets)
        End Try
    End Sub
End Class

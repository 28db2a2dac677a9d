Imports PM

''' <summary>
''' The balance view: the rows that the user selects in the grid, and the template's total over them.
''' </summary>
<Collection("MainForm")>
Public Class BalanceTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    Private Shared Function BalanceNumbers() As String()
        Dim bd As SpreadsheetGear.IWorksheet = MainModule.cfgWBook.Worksheets("Balance_Data")
        Return Enumerable.Range(3, 10).Select(Function(r) CStr(bd.Cells(r, 0).Value)).Where(Function(n) n <> "").OrderBy(Function(n) n).ToArray()
    End Function

    Private Shared Function BalanceTotal() As Double
        Return CDbl(MainModule.cfgWBook.Worksheets("Balance").Cells(1, 2).Value)
    End Function

    <Fact>
    Public Sub Balance_OfTheRowsSelectedWithTheMouse_PastesThemAndTotalsTheirBudget()
        MainFormFixture.Query("UPDATE projects SET budget = 100 WHERE number = 'P-0002'; UPDATE projects SET budget = 30 WHERE number = 'P-0003'; UPDATE projects SET budget = 5 WHERE number = 'P-0001'")
        _fx.NoFilter()
        MainFormFixture.Click(_fx.Form.MNUBilans)
        _fx.Pump(300)
        Try
            ' Every loaded project at first, and the sum of their budgets.
            Assert.Equal(_fx.Form.dgMain.RowCount, BalanceNumbers().Length)
            Dim all As Double = BalanceTotal()
            Assert.True(all >= 135)

            ' Two rows selected by a drag of the mouse: their cells, then the button released.
            Dim grid As DataGridView = _fx.Form.GridControl1.Controls.OfType(Of DataGridView).First()
            grid.ClearSelection()
            For Each row As DataGridViewRow In grid.Rows
                Dim number As String = CStr(CType(row.DataBoundItem, DataRowView)("Lnumber"))
                If number = "P-0002" OrElse number = "P-0003" Then row.Cells(grid.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.Visible).Index).Selected = True
            Next
            GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
            _fx.Pump(1000)
            Assert.Equal(New String() {"P-0002", "P-0003"}, BalanceNumbers())
            Assert.Equal(130.0, BalanceTotal())

            ' One cell again: the whole grid.
            grid.ClearSelection()
            grid.Rows(0).Cells(grid.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.Visible).Index).Selected = True
            GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
            _fx.Pump(300)
            Assert.Equal(_fx.Form.dgMain.RowCount, BalanceNumbers().Length)
            Assert.Equal(all, BalanceTotal())
        Finally
            MainFormFixture.Click(_fx.Form.MNUProjets)
        End Try
    End Sub
End Class

''' <summary>
''' Entries in the editor's sheets: typing over cells, pasting into the protected sheets, the master's
''' formulas; and a double-click on the project sheet of the PM program (005's MyWorkbookView).
''' </summary>
Partial Public Class ExcelEditorTests

    ''' <summary>
    ''' Keys as the keyboard gives them: characters and keys in the messages of the control that has the focus,
    ''' pre-processed first (dialog keys, mnemonics) as the message loop does.
    ''' </summary>
    Private Shared Sub Type(form As Form, ParamArray keys() As Object)
        Dim wndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each key As Object In keys
            Dim target As Control = FocusedControl(form)
            Dim messages As Integer() = If(TypeOf key Is Char, {&H102}, {&H100, &H101})
            For Each msg As Integer In messages
                Dim m As Message = Message.Create(target.Handle, msg, New IntPtr(If(TypeOf key Is Char, AscW(CChar(key)), CInt(key))), IntPtr.Zero)
                If target.PreProcessControlMessage(m) <> PreProcessControlState.MessageProcessed Then wndProc.Invoke(target, {m})
            Next
            Application.DoEvents()
        Next
    End Sub

    Private Shared Function FocusedControl(parent As Control) As Control
        For Each c As Control In parent.Controls
            If c.Focused Then Return c
            Dim inner As Control = FocusedControl(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub Typing_goes_on_over_the_next_cells_after_an_in_cell_edit()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Dim wv As SpreadsheetGear.Windows.Forms.WorkbookView = View(editor)
            Dim sheet As SpreadsheetGear.IWorksheet = wv.ActiveWorkbook.Worksheets("UCC")
            wv.RangeSelection = sheet.Cells("C3")
            wv.Focus()
            Type(editor, "1"c, "2"c, Windows.Forms.Keys.Enter, Windows.Forms.Keys.Up, "3"c, Windows.Forms.Keys.Enter)
            Assert.Equal(3.0, sheet.Cells("C3").Value)
            Assert.Equal("C4", wv.ActiveCell.Address.Replace("$", ""))
        Finally
            Using New Answer("No")
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            End Using
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' A letter of a menu's mnemonic (F of File) typed on the sheet is the cell's entry, and Tab ends the
    ''' in-cell edit and moves right.
    ''' </summary>
    <Fact>
    Public Sub Letters_and_Tab_typed_into_a_cell_are_the_cells_own()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Dim wv As SpreadsheetGear.Windows.Forms.WorkbookView = View(editor)
            Dim sheet As SpreadsheetGear.IWorksheet = wv.ActiveWorkbook.Worksheets("UCC")
            wv.RangeSelection = sheet.Cells("C3")
            wv.Focus()
            Type(editor, "F"c, "l"c, "o"c, Windows.Forms.Keys.Tab)
            Assert.Equal("Flo", sheet.Cells("C3").Value)
            Assert.Equal("D3", wv.ActiveCell.Address.Replace("$", ""))
        Finally
            Using New Answer("No")
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            End Using
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' The protected input sheet takes a paste in its input cell only: a selection with a locked cell
    ''' is refused with the editor's message and keeps its values.
    ''' </summary>
    <Fact>
    Public Sub Paste_into_locked_cells_is_refused()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Dim wv As SpreadsheetGear.Windows.Forms.WorkbookView = View(editor)
            Dim sheet As SpreadsheetGear.IWorksheet = wv.ActiveWorkbook.Worksheets("UCC")
            sheet.Cells("E5").Value = 9
            wv.RangeSelection = sheet.Cells("E5")
            Ctl(Of ToolStripMenuItem)(editor, "CopyToolStripMenuItem").PerformClick()
            wv.RangeSelection = sheet.Range("C3:C4")
            Using answer As New Answer("OK")
                Ctl(Of ToolStripMenuItem)(editor, "PasteValuesToolStripMenuItem").PerformClick()
                Assert.Contains("Only blue cells can be edited!", answer.Seen)
            End Using
            Assert.Null(sheet.Cells("C4").Value)
            wv.RangeSelection = sheet.Cells("C3")
            Ctl(Of ToolStripMenuItem)(editor, "PasteToolStripMenuItem").PerformClick()
            Assert.Equal(9.0, sheet.Cells("C3").Value)
        Finally
            Using New Answer("No")
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            End Using
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' The master input workbook asks ISNA() of its name Missing (=NA()).
    ''' </summary>
    <Fact>
    Public Sub Formulas_of_the_master_read_a_name_for_NA_as_NA()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B2")
            Assert.Equal(True, View(editor).ActiveWorkbook.Worksheets("UCC").Cells("C6").Value)
        Finally
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' The project sheet edits its cells with its own controls: a double-click is reported as
    ''' MyDoubleClick and opens no editor of the base view.
    ''' </summary>
    <Fact>
    Public Sub Double_click_on_the_project_sheet_is_the_sheets_own()
        Dim view As MyWorkbookView = _fx.View
        Dim doubleClicks As Integer = 0
        Dim handler As New MyWorkbookView.MyDoubleClickEventHandler(Sub(s, e) doubleClicks += 1)
        AddHandler view.MyDoubleClick, handler
        Try
            view.RangeSelection = view.ActiveWorksheet.Cells("C4")
            Dim click As New MouseEventArgs(MouseButtons.Left, 2, 10, 10, 0)
            For Each name As String In {"OnMouseDoubleClick", "OnMouseUp"}
                GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(view, {click})
            Next
            Assert.Equal(1, doubleClicks)
            Assert.DoesNotContain(view.Controls.OfType(Of TextBox), Function(t) t.Visible)
        Finally
            RemoveHandler view.MyDoubleClick, handler
            view.CancelEditMode()
        End Try
    End Sub

End Class

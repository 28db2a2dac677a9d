Imports PM

''' <summary>
''' A project added, copied, edited and saved through the buttons of the projects view.
''' </summary>
<Collection("MainForm")>
Public Class ProjectTests

    ''' <summary>
    ''' The fixture comes from the "MainForm" collection, so every test class of it works on the
    ''' same window and database.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    ''' <summary>
    ''' ShowConnected runs before each test, since xUnit builds a new instance of the class for
    ''' every test.
    ''' </summary>
    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' Reads the "Lnumber" value of each grid row, from 0 to RowCount - 1, through the grid's data
    ''' rows.
    ''' </summary>
    Private Function Numbers() As String()
        Return Enumerable.Range(0, _fx.Form.dgMain.RowCount).Select(Function(i) CStr(_fx.Form.dgMain.GetDataRow(i)("Lnumber"))).ToArray()
    End Function

    <Fact>
    Public Sub Add_WithoutTitle_IsRefused_ThenSavedAndCopied_WithTheNextNumbers()
        Dim count As Integer = _fx.Form.dgMain.RowCount
        ' Cleared so that Single below sees only the refusal, and the count of 1 at the end shows
        ' the two saves added no message.
        MainFormFixture.Messages.Clear()
        MainFormFixture.Click(_fx.Form.btnAdd)
        MainFormFixture.Click(_fx.Form.btnApply)
        _fx.Pump(300)
        Assert.Equal("The mandatory field Title is empty.", MainFormFixture.Messages.Single())
        Assert.Equal(count, _fx.Form.dgMain.RowCount)

        ' The title goes in through the descriptor's control, not by typing into the sheet.
        MainModule.PMDesc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Harbour", "Harbour")
        MainFormFixture.Click(_fx.Form.btnApply)
        Dim first As String = _fx.Form.CurrentProjectNumber
        Assert.Matches("^\d{4}$", first)
        Assert.Equal("Harbour", CStr(MainModule.PMDesc.GetPMControldByName("TEXTBOX_TITLE").Value))

        MainFormFixture.Click(_fx.Form.btnAddCopy)
        MainFormFixture.Click(_fx.Form.btnApply)
        ' The copy takes the next number, kept to four digits: a first project 0041 gives CInt 41,
        ' plus 1 is 42, written "0042".
        Assert.Equal((CInt(first) + 1).ToString("0000"), _fx.Form.CurrentProjectNumber)
        Assert.Equal("Harbour", CStr(MainModule.PMDesc.GetPMControldByName("TEXTBOX_TITLE").Value))
        ' Both saves added a row; the refused Apply did not.
        Assert.Equal(count + 2, _fx.Form.dgMain.RowCount)
        Assert.Equal(1, MainFormFixture.Messages.Count)
    End Sub

    <Fact>
    Public Sub Edit_LocksTheProject_KeepsTheLockAlive_AndSaves()
        _fx.Focus("P-0001")
        Dim id As Integer = _fx.Form.CurrentProjectID
        MainFormFixture.Click(_fx.Form.btnEdit)
        ' Edit stamps the lock with the login that connected.
        Assert.Equal("admin", CStr(MainFormFixture.Query($"SELECT being_edited_by FROM projects WHERE id = {id}")))
        ' The keep-alive of every 3 minutes brings the stamp of an old lock back to now.
        MainFormFixture.Query($"UPDATE projects SET editing_date_time = editing_date_time - interval '5 minutes' WHERE id = {id}")
        ' The private tick handler is called through reflection instead of waiting for the timer.
        GetType(MainForm).GetMethod("_timerEditing_Tick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(_fx.Form, {Nothing, EventArgs.Empty})
        ' Without the refresh the stamp would be about 300 seconds old; under 60 shows it was
        ' brought back to now.
        Assert.True(CDbl(MainFormFixture.Query($"SELECT extract(epoch FROM now() - editing_date_time) FROM projects WHERE id = {id}")) < 60)

        ' The Finally treats a disabled Add button as the project still being edited and clicks
        ' Edit again with AnswerYes on, so a failed step leaves neither the edit mode nor
        ' AnswerYes to the next test.
        Try
            _fx.TypeIntoSheet("TEXTBOX_TITLE", "Renamed")
            MainFormFixture.Click(_fx.Form.btnApply)
        Finally
            MainFormFixture.AnswerYes = True
            If Not _fx.Form.btnAdd.Enabled Then MainFormFixture.Click(_fx.Form.btnEdit)
            MainFormFixture.AnswerYes = False
        End Try
        Assert.Equal("Renamed", CStr(MainFormFixture.Query($"SELECT title FROM projects WHERE id = {id}")))
        ' Once saved, the lock is cleared; either NULL or an empty name is accepted.
        Assert.True(IsDBNull(MainFormFixture.Query($"SELECT being_edited_by FROM projects WHERE id = {id}")) OrElse CStr(MainFormFixture.Query($"SELECT being_edited_by FROM projects WHERE id = {id}")) = "")
    End Sub

    <Fact>
    Public Sub Edit_StartDatePicked_IsSavedOnceTheFocusLeavesThePicker()
        _fx.Focus("P-0002")
        Dim id As Integer = _fx.Form.CurrentProjectID
        ' The detail sheet is the single workbook view in the top split's second panel; Single
        ' fails if there is none or more.
        Dim sheet As MyWorkbookView = _fx.Form.SplitContTop.Panel2.Controls.OfType(Of MyWorkbookView).Single()
        MainFormFixture.Click(_fx.Form.btnEdit)
        Try
            ' Selecting the date cell and raising the sheet's mouse-up brings up the picker that
            ' the next lines find with Single.
            MainModule.PMDesc.GetPMControldByName("CALENDAR_START").Cell.Select()
            ListCategoryTests.Raise(sheet, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            sheet.Controls.OfType(Of DateTimePicker).Single().Value = New Date(2027, 3, 1)
            ' The focus leaves the picker for another control of the window.
            _fx.Form.GridControl1.Select()
            MainFormFixture.Click(_fx.Form.btnApply)
            Assert.Equal(New Date(2027, 3, 1), CDate(MainFormFixture.Query($"SELECT start_date FROM projects WHERE id = {id}")))
        Finally
            MainFormFixture.AnswerYes = True
            If Not _fx.Form.btnAdd.Enabled Then MainFormFixture.Click(_fx.Form.btnEdit)
            MainFormFixture.AnswerYes = False
        End Try
    End Sub

    <Fact>
    Public Sub Delete_OnceConfirmed_RemovesTheProjectFromTheGrid()
        ' The number is read from the grid before the click, to check after it that the number is
        ' gone.
        _fx.Focus("P-0003")
        Dim number As String = _fx.Form.CurrentProjectNumber
        Dim count As Integer = _fx.Form.dgMain.RowCount
        ' AnswerYes is on only around the click and reset in Finally even when the click throws.
        MainFormFixture.AnswerYes = True
        Try
            MainFormFixture.Click(_fx.Form.btnDelete)
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        Assert.Equal(count - 1, _fx.Form.dgMain.RowCount)
        Assert.DoesNotContain(number, Numbers())
    End Sub
End Class

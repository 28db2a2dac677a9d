Imports UCCService

''' <summary>
''' The Excel editor as 004's BTNEUCC opens it (MainForm.6 OpenExcelEditor), on 005's UCC, driven
''' through its buttons; message boxes and file dialogs are answered by <see cref="Answer"/>.
''' </summary>
<Collection("Excel editor")>
Public Class ExcelEditorTests
    Implements IClassFixture(Of EditorFixture)

    Private ReadOnly _fx As EditorFixture

    Public Sub New(fx As EditorFixture)
        _fx = fx
        _fx.PMapp.LogOn("admin", "", PMUserType.Application)
    End Sub

    ''' <summary>
    ''' What 004 does before ShowDialog; the BU tree that the template's tree control gives is set
    ''' from the fixture's BUs. The form is shown modeless so that the test can click on it.
    ''' </summary>
    Private Function OpenEditor() As Excel_Editor
        Dim app As PMApplication = _fx.PMapp
        Dim uccMgr As UCC = app.UCC
        app.PMDescriptor.DisplayProject(_fx.ProjectID)
        Dim proj As PMProject = app.PMDescriptor.CurrentProject
        Dim forCreation As Boolean = Not uccMgr.CalculationWorkbookExists(proj.id)
        uccMgr.LoadCurrentProject()
        uccMgr.OrganisationOfBUs = _fx.BUs.ToArray()
        uccMgr.ProjectReturnFields = New Dictionary(Of String, Object)
        Dim editor As New Excel_Editor(proj.id, uccMgr, app.MasterCalcWbkFileName, app.MasterInputWbkFileName)
        editor.Name_Of_Current_User = uccMgr.GetChangeUserName()
        editor.Project_Unique_ID = proj.projectid.ToString()
        editor.Root_Temp_Directory = "UCC"
        editor.For_Creation = forCreation
        editor.Currencies = uccMgr.GetCurrencies()
        editor.Caller_Is_UCC_admin = True
        editor.UserBranchAccessList = app.CurrentUser.CanUpdateWorkbookBUCodeList
        editor.Caller_Is_A_Project_Admin = proj.CurrentUserIsProjectAdmin
        If Not forCreation Then uccMgr.LoadAllWorkbooks(proj.id, editor.GetProjectDir(), True)
        editor.Show()
        Pump(Function() editor.IsDisposed OrElse (Not Ctl(Of Timer)(editor, "Timer1").Enabled AndAlso Ctl(Of SplitContainer)(editor, "SplitContainer1").Visible))
        Assert.False(editor.IsDisposed, "the editor closed while loading")
        Return editor
    End Function

    Private Shared Function Ctl(Of T)(editor As Excel_Editor, name As String) As T
        Return CType(GetType(Excel_Editor).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(editor), T)
    End Function

    Private Shared Function View(editor As Excel_Editor) As SpreadsheetGear.Windows.Forms.WorkbookView
        Return Ctl(Of SpreadsheetGear.Windows.Forms.WorkbookView)(editor, "WorkbookView1")
    End Function

    Private Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not done() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Private Shared Sub SelectNode(editor As Excel_Editor, key As String)
        Dim tree As TreeView = Ctl(Of TreeView)(editor, "TreeView1")
        tree.SelectedNode = tree.Nodes.Find(key, True)(0)
    End Sub

    Private Shared Sub Quit(editor As Excel_Editor)
        Using New Answer("No")
            Ctl(Of ToolStripMenuItem)(editor, "QuitToolStripMenuItem").PerformClick()
        End Using
        If Not editor.IsDisposed Then editor.Dispose()
    End Sub

    Private Function EditedBy(table As String, Optional buCode As String = Nothing) As String
        If buCode Is Nothing Then Return CStr(_fx.Scalar("SELECT being_edited_by FROM eucc_projects WHERE pid = @p0", _fx.ProjectID))
        Return CStr(_fx.Scalar("SELECT being_edited_by FROM eucc_projects_bu a JOIN eucc_bu b ON a.bu_id = b.id WHERE a.pid = @p0 AND b.bu_code = @p1", _fx.ProjectID, buCode))
    End Function

    <Fact>
    Public Sub Lock_is_taken_on_edit_kept_alive_by_the_timer_and_released_on_quit()
        Dim editor As Excel_Editor = OpenEditor()
        SelectNode(editor, "B1")
        Ctl(Of Button)(editor, "ButtonLock").PerformClick()
        Assert.Equal(Drawing.Color.GreenYellow.ToArgb(), Ctl(Of Panel)(editor, "Panel2").BackColor.ToArgb())
        Assert.Equal("admin", EditedBy("eucc_projects_bu", "B1"))
        ' the lock lapses after six minutes unless the timer refreshes it
        _fx.Execute(EditorFixture.Database, "UPDATE eucc_projects_bu SET editing_date_time = editing_date_time - interval '5 minutes' WHERE pid = @p0", _fx.ProjectID)
        Dim timer As Timer = Ctl(Of Timer)(editor, "_timerEditing")
        timer.Interval = 50
        Pump(Function() CInt(_fx.Scalar("SELECT count(*) FROM eucc_projects_bu WHERE pid = @p0 AND editing_date_time > now() - interval '1 minute'", _fx.ProjectID)) = 1, 5)
        Assert.Equal(1, CInt(_fx.Scalar("SELECT count(*) FROM eucc_projects_bu WHERE pid = @p0 AND editing_date_time > now() - interval '1 minute'", _fx.ProjectID)))
        Quit(editor)
        Assert.Equal("", EditedBy("eucc_projects_bu", "B1"))
    End Sub

End Class

''' <summary>
''' While alive, answers every modal box of the test's thread: a message box with the button of the
''' given text, a file dialog with the given file name; it keeps the texts it saw.
''' </summary>
Public Class Answer
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private ReadOnly _button As String
    Private ReadOnly _fileName As String
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(button As String, Optional fileName As String = Nothing)
        _button = button
        _fileName = fileName
        AddHandler _timer.Tick, AddressOf Tick
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Modal OrElse Not f.Visible Then Continue For
            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Seen.Add(If(text IsNot Nothing, CStr(text.GetValue(f)), f.Text))
            Dim buttons As List(Of Control) = AllControls(f).Where(Function(c) TypeOf c Is Button).ToList()
            Dim name As ComboBox = AllControls(f).OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If _fileName IsNot Nothing AndAlso name IsNot Nothing Then
                name.Text = _fileName
                CType(buttons.First(Function(b) b.Text.Replace("&", "") = "Save" OrElse b.Text.Replace("&", "") = "Open"), Button).PerformClick()
            Else
                Dim answer As Button = CType(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = _button), Button)
                If answer IsNot Nothing Then answer.PerformClick()
            End If
        Next
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

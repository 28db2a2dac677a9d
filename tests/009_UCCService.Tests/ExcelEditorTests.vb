Imports UCCService

''' <summary>
''' The Excel editor as 004's BTNEUCC opens it (MainForm.ExcelEditorAndFields OpenExcelEditor), on 005's UCC,
''' driven through its buttons; message boxes and file dialogs are answered by <see cref="Answer"/>.
''' </summary>
<Collection("Excel editor")>
Partial Public Class ExcelEditorTests
    Implements IClassFixture(Of EditorFixture), IDisposable

    Private ReadOnly _fx As EditorFixture
    ''' <summary>Closes a message box that a test did not expect, so that the test fails instead of waiting.</summary>
    Private ReadOnly _unexpected As New Answer("OK")

    ''' <summary>
    ''' Each test starts logged on as admin, because an earlier test may have left another user
    ''' logged on through LogOnPlanner.
    ''' </summary>
    Public Sub New(fx As EditorFixture)
        _fx = fx
        _fx.PMapp.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing the catch-all answer from the shared list stops it from answering boxes that
        ' belong to later tests.
        _unexpected.Dispose()
    End Sub

    ''' <summary>
    ''' What 004 does before ShowDialog; on the fixture's project (projectID 0) the BU tree that the
    ''' template's tree control gives is set from the fixture's BUs. The form is shown modeless so that
    ''' the test can click on it.
    ''' </summary>
    Private Function OpenEditor(Optional projectID As Integer = 0) As Excel_Editor
        Dim app As PMApplication = _fx.PMapp
        Dim uccMgr As UCC = app.UCC
        ' Passing 0 selects the fixture's own project; any other id is displayed as given.
        app.PMDescriptor.DisplayProject(If(projectID = 0, _fx.ProjectID, projectID))
        Dim proj As PMProject = app.PMDescriptor.CurrentProject
        ' The editor creates workbooks only when the project has no calculation workbook yet. This
        ' is read before LoadCurrentProject, and it also decides below whether workbooks are
        ' loaded into the project folder.
        Dim forCreation As Boolean = Not uccMgr.CalculationWorkbookExists(proj.id)
        uccMgr.LoadCurrentProject()
        ' Only the fixture's project gets its BUs replaced by the fixture list. Other projects
        ' keep the BU tree that LoadCurrentProject read, which the BU tree test relies on.
        If projectID = 0 Then uccMgr.OrganisationOfBUs = _fx.BUs.ToArray()
        ' A fresh empty dictionary, so return fields from an earlier editor do not carry over.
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
        ' Existing workbooks are written into the editor's project folder before it is shown.
        ' Tests that delete that folder rely on this step to reload from the database.
        If Not forCreation Then uccMgr.LoadAllWorkbooks(proj.id, editor.GetProjectDir(), True)
        editor.Show()
        ' Loading counts as finished once Timer1 has stopped and SplitContainer1 is visible. The
        ' form closing also ends the wait, and the assertion below turns that into a failure.
        ' After 30 seconds the wait simply ends and the editor is returned as it is.
        Pump(Function() editor.IsDisposed OrElse (Not Ctl(Of Timer)(editor, "Timer1").Enabled AndAlso Ctl(Of SplitContainer)(editor, "SplitContainer1").Visible))
        Assert.False(editor.IsDisposed, "the editor closed while loading")
        Return editor
    End Function

    Private Shared Function Ctl(Of T)(editor As Excel_Editor, name As String) As T
        ' The control is reached by name through an instance property, public or not. An unknown
        ' name makes GetProperty return Nothing, so the call throws; a control of another type
        ' fails the cast.
        Return CType(GetType(Excel_Editor).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(editor), T)
    End Function

    Private Shared Function View(editor As Excel_Editor) As SpreadsheetGear.Windows.Forms.WorkbookView
        Return Ctl(Of SpreadsheetGear.Windows.Forms.WorkbookView)(editor, "WorkbookView1")
    End Function

    Private Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 30)
        ' Events are pumped on the test thread so the modeless editor and the answer timers can
        ' run. For seconds = 5 the loop gives up about five seconds later without failing, so the
        ' caller must check the outcome.
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not done() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Private Shared Sub SelectNode(editor As Excel_Editor, key As String)
        Dim tree As TreeView = Ctl(Of TreeView)(editor, "TreeView1")
        ' Find searches the whole tree by node key. A key with no node makes index 0 throw, so a
        ' missing BU fails here.
        tree.SelectedNode = tree.Nodes.Find(key, True)(0)
    End Sub

    Private Shared Sub Quit(editor As Excel_Editor)
        ' Any save prompt on quitting is answered No, so cleanup never writes to the database.
        Using New Answer("No")
            Ctl(Of ToolStripMenuItem)(editor, "QuitToolStripMenuItem").PerformClick()
        End Using
        ' Disposing covers an editor that the quit click left open.
        If Not editor.IsDisposed Then editor.Dispose()
    End Sub

    Private Function EditedBy(Optional buCode As String = Nothing) As String
        ' Without a BU code, the lock holder of the project row is read; editing the consolidation
        ' takes that lock. With a code, the holder of that BU's row is read.
        If buCode Is Nothing Then Return CStr(_fx.Scalar("SELECT being_edited_by FROM eucc_projects WHERE pid = @p0", _fx.ProjectID))
        Return CStr(_fx.Scalar("SELECT being_edited_by FROM eucc_projects_bu a JOIN eucc_bu b ON a.bu_id = b.id WHERE a.pid = @p0 AND b.bu_code = @p1", _fx.ProjectID, buCode))
    End Function

    ''' <summary>
    ''' A project whose BU tree is set through the template's tree control (EUCC_TREEVIEW_BU) and saved:
    ''' the editor opens on that tree, B1 participating, B2 not.
    ''' </summary>
    <Fact>
    Public Sub Editor_opens_on_the_BU_tree_of_the_project()
        Dim desc As PMDescriptor = _fx.PMapp.PMDescriptor
        ' The BU ids go into the values of the tree control, each as the id followed by a
        ' semicolon and a second number.
        Dim b1 As Integer = CInt(_fx.Scalar("SELECT id FROM eucc_bu WHERE bu_code = 'B1'"))
        Dim b2 As Integer = CInt(_fx.Scalar("SELECT id FROM eucc_bu WHERE bu_code = 'B2'"))
        desc.SetDefaultValues(PMDescriptor.ViewModeE.projects)
        desc.GetBuiltInIDControl.AddValue("P-0010", "P-0010")
        desc.GetPMControldByName("TEXTBOX_TITLE").AddValue("BU tree", "BU tree")
        ' The name of the tree control is not fixed; it is read from the template workbook's
        ' defined name EUCC_TREEVIEW_BU.
        Dim tree As PMControl = desc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(desc.Workbook, "EUCC_TREEVIEW_BU", "")))
        tree.AddValue(b1 & ";0", "Branch B1")
        tree.AddValue(b2 & ";-2", "Branch B2", True)
        ' Saving creates a project separate from the fixture's. OpenEditor is therefore given its
        ' id, which leaves its BU tree as saved.
        desc.SaveProject(True, -1, Date.Now, -1)
        Dim editor As Excel_Editor = OpenEditor(desc.CurrentProject.id)
        Try
            ' The flags are compared in the order of OrganisationOfBUs, so B1 must come before B2.
            Assert.Equal({True, False}, _fx.PMapp.UCC.OrganisationOfBUs.Select(Function(bu) bu.IsParticipating))
            Dim nodes As TreeView = Ctl(Of TreeView)(editor, "TreeView1")
            Assert.NotEmpty(nodes.Nodes.Find("B1", True))
            Assert.NotEmpty(nodes.Nodes.Find("B2", True))
        Finally
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' Without the customer's library (bin\Customize_Excel_Editor.dll) the project cannot load: the
    ''' editor says so and closes.
    ''' </summary>
    <Fact>
    Public Sub Editor_without_the_customers_library_says_so_and_closes()
        Dim app As PMApplication = _fx.PMapp
        Dim library As String = app.CustomizeLibraryFileName
        ' The library is renamed aside rather than deleted. The Finally block moves it back even
        ' when an assertion fails, so later tests still find it.
        File.Move(library, library & ".off")
        Try
            ' A new UCC is built here instead of using app.UCC. OpenEditor is not used because it
            ' asserts that the editor stays open.
            Dim uccMgr As New UCC(app, "")
            app.PMDescriptor.DisplayProject(_fx.ProjectID)
            uccMgr.LoadCurrentProject()
            Dim editor As New Excel_Editor(app.PMDescriptor.CurrentProject.id, uccMgr, app.MasterCalcWbkFileName, app.MasterInputWbkFileName)
            editor.Project_Unique_ID = app.PMDescriptor.CurrentProject.projectid.ToString()
            editor.Root_Temp_Directory = "UCC"
            Using answer As New Answer("OK")
                editor.Show()
                ' The error box is answered OK, and pumping stops once the editor has closed
                ' itself or after 30 seconds.
                Pump(Function() editor.IsDisposed)
                Assert.Contains(answer.Seen, Function(t) t.StartsWith("Cannot load project!"))
            End Using
            Assert.True(editor.IsDisposed)
        Finally
            File.Move(library & ".off", library)
        End Try
    End Sub

    <Fact>
    Public Sub Lock_is_taken_on_edit_kept_alive_by_the_timer_and_released_on_quit()
        Dim editor As Excel_Editor = OpenEditor()
        SelectNode(editor, "B1")
        Ctl(Of Button)(editor, "ButtonLock").PerformClick()
        ' GreenYellow on Panel2 is the editor's sign that it holds the lock.
        Assert.Equal(Drawing.Color.GreenYellow.ToArgb(), Ctl(Of Panel)(editor, "Panel2").BackColor.ToArgb())
        Assert.Equal("admin", EditedBy("B1"))
        ' the lock lapses after six minutes unless the timer refreshes it
        _fx.Execute(EditorFixture.Database, "UPDATE eucc_projects_bu SET editing_date_time = editing_date_time - interval '5 minutes' WHERE pid = @p0", _fx.ProjectID)
        Dim timer As Timer = Ctl(Of Timer)(editor, "_timerEditing")
        ' At 50 ms the keep-alive timer fires many times within the five-second wait, instead of
        ' waiting for its normal interval.
        timer.Interval = 50
        ' Only B1 is locked, so the count reaches 1 only when the timer has rewritten that row's
        ' time. A row backdated to five minutes ago counts 0 until then.
        Pump(Function() CInt(_fx.Scalar("SELECT count(*) FROM eucc_projects_bu WHERE pid = @p0 AND editing_date_time > now() - interval '1 minute'", _fx.ProjectID)) = 1, 5)
        Assert.Equal(1, CInt(_fx.Scalar("SELECT count(*) FROM eucc_projects_bu WHERE pid = @p0 AND editing_date_time > now() - interval '1 minute'", _fx.ProjectID)))
        Quit(editor)
        Assert.Equal("", EditedBy("B1"))
    End Sub


    ''' <summary>
    ''' Quit with changes: saved to the database when the user says so, and the lock released.
    ''' </summary>
    <Fact>
    Public Sub Quit_saves_the_changes_and_releases_the_lock()
        Dim editor As Excel_Editor = OpenEditor()
        SelectNode(editor, "B2")
        Ctl(Of Button)(editor, "ButtonLock").PerformClick()
        View(editor).ActiveWorkbook.Worksheets("UCC").Cells("C3").Value = 31
        ' The folder is read before quitting, while the editor still exists.
        Dim projectDir As String = editor.GetProjectDir()
        Using answer As New Answer("Yes")
            Ctl(Of ToolStripMenuItem)(editor, "QuitToolStripMenuItem").PerformClick()
            Assert.Contains("Do you want to save your changes to the database?", answer.Seen)
        End Using
        Assert.True(editor.IsDisposed)
        Assert.Equal("", EditedBy("B2"))
        ' Deleting the local folder makes the next editor load the workbook from the database, so
        ' the value seen there proves it was saved.
        Directory.Delete(projectDir, True)

        editor = OpenEditor()
        Try
            SelectNode(editor, "B2")
            ' The cell value comes back as a Double, hence 31.0 rather than 31.
            Assert.Equal(31.0, View(editor).ActiveWorkbook.Worksheets("UCC").Cells("C3").Value)
        Finally
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' Quit with changes that the user does not keep: asked once, and the lock released.
    ''' </summary>
    <Fact>
    Public Sub Quit_without_saving_asks_once_and_releases_the_lock()
        Dim editor As Excel_Editor = OpenEditor()
        SelectNode(editor, "B2")
        Ctl(Of Button)(editor, "ButtonLock").PerformClick()
        View(editor).ActiveWorkbook.Worksheets("UCC").Cells("C3").Value = 7
        Using answer As New Answer("No")
            Ctl(Of ToolStripMenuItem)(editor, "QuitToolStripMenuItem").PerformClick()
            ' Exactly one text is expected: the save question, with no second prompt after
            ' answering No.
            Assert.Equal({"Do you want to save your changes to the database?"}, answer.Seen)
        End Using
        Assert.True(editor.IsDisposed)
        Assert.Equal("", EditedBy("B2"))
    End Sub

    ''' <summary>
    ''' Edit mode on the consolidation: the lock is taken, the change saved to the database on leaving
    ''' edit mode, and a new editor on an empty local folder loads it back from the database.
    ''' </summary>
    <Fact>
    Public Sub Consolidation_is_saved_to_the_database_and_loaded_back()
        Dim editor As Excel_Editor = OpenEditor()
        ' Locking MAIN sets the holder on the project row rather than on a BU row.
        SelectNode(editor, "MAIN")
        Ctl(Of Button)(editor, "ButtonLock").PerformClick()
        Assert.Equal("admin", EditedBy())
        View(editor).ActiveWorkbook.Worksheets("Conso_UCC").Cells("B6").Value = 42
        Using answer As New Answer("Yes")
            ' A second click on the lock button leaves edit mode and asks whether to save; Yes
            ' saves and releases the lock.
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Assert.Contains("Do you want to save changes to database?", answer.Seen)
        End Using
        Assert.True(editor.IsCalculationWorkbookSaved)
        Assert.Equal("", EditedBy())
        Dim projectDir As String = editor.GetProjectDir()
        Quit(editor)
        ' As in the quit test, the empty folder forces a load from the database.
        Directory.Delete(projectDir, True)

        editor = OpenEditor()
        Try
            SelectNode(editor, "MAIN")
            Assert.Equal(42.0, View(editor).ActiveWorkbook.Worksheets("Conso_UCC").Cells("B6").Value)
        Finally
            Quit(editor)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuild all (an admin editing the consolidation): every workbook is made anew from the masters,
    ''' keeps the input that was saved, and goes to the database; all locks are free afterwards.
    ''' </summary>
    <Fact>
    Public Sub Rebuild_all_remakes_the_workbooks_with_their_saved_input()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            For Each code As String In {"B1", "B2"}
                SelectNode(editor, code)
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
                ' B1 gets 7 and B2 gets 8, so the check on B1 after the rebuild shows that each
                ' workbook kept its own saved input.
                View(editor).ActiveWorkbook.Worksheets("UCC").Cells("C3").Value = If(code = "B1", 7, 8)
                Using New Answer("Yes")
                    ' Leaving edit mode with Yes saves each BU's input to the database before the
                    ' rebuild.
                    Ctl(Of Button)(editor, "ButtonLock").PerformClick()
                End Using
            Next
            SelectNode(editor, "MAIN")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Using answer As New Answer("OK")
                ' OK answers the rebuild warning and any later box whose only matching button is
                ' OK.
                Ctl(Of ToolStripMenuItem)(editor, "RebuildToolStripMenuItem").PerformClick()
                Assert.Contains(answer.Seen, Function(t) t.StartsWith("This will rebuild all workbooks"))
            End Using
            Assert.True(editor.IsCalculationWorkbookSaved)
            SelectNode(editor, "B1")
            Assert.Equal(7.0, View(editor).ActiveWorkbook.Worksheets("UCC").Cells("C3").Value)
            Assert.Equal("", EditedBy())
            ' No BU row may keep a lock holder or an empty checksum, so every BU workbook must
            ' have been saved and released.
            Assert.Equal(0, CInt(_fx.Scalar("SELECT count(*) FROM eucc_projects_bu WHERE pid = @p0 AND (being_edited_by <> '' OR filechecksum = '')", _fx.ProjectID)))
        Finally
            Quit(editor)
        End Try
    End Sub

    <Fact>
    Public Sub Export_writes_the_active_workbook_to_an_Excel_file()
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "ucc_export_009.xlsx")
        ' A file left by an earlier run is removed first, so the check reads only this export.
        File.Delete(fileName)
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B2")
            ' The file name is typed into the save dialog's name box before Save is clicked.
            Using New Answer("Save", fileName)
                Ctl(Of Button)(editor, "ButtonExcel").PerformClick()
            End Using
            Dim exported As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(fileName)
            ' The text of the named range BU_Name shows that the export came from B2's workbook.
            Assert.Equal("Branch B2", exported.Names("BU_Name").RefersToRange.Text)
            ' Closing releases the file so the Finally block can delete it.
            exported.Close()
        Finally
            Quit(editor)
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub PDF_export_writes_the_printed_pages_of_the_active_sheet()
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "ucc_export_009.pdf")
        File.Delete(fileName)
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            ' A value is written so the sheet has content to print; no lock is taken for this.
            View(editor).ActiveWorksheet.Cells("C3").Value = "Cost"
            Using New Answer("Save", fileName)
                Ctl(Of Button)(editor, "ButtonPDF").PerformClick()
            End Using
            ' A PDF file starts with the four ASCII bytes %PDF, so only the start of the file is
            ' checked, not its pages.
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(fileName), 0, 4))
        Finally
            Quit(editor)
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a printer: Mono prints through CUPS (a queue such as Paper on file:///dev/null).
    ''' </summary>
    <Fact>
    Public Sub Print_sends_the_active_sheet_to_the_printer()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Using answer As New Answer("OK")
                Ctl(Of Button)(editor, "ButtonPrint").PerformClick()
                ' A box with the text Print must have appeared, and no error box starting with
                ' Cannot print!.
                Assert.Contains("Print", answer.Seen)
                Assert.DoesNotContain(answer.Seen, Function(t) t.StartsWith("Cannot print!"))
            End Using
        Finally
            Quit(editor)
        End Try
    End Sub

    <Fact>
    Public Sub Stamp_marks_the_workbook_ready_for_calculation_and_back()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            ' The range is kept so its text can be read again after each stamp click.
            Dim status As SpreadsheetGear.IRange = View(editor).ActiveWorkbook.Names("Status").RefersToRange
            Ctl(Of Button)(editor, "ButtonStamp").PerformClick()
            ' One click marks the workbook ready and appends the status to the label after the
            ' BU's name and code. A second click sets it back to In Progress.
            Assert.Equal("Ready for Calculation", status.Text)
            Assert.Equal("Branch B1 (B1) - Ready for Calculation", Ctl(Of Label)(editor, "LabelWorkbookName").Text)
            Ctl(Of Button)(editor, "ButtonStamp").PerformClick()
            Assert.Equal("In Progress", status.Text)
        Finally
            Quit(editor)
        End Try
    End Sub

    <Fact>
    Public Sub Import_from_an_Excel_file_fills_the_input_cells_of_the_workbook()
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "ucc_import_009.xlsx")
        Dim source As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook()
        source.Worksheets(0).Name = "UCC"
        ' The text "0007" keeps its leading zeros, so the check below shows that the value is
        ' copied as text, not as a number.
        source.Worksheets(0).Cells("C3").Value = "0007"
        source.Worksheets(0).Cells("D3").Value = 1
        source.SaveAs(fileName, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        source.Close()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Using answer As New Answer("Open", fileName)
                Ctl(Of ToolStripMenuItem)(editor, "ImportFromMicrosoftExcelToolStripMenuItem").PerformClick()
                Assert.Contains("Data successfully imported from: ucc_import_009.xlsx!", answer.Seen)
            End Using
            Dim sheet As SpreadsheetGear.IWorksheet = View(editor).ActiveWorkbook.Worksheets("UCC")
            Assert.Equal("0007", sheet.Cells("C3").Value)
            ' C3 is imported while D3 stays empty, so the import does not copy every cell of the
            ' source sheet.
            Assert.Null(sheet.Cells("D3").Value)
        Finally
            Using New Answer("No")
                ' Leaving edit mode with No drops the imported data, so the fixture's project is
                ' unchanged for later tests.
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            End Using
            Quit(editor)
            File.Delete(fileName)
        End Try
    End Sub

    ''' <summary>
    ''' An estimate's global variable fills the input workbook's name of the same name (the master has GLV_Rate);
    ''' the file dialog gives the path with the system's separators.
    ''' </summary>
    <Fact>
    Public Sub Import_from_an_estimate_fills_the_names_of_its_global_variables()
        ' The directory path is built with a backslash, while the dialog below is given the same
        ' path with the system's separators.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ucc_qdv_009") & "\"
        Dim fileName As String = dir & "Estimate.qdv"
        Dim api As New QDAPI.Common
        ' The estimate API is started on that directory. An estimate is created there with one
        ' numeric global variable, GLV_Rate, set to 1.5, then saved and closed, and the API is
        ' released before the editor opens the file.
        api.InitializeAPI(dir, "UCCTests", "", "", "", "", "", QDAPI.Common.Usage.DLL, True)
        api.CreateEstimate(fileName, True)
        Dim est As QDAPI.Estimate = api.OpenEstimate(fileName, 0)
        est.WriteGlobalVariable("GLV_Rate", QDAPI.Estimate.EGlobalVarType.TypeNumeric, 1.5)
        est.SaveEstimate(fileName, True)
        est.CloseEstimate()
        api.ReleaseAPI()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Using answer As New Answer("Open", Path.Combine(Path.GetTempPath(), "ucc_qdv_009", "Estimate.qdv"))
                Ctl(Of Button)(editor, "ButtonImportFromQDV").PerformClick()
                Assert.Contains("Data successfully imported from: Estimate.qdv!", answer.Seen)
            End Using
            ' The name holds the imported value as a constant formula, hence "=1.5".
            Assert.Equal("=1.5", View(editor).ActiveWorkbook.Names("GLV_Rate").RefersTo)
        Finally
            Using New Answer("No")
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            End Using
            Quit(editor)
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copy, paste (the formula), paste values over it, undo (the formula is back) and redo (the value again).
    ''' </summary>
    <Fact>
    Public Sub Copy_paste_paste_values_undo_and_redo()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            Dim wv As SpreadsheetGear.Windows.Forms.WorkbookView = View(editor)
            Dim sheet As SpreadsheetGear.IWorksheet = wv.ActiveWorkbook.Worksheets("UCC")
            ' E5 holds a formula whose value is 42, so paste and paste values give different
            ' results in C3.
            sheet.Cells("E5").Formula = "=2*21"
            wv.RangeSelection = sheet.Cells("E5")
            Ctl(Of ToolStripMenuItem)(editor, "CopyToolStripMenuItem").PerformClick()
            wv.RangeSelection = sheet.Cells("C3")
            Ctl(Of ToolStripMenuItem)(editor, "PasteToolStripMenuItem").PerformClick()
            ' The formula has no cell references, so pasting it into C3 gives the same text.
            Assert.Equal("=2*21", sheet.Cells("C3").Formula)
            Ctl(Of ToolStripMenuItem)(editor, "PasteValuesToolStripMenuItem").PerformClick()
            Assert.Equal(42.0, sheet.Cells("C3").Value)
            Assert.False(sheet.Cells("C3").HasFormula)
            Assert.True(Ctl(Of ToolStripMenuItem)(editor, "ToolStripMenuUndo").Enabled)
            ' clicks on items of the cell menu, as its strip reports them
            Dim menu As ContextMenuStrip = Ctl(Of ContextMenuStrip)(editor, "ContextMenuStrip1")
            ' OnItemClicked is protected on ToolStrip. Invoking it on the cell menu raises that
            ' strip's ItemClicked event with the given item.
            Dim onItemClicked As MethodInfo = GetType(ToolStrip).GetMethod("OnItemClicked", BindingFlags.NonPublic Or BindingFlags.Instance)
            onItemClicked.Invoke(menu, {New ToolStripItemClickedEventArgs(Ctl(Of ToolStripMenuItem)(editor, "ToolStripMenuUndo"))})
            ' Undo brings back the formula that paste values replaced; redo then applies the value
            ' again.
            Assert.Equal("=2*21", sheet.Cells("C3").Formula)
            Assert.True(Ctl(Of ToolStripMenuItem)(editor, "ToolStripMenuRedo").Enabled)
            onItemClicked.Invoke(menu, {New ToolStripItemClickedEventArgs(Ctl(Of ToolStripMenuItem)(editor, "ToolStripMenuRedo"))})
            Assert.Equal(42.0, sheet.Cells("C3").Value)
            Assert.False(sheet.Cells("C3").HasFormula)
        Finally
            Using New Answer("No")
                Ctl(Of Button)(editor, "ButtonLock").PerformClick()
            End Using
            Quit(editor)
        End Try
    End Sub

    <Fact>
    Public Sub Selection_of_several_cells_shows_their_average_count_and_sum()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            Dim wv As SpreadsheetGear.Windows.Forms.WorkbookView = View(editor)
            wv.ActiveWorksheet.Cells("C3").Value = 5
            wv.ActiveWorksheet.Cells("C4").Value = 7
            ' C5 is empty, so the three-cell selection counts 2 values: the sum is 5 + 7 = 12 and
            ' the average is 12 / 2 = 6.
            wv.RangeSelection = wv.ActiveWorksheet.Range("C3:C5")
            Assert.Equal("Sum: 12", Ctl(Of Label)(editor, "lblSum").Text)
            Assert.Equal("Count: 2", Ctl(Of Label)(editor, "lblCount").Text)
            Assert.Equal("Average: 6", Ctl(Of Label)(editor, "lblAverage").Text)
        Finally
            Quit(editor)
        End Try
    End Sub

    <Fact>
    Public Sub Zoom_slider_zooms_the_sheet()
        Dim editor As Excel_Editor = OpenEditor()
        Try
            SelectNode(editor, "B1")
            ' Setting the value is enough; the zoom and the label follow the slider's change
            ' without a click.
            Ctl(Of TrackBar)(editor, "TrackBarZoom").Value = 150
            Assert.Equal(150, View(editor).ActiveWorksheetWindowInfo.Zoom)
            Assert.Equal("150%", Ctl(Of Label)(editor, "lblZoom").Text)
        Finally
            Quit(editor)
        End Try
    End Sub

    <Fact>
    Public Sub Second_user_is_refused_the_workbook_while_it_is_locked()
        Dim first As Excel_Editor = OpenEditor()
        SelectNode(first, "B2")
        Ctl(Of Button)(first, "ButtonLock").PerformClick()
        ' The second user logs on in the same application, so the second editor runs as that user
        ' while the first editor keeps admin's lock.
        LogOnPlanner()
        Dim second As Excel_Editor = OpenEditor()
        Try
            SelectNode(second, "B2")
            Dim editAndLock As ToolStripMenuItem = Ctl(Of ToolStripMenuItem)(second, "EditAndLockToolStripMenuItem")
            Using answer As New Answer("OK")
                editAndLock.PerformClick()
                ' The refusal names the user who holds the lock.
                Assert.Contains(answer.Seen, Function(t) t.Contains("is locked by admin"))
            End Using
            ' Red on Panel2 shows a workbook that someone else has locked.
            Assert.Equal(Drawing.Color.Red.ToArgb(), Ctl(Of Panel)(second, "Panel2").BackColor.ToArgb())
            ' cells take no input unless the menu shows edit mode
            Assert.False(editAndLock.Checked)
            Assert.Equal("admin", EditedBy("B2"))
        Finally
            Quit(second)
            ' The admin session is restored before the first editor, which holds the lock, quits.
            _fx.PMapp.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
            Quit(first)
        End Try
        Assert.Equal("", EditedBy("B2"))
    End Sub

    ''' <summary>
    ''' A second password user of the PM program.
    ''' </summary>
    Private Sub LogOnPlanner()
        ' The fixture outlives this test, so the user is created only once and reused by later
        ' calls.
        If _fx.Scalar("SELECT id FROM users WHERE login = 'planner'") Is Nothing Then
            Dim planner As New PMUser With {.UserName = "Planner", .Login = "planner", .Password = "secret", .UserType = PMUserType.Application,
                                            .UserLevelID = "", .SID = "", .LastChgUser = "admin", .Email = "planner@example.org"}
            planner.SetUserPermission(PMUserPermission.Projects, True)
            planner.SetListPermission(PMApplication.MainTableName, PMListPermission.Create Or PMListPermission.Update, True)
            planner.Save()
        End If
        ' Unlike admin's log on in the constructor, this one passes the password exactly as it was
        ' set on the user.
        _fx.PMapp.LogOn("planner", "secret", PMUserType.Application)
    End Sub

End Class

''' <summary>
''' While alive, answers every modal box of the test's thread: a message box with the button of the
''' given text, a file dialog with the given file name; it keeps the texts it saw.
''' </summary>
Public Class Answer
    Implements IDisposable

    ''' <summary>
    ''' This Windows Forms timer ticks on the thread that created it, which is the test's thread. It
    ''' ticks only while that thread pumps messages, as a modal box or Pump does.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Private ReadOnly _button As String
    Private ReadOnly _fileName As String
    ''' <summary>
    ''' Collects the text of every box shown while this answer was alive, including boxes that
    ''' another answer clicked.
    ''' </summary>
    Public ReadOnly Seen As New List(Of String)
    ''' <summary>The answers alive, the latest last: only the latest answers.</summary>
    Private Shared ReadOnly Alive As New List(Of Answer)

    ''' <summary>
    ''' Being added last to Alive makes this the answer whose timer handles boxes until it is
    ''' disposed or a newer one is made.
    ''' </summary>
    Public Sub New(button As String, Optional fileName As String = Nothing)
        _button = button
        _fileName = fileName
        AddHandler _timer.Tick, AddressOf Tick
        Alive.Add(Me)
        _timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        ' Every alive answer has a running timer, but only the latest one acts, so no box is
        ' handled by several timers at once.
        If Alive.Last() IsNot Me Then Return
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' Only modal, visible forms are treated as boxes; the modeless editor is skipped.
            If Not f.Modal OrElse Not f.Visible Then Continue For
            ' A form with a private msgbox_text field is recorded by that field's value; any other
            ' modal form, such as a file dialog, is recorded by its title.
            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            For Each a As Answer In Alive
                ' The text is added to every alive answer, so an outer answer such as the test's
                ' catch-all also sees boxes that an inner answer handles.
                a.Seen.Add(If(text IsNot Nothing, CStr(text.GetValue(f)), f.Text))
            Next
            Dim buttons As List(Of Button) = AllControls(f).OfType(Of Button).ToList()
            ' The first drop-down combo box, the kind that can be typed into, is taken as the file
            ' name field of a file dialog.
            Dim name As ComboBox = AllControls(f).OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            ' Answers are tried from the latest back, and the first whose button text appears on
            ' the box (with & accelerators removed) clicks it. When the latest answer's button is
            ' absent, an older one takes over: with Yes latest and the catch-all OK older, a box
            ' showing only OK gets OK.
            For Each a As Answer In Enumerable.Reverse(Alive).ToList()
                Dim answer As Button = buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = a._button)
                If answer Is Nothing Then Continue For
                ' A file name is typed only when this answer has one and the box has a name field.
                If a._fileName IsNot Nothing AndAlso name IsNot Nothing Then name.Text = a._fileName
                ' clicked after this tick, so that a box that the click opens is answered by the next one
                f.BeginInvoke(New MethodInvoker(AddressOf answer.PerformClick))
                Exit For
            Next
        Next
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Children are listed depth-first, each followed by all its descendants; the parent itself
        ' is not included.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposing the timer stops its ticks, and removing this answer from Alive hands boxes
        ' back to the previous answer.
        _timer.Dispose()
        Alive.Remove(Me)
    End Sub
End Class

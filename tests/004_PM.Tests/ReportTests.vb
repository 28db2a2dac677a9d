Imports PM
Imports SpreadsheetGear

''' <summary>
''' The reports windows: a personal native report added, run and deleted (MNUXport2XL), a shared
''' Stimulsoft report stored in chunks by the administrator (MNUReports) and shown, edited and
''' designed through the stand-in, the project detail report and the report field list.
''' </summary>
<Collection("MainForm")>
Public Class ReportTests

    Private ReadOnly _fx As MainFormFixture
    ''' <summary>
    ''' Folder for the files the tests make; each test writes its own file names into it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "PMReportTests")
    ''' <summary>
    ''' Folder where a run report writes its workbook; Run finds the new file by comparing listings
    ''' taken before and after the click.
    ''' </summary>
    Private Shared ReadOnly Made As String = Path.Combine(Path.GetTempPath(), "QDVTempFiles")

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
        Directory.CreateDirectory(_dir)
        ' CreateDirectory does nothing when the folder already exists, so each test's constructor
        ' can call it.
        Directory.CreateDirectory(Made)
        ' Mono's file dialogs open on the desktop folder and refuse to work without one.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Desktop"))
        ' Cleared so tests that expect no message, or only delete messages, see only their own.
        MainFormFixture.Messages.Clear()
    End Sub

    ''' <summary>
    ''' A native report: the project list on its first sheet and the projects by status on the
    ''' second, each under its "pmreport(type,name)" marker with the column names beside it.
    ''' </summary>
    Private Function NativeReport(name As String) As String
        Dim wb As IWorkbook = Factory.GetWorkbook()
        ' Adds the sheet that index 1 below writes to.
        wb.Worksheets.Add()
        ' Each pair is the row-0 cells and the sheet index: the marker goes to column 0, the two
        ' column names to columns 1 and 2.
        For Each line In {({"pmreport(standard,list)", "number", "title"}, 0), ({"pmreport(breakdown,status)", "status", "numberofprojects"}, 1)}
            For c As Integer = 0 To 2
                wb.Worksheets(line.Item2).Cells(0, c).Value = line.Item1(c)
            Next
        Next
        Dim file As String = Path.Combine(_dir, name)
        ' Excel8 is the .xls format, matching the names the tests give.
        wb.SaveAs(file, FileFormat.Excel8)
        wb.Close()
        ' The full path is what ChooseFile types into the file dialog.
        Return file
    End Function

    Private Sub WithReports(admin As Boolean, steps As Action(Of ListTable))
        ' Reports run on the focused project, which the detail tests check against P-0001's title.
        _fx.Focus("P-0001")
        ' The administrator's menu opens the shared reports, the other the personal ones; both
        ' show a ListTable, and the steps run while it is modal.
        WhileOpen(Of ListTable)(Sub() MainFormFixture.Click(If(admin, _fx.Form.MNUReports, _fx.Form.MNUXport2XL)), steps)
    End Sub

    Private Shared Function Items(lt As ListTable) As String()
        ' Item names in the DataView's order, which SelectItem takes as the grid's row index.
        Return CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CStr(r("ItemName"))).ToArray()
    End Function

    Private Shared Sub SelectItem(lt As ListTable, name As String)
        ' IndexOf gives -1 for a name that is not listed.
        lt.dgList.CurrentRowIndex = Array.IndexOf(Items(lt), name)
    End Sub

    ''' <summary>
    ''' Runs the selected report (the button that the double-click takes) and returns the
    ''' workbook that it wrote; the host then fails to show it (Process.Start).
    ''' </summary>
    Private Shared Function Run(lt As ListTable, prefix As String) As IWorkbook
        Dim before As String() = Directory.GetFiles(Made, prefix & "*")
        MainFormFixture.Click(lt.btnCreateRepOrDoc)
        ' Except leaves the files the click added; Single fails unless there is exactly one.
        Return Factory.GetWorkbook(Directory.GetFiles(Made, prefix & "*").Except(before).Single())
    End Function

    <Fact>
    Public Sub PersonalNativeReport_IsCopied_AndRunWithTheProjectsAndTheirBreakdown()
        ' Set inside the steps, which run in the ListTable's modal loop, and read after the window
        ' closed.
        Dim written As IWorkbook = Nothing
        WithReports(False, Sub(lt)
                               ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NativeReport("Native.xls"))
                               Assert.Contains("Native.xls", Items(lt))
                               SelectItem(lt, "Native.xls")
                               written = Run(lt, "Native_")
                           End Sub)
        Assert.True(File.Exists(MainModule.PMapp.GetPMappReportsDirectory() & "\Native.xls"))
        Dim list As IWorksheet = written.Worksheets(0)
        ' Data rows start at index 2 and end at the first empty number in column 1, with at most
        ' 100 read; their count must match the grid's rows.
        Assert.Equal(_fx.Form.dgMain.RowCount, Enumerable.Range(2, 100).TakeWhile(Function(r) list.Cells(r, 1).Value IsNot Nothing).Count())
        ' The title in column 2 of the P-0001 row must be the active version's title in the
        ' database.
        Assert.Equal(CStr(MainFormFixture.Query("SELECT title FROM projects WHERE number = 'P-0001' AND isactive = 1")), CStr(list.Cells(Enumerable.Range(2, 100).First(Function(r) CStr(list.Cells(r, 1).Value) = "P-0001"), 2).Value))
        ' GROUP BY status: one row a status, with its number of active projects.
        Dim byStatus As IWorksheet = written.Worksheets(1)
        Dim rows As Integer() = Enumerable.Range(2, 100).TakeWhile(Function(r) byStatus.Cells(r, 2).Value IsNot Nothing).ToArray()
        Assert.Equal(CLng(MainFormFixture.Query("SELECT count(DISTINCT status) FROM projects WHERE isactive = 1")), CLng(rows.Length))
        ' Each status has one row and the counts add up to all active projects: statuses with 2
        ' and 1 projects give two rows summing to 3.
        Assert.Equal(CLng(MainFormFixture.Query("SELECT count(*) FROM projects WHERE isactive = 1")), rows.Sum(Function(r) CLng(byStatus.Cells(r, 2).Value)))
    End Sub

    <Fact>
    Public Sub PersonalNativeReport_AfterAQuickSearch_BreaksDownTheFoundProjects()
        ' A quick search with the first column of the list, Equal, and P-0001's title.
        _fx.Form.cmbQuickColumnName.SelectedIndex = 0
        _fx.Form.cmbQuickOperator.SelectedItem = "Equal"
        _fx.Form.cmbSearchValue.Text = CStr(MainFormFixture.Query("SELECT title FROM projects WHERE number = 'P-0001' AND isactive = 1"))
        MainFormFixture.Click(_fx.Form.btnQuickSearch)
        Try
            Dim written As IWorkbook = Nothing
            WithReports(False, Sub(lt)
                                   ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NativeReport("Found.xls"))
                                   SelectItem(lt, "Found.xls")
                                   written = Run(lt, "Found_")
                               End Sub)
            Dim byStatus As IWorksheet = written.Worksheets(1)
            ' The breakdown covers only the projects the search left in the grid.
            Assert.Equal(CLng(_fx.Form.dgMain.RowCount), Enumerable.Range(2, 100).TakeWhile(Function(r) byStatus.Cells(r, 2).Value IsNot Nothing).Sum(Function(r) CLng(byStatus.Cells(r, 2).Value)))
            ' Fewer rows than active projects shows the search did narrow the list.
            Assert.True(_fx.Form.dgMain.RowCount < CInt(MainFormFixture.Query("SELECT count(*) FROM projects WHERE isactive = 1")))
        Finally
            ' The search text is cleared and the filter dropped even on failure.
            _fx.Form.cmbSearchValue.Text = ""
            _fx.NoFilter()
        End Try
    End Sub

    <Fact>
    Public Sub PersonalReport_IsDeleted_OnceConfirmed()
        ' AnswerYes spans the whole window, since the delete's confirmation comes while the
        ' ListTable is open.
        MainFormFixture.AnswerYes = True
        Try
            WithReports(False, Sub(lt)
                                   ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NativeReport("Old.xls"))
                                   SelectItem(lt, "Old.xls")
                                   MainFormFixture.Click(lt.NMnuDelete)
                                   Assert.DoesNotContain("Old.xls", Items(lt))
                               End Sub)
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        ' The delete removes the file from the reports directory as well as from the list.
        Assert.False(File.Exists(MainModule.PMapp.GetPMappReportsDirectory() & "\Old.xls"))
    End Sub

    ''' <summary>
    ''' A Stimulsoft template of more than 512 KB (a long description) that the stand-in reads.
    ''' </summary>
    Private Function MrtReport(name As String) As String
        Dim file As String = Path.Combine(_dir, name)
        ' 600 * 1024 = 614,400 characters of x, enough that the stored report takes two chunks.
        IO.File.WriteAllText(file, "<StiSerializer><Dictionary/><Description>" & New String("x"c, 600 * 1024) & "</Description></StiSerializer>")
        Return file
    End Function

    <Fact>
    Public Sub SharedMrtReport_IsStoredInChunks_ShownAndEdited_ThenDeleted()
        ' File.Delete does nothing on a missing file; removing the old copy makes the length check
        ' read this run's file.
        File.Delete(Path.Combine(_dir, "Edited.mrt"))
        WithReports(True, Sub(lt) ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), MrtReport("Shared.mrt")))
        ' Keeps each of chunk numbers 1 and 2 that has exactly one row; both must be kept.
        Assert.Equal({1, 2}, Enumerable.Range(1, 2).Where(Function(i) CLng(MainFormFixture.Query($"SELECT count(*) FROM xlreports WHERE reportname = 'Shared.mrt' AND reportchunk = {i}")) = 1).ToArray())
        WithReports(False, Sub(lt)
                               SelectItem(lt, "Shared.mrt")
                               ' Runs the shared report, which opens the viewer window found below
                               ' by its title.
                               MainFormFixture.Click(lt.btnCreateRepOrDoc)
                               ' The file dialog that the designer button opens is given the path
                               ' of the copy to edit.
                               ChooseFile(Sub() MainFormFixture.Click(lt.btnEditReportInDesigner), Path.Combine(_dir, "Edited.mrt"))
                           End Sub)
        ' The viewer shows every version of the shown projects, the designer the copy to edit.
        Dim viewer As Form = Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text.StartsWith("Shared_"))
        ' Last picks the most recently opened match and throws if none is open, which fails the
        ' test.
        Dim designer As Form = Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Report designer - Edited")
        Try
            ' Rows of the projects tab, new row excluded, must equal every row sharing a projectid
            ' with an active project.
            Assert.Equal(CInt(MainFormFixture.Query("SELECT count(*) FROM projects WHERE projectid IN (SELECT projectid FROM projects WHERE isactive = 1)")), viewer.Controls.OfType(Of TabControl).Single().TabPages.Cast(Of TabPage).Single(Function(p) p.Text = "projects").Controls.OfType(Of DataGridView).Single().Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            ' Equal lengths show the copy kept the whole report, both chunks included.
            Assert.Equal(New FileInfo(Path.Combine(_dir, "Shared.mrt")).Length, New FileInfo(Path.Combine(_dir, "Edited.mrt")).Length)
        Finally
            ' Both windows are closed even when the checks fail.
            viewer.Close()
            designer.Close()
        End Try
        MainFormFixture.AnswerYes = True
        Try
            WithReports(True, Sub(lt)
                                  SelectItem(lt, "Shared.mrt")
                                  MainFormFixture.Click(lt.NMnuDelete)
                              End Sub)
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        Assert.Equal(0L, CLng(MainFormFixture.Query("SELECT count(*) FROM xlreports WHERE reportname = 'Shared.mrt'")))
        ' Apart from the delete messages, the whole sequence raised none.
        Assert.Empty(MainFormFixture.Messages.Where(Function(m) Not m.StartsWith("Delete")))
    End Sub

    <Fact>
    Public Sub BlankDesigner_OpensOnTheProjectsAndTheirLinkedLists()
        ' Each list that a project column links to is read with the projects that use it; a
        ' multiple link (the BUs) has no column of its own in projects.
        WithReports(True, Sub(lt) MainFormFixture.Click(lt.btnOpenBlankReportDesigner))
        ' Last throws if the designer did not open; closing it leaves no window behind.
        Application.OpenForms.Cast(Of Form).Last(Function(f) f.Text = "Report designer - Report").Close()
        Assert.Empty(MainFormFixture.Messages)
    End Sub

    <Fact>
    Public Sub ProjectDetail_WritesTheFocusedProject()
        ' The program looks for its template beside the running executable, the test runner here.
        Dim template As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Excel Template.xls")
        ' Only a template this test copied is deleted afterwards.
        Dim copied As Boolean = Not File.Exists(template)
        ' The copy comes from the test assembly's own folder.
        If copied Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Excel Template.xls"), template)
        Dim written As IWorkbook = Nothing
        Try
            WithReports(False, Sub(lt)
                                   ' Selects the entry whose Lnumber is ReportProjectDetail;
                                   ' FindIndex gives -1 when there is none.
                                   lt.dgList.CurrentRowIndex = CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).ToList().FindIndex(Function(r) CStr(r("Lnumber")) = "ReportProjectDetail")
                                   written = Run(lt, "ProjectDetail_")
                               End Sub)
        Finally
            If copied Then File.Delete(template)
        End Try
        Dim cells As IRange = written.Worksheets("Project").UsedRange
        ' The title may sit in any cell of the sheet's used range, so every cell is read as text.
        Assert.Contains(CStr(MainFormFixture.Query("SELECT title FROM projects WHERE number = 'P-0001' AND isactive = 1")), Enumerable.Range(0, cells.RowCount).SelectMany(Function(r) Enumerable.Range(0, cells.ColumnCount).Select(Function(c) CStr(cells(r, c).Value))))
    End Sub

    <Fact>
    Public Sub NewReport_OnTheProjectDetailEntry_WritesTheFocusedProject()
        Dim template As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Excel Template.xls")
        Dim copied As Boolean = Not File.Exists(template)
        If copied Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Excel Template.xls"), template)
        ' Taken outside the window because this test does not go through Run.
        Dim before As String() = Directory.GetFiles(Made, "ProjectDetail_*")
        Try
            WithReports(False, Sub(lt)
                                   lt.dgList.CurrentRowIndex = CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).ToList().FindIndex(Function(r) CStr(r("Lnumber")) = "ReportProjectDetail")
                                   ' The menu's new-report command on the selected entry writes
                                   ' the file in place of the run button.
                                   MainFormFixture.Click(lt.MnuNewReport)
                               End Sub)
        Finally
            If copied Then File.Delete(template)
        End Try
        ' Single fails unless the menu wrote exactly one new file.
        Dim cells As IRange = Factory.GetWorkbook(Directory.GetFiles(Made, "ProjectDetail_*").Except(before).Single()).Worksheets("Project").UsedRange
        Assert.Contains(CStr(MainFormFixture.Query("SELECT title FROM projects WHERE number = 'P-0001' AND isactive = 1")), Enumerable.Range(0, cells.RowCount).SelectMany(Function(r) Enumerable.Range(0, cells.ColumnCount).Select(Function(c) CStr(cells(r, c).Value))))
    End Sub

    <Fact>
    Public Sub ReportFields_ListTheProjectColumns()
        ' A second WhileOpen runs inside the ListTable's modal loop for the fields window it
        ' opens.
        WithReports(False, Sub(lt) WhileOpen(Of ReportFields)(Sub() MainFormFixture.Click(lt.MnuReportFields),
            Sub(f)
                ' The second column of each list item holds the field name.
                Dim names As String() = f.lwReportColumns.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray()
                Assert.Contains("NumberOfProjects", names)
                Assert.Contains("title", names)
            End Sub))
    End Sub
End Class

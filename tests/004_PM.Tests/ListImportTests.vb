Imports PM

''' <summary>
''' A list imported from an Excel file through the list window (the BUs list of the ribbon).
''' </summary>
<Collection("MainForm")>
Public Class ListImportTests

    ''' <summary>
    ''' Given by xUnit. Lists are opened through a ListCategoryTests instance built around the same
    ''' fixture.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' A workbook whose "data" sheet holds the given rows under a row of column captions.
    ''' </summary>
    Private Shared Function Workbook(ParamArray rows As String()()) As String
        ' A GUID in "N" format (32 hex digits, no dashes) makes each file name unique in the temp
        ' folder.
        Dim file As String = Path.Combine(Path.GetTempPath(), $"bu-import-{Guid.NewGuid():N}.xlsx")
        Dim wb As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook()
        Dim sheet As SpreadsheetGear.IWorksheet = wb.Worksheets(0)
        ' The import reads the sheet named "data"; the refusal test's message names that sheet.
        sheet.Name = "data"
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(r).Length - 1
                ' Row 0 holds the captions, and the data rows follow from row 1.
                sheet.Cells(r, c).Value = rows(r)(c)
            Next
        Next
        wb.SaveAs(file, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        wb.Close()
        Return file
    End Function

    <Fact>
    Public Sub Import_AddsAndUpdatesRowsByNumber_InTheirCategory_AndNamesTheCutValues()
        ' Building ListCategoryTests runs its constructor, so ShowConnected is called a second
        ' time; the list opened is the same one.
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("eucc_bu")
        ' Answers Yes to any confirmation the import asks for.
        MainFormFixture.AnswerYes = True
        Try
            ' Category "0999", labelled "Imported", is what the Category column value "Imported"
            ' is expected to resolve to.
            MainFormFixture.Query("INSERT INTO list_tree (id, source, label) VALUES ('0999', 'eucc_bu', 'Imported')")
            ' BU-IM1 already exists, so its Number match turns the import of that row into an
            ' update (code OLD becomes IM1).
            MainFormFixture.Query("INSERT INTO eucc_bu (number, bu_code, bu_name) VALUES ('BU-IM1', 'OLD', 'Old name')")
            Dim file As String = Workbook({"Number", "Code", "Name", "Category"},
                                          {"BU-IM1", "IM1", "First", "Imported"},
                                          {"BU-IM2", New String("X"c, 60), "Second", ""})
            MainFormFixture.Messages.Clear()
            ' The file path goes to ChooseFile together with the click on the import menu.
            ChooseFile(Sub() MainFormFixture.Click(lt.NMnuImportFromExcel), file)
            _fx.Pump(200)

            Assert.Equal("The list was imported. These values were cut to the size of their column: BU-IM2: Code", MainFormFixture.Messages.Last())
            ' Joining three columns with '|' checks them in one query. A NULL column would make
            ' the whole result NULL.
            Assert.Equal("IM1|First|0999", CStr(MainFormFixture.Query("SELECT bu_code || '|' || bu_name || '|' || whoown FROM eucc_bu WHERE number = 'BU-IM1'")))
            Assert.Equal(New String("X"c, 50) & "|Second|", CStr(MainFormFixture.Query("SELECT bu_code || '|' || bu_name || '|' || whoown FROM eucc_bu WHERE number = 'BU-IM2'")))
            ' The new row also shows in the window's grid after the import.
            Assert.Contains("BU-IM2", CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CStr(r("Lnumber"))))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub Export_WritesTheShownColumnsAndRows_IntoACopyOfTheExcelTemplate()
        ' The template is looked for beside the program, which is the test runner here.
        Dim template As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Excel Template.xls")
        ' Remembers whether the template was absent, so Finally deletes only a copy this test
        ' made. The overwrite flag lets the copy replace a file that is already there.
        Dim copied As Boolean = Not File.Exists(template)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Excel Template.xls"), template, True)
        MainFormFixture.Query("INSERT INTO eucc_bu (number, bu_code, bu_name) VALUES ('BU-EXP', 'EXP', 'Exported')")
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("eucc_bu")
        Try
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.RefreshDisplay)
            ' Taken before the click. The export is found in QDVTempFiles by the window caption
            ' followed by "_", and must have been written no more than one second before this
            ' time. Single fails on zero or on several matches.
            Dim started As Date = Date.Now
            MainFormFixture.Click(lt.NMNUEXportXL)
            Dim exported As String = New DirectoryInfo(Path.Combine(Path.GetTempPath(), "QDVTempFiles")).GetFiles(lt.Text & "_*.xls").Where(Function(f) f.LastWriteTime >= started.AddSeconds(-1)).Single().FullName
            Dim book As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(exported)
            Dim sheet As SpreadsheetGear.IWorksheet = book.Worksheets(0)
            ' The sheet layout is a marker in row 0, internal column names in row 1, captions in
            ' row 2, and data from row 3. Only the first six columns are searched.
            Assert.Equal("pmreport(standard,default)", CStr(sheet.Cells(0, 0).Value))
            Dim names As String() = Enumerable.Range(0, 6).Select(Function(c) CStr(sheet.Cells(1, c).Value)).ToArray()
            Dim captions As String() = Enumerable.Range(0, 6).Select(Function(c) CStr(sheet.Cells(2, c).Value)).ToArray()
            Assert.Equal("Code", captions(Array.IndexOf(names, "bu_code")))
            ' Scans as many data rows as the grid's view holds, starting at row 3.
            Dim rowOfBU As Integer = Enumerable.Range(3, CType(lt.dgList.DataSource, DataView).Count).Single(Function(r) CStr(sheet.Cells(r, Array.IndexOf(names, "bu_code")).Value) = "EXP")
            Assert.Equal("Exported", CStr(sheet.Cells(rowOfBU, Array.IndexOf(names, "bu_name")).Value))
            ' The list as the database holds it goes to the Tree sheet.
            Assert.Contains("BU-EXP", Enumerable.Range(1, 20).SelectMany(Function(r) Enumerable.Range(0, 10).Select(Function(c) CStr(book.Worksheets("Tree").Cells(r, c).Value))))
        Finally
            lt.CloseForm()
            If copied Then File.Delete(template)
        End Try
    End Sub

    <Fact>
    Public Sub Import_WithoutAColumnOfTheList_IsRefused_AndImportsNothing()
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("eucc_bu")
        MainFormFixture.AnswerYes = True
        Try
            ' Holds only Number and Code, without the Name and Category columns that the first
            ' test supplied.
            Dim file As String = Workbook({"Number", "Code"}, {"BU-IM3", "IM3"})
            MainFormFixture.Messages.Clear()
            ChooseFile(Sub() MainFormFixture.Click(lt.NMnuImportFromExcel), file)
            _fx.Pump(200)
            Assert.Equal("Import of list data from Excel: at least one mandatory column is missing from the ""data"" sheet.", MainFormFixture.Messages.Last())
            ' PostgreSQL's count returns bigint, hence the Long comparison.
            Assert.Equal(0L, CLng(MainFormFixture.Query("SELECT count(*) FROM eucc_bu WHERE number = 'BU-IM3'")))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub
End Class

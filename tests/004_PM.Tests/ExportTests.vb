Imports PM
Imports SpreadsheetGear

''' <summary>
''' The project grid exported to Excel through the reports window's standard report: a copy of the
''' "Excel Template.xls" that ships beside the program, filled with the grid's columns and rows.
''' </summary>
<Collection("MainForm")>
Public Class ExportTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' Runs a button of the reports window on the standard report and returns the sheet written.
    ''' The program looks for its template beside the running executable, the test runner here.
    ''' </summary>
    Private Function ExportStandardReport(button As Func(Of ListTable, Control)) As IWorksheet
        Dim template As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Excel Template.xls")
        Dim copied As Boolean = Not File.Exists(template)
        If copied Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Excel Template.xls"), template)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "QDVTempFiles")
        Dim before As String() = If(Directory.Exists(folder), Directory.GetFiles(folder, "PMReportAllColumns_*"), {})
        Try
            _fx.Focus("P-0001")
            ModalWindow.WhileOpen(Of ListTable)(Sub() MainFormFixture.Click(_fx.Form.MNUXport2XL),
                Sub(lt)
                    lt.dgList.CurrentRowIndex = CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).ToList().FindIndex(Function(r) CStr(r("FieldsDisplayed")) = "PMREPORT_STANDARD")
                    MainFormFixture.Click(button(lt))
                End Sub)
        Finally
            If copied Then File.Delete(template)
        End Try
        Dim written As String = Directory.GetFiles(folder, "PMReportAllColumns_*").Except(before).Single()
        Return Factory.GetWorkbook(written).Worksheets(0)
    End Function

    Private Function GridNumbers() As String()
        Return Enumerable.Range(0, _fx.Form.dgMain.RowCount).Select(Function(i) CStr(_fx.Form.dgMain.GetDataRow(i)("Lnumber"))).ToArray()
    End Function

    <Fact>
    Public Sub StandardReport_WritesTheGridRows_UnderItsInternalAndShownColumnNames()
        Dim sheet As IWorksheet = ExportStandardReport(Function(lt) lt.btnCreateRepOrDoc)
        Assert.Equal("pmreport(standard,default)", CStr(sheet.Cells(0, 0).Value))
        Dim numberCol As Integer = Enumerable.Range(0, 30).First(Function(c) CStr(sheet.Cells(1, c).Value) = "number")
        Assert.Equal(_fx.Form.dgMain.Columns("Lnumber").Caption, CStr(sheet.Cells(2, numberCol).Value))
        Dim numbers As String() = GridNumbers()
        Assert.Equal(numbers, Enumerable.Range(3, numbers.Length).Select(Function(r) CStr(sheet.Cells(r, numberCol).Value)))
        Assert.Null(sheet.Cells(3 + numbers.Length, numberCol).Value)
        ' The template's Balance total still sums the budgets of the grid in the report.
        Dim budget As String = MainModule.PMDesc.PMcolumns("projects.budget").ColumnAlias
        Dim total As IRange = sheet.Workbook.Worksheets("Balance").Cells("C2")
        Assert.Equal("=SUM(Balance_Data!C4:C1003)", total.Formula)
        Assert.Equal(Enumerable.Range(0, numbers.Length).Sum(Function(i) If(IsDBNull(_fx.Form.dgMain.GetDataRow(i)(budget)), 0, CDbl(_fx.Form.dgMain.GetDataRow(i)(budget)))), CDbl(total.Value))
    End Sub

    <Fact>
    Public Sub NewReport_FromTheStandardOne_WritesTheColumnNamesOnly()
        Dim sheet As IWorksheet = ExportStandardReport(Function(lt) lt.MnuNewReport)
        Dim numberCol As Integer = Enumerable.Range(0, 30).First(Function(c) CStr(sheet.Cells(1, c).Value) = "number")
        Assert.Equal(_fx.Form.dgMain.Columns("Lnumber").Caption, CStr(sheet.Cells(2, numberCol).Value))
        Assert.Null(sheet.Cells(3, numberCol).Value)
    End Sub
End Class

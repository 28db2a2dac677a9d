''' <summary>
''' Checks that an Excel report is filled from a data source workbook built from a minutes view of
''' an estimate. The report's table sheet is named after the source sheet in braces. The test reads
''' the view through the estimate's SQLite connection into a sheet named Data and saves it. It then
''' builds a report with a {Data} sheet and a SUM over that sheet, merges the two workbooks, and
''' checks the total, the second value and that the table sheet ends up hidden.
''' </summary>
<Collection("api")>
Public Class ReportTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AnExcelReport_IsFilledFromTheDataSourceOfAReportView()
        Dim est = F.NewEstimate("Report")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            ' The view exposes only Description and TotalCost, under the view name ReportSource,
            ' and the query below reads it through the first returned view's ViewName.
            Dim views = est.CreateMinutesView(Estimate.ViewType.Normal, New Dictionary(Of String, Integer) From {{"Description", 0}, {"TotalCost", 0}}, "ReportSource", Estimate.KindAndNames.MnemonicOnly)
            ' The data source: the view's detail rows on a sheet named Data, a header row first.
            Dim source = SpreadsheetGear.Factory.GetWorkbook()
            Dim data = source.Worksheets(0)
            data.Name = "Data"
            data.Cells(0, 0).Value = "Description"
            data.Cells(0, 1).Value = "TotalCost"
            ' Only detail rows that carry a cost are copied, in line order: LineNumber > 0 drops
            ' lines numbered zero or below and TotalCost <> 0 drops zero-cost rows, so the data
            ' rows hold 960 and 450.
            Using cmd As New System.Data.SQLite.SQLiteCommand("SELECT Description, TotalCost FROM " & views(0).ViewName & " WHERE LineNumber > 0 AND TotalCost <> 0 ORDER BY LineNumber", est.EstimateConnection)
                Using rd = cmd.ExecuteReader()
                    Dim row As Integer = 1
                    While rd.Read()
                        data.Cells(row, 0).Value = rd.GetString(0)
                        data.Cells(row, 1).Value = rd.GetDouble(1)
                        row += 1
                    End While
                End Using
            End Using
            source.SaveAs(F.Dir & "source.xlsx", SpreadsheetGear.FileFormat.OpenXMLWorkbook)
            ' The report: a table sheet {Data} naming the column it takes, and a total over it.
            Dim report = SpreadsheetGear.Factory.GetWorkbook()
            report.Worksheets(0).Name = "Summary"
            Dim table = report.Worksheets.Add()
            table.Name = "{Data}"
            ' The table sheet names its column in upper case while the source header is TotalCost,
            ' and the merge is still expected to fill column A below this header.
            table.Cells(0, 0).Value = "TOTALCOST"
            report.Worksheets("Summary").Cells("A1").Formula = "=SUM('{Data}'!A2:A100)"
            report.SaveAs(F.Dir & "report.xlsx", SpreadsheetGear.FileFormat.OpenXMLWorkbook)

            Dim temps As New List(Of String)
            ' The returned path is a new workbook that is also added to temps, so the test deletes
            ' it itself once checked.
            Dim merged As String = clQDVAnalytics.AppendDataSourceToExcelReport(F.Dir & "source.xlsx", F.Dir & "report.xlsx", True, True, True, temps)
            Assert.Contains(merged, temps)
            Dim result = SpreadsheetGear.Factory.GetWorkbook(merged)
            ' The SUM over A2:A100 adds the two copied costs: 12 × 80 + 3 × 150 = 960 + 450 =
            ' 1410.
            Assert.Equal(1410.0, CDbl(result.Worksheets("Summary").Cells("A1").Value))
            ' Cells(2, 0) is A3, the second data row, so it holds 3 × 150 = 450.
            Assert.Equal(450.0, CDbl(result.Worksheets("{Data}").Cells(2, 0).Value))
            Assert.Equal(SpreadsheetGear.SheetVisibility.Hidden, result.Worksheets("{Data}").Visible)
            File.Delete(merged)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

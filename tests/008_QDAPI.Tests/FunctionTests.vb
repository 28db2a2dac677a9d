<Collection("api")>
Public Class FunctionTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ConvertUnits_InAFormula_UsesTheConversionTable()
        Dim est = F.NewEstimate("Units")
        Try
            Dim wb = SpreadsheetGear.Factory.GetWorkbook(Globalization.CultureInfo.InvariantCulture)
            wb.WorkbookSet.Add(New ConvertUnits(est))
            wb.Worksheets(0).Cells("A1").Formula = "=ConvertUnits(2,""cm"",""m"")"
            wb.WorkbookSet.Calculate()
            Assert.Equal(200.0, CDbl(wb.Worksheets(0).Cells("A1").Value), 6)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

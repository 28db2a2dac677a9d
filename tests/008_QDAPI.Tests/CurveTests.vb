''' <summary>
''' Checks repartition curves read through clReadCurves. The tests check that the list read from an
''' estimate is not empty and that FillPeriods spreads an amount over periods. They also check that
''' a custom curve stored in the estimate's own curves workbook is listed even when most of its
''' cells are empty.
''' </summary>
<Collection("api")>
Public Class CurveTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ARepartitionCurve_SpreadsTheWholeAmountOverThePeriods()
        Dim est = F.NewEstimate("Curves")
        Try
            Dim curves As New clReadCurves()
            Dim list = curves.GetListOfRepartitionCurves(est)
            Assert.NotEmpty(list)
            ' The 1000 spread over 4 periods must add back to 1000 within 6 decimal places, so the
            ' split per period may not lose any part of the amount.
            Dim periods = curves.FillPeriods(est, 1000, list(0).CurveMnemonic, 4, 1, 1)
            Assert.Equal(1000.0, periods.Sum(), 6)
            Assert.NotNull(curves.GetTinyImageForm(est, list(0).CurveMnemonic))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ACurveOverTwoUncoveredPeriods_PutsTheWholeAmountInTheFirst()
        Dim est = F.NewEstimate("CurvesUncovered")
        Try
            Dim curves As New clReadCurves()
            ' The first graphic curve other than \LINEAR is taken, so the result below does not
            ' come from a straight-line spread.
            Dim graphic = curves.GetListOfRepartitionCurves(est).First(Function(c) c.CurveMode = clReadCurves.TypeOfRepartitionCurve.Graphic AndAlso c.CurveMnemonic <> "\LINEAR")
            ' With 0 and 0 as the last two arguments, the two periods are expected to come out as
            ' 1000 and 0.
            Dim periods = curves.FillPeriods(est, 1000, graphic.CurveMnemonic, 2, 0, 0)
            Assert.Equal({1000.0, 0.0}, periods)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ACustomCurveWithEmptyCells_IsLoadedWithTheOthers()
        Dim est = F.NewEstimate("CurvesCustom")
        Try
            ' The estimate's own curves workbook: one curve named on row 3, its other cells left empty.
            Dim book = SpreadsheetGear.Factory.GetWorkbook()
            book.Worksheets(0).Cells(3, 0).Value = "MyCurve"
            book.Worksheets(0).Cells(3, 1).Value = "My curve"
            book.Worksheets(0).Cells(3, 2).Value = "CURVE"
            ' The workbook is saved as OpenXML, compressed by the API and stored under the blob
            ' name the curve reader loads, so the new curve must appear beside the estimate's
            ' others.
            est.SaveBlobToEnviron("#RepartitionCurves#", F.Api.CompressByteArray(book.SaveToMemory(SpreadsheetGear.FileFormat.OpenXMLWorkbook)))
            Dim curves As New clReadCurves()
            Assert.Contains(curves.GetListOfRepartitionCurves(est), Function(c) c.CurveMnemonic = "MyCurve")
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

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
            Dim graphic = curves.GetListOfRepartitionCurves(est).First(Function(c) c.CurveMode = clReadCurves.TypeOfRepartitionCurve.Graphic AndAlso c.CurveMnemonic <> "\LINEAR")
            Dim periods = curves.FillPeriods(est, 1000, graphic.CurveMnemonic, 2, 0, 0)
            Assert.Equal({1000.0, 0.0}, periods)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

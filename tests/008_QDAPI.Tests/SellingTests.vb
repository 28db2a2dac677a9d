''' <summary>
''' Checks that a row's selling price is its cost scaled by the coefficient of its material kind,
''' held in cell J12 of the Material overhead sheet, which starts at 1 and is set to 1.25 here.
''' </summary>
<Collection("api")>
Public Class SellingTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ARowsSellingPrice_IsItsCostTimesTheCoefficientOfItsMaterialKind()
        Dim est = F.NewEstimate("Selling")
        Try
            Dim wb = est.GetOverheadWorkbook()
            Assert.Equal(1.0, CDbl(wb.Worksheets("Material").Cells("J12").Value))
            wb.Worksheets("Material").Cells("J12").Value = 1.25
            Assert.Equal(1, est.OverheadVerifyAndStore(wb, Nothing))   ' a changed coefficient, no error
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal(100.0, CDbl(F.Scalar(est, "SELECT LineSellingPricePerUnit FROM Minutes WHERE LineNumber = 1")))
            Dim ti As New Estimate.TaskInfo
            est.GetTaskInfo(ApiFixture.Task, ti)
            Assert.Equal(1410.0, ti.TotalPrice)
            ' The cost total stays 1410, while the selling total is 1410 × 1.25 = 1762.5.
            Assert.Equal(1762.5, ti.SellingTotalPrice)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

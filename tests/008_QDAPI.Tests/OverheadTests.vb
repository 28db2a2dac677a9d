<Collection("api")>
Public Class OverheadTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub TheApiLockOnTheOverheadWorkbook_IsTakenAndReleased()
        Dim est = F.NewEstimate("Overhead")
        Try
            Dim wb = est.GetOverheadWorkbook()
            Assert.Equal("EUR", est.GetCurrencyOfTheEstimate())
            Assert.True(est.GetUserAPILockOnWorkbook(Estimate.SelectWorkbook.OverheadWorkbook))
            Assert.True(est.IsOverheadWorkbookProtectedThruUserAPI)
            Assert.True(est.ReleaseUserAPILockOnWorkbook(Estimate.SelectWorkbook.OverheadWorkbook))
            Assert.False(est.IsOverheadWorkbookProtectedThruUserAPI)
            Dim sheet = wb.Worksheets("Currencies")
            sheet.Unprotect("")
            Assert.False(sheet.ProtectContents)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

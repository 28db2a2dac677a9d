''' <summary>
''' Checks the overhead workbook of an estimate: the API lock on its sheets, how negotiation as
''' percent rewrites a column's number format, currency rates written and read, and a currency typed
''' twice in different case. While the API lock is held, the sheets refuse to be unprotected with an
''' empty password, yet WriteCurrencyRates still writes to them. Releasing the lock lets the empty
''' password unprotect them again.
''' </summary>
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
            ' Taking the lock sets IsOverheadWorkbookProtectedThruUserAPI and releasing it clears
            ' the flag; both calls return True.
            Assert.True(est.GetUserAPILockOnWorkbook(Estimate.SelectWorkbook.OverheadWorkbook))
            Assert.True(est.IsOverheadWorkbookProtectedThruUserAPI)
            Assert.True(est.ReleaseUserAPILockOnWorkbook(Estimate.SelectWorkbook.OverheadWorkbook))
            Assert.False(est.IsOverheadWorkbookProtectedThruUserAPI)
            Dim sheet = wb.Worksheets("Currencies")
            ' Once the lock is released, the empty password unprotects the sheet.
            sheet.Unprotect("")
            Assert.False(sheet.ProtectContents)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub UnderTheApiLock_TheNativeSheetsRefuseAnotherPassword_AndTheApiStillWritesThem()
        Dim est = F.NewEstimate("OverheadLock")
        Try
            Dim sheet = est.GetOverheadWorkbook().Worksheets("Currencies")
            Assert.True(est.GetUserAPILockOnWorkbook(Estimate.SelectWorkbook.OverheadWorkbook))
            Assert.ThrowsAny(Of Exception)(Sub() sheet.Unprotect(""))
            Assert.ThrowsAny(Of Exception)(Sub() est.GetOverheadWorkbook().Unprotect(""))
            ' Under the lock, the write returns 0 and the checked cell holds 100, and the sheet
            ' still refuses to be unprotected afterwards.
            Assert.Equal(0, est.WriteCurrencyRates(New Dictionary(Of String, Double) From {{"eur", 0.5}}))
            Assert.Equal(100.0, CDbl(sheet.Cells(11, 247).Value))
            Assert.ThrowsAny(Of Exception)(Sub() sheet.Unprotect(""))
            Assert.True(est.ReleaseUserAPILockOnWorkbook(Estimate.SelectWorkbook.OverheadWorkbook))
            sheet.Unprotect("")
            Assert.False(sheet.ProtectContents)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub NegotiationAsPercent_PutsThePercentSignInEverySectionOfTheFormat_AndTakesItOutAgain()
        Dim est = F.NewEstimate("OverheadPercent")
        Try
            est.Initialize(False)
            Dim sheet = est.GetOverheadWorkbook().Worksheets("Material")
            sheet.Unprotect("")
            sheet.Cells(11, 5).EntireColumn.NumberFormat = "0.00;-0.00"
            ' Turning the option on adds % to each section, so 0.00;-0.00 becomes 0.00%;-0.00%.
            ' Turning it off restores the format.
            est.DisplayOptions.SetFlag(clDisplayOptions.FL.NegotiationAsPercent, True)
            Assert.Equal("0.00%;-0.00%", sheet.Cells(11, 5).NumberFormat)
            est.DisplayOptions.SetFlag(clDisplayOptions.FL.NegotiationAsPercent, False)
            Assert.Equal("0.00;-0.00", sheet.Cells(11, 5).NumberFormat)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheCurrencyRates_AreReadInTheScaleTheyAreWrittenIn()
        Dim est = F.NewEstimate("Rates")
        Try
            ' A rate of 1.0 written for EUR must read back as 1.0, unscaled.
            est.WriteCurrencyRates(New Dictionary(Of String, Double) From {{"EUR", 1.0}})
            Assert.Equal(1.0, est.GetCurrencyRates()("EUR"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ACurrencyTypedTwice_IsStoredOnce()
        Dim est = F.NewEstimate("CurrencyTwice")
        Try
            Dim wb = est.GetOverheadWorkbook()
            Dim sheet = wb.Worksheets("Currencies")
            ' The sheet is given 3 rows before USD and usd are typed in two of them. After verify
            ' and store, only one USD row exists, so the IDs are matched without regard to case.
            est.SetNbOfRows(sheet, 3)
            sheet.Cells(12, 0).Value = "USD"
            sheet.Cells(13, 0).Value = "usd"
            est.OverheadVerifyAndStore(wb, Nothing)
            Assert.Equal(1L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM Currency WHERE CurrencyID = 'USD'")))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

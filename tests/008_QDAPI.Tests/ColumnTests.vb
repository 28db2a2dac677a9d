''' <summary>
''' Checks column definitions and minutes views of an estimate. A renamed column must survive a save
''' and a reopen, and a view built for reports must carry the detail rows whose TotalCost adds up to
''' the estimate's 1410.
''' </summary>
<Collection("api")>
Public Class ColumnTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AColumnDefinitionChange_IsSavedWithTheEstimate()
        Dim est = F.NewEstimate("Columns")
        Dim col = est.GetColumnDefinition("Description", Estimate.View.General)
        col.ShownFieldName = "Work item"
        est.SetColumnDefinition(Estimate.View.General, col)
        est.SaveEstimate(F.Dir & "Columns.qdv", True)
        est.CloseEstimate()
        ' The estimate is closed and reopened from disk, so the shown name is read from the saved
        ' file rather than from the open instance.
        est = F.Api.OpenEstimate(F.Dir & "Columns.qdv", 0)
        Try
            Assert.Equal("Work item", est.GetColumnDefinition("Description", Estimate.View.General).ShownFieldName)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AMinutesView_ShowsTheDetailRowsForReports()
        Dim est = F.NewEstimate("View")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            Dim views = est.CreateMinutesView(Estimate.ViewType.Normal, New Dictionary(Of String, Integer) From {{"Description", 0}, {"TotalCost", 0}}, "ReportView", Estimate.KindAndNames.MnemonicOnly)
            ' The LineNumber filter keeps the detail rows, whose costs of 960 and 450 add up to
            ' 1410.
            Dim total = F.Scalar(est, "SELECT SUM(TotalCost) FROM " & views(0).ViewName & " WHERE LineNumber > 0")
            Assert.Equal(1410.0, CDbl(total))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

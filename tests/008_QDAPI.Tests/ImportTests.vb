''' <summary>
''' Checks bringing data in from other estimate files. One test imports one estimate's content into
''' another. The other gathers rows from several saved estimates into one DataTable through a pivot
''' template.
''' </summary>
<Collection("api")>
Public Class ImportTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub TheContentOfAnotherEstimate_IsImported()
        Dim src = F.NewEstimate("Source")
        F.AddRows(src, {12, 80}, {3, 150})
        src.ComputeBoQ(True, False, False, False, Nothing)
        src.SaveEstimate(F.Dir & "Source.qdv", True)
        src.CloseEstimate()
        Dim est = F.NewEstimate("Target")
        Try
            ' The source is saved and closed before the import. After ComputeBoQ, the imported
            ' rows reach the same 1410 total.
            est.ImportContentFromEstimate(F.Dir & "Source.qdv")
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal("Row 2", CStr(F.Scalar(est, "SELECT Description FROM Minutes WHERE LineNumber = 2")))
            Assert.Equal(1410.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub DataFromSeveralEstimates_ComesInOneTable()
        Dim template As New PivotTemplate
        For Each name In {"PivotA", "PivotB"}
            Dim est = F.NewEstimate(name)
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, True, False, False, Nothing)
            ' The template is synchronized only once, from the first estimate, and is then used
            ' for both files.
            If name = "PivotA" Then template.SynchronizeWithEstimate(est, True)
            est.SaveEstimate(F.Dir & name & ".qdv", True)
            est.CloseEstimate()
        Next
        Dim dt = F.Api.GetDataFromEstimates(New List(Of String) From {F.Dir & "PivotA.qdv", F.Dir & "PivotB.qdv"}, template)
        ' Rows with a null TotalCost are skipped, and the two files' rows add up to 2 × 1410 =
        ' 2820.
        Dim totals = dt.Rows.Cast(Of DataRow).Where(Function(r) Not IsDBNull(r("TotalCost"))).Sum(Function(r) CDbl(r("TotalCost")))
        Assert.Equal(2 * 1410.0, totals)
    End Sub
End Class

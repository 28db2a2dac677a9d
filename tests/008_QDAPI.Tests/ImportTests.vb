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
            est.ImportContentFromEstimate(F.Dir & "Source.qdv")
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal("Row 2", CStr(F.Scalar(est, "SELECT Description FROM Minutes WHERE LineNumber = 2")))
            Assert.Equal(1410.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

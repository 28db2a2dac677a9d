<Collection("api")>
Public Class EstimateTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub CreateAddRowsCalculateSaveReopen_KeepsRowsAndTotals()
        Dim est = F.NewEstimate("Job")
        F.AddRows(est, {12, 80}, {3, 150})
        est.ComputeBoQ(True, False, False, False, Nothing)
        Assert.Equal(1410.0, F.Total(est))
        est.SaveEstimate(F.Dir & "Job.qdv", True)
        est.CloseEstimate()

        est = F.Api.OpenEstimate(F.Dir & "Job.qdv", 0)
        Try
            Assert.Equal(1410.0, F.Total(est))
            Assert.Equal("Row 2", CStr(F.Scalar(est, "SELECT Description FROM Minutes WHERE LineNumber = 2")))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AnOpenEstimate_HoldsItsLockFile_AndCannotBeOpenedTwice()
        Dim est = F.NewEstimate("Locked")
        Try
            Assert.True(File.Exists(F.Dir & "Locked.lck"))
            Dim ex = Assert.Throws(Of QDAPIException)(Sub() F.Api.OpenEstimate(F.Dir & "Locked.qdv", 0))
            Assert.Equal(30095, ex.ErrorNumber)
        Finally
            est.CloseEstimate()
        End Try
        Assert.False(File.Exists(F.Dir & "Locked.lck"))
    End Sub

    <Fact>
    Public Sub ExpandCheckAndCompress_RoundTrip()
        Dim est = F.NewEstimate("Packed")
        est.CloseEstimate()
        Dim expanded As String = ""
        Assert.Equal(0, F.Api.ExpandEstimate(F.Dir & "Packed.qdv", expanded))
        Assert.True(Common.CheckFileIntegrity(expanded))
        Assert.True(F.Api.CompressEstimate(expanded, ""))
        Assert.True(File.Exists(F.Dir & "Packed.qdv"))
        Assert.False(File.Exists(expanded))
    End Sub

    <Fact>
    Public Sub OpenReadOnly_WorksOnACopy()
        Dim est = F.NewEstimate("Shared")
        est.CloseEstimate()
        Dim name As String = F.Dir & "Shared.qdv"
        F.Api.CheckIfFileInUse(name, True)
        Assert.NotEqual(F.Dir & "Shared.qdv", name)
        Assert.True(File.Exists(name))
    End Sub
End Class

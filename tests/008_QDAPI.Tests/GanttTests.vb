<Collection("api")>
Public Class GanttTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ThePlannerFeature_IsCreatedAndRemoved()
        Dim est = F.NewEstimate("Planner")
        Try
            est.CreateGanttFeature(Estimate.EGantt.Minutes)
            Assert.Equal(Estimate.EGantt.Minutes, est.GanttFeature)
            Assert.Equal(0L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM Gantt")))
            est.RemoveGanttFeature()
            Assert.Equal(Estimate.EGantt.NoGantt, est.GanttFeature)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

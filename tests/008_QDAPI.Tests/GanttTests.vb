''' <summary>
''' Checks the planner. The Gantt feature can be added, with an empty Gantt table, and removed
''' again. The test also checks the day columns that SetPlannerCols builds for a monthly time frame.
''' </summary>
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

    <Fact>
    Public Sub TheDayColumnsOfAMonthlyTimeFrame_RunThroughTheLastDayOfTheLongerMonth()
        Dim periods As Integer = 2, maxPeriods As Integer
        ' Two months from a leap February give 29 + 31 = 60 day rows. The last one, at index 59,
        ' is March's 31st, with its label in column 2 and its date text in column 1.
        Dim cols = SetPlannerCols.GetTextValuesForRow(SetPlannerCols.WordShape.Number, New Date(2024, 2, 1), SetPlannerCols.Period.Month, SetPlannerCols.Period.Day, periods, maxPeriods)
        Assert.Equal(60, cols.GetLength(0))
        Assert.Equal("M3/2024_D31", cols(59, 2))
        Assert.Equal(New Date(2024, 3, 31).ToString(), cols(59, 1))
    End Sub
End Class

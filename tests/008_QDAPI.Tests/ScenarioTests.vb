''' <summary>
''' Checks that clScenarios reads a scenario sheet with a title in row 0, two scenario levels in
''' rows 1 and 2 of column 26, and quantities per row keyed by an identifier in column 0. The
''' scenario key is the two levels upper-cased and joined by " / ", and an unknown key gives
''' Nothing.
''' </summary>
<Collection("api")>
Public Class ScenarioTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AScenarioSheet_ListsItsScenariosAndTheirQuantities()
        Dim est = F.NewEstimate("Scenarios")
        Try
            Dim wb = SpreadsheetGear.Factory.GetWorkbook()
            Dim cells = wb.Worksheets(0).Cells
            cells(0, 0).Value = "Quantity scenarios"
            cells(1, 26).Value = "Phase 1"
            cells(2, 26).Value = "Option A"
            cells(3, 0).Value = "GUID-1"
            cells(3, 26).Value = 3
            Dim scenarios As New clScenarios(est, wb)
            Assert.Equal({"PHASE 1 / OPTION A"}, scenarios.GetAvailableScenarios().Keys.ToArray())
            Assert.Equal(3.0, scenarios.GetScenarioQuantityValues("PHASE 1 / OPTION A")("GUID-1"))
            Assert.Null(scenarios.GetScenarioQuantityValues("PHASE 1 / OPTION B"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

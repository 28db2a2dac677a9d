''' <summary>
''' Checks estimate-wide variables and WBS variables. A numeric global variable is written, read
''' back and deleted, and a WBS variable written on a branch is seen by the task beneath it.
''' </summary>
<Collection("api")>
Public Class GlobalVariableTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AGlobalVariable_IsWrittenReadAndDeleted()
        Dim est = F.NewEstimate("Globals")
        Try
            Assert.True(est.WriteGlobalVariable("Rate", Estimate.EGlobalVarType.TypeNumeric, 1.5))
            Assert.Equal(1.5, CDbl(est.GetGlobalVariables()("Rate").Value))
            est.DeleteGlobalVariable("Rate")
            Assert.False(est.GetGlobalVariables().ContainsKey("Rate"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AWbsVariable_IsWrittenOnABranchAndSeenByItsTask()
        Dim est = F.NewEstimate("WbsVars")
        Try
            Dim err As Boolean
            Dim v As New Estimate.WBSVarInfo With {.VarName = "WBV_Height", .VarType = Estimate.EGlobalVarType.TypeNumeric, .Value = 3.5}
            ' The variable is written on the root branch; the call returns True and leaves err
            ' False.
            Assert.True(est.WriteWBSVariableToBranchOrTask(v, "001000000000000000000000", False, err))
            Assert.False(err)
            ' By default the task sees the branch's value of 3.5. With True as the second
            ' argument, the branch's variable is left out of the result.
            Dim seen = est.GetWBSVariablesForBranchOrTask(ApiFixture.Task)
            Assert.Equal(3.5, CDbl(seen("WBV_Height").Value))
            Assert.False(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task, True).ContainsKey("WBV_Height"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

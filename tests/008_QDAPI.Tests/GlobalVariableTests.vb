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
End Class

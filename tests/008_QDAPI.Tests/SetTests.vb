<Collection("api")>
Public Class SetTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ChangingTheSetHeaderQuantity_ScalesTheRowsOfTheSet()
        Dim est = F.NewEstimate("Set")
        Try
            F.AddRows(est, {2, 0}, {12, 80}, {3, 150})
            est.SetStatusOfSet(ApiFixture.Task, 1, 3, 1, True)
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Quantity", 4}}, ApiFixture.Task, 1, True)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal(24.0, CDbl(F.Scalar(est, "SELECT Quantity FROM Minutes WHERE LineNumber = 2")))
            Assert.Equal(2820.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

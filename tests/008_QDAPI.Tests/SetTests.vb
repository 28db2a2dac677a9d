''' <summary>
''' Checks two set behaviours of an estimate: the rows of a set are rescaled when its header
''' quantity changes, and sets of the base that borrow each other by internal name are resolved.
''' </summary>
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
            ' The header goes from 2 to 4, which doubles every row of the set: 12 × 4 / 2 = 24,
            ' and the total becomes 2 × 1410 = 2820.
            Assert.Equal(24.0, CDbl(F.Scalar(est, "SELECT Quantity FROM Minutes WHERE LineNumber = 2")))
            Assert.Equal(2820.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ArticlesOfTheBaseThatBorrowEachOther_BringNoRows()
        Dim est = F.NewEstimate("Circular")
        Try
            F.AddRows(est, {1, 0}, {1, 0}, {1, 0}, {1, 0}, {1, 0}, {1, 0})
            ' Three sets of the base: A borrows B, B borrows A, C borrows nothing.
            F.Scalar(est, "UPDATE Minutes SET TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY', SetDepth = 2 - LineNumber % 2, " &
                     "InternalArticleName = CASE LineNumber WHEN 1 THEN 'A' WHEN 3 THEN 'B' WHEN 5 THEN 'C' ELSE '' END, " &
                     "ReferenceToInternalArticle = CASE LineNumber WHEN 2 THEN 'B' WHEN 4 THEN 'A' ELSE '' END " &
                     "WHERE TaskIndex = '" & ApiFixture.Task & "' AND LineNumber BETWEEN 1 AND 6")
            Dim rows = est.GetAllRowsFromBaseInvolvedInInternalNames(New List(Of String) From {"A", "C"})
            Assert.Equal(New Integer() {5, 6}, rows.Keys.ToArray())
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

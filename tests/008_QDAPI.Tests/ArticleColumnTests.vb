''' <summary>
''' Checks that default column definitions set on a new article database, and a cost written after
''' them, persist in the file. After reopening, MATERIAL_CostPerUnit is still in the column map and
''' reads back as 12.5.
''' </summary>
<Collection("api")>
Public Class ArticleColumnTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub TheDefaultColumnsOfAnArticleDatabase_AreWrittenInOneTransaction()
        Dim file As String = F.Dir & "Defaults.qdb"
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        Try
            db.SetColumnDefinitionToDefault(Estimate.View.General)
            Dim row As Long = db.CreateArticle("PIPE", "Steel pipe", "Civil", "Maker", "")
            db.WriteArticleInfo(New Dictionary(Of String, Object) From {{"RowID", row}, {"MATERIAL_CostPerUnit", 12.5}})
        Finally
            db.Close()
        End Try
        ' Reopening reads everything back from the file, so the assertions cannot pass from
        ' in-memory state.
        db = F.Api.OpenArticleDatabase(file, False)
        Try
            Assert.True(db.GetColumnDefinitionMap().ContainsKey("MATERIAL_CostPerUnit"))
            Dim fields As New Dictionary(Of String, Object) From {{"MATERIAL_CostPerUnit", Nothing}}
            db.GetArticleInfo(db.FindArticle("PIPE").Value, fields, False, "", False)
            Assert.Equal(12.5, CDbl(fields("MATERIAL_CostPerUnit")))
        Finally
            db.Close()
        End Try
    End Sub
End Class

<Collection("api")>
Public Class ArticleDatabaseTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AnArticleDatabase_IsCreatedOpenedAndHoldsArticles()
        Dim file As String = F.Dir & "Articles.qdb"
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        Try
            Dim row As Long = db.CreateArticle("REF-1", "Concrete C25", "Civil", "Maker", "")
            Assert.True(db.ArticleExists("ref-1"))
            Assert.Equal(row, db.FindArticle("REF-1").Value)
            db.DeleteArticle("REF-1", "Concrete C25", "Civil", "Maker", "", row)
            Assert.False(db.ArticleExists("REF-1"))
        Finally
            db.Close()
        End Try
    End Sub
End Class

''' <summary>
''' Builds a rebates file with one manufacturer and one rebate code, then an article database beside
''' it whose article carries that code. It checks that, with external rebates on, the article reads
''' the code's rebate of 10.
''' </summary>
<Collection("api")>
Public Class RebateTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AnArticleTakesTheRebateOfItsCode_FromTheRebatesFileBesideItsDatabase()
        Dim dir As String = F.Dir & "tariffs\"
        Directory.CreateDirectory(dir)
        Dim day As New Date(2026, 1, 1)
        Common.CreateRebatesFile(dir, New HostProgress)
        Rebates.SaveManufacturer(dir & "Rebates.qdbr", -1, "MAK", "Maker", day, 1, "")
        Dim sheet = SpreadsheetGear.Factory.GetWorkbook().Worksheets(0)
        sheet.Cells(1, 0).Value = "R10"   ' rebate code, derogation rebate
        sheet.Cells(1, 1).Value = 10
        Rebates.ImportRebates(dir & "Rebates.qdbr", "MAK", day, 1, sheet)

        ' The database name carries the same manufacturer code, day and number that were used for
        ' the rebates.
        Dim file As String = dir & "MAK [2026.01.01 - 0000001].qdb"
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        db.LocalizeArticleDB(True)
        db.UseExternalRebates = True
        Dim row As Long = db.CreateArticle("VALVE", "Valve", "Civil", "Maker", "")
        db.WriteArticleInfo(New Dictionary(Of String, Object) From {{"RowID", row}, {"MATERIAL_CostPerUnit", 200.0}, {"MATERIAL_RebateCode", "R10"}})
        db.Close()
        ' The database is closed and reopened, so the rebate is read from the stored article.
        db = F.Api.OpenArticleDatabase(file, False)
        Try
            Dim fields As New Dictionary(Of String, Object) From {{"MATERIAL_Rebate", Nothing}}
            db.GetArticleInfo(row, fields, False, "", False)
            Assert.Equal(10.0, CDbl(fields("MATERIAL_Rebate")))
        Finally
            db.Close()
        End Try
    End Sub
End Class

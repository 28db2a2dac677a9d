''' <summary>
''' Exercises article databases and a rebates file through the shared API fixture, each test
''' building its own files in the fixture's folder. Articles are created, found, deleted, given
''' fields, exported to a workbook, extended with many columns and imported into an estimate. A
''' failing article batch must leave the estimate's row count unchanged, and a rebates header is
''' read before and after deletion.
''' </summary>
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
            ' The reference is looked up in lower case, so ArticleExists must ignore case.
            Assert.True(db.ArticleExists("ref-1"))
            Assert.Equal(row, db.FindArticle("REF-1").Value)
            ' The delete names the article by all its key fields and by its row, after which it is
            ' no longer found.
            db.DeleteArticle("REF-1", "Concrete C25", "Civil", "Maker", "", row)
            Assert.False(db.ArticleExists("REF-1"))
        Finally
            db.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AnArticleDatabase_HoldsArticleFields_AndIsExportedToExcel()
        Dim file As String = F.Dir & "Priced.qdb"
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        Try
            db.LocalizeArticleDB(True)
            Dim row As Long = db.CreateArticle("REF-2", "Steel S235", "Civil", "Maker", "")
            Dim fields As New Dictionary(Of String, Object) From {{"Description", Nothing}}
            db.GetArticleInfo(row, fields, False, "", False)
            Assert.Equal("Steel S235", CStr(fields("Description")))
            db.ExportToExcel(F.Dir & "articles.xlsx")
            Dim wb = SpreadsheetGear.Factory.GetWorkbook(F.Dir & "articles.xlsx")
            Dim sheet = wb.Worksheets("Articles")
            ' SpreadsheetGear cells are zero-based, so this reads the first 20 cells of the line
            ' below row 0.
            Dim row1 = Enumerable.Range(0, 20).Select(Function(c) sheet.Cells(1, c).Text).ToList()
            Assert.Contains("REF-2", row1)
            Assert.Contains("Steel S235", row1)
        Finally
            db.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ADatabaseWithMoreThan255ExtendedFields_LoadsItsColumnDefinitions()
        Dim file As String = F.Dir & "Extended.qdb"
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        Try
            Dim fields As New Dictionary(Of String, ColumnDefiner)
            ' 256 extended fields are added, which is more than 255.
            For i As Integer = 1 To 256
                fields.Add("X" & i, New ColumnDefiner("TextValue", "X" & i, FromWhichTableEnum.DataMinutesExtended, "Extra " & i, Qdv.CommonApi.FieldFormat.TextField, 0, "", 1, F.Api))
            Next
            db.FieldsAdd(fields)
            ' A file database shows the first 61 extended fields.
            Assert.Equal(61, Enumerable.Count(db.GetColumnDefinitionMap().Values, Function(c) c.FromWhichTable = FromWhichTableEnum.DataMinutesExtended))
        Finally
            db.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ArticlesOfADatabase_AreImportedIntoTheEstimateRowsAndCalculated()
        Dim file As String = F.Dir & "Catalogue.qdb"
        ' The database folder as settings name it, under the <TEMP> placeholder.
        F.Api.WriteDatabasePath(1, "<TEMP>" & F.Dir.Substring(Path.GetTempPath().TrimEnd("/"c).Length))
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        db.LocalizeArticleDB(True)
        Dim row As Long = db.CreateArticle("BEAM", "Steel beam", "Civil", "Maker", "")
        db.WriteArticleInfo(New Dictionary(Of String, Object) From {{"RowID", row}, {"MATERIAL_CostPerUnit", 150.0}})
        Dim est = F.NewEstimate("Imported")
        Try
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Reference", "BEAM"}, {"Quantity", 3}}, ApiFixture.Task, 1, True)
            Dim info = db.DatabaseInfo
            ' PathNo 1 and the bare file name must match the path written above, so
            ' InsertReference can find the catalogue through the settings.
            info.PathNo = 1
            info.Name = "Catalogue.qdb"
            est.InsertReference(ApiFixture.Task, New List(Of Integer) From {1}, New Dictionary(Of String, Object) From {{"Description", Nothing}, {"MATERIAL_CostPerUnit", Nothing}}, info)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal("Steel beam", CStr(F.Scalar(est, "SELECT Description FROM Minutes WHERE LineNumber = 1")))
            ' Three units at 150.0 each give a task total of 450.0 after ComputeBoQ.
            Assert.Equal(450.0, F.Total(est))
        Finally
            est.CloseEstimate()
            db.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AnArticleBatchThatFailsMidway_LeavesNoRowOfItInTheEstimate()
        Dim est = F.NewEstimate("Batch")
        Try
            ' The row count before the batch, to compare against after it fails.
            Dim lines As Object = F.Scalar(est, "SELECT COUNT(*) FROM Minutes")
            Dim image As New ArticleDatabase.ArticlesImage
            image.Articles.Add(New ArticleDatabase.ArticlesImage.ArticlesImg With {.Path = 0, .Description = "Loose", .Quantity = 2})
            image.Articles.Add(New ArticleDatabase.ArticlesImage.ArticlesImg With {.Path = 101, .Description = "Out of range"})
            ' The second article, with Path 101, is expected to throw after the first is accepted.
            ' The unchanged count shows the first article's row was not kept either.
            Assert.Throws(Of QDAPIException)(Sub() est.InsertArticles(image, ApiFixture.Task, 1, New Dictionary(Of String, Object) From {{"Description", Nothing}}, "", False, 0))
            Assert.Equal(lines, F.Scalar(est, "SELECT COUNT(*) FROM Minutes"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ARebatesFile_HoldsManufacturersAndTheirRebateCodes()
        Dim dir As String = F.Dir & "rebates\"
        Directory.CreateDirectory(dir)
        Common.CreateRebatesFile(dir, New HostProgress)
        Dim file As String = dir & "Rebates.qdbr"
        Dim day As New Date(2026, 1, 1)
        ' An id of -1 saves a new manufacturer, and the id it returns must equal the header's ID
        ' read back below.
        Dim id As Long = Rebates.SaveManufacturer(file, -1, "MAK", "Maker", day, 1, "")
        Rebates.AddRebateCode(file, "MAK", "R10", 1, day)
        Using conMgr = Common.GetConnectionManager(file, "")
            conMgr.OpenConnection()
            Dim header = Rebates.GetRebatesHeader(conMgr, "MAK", day, 1, False)
            Assert.Equal(id, header.ID)
            Assert.Equal("Maker", header.ManufacturerName)
        End Using
        ' The earlier manager has already been disposed, so Delete runs on the file with no
        ' connection open from this test.
        Rebates.Delete(file, "MAK", day, 1)
        Using conMgr = Common.GetConnectionManager(file, "")
            conMgr.OpenConnection()
            ' After deletion, no header is found for the same manufacturer, date and number, and
            ' the result is Nothing.
            Assert.Null(Rebates.GetRebatesHeader(conMgr, "MAK", day, 1, False))
        End Using
    End Sub
End Class

''' <summary>
''' Exercises set (group) databases, created on disk under the fixture folder and closed by each
''' test. One test creates a set and finds it again by its five key values. Another stores a
''' workbook image listing a set's articles and inserts that set into an estimate, so its articles
''' arrive with scaled quantities. A third stores a byte array in a field added to the database.
''' </summary>
<Collection("api")>
Public Class SetDatabaseTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ASetDatabase_IsCreatedOpenedAndHoldsSets()
        Dim file As String = F.Dir & "Sets.grp"
        Common.CreateGroupDataBase(file, True, "")
        Dim db As GroupDatabase = F.Api.OpenGroupDatabase(file)
        Try
            Dim id As Long = db.CreateGroup("SET-1", "Wall", "Civil", "", "", False)
            ' GetGroupRowID looks the set up by the same five values it was created with and must
            ' give back the id CreateGroup returned.
            Assert.Equal(id, db.GetGroupRowID("SET-1", "Wall", "Civil", "", ""))
            db.DeleteGroup(id)
        Finally
            db.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ASetOfADatabase_IsReadBack_AndInsertedWithItsArticles()
        ' Path 1 is pointed at the fixture folder, so the set row naming path 1 and Bricks.qdb
        ' resolves to the article database created next.
        F.Api.WriteDatabasePath(1, F.Dir)
        Common.CreateArticleDatabase(F.Dir & "Bricks.qdb", True, New HostProgress, "")
        Dim adb As ArticleDatabase = F.Api.OpenArticleDatabase(F.Dir & "Bricks.qdb", False)
        adb.LocalizeArticleDB(True)
        Dim art As Long = adb.CreateArticle("BRICK", "Brick", "Civil", "Maker", "")
        adb.WriteArticleInfo(New Dictionary(Of String, Object) From {{"RowID", art}, {"MATERIAL_CostPerUnit", 5.0}})
        adb.Close()

        ' The set's workbook: its first sheet lists 10 bricks of path 1 (quantity, description,
        ' reference, family, manufacturer, user field, path, database, depth) below two header rows.
        Common.CreateGroupDataBase(F.Dir & "Walls.grp", True, "")
        Dim sdb As GroupDatabase = F.Api.OpenGroupDatabase(F.Dir & "Walls.grp")
        sdb.LocalizeGroupDB()
        Dim id As Long = sdb.CreateGroup("WALL", "Wall", "Civil", "", "", False)
        Dim wb = SpreadsheetGear.Factory.GetWorkbook()
        wb.Worksheets.Add()
        Dim row() As Object = {10, "Brick", "BRICK", "Civil", "Maker", "", 1, "Bricks.qdb", 0}
        For c As Integer = 0 To row.Length - 1
            wb.Worksheets(0).Cells(0, c).Value = "Header"
            wb.Worksheets(0).Cells(2, c).Value = row(c)
        Next
        ' The image is the workbook saved in the Excel 97-2003 format (Excel8), then compressed
        ' before it is written into SetImage.
        sdb.WriteGroupInfo(New Dictionary(Of String, Object) From {{"RowID", id}, {"SetImage", F.Api.CompressByteArray(wb.SaveToMemory(SpreadsheetGear.FileFormat.Excel8))}})
        Dim fields As New Dictionary(Of String, Object)
        sdb.GetGroupInfo(id, fields, True)
        Assert.Equal("Wall", CStr(fields("Description")))
        sdb.Close()

        Dim est = F.NewEstimate("WithSet")
        Try
            ' The message stack is emptied first, so the Null check after insertion sees only
            ' messages raised by this insertion.
            Common.EmptySilentMessageStack()
            Dim image As New ArticleDatabase.ArticlesImage
            ' The image asks for the WALL set of Walls.grp, found through path 1, with quantity 2.
            image.Articles.Add(New ArticleDatabase.ArticlesImage.ArticlesImg With {.Path = 1, .DatabaseName = "Walls.grp", .Reference = "WALL", .Description = "Wall", .Family = "Civil", .Quantity = 2})
            Dim insert As New clInsertSet(est, Nothing, Function(ex, onlyStop) True, True, False, False, False, False)
            Assert.Equal(2, insert.CreateGroup(image, ApiFixture.Task, 0, 1, False))
            est.ComputeBoQ(True, False, False, False, Nothing)
            ' Each set lists 10 bricks and 2 sets are inserted, so the brick row gets 10 × 2 = 20.
            Assert.Equal(20.0, CDbl(F.Scalar(est, "SELECT Quantity FROM Minutes WHERE Description = 'Brick'")))
            ' 20 bricks at 5 per unit give a total of 100.
            Assert.Equal(100.0, F.Total(est))
            Assert.Null(Common.GetSilentMessageStack())
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ASetOfALowerCaseReference_IsReadBack_WithTheDocumentOfAnAddedField()
        Common.CreateGroupDataBase(F.Dir & "Plans.grp", True, "")
        Dim sdb As GroupDatabase = F.Api.OpenGroupDatabase(F.Dir & "Plans.grp")
        Try
            sdb.LocalizeGroupDB()
            ' The blob field PLAN is added before the set is created, so the set with the
            ' mixed-case reference Wall-1 can hold a byte array in it.
            sdb.FieldsAdd(New Dictionary(Of String, ColumnDefiner) From {{"PLAN", New ColumnDefiner("Anydocument", "PLAN", FromWhichTableEnum.DataMinutesExtended, "Plan", Qdv.CommonApi.FieldFormat.Blob, 0, Nothing, 0, F.Api)}})
            Dim id As Long = sdb.CreateGroup("Wall-1", "Wall", "Civil", "", "", False)
            Dim plan As Byte() = {1, 2, 3}
            sdb.WriteGroupInfo(New Dictionary(Of String, Object) From {{"RowID", id}, {"PLAN", plan}})
            Dim fields As New Dictionary(Of String, Object)
            sdb.GetGroupInfo(id, fields, True)
            ' xUnit compares the two arrays element by element, so the bytes must come back
            ' unchanged.
            Assert.Equal(plan, CType(fields("PLAN"), Byte()))
        Finally
            sdb.Close()
        End Try
    End Sub
End Class

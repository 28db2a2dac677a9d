''' <summary>
''' Checks supplier terms of an article. Once suppliers are handled, GetArticleInfo fills cost,
''' rebate and currency from the supplier asked for, either by name or by #LOWEST# / #HIGHEST#. A
''' cleared database leaves no terms attached to new articles.
''' </summary>
<Collection("api")>
Public Class SupplierTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AnArticleGivesTheTermsOfTheSupplierAsked_TheLowestOrTheHighest()
        Dim file As String = F.Dir & "Suppliers.qdb"
        Common.CreateArticleDatabase(file, True, New HostProgress, "")
        Dim db As ArticleDatabase = F.Api.OpenArticleDatabase(file, False)
        Try
            db.LocalizeArticleDB(True)
            Dim tech = db.GetTechnicalInformation()
            ' Suppliers are switched on in the technical information before any terms are
            ' inserted.
            tech.HandleSuppliersFlag = True
            db.WriteTechnicalInformation(tech)
            Dim row As Long = db.CreateArticle("PUMP", "Pump", "Civil", "Maker", "")
            db.WriteArticleInfo(New Dictionary(Of String, Object) From {{"RowID", row}, {"MATERIAL_CostPerUnit", 190.0}})
            ' The suppliers' terms, as the database holds them: 200 USD less 15 % (170 net), 180 GBP net.
            Using cmd = db.CreateCommand("INSERT INTO Suppliers (RowIDinColumnsDataMT, SupplierName, PricePerUnit, Rebate, Currency) SELECT RowID, @name, @price, @rebate, @currency FROM ColumnsDataMT WHERE IDInArticles = @row")
                For Each s In {New Object() {"North", 200.0, 15.0, "USD"}, New Object() {"South", 180.0, 0.0, "GBP"}}
                    ' The parameters are cleared on each pass, so each insert carries only its own
                    ' five values.
                    cmd.Parameters.Clear()
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@name", s(0)))
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@price", s(1)))
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@rebate", s(2)))
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@currency", s(3)))
                    cmd.Parameters.Add(New System.Data.SQLite.SQLiteParameter("@row", row))
                    cmd.ExecuteNonQuery()
                Next
            End Using
            ' #LOWEST# picks North, 170 net against 180. #HIGHEST# and the lower-case name south
            ' both pick South, so supplier names are matched regardless of case.
            For Each asked In {"#LOWEST#", "#HIGHEST#", "south"}
                Dim fields As New Dictionary(Of String, Object) From {{"MATERIAL_Rebate", Nothing}, {"MATERIAL_CostPerUnit", Nothing}, {"MATERIAL_Currency", Nothing}, {"MATERIAL_KindID", Nothing}}
                db.GetArticleInfo(row, fields, True, asked, False)
                Assert.Equal(If(asked = "#LOWEST#", 15.0, 0.0), CDbl(fields("MATERIAL_Rebate")))
                ' The cost read back is the gross price (200 for North), with the rebate returned
                ' in its own field.
                Assert.Equal(If(asked = "#LOWEST#", 200.0, 180.0), CDbl(fields("MATERIAL_CostPerUnit")))
                Assert.Equal(If(asked = "#LOWEST#", "USD", "GBP"), CStr(fields("MATERIAL_Currency")))
            Next
            ' A cleared database keeps no supplier terms for the new articles that take the freed ids.
            db.ClearArticleDatabase()
            Dim newRow As Long = db.CreateArticle("VALVE", "Valve", "Civil", "Maker", "")
            db.WriteArticleInfo(New Dictionary(Of String, Object) From {{"RowID", newRow}, {"MATERIAL_CostPerUnit", 50.0}})
            Dim cleared As New Dictionary(Of String, Object) From {{"MATERIAL_CostPerUnit", Nothing}}
            ' Asking for south on the new article still gives its own 50 per unit.
            db.GetArticleInfo(newRow, cleared, True, "south", False)
            Assert.Equal(50.0, CDbl(cleared("MATERIAL_CostPerUnit")))
        Finally
            db.Close()
        End Try
    End Sub
End Class

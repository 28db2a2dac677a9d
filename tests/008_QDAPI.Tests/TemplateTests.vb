''' <summary>
''' Checks two serialized objects. A pivot template synchronized with an estimate's fields keeps its
''' number of selected fields through Save and Load_template. Cell comments and formulas survive
''' Serialize and DeSerialize.
''' </summary>
<Collection("api")>
Public Class TemplateTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub APivotTemplate_TakesTheEstimateFields_AndIsSavedAndLoaded()
        Dim est = F.NewEstimate("Pivot")
        Try
            Dim template As New PivotTemplate
            template.SynchronizeWithEstimate(est, True)
            Assert.Contains("Description", template.SelectedFields.Keys)
            template.Save(F.Dir & "pivot.tpl")
            Dim loaded = PivotTemplate.Load_template(F.Dir & "pivot.tpl")
            Assert.Equal(template.SelectedFields.Count, loaded.SelectedFields.Count)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub CellCommentsAndFormulas_SurviveTheirSerializedForm()
        Dim c As New Comments
        c.AddComment("Quantity", "measured on site")
        c.AddFormula("Quantity", "=2*3")
        Assert.True(c.IsChanged)
        Dim back = Comments.DeSerialize(c.Serialize())
        Assert.Equal("=2*3", back.MyComments("Quantity").Formula)
        Assert.Equal("measured on site", back.MyComments("Quantity").et)
        ' Adding a comment or formula marks the object as changed, while a deserialized copy
        ' starts unchanged.
        Assert.False(back.IsChanged)
    End Sub
End Class

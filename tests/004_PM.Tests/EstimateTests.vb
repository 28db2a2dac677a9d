Imports PM

''' <summary>
''' The estimate of a project (the QDV button): created from the bridge's template, linked to another
''' estimate, its link deleted. The bridge settings are those of the template's General Settings.
''' </summary>
<Collection("MainForm")>
Public Class EstimateTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    Private Shared Function LinkedEstimate() As String
        Return CStr(MainFormFixture.Query("SELECT lastqdvpath FROM projects WHERE number = 'P-0003' AND isactive = 1"))
    End Function

    <Fact>
    Public Sub Estimate_Created_ThenLinkedToAnother_ThenItsLinkDeleted()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pm_qdv_004")
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(Path.Combine(dir, "Estimates"))
        File.WriteAllText(Path.Combine(dir, "Template.qdv"), "template")
        File.WriteAllText(Path.Combine(dir, "Other.qdv"), "other")
        Dim gs As SpreadsheetGear.IWorksheet = MainModule.cfgWBook.Worksheets("General Settings")
        gs.Cells(16, 2).Value = Path.Combine(dir, "Template.qdv")
        gs.Cells(17, 2).Value = Path.Combine(dir, "Estimates")
        gs.Cells(18, 2).Value = "P-0003.qdv"
        Dim created As String = Path.Combine(dir, "Estimates", "P-0003.qdv")
        Try
            _fx.Focus("P-0003")
            Assert.True(_fx.Form.btnCreateEstimate.Enabled)
            Assert.False(_fx.Form.btnOpenEstimate.Enabled)

            ' The split button's own click creates the estimate from the template.
            MainFormFixture.Click(_fx.Form.MNUQDV)
            Assert.Equal("template", File.ReadAllText(created))
            Assert.Equal(created, LinkedEstimate())
            ' The project now offers to open its estimate.
            Assert.False(_fx.Form.btnCreateEstimate.Enabled)
            Assert.True(_fx.Form.btnOpenEstimate.Enabled)

            ' Linked to another estimate once the change is confirmed.
            MainFormFixture.AnswerYes = True
            ChooseFile(Sub() MainFormFixture.Click(_fx.Form.btnLinkToEstimate), Path.Combine(dir, "Other.qdv"))
            Assert.Equal(Path.Combine(dir, "Other.qdv"), LinkedEstimate())

            Assert.True(File.Exists(created))

            ' An estimate that is no longer on the disk is not opened.
            File.Delete(Path.Combine(dir, "Other.qdv"))
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(_fx.Form.btnOpenEstimate)
            Assert.Equal("Project estimate not available " & Path.Combine(dir, "Other.qdv"), MainFormFixture.Messages.Last())

            ' Yes: the link alone is deleted.
            MainFormFixture.Click(_fx.Form.btnDeleteLinkOrEstimate)
            Assert.Equal("Estimate link deleted", MainFormFixture.Messages.Last())
            Assert.Equal("", LinkedEstimate())
            Assert.True(_fx.Form.btnCreateEstimate.Enabled)
        Finally
            MainFormFixture.AnswerYes = False
            For r As Integer = 16 To 18
                gs.Cells(r, 2).Value = Nothing
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Estimate_WithoutTheBridgeTemplate_IsNotCreated()
        _fx.Focus("P-0002")
        MainFormFixture.Messages.Clear()
        MainFormFixture.Click(_fx.Form.btnCreateEstimate)
        Assert.Contains("The estimate template '' does not exist.", MainFormFixture.Messages.Last())
        Assert.Equal("", CStr(MainFormFixture.Query("SELECT coalesce(lastqdvpath, '') FROM projects WHERE number = 'P-0002' AND isactive = 1")))
        Assert.True(_fx.Form.btnCreateEstimate.Enabled)
    End Sub
End Class

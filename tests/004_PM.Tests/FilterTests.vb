Imports PM

''' <summary>
''' The filters view: a filter added, filled, applied, made the default, left and deleted.
''' </summary>
<Collection("MainForm")>
Public Class FilterTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub Filter_AddedAppliedAndMadeDefault_ThenNoFilter_AndDeleted()
        ' Lower case: the filter lowers the typed text, and PostgreSQL's LIKE minds the case.
        MainFormFixture.Query("INSERT INTO projects (number, title) VALUES ('P-0009', 'quay')")
        MainFormFixture.Click(_fx.Form.MNUFilters)
        MainFormFixture.InputText = "Bridges"
        MainFormFixture.Click(_fx.Form.btnAdd)
        Assert.Equal("Bridges", _fx.Form.FilterName)

        MainModule.PMDesc.GetPMControldByName("TEXTBOX_FTITLE").AddValue("qua", "qua")
        MainFormFixture.Click(_fx.Form.btnApply)
        Assert.Equal(1, _fx.Form.dgMain.RowCount)
        Assert.Equal("P-0009", _fx.Form.CurrentProjectNumber)
        ' A quick search within the filter keeps the filter's condition.
        _fx.Form.cmbQuickOperator.SelectedItem = "Contains"
        _fx.Form.cmbSearchValue.Text = "ua"
        MainFormFixture.Click(_fx.Form.btnQuickSearchWithFilter)
        Assert.Equal("P-0009", _fx.Form.CurrentProjectNumber)
        _fx.Form.cmbSearchValue.Text = "choo"
        MainFormFixture.Click(_fx.Form.btnQuickSearchWithFilter)
        Assert.Equal(0, _fx.Form.dgMain.RowCount)
        MainFormFixture.Click(_fx.Form.btnSetDefFilter)
        Assert.Equal("Bridges", PMUserSettingsLoader.Deserialize(MainModule.PMapp.GetPMappDirectory() & "\PMUserSettings.xml").DefaultFilter)

        MainFormFixture.Click(_fx.Form.btnNoFilter)
        Assert.Equal(CInt(MainFormFixture.Query("SELECT count(*) FROM projects WHERE isactive = 1")), _fx.Form.dgMain.RowCount)
        ' The project that later actions read is the focused one.
        Assert.Equal(_fx.Form.CurrentProjectID, MainModule.PMDesc.CurrentProject.id)
        ' The stored filter gives its rows again once chosen.
        _fx.Form.cmbFilters.SelectedItem = "Bridges"
        Assert.Equal(1, _fx.Form.dgMain.RowCount)

        MainFormFixture.AnswerYes = True
        Try
            MainFormFixture.Click(_fx.Form.btnDelete)
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        Assert.DoesNotContain("Bridges", _fx.Form.cmbFilters.Items.Cast(Of Object).Select(Function(o) CStr(o)))
        MainFormFixture.Click(_fx.Form.MNUProjets)
    End Sub
End Class

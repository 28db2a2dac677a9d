Imports PM

''' <summary>
''' The jobs of the main window, run through its buttons once connected.
''' </summary>
<Collection("MainForm")>
Public Class MainWindowTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub ListButton_OpensTheListWindow_WithItsColumns()
        Dim btn As Control = _fx.Form.GrpLists.Controls.Cast(Of Control).First(Function(c) TypeOf c.Tag Is String)
        MainFormFixture.Click(btn)
        _fx.Pump(500)
        Dim lt As ListTable = Application.OpenForms.OfType(Of ListTable).FirstOrDefault()
        Assert.NotNull(lt)
        Assert.True(lt.Visible)
        Assert.NotEmpty(lt.dgList.TableStyles(0).GridColumnStyles)
        Assert.Equal(lt.dgList.TableStyles(0).MappingName, CType(lt.dgList.DataSource, DataView).Table.TableName)
        lt.Close()
    End Sub

    <Fact>
    Public Sub QuickSearch_LoadsTheMatchingProjects_AndNoFilterAllOfThem()
        _fx.Form.cmbQuickOperator.SelectedItem = "Contains"
        _fx.Form.cmbSearchValue.Text = "choo"
        MainFormFixture.Click(_fx.Form.btnQuickSearch)
        Assert.Equal(1, _fx.Form.dgMain.RowCount)
        Assert.Equal("P-0002", _fx.Form.CurrentProjectNumber)
        MainFormFixture.Click(_fx.Form.btnNoFilter)
        Assert.Equal(CInt(MainFormFixture.Query("SELECT count(*) FROM projects WHERE isactive = 1")), _fx.Form.dgMain.RowCount)
    End Sub
End Class

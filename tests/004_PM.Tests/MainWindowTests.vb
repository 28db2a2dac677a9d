Imports PM

''' <summary>
''' The jobs of the main window, run through its buttons once connected.
''' </summary>
<Collection("MainForm")>
Public Class MainWindowTests

    ''' <summary>
    ''' The fixture is shared with the other classes of the "MainForm" collection, so the window,
    ''' its filters and its quick-search fields carry over between tests.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub ListButton_OpensTheListWindow_WithItsColumns()
        ' The list buttons are the controls in GrpLists whose Tag is a String, which is the name
        ' of the list's table.
        Dim btn As Control = _fx.Form.GrpLists.Controls.Cast(Of Control).First(Function(c) TypeOf c.Tag Is String)
        MainFormFixture.Click(btn)
        ' The pump lets the list window open and load before OpenForms is searched for it.
        _fx.Pump(500)
        Dim lt As ListTable = Application.OpenForms.OfType(Of ListTable).FirstOrDefault()
        Assert.NotNull(lt)
        Assert.True(lt.Visible)
        Assert.NotEmpty(lt.dgList.TableStyles(0).GridColumnStyles)
        ' The table style applies only when its MappingName matches the table name of the bound
        ' view.
        Assert.Equal(lt.dgList.TableStyles(0).MappingName, CType(lt.dgList.DataSource, DataView).Table.TableName)
        lt.Close()
    End Sub

    <Fact>
    Public Sub QuickSearch_LoadsTheMatchingProjects_AndNoFilterAllOfThem()
        ' The value box shows in the bar above the grid, beside the column and the operator.
        Dim bar As Drawing.Rectangle = _fx.Form.Toolbar2.RectangleToScreen(_fx.Form.Toolbar2.ClientRectangle)
        ' Both rectangles are converted to screen coordinates, because the toolbar and the value
        ' box have different parents.
        Assert.True(bar.Contains(_fx.Form.cmbSearchValue.RectangleToScreen(_fx.Form.cmbSearchValue.ClientRectangle)))
        _fx.Form.cmbQuickOperator.SelectedItem = "Contains"
        _fx.Form.cmbSearchValue.Text = "choo"
        MainFormFixture.Click(_fx.Form.btnQuickSearch)
        ' Of the three projects (Bridge, School, Office), only School contains "choo", so one row
        ' remains and it is P-0002.
        Assert.Equal(1, _fx.Form.dgMain.RowCount)
        Assert.Equal("P-0002", _fx.Form.CurrentProjectNumber)
        ' The number, a built-in column, is searched too, and the sheet shows the project found.
        _fx.Form.cmbQuickOperator.SelectedItem = "StartsWith"
        _fx.Form.cmbSearchValue.Text = "P-0003"
        MainFormFixture.Click(_fx.Form.btnQuickSearch)
        Assert.Equal(1, _fx.Form.dgMain.RowCount)
        ' CurrentProject checks that the sheet loaded P-0003 as well, and not only the grid.
        Assert.Equal("P-0003", MainModule.PMDesc.CurrentProject.number)
        _fx.NoFilter()
        Assert.Equal(CInt(MainFormFixture.Query("SELECT count(*) FROM projects WHERE isactive = 1")), _fx.Form.dgMain.RowCount)
    End Sub

    <Fact>
    Public Sub QuickOperators_FindANextRow_OrKeepTheLoadedRows_ThatStartEndOrEqualTheText()
        ' Starting from No filter means every active project is loaded, and the reference taken
        ' below is the list that later searches must keep.
        _fx.NoFilter()
        ' Assert.Same against this reference shows that Find and the current-filter search work on
        ' the loaded rows without loading a new source.
        Dim loaded As Object = _fx.Form.GridControl1.DataSource
        _fx.Form.cmbQuickColumnName.SelectedItem = MainModule.PMDesc.PMcolumns.Values.First(Function(c) c.ColumnName = "title" AndAlso c.IsQuickSearchEnabled).ShownFieldName
        Try
            ' Find, the quick search button's own action, moves the focus to a matching row and reads nothing.
            _fx.Form.cmbQuickOperator.SelectedItem = "StartsWith"
            _fx.Form.cmbSearchValue.Text = "Sch"
            MainFormFixture.Click(_fx.Form.MNUQuickSearch)
            Assert.StartsWith("Sch", CStr(MainFormFixture.Query("SELECT title FROM projects WHERE number = '" & _fx.Form.CurrentProjectNumber & "'")))
            Assert.Same(loaded, _fx.Form.GridControl1.DataSource)

            _fx.Form.cmbQuickOperator.SelectedItem = "EndsWith"
            _fx.Form.cmbSearchValue.Text = "ffice"
            MainFormFixture.Click(_fx.Form.btnQuickCurrentFilter)
            ' NotEqual 0 stops the test from passing when both counts are 0; "ffice" matches
            ' Office.
            Assert.Equal(CInt(MainFormFixture.Query("SELECT count(*) FROM projects WHERE isactive = 1 AND title LIKE '%ffice'")), _fx.Form.dgMain.RowCount)
            Assert.NotEqual(0, _fx.Form.dgMain.RowCount)

            _fx.Form.cmbQuickOperator.SelectedItem = "Equal"
            ' "Offic" equals no whole title, so every row is hidden while the data source stays
            ' the same object.
            _fx.Form.cmbSearchValue.Text = "Offic"
            MainFormFixture.Click(_fx.Form.btnQuickCurrentFilter)
            Assert.Equal(0, _fx.Form.dgMain.RowCount)
            Assert.Same(loaded, _fx.Form.GridControl1.DataSource)
        Finally
            ' The empty value and the first column are restored, so the next test starts the
            ' shared window with the default quick-search settings.
            _fx.Form.cmbSearchValue.Text = ""
            MainFormFixture.Click(_fx.Form.btnQuickCurrentFilter)
            _fx.Form.cmbQuickColumnName.SelectedIndex = 0
        End Try
    End Sub
End Class

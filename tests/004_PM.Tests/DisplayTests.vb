Imports PM

''' <summary>
''' The display tab of the main window: full screen, document columns, list windows, column layout
''' and the options kept in PMUserSettings.xml.
''' </summary>
<Collection("MainForm")>
Public Class DisplayTests

    ''' <summary>
    ''' The shared window fixture of the "MainForm" collection.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub FullScreen_HidesTheDetailSheet_AndDetailFullScreenGivesItTheWholeView()
        Dim f As MainForm = _fx.Form
        ' Full screen collapses the detail panel and hides Toolbar2.
        MainFormFixture.Click(f.BTNFullScreen)
        Assert.True(f.SplitContTop.Panel2Collapsed)
        Assert.False(f.Toolbar2.Visible)
        ' Detail full screen releases normal full screen and fixes the splitter. The detail panel
        ' then gets at least the view height of the current view mode.
        MainFormFixture.Click(f.BTNFullScreenDetail)
        Try
            Assert.False(f.BTNFullScreen.Pressed)
            Assert.False(f.SplitContTop.Panel2Collapsed)
            Assert.True(f.SplitContTop.IsSplitterFixed)
            Assert.True(f.SplitContTop.Panel2.Height >= MainModule.PMDesc.ViewHeight(MainModule.PMDesc.ViewMode))
        Finally
            ' A second click turns detail full screen off, which frees the splitter again.
            MainFormFixture.Click(f.BTNFullScreenDetail)
        End Try
        Assert.False(f.SplitContTop.IsSplitterFixed)
    End Sub

    Private Function GridValue(number As String, column As String) As Object
        Dim grid = _fx.Form.dgMain
        ' Takes the first grid row whose Lnumber matches. First throws when the project is not
        ' loaded.
        Return grid.GetDataRow(Enumerable.Range(0, grid.RowCount).First(Function(i) CStr(grid.GetDataRow(i)("Lnumber")) = number))(column)
    End Function

    <Fact>
    Public Sub DocumentColumns_ShowOneAtATime_WhatTheProjectHolds()
        Dim id As Integer = CInt(MainFormFixture.Query("SELECT id FROM projects WHERE number = 'P-0003'"))
        ' One document for P-0003, so both document columns have something to show.
        MainFormFixture.Query($"INSERT INTO embededdocuments (estimatenumber, filename, document_type) VALUES ({id}, 'plan.pdf', 5)")
        Dim f As MainForm = _fx.Form
        Try
            MainFormFixture.Click(f.MNUDisplayHasDocument)
            Assert.Equal("x", CStr(GridValue("P-0003", "HasDocument")))
            MainFormFixture.Click(f.MNUDisplayNumberOfDocuments)
            ' The two document columns exclude each other: turning one on releases the other and
            ' removes its column.
            Assert.False(f.MNUDisplayHasDocument.Pressed)
            Assert.Null(f.dgMain.Columns("HasDocument"))
            Assert.Equal(1, CInt(GridValue("P-0003", "NumberOfDocuments")))
        Finally
            If f.MNUDisplayNumberOfDocuments.Pressed Then MainFormFixture.Click(f.MNUDisplayNumberOfDocuments)
            MainFormFixture.Query("DELETE FROM embededdocuments WHERE filename = 'plan.pdf'")
        End Try
        ' Both options must be off again in the session settings after the test.
        Assert.False(MainModule.UserSettings.DisplayHasDocument OrElse MainModule.UserSettings.DisplayNumberOfDocuments)
    End Sub

    <Fact>
    Public Sub OneListOnly_HidesTheOpenList_WhenAnotherOpens()
        Dim f As MainForm = _fx.Form
        ' The first two controls of GrpLists whose Tag is a string; these are the list buttons.
        Dim buttons As Control() = f.GrpLists.Controls.Cast(Of Control).Where(Function(c) TypeOf c.Tag Is String).Take(2).ToArray()
        ' The test starts from the one-list-only option turned on.
        Assert.True(MainModule.UserSettings.DisplayOneListOnly)
        Try
            MainFormFixture.Click(buttons(0))
            Dim first As ListTable = Application.OpenForms.OfType(Of ListTable).Single(Function(lt) lt.Visible)
            MainFormFixture.Click(buttons(1))
            Assert.False(first.Visible)
            ' With the option off, opening another list leaves the first one shown.
            MainFormFixture.Click(f.MNUDisplayOneListOnly)
            MainFormFixture.Click(buttons(0))
            Assert.Equal(2, Application.OpenForms.OfType(Of ListTable).Count(Function(lt) lt.Visible))
        Finally
            If Not f.MNUDisplayOneListOnly.Pressed Then MainFormFixture.Click(f.MNUDisplayOneListOnly)
            ' ToList copies the forms first, so closing them does not change the collection being
            ' walked.
            For Each lt As ListTable In Application.OpenForms.OfType(Of ListTable).ToList()
                lt.CloseForm()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Refresh_KeepsTheColumnLayout_AndResetColumnsForgetsIt()
        Dim f As MainForm = _fx.Form
        ' The grid column is keyed by the alias taken from the column definition.
        Dim title As String = MainModule.PMDesc.PMcolumns("projects.title").SerieValueColumnAlias
        ' An unusual width, so the test can see whether the layout is kept or reset.
        f.dgMain.Columns(title).Width = 33
        ' Hidden columns have a VisibleIndex below zero, so only shown columns are listed, in
        ' screen order.
        Dim order As Func(Of String()) = Function() f.dgMain.Columns.Where(Function(c) c.VisibleIndex >= 0).OrderBy(Function(c) c.VisibleIndex).Select(Function(c) c.FieldName).ToArray()
        Dim shown As String() = order()
        MainFormFixture.Click(f.MNURefresh)
        Assert.Equal(33, f.dgMain.Columns(title).Width)
        ' The stored layout gives the columns back in the order they were shown.
        Assert.Equal(shown, order())
        MainFormFixture.Click(f.MNUResetDefaults)
        ' Resetting removes every stored column setting of the projects view.
        Assert.Empty(MainModule.UserSettings.ColumnSettings.Where(Function(s) s.ColumnName Like "projects.*"))
        Assert.Equal(MainModule.PMDesc.PMcolumns("projects.title").ColumnWidth, f.dgMain.Columns(title).Width)
    End Sub

    <Fact>
    Public Sub Options_AreKeptInTheProfile_OnDisconnect()
        Dim f As MainForm = _fx.Form
        ' Both options are toggled away from their state, so the profile must record the change.
        MainFormFixture.Click(f.MNUDisplayTooltips)
        MainFormFixture.Click(f.mnuCloseListOnSelectData)
        Try
            _fx.OpenBackstage()
            MainFormFixture.Click(f.BackstageViewButtonDisconnect)
            ' Read from disk, this shows that the disconnect saved the options.
            Dim stored As PMUserSettings = New PMApplication(MainFormFixture.AppName, False).UserSettings
            Assert.False(stored.DisplayTooltips)
            Assert.True(stored.CloseListOnSelectData)
        Finally
            ' An administrator's logon stays taken for 2 minutes after its last heartbeat.
            MainFormFixture.Query("UPDATE users SET last_batch = now() - interval '3 minutes' WHERE login = 'admin'")
            ' Connect returns True once the admin logon is free again.
            Assert.True(f.Connect())
            ' The second clicks restore both options for the tests that follow.
            MainFormFixture.Click(f.MNUDisplayTooltips)
            MainFormFixture.Click(f.mnuCloseListOnSelectData)
            _fx.NoFilter()
        End Try
    End Sub
End Class

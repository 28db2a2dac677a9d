Imports PM

''' <summary>
''' A new version of the displayed project.
''' </summary>
<Collection("MainForm")>
Public Class ProjectVersionTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub NewVersion_OfTheEnabledExcelEditor_OnceConfirmed_AddsAVersionOfTheProject()
        ' Offered with the Excel editor enabled.
        MainFormFixture.Query("UPDATE settings SET variablevalue = 1 WHERE variablename = 'UCC_ENABLED'")
        ' Init follows each change of UCC_ENABLED, here and in Finally, so the app runs on the
        ' value just written.
        MainModule.PMapp.Init()
        ' P-0001 is focused first so that the focus moves onto P-0002 whatever row held it before.
        _fx.Focus("P-0001")
        _fx.Focus("P-0002")
        ' Every version of a project shares its projectid; it is read as text so it can go into
        ' the count query at the end.
        Dim projectId As String = CStr(MainFormFixture.Query("SELECT projectid::text FROM projects WHERE number = 'P-0002'"))
        MainFormFixture.Messages.Clear()
        MainFormFixture.AnswerYes = True
        Try
            ' The Finally turns the setting off again even if the click throws, so later tests run
            ' with the editor disabled.
            MainFormFixture.Click(_fx.Form.MNUInsertProjectVersion)
        Finally
            MainFormFixture.AnswerYes = False
            MainFormFixture.Query("UPDATE settings SET variablevalue = 0 WHERE variablename = 'UCC_ENABLED'")
            MainModule.PMapp.Init()
        End Try
        Assert.Equal("Version B of project P-0002 created.", MainFormFixture.Messages.Last())
        ' The two rows are the version P-0002 had and the one just added.
        Assert.Equal(2L, CLng(MainFormFixture.Query($"SELECT count(*) FROM projects WHERE projectid::text = '{projectId}'")))
    End Sub

    <Fact>
    Public Sub Versions_ShowUnderTheirProject_WhileItsRowIsExpanded()
        ' A project with two versions: A, kept, and B, the active one.
        MainFormFixture.Query("INSERT INTO projects (number, title, isactive) VALUES ('P-0031', 'Harbour', 0); INSERT INTO projects (number, title, projectver, projectid) SELECT number, title, 1, projectid FROM projects WHERE number = 'P-0031'")
        Try
            ' No filter, so the project just inserted is in the grid.
            _fx.NoFilter()
            _fx.Focus("P-0031")
            Dim levels As TabControl = _fx.Form.GridControl1.Controls.OfType(Of TabControl).Single()
            Dim grid As DataGridView = _fx.Form.GridControl1.Controls.OfType(Of DataGridView).First()
            ' The press goes at x = 4 and the middle of the row: for a row at Y = 100 and 22 high,
            ' y = 100 + 11 = 111.
            Dim header As Drawing.Rectangle = grid.GetRowDisplayRectangle(_fx.Form.dgMain.FocusedRowHandle, False)
            Assert.False(levels.Visible)

            ' A press on the row's header expands it: both versions show in their level below; another collapses it.
            For Each expanded As Boolean In {True, False}
                ' OnMouseDown is protected, so it is called through reflection; the loop's order
                ' makes the first press expand and the second collapse.
                GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, 4, header.Y + header.Height \ 2, 0)})
                Assert.Equal(expanded, levels.Visible)
                If Not expanded Then Continue For
                Dim versions As DataGridView = levels.TabPages.Cast(Of TabPage).Single(Function(p) p.Text = Global.PM.My.Resources.ProjectVersionsGridName).Controls.OfType(Of DataGridView).Single()
                ' The letters are sorted, so the order of the rows in the level does not matter.
                Assert.Equal({"A", "B"}, versions.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(CType(r.DataBoundItem, DataRowView)("projectver_letter"))).OrderBy(Function(l) l).ToArray())
            Next
        Finally
            ' Removed and refreshed even on failure, so later tests see the grid without P-0031.
            MainFormFixture.Query("DELETE FROM projects WHERE number = 'P-0031'")
            MainFormFixture.Click(_fx.Form.MNURefresh)
        End Try
    End Sub
End Class

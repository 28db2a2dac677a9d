Imports System.Data.Common

''' <summary>
''' The jobs of the PM library, one test each, through PMApplication and its descriptor as the PM
''' program joins them.
''' </summary>
Public Class PMApplicationTests
    Implements IClassFixture(Of PMFixture)

    Private ReadOnly _fx As PMFixture
    Private ReadOnly _app As PMApplication
    Private ReadOnly _desc As PMDescriptor

    Public Sub New(fx As PMFixture)
        _fx = fx
        _app = fx.PMapp
        _desc = fx.PMapp.PMDescriptor
    End Sub

    Private Function NewProject(number As String, title As String) As Integer
        _desc.SetDefaultValues(PMDescriptor.ViewModeE.projects)
        _desc.GetBuiltInIDControl.AddValue(number, number)
        _desc.GetPMControldByName("TEXTBOX_TITLE").AddValue(title, title)
        _desc.SaveProject(True, -1, Date.Now, -1)
        Return _desc.CurrentProject.id
    End Function

    <Fact>
    Public Sub LogOn_checks_the_database_version_and_the_password()
        Assert.True(_app.CurrentUser.IsAuthenticated)
        Assert.True(_app.CurrentUser.IsAdmin)
        _fx.Scalar("UPDATE settings SET variablevalue = 3.5 WHERE variablename = 'PROMOPLUS_VERSION'")
        Try
            _app.Init()
            Assert.Throws(Of PMApplicationInvalidVersionException)(Sub() _app.LogOn("admin", "", PMUserType.Application))
        Finally
            _fx.Scalar("UPDATE settings SET variablevalue = 3.55 WHERE variablename = 'PROMOPLUS_VERSION'")
            _app.Init()
        End Try
        _app.LogOn("admin", "wrong", PMUserType.Application)
        Assert.False(_app.CurrentUser.IsAuthenticated)
        _app.LogOn("admin", "", PMUserType.Application)
        Assert.True(_app.CurrentUser.IsAuthenticated)
    End Sub

    <Fact>
    Public Sub Descriptor_reads_the_template()
        Assert.Equal(New String() {"BUILT_IN_ID", "BUILT_IN_USERGROUP", "TEXTBOX_TITLE", "COMBOLIST_STATUS", "TEXTBOX_CUSTOMER", "CALENDAR_START", "TEXTBOX_BUDGET", "TEXTBOX_FTITLE"},
                     _desc.PMcontrols.Values.Select(Function(c) c.ControlName).ToArray)
        Assert.Equal(PMColumnType.type_tablelink, _desc.PMcolumns("projects.customer").ColumnType)
        Assert.Equal("Closed", _desc.PMseries("COMBOLIST_STATUS")("CLOSED"))
        Assert.True(_desc.PMtables("users").IsInternalTable)
        Assert.Null(_desc.ValidateTemplate())
    End Sub

    <Fact>
    Public Sub Project_is_saved_loaded_and_deleted()
        Dim id As Integer = NewProject("P-0001", "First project")
        Assert.Equal("First project", _fx.Scalar("SELECT title FROM projects WHERE id = " & id))

        _desc.DisplayProject(id)
        Assert.Equal("First project", _desc.GetPMControldByName("TEXTBOX_TITLE").Value)
        Assert.Equal("P-0001", _desc.CurrentProject.number)
        _desc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Renamed", "Renamed")
        _desc.SaveProject(False, id, _desc.CurrentProject.lastchgdate, -1)
        Assert.Equal("Renamed", _fx.Scalar("SELECT title FROM projects WHERE id = " & id))
        ' a save from a stale copy is refused
        Assert.Throws(Of ProjectChangedException)(Sub() _desc.SaveProject(False, id, New Date(2000, 1, 1), -1))

        _desc.DeleteProject(_desc.CurrentProject)
        Assert.Null(_fx.Scalar("SELECT id FROM projects WHERE id = " & id))
    End Sub
End Class

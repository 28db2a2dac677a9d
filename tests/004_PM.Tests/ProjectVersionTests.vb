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
        MainModule.PMapp.Init()
        _fx.Focus("P-0001")
        _fx.Focus("P-0002")
        Dim projectId As String = CStr(MainFormFixture.Query("SELECT projectid::text FROM projects WHERE number = 'P-0002'"))
        MainFormFixture.Messages.Clear()
        MainFormFixture.AnswerYes = True
        Try
            MainFormFixture.Click(_fx.Form.MNUInsertProjectVersion)
        Finally
            MainFormFixture.AnswerYes = False
            MainFormFixture.Query("UPDATE settings SET variablevalue = 0 WHERE variablename = 'UCC_ENABLED'")
            MainModule.PMapp.Init()
        End Try
        Assert.Equal("Version B of project P-0002 created.", MainFormFixture.Messages.Last())
        Assert.Equal(2L, CLng(MainFormFixture.Query($"SELECT count(*) FROM projects WHERE projectid::text = '{projectId}'")))
    End Sub
End Class

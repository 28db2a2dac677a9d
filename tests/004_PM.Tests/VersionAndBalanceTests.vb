Imports PM

''' <summary>
''' A new version of the displayed project, and the balance of the selected projects.
''' </summary>
<Collection("MainForm")>
Public Class VersionAndBalanceTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub NewVersion_OnceConfirmed_AddsAVersionOfTheProject()
        _fx.Focus("P-0002")
        Dim projectId As String = CStr(MainFormFixture.Query("SELECT projectid::text FROM projects WHERE number = 'P-0002'"))
        MainFormFixture.Messages.Clear()
        MainFormFixture.AnswerYes = True
        Try
            MainFormFixture.Click(_fx.Form.MNUInsertProjectVersion)
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        Assert.Equal("Version B of project P-0002 created.", MainFormFixture.Messages.Last())
        Assert.Equal(2L, CLng(MainFormFixture.Query($"SELECT count(*) FROM projects WHERE projectid::text = '{projectId}'")))
    End Sub

    Private Shared Function BalanceNumbers() As String()
        Dim bd As SpreadsheetGear.IWorksheet = MainModule.cfgWBook.Worksheets("Balance_Data")
        Return Enumerable.Range(3, 10).Select(Function(r) CStr(bd.Cells(r, 0).Value)).Where(Function(n) n <> "").OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub Balance_WithNoRowSelected_PastesEveryLoadedProject_WithItsBudget()
        MainFormFixture.Query("UPDATE projects SET budget = 250 WHERE number = 'P-0001'")
        MainFormFixture.Click(_fx.Form.btnNoFilter)
        MainFormFixture.Click(_fx.Form.MNUBilans)
        _fx.Pump(500)
        Try
            Dim bd As SpreadsheetGear.IWorksheet = MainModule.cfgWBook.Worksheets("Balance_Data")
            Dim numbers = Enumerable.Range(3, _fx.Form.dgMain.RowCount + 1).Select(Function(r) CStr(bd.Cells(r, 0).Value)).ToList()
            Assert.Equal(_fx.Form.dgMain.RowCount, numbers.Where(Function(n) n <> "").Count())
            Assert.Equal(250.0, CDbl(bd.Cells(3 + numbers.IndexOf("P-0001"), 2).Value))
        Finally
            MainFormFixture.Click(_fx.Form.MNUProjets)
        End Try
    End Sub
End Class

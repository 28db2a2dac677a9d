Imports System.Reflection
Imports PM
Imports SpreadsheetGear
Imports UCCService

''' <summary>
''' The Excel editor (009) opened by the main window's button on the focused project, with the
''' editor enabled in the settings and its pieces deployed in the profile as a customer does.
''' </summary>
<Collection("MainForm")>
Public Class ExcelEditorButtonTests

    ''' <summary>
    ''' The fixture that xUnit passes to the constructor; its form, database and message log carry
    ''' over from one test to the next, which is why the test undoes what it changes in Finally.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test, so ShowConnected runs before every test of the
    ''' class.
    ''' </summary>
    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' A master workbook with the sheets and names that the editor reads.
    ''' </summary>
    Private Shared Sub MakeMaster(fileName As String, ParamArray sheets() As String)
        ' A new workbook already holds one sheet, so that sheet is renamed to the first name and
        ' each further name is added. The list must contain "Settings", or the writes below fail.
        Dim wbk As IWorkbook = Factory.GetWorkbook()
        wbk.Worksheets(0).Name = sheets(0)
        For i As Integer = 1 To sheets.Length - 1
            wbk.Worksheets.Add().Name = sheets(i)
        Next
        ' Only Status gets a value ("In Progress"); BU_Name and BU_ID point at the empty cells B2
        ' and B3.
        wbk.Worksheets("Settings").Range("B1").Value = "In Progress"
        wbk.Names.Add("Status", "=Settings!$B$1")
        wbk.Names.Add("BU_Name", "=Settings!$B$2")
        wbk.Names.Add("BU_ID", "=Settings!$B$3")
        ' Saved as OpenXML, which matches the .xlsx names passed by the test.
        wbk.SaveAs(fileName, FileFormat.OpenXMLWorkbook)
        wbk.Close()
    End Sub

    ''' <summary>
    ''' Reads an instance property by name, public or not, and casts it to T. An unknown name makes
    ''' GetProperty return Nothing, so the call throws rather than returning a default.
    ''' </summary>
    Private Shared Function Member(Of T)(editor As Excel_Editor, name As String) As T
        Return CType(GetType(Excel_Editor).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(editor), T)
    End Function

    <Fact>
    Public Sub ExcelEditorButton_OpensTheEditor_OnTheBUsOfTheProject()
        ' Setup order: deploy the DLL into the profile's bin folder, write both master workbooks,
        ' add the BU row, switch the setting on, then call Init. Finally switches the setting off
        ' and calls Init again.
        Dim app As PMApplication = MainModule.PMapp
        Dim dir As String = app.GetPMappDirectory()
        Directory.CreateDirectory(dir & "\bin")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Customize_Excel_Editor.dll"), dir & "\bin\Customize_Excel_Editor.dll", True)
        MakeMaster(dir & "\Master_CALCULATION.xlsx", "Conso_UCC", "Settings", "Organisation")
        MakeMaster(dir & "\Master_INPUT.xlsx", "UCC", "Settings", "Risk", "Cash-Out")
        MainFormFixture.Query("INSERT INTO eucc_bu (bu_code, bu_name) VALUES ('LD', 'Lead branch')")
        Dim lead As Integer = CInt(MainFormFixture.Query("SELECT id FROM eucc_bu WHERE bu_code = 'LD'"))
        MainFormFixture.Query("UPDATE settings SET variablevalue = 1 WHERE variablename = 'UCC_ENABLED'")
        app.Init()
        ' Starts empty, so the DELETE in Finally matches no project if the test fails before Apply
        ' saves one.
        Dim number As String = ""
        Try
            ' A new project led by a BU that takes part in its BU tree, saved by Apply.
            Dim desc As PMDescriptor = MainModule.PMDesc
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(_fx.Form.btnAdd)
            desc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Bridge works", "Bridge works")
            ' The control names are read from defined names of the descriptor's workbook. AddValue
            ' takes the stored code (the BU id) first and the shown text second.
            desc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(desc.Workbook, "EUCC_PROJECT_LEADBU", ""))).AddValue(lead, "LD")
            desc.GetPMControldByName(CStr(ProMoPlus.Common.CommonUtility.GetWorkbookDefinedName(desc.Workbook, "EUCC_TREEVIEW_BU", ""))).AddValue(lead & ";0", "Lead branch")
            MainFormFixture.Click(_fx.Form.btnApply)
            ' Empty means Apply raised no message, so the project was saved.
            Assert.Empty(MainFormFixture.Messages)
            number = _fx.Form.CurrentProjectNumber
            ' Clearing the filter puts the new project in the grid so that it can be focused.
            _fx.NoFilter()
            _fx.Focus(number)
            Assert.True(_fx.Form.BTNEUCC.Enabled)

            ' Filled inside the callback. If the callback never runs it stays Nothing, and
            ' Assert.NotEmpty fails.
            Dim branches As String() = Nothing
            ModalWindow.WhileOpen(Of Excel_Editor)(Sub() MainFormFixture.Click(_fx.Form.BTNEUCC),
                Sub(editor)
                    ' Polls for up to 30 seconds until Timer1 has stopped and SplitContainer1 is
                    ' shown. DoEvents lets the editor's timer and loading run on this thread, and
                    ' Sleep keeps the loop from spinning.
                    Dim until As Date = Date.Now.AddSeconds(30)
                    While (Member(Of Timer)(editor, "Timer1").Enabled OrElse Not Member(Of SplitContainer)(editor, "SplitContainer1").Visible) AndAlso Date.Now < until
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    End While
                    ' Find with True searches every level of the tree for nodes whose key is "LD";
                    ' their texts are kept.
                    branches = Member(Of TreeView)(editor, "TreeView1").Nodes.Find("LD", True).Select(Function(n) n.Text).ToArray()
                    ' Closing through the Quit menu ends the modal window, so WhileOpen can
                    ' return.
                    Member(Of ToolStripMenuItem)(editor, "QuitToolStripMenuItem").PerformClick()
                End Sub)
            Assert.NotEmpty(branches)
        Finally
            ' Apply is still enabled only while the project is being edited; the edit is then left
            ' with the confirmation answered Yes.
            If _fx.Form.btnApply.Enabled Then MainFormFixture.AnswerYes = True : MainFormFixture.Click(_fx.Form.btnEdit) : MainFormFixture.AnswerYes = False
            MainFormFixture.Query("UPDATE settings SET variablevalue = 0 WHERE variablename = 'UCC_ENABLED'")
            app.Init()
            ' Three statements in one query, using the id and number captured earlier. If number
            ' is still empty, the project DELETE removes nothing.
            MainFormFixture.Query($"DELETE FROM list_relations WHERE lid = {lead}; DELETE FROM projects WHERE number = '{number}'; DELETE FROM eucc_bu WHERE id = {lead}")
            _fx.NoFilter()
        End Try
    End Sub
End Class

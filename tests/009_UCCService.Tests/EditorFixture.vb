Imports Npgsql
Imports SpreadsheetGear

''' <summary>
''' A PM profile (PMappUnitTest009) on its own PostgreSQL database (pm_009_test on 127.0.0.1, pm/pm,
''' made by the job CreateSQLFile from 005's scripts), with the customer's pieces of the Excel editor
''' deployed as a customer does: the example library as bin\Customize_Excel_Editor.dll and the master
''' workbooks. One project with two BUs, B1 and B2.
''' </summary>
Public Class EditorFixture
    Implements IDisposable

    Public Const AppName As String = "UnitTest009"
    Public Const Database As String = "pm_009_test"
    Public ReadOnly PMapp As PMApplication
    Public ReadOnly View As MyWorkbookView
    Public ReadOnly ProjectID As Integer
    Public ReadOnly BUs As New List(Of ProMoPlus_API.BUOrganisation)

    Public Sub New()
        PMApplication.InitProMoPlus("pm-test-master-password", "pm-test-workbook-password")
        ' Mono's file dialogs open on the desktop folder and refuse to work without one
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        If PMApplication.PMappExists(AppName) Then PMApplication.DeletePMapp(AppName)
        PMApplication.CreatePMApp(AppName)
        Dim dir As String = PMApplication.GetPMappDirectory(AppName)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TEMPLATE.xlsx"), dir & "\TEMPLATE.xlsx")
        Directory.CreateDirectory(dir & "\bin")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Customize_Excel_Editor.dll"), dir & "\bin\Customize_Excel_Editor.dll")
        MakeMaster(dir & "\Master_CALCULATION.xlsx", "Conso_UCC", "B6", "Settings", "Organisation", "Conso_UCC")
        ' The master input workbook is test data written by openpyxl (inline strings, a fill without pattern type),
        ' as a deployer's masters come from other tools: the same sheets and names, GLV_Rate, the name Missing
        ' (=NA()) that UCC!C6 asks ISNA() of, and the input cell UCC!C3.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Master_INPUT.xlsx"), dir & "\Master_INPUT.xlsx")
        PMapp = New PMApplication(AppName, False)
        With PMapp.AppSettings
            .ConnectionConfig_IsDefault = False
            .ConnectionConfig.DatabaseType = EProvider.PgSQL
            .ConnectionConfig.Remote_Address = Crypto.EncryptData("127.0.0.1")
            .ConnectionConfig.Remote_Database = Crypto.EncryptData(Database)
            .ConnectionConfig.Remote_Login = Crypto.EncryptData("pm")
            .ConnectionConfig.Remote_Password = Crypto.EncryptData("pm")
            .ConnectionConfig.Remote_Replicate = True
        End With
        PMapp.SaveAppSettings()
        PMapp.InitializePMDescriptor(False)
        PMapp.CreateSQLFile()
        Execute("postgres", "DROP DATABASE IF EXISTS " & Database)
        Execute("postgres", "CREATE DATABASE " & Database)
        Execute(Database, File.ReadAllText(PMapp.GetPMappDirectory() & "\PMCreateDatabaseScript_PgSQL.sql"))
        View = New MyWorkbookView
        PMapp.PMDescriptor.InitializePMWorkbookView(View)
        PMapp.Init()
        PMapp.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
        PMapp.PMDescriptor.PostInitializePM()

        Dim desc As PMDescriptor = PMapp.PMDescriptor
        desc.SetDefaultValues(PMDescriptor.ViewModeE.projects)
        desc.GetBuiltInIDControl.AddValue("P-0009", "P-0009")
        desc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Excel editor", "Excel editor")
        desc.SaveProject(True, -1, Date.Now, -1)
        ProjectID = desc.CurrentProject.id
        Execute(Database, "INSERT INTO eucc_projects (pid, calculationworkbook, status) SELECT @p0, ''::bytea, 0 WHERE NOT EXISTS (SELECT * FROM eucc_projects WHERE pid = @p0)", ProjectID)
        For Each code As String In {"B1", "B2"}
            Execute(Database, "INSERT INTO eucc_bu (bu_code, bu_name) VALUES (@p0, @p1)", code, "Branch " & code)
            Dim buID As Integer = CInt(Scalar("SELECT id FROM eucc_bu WHERE bu_code = @p0", code))
            Execute(Database, "INSERT INTO eucc_projects_bu (bu_id, pid) VALUES (@p0, @p1); INSERT INTO list_relations (source, pid, lid) VALUES ('eucc_bu', @p1, @p0)", buID, ProjectID)
            Dim bu As New ProMoPlus_API.BUOrganisation
            Using cm As LorsaTro.Data.ConnectionManager = PMapp.ConMgr
                cm.OpenConnection()
                UCC.FillBUOrganization(cm, bu, buID, -1)
            End Using
            BUs.Add(bu)
        Next
    End Sub

    ''' <summary>
    ''' A master workbook with the sheets the editor reads, the names Status, BU_Name, BU_ID on
    ''' Settings, an estimate's global variable GLV_Rate and one input (unlocked) cell.
    ''' </summary>
    Private Shared Sub MakeMaster(fileName As String, inputSheet As String, inputCell As String, ParamArray sheets() As String)
        Dim wbk As IWorkbook = Factory.GetWorkbook()
        wbk.Worksheets(0).Name = sheets(0)
        For i As Integer = 1 To sheets.Length - 1
            wbk.Worksheets.Add().Name = sheets(i)
        Next
        wbk.Worksheets("Settings").Range("B1").Value = "In Progress"
        wbk.Names.Add("Status", "=Settings!$B$1")
        wbk.Names.Add("BU_Name", "=Settings!$B$2")
        wbk.Names.Add("BU_ID", "=Settings!$B$3")
        wbk.Names.Add("GLV_Rate", "=0")
        wbk.Worksheets(inputSheet).Range(inputCell).Locked = False
        wbk.SaveAs(fileName, FileFormat.OpenXMLWorkbook)
        wbk.Close()
    End Sub

    Public Sub Execute(db As String, sql As String, ParamArray values() As Object)
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=pm;Password=pm;Database=" & db)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=pm;Password=pm;Database=" & Database)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PMapp.Close()
        View.Dispose()
        PMApplication.DeletePMapp(AppName)
        NpgsqlConnection.ClearAllPools()
        Execute("postgres", "DROP DATABASE IF EXISTS " & Database)
    End Sub
End Class

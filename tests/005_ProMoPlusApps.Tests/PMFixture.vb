Imports Npgsql

''' <summary>
''' One PM profile (PMappUnitTest005) on the PostgreSQL test database (127.0.0.1, pm/pm, pm_test),
''' joined up as the PM program does: InitProMoPlus, the profile, the descriptor from the shipped
''' template, the database made from the shipped scripts (CreateSQLFile), Init and the logon.
''' </summary>
Public Class PMFixture
    Implements IDisposable

    Public Const AppName As String = "UnitTest005"
    Public ReadOnly PMapp As PMApplication
    Public ReadOnly View As MyWorkbookView

    Public Sub New()
        PMApplication.InitProMoPlus("pm-test-master-password", "pm-test-workbook-password")
        If PMApplication.PMappExists(AppName) Then PMApplication.DeletePMapp(AppName)
        PMApplication.CreatePMApp(AppName)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TEMPLATE.xlsx"), PMApplication.GetPMappDirectory(AppName) & "\TEMPLATE.xlsx")
        PMapp = New PMApplication(AppName, False)
        With PMapp.AppSettings
            .ConnectionConfig_IsDefault = False
            .ConnectionConfig.DatabaseType = EProvider.PgSQL
            .ConnectionConfig.Remote_Address = Crypto.EncryptData("127.0.0.1")
            .ConnectionConfig.Remote_Database = Crypto.EncryptData("pm_test")
            .ConnectionConfig.Remote_Login = Crypto.EncryptData("pm")
            .ConnectionConfig.Remote_Password = Crypto.EncryptData("pm")
            .ConnectionConfig.Remote_Replicate = True
        End With
        PMapp.SaveAppSettings()
        PMapp.InitializePMDescriptor(False)
        CreateDatabase()
        View = New MyWorkbookView
        PMapp.PMDescriptor.InitializePMWorkbookView(View)
        PMapp.Init()
        PMapp.LogOn("admin", Crypto.EncryptData(""), PMUserType.Application)
        PMapp.PMDescriptor.PostInitializePM()
    End Sub

    ''' <summary>
    ''' The PM database from the script that CreateSQLFile writes from the shipped templates.
    ''' </summary>
    Private Sub CreateDatabase()
        PMapp.CreateSQLFile()
        Dim script As String = File.ReadAllText(PMapp.GetPMappDirectory() & "\PMCreateDatabaseScript_PgSQL.sql")
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=pm;Password=pm;Database=pm_test")
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP SCHEMA public CASCADE; DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA public;", cn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand(script, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Scalar(sql As String) As Object
        Return PMapp.ConMgr.ExecuteScalar(sql)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        PMapp.Close()
        View.Dispose()
        PMApplication.DeletePMapp(AppName)
    End Sub
End Class

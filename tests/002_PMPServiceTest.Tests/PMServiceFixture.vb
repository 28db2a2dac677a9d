Imports System.Xml.Serialization
Imports Npgsql

''' <summary>
''' A PM database with project change tracking and the Excel Editor (pm_002_test on 127.0.0.1,
''' pm/pm, made from 005's PostgreSQL scripts), the SMTP stand-in, and a service settings file that
''' points at both.
''' </summary>
Public Class PMServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' The name is joined straight into the DROP and CREATE statements and the connection string,
    ''' so it must stay a plain PostgreSQL identifier.
    ''' </summary>
    Public Const Database As String = "pm_002_test"
    ''' <summary>
    ''' The server is created with port 0, and the settings below take its port from Port, so mail
    ''' goes wherever this server reports it listens.
    ''' </summary>
    Public ReadOnly Smtp As New SmtpServer.MailServer(0)
    ''' <summary>
    ''' Both files sit in the temp folder and are deleted in Dispose; the fixture never writes the
    ''' users workbook, only the tests that import users do.
    ''' </summary>
    Public ReadOnly SettingsFile As String = Path.Combine(Path.GetTempPath(), "PMPServiceTests.xml")
    Public ReadOnly UsersFile As String = Path.Combine(Path.GetTempPath(), "PMPServiceTestsUsers.xlsx")

    Public Sub New()
        Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CreatePMdatabase")
        ' The project-table template's numbered placeholders are filled with the table name, the
        ' status column on its own and with its status_ischanged flag, the column list, empty
        ' slots and a final 1; the resulting SQL is passed to the database script as its last
        ' format argument.
        Dim projects As String = String.Format(File.ReadAllText(Path.Combine(dir, "PMCreateProjectTableTemplate_PgSQL.sql")), "projects",
            "status nvarchar(20) NOT NULL DEFAULT 'OPEN'", "", "status nvarchar(20) NOT NULL DEFAULT 'OPEN', status_ischanged bit NOT NULL DEFAULT 0",
            "status, status_ischanged", "", "", "", 1)
        ' The @ tokens are replaced with literal values before formatting: change tracking and the
        ' Excel editor are switched on, and both passwords become empty SQL strings.
        Dim script As String = File.ReadAllText(Path.Combine(dir, "PMCreateDatabaseAndTablesTemplate_PgSQL.sql")).Replace("@USE_UTC_TIMES", "0").
            Replace("@UCC_ENABLED", "1").Replace("@UCC_PSW", "''").Replace("@ADMIN_PSW", "''").Replace("@CHANGE_TRACKING_ENABLED", "1").Replace("@HideQDVEstimateButtons", "0")
        ' These run against the postgres database because PostgreSQL cannot drop or create the
        ' database a session is connected to; dropping first clears what an earlier run left
        ' behind.
        Execute("postgres", "DROP DATABASE IF EXISTS " & Database)
        Execute("postgres", "CREATE DATABASE " & Database)
        Execute(Database, String.Format(script, Database, "pm", "'pm'", Date.Now, "", projects))
        ' The tests rely on these rows: the login used as project owner and last changer, and one
        ' BU.
        Execute(Database, "INSERT INTO users (username, login, email) VALUES ('John Doe', 'jdoe', 'jdoe@example.com'); INSERT INTO eucc_bu (bu_code) VALUES ('BU1')")

        Dim settings As New PMServiceSettings With {.PMappName = "PMPServiceTests", .PMAdminEmail = "admin@example.com",
            .ConnectionConfig = New ProMoPlus.Common.PMConfig With {.DatabaseType = LorsaTro.Data.EProvider.PgSQL, .Remote_Address = "127.0.0.1", .Remote_Database = Database, .Remote_Login = "pm", .Remote_Password = "pm"},
            .EmailConfig = New PMEmailConfig With {.Server = "127.0.0.1", .Port = Smtp.Port}, .PMUsersImportFileName = UsersFile}
        ' No domain here: the computer's own directory, which holds nobody.
        settings.DomainSettings.ContextType = DirectoryServices.AccountManagement.ContextType.Machine
        ' A status change on a project mails the owner and copies the last changer; an Excel
        ' editor change mails the owner only when the new value is 2.
        settings.PMActions.Add(New PMAction With {.Type = PMService.ProjectChange, .ColumnName = "status", .MessageID = "STATUS", .SendTo = "[whoown]", .SendCC = "[lastchguser]"})
        settings.PMActions.Add(New PMAction With {.Type = PMService.ExcelEditorChange, .Value = "2", .MessageID = "WORKBOOK", .SendTo = "[whoown]"})
        ' Actions find their message through MessageID, and the bracketed tokens are replaced with
        ' column values, as in "Project P-1: status WON".
        settings.PMMessages.Add(New PMMessage With {.ID = "STATUS", .Subject = "Project [number]: status [status]", .Body = "Changed by [lastchguser]."})
        settings.PMMessages.Add(New PMMessage With {.ID = "WORKBOOK", .Subject = "Project [number]: workbook [bu_code] status [workbook_status]"})
        Using writer As New StreamWriter(SettingsFile)
            Dim xs As New XmlSerializer(GetType(PMServiceSettings))
            xs.Serialize(writer, settings)
        End Using
        ' The file name is shared by every PMService instance, so it must be set before any
        ' service calls Init.
        PMService.SettingsFileName = SettingsFile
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

    Public Sub Dispose() Implements IDisposable.Dispose
        Smtp.Dispose()
        ' Pooled connections would keep sessions open on the test database, and PostgreSQL refuses
        ' to drop a database that still has sessions.
        NpgsqlConnection.ClearAllPools()
        Execute("postgres", "DROP DATABASE IF EXISTS " & Database)
        File.Delete(SettingsFile)
        File.Delete(UsersFile)
    End Sub
End Class

Imports Npgsql
Imports PM

''' <summary>
''' The start of ProMo+ as My/MyApplication.vb joins it, on a PM profile (PMappUnitTest004) whose
''' settings point at the PostgreSQL test database (127.0.0.1, pm/pm, pm_test), made from the
''' shipped scripts, with three projects and the remembered logon of the administrator.
''' </summary>
<CollectionDefinition("MainForm")>
Public Class MainFormCollection
    Implements ICollectionFixture(Of MainFormFixture)
End Class

Public Class MainFormFixture
    Implements IDisposable

    Public Const AppName As String = "UnitTest004"
    Public Const AdminPassword As String = "pm-admin"
    Public ReadOnly Form As MainForm
    Private ReadOnly _closer As New Timer With {.Interval = 200}

    Public Sub New()
        ' Message boxes are answered, so that a refused step shows and the test goes on.
        AddHandler _closer.Tick, Sub() CloseMessageBoxes()
        _closer.Start()

        ' MyApplication_Startup: the program's passwords, the profile, the splash screen.
        PMApplication.InitProMoPlus(Global.PM.My.MySettings.Default.MCP, Global.PM.My.MySettings.Default.MWP)
        If PMApplication.PMappExists(AppName) Then PMApplication.DeletePMapp(AppName)
        PMApplication.CreatePMApp(AppName)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TEMPLATE.xlsx"), PMApplication.GetPMappDirectory(AppName) & "\TEMPLATE.xlsx")
        WriteProfileSettings()
        CreateDatabase()

        Global.PM.My.MyProject.Forms.About.Show()
        MainModule.PMapp = New PMApplication(AppName, Global.PM.My.MySettings.Default.DOMAIN_ENABLED)
        If File.Exists(MainModule.PMapp.TemplateFileName) Then MainModule.PMapp.InitializePMDescriptor(False)
        BeforeStart?.Invoke()
        ' OnCreateMainForm
        Form = New MainForm()
    End Sub

    ''' <summary>
    ''' Runs on the new profile and database just before the main window is made.
    ''' </summary>
    Public Shared BeforeStart As Action

    Private Shared Sub WriteProfileSettings()
        Dim app As New PMApplication(AppName, False)
        With app.AppSettings
            .ConnectionConfig_IsDefault = False
            For Each cfg As ProMoPlus.Common.PMConfig In {.ConnectionConfig, .LicensingConfig}
                cfg.DatabaseType = EProvider.PgSQL
                cfg.Remote_Address = Crypto.EncryptData("127.0.0.1")
                cfg.Remote_Database = Crypto.EncryptData("pm_test")
                cfg.Remote_Login = Crypto.EncryptData("pm")
                cfg.Remote_Password = Crypto.EncryptData("pm")
                cfg.Remote_Replicate = True
            Next
        End With
        With app.UserSettings
            .ConnectRemember = True
            .ConnectLogin = "admin"
            .ConnectPassword = Crypto.EncryptData(AdminPassword)
            .UserType = PMUserType.Application
            .WhatsNewRead = True
        End With
        app.SaveAppSettings()
        app.SaveUserSettings()
        app.InitializePMDescriptor(False)
        app.CreateSQLFile()
    End Sub

    Private Shared Sub CreateDatabase()
        Dim script As String = File.ReadAllText(PMApplication.GetPMappDirectory(AppName) & "\PMCreateDatabaseScript_PgSQL.sql")
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=pm;Password=pm;Database=pm_test")
            cn.Open()
            For Each sql As String In {"DROP SCHEMA public CASCADE; DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA public;", script,
                                       $"UPDATE users SET password = '{Crypto.EncryptData(AdminPassword)}' WHERE login = 'admin';",
                                       "INSERT INTO projects (number, title) VALUES ('P-0001', 'Bridge'), ('P-0002', 'School'), ('P-0003', 'Office');"}
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The texts of the message boxes answered, in order.
    ''' </summary>
    Public Shared ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' A question is answered Yes instead of being closed.
    ''' </summary>
    Public Shared AnswerYes As Boolean
    ''' <summary>
    ''' The text typed into an input box, which is then confirmed.
    ''' </summary>
    Public Shared InputText As String
    ''' <summary>
    ''' The texts typed into the next input boxes, one each, in order.
    ''' </summary>
    Public Shared ReadOnly InputTexts As New Queue(Of String)

    ''' <summary>
    ''' The message boxes answered. Mono keeps each one after it closes, owned by the window it showed
    ''' over; left to the finaliser, it lays that window out again once their fonts are freed (GDI+
    ''' InvalidParameter), and the finalisation of the test domain times out.
    ''' </summary>
    Private Shared ReadOnly Answered As New HashSet(Of System.Windows.Forms.Form)

    Private Shared Sub CloseMessageBoxes()
        If InputText Is Nothing AndAlso InputTexts.Count > 0 Then InputText = InputTexts.Dequeue()
        For Each f As System.Windows.Forms.Form In Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
            Dim box As TextBox = f.Controls.OfType(Of TextBox).FirstOrDefault()
            If InputText IsNot Nothing AndAlso box IsNot Nothing AndAlso f.AcceptButton IsNot Nothing Then
                box.Text = InputText
                InputText = Nothing
                f.AcceptButton.PerformClick()
            End If
            If Not f.GetType.FullName.Contains("MessageBox") Then Continue For
            Answered.Add(f)
            Messages.Add(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)))
            Dim yes As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
            If AnswerYes AndAlso yes IsNot Nothing Then yes.PerformClick() Else f.Close()
        Next
    End Sub

    ''' <summary>
    ''' Lets the window run its queued events (Shown, timers) for the given time.
    ''' </summary>
    Public Sub Pump(milliseconds As Integer)
        Dim until As Date = Date.Now.AddMilliseconds(milliseconds)
        While Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Shows the window once, connected with the remembered logon.
    ''' </summary>
    Public Sub ShowConnected()
        If Form.Visible Then Exit Sub
        Form.Show()
        Pump(3000)
        DetailHeightAtStart = Form.SplitContTop.Panel2.Height
        LoadedAtStart = Enumerable.Range(0, Form.dgMain.RowCount).Select(Function(i) CStr(Form.dgMain.GetDataRow(i)("Lnumber"))).OrderBy(Function(n) n).ToArray()
    End Sub

    ''' <summary>
    ''' The numbers of the projects that the grid showed once connected.
    ''' </summary>
    Public LoadedAtStart As String()
    Public DetailHeightAtStart As Integer

    Public Shared Function Query(sql As String) As Object
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=pm;Password=pm;Database=pm_test"), cmd As New NpgsqlCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Focuses the grid row of a project, as a click on it does.
    ''' </summary>
    Public Sub Focus(number As String)
        Assert.True(MainModule.SelectRowByNumber(Form.dgMain, number))
        Pump(200)
    End Sub

    ''' <summary>
    ''' A click as the user gives it, whether the control is shown or not.
    ''' </summary>
    Public Shared Sub Click(ctl As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ctl, {EventArgs.Empty})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _closer.Stop()
        For Each box As System.Windows.Forms.Form In Answered
            box.Dispose()
        Next
        Answered.Clear()
        Form.Close()
        Form.Dispose()
        PMApplication.DeletePMapp(AppName)
    End Sub
End Class

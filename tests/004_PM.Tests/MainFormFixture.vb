Imports Npgsql
Imports PM

''' <summary>
''' The start of ProMo+ as My/MyApplication.vb joins it, on a PM profile (PMappUnitTest004) made as
''' a new user makes it: the administration dialog's Add and its Connect dialog (PostgreSQL,
''' 127.0.0.1, pm_test, pm/pm), the shipped template, the SQL file, which makes the database; three
''' projects; the first Connect logs on through the log-on dialog and remembers it.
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
        MakeProfile()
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

    ''' <summary>
    ''' The administration dialog (PMapps with editing, as 005's PMAdmin example starts it): Add,
    ''' the Connect dialog's OK, the template chosen, the SQL file created.
    ''' </summary>
    Private Shared Sub MakeProfile()
        Dim admin As New PMapps(False, True, True)
        AnswerYes = True
        Try
            admin.Show()
            Dim connect = Sub(dlg As SyviTia.Apps.Connect)
                              Dim box = Function(name As String) dlg.Controls.Find(name, True).Single()
                              box("txtPMappName").Text = AppName
                              Click(box("rbUseMySettings"))
                              CType(box("cmbDbType"), ComboBox).SelectedIndex = EProvider.PgSQL
                              For Each field As String() In {({"server", "127.0.0.1"}), ({"BaseName", "pm_test"}), ({"login", "pm"}), ({"password", "pm"}),
                                                             ({"txtLicensingServer", "127.0.0.1"}), ({"txtLicensingDBName", "pm_test"}), ({"txtLicensingUserName", "pm"}), ({"txtLicensingPassword", "pm"})}
                                  box(field(0)).Text = field(1)
                              Next
                              Click(box("okbutton"))
                          End Sub
            ModalWindow.WhileOpen(Of SyviTia.Apps.Connect)(
                Sub() ModalWindow.ChooseFile(Sub() Click(admin.Controls.Find("btnAdd", True).Single()), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TEMPLATE.xlsx")),
                connect)
        Finally
            AnswerYes = False
            ' The message boxes answered over the dialog go with it (see Answered).
            For Each box As System.Windows.Forms.Form In Answered
                box.Dispose()
            Next
            Answered.Clear()
            admin.Close()
            admin.Dispose()
        End Try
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
        ModalWindow.WhileOpen(Of Logme)(Sub()
                                           Form.Show()
                                           Pump(3000)
                                       End Sub,
                                       Sub(dlg)
                                           dlg.txtLogin.Text = "admin"
                                           dlg.txtPassword.Text = AdminPassword
                                           dlg.chkAutoLogin.Checked = True
                                           Click(dlg.btOpen)
                                       End Sub)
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
    ''' Every project loaded, as the filters view's No filter loads them, back in the projects view.
    ''' </summary>
    Public Sub NoFilter()
        Click(Form.MNUFilters)
        Click(Form.btnNoFilter)
        Click(Form.MNUProjets)
    End Sub

    ''' <summary>
    ''' Types a value into a text cell of the project sheet: a click on the cell, the text, Enter.
    ''' </summary>
    Public Sub TypeIntoSheet(controlName As String, text As String)
        Dim sheet As MyWorkbookView = Form.SplitContTop.Panel2.Controls.OfType(Of MyWorkbookView).Single()
        MainModule.PMDesc.GetPMControldByName(controlName).Cell.Select()
        ListCategoryTests.Raise(sheet, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim box As TextBox = sheet.Controls.OfType(Of TextBox).Last()
        box.Text = text
        ListCategoryTests.Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Return))
    End Sub

    ''' <summary>
    ''' The backstage opened, as the ribbon's File tab opens it.
    ''' </summary>
    Public Sub OpenBackstage()
        Form.ToolBar1.BackstageViewVisible = True
    End Sub

    ''' <summary>
    ''' A click as the user gives it, on a control the user can reach: shown and enabled.
    ''' </summary>
    Public Shared Sub Click(ctl As Control)
        Assert.True(ctl.Visible, ctl.Name & " is hidden.")
        Assert.True(ctl.Enabled, ctl.Name & " is disabled.")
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

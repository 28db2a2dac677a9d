Imports PM

''' <summary>
''' The backstage: disconnect, connection settings and connect, the languages, the help pages,
''' the licence code request and the update options.
''' </summary>
<Collection("MainForm")>
Public Class BackstageTests

    ''' <summary>
    ''' The fixture that every test class in the "MainForm" collection shares, so all these tests
    ''' drive the same main window. Each test must leave that window connected again for the tests
    ''' that follow.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs before each one. ShowConnected puts
    ''' the shared window back in its connected state.
    ''' </summary>
    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' A control of the window that the designer keeps private.
    ''' </summary>
    Private Function Ctl(name As String) As Control
        ' The backstage is opened before the lookup, so the caller can click the returned control
        ' straight away.
        _fx.OpenBackstage()
        ' The property is looked up by name among instance members of either visibility. With an
        ' unknown name, GetProperty returns Nothing and the call throws a NullReferenceException.
        ' The cast fails if the value is not a Control.
        Return CType(GetType(MainForm).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(_fx.Form), Control)
    End Function

    ''' <summary>
    ''' ModalWindow.WhileOpen, then disposes the dialog.
    ''' </summary>
    Friend Shared Sub OnDialog(Of T As Form)(open As Action, steps As Action(Of T))
        ' The callback sets this variable so the Finally block can reach the dialog even when a
        ' step throws. If the dialog never opens, it stays Nothing and nothing is disposed.
        Dim shown As T = Nothing
        Try
            ' The form is recorded before steps runs, so a failing assertion inside steps still
            ' ends in the Dispose below.
            ModalWindow.WhileOpen(Of T)(open, Sub(f)
                                                  shown = f
                                                  steps(f)
                                              End Sub)
        Finally
            ' The program leaves the closed dialog to the garbage collector: it is disposed here, while its owner still is not.
            shown?.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' After the click, the window must be logged out: no authenticated user, the home tab
    ''' disabled, the grid unbound, and Connect enabled. Every caller ends with ConnectLater or a
    ''' reconnect, because the window is shared.
    ''' </summary>
    Private Sub Disconnect()
        _fx.OpenBackstage()
        MainFormFixture.Click(_fx.Form.BackstageViewButtonDisconnect)
        Assert.False(MainModule.CurrentUser.IsAuthenticated)
        Assert.False(_fx.Form.HomeTab.Enabled)
        Assert.Null(_fx.Form.GridControl1.DataSource)
        Assert.True(_fx.Form.BackstageViewButtonConnect.Enabled)
    End Sub

    ''' <summary>
    ''' Connects again once the last heartbeat of the login is older than 2 minutes.
    ''' </summary>
    Private Sub ConnectLater()
        ' Clearing the heartbeat for all users lets the login connect at once. The refusal test
        ' shows that a fresh last_batch makes the logon count as still in use.
        MainFormFixture.Query("UPDATE users SET last_batch = NULL")
        _fx.OpenBackstage()
        MainFormFixture.Click(_fx.Form.BackstageViewButtonConnect)
        Assert.True(MainModule.CurrentUser.IsAuthenticated)
        Assert.True(_fx.Form.HomeTab.Enabled)
        ' At least three rows are expected: the projects P-0001 to P-0003 that the tests of this
        ' collection work on.
        Assert.True(_fx.Form.dgMain.RowCount >= 3)
    End Sub

    <Fact>
    Public Sub Disconnect_ConnectionSettings_Connect_UsesTheSavedSettings()
        Disconnect()
        ' The manager is kept so the test can show that accepting the dialog builds a new one
        ' instead of reusing it.
        Dim before As ConnectionManager = MainModule.MasterConMgr
        _fx.OpenBackstage()
        ' The Settings button opens the Connect dialog. Ticking auto-connect and accepting saves
        ' the connection settings to the profile.
        OnDialog(Of SyviTia.Apps.Connect)(Sub() MainFormFixture.Click(_fx.Form.BackstageViewButtonSettings),
                                          Sub(dlg)
                                              CType(dlg.Controls.Find("chkAutoConnect", True).Single(), CheckBox).Checked = True
                                              dlg.AcceptButton.PerformClick()
                                          End Sub)
        Try
            ' Saved in the profile, and the connection is made anew from it.
            Assert.True(New PMApplication(MainFormFixture.AppName, False).AppSettings.ConnectionConfig.Remote_AutoLoad)
            Assert.NotSame(before, MainModule.MasterConMgr)
            ' The address is stored encrypted. Once decrypted, it must be the local address of the
            ' test database.
            Assert.Equal("127.0.0.1", Crypto.DecryptData(MainModule.PMapp.AppSettings.ConnectionConfig.Remote_Address))
        Finally
            ' Reconnecting in Finally leaves the shared window connected even when an assertion
            ' above fails.
            ConnectLater()
        End Try
    End Sub

    <Fact>
    Public Sub Connect_ThroughTheLogOnDialog_RemembersTheLogonWhenAsked()
        Disconnect()
        ' With remember off, the Connect button shows the log-on dialog instead of reusing a saved
        ' logon.
        MainModule.UserSettings.ConnectRemember = False
        MainFormFixture.Query("UPDATE users SET last_batch = NULL")
        Try
            _fx.OpenBackstage()
            OnDialog(Of Logme)(Sub() MainFormFixture.Click(_fx.Form.BackstageViewButtonConnect),
                               Sub(dlg)
                                   ' The login field starts empty, because no logon is remembered.
                                   Assert.Equal("", dlg.txtLogin.Text)
                                   dlg.txtLogin.Text = "admin"
                                   dlg.txtPassword.Text = MainFormFixture.AdminPassword
                                   dlg.chkAutoLogin.Checked = True
                                   dlg.btOpen.PerformClick()
                               End Sub)
            Assert.True(MainModule.CurrentUser.IsAuthenticated)
            Assert.True(_fx.Form.HomeTab.Enabled)
            ' Ticking the dialog's auto-login box turns ConnectRemember back on for the session.
            Assert.True(MainModule.UserSettings.ConnectRemember)
        Finally
            ' ConnectLater clicks Connect without handling a dialog, so it relies on remember
            ' being True.
            MainModule.UserSettings.ConnectRemember = True
            ' Reconnects only when the dialog did not log in, so the window is not connected
            ' twice.
            If Not MainModule.CurrentUser.IsAuthenticated Then ConnectLater()
        End Try
    End Sub

    <Fact>
    Public Sub Connect_ThroughTheLogOnDialog_WithoutRemember_SavesNoPassword()
        Disconnect()
        MainModule.UserSettings.ConnectRemember = False
        MainFormFixture.Query("UPDATE users SET last_batch = NULL")
        Try
            _fx.OpenBackstage()
            OnDialog(Of Logme)(Sub() MainFormFixture.Click(_fx.Form.BackstageViewButtonConnect),
                               Sub(dlg)
                                   dlg.txtLogin.Text = "admin"
                                   dlg.txtPassword.Text = MainFormFixture.AdminPassword
                                   ' Left unchecked, so ConnectRemember stays False for the rest
                                   ' of this session.
                                   dlg.chkAutoLogin.Checked = False
                                   dlg.btOpen.PerformClick()
                               End Sub)
            Assert.True(MainModule.CurrentUser.IsAuthenticated)
            ' A later save of the settings in the session, here by a template language.
            MainFormFixture.Click(Ctl("ButtonTLFrench"))
            ' A fresh PMApplication reads the profile from disk, so this checks what the save
            ' wrote, not the in-memory settings.
            Assert.Null(New PMApplication(MainFormFixture.AppName, False).UserSettings.ConnectPassword)
        Finally
            ' Switching the template language back saves the settings a second time.
            MainFormFixture.Click(Ctl("ButtonTLEnglish"))
            MainModule.UserSettings.ConnectRemember = True
            ' Saving with remember on restores the stored profile that the other tests start from.
            MainModule.PMapp.SaveUserSettings()
            If Not MainModule.CurrentUser.IsAuthenticated Then ConnectLater()
        End Try
    End Sub

    <Fact>
    Public Sub Connect_WithTheAdministratorLoginUsedInTheLast2Minutes_IsRefused()
        Disconnect()
        Try
            ' The heartbeat of the session just left.
            MainFormFixture.Query("UPDATE users SET last_batch = localtimestamp WHERE login = 'admin'")
            ' Cleared so that Last() is the message from this connect attempt.
            MainFormFixture.Messages.Clear()
            _fx.OpenBackstage()
            MainFormFixture.Click(_fx.Form.BackstageViewButtonConnect)
            Assert.Equal("The user 'admin' is already connected.", MainFormFixture.Messages.Last())
            ' The refused connect leaves the window in its disconnected state.
            Assert.False(MainModule.CurrentUser.IsAuthenticated)
            Assert.False(_fx.Form.HomeTab.Enabled)
        Finally
            ConnectLater()
        End Try
    End Sub

    <Fact>
    Public Sub Languages_AreSavedForTheNextStart()
        MainFormFixture.Messages.Clear()
        Try
            ' The restart message shows the interface language is applied only at the next start.
            ' The choice itself is saved at once.
            MainFormFixture.Click(Ctl("ButtonILFrench"))
            Assert.Equal("ProMo+ must restart to apply the change.", MainFormFixture.Messages.Last())
            ' The interface language also sets the template language.
            Dim saved As PMUserSettings = New PMApplication(MainFormFixture.AppName, False).UserSettings
            Assert.Equal("fr-FR", saved.Language)
            Assert.Equal("fr", saved.PMappLanguage)
            ' The interface language buttons work as a group: pressing French releases English.
            Assert.False(CType(Ctl("ButtonILEnglish"), Elegant.Ui.ToggleButton).Pressed)

            ' The template language alone.
            MainFormFixture.Click(Ctl("ButtonTLSpanish"))
            saved = New PMApplication(MainFormFixture.AppName, False).UserSettings
            Assert.Equal("fr-FR", saved.Language)
            Assert.Equal("sp", saved.PMappLanguage)
            ' Spanish labels are the template's third language column, after English and French.
            Assert.Equal(2, MainModule.PMDesc.GetLanguageNo())
            Assert.False(CType(Ctl("ButtonTLFrench"), Elegant.Ui.ToggleButton).Pressed)
        Finally
            ' Going back to English also resets the template language, since the interface
            ' language sets both.
            MainFormFixture.Click(Ctl("ButtonILEnglish"))
        End Try
        Assert.Equal("en-US", New PMApplication(MainFormFixture.AppName, False).UserSettings.Language)
    End Sub

    <Fact>
    Public Sub CompanyHelp_WithoutItsDocument_SaysWhereItIsLookedFor()
        MainFormFixture.Messages.Clear()
        MainFormFixture.Click(Ctl("ButtonHelpPageMyHelp"))
        ' The message ends with the program directory where the company document is looked for.
        Assert.StartsWith("Pm user documentation not exists " & MainModule.PMapp.GetPMappDirectory(), MainFormFixture.Messages.Last())
    End Sub

    <Fact>
    Public Sub HelpPageButtons_OpenTheAddressesOfTheSettings()
        ' A unique folder per run, so lines left by an earlier run cannot count.
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pm-help-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim opened As String = IO.Path.Combine(dir, "opened.txt")
        ' The two arrays are paired by index: the address of buttons(i) is stored in settings(i).
        Dim buttons = {"ContactUs", "Bug", "Meeting", "ShareScreen"}
        Dim settings = {"ContactUsAddress", "BugReportAddress", "MeetingAddress", "ShareScreenAddress"}
        Try
            For i = 0 To 3
                ' Each address is a script that notes its button when it is opened.
                Dim script As String = IO.Path.Combine(dir, buttons(i) & ".sh")
                ' Each script appends its own button name to one shared file. The >> append lets
                ' all four scripts write there without overwriting each other.
                IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo " & buttons(i) & " >> '" & opened & "'" & vbLf)
                ' Waiting for chmod ensures the execute bit is set before the button tries to
                ' start the script.
                Process.Start("chmod", "+x '" & script & "'").WaitForExit()
                ' The setting is assigned before the click, so the button opens the script written
                ' just above.
                PM.My.MySettings.Default.Item(settings(i)) = script
                MainFormFixture.Click(Ctl("ButtonHelpPage" & buttons(i)))
            Next
            ' The scripts run as separate processes and may finish later. The loop polls every 100
            ' ms, for up to 20 seconds, until four lines are present.
            Dim deadline As Date = Date.Now.AddSeconds(20)
            While Date.Now < deadline AndAlso (Not IO.File.Exists(opened) OrElse IO.File.ReadAllLines(opened).Length < 4)
                Threading.Thread.Sleep(100)
            End While
            ' Both sides are sorted because the scripts can finish in any order.
            Assert.Equal(buttons.OrderBy(Function(b) b), IO.File.ReadAllLines(opened).OrderBy(Function(b) b))
        Finally
            For Each name In settings
                ' Clears each address so later tests do not start these scripts.
                PM.My.MySettings.Default.Item(name) = ""
            Next
        End Try
    End Sub

    <Fact>
    Public Sub LicenceCode_ThatIsNotValid_IsRefusedAndNotWritten()
        ' Cleared so that Last() is the message from the write attempt.
        MainFormFixture.Messages.Clear()
        OnDialog(Of CodeRequest)(Sub() MainFormFixture.Click(Ctl("ButtonRequestCode")),
                                 Sub(dlg)
                                     ' The licensing database's name, and an id for it.
                                     Assert.Equal("pm_test", dlg.txtDBName.Text)
                                     Assert.Equal(36, dlg.txtDBID.Text.Length)
                                     ' Writing is disabled until the required fields are filled
                                     ' in.
                                     Assert.False(dlg.btnWriteCode.Enabled)
                                     dlg.txtCompany.Text = "Test company"
                                     dlg.txtRequestorName.Text = "Tester"
                                     dlg.txtRequestorTel.Text = "0123"
                                     dlg.txtRequestorEmail.Text = "tester@example.invalid"
                                     dlg.txtMaxNoOfUsers.Text = "5"
                                     dlg.txtCode.Text = "123456789012345678906789"
                                     ' With the company, requestor, user count and code filled in,
                                     ' the write button becomes enabled.
                                     Assert.True(dlg.btnWriteCode.Enabled)
                                     dlg.btnWriteCode.PerformClick()
                                 End Sub)
        Assert.Equal("The code is not valid.", MainFormFixture.Messages.Last())
        ' No PMCODE setting exists afterwards, so the refused code was not stored.
        Assert.Equal(0L, CLng(MainFormFixture.Query("SELECT count(*) FROM settings WHERE variablename LIKE 'PMCODE%'")))
    End Sub

    <Fact>
    Public Sub UpdateNow_StartsTheUpdaterInItsWindowMode()
        ' Mono names a program it runs after itself: the updater is found by its command line.
        Dim commandLine As Func(Of Process, String) = Function(p) If(IO.File.Exists("/proc/" & p.Id & "/cmdline"), IO.File.ReadAllText("/proc/" & p.Id & "/cmdline"), "")
        ' The process ids taken before the click mean only a process started by the click can
        ' match.
        Dim before As List(Of Integer) = Process.GetProcesses().Select(Function(p) p.Id).ToList()
        MainFormFixture.Click(Ctl("ButtonUpdateNow01"))
        ' Gives the updater three seconds to start before the process list is read again.
        Threading.Thread.Sleep(3000)
        Dim started As Process = Process.GetProcesses().FirstOrDefault(Function(p) Not before.Contains(p.Id) AndAlso commandLine(p).Contains("CheckUpdatesPM.exe"))
        Assert.NotNull(started)
        Try
            ' Still running: it found its own libraries beside it.
            Assert.False(started.HasExited)
            ' In cmdline, arguments are separated and ended by NUL characters. The updater's last
            ' three arguments must therefore be /9, /EN-US and /UI.
            Assert.EndsWith("/9" & vbNullChar & "/EN-US" & vbNullChar & "/UI" & vbNullChar, commandLine(started))
        Finally
            ' Killed in Finally so the updater does not outlive the test.
            started.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateOption_IsStoredWhereTheNextStartReadsIt()
        Dim found As Boolean
        ' The stored value is kept so the Finally block can put it back.
        Dim previous As Object = CommonUtility.AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateStatus", found)
        Try
            ' There are four update options, so the valid indexes run from 0 to 3.
            Assert.Equal(4, _fx.Form.ComboBoxUpdate.Items.Count)
            ' Changing SelectedIndex writes the registry at once; no separate save is involved.
            _fx.Form.ComboBoxUpdate.SelectedIndex = 2
            Assert.Equal(2, CInt(CommonUtility.AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateStatus", found)))
            _fx.Form.ComboBoxUpdate.SelectedIndex = 0
            Assert.Equal(0, CInt(CommonUtility.AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateStatus", found)))
        Finally
            ' When no value was stored before, index 3 is restored.
            _fx.Form.ComboBoxUpdate.SelectedIndex = If(previous Is Nothing, 3, CInt(previous))
        End Try
    End Sub
End Class

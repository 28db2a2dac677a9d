' A Windows Forms test harness that drives a PMService instance and logs what it does. Init
' creates and initialises the service, subscribes to its notification events, fills the email
' settings controls and builds a timer. Start then runs a first scan, and the timer keeps calling
' Execute at the chosen interval. Every service event and each scan result is appended to a rich
' text box, with colours marking success, failure, warnings and admin mail. The email controls
' show and edit the service's EmailConfig and can send one test message; most handlers show
' exceptions in a message box.
Imports System.Globalization
Imports ProMoPlus.Common
Imports ProMoPlusMonitor
Imports LorsaTro.Common
Public Class PMPServiceForm

    ''' <summary>
    ''' Assigned in btnInit_Click. The scan, email and checkbox handlers use it without a Nothing
    ''' check, so Init must have run first.
    ''' </summary>
    Private _PMService As PMService
    ''' <summary>
    ''' Created in Init but not started there. The first timer_Tick call, made from btnStart, starts
    ''' it in its Finally block.
    ''' </summary>
    Private _timer As Timer

    Private Sub btnInit_Click(sender As Object, e As EventArgs) Handles btnInit.Click
        Try
            Cursor = Cursors.WaitCursor
            _PMService = New PMService
            _PMService.Init

            Dim db = _PMService.ConnectionConfig.Remote_Database

            ' The next three events are attached through the class name, so they are shared
            ' events, while PMEmailSent and PMUsersImport belong to this instance. Init disables
            ' itself below, so each handler is attached only once.
            AddHandler _PMService.PMEmailSent, AddressOf PMService_PMEmailSent
            AddHandler PMService.NTUserNotFound, AddressOf PMService_NTUserNotFound
            AddHandler PMService.NTUserEmailAddressNotFound, AddressOf PMService_NTUserEmailAddressNotFound
            AddHandler PMService.MissingEmailAddress, AddressOf PMService_MissingEmailAddress
            AddHandler _PMService.PMUsersImport, AddressOf PMService_PMUsersImport

            DisplayEmailSettings()

            ' Warns only when neither tracking feature is installed, naming the database from the
            ' connection config.
            If Not _PMService.ProjectHistoryInstalled AndAlso Not _PMService.ExcelEditorHistoryInstalled Then
                MessageBox.Show(String.Format(My.Resources.PMPServiceNotInstalled, db), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            _timer = New Timer
            ' The spinner is in seconds and Interval is in milliseconds, so 30 becomes 30000. The
            ' spinner is disabled below, so the interval stays fixed after Init.
            _timer.Interval = nupInterval.Value * 1000
            AddHandler _timer.Tick, AddressOf timer_Tick

            btnInit.Enabled = False
            btnStart.Enabled = True
            nupInterval.Enabled = False
            gbEmailSettings.Enabled = True
            gbTestMail.Enabled = True
            chkDoNotSendEmails.Enabled = True

            ' {0} is the line break, {6} and {7} are the remote address and database, and the rest
            ' are service settings and counts.
            AppendText(rtbOutput, Color.Blue, String.Format("ProMo+ database: {6} - {7}{0}Settings file name: {1}{0}PMWorkingDirectory: {2}{0}PMScanningPeriod (sec): {3}, Count of PM actions: {4}{0}, Count of PM messages: {5}{0}", vbCrLf, PMService.SettingsFileName, _PMService.PMWorkingDirectory, nupInterval.Value, _PMService.PMActions.Count, _PMService.PMMessages.Count, _PMService.ConnectionConfig.Remote_Address, db))

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' Runs even when Init threw partway, so the checkboxes still show the install flags of
            ' any service object that was created.
            If _PMService IsNot Nothing Then
                chkProjectTrackingInstalled.Checked = _PMService.ProjectHistoryInstalled
                chkEETrackingInstalled.Checked = _PMService.ExcelEditorHistoryInstalled
            End If
            Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub btnClearLabel_Click(sender As Object, e As EventArgs) Handles btnClearLabel.Click
        rtbOutput.Clear()
    End Sub
    ''' <summary>
    ''' Stops the timer while Execute runs so ticks cannot overlap, and Finally restarts it even
    ''' after a failed scan. btnStart also calls it directly with Nothing arguments.
    ''' </summary>
    Private Sub timer_Tick(sender As Object, e As EventArgs)
        Try
            ' Static keeps the last seen LastChangeDate between calls. A changed date prints a new
            ' timestamped line, and an unchanged one adds a dot, so idle scans show as a row of
            ' dots.
            Static lastChangeDate As Date = #01/01/1900#
            Cursor = Cursors.WaitCursor
            _timer.Stop()

            _PMService.Execute()

            Dim CurrentChangeDate = _PMService.LastChangeDate

            If lastChangeDate <> CurrentChangeDate Then
                lastChangeDate = CurrentChangeDate
                AppendText(rtbOutput, Color.Blue, vbCrLf & lastChangeDate.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture))
            Else
                AppendText(rtbOutput, Color.Blue, ".")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            _timer.Start()
            Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Replaces Nothing lists with empty ones so String.Join cannot fail. Admin mail subjects are
    ''' shown in IndianRed. DoEvents lets the box repaint between messages while a scan is still
    ''' running.
    ''' </summary>
    Private Sub PMService_PMEmailSent(type As String, sendTo As List(Of String), sendCC As List(Of String), subject As String, body As String, success As Boolean, isAdminEmail As Boolean)
        Try
            If sendTo Is Nothing Then sendTo = New List(Of String)
            If sendCC Is Nothing Then sendCC = New List(Of String)
            Dim subjectColor As Color
            subjectColor = If(isAdminEmail, Color.IndianRed, Color.Blue)
            AppendText(rtbOutput, Color.Black, vbCrLf & String.Format("Type: {0}, To: {1}, CC: {2}, IsAdminEmail: {3}", type, String.Join(",", sendTo), String.Join(",", sendCC), isAdminEmail))
            AppendText(rtbOutput, subjectColor, vbCrLf & String.Format("Subject: {0}", subject))
            AppendText(rtbOutput, Color.Black, vbCrLf & String.Format("Message: {0}", body))
            Dim outputColor As Color = If(success, Color.Green, Color.Red)
            AppendText(rtbOutput, outputColor, vbCrLf & String.Format("Success: {0}", success))
            AppendText(rtbOutput, Color.Blue, vbCrLf & "**********")
            Application.DoEvents()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub PMService_NTUserNotFound(login As String)
        AppendText(rtbOutput, Color.Orange, vbCrLf & String.Format("PM/NT user '{0}' not found in PM/AD, no email sent.", login))
    End Sub
    Private Sub PMService_NTUserEmailAddressNotFound(login As String)
        AppendText(rtbOutput, Color.Orange, vbCrLf & String.Format("Email address of PM/NT user '{0}' not available in PM/AD, no email sent.", login))
    End Sub
    Private Sub PMService_MissingEmailAddress(formula As String)
        AppendText(rtbOutput, Color.Orange, vbCrLf & String.Format("Missing Email address '{0}'.", formula))
    End Sub

    Private Sub btnEncryptPsw_Click(sender As Object, e As EventArgs) Handles btnEncryptPsw.Click
        Dim psw = InputBox("Your password:", "Password")
        ' InputBox returns an empty string on Cancel, which leaves the box empty instead of
        ' encrypting nothing.
        txtEncPsw.Text = If(String.IsNullOrEmpty(psw), "", LorsaTro.Common.Crypto.EncryptData(psw))
    End Sub
    Private Sub btnSendMail_Click(sender As Object, e As EventArgs) Handles btnSendMail.Click
        Try
            Cursor = Cursors.WaitCursor
            ' The password box holds plain text, so it is encrypted here to match the stored form.
            ' The same address list is used as the recipients, and its first entry is passed as
            ' the final argument.
            Dim sent = EmailService.SendEmail(New PMEmailConfig With {.UserName = txtUserName.Text, .Password = LorsaTro.Common.Crypto.EncryptData(txtPsw.Text), .Server = txtServerName.Text, .Port = txtPortNo.Text, .StartTLS = chkStartTLS.Checked},
                                              _PMService.GetEmailAddressList(txtTo.Text),
                                              Nothing,
                                              txtSubject.Text,
                                              "Hello at " & Date.Now,
                                              _PMService.GetEmailAddressList(txtTo.Text)(0))
            If sent Then
                MessageBox.Show("Email sent succesfully.")
            Else
                MessageBox.Show("Email failed - see log file for details.")
                ' Opens the service's working directory, which the message points to for the log.
                LorsaTro.Common.CommonUtility.TryOpenDirectory(_PMService.PMWorkingDirectory)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If _PMService IsNot Nothing Then
                _PMService.Dispose()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Try
            btnStart.Enabled = False
            btnClearLabel.Enabled = True
            ' Runs the first scan at once. timer_Tick's Finally then starts the timer, so no
            ' separate Start call is needed.
            timer_Tick(Nothing, Nothing) 'run first scan immediately
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub DisplayEmailSettings()
        Try
            txtUserName.Text = _PMService.EmailConfig.UserName
            txtServerName.Text = _PMService.EmailConfig.Server
            ' The config keeps the password encrypted; it is decrypted for display, and
            ' btnChangeEmail encrypts it again. Filling these boxes raises TextChanged, which
            ' enables btnChangeEmail.
            txtPsw.Text = LorsaTro.Common.Crypto.DecryptData(_PMService.EmailConfig.Password)
            txtPortNo.Text = _PMService.EmailConfig.Port
            chkStartTLS.Checked = _PMService.EmailConfig.StartTLS

            If _PMService.ProjectHistoryInstalled AndAlso _PMService.PMActions.Count > 0 Then
                ' The two-argument If gives "N/A" only when the first admin address is Nothing.
                ' The box is filled only when project history is installed and actions exist.
                txtTo.Text = If(_PMService.GetEmailAddressList(_PMService.PMAdminEmail)(0), "N/A")
            End If

            Exit Sub
        Catch ex As Exception
            MessageBox.Show("DisplayEmailSettings: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves all four boxes. Any edit marks the settings as changed.
    ''' </summary>
    Private Sub txtUserName_TextChanged(sender As Object, e As EventArgs) Handles txtPsw.TextChanged, txtPortNo.TextChanged, txtUserName.TextChanged, txtServerName.TextChanged
        btnChangeEmail.Enabled = True
    End Sub
    Private Sub btnChangeEmail_Click(sender As Object, e As EventArgs) Handles btnChangeEmail.Click
        Try
            ' Writes straight into the service's EmailConfig object, with the password encrypted
            ' as DisplayEmailSettings expects.
            _PMService.EmailConfig.UserName = txtUserName.Text
            _PMService.EmailConfig.Password = LorsaTro.Common.Crypto.EncryptData(txtPsw.Text)
            _PMService.EmailConfig.Server = txtServerName.Text
            _PMService.EmailConfig.Port = txtPortNo.Text
            _PMService.EmailConfig.StartTLS = chkStartTLS.Checked
            btnChangeEmail.Enabled = False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub chkStartTLS_CheckedChanged(sender As Object, e As EventArgs) Handles chkStartTLS.CheckedChanged
        btnChangeEmail.Enabled = True
    End Sub

    Private Sub chkWrapText_CheckedChanged(sender As Object, e As EventArgs) Handles chkWrapText.CheckedChanged
        rtbOutput.WordWrap = chkWrapText.Checked
    End Sub

    ''' <summary>
    ''' Notes where the new text starts, appends it, then selects just that range to colour it and
    ''' collapses the selection. A lone "." skips the colouring step.
    ''' </summary>
    Private Sub AppendText(box As RichTextBox, color As Color, text As String)
        Dim start As Integer = box.TextLength
        box.AppendText(text)
        If text <> "." Then
            Dim [end] As Integer = box.TextLength
            box.Select(start, [end] - start)
            box.SelectionColor = color
            box.SelectionLength = 0
        End If
    End Sub

    Private Sub chkDoNotSendEmails_CheckedChanged(sender As Object, e As EventArgs) Handles chkDoNotSendEmails.CheckedChanged
        ' The checkbox is inverted, so checking it turns SendEmails off.
        _PMService.SendEmails = Not chkDoNotSendEmails.Checked
    End Sub

    Private Sub MNUDomainSettings_Click(sender As Object, e As EventArgs) Handles MNUDomainSettings.Click
        Try
            ' Loads and saves domain settings through shared methods and the settings file, so
            ' this menu works before Init. Settings are saved only when the dialog returns OK.
            Dim dlgDomainSettings As New LorsaTro.Common.DomainSettingsDialog(PMService.GetDomainSettings(PMService.SettingsFileName), False)
            If dlgDomainSettings.ShowDialog = Windows.Forms.DialogResult.OK Then
                Cursor = Cursors.WaitCursor
                ProMoPlusMonitor.PMService.SaveDomainSettings(dlgDomainSettings.DomainSettings, PMService.SettingsFileName)
                MessageBox.Show(My.Resources.TemplateUpdateSuccessful, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True, "")
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub PMService_PMUsersImport(importedUsersCount As Integer, NTusersNotFound As String)
        ' Prints "0" when the list of NT users not found is Nothing or empty.
        AppendText(rtbOutput, Color.Black, vbCrLf & String.Format("Number of imported PM Users = {0}, NT users NOT found: {1}", importedUsersCount, If(String.IsNullOrEmpty(NTusersNotFound), "0", NTusersNotFound)))
    End Sub
End Class

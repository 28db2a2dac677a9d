' Stands in for the ProMo+ service so it can be run and watched from a form. Init creates and
' initializes a PMService, hooks its email and AD-lookup events to handlers that write colored
' lines into rtbOutput, and loads its email settings into the edit fields. If either kind of
' history tracking is installed, a timer is built; Start runs the first scan directly, and each
' tick stops the timer, calls Execute, then restarts it. Edited email settings reach the service's
' EmailConfig only through the apply button, while the test mail builds its own config from the
' fields. Closing the form disposes the service.
Imports LorsaTro.Common
Imports ProMoPlusMonitor

''' <summary>
''' Simulates ProMo+ service.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Created by Init; every other handler reads it, so they depend on Init having run first.
    ''' </summary>
    Private _PMService As PMService
    ''' <summary>
    ''' Built only when a tracking feature is installed; its interval is fixed at Init, after which
    ''' the interval spin box is disabled.
    ''' </summary>
    Private _timer As Timer

    ''' <summary>
    ''' Initialize PMService manager object
    ''' </summary>
    Private Sub btnInit_Click(sender As Object, e As EventArgs) Handles btnInit.Click
        Try
            _PMService = New PMService()
            _PMService.Init()

            AddHandler _PMService.PMEmailSent, AddressOf PMService_PMEmailSent
            ' These two events are attached through the class name, so they are Shared events of
            ' PMService rather than events of this instance.
            AddHandler PMService.NTUserNotFound, AddressOf PMService_NTUserNotFound
            AddHandler PMService.NTUserEmailAddressNotFound, AddressOf PMService_NTUserEmailAddressNotFound

            DisplayEmailSettings()

            ' With neither tracking feature installed there is nothing to poll, so the run
            ' controls stay disabled and only a warning is shown.
            If _PMService.ProjectHistoryInstalled OrElse _PMService.ExcelEditorHistoryInstalled Then
                _timer = New Timer()
                ' The spin box holds seconds and the timer needs milliseconds, so 30 becomes 30000
                ' and 2.5 becomes 2500.
                _timer.Interval = Convert.ToInt32(nupInterval.Value * 1000)
                AddHandler _timer.Tick, AddressOf timer_Tick

                btnInit.Enabled = False
                btnStart.Enabled = True
                nupInterval.Enabled = False
                gbEmailSettings.Enabled = True
                gbTestMail.Enabled = True
                chkDoNotSendEmails.Enabled = True


                ' {0} is the line break and {6}/{7} put the remote address and database first; the
                ' scanning period printed is the spin box value, not a value read from the
                ' service.
                Me.AppendText(rtbOutput, Color.Blue, _
                String.Format("ProMo+ database: {6} - {7}{0}" & _
                              "Settings file name: {1}{0}" & _
                              "PMWorkingDirectory: {2}{0}" & _
                              "PMScanningPeriod (sec): {3}, Count of PM actions: {4}{0}, " & _
                              "Count of PM messages: {5}{0}", _
                              ControlChars.NewLine, _
                              _PMService.SettingsFileName, _
                              _PMService.PMWorkingDirectory, _
                              nupInterval.Value, _
                              _PMService.PMActions.Count, _
                              _PMService.PMMessages.Count, _
                              _PMService.ConnectionConfig.Remote_Address, _
                              _PMService.ConnectionConfig.Remote_Database))

            Else
                MessageBox.Show("Project change tracking and also Excel Editor workbook status change tracking is not installed.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' Finally runs even after an exception, so the checkboxes show what Init detected even
            ' when a later step failed.
            If (_PMService IsNot Nothing) Then
                chkProjectTrackingInstalled.Checked = _PMService.ProjectHistoryInstalled
                chkEETrackingInstalled.Checked = _PMService.ExcelEditorHistoryInstalled
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clear label
    ''' </summary>
    Private Sub btnClearLabel_Click(sender As Object, e As EventArgs) Handles btnClearLabel.Click
        rtbOutput.Clear()
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs)
        Try
            ' Last time data change check start.
            Static _lastChangeDate As New DateTime(1900, 1, 1)

            ' The Static date survives between ticks and starts at 1900-01-01, so the first scan
            ' prints a timestamp unless the service reports that exact date.
            Me.Cursor = Cursors.WaitCursor
            ' Stopping before Execute and restarting in Finally makes the interval count from the
            ' end of the previous scan, and a failing scan does not end polling.
            _timer.Stop()
            _PMService.Execute()

            Dim lastChangeDate = _PMService.LastChangeDate
            ' A changed date starts a new line with a timestamp; an unchanged one adds a dot, so a
            ' row of dots marks idle scans.
            If (_lastChangeDate <> lastChangeDate) Then
                _lastChangeDate = lastChangeDate
                ' Invariant culture keeps the separators in this ISO-style, millisecond timestamp
                ' the same on every locale.
                AppendText(rtbOutput, Color.Blue, ControlChars.NewLine & _lastChangeDate.ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture))
            Else
                AppendText(rtbOutput, Color.Blue, ".")
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            _timer.Start()
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Email has been sent, display data
    ''' </summary>
    Private Sub PMService_PMEmailSent(type As String, sendTo As List(Of String), sendCC As List(Of String), subject As String, body As String, success As Boolean, isAdminEmail As Boolean)
        Try
            ' String.Join throws on a null list, so missing recipient lists are replaced with
            ' empty ones and print as nothing.
            If (sendTo Is Nothing) Then
                sendTo = New List(Of String)()
            End If

            If (sendCC Is Nothing) Then
                sendCC = New List(Of String)()
            End If

            ' Admin emails get their subject line in IndianRed instead of blue.
            Dim textColor = If(isAdminEmail, Color.IndianRed, Color.Blue)
            Me.AppendText(rtbOutput, Color.Black, ControlChars.NewLine & _
                            String.Format("Type: {0}, To: {1}, CC: {2}, IsAdminEmail: {3}", _
                                          type, _
                                          String.Join(",", sendTo), _
                                          String.Join(",", sendCC), _
                                          isAdminEmail))
            AppendText(rtbOutput, textColor, ControlChars.NewLine & String.Format("Subject: {0}", subject))
            AppendText(rtbOutput, Color.Black, ControlChars.NewLine & String.Format("Message: {0}", body))

            'success
            textColor = If(success, Color.Green, Color.Red)
            AppendText(rtbOutput, textColor, ControlChars.NewLine & String.Format("Success: {0}", success))
            AppendText(rtbOutput, Color.Blue, ControlChars.NewLine & "**********")
            ' DoEvents processes pending window messages so the appended text is painted before
            ' control returns to the code that raised the event.
            Application.DoEvents()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' NT user not found in AD, no email sent to this person due to not retrieved recipient's email address from AD.
    ''' </summary>
    Private Sub PMService_NTUserNotFound(login As String)
        AppendText(rtbOutput, Color.Yellow, ControlChars.NewLine & _
                   String.Format("NT user '{0}' not found in AD, no email sent to this person due to not retrieved recipient's email address from AD.", _
                                 login))
    End Sub

    ''' <summary>
    ''' Email address not found in NT user's properties, no email sent to this person
    ''' </summary>
    Private Sub PMService_NTUserEmailAddressNotFound(login As String)
        AppendText(rtbOutput, Color.Yellow, ControlChars.NewLine & _
                   String.Format("Email address of NT user '{0}' not available in AD, no email sent.", _
                                 login))
    End Sub

    ''' <summary>
    ''' Encrypt password
    ''' </summary>
    Private Sub btnEncryptPsw_Click(sender As Object, e As EventArgs) Handles btnEncryptPsw.Click
        Dim psw As String = InputBox("Your password:", "Password")
        ' InputBox returns an empty string on Cancel, so a cancelled or empty entry clears the box
        ' instead of encrypting.
        txtEncPsw.Text = If(String.IsNullOrEmpty(psw), "", Crypto.EncryptData(psw))
    End Sub

    ''' <summary>
    ''' Send test email.
    ''' </summary>
    Private Sub btnSendMail_Click(sender As Object, e As EventArgs) Handles btnSendMail.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            ' The test uses a fresh config from the fields, not the service's EmailConfig, so
            ' unapplied edits can be tried; the password is encrypted because the config holds it
            ' encrypted.
            Dim emailConf As New PMEmailConfig()
            emailConf.UserName = Me.txtUserName.Text
            emailConf.Password = Crypto.EncryptData(Me.txtPsw.Text) 'encrypt
            emailConf.Server = Me.txtServerName.Text
            ' Non-numeric port text fails this conversion and ends in the Catch below.
            emailConf.Port = Me.txtPortNo.Text
            emailConf.StartTLS = Me.chkStartTLS.Checked
            ' The To text is parsed twice, and its first address is also passed as the final
            ' argument.
            If (EmailService.SendEmail(emailConf, _PMService.GetEmailAddressList(Me.txtTo.Text), Nothing, Me.txtSubject.Text, "Hello at " & DateTime.Now, _PMService.GetEmailAddressList(Me.txtTo.Text)(0))) Then
                MessageBox.Show("Email sent succesfully.")
            Else
                MessageBox.Show("Email failed - see log file for details.")
                ' On failure the service's working directory is opened, where the message says the
                ' log lies.
                CommonUtility.TryOpenDirectory(_PMService.PMWorkingDirectory)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Destroy PM service object
    ''' </summary>
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If (_PMService IsNot Nothing) Then
                ' Skipped when Init never created the service.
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
            ' Calling the tick directly runs the first scan at once; the tick's Finally then
            ' starts the timer, so this handler never starts it itself.
            Me.timer_Tick(Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Display email settings
    ''' </summary>
    Private Sub DisplayEmailSettings()
        Try
            Me.txtUserName.Text = _PMService.EmailConfig.UserName
            Me.txtServerName.Text = _PMService.EmailConfig.Server
            ' The stored password is encrypted; it is decrypted for editing and encrypted again
            ' when applied or used for the test mail.
            Me.txtPsw.Text = Crypto.DecryptData(_PMService.EmailConfig.Password) 'decrypt
            Me.txtPortNo.Text = _PMService.EmailConfig.Port
            Me.chkStartTLS.Checked = _PMService.EmailConfig.StartTLS

            If (_PMService.ProjectHistoryInstalled AndAlso _PMService.PMActions.Count > 0) Then
                ' The "N/A" fallback applies only when the first parsed address is Nothing.
                Me.txtTo.Text = If(_PMService.GetEmailAddressList(_PMService.PMAdminEmail)(0), "N/A")
            End If

        Catch ex As Exception
            MessageBox.Show("DisplayEmailSettings: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Change has been done -> enable email changes
    ''' </summary>
    Private Sub txtUserName_TextChanged(sender As Object, e As EventArgs) Handles txtUserName.TextChanged, _
        txtPsw.TextChanged, _
        txtServerName.TextChanged, _
        txtPortNo.TextChanged
        ' Filling these fields in DisplayEmailSettings also raises TextChanged, so the apply
        ' button turns on right after Init.
        Me.btnChangeEmail.Enabled = True
    End Sub

    ''' <summary>
    ''' Apply email config changes
    ''' </summary>
    Private Sub btnChangeEmail_Click(sender As Object, e As EventArgs) Handles btnChangeEmail.Click
        Try
            _PMService.EmailConfig.UserName = Me.txtUserName.Text
            _PMService.EmailConfig.Password = Crypto.EncryptData(Me.txtPsw.Text)
            _PMService.EmailConfig.Server = Me.txtServerName.Text
            ' CInt throws on non-numeric text after the earlier fields are already written, and
            ' the apply button then stays enabled.
            _PMService.EmailConfig.Port = CInt(Me.txtPortNo.Text)
            _PMService.EmailConfig.StartTLS = Me.chkStartTLS.Checked
            Me.btnChangeEmail.Enabled = False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' StartTLS setting changed -> enable email changes
    ''' </summary>
    Private Sub chkStartTLS_CheckedChanged(sender As Object, e As EventArgs) Handles chkStartTLS.CheckedChanged
        Me.btnChangeEmail.Enabled = True
    End Sub

    ''' <summary>
    ''' WordWrap changed
    ''' </summary>
    Private Sub chkWrapText_CheckedChanged(sender As Object, e As EventArgs) Handles chkWrapText.CheckedChanged
        rtbOutput.WordWrap = Me.chkWrapText.Checked
    End Sub

    ''' <summary>
    ''' Show formatted text.
    ''' </summary>
    Private Sub AppendText(box As RichTextBox, color As Color, text As String)
        ' The range of the new text is found from TextLength before and after the append, selected
        ' to color it, and the selection is then collapsed so the text is not left highlighted.
        Dim startIndex As Integer = box.TextLength
        box.AppendText(text)
        Dim endIndex As Integer = box.TextLength

        box.[Select](startIndex, endIndex - startIndex)
        box.SelectionColor = color
        box.SelectionLength = 0
    End Sub

    ''' <summary>
    ''' Do not send emails checked - email sending disabled.
    ''' </summary>
    Private Sub chkDoNotSendEmails_CheckedChanged(sender As Object, e As EventArgs) Handles chkDoNotSendEmails.CheckedChanged
        ' The checkbox is inverted: checked means no emails are sent.
        _PMService.SendEmails = Not chkDoNotSendEmails.Checked
    End Sub
End Class

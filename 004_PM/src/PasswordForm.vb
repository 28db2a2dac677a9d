''' <summary>
''' Lets the signed-in user change their database password. The typed old password is encrypted and
''' must equal the stored encrypted one, and the two new entries must match. The users row for the
''' current login then gets the new encrypted value, and the session setting is updated to it.
''' </summary>
Public Class PasswordForm

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Try
            ' The check compares encrypted values, so UserSettings.ConnectPassword must hold
            ' EncryptData output, not plain text.
            If LorsaTro.Common.Crypto.EncryptData(txtOldPsw.Text) = UserSettings.ConnectPassword Then
                If txtNewPsw.Text <> txtConfirmNewPsw.Text Then
                    MsgBox(My.Resources.INFO137, MsgBoxStyle.Exclamation, "")
                    txtNewPsw.Select()
                    Return
                End If
                If ConnectionOpen() Then
                    ' Only the new password is trimmed before encryption, so its leading and
                    ' trailing spaces are dropped.
                    Dim NewPassword As String = LorsaTro.Common.Crypto.EncryptData(Trim(txtNewPsw.Text))
                    Dim Cmd As Common.DbCommand = MasterConMgr.CreateCommand
                    Dim DBA As Common.DbDataAdapter = MasterConMgr.CreateDataAdapter()
                    Dim TabDocs As New DataTable

                    Cmd.Connection = Master()

                    'check if that user exists
                    Cmd.CommandText = String.Format("SELECT * FROM users WHERE login = ?login")
                    CommandAddParameter(Cmd, "?login", UserSettings.ConnectLogin)
                    DBA.SelectCommand = Cmd
                    DBA.Fill(TabDocs)

                    If TabDocs.Rows.Count = 0 Then
                        MsgBox(My.Resources.INFO139, MsgBoxStyle.Exclamation, "")
                    Else
                        ' The command is reused, so the ?login parameter bound earlier still
                        ' applies and only ?password is added.
                        Cmd.CommandText = "UPDATE users SET password = ?password WHERE login = ?login"
                        CommandAddParameter(Cmd, "?password", NewPassword)

                        Cmd.Connection = Master()
                        Cmd.ExecuteNonQuery()
                        ' Later changes on this form compare against this new value.
                        UserSettings.ConnectPassword = NewPassword
                    End If
                End If
                ConnectionClose()
                ' The form closes whether or not the login row was found; only a wrong old
                ' password keeps it open.
                Me.Close()
            Else
                MsgBox(My.Resources.INFO140, MsgBoxStyle.Exclamation, "")
            End If
        Catch ex As Exception
            ConnectionClose()
            HandleGeneralError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class

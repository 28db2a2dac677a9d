Imports System.Net
Imports System.Net.Mail

Namespace Global.ProMoPlusMonitor
    ''' <summary>
    ''' Sends the service's mails over SMTP; a failure is written to the log file of the working
    ''' directory (ProMoPlus.Common.CommonUtility.C_LOG_FILE) and gives False.
    ''' </summary>
    Public Class EmailService
        ''' <summary>
        ''' Returns True only when client.Send completes; any exception on the way, such as a
        ''' malformed From address, an SMTP error or a failing password decryption, is logged and
        ''' turned into False, so callers never see it thrown.
        ''' </summary>
        Public Shared Function SendEmail(config As PMEmailConfig, sendTo As List(Of String), sendCC As List(Of String), subject As String, body As String, fromAddress As String) As Boolean
            Try
                Using msg As New MailMessage()
                    msg.From = New MailAddress(fromAddress)
                    ' Unresolved addresses come as Nothing: they are left out.
                    For Each address In sendTo.Where(Function(a) Not String.IsNullOrEmpty(a))
                        msg.To.Add(address)
                    Next
                    If sendCC IsNot Nothing Then
                        For Each address In sendCC.Where(Function(a) Not String.IsNullOrEmpty(a))
                            msg.CC.Add(address)
                        Next
                    End If
                    msg.Subject = subject
                    msg.Body = body
                    ' EnableSsl is taken from StartTLS, so the same setting decides whether
                    ' SmtpClient switches the connection to TLS.
                    Using client As New SmtpClient(config.Server, config.Port)
                        client.EnableSsl = config.StartTLS
                        If Not String.IsNullOrEmpty(config.UserName) Then
                            ' The stored password is decrypted only here, just before use; with an
                            ' empty user name no credentials are set on the client.
                            client.Credentials = New NetworkCredential(config.UserName, LorsaTro.Common.Crypto.DecryptData(config.Password))
                        End If
                        client.Send(msg)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                ' The recipient list is joined for the log line, and a missing list gives an empty
                ' field.
                ProMoPlus.Common.CommonUtility.WriteToLog(String.Format("SendEmail to {0} via {1}:{2} failed: {3}", If(sendTo Is Nothing, "", String.Join(",", sendTo)), config.Server, config.Port, ex.ToString))
                Return False
            End Try
        End Function
    End Class
End Namespace

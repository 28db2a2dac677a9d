''' <summary>
''' Drives two forms without an estimate by finding their controls by name and clicking them: the
''' password form must expose the typed text after OK, and the progress form must set cancelled
''' after its Cancel button.
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub ThePasswordForm_ReturnsTheTypedPassword_AndTheProgressFormItsCancel()
        Using f As New frmEnterPassword("Job.qdv")
            f.Show()
            f.Controls.Find("txtPassword", True)(0).Text = "secret"
            CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
            Assert.Equal("secret", f.Password)
        End Using
        Using p As New frmProgress
            p.Show()
            CType(p.Controls.Find("ButtonCancel", True)(0), Button).PerformClick()
            Assert.True(p.cancelled)
        End Using
    End Sub
End Class

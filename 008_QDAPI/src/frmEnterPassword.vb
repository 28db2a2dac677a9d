' Password dialog for a protected file named in the constructor. OK stores the typed text in
' Password and closes with DialogResult.OK. Cancel empties Password and closes with
' DialogResult.Cancel.
Namespace QDAPI
Public Class frmEnterPassword
    Public Password As String

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Password = txtPassword.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clearing the field means a cancelled dialog never leaves earlier typed text in Password.
        Password = ""
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public Sub New(ByVal FileName As String)
        InitializeComponent()
        lblIsProtected.Text = String.Format(My.Resources.FileIsProtected, FileName)
        Me.Text = My.Resources.Password
        lblPassword.Text = My.Resources.Password2
    End Sub

End Class
End Namespace

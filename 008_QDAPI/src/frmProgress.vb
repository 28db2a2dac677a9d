' Progress form whose Cancel button sets the public cancelled flag for other code to read. The
' button is then relabelled and disabled so it can be pressed only once.
Namespace QDAPI
Public Class frmProgress
    Public cancelled As Boolean = False

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        cancelled = True
        ButtonCancel.Text = My.Resources.Stopping
        ButtonCancel.Enabled = False
    End Sub

End Class
End Namespace

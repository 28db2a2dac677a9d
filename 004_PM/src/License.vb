''' <summary>
''' The licence of the database: the registered customer (or the trial) and how its users are
''' counted, as CheckNumberOfLicenses read them at log on.
''' </summary>
Public Class License
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Text = "ProMo+"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(420, 120)
        Dim info As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
            .Text = MainModule.GLB_ThePMCustomer & vbCrLf & If(MainModule.settings.LicenseUsersSim, My.Resources.LicenseSimultaneousUsers, My.Resources.LicenseNamedUsers)}
        Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Controls.Add(info)
        Controls.Add(ok)
        AcceptButton = ok
    End Sub
End Class

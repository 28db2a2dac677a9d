Imports ProMoPlus.Apps

''' <summary>
''' The splash screen shown while the program starts (My.Forms.About), and the about box of the
''' help menu: the product picture, its version and, as an about box, an OK button.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    Private ReadOnly _picture As New PictureBox With {.Dock = DockStyle.Fill, .SizeMode = PictureBoxSizeMode.Zoom}
    Private ReadOnly _version As New Label With {.Dock = DockStyle.Bottom, .Height = 24, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly _ok As New Button With {.Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.New(False, False)
    End Sub

    ''' <summary>
    ''' isAboutBox: a dialog with a title and an OK button; showVersion: the version line.
    ''' </summary>
    Public Sub New(isAboutBox As Boolean, showVersion As Boolean)
        Text = "ProMo+"
        ShowInTaskbar = isAboutBox
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(482, 342)
        _picture.Image = My.Resources.Splsh_screen_small
        _version.Text = "ProMo+ " & PMApplication.VersionCompleteAndBetaMention
        _version.Visible = showVersion OrElse Not isAboutBox
        _ok.Text = "OK"
        _ok.Visible = isAboutBox
        Controls.Add(_picture)
        Controls.Add(_version)
        Controls.Add(_ok)
        If isAboutBox Then
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            AcceptButton = _ok
        Else
            FormBorderStyle = FormBorderStyle.None
        End If
    End Sub

    ''' <summary>
    ''' Closes the splash screen, from any thread; nothing when it is closed already.
    ''' </summary>
    Public Sub CloseMe()
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        If InvokeRequired Then
            Invoke(New MethodInvoker(AddressOf CloseMe))
        Else
            Close()
        End If
    End Sub
End Class

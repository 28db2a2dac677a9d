Imports System.DirectoryServices.AccountManagement
Imports System.Windows.Forms

''' <summary>
''' Edits the settings used to reach the directory: context type, domain, container, options, user
''' and password. The text fields are kept encrypted with Crypto, as DomainSettings stores them.
''' </summary>
Public Class DomainSettingsDialog
    Inherits Form

    Private ReadOnly chkDefault As New CheckBox With {.Text = "Use the default settings of this computer", .AutoSize = True}
    Private ReadOnly cboContextType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtDomain As New TextBox
    Private ReadOnly txtContainer As New TextBox
    Private ReadOnly txtOptions As New TextBox
    Private ReadOnly txtUser As New TextBox
    Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Private ReadOnly btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

    ''' <summary>
    ''' Holds the settings given to the constructor until OK replaces them with a fresh object from
    ''' ReadSettings, so closing with Cancel leaves the caller's settings as they were.
    ''' </summary>
    Private _domainSettings As DomainSettings

    ''' <summary>
    ''' With isReadOnly the settings are shown but cannot be changed.
    ''' </summary>
    Public Sub New(settings As DomainSettings, isReadOnly As Boolean)
        ' A Nothing argument becomes a new DomainSettings, so the With block below and the read of
        ' Version in ReadSettings always have an object.
        _domainSettings = If(settings, New DomainSettings)
        Text = "Domain settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        AcceptButton = btnOK
        CancelButton = btnCancel

        Dim table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The check box fills row 0 across both columns, which is why the field rows below are
        ' placed at i + 1.
        table.Controls.Add(chkDefault, 0, 0)
        table.SetColumnSpan(chkDefault, 2)
        Dim rows As New List(Of KeyValuePair(Of String, Control)) From {
            New KeyValuePair(Of String, Control)("Context type", cboContextType),
            New KeyValuePair(Of String, Control)("Domain", txtDomain),
            New KeyValuePair(Of String, Control)("Container", txtContainer),
            New KeyValuePair(Of String, Control)("Context options", txtOptions),
            New KeyValuePair(Of String, Control)("User name", txtUser),
            New KeyValuePair(Of String, Control)("Password", txtPassword)}
        ' Each pair becomes a label in column 0 and its control in column 1; for example, Domain
        ' (i = 1) goes on row 2.
        For i As Integer = 0 To rows.Count - 1
            table.Controls.Add(New Label With {.Text = rows(i).Key, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, i + 1)
            rows(i).Value.Dock = DockStyle.Fill
            table.Controls.Add(rows(i).Value, 1, i + 1)
        Next
        Dim buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Bottom, .AutoSize = True}
        ' With RightToLeft flow the first control added is at the far right, so Cancel sits at the
        ' right edge and OK to its left.
        buttons.Controls.AddRange({btnCancel, btnOK})
        Controls.Add(table)
        Controls.Add(buttons)
        ClientSize = New Size(420, 260)

        ' The items are the enum's names, so the ToString value set below matches one of them and
        ' Enum.Parse in ReadSettings can turn the selected name back into the value.
        cboContextType.Items.AddRange([Enum].GetNames(GetType(ContextType)))
        With _domainSettings
            chkDefault.Checked = .DefaultSettings
            cboContextType.SelectedItem = .ContextType.ToString
            ' The stored text fields are encrypted; they are decrypted for display here and
            ' encrypted again in ReadSettings.
            txtDomain.Text = Crypto.DecryptData(.DomainName)
            txtContainer.Text = Crypto.DecryptData(.ContainerName)
            txtOptions.Text = Crypto.DecryptData(.ContextOptions)
            txtUser.Text = Crypto.DecryptData(.UserName)
            txtPassword.Text = Crypto.DecryptData(.Password)
        End With
        ' This disables every control in the table, labels and check box included; with OK
        ' disabled, btnOK_Click never replaces the settings.
        If isReadOnly Then
            For Each ctl As Control In table.Controls
                ctl.Enabled = False
            Next
            btnOK.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The settings as edited, once the dialog is closed with OK.
    ''' </summary>
    Public ReadOnly Property DomainSettings As DomainSettings
        Get
            Return _domainSettings
        End Get
    End Property

    ''' <summary>
    ''' Every field but the password is trimmed, so spaces in a password are kept; Version is copied
    ''' unchanged from the settings loaded.
    ''' </summary>
    Private Function ReadSettings() As DomainSettings
        Return New DomainSettings With {
            .DefaultSettings = chkDefault.Checked,
            .ContextType = CType([Enum].Parse(GetType(ContextType), CStr(cboContextType.SelectedItem)), ContextType),
            .DomainName = Crypto.EncryptData(txtDomain.Text.Trim),
            .ContainerName = Crypto.EncryptData(txtContainer.Text.Trim),
            .ContextOptions = Crypto.EncryptData(txtOptions.Text.Trim),
            .UserName = Crypto.EncryptData(txtUser.Text.Trim),
            .Password = Crypto.EncryptData(txtPassword.Text),
            .Version = _domainSettings.Version}
    End Function

    ''' <summary>
    ''' The settings are replaced only here, so DomainSettings gives the edited values only after OK
    ''' is clicked.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        _domainSettings = ReadSettings()
    End Sub

End Class

' A dialog for editing the master-profile settings. The constructor copies a PMGlobalSettings into
' the controls. The OK button refuses to close while the checkbox is ticked and the typed folder
' does not exist. After the dialog closes, the caller reads GlobalSettings to get a fresh object
' built from the controls' current values.
Imports System.IO
Imports ProMoPlus.Common

Public Class GlobalSettingsDialog

    Public Sub New(ByVal globalSettings As PMGlobalSettings)
        InitializeComponent()
        Me.chkUseMasterProfile.Checked = globalSettings.UseMasterProfile
        Me.txtMasterProfile.Text = globalSettings.MasterProfileDirectory
        ' Setting Checked to a value it already holds raises no CheckedChanged, so the browse
        ' button's state is set directly here.
        btnBrowse.Enabled = chkUseMasterProfile.Checked
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' A missing directory matters only when the master profile is enabled, so an unticked box
        ' accepts any text.
        If chkUseMasterProfile.Checked AndAlso Not Directory.Exists(txtMasterProfile.Text) Then
            MessageBox.Show(String.Format("Directory '{0}' not exists.", txtMasterProfile.Text), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns a new instance on every read, taken from the controls, so changes are seen only
    ''' through this property and not in the object passed to the constructor.
    ''' </summary>
    Public ReadOnly Property GlobalSettings As PMGlobalSettings
        Get
            Return New PMGlobalSettings With {
                .UseMasterProfile = Me.chkUseMasterProfile.Checked,
                .MasterProfileDirectory = Me.txtMasterProfile.Text
            }
        End Get
    End Property

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Try
            Dim fbd As New FolderBrowserDialog()
            With fbd
                .Description = My.Resources.Resources.SelectMasterProfileFolder
                ' The browser always opens at My Documents rather than at the path already typed.
                .SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                If .ShowDialog = DialogResult.OK Then Me.txtMasterProfile.Text = .SelectedPath
            End With
        Catch ex As Exception
            ' Errors from the folder browser are handed to the shared handler instead of escaping
            ' the click event.
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub chkUseMasterProfile_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseMasterProfile.CheckedChanged
        btnBrowse.Enabled = chkUseMasterProfile.Checked
    End Sub
End Class

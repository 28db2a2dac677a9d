' Shows a dialog that edits two connection configurations, one for the application database and
' one for the licensing database, plus an optional application name. The constructor keeps the
' caller's PMConfig objects, and Connect_Load fills the controls from them. okbutton_Click checks
' the input and writes the values back into those same objects before closing with OK, so the
' caller reads its results from the objects it passed in, along with PMappName. Radio-button and
' Leave handlers keep the licensing fields in step with the main connection fields. The
' _useMySettings flag decides whether credentials are loaded and whether the server fields are
' checked.
Imports ProMoPlus.Apps
Namespace Global.SyviTia.Apps
Public Class Connect
    Dim _userSettings As PMUserSettings
    Dim ConnectionConfig As Common.PMConfig
    Dim LicensingConfig As Common.PMConfig
    ''' <summary>
    ''' Kept so okbutton_Click runs the name checks only when the name box was editable.
    ''' </summary>
    Dim _allowPMappNameEdit As Boolean
    ''' <summary>
    ''' Read by Connect_Load and okbutton_Click, and rewritten by the two mode radio handlers
    ''' whenever the user switches mode.
    ''' </summary>
    Dim _useMySettings As Boolean

    Public Sub New(pmAppName As String, connectionConfig As Common.PMConfig, licensingConfig As Common.PMConfig, allowPMappNameEdit As Boolean, useMySettings As Boolean)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        gbServer.Text = My.Resources.ServeurUnique
        txtPMappName.Text = pmAppName
        Me.ConnectionConfig = connectionConfig
        Me.LicensingConfig = licensingConfig
        _allowPMappNameEdit = allowPMappNameEdit
        ' The name box is enabled and focused only when editing is allowed. Otherwise it just
        ' shows the name passed in.
        txtPMappName.Enabled = allowPMappNameEdit
        If allowPMappNameEdit Then
            txtPMappName.Select()
        End If

        ' Checking rbWinAuth raises rbAuth_CheckedChanged, which disables login and password and
        ' copies the choice to the licensing pair. Connect_Load later replaces these defaults with
        ' values from the configs.
        rbWinAuth.Checked = True
        rbWinAuthLic.Checked = True

        _useMySettings = useMySettings
    End Sub

    ''' <summary>
    ''' The domain settings handed in, given back to the caller with the connection.
    ''' </summary>
    Public Sub New(pmAppName As String, connectionConfig As Common.PMConfig, licensingConfig As Common.PMConfig, allowPMappNameEdit As Boolean, useMySettings As Boolean, domainSettings As LorsaTro.Common.DomainSettings)
        ' DomainSettings is only stored for the caller. None of the handlers here read it.
        Me.New(pmAppName, connectionConfig, licensingConfig, allowPMappNameEdit, useMySettings)
        Me.DomainSettings = domainSettings
    End Sub

    Public Property DomainSettings As LorsaTro.Common.DomainSettings

    Public ReadOnly Property PMappName As String
        Get
            ' Returns the raw text, while okbutton_Click checks existence on the trimmed text. For
            ' example, " App " is checked as "App" but returned with its spaces.
            Return txtPMappName.Text
        End Get
    End Property

    Private Sub Connect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Connection Configuration
        With ConnectionConfig
            ' The config holds these values in stored form and they pass through DecryptData for
            ' display. okbutton_Click passes them back through EncryptData.
            server.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Address)
            BaseName.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Database)
            ' Setting these radios fires rbAuth_CheckedChanged, which also sets the licensing
            ' pair. The licensing block below runs afterwards, so the licensing authentication
            ' finally comes from LicensingConfig.
            rbWinAuth.Checked = .WindowsAuthentication
            rbSQLServerAuth.Checked = Not .WindowsAuthentication
            ' Credentials are filled only in personal-settings mode. Otherwise the login and
            ' password boxes stay blank.
            If _useMySettings Then
                login.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Login)
                password.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Password)
            End If
            chkAutoConnect.Checked = .Remote_AutoLoad
            ' DatabaseType is used directly as the combo index, which raises
            ' cmbDbType_SelectedIndexChanged.
            cmbDbType.SelectedIndex = .DatabaseType

            ' Checking either radio runs its CheckedChanged handler, which enables or disables the
            ' server groups and the combo.
            rbUseCommonSettings.Checked = Not _useMySettings
            rbUseMySettings.Checked = _useMySettings
        End With

        'Licensing Configuration
        With LicensingConfig
            txtLicensingServer.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Address)
            txtLicensingDBName.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Database)
            rbWinAuthLic.Checked = .WindowsAuthentication
            rbSQLServerAuthLic.Checked = Not .WindowsAuthentication
            If _useMySettings Then
                txtLicensingUserName.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Login)
                txtLicensingPassword.Text = LorsaTro.Common.Crypto.DecryptData(.Remote_Password)
            End If
        End With
    End Sub

    Private Sub okbutton_Click(sender As System.Object, e As System.EventArgs) Handles okbutton.Click
        Try
            ' Each check exits on its first failure, before any config field is written. A
            ' rejected click therefore leaves both configs as they were and the dialog open.
            If _allowPMappNameEdit Then
                If Common.UIUtility.CheckInputIsEmpty(txtPMappName,
                                                      My.Resources.MsgBoxPMappNameIsEmpty,
                                                      "PMapp") Then
                    Exit Sub
                End If
                ' Existence is tested on the trimmed name.
                If PMApplication.PMappExists(txtPMappName.Text.Trim) Then
                    MessageBox.Show(String.Format(My.Resources.MsgBoxPMappNameAlreadyExists,
                                                  txtPMappName.Text.Trim))
                    Exit Sub
                End If
            End If

            ' In common-settings mode none of the server, database or credential boxes are
            ' checked.
            If _useMySettings Then
                If Common.UIUtility.CheckInputIsEmpty(server,
                                                      My.Resources.EntrezLeCheminDuServeurSVP,
                                                      My.Resources.PasDeServeur) Then
                    Exit Sub
                End If
                If Common.UIUtility.CheckInputIsEmpty(BaseName,
                                                      My.Resources.EntrezLeNomDeLaBaseSVP,
                                                      My.Resources.PasDeNomDeBase) Then
                    Exit Sub
                End If
                ' Login and password are required only with SQL Server authentication. The
                ' licensing pair below follows the same rule.
                If rbSQLServerAuth.Checked Then
                    If Common.UIUtility.CheckInputIsEmpty(login,
                                                          My.Resources.EntrezVotreNomDUtilisateurSVP,
                                                          My.Resources.PasDeNomDUtilisateur) Then
                        Exit Sub
                    End If
                    If Common.UIUtility.CheckInputIsEmpty(password,
                                              My.Resources.EntrezVotreMotDePasseSVP,
                                              My.Resources.PasDeMotDePasse) Then
                        Exit Sub
                    End If
                End If

                If Common.UIUtility.CheckInputIsEmpty(txtLicensingServer,
                                                      My.Resources.MsgBoxLicensingServerIsEmpty,
                                                      My.Resources.PasDeServeur) Then
                    Exit Sub
                End If
                If Common.UIUtility.CheckInputIsEmpty(txtLicensingDBName,
                                                      My.Resources.MsgBoxLicensingDatabaseIsEmpty,
                                                      My.Resources.PasDeNomDeBase) Then
                    Exit Sub
                End If
                If rbSQLServerAuthLic.Checked Then
                    If Common.UIUtility.CheckInputIsEmpty(txtLicensingUserName,
                                                          My.Resources.MsgBoxLicensingUserNameIsEmpty,
                                                          My.Resources.PasDeNomDUtilisateur) Then
                        Exit Sub
                    End If
                    If Common.UIUtility.CheckInputIsEmpty(txtLicensingPassword,
                                                          My.Resources.MsgBoxLicensingPasswordIsEmpty,
                                                          My.Resources.PasDeMotDePasse) Then
                        Exit Sub
                    End If
                End If
            End If

            ' Every field is written in either mode. Because these are the caller's objects, the
            ' caller sees the new values after the dialog closes.
            With ConnectionConfig
                .Remote_Address = LorsaTro.Common.Crypto.EncryptData(server.Text)
                .Remote_Login = LorsaTro.Common.Crypto.EncryptData(login.Text)
                .Remote_Password = LorsaTro.Common.Crypto.EncryptData(password.Text)
                .Remote_Database = LorsaTro.Common.Crypto.EncryptData(BaseName.Text)
                .WindowsAuthentication = rbWinAuth.Checked
                .Remote_AutoLoad = chkAutoConnect.Checked
                .DatabaseType = cmbDbType.SelectedIndex
                ' Stored encrypted: PMApplication.LoadUserSettings must not encrypt them again.
                .Remote_Replicate = True
            End With

            'Licensing
            With LicensingConfig
                .Remote_Address = LorsaTro.Common.Crypto.EncryptData(txtLicensingServer.Text)
                .Remote_Database = LorsaTro.Common.Crypto.EncryptData(txtLicensingDBName.Text)
                .Remote_Login = LorsaTro.Common.Crypto.EncryptData(txtLicensingUserName.Text)
                .Remote_Password = LorsaTro.Common.Crypto.EncryptData(txtLicensingPassword.Text)
                .WindowsAuthentication = rbWinAuthLic.Checked
            End With

            ' Setting DialogResult to OK is how the caller tells a confirmed edit from a cancelled
            ' one.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' On an exception DialogResult is not set to OK. Any fields written before the failure
            ' keep their new values.
            Common.CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub cabutton_Click(sender As System.Object, e As System.EventArgs) Handles cabutton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' This handler is wired to both radios, so one switch runs it twice, once for the radio losing
    ''' the check and once for the radio gaining it. Both runs read the current state and give the
    ''' same result. It pushes the main choice onto the licensing pair, but rbAuthLic_CheckedChanged
    ''' never pushes back, so the licensing choice can still be changed on its own.
    ''' </summary>
    Private Sub rbAuth_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbWinAuth.CheckedChanged, rbSQLServerAuth.CheckedChanged
        login.Enabled = rbSQLServerAuth.Checked
        password.Enabled = rbSQLServerAuth.Checked
        rbSQLServerAuthLic.Checked = rbSQLServerAuth.Checked
        rbWinAuthLic.Checked = rbWinAuth.Checked
    End Sub

    Private Sub rbAuthLic_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbWinAuthLic.CheckedChanged, rbSQLServerAuthLic.CheckedChanged
        txtLicensingUserName.Enabled = rbSQLServerAuthLic.Checked
        txtLicensingPassword.Enabled = rbSQLServerAuthLic.Checked
    End Sub

    Private Sub cmbDbType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbDbType.SelectedIndexChanged
        ' Only index 0 counts as SQL Server. For example, index 1 disables both Windows radios and
        ' forces SQL Server authentication on both pairs.
        Dim SqlServerSelected As Boolean = (cmbDbType.SelectedIndex = 0)
        rbWinAuth.Enabled = SqlServerSelected
        rbWinAuthLic.Enabled = SqlServerSelected
        If Not SqlServerSelected Then
            rbSQLServerAuth.Checked = True
            rbSQLServerAuthLic.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Each Leave handler copies the main value only when the main box has text and the licensing
    ''' box is still empty, so text already typed in the licensing box is never overwritten. For
    ''' example, leaving server with "srv1" while the licensing server is blank sets it to "srv1".
    ''' </summary>
    Private Sub server_Leave(sender As Object, e As System.EventArgs) Handles server.Leave
        If Not String.IsNullOrEmpty(server.Text) Then
            If String.IsNullOrEmpty(txtLicensingServer.Text) Then txtLicensingServer.Text = server.Text
        End If
    End Sub

    Private Sub BaseName_Leave(sender As Object, e As System.EventArgs) Handles BaseName.Leave
        If Not String.IsNullOrEmpty(BaseName.Text) Then
            If String.IsNullOrEmpty(txtLicensingDBName.Text) Then txtLicensingDBName.Text = BaseName.Text
        End If
    End Sub

    Private Sub login_Leave(sender As Object, e As System.EventArgs) Handles login.Leave
        If Not String.IsNullOrEmpty(login.Text) Then
            If String.IsNullOrEmpty(txtLicensingUserName.Text) Then txtLicensingUserName.Text = login.Text
        End If
    End Sub

    Private Sub password_Leave(sender As Object, e As System.EventArgs) Handles password.Leave
        If Not String.IsNullOrEmpty(password.Text) Then
            If String.IsNullOrEmpty(txtLicensingPassword.Text) Then txtLicensingPassword.Text = password.Text
        End If
    End Sub

    ''' <summary>
    ''' Each mode handler acts only for the radio becoming checked, so the event from the radio
    ''' losing its check does nothing. The updated _useMySettings decides which checks
    ''' okbutton_Click runs.
    ''' </summary>
    Private Sub rbUseCommonSettings_CheckedChanged(sender As Object, e As System.EventArgs) Handles rbUseCommonSettings.CheckedChanged
        If rbUseCommonSettings.Checked Then
            'Disable UI
            gbServer.Enabled = False
            gbLicensingServer.Enabled = False
            cmbDbType.Enabled = False
            _useMySettings = rbUseMySettings.Checked
        End If
    End Sub

    Private Sub rbUseMySettings_CheckedChanged(sender As Object, e As System.EventArgs) Handles rbUseMySettings.CheckedChanged
        If rbUseMySettings.Checked Then
            'Enable UI
            gbServer.Enabled = True
            gbLicensingServer.Enabled = True
            cmbDbType.Enabled = True
            _useMySettings = rbUseMySettings.Checked
        End If
    End Sub

    ''' <summary>
    ''' Setting this changes only the flag. It does not move the mode radios or enable the groups,
    ''' and the radio handlers overwrite it when the user switches mode.
    ''' </summary>
    Public Property UseMySettings As Boolean
        Set(value As Boolean)
            _useMySettings = value
        End Set
        Get
            Return _useMySettings
        End Get
    End Property

End Class
End Namespace

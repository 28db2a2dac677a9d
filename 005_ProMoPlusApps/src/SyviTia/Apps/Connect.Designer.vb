Imports ProMoPlus.Apps
Namespace Global.SyviTia.Apps
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Connect
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Connect))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.server = New System.Windows.Forms.TextBox()
        Me.login = New System.Windows.Forms.TextBox()
        Me.password = New System.Windows.Forms.TextBox()
        Me.okbutton = New System.Windows.Forms.Button()
        Me.cabutton = New System.Windows.Forms.Button()
        Me.chkAutoConnect = New System.Windows.Forms.CheckBox()
        Me.BaseName = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.gbServer = New System.Windows.Forms.GroupBox()
        Me.rbSQLServerAuth = New System.Windows.Forms.RadioButton()
        Me.rbWinAuth = New System.Windows.Forms.RadioButton()
        Me.gbLicensingServer = New System.Windows.Forms.GroupBox()
        Me.rbSQLServerAuthLic = New System.Windows.Forms.RadioButton()
        Me.rbWinAuthLic = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtLicensingDBName = New System.Windows.Forms.TextBox()
        Me.txtLicensingPassword = New System.Windows.Forms.TextBox()
        Me.txtLicensingUserName = New System.Windows.Forms.TextBox()
        Me.txtLicensingServer = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtPMappName = New System.Windows.Forms.TextBox()
        Me.lblPMappName = New System.Windows.Forms.Label()
        Me.lblDbType = New System.Windows.Forms.Label()
        Me.cmbDbType = New System.Windows.Forms.ComboBox()
        Me.rbUseMySettings = New System.Windows.Forms.RadioButton()
        Me.rbUseCommonSettings = New System.Windows.Forms.RadioButton()
        Me.gbServer.SuspendLayout()
        Me.gbLicensingServer.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'server
        '
        resources.ApplyResources(Me.server, "server")
        Me.server.Name = "server"
        '
        'login
        '
        resources.ApplyResources(Me.login, "login")
        Me.login.Name = "login"
        '
        'password
        '
        resources.ApplyResources(Me.password, "password")
        Me.password.Name = "password"
        '
        'okbutton
        '
        resources.ApplyResources(Me.okbutton, "okbutton")
        Me.okbutton.Name = "okbutton"
        '
        'cabutton
        '
        Me.cabutton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.cabutton, "cabutton")
        Me.cabutton.Name = "cabutton"
        '
        'chkAutoConnect
        '
        Me.chkAutoConnect.Checked = True
        Me.chkAutoConnect.CheckState = System.Windows.Forms.CheckState.Checked
        resources.ApplyResources(Me.chkAutoConnect, "chkAutoConnect")
        Me.chkAutoConnect.Name = "chkAutoConnect"
        Me.chkAutoConnect.TabStop = False
        '
        'BaseName
        '
        resources.ApplyResources(Me.BaseName, "BaseName")
        Me.BaseName.Name = "BaseName"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'gbServer
        '
        Me.gbServer.Controls.Add(Me.rbSQLServerAuth)
        Me.gbServer.Controls.Add(Me.rbWinAuth)
        Me.gbServer.Controls.Add(Me.Label1)
        Me.gbServer.Controls.Add(Me.Label4)
        Me.gbServer.Controls.Add(Me.BaseName)
        Me.gbServer.Controls.Add(Me.password)
        Me.gbServer.Controls.Add(Me.login)
        Me.gbServer.Controls.Add(Me.server)
        Me.gbServer.Controls.Add(Me.Label3)
        Me.gbServer.Controls.Add(Me.Label2)
        resources.ApplyResources(Me.gbServer, "gbServer")
        Me.gbServer.Name = "gbServer"
        Me.gbServer.TabStop = False
        '
        'rbSQLServerAuth
        '
        resources.ApplyResources(Me.rbSQLServerAuth, "rbSQLServerAuth")
        Me.rbSQLServerAuth.Name = "rbSQLServerAuth"
        Me.rbSQLServerAuth.UseVisualStyleBackColor = True
        '
        'rbWinAuth
        '
        resources.ApplyResources(Me.rbWinAuth, "rbWinAuth")
        Me.rbWinAuth.Name = "rbWinAuth"
        Me.rbWinAuth.UseVisualStyleBackColor = True
        '
        'gbLicensingServer
        '
        Me.gbLicensingServer.Controls.Add(Me.rbSQLServerAuthLic)
        Me.gbLicensingServer.Controls.Add(Me.rbWinAuthLic)
        Me.gbLicensingServer.Controls.Add(Me.Label6)
        Me.gbLicensingServer.Controls.Add(Me.Label9)
        Me.gbLicensingServer.Controls.Add(Me.txtLicensingDBName)
        Me.gbLicensingServer.Controls.Add(Me.txtLicensingPassword)
        Me.gbLicensingServer.Controls.Add(Me.txtLicensingUserName)
        Me.gbLicensingServer.Controls.Add(Me.txtLicensingServer)
        Me.gbLicensingServer.Controls.Add(Me.Label10)
        Me.gbLicensingServer.Controls.Add(Me.Label11)
        resources.ApplyResources(Me.gbLicensingServer, "gbLicensingServer")
        Me.gbLicensingServer.Name = "gbLicensingServer"
        Me.gbLicensingServer.TabStop = False
        '
        'rbSQLServerAuthLic
        '
        resources.ApplyResources(Me.rbSQLServerAuthLic, "rbSQLServerAuthLic")
        Me.rbSQLServerAuthLic.Name = "rbSQLServerAuthLic"
        Me.rbSQLServerAuthLic.UseVisualStyleBackColor = True
        '
        'rbWinAuthLic
        '
        resources.ApplyResources(Me.rbWinAuthLic, "rbWinAuthLic")
        Me.rbWinAuthLic.Name = "rbWinAuthLic"
        Me.rbWinAuthLic.UseVisualStyleBackColor = True
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'txtLicensingDBName
        '
        resources.ApplyResources(Me.txtLicensingDBName, "txtLicensingDBName")
        Me.txtLicensingDBName.Name = "txtLicensingDBName"
        '
        'txtLicensingPassword
        '
        resources.ApplyResources(Me.txtLicensingPassword, "txtLicensingPassword")
        Me.txtLicensingPassword.Name = "txtLicensingPassword"
        '
        'txtLicensingUserName
        '
        resources.ApplyResources(Me.txtLicensingUserName, "txtLicensingUserName")
        Me.txtLicensingUserName.Name = "txtLicensingUserName"
        '
        'txtLicensingServer
        '
        resources.ApplyResources(Me.txtLicensingServer, "txtLicensingServer")
        Me.txtLicensingServer.Name = "txtLicensingServer"
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'Label11
        '
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.Name = "Label11"
        '
        'txtPMappName
        '
        resources.ApplyResources(Me.txtPMappName, "txtPMappName")
        Me.txtPMappName.Name = "txtPMappName"
        '
        'lblPMappName
        '
        resources.ApplyResources(Me.lblPMappName, "lblPMappName")
        Me.lblPMappName.Name = "lblPMappName"
        '
        'lblDbType
        '
        resources.ApplyResources(Me.lblDbType, "lblDbType")
        Me.lblDbType.Name = "lblDbType"
        '
        'cmbDbType
        '
        Me.cmbDbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDbType.FormattingEnabled = True
        Me.cmbDbType.Items.AddRange(New Object() {resources.GetString("cmbDbType.Items"), resources.GetString("cmbDbType.Items1")})
        resources.ApplyResources(Me.cmbDbType, "cmbDbType")
        Me.cmbDbType.Name = "cmbDbType"
        '
        'rbUseMySettings
        '
        resources.ApplyResources(Me.rbUseMySettings, "rbUseMySettings")
        Me.rbUseMySettings.Name = "rbUseMySettings"
        Me.rbUseMySettings.UseVisualStyleBackColor = True
        '
        'rbUseCommonSettings
        '
        resources.ApplyResources(Me.rbUseCommonSettings, "rbUseCommonSettings")
        Me.rbUseCommonSettings.Name = "rbUseCommonSettings"
        Me.rbUseCommonSettings.UseVisualStyleBackColor = True
        '
        'Connect
        '
        Me.AcceptButton = Me.okbutton
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.cabutton
        Me.Controls.Add(Me.rbUseMySettings)
        Me.Controls.Add(Me.rbUseCommonSettings)
        Me.Controls.Add(Me.cmbDbType)
        Me.Controls.Add(Me.lblDbType)
        Me.Controls.Add(Me.lblPMappName)
        Me.Controls.Add(Me.txtPMappName)
        Me.Controls.Add(Me.gbLicensingServer)
        Me.Controls.Add(Me.gbServer)
        Me.Controls.Add(Me.chkAutoConnect)
        Me.Controls.Add(Me.cabutton)
        Me.Controls.Add(Me.okbutton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Connect"
        Me.gbServer.ResumeLayout(False)
        Me.gbServer.PerformLayout()
        Me.gbLicensingServer.ResumeLayout(False)
        Me.gbLicensingServer.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents server As System.Windows.Forms.TextBox
    Friend WithEvents login As System.Windows.Forms.TextBox
    Friend WithEvents password As System.Windows.Forms.TextBox
    Friend WithEvents okbutton As System.Windows.Forms.Button
    Friend WithEvents cabutton As System.Windows.Forms.Button
    Friend WithEvents chkAutoConnect As System.Windows.Forms.CheckBox
    Friend WithEvents BaseName As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents gbServer As System.Windows.Forms.GroupBox
    Friend WithEvents gbLicensingServer As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtLicensingDBName As System.Windows.Forms.TextBox
    Friend WithEvents txtLicensingPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtLicensingUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtLicensingServer As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtPMappName As System.Windows.Forms.TextBox
    Friend WithEvents lblPMappName As System.Windows.Forms.Label
    Friend WithEvents rbSQLServerAuth As System.Windows.Forms.RadioButton
    Friend WithEvents rbWinAuth As System.Windows.Forms.RadioButton
    Friend WithEvents rbSQLServerAuthLic As System.Windows.Forms.RadioButton
    Friend WithEvents rbWinAuthLic As System.Windows.Forms.RadioButton
    Friend WithEvents lblDbType As System.Windows.Forms.Label
    Friend WithEvents cmbDbType As System.Windows.Forms.ComboBox
    Friend WithEvents rbUseMySettings As System.Windows.Forms.RadioButton
    Friend WithEvents rbUseCommonSettings As System.Windows.Forms.RadioButton
End Class
End Namespace

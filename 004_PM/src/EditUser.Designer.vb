<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditUser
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EditUser))
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label84 = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.Label83 = New System.Windows.Forms.Label()
        Me.txtLogin = New System.Windows.Forms.TextBox()
        Me.gbListPermissions = New System.Windows.Forms.GroupBox()
        Me.btnNonePermissions = New System.Windows.Forms.Button()
        Me.btnAllPermissions = New System.Windows.Forms.Button()
        Me.chkExport = New System.Windows.Forms.CheckBox()
        Me.chkAssignCategory = New System.Windows.Forms.CheckBox()
        Me.chkRemove = New System.Windows.Forms.CheckBox()
        Me.chkUpdate = New System.Windows.Forms.CheckBox()
        Me.chkCreate = New System.Windows.Forms.CheckBox()
        Me.chkOrganizeStructure = New System.Windows.Forms.CheckBox()
        Me.lwPermissions = New System.Windows.Forms.ListView()
        Me.CHListTableName = New System.Windows.Forms.ColumnHeader()
        Me.CHOrganizeStructure = New System.Windows.Forms.ColumnHeader()
        Me.CHCreate = New System.Windows.Forms.ColumnHeader()
        Me.CHUpdate = New System.Windows.Forms.ColumnHeader()
        Me.CHRemove = New System.Windows.Forms.ColumnHeader()
        Me.CHAssignCategory = New System.Windows.Forms.ColumnHeader()
        Me.CHExport = New System.Windows.Forms.ColumnHeader()
        Me.chkCanManageOtherUsers = New System.Windows.Forms.CheckBox()
        Me.cmbAutorise = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtPasswordConfirm = New System.Windows.Forms.TextBox()
        Me.chkIsAdmin = New System.Windows.Forms.CheckBox()
        Me.chkBalanceWin = New System.Windows.Forms.CheckBox()
        Me.chkFilterWin = New System.Windows.Forms.CheckBox()
        Me.chkRestrictedMode = New System.Windows.Forms.CheckBox()
        Me.gbListPermissionsPanel = New System.Windows.Forms.GroupBox()
        Me.btnNoAccess = New System.Windows.Forms.Button()
        Me.btnFullAccess = New System.Windows.Forms.Button()
        Me.rbApplicationUser = New System.Windows.Forms.RadioButton()
        Me.rbNTGroup = New System.Windows.Forms.RadioButton()
        Me.gbUserType = New System.Windows.Forms.GroupBox()
        Me.rbWinAuth = New System.Windows.Forms.RadioButton()
        Me.btnSelectADObject = New System.Windows.Forms.Button()
        Me.lstBranchAccess = New System.Windows.Forms.ListBox()
        Me.gbBranchAccess = New System.Windows.Forms.GroupBox()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabInfo = New System.Windows.Forms.TabPage()
        Me.txtComment = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtTel = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tabSettings = New System.Windows.Forms.TabPage()
        Me.gbListPermissions.SuspendLayout()
        Me.gbListPermissionsPanel.SuspendLayout()
        Me.gbUserType.SuspendLayout()
        Me.gbBranchAccess.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabInfo.SuspendLayout()
        Me.tabSettings.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOk
        '
        resources.ApplyResources(Me.btnOk, "btnOk")
        Me.btnOk.Name = "btnOk"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        '
        'Label84
        '
        resources.ApplyResources(Me.Label84, "Label84")
        Me.Label84.Name = "Label84"
        '
        'txtPassword
        '
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
        '
        'Label83
        '
        resources.ApplyResources(Me.Label83, "Label83")
        Me.Label83.Name = "Label83"
        '
        'txtLogin
        '
        resources.ApplyResources(Me.txtLogin, "txtLogin")
        Me.txtLogin.Name = "txtLogin"
        '
        'gbListPermissions
        '
        Me.gbListPermissions.Controls.Add(Me.btnNonePermissions)
        Me.gbListPermissions.Controls.Add(Me.btnAllPermissions)
        Me.gbListPermissions.Controls.Add(Me.chkExport)
        Me.gbListPermissions.Controls.Add(Me.chkAssignCategory)
        Me.gbListPermissions.Controls.Add(Me.chkRemove)
        Me.gbListPermissions.Controls.Add(Me.chkUpdate)
        Me.gbListPermissions.Controls.Add(Me.chkCreate)
        Me.gbListPermissions.Controls.Add(Me.chkOrganizeStructure)
        resources.ApplyResources(Me.gbListPermissions, "gbListPermissions")
        Me.gbListPermissions.Name = "gbListPermissions"
        Me.gbListPermissions.TabStop = False
        '
        'btnNonePermissions
        '
        resources.ApplyResources(Me.btnNonePermissions, "btnNonePermissions")
        Me.btnNonePermissions.Name = "btnNonePermissions"
        Me.btnNonePermissions.UseVisualStyleBackColor = True
        '
        'btnAllPermissions
        '
        resources.ApplyResources(Me.btnAllPermissions, "btnAllPermissions")
        Me.btnAllPermissions.Name = "btnAllPermissions"
        Me.btnAllPermissions.UseVisualStyleBackColor = True
        '
        'chkExport
        '
        resources.ApplyResources(Me.chkExport, "chkExport")
        Me.chkExport.Name = "chkExport"
        Me.chkExport.Tag = "6"
        '
        'chkAssignCategory
        '
        resources.ApplyResources(Me.chkAssignCategory, "chkAssignCategory")
        Me.chkAssignCategory.Name = "chkAssignCategory"
        Me.chkAssignCategory.Tag = "5"
        '
        'chkRemove
        '
        resources.ApplyResources(Me.chkRemove, "chkRemove")
        Me.chkRemove.Name = "chkRemove"
        Me.chkRemove.Tag = "4"
        '
        'chkUpdate
        '
        resources.ApplyResources(Me.chkUpdate, "chkUpdate")
        Me.chkUpdate.Name = "chkUpdate"
        Me.chkUpdate.Tag = "3"
        '
        'chkCreate
        '
        resources.ApplyResources(Me.chkCreate, "chkCreate")
        Me.chkCreate.Name = "chkCreate"
        Me.chkCreate.Tag = "2"
        '
        'chkOrganizeStructure
        '
        resources.ApplyResources(Me.chkOrganizeStructure, "chkOrganizeStructure")
        Me.chkOrganizeStructure.Name = "chkOrganizeStructure"
        Me.chkOrganizeStructure.Tag = "1"
        '
        'lwPermissions
        '
        Me.lwPermissions.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CHListTableName, Me.CHOrganizeStructure, Me.CHCreate, Me.CHUpdate, Me.CHRemove, Me.CHAssignCategory, Me.CHExport})
        resources.ApplyResources(Me.lwPermissions, "lwPermissions")
        Me.lwPermissions.FullRowSelect = True
        Me.lwPermissions.GridLines = True
        Me.lwPermissions.HideSelection = False
        Me.lwPermissions.MultiSelect = False
        Me.lwPermissions.Name = "lwPermissions"
        Me.lwPermissions.UseCompatibleStateImageBehavior = False
        Me.lwPermissions.View = System.Windows.Forms.View.Details
        '
        'CHListTableName
        '
        resources.ApplyResources(Me.CHListTableName, "CHListTableName")
        '
        'CHOrganizeStructure
        '
        resources.ApplyResources(Me.CHOrganizeStructure, "CHOrganizeStructure")
        '
        'CHCreate
        '
        resources.ApplyResources(Me.CHCreate, "CHCreate")
        '
        'CHUpdate
        '
        resources.ApplyResources(Me.CHUpdate, "CHUpdate")
        '
        'CHRemove
        '
        resources.ApplyResources(Me.CHRemove, "CHRemove")
        '
        'CHAssignCategory
        '
        resources.ApplyResources(Me.CHAssignCategory, "CHAssignCategory")
        '
        'CHExport
        '
        resources.ApplyResources(Me.CHExport, "CHExport")
        '
        'chkCanManageOtherUsers
        '
        resources.ApplyResources(Me.chkCanManageOtherUsers, "chkCanManageOtherUsers")
        Me.chkCanManageOtherUsers.Name = "chkCanManageOtherUsers"
        '
        'cmbAutorise
        '
        Me.cmbAutorise.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbAutorise, "cmbAutorise")
        Me.cmbAutorise.Name = "cmbAutorise"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'txtName
        '
        resources.ApplyResources(Me.txtName, "txtName")
        Me.txtName.Name = "txtName"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'txtPasswordConfirm
        '
        resources.ApplyResources(Me.txtPasswordConfirm, "txtPasswordConfirm")
        Me.txtPasswordConfirm.Name = "txtPasswordConfirm"
        '
        'chkIsAdmin
        '
        resources.ApplyResources(Me.chkIsAdmin, "chkIsAdmin")
        Me.chkIsAdmin.Name = "chkIsAdmin"
        Me.chkIsAdmin.Tag = "4"
        '
        'chkBalanceWin
        '
        resources.ApplyResources(Me.chkBalanceWin, "chkBalanceWin")
        Me.chkBalanceWin.Name = "chkBalanceWin"
        Me.chkBalanceWin.Tag = "4"
        '
        'chkFilterWin
        '
        resources.ApplyResources(Me.chkFilterWin, "chkFilterWin")
        Me.chkFilterWin.Name = "chkFilterWin"
        Me.chkFilterWin.Tag = "3"
        '
        'chkRestrictedMode
        '
        resources.ApplyResources(Me.chkRestrictedMode, "chkRestrictedMode")
        Me.chkRestrictedMode.Name = "chkRestrictedMode"
        Me.chkRestrictedMode.Tag = "2"
        '
        'gbListPermissionsPanel
        '
        Me.gbListPermissionsPanel.Controls.Add(Me.btnNoAccess)
        Me.gbListPermissionsPanel.Controls.Add(Me.lwPermissions)
        Me.gbListPermissionsPanel.Controls.Add(Me.btnFullAccess)
        Me.gbListPermissionsPanel.Controls.Add(Me.gbListPermissions)
        resources.ApplyResources(Me.gbListPermissionsPanel, "gbListPermissionsPanel")
        Me.gbListPermissionsPanel.Name = "gbListPermissionsPanel"
        Me.gbListPermissionsPanel.TabStop = False
        '
        'btnNoAccess
        '
        resources.ApplyResources(Me.btnNoAccess, "btnNoAccess")
        Me.btnNoAccess.Name = "btnNoAccess"
        Me.btnNoAccess.UseVisualStyleBackColor = True
        '
        'btnFullAccess
        '
        resources.ApplyResources(Me.btnFullAccess, "btnFullAccess")
        Me.btnFullAccess.Name = "btnFullAccess"
        Me.btnFullAccess.UseVisualStyleBackColor = True
        '
        'rbApplicationUser
        '
        resources.ApplyResources(Me.rbApplicationUser, "rbApplicationUser")
        Me.rbApplicationUser.Name = "rbApplicationUser"
        Me.rbApplicationUser.TabStop = True
        Me.rbApplicationUser.UseVisualStyleBackColor = True
        '
        'rbNTGroup
        '
        resources.ApplyResources(Me.rbNTGroup, "rbNTGroup")
        Me.rbNTGroup.Name = "rbNTGroup"
        Me.rbNTGroup.TabStop = True
        Me.rbNTGroup.UseVisualStyleBackColor = True
        '
        'gbUserType
        '
        Me.gbUserType.Controls.Add(Me.rbWinAuth)
        Me.gbUserType.Controls.Add(Me.btnSelectADObject)
        Me.gbUserType.Controls.Add(Me.rbNTGroup)
        Me.gbUserType.Controls.Add(Me.rbApplicationUser)
        resources.ApplyResources(Me.gbUserType, "gbUserType")
        Me.gbUserType.Name = "gbUserType"
        Me.gbUserType.TabStop = False
        '
        'rbWinAuth
        '
        resources.ApplyResources(Me.rbWinAuth, "rbWinAuth")
        Me.rbWinAuth.Name = "rbWinAuth"
        Me.rbWinAuth.TabStop = True
        Me.rbWinAuth.UseVisualStyleBackColor = True
        '
        'btnSelectADObject
        '
        resources.ApplyResources(Me.btnSelectADObject, "btnSelectADObject")
        Me.btnSelectADObject.Name = "btnSelectADObject"
        Me.btnSelectADObject.UseVisualStyleBackColor = True
        '
        'lstBranchAccess
        '
        Me.lstBranchAccess.FormattingEnabled = True
        resources.ApplyResources(Me.lstBranchAccess, "lstBranchAccess")
        Me.lstBranchAccess.Name = "lstBranchAccess"
        '
        'gbBranchAccess
        '
        Me.gbBranchAccess.Controls.Add(Me.lstBranchAccess)
        resources.ApplyResources(Me.gbBranchAccess, "gbBranchAccess")
        Me.gbBranchAccess.Name = "gbBranchAccess"
        Me.gbBranchAccess.TabStop = False
        '
        'txtEmail
        '
        resources.ApplyResources(Me.txtEmail, "txtEmail")
        Me.txtEmail.Name = "txtEmail"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabInfo)
        Me.TabControl1.Controls.Add(Me.tabSettings)
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'tabInfo
        '
        Me.tabInfo.Controls.Add(Me.txtComment)
        Me.tabInfo.Controls.Add(Me.Label5)
        Me.tabInfo.Controls.Add(Me.txtTel)
        Me.tabInfo.Controls.Add(Me.Label4)
        Me.tabInfo.Controls.Add(Me.Label2)
        Me.tabInfo.Controls.Add(Me.txtEmail)
        Me.tabInfo.Controls.Add(Me.txtName)
        Me.tabInfo.Controls.Add(Me.Label3)
        Me.tabInfo.Controls.Add(Me.Label1)
        Me.tabInfo.Controls.Add(Me.txtPasswordConfirm)
        Me.tabInfo.Controls.Add(Me.Label84)
        Me.tabInfo.Controls.Add(Me.txtPassword)
        Me.tabInfo.Controls.Add(Me.Label83)
        Me.tabInfo.Controls.Add(Me.txtLogin)
        resources.ApplyResources(Me.tabInfo, "tabInfo")
        Me.tabInfo.Name = "tabInfo"
        Me.tabInfo.UseVisualStyleBackColor = True
        '
        'txtComment
        '
        resources.ApplyResources(Me.txtComment, "txtComment")
        Me.txtComment.Name = "txtComment"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'txtTel
        '
        resources.ApplyResources(Me.txtTel, "txtTel")
        Me.txtTel.Name = "txtTel"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'tabSettings
        '
        Me.tabSettings.Controls.Add(Me.chkIsAdmin)
        Me.tabSettings.Controls.Add(Me.Label6)
        Me.tabSettings.Controls.Add(Me.cmbAutorise)
        Me.tabSettings.Controls.Add(Me.chkCanManageOtherUsers)
        Me.tabSettings.Controls.Add(Me.chkBalanceWin)
        Me.tabSettings.Controls.Add(Me.chkRestrictedMode)
        Me.tabSettings.Controls.Add(Me.chkFilterWin)
        resources.ApplyResources(Me.tabSettings, "tabSettings")
        Me.tabSettings.Name = "tabSettings"
        Me.tabSettings.UseVisualStyleBackColor = True
        '
        'EditUser
        '
        Me.AcceptButton = Me.btnOk
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.btnCancel
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.gbBranchAccess)
        Me.Controls.Add(Me.gbUserType)
        Me.Controls.Add(Me.gbListPermissionsPanel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EditUser"
        Me.gbListPermissions.ResumeLayout(False)
        Me.gbListPermissionsPanel.ResumeLayout(False)
        Me.gbUserType.ResumeLayout(False)
        Me.gbUserType.PerformLayout()
        Me.gbBranchAccess.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.tabInfo.ResumeLayout(False)
        Me.tabInfo.PerformLayout()
        Me.tabSettings.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Label41 As Label
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents Label84 As Label
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents Label83 As Label
    Friend WithEvents txtLogin As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtPasswordConfirm As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtName As TextBox
    Friend WithEvents chkCanManageOtherUsers As CheckBox
    Friend WithEvents Label6 As Label
    Friend WithEvents cmbAutorise As ComboBox
    Friend WithEvents lwPermissions As System.Windows.Forms.ListView
    Friend WithEvents CHListTableName As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHOrganizeStructure As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHCreate As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHRemove As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHUpdate As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHAssignCategory As System.Windows.Forms.ColumnHeader
    Friend WithEvents CHExport As System.Windows.Forms.ColumnHeader
    Friend WithEvents gbListPermissions As GroupBox
    Friend WithEvents chkExport As CheckBox
    Friend WithEvents chkAssignCategory As CheckBox
    Friend WithEvents chkRemove As CheckBox
    Friend WithEvents chkUpdate As CheckBox
    Friend WithEvents chkCreate As CheckBox
    Friend WithEvents chkOrganizeStructure As CheckBox
    Friend WithEvents btnNonePermissions As Button
    Friend WithEvents btnAllPermissions As Button
    Friend WithEvents chkBalanceWin As CheckBox
    Friend WithEvents chkFilterWin As CheckBox
    Friend WithEvents chkRestrictedMode As CheckBox
    Friend WithEvents gbListPermissionsPanel As GroupBox
    Friend WithEvents btnNoAccess As Button
    Friend WithEvents btnFullAccess As Button
    Friend WithEvents rbApplicationUser As RadioButton
    Friend WithEvents rbNTGroup As RadioButton
    Friend WithEvents gbUserType As GroupBox
    Friend WithEvents btnSelectADObject As Button
    Friend WithEvents rbWinAuth As RadioButton
    Friend WithEvents lstBranchAccess As ListBox
    Friend WithEvents gbBranchAccess As GroupBox
    Friend WithEvents chkIsAdmin As CheckBox
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tabInfo As TabPage
    Friend WithEvents txtTel As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents tabSettings As TabPage
    Friend WithEvents txtComment As TextBox
    Friend WithEvents Label5 As Label
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Logme
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Logme))
        Me.btOpen = New System.Windows.Forms.Button
        Me.btCancel = New System.Windows.Forms.Button
        Me.txtLogin = New System.Windows.Forms.TextBox
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.chkAutoLogin = New System.Windows.Forms.CheckBox()
        Me.gbUserType = New System.Windows.Forms.GroupBox()
        Me.rbWinAuth = New System.Windows.Forms.RadioButton()
        Me.btnSelectADObject = New System.Windows.Forms.Button()
        Me.lblUserType = New System.Windows.Forms.Label()
        Me.btnSelectNTGroup = New System.Windows.Forms.Button()
        Me.rbNTGroup = New System.Windows.Forms.RadioButton()
        Me.rbApplicationUser = New System.Windows.Forms.RadioButton()
        Me.gbUserType.SuspendLayout()
        Me.SuspendLayout()
        '
        'btOpen
        '
        resources.ApplyResources(Me.btOpen, "btOpen")
        Me.btOpen.Name = "btOpen"
        '
        'btCancel
        '
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        resources.ApplyResources(Me.btCancel, "btCancel")
        Me.btCancel.Name = "btCancel"
        '
        'txtLogin
        '
        resources.ApplyResources(Me.txtLogin, "txtLogin")
        Me.txtLogin.Name = "txtLogin"
        '
        'txtPassword
        '
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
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
        'chkAutoLogin
        '
        resources.ApplyResources(Me.chkAutoLogin, "chkAutoLogin")
        Me.chkAutoLogin.Name = "chkAutoLogin"
        '
        'gbUserType
        '
        Me.gbUserType.Controls.Add(Me.rbWinAuth)
        Me.gbUserType.Controls.Add(Me.btnSelectADObject)
        Me.gbUserType.Controls.Add(Me.lblUserType)
        Me.gbUserType.Controls.Add(Me.btnSelectNTGroup)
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
        'lblUserType
        '
        resources.ApplyResources(Me.lblUserType, "lblUserType")
        Me.lblUserType.Name = "lblUserType"
        '
        'btnSelectNTGroup
        '
        resources.ApplyResources(Me.btnSelectNTGroup, "btnSelectNTGroup")
        Me.btnSelectNTGroup.Name = "btnSelectNTGroup"
        Me.btnSelectNTGroup.UseVisualStyleBackColor = True
        '
        'rbNTGroup
        '
        resources.ApplyResources(Me.rbNTGroup, "rbNTGroup")
        Me.rbNTGroup.Name = "rbNTGroup"
        Me.rbNTGroup.TabStop = True
        Me.rbNTGroup.UseVisualStyleBackColor = True
        '
        'rbApplicationUser
        '
        resources.ApplyResources(Me.rbApplicationUser, "rbApplicationUser")
        Me.rbApplicationUser.Name = "rbApplicationUser"
        Me.rbApplicationUser.TabStop = True
        Me.rbApplicationUser.UseVisualStyleBackColor = True
        '
        'Logme
        '
        Me.AcceptButton = Me.btOpen
        resources.ApplyResources(Me, "$this")
        Me.CancelButton = Me.btCancel
        Me.Controls.Add(Me.gbUserType)
        Me.Controls.Add(Me.chkAutoLogin)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtLogin)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btOpen)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Logme"
        Me.gbUserType.ResumeLayout(False)
        Me.gbUserType.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btOpen As System.Windows.Forms.Button
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents txtLogin As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkAutoLogin As System.Windows.Forms.CheckBox
    Friend WithEvents gbUserType As System.Windows.Forms.GroupBox
    Friend WithEvents btnSelectNTGroup As System.Windows.Forms.Button
    Friend WithEvents rbNTGroup As System.Windows.Forms.RadioButton
    Friend WithEvents rbApplicationUser As System.Windows.Forms.RadioButton
    Friend WithEvents btnSelectADObject As System.Windows.Forms.Button
    Friend WithEvents rbWinAuth As System.Windows.Forms.RadioButton
    Friend WithEvents lblUserType As System.Windows.Forms.Label
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserBranchAccessForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserBranchAccessForm))
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnFullAccess = New System.Windows.Forms.Button()
        Me.btnSelectNone = New System.Windows.Forms.Button()
        Me.lstBranchAccess = New System.Windows.Forms.ListBox()
        Me.lblBUList = New System.Windows.Forms.Label()
        Me.gbListPermissions = New System.Windows.Forms.GroupBox()
        Me.chkView = New System.Windows.Forms.CheckBox()
        Me.btnNonePermissions = New System.Windows.Forms.Button()
        Me.btnAllPermissions = New System.Windows.Forms.Button()
        Me.chkExport = New System.Windows.Forms.CheckBox()
        Me.chkAssignCategory = New System.Windows.Forms.CheckBox()
        Me.chkRemove = New System.Windows.Forms.CheckBox()
        Me.chkUpdate = New System.Windows.Forms.CheckBox()
        Me.chkCreate = New System.Windows.Forms.CheckBox()
        Me.chkOrganizeStructure = New System.Windows.Forms.CheckBox()
        Me.gbListPermissions.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeView1
        '
        resources.ApplyResources(Me.TreeView1, "TreeView1")
        Me.TreeView1.CheckBoxes = True
        Me.TreeView1.HideSelection = False
        Me.TreeView1.Name = "TreeView1"
        '
        'btnOK
        '
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.Name = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnFullAccess
        '
        resources.ApplyResources(Me.btnFullAccess, "btnFullAccess")
        Me.btnFullAccess.Name = "btnFullAccess"
        Me.btnFullAccess.UseVisualStyleBackColor = True
        '
        'btnSelectNone
        '
        resources.ApplyResources(Me.btnSelectNone, "btnSelectNone")
        Me.btnSelectNone.Name = "btnSelectNone"
        Me.btnSelectNone.UseVisualStyleBackColor = True
        '
        'lstBranchAccess
        '
        resources.ApplyResources(Me.lstBranchAccess, "lstBranchAccess")
        Me.lstBranchAccess.FormattingEnabled = True
        Me.lstBranchAccess.Name = "lstBranchAccess"
        '
        'lblBUList
        '
        resources.ApplyResources(Me.lblBUList, "lblBUList")
        Me.lblBUList.Name = "lblBUList"
        '
        'gbListPermissions
        '
        resources.ApplyResources(Me.gbListPermissions, "gbListPermissions")
        Me.gbListPermissions.Controls.Add(Me.chkView)
        Me.gbListPermissions.Controls.Add(Me.btnNonePermissions)
        Me.gbListPermissions.Controls.Add(Me.btnAllPermissions)
        Me.gbListPermissions.Controls.Add(Me.chkExport)
        Me.gbListPermissions.Controls.Add(Me.chkAssignCategory)
        Me.gbListPermissions.Controls.Add(Me.chkRemove)
        Me.gbListPermissions.Controls.Add(Me.chkUpdate)
        Me.gbListPermissions.Controls.Add(Me.chkCreate)
        Me.gbListPermissions.Controls.Add(Me.chkOrganizeStructure)
        Me.gbListPermissions.Name = "gbListPermissions"
        Me.gbListPermissions.TabStop = False
        '
        'chkView
        '
        resources.ApplyResources(Me.chkView, "chkView")
        Me.chkView.Name = "chkView"
        Me.chkView.Tag = "2"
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
        'UserBranchAccessForm
        '
        Me.AcceptButton = Me.btnOK
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.CancelButton = Me.btnCancel
        Me.ControlBox = False
        Me.Controls.Add(Me.gbListPermissions)
        Me.Controls.Add(Me.lblBUList)
        Me.Controls.Add(Me.lstBranchAccess)
        Me.Controls.Add(Me.btnSelectNone)
        Me.Controls.Add(Me.btnFullAccess)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.TreeView1)
        Me.MinimizeBox = False
        Me.Name = "UserBranchAccessForm"
        Me.gbListPermissions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TreeView1 As TreeView
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnFullAccess As Button
    Friend WithEvents btnSelectNone As Button
    Friend WithEvents lstBranchAccess As ListBox
    Friend WithEvents lblBUList As Label
    Friend WithEvents gbListPermissions As GroupBox
    Friend WithEvents btnNonePermissions As Button
    Friend WithEvents btnAllPermissions As Button
    Friend WithEvents chkExport As CheckBox
    Friend WithEvents chkAssignCategory As CheckBox
    Friend WithEvents chkRemove As CheckBox
    Friend WithEvents chkUpdate As CheckBox
    Friend WithEvents chkCreate As CheckBox
    Friend WithEvents chkOrganizeStructure As CheckBox
    Friend WithEvents chkView As CheckBox
End Class

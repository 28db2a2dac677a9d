<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BUUserAccess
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BUUserAccess))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.gbListPermissions = New System.Windows.Forms.GroupBox()
        Me.btnNonePermissions = New System.Windows.Forms.Button()
        Me.btnAllPermissions = New System.Windows.Forms.Button()
        Me.chkUpdateWorkbook = New System.Windows.Forms.CheckBox()
        Me.chkUpdateProject = New System.Windows.Forms.CheckBox()
        Me.chkViewWorkbook = New System.Windows.Forms.CheckBox()
        Me.chkViewProject = New System.Windows.Forms.CheckBox()
        Me.lwPermissions = New System.Windows.Forms.ListView()
        Me.CHUserName = New System.Windows.Forms.ColumnHeader()
        Me.CHView = New System.Windows.Forms.ColumnHeader()
        Me.CHViewWbks = New System.Windows.Forms.ColumnHeader()
        Me.CHUpdate = New System.Windows.Forms.ColumnHeader()
        Me.CHEditWbks = New System.Windows.Forms.ColumnHeader()
        Me.btnNoAccess = New System.Windows.Forms.Button()
        Me.btnFullAccess = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.chkAllUsersAccess = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gbListPermissions.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'Cancel_Button
        '
        resources.ApplyResources(Me.Cancel_Button, "Cancel_Button")
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Name = "Cancel_Button"
        '
        'OK_Button
        '
        resources.ApplyResources(Me.OK_Button, "OK_Button")
        Me.OK_Button.Name = "OK_Button"
        '
        'TreeView1
        '
        Me.TreeView1.HideSelection = False
        resources.ApplyResources(Me.TreeView1, "TreeView1")
        Me.TreeView1.Name = "TreeView1"
        '
        'gbListPermissions
        '
        Me.gbListPermissions.Controls.Add(Me.btnNonePermissions)
        Me.gbListPermissions.Controls.Add(Me.btnAllPermissions)
        Me.gbListPermissions.Controls.Add(Me.chkUpdateWorkbook)
        Me.gbListPermissions.Controls.Add(Me.chkUpdateProject)
        Me.gbListPermissions.Controls.Add(Me.chkViewWorkbook)
        Me.gbListPermissions.Controls.Add(Me.chkViewProject)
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
        'chkUpdateWorkbook
        '
        resources.ApplyResources(Me.chkUpdateWorkbook, "chkRemove")
        Me.chkUpdateWorkbook.Name = "chkRemove"
        Me.chkUpdateWorkbook.Tag = "4"
        '
        'chkUpdateProject
        '
        resources.ApplyResources(Me.chkUpdateProject, "chkUpdate")
        Me.chkUpdateProject.Name = "chkUpdate"
        Me.chkUpdateProject.Tag = "3"
        '
        'chkViewWorkbook
        '
        resources.ApplyResources(Me.chkViewWorkbook, "chkCreate")
        Me.chkViewWorkbook.Name = "chkCreate"
        Me.chkViewWorkbook.Tag = "2"
        '
        'chkViewProject
        '
        resources.ApplyResources(Me.chkViewProject, "chkOrganizeStructure")
        Me.chkViewProject.Name = "chkOrganizeStructure"
        Me.chkViewProject.Tag = "1"
        '
        'lwPermissions
        '
        Me.lwPermissions.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.CHUserName, Me.CHView, Me.CHViewWbks, Me.CHUpdate, Me.CHEditWbks})
        resources.ApplyResources(Me.lwPermissions, "lwPermissions")
        Me.lwPermissions.FullRowSelect = True
        Me.lwPermissions.GridLines = True
        Me.lwPermissions.HideSelection = False
        Me.lwPermissions.MultiSelect = False
        Me.lwPermissions.Name = "lwPermissions"
        Me.lwPermissions.UseCompatibleStateImageBehavior = False
        Me.lwPermissions.View = System.Windows.Forms.View.Details
        '
        'CHUserName
        '
        resources.ApplyResources(Me.CHUserName, "CHUserName")
        '
        'CHView
        '
        resources.ApplyResources(Me.CHView, "CHView")
        '
        'CHViewWbks
        '
        resources.ApplyResources(Me.CHViewWbks, "CHViewWbks")
        '
        'CHUpdate
        '
        resources.ApplyResources(Me.CHUpdate, "CHUpdate")
        '
        'CHEditWbks
        '
        resources.ApplyResources(Me.CHEditWbks, "CHEditWbks")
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
        'Button4
        '
        resources.ApplyResources(Me.Button4, "Button4")
        Me.Button4.Name = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'chkAllUsersAccess
        '
        resources.ApplyResources(Me.chkAllUsersAccess, "chkAllUsersAccess")
        Me.chkAllUsersAccess.Name = "chkAllUsersAccess"
        Me.chkAllUsersAccess.UseVisualStyleBackColor = True
        '
        'BUUserAccess
        '
        Me.AcceptButton = Me.OK_Button
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.CancelButton = Me.Cancel_Button
        Me.Controls.Add(Me.chkAllUsersAccess)
        Me.Controls.Add(Me.btnNoAccess)
        Me.Controls.Add(Me.btnFullAccess)
        Me.Controls.Add(Me.lwPermissions)
        Me.Controls.Add(Me.gbListPermissions)
        Me.Controls.Add(Me.TreeView1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BUUserAccess"
        Me.ShowInTaskbar = False
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.gbListPermissions.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents TreeView1 As TreeView
    Friend WithEvents gbListPermissions As GroupBox
    Friend WithEvents btnNonePermissions As Button
    Friend WithEvents btnAllPermissions As Button
    Friend WithEvents chkUpdateWorkbook As CheckBox
    Friend WithEvents chkUpdateProject As CheckBox
    Friend WithEvents chkViewProject As CheckBox
    Friend WithEvents chkViewWorkbook As CheckBox
    Friend WithEvents lwPermissions As ListView
    Friend WithEvents CHUserName As ColumnHeader
    Friend WithEvents CHView As ColumnHeader
    Friend WithEvents CHViewWbks As ColumnHeader
    Friend WithEvents CHUpdate As ColumnHeader
    Friend WithEvents CHEditWbks As ColumnHeader
    Friend WithEvents btnNoAccess As Button
    Friend WithEvents btnFullAccess As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents chkAllUsersAccess As CheckBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgPMValidations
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dlgPMValidations))
    Me.OK_Button = New System.Windows.Forms.Button()
    Me.txtPMValidations = New System.Windows.Forms.TextBox()
    Me.SuspendLayout()
    '
    'OK_Button
    '
    resources.ApplyResources(Me.OK_Button, "OK_Button")
    Me.OK_Button.Name = "OK_Button"
    '
    'txtPMValidations
    '
    resources.ApplyResources(Me.txtPMValidations, "txtPMValidations")
    Me.txtPMValidations.BackColor = System.Drawing.SystemColors.Window
    Me.txtPMValidations.Name = "txtPMValidations"
    Me.txtPMValidations.ReadOnly = true
    '
    'dlgPMValidations
    '
    Me.AcceptButton = Me.OK_Button
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
    resources.ApplyResources(Me, "$this")
    Me.Controls.Add(Me.OK_Button)
    Me.Controls.Add(Me.txtPMValidations)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.MaximizeBox = false
    Me.MinimizeBox = false
    Me.Name = "dlgPMValidations"
    Me.ShowInTaskbar = false
    Me.ResumeLayout(false)
    Me.PerformLayout

End Sub
Friend WithEvents OK_Button As System.Windows.Forms.Button
  Friend WithEvents txtPMValidations As System.Windows.Forms.TextBox
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadUpgradeDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DownloadUpgradeDialog))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblSourceURI = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.lblDestURI = New System.Windows.Forms.Label()
        Me.lblNewVersion = New System.Windows.Forms.Label()
        Me.lblCurrentVersion = New System.Windows.Forms.Label()
        Me.btnDownloadFromDB = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        resources.ApplyResources(Me.ProgressBar1, "ProgressBar1")
        Me.ProgressBar1.Name = "ProgressBar1"
        '
        'lblSourceURI
        '
        resources.ApplyResources(Me.lblSourceURI, "lblSourceURI")
        Me.lblSourceURI.Name = "lblSourceURI"
        '
        'lblProgress
        '
        resources.ApplyResources(Me.lblProgress, "lblProgress")
        Me.lblProgress.Name = "lblProgress"
        '
        'lblDestURI
        '
        resources.ApplyResources(Me.lblDestURI, "lblDestURI")
        Me.lblDestURI.Name = "lblDestURI"
        '
        'lblNewVersion
        '
        resources.ApplyResources(Me.lblNewVersion, "lblNewVersion")
        Me.lblNewVersion.Name = "lblNewVersion"
        '
        'lblCurrentVersion
        '
        resources.ApplyResources(Me.lblCurrentVersion, "lblCurrentVersion")
        Me.lblCurrentVersion.Name = "lblCurrentVersion"
        '
        'btnDownloadFromDB
        '
        resources.ApplyResources(Me.btnDownloadFromDB, "btnDownloadFromDB")
        Me.btnDownloadFromDB.Name = "btnDownloadFromDB"
        Me.btnDownloadFromDB.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        resources.ApplyResources(Me.btnClose, "btnClose")
        Me.btnClose.Name = "btnClose"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'DownloadUpgradeDialog
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ControlBox = False
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnDownloadFromDB)
        Me.Controls.Add(Me.lblCurrentVersion)
        Me.Controls.Add(Me.lblNewVersion)
        Me.Controls.Add(Me.lblDestURI)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.lblSourceURI)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Name = "DownloadUpgradeDialog"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents lblSourceURI As Label
    Friend WithEvents lblProgress As Label
    Friend WithEvents lblDestURI As Label
    Friend WithEvents lblNewVersion As Label
    Friend WithEvents lblCurrentVersion As Label
    Friend WithEvents btnDownloadFromDB As Button
    Friend WithEvents btnClose As Button
End Class

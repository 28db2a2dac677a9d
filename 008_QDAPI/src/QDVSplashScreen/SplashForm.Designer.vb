Namespace QDAPI.QDVSplashScreen
Partial Class SplashForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer = Nothing

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SplashForm))
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.PictureBoxLogoCompany = New System.Windows.Forms.PictureBox()
        Me.LabelCompany = New System.Windows.Forms.Label()
        Me.LabelForExclusiveUseOf = New System.Windows.Forms.Label()
        Me.PictureBoxPoweredByQDV = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBoxLogoCompany, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxPoweredByQDV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Name = "Label3"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'LinkLabel1
        '
        resources.ApplyResources(Me.LinkLabel1, "LinkLabel1")
        Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.TabStop = True
        '
        'PictureBoxLogoCompany
        '
        Me.PictureBoxLogoCompany.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.PictureBoxLogoCompany, "PictureBoxLogoCompany")
        Me.PictureBoxLogoCompany.Name = "PictureBoxLogoCompany"
        Me.PictureBoxLogoCompany.TabStop = False
        '
        'LabelCompany
        '
        Me.LabelCompany.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.LabelCompany, "LabelCompany")
        Me.LabelCompany.Name = "LabelCompany"
        '
        'LabelForExclusiveUseOf
        '
        Me.LabelForExclusiveUseOf.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.LabelForExclusiveUseOf, "LabelForExclusiveUseOf")
        Me.LabelForExclusiveUseOf.Name = "LabelForExclusiveUseOf"
        '
        'PictureBoxPoweredByQDV
        '
        Me.PictureBoxPoweredByQDV.Image = Global.My.Resources.Resources.PoweredByQDV
        resources.ApplyResources(Me.PictureBoxPoweredByQDV, "PictureBoxPoweredByQDV")
        Me.PictureBoxPoweredByQDV.Name = "PictureBoxPoweredByQDV"
        Me.PictureBoxPoweredByQDV.TabStop = False
        '
        'SplashForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = Global.My.Resources.Resources.Splash_Screen_Blue
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.PictureBoxPoweredByQDV)
        Me.Controls.Add(Me.LabelForExclusiveUseOf)
        Me.Controls.Add(Me.LabelCompany)
        Me.Controls.Add(Me.PictureBoxLogoCompany)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "SplashForm"
        Me.ShowInTaskbar = False
        Me.TopMost = True
        CType(Me.PictureBoxLogoCompany, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxPoweredByQDV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents PictureBoxLogoCompany As PictureBox
    Friend WithEvents LabelCompany As Label
    Friend WithEvents LabelForExclusiveUseOf As Label
    Friend WithEvents PictureBoxPoweredByQDV As PictureBox
End Class
End Namespace

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.btnInit = New System.Windows.Forms.Button()
        Me.btnClearLabel = New System.Windows.Forms.Button()
        Me.nupInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkStartTLS = New System.Windows.Forms.CheckBox()
        Me.btnEncryptPsw = New System.Windows.Forms.Button()
        Me.txtPsw = New System.Windows.Forms.TextBox()
        Me.txtEncPsw = New System.Windows.Forms.TextBox()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtPortNo = New System.Windows.Forms.TextBox()
        Me.txtServerName = New System.Windows.Forms.TextBox()
        Me.btnSendMail = New System.Windows.Forms.Button()
        Me.txtTo = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtSubject = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.gbEmailSettings = New System.Windows.Forms.GroupBox()
        Me.btnChangeEmail = New System.Windows.Forms.Button()
        Me.gbTestMail = New System.Windows.Forms.GroupBox()
        Me.rtbOutput = New System.Windows.Forms.RichTextBox()
        Me.chkWrapText = New System.Windows.Forms.CheckBox()
        Me.chkProjectTrackingInstalled = New System.Windows.Forms.CheckBox()
        Me.chkEETrackingInstalled = New System.Windows.Forms.CheckBox()
        Me.chkDoNotSendEmails = New System.Windows.Forms.CheckBox()
        CType(Me.nupInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbEmailSettings.SuspendLayout()
        Me.gbTestMail.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnInit
        '
        resources.ApplyResources(Me.btnInit, "btnInit")
        Me.btnInit.Name = "btnInit"
        Me.btnInit.UseVisualStyleBackColor = True
        '
        'btnClearLabel
        '
        resources.ApplyResources(Me.btnClearLabel, "btnClearLabel")
        Me.btnClearLabel.Name = "btnClearLabel"
        Me.btnClearLabel.UseVisualStyleBackColor = True
        '
        'nupInterval
        '
        resources.ApplyResources(Me.nupInterval, "nupInterval")
        Me.nupInterval.Name = "nupInterval"
        Me.nupInterval.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'chkStartTLS
        '
        resources.ApplyResources(Me.chkStartTLS, "chkStartTLS")
        Me.chkStartTLS.Checked = True
        Me.chkStartTLS.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStartTLS.Name = "chkStartTLS"
        Me.chkStartTLS.UseVisualStyleBackColor = True
        '
        'btnEncryptPsw
        '
        resources.ApplyResources(Me.btnEncryptPsw, "btnEncryptPsw")
        Me.btnEncryptPsw.Name = "btnEncryptPsw"
        Me.btnEncryptPsw.UseVisualStyleBackColor = True
        '
        'txtPsw
        '
        resources.ApplyResources(Me.txtPsw, "txtPsw")
        Me.txtPsw.Name = "txtPsw"
        '
        'txtEncPsw
        '
        resources.ApplyResources(Me.txtEncPsw, "txtEncPsw")
        Me.txtEncPsw.Name = "txtEncPsw"
        Me.txtEncPsw.ReadOnly = True
        '
        'txtUserName
        '
        resources.ApplyResources(Me.txtUserName, "txtUserName")
        Me.txtUserName.Name = "txtUserName"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.Name = "Label5"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'txtPortNo
        '
        resources.ApplyResources(Me.txtPortNo, "txtPortNo")
        Me.txtPortNo.Name = "txtPortNo"
        '
        'txtServerName
        '
        resources.ApplyResources(Me.txtServerName, "txtServerName")
        Me.txtServerName.Name = "txtServerName"
        '
        'btnSendMail
        '
        resources.ApplyResources(Me.btnSendMail, "btnSendMail")
        Me.btnSendMail.Name = "btnSendMail"
        Me.btnSendMail.UseVisualStyleBackColor = True
        '
        'txtTo
        '
        resources.ApplyResources(Me.txtTo, "txtTo")
        Me.txtTo.Name = "txtTo"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'txtSubject
        '
        resources.ApplyResources(Me.txtSubject, "txtSubject")
        Me.txtSubject.Name = "txtSubject"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'btnStart
        '
        resources.ApplyResources(Me.btnStart, "btnStart")
        Me.btnStart.Name = "btnStart"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'gbEmailSettings
        '
        Me.gbEmailSettings.Controls.Add(Me.btnChangeEmail)
        Me.gbEmailSettings.Controls.Add(Me.Label3)
        Me.gbEmailSettings.Controls.Add(Me.txtPsw)
        Me.gbEmailSettings.Controls.Add(Me.txtUserName)
        Me.gbEmailSettings.Controls.Add(Me.Label4)
        Me.gbEmailSettings.Controls.Add(Me.Label5)
        Me.gbEmailSettings.Controls.Add(Me.Label6)
        Me.gbEmailSettings.Controls.Add(Me.txtPortNo)
        Me.gbEmailSettings.Controls.Add(Me.txtServerName)
        Me.gbEmailSettings.Controls.Add(Me.chkStartTLS)
        resources.ApplyResources(Me.gbEmailSettings, "gbEmailSettings")
        Me.gbEmailSettings.Name = "gbEmailSettings"
        Me.gbEmailSettings.TabStop = False
        '
        'btnChangeEmail
        '
        resources.ApplyResources(Me.btnChangeEmail, "btnChangeEmail")
        Me.btnChangeEmail.Name = "btnChangeEmail"
        Me.btnChangeEmail.UseVisualStyleBackColor = True
        '
        'gbTestMail
        '
        Me.gbTestMail.Controls.Add(Me.Label7)
        Me.gbTestMail.Controls.Add(Me.btnSendMail)
        Me.gbTestMail.Controls.Add(Me.txtTo)
        Me.gbTestMail.Controls.Add(Me.Label8)
        Me.gbTestMail.Controls.Add(Me.txtSubject)
        resources.ApplyResources(Me.gbTestMail, "gbTestMail")
        Me.gbTestMail.Name = "gbTestMail"
        Me.gbTestMail.TabStop = False
        '
        'rtbOutput
        '
        resources.ApplyResources(Me.rtbOutput, "rtbOutput")
        Me.rtbOutput.Name = "rtbOutput"
        Me.rtbOutput.ReadOnly = True
        '
        'chkWrapText
        '
        resources.ApplyResources(Me.chkWrapText, "chkWrapText")
        Me.chkWrapText.Checked = True
        Me.chkWrapText.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWrapText.Name = "chkWrapText"
        Me.chkWrapText.UseVisualStyleBackColor = True
        '
        'chkProjectTrackingInstalled
        '
        resources.ApplyResources(Me.chkProjectTrackingInstalled, "chkProjectTrackingInstalled")
        Me.chkProjectTrackingInstalled.Name = "chkProjectTrackingInstalled"
        Me.chkProjectTrackingInstalled.UseVisualStyleBackColor = True
        '
        'chkEETrackingInstalled
        '
        resources.ApplyResources(Me.chkEETrackingInstalled, "chkEETrackingInstalled")
        Me.chkEETrackingInstalled.Name = "chkEETrackingInstalled"
        Me.chkEETrackingInstalled.UseVisualStyleBackColor = True
        '
        'chkDoNotSendEmails
        '
        resources.ApplyResources(Me.chkDoNotSendEmails, "chkDoNotSendEmails")
        Me.chkDoNotSendEmails.Name = "chkDoNotSendEmails"
        Me.chkDoNotSendEmails.UseVisualStyleBackColor = True
        '
        'Form1
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkDoNotSendEmails)
        Me.Controls.Add(Me.chkEETrackingInstalled)
        Me.Controls.Add(Me.chkProjectTrackingInstalled)
        Me.Controls.Add(Me.chkWrapText)
        Me.Controls.Add(Me.rtbOutput)
        Me.Controls.Add(Me.gbTestMail)
        Me.Controls.Add(Me.gbEmailSettings)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.txtEncPsw)
        Me.Controls.Add(Me.btnEncryptPsw)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.nupInterval)
        Me.Controls.Add(Me.btnClearLabel)
        Me.Controls.Add(Me.btnInit)
        Me.Name = "Form1"
        CType(Me.nupInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbEmailSettings.ResumeLayout(False)
        Me.gbEmailSettings.PerformLayout()
        Me.gbTestMail.ResumeLayout(False)
        Me.gbTestMail.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnInit As System.Windows.Forms.Button
    Friend WithEvents btnClearLabel As System.Windows.Forms.Button
    Friend WithEvents nupInterval As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkStartTLS As System.Windows.Forms.CheckBox
    Friend WithEvents btnEncryptPsw As System.Windows.Forms.Button
    Friend WithEvents txtPsw As System.Windows.Forms.TextBox
    Friend WithEvents txtEncPsw As System.Windows.Forms.TextBox
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtPortNo As System.Windows.Forms.TextBox
    Friend WithEvents txtServerName As System.Windows.Forms.TextBox
    Friend WithEvents btnSendMail As System.Windows.Forms.Button
    Friend WithEvents txtTo As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtSubject As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents gbEmailSettings As System.Windows.Forms.GroupBox
    Friend WithEvents gbTestMail As System.Windows.Forms.GroupBox
    Friend WithEvents btnChangeEmail As System.Windows.Forms.Button
    Friend WithEvents rtbOutput As System.Windows.Forms.RichTextBox
    Friend WithEvents chkWrapText As System.Windows.Forms.CheckBox
    Friend WithEvents chkProjectTrackingInstalled As System.Windows.Forms.CheckBox
    Friend WithEvents chkEETrackingInstalled As System.Windows.Forms.CheckBox
    Friend WithEvents chkDoNotSendEmails As System.Windows.Forms.CheckBox

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CodeRequest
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CodeRequest))
        Me.btnSendRequest = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtCompany = New System.Windows.Forms.TextBox()
        Me.txtRequestorName = New System.Windows.Forms.TextBox()
        Me.txtRequestorTel = New System.Windows.Forms.TextBox()
        Me.txtRequestorEmail = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtMaxNoOfUsers = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtDBID = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnWriteCode = New System.Windows.Forms.Button()
        Me.txtDBName = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.rbSimultaneous = New System.Windows.Forms.RadioButton()
        Me.rbDeclared = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'btnSendRequest
        '
        resources.ApplyResources(Me.btnSendRequest, "btnSendRequest")
        Me.btnSendRequest.Name = "btnSendRequest"
        Me.btnSendRequest.UseVisualStyleBackColor = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.ForeColor = System.Drawing.SystemColors.HotTrack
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
        'txtCompany
        '
        resources.ApplyResources(Me.txtCompany, "txtCompany")
        Me.txtCompany.Name = "txtCompany"
        '
        'txtRequestorName
        '
        resources.ApplyResources(Me.txtRequestorName, "txtRequestorName")
        Me.txtRequestorName.Name = "txtRequestorName"
        '
        'txtRequestorTel
        '
        resources.ApplyResources(Me.txtRequestorTel, "txtRequestorTel")
        Me.txtRequestorTel.Name = "txtRequestorTel"
        '
        'txtRequestorEmail
        '
        resources.ApplyResources(Me.txtRequestorEmail, "txtRequestorEmail")
        Me.txtRequestorEmail.Name = "txtRequestorEmail"
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Name = "Label6"
        '
        'txtMaxNoOfUsers
        '
        resources.ApplyResources(Me.txtMaxNoOfUsers, "txtMaxNoOfUsers")
        Me.txtMaxNoOfUsers.Name = "txtMaxNoOfUsers"
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.Name = "Label7"
        '
        'txtDBID
        '
        resources.ApplyResources(Me.txtDBID, "txtDBID")
        Me.txtDBID.Name = "txtDBID"
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Name = "Label8"
        '
        'txtCode
        '
        resources.ApplyResources(Me.txtCode, "txtCode")
        Me.txtCode.Name = "txtCode"
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Name = "Label10"
        '
        'btnWriteCode
        '
        resources.ApplyResources(Me.btnWriteCode, "btnWriteCode")
        Me.btnWriteCode.Name = "btnWriteCode"
        Me.btnWriteCode.UseVisualStyleBackColor = True
        '
        'txtDBName
        '
        resources.ApplyResources(Me.txtDBName, "txtDBName")
        Me.txtDBName.Name = "txtDBName"
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Name = "Label9"
        '
        'rbSimultaneous
        '
        resources.ApplyResources(Me.rbSimultaneous, "rbSimultaneous")
        Me.rbSimultaneous.Checked = True
        Me.rbSimultaneous.Name = "rbSimultaneous"
        Me.rbSimultaneous.TabStop = True
        Me.rbSimultaneous.UseVisualStyleBackColor = True
        '
        'rbDeclared
        '
        resources.ApplyResources(Me.rbDeclared, "rbDeclared")
        Me.rbDeclared.Name = "rbDeclared"
        Me.rbDeclared.UseVisualStyleBackColor = True
        '
        'CodeRequest
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.rbDeclared)
        Me.Controls.Add(Me.rbSimultaneous)
        Me.Controls.Add(Me.txtDBName)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.btnWriteCode)
        Me.Controls.Add(Me.txtCode)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtDBID)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtMaxNoOfUsers)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtRequestorEmail)
        Me.Controls.Add(Me.txtRequestorTel)
        Me.Controls.Add(Me.txtRequestorName)
        Me.Controls.Add(Me.txtCompany)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnSendRequest)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CodeRequest"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnSendRequest As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtCompany As TextBox
    Friend WithEvents txtRequestorName As TextBox
    Friend WithEvents txtRequestorTel As TextBox
    Friend WithEvents txtRequestorEmail As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtMaxNoOfUsers As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtDBID As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents txtCode As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents btnWriteCode As Button
    Friend WithEvents txtDBName As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents rbSimultaneous As RadioButton
    Friend WithEvents rbDeclared As RadioButton
End Class

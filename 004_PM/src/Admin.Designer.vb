<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Admin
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Admin))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabNumerotation = New System.Windows.Forms.TabPage()
        Me.lblFixedText = New System.Windows.Forms.Label()
        Me.txtFixedTextSuffix = New System.Windows.Forms.TextBox()
        Me.txtFixedTextNext2 = New System.Windows.Forms.TextBox()
        Me.txtFixedTextNext1 = New System.Windows.Forms.TextBox()
        Me.txtFixedTextPrefix = New System.Windows.Forms.TextBox()
        Me.cmbSuffixLen = New System.Windows.Forms.ComboBox()
        Me.cmbSuffix = New System.Windows.Forms.ComboBox()
        Me.lblSuffix2 = New System.Windows.Forms.Label()
        Me.rbNum3 = New System.Windows.Forms.RadioButton()
        Me.rbNum2 = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rbNum1 = New System.Windows.Forms.RadioButton()
        Me.btnNumApply = New System.Windows.Forms.Button()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.cmbNext2Len = New System.Windows.Forms.ComboBox()
        Me.cmbNumberLen = New System.Windows.Forms.ComboBox()
        Me.cmbNext1Len = New System.Windows.Forms.ComboBox()
        Me.cmbPrefixLen = New System.Windows.Forms.ComboBox()
        Me.cmbNext1 = New System.Windows.Forms.ComboBox()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cmbNext2 = New System.Windows.Forms.ComboBox()
        Me.cmbNumber = New System.Windows.Forms.ComboBox()
        Me.cmbPrefix = New System.Windows.Forms.ComboBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.tabParametres = New System.Windows.Forms.TabPage()
        Me.gbAllowedDocTypes = New System.Windows.Forms.GroupBox()
        Me.rbParamLienDoc = New System.Windows.Forms.RadioButton()
        Me.rbParamLien = New System.Windows.Forms.RadioButton()
        Me.rbParamDoc = New System.Windows.Forms.RadioButton()
        Me.gbDocuments = New System.Windows.Forms.GroupBox()
        Me.nupMaxFileSize = New System.Windows.Forms.NumericUpDown()
        Me.lblMaxFileSize = New System.Windows.Forms.Label()
        Me.lblDocExtAllowed = New System.Windows.Forms.Label()
        Me.txtAllowedExtensions = New System.Windows.Forms.TextBox()
        Me.btnParamApply = New System.Windows.Forms.Button()
        Me.ttAllowedExtensions = New System.Windows.Forms.ToolTip(Me.components)
        Me.TabControl1.SuspendLayout()
        Me.tabNumerotation.SuspendLayout()
        Me.tabParametres.SuspendLayout()
        Me.gbAllowedDocTypes.SuspendLayout()
        Me.gbDocuments.SuspendLayout()
        CType(Me.nupMaxFileSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.tabNumerotation)
        Me.TabControl1.Controls.Add(Me.tabParametres)
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'tabNumerotation
        '
        Me.tabNumerotation.Controls.Add(Me.lblFixedText)
        Me.tabNumerotation.Controls.Add(Me.txtFixedTextSuffix)
        Me.tabNumerotation.Controls.Add(Me.txtFixedTextNext2)
        Me.tabNumerotation.Controls.Add(Me.txtFixedTextNext1)
        Me.tabNumerotation.Controls.Add(Me.txtFixedTextPrefix)
        Me.tabNumerotation.Controls.Add(Me.cmbSuffixLen)
        Me.tabNumerotation.Controls.Add(Me.cmbSuffix)
        Me.tabNumerotation.Controls.Add(Me.lblSuffix2)
        Me.tabNumerotation.Controls.Add(Me.rbNum3)
        Me.tabNumerotation.Controls.Add(Me.rbNum2)
        Me.tabNumerotation.Controls.Add(Me.Label1)
        Me.tabNumerotation.Controls.Add(Me.rbNum1)
        Me.tabNumerotation.Controls.Add(Me.btnNumApply)
        Me.tabNumerotation.Controls.Add(Me.Label33)
        Me.tabNumerotation.Controls.Add(Me.Label32)
        Me.tabNumerotation.Controls.Add(Me.cmbNext2Len)
        Me.tabNumerotation.Controls.Add(Me.cmbNumberLen)
        Me.tabNumerotation.Controls.Add(Me.cmbNext1Len)
        Me.tabNumerotation.Controls.Add(Me.cmbPrefixLen)
        Me.tabNumerotation.Controls.Add(Me.cmbNext1)
        Me.tabNumerotation.Controls.Add(Me.Label30)
        Me.tabNumerotation.Controls.Add(Me.cmbNext2)
        Me.tabNumerotation.Controls.Add(Me.cmbNumber)
        Me.tabNumerotation.Controls.Add(Me.cmbPrefix)
        Me.tabNumerotation.Controls.Add(Me.Label29)
        Me.tabNumerotation.Controls.Add(Me.Label28)
        Me.tabNumerotation.Controls.Add(Me.Label27)
        resources.ApplyResources(Me.tabNumerotation, "tabNumerotation")
        Me.tabNumerotation.Name = "tabNumerotation"
        Me.tabNumerotation.UseVisualStyleBackColor = True
        '
        'lblFixedText
        '
        resources.ApplyResources(Me.lblFixedText, "lblFixedText")
        Me.lblFixedText.Name = "lblFixedText"
        '
        'txtFixedTextSuffix
        '
        resources.ApplyResources(Me.txtFixedTextSuffix, "txtFixedTextSuffix")
        Me.txtFixedTextSuffix.Name = "txtFixedTextSuffix"
        '
        'txtFixedTextNext2
        '
        resources.ApplyResources(Me.txtFixedTextNext2, "txtFixedTextNext2")
        Me.txtFixedTextNext2.Name = "txtFixedTextNext2"
        '
        'txtFixedTextNext1
        '
        resources.ApplyResources(Me.txtFixedTextNext1, "txtFixedTextNext1")
        Me.txtFixedTextNext1.Name = "txtFixedTextNext1"
        '
        'txtFixedTextPrefix
        '
        resources.ApplyResources(Me.txtFixedTextPrefix, "txtFixedTextPrefix")
        Me.txtFixedTextPrefix.Name = "txtFixedTextPrefix"
        '
        'cmbSuffixLen
        '
        Me.cmbSuffixLen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbSuffixLen, "cmbSuffixLen")
        Me.cmbSuffixLen.Name = "cmbSuffixLen"
        '
        'cmbSuffix
        '
        Me.cmbSuffix.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbSuffix, "cmbSuffix")
        Me.cmbSuffix.Name = "cmbSuffix"
        '
        'lblSuffix2
        '
        resources.ApplyResources(Me.lblSuffix2, "lblSuffix2")
        Me.lblSuffix2.Name = "lblSuffix2"
        '
        'rbNum3
        '
        Me.rbNum3.Checked = True
        resources.ApplyResources(Me.rbNum3, "rbNum3")
        Me.rbNum3.Name = "rbNum3"
        Me.rbNum3.TabStop = True
        '
        'rbNum2
        '
        resources.ApplyResources(Me.rbNum2, "rbNum2")
        Me.rbNum2.Name = "rbNum2"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'rbNum1
        '
        resources.ApplyResources(Me.rbNum1, "rbNum1")
        Me.rbNum1.Name = "rbNum1"
        '
        'btnNumApply
        '
        resources.ApplyResources(Me.btnNumApply, "btnNumApply")
        Me.btnNumApply.Name = "btnNumApply"
        '
        'Label33
        '
        resources.ApplyResources(Me.Label33, "Label33")
        Me.Label33.Name = "Label33"
        '
        'Label32
        '
        resources.ApplyResources(Me.Label32, "Label32")
        Me.Label32.Name = "Label32"
        '
        'cmbNext2Len
        '
        Me.cmbNext2Len.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbNext2Len, "cmbNext2Len")
        Me.cmbNext2Len.Name = "cmbNext2Len"
        '
        'cmbNumberLen
        '
        Me.cmbNumberLen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbNumberLen, "cmbNumberLen")
        Me.cmbNumberLen.Name = "cmbNumberLen"
        '
        'cmbNext1Len
        '
        Me.cmbNext1Len.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbNext1Len, "cmbNext1Len")
        Me.cmbNext1Len.Name = "cmbNext1Len"
        '
        'cmbPrefixLen
        '
        Me.cmbPrefixLen.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbPrefixLen, "cmbPrefixLen")
        Me.cmbPrefixLen.Name = "cmbPrefixLen"
        '
        'cmbNext1
        '
        Me.cmbNext1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbNext1, "cmbNext1")
        Me.cmbNext1.Name = "cmbNext1"
        '
        'Label30
        '
        resources.ApplyResources(Me.Label30, "Label30")
        Me.Label30.Name = "Label30"
        '
        'cmbNext2
        '
        Me.cmbNext2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbNext2, "cmbNext2")
        Me.cmbNext2.Name = "cmbNext2"
        '
        'cmbNumber
        '
        Me.cmbNumber.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbNumber, "cmbNumber")
        Me.cmbNumber.Name = "cmbNumber"
        '
        'cmbPrefix
        '
        Me.cmbPrefix.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cmbPrefix, "cmbPrefix")
        Me.cmbPrefix.Name = "cmbPrefix"
        '
        'Label29
        '
        resources.ApplyResources(Me.Label29, "Label29")
        Me.Label29.Name = "Label29"
        '
        'Label28
        '
        resources.ApplyResources(Me.Label28, "Label28")
        Me.Label28.Name = "Label28"
        '
        'Label27
        '
        resources.ApplyResources(Me.Label27, "Label27")
        Me.Label27.Name = "Label27"
        '
        'tabParametres
        '
        Me.tabParametres.Controls.Add(Me.gbAllowedDocTypes)
        Me.tabParametres.Controls.Add(Me.gbDocuments)
        Me.tabParametres.Controls.Add(Me.btnParamApply)
        resources.ApplyResources(Me.tabParametres, "tabParametres")
        Me.tabParametres.Name = "tabParametres"
        Me.tabParametres.UseVisualStyleBackColor = True
        '
        'gbAllowedDocTypes
        '
        Me.gbAllowedDocTypes.Controls.Add(Me.rbParamLienDoc)
        Me.gbAllowedDocTypes.Controls.Add(Me.rbParamLien)
        Me.gbAllowedDocTypes.Controls.Add(Me.rbParamDoc)
        resources.ApplyResources(Me.gbAllowedDocTypes, "gbAllowedDocTypes")
        Me.gbAllowedDocTypes.Name = "gbAllowedDocTypes"
        Me.gbAllowedDocTypes.TabStop = False
        '
        'rbParamLienDoc
        '
        Me.rbParamLienDoc.Checked = True
        resources.ApplyResources(Me.rbParamLienDoc, "rbParamLienDoc")
        Me.rbParamLienDoc.Name = "rbParamLienDoc"
        Me.rbParamLienDoc.TabStop = True
        '
        'rbParamLien
        '
        resources.ApplyResources(Me.rbParamLien, "rbParamLien")
        Me.rbParamLien.Name = "rbParamLien"
        '
        'rbParamDoc
        '
        resources.ApplyResources(Me.rbParamDoc, "rbParamDoc")
        Me.rbParamDoc.Name = "rbParamDoc"
        '
        'gbDocuments
        '
        Me.gbDocuments.Controls.Add(Me.nupMaxFileSize)
        Me.gbDocuments.Controls.Add(Me.lblMaxFileSize)
        Me.gbDocuments.Controls.Add(Me.lblDocExtAllowed)
        Me.gbDocuments.Controls.Add(Me.txtAllowedExtensions)
        resources.ApplyResources(Me.gbDocuments, "gbDocuments")
        Me.gbDocuments.Name = "gbDocuments"
        Me.gbDocuments.TabStop = False
        '
        'nupMaxFileSize
        '
        resources.ApplyResources(Me.nupMaxFileSize, "nupMaxFileSize")
        Me.nupMaxFileSize.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.nupMaxFileSize.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupMaxFileSize.Name = "nupMaxFileSize"
        Me.nupMaxFileSize.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'lblMaxFileSize
        '
        resources.ApplyResources(Me.lblMaxFileSize, "lblMaxFileSize")
        Me.lblMaxFileSize.Name = "lblMaxFileSize"
        '
        'lblDocExtAllowed
        '
        resources.ApplyResources(Me.lblDocExtAllowed, "lblDocExtAllowed")
        Me.lblDocExtAllowed.Name = "lblDocExtAllowed"
        '
        'txtAllowedExtensions
        '
        Me.txtAllowedExtensions.CharacterCasing = System.Windows.Forms.CharacterCasing.Lower
        resources.ApplyResources(Me.txtAllowedExtensions, "txtAllowedExtensions")
        Me.txtAllowedExtensions.Name = "txtAllowedExtensions"
        Me.ttAllowedExtensions.SetToolTip(Me.txtAllowedExtensions, resources.GetString("txtAllowedExtensions.ToolTip"))
        '
        'btnParamApply
        '
        resources.ApplyResources(Me.btnParamApply, "btnParamApply")
        Me.btnParamApply.Name = "btnParamApply"
        '
        'ttAllowedExtensions
        '
        Me.ttAllowedExtensions.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ttAllowedExtensions.ToolTipTitle = "Allowed extensions"
        '
        'Admin
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.TabControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.Name = "Admin"
        Me.TabControl1.ResumeLayout(False)
        Me.tabNumerotation.ResumeLayout(False)
        Me.tabNumerotation.PerformLayout()
        Me.tabParametres.ResumeLayout(False)
        Me.gbAllowedDocTypes.ResumeLayout(False)
        Me.gbDocuments.ResumeLayout(False)
        Me.gbDocuments.PerformLayout()
        CType(Me.nupMaxFileSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmbSuffixLen As ComboBox
    Friend WithEvents cmbSuffix As ComboBox
    Friend WithEvents lblSuffix2 As Label
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents tabNumerotation As TabPage
    Friend WithEvents rbNum3 As RadioButton
    Friend WithEvents rbNum2 As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents rbNum1 As RadioButton
    Friend WithEvents btnNumApply As Button
    Friend WithEvents Label33 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents cmbNext2Len As ComboBox
    Friend WithEvents cmbNumberLen As ComboBox
    Friend WithEvents cmbNext1Len As ComboBox
    Friend WithEvents cmbPrefixLen As ComboBox
    Friend WithEvents cmbNext1 As ComboBox
    Friend WithEvents Label30 As Label
    Friend WithEvents cmbNext2 As ComboBox
    Friend WithEvents cmbNumber As ComboBox
    Friend WithEvents cmbPrefix As ComboBox
    Friend WithEvents Label29 As Label
    Friend WithEvents Label28 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents tabParametres As TabPage
    Friend WithEvents btnParamApply As Button
    Friend WithEvents rbParamLienDoc As RadioButton
    Friend WithEvents rbParamDoc As RadioButton
    Friend WithEvents rbParamLien As RadioButton
    Friend WithEvents gbAllowedDocTypes As GroupBox
    Friend WithEvents gbDocuments As GroupBox
    Friend WithEvents lblDocExtAllowed As Label
    Friend WithEvents txtAllowedExtensions As TextBox
    Friend WithEvents ttAllowedExtensions As ToolTip
    Friend WithEvents nupMaxFileSize As NumericUpDown
    Friend WithEvents lblMaxFileSize As Label
    Friend WithEvents lblFixedText As Label
    Friend WithEvents txtFixedTextSuffix As TextBox
    Friend WithEvents txtFixedTextNext2 As TextBox
    Friend WithEvents txtFixedTextNext1 As TextBox
    Friend WithEvents txtFixedTextPrefix As TextBox
End Class

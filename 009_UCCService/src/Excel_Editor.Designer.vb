Partial Class Excel_Editor
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Excel_Editor))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusBarLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToMicrosoftExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromMicrosoftExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportFromQDVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.PrintToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportToPDFFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditAndLockToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PasteValuesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.StampToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AdministrationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RebuildToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.LabelWorkbookName = New System.Windows.Forms.Label()
        Me.LabelProjectName = New System.Windows.Forms.Label()
        Me.PanelButtons = New System.Windows.Forms.Panel()
        Me.ButtonPrint = New System.Windows.Forms.Button()
        Me.MenuBar = New System.Windows.Forms.ImageList(Me.components)
        Me.ButtonImportFromQDV = New System.Windows.Forms.Button()
        Me.ButtonStamp = New System.Windows.Forms.Button()
        Me.ButtonLock = New System.Windows.Forms.Button()
        Me.ButtonExcel = New System.Windows.Forms.Button()
        Me.ButtonPDF = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.LabelWait = New System.Windows.Forms.Label()
        Me.WorkbookView1 = New SpreadsheetGear.Windows.Forms.WorkbookView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuPasteValues = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuRedo = New System.Windows.Forms.ToolStripMenuItem()
        Me.FormulaBar1 = New SpreadsheetGear.Windows.Forms.FormulaBar()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TrackBarZoom = New System.Windows.Forms.TrackBar()
        Me.lblAverage = New System.Windows.Forms.Label()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.lblSum = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.PanelInStatusStrip = New System.Windows.Forms.Panel()
        Me.lblZoom = New System.Windows.Forms.Label()
        Me.StatusStrip1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.PanelButtons.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.TrackBarZoom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelInStatusStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel2, Me.ToolStripProgressBar1, Me.ToolStripStatusBarLabel})
        resources.ApplyResources(Me.StatusStrip1, "StatusStrip1")
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        resources.ApplyResources(Me.ToolStripStatusLabel2, "ToolStripStatusLabel2")
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        resources.ApplyResources(Me.ToolStripProgressBar1, "ToolStripProgressBar1")
        '
        'ToolStripStatusBarLabel
        '
        Me.ToolStripStatusBarLabel.Name = "ToolStripStatusBarLabel"
        resources.ApplyResources(Me.ToolStripStatusBarLabel, "ToolStripStatusBarLabel")
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.AdministrationToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportToMicrosoftExcelToolStripMenuItem, Me.ImportFromMicrosoftExcelToolStripMenuItem, Me.ImportFromQDVToolStripMenuItem, Me.ToolStripSeparator2, Me.PrintToolStripMenuItem, Me.ExportToPDFFileToolStripMenuItem, Me.ToolStripSeparator3, Me.QuitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        resources.ApplyResources(Me.FileToolStripMenuItem, "FileToolStripMenuItem")
        '
        'ExportToMicrosoftExcelToolStripMenuItem
        '
        Me.ExportToMicrosoftExcelToolStripMenuItem.Name = "ExportToMicrosoftExcelToolStripMenuItem"
        resources.ApplyResources(Me.ExportToMicrosoftExcelToolStripMenuItem, "ExportToMicrosoftExcelToolStripMenuItem")
        '
        'ImportFromMicrosoftExcelToolStripMenuItem
        '
        Me.ImportFromMicrosoftExcelToolStripMenuItem.Name = "ImportFromMicrosoftExcelToolStripMenuItem"
        resources.ApplyResources(Me.ImportFromMicrosoftExcelToolStripMenuItem, "ImportFromMicrosoftExcelToolStripMenuItem")
        '
        'ImportFromQDVToolStripMenuItem
        '
        Me.ImportFromQDVToolStripMenuItem.Name = "ImportFromQDVToolStripMenuItem"
        resources.ApplyResources(Me.ImportFromQDVToolStripMenuItem, "ImportFromQDVToolStripMenuItem")
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        resources.ApplyResources(Me.ToolStripSeparator2, "ToolStripSeparator2")
        '
        'PrintToolStripMenuItem
        '
        Me.PrintToolStripMenuItem.Name = "PrintToolStripMenuItem"
        resources.ApplyResources(Me.PrintToolStripMenuItem, "PrintToolStripMenuItem")
        '
        'ExportToPDFFileToolStripMenuItem
        '
        Me.ExportToPDFFileToolStripMenuItem.Name = "ExportToPDFFileToolStripMenuItem"
        resources.ApplyResources(Me.ExportToPDFFileToolStripMenuItem, "ExportToPDFFileToolStripMenuItem")
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        resources.ApplyResources(Me.ToolStripSeparator3, "ToolStripSeparator3")
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        resources.ApplyResources(Me.QuitToolStripMenuItem, "QuitToolStripMenuItem")
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditAndLockToolStripMenuItem, Me.ToolStripSeparator4, Me.CopyToolStripMenuItem, Me.PasteToolStripMenuItem, Me.PasteValuesToolStripMenuItem, Me.ToolStripSeparator1, Me.StampToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        resources.ApplyResources(Me.EditToolStripMenuItem, "EditToolStripMenuItem")
        '
        'EditAndLockToolStripMenuItem
        '
        Me.EditAndLockToolStripMenuItem.Name = "EditAndLockToolStripMenuItem"
        resources.ApplyResources(Me.EditAndLockToolStripMenuItem, "EditAndLockToolStripMenuItem")
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        resources.ApplyResources(Me.ToolStripSeparator4, "ToolStripSeparator4")
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        resources.ApplyResources(Me.CopyToolStripMenuItem, "CopyToolStripMenuItem")
        '
        'PasteToolStripMenuItem
        '
        Me.PasteToolStripMenuItem.Name = "PasteToolStripMenuItem"
        resources.ApplyResources(Me.PasteToolStripMenuItem, "PasteToolStripMenuItem")
        '
        'PasteValuesToolStripMenuItem
        '
        Me.PasteValuesToolStripMenuItem.Name = "PasteValuesToolStripMenuItem"
        resources.ApplyResources(Me.PasteValuesToolStripMenuItem, "PasteValuesToolStripMenuItem")
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        resources.ApplyResources(Me.ToolStripSeparator1, "ToolStripSeparator1")
        '
        'StampToolStripMenuItem
        '
        Me.StampToolStripMenuItem.CheckOnClick = True
        Me.StampToolStripMenuItem.Name = "StampToolStripMenuItem"
        resources.ApplyResources(Me.StampToolStripMenuItem, "StampToolStripMenuItem")
        '
        'AdministrationToolStripMenuItem
        '
        Me.AdministrationToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RebuildToolStripMenuItem})
        Me.AdministrationToolStripMenuItem.Name = "AdministrationToolStripMenuItem"
        resources.ApplyResources(Me.AdministrationToolStripMenuItem, "AdministrationToolStripMenuItem")
        '
        'RebuildToolStripMenuItem
        '
        Me.RebuildToolStripMenuItem.Name = "RebuildToolStripMenuItem"
        resources.ApplyResources(Me.RebuildToolStripMenuItem, "RebuildToolStripMenuItem")
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Panel4)
        Me.Panel1.Controls.Add(Me.PanelButtons)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.LabelWorkbookName)
        Me.Panel4.Controls.Add(Me.LabelProjectName)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        '
        'LabelWorkbookName
        '
        resources.ApplyResources(Me.LabelWorkbookName, "LabelWorkbookName")
        Me.LabelWorkbookName.Name = "LabelWorkbookName"
        '
        'LabelProjectName
        '
        resources.ApplyResources(Me.LabelProjectName, "LabelProjectName")
        Me.LabelProjectName.Name = "LabelProjectName"
        '
        'PanelButtons
        '
        Me.PanelButtons.Controls.Add(Me.ButtonPrint)
        Me.PanelButtons.Controls.Add(Me.ButtonImportFromQDV)
        Me.PanelButtons.Controls.Add(Me.ButtonStamp)
        Me.PanelButtons.Controls.Add(Me.ButtonLock)
        Me.PanelButtons.Controls.Add(Me.ButtonExcel)
        Me.PanelButtons.Controls.Add(Me.ButtonPDF)
        resources.ApplyResources(Me.PanelButtons, "PanelButtons")
        Me.PanelButtons.Name = "PanelButtons"
        '
        'ButtonPrint
        '
        Me.ButtonPrint.FlatAppearance.BorderSize = 0
        resources.ApplyResources(Me.ButtonPrint, "ButtonPrint")
        Me.ButtonPrint.ImageList = Me.MenuBar
        Me.ButtonPrint.Name = "ButtonPrint"
        Me.ToolTip1.SetToolTip(Me.ButtonPrint, resources.GetString("ButtonPrint.ToolTip"))
        Me.ButtonPrint.UseVisualStyleBackColor = True
        '
        'MenuBar
        '
        Me.MenuBar.ImageStream = CType(resources.GetObject("MenuBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.MenuBar.TransparentColor = System.Drawing.Color.Transparent
        Me.MenuBar.Images.SetKeyName(0, "db2_refresh_32x32.png")
        Me.MenuBar.Images.SetKeyName(1, "save_32x32.png")
        Me.MenuBar.Images.SetKeyName(2, "copy_32x32.png")
        Me.MenuBar.Images.SetKeyName(3, "paste_32x32.png")
        Me.MenuBar.Images.SetKeyName(4, "printer_32x32.png")
        Me.MenuBar.Images.SetKeyName(5, "Excel-32.png")
        Me.MenuBar.Images.SetKeyName(6, "pdficon32x32.png")
        Me.MenuBar.Images.SetKeyName(7, "key&lock_32x32.png")
        Me.MenuBar.Images.SetKeyName(8, "lock_unlocked_32x32.png")
        Me.MenuBar.Images.SetKeyName(9, "stamp.png")
        Me.MenuBar.Images.SetKeyName(10, "stampred.png")
        Me.MenuBar.Images.SetKeyName(11, "logo_lorsatro_devis_32.png")
        '
        'ButtonImportFromQDV
        '
        Me.ButtonImportFromQDV.FlatAppearance.BorderSize = 0
        resources.ApplyResources(Me.ButtonImportFromQDV, "ButtonImportFromQDV")
        Me.ButtonImportFromQDV.ImageList = Me.MenuBar
        Me.ButtonImportFromQDV.Name = "ButtonImportFromQDV"
        Me.ToolTip1.SetToolTip(Me.ButtonImportFromQDV, resources.GetString("ButtonImportFromQDV.ToolTip"))
        Me.ButtonImportFromQDV.UseVisualStyleBackColor = True
        '
        'ButtonStamp
        '
        Me.ButtonStamp.FlatAppearance.BorderSize = 0
        resources.ApplyResources(Me.ButtonStamp, "ButtonStamp")
        Me.ButtonStamp.ImageList = Me.MenuBar
        Me.ButtonStamp.Name = "ButtonStamp"
        Me.ToolTip1.SetToolTip(Me.ButtonStamp, resources.GetString("ButtonStamp.ToolTip"))
        Me.ButtonStamp.UseVisualStyleBackColor = True
        '
        'ButtonLock
        '
        resources.ApplyResources(Me.ButtonLock, "ButtonLock")
        Me.ButtonLock.FlatAppearance.BorderSize = 0
        Me.ButtonLock.ImageList = Me.MenuBar
        Me.ButtonLock.Name = "ButtonLock"
        Me.ToolTip1.SetToolTip(Me.ButtonLock, resources.GetString("ButtonLock.ToolTip"))
        Me.ButtonLock.UseVisualStyleBackColor = True
        '
        'ButtonExcel
        '
        Me.ButtonExcel.FlatAppearance.BorderSize = 0
        resources.ApplyResources(Me.ButtonExcel, "ButtonExcel")
        Me.ButtonExcel.ImageList = Me.MenuBar
        Me.ButtonExcel.Name = "ButtonExcel"
        Me.ToolTip1.SetToolTip(Me.ButtonExcel, resources.GetString("ButtonExcel.ToolTip"))
        Me.ButtonExcel.UseVisualStyleBackColor = True
        '
        'ButtonPDF
        '
        Me.ButtonPDF.FlatAppearance.BorderSize = 0
        resources.ApplyResources(Me.ButtonPDF, "ButtonPDF")
        Me.ButtonPDF.ImageList = Me.MenuBar
        Me.ButtonPDF.Name = "ButtonPDF"
        Me.ToolTip1.SetToolTip(Me.ButtonPDF, resources.GetString("ButtonPDF.ToolTip"))
        Me.ButtonPDF.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Image = Global.UCCService.My.Resources.logotype_galrotec2
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'SplitContainer1
        '
        resources.ApplyResources(Me.SplitContainer1, "SplitContainer1")
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.TreeView1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel2)
        '
        'TreeView1
        '
        resources.ApplyResources(Me.TreeView1, "TreeView1")
        Me.TreeView1.Name = "TreeView1"
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Red
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Panel5)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        '
        'Panel5
        '
        Me.Panel5.BackColor = System.Drawing.Color.White
        Me.Panel5.Controls.Add(Me.LabelWait)
        Me.Panel5.Controls.Add(Me.WorkbookView1)
        Me.Panel5.Controls.Add(Me.FormulaBar1)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        '
        'LabelWait
        '
        resources.ApplyResources(Me.LabelWait, "LabelWait")
        Me.LabelWait.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LabelWait.Name = "LabelWait"
        '
        'WorkbookView1
        '
        Me.WorkbookView1.AllowChartExplorer = False
        Me.WorkbookView1.AllowRangeExplorer = False
        Me.WorkbookView1.AllowShapeExplorer = False
        Me.WorkbookView1.AllowWorkbookDesigner = False
        Me.WorkbookView1.AllowWorkbookExplorer = False
        Me.WorkbookView1.ContextMenuStrip = Me.ContextMenuStrip1
        resources.ApplyResources(Me.WorkbookView1, "WorkbookView1")
        Me.WorkbookView1.FormulaBar = Me.FormulaBar1
        Me.WorkbookView1.Name = "WorkbookView1"
        Me.WorkbookView1.WorkbookSetState = resources.GetString("WorkbookView1.WorkbookSetState")
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuCopy, Me.ToolStripMenuPaste, Me.ToolStripMenuPasteValues, Me.ToolStripMenuUndo, Me.ToolStripMenuRedo})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip"
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'ToolStripMenuCopy
        '
        Me.ToolStripMenuCopy.Name = "ToolStripMenuCopy"
        resources.ApplyResources(Me.ToolStripMenuCopy, "ToolStripMenuCopy")
        '
        'ToolStripMenuPaste
        '
        Me.ToolStripMenuPaste.Name = "ToolStripMenuPaste"
        resources.ApplyResources(Me.ToolStripMenuPaste, "ToolStripMenuPaste")
        '
        'ToolStripMenuPasteValues
        '
        Me.ToolStripMenuPasteValues.Name = "ToolStripMenuPasteValues"
        resources.ApplyResources(Me.ToolStripMenuPasteValues, "ToolStripMenuPasteValues")
        '
        'ToolStripMenuUndo
        '
        resources.ApplyResources(Me.ToolStripMenuUndo, "ToolStripMenuUndo")
        Me.ToolStripMenuUndo.Name = "ToolStripMenuUndo"
        '
        'ToolStripMenuRedo
        '
        resources.ApplyResources(Me.ToolStripMenuRedo, "ToolStripMenuRedo")
        Me.ToolStripMenuRedo.Name = "ToolStripMenuRedo"
        '
        'FormulaBar1
        '
        resources.ApplyResources(Me.FormulaBar1, "FormulaBar1")
        Me.FormulaBar1.Name = "FormulaBar1"
        Me.FormulaBar1.TabStop = False
        '
        'TrackBarZoom
        '
        resources.ApplyResources(Me.TrackBarZoom, "TrackBarZoom")
        Me.TrackBarZoom.Maximum = 400
        Me.TrackBarZoom.Minimum = 10
        Me.TrackBarZoom.Name = "TrackBarZoom"
        Me.TrackBarZoom.TickStyle = System.Windows.Forms.TickStyle.None
        Me.ToolTip1.SetToolTip(Me.TrackBarZoom, resources.GetString("TrackBarZoom.ToolTip"))
        Me.TrackBarZoom.Value = 100
        '
        'lblAverage
        '
        resources.ApplyResources(Me.lblAverage, "lblAverage")
        Me.lblAverage.Name = "lblAverage"
        Me.ToolTip1.SetToolTip(Me.lblAverage, resources.GetString("lblAverage.ToolTip"))
        '
        'lblCount
        '
        resources.ApplyResources(Me.lblCount, "lblCount")
        Me.lblCount.Name = "lblCount"
        Me.ToolTip1.SetToolTip(Me.lblCount, resources.GetString("lblCount.ToolTip"))
        '
        'lblSum
        '
        resources.ApplyResources(Me.lblSum, "lblSum")
        Me.lblSum.Name = "lblSum"
        Me.ToolTip1.SetToolTip(Me.lblSum, resources.GetString("lblSum.ToolTip"))
        '
        'PanelInStatusStrip
        '
        resources.ApplyResources(Me.PanelInStatusStrip, "PanelInStatusStrip")
        Me.PanelInStatusStrip.Controls.Add(Me.lblAverage)
        Me.PanelInStatusStrip.Controls.Add(Me.lblCount)
        Me.PanelInStatusStrip.Controls.Add(Me.lblSum)
        Me.PanelInStatusStrip.Controls.Add(Me.lblZoom)
        Me.PanelInStatusStrip.Controls.Add(Me.TrackBarZoom)
        Me.PanelInStatusStrip.Name = "PanelInStatusStrip"
        '
        'lblZoom
        '
        resources.ApplyResources(Me.lblZoom, "lblZoom")
        Me.lblZoom.Name = "lblZoom"
        '
        'Excel_Editor
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PanelInStatusStrip)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MinimizeBox = False
        Me.Name = "Excel_Editor"
        Me.ShowIcon = False
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.PanelButtons.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.TrackBarZoom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelInStatusStrip.ResumeLayout(False)
        Me.PanelInStatusStrip.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportToMicrosoftExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportFromMicrosoftExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class

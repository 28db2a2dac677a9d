Partial Class ListTable
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle doit être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ListTable))
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.dgList = New ColumnDragDataGrid.ColumnDragDataGrid()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.formFrameSkinner = New Elegant.Ui.FormFrameSkinner()
        Me.PanelFond = New Elegant.Ui.Panel()
        Me.PanelMiddle = New Elegant.Ui.Panel()
        Me.PanelTop = New Elegant.Ui.Panel()
        Me.StatusBar1 = New Elegant.Ui.StatusBar()
        Me.StatusBarNotificationsArea1 = New Elegant.Ui.StatusBarNotificationsArea()
        Me.RibbonGroup1 = New Elegant.Ui.StatusBarPane()
        Me.NMnuNew = New Elegant.Ui.Button()
        Me.NMnuNewCopy = New Elegant.Ui.Button()
        Me.NMnuNewDir = New Elegant.Ui.Button()
        Me.NMnuSaveDoc = New Elegant.Ui.Button()
        Me.NMnuEdit = New Elegant.Ui.ToggleButton()
        Me.MnuApply = New Elegant.Ui.Button()
        Me.NMnuDelete = New Elegant.Ui.Button()
        Me.RibbonGroupRep = New Elegant.Ui.StatusBarPane()
        Me.btnCreateRepOrDoc = New Elegant.Ui.Button()
        Me.btnOpenBlankReportDesigner = New Elegant.Ui.Button()
        Me.btnEditReportInDesigner = New Elegant.Ui.Button()
        Me.StatusBarPane5 = New Elegant.Ui.StatusBarPane()
        Me.MnuReportFields = New Elegant.Ui.Button()
        Me.MnuNewReport = New Elegant.Ui.Button()
        Me.NMNUEXportXL = New Elegant.Ui.Button()
        Me.RefreshDisplay = New Elegant.Ui.Button()
        Me.cmbBranch = New Elegant.Ui.ComboBox()
        Me.RibbonGroupSearch = New Elegant.Ui.StatusBarPane()
        Me.TextBoxSearchPanel = New Elegant.Ui.Panel()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.btnSearch = New Elegant.Ui.Button()
        Me.btnSearchInAllColumns = New Elegant.Ui.Button()
        Me.StatusBarPane7 = New Elegant.Ui.StatusBarPane()
        Me.NMnuBranchAccessList = New Elegant.Ui.Button()
        Me.NMnuImportFromExcel = New Elegant.Ui.Button()
        Me.RibbonGroupTree = New Elegant.Ui.ButtonGroup()
        Me.SplitButton1 = New Elegant.Ui.SplitButton()
        Me.PopupMenu2 = New Elegant.Ui.PopupMenu(Me.components)
        Me.NMnuNewCategory = New Elegant.Ui.Button()
        Me.NMnuEditCategory = New Elegant.Ui.Button()
        Me.NMnuDeleteCategory = New Elegant.Ui.Button()
        Me.ResetDefaults = New Elegant.Ui.Button()
        Me.RibbonGroupLists = New Elegant.Ui.StatusBarPane()
        Me.StatusBarControlsArea1 = New Elegant.Ui.StatusBarControlsArea()
        Me.StatusBarPane1 = New Elegant.Ui.StatusBarPane()
        Me.PopupMenu1 = New Elegant.Ui.PopupMenu(Me.components)
        Me.Button3 = New Elegant.Ui.Button()
        Me.Button4 = New Elegant.Ui.Button()
        Me.Button5 = New Elegant.Ui.Button()
        Me.Button6 = New Elegant.Ui.Button()
        Me.SearchTextBoxToolTip = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        CType(Me.dgList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelFond.SuspendLayout()
        Me.PanelMiddle.SuspendLayout()
        Me.PanelTop.SuspendLayout()
        Me.StatusBar1.SuspendLayout()
        Me.StatusBarNotificationsArea1.SuspendLayout()
        Me.RibbonGroup1.SuspendLayout()
        Me.RibbonGroupRep.SuspendLayout()
        Me.StatusBarPane5.SuspendLayout()
        Me.RibbonGroupSearch.SuspendLayout()
        Me.TextBoxSearchPanel.SuspendLayout()
        Me.StatusBarPane7.SuspendLayout()
        Me.RibbonGroupTree.SuspendLayout()
        CType(Me.PopupMenu2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusBarControlsArea1.SuspendLayout()
        CType(Me.PopupMenu1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.SplitContainer1.Panel2.Controls.Add(Me.dgList)
        '
        'TreeView1
        '
        Me.TreeView1.AllowDrop = True
        resources.ApplyResources(Me.TreeView1, "TreeView1")
        Me.TreeView1.Name = "TreeView1"
        '
        'dgList
        '
        Me.dgList.AllowDrop = True
        Me.dgList.CaptionVisible = False
        Me.dgList.ComboBoxSeries = Nothing
        Me.dgList.DataMember = ""
        resources.ApplyResources(Me.dgList, "dgList")
        Me.dgList.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.dgList.Name = "dgList"
        Me.dgList.ShowColumnHeaderWhileDragging = True
        Me.dgList.ShowColumnWhileDragging = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Excel.png")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "bright_24.png")
        Me.ImageList1.Images.SetKeyName(3, "Pencil.png")
        Me.ImageList1.Images.SetKeyName(4, "cross_24.png")
        Me.ImageList1.Images.SetKeyName(5, "")
        Me.ImageList1.Images.SetKeyName(6, "")
        Me.ImageList1.Images.SetKeyName(7, "refresh_24.png")
        Me.ImageList1.Images.SetKeyName(8, "")
        Me.ImageList1.Images.SetKeyName(9, "")
        Me.ImageList1.Images.SetKeyName(10, "")
        Me.ImageList1.Images.SetKeyName(11, "binoculars_24.png")
        Me.ImageList1.Images.SetKeyName(12, "Excel_import.png")
        Me.ImageList1.Images.SetKeyName(13, "Linegraph.png")
        Me.ImageList1.Images.SetKeyName(14, "star_24.png")
        Me.ImageList1.Images.SetKeyName(15, "FolderNew.png")
        Me.ImageList1.Images.SetKeyName(16, "FolderSecurity.png")
        Me.ImageList1.Images.SetKeyName(17, "FolderWithDoc.png")
        Me.ImageList1.Images.SetKeyName(18, "Undo.png")
        Me.ImageList1.Images.SetKeyName(19, "add_24.png")
        Me.ImageList1.Images.SetKeyName(20, "check_mark_24.png")
        Me.ImageList1.Images.SetKeyName(21, "Contact.png")
        Me.ImageList1.Images.SetKeyName(22, "Table.png")
        Me.ImageList1.Images.SetKeyName(23, "AddCopy.bmp")
        '
        'Timer1
        '
        Me.Timer1.Interval = 150
        '
        'formFrameSkinner
        '
        Me.formFrameSkinner.Form = Me
        '
        'PanelFond
        '
        Me.PanelFond.Controls.Add(Me.PanelMiddle)
        Me.PanelFond.Controls.Add(Me.PanelTop)
        resources.ApplyResources(Me.PanelFond, "PanelFond")
        Me.PanelFond.Name = "PanelFond"
        '
        'PanelMiddle
        '
        Me.PanelMiddle.Controls.Add(Me.SplitContainer1)
        resources.ApplyResources(Me.PanelMiddle, "PanelMiddle")
        Me.PanelMiddle.Name = "PanelMiddle"
        '
        'PanelTop
        '
        Me.PanelTop.Controls.Add(Me.StatusBar1)
        resources.ApplyResources(Me.PanelTop, "PanelTop")
        Me.PanelTop.Name = "PanelTop"
        '
        'StatusBar1
        '
        Me.StatusBar1.Controls.Add(Me.StatusBarNotificationsArea1)
        Me.StatusBar1.Controls.Add(Me.StatusBarControlsArea1)
        Me.StatusBar1.ControlsArea = Me.StatusBarControlsArea1
        resources.ApplyResources(Me.StatusBar1, "StatusBar1")
        Me.StatusBar1.IntegrateWithForm = False
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.NotificationsArea = Me.StatusBarNotificationsArea1
        '
        'StatusBarNotificationsArea1
        '
        Me.StatusBarNotificationsArea1.Controls.Add(Me.RibbonGroup1)
        Me.StatusBarNotificationsArea1.Controls.Add(Me.RibbonGroupRep)
        Me.StatusBarNotificationsArea1.Controls.Add(Me.StatusBarPane5)
        Me.StatusBarNotificationsArea1.Controls.Add(Me.RibbonGroupSearch)
        Me.StatusBarNotificationsArea1.Controls.Add(Me.StatusBarPane7)
        Me.StatusBarNotificationsArea1.Controls.Add(Me.RibbonGroupLists)
        resources.ApplyResources(Me.StatusBarNotificationsArea1, "StatusBarNotificationsArea1")
        Me.StatusBarNotificationsArea1.Name = "StatusBarNotificationsArea1"
        '
        'RibbonGroup1
        '
        Me.RibbonGroup1.Controls.Add(Me.NMnuNew)
        Me.RibbonGroup1.Controls.Add(Me.NMnuNewCopy)
        Me.RibbonGroup1.Controls.Add(Me.NMnuNewDir)
        Me.RibbonGroup1.Controls.Add(Me.NMnuSaveDoc)
        Me.RibbonGroup1.Controls.Add(Me.NMnuEdit)
        Me.RibbonGroup1.Controls.Add(Me.MnuApply)
        Me.RibbonGroup1.Controls.Add(Me.NMnuDelete)
        resources.ApplyResources(Me.RibbonGroup1, "RibbonGroup1")
        Me.RibbonGroup1.Name = "RibbonGroup1"
        '
        'NMnuNew
        '
        resources.ApplyResources(Me.NMnuNew, "NMnuNew")
        Me.NMnuNew.Id = "e5a32e66-f1d5-401d-90af-e574b850b9a3"
        Me.NMnuNew.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.NMnuNew.Name = "NMnuNew"
        Me.NMnuNew.ScreenTip.Caption = resources.GetString("NMnuNew.ScreenTip.Caption")
        Me.NMnuNew.ScreenTip.Image = CType(resources.GetObject("NMnuNew.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuNew.ScreenTip.Text = resources.GetString("NMnuNew.ScreenTip.Text")
        Me.NMnuNew.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuNew.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuNewCopy
        '
        resources.ApplyResources(Me.NMnuNewCopy, "NMnuNewCopy")
        Me.NMnuNewCopy.Id = "d7cfe686-5489-4ae9-965b-b461e935c9e1"
        Me.NMnuNewCopy.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.NMnuNewCopy.Name = "NMnuNewCopy"
        Me.NMnuNewCopy.ScreenTip.Caption = resources.GetString("NMnuNewCopy.ScreenTip.Caption")
        Me.NMnuNewCopy.ScreenTip.Image = CType(resources.GetObject("NMnuNewCopy.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuNewCopy.ScreenTip.Text = resources.GetString("NMnuNewCopy.ScreenTip.Text")
        Me.NMnuNewCopy.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuNewCopy.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuNewDir
        '
        resources.ApplyResources(Me.NMnuNewDir, "NMnuNewDir")
        Me.NMnuNewDir.Id = "fb48644f-1ced-4720-b9b6-c54c723a1589"
        Me.NMnuNewDir.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.NMnuNewDir.Name = "NMnuNewDir"
        Me.NMnuNewDir.ScreenTip.Caption = resources.GetString("NMnuNewDir.ScreenTip.Caption")
        Me.NMnuNewDir.ScreenTip.Image = CType(resources.GetObject("NMnuNewDir.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuNewDir.ScreenTip.Text = resources.GetString("NMnuNewDir.ScreenTip.Text")
        Me.NMnuNewDir.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuNewDir.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuSaveDoc
        '
        resources.ApplyResources(Me.NMnuSaveDoc, "NMnuSaveDoc")
        Me.NMnuSaveDoc.Id = "87bdc80d-cc37-4cef-8b14-e1ed3acf26c5"
        Me.NMnuSaveDoc.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.NMnuSaveDoc.Name = "NMnuSaveDoc"
        Me.NMnuSaveDoc.ScreenTip.Caption = resources.GetString("NMnuSaveDoc.ScreenTip.Caption")
        Me.NMnuSaveDoc.ScreenTip.Text = resources.GetString("NMnuSaveDoc.ScreenTip.Text")
        Me.NMnuSaveDoc.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuSaveDoc.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuEdit
        '
        resources.ApplyResources(Me.NMnuEdit, "NMnuEdit")
        Me.NMnuEdit.Id = "8c6454bc-7c45-487e-a4c0-a1753bb0a254"
        Me.NMnuEdit.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.NMnuEdit.Name = "NMnuEdit"
        Me.NMnuEdit.ScreenTip.Caption = resources.GetString("NMnuEdit.ScreenTip.Caption")
        Me.NMnuEdit.ScreenTip.Image = CType(resources.GetObject("NMnuEdit.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuEdit.ScreenTip.Text = resources.GetString("NMnuEdit.ScreenTip.Text")
        Me.NMnuEdit.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuEdit.SmallImages.Images"), System.Drawing.Image))})
        '
        'MnuApply
        '
        resources.ApplyResources(Me.MnuApply, "MnuApply")
        Me.MnuApply.Id = "f7246c4c-bef6-4f05-944a-f39ad98bee5a"
        Me.MnuApply.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.MnuApply.Name = "MnuApply"
        Me.MnuApply.ScreenTip.Caption = resources.GetString("MnuApply.ScreenTip.Caption")
        Me.MnuApply.ScreenTip.Image = CType(resources.GetObject("MnuApply.ScreenTip.Image"), System.Drawing.Image)
        Me.MnuApply.ScreenTip.Text = resources.GetString("MnuApply.ScreenTip.Text")
        Me.MnuApply.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MnuApply.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuDelete
        '
        resources.ApplyResources(Me.NMnuDelete, "NMnuDelete")
        Me.NMnuDelete.Id = "32f64802-7097-4dad-a596-ad2dd473757b"
        Me.NMnuDelete.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuDelete.LargeImages.Images"), System.Drawing.Image))})
        Me.NMnuDelete.Name = "NMnuDelete"
        Me.NMnuDelete.ScreenTip.Caption = resources.GetString("NMnuDelete.ScreenTip.Caption")
        Me.NMnuDelete.ScreenTip.Image = CType(resources.GetObject("NMnuDelete.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuDelete.ScreenTip.Text = resources.GetString("NMnuDelete.ScreenTip.Text")
        Me.NMnuDelete.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuDelete.SmallImages.Images"), System.Drawing.Image))})
        '
        'RibbonGroupRep
        '
        Me.RibbonGroupRep.Controls.Add(Me.btnCreateRepOrDoc)
        Me.RibbonGroupRep.Controls.Add(Me.btnOpenBlankReportDesigner)
        Me.RibbonGroupRep.Controls.Add(Me.btnEditReportInDesigner)
        resources.ApplyResources(Me.RibbonGroupRep, "RibbonGroupRep")
        Me.RibbonGroupRep.Name = "RibbonGroupRep"
        '
        'btnCreateRepOrDoc
        '
        resources.ApplyResources(Me.btnCreateRepOrDoc, "btnCreateRepOrDoc")
        Me.btnCreateRepOrDoc.Id = "af8a0947-85a7-4b05-8de6-96991475a30c"
        Me.btnCreateRepOrDoc.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.btnCreateRepOrDoc.Name = "btnCreateRepOrDoc"
        Me.btnCreateRepOrDoc.ScreenTip.Caption = resources.GetString("btnCreateRepOrDoc.ScreenTip.Caption")
        Me.btnCreateRepOrDoc.ScreenTip.Image = CType(resources.GetObject("btnCreateRepOrDoc.ScreenTip.Image"), System.Drawing.Image)
        Me.btnCreateRepOrDoc.ScreenTip.Text = resources.GetString("btnCreateRepOrDoc.ScreenTip.Text")
        Me.btnCreateRepOrDoc.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnCreateRepOrDoc.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnOpenBlankReportDesigner
        '
        resources.ApplyResources(Me.btnOpenBlankReportDesigner, "btnOpenBlankReportDesigner")
        Me.btnOpenBlankReportDesigner.Id = "ee01fdbf-c844-4ca6-bd24-8dc79d8cf07a"
        Me.btnOpenBlankReportDesigner.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.btnOpenBlankReportDesigner.Name = "btnOpenBlankReportDesigner"
        Me.btnOpenBlankReportDesigner.ScreenTip.Caption = resources.GetString("btnOpenBlankReportDesigner.ScreenTip.Caption")
        Me.btnOpenBlankReportDesigner.ScreenTip.Image = CType(resources.GetObject("btnOpenBlankReportDesigner.ScreenTip.Image"), System.Drawing.Image)
        Me.btnOpenBlankReportDesigner.ScreenTip.Text = resources.GetString("btnOpenBlankReportDesigner.ScreenTip.Text")
        Me.btnOpenBlankReportDesigner.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", My.Resources.Resources._new)})
        '
        'btnEditReportInDesigner
        '
        resources.ApplyResources(Me.btnEditReportInDesigner, "btnEditReportInDesigner")
        Me.btnEditReportInDesigner.Id = "e12ff1d8-5494-465b-bd16-31e462483a6c"
        Me.btnEditReportInDesigner.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.btnEditReportInDesigner.Name = "btnEditReportInDesigner"
        Me.btnEditReportInDesigner.ScreenTip.Caption = resources.GetString("btnEditReportInDesigner.ScreenTip.Caption")
        Me.btnEditReportInDesigner.ScreenTip.Image = CType(resources.GetObject("btnEditReportInDesigner.ScreenTip.Image"), System.Drawing.Image)
        Me.btnEditReportInDesigner.ScreenTip.Text = resources.GetString("btnEditReportInDesigner.ScreenTip.Text")
        Me.btnEditReportInDesigner.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", My.Resources.Resources.edit)})
        '
        'StatusBarPane5
        '
        Me.StatusBarPane5.Controls.Add(Me.MnuReportFields)
        Me.StatusBarPane5.Controls.Add(Me.MnuNewReport)
        Me.StatusBarPane5.Controls.Add(Me.NMNUEXportXL)
        Me.StatusBarPane5.Controls.Add(Me.RefreshDisplay)
        Me.StatusBarPane5.Controls.Add(Me.cmbBranch)
        resources.ApplyResources(Me.StatusBarPane5, "StatusBarPane5")
        Me.StatusBarPane5.Name = "StatusBarPane5"
        '
        'MnuReportFields
        '
        resources.ApplyResources(Me.MnuReportFields, "MnuReportFields")
        Me.MnuReportFields.Id = "ca8b56b2-ba8c-48b7-a08c-2f2542263ba2"
        Me.MnuReportFields.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.MnuReportFields.Name = "MnuReportFields"
        Me.MnuReportFields.ScreenTip.Caption = resources.GetString("MnuReportFields.ScreenTip.Caption")
        Me.MnuReportFields.ScreenTip.Image = CType(resources.GetObject("MnuReportFields.ScreenTip.Image"), System.Drawing.Image)
        Me.MnuReportFields.ScreenTip.Text = resources.GetString("MnuReportFields.ScreenTip.Text")
        Me.MnuReportFields.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MnuReportFields.SmallImages.Images"), System.Drawing.Image))})
        '
        'MnuNewReport
        '
        resources.ApplyResources(Me.MnuNewReport, "MnuNewReport")
        Me.MnuNewReport.Id = "bd7513c5-8f3e-4847-aabd-3802469a4384"
        Me.MnuNewReport.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.MnuNewReport.Name = "MnuNewReport"
        Me.MnuNewReport.ScreenTip.Caption = resources.GetString("MnuNewReport.ScreenTip.Caption")
        Me.MnuNewReport.ScreenTip.Image = CType(resources.GetObject("MnuNewReport.ScreenTip.Image"), System.Drawing.Image)
        Me.MnuNewReport.ScreenTip.Text = resources.GetString("MnuNewReport.ScreenTip.Text")
        Me.MnuNewReport.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MnuNewReport.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMNUEXportXL
        '
        resources.ApplyResources(Me.NMNUEXportXL, "NMNUEXportXL")
        Me.NMNUEXportXL.Id = "b0ea5939-cea1-4339-9e1f-46d3a746ff88"
        Me.NMNUEXportXL.Name = "NMNUEXportXL"
        Me.NMNUEXportXL.ScreenTip.Caption = resources.GetString("NMNUEXportXL.ScreenTip.Caption")
        Me.NMNUEXportXL.ScreenTip.Image = CType(resources.GetObject("NMNUEXportXL.ScreenTip.Image"), System.Drawing.Image)
        Me.NMNUEXportXL.ScreenTip.Text = resources.GetString("NMNUEXportXL.ScreenTip.Text")
        Me.NMNUEXportXL.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMNUEXportXL.SmallImages.Images"), System.Drawing.Image))})
        '
        'RefreshDisplay
        '
        resources.ApplyResources(Me.RefreshDisplay, "RefreshDisplay")
        Me.RefreshDisplay.Id = "c0459ff5-e19e-43a3-9961-c1e5d0767dfd"
        Me.RefreshDisplay.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.RefreshDisplay.Name = "RefreshDisplay"
        Me.RefreshDisplay.ScreenTip.Caption = resources.GetString("RefreshDisplay.ScreenTip.Caption")
        Me.RefreshDisplay.ScreenTip.Image = CType(resources.GetObject("RefreshDisplay.ScreenTip.Image"), System.Drawing.Image)
        Me.RefreshDisplay.ScreenTip.Text = resources.GetString("RefreshDisplay.ScreenTip.Text")
        Me.RefreshDisplay.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("RefreshDisplay.SmallImages.Images"), System.Drawing.Image))})
        '
        'cmbBranch
        '
        Me.cmbBranch.Editable = False
        resources.ApplyResources(Me.cmbBranch, "cmbBranch")
        Me.cmbBranch.FormattingEnabled = False
        Me.cmbBranch.Id = "901c775e-c7f1-46fc-a783-db92b631d31c"
        Me.cmbBranch.Name = "cmbBranch"
        Me.cmbBranch.TextEditorWidth = 0
        '
        'RibbonGroupSearch
        '
        Me.RibbonGroupSearch.Controls.Add(Me.TextBoxSearchPanel)
        Me.RibbonGroupSearch.Controls.Add(Me.btnSearch)
        Me.RibbonGroupSearch.Controls.Add(Me.btnSearchInAllColumns)
        resources.ApplyResources(Me.RibbonGroupSearch, "RibbonGroupSearch")
        Me.RibbonGroupSearch.Name = "RibbonGroupSearch"
        '
        'TextBoxSearchPanel
        '
        Me.TextBoxSearchPanel.Controls.Add(Me.txtSearch)
        resources.ApplyResources(Me.TextBoxSearchPanel, "TextBoxSearchPanel")
        Me.TextBoxSearchPanel.Name = "TextBoxSearchPanel"
        '
        'txtSearch
        '
        resources.ApplyResources(Me.txtSearch, "txtSearch")
        Me.txtSearch.HideSelection = False
        Me.txtSearch.Name = "txtSearch"
        Me.SearchTextBoxToolTip.SetToolTip(Me.txtSearch, resources.GetString("txtSearch.ToolTip"))
        '
        'btnSearch
        '
        resources.ApplyResources(Me.btnSearch, "btnSearch")
        Me.btnSearch.CommandName = "Search"
        Me.btnSearch.Id = "429b293a-a8ba-4a69-98cd-f1bb43c5d9b2"
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.ScreenTip.Caption = resources.GetString("btnSearch.ScreenTip.Caption")
        Me.btnSearch.ScreenTip.Image = CType(resources.GetObject("btnSearch.ScreenTip.Image"), System.Drawing.Image)
        Me.btnSearch.ScreenTip.Text = resources.GetString("btnSearch.ScreenTip.Text")
        Me.btnSearch.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnSearch.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnSearchInAllColumns
        '
        resources.ApplyResources(Me.btnSearchInAllColumns, "btnSearchInAllColumns")
        Me.btnSearchInAllColumns.CommandName = "SearchInAllColumns"
        Me.btnSearchInAllColumns.Id = "cfae4014-9c46-4a0d-8f6b-dd8072f69443"
        Me.btnSearchInAllColumns.Name = "btnSearchInAllColumns"
        Me.btnSearchInAllColumns.ScreenTip.Caption = resources.GetString("btnSearchInAllColumns.ScreenTip.Caption")
        Me.btnSearchInAllColumns.ScreenTip.Image = CType(resources.GetObject("btnSearchInAllColumns.ScreenTip.Image"), System.Drawing.Image)
        Me.btnSearchInAllColumns.ScreenTip.Text = resources.GetString("btnSearchInAllColumns.ScreenTip.Text")
        Me.btnSearchInAllColumns.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnSearchInAllColumns.SmallImages.Images"), System.Drawing.Image))})
        '
        'StatusBarPane7
        '
        Me.StatusBarPane7.Controls.Add(Me.NMnuBranchAccessList)
        Me.StatusBarPane7.Controls.Add(Me.NMnuImportFromExcel)
        Me.StatusBarPane7.Controls.Add(Me.RibbonGroupTree)
        Me.StatusBarPane7.Controls.Add(Me.ResetDefaults)
        resources.ApplyResources(Me.StatusBarPane7, "StatusBarPane7")
        Me.StatusBarPane7.Name = "StatusBarPane7"
        '
        'NMnuBranchAccessList
        '
        resources.ApplyResources(Me.NMnuBranchAccessList, "NMnuBranchAccessList")
        Me.NMnuBranchAccessList.Id = "adf0c8e9-2245-405e-a161-d39a00c5a3e0"
        Me.NMnuBranchAccessList.Name = "NMnuBranchAccessList"
        Me.NMnuBranchAccessList.ScreenTip.Caption = resources.GetString("NMnuBranchAccessList.ScreenTip.Caption")
        Me.NMnuBranchAccessList.ScreenTip.Image = CType(resources.GetObject("NMnuBranchAccessList.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuBranchAccessList.ScreenTip.Text = resources.GetString("NMnuBranchAccessList.ScreenTip.Text")
        Me.NMnuBranchAccessList.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuBranchAccessList.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuImportFromExcel
        '
        resources.ApplyResources(Me.NMnuImportFromExcel, "NMnuImportFromExcel")
        Me.NMnuImportFromExcel.Id = "a2ef48cf-4c99-4558-bd8e-dbc31c32ddda"
        Me.NMnuImportFromExcel.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", Nothing)})
        Me.NMnuImportFromExcel.Name = "NMnuImportFromExcel"
        Me.NMnuImportFromExcel.ScreenTip.Caption = resources.GetString("NMnuImportFromExcel.ScreenTip.Caption")
        Me.NMnuImportFromExcel.ScreenTip.Image = CType(resources.GetObject("NMnuImportFromExcel.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuImportFromExcel.ScreenTip.Text = resources.GetString("NMnuImportFromExcel.ScreenTip.Text")
        Me.NMnuImportFromExcel.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuImportFromExcel.SmallImages.Images"), System.Drawing.Image))})
        '
        'RibbonGroupTree
        '
        Me.RibbonGroupTree.Controls.Add(Me.SplitButton1)
        resources.ApplyResources(Me.RibbonGroupTree, "RibbonGroupTree")
        Me.RibbonGroupTree.Name = "RibbonGroupTree"
        '
        'SplitButton1
        '
        Me.SplitButton1.DescriptionText = Nothing
        Me.SplitButton1.Id = "2608a883-7dcc-4ad8-aa88-4f0f8760826b"
        resources.ApplyResources(Me.SplitButton1, "SplitButton1")
        Me.SplitButton1.Name = "SplitButton1"
        Me.SplitButton1.Popup = Me.PopupMenu2
        Me.SplitButton1.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("SplitButton1.SmallImages.Images"), System.Drawing.Image))})
        '
        'PopupMenu2
        '
        Me.PopupMenu2.Items.AddRange(New System.Windows.Forms.Control() {Me.NMnuNewCategory, Me.NMnuEditCategory, Me.NMnuDeleteCategory})
        Me.PopupMenu2.KeepPopupsWithOffsetPlacementWithinPlacementArea = False
        Me.PopupMenu2.PlacementMode = Elegant.Ui.PopupPlacementMode.Bottom
        Me.PopupMenu2.Size = New System.Drawing.Size(100, 100)
        '
        'NMnuNewCategory
        '
        resources.ApplyResources(Me.NMnuNewCategory, "NMnuNewCategory")
        Me.NMnuNewCategory.Id = "1471ca69-fe2a-4668-bb8b-f34abe9ade14"
        Me.NMnuNewCategory.Name = "NMnuNewCategory"
        Me.NMnuNewCategory.ScreenTip.Caption = resources.GetString("NMnuNewCategory.ScreenTip.Caption")
        Me.NMnuNewCategory.ScreenTip.Image = CType(resources.GetObject("NMnuNewCategory.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuNewCategory.ScreenTip.Text = resources.GetString("NMnuNewCategory.ScreenTip.Text")
        Me.NMnuNewCategory.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuNewCategory.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuEditCategory
        '
        resources.ApplyResources(Me.NMnuEditCategory, "NMnuEditCategory")
        Me.NMnuEditCategory.Id = "bf4ee77c-b824-4e67-af63-b62c007b98f6"
        Me.NMnuEditCategory.Name = "NMnuEditCategory"
        Me.NMnuEditCategory.ScreenTip.Caption = resources.GetString("NMnuEditCategory.ScreenTip.Caption")
        Me.NMnuEditCategory.ScreenTip.Image = CType(resources.GetObject("NMnuEditCategory.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuEditCategory.ScreenTip.Text = resources.GetString("NMnuEditCategory.ScreenTip.Text")
        Me.NMnuEditCategory.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuEditCategory.SmallImages.Images"), System.Drawing.Image))})
        '
        'NMnuDeleteCategory
        '
        resources.ApplyResources(Me.NMnuDeleteCategory, "NMnuDeleteCategory")
        Me.NMnuDeleteCategory.Id = "2e056e28-b3b8-4094-be9c-15e208bb7ab0"
        Me.NMnuDeleteCategory.Name = "NMnuDeleteCategory"
        Me.NMnuDeleteCategory.ScreenTip.Caption = resources.GetString("NMnuDeleteCategory.ScreenTip.Caption")
        Me.NMnuDeleteCategory.ScreenTip.Image = CType(resources.GetObject("NMnuDeleteCategory.ScreenTip.Image"), System.Drawing.Image)
        Me.NMnuDeleteCategory.ScreenTip.Text = resources.GetString("NMnuDeleteCategory.ScreenTip.Text")
        Me.NMnuDeleteCategory.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("NMnuDeleteCategory.SmallImages.Images"), System.Drawing.Image))})
        '
        'ResetDefaults
        '
        resources.ApplyResources(Me.ResetDefaults, "ResetDefaults")
        Me.ResetDefaults.Id = "dd1f0b3c-77d3-4ae1-9ad6-6242c5d49123"
        Me.ResetDefaults.Name = "ResetDefaults"
        Me.ResetDefaults.ScreenTip.Caption = resources.GetString("ResetDefaults.ScreenTip.Caption")
        Me.ResetDefaults.ScreenTip.Image = CType(resources.GetObject("ResetDefaults.ScreenTip.Image"), System.Drawing.Image)
        Me.ResetDefaults.ScreenTip.Text = resources.GetString("ResetDefaults.ScreenTip.Text")
        Me.ResetDefaults.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ResetDefaults.SmallImages.Images"), System.Drawing.Image))})
        '
        'RibbonGroupLists
        '
        resources.ApplyResources(Me.RibbonGroupLists, "RibbonGroupLists")
        Me.RibbonGroupLists.Name = "RibbonGroupLists"
        '
        'StatusBarControlsArea1
        '
        Me.StatusBarControlsArea1.Controls.Add(Me.StatusBarPane1)
        resources.ApplyResources(Me.StatusBarControlsArea1, "StatusBarControlsArea1")
        Me.StatusBarControlsArea1.Name = "StatusBarControlsArea1"
        '
        'StatusBarPane1
        '
        resources.ApplyResources(Me.StatusBarPane1, "StatusBarPane1")
        Me.StatusBarPane1.Name = "StatusBarPane1"
        '
        'PopupMenu1
        '
        Me.PopupMenu1.KeepPopupsWithOffsetPlacementWithinPlacementArea = False
        Me.PopupMenu1.PlacementMode = Elegant.Ui.PopupPlacementMode.Bottom
        Me.PopupMenu1.Size = New System.Drawing.Size(100, 100)
        '
        'Button3
        '
        Me.Button3.Id = "55a67b10-7fee-49a3-bccf-bd1ba91a7373"
        resources.ApplyResources(Me.Button3, "Button3")
        Me.Button3.Name = "Button3"
        Me.Button3.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", My.Resources.Resources.search)})
        '
        'Button4
        '
        Me.Button4.Id = "64c68c29-ba92-4681-83a7-b3befc6f1d2b"
        resources.ApplyResources(Me.Button4, "Button4")
        Me.Button4.Name = "Button4"
        Me.Button4.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", My.Resources.Resources.search)})
        '
        'Button5
        '
        Me.Button5.Id = "3feaf032-6424-447d-ac7c-7e0df49d0537"
        resources.ApplyResources(Me.Button5, "Button5")
        Me.Button5.Name = "Button5"
        Me.Button5.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", My.Resources.Resources.search)})
        '
        'Button6
        '
        Me.Button6.Id = "b1447b7d-8a81-4329-8b86-136c3885b466"
        resources.ApplyResources(Me.Button6, "Button6")
        Me.Button6.Name = "Button6"
        '
        'ListTable
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.PanelFond)
        Me.Name = "ListTable"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        CType(Me.dgList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelFond.ResumeLayout(False)
        Me.PanelMiddle.ResumeLayout(False)
        Me.PanelTop.ResumeLayout(False)
        Me.PanelTop.PerformLayout()
        Me.StatusBar1.ResumeLayout(False)
        Me.StatusBar1.PerformLayout()
        Me.StatusBarNotificationsArea1.ResumeLayout(False)
        Me.StatusBarNotificationsArea1.PerformLayout()
        Me.RibbonGroup1.ResumeLayout(False)
        Me.RibbonGroup1.PerformLayout()
        Me.RibbonGroupRep.ResumeLayout(False)
        Me.RibbonGroupRep.PerformLayout()
        Me.StatusBarPane5.ResumeLayout(False)
        Me.StatusBarPane5.PerformLayout()
        Me.RibbonGroupSearch.ResumeLayout(False)
        Me.RibbonGroupSearch.PerformLayout()
        Me.TextBoxSearchPanel.ResumeLayout(False)
        Me.TextBoxSearchPanel.PerformLayout()
        Me.StatusBarPane7.ResumeLayout(False)
        Me.StatusBarPane7.PerformLayout()
        Me.RibbonGroupTree.ResumeLayout(False)
        CType(Me.PopupMenu2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusBarControlsArea1.ResumeLayout(False)
        Me.StatusBarControlsArea1.PerformLayout()
        CType(Me.PopupMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class

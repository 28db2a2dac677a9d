Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.SplitContTop = New System.Windows.Forms.SplitContainer()
        Me.GridControl1 = New DevExpress.XtraGrid.GridControl()
        Me.dgMain = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.MNUQDV = New Elegant.Ui.SplitButton()
        Me.PopupMenu1 = New Elegant.Ui.PopupMenu(Me.components)
        Me.btnCreateEstimate = New Elegant.Ui.Button()
        Me.btnOpenEstimate = New Elegant.Ui.Button()
        Me.btnLinkToEstimate = New Elegant.Ui.Button()
        Me.btnDeleteLinkOrEstimate = New Elegant.Ui.Button()
        Me.ToolBar1 = New Elegant.Ui.Ribbon()
        Me.BackstageView1 = New Elegant.Ui.BackstageView()
        Me.BackstageViewPageLanguagePage = New Elegant.Ui.BackstageViewPage()
        Me.Panel11 = New Elegant.Ui.Panel()
        Me.Panel19 = New Elegant.Ui.Panel()
        Me.ButtonTLChinese = New Elegant.Ui.ToggleButton()
        Me.Panel18 = New Elegant.Ui.Panel()
        Me.ButtonTLPortugese = New Elegant.Ui.ToggleButton()
        Me.Panel17 = New Elegant.Ui.Panel()
        Me.ButtonTLGerman = New Elegant.Ui.ToggleButton()
        Me.Panel16 = New Elegant.Ui.Panel()
        Me.ButtonTLDutch = New Elegant.Ui.ToggleButton()
        Me.Panel15 = New Elegant.Ui.Panel()
        Me.ButtonTLItalien = New Elegant.Ui.ToggleButton()
        Me.Panel14 = New Elegant.Ui.Panel()
        Me.ButtonTLSpanish = New Elegant.Ui.ToggleButton()
        Me.Panel12 = New Elegant.Ui.Panel()
        Me.ButtonTLFrench = New Elegant.Ui.ToggleButton()
        Me.Panel13 = New Elegant.Ui.Panel()
        Me.ButtonTLEnglish = New Elegant.Ui.ToggleButton()
        Me.LblTemplateLanguage = New Elegant.Ui.Separator()
        Me.PictureBox4 = New Elegant.Ui.PictureBox()
        Me.Panel7 = New Elegant.Ui.Panel()
        Me.Panel10 = New Elegant.Ui.Panel()
        Me.ButtonILFrench = New Elegant.Ui.ToggleButton()
        Me.Panel9 = New Elegant.Ui.Panel()
        Me.ButtonILEnglish = New Elegant.Ui.ToggleButton()
        Me.Separator5 = New Elegant.Ui.Separator()
        Me.PictureBox3 = New Elegant.Ui.PictureBox()
        Me.BackstageViewButtonConnect = New Elegant.Ui.BackstageViewButton()
        Me.BackstageViewButtonDisconnect = New Elegant.Ui.BackstageViewButton()
        Me.BackstageViewButtonSettings = New Elegant.Ui.BackstageViewButton()
        Me.BackstageViewSeparator1 = New Elegant.Ui.BackstageViewSeparator()
        Me.BackstageViewPageInformationsPage = New Elegant.Ui.BackstageViewPage()
        Me.Panel6 = New Elegant.Ui.Panel()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.PictureBox2 = New Elegant.Ui.PictureBox()
        Me.SeparatorAbout = New Elegant.Ui.Separator()
        Me.Panel8 = New Elegant.Ui.Panel()
        Me.ButtonRequestCode = New Elegant.Ui.Button()
        Me.Label14 = New Elegant.Ui.Label()
        Me.Label13 = New Elegant.Ui.Label()
        Me.Label12 = New Elegant.Ui.Label()
        Me.logo = New System.Windows.Forms.PictureBox()
        Me.SeparatorVersion = New Elegant.Ui.Separator()
        Me.SeparatorLicense = New Elegant.Ui.Separator()
        Me.PictureBox1 = New Elegant.Ui.PictureBox()
        Me.Label5 = New Elegant.Ui.Label()
        Me.VersionLabel = New Elegant.Ui.Label()
        Me.PanelHelpPage = New Elegant.Ui.Panel()
        Me.LabelUpdateAddress = New Elegant.Ui.Label()
        Me.Panel4 = New Elegant.Ui.Panel()
        Me.ButtonHelpPageShareScreen = New Elegant.Ui.Button()
        Me.Panel5 = New Elegant.Ui.Panel()
        Me.ButtonUpdateNow01 = New Elegant.Ui.Button()
        Me.Panel3 = New Elegant.Ui.Panel()
        Me.ButtonHelpPageBug = New Elegant.Ui.Button()
        Me.Panel2 = New Elegant.Ui.Panel()
        Me.ButtonHelpPageMeeting = New Elegant.Ui.Button()
        Me.PanelHelpPageContactUsButton = New Elegant.Ui.Panel()
        Me.ButtonHelpPageContactUs = New Elegant.Ui.Button()
        Me.PanelWhatsNewButton = New Elegant.Ui.Panel()
        Me.ButtonHelpPageWhatsNew = New Elegant.Ui.Button()
        Me.PanelHelpButton = New Elegant.Ui.Panel()
        Me.ButtonHelpPageHelp = New Elegant.Ui.Button()
        Me.PanelMyHelpButton = New Elegant.Ui.Panel()
        Me.ButtonHelpPageMyHelp = New Elegant.Ui.Button()
        Me.Separator2 = New Elegant.Ui.Separator()
        Me.lblUpdate = New Elegant.Ui.Label()
        Me.Label8 = New Elegant.Ui.Label()
        Me.Separator1 = New Elegant.Ui.Separator()
        Me.Label7 = New Elegant.Ui.Label()
        Me.ComboBoxUpdate = New Elegant.Ui.ComboBox()
        Me.Label9 = New Elegant.Ui.Label()
        Me.Label10 = New Elegant.Ui.Label()
        Me.separator24 = New Elegant.Ui.Separator()
        Me.MainSiteUrl = New Elegant.Ui.Label()
        Me.Label1 = New Elegant.Ui.Label()
        Me.Label2 = New Elegant.Ui.Label()
        Me.Label6 = New Elegant.Ui.Label()
        Me.Label3 = New Elegant.Ui.Label()
        Me.Label4 = New Elegant.Ui.Label()
        Me.BackstageViewSeparator2 = New Elegant.Ui.BackstageViewSeparator()
        Me.BackstageViewButtonExit = New Elegant.Ui.BackstageViewButton()
        Me.MNUDisplay = New Elegant.Ui.RibbonTabPage()
        Me.GrpResetColumns = New Elegant.Ui.RibbonGroup()
        Me.MNUResetDefaults = New Elegant.Ui.Button()
        Me.GrpDisplay = New Elegant.Ui.RibbonGroup()
        Me.BTNFullScreen = New Elegant.Ui.ToggleButton()
        Me.BTNFullScreenDetail = New Elegant.Ui.ToggleButton()
        Me.BTNVersionsAllRowsAndColumns = New Elegant.Ui.ToggleButton()
        Me.MNUDisplayTooltips = New Elegant.Ui.ToggleButton()
        Me.MNUDisplayNumberOfDocuments = New Elegant.Ui.ToggleButton()
        Me.MNUDisplayHasDocument = New Elegant.Ui.ToggleButton()
        Me.GrpOptions = New Elegant.Ui.RibbonGroup()
        Me.MNUDisplayOneListOnly = New Elegant.Ui.ToggleButton()
        Me.MNUCloseListOnSelectData = New Elegant.Ui.ToggleButton()
        Me.MNURefresh = New Elegant.Ui.Button()
        Me.HomeTab = New Elegant.Ui.RibbonTabPage()
        Me.GrpView = New Elegant.Ui.RibbonGroup()
        Me.MNUProjets = New Elegant.Ui.Button()
        Me.MNUFilters = New Elegant.Ui.Button()
        Me.MNUBilans = New Elegant.Ui.Button()
        Me.GrpReporting = New Elegant.Ui.RibbonGroup()
        Me.MNUXport2XL = New Elegant.Ui.Button()
        Me.MNUDocs = New Elegant.Ui.Button()
        Me.GrpDisplaying = New Elegant.Ui.RibbonGroup()
        Me.MNUGroups = New Elegant.Ui.Button()
        Me.MNUInsertProjectVersion = New Elegant.Ui.Button()
        Me.GrpExcelEditor = New Elegant.Ui.RibbonGroup()
        Me.BTNEUCC = New Elegant.Ui.Button()
        Me.GrpLists = New Elegant.Ui.RibbonGroup()
        Me.MNUAdmin = New Elegant.Ui.RibbonTabPage()
        Me.GrpConfiguration = New Elegant.Ui.RibbonGroup()
        Me.MNUConfiguration = New Elegant.Ui.Button()
        Me.MNUReports = New Elegant.Ui.Button()
        Me.MNUUsers = New Elegant.Ui.Button()
        Me.GrpPassword = New Elegant.Ui.RibbonGroup()
        Me.MNUPasswords = New Elegant.Ui.Button()
        Me.MNUSetEEP = New Elegant.Ui.Button()
        Me.GrpPublish = New Elegant.Ui.RibbonGroup()
        Me.MNUInstallCustomization = New Elegant.Ui.Button()
        Me.HiddenTab = New Elegant.Ui.RibbonTabPage()
        Me.GrpHelp = New Elegant.Ui.RibbonGroup()
        Me.Button5 = New Elegant.Ui.Button()
        Me.Button6 = New Elegant.Ui.Button()
        Me.Button7 = New Elegant.Ui.Button()
        Me.Button8 = New Elegant.Ui.Button()
        Me.MyLicence = New Elegant.Ui.Button()
        Me.GrpConnect = New Elegant.Ui.RibbonGroup()
        Me.MNUConnectSettings = New Elegant.Ui.Button()
        Me.MNUConnect = New Elegant.Ui.Button()
        Me.MNUDeconnect = New Elegant.Ui.Button()
        Me.btnAddCopy = New Elegant.Ui.Button()
        Me.btnDelete = New Elegant.Ui.Button()
        Me.btnEdit = New Elegant.Ui.ToggleButton()
        Me.btnSetDefFilter = New Elegant.Ui.Button()
        Me.btnNoFilter = New Elegant.Ui.Button()
        Me.cmbFilters = New Elegant.Ui.ComboBox()
        Me.btnApply = New Elegant.Ui.Button()
        Me.cmbQuickColumnName = New Elegant.Ui.ComboBox()
        Me.cmbSearchValue = New Elegant.Ui.ComboBox()
        Me.SmallList = New System.Windows.Forms.ImageList(Me.components)
        Me.LargeList = New System.Windows.Forms.ImageList(Me.components)
        Me.Menus = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ClearContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RemoveSelectedItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserAccessToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.OpenListToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.UserAccessToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.CustomerIdentifier = New Elegant.Ui.Label()
        Me.lblViewMode = New Elegant.Ui.Label()
        Me.btnAdd = New Elegant.Ui.Button()
        Me.Toolbar2 = New Elegant.Ui.StatusBar()
        Me.StatusBarNotificationsArea2 = New Elegant.Ui.StatusBarNotificationsArea()
        Me.StatusBarPane1 = New Elegant.Ui.StatusBarPane()
        Me.PanelFilter = New Elegant.Ui.Panel()
        Me.gbQDV = New Elegant.Ui.ButtonGroup()
        Me.gbQuickSearch = New Elegant.Ui.ButtonGroup()
        Me.Panel1 = New Elegant.Ui.Panel()
        Me.cmbQuickOperator = New Elegant.Ui.ComboBox()
        Me.MNUQuickSearch = New Elegant.Ui.SplitButton()
        Me.PopupMenu2 = New Elegant.Ui.PopupMenu(Me.components)
        Me.btnQuickFind = New Elegant.Ui.Button()
        Me.btnQuickSearch = New Elegant.Ui.Button()
        Me.btnQuickSearchWithFilter = New Elegant.Ui.Button()
        Me.btnQuickCurrentFilter = New Elegant.Ui.Button()
        Me.RibbonTabPage1 = New Elegant.Ui.RibbonTabPage()
        Me.StatusBar2 = New Elegant.Ui.StatusBar()
        Me.StatusBarNotificationsArea3 = New Elegant.Ui.StatusBarNotificationsArea()
        Me.StatusBarPane10 = New Elegant.Ui.StatusBarPane()
        Me.StatusBarControlsArea2 = New Elegant.Ui.StatusBarControlsArea()
        Me.StatusBarPane9 = New Elegant.Ui.StatusBarPane()
        Me.StatusBarPane11 = New Elegant.Ui.StatusBarPane()
        Me.btnStatusBarProjects = New Elegant.Ui.Button()
        Me.btnStatusBarFilter = New Elegant.Ui.Button()
        Me.btnStatusBarSummary = New Elegant.Ui.Button()
        Me.StatusBarPane12 = New Elegant.Ui.StatusBarPane()
        Me.Panel21 = New Elegant.Ui.Panel()
        Me.timerBalanceData = New System.Windows.Forms.Timer(Me.components)
        Me.timerLastBatch = New System.Windows.Forms.Timer(Me.components)
        Me.formFrameSkinner = New Elegant.Ui.FormFrameSkinner()
        Me.TimerDelayLoad = New System.Windows.Forms.Timer(Me.components)
        Me.TimerCheckUpdates = New System.Windows.Forms.Timer(Me.components)
        Me.Separator3 = New Elegant.Ui.Separator()
        Dim themeSelector1 As Elegant.Ui.ThemeSelector = New Elegant.Ui.ThemeSelector(Me.components)
        CType(Me.SplitContTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContTop.Panel1.SuspendLayout()
        Me.SplitContTop.SuspendLayout()
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgMain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PopupMenu1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ToolBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BackstageView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BackstageViewPageLanguagePage.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.Panel19.SuspendLayout()
        Me.Panel18.SuspendLayout()
        Me.Panel17.SuspendLayout()
        Me.Panel16.SuspendLayout()
        Me.Panel15.SuspendLayout()
        Me.Panel14.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.Panel13.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.BackstageViewPageInformationsPage.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel8.SuspendLayout()
        CType(Me.logo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelHelpPage.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.PanelHelpPageContactUsButton.SuspendLayout()
        Me.PanelWhatsNewButton.SuspendLayout()
        Me.PanelHelpButton.SuspendLayout()
        Me.PanelMyHelpButton.SuspendLayout()
        CType(Me.MNUDisplay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MNUDisplay.SuspendLayout()
        CType(Me.GrpResetColumns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpResetColumns.SuspendLayout()
        CType(Me.GrpDisplay, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpDisplay.SuspendLayout()
        CType(Me.GrpOptions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpOptions.SuspendLayout()
        CType(Me.HomeTab, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.HomeTab.SuspendLayout()
        CType(Me.GrpView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpView.SuspendLayout()
        CType(Me.GrpReporting, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpReporting.SuspendLayout()
        CType(Me.GrpDisplaying, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpDisplaying.SuspendLayout()
        CType(Me.GrpExcelEditor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpExcelEditor.SuspendLayout()
        CType(Me.GrpLists, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MNUAdmin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MNUAdmin.SuspendLayout()
        CType(Me.GrpConfiguration, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpConfiguration.SuspendLayout()
        CType(Me.GrpPassword, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpPassword.SuspendLayout()
        CType(Me.GrpPublish, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpPublish.SuspendLayout()
        CType(Me.HiddenTab, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.HiddenTab.SuspendLayout()
        CType(Me.GrpHelp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpHelp.SuspendLayout()
        CType(Me.GrpConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpConnect.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.ContextMenuStrip2.SuspendLayout()
        Me.Toolbar2.SuspendLayout()
        Me.StatusBarNotificationsArea2.SuspendLayout()
        Me.StatusBarPane1.SuspendLayout()
        Me.PanelFilter.SuspendLayout()
        Me.gbQDV.SuspendLayout()
        Me.gbQuickSearch.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PopupMenu2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RibbonTabPage1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusBar2.SuspendLayout()
        Me.StatusBarNotificationsArea3.SuspendLayout()
        Me.StatusBarControlsArea2.SuspendLayout()
        Me.StatusBarPane9.SuspendLayout()
        Me.StatusBarPane11.SuspendLayout()
        Me.StatusBarPane12.SuspendLayout()
        Me.SuspendLayout()
        '
        'SplitContTop
        '
        resources.ApplyResources(Me.SplitContTop, "SplitContTop")
        Me.SplitContTop.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContTop.Name = "SplitContTop"
        '
        'SplitContTop.Panel1
        '
        Me.SplitContTop.Panel1.Controls.Add(Me.GridControl1)
        '
        'SplitContTop.Panel2
        '
        Me.SplitContTop.Panel2.BackColor = System.Drawing.SystemColors.ControlDark
        '
        'GridControl1
        '
        Me.GridControl1.Cursor = System.Windows.Forms.Cursors.Default
        resources.ApplyResources(Me.GridControl1, "GridControl1")
        Me.GridControl1.LookAndFeel.SkinName = "Visual Studio 2013 Blue"
        Me.GridControl1.MainView = Me.dgMain
        Me.GridControl1.Name = "GridControl1"
        Me.GridControl1.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.dgMain})
        '
        'dgMain
        '
        Me.dgMain.GridControl = Me.GridControl1
        Me.dgMain.Name = "dgMain"
        Me.dgMain.OptionsBehavior.Editable = False
        Me.dgMain.OptionsView.EnableAppearanceEvenRow = True
        Me.dgMain.OptionsView.EnableAppearanceOddRow = True
        '
        'MNUQDV
        '
        Me.MNUQDV.DescriptionText = Nothing
        Me.MNUQDV.Id = "c938a7e2-72a1-4482-aa0b-3058fbf11c77"
        resources.ApplyResources(Me.MNUQDV, "MNUQDV")
        Me.MNUQDV.Name = "MNUQDV"
        Me.MNUQDV.Popup = Me.PopupMenu1
        Me.MNUQDV.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUQDV.SmallImages.Images"), System.Drawing.Image))})
        '
        'PopupMenu1
        '
        Me.PopupMenu1.Items.AddRange(New System.Windows.Forms.Control() {Me.btnCreateEstimate, Me.btnOpenEstimate, Me.btnLinkToEstimate, Me.Separator3, Me.btnDeleteLinkOrEstimate})
        Me.PopupMenu1.KeepPopupsWithOffsetPlacementWithinPlacementArea = False
        Me.PopupMenu1.PlacementMode = Elegant.Ui.PopupPlacementMode.Bottom
        Me.PopupMenu1.Size = New System.Drawing.Size(100, 100)
        '
        'btnCreateEstimate
        '
        Me.btnCreateEstimate.Id = "491a14d2-c875-4eb6-9af7-44cd77d367e8"
        resources.ApplyResources(Me.btnCreateEstimate, "btnCreateEstimate")
        Me.btnCreateEstimate.Name = "btnCreateEstimate"
        Me.btnCreateEstimate.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnCreateEstimate.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnOpenEstimate
        '
        Me.btnOpenEstimate.Id = "a2e828cf-a7f0-45d5-8dd9-a71db9d24db1"
        resources.ApplyResources(Me.btnOpenEstimate, "btnOpenEstimate")
        Me.btnOpenEstimate.Name = "btnOpenEstimate"
        Me.btnOpenEstimate.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnOpenEstimate.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnLinkToEstimate
        '
        Me.btnLinkToEstimate.Id = "4143aea7-9243-4030-b01f-115ffb16b1ee"
        resources.ApplyResources(Me.btnLinkToEstimate, "btnLinkToEstimate")
        Me.btnLinkToEstimate.Name = "btnLinkToEstimate"
        Me.btnLinkToEstimate.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnLinkToEstimate.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnDeleteLinkOrEstimate
        '
        Me.btnDeleteLinkOrEstimate.Id = "1178a7ea-c0fe-4001-9147-2a58a47dbaf3"
        resources.ApplyResources(Me.btnDeleteLinkOrEstimate, "btnDeleteLinkOrEstimate")
        Me.btnDeleteLinkOrEstimate.Name = "btnDeleteLinkOrEstimate"
        Me.btnDeleteLinkOrEstimate.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnDeleteLinkOrEstimate.SmallImages.Images"), System.Drawing.Image))})
        '
        'ToolBar1
        '
        resources.ApplyResources(Me.ToolBar1, "ToolBar1")
        Me.ToolBar1.BackstageView = Me.BackstageView1
        Me.ToolBar1.CurrentTabPage = Me.MNUDisplay
        Me.ToolBar1.FrequentlyAddedToQuickAccessToolbarControls.AddRange(New Elegant.Ui.Control() {Me.MNURefresh})
        Me.ToolBar1.Id = "d96be5bb-b314-4c3d-854f-00838f39b76d"
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.QuickAccessToolbarControls.AddRange(New Elegant.Ui.Control() {Me.MNURefresh})
        Me.ToolBar1.TabPages.AddRange(New Elegant.Ui.RibbonTabPage() {Me.HomeTab, Me.MNUDisplay, Me.MNUAdmin, Me.HiddenTab})
        '
        'BackstageView1
        '
        Me.BackstageView1.CurrentPage = Me.BackstageViewPageLanguagePage
        resources.ApplyResources(Me.BackstageView1, "BackstageView1")
        Me.BackstageView1.Id = "073c8f8e-cce6-492d-a8e6-1fe26e644339"
        Me.BackstageView1.Items.AddRange(New System.Windows.Forms.Control() {Me.BackstageViewButtonConnect, Me.BackstageViewButtonDisconnect, Me.BackstageViewButtonSettings, Me.BackstageViewSeparator1, Me.BackstageViewPageInformationsPage, Me.BackstageViewPageLanguagePage, Me.BackstageViewSeparator2, Me.BackstageViewButtonExit})
        Me.BackstageView1.Name = "BackstageView1"
        Me.BackstageView1.NavigationBarMaximumWidth = 200
        Me.BackstageView1.NavigationBarMinimumWidth = 160
        '
        'BackstageViewPageLanguagePage
        '
        Me.BackstageViewPageLanguagePage.Controls.Add(Me.Panel11)
        Me.BackstageViewPageLanguagePage.Controls.Add(Me.Panel7)
        resources.ApplyResources(Me.BackstageViewPageLanguagePage, "BackstageViewPageLanguagePage")
        Me.BackstageViewPageLanguagePage.Name = "BackstageViewPageLanguagePage"
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.Panel19)
        Me.Panel11.Controls.Add(Me.Panel18)
        Me.Panel11.Controls.Add(Me.Panel17)
        Me.Panel11.Controls.Add(Me.Panel16)
        Me.Panel11.Controls.Add(Me.Panel15)
        Me.Panel11.Controls.Add(Me.Panel14)
        Me.Panel11.Controls.Add(Me.Panel12)
        Me.Panel11.Controls.Add(Me.Panel13)
        Me.Panel11.Controls.Add(Me.LblTemplateLanguage)
        Me.Panel11.Controls.Add(Me.PictureBox4)
        resources.ApplyResources(Me.Panel11, "Panel11")
        Me.Panel11.Name = "Panel11"
        '
        'Panel19
        '
        Me.Panel19.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel19.Controls.Add(Me.ButtonTLChinese)
        resources.ApplyResources(Me.Panel19, "Panel19")
        Me.Panel19.Name = "Panel19"
        Me.Panel19.UseVisualThemeForForeground = False
        '
        'ButtonTLChinese
        '
        Me.ButtonTLChinese.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLChinese, "ButtonTLChinese")
        Me.ButtonTLChinese.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLChinese.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLChinese.Id = "1204ecf3-afb0-4c2e-b771-be8912bee722"
        Me.ButtonTLChinese.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLChinese.ImageToTextSpace = 10
        Me.ButtonTLChinese.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLChinese.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLChinese.Name = "ButtonTLChinese"
        Me.ButtonTLChinese.ScreenTip.Caption = resources.GetString("ButtonTLChinese.ScreenTip.Caption")
        Me.ButtonTLChinese.ScreenTip.Text = resources.GetString("ButtonTLChinese.ScreenTip.Text")
        Me.ButtonTLChinese.Tag = "ch"
        Me.ButtonTLChinese.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLChinese.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLChinese.UseVisualThemeForForeground = False
        '
        'Panel18
        '
        Me.Panel18.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel18.Controls.Add(Me.ButtonTLPortugese)
        resources.ApplyResources(Me.Panel18, "Panel18")
        Me.Panel18.Name = "Panel18"
        Me.Panel18.UseVisualThemeForForeground = False
        '
        'ButtonTLPortugese
        '
        Me.ButtonTLPortugese.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLPortugese, "ButtonTLPortugese")
        Me.ButtonTLPortugese.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLPortugese.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLPortugese.Id = "b6c7778f-5cc5-4944-8680-739fab8c510a"
        Me.ButtonTLPortugese.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLPortugese.ImageToTextSpace = 10
        Me.ButtonTLPortugese.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLPortugese.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLPortugese.Name = "ButtonTLPortugese"
        Me.ButtonTLPortugese.ScreenTip.Caption = resources.GetString("ButtonTLPortugese.ScreenTip.Caption")
        Me.ButtonTLPortugese.ScreenTip.Text = resources.GetString("ButtonTLPortugese.ScreenTip.Text")
        Me.ButtonTLPortugese.Tag = "po"
        Me.ButtonTLPortugese.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLPortugese.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLPortugese.UseVisualThemeForForeground = False
        '
        'Panel17
        '
        Me.Panel17.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel17.Controls.Add(Me.ButtonTLGerman)
        resources.ApplyResources(Me.Panel17, "Panel17")
        Me.Panel17.Name = "Panel17"
        Me.Panel17.UseVisualThemeForForeground = False
        '
        'ButtonTLGerman
        '
        Me.ButtonTLGerman.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLGerman, "ButtonTLGerman")
        Me.ButtonTLGerman.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLGerman.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLGerman.Id = "3d1ed251-8c38-464a-a09d-8fd7bdb4e815"
        Me.ButtonTLGerman.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLGerman.ImageToTextSpace = 10
        Me.ButtonTLGerman.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLGerman.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLGerman.Name = "ButtonTLGerman"
        Me.ButtonTLGerman.ScreenTip.Caption = resources.GetString("ButtonTLGerman.ScreenTip.Caption")
        Me.ButtonTLGerman.ScreenTip.Text = resources.GetString("ButtonTLGerman.ScreenTip.Text")
        Me.ButtonTLGerman.Tag = "ge"
        Me.ButtonTLGerman.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLGerman.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLGerman.UseVisualThemeForForeground = False
        '
        'Panel16
        '
        Me.Panel16.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel16.Controls.Add(Me.ButtonTLDutch)
        resources.ApplyResources(Me.Panel16, "Panel16")
        Me.Panel16.Name = "Panel16"
        Me.Panel16.UseVisualThemeForForeground = False
        '
        'ButtonTLDutch
        '
        Me.ButtonTLDutch.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLDutch, "ButtonTLDutch")
        Me.ButtonTLDutch.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLDutch.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLDutch.Id = "7975c84f-c57b-4ba9-afb7-e38ebf79b02c"
        Me.ButtonTLDutch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLDutch.ImageToTextSpace = 10
        Me.ButtonTLDutch.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLDutch.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLDutch.Name = "ButtonTLDutch"
        Me.ButtonTLDutch.ScreenTip.Caption = resources.GetString("ButtonTLDutch.ScreenTip.Caption")
        Me.ButtonTLDutch.ScreenTip.Text = resources.GetString("ButtonTLDutch.ScreenTip.Text")
        Me.ButtonTLDutch.Tag = "du"
        Me.ButtonTLDutch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLDutch.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLDutch.UseVisualThemeForForeground = False
        '
        'Panel15
        '
        Me.Panel15.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel15.Controls.Add(Me.ButtonTLItalien)
        resources.ApplyResources(Me.Panel15, "Panel15")
        Me.Panel15.Name = "Panel15"
        Me.Panel15.UseVisualThemeForForeground = False
        '
        'ButtonTLItalien
        '
        Me.ButtonTLItalien.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLItalien, "ButtonTLItalien")
        Me.ButtonTLItalien.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLItalien.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLItalien.Id = "4ec1e161-869a-498e-a637-3fca75a9b16c"
        Me.ButtonTLItalien.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLItalien.ImageToTextSpace = 10
        Me.ButtonTLItalien.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLItalien.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLItalien.Name = "ButtonTLItalien"
        Me.ButtonTLItalien.ScreenTip.Caption = resources.GetString("ButtonTLItalien.ScreenTip.Caption")
        Me.ButtonTLItalien.ScreenTip.Text = resources.GetString("ButtonTLItalien.ScreenTip.Text")
        Me.ButtonTLItalien.Tag = "it"
        Me.ButtonTLItalien.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLItalien.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLItalien.UseVisualThemeForForeground = False
        '
        'Panel14
        '
        Me.Panel14.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel14.Controls.Add(Me.ButtonTLSpanish)
        resources.ApplyResources(Me.Panel14, "Panel14")
        Me.Panel14.Name = "Panel14"
        Me.Panel14.UseVisualThemeForForeground = False
        '
        'ButtonTLSpanish
        '
        Me.ButtonTLSpanish.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLSpanish, "ButtonTLSpanish")
        Me.ButtonTLSpanish.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLSpanish.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLSpanish.Id = "0f6472b5-b8ca-441a-94a5-979bcf785a17"
        Me.ButtonTLSpanish.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLSpanish.ImageToTextSpace = 10
        Me.ButtonTLSpanish.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLSpanish.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLSpanish.Name = "ButtonTLSpanish"
        Me.ButtonTLSpanish.ScreenTip.Caption = resources.GetString("ButtonTLSpanish.ScreenTip.Caption")
        Me.ButtonTLSpanish.ScreenTip.Text = resources.GetString("ButtonTLSpanish.ScreenTip.Text")
        Me.ButtonTLSpanish.Tag = "sp"
        Me.ButtonTLSpanish.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLSpanish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLSpanish.UseVisualThemeForForeground = False
        '
        'Panel12
        '
        Me.Panel12.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel12.Controls.Add(Me.ButtonTLFrench)
        resources.ApplyResources(Me.Panel12, "Panel12")
        Me.Panel12.Name = "Panel12"
        Me.Panel12.UseVisualThemeForForeground = False
        '
        'ButtonTLFrench
        '
        Me.ButtonTLFrench.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLFrench, "ButtonTLFrench")
        Me.ButtonTLFrench.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLFrench.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLFrench.Id = "f9d6dfb7-e57f-44bd-a1d9-5d2cda01755f"
        Me.ButtonTLFrench.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLFrench.ImageToTextSpace = 10
        Me.ButtonTLFrench.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLFrench.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLFrench.Name = "ButtonTLFrench"
        Me.ButtonTLFrench.ScreenTip.Caption = resources.GetString("ButtonTLFrench.ScreenTip.Caption")
        Me.ButtonTLFrench.ScreenTip.Text = resources.GetString("ButtonTLFrench.ScreenTip.Text")
        Me.ButtonTLFrench.Tag = "fr"
        Me.ButtonTLFrench.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLFrench.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLFrench.UseVisualThemeForForeground = False
        '
        'Panel13
        '
        Me.Panel13.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel13.Controls.Add(Me.ButtonTLEnglish)
        resources.ApplyResources(Me.Panel13, "Panel13")
        Me.Panel13.Name = "Panel13"
        Me.Panel13.UseVisualThemeForForeground = False
        '
        'ButtonTLEnglish
        '
        Me.ButtonTLEnglish.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonTLEnglish, "ButtonTLEnglish")
        Me.ButtonTLEnglish.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonTLEnglish.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonTLEnglish.Id = "0a2a256a-f9c6-4c4d-87cb-58c5d25fa646"
        Me.ButtonTLEnglish.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLEnglish.ImageToTextSpace = 10
        Me.ButtonTLEnglish.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonTLEnglish.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonTLEnglish.Name = "ButtonTLEnglish"
        Me.ButtonTLEnglish.ScreenTip.Caption = resources.GetString("ButtonTLEnglish.ScreenTip.Caption")
        Me.ButtonTLEnglish.ScreenTip.Text = resources.GetString("ButtonTLEnglish.ScreenTip.Text")
        Me.ButtonTLEnglish.Tag = "en"
        Me.ButtonTLEnglish.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonTLEnglish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonTLEnglish.UseVisualThemeForForeground = False
        '
        'LblTemplateLanguage
        '
        resources.ApplyResources(Me.LblTemplateLanguage, "LblTemplateLanguage")
        Me.LblTemplateLanguage.ForeColor = System.Drawing.Color.DimGray
        Me.LblTemplateLanguage.Id = "bfa004fc-a9a0-46aa-b9a8-ae62e46e5a72"
        Me.LblTemplateLanguage.Name = "LblTemplateLanguage"
        Me.LblTemplateLanguage.UseVisualThemeForForeground = False
        '
        'PictureBox4
        '
        resources.ApplyResources(Me.PictureBox4, "PictureBox4")
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.TabStop = False
        '
        'Panel7
        '
        Me.Panel7.Controls.Add(Me.Panel10)
        Me.Panel7.Controls.Add(Me.Panel9)
        Me.Panel7.Controls.Add(Me.Separator5)
        Me.Panel7.Controls.Add(Me.PictureBox3)
        resources.ApplyResources(Me.Panel7, "Panel7")
        Me.Panel7.Name = "Panel7"
        '
        'Panel10
        '
        Me.Panel10.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel10.Controls.Add(Me.ButtonILFrench)
        resources.ApplyResources(Me.Panel10, "Panel10")
        Me.Panel10.Name = "Panel10"
        Me.Panel10.UseVisualThemeForForeground = False
        '
        'ButtonILFrench
        '
        Me.ButtonILFrench.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonILFrench, "ButtonILFrench")
        Me.ButtonILFrench.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonILFrench.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonILFrench.Id = "ce8a13af-15ae-43e8-b37f-bb2df2730560"
        Me.ButtonILFrench.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonILFrench.ImageToTextSpace = 10
        Me.ButtonILFrench.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonILFrench.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonILFrench.Name = "ButtonILFrench"
        Me.ButtonILFrench.ScreenTip.Caption = resources.GetString("ButtonILFrench.ScreenTip.Caption")
        Me.ButtonILFrench.ScreenTip.Text = resources.GetString("ButtonILFrench.ScreenTip.Text")
        Me.ButtonILFrench.Tag = "fr-FR"
        Me.ButtonILFrench.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonILFrench.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonILFrench.UseVisualThemeForForeground = False
        '
        'Panel9
        '
        Me.Panel9.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel9.Controls.Add(Me.ButtonILEnglish)
        resources.ApplyResources(Me.Panel9, "Panel9")
        Me.Panel9.Name = "Panel9"
        Me.Panel9.UseVisualThemeForForeground = False
        '
        'ButtonILEnglish
        '
        Me.ButtonILEnglish.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonILEnglish, "ButtonILEnglish")
        Me.ButtonILEnglish.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonILEnglish.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonILEnglish.Id = "5d86d2e3-4d8c-4549-8422-b2c065556025"
        Me.ButtonILEnglish.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonILEnglish.ImageToTextSpace = 10
        Me.ButtonILEnglish.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonILEnglish.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonILEnglish.Name = "ButtonILEnglish"
        Me.ButtonILEnglish.ScreenTip.Caption = resources.GetString("ButtonILEnglish.ScreenTip.Caption")
        Me.ButtonILEnglish.ScreenTip.Text = resources.GetString("ButtonILEnglish.ScreenTip.Text")
        Me.ButtonILEnglish.Tag = "en-US"
        Me.ButtonILEnglish.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonILEnglish.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonILEnglish.UseVisualThemeForForeground = False
        '
        'Separator5
        '
        resources.ApplyResources(Me.Separator5, "Separator5")
        Me.Separator5.ForeColor = System.Drawing.Color.DimGray
        Me.Separator5.Id = "45e238c0-53f9-47cb-b476-aa763b42d4ee"
        Me.Separator5.Name = "Separator5"
        Me.Separator5.UseVisualThemeForForeground = False
        '
        'PictureBox3
        '
        resources.ApplyResources(Me.PictureBox3, "PictureBox3")
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.TabStop = False
        '
        'BackstageViewButtonConnect
        '
        Me.BackstageViewButtonConnect.Id = "7f2c2e36-364f-4567-aece-3f133484893f"
        Me.BackstageViewButtonConnect.ImageToTextSpace = 5
        resources.ApplyResources(Me.BackstageViewButtonConnect, "BackstageViewButtonConnect")
        Me.BackstageViewButtonConnect.Name = "BackstageViewButtonConnect"
        '
        'BackstageViewButtonDisconnect
        '
        Me.BackstageViewButtonDisconnect.Id = "8641700a-d560-49c1-9fc2-a89f5de3d26d"
        Me.BackstageViewButtonDisconnect.ImageToTextSpace = 5
        resources.ApplyResources(Me.BackstageViewButtonDisconnect, "BackstageViewButtonDisconnect")
        Me.BackstageViewButtonDisconnect.Name = "BackstageViewButtonDisconnect"
        '
        'BackstageViewButtonSettings
        '
        Me.BackstageViewButtonSettings.Id = "13753806-20b3-45bf-8b9b-e56839fdc328"
        Me.BackstageViewButtonSettings.ImageToTextSpace = 5
        resources.ApplyResources(Me.BackstageViewButtonSettings, "BackstageViewButtonSettings")
        Me.BackstageViewButtonSettings.Name = "BackstageViewButtonSettings"
        '
        'BackstageViewSeparator1
        '
        Me.BackstageViewSeparator1.Id = "a75b6d2a-a864-45b7-a5db-6d07e07cf7f7"
        resources.ApplyResources(Me.BackstageViewSeparator1, "BackstageViewSeparator1")
        Me.BackstageViewSeparator1.Name = "BackstageViewSeparator1"
        '
        'BackstageViewPageInformationsPage
        '
        Me.BackstageViewPageInformationsPage.Controls.Add(Me.Panel6)
        Me.BackstageViewPageInformationsPage.Controls.Add(Me.PanelHelpPage)
        resources.ApplyResources(Me.BackstageViewPageInformationsPage, "BackstageViewPageInformationsPage")
        Me.BackstageViewPageInformationsPage.Name = "BackstageViewPageInformationsPage"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.LinkLabel1)
        Me.Panel6.Controls.Add(Me.PictureBox2)
        Me.Panel6.Controls.Add(Me.SeparatorAbout)
        Me.Panel6.Controls.Add(Me.Panel8)
        Me.Panel6.Controls.Add(Me.Label14)
        Me.Panel6.Controls.Add(Me.Label13)
        Me.Panel6.Controls.Add(Me.Label12)
        Me.Panel6.Controls.Add(Me.logo)
        Me.Panel6.Controls.Add(Me.SeparatorVersion)
        Me.Panel6.Controls.Add(Me.SeparatorLicense)
        Me.Panel6.Controls.Add(Me.PictureBox1)
        Me.Panel6.Controls.Add(Me.Label5)
        Me.Panel6.Controls.Add(Me.VersionLabel)
        resources.ApplyResources(Me.Panel6, "Panel6")
        Me.Panel6.Name = "Panel6"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.LinkLabel1, "LinkLabel1")
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.TabStop = True
        '
        'PictureBox2
        '
        Me.PictureBox2.BackgroundImage = My.Resources.Resources.Splsh_screen_small
        resources.ApplyResources(Me.PictureBox2, "PictureBox2")
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.TabStop = False
        '
        'SeparatorAbout
        '
        resources.ApplyResources(Me.SeparatorAbout, "SeparatorAbout")
        Me.SeparatorAbout.ForeColor = System.Drawing.Color.DimGray
        Me.SeparatorAbout.Id = "0b307487-edbd-422f-88c2-e99c130d2f06"
        Me.SeparatorAbout.Name = "SeparatorAbout"
        Me.SeparatorAbout.UseVisualThemeForForeground = False
        '
        'Panel8
        '
        Me.Panel8.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel8.Controls.Add(Me.ButtonRequestCode)
        resources.ApplyResources(Me.Panel8, "Panel8")
        Me.Panel8.Name = "Panel8"
        Me.Panel8.UseVisualThemeForForeground = False
        '
        'ButtonRequestCode
        '
        Me.ButtonRequestCode.CommandName = "HelpPageWhatsNew"
        resources.ApplyResources(Me.ButtonRequestCode, "ButtonRequestCode")
        Me.ButtonRequestCode.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonRequestCode.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonRequestCode.Id = "6ac0b601-d746-4b7a-b003-8320943c86e5"
        Me.ButtonRequestCode.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonRequestCode.ImageToTextSpace = 0
        Me.ButtonRequestCode.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonRequestCode.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonRequestCode.Name = "ButtonRequestCode"
        Me.ButtonRequestCode.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonRequestCode.UseVisualThemeForForeground = False
        '
        'Label14
        '
        resources.ApplyResources(Me.Label14, "Label14")
        Me.Label14.CommandName = "HelpPageHelp"
        Me.Label14.ForeColor = System.Drawing.Color.DimGray
        Me.Label14.Name = "Label14"
        Me.Label14.UseVisualThemeForForeground = False
        '
        'Label13
        '
        resources.ApplyResources(Me.Label13, "Label13")
        Me.Label13.CommandName = "HelpPageHelp"
        Me.Label13.ForeColor = System.Drawing.Color.DimGray
        Me.Label13.Name = "Label13"
        Me.Label13.UseVisualThemeForForeground = False
        '
        'Label12
        '
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.CommandName = "HelpPageHelp"
        Me.Label12.Name = "Label12"
        Me.Label12.TextAlignment = System.Drawing.ContentAlignment.TopCenter
        '
        'logo
        '
        Me.logo.BackColor = System.Drawing.Color.Transparent
        resources.ApplyResources(Me.logo, "logo")
        Me.logo.Name = "logo"
        Me.logo.TabStop = False
        '
        'SeparatorVersion
        '
        resources.ApplyResources(Me.SeparatorVersion, "SeparatorVersion")
        Me.SeparatorVersion.ForeColor = System.Drawing.Color.DimGray
        Me.SeparatorVersion.Id = "c4405513-08eb-4a7b-a042-20f07ffbccb8"
        Me.SeparatorVersion.Name = "SeparatorVersion"
        Me.SeparatorVersion.UseVisualThemeForForeground = False
        '
        'SeparatorLicense
        '
        resources.ApplyResources(Me.SeparatorLicense, "SeparatorLicense")
        Me.SeparatorLicense.ForeColor = System.Drawing.Color.DimGray
        Me.SeparatorLicense.Id = "2273ebd8-bda3-4de2-92aa-1a59b0ec5d10"
        Me.SeparatorLicense.Name = "SeparatorLicense"
        Me.SeparatorLicense.UseVisualThemeForForeground = False
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'Label5
        '
        resources.ApplyResources(Me.Label5, "Label5")
        Me.Label5.CommandName = "HelpPageHelp"
        Me.Label5.Name = "Label5"
        Me.Label5.TextAlignment = System.Drawing.ContentAlignment.TopCenter
        '
        'VersionLabel
        '
        resources.ApplyResources(Me.VersionLabel, "VersionLabel")
        Me.VersionLabel.CommandName = "HelpPageHelp"
        Me.VersionLabel.ForeColor = System.Drawing.Color.DimGray
        Me.VersionLabel.Name = "VersionLabel"
        Me.VersionLabel.UseVisualThemeForForeground = False
        '
        'PanelHelpPage
        '
        Me.PanelHelpPage.CommandName = "BackstageViewPanelHelp"
        Me.PanelHelpPage.Controls.Add(Me.LabelUpdateAddress)
        Me.PanelHelpPage.Controls.Add(Me.Panel4)
        Me.PanelHelpPage.Controls.Add(Me.Panel5)
        Me.PanelHelpPage.Controls.Add(Me.Panel3)
        Me.PanelHelpPage.Controls.Add(Me.Panel2)
        Me.PanelHelpPage.Controls.Add(Me.PanelHelpPageContactUsButton)
        Me.PanelHelpPage.Controls.Add(Me.PanelWhatsNewButton)
        Me.PanelHelpPage.Controls.Add(Me.PanelHelpButton)
        Me.PanelHelpPage.Controls.Add(Me.PanelMyHelpButton)
        Me.PanelHelpPage.Controls.Add(Me.Separator2)
        Me.PanelHelpPage.Controls.Add(Me.lblUpdate)
        Me.PanelHelpPage.Controls.Add(Me.Label8)
        Me.PanelHelpPage.Controls.Add(Me.Separator1)
        Me.PanelHelpPage.Controls.Add(Me.Label7)
        Me.PanelHelpPage.Controls.Add(Me.ComboBoxUpdate)
        Me.PanelHelpPage.Controls.Add(Me.Label9)
        Me.PanelHelpPage.Controls.Add(Me.Label10)
        Me.PanelHelpPage.Controls.Add(Me.separator24)
        Me.PanelHelpPage.Controls.Add(Me.MainSiteUrl)
        Me.PanelHelpPage.Controls.Add(Me.Label1)
        Me.PanelHelpPage.Controls.Add(Me.Label2)
        Me.PanelHelpPage.Controls.Add(Me.Label6)
        Me.PanelHelpPage.Controls.Add(Me.Label3)
        Me.PanelHelpPage.Controls.Add(Me.Label4)
        resources.ApplyResources(Me.PanelHelpPage, "PanelHelpPage")
        Me.PanelHelpPage.Name = "PanelHelpPage"
        '
        'LabelUpdateAddress
        '
        resources.ApplyResources(Me.LabelUpdateAddress, "LabelUpdateAddress")
        Me.LabelUpdateAddress.CommandName = "HelpPageHelp"
        Me.LabelUpdateAddress.ForeColor = System.Drawing.Color.DimGray
        Me.LabelUpdateAddress.Name = "LabelUpdateAddress"
        Me.LabelUpdateAddress.UseVisualThemeForForeground = False
        '
        'Panel4
        '
        Me.Panel4.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel4.Controls.Add(Me.ButtonHelpPageShareScreen)
        resources.ApplyResources(Me.Panel4, "Panel4")
        Me.Panel4.Name = "Panel4"
        Me.Panel4.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageShareScreen
        '
        Me.ButtonHelpPageShareScreen.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonHelpPageShareScreen, "ButtonHelpPageShareScreen")
        Me.ButtonHelpPageShareScreen.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageShareScreen.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageShareScreen.Id = "32bf775e-9da3-4121-bd98-bfeaddc9285c"
        Me.ButtonHelpPageShareScreen.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonHelpPageShareScreen.ImageToTextSpace = 10
        Me.ButtonHelpPageShareScreen.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageShareScreen.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageShareScreen.Name = "ButtonHelpPageShareScreen"
        Me.ButtonHelpPageShareScreen.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonHelpPageShareScreen.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonHelpPageShareScreen.UseVisualThemeForForeground = False
        '
        'Panel5
        '
        Me.Panel5.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel5.Controls.Add(Me.ButtonUpdateNow01)
        resources.ApplyResources(Me.Panel5, "Panel5")
        Me.Panel5.Name = "Panel5"
        Me.Panel5.UseVisualThemeForForeground = False
        '
        'ButtonUpdateNow01
        '
        Me.ButtonUpdateNow01.CommandName = My.Resources.Resources.BUTTON_EDIT_TOOLTIP_FILTERS
        resources.ApplyResources(Me.ButtonUpdateNow01, "ButtonUpdateNow01")
        Me.ButtonUpdateNow01.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonUpdateNow01.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonUpdateNow01.Id = "459ce869-7dc5-4811-b6c5-85d31ac0792d"
        Me.ButtonUpdateNow01.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonUpdateNow01.ImageToTextSpace = 10
        Me.ButtonUpdateNow01.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonUpdateNow01.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonUpdateNow01.Name = "ButtonUpdateNow01"
        Me.ButtonUpdateNow01.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonUpdateNow01.UseVisualThemeForForeground = False
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel3.Controls.Add(Me.ButtonHelpPageBug)
        resources.ApplyResources(Me.Panel3, "Panel3")
        Me.Panel3.Name = "Panel3"
        Me.Panel3.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageBug
        '
        Me.ButtonHelpPageBug.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonHelpPageBug, "ButtonHelpPageBug")
        Me.ButtonHelpPageBug.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageBug.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageBug.Id = "88ad704d-9910-4834-ab83-cbc58f2bf6e0"
        Me.ButtonHelpPageBug.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonHelpPageBug.ImageToTextSpace = 0
        Me.ButtonHelpPageBug.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageBug.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageBug.Name = "ButtonHelpPageBug"
        Me.ButtonHelpPageBug.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonHelpPageBug.UseVisualThemeForForeground = False
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.Panel2.Controls.Add(Me.ButtonHelpPageMeeting)
        resources.ApplyResources(Me.Panel2, "Panel2")
        Me.Panel2.Name = "Panel2"
        Me.Panel2.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageMeeting
        '
        Me.ButtonHelpPageMeeting.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonHelpPageMeeting, "ButtonHelpPageMeeting")
        Me.ButtonHelpPageMeeting.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageMeeting.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageMeeting.Id = "b0e6a2f4-bcfc-4ddc-8986-27a091f34449"
        Me.ButtonHelpPageMeeting.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonHelpPageMeeting.ImageToTextSpace = 10
        Me.ButtonHelpPageMeeting.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageMeeting.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageMeeting.Name = "ButtonHelpPageMeeting"
        Me.ButtonHelpPageMeeting.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButtonHelpPageMeeting.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ButtonHelpPageMeeting.UseVisualThemeForForeground = False
        '
        'PanelHelpPageContactUsButton
        '
        Me.PanelHelpPageContactUsButton.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.PanelHelpPageContactUsButton.Controls.Add(Me.ButtonHelpPageContactUs)
        resources.ApplyResources(Me.PanelHelpPageContactUsButton, "PanelHelpPageContactUsButton")
        Me.PanelHelpPageContactUsButton.Name = "PanelHelpPageContactUsButton"
        Me.PanelHelpPageContactUsButton.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageContactUs
        '
        Me.ButtonHelpPageContactUs.CommandName = "HelpPageContactUs"
        resources.ApplyResources(Me.ButtonHelpPageContactUs, "ButtonHelpPageContactUs")
        Me.ButtonHelpPageContactUs.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageContactUs.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageContactUs.Id = "d1480b9a-228f-462d-b9eb-151cb445502c"
        Me.ButtonHelpPageContactUs.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonHelpPageContactUs.ImageToTextSpace = 0
        Me.ButtonHelpPageContactUs.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageContactUs.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageContactUs.Name = "ButtonHelpPageContactUs"
        Me.ButtonHelpPageContactUs.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonHelpPageContactUs.UseVisualThemeForForeground = False
        '
        'PanelWhatsNewButton
        '
        Me.PanelWhatsNewButton.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.PanelWhatsNewButton.Controls.Add(Me.ButtonHelpPageWhatsNew)
        resources.ApplyResources(Me.PanelWhatsNewButton, "PanelWhatsNewButton")
        Me.PanelWhatsNewButton.Name = "PanelWhatsNewButton"
        Me.PanelWhatsNewButton.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageWhatsNew
        '
        Me.ButtonHelpPageWhatsNew.CommandName = "HelpPageWhatsNew"
        resources.ApplyResources(Me.ButtonHelpPageWhatsNew, "ButtonHelpPageWhatsNew")
        Me.ButtonHelpPageWhatsNew.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageWhatsNew.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageWhatsNew.Id = "18f8441c-3bc9-44f7-a394-b7b31ccb33aa"
        Me.ButtonHelpPageWhatsNew.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonHelpPageWhatsNew.ImageToTextSpace = 0
        Me.ButtonHelpPageWhatsNew.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageWhatsNew.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageWhatsNew.Name = "ButtonHelpPageWhatsNew"
        Me.ButtonHelpPageWhatsNew.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonHelpPageWhatsNew.UseVisualThemeForForeground = False
        '
        'PanelHelpButton
        '
        Me.PanelHelpButton.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.PanelHelpButton.Controls.Add(Me.ButtonHelpPageHelp)
        resources.ApplyResources(Me.PanelHelpButton, "PanelHelpButton")
        Me.PanelHelpButton.Name = "PanelHelpButton"
        Me.PanelHelpButton.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageHelp
        '
        Me.ButtonHelpPageHelp.CommandName = "HelpPageHelp"
        resources.ApplyResources(Me.ButtonHelpPageHelp, "ButtonHelpPageHelp")
        Me.ButtonHelpPageHelp.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageHelp.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageHelp.Id = "bb8576a4-7c28-48c5-a898-886035755d7e"
        Me.ButtonHelpPageHelp.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonHelpPageHelp.ImageToTextSpace = 10
        Me.ButtonHelpPageHelp.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageHelp.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageHelp.Name = "ButtonHelpPageHelp"
        Me.ButtonHelpPageHelp.ScreenTip.Caption = resources.GetString("ButtonHelpPageHelp.ScreenTip.Caption")
        Me.ButtonHelpPageHelp.ScreenTip.Text = resources.GetString("ButtonHelpPageHelp.ScreenTip.Text")
        Me.ButtonHelpPageHelp.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonHelpPageHelp.UseVisualThemeForForeground = False
        '
        'PanelMyHelpButton
        '
        Me.PanelMyHelpButton.BorderStyle = Elegant.Ui.PanelBorderStyle.[Single]
        Me.PanelMyHelpButton.Controls.Add(Me.ButtonHelpPageMyHelp)
        resources.ApplyResources(Me.PanelMyHelpButton, "PanelMyHelpButton")
        Me.PanelMyHelpButton.Name = "PanelMyHelpButton"
        Me.PanelMyHelpButton.UseVisualThemeForForeground = False
        '
        'ButtonHelpPageMyHelp
        '
        Me.ButtonHelpPageMyHelp.CommandName = "HelpPageMyHelp"
        resources.ApplyResources(Me.ButtonHelpPageMyHelp, "ButtonHelpPageMyHelp")
        Me.ButtonHelpPageMyHelp.FlatStyle = Elegant.Ui.FlatStyle.Flat
        Me.ButtonHelpPageMyHelp.ForeColor = System.Drawing.Color.DimGray
        Me.ButtonHelpPageMyHelp.Id = "9c4f6b34-e982-41ed-917a-18a78ad767ff"
        Me.ButtonHelpPageMyHelp.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ButtonHelpPageMyHelp.ImageToTextSpace = 10
        Me.ButtonHelpPageMyHelp.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("ButtonHelpPageMyHelp.LargeImages.Images"), System.Drawing.Image))})
        Me.ButtonHelpPageMyHelp.Name = "ButtonHelpPageMyHelp"
        Me.ButtonHelpPageMyHelp.ScreenTip.Caption = resources.GetString("ButtonHelpPageMyHelp.ScreenTip.Caption")
        Me.ButtonHelpPageMyHelp.ScreenTip.Text = resources.GetString("ButtonHelpPageMyHelp.ScreenTip.Text")
        Me.ButtonHelpPageMyHelp.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ButtonHelpPageMyHelp.UseVisualThemeForForeground = False
        '
        'Separator2
        '
        resources.ApplyResources(Me.Separator2, "Separator2")
        Me.Separator2.ForeColor = System.Drawing.Color.DimGray
        Me.Separator2.Id = "8b017d55-f282-4906-8d88-fa33ca9223f2"
        Me.Separator2.Name = "Separator2"
        Me.Separator2.UseVisualThemeForForeground = False
        '
        'lblUpdate
        '
        resources.ApplyResources(Me.lblUpdate, "lblUpdate")
        Me.lblUpdate.CommandName = "HelpPageHelp"
        Me.lblUpdate.ForeColor = System.Drawing.Color.DimGray
        Me.lblUpdate.Name = "lblUpdate"
        Me.lblUpdate.UseVisualThemeForForeground = False
        '
        'Label8
        '
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.CommandName = "HelpPageHelp"
        Me.Label8.ForeColor = System.Drawing.Color.DimGray
        Me.Label8.Name = "Label8"
        Me.Label8.UseVisualThemeForForeground = False
        '
        'Separator1
        '
        resources.ApplyResources(Me.Separator1, "Separator1")
        Me.Separator1.ForeColor = System.Drawing.Color.DimGray
        Me.Separator1.Id = "bdf6fd01-741e-48e9-91a1-0b89e488a78b"
        Me.Separator1.Name = "Separator1"
        Me.Separator1.UseVisualThemeForForeground = False
        '
        'Label7
        '
        resources.ApplyResources(Me.Label7, "Label7")
        Me.Label7.CommandName = "HelpPageHelp"
        Me.Label7.ForeColor = System.Drawing.Color.DimGray
        Me.Label7.Name = "Label7"
        Me.Label7.UseVisualThemeForForeground = False
        '
        'ComboBoxUpdate
        '
        Me.ComboBoxUpdate.Editable = False
        Me.ComboBoxUpdate.FormattingEnabled = False
        Me.ComboBoxUpdate.Id = "32b3ef76-f056-4ae2-944d-2b63a478336d"
        resources.ApplyResources(Me.ComboBoxUpdate, "ComboBoxUpdate")
        Me.ComboBoxUpdate.Name = "ComboBoxUpdate"
        Me.ComboBoxUpdate.TextEditorWidth = 360
        '
        'Label9
        '
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.CommandName = "HelpPageHelp"
        Me.Label9.ForeColor = System.Drawing.Color.DimGray
        Me.Label9.Name = "Label9"
        Me.Label9.UseVisualThemeForForeground = False
        '
        'Label10
        '
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.CommandName = "HelpPageHelp"
        Me.Label10.ForeColor = System.Drawing.Color.DimGray
        Me.Label10.Name = "Label10"
        Me.Label10.UseVisualThemeForForeground = False
        '
        'separator24
        '
        resources.ApplyResources(Me.separator24, "separator24")
        Me.separator24.ForeColor = System.Drawing.Color.DimGray
        Me.separator24.Id = "4c0a0d09-7b27-4e13-b4ed-ac10506cad5b"
        Me.separator24.Name = "separator24"
        Me.separator24.UseVisualThemeForForeground = False
        '
        'MainSiteUrl
        '
        Me.MainSiteUrl.CommandName = "HelpPageHelp"
        resources.ApplyResources(Me.MainSiteUrl, "MainSiteUrl")
        Me.MainSiteUrl.ForeColor = System.Drawing.Color.Blue
        Me.MainSiteUrl.Name = "MainSiteUrl"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.CommandName = "HelpPageHelp"
        Me.Label1.ForeColor = System.Drawing.Color.DimGray
        Me.Label1.Name = "Label1"
        Me.Label1.UseVisualThemeForForeground = False
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.CommandName = "HelpPageHelp"
        Me.Label2.ForeColor = System.Drawing.Color.DimGray
        Me.Label2.Name = "Label2"
        Me.Label2.UseVisualThemeForForeground = False
        '
        'Label6
        '
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.CommandName = "HelpPageHelp"
        Me.Label6.ForeColor = System.Drawing.Color.DimGray
        Me.Label6.Name = "Label6"
        Me.Label6.UseVisualThemeForForeground = False
        '
        'Label3
        '
        Me.Label3.CommandName = "HelpPageHelp"
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.ForeColor = System.Drawing.Color.DimGray
        Me.Label3.Name = "Label3"
        Me.Label3.UseVisualThemeForForeground = False
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.CommandName = "HelpPageHelp"
        Me.Label4.ForeColor = System.Drawing.Color.DimGray
        Me.Label4.Name = "Label4"
        Me.Label4.UseVisualThemeForForeground = False
        '
        'BackstageViewSeparator2
        '
        Me.BackstageViewSeparator2.Id = "6a855b41-1893-43a3-a302-cdfedce463f0"
        resources.ApplyResources(Me.BackstageViewSeparator2, "BackstageViewSeparator2")
        Me.BackstageViewSeparator2.Name = "BackstageViewSeparator2"
        '
        'BackstageViewButtonExit
        '
        Me.BackstageViewButtonExit.Id = "b7c4e0b2-e483-4f3e-bcd4-0cbf26f0dcab"
        Me.BackstageViewButtonExit.ImageToTextSpace = 5
        resources.ApplyResources(Me.BackstageViewButtonExit, "BackstageViewButtonExit")
        Me.BackstageViewButtonExit.Name = "BackstageViewButtonExit"
        '
        'MNUDisplay
        '
        Me.MNUDisplay.Controls.Add(Me.GrpResetColumns)
        Me.MNUDisplay.Controls.Add(Me.GrpDisplay)
        Me.MNUDisplay.Controls.Add(Me.GrpOptions)
        resources.ApplyResources(Me.MNUDisplay, "MNUDisplay")
        Me.MNUDisplay.KeyTip = Nothing
        Me.MNUDisplay.Name = "MNUDisplay"
        '
        'GrpResetColumns
        '
        Me.GrpResetColumns.Controls.Add(Me.MNUResetDefaults)
        Me.GrpResetColumns.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpResetColumns, "GrpResetColumns")
        Me.GrpResetColumns.Name = "GrpResetColumns"
        '
        'MNUResetDefaults
        '
        Me.MNUResetDefaults.Id = "6a8e0e3e-2d02-43fd-b604-74d483fa6e1c"
        Me.MNUResetDefaults.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUResetDefaults.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUResetDefaults, "MNUResetDefaults")
        Me.MNUResetDefaults.Name = "MNUResetDefaults"
        Me.MNUResetDefaults.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUResetDefaults.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpDisplay
        '
        Me.GrpDisplay.Controls.Add(Me.BTNFullScreen)
        Me.GrpDisplay.Controls.Add(Me.BTNFullScreenDetail)
        Me.GrpDisplay.Controls.Add(Me.BTNVersionsAllRowsAndColumns)
        Me.GrpDisplay.Controls.Add(Me.MNUDisplayTooltips)
        Me.GrpDisplay.Controls.Add(Me.MNUDisplayNumberOfDocuments)
        Me.GrpDisplay.Controls.Add(Me.MNUDisplayHasDocument)
        Me.GrpDisplay.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpDisplay, "GrpDisplay")
        Me.GrpDisplay.Name = "GrpDisplay"
        '
        'BTNFullScreen
        '
        Me.BTNFullScreen.Id = "71a4f46d-96b4-4957-aa34-f84db3d51af1"
        Me.BTNFullScreen.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNFullScreen.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.BTNFullScreen, "BTNFullScreen")
        Me.BTNFullScreen.Name = "BTNFullScreen"
        Me.BTNFullScreen.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNFullScreen.SmallImages.Images"), System.Drawing.Image))})
        '
        'BTNFullScreenDetail
        '
        Me.BTNFullScreenDetail.Id = "d2e8614e-404e-4583-b241-284d4107cdf8"
        Me.BTNFullScreenDetail.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNFullScreenDetail.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.BTNFullScreenDetail, "BTNFullScreenDetail")
        Me.BTNFullScreenDetail.Name = "BTNFullScreenDetail"
        Me.BTNFullScreenDetail.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNFullScreenDetail.SmallImages.Images"), System.Drawing.Image))})
        '
        'BTNVersionsAllRowsAndColumns
        '
        Me.BTNVersionsAllRowsAndColumns.Id = "1ee87a55-f4fd-4706-844e-46b471383bb2"
        Me.BTNVersionsAllRowsAndColumns.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNVersionsAllRowsAndColumns.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.BTNVersionsAllRowsAndColumns, "BTNVersionsAllRowsAndColumns")
        Me.BTNVersionsAllRowsAndColumns.Name = "BTNVersionsAllRowsAndColumns"
        Me.BTNVersionsAllRowsAndColumns.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNVersionsAllRowsAndColumns.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUDisplayTooltips
        '
        Me.MNUDisplayTooltips.Id = "3dd8b5ca-da91-4bb0-8130-f7e4bb897bea"
        Me.MNUDisplayTooltips.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayTooltips.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUDisplayTooltips, "MNUDisplayTooltips")
        Me.MNUDisplayTooltips.Name = "MNUDisplayTooltips"
        Me.MNUDisplayTooltips.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayTooltips.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUDisplayNumberOfDocuments
        '
        Me.MNUDisplayNumberOfDocuments.Id = "518a349d-5d6f-48a6-bfe3-1307efd18b28"
        Me.MNUDisplayNumberOfDocuments.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayNumberOfDocuments.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUDisplayNumberOfDocuments, "MNUDisplayNumberOfDocuments")
        Me.MNUDisplayNumberOfDocuments.Name = "MNUDisplayNumberOfDocuments"
        Me.MNUDisplayNumberOfDocuments.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayNumberOfDocuments.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUDisplayHasDocument
        '
        Me.MNUDisplayHasDocument.Id = "57f07150-e395-43ce-b73c-2ad8000fd2b2"
        Me.MNUDisplayHasDocument.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayHasDocument.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUDisplayHasDocument, "MNUDisplayHasDocument")
        Me.MNUDisplayHasDocument.Name = "MNUDisplayHasDocument"
        Me.MNUDisplayHasDocument.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayHasDocument.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpOptions
        '
        Me.GrpOptions.Controls.Add(Me.MNUDisplayOneListOnly)
        Me.GrpOptions.Controls.Add(Me.MNUCloseListOnSelectData)
        Me.GrpOptions.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpOptions, "GrpOptions")
        Me.GrpOptions.Name = "GrpOptions"
        '
        'MNUDisplayOneListOnly
        '
        Me.MNUDisplayOneListOnly.Id = "1aed9411-d514-46bc-b33b-dc3f4786a590"
        Me.MNUDisplayOneListOnly.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayOneListOnly.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUDisplayOneListOnly, "MNUDisplayOneListOnly")
        Me.MNUDisplayOneListOnly.Name = "MNUDisplayOneListOnly"
        Me.MNUDisplayOneListOnly.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDisplayOneListOnly.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUCloseListOnSelectData
        '
        Me.MNUCloseListOnSelectData.Id = "d6087220-becf-4f48-9523-6c14f9f7cacf"
        Me.MNUCloseListOnSelectData.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUCloseListOnSelectData.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUCloseListOnSelectData, "MNUCloseListOnSelectData")
        Me.MNUCloseListOnSelectData.Name = "MNUCloseListOnSelectData"
        Me.MNUCloseListOnSelectData.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUCloseListOnSelectData.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNURefresh
        '
        Me.MNURefresh.CommandName = "RefreshCommand"
        Me.MNURefresh.Id = "c19a00b2-beb0-495e-afd9-00e28f9b5c54"
        Me.MNURefresh.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNURefresh.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNURefresh, "MNURefresh")
        Me.MNURefresh.Name = "MNURefresh"
        Me.MNURefresh.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNURefresh.SmallImages.Images"), System.Drawing.Image))})
        '
        'HomeTab
        '
        Me.HomeTab.Controls.Add(Me.GrpView)
        Me.HomeTab.Controls.Add(Me.GrpReporting)
        Me.HomeTab.Controls.Add(Me.GrpDisplaying)
        Me.HomeTab.Controls.Add(Me.GrpExcelEditor)
        Me.HomeTab.Controls.Add(Me.GrpLists)
        resources.ApplyResources(Me.HomeTab, "HomeTab")
        Me.HomeTab.KeyTip = Nothing
        Me.HomeTab.Name = "HomeTab"
        Me.HomeTab.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("HomeTab.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpView
        '
        Me.GrpView.Controls.Add(Me.MNUProjets)
        Me.GrpView.Controls.Add(Me.MNUFilters)
        Me.GrpView.Controls.Add(Me.MNUBilans)
        Me.GrpView.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpView, "GrpView")
        Me.GrpView.Name = "GrpView"
        '
        'MNUProjets
        '
        Me.MNUProjets.Id = "4a1d08e5-27a3-4c41-a6f3-6e64207ae29f"
        Me.MNUProjets.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUProjets.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUProjets, "MNUProjets")
        Me.MNUProjets.Name = "MNUProjets"
        Me.MNUProjets.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUProjets.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUFilters
        '
        Me.MNUFilters.Id = "f966be35-a4f3-4a96-8fa1-717e64216eba"
        Me.MNUFilters.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUFilters.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUFilters, "MNUFilters")
        Me.MNUFilters.Name = "MNUFilters"
        Me.MNUFilters.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUFilters.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUBilans
        '
        Me.MNUBilans.Id = "658853a8-471c-488a-9e9d-ce78ff47d864"
        Me.MNUBilans.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUBilans.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUBilans, "MNUBilans")
        Me.MNUBilans.Name = "MNUBilans"
        Me.MNUBilans.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUBilans.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpReporting
        '
        Me.GrpReporting.Controls.Add(Me.MNUXport2XL)
        Me.GrpReporting.Controls.Add(Me.MNUDocs)
        Me.GrpReporting.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpReporting, "GrpReporting")
        Me.GrpReporting.Name = "GrpReporting"
        '
        'MNUXport2XL
        '
        Me.MNUXport2XL.Id = "74aff5ea-417d-4365-9733-7e8515064b77"
        Me.MNUXport2XL.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUXport2XL.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUXport2XL, "MNUXport2XL")
        Me.MNUXport2XL.Name = "MNUXport2XL"
        Me.MNUXport2XL.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUXport2XL.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUDocs
        '
        Me.MNUDocs.Id = "227fcb91-cbbb-4076-a70e-2e0ce034469e"
        Me.MNUDocs.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDocs.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUDocs, "MNUDocs")
        Me.MNUDocs.Name = "MNUDocs"
        Me.MNUDocs.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDocs.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpDisplaying
        '
        Me.GrpDisplaying.Controls.Add(Me.MNURefresh)
        Me.GrpDisplaying.Controls.Add(Me.MNUGroups)
        Me.GrpDisplaying.Controls.Add(Me.MNUInsertProjectVersion)
        Me.GrpDisplaying.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpDisplaying, "GrpDisplaying")
        Me.GrpDisplaying.Name = "GrpDisplaying"
        '
        'MNUGroups
        '
        Me.MNUGroups.Id = "d1bd0700-55c1-45d1-9eee-7dd47b8012d6"
        Me.MNUGroups.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUGroups.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUGroups, "MNUGroups")
        Me.MNUGroups.Name = "MNUGroups"
        Me.MNUGroups.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUGroups.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUInsertProjectVersion
        '
        Me.MNUInsertProjectVersion.CommandName = "CreateNewProjectVersionCommand"
        Me.MNUInsertProjectVersion.Id = "2ce41a1c-2153-4b35-9300-c3cb908ac678"
        Me.MNUInsertProjectVersion.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUInsertProjectVersion.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUInsertProjectVersion, "MNUInsertProjectVersion")
        Me.MNUInsertProjectVersion.Name = "MNUInsertProjectVersion"
        Me.MNUInsertProjectVersion.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUInsertProjectVersion.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpExcelEditor
        '
        Me.GrpExcelEditor.Controls.Add(Me.BTNEUCC)
        Me.GrpExcelEditor.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpExcelEditor, "GrpExcelEditor")
        Me.GrpExcelEditor.Name = "GrpExcelEditor"
        '
        'BTNEUCC
        '
        Me.BTNEUCC.Id = "2ddf84be-97d0-4366-ae5f-90aed2f6f842"
        Me.BTNEUCC.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNEUCC.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.BTNEUCC, "BTNEUCC")
        Me.BTNEUCC.Name = "BTNEUCC"
        Me.BTNEUCC.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("BTNEUCC.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpLists
        '
        Me.GrpLists.BackColor = System.Drawing.SystemColors.Control
        Me.GrpLists.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpLists, "GrpLists")
        Me.GrpLists.Name = "GrpLists"
        '
        'MNUAdmin
        '
        Me.MNUAdmin.Controls.Add(Me.GrpConfiguration)
        Me.MNUAdmin.Controls.Add(Me.GrpPassword)
        Me.MNUAdmin.Controls.Add(Me.GrpPublish)
        resources.ApplyResources(Me.MNUAdmin, "MNUAdmin")
        Me.MNUAdmin.KeyTip = Nothing
        Me.MNUAdmin.Name = "MNUAdmin"
        '
        'GrpConfiguration
        '
        Me.GrpConfiguration.Controls.Add(Me.MNUConfiguration)
        Me.GrpConfiguration.Controls.Add(Me.MNUReports)
        Me.GrpConfiguration.Controls.Add(Me.MNUUsers)
        Me.GrpConfiguration.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpConfiguration, "GrpConfiguration")
        Me.GrpConfiguration.Name = "GrpConfiguration"
        '
        'MNUConfiguration
        '
        Me.MNUConfiguration.Id = "917070d0-1235-40c7-91e0-bbc64559a2ec"
        Me.MNUConfiguration.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUConfiguration.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUConfiguration, "MNUConfiguration")
        Me.MNUConfiguration.Name = "MNUConfiguration"
        Me.MNUConfiguration.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUConfiguration.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUReports
        '
        Me.MNUReports.Id = "069070f5-d515-482a-9d13-631cd774f3c0"
        Me.MNUReports.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUReports.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUReports, "MNUReports")
        Me.MNUReports.Name = "MNUReports"
        Me.MNUReports.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUReports.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUUsers
        '
        Me.MNUUsers.Id = "706389fe-743a-4028-8f2f-6647dfa31fb9"
        Me.MNUUsers.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUUsers.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUUsers, "MNUUsers")
        Me.MNUUsers.Name = "MNUUsers"
        Me.MNUUsers.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUUsers.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpPassword
        '
        Me.GrpPassword.Controls.Add(Me.MNUPasswords)
        Me.GrpPassword.Controls.Add(Me.MNUSetEEP)
        Me.GrpPassword.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpPassword, "GrpPassword")
        Me.GrpPassword.Name = "GrpPassword"
        '
        'MNUPasswords
        '
        Me.MNUPasswords.Id = "80173052-4690-4eff-81f3-e8f77ae33289"
        Me.MNUPasswords.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUPasswords.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUPasswords, "MNUPasswords")
        Me.MNUPasswords.Name = "MNUPasswords"
        Me.MNUPasswords.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUPasswords.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUSetEEP
        '
        Me.MNUSetEEP.Id = "d065e16e-7ad9-4873-84ae-064fec087e0e"
        Me.MNUSetEEP.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUSetEEP.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUSetEEP, "MNUSetEEP")
        Me.MNUSetEEP.Name = "MNUSetEEP"
        Me.MNUSetEEP.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUSetEEP.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpPublish
        '
        Me.GrpPublish.Controls.Add(Me.MNUInstallCustomization)
        Me.GrpPublish.DialogLauncherButtonVisible = False
        resources.ApplyResources(Me.GrpPublish, "GrpPublish")
        Me.GrpPublish.Name = "GrpPublish"
        '
        'MNUInstallCustomization
        '
        Me.MNUInstallCustomization.Id = "0cd4d4a3-26f7-41a7-8697-e1217207b1d9"
        Me.MNUInstallCustomization.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUInstallCustomization.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUInstallCustomization, "MNUInstallCustomization")
        Me.MNUInstallCustomization.Name = "MNUInstallCustomization"
        Me.MNUInstallCustomization.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUInstallCustomization.SmallImages.Images"), System.Drawing.Image))})
        '
        'HiddenTab
        '
        Me.HiddenTab.Controls.Add(Me.GrpHelp)
        Me.HiddenTab.Controls.Add(Me.GrpConnect)
        resources.ApplyResources(Me.HiddenTab, "HiddenTab")
        Me.HiddenTab.KeyTip = Nothing
        Me.HiddenTab.Name = "HiddenTab"
        '
        'GrpHelp
        '
        Me.GrpHelp.Controls.Add(Me.Button5)
        Me.GrpHelp.Controls.Add(Me.Button6)
        Me.GrpHelp.Controls.Add(Me.Button7)
        Me.GrpHelp.Controls.Add(Me.Button8)
        Me.GrpHelp.Controls.Add(Me.MyLicence)
        resources.ApplyResources(Me.GrpHelp, "GrpHelp")
        Me.GrpHelp.Name = "GrpHelp"
        '
        'Button5
        '
        Me.Button5.Id = "205a8af5-83c1-4446-b486-7d4beed23bb2"
        Me.Button5.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("Button5.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.Button5, "Button5")
        Me.Button5.Name = "Button5"
        '
        'Button6
        '
        Me.Button6.Id = "838bc1f3-49d2-4537-a839-4479d964cacf"
        Me.Button6.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("Button6.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.Button6, "Button6")
        Me.Button6.Name = "Button6"
        '
        'Button7
        '
        Me.Button7.Id = "a00cb31e-d4ee-43a0-919e-ad889e893d31"
        Me.Button7.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("Button7.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.Button7, "Button7")
        Me.Button7.Name = "Button7"
        Me.Button7.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("Button7.SmallImages.Images"), System.Drawing.Image))})
        '
        'Button8
        '
        Me.Button8.Id = "df21ebff-617f-4641-b2c1-44a0b5d2cca9"
        Me.Button8.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("Button8.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.Button8, "Button8")
        Me.Button8.Name = "Button8"
        Me.Button8.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("Button8.SmallImages.Images"), System.Drawing.Image))})
        '
        'MyLicence
        '
        Me.MyLicence.Id = "818c7eb0-05d2-439f-abc0-3da5d392ffc1"
        Me.MyLicence.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MyLicence.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MyLicence, "MyLicence")
        Me.MyLicence.Name = "MyLicence"
        Me.MyLicence.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MyLicence.SmallImages.Images"), System.Drawing.Image))})
        '
        'GrpConnect
        '
        Me.GrpConnect.Controls.Add(Me.MNUConnectSettings)
        Me.GrpConnect.Controls.Add(Me.MNUConnect)
        Me.GrpConnect.Controls.Add(Me.MNUDeconnect)
        resources.ApplyResources(Me.GrpConnect, "GrpConnect")
        Me.GrpConnect.Name = "GrpConnect"
        '
        'MNUConnectSettings
        '
        Me.MNUConnectSettings.Id = "3d881f8f-1cff-4388-ac43-9d565a960a9e"
        Me.MNUConnectSettings.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUConnectSettings.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUConnectSettings, "MNUConnectSettings")
        Me.MNUConnectSettings.Name = "MNUConnectSettings"
        '
        'MNUConnect
        '
        Me.MNUConnect.Id = "d1ede43c-a776-4687-bc23-e9df9a192bee"
        Me.MNUConnect.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUConnect.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUConnect, "MNUConnect")
        Me.MNUConnect.Name = "MNUConnect"
        Me.MNUConnect.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUConnect.SmallImages.Images"), System.Drawing.Image))})
        '
        'MNUDeconnect
        '
        Me.MNUDeconnect.Id = "0842cfd8-1c23-4593-b1ef-0868a3de4043"
        Me.MNUDeconnect.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDeconnect.LargeImages.Images"), System.Drawing.Image))})
        resources.ApplyResources(Me.MNUDeconnect, "MNUDeconnect")
        Me.MNUDeconnect.Name = "MNUDeconnect"
        Me.MNUDeconnect.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUDeconnect.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnAddCopy
        '
        resources.ApplyResources(Me.btnAddCopy, "btnAddCopy")
        Me.btnAddCopy.Id = "af45d23b-f09e-484e-be34-57f45864e1a8"
        Me.btnAddCopy.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnAddCopy.LargeImages.Images"), System.Drawing.Image))})
        Me.btnAddCopy.Name = "btnAddCopy"
        Me.btnAddCopy.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnAddCopy.SmallImages.Images"), System.Drawing.Image))})
        Me.btnAddCopy.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnDelete
        '
        resources.ApplyResources(Me.btnDelete, "btnDelete")
        Me.btnDelete.Id = "02cc9a26-c759-444e-af33-e529c03ed040"
        Me.btnDelete.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnDelete.LargeImages.Images"), System.Drawing.Image))})
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnDelete.SmallImages.Images"), System.Drawing.Image))})
        Me.btnDelete.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnEdit
        '
        resources.ApplyResources(Me.btnEdit, "btnEdit")
        Me.btnEdit.Id = "db763a94-8672-4987-b426-d59ea8360ed3"
        Me.btnEdit.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnEdit.LargeImages.Images"), System.Drawing.Image))})
        Me.btnEdit.Name = "btnEdit"
        Me.btnEdit.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnEdit.SmallImages.Images"), System.Drawing.Image))})
        Me.btnEdit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnSetDefFilter
        '
        resources.ApplyResources(Me.btnSetDefFilter, "btnSetDefFilter")
        Me.btnSetDefFilter.Id = "3344738e-50a5-47c8-b3fa-8b7b47974dc4"
        Me.btnSetDefFilter.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnSetDefFilter.LargeImages.Images"), System.Drawing.Image))})
        Me.btnSetDefFilter.Name = "btnSetDefFilter"
        Me.btnSetDefFilter.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnSetDefFilter.SmallImages.Images"), System.Drawing.Image))})
        Me.btnSetDefFilter.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnNoFilter
        '
        resources.ApplyResources(Me.btnNoFilter, "btnNoFilter")
        Me.btnNoFilter.Id = "cb56f4f2-a4b8-4545-8302-0e23d36c6449"
        Me.btnNoFilter.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnNoFilter.LargeImages.Images"), System.Drawing.Image))})
        Me.btnNoFilter.Name = "btnNoFilter"
        Me.btnNoFilter.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnNoFilter.SmallImages.Images"), System.Drawing.Image))})
        Me.btnNoFilter.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'cmbFilters
        '
        Me.cmbFilters.FormattingEnabled = False
        Me.cmbFilters.Id = "6663f347-9d89-46d6-a136-2de71c1b0b80"
        resources.ApplyResources(Me.cmbFilters, "cmbFilters")
        Me.cmbFilters.Name = "cmbFilters"
        Me.cmbFilters.TextEditorWidth = 89
        '
        'btnApply
        '
        resources.ApplyResources(Me.btnApply, "btnApply")
        Me.btnApply.Id = "efa2fff0-d4d0-4a26-a716-0beae60a7449"
        Me.btnApply.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnApply.LargeImages.Images"), System.Drawing.Image))})
        Me.btnApply.Name = "btnApply"
        Me.btnApply.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnApply.SmallImages.Images"), System.Drawing.Image))})
        Me.btnApply.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'cmbQuickColumnName
        '
        Me.cmbQuickColumnName.Editable = False
        Me.cmbQuickColumnName.FormattingEnabled = False
        Me.cmbQuickColumnName.Id = "26ccaad8-91be-44a0-8324-b52bb4bbbb11"
        resources.ApplyResources(Me.cmbQuickColumnName, "cmbQuickColumnName")
        Me.cmbQuickColumnName.Name = "cmbQuickColumnName"
        '
        'cmbSearchValue
        '
        Me.cmbSearchValue.FormattingEnabled = False
        Me.cmbSearchValue.Id = "eb8b8d17-57f3-4965-bb2f-57ed972982dc"
        resources.ApplyResources(Me.cmbSearchValue, "cmbSearchValue")
        Me.cmbSearchValue.Name = "cmbSearchValue"
        Me.cmbSearchValue.TextEditorWidth = 81
        '
        'SmallList
        '
        Me.SmallList.ImageStream = CType(resources.GetObject("SmallList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.SmallList.TransparentColor = System.Drawing.Color.White
        Me.SmallList.Images.SetKeyName(0, "add_24.png")
        Me.SmallList.Images.SetKeyName(1, "cross_24.png")
        Me.SmallList.Images.SetKeyName(2, "check_mark_24.png")
        Me.SmallList.Images.SetKeyName(3, "copy_241.png")
        Me.SmallList.Images.SetKeyName(4, "Pencil.png")
        Me.SmallList.Images.SetKeyName(5, "star_24.png")
        Me.SmallList.Images.SetKeyName(6, "TableNew.png")
        Me.SmallList.Images.SetKeyName(7, "Sync.png")
        Me.SmallList.Images.SetKeyName(8, "TableImport.png")
        '
        'LargeList
        '
        Me.LargeList.ImageStream = CType(resources.GetObject("LargeList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.LargeList.TransparentColor = System.Drawing.Color.White
        Me.LargeList.Images.SetKeyName(0, "registration_48.png")
        Me.LargeList.Images.SetKeyName(1, "")
        Me.LargeList.Images.SetKeyName(2, "systems_engineer_48.png")
        Me.LargeList.Images.SetKeyName(3, "machine_operator_48.png")
        Me.LargeList.Images.SetKeyName(4, "reporter_48.png")
        Me.LargeList.Images.SetKeyName(5, "")
        Me.LargeList.Images.SetKeyName(6, "banker_48.png")
        Me.LargeList.Images.SetKeyName(7, "stats_48.png")
        Me.LargeList.Images.SetKeyName(8, "schedule_scan_help_48.png")
        Me.LargeList.Images.SetKeyName(9, "scientist_48.png")
        Me.LargeList.Images.SetKeyName(10, "refresh_48.png")
        Me.LargeList.Images.SetKeyName(11, "group_48.png")
        Me.LargeList.Images.SetKeyName(12, "Excel 1.png")
        Me.LargeList.Images.SetKeyName(13, "file_48.png")
        Me.LargeList.Images.SetKeyName(14, "amplify_screen_48.png")
        Me.LargeList.Images.SetKeyName(15, "Icon-question-48x48.png")
        Me.LargeList.Images.SetKeyName(16, "window_split_32x32.png")
        Me.LargeList.Images.SetKeyName(17, "version_Icon.png")
        Me.LargeList.Images.SetKeyName(18, "screen-full-arrows.png")
        Me.LargeList.Images.SetKeyName(19, "ExcelEditor.png")
        Me.LargeList.Images.SetKeyName(20, "versions.png")
        '
        'Menus
        '
        Me.Menus.ImageStream = CType(resources.GetObject("Menus.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.Menus.TransparentColor = System.Drawing.Color.Transparent
        Me.Menus.Images.SetKeyName(0, "")
        Me.Menus.Images.SetKeyName(1, "")
        Me.Menus.Images.SetKeyName(2, "")
        Me.Menus.Images.SetKeyName(3, "")
        Me.Menus.Images.SetKeyName(4, "")
        Me.Menus.Images.SetKeyName(5, "")
        Me.Menus.Images.SetKeyName(6, "")
        Me.Menus.Images.SetKeyName(7, "")
        Me.Menus.Images.SetKeyName(8, "")
        Me.Menus.Images.SetKeyName(9, "")
        Me.Menus.Images.SetKeyName(10, "")
        Me.Menus.Images.SetKeyName(11, "")
        Me.Menus.Images.SetKeyName(12, "")
        Me.Menus.Images.SetKeyName(13, "")
        Me.Menus.Images.SetKeyName(14, "")
        Me.Menus.Images.SetKeyName(15, "")
        Me.Menus.Images.SetKeyName(16, "")
        Me.Menus.Images.SetKeyName(17, "")
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = False
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClearContentsToolStripMenuItem, Me.RemoveSelectedItemToolStripMenuItem, Me.OpenListToolStripMenuItem, Me.UserAccessToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.ContextMenuStrip1, "ContextMenuStrip1")
        '
        'ClearContentsToolStripMenuItem
        '
        Me.ClearContentsToolStripMenuItem.Name = "ClearContentsToolStripMenuItem"
        resources.ApplyResources(Me.ClearContentsToolStripMenuItem, "ClearContentsToolStripMenuItem")
        '
        'RemoveSelectedItemToolStripMenuItem
        '
        Me.RemoveSelectedItemToolStripMenuItem.Name = "RemoveSelectedItemToolStripMenuItem"
        resources.ApplyResources(Me.RemoveSelectedItemToolStripMenuItem, "RemoveSelectedItemToolStripMenuItem")
        '
        'OpenListToolStripMenuItem
        '
        Me.OpenListToolStripMenuItem.Name = "OpenListToolStripMenuItem"
        resources.ApplyResources(Me.OpenListToolStripMenuItem, "OpenListToolStripMenuItem")
        '
        'UserAccessToolStripMenuItem
        '
        Me.UserAccessToolStripMenuItem.Name = "UserAccessToolStripMenuItem"
        resources.ApplyResources(Me.UserAccessToolStripMenuItem, "UserAccessToolStripMenuItem")
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenListToolStripMenuItem2, Me.UserAccessToolStripMenuItem2})
        Me.ContextMenuStrip2.Name = "ContextMenuStrip1"
        resources.ApplyResources(Me.ContextMenuStrip2, "ContextMenuStrip2")
        '
        'OpenListToolStripMenuItem2
        '
        Me.OpenListToolStripMenuItem2.Name = "OpenListToolStripMenuItem2"
        resources.ApplyResources(Me.OpenListToolStripMenuItem2, "OpenListToolStripMenuItem2")
        '
        'UserAccessToolStripMenuItem2
        '
        Me.UserAccessToolStripMenuItem2.Name = "UserAccessToolStripMenuItem2"
        resources.ApplyResources(Me.UserAccessToolStripMenuItem2, "UserAccessToolStripMenuItem2")
        '
        'CustomerIdentifier
        '
        resources.ApplyResources(Me.CustomerIdentifier, "CustomerIdentifier")
        Me.CustomerIdentifier.Name = "CustomerIdentifier"
        '
        'lblViewMode
        '
        resources.ApplyResources(Me.lblViewMode, "lblViewMode")
        Me.lblViewMode.Name = "lblViewMode"
        '
        'btnAdd
        '
        resources.ApplyResources(Me.btnAdd, "btnAdd")
        Me.btnAdd.Id = "eda32432-e052-41b1-a1fe-630cbd723c3b"
        Me.btnAdd.LargeImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnAdd.LargeImages.Images"), System.Drawing.Image))})
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnAdd.SmallImages.Images"), System.Drawing.Image))})
        Me.btnAdd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'Toolbar2
        '
        Me.Toolbar2.Controls.Add(Me.StatusBarNotificationsArea2)
        Me.Toolbar2.ControlsArea = Nothing
        resources.ApplyResources(Me.Toolbar2, "Toolbar2")
        Me.Toolbar2.Name = "Toolbar2"
        Me.Toolbar2.NotificationsArea = Me.StatusBarNotificationsArea2
        '
        'StatusBarNotificationsArea2
        '
        Me.StatusBarNotificationsArea2.Controls.Add(Me.StatusBarPane1)
        resources.ApplyResources(Me.StatusBarNotificationsArea2, "StatusBarNotificationsArea2")
        Me.StatusBarNotificationsArea2.Name = "StatusBarNotificationsArea2"
        '
        'StatusBarPane1
        '
        Me.StatusBarPane1.Controls.Add(Me.lblViewMode)
        Me.StatusBarPane1.Controls.Add(Me.btnAdd)
        Me.StatusBarPane1.Controls.Add(Me.btnAddCopy)
        Me.StatusBarPane1.Controls.Add(Me.btnDelete)
        Me.StatusBarPane1.Controls.Add(Me.btnEdit)
        Me.StatusBarPane1.Controls.Add(Me.btnSetDefFilter)
        Me.StatusBarPane1.Controls.Add(Me.btnNoFilter)
        Me.StatusBarPane1.Controls.Add(Me.PanelFilter)
        Me.StatusBarPane1.Controls.Add(Me.btnApply)
        Me.StatusBarPane1.Controls.Add(Me.gbQDV)
        Me.StatusBarPane1.Controls.Add(Me.gbQuickSearch)
        resources.ApplyResources(Me.StatusBarPane1, "StatusBarPane1")
        Me.StatusBarPane1.Name = "StatusBarPane1"
        '
        'PanelFilter
        '
        Me.PanelFilter.Controls.Add(Me.cmbFilters)
        resources.ApplyResources(Me.PanelFilter, "PanelFilter")
        Me.PanelFilter.Name = "PanelFilter"
        '
        'gbQDV
        '
        Me.gbQDV.Controls.Add(Me.MNUQDV)
        resources.ApplyResources(Me.gbQDV, "gbQDV")
        Me.gbQDV.Name = "gbQDV"
        '
        'gbQuickSearch
        '
        Me.gbQuickSearch.Controls.Add(Me.Panel1)
        Me.gbQuickSearch.Controls.Add(Me.MNUQuickSearch)
        resources.ApplyResources(Me.gbQuickSearch, "gbQuickSearch")
        Me.gbQuickSearch.Name = "gbQuickSearch"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.cmbQuickColumnName)
        Me.Panel1.Controls.Add(Me.cmbQuickOperator)
        Me.Panel1.Controls.Add(Me.cmbSearchValue)
        resources.ApplyResources(Me.Panel1, "Panel1")
        Me.Panel1.Name = "Panel1"
        '
        'cmbQuickOperator
        '
        Me.cmbQuickOperator.Editable = False
        Me.cmbQuickOperator.FormattingEnabled = False
        Me.cmbQuickOperator.Id = "5e5ba7ab-060a-4e34-82ae-43c9662cb953"
        resources.ApplyResources(Me.cmbQuickOperator, "cmbQuickOperator")
        Me.cmbQuickOperator.Name = "cmbQuickOperator"
        Me.cmbQuickOperator.TextEditorWidth = 81
        '
        'MNUQuickSearch
        '
        Me.MNUQuickSearch.DescriptionText = Nothing
        Me.MNUQuickSearch.Id = "8ad57862-7e44-4a16-90ef-a91bedfca0b1"
        resources.ApplyResources(Me.MNUQuickSearch, "MNUQuickSearch")
        Me.MNUQuickSearch.Name = "MNUQuickSearch"
        Me.MNUQuickSearch.Popup = Me.PopupMenu2
        Me.MNUQuickSearch.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("MNUQuickSearch.SmallImages.Images"), System.Drawing.Image))})
        '
        'PopupMenu2
        '
        Me.PopupMenu2.Items.AddRange(New System.Windows.Forms.Control() {Me.btnQuickFind, Me.btnQuickSearch, Me.btnQuickSearchWithFilter, Me.btnQuickCurrentFilter})
        Me.PopupMenu2.KeepPopupsWithOffsetPlacementWithinPlacementArea = False
        Me.PopupMenu2.PlacementMode = Elegant.Ui.PopupPlacementMode.Bottom
        Me.PopupMenu2.Size = New System.Drawing.Size(100, 100)
        '
        'btnQuickFind
        '
        Me.btnQuickFind.Id = "a1d1f741-8e08-49f7-865e-7565e1c9af93"
        resources.ApplyResources(Me.btnQuickFind, "btnQuickFind")
        Me.btnQuickFind.Name = "btnQuickFind"
        Me.btnQuickFind.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnQuickFind.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnQuickSearch
        '
        Me.btnQuickSearch.Id = "a8baff9a-8efb-4047-a9f4-f7adae020231"
        resources.ApplyResources(Me.btnQuickSearch, "btnQuickSearch")
        Me.btnQuickSearch.Name = "btnQuickSearch"
        Me.btnQuickSearch.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnQuickSearch.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnQuickSearchWithFilter
        '
        Me.btnQuickSearchWithFilter.Id = "59c70d33-e923-47b0-a54c-fbfdf466c5b9"
        resources.ApplyResources(Me.btnQuickSearchWithFilter, "btnQuickSearchWithFilter")
        Me.btnQuickSearchWithFilter.Name = "btnQuickSearchWithFilter"
        Me.btnQuickSearchWithFilter.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnQuickSearchWithFilter.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnQuickCurrentFilter
        '
        Me.btnQuickCurrentFilter.Id = "352d1e1d-b627-4211-8531-6c3da3feb2bc"
        resources.ApplyResources(Me.btnQuickCurrentFilter, "btnQuickCurrentFilter")
        Me.btnQuickCurrentFilter.Name = "btnQuickCurrentFilter"
        Me.btnQuickCurrentFilter.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnQuickCurrentFilter.SmallImages.Images"), System.Drawing.Image))})
        '
        'RibbonTabPage1
        '
        Me.RibbonTabPage1.KeyTip = Nothing
        resources.ApplyResources(Me.RibbonTabPage1, "RibbonTabPage1")
        Me.RibbonTabPage1.Name = "RibbonTabPage1"
        '
        'StatusBar2
        '
        Me.StatusBar2.Controls.Add(Me.StatusBarNotificationsArea3)
        Me.StatusBar2.Controls.Add(Me.StatusBarControlsArea2)
        Me.StatusBar2.ControlsArea = Me.StatusBarControlsArea2
        resources.ApplyResources(Me.StatusBar2, "StatusBar2")
        Me.StatusBar2.Name = "StatusBar2"
        Me.StatusBar2.NotificationsArea = Me.StatusBarNotificationsArea3
        '
        'StatusBarNotificationsArea3
        '
        Me.StatusBarNotificationsArea3.Controls.Add(Me.StatusBarPane10)
        resources.ApplyResources(Me.StatusBarNotificationsArea3, "StatusBarNotificationsArea3")
        Me.StatusBarNotificationsArea3.Name = "StatusBarNotificationsArea3"
        '
        'StatusBarPane10
        '
        resources.ApplyResources(Me.StatusBarPane10, "StatusBarPane10")
        Me.StatusBarPane10.Name = "StatusBarPane10"
        '
        'StatusBarControlsArea2
        '
        Me.StatusBarControlsArea2.Controls.Add(Me.StatusBarPane9)
        Me.StatusBarControlsArea2.Controls.Add(Me.StatusBarPane12)
        resources.ApplyResources(Me.StatusBarControlsArea2, "StatusBarControlsArea2")
        Me.StatusBarControlsArea2.Name = "StatusBarControlsArea2"
        '
        'StatusBarPane9
        '
        Me.StatusBarPane9.Controls.Add(Me.StatusBarPane11)
        resources.ApplyResources(Me.StatusBarPane9, "StatusBarPane9")
        Me.StatusBarPane9.Name = "StatusBarPane9"
        '
        'StatusBarPane11
        '
        Me.StatusBarPane11.Controls.Add(Me.btnStatusBarProjects)
        Me.StatusBarPane11.Controls.Add(Me.btnStatusBarFilter)
        Me.StatusBarPane11.Controls.Add(Me.btnStatusBarSummary)
        resources.ApplyResources(Me.StatusBarPane11, "StatusBarPane11")
        Me.StatusBarPane11.Name = "StatusBarPane11"
        '
        'btnStatusBarProjects
        '
        resources.ApplyResources(Me.btnStatusBarProjects, "btnStatusBarProjects")
        Me.btnStatusBarProjects.Id = "d96885da-b51e-4b05-9a83-5e694771ff61"
        Me.btnStatusBarProjects.Name = "btnStatusBarProjects"
        Me.btnStatusBarProjects.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnStatusBarProjects.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnStatusBarFilter
        '
        resources.ApplyResources(Me.btnStatusBarFilter, "btnStatusBarFilter")
        Me.btnStatusBarFilter.Id = "53a93cc1-903e-4c37-bdfb-6eaae41a1861"
        Me.btnStatusBarFilter.Name = "btnStatusBarFilter"
        Me.btnStatusBarFilter.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnStatusBarFilter.SmallImages.Images"), System.Drawing.Image))})
        '
        'btnStatusBarSummary
        '
        resources.ApplyResources(Me.btnStatusBarSummary, "btnStatusBarSummary")
        Me.btnStatusBarSummary.Id = "db2e66b5-410f-4226-a27e-8769868eb995"
        Me.btnStatusBarSummary.Name = "btnStatusBarSummary"
        Me.btnStatusBarSummary.SmallImages.Images.AddRange(New Elegant.Ui.ControlImage() {New Elegant.Ui.ControlImage("Normal", CType(resources.GetObject("btnStatusBarSummary.SmallImages.Images"), System.Drawing.Image))})
        '
        'StatusBarPane12
        '
        Me.StatusBarPane12.Controls.Add(Me.Panel21)
        resources.ApplyResources(Me.StatusBarPane12, "StatusBarPane12")
        Me.StatusBarPane12.Name = "StatusBarPane12"
        '
        'Panel21
        '
        resources.ApplyResources(Me.Panel21, "Panel21")
        Me.Panel21.Name = "Panel21"
        '
        'timerBalanceData
        '
        Me.timerBalanceData.Interval = 500
        '
        'timerLastBatch
        '
        Me.timerLastBatch.Interval = 60000
        '
        'formFrameSkinner
        '
        Me.formFrameSkinner.Form = Me
        '
        'TimerDelayLoad
        '
        Me.TimerDelayLoad.Interval = 2000
        '
        'TimerCheckUpdates
        '
        Me.TimerCheckUpdates.Interval = 30000
        '
        'Separator3
        '
        Me.Separator3.Id = "a9479fc4-bea8-4185-a33b-808f8cef77d9"
        resources.ApplyResources(Me.Separator3, "Separator3")
        Me.Separator3.Name = "Separator3"
        Me.Separator3.Orientation = Elegant.Ui.SeparatorOrientation.Vertical
        '
        'MainForm
        '
        resources.ApplyResources(Me, "$this")
        Me.Controls.Add(Me.BackstageView1)
        Me.Controls.Add(Me.StatusBar2)
        Me.Controls.Add(Me.CustomerIdentifier)
        Me.Controls.Add(Me.SplitContTop)
        Me.Controls.Add(Me.Toolbar2)
        Me.Controls.Add(Me.ToolBar1)
        Me.KeyPreview = True
        Me.Name = "MainForm"
        Me.SplitContTop.Panel1.ResumeLayout(False)
        CType(Me.SplitContTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContTop.ResumeLayout(False)
        CType(Me.GridControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgMain, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PopupMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ToolBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BackstageView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BackstageViewPageLanguagePage.ResumeLayout(False)
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.Panel19.ResumeLayout(False)
        Me.Panel18.ResumeLayout(False)
        Me.Panel17.ResumeLayout(False)
        Me.Panel16.ResumeLayout(False)
        Me.Panel15.ResumeLayout(False)
        Me.Panel14.ResumeLayout(False)
        Me.Panel12.ResumeLayout(False)
        Me.Panel13.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.Panel10.ResumeLayout(False)
        Me.Panel9.ResumeLayout(False)
        Me.BackstageViewPageInformationsPage.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        CType(Me.logo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelHelpPage.ResumeLayout(False)
        Me.PanelHelpPage.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.PanelHelpPageContactUsButton.ResumeLayout(False)
        Me.PanelWhatsNewButton.ResumeLayout(False)
        Me.PanelHelpButton.ResumeLayout(False)
        Me.PanelMyHelpButton.ResumeLayout(False)
        CType(Me.MNUDisplay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MNUDisplay.ResumeLayout(False)
        Me.MNUDisplay.PerformLayout()
        CType(Me.GrpResetColumns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpResetColumns.ResumeLayout(False)
        Me.GrpResetColumns.PerformLayout()
        CType(Me.GrpDisplay, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpDisplay.ResumeLayout(False)
        Me.GrpDisplay.PerformLayout()
        CType(Me.GrpOptions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpOptions.ResumeLayout(False)
        Me.GrpOptions.PerformLayout()
        CType(Me.HomeTab, System.ComponentModel.ISupportInitialize).EndInit()
        Me.HomeTab.ResumeLayout(False)
        Me.HomeTab.PerformLayout()
        CType(Me.GrpView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpView.ResumeLayout(False)
        Me.GrpView.PerformLayout()
        CType(Me.GrpReporting, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpReporting.ResumeLayout(False)
        Me.GrpReporting.PerformLayout()
        CType(Me.GrpDisplaying, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpDisplaying.ResumeLayout(False)
        Me.GrpDisplaying.PerformLayout()
        CType(Me.GrpExcelEditor, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpExcelEditor.ResumeLayout(False)
        Me.GrpExcelEditor.PerformLayout()
        CType(Me.GrpLists, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MNUAdmin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MNUAdmin.ResumeLayout(False)
        Me.MNUAdmin.PerformLayout()
        CType(Me.GrpConfiguration, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpConfiguration.ResumeLayout(False)
        Me.GrpConfiguration.PerformLayout()
        CType(Me.GrpPassword, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpPassword.ResumeLayout(False)
        Me.GrpPassword.PerformLayout()
        CType(Me.GrpPublish, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpPublish.ResumeLayout(False)
        Me.GrpPublish.PerformLayout()
        CType(Me.HiddenTab, System.ComponentModel.ISupportInitialize).EndInit()
        Me.HiddenTab.ResumeLayout(False)
        Me.HiddenTab.PerformLayout()
        CType(Me.GrpHelp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpHelp.ResumeLayout(False)
        Me.GrpHelp.PerformLayout()
        CType(Me.GrpConnect, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpConnect.ResumeLayout(False)
        Me.GrpConnect.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ContextMenuStrip2.ResumeLayout(False)
        Me.Toolbar2.ResumeLayout(False)
        Me.Toolbar2.PerformLayout()
        Me.StatusBarNotificationsArea2.ResumeLayout(False)
        Me.StatusBarNotificationsArea2.PerformLayout()
        Me.StatusBarPane1.ResumeLayout(False)
        Me.StatusBarPane1.PerformLayout()
        Me.PanelFilter.ResumeLayout(False)
        Me.PanelFilter.PerformLayout()
        Me.gbQDV.ResumeLayout(False)
        Me.gbQuickSearch.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PopupMenu2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RibbonTabPage1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusBar2.ResumeLayout(False)
        Me.StatusBar2.PerformLayout()
        Me.StatusBarNotificationsArea3.ResumeLayout(False)
        Me.StatusBarNotificationsArea3.PerformLayout()
        Me.StatusBarControlsArea2.ResumeLayout(False)
        Me.StatusBarControlsArea2.PerformLayout()
        Me.StatusBarPane9.ResumeLayout(False)
        Me.StatusBarPane9.PerformLayout()
        Me.StatusBarPane11.ResumeLayout(False)
        Me.StatusBarPane11.PerformLayout()
        Me.StatusBarPane12.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

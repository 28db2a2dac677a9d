Namespace QDAPI
Partial Public Class UI
    Private Sub InitializeComponentPart2()
        Me.ButtonFileConverters = New QDAPI.Elegant.Ui.Button()
        Me.Separator22 = New QDAPI.Elegant.Ui.Separator()
        Me.SplitButtonCreateWorkbook = New QDAPI.Elegant.Ui.SplitButton()
        Me.PopupMenu47 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonCreateInWBSWorkbook = New QDAPI.Elegant.Ui.Button()
        Me.ButtonCreateInMinutesWorkbook = New QDAPI.Elegant.Ui.Button()
        Me.ButtonCreateInRowWorkbook = New QDAPI.Elegant.Ui.Button()
        Me.ButtonEditInRowWorkbook = New QDAPI.Elegant.Ui.Button()
        Me.DeleteInRowWorkbook = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupMicrosoftWord = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownWord = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenuDocuments = New QDAPI.Elegant.Ui.PopupMenu()
        Me.Separator23 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonShowTechnicalDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonRefereshTechnicalDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonNewTechnicalDocument = New QDAPI.Elegant.Ui.Button()
        Me.Separator94 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonCreateExternalDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonExternalDocument = New QDAPI.Elegant.Ui.Button()
        Me.DropDownInRowDocument = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu49 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.Separator117 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonCreateInRowDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonEditInRowDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonDeleteInRowDocument = New QDAPI.Elegant.Ui.Button()
        Me.Separator118 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonImportDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonExportDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMergeFields = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupDataEdit = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ToggleButtonDataEditEdit = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ButtonDataEditNew = New QDAPI.Elegant.Ui.Button()
        Me.ButtonDataEditDelete = New QDAPI.Elegant.Ui.Button()
        Me.Separator88 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonCreateEstimateMgt = New QDAPI.Elegant.Ui.Button()
        Me.ButtonOpenEstimateMgt = New QDAPI.Elegant.Ui.Button()
        Me.ButtonLinkEstimateMgt = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupFiltering = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonAddFilterMgt = New QDAPI.Elegant.Ui.Button()
        Me.ButtonDeleteFilterMgt = New QDAPI.Elegant.Ui.Button()
        Me.ComboBoxFilterMgt = New QDAPI.Elegant.Ui.ComboBox()
        Me.Separator87 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonApplyFilter = New QDAPI.Elegant.Ui.Button()
        Me.ButtonDisplayAll = New QDAPI.Elegant.Ui.Button()
        Me.ButtonRefreshList = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupReport = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonProfileMgt = New QDAPI.Elegant.Ui.Button()
        Me.RibbonAddFiles = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonToEstimate = New QDAPI.Elegant.Ui.Button()
        Me.ViewTab = New QDAPI.Elegant.Ui.RibbonTabPage()
        Me.RibbonGroupShow = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownShowHideFlags = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu14 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.Separator51 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonGridlines = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonShowBottomView = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonShowDescription = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonShowColorMarks = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Separator52 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonShowAllRows = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonShowFirstRow = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonShowTotalRows = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonGroupDetails = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonNullQuantityRows = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Separator96 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonHatInNomen = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Separator53 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonVAT = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Separator54 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonHeaders = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonFormulaBar = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ButtonBoQSpacing = New QDAPI.Elegant.Ui.Button()
        Me.DropDownVisibleArea = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu48 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonSetVisibleArea = New QDAPI.Elegant.Ui.Button()
        Me.ButtonEraseVisibleArea = New QDAPI.Elegant.Ui.Button()
        Me.ButtonSetDetails = New QDAPI.Elegant.Ui.Button()
        Me.Separator110 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonResetProfile = New QDAPI.Elegant.Ui.Button()
        Me.ButtonReindex = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupSummarize = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownBreakdown = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenuBreakdown = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonBreakdownSelection = New QDAPI.Elegant.Ui.Button()
        Me.ButtonBreakdownEntireEstimate = New QDAPI.Elegant.Ui.Button()
        Me.DropDownAnalytics = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu52 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonViewReports = New QDAPI.Elegant.Ui.Button()
        Me.Separator128 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonCreateDataSource = New QDAPI.Elegant.Ui.Button()
        Me.ButtonReportingEngine = New QDAPI.Elegant.Ui.Button()
        Me.ButtonReportDesigner = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupProgress = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownProgress = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu4 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.Separator38 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonSelectVersion = New QDAPI.Elegant.Ui.Button()
        Me.ButtonSetPercentOfSelection = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupWindows = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownArrangeAll = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu15 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonWindowHorizontal = New QDAPI.Elegant.Ui.Button()
        Me.ButtonWindowVertical = New QDAPI.Elegant.Ui.Button()
        Me.ButtonWindowCascade = New QDAPI.Elegant.Ui.Button()
        Me.ButtonWindowArrangeIcons = New QDAPI.Elegant.Ui.Button()
        Me.DropDownSwitchWindows = New QDAPI.Elegant.Ui.DropDown()
        Me.SwitchWindowsMenu = New QDAPI.Elegant.Ui.PopupMenu()
        Me.DropDownFreezePanes = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu10 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonFreezePanes = New QDAPI.Elegant.Ui.Button()
        Me.ButtonFreezeTopRows = New QDAPI.Elegant.Ui.Button()
        Me.ButtonFreezeLeftColumns = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupNomenclatures = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.cmbNomenGroupBy = New QDAPI.Elegant.Ui.ComboBox()
        Me.cmbSort2 = New QDAPI.Elegant.Ui.ComboBox()
        Me.cmdNomenFilter = New QDAPI.Elegant.Ui.ComboBox()
        Me.cmbNomenTask = New QDAPI.Elegant.Ui.ComboBox()
        Me.cmbNomenColor = New QDAPI.Elegant.Ui.ComboBox()
        Me.cmbNomenMode = New QDAPI.Elegant.Ui.ComboBox()
        Me.RibbonGroup2 = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonShowLanguage = New QDAPI.Elegant.Ui.Button()
        Me.BuildTab = New QDAPI.Elegant.Ui.RibbonTabPage()
        Me.RibbonGroup1 = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.Button2 = New QDAPI.Elegant.Ui.Button()
        Me.ButtonSaveCnvSettings = New QDAPI.Elegant.Ui.Button()
        Me.Separator70 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonSelectTemplate = New QDAPI.Elegant.Ui.Button()
        Me.ButtonSelectBOQSheets = New QDAPI.Elegant.Ui.Button()
        Me.DropDownBuildIdentify = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu39 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ToggleButtonIdentReference = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonIdent5fields = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Separator36 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonTreeFieldReference = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonTreeFieldFamily = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonTreeFieldUserDefinedField = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonTreeFieldManufacturer = New QDAPI.Elegant.Ui.ToggleButton()
        Me.RibbonGroupColumnsManagement = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownImplement = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu30 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonSetHeaderRow = New QDAPI.Elegant.Ui.Button()
        Me.ButtonRemoveMapping = New QDAPI.Elegant.Ui.Button()
        Me.MapColumnToWBSButton = New QDAPI.Elegant.Ui.Button()
        Me.MapColumnButton = New QDAPI.Elegant.Ui.Button()
        Me.ButtonLoadMapping = New QDAPI.Elegant.Ui.Button()
        Me.ButtonCopyMapping = New QDAPI.Elegant.Ui.Button()
        Me.Separator62 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonAutoLeveling = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMatchbothBOQs = New QDAPI.Elegant.Ui.Button()
        Me.ButtonIncludeRows = New QDAPI.Elegant.Ui.Button()
        Me.ButtonExcludeRows = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupEstimateTools = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonCheckEstimateData = New QDAPI.Elegant.Ui.Button()
        Me.ButtonBuildEstimate = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupExportOrEdit = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonExportDBToMsExcel = New QDAPI.Elegant.Ui.Button()
        Me.ExportDbToOpenOffice = New QDAPI.Elegant.Ui.Button()
        Me.AdministrationTab = New QDAPI.Elegant.Ui.RibbonTabPage()
        Me.RibbonGroupLayout = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ToggleButtonEditMode = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Separator59 = New QDAPI.Elegant.Ui.Separator()
        Me.DropDownLayout = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu11 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.Separator46 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonAddColumns = New QDAPI.Elegant.Ui.Button()
        Me.ButtonAddReturnColumn = New QDAPI.Elegant.Ui.Button()
        Me.ButtonAddSetOfFields = New QDAPI.Elegant.Ui.Button()
        Me.ButtonInsertFreeField = New QDAPI.Elegant.Ui.Button()
        Me.SplitButtonInsertSpecialColumn = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu40 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonOwner = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMergeID = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMergingDate = New QDAPI.Elegant.Ui.Button()
        Me.ButtonSourceFile = New QDAPI.Elegant.Ui.Button()
        Me.Separator92 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonLanguages = New QDAPI.Elegant.Ui.Button()
        Me.ButtonDocument = New QDAPI.Elegant.Ui.Button()
        Me.ButtonWorkbook = New QDAPI.Elegant.Ui.Button()
        Me.ButtonPasteColumns = New QDAPI.Elegant.Ui.Button()
        Me.Separator44 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonDeleteSelectedColumn = New QDAPI.Elegant.Ui.Button()
        Me.ButtonCutSelectedColumn = New QDAPI.Elegant.Ui.Button()
        Me.Separator47 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonMoveColumnRight = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMoveColumnLeft = New QDAPI.Elegant.Ui.Button()
        Me.Separator48 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonDefaultLayout = New QDAPI.Elegant.Ui.Button()
        Me.ButtonDefaultColumnTitles = New QDAPI.Elegant.Ui.Button()
        Me.ButtonResetLayoutForUsers = New QDAPI.Elegant.Ui.Button()
        Me.ButtonSaveColumnLayout = New QDAPI.Elegant.Ui.Button()
        Me.ButtonLoadColumnLayout = New QDAPI.Elegant.Ui.Button()
        Me.ButtonFieldManager = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMoveColumnLeft2 = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMoveColumnRight2 = New QDAPI.Elegant.Ui.Button()
        Me.Separator50 = New QDAPI.Elegant.Ui.Separator()
        Me.ButtonAddColumn = New QDAPI.Elegant.Ui.Button()
        Me.ButtonAddSetOfFields2 = New QDAPI.Elegant.Ui.Button()
        Me.ButtonFieldsManager = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupConfiguration = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.ButtonPermissions = New QDAPI.Elegant.Ui.Button()
        Me.ButtonNumberingRules2 = New QDAPI.Elegant.Ui.Button()
        Me.DropDownGeneralSettings = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu50 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonGeneralSettings = New QDAPI.Elegant.Ui.Button()
        Me.RibbonGroupBackup = New QDAPI.Elegant.Ui.RibbonGroup()
        Me.DropDownBackup = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu21 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonBackupSettings = New QDAPI.Elegant.Ui.Button()
        Me.ButtonMakeBackup = New QDAPI.Elegant.Ui.Button()
        Me.DropDownArchive = New QDAPI.Elegant.Ui.DropDown()
        Me.PopupMenu22 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.ButtonMoveFiles = New QDAPI.Elegant.Ui.Button()
        Me.ButtonRemoveSelection = New QDAPI.Elegant.Ui.Button()
        Me.ButtonEditProjectVariables = New QDAPI.Elegant.Ui.Button()
        Me.PopupMenu13 = New QDAPI.Elegant.Ui.PopupMenu()
        Me.SetNumberingValueOfNumberingButton = New QDAPI.Elegant.Ui.Button()
        Me.button33 = New QDAPI.Elegant.Ui.Button()
        Me.SaveOfApplicationMenuButton = New QDAPI.Elegant.Ui.Button()
        Me.Button126 = New QDAPI.Elegant.Ui.Button()
        Me.Button47 = New QDAPI.Elegant.Ui.Button()
        Me.Button3 = New QDAPI.Elegant.Ui.Button()
        Me.Button5 = New QDAPI.Elegant.Ui.Button()
        Me.Button26 = New QDAPI.Elegant.Ui.Button()
        Me.Button4 = New QDAPI.Elegant.Ui.Button()
        Me.Button37 = New QDAPI.Elegant.Ui.Button()
        Me.Button44 = New QDAPI.Elegant.Ui.Button()
        Me.Button45 = New QDAPI.Elegant.Ui.Button()
        Me.Button46 = New QDAPI.Elegant.Ui.Button()
        Me.Button48 = New QDAPI.Elegant.Ui.Button()
        Me.Separator95 = New QDAPI.Elegant.Ui.Separator()
        Me.DropDown3 = New QDAPI.Elegant.Ui.DropDown()
        Me.ToggleButton22 = New QDAPI.Elegant.Ui.ToggleButton()
        Me.Button29 = New QDAPI.Elegant.Ui.Button()
        Me.Button43 = New QDAPI.Elegant.Ui.Button()
        Me.Button52 = New QDAPI.Elegant.Ui.Button()
        Me.Separator124 = New QDAPI.Elegant.Ui.Separator()
        Me.Button53 = New QDAPI.Elegant.Ui.Button()
        Me.Button54 = New QDAPI.Elegant.Ui.Button()
        Me.Separator18 = New QDAPI.Elegant.Ui.Separator()
        Me.Separator125 = New QDAPI.Elegant.Ui.Separator()
        Me.FormControlsHorizontalLayoutPanel = New QDAPI.Elegant.Ui.HorizontalLayoutPanel()
        Me.ShowContextualTabsCheckBox = New QDAPI.Elegant.Ui.CheckBox()
        Me.RTLCheckBox = New QDAPI.Elegant.Ui.CheckBox()
        Me.VisualThemeComboBox = New QDAPI.Elegant.Ui.ComboBox()
        Me.ApplicationButtonStyleComboBox = New QDAPI.Elegant.Ui.ComboBox()
        Me.Separator129 = New QDAPI.Elegant.Ui.Separator()
        Me.ToggleButtonMapNegotiation = New QDAPI.Elegant.Ui.ToggleButton()
        Me.ToggleButtonMapEfficiency = New QDAPI.Elegant.Ui.ToggleButton()
        '
        '
        '
        Me.SaveSelectionAsNewQuickStyleButton.Id = "3b8194b4-e59a-482e-bf96-ec62572ad321"
        Me.SaveSelectionAsNewQuickStyleButton.KeyTip = "Q"
        Me.SaveSelectionAsNewQuickStyleButton.Name = "SaveSelectionAsNewQuickStyleButton"
        '
        '
        '
        Me.OpenButton.Id = "158e86bf-ed85-45b9-8787-13f01d81c92d"
        Me.OpenButton.Name = "OpenButton"
        '
        '
        '
        Me.SaveButton.Id = "979fbce2-8dd7-4dbc-984e-964a51ab842e"
        Me.SaveButton.Name = "SaveButton"
        '
        '
        '
        Me.SaveAsButton.Id = "66a34248-be3c-4dc5-9eae-e23c10489832"
        Me.SaveAsButton.Name = "SaveAsButton"
        '
        '
        '
        Me.PrintDropDown.Id = "7a51e52f-2f67-48c6-b162-98158fceebb4"
        Me.PrintDropDown.Name = "PrintDropDown"
        '
        '
        '
        Me.CloseButton.Id = "59a5e463-5e73-4677-93b1-079641f77388"
        Me.CloseButton.Name = "CloseButton"
        '
        '
        '
        Me.FormControlsPanel.Name = "FormControlsPanel"
        '
        '
        '
        Me.StatusBar.Controls.Add(Me.statusBarNotificationsArea1)
        Me.StatusBar.Controls.Add(Me.statusBarControlsArea1)
        Me.StatusBar.ControlsArea = Me.statusBarControlsArea1
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.NotificationsArea = Me.statusBarNotificationsArea1
        '
        '
        '
        Me.statusBarNotificationsArea1.Controls.Add(Me.statusBarPane2)
        Me.statusBarNotificationsArea1.Controls.Add(Me.statusBarPane3)
        Me.statusBarNotificationsArea1.Controls.Add(Me.statusBarPane4)
        Me.statusBarNotificationsArea1.Controls.Add(Me.statusBarPane5)
        Me.statusBarNotificationsArea1.Controls.Add(Me.statusBarPane6)
        Me.statusBarNotificationsArea1.Name = "statusBarNotificationsArea1"
        '
        '
        '
        Me.statusBarPane2.Name = "statusBarPane2"
        '
        '
        '
        Me.statusBarPane3.Name = "statusBarPane3"
        '
        '
        '
        Me.statusBarPane4.Name = "statusBarPane4"
        '
        '
        '
        Me.statusBarPane5.Controls.Add(Me.PagingLabel)
        Me.statusBarPane5.Name = "statusBarPane5"
        '
        '
        '
        Me.PagingLabel.Name = "PagingLabel"
        '
        '
        '
        Me.statusBarPane6.Controls.Add(Me.ProgressStatusLabel)
        Me.statusBarPane6.Name = "statusBarPane6"
        '
        '
        '
        Me.ProgressStatusLabel.Name = "ProgressStatusLabel"
        '
        '
        '
        Me.statusBarControlsArea1.Controls.Add(Me.StatusBarPane7)
        Me.statusBarControlsArea1.Controls.Add(Me.StatusBarPane9)
        Me.statusBarControlsArea1.Controls.Add(Me.statusBarPane1)
        Me.statusBarControlsArea1.Name = "statusBarControlsArea1"
        '
        '
        '
        Me.StatusBarPane7.Controls.Add(Me.lblFreeText)
        Me.StatusBarPane7.Name = "StatusBarPane7"
        '
        '
        '
        Me.lblFreeText.Name = "lblFreeText"
        '
        '
        '
        Me.StatusBarPane9.Controls.Add(Me.lblAverage)
        Me.StatusBarPane9.Controls.Add(Me.Label3)
        Me.StatusBarPane9.Controls.Add(Me.lblCount)
        Me.StatusBarPane9.Controls.Add(Me.Label12)
        Me.StatusBarPane9.Controls.Add(Me.lblSum)
        Me.StatusBarPane9.Controls.Add(Me.Label13)
        Me.StatusBarPane9.Controls.Add(Me.UserProfileLabel)
        Me.StatusBarPane9.Name = "StatusBarPane9"
        '
        '
        '
        Me.lblAverage.Name = "lblAverage"
        '
        '
        '
        Me.Label3.Name = "Label3"
        '
        '
        '
        Me.lblCount.Name = "lblCount"
        '
        '
        '
        Me.Label12.Name = "Label12"
        '
        '
        '
        Me.lblSum.Name = "lblSum"
        '
        '
        '
        Me.Label13.Name = "Label13"
        '
        '
        '
        Me.UserProfileLabel.Name = "UserProfileLabel"
        '
        '
        '
        Me.statusBarPane1.Controls.Add(Me.buttonGroup1)
        Me.statusBarPane1.Controls.Add(Me.ScaleIndicatorButton)
        Me.statusBarPane1.Controls.Add(Me.ZoomSlider)
        Me.statusBarPane1.Name = "statusBarPane1"
        '
        '
        '
        Me.buttonGroup1.Controls.Add(Me.TglUnlockFileForParent)
        Me.buttonGroup1.Controls.Add(Me.btn2Progress)
        Me.buttonGroup1.Controls.Add(Me.btnProgress)
        Me.buttonGroup1.Controls.Add(Me.BtnFreeze)
        Me.buttonGroup1.Controls.Add(Me.Btn2Version)
        Me.buttonGroup1.Controls.Add(Me.BtnVersion)
        Me.buttonGroup1.Controls.Add(Me.PanelRefreshButton)
        Me.buttonGroup1.Controls.Add(Me.PanelComputeCostsButton)
        Me.buttonGroup1.Controls.Add(Me.PanelComputeAllButton)
        Me.buttonGroup1.Name = "buttonGroup1"
        '
        '
        '
        Me.TglUnlockFileForParent.CommandName = "UnLockFile"
        Me.TglUnlockFileForParent.Id = "73078388-e051-449e-9152-a28220e9d705"
        Me.TglUnlockFileForParent.Name = "TglUnlockFileForParent"
        '
        '
        '
        Me.btn2Progress.CommandName = "SelectProgressVersion"
        Me.btn2Progress.Id = "e7d0d073-5209-403b-a865-40a065d057ba"
        Me.btn2Progress.Name = "btn2Progress"
        '
        '
        '
        Me.btnProgress.CommandName = "SelectProgressVersion"
        Me.btnProgress.Id = "f2d57828-7468-4644-8384-ed69f80b31ed"
        Me.btnProgress.Name = "btnProgress"
        '
        '
        '
        Me.BtnFreeze.CommandName = "SelectProgressVersion"
        Me.BtnFreeze.Id = "7d7901a8-323a-4c9a-bc3d-af3a60509917"
        Me.BtnFreeze.Name = "BtnFreeze"
        '
        '
        '
        Me.Btn2Version.CommandName = "SelectProgressVersion"
        Me.Btn2Version.Id = "92925785-bdca-4520-8105-12ece7d925ce"
        Me.Btn2Version.Name = "Btn2Version"
        '
        '
        '
        Me.BtnVersion.CommandName = "SelectProgressVersion"
        Me.BtnVersion.Id = "7657a856-95a7-478f-8a70-da679db55dbf"
        Me.BtnVersion.Name = "BtnVersion"
        '
        '
        '
        Me.PanelRefreshButton.CommandName = "Refresh"
        Me.PanelRefreshButton.Id = "c96029a6-adf7-4be9-85bb-691eaf1c46e5"
        Me.PanelRefreshButton.Name = "PanelRefreshButton"
        '
        '
        '
        Me.PanelComputeCostsButton.CommandName = "ComputeCosts"
        Me.PanelComputeCostsButton.Id = "92320dc2-bf29-4add-8662-1b60bc835ec6"
        Me.PanelComputeCostsButton.Name = "PanelComputeCostsButton"
        '
        '
        '
        Me.PanelComputeAllButton.CommandName = "ComputeAll"
        Me.PanelComputeAllButton.Id = "650b8e19-1fa2-4512-8027-52af355ebf7a"
        Me.PanelComputeAllButton.Name = "PanelComputeAllButton"
        '
        '
        '
        Me.ScaleIndicatorButton.Id = "11d4a11f-e75f-406c-b6c9-5737aa813eaf"
        Me.ScaleIndicatorButton.Name = "ScaleIndicatorButton"
        '
        '
        '
        Me.ZoomSlider.CommandName = "ZoomSlider"
        Me.ZoomSlider.Id = "8f8943ed-d3bd-41b1-b55a-a235a78fd2e9"
        Me.ZoomSlider.Name = "ZoomSlider"
        '
        '
        '
        Me.LblTime.Name = "LblTime"
        Me.LblTime.Tag = ""
        '
        '
        '
        Me.BackstageViewPageHelp.CommandName = "BackstageViewPanelHelp"
        Me.BackstageViewPageHelp.Controls.Add(Me.Panel1)
        Me.BackstageViewPageHelp.Controls.Add(Me.PanelHelpPage)
        Me.BackstageViewPageHelp.KeyTip = "H"
        Me.BackstageViewPageHelp.Name = "BackstageViewPageHelp"
        '
        '
        '
        Me.Panel1.Controls.Add(Me.LblTime)
        Me.Panel1.Controls.Add(Me.ProgrammingAllowedLabel)
        Me.Panel1.Controls.Add(Me.SpecialMentionLabel)
        Me.Panel1.Controls.Add(Me.Separator113)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Controls.Add(Me.ButtonManageLicense)
        Me.Panel1.Controls.Add(Me.SeparatorVersion)
        Me.Panel1.Controls.Add(Me.ButtonGetExtendedEdition)
        Me.Panel1.Controls.Add(Me.LicenseCodeLabel)
        Me.Panel1.Controls.Add(Me.LicenseIDLabel)
        Me.Panel1.Controls.Add(Me.Label5)
        Me.Panel1.Controls.Add(Me.VersionLabel)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.SeparatorAbout)
        Me.Panel1.Controls.Add(Me.PanelCorporate)
        Me.Panel1.Controls.Add(Me.PictureBox2)
        Me.Panel1.Name = "Panel1"
        '
        '
        '
        Me.ProgrammingAllowedLabel.CommandName = "HelpPageHelp"
        Me.ProgrammingAllowedLabel.Name = "ProgrammingAllowedLabel"
        '
        '
        '
        Me.SpecialMentionLabel.CommandName = "HelpPageHelp"
        Me.SpecialMentionLabel.Name = "SpecialMentionLabel"
        '
        '
        '
        Me.Separator113.Id = "ff281291-e78f-4aaf-866c-a4e5a71a3e79"
        Me.Separator113.Name = "Separator113"
        '
        '
        '
        Me.PictureBox1.Name = "PictureBox1"
        '
        '
        '
        Me.ButtonManageLicense.CommandName = ""
        Me.ButtonManageLicense.Id = "fb1f3f6e-b8be-43a0-8ee8-37a60154ca60"
        Me.ButtonManageLicense.Name = "ButtonManageLicense"
        '
        '
        '
        Me.SeparatorVersion.Id = "bf483322-6c58-427e-8b33-034fab7c6ebb"
        Me.SeparatorVersion.Name = "SeparatorVersion"
        '
        '
        '
        Me.ButtonGetExtendedEdition.CommandName = "HelpPageHelp"
        Me.ButtonGetExtendedEdition.Id = "ced59c93-9414-4225-88e9-46fb3027473c"
        Me.ButtonGetExtendedEdition.Name = "ButtonGetExtendedEdition"
        '
        '
        '
        Me.LicenseCodeLabel.CommandName = "HelpPageHelp"
        Me.LicenseCodeLabel.Name = "LicenseCodeLabel"
        '
        '
        '
        Me.LicenseIDLabel.CommandName = "HelpPageHelp"
        Me.LicenseIDLabel.Name = "LicenseIDLabel"
        '
        '
        '
        Me.Label5.CommandName = "HelpPageHelp"
        Me.Label5.Name = "Label5"
        '
        '
        '
        Me.VersionLabel.CommandName = "HelpPageHelp"
        Me.VersionLabel.Name = "VersionLabel"
        '
        '
        '
        Me.Label2.CommandName = "HelpPageHelp"
        Me.Label2.Name = "Label2"
        '
        '
        '
        Me.SeparatorAbout.Id = "7ab9e0f4-8d4d-4257-982b-bd2f5728eb7c"
        Me.SeparatorAbout.Name = "SeparatorAbout"
        '
        '
        '
        Me.PanelCorporate.Controls.Add(Me.LabelCorporateLicense)
        Me.PanelCorporate.Controls.Add(Me.LabelCompany)
        Me.PanelCorporate.Controls.Add(Me.LabelFraudulentLicense)
        Me.PanelCorporate.Controls.Add(Me.PictureBoxLogoCompany)
        Me.PanelCorporate.Name = "PanelCorporate"
        '
        '
        '
        Me.LabelCorporateLicense.CommandName = "HelpPageHelp"
        Me.LabelCorporateLicense.Name = "LabelCorporateLicense"
        '
        '
        '
        Me.LabelCompany.CommandName = "HelpPageHelp"
        Me.LabelCompany.Name = "LabelCompany"
        '
        '
        '
        Me.LabelFraudulentLicense.CommandName = "HelpPageHelp"
        Me.LabelFraudulentLicense.Name = "LabelFraudulentLicense"
        '
        '
        '
        Me.PictureBoxLogoCompany.Name = "PictureBoxLogoCompany"
        '
        '
        '
        Me.PictureBox2.Name = "PictureBox2"
        '
        '
        '
        Me.PanelHelpPage.CommandName = "BackstageViewPanelHelp"
        Me.PanelHelpPage.Controls.Add(Me.Label11)
        Me.PanelHelpPage.Controls.Add(Me.Label10)
        Me.PanelHelpPage.Controls.Add(Me.Label9)
        Me.PanelHelpPage.Controls.Add(Me.DownloadAddress)
        Me.PanelHelpPage.Controls.Add(Me.Button42)
        Me.PanelHelpPage.Controls.Add(Me.ButtonHelpPageHelp)
        Me.PanelHelpPage.Controls.Add(Me.ComboBoxUpdate)
        Me.PanelHelpPage.Controls.Add(Me.Button38)
        Me.PanelHelpPage.Controls.Add(Me.ButtonUpdateNow)
        Me.PanelHelpPage.Controls.Add(Me.Separator81)
        Me.PanelHelpPage.Controls.Add(Me.MainSiteUrl)
        Me.PanelHelpPage.Controls.Add(Me.separator24)
        Me.PanelHelpPage.Controls.Add(Me.ButtonHelpPageContactUs)
        Me.PanelHelpPage.Name = "PanelHelpPage"
        '
        '
        '
        Me.Label11.CommandName = "HelpPageHelp"
        Me.Label11.Name = "Label11"
        '
        '
        '
        Me.Label10.CommandName = "HelpPageHelp"
        Me.Label10.Name = "Label10"
        '
        '
        '
        Me.Label9.CommandName = "HelpPageHelp"
        Me.Label9.Name = "Label9"
        '
        '
        '
        Me.DownloadAddress.CommandName = "HelpPageHelp"
        Me.DownloadAddress.Name = "DownloadAddress"
        '
        '
        '
        Me.Button42.CommandName = "HelpPageContactUs"
        Me.Button42.Id = "ffd21656-af86-4b62-80d7-6c525a2b10b8"
        Me.Button42.Name = "Button42"
        '
        '
        '
        Me.ButtonHelpPageHelp.CommandName = "HelpPageContactUs"
        Me.ButtonHelpPageHelp.Id = "ddb2d0c1-13ab-43ed-9287-8851119b3798"
        Me.ButtonHelpPageHelp.Name = "ButtonHelpPageHelp"
        '
        '
        '
        Me.ComboBoxUpdate.Editable = False
        Me.ComboBoxUpdate.FormattingEnabled = False
        Me.ComboBoxUpdate.Id = "73c34a05-4623-4086-bade-69c1b354fab2"
        '
        '
        '
        Me.Button38.CommandName = "HelpPageContactUs"
        Me.Button38.Id = "98862ea0-9065-49e9-89bc-94dc5d6a29ea"
        Me.Button38.Name = "Button38"
        '
        '
        '
        Me.ButtonUpdateNow.CommandName = ""
        Me.ButtonUpdateNow.Id = "8f71b629-ea95-45c3-a203-0d4e262435db"
        Me.ButtonUpdateNow.Name = "ButtonUpdateNow"
        '
        '
        '
        Me.Separator81.Id = "2964c8e5-4b46-4db8-8437-6adadaabf72f"
        Me.Separator81.Name = "Separator81"
        '
        '
        '
        Me.MainSiteUrl.CommandName = "HelpPageHelp"
        Me.MainSiteUrl.Name = "MainSiteUrl"
        '
        '
        '
        Me.separator24.Id = "723c1b67-e561-40d9-ba91-01ec8fe1f1fc"
        Me.separator24.Name = "separator24"
        '
        '
        '
        Me.ButtonHelpPageContactUs.CommandName = "HelpPageContactUs"
        Me.ButtonHelpPageContactUs.Id = "525e1375-2e13-4444-ac03-a50aaad09543"
        Me.ButtonHelpPageContactUs.Name = "ButtonHelpPageContactUs"
        '
        '
        '
        Me.Separator82.Id = "0ccfa2ee-cc0a-43e3-ad87-b2a051c31124"
        Me.Separator82.Name = "Separator82"
        '
        '
        '
        Me.Panel3.Name = "Panel3"
        '
        '
        '
        Me.Separator80.Id = "888d5256-2dab-41fe-b19b-ec54212586d2"
        Me.Separator80.Name = "Separator80"
        '
        '
        '
        Me.ButtonDomainSettings.CommandName = "DomainSettings"
        Me.ButtonDomainSettings.Id = "a127e28e-266f-43b7-8bfd-b19b4a398e00"
        Me.ButtonDomainSettings.Name = "ButtonDomainSettings"
        '
        '
        '
        Me.ButtonOpenLogFilesMnu.CommandName = "OpenLogFiles"
        Me.ButtonOpenLogFilesMnu.Id = "eb1713bb-5eae-491d-9fe3-142dba40905c"
        Me.ButtonOpenLogFilesMnu.Name = "ButtonOpenLogFilesMnu"
        '
        '
        '
        Me.Separator120.Id = "66fa1b02-c4b0-47ca-9978-7672fc1fa459"
        Me.Separator120.Name = "Separator120"
        '
        '
        '
        Me.ButtonCustomizeRibbonMnu.CommandName = "CustomizeRibbon"
        Me.ButtonCustomizeRibbonMnu.Id = "4c48f48b-c16d-4c7b-aa67-181bdb7bb06d"
        Me.ButtonCustomizeRibbonMnu.Name = "ButtonCustomizeRibbonMnu"
        '
        '
        '
        Me.ButtonPerformanceTuning.CommandName = "PerformanceTuning"
        Me.ButtonPerformanceTuning.Id = "491bda38-9374-40ff-b0d7-7ef51acfea53"
        Me.ButtonPerformanceTuning.Name = "ButtonPerformanceTuning"
        '
        '
        '
        Me.separator6.Id = "97f985b7-7c1f-4162-af76-9aa1597ce62f"
        Me.separator6.Name = "separator6"
        '
        '
        '
        Me.dropDown1.Id = "1e9e96c2-f6e3-4dcf-9444-d6c9c27fce6a"
        Me.dropDown1.KeyTip = "3"
        Me.dropDown1.Name = "dropDown1"
        Me.dropDown1.Popup = Me.popupMenuBookmarks
        '
        '
        '
        Me.popupMenuBookmarks.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonListBookmark, Me.ButtonAddBookmark})
        '
        '
        '
        Me.ButtonListBookmark.CommandName = "ListBookmark"
        Me.ButtonListBookmark.Id = "751eeb3c-c9c4-4416-9afb-d84b1f127a8e"
        Me.ButtonListBookmark.Name = "ButtonListBookmark"
        '
        '
        '
        Me.ButtonAddBookmark.CommandName = "AddBookmark"
        Me.ButtonAddBookmark.Id = "fc2314b8-4906-4a4e-a2e2-cb01e26d023e"
        Me.ButtonAddBookmark.Name = "ButtonAddBookmark"
        '
        '
        '
        Me.toggleButton3.Id = "d82c42d2-ab28-41d0-8a0c-76747a5cf053"
        Me.toggleButton3.KeyTip = "4"
        Me.toggleButton3.Name = "toggleButton3"
        Me.toggleButton3.Pressed = True
        '
        '
        '
        Me.toggleButton2.Id = "75f54ad6-8c47-46a5-8378-7a4a8bb69a0a"
        Me.toggleButton2.KeyTip = "3"
        Me.toggleButton2.Name = "toggleButton2"
        '
        '
        '
        Me.button8.Id = "0f86b6d4-ceb9-4c91-a88a-b1ae366ef3fd"
        Me.button8.KeyTip = "2"
        Me.button8.Name = "button8"
        '
        '
        '
        Me.button7.Id = "c6385c0b-39da-4a7d-b620-32dcf2786131"
        Me.button7.KeyTip = "1"
        Me.button7.Name = "button7"
        '
        '
        '
        Me.button41.CommandName = "ImportFromXAML"
        Me.button41.Id = "abf865ad-ad86-478a-a935-aa461f7d145d"
        Me.button41.KeyTip = "X"
        Me.button41.Name = "button41"
        '
        '
        '
        Me.button40.CommandName = "ImportFromSVG"
        Me.button40.Id = "f54bc386-7a7c-4eaa-9992-aac67b7c91c4"
        Me.button40.KeyTip = "SG"
        Me.button40.Name = "button40"
        '
        '
        '
        Me.button39.CommandName = "ImportFromSWF"
        Me.button39.Id = "fe05b819-7429-4c40-8841-63f4bfd2224b"
        Me.button39.KeyTip = "SF"
        Me.button39.Name = "button39"
        '
        '
        '
        Me.button32.Id = "70008338-254b-45a6-8955-6d10122457b0"
        Me.button32.Name = "button32"
        '
        '
        '
        Me.button31.CommandName = "Circle"
        Me.button31.Id = "a6ac66a6-0ba0-4e8b-ab90-d050331e03a8"
        Me.button31.KeyTip = "C"
        Me.button31.Name = "button31"
        '
        '
        '
        Me.button30.CommandName = "Rectangle"
        Me.button30.Id = "24d21a19-859b-47cc-93f8-15f8c17d6da5"
        Me.button30.KeyTip = "R"
        Me.button30.Name = "button30"
        '
        '
        '
        Me.ChangeListLevelOfBulletsGallery.Id = "2cb1007b-2090-44ec-b4ab-39c960242f04"
        Me.ChangeListLevelOfBulletsGallery.Name = "ChangeListLevelOfBulletsGallery"
        '
        '
        '
        Me.ChangeListLevelOfNumberingGallery.Id = "e72d3fda-295e-4ea4-9f8e-62df5de84eb0"
        Me.ChangeListLevelOfNumberingGallery.Name = "ChangeListLevelOfNumberingGallery"
        '
        '
        '
        Me.ChangeListLevelOfMultilevelListGallery.Id = "711b546b-214d-4b24-96b8-63c9e922de6e"
        Me.ChangeListLevelOfMultilevelListGallery.Name = "ChangeListLevelOfMultilevelListGallery"
        '
        '
        '
        Me.ClearFormattingButton.Id = "b9438788-464d-4530-a536-636f86dba80d"
        Me.ClearFormattingButton.KeyTip = "C"
        Me.ClearFormattingButton.Name = "ClearFormattingButton"
        '
        '
        '
        Me.ApplyStylesButton.Id = "6d8dec7a-444e-4c67-948c-57865a9b677a"
        Me.ApplyStylesButton.KeyTip = "A"
        Me.ApplyStylesButton.Name = "ApplyStylesButton"
        '
        '
        '
        Me.PictureCorrectionsOptionsOfBrightnessButton.Id = "84072b36-22f2-4f4c-b8e2-10fe2b8b1f09"
        Me.PictureCorrectionsOptionsOfBrightnessButton.Name = "PictureCorrectionsOptionsOfBrightnessButton"
        '
        '
        '
        Me.PictureCorrectionsOptionsOfContrastButton.Id = "a6896374-31e0-4503-878d-f82475724f8f"
        Me.PictureCorrectionsOptionsOfContrastButton.Name = "PictureCorrectionsOptionsOfContrastButton"
        '
        '
        '
        Me.MoreVariationsButton.Id = "8fb19f5a-0dbb-4a42-a310-7bbaf518a05a"
        Me.MoreVariationsButton.Name = "MoreVariationsButton"
        '
        '
        '
        Me.SetTransparentColorButton.Id = "330ebdae-c651-4c70-95d5-6149a573b692"
        Me.SetTransparentColorButton.Name = "SetTransparentColorButton"
        '
        '
        '
        Me.ThreeDOptionsButton.Id = "a61e941d-58c1-4e4f-9f66-b3ab1473ee66"
        Me.ThreeDOptionsButton.Name = "ThreeDOptionsButton"
        '
        '
        '
        Me.ShadowOptionsButton.Id = "e4622ba6-3967-4318-abd4-80af2e2813fc"
        Me.ShadowOptionsButton.Name = "ShadowOptionsButton"
        '
        '
        '
        Me.MoreGlowColorsButton.Id = "0f019413-cd18-43c3-b346-890a41bd1bad"
        Me.MoreGlowColorsButton.Name = "MoreGlowColorsButton"
        '
        '
        '
        Me.ThreeDOptionsOfBevelButton.Id = "a619c13b-37c2-4367-a7fd-5cac52924d93"
        Me.ThreeDOptionsOfBevelButton.Name = "ThreeDOptionsOfBevelButton"
        '
        '
        '
        Me.ThreeDRotationOptionsButton.Id = "ff2142fd-3cfb-4d08-af84-bd7dd1970af9"
        Me.ThreeDRotationOptionsButton.Name = "ThreeDRotationOptionsButton"
        '
        '
        '
        Me.MoreLayoutOptionsButton.Id = "5cca9e3e-7f1f-4e07-aef0-23512bbe540b"
        Me.MoreLayoutOptionsButton.Name = "MoreLayoutOptionsButton"
        '
        '
        '
        Me.button35.Id = "e6c929c5-14f6-40b7-a681-167476e31c8c"
        Me.button35.Name = "button35"
        '
        '
        '
        Me.button25.Id = "0c3fe21b-6571-457c-8d7f-42f6b1e05507"
        Me.button25.Name = "button25"
        '
        '
        '
        Me.button24.CommandName = "Field"
        Me.button24.Id = "ee4bd5aa-693c-4a77-a8c0-e3db4ab1de32"
        Me.button24.KeyTip = "F"
        Me.button24.Name = "button24"
        '
        '
        '
        Me.dropDown2.Id = "3c9824bb-56b8-4604-b559-7e806f50ec35"
        Me.dropDown2.Name = "dropDown2"
        '
        '
        '
        Me.toggleButton1.Id = "22f744c8-b0d9-4b13-bd7e-98ff524dc278"
        Me.toggleButton1.Name = "toggleButton1"
        '
        '
        '
        Me.button6.Id = "8d058e66-56c4-45b9-80a0-4132a45a1466"
        Me.button6.Name = "button6"
        '
        '
        '
        Me.button34.Id = "da22f886-132e-4e2c-b71d-7a14c4693b84"
        Me.button34.Name = "button34"
        '
        '
        '
        Me.CloseOfApplicationMenuButton.Id = "b944e85e-19eb-4498-a3f8-74f7227855db"
        Me.CloseOfApplicationMenuButton.KeyTip = "C"
        Me.CloseOfApplicationMenuButton.Name = "CloseOfApplicationMenuButton"
        '
        '
        '
        Me.separator20.Id = "c0a6481b-0b77-43fe-860c-bcee6478e8b8"
        Me.separator20.Name = "separator20"
        '
        '
        '
        Me.CreateDocumentWorkspaceOfPublishButton.Id = "3f64d5da-d750-45e2-9662-da3808e4eb3e"
        Me.CreateDocumentWorkspaceOfPublishButton.Name = "CreateDocumentWorkspaceOfPublishButton"
        '
        '
        '
        Me.DocumentManagmentServerOfPublishButton.Id = "7e08a074-f238-4120-9b5c-62811243b805"
        Me.DocumentManagmentServerOfPublishButton.Name = "DocumentManagmentServerOfPublishButton"
        '
        '
        '
        Me.BlogOfPublishButton.Id = "5386c018-026f-4a83-be59-6376cc6f585e"
        Me.BlogOfPublishButton.Name = "BlogOfPublishButton"
        '
        '
        '
        Me.DistributeTheDocumentToOtherPeopleSeparator.Id = "13df2783-78b5-42e6-9c4d-3934ac3c5aef"
        Me.DistributeTheDocumentToOtherPeopleSeparator.Name = "DistributeTheDocumentToOtherPeopleSeparator"
        '
        '
        '
        Me.applicationMenuRightPanePopupMenu5.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.DistributeTheDocumentToOtherPeopleSeparator, Me.BlogOfPublishButton, Me.DocumentManagmentServerOfPublishButton, Me.CreateDocumentWorkspaceOfPublishButton})
        '
        '
        '
        Me.PublishDropDown.Id = "b82c6343-fbd6-469d-81e8-206b7b07e42e"
        Me.PublishDropDown.Name = "PublishDropDown"
        '
        '
        '
        Me.InternetFaxOfSendButton.Id = "2ca1b98a-7683-4cab-a1c4-25ef373b37a9"
        Me.InternetFaxOfSendButton.Name = "InternetFaxOfSendButton"
        '
        '
        '
        Me.EmailOfSendButton.Id = "d8806dd3-da28-455a-a68d-90f80b187fa8"
        Me.EmailOfSendButton.Name = "EmailOfSendButton"
        '
        '
        '
        Me.SendACopyOfTheDocumentToOtherPeopleSeparator.Id = "164c1d20-95de-44b6-af35-7779453b2f85"
        Me.SendACopyOfTheDocumentToOtherPeopleSeparator.Name = "SendACopyOfTheDocumentToOtherPeopleSeparator"
        '
        '
        '
        Me.SendDropDown.Id = "b0310b33-92c3-4862-a4f6-812c58b24d0a"
        Me.SendDropDown.Name = "SendDropDown"
        '
        '
        '
        Me.RunCompatibilityCheckerButton.Id = "aa6d0cf2-027d-401b-9388-10a80d038e80"
        Me.RunCompatibilityCheckerButton.Name = "RunCompatibilityCheckerButton"
        '
        '
        '
        Me.MarkAsFinalButton.Id = "6b35c331-2315-4f57-a87c-90e742dc4f92"
        Me.MarkAsFinalButton.Name = "MarkAsFinalButton"
        '
        '
        '
        Me.AddADigitalSignatureButton.Id = "55cf8c4a-0c95-4ab1-9f6d-36694439f5de"
        Me.AddADigitalSignatureButton.Name = "AddADigitalSignatureButton"
        '
        '
        '
        Me.RestrictPermissionDropDown.Id = "241c8206-5022-42e5-bf1c-f1f930316480"
        Me.RestrictPermissionDropDown.Name = "RestrictPermissionDropDown"
        '
        '
        '
        Me.EncryptDocumentButton.Id = "a403db6d-8376-45e5-8c50-9d575854be56"
        Me.EncryptDocumentButton.Name = "EncryptDocumentButton"
        '
        '
        '
        Me.InspectDocumentButton.Id = "0a20e4ad-bef6-4776-8685-40ce841ca5cf"
        Me.InspectDocumentButton.Name = "InspectDocumentButton"
        '
        '
        '
        Me.PropertiesButton.Id = "5872a14e-f062-4cfb-964b-ee7e79675c61"
        Me.PropertiesButton.Name = "PropertiesButton"
        '
        '
        '
        Me.PrepareTheDocumentForDistributionSeparator.Id = "0358850f-8f57-4b4c-99fd-cff0fff2c80c"
        Me.PrepareTheDocumentForDistributionSeparator.Name = "PrepareTheDocumentForDistributionSeparator"
        '
        '
        '
        Me.PrepareDropDown.Id = "63091452-2e34-488e-a310-796876ace926"
        Me.PrepareDropDown.Name = "PrepareDropDown"
        '
        '
        '
        Me.PrintPreviewOfPrintOfApplicationMenuButton.Id = "fd92d193-d5c4-4a21-b81a-4c7943e416c5"
        Me.PrintPreviewOfPrintOfApplicationMenuButton.Name = "PrintPreviewOfPrintOfApplicationMenuButton"
        '
        '
        '
        Me.QuickPrintButton.Id = "e16ab905-b744-4854-b6f2-fa74a6a7b309"
        Me.QuickPrintButton.Name = "QuickPrintButton"
        '
        '
        '
        Me.PrintOfPrintOfApplicationMenuButton.Id = "39956f77-6d67-4dab-8298-41d748fe390b"
        Me.PrintOfPrintOfApplicationMenuButton.Name = "PrintOfPrintOfApplicationMenuButton"
        '
        '
        '
        Me.PreviewAndPrintTheDocumentSeparator.Id = "fbd0812a-6441-499c-8895-2221928ca0e2"
        Me.PreviewAndPrintTheDocumentSeparator.Name = "PreviewAndPrintTheDocumentSeparator"
        '
        '
        '
        Me.applicationMenuRightPanePopupMenu3.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.PreviewAndPrintTheDocumentSeparator, Me.PrintOfPrintOfApplicationMenuButton, Me.QuickPrintButton, Me.PrintPreviewOfPrintOfApplicationMenuButton})
        '
        '
        '
        Me.PrintOfApplicationMenuDropDown.Id = "c9bd5468-6d74-4824-978f-c9808c797811"
        Me.PrintOfApplicationMenuDropDown.Name = "PrintOfApplicationMenuDropDown"
        '
        '
        '
        Me.separator19.Id = "a535dc33-c15c-436e-9e18-7398d87493cc"
        Me.separator19.Name = "separator19"
        '
        '
        '
        Me.OpenOfApplicationMenuButton.Id = "6a3c980f-a69e-40b1-ae08-c0b227808d69"
        Me.OpenOfApplicationMenuButton.KeyTip = "O"
        Me.OpenOfApplicationMenuButton.Name = "OpenOfApplicationMenuButton"
        '
        '
        '
        Me.NewButton.Id = "2dd2ea07-f099-4f9d-a50b-0a92d3c3d8d1"
        Me.NewButton.KeyTip = "N"
        Me.NewButton.Name = "NewButton"
        '
        '
        '
        Me.OtherFormatsButton.Id = "85ac953e-c221-4763-a7ca-baddc2118032"
        Me.OtherFormatsButton.Name = "OtherFormatsButton"
        '
        '
        '
        Me.FindAddInsForOtherFileFormatsButton.Id = "543e75d7-a27d-4833-a523-7e4481fa2ceb"
        Me.FindAddInsForOtherFileFormatsButton.Name = "FindAddInsForOtherFileFormatsButton"
        '
        '
        '
        Me.Word97_2003DocumentButton.Id = "e821e15c-efa2-4d88-924b-7bfd57ee810b"
        Me.Word97_2003DocumentButton.Name = "Word97_2003DocumentButton"
        '
        '
        '
        Me.WordTemplateButton.Id = "5cacd065-cc8a-427b-900a-3bac20ad42a4"
        Me.WordTemplateButton.Name = "WordTemplateButton"
        '
        '
        '
        Me.WordDocumentButton.Id = "c8f621ed-10f1-4312-9cff-ee1c64886f23"
        Me.WordDocumentButton.Name = "WordDocumentButton"
        '
        '
        '
        Me.SaveACopyOfTheDocumentSeparator.Id = "8dddb418-a5db-4cf5-9ac7-e7b6d8f244c3"
        Me.SaveACopyOfTheDocumentSeparator.Name = "SaveACopyOfTheDocumentSeparator"
        '
        '
        '
        Me.applicationMenuRightPanePopupMenu1.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.SaveACopyOfTheDocumentSeparator, Me.WordDocumentButton, Me.WordTemplateButton, Me.Word97_2003DocumentButton, Me.FindAddInsForOtherFileFormatsButton, Me.OtherFormatsButton})
        '
        '
        '
        Me.SaveAsDropDown.Id = "85518d59-1f6b-4039-83ac-b7dc69e83feb"
        Me.SaveAsDropDown.Name = "SaveAsDropDown"
        '
        '
        '
        Me.Separator49.Id = "86cfc179-a7c4-4d7e-8499-6cd2a76d1be5"
        Me.Separator49.Name = "Separator49"
        '
        '
        '
        Me.BackstageViewPage1.Name = "BackstageViewPage1"
        '
        '
        '
        Me.MainRibbon.ContextualTabGroups.AddRange(New QDAPI.Elegant.Ui.RibbonContextualTabGroup() {Me.ContextualTabPlanner, Me.ReportingContextualTab, Me.ContextualTabDatabase, Me.ContextualTabCashData})
        Me.MainRibbon.CurrentTabPageName = Me.RibbonTabPage1.Name
        Me.MainRibbon.Id = "554c1a80-9706-4b36-bfa3-aa8addfd062f"
        Me.MainRibbon.TabPages.AddRange(New QDAPI.Elegant.Ui.RibbonTabPage() {Me.HomeTab, Me.DataTab, Me.ViewTab, Me.AutomationTab, Me.BuildTab, Me.AdministrationTab})
        '
        '
        '
        Me.ContextualTabPlanner.TabPages.AddRange(New QDAPI.Elegant.Ui.RibbonTabPage() {Me.RibbonTabPlanner})
        '
        '
        '
        Me.RibbonTabPlanner.Controls.Add(Me.RibbonGroupPlannerOrganize)
        Me.RibbonTabPlanner.Controls.Add(Me.RibbonGroupPlannerResources)
        Me.RibbonTabPlanner.Controls.Add(Me.RibbonGroupPlannerExport)
        Me.RibbonTabPlanner.KeyTip = "P"
        Me.RibbonTabPlanner.Name = "RibbonTabPlanner"
        '
        '
        '
        Me.RibbonGroupPlannerOrganize.CommandName = "RibbonGroupPlannerOrganize"
        Me.RibbonGroupPlannerOrganize.Controls.Add(Me.DropDownViewGantt)
        Me.RibbonGroupPlannerOrganize.Controls.Add(Me.ButtonZoomToFit)
        Me.RibbonGroupPlannerOrganize.Controls.Add(Me.ButtonCenterToday)
        Me.RibbonGroupPlannerOrganize.Controls.Add(Me.ButtonSetGanttASAP)
        Me.RibbonGroupPlannerOrganize.Controls.Add(Me.ButtonCalendar)
        Me.RibbonGroupPlannerOrganize.Controls.Add(Me.ButtonGanttSettings)
        Me.RibbonGroupPlannerOrganize.DialogLauncherButtonVisible = False
        Me.RibbonGroupPlannerOrganize.Name = "RibbonGroupPlannerOrganize"
        '
        '
        '
        Me.DropDownViewGantt.CommandName = "DropDownViewGantt"
        Me.DropDownViewGantt.Id = "b6ab2e55-9215-4562-a6ac-ae27e6ffd581"
        Me.DropDownViewGantt.Name = "DropDownViewGantt"
        Me.DropDownViewGantt.Popup = Me.PopupMenu19
        '
        '
        '
        Me.PopupMenu19.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator60, Me.ButtonZoomIn, Me.ButtonZoomOut, Me.ButtonZoomToFit1, Me.ButtonCenterToday1, Me.Separator61, Me.DropDownZoomSettings})
        '
        '
        '
        Me.Separator60.Id = "1e13c497-1df9-4e25-9576-d290cbe6d330"
        Me.Separator60.Name = "Separator60"
        '
        '
        '
        Me.ButtonZoomIn.CommandName = "ZoomIn"
        Me.ButtonZoomIn.Id = "6d193a6d-fc9c-4614-962f-cd0665e8a872"
        Me.ButtonZoomIn.Name = "ButtonZoomIn"
        '
        '
        '
        Me.ButtonZoomOut.CommandName = "ZoomOut"
        Me.ButtonZoomOut.Id = "38d3ff11-33c8-492d-a6c1-f2f01547c731"
        Me.ButtonZoomOut.Name = "ButtonZoomOut"
        '
        '
        '
        Me.ButtonZoomToFit1.CommandName = "ZoomToFit"
        Me.ButtonZoomToFit1.Id = "1b488112-3687-4fba-ac86-f633c2e7c1a3"
        Me.ButtonZoomToFit1.Name = "ButtonZoomToFit1"
        '
        '
        '
        Me.ButtonCenterToday1.CommandName = "CenterToday"
        Me.ButtonCenterToday1.Id = "da07ea60-f450-45c7-bde2-c465756227fe"
        Me.ButtonCenterToday1.Name = "ButtonCenterToday1"
        '
        '
        '
        Me.Separator61.Id = "03c82f0d-04d4-49d0-9410-9f1fbdd6dd62"
        Me.Separator61.Name = "Separator61"
        '
        '
        '
        Me.DropDownZoomSettings.CommandName = "DropDownZoomSettings"
        Me.DropDownZoomSettings.Id = "15eea9ce-275d-45cd-990e-a8467334a0bd"
        Me.DropDownZoomSettings.Name = "DropDownZoomSettings"
        Me.DropDownZoomSettings.Popup = Me.PopupMenu20
        '
        '
        '
        Me.PopupMenu20.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonSetZoomToGranularity, Me.ButtonSetZoomToMinute})
        '
        '
        '
        Me.ButtonSetZoomToGranularity.CommandName = "SetZoomToGranularity"
        Me.ButtonSetZoomToGranularity.Id = "d05f7e6b-f2ac-44ba-aa21-64c1a31d371c"
        Me.ButtonSetZoomToGranularity.Name = "ButtonSetZoomToGranularity"
        '
        '
        '
        Me.ButtonSetZoomToMinute.CommandName = "SetZoomToMinute"
        Me.ButtonSetZoomToMinute.Id = "f0af081c-de3d-479f-b834-a4e16e1459c8"
        Me.ButtonSetZoomToMinute.Name = "ButtonSetZoomToMinute"
        '
        '
        '
        Me.ButtonZoomToFit.CommandName = "ZoomToFit"
        Me.ButtonZoomToFit.Id = "2ebecfe3-e104-41d9-91a4-fedfee4e0863"
        Me.ButtonZoomToFit.KeyTip = "G"
        Me.ButtonZoomToFit.Name = "ButtonZoomToFit"
        '
        '
        '
        Me.ButtonCenterToday.CommandName = "CenterToday"
        Me.ButtonCenterToday.Id = "baee3f7b-d313-470c-ab02-716cc1f24890"
        Me.ButtonCenterToday.KeyTip = "G"
        Me.ButtonCenterToday.Name = "ButtonCenterToday"
        '
        '
        '
        Me.ButtonSetGanttASAP.CommandName = "SetGanttASAP"
        Me.ButtonSetGanttASAP.Id = "8180cd52-6892-4112-b741-90c395af76cd"
        Me.ButtonSetGanttASAP.KeyTip = "G"
        Me.ButtonSetGanttASAP.Name = "ButtonSetGanttASAP"
        '
        '
        '
        Me.ButtonCalendar.CommandName = "SetCalendar"
        Me.ButtonCalendar.Id = "8f1adbba-94d6-4c13-804d-3107adc38693"
        Me.ButtonCalendar.Name = "ButtonCalendar"
        '
        '
        '
        Me.ButtonGanttSettings.CommandName = "GanttSettings"
        Me.ButtonGanttSettings.Id = "9091246c-33d6-49fa-9e95-02fcf3623b97"
        Me.ButtonGanttSettings.Name = "ButtonGanttSettings"
        '
        '
        '
        Me.RibbonGroupPlannerResources.CommandName = "RibbonGroupPlannerResources"
        Me.RibbonGroupPlannerResources.Controls.Add(Me.ButtonGanttAdjustResources)
        Me.RibbonGroupPlannerResources.DialogLauncherButtonVisible = False
        Me.RibbonGroupPlannerResources.Name = "RibbonGroupPlannerResources"
        '
        '
        '
        Me.ButtonGanttAdjustResources.CommandName = "GanttAdjustResources"
        Me.ButtonGanttAdjustResources.Id = "b25d14dc-97d3-4662-aa41-7726e8ccb9dd"
        Me.ButtonGanttAdjustResources.Name = "ButtonGanttAdjustResources"
        '
        '
        '
        Me.RibbonGroupPlannerExport.CommandName = "RibbonGroupPlannerExport"
        Me.RibbonGroupPlannerExport.Controls.Add(Me.DropDownMSProject)
        Me.RibbonGroupPlannerExport.Controls.Add(Me.ButtonGanttXML)
        Me.RibbonGroupPlannerExport.Controls.Add(Me.buttonGanttImage)
        Me.RibbonGroupPlannerExport.DialogLauncherButtonVisible = False
        Me.RibbonGroupPlannerExport.Name = "RibbonGroupPlannerExport"
        '
        '
        '
        Me.DropDownMSProject.Id = "a35858ae-fb92-43b0-b736-d04d44f10336"
        Me.DropDownMSProject.Name = "DropDownMSProject"
        Me.DropDownMSProject.Popup = Me.PopupMenu41
        '
        '
        '
        Me.PopupMenu41.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonExportMSProject, Me.ButtonImportMSProject})
        '
        '
        '
        Me.ButtonExportMSProject.CommandName = "ExportMSProject"
        Me.ButtonExportMSProject.Id = "c9344982-a646-4e92-96b7-7390e9e1307b"
        Me.ButtonExportMSProject.Name = "ButtonExportMSProject"
        '
        '
        '
        Me.ButtonImportMSProject.CommandName = "ImportMSProject"
        Me.ButtonImportMSProject.Id = "99646e96-ec88-4276-9d5f-fcf2d70f53d8"
        Me.ButtonImportMSProject.Name = "ButtonImportMSProject"
        '
        '
        '
        Me.ButtonGanttXML.CommandName = "GanttXML"
        Me.ButtonGanttXML.Id = "76d8162f-a26d-4efd-9269-b73a7dc7547c"
        Me.ButtonGanttXML.Name = "ButtonGanttXML"
        '
        '
        '
        Me.buttonGanttImage.CommandName = "GanttImage"
        Me.buttonGanttImage.Id = "b724b081-ed7d-4b64-a6d9-4fa8f0f957dc"
        Me.buttonGanttImage.Name = "buttonGanttImage"
        '
        '
        '
        Me.ReportingContextualTab.TabPages.AddRange(New QDAPI.Elegant.Ui.RibbonTabPage() {Me.TabPageReport})
        '
        '
        '
        Me.TabPageReport.Controls.Add(Me.RibbonGroupReportFiles)
        Me.TabPageReport.Controls.Add(Me.RibbonGroupPrint)
        Me.TabPageReport.Controls.Add(Me.RibbonGroupReportSettings)
        Me.TabPageReport.Controls.Add(Me.RibbonGroupReportStyle)
        Me.TabPageReport.Controls.Add(Me.RibbonGroupReportEdit)
        Me.TabPageReport.Controls.Add(Me.RibbonGroupReportLanguage)
        Me.TabPageReport.Controls.Add(Me.RibbonGroupMultiReport)
        Me.TabPageReport.KeyTip = "R"
        Me.TabPageReport.Name = "TabPageReport"
        '
        '
        '
        Me.RibbonGroupReportFiles.CommandName = "RibbonGroupReportFiles"
        Me.RibbonGroupReportFiles.Controls.Add(Me.ButtonLoadReports)
        Me.RibbonGroupReportFiles.Controls.Add(Me.Button85)
        Me.RibbonGroupReportFiles.Controls.Add(Me.DropDown12)
        Me.RibbonGroupReportFiles.DialogLauncherButtonVisible = False
        Me.RibbonGroupReportFiles.Name = "RibbonGroupReportFiles"
        '
        '
        '
        Me.ButtonLoadReports.CommandName = "ReportLoadStandard"
        Me.ButtonLoadReports.Id = "4d3d524e-4835-4931-b9c0-d2ec0b11d8cb"
        Me.ButtonLoadReports.Name = "ButtonLoadReports"
        Me.ButtonLoadReports.Popup = Me.PopupMenu25
        '
        '
        '
        Me.PopupMenu25.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Button81, Me.Button82, Me.Button84, Me.ButtonBrowseReport})
        '
        '
        '
        Me.Button81.CommandName = "ReportLoadStandard"
        Me.Button81.Id = "347f2a63-061d-49ec-a29a-29a6ea992754"
        Me.Button81.Name = "Button81"
        '
        '
        '
        Me.Button82.CommandName = "ReportLoadRecent"
        Me.Button82.Id = "fff36dc1-79ce-4881-9fb4-3b23db59afa9"
        Me.Button82.Name = "Button82"
        '
        '
        '
        Me.Button84.CommandName = "ReportLoadDefault"
        Me.Button84.Id = "fe5caf17-1288-442e-b8c9-9b8a174ec94e"
        Me.Button84.Name = "Button84"
        '
        '
        '
        Me.ButtonBrowseReport.CommandName = "ReportLoad"
        Me.ButtonBrowseReport.Id = "a5a15c27-95ef-4328-8830-35c5f7bafbb5"
        Me.ButtonBrowseReport.Name = "ButtonBrowseReport"
        '
        '
        '
        Me.Button85.CommandName = "ReportSave"
        Me.Button85.Id = "6edc71a2-86d9-4fdf-b0d1-6691f7745ec6"
        Me.Button85.Name = "Button85"
        '
        '
        '
        Me.DropDown12.CommandName = "ReportSnapshot"
        Me.DropDown12.Id = "4d79c41d-8527-4efd-982d-8465dbfcc859"
        Me.DropDown12.Name = "DropDown12"
        Me.DropDown12.Popup = Me.PopupMenu23
        '
        '
        '
        Me.PopupMenu23.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Button74, Me.Button75, Me.Separator69, Me.Button76})
        '
        '
        '
        Me.Button74.CommandName = "ReportStoreSnapshot"
        Me.Button74.Id = "dbcf100c-4b49-47f1-91b4-fbfa962f8055"
        Me.Button74.Name = "Button74"
        '
        '
        '
        Me.Button75.CommandName = "ReportReadSnapshot"
        Me.Button75.Id = "b640dcbb-b949-4558-a50c-7b2b1d1ef840"
        Me.Button75.Name = "Button75"
        '
        '
        '
        Me.Separator69.Id = "7252cd28-102f-4430-9f07-92d2f4971761"
        Me.Separator69.Name = "Separator69"
        '
        '
        '
        Me.Button76.CommandName = "ReportApplyCurrentDataToSnapshot"
        Me.Button76.Id = "044e8099-9c01-433b-ae8d-0346132470f1"
        Me.Button76.Name = "Button76"
        '
        '
        '
        Me.RibbonGroupPrint.Controls.Add(Me.ButtonPDFReport)
        Me.RibbonGroupPrint.Controls.Add(Me.ButtonPrintReport)
        Me.RibbonGroupPrint.Controls.Add(Me.ButtonPrintPreview)
        Me.RibbonGroupPrint.Controls.Add(Me.ButtonPageSetup)
        Me.RibbonGroupPrint.DialogLauncherButtonVisible = False
        Me.RibbonGroupPrint.Name = "RibbonGroupPrint"
        '
        '
        '
        Me.ButtonPDFReport.CommandName = "PDFReport"
        Me.ButtonPDFReport.Id = "2f2a5a38-9828-435e-8941-07acf8079e62"
        Me.ButtonPDFReport.Name = "ButtonPDFReport"
        '
        '
        '
        Me.ButtonPrintReport.CommandName = "Print"
        Me.ButtonPrintReport.Id = "a46cc803-ff17-40bd-b2d1-b886f5042e4f"
        Me.ButtonPrintReport.Name = "ButtonPrintReport"
        '
        '
        '
        Me.ButtonPrintPreview.CommandName = "PrintPreview"
        Me.ButtonPrintPreview.Id = "7cc85bb5-8df6-4aba-a3de-5afd4388d476"
        Me.ButtonPrintPreview.Name = "ButtonPrintPreview"
        '
        '
        '
        Me.ButtonPageSetup.CommandName = "PageSetup"
        Me.ButtonPageSetup.Id = "15b18320-dfee-48c0-b933-b9a5d96204e5"
        Me.ButtonPageSetup.Name = "ButtonPageSetup"
        '
        '
        '
        Me.RibbonGroupReportSettings.CommandName = "RibbonGroupReportSettings"
        Me.RibbonGroupReportSettings.Controls.Add(Me.DropDown13)
        Me.RibbonGroupReportSettings.Controls.Add(Me.ButtonReportStructure)
        Me.RibbonGroupReportSettings.Controls.Add(Me.DropDown8)
        Me.RibbonGroupReportSettings.Controls.Add(Me.DropDown9)
        Me.RibbonGroupReportSettings.Controls.Add(Me.DropDown10)
        Me.RibbonGroupReportSettings.Controls.Add(Me.DropDown14)
        Me.RibbonGroupReportSettings.DialogLauncherButtonVisible = False
        Me.RibbonGroupReportSettings.Name = "RibbonGroupReportSettings"
        '
        '
        '
        Me.DropDown13.CommandName = "ReportPageBreaks"
        Me.DropDown13.Id = "5ddf7571-9c20-42db-9a28-00984858ada1"
        Me.DropDown13.Name = "DropDown13"
        Me.DropDown13.Popup = Me.PopupMenu24
        '
        '
        '
        Me.PopupMenu24.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Button90, Me.Button91, Me.Button92})
        '
        '
        '
        Me.Button90.CommandName = "ReportAddPageBreak"
        Me.Button90.Id = "9c63efbb-d120-499d-bae2-1a20d64d540c"
        Me.Button90.Name = "Button90"
        '
        '
        '
        Me.Button91.CommandName = "ReportRemovePageBreak"
        Me.Button91.Id = "183833fd-c0ef-48d0-9e3c-b0cf482cb032"
        Me.Button91.Name = "Button91"
        '
        '
        '
        Me.Button92.CommandName = "ReportRemoveAllPageBreaks"
        Me.Button92.Id = "4188742c-fb48-459f-95e7-0ad0fd202c84"
        Me.Button92.Name = "Button92"
        '
        '
        '
        Me.ButtonReportStructure.CommandName = "ReportStructure"
        Me.ButtonReportStructure.Id = "a1eb5852-549b-4ab1-be5f-441a4e9c6218"
        Me.ButtonReportStructure.Name = "ButtonReportStructure"
        '
        '
        '
        Me.DropDown8.CommandName = "ReportHideShow"
        Me.DropDown8.Id = "bdddf16d-c186-4fa6-9b34-beed21ebff97"
        Me.DropDown8.Name = "DropDown8"
        Me.DropDown8.Popup = Me.PopupMenu26
        '
        '
        '
        Me.PopupMenu26.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ToggleButton5, Me.ToggleButton9, Me.ToggleButton18, Me.ToggleButton15, Me.ToggleButton6, Me.ToggleButton10, Me.ToggleButtonExpandAllSets, Me.ToggleButtonHideGroupDetailPrices, Me.ToggleButton7, Me.TotalAmountExcludingVAT, Me.ToggleButton20, Me.ToggleButton33, Me.ShowTotalsIInBranches, Me.ToggleButton35, Me.Separator119, Me.ToggleButton29, Me.ToggleButton23, Me.ToggleButton30, Me.Separator63, Me.ToggleButton8, Me.ToggleButtonPricesPerUnit, Me.ToggleButton12, Me.ToggleButton13, Me.Separator64, Me.ToggleButtonColorMarkers, Me.ToggleButtonColorGroups, Me.ToggleButtonColorBase})
        '
        '
        '
        Me.ToggleButton5.CommandName = "ReportDetailedRows"
        Me.ToggleButton5.Id = "c8d87aa3-b140-40b5-b089-593758717170"
        Me.ToggleButton5.Name = "ToggleButton5"
        '
        '
        '
        Me.ToggleButton9.CommandName = "ReportDatabaseOfEstimate"
        Me.ToggleButton9.Id = "1f75fb23-453f-4cb2-851b-939721863a2b"
        Me.ToggleButton9.Name = "ToggleButton9"
        '
        '
        '
        Me.ToggleButton18.CommandName = "ReportOverheadCostsMinute"
        Me.ToggleButton18.Id = "33bb8c3a-0ce8-44d2-82f2-2d83d5c6a575"
        Me.ToggleButton18.Name = "ToggleButton18"
        '
        '
        '
        Me.ToggleButton15.CommandName = "ReportPricesOnDetailedRows"
        Me.ToggleButton15.Id = "00128946-3a17-4067-ad73-b22ccea6a7bb"
    End Sub
End Class
End Namespace

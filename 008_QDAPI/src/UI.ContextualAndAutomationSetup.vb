Namespace QDAPI
Partial Public Class UI
    Private Sub InitializeComponentPart3()

        '
        'ToggleButton15
        '
        Me.ToggleButton15.Name = "ToggleButton15"
        '
        'ToggleButton6
        '
        Me.ToggleButton6.CommandName = "ReportDetailsOfOptions"
        Me.ToggleButton6.Id = "b6f33fc5-1f67-4fa7-81a9-7d7faaeb6757"
        Me.ToggleButton6.Name = "ToggleButton6"
        '
        'ToggleButton10
        '
        Me.ToggleButton10.CommandName = "ReportGroupsContents"
        Me.ToggleButton10.Id = "345f3953-8971-4939-ab21-5b72a44cd84e"
        Me.ToggleButton10.Name = "ToggleButton10"
        '
        'ToggleButtonExpandAllSets
        '
        Me.ToggleButtonExpandAllSets.CommandName = "ReportExpandAllSets"
        Me.ToggleButtonExpandAllSets.Id = "fb26e4bd-6bd3-4541-b3fa-3501aafc5e2b"
        Me.ToggleButtonExpandAllSets.Name = "ToggleButtonExpandAllSets"
        '
        'ToggleButtonHideGroupDetailPrices
        '
        Me.ToggleButtonHideGroupDetailPrices.CommandName = "ReportHideGroupDetailPrices"
        Me.ToggleButtonHideGroupDetailPrices.Id = "5746d973-041a-4f61-8b9d-52bc3a31d7ad"
        Me.ToggleButtonHideGroupDetailPrices.Name = "ToggleButtonHideGroupDetailPrices"
        '
        'ToggleButton7
        '
        Me.ToggleButton7.CommandName = "ReportContractingFactors"
        Me.ToggleButton7.Id = "dfb5feb8-661e-4533-99b4-039ee350045d"
        Me.ToggleButton7.Name = "ToggleButton7"
        '
        'TotalAmountExcludingVAT
        '
        Me.TotalAmountExcludingVAT.CommandName = "ReportGrandTotalRow"
        Me.TotalAmountExcludingVAT.Id = "14fd3a2d-473d-42b6-9565-47455023ff95"
        Me.TotalAmountExcludingVAT.Name = "TotalAmountExcludingVAT"
        '
        'ToggleButton20
        '
        Me.ToggleButton20.CommandName = "ReportValueAddedTaxRows"
        Me.ToggleButton20.Id = "0253eb6d-26ea-43b7-bb2a-07727cbc352a"
        Me.ToggleButton20.Name = "ToggleButton20"
        '
        'ToggleButton33
        '
        Me.ToggleButton33.CommandName = "ReportGlobalTotalRows"
        Me.ToggleButton33.Id = "6a655e90-3ab9-4ca2-88d4-7a74f29da5bb"
        Me.ToggleButton33.Name = "ToggleButton33"
        '
        'ShowTotalsIInBranches
        '
        Me.ShowTotalsIInBranches.CommandName = "ReportShowTotalsInBranch"
        Me.ShowTotalsIInBranches.Id = "0466cb6c-8c18-4910-8d98-2612ab3275d6"
        Me.ShowTotalsIInBranches.Name = "ShowTotalsIInBranches"
        '
        'ToggleButton35
        '
        Me.ToggleButton35.CommandName = "ReportPageBreakBeforeOptions"
        Me.ToggleButton35.Id = "07767c0a-1172-4721-9666-31e5935eac6d"
        Me.ToggleButton35.Name = "ToggleButton35"
        '
        'Separator119
        '
        Me.Separator119.Id = "885fe027-7c35-4238-b600-fa69f16aca47"
        Me.Separator119.Name = "Separator119"
        '
        'ToggleButton29
        '
        Me.ToggleButton29.CommandName = "ReportCoreEstimate"
        Me.ToggleButton29.Id = "f4c8274b-8303-449c-9613-7e369c8ef384"
        Me.ToggleButton29.Name = "ToggleButton29"
        '
        'ToggleButton23
        '
        Me.ToggleButton23.CommandName = "ReportBottomAreaOfWBS"
        Me.ToggleButton23.Id = "74ee0984-b9f1-40da-9c9b-3244398fcfb6"
        Me.ToggleButton23.Name = "ToggleButton23"
        '
        'ToggleButton30
        '
        Me.ToggleButton30.CommandName = "ReportOptionalArea"
        Me.ToggleButton30.Id = "404e55c8-4de9-451d-9f1d-2c029e507ec4"
        Me.ToggleButton30.Name = "ToggleButton30"
        '
        'Separator63
        '
        Me.Separator63.Id = "e97136f5-d013-41d4-a37a-61921a183a04"
        Me.Separator63.Name = "Separator63"
        '
        'ToggleButton8
        '
        Me.ToggleButton8.CommandName = "ReportCurrenciesOnTotals"
        Me.ToggleButton8.Id = "26cbea9a-6df7-44f0-900e-25bd1fcdd4cb"
        Me.ToggleButton8.Name = "ToggleButton8"
        '
        'ToggleButtonPricesPerUnit
        '
        Me.ToggleButtonPricesPerUnit.CommandName = "ReportPricesPerUnit"
        Me.ToggleButtonPricesPerUnit.Id = "fe22dffb-913c-4e09-aae1-2732ecb54f6e"
        Me.ToggleButtonPricesPerUnit.Name = "ToggleButtonPricesPerUnit"
        '
        'ToggleButton12
        '
        Me.ToggleButton12.CommandName = "ReportReferencesInColumnItem"
        Me.ToggleButton12.Id = "7caa7d3a-4523-4778-9c60-171f513c76bc"
        Me.ToggleButton12.Name = "ToggleButton12"
        '
        'ToggleButton13
        '
        Me.ToggleButton13.CommandName = "ReportNonSignificantZerosInReferences"
        Me.ToggleButton13.Id = "f01b5ed0-8cc1-47b8-9444-e8cdef544bb2"
        Me.ToggleButton13.Name = "ToggleButton13"
        '
        'Separator64
        '
        Me.Separator64.Id = "744c9d28-a4f0-4241-be64-93853ec115c3"
        Me.Separator64.Name = "Separator64"
        '
        'ToggleButtonColorMarkers
        '
        Me.ToggleButtonColorMarkers.CommandName = "ReportColorMakers"
        Me.ToggleButtonColorMarkers.Id = "fc4af39a-de60-48b0-a551-3002af5cea9f"
        Me.ToggleButtonColorMarkers.Name = "ToggleButtonColorMarkers"
        '
        'ToggleButtonColorGroups
        '
        Me.ToggleButtonColorGroups.CommandName = "ReportColorGroups"
        Me.ToggleButtonColorGroups.Id = "35500014-e074-4667-a34a-87f4537371cb"
        Me.ToggleButtonColorGroups.Name = "ToggleButtonColorGroups"
        '
        'ToggleButtonColorBase
        '
        Me.ToggleButtonColorBase.CommandName = "ReportColorBase"
        Me.ToggleButtonColorBase.Id = "e571f4ed-1698-4ff6-a2c2-6187b235cd0f"
        Me.ToggleButtonColorBase.Name = "ToggleButtonColorBase"
        '
        'DropDown9
        '
        Me.DropDown9.CommandName = "ReportCallOfContracts"
        Me.DropDown9.Id = "81d72980-b771-49ea-94d9-579aa175aec0"
        Me.DropDown9.Name = "DropDown9"
        Me.DropDown9.Popup = Me.PopupMenu27
        '
        'PopupMenu27
        '
        Me.PopupMenu27.Items.AddRange(New Elegant.Ui.Control() {Me.ToggleButtonSortAndGroupRows, Me.Separator123, Me.ToggleButtonCocWithDatabase, Me.ToggleButtonCoCWithTable, Me.ButtonEditFamilyTable})
        '
        'ToggleButtonSortAndGroupRows
        '
        Me.ToggleButtonSortAndGroupRows.CommandName = "ReportSortAndGroupRows"
        Me.ToggleButtonSortAndGroupRows.Id = "895ae7ae-e5e6-49da-8232-6d541232c898"
        Me.ToggleButtonSortAndGroupRows.Name = "ToggleButtonSortAndGroupRows"
        '
        'Separator123
        '
        Me.Separator123.Id = "ad383a59-bec2-4e53-8d93-0f5c5c0fa22b"
        Me.Separator123.Name = "Separator123"
        '
        'ToggleButtonCocWithDatabase
        '
        Me.ToggleButtonCocWithDatabase.CommandName = "ReportCoCWithDatabase"
        Me.ToggleButtonCocWithDatabase.Id = "4eb72730-a17e-4a97-8c24-f70eb9299817"
        Me.ToggleButtonCocWithDatabase.Name = "ToggleButtonCocWithDatabase"
        '
        'ToggleButtonCoCWithTable
        '
        Me.ToggleButtonCoCWithTable.CommandName = "ReportCoCWithTable"
        Me.ToggleButtonCoCWithTable.Id = "c2b55018-1e06-470a-95d0-167a4ef7eab7"
        Me.ToggleButtonCoCWithTable.Name = "ToggleButtonCoCWithTable"
        '
        'ButtonEditFamilyTable
        '
        Me.ButtonEditFamilyTable.CommandName = "ReportEditFamilyTable"
        Me.ButtonEditFamilyTable.Id = "4080ccd6-5d08-45d0-ae42-eb90db5fefb2"
        Me.ButtonEditFamilyTable.Name = "ButtonEditFamilyTable"
        '
        'DropDown10
        '
        Me.DropDown10.CommandName = "ReportMiscellaneous"
        Me.DropDown10.Id = "cb71711c-1589-45fd-9f8e-8dbe43c78693"
        Me.DropDown10.Name = "DropDown10"
        Me.DropDown10.Popup = Me.PopupMenu29
        '
        'PopupMenu29
        '
        Me.PopupMenu29.Items.AddRange(New Elegant.Ui.Control() {Me.ToggleButton16, Me.ToggleButton17, Me.ToggleButtonIgnoreWBSStructure, Me.ToggleButton21, Me.cmbHideTotals})
        '
        'ToggleButton16
        '
        Me.ToggleButton16.CommandName = "ReportSubTotalsTitleColor"
        Me.ToggleButton16.Id = "587dadca-4cbe-431d-bfe4-072ffe9d3585"
        Me.ToggleButton16.Name = "ToggleButton16"
        '
        'ToggleButton17
        '
        Me.ToggleButton17.CommandName = "ReportDescriptionsOnSubTotals"
        Me.ToggleButton17.Id = "21ae7ead-c165-42d8-81d7-d1e427aae035"
        Me.ToggleButton17.Name = "ToggleButton17"
        '
        'ToggleButtonIgnoreWBSStructure
        '
        Me.ToggleButtonIgnoreWBSStructure.CommandName = "ReportIgnoreBOQStructure"
        Me.ToggleButtonIgnoreWBSStructure.Id = "c6a89e83-32a0-4658-84ca-536019d4ed51"
        Me.ToggleButtonIgnoreWBSStructure.Name = "ToggleButtonIgnoreWBSStructure"
        '
        'ToggleButton21
        '
        Me.ToggleButton21.CommandName = "ReportAccurateSellingPrices"
        Me.ToggleButton21.Id = "514ee3e9-29a2-440b-97a0-9fda5f86f46e"
        Me.ToggleButton21.Name = "ToggleButton21"
        '
        'cmbHideTotals
        '
        Me.cmbHideTotals.Editable = False
        Me.cmbHideTotals.FormattingEnabled = False
        Me.cmbHideTotals.Id = "bb9e5085-a821-4dbf-8151-f425a006c094"
        '
        'DropDown14
        '
        Me.DropDown14.CommandName = "ReportSecurity"
        Me.DropDown14.Id = "e5f8103b-8639-4235-af1f-04dc3d72443d"
        Me.DropDown14.Name = "DropDown14"
        Me.DropDown14.Popup = Me.PopupMenu28
        '
        'PopupMenu28
        '
        Me.PopupMenu28.Items.AddRange(New Elegant.Ui.Control() {Me.Button83, Me.Button93, Me.ButtonAllowance})
        '
        'Button83
        '
        Me.Button83.CommandName = "ReportLockReport"
        Me.Button83.Id = "2d0e3da5-2800-4853-a41d-b0d4ca2bce65"
        Me.Button83.Name = "Button83"
        '
        'Button93
        '
        Me.Button93.CommandName = "ReportUnlockReport"
        Me.Button93.Id = "43117323-be55-4057-8ed5-942740a41c11"
        Me.Button93.Name = "Button93"
        '
        'ButtonAllowance
        '
        Me.ButtonAllowance.CommandName = "ReportAllowance"
        Me.ButtonAllowance.Id = "61aea81f-49ec-4532-8c32-c460e359ec34"
        Me.ButtonAllowance.Name = "ButtonAllowance"
        '
        'RibbonGroupReportStyle
        '
        Me.RibbonGroupReportStyle.CommandName = "RibbonGroupReportStyle"
        Me.RibbonGroupReportStyle.Controls.Add(Me.Label1)
        Me.RibbonGroupReportStyle.Controls.Add(Me.ComboBox1)
        Me.RibbonGroupReportStyle.DialogLauncherButtonVisible = False
        Me.RibbonGroupReportStyle.Name = "RibbonGroupReportStyle"
        '
        'Label1
        '
        Me.Label1.Name = "Label1"
        '
        'ComboBox1
        '
        Me.ComboBox1.CommandName = "ReportType"
        Me.ComboBox1.FormattingEnabled = False
        Me.ComboBox1.Id = "947e0672-8af8-42bb-8c1f-d08de10591e8"
        Me.ComboBox1.Name = "ComboBox1"
        '
        'RibbonGroupReportEdit
        '
        Me.RibbonGroupReportEdit.CommandName = "RibbonGroupReportEdit"
        Me.RibbonGroupReportEdit.Controls.Add(Me.ToggleButton24)
        Me.RibbonGroupReportEdit.Controls.Add(Me.ToggleButton25)
        Me.RibbonGroupReportEdit.Controls.Add(Me.ToggleButton28)
        Me.RibbonGroupReportEdit.Controls.Add(Me.ToggleButton26)
        Me.RibbonGroupReportEdit.Controls.Add(Me.ToggleButton27)
        Me.RibbonGroupReportEdit.DialogLauncherButtonVisible = False
        Me.RibbonGroupReportEdit.Name = "RibbonGroupReportEdit"
        '
        'ToggleButton24
        '
        Me.ToggleButton24.CommandName = "ReportHeader"
        Me.ToggleButton24.Id = "8f32d1b1-74e4-4ba8-8051-55c6b2354cba"
        Me.ToggleButton24.Name = "ToggleButton24"
        '
        'ToggleButton25
        '
        Me.ToggleButton25.CommandName = "ReportPageHeader"
        Me.ToggleButton25.Id = "950379da-23af-49da-995a-c96c2c898c04"
        Me.ToggleButton25.Name = "ToggleButton25"
        '
        'ToggleButton28
        '
        Me.ToggleButton28.CommandName = "ReportWBSBottom"
        Me.ToggleButton28.Id = "2aa1625d-4681-44d4-ae08-ce7b9949e2fc"
        Me.ToggleButton28.Name = "ToggleButton28"
        '
        'ToggleButton26
        '
        Me.ToggleButton26.CommandName = "ReportOptionPage"
        Me.ToggleButton26.Id = "3d7886ee-8676-4cc1-a904-35fc98981d3c"
        Me.ToggleButton26.Name = "ToggleButton26"
        '
        'ToggleButton27
        '
        Me.ToggleButton27.CommandName = "ReportFooter"
        Me.ToggleButton27.Id = "479450a7-f6be-40c7-b964-5533b0e589a0"
        Me.ToggleButton27.Name = "ToggleButton27"
        '
        'RibbonGroupReportLanguage
        '
        Me.RibbonGroupReportLanguage.CommandName = "RibbonGroupReportLanguage"
        Me.RibbonGroupReportLanguage.Controls.Add(Me.Button79)
        Me.RibbonGroupReportLanguage.Controls.Add(Me.Button80)
        Me.RibbonGroupReportLanguage.DialogLauncherButtonVisible = False
        Me.RibbonGroupReportLanguage.Name = "RibbonGroupReportLanguage"
        '
        'Button79
        '
        Me.Button79.CommandName = "ReportSetLanguage"
        Me.Button79.Id = "d8457438-b15d-4690-ba4f-aa924e2246ba"
        Me.Button79.Name = "Button79"
        '
        'Button80
        '
        Me.Button80.CommandName = "ReportAmountsInWords"
        Me.Button80.Id = "9409a6e7-ca02-4ccc-8196-1b97bf6a590b"
        Me.Button80.Name = "Button80"
        '
        'RibbonGroupMultiReport
        '
        Me.RibbonGroupMultiReport.CommandName = "RibbonGroupMultiReport"
        Me.RibbonGroupMultiReport.Controls.Add(Me.ButtonMultiSettings)
        Me.RibbonGroupMultiReport.Controls.Add(Me.Label14)
        Me.RibbonGroupMultiReport.Controls.Add(Me.ComboReportPart)
        Me.RibbonGroupMultiReport.DialogLauncherButtonVisible = False
        Me.RibbonGroupMultiReport.Name = "RibbonGroupMultiReport"
        '
        'ButtonMultiSettings
        '
        Me.ButtonMultiSettings.CommandName = "MultiReportSettings"
        Me.ButtonMultiSettings.Id = "0448858d-2a1e-4240-8a23-544b904d09c3"
        Me.ButtonMultiSettings.Name = "ButtonMultiSettings"
        '
        'Label14
        '
        Me.Label14.Name = "Label14"
        '
        'ComboReportPart
        '
        Me.ComboReportPart.CommandName = "ReportPart"
        Me.ComboReportPart.FormattingEnabled = False
        Me.ComboReportPart.Id = "398b4b03-3ba2-4c04-aaed-f39f57784e95"
        Me.ComboReportPart.Name = "ComboReportPart"
        '
        'ContextualTabDatabase
        '
        Me.ContextualTabDatabase.TabPages.AddRange(New Elegant.Ui.RibbonTabPage() {Me.RibbonTabPage1})
        '
        'RibbonTabPage1
        '
        Me.RibbonTabPage1.Controls.Add(Me.RibbonGroupManageArticles)
        Me.RibbonTabPage1.Controls.Add(Me.RibbonGroupManageSets)
        Me.RibbonTabPage1.Controls.Add(Me.RibbonGroupDbaseAutomation)
        Me.RibbonTabPage1.Controls.Add(Me.RibbonGroupCheckAndOptimize)
        Me.RibbonTabPage1.Controls.Add(Me.RibbonGroupDbaseExport)
        Me.RibbonTabPage1.Controls.Add(Me.RibbonGroupTest)
        Me.RibbonTabPage1.KeyTip = "T"
        Me.RibbonTabPage1.Name = "RibbonTabPage1"
        '
        'RibbonGroupManageArticles
        '
        Me.RibbonGroupManageArticles.CommandName = "RibbonGroupManageArticles"
        Me.RibbonGroupManageArticles.Controls.Add(Me.DropDownArticles)
        Me.RibbonGroupManageArticles.Controls.Add(Me.ButtonOpenSource)
        Me.RibbonGroupManageArticles.Controls.Add(Me.ButtonInstertNewArticle)
        Me.RibbonGroupManageArticles.Controls.Add(Me.ButtonSeekArticle)
        Me.RibbonGroupManageArticles.DialogLauncherButtonEnabled = False
        Me.RibbonGroupManageArticles.DialogLauncherButtonVisible = False
        Me.RibbonGroupManageArticles.Name = "RibbonGroupManageArticles"
        '
        'DropDownArticles
        '
        Me.DropDownArticles.CommandName = "DropDownArticles"
        Me.DropDownArticles.Id = "1a4b972f-25f7-4805-9614-c44098b24255"
        Me.DropDownArticles.Name = "DropDownArticles"
        Me.DropDownArticles.Popup = Me.PopupMenu31
        '
        'PopupMenu31
        '
        Me.PopupMenu31.Items.AddRange(New Elegant.Ui.Control() {Me.Separator78, Me.ButtonSeekArticles2, Me.Separator79, Me.ButtonInsertNewArticle2, Me.ButtonCloneSelectedArticle, Me.ButtonDeleteSelectedArticle, Me.ButtonInsertVirtualArticle, Me.ButtonOpenArticleSource2, Me.ButtonAddFields})
        '
        'Separator78
        '
        Me.Separator78.Id = "7f73a0d4-62ac-4c47-b242-1e83fe4606f1"
        Me.Separator78.Name = "Separator78"
        '
        'ButtonSeekArticles2
        '
        Me.ButtonSeekArticles2.CommandName = "SeekArticle"
        Me.ButtonSeekArticles2.Id = "3a55ad4e-a5a5-4809-9d54-93e2ebe95804"
        Me.ButtonSeekArticles2.Name = "ButtonSeekArticles2"
        '
        'Separator79
        '
        Me.Separator79.Id = "2294b1f6-1a86-439b-a671-0a219e062a0c"
        Me.Separator79.Name = "Separator79"
        '
        'ButtonInsertNewArticle2
        '
        Me.ButtonInsertNewArticle2.CommandName = "InsertNewArticle"
        Me.ButtonInsertNewArticle2.Id = "e00743e2-9dc8-4b78-a5c7-625aeee48d91"
        Me.ButtonInsertNewArticle2.Name = "ButtonInsertNewArticle2"
        '
        'ButtonCloneSelectedArticle
        '
        Me.ButtonCloneSelectedArticle.CommandName = "CloneSelectedArticle"
        Me.ButtonCloneSelectedArticle.Id = "7b25b48d-7cfe-4aab-9bd3-6856608fc331"
        Me.ButtonCloneSelectedArticle.Name = "ButtonCloneSelectedArticle"
        '
        'ButtonDeleteSelectedArticle
        '
        Me.ButtonDeleteSelectedArticle.CommandName = "DeleteSelectedArticle"
        Me.ButtonDeleteSelectedArticle.Id = "ce19afa5-0ad1-4599-9b8d-0195bff9b2b0"
        Me.ButtonDeleteSelectedArticle.Name = "ButtonDeleteSelectedArticle"
        '
        'ButtonInsertVirtualArticle
        '
        Me.ButtonInsertVirtualArticle.CommandName = "InsertVirtualArticle"
        Me.ButtonInsertVirtualArticle.Id = "b6b08c33-57f0-4521-a286-d38d13bc5177"
        Me.ButtonInsertVirtualArticle.Name = "ButtonInsertVirtualArticle"
        '
        'ButtonOpenArticleSource2
        '
        Me.ButtonOpenArticleSource2.CommandName = "OpenArticleSource"
        Me.ButtonOpenArticleSource2.Id = "17318c0a-da26-401c-bf12-e19449657b18"
        Me.ButtonOpenArticleSource2.Name = "ButtonOpenArticleSource2"
        '
        'ButtonAddFields
        '
        Me.ButtonAddFields.CommandName = "AddFields"
        Me.ButtonAddFields.Id = "bd05fcd3-0dc0-4a37-a5a9-e8aa10e6af1d"
        Me.ButtonAddFields.Name = "ButtonAddFields"
        '
        'ButtonOpenSource
        '
        Me.ButtonOpenSource.CommandName = "OpenArticleSource"
        Me.ButtonOpenSource.Id = "6c8370f9-3d28-4ed5-ba59-20ec5e60ead1"
        Me.ButtonOpenSource.KeyTip = "X"
        Me.ButtonOpenSource.Name = "ButtonOpenSource"
        '
        'ButtonInstertNewArticle
        '
        Me.ButtonInstertNewArticle.CommandName = "InsertNewArticle"
        Me.ButtonInstertNewArticle.Id = "b7c6cac6-e5f8-4c5d-908c-eaf0ded90c09"
        Me.ButtonInstertNewArticle.KeyTip = "X"
        Me.ButtonInstertNewArticle.Name = "ButtonInstertNewArticle"
        '
        'ButtonSeekArticle
        '
        Me.ButtonSeekArticle.CommandName = "SeekArticle"
        Me.ButtonSeekArticle.Id = "e4f551ab-d630-4320-b4d5-2232db803371"
        Me.ButtonSeekArticle.KeyTip = "X"
        Me.ButtonSeekArticle.Name = "ButtonSeekArticle"
        '
        'RibbonGroupManageSets
        '
        Me.RibbonGroupManageSets.CommandName = "RibbonGroupManageSets"
        Me.RibbonGroupManageSets.Controls.Add(Me.DropDownSets)
        Me.RibbonGroupManageSets.Controls.Add(Me.ButtonInsertNewSet)
        Me.RibbonGroupManageSets.Controls.Add(Me.ButtonDeleteSelectedSet)
        Me.RibbonGroupManageSets.Controls.Add(Me.ButtonSeekSet)
        Me.RibbonGroupManageSets.DialogLauncherButtonEnabled = False
        Me.RibbonGroupManageSets.DialogLauncherButtonVisible = False
        Me.RibbonGroupManageSets.Name = "RibbonGroupManageSets"
        '
        'DropDownSets
        '
        Me.DropDownSets.CommandName = "DropDownSets"
        Me.DropDownSets.Id = "bbabdba2-1adf-44b0-8914-f66b3708e684"
        Me.DropDownSets.Name = "DropDownSets"
        Me.DropDownSets.Popup = Me.PopupMenu18
        '
        'PopupMenu18
        '
        Me.PopupMenu18.Items.AddRange(New Elegant.Ui.Control() {Me.Separator76, Me.ButtonSeekSet2, Me.Separator77, Me.ButtonInsertNewSet2, Me.ButtonCloneSelectedSet, Me.ButtonDeleteSelectedSet2})
        '
        'Separator76
        '
        Me.Separator76.Id = "3cc8940c-1317-4450-8504-f840de55eb4e"
        Me.Separator76.Name = "Separator76"
        '
        'ButtonSeekSet2
        '
        Me.ButtonSeekSet2.CommandName = "SeekSet"
        Me.ButtonSeekSet2.Id = "df11b6b8-35e4-469f-9fc4-c5f152b9c5f7"
        Me.ButtonSeekSet2.Name = "ButtonSeekSet2"
        '
        'Separator77
        '
        Me.Separator77.Id = "9eaf1fee-df8d-4fb6-ab5d-effef3ffc235"
        Me.Separator77.Name = "Separator77"
        '
        'ButtonInsertNewSet2
        '
        Me.ButtonInsertNewSet2.CommandName = "InsertNewSet"
        Me.ButtonInsertNewSet2.Id = "8f9aae3d-d5ec-442a-bb15-f402dcd9e6c3"
        Me.ButtonInsertNewSet2.Name = "ButtonInsertNewSet2"
        '
        'ButtonCloneSelectedSet
        '
        Me.ButtonCloneSelectedSet.CommandName = "CloneSet"
        Me.ButtonCloneSelectedSet.Id = "c74b59a1-1e13-4700-93ab-a836ad78adc5"
        Me.ButtonCloneSelectedSet.Name = "ButtonCloneSelectedSet"
        '
        'ButtonDeleteSelectedSet2
        '
        Me.ButtonDeleteSelectedSet2.CommandName = "DeleteSelectedSet"
        Me.ButtonDeleteSelectedSet2.Id = "fe896d89-313d-4b8b-9af9-5d1aae5ff378"
        Me.ButtonDeleteSelectedSet2.Name = "ButtonDeleteSelectedSet2"
        '
        'ButtonInsertNewSet
        '
        Me.ButtonInsertNewSet.CommandName = "InsertNewSet"
        Me.ButtonInsertNewSet.Id = "5d375ab2-d60d-4ef2-abec-5699c2f55f80"
        Me.ButtonInsertNewSet.KeyTip = "X"
        Me.ButtonInsertNewSet.Name = "ButtonInsertNewSet"
        '
        'ButtonDeleteSelectedSet
        '
        Me.ButtonDeleteSelectedSet.CommandName = "DeleteSelectedSet"
        Me.ButtonDeleteSelectedSet.Id = "a70dbb01-186e-411c-b6cf-577158a0e414"
        Me.ButtonDeleteSelectedSet.KeyTip = "X"
        Me.ButtonDeleteSelectedSet.Name = "ButtonDeleteSelectedSet"
        '
        'ButtonSeekSet
        '
        Me.ButtonSeekSet.CommandName = "SeekSet"
        Me.ButtonSeekSet.Id = "069a9a54-0914-443e-bd39-fca55721bf3b"
        Me.ButtonSeekSet.KeyTip = "X"
        Me.ButtonSeekSet.Name = "ButtonSeekSet"
        '
        'RibbonGroupDbaseAutomation
        '
        Me.RibbonGroupDbaseAutomation.CommandName = "RibbonGroupDbaseAutomation"
        Me.RibbonGroupDbaseAutomation.Controls.Add(Me.DropDownBehavior)
        Me.RibbonGroupDbaseAutomation.Controls.Add(Me.DropDownWorkbook)
        Me.RibbonGroupDbaseAutomation.Controls.Add(Me.DropDownDocument)
        Me.RibbonGroupDbaseAutomation.Controls.Add(Me.ButtonEditTree)
        Me.RibbonGroupDbaseAutomation.DialogLauncherButtonEnabled = False
        Me.RibbonGroupDbaseAutomation.DialogLauncherButtonVisible = False
        Me.RibbonGroupDbaseAutomation.Name = "RibbonGroupDbaseAutomation"
        '
        'DropDownBehavior
        '
        Me.DropDownBehavior.CommandName = "DropDownBehavior"
        Me.DropDownBehavior.Id = "4d7d371f-33b5-4616-8fae-36b4c8951577"
        Me.DropDownBehavior.Name = "DropDownBehavior"
        Me.DropDownBehavior.Popup = Me.PopupMenu37
        '
        'PopupMenu37
        '
        Me.PopupMenu37.Items.AddRange(New Elegant.Ui.Control() {Me.Separator73, Me.ToggleButtonIdentifyReferenceOnly, Me.ToggleButtonIdentifyAllFields, Me.Separator74, Me.ToggleButtonLockInEstimates, Me.ToggleButtonUnlockInEstimates, Me.ToggleButtonManageArticleDatabase, Me.Separator75, Me.ToggleButtonUseExternalRebates, Me.ToggleButtonQueryForeignProgram, Me.ToggleButtonCentralizedStorage, Me.btnHideLevels, Me.Separator129, Me.ToggleButtonMapNegotiation, Me.ToggleButtonMapEfficiency})
        '
        'Separator73
        '
        Me.Separator73.Id = "68912289-7cb5-4eeb-8634-0d22f43908fa"
        Me.Separator73.Name = "Separator73"
        '
        'ToggleButtonIdentifyReferenceOnly
        '
        Me.ToggleButtonIdentifyReferenceOnly.CommandName = "IdentifyReferenceOnly"
        Me.ToggleButtonIdentifyReferenceOnly.Id = "7aa8286e-36ca-4576-ae2f-fe646c916d61"
        Me.ToggleButtonIdentifyReferenceOnly.Name = "ToggleButtonIdentifyReferenceOnly"
        Me.ToggleButtonIdentifyReferenceOnly.Tag = "True"
        '
        'ToggleButtonIdentifyAllFields
        '
        Me.ToggleButtonIdentifyAllFields.CommandName = "IdentifyAllFields"
        Me.ToggleButtonIdentifyAllFields.Id = "cfcfa5e1-8dad-4827-a485-6e8385803055"
        Me.ToggleButtonIdentifyAllFields.Name = "ToggleButtonIdentifyAllFields"
        '
        'Separator74
        '
        Me.Separator74.Id = "577b7217-5c81-4e7e-a8e1-c3a232ee773f"
        Me.Separator74.Name = "Separator74"
        '
        'ToggleButtonLockInEstimates
        '
        Me.ToggleButtonLockInEstimates.CommandName = "LockInEstimates"
        Me.ToggleButtonLockInEstimates.Id = "a2397ea2-36eb-45ae-9066-8790684a455d"
        Me.ToggleButtonLockInEstimates.Name = "ToggleButtonLockInEstimates"
        '
        'ToggleButtonUnlockInEstimates
        '
        Me.ToggleButtonUnlockInEstimates.CommandName = "UnLockInEstimates"
        Me.ToggleButtonUnlockInEstimates.Id = "57304df9-9475-4ef8-a991-2b6a58d898a3"
        Me.ToggleButtonUnlockInEstimates.Name = "ToggleButtonUnlockInEstimates"
        '
        'ToggleButtonManageArticleDatabase
        '
        Me.ToggleButtonManageArticleDatabase.CommandName = "ManageArticleDatabase"
        Me.ToggleButtonManageArticleDatabase.Id = "91f78d75-d0b5-4e38-91a7-e000b3591eb9"
        Me.ToggleButtonManageArticleDatabase.Name = "ToggleButtonManageArticleDatabase"
        '
        'Separator75
        '
        Me.Separator75.Id = "9aa4c36a-f950-4f74-b9ef-663cff65ff61"
        Me.Separator75.Name = "Separator75"
        '
        'ToggleButtonUseExternalRebates
        '
        Me.ToggleButtonUseExternalRebates.CommandName = "UseExternalRebates"
        Me.ToggleButtonUseExternalRebates.Id = "fb3a6f60-f002-4084-89ed-e6c37f4f4799"
        Me.ToggleButtonUseExternalRebates.Name = "ToggleButtonUseExternalRebates"
        '
        'ToggleButtonQueryForeignProgram
        '
        Me.ToggleButtonQueryForeignProgram.CommandName = "QueryForeignProgram"
        Me.ToggleButtonQueryForeignProgram.Id = "fbf0279c-df5b-4f29-882d-0e616a7fb35a"
        Me.ToggleButtonQueryForeignProgram.Name = "ToggleButtonQueryForeignProgram"
        '
        'ToggleButtonCentralizedStorage
        '
        Me.ToggleButtonCentralizedStorage.CommandName = "CentralizedStorage"
        Me.ToggleButtonCentralizedStorage.Id = "b33f636f-1ff4-4e1c-b8eb-d0b33cf1c395"
        Me.ToggleButtonCentralizedStorage.Name = "ToggleButtonCentralizedStorage"
        '
        'btnHideLevels
        '
        Me.btnHideLevels.CommandName = "HideLevels"
        Me.btnHideLevels.Id = "93d67ab8-8268-4bce-9d35-fe629f6370eb"
        Me.btnHideLevels.Name = "btnHideLevels"
        '
        'DropDownWorkbook
        '
        Me.DropDownWorkbook.CommandName = "DropDownWorkbook"
        Me.DropDownWorkbook.Id = "0a63306c-cc3e-43c2-b5d4-629478b98f4f"
        Me.DropDownWorkbook.Name = "DropDownWorkbook"
        Me.DropDownWorkbook.Popup = Me.PopupMenu32
        '
        'PopupMenu32
        '
        Me.PopupMenu32.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonInsertWorkbook, Me.ButtonInsertBlankWorkbook, Me.ButtonRemoveWorkbook, Me.ButtonEditWBKunderExcel})
        '
        'ButtonInsertWorkbook
        '
        Me.ButtonInsertWorkbook.CommandName = "InsertWorkbook"
        Me.ButtonInsertWorkbook.Id = "929b0658-3a5e-4f94-b045-03cde3445b08"
        Me.ButtonInsertWorkbook.Name = "ButtonInsertWorkbook"
        '
        'ButtonInsertBlankWorkbook
        '
        Me.ButtonInsertBlankWorkbook.CommandName = "InsertBlankWorkbook"
        Me.ButtonInsertBlankWorkbook.Id = "24193bb8-a137-4272-84f0-ab80a34fab3d"
        Me.ButtonInsertBlankWorkbook.Name = "ButtonInsertBlankWorkbook"
        '
        'ButtonRemoveWorkbook
        '
        Me.ButtonRemoveWorkbook.CommandName = "RemoveWorkbook"
        Me.ButtonRemoveWorkbook.Id = "7a9e9695-9e0c-4be4-9350-5540e43bb840"
        Me.ButtonRemoveWorkbook.Name = "ButtonRemoveWorkbook"
        '
        'ButtonEditWBKunderExcel
        '
        Me.ButtonEditWBKunderExcel.CommandName = "EditWBKunderExcel"
        Me.ButtonEditWBKunderExcel.Id = "2ca78ca0-17a9-4012-859e-bc75cf7fe142"
        Me.ButtonEditWBKunderExcel.Name = "ButtonEditWBKunderExcel"
        '
        'DropDownDocument
        '
        Me.DropDownDocument.CommandName = "DropDownDocument"
        Me.DropDownDocument.Id = "43220704-d339-482c-932a-a43d9c1e4138"
        Me.DropDownDocument.Name = "DropDownDocument"
        Me.DropDownDocument.Popup = Me.PopupMenu33
        '
        'PopupMenu33
        '
        Me.PopupMenu33.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonInsertDocument, Me.ButtonInsertBlankDocument, Me.ButtonRemoveDocument, Me.ButtonEditDocumentUnderWord})
        '
        'ButtonInsertDocument
        '
        Me.ButtonInsertDocument.CommandName = "InsertDocument"
        Me.ButtonInsertDocument.Id = "224aefcf-7179-408d-940e-008a45ff04b1"
        Me.ButtonInsertDocument.Name = "ButtonInsertDocument"
        '
        'ButtonInsertBlankDocument
        '
        Me.ButtonInsertBlankDocument.CommandName = "InsertBlankDocument"
        Me.ButtonInsertBlankDocument.Id = "49b8cb94-58bb-4a25-b44a-c319bd4be801"
        Me.ButtonInsertBlankDocument.Name = "ButtonInsertBlankDocument"
        '
        'ButtonRemoveDocument
        '
        Me.ButtonRemoveDocument.CommandName = "RemoveDocument"
        Me.ButtonRemoveDocument.Id = "0cde107d-4c32-473f-b692-0407065350e4"
        Me.ButtonRemoveDocument.Name = "ButtonRemoveDocument"
        '
        'ButtonEditDocumentUnderWord
        '
        Me.ButtonEditDocumentUnderWord.CommandName = "EditDocumentUnderWord"
        Me.ButtonEditDocumentUnderWord.Id = "7a23002e-b1e9-43d7-b370-7e3ff73197a0"
        Me.ButtonEditDocumentUnderWord.Name = "ButtonEditDocumentUnderWord"
        '
        'ButtonEditTree
        '
        Me.ButtonEditTree.CommandName = "EditTree"
        Me.ButtonEditTree.Id = "df6cb56d-fdd7-47d7-87ac-7fc1921a1b6b"
        Me.ButtonEditTree.Name = "ButtonEditTree"
        '
        'RibbonGroupCheckAndOptimize
        '
        Me.RibbonGroupCheckAndOptimize.CommandName = "RibbonGroupCheckAndOptimize"
        Me.RibbonGroupCheckAndOptimize.Controls.Add(Me.DropDownReplace)
        Me.RibbonGroupCheckAndOptimize.Controls.Add(Me.DropDownIntegrity)
        Me.RibbonGroupCheckAndOptimize.Controls.Add(Me.ButtonOptimize)
        Me.RibbonGroupCheckAndOptimize.DialogLauncherButtonEnabled = False
        Me.RibbonGroupCheckAndOptimize.DialogLauncherButtonVisible = False
        Me.RibbonGroupCheckAndOptimize.Name = "RibbonGroupCheckAndOptimize"
        '
        'DropDownReplace
        '
        Me.DropDownReplace.CommandName = "DropDownReplace"
        Me.DropDownReplace.Id = "7128a915-6f2e-4e40-acf7-59eda015d7fd"
        Me.DropDownReplace.Name = "DropDownReplace"
        Me.DropDownReplace.Popup = Me.PopupMenu34
        '
        'PopupMenu34
        '
        Me.PopupMenu34.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonUpdateAllMatchingArticles, Me.ButtonReplaceAField})
        '
        'ButtonUpdateAllMatchingArticles
        '
        Me.ButtonUpdateAllMatchingArticles.CommandName = "UpdateAllMatchingArticles"
        Me.ButtonUpdateAllMatchingArticles.Id = "efbbc1e8-e00d-4b42-bef4-89acccc4802d"
        Me.ButtonUpdateAllMatchingArticles.Name = "ButtonUpdateAllMatchingArticles"
        '
        'ButtonReplaceAField
        '
        Me.ButtonReplaceAField.CommandName = "ReplaceAField"
        Me.ButtonReplaceAField.Id = "0fffbfc6-3ed9-4070-8e4a-bb9dc62f2eb7"
        Me.ButtonReplaceAField.Name = "ButtonReplaceAField"
        '
        'DropDownIntegrity
        '
        Me.DropDownIntegrity.CommandName = "DropDownIntegrity"
        Me.DropDownIntegrity.Id = "e692770b-2783-4fbc-870a-e6ba44e476c7"
        Me.DropDownIntegrity.Name = "DropDownIntegrity"
        Me.DropDownIntegrity.Popup = Me.PopupMenu35
        '
        'PopupMenu35
        '
        Me.PopupMenu35.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonCheckCurrentSet, Me.ButtonCheckAllSets})
        '
        'ButtonCheckCurrentSet
        '
        Me.ButtonCheckCurrentSet.CommandName = "CheckCurrentSet"
        Me.ButtonCheckCurrentSet.Id = "3a34a48d-6015-424f-9e7e-6a69f0cda5bb"
        Me.ButtonCheckCurrentSet.Name = "ButtonCheckCurrentSet"
        '
        'ButtonCheckAllSets
        '
        Me.ButtonCheckAllSets.CommandName = "CheckAllSets"
        Me.ButtonCheckAllSets.Id = "8b6c42ab-6bf0-490f-909a-27b831494549"
        Me.ButtonCheckAllSets.Name = "ButtonCheckAllSets"
        '
        'ButtonOptimize
        '
        Me.ButtonOptimize.CommandName = "Optimize"
        Me.ButtonOptimize.Id = "5b723bce-e31b-4e3f-b347-99a8db97c654"
        Me.ButtonOptimize.Name = "ButtonOptimize"
        '
        'RibbonGroupDbaseExport
        '
        Me.RibbonGroupDbaseExport.CommandName = "RibbonGroupDbaseExport"
        Me.RibbonGroupDbaseExport.Controls.Add(Me.DropDownExcel2)
        Me.RibbonGroupDbaseExport.Controls.Add(Me.DropDownWord2)
        Me.RibbonGroupDbaseExport.DialogLauncherButtonEnabled = False
        Me.RibbonGroupDbaseExport.DialogLauncherButtonVisible = False
        Me.RibbonGroupDbaseExport.Name = "RibbonGroupDbaseExport"
        '
        'DropDownExcel2
        '
        Me.DropDownExcel2.CommandName = "DropDownExcel2"
        Me.DropDownExcel2.Id = "71b68fc6-4e2f-43aa-994b-08aa4fca9d1d"
        Me.DropDownExcel2.Name = "DropDownExcel2"
        Me.DropDownExcel2.Popup = Me.PopupMenu36
        '
        'PopupMenu36
        '
        Me.PopupMenu36.Items.AddRange(New Elegant.Ui.Control() {Me.Separator72, Me.ButtonExportAccordingToFilter, Me.Separator71, Me.ButtonExportWorkbookToExcel})
        '
        'Separator72
        '
        Me.Separator72.Id = "8316a525-496c-4cf9-b235-6d9bd11d7261"
        Me.Separator72.Name = "Separator72"
        '
        'ButtonExportAccordingToFilter
        '
        Me.ButtonExportAccordingToFilter.CommandName = "ExportAccordingToFilter"
        Me.ButtonExportAccordingToFilter.Id = "83a4e16e-35e5-4439-ba65-cc476fa834c1"
        Me.ButtonExportAccordingToFilter.Name = "ButtonExportAccordingToFilter"
        '
        'Separator71
        '
        Me.Separator71.Id = "c3501f35-8a3d-4bb7-b9fe-b98331da3335"
        Me.Separator71.Name = "Separator71"
        '
        'ButtonExportWorkbookToExcel
        '
        Me.ButtonExportWorkbookToExcel.CommandName = "ExportWorkbookToExcel"
        Me.ButtonExportWorkbookToExcel.Id = "25d8632c-4f5f-4b07-949a-2bbd208f4ef8"
        Me.ButtonExportWorkbookToExcel.Name = "ButtonExportWorkbookToExcel"
        '
        'DropDownWord2
        '
        Me.DropDownWord2.CommandName = "DropDownWord2"
        Me.DropDownWord2.Id = "e283c08e-fba2-410e-a2f7-9d055a40904c"
        Me.DropDownWord2.Name = "DropDownWord2"
        Me.DropDownWord2.Popup = Me.PopupMenu38
        '
        'PopupMenu38
        '
        Me.PopupMenu38.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonExportDocumentToWord})
        '
        'ButtonExportDocumentToWord
        '
        Me.ButtonExportDocumentToWord.CommandName = "ExportDocumentToWord"
        Me.ButtonExportDocumentToWord.Id = "45886bc8-dabe-4f4e-9aa2-a2b3ec5e87cd"
        Me.ButtonExportDocumentToWord.Name = "ButtonExportDocumentToWord"
        '
        'RibbonGroupTest
        '
        Me.RibbonGroupTest.CommandName = "RibbonGroupTest"
        Me.RibbonGroupTest.Controls.Add(Me.ToggleButtonTest)
        Me.RibbonGroupTest.DialogLauncherButtonEnabled = False
        Me.RibbonGroupTest.DialogLauncherButtonVisible = False
        Me.RibbonGroupTest.Name = "RibbonGroupTest"
        '
        'ToggleButtonTest
        '
        Me.ToggleButtonTest.CommandName = "Test"
        Me.ToggleButtonTest.Id = "c612e099-1ce6-4fa7-8a23-a221299d7be1"
        Me.ToggleButtonTest.Name = "ToggleButtonTest"
        Me.ToggleButtonTest.Pressed = True
        '
        'ContextualTabCashData
        '
        Me.ContextualTabCashData.TabPages.AddRange(New Elegant.Ui.RibbonTabPage() {Me.TabPageCash})
        '
        'TabPageCash
        '
        Me.TabPageCash.Controls.Add(Me.RibbonGroup3)
        Me.TabPageCash.Controls.Add(Me.Level)
        Me.TabPageCash.Controls.Add(Me.RibbonGroupSpreading)
        Me.TabPageCash.Controls.Add(Me.RibbonGroupDistributionCurve)
        Me.TabPageCash.Controls.Add(Me.RibbonGroup4)
        Me.TabPageCash.KeyTip = "E"
        Me.TabPageCash.Name = "TabPageCash"
        '
        'RibbonGroup3
        '
        Me.RibbonGroup3.Controls.Add(Me.ButtonInsertSheet2)
        Me.RibbonGroup3.Controls.Add(Me.ButtonMoveSheet2)
        Me.RibbonGroup3.Controls.Add(Me.ButtonRenameSheet2)
        Me.RibbonGroup3.Controls.Add(Me.ButtonDeleteSheet2)
        Me.RibbonGroup3.DialogLauncherButtonEnabled = False
        Me.RibbonGroup3.DialogLauncherButtonVisible = False
        Me.RibbonGroup3.Name = "RibbonGroup3"
        '
        'ButtonInsertSheet2
        '
        Me.ButtonInsertSheet2.CommandName = "InsertSheet"
        Me.ButtonInsertSheet2.Id = "5a3fad0d-5cde-450b-919a-28006bd97758"
        Me.ButtonInsertSheet2.Name = "ButtonInsertSheet2"
        '
        'ButtonMoveSheet2
        '
        Me.ButtonMoveSheet2.CommandName = "MoveSheet"
        Me.ButtonMoveSheet2.Id = "358d2389-6a76-4af3-81a2-d89e2ebd213e"
        Me.ButtonMoveSheet2.Name = "ButtonMoveSheet2"
        '
        'ButtonRenameSheet2
        '
        Me.ButtonRenameSheet2.CommandName = "RenameSheet"
        Me.ButtonRenameSheet2.Id = "215af164-45dc-4d36-8e70-5ccb9b349b35"
        Me.ButtonRenameSheet2.Name = "ButtonRenameSheet2"
        '
        'ButtonDeleteSheet2
        '
        Me.ButtonDeleteSheet2.CommandName = "DeleteSheet"
        Me.ButtonDeleteSheet2.Id = "986eabb3-3bfe-4ddf-a2ec-0043af40be6d"
        Me.ButtonDeleteSheet2.Name = "ButtonDeleteSheet2"
        '
        'Level
        '
        Me.Level.Controls.Add(Me.ButtonInsertParent2)
        Me.Level.Controls.Add(Me.ButtonDeleteParent2)
        Me.Level.Controls.Add(Me.ButtonArrangeItems)
        Me.Level.DialogLauncherButtonEnabled = False
        Me.Level.DialogLauncherButtonVisible = False
        Me.Level.Name = "Level"
        '
        'ButtonInsertParent2
        '
        Me.ButtonInsertParent2.CommandName = "InsertParent"
        Me.ButtonInsertParent2.Id = "08945e61-c80e-45e2-bf35-ecbb2543af09"
        Me.ButtonInsertParent2.Name = "ButtonInsertParent2"
        '
        'ButtonDeleteParent2
        '
        Me.ButtonDeleteParent2.CommandName = "DeleteParent"
        Me.ButtonDeleteParent2.Id = "a7dbccdc-7922-4fa1-9f51-6729f602ca27"
        Me.ButtonDeleteParent2.Name = "ButtonDeleteParent2"
        '
        'ButtonArrangeItems
        '
        Me.ButtonArrangeItems.CommandName = "ArrangeItems"
        Me.ButtonArrangeItems.Id = "7b1e0855-3591-4bb0-ab7d-0ef5e725c7d3"
        Me.ButtonArrangeItems.Name = "ButtonArrangeItems"
        '
        'RibbonGroupSpreading
        '
        Me.RibbonGroupSpreading.CommandName = "SpreadingOfAmounts"
        Me.RibbonGroupSpreading.Controls.Add(Me.ToggleButtonManual)
        Me.RibbonGroupSpreading.Controls.Add(Me.ToggleButtonManualAided)
        Me.RibbonGroupSpreading.Controls.Add(Me.Separator108)
        Me.RibbonGroupSpreading.Controls.Add(Me.ToggleButtonPropagateFormula)
        Me.RibbonGroupSpreading.Controls.Add(Me.ToggleButtonWithCurve)
        Me.RibbonGroupSpreading.DialogLauncherButtonEnabled = False
        Me.RibbonGroupSpreading.DialogLauncherButtonVisible = False
        Me.RibbonGroupSpreading.Name = "RibbonGroupSpreading"
        '
        'ToggleButtonManual
        '
        Me.ToggleButtonManual.CommandName = "Manual"
        Me.ToggleButtonManual.Id = "a09b52f2-0a08-41ca-8361-c27c41c49acf"
        Me.ToggleButtonManual.KeyTip = "CA"
        Me.ToggleButtonManual.Name = "ToggleButtonManual"
        '
        'ToggleButtonManualAided
        '
        Me.ToggleButtonManualAided.CommandName = "ManualAided"
        Me.ToggleButtonManualAided.Id = "5db30362-38de-4e3d-a858-c4a0bfa9cf7c"
        Me.ToggleButtonManualAided.KeyTip = "CA"
        Me.ToggleButtonManualAided.Name = "ToggleButtonManualAided"
        '
        'Separator108
        '
        Me.Separator108.Id = "dc4daf0f-e696-4c74-bc87-1a665a7e9c16"
        Me.Separator108.Name = "Separator108"
        '
        'ToggleButtonPropagateFormula
        '
        Me.ToggleButtonPropagateFormula.CommandName = "PropagateFormula"
        Me.ToggleButtonPropagateFormula.Id = "f4b1ff20-d9be-4184-9f2a-8c039d70c8c3"
        Me.ToggleButtonPropagateFormula.KeyTip = "CA"
        Me.ToggleButtonPropagateFormula.Name = "ToggleButtonPropagateFormula"
        '
        'ToggleButtonWithCurve
        '
        Me.ToggleButtonWithCurve.CommandName = "AutomaticWithCurve"
        Me.ToggleButtonWithCurve.Id = "169c3521-87de-4d0d-8629-f3c40cfa5853"
        Me.ToggleButtonWithCurve.KeyTip = "CA"
        Me.ToggleButtonWithCurve.Name = "ToggleButtonWithCurve"
        '
        'RibbonGroupDistributionCurve
        '
        Me.RibbonGroupDistributionCurve.CommandName = "SetDistributionCurve"
        Me.RibbonGroupDistributionCurve.Controls.Add(Me.ButtonSetCurve)
        Me.RibbonGroupDistributionCurve.Controls.Add(Me.Separator109)
        Me.RibbonGroupDistributionCurve.Controls.Add(Me.ButtonRemoveCurve)
        Me.RibbonGroupDistributionCurve.Controls.Add(Me.Label4)
        Me.RibbonGroupDistributionCurve.Controls.Add(Me.ComboBoxSelectCurve)
        Me.RibbonGroupDistributionCurve.Controls.Add(Me.PictureBoxCurve)
        Me.RibbonGroupDistributionCurve.DialogLauncherButtonCommandName = "SetCurve"
        Me.RibbonGroupDistributionCurve.Name = "RibbonGroupDistributionCurve"
        '
        'ButtonSetCurve
        '
        Me.ButtonSetCurve.CommandName = "SetCurve"
        Me.ButtonSetCurve.Id = "461769aa-84e7-4b1e-a667-1313e72ecea9"
        Me.ButtonSetCurve.Name = "ButtonSetCurve"
        '
        'Separator109
        '
        Me.Separator109.Id = "44c80298-5865-446e-8b8d-1c4b56d1c60d"
        Me.Separator109.Name = "Separator109"
        '
        'ButtonRemoveCurve
        '
        Me.ButtonRemoveCurve.CommandName = "RemoveCurve"
        Me.ButtonRemoveCurve.Id = "66c11435-3909-4c3b-af7c-d371e4759f4b"
        Me.ButtonRemoveCurve.KeyTip = "CA"
        Me.ButtonRemoveCurve.Name = "ButtonRemoveCurve"
        '
        'Label4
        '
        Me.Label4.CommandName = "LabelSelectCurve"
        Me.Label4.Name = "Label4"
        '
        'ComboBoxSelectCurve
        '
        Me.ComboBoxSelectCurve.CommandName = "SelectCurve"
        Me.ComboBoxSelectCurve.FormattingEnabled = False
        Me.ComboBoxSelectCurve.Id = "b991c1b3-47f1-4ba6-829e-f173eb50ece8"
        Me.ComboBoxSelectCurve.KeyTip = "CA"
        Me.ComboBoxSelectCurve.Name = "ComboBoxSelectCurve"
        '
        'PictureBoxCurve
        '
        Me.PictureBoxCurve.CommandName = "ShowCurve"
        Me.PictureBoxCurve.Name = "PictureBoxCurve"
        '
        'RibbonGroup4
        '
        Me.RibbonGroup4.Controls.Add(Me.ButtonCashFlowCurve)
        Me.RibbonGroup4.DialogLauncherButtonEnabled = False
        Me.RibbonGroup4.DialogLauncherButtonVisible = False
        Me.RibbonGroup4.Name = "RibbonGroup4"
        '
        'ButtonCashFlowCurve
        '
        Me.ButtonCashFlowCurve.CommandName = "CashFlowCurve"
        Me.ButtonCashFlowCurve.Id = "b0f23e30-c6ea-4fa6-817a-4b943615fdfd"
        Me.ButtonCashFlowCurve.Name = "ButtonCashFlowCurve"
        '
        'AutomationTab
        '
        Me.AutomationTab.Controls.Add(Me.RibbonGroupLinks)
        Me.AutomationTab.Controls.Add(Me.RibbonGroupMacros)
        Me.AutomationTab.Controls.Add(Me.RibbonGroupCollaboration)
        Me.AutomationTab.Controls.Add(Me.RibbonGroupAutoDatabases)
        Me.AutomationTab.Controls.Add(Me.RibbonGroupFormulas)
        Me.AutomationTab.Controls.Add(Me.RibbonGroupUserMacro)
        Me.AutomationTab.KeyTip = "A"
        Me.AutomationTab.Name = "AutomationTab"
        '
        'RibbonGroupLinks
        '
        Me.RibbonGroupLinks.CommandName = "RibbonGroupLinks"
        Me.RibbonGroupLinks.Controls.Add(Me.DropDownLinks)
        Me.RibbonGroupLinks.Controls.Add(Me.ButtonCreateStandardLink)
        Me.RibbonGroupLinks.Controls.Add(Me.ButtonCreateOptionalLink)
        Me.RibbonGroupLinks.Controls.Add(Me.ButtonDeleteLink)
        Me.RibbonGroupLinks.DialogLauncherButtonEnabled = False
        Me.RibbonGroupLinks.DialogLauncherButtonVisible = False
        Me.RibbonGroupLinks.Name = "RibbonGroupLinks"
        '
        'DropDownLinks
        '
        Me.DropDownLinks.CommandName = "DropDownLinks"
        Me.DropDownLinks.Id = "1edcef32-a180-447e-8511-a8e615593b03"
        Me.DropDownLinks.KeyTip = "FD"
        Me.DropDownLinks.Name = "DropDownLinks"
        Me.DropDownLinks.Popup = Me.PopupMenuLinks
        '
        'PopupMenuLinks
        '
        Me.PopupMenuLinks.Items.AddRange(New Elegant.Ui.Control() {Me.Separator43, Me.ButtonAutoCreateLinks, Me.ButtonRemoveAllLinks, Me.ToggleAssignParent, Me.ButtonDisplayLinks})
        '
        'Separator43
        '
        Me.Separator43.Id = "adfc84cf-f87e-40b7-8cdc-6bf7cb3d2ba8"
        Me.Separator43.Name = "Separator43"
        '
        'ButtonAutoCreateLinks
        '
        Me.ButtonAutoCreateLinks.CommandName = "AutoCreateLinks"
        Me.ButtonAutoCreateLinks.Id = "8bfa9739-6bc7-4061-877b-64d32403c5f4"
        Me.ButtonAutoCreateLinks.Name = "ButtonAutoCreateLinks"
        '
        'ButtonRemoveAllLinks
        '
        Me.ButtonRemoveAllLinks.CommandName = "RemoveAllLinks"
        Me.ButtonRemoveAllLinks.Id = "76706e39-10a4-4857-88e8-296a98f52171"
        Me.ButtonRemoveAllLinks.Name = "ButtonRemoveAllLinks"
        '
        'ToggleAssignParent
        '
        Me.ToggleAssignParent.CommandName = "AssignParent"
        Me.ToggleAssignParent.Id = "dbca2cba-1e49-4887-aec0-64b80a12ba28"
        Me.ToggleAssignParent.Name = "ToggleAssignParent"
        '
        'ButtonDisplayLinks
        '
        Me.ButtonDisplayLinks.CommandName = "DisplayLinks"
        Me.ButtonDisplayLinks.Id = "4815bb74-279b-46dd-8db9-cc91450fedd9"
        Me.ButtonDisplayLinks.Name = "ButtonDisplayLinks"
        '
        'ButtonCreateStandardLink
        '
        Me.ButtonCreateStandardLink.CommandName = "CreateStandardLink"
        Me.ButtonCreateStandardLink.Id = "62bb8050-a139-45dd-bbc0-0588c34a650f"
        Me.ButtonCreateStandardLink.KeyTip = "X"
        Me.ButtonCreateStandardLink.Name = "ButtonCreateStandardLink"
        '
        'ButtonCreateOptionalLink
        '
        Me.ButtonCreateOptionalLink.CommandName = "CreateOptionalLink"
        Me.ButtonCreateOptionalLink.Id = "cefa95fe-75a8-4601-b9b9-ea8940db040b"
        Me.ButtonCreateOptionalLink.KeyTip = "X"
        Me.ButtonCreateOptionalLink.Name = "ButtonCreateOptionalLink"
        '
        'ButtonDeleteLink
        '
        Me.ButtonDeleteLink.CommandName = "DeleteLink"
        Me.ButtonDeleteLink.Id = "23f60c8a-ecf2-4d69-9d42-df39b19395df"
        Me.ButtonDeleteLink.KeyTip = "X"
        Me.ButtonDeleteLink.Name = "ButtonDeleteLink"
        '
        'RibbonGroupMacros
        '
        Me.RibbonGroupMacros.Controls.Add(Me.DropDownMacros)
        Me.RibbonGroupMacros.Controls.Add(Me.DropDownRequests)
        Me.RibbonGroupMacros.Controls.Add(Me.DropDownEventsManagement)
        Me.RibbonGroupMacros.DialogLauncherButtonVisible = False
        Me.RibbonGroupMacros.Name = "RibbonGroupMacros"
        '
        'DropDownMacros
        '
        Me.DropDownMacros.CommandName = "DropDownMacros"
        Me.DropDownMacros.Id = "59181352-3568-433d-93bf-6e87f268523f"
        Me.DropDownMacros.KeyTip = "FD"
        Me.DropDownMacros.Name = "DropDownMacros"
        Me.DropDownMacros.Popup = Me.PopupMenuMacros
        '
        'PopupMenuMacros
        '
        Me.PopupMenuMacros.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonRunMacro, Me.Separator115, Me.ButtonOpenQDVMacro, Me.ButtonEditMacro, Me.Separator122, Me.ButtonSelectFunction})
        '
        'ButtonRunMacro
        '
        Me.ButtonRunMacro.CommandName = "RunMacro"
        Me.ButtonRunMacro.Id = "4a5966db-5929-41dc-8564-96cdd880297f"
        Me.ButtonRunMacro.Name = "ButtonRunMacro"
        '
        'Separator115
        '
        Me.Separator115.Id = "65e8f3ce-b030-4649-a4b6-b92f64feaf4f"
        Me.Separator115.Name = "Separator115"
        '
        'ButtonOpenQDVMacro
        '
        Me.ButtonOpenQDVMacro.CommandName = "OpenQDVMacro"
        Me.ButtonOpenQDVMacro.Id = "3468996b-053f-4e96-a25e-4fc64d3e4f57"
        Me.ButtonOpenQDVMacro.Name = "ButtonOpenQDVMacro"
        '
        'ButtonEditMacro
        '
        Me.ButtonEditMacro.CommandName = "EditMacro"
        Me.ButtonEditMacro.Id = "2561bc74-6333-489b-aacd-acb70a63cb6f"
        Me.ButtonEditMacro.Name = "ButtonEditMacro"
        '
        'Separator122
        '
        Me.Separator122.Id = "688a9184-cac0-4873-96eb-a7cd86cce1ab"
        Me.Separator122.Name = "Separator122"
        '
        'ButtonSelectFunction
        '
        Me.ButtonSelectFunction.CommandName = "SelectFunction"
        Me.ButtonSelectFunction.Id = "61bc29b8-8c1e-413f-87a9-8b92a83fb4f2"
        Me.ButtonSelectFunction.Name = "ButtonSelectFunction"
        '
        'DropDownRequests
        '
        Me.DropDownRequests.CommandName = "DropDownRequests"
        Me.DropDownRequests.Id = "ef6871c0-2460-4996-b127-296aa0ca63f2"
        Me.DropDownRequests.KeyTip = "FD"
        Me.DropDownRequests.Name = "DropDownRequests"
        Me.DropDownRequests.Popup = Me.PopupMenu3
        '
        'PopupMenu3
        '
        Me.PopupMenu3.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonExecuteRequest, Me.Separator114, Me.ButtonRequestEditor})
        '
        'ButtonExecuteRequest
        '
        Me.ButtonExecuteRequest.CommandName = "ExecuteRequest"
        Me.ButtonExecuteRequest.Id = "36f3d01f-d429-4a80-918e-75f330157a6e"
        Me.ButtonExecuteRequest.Name = "ButtonExecuteRequest"
        '
        'Separator114
        '
        Me.Separator114.Id = "2b4b8005-2807-4869-b0c5-8f90f24aa735"
        Me.Separator114.Name = "Separator114"
        '
        'ButtonRequestEditor
        '
        Me.ButtonRequestEditor.CommandName = "RequestEditor"
        Me.ButtonRequestEditor.Id = "fb5ef00e-fbdf-470c-ab39-e36d9d6a172a"
        Me.ButtonRequestEditor.Name = "ButtonRequestEditor"
        '
        'DropDownEventsManagement
        '
        Me.DropDownEventsManagement.CommandName = "DropDownEventsManagement"
        Me.DropDownEventsManagement.Id = "6cb4cfce-0dc2-4bc6-805e-f953991baaa6"
        Me.DropDownEventsManagement.Name = "DropDownEventsManagement"
        Me.DropDownEventsManagement.Popup = Me.PopupMenuEventsManagement
        '
        'PopupMenuEventsManagement
        '
        Me.PopupMenuEventsManagement.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonOpenQDVEvents, Me.ButtonOpenEstimateEvents, Me.ButtonOpenSetDatabaseEvents})
        '
        'ButtonOpenQDVEvents
        '
        Me.ButtonOpenQDVEvents.CommandName = "OpenQDVEvents"
        Me.ButtonOpenQDVEvents.Id = "aa8aedd3-6780-441b-ae40-01661ba5c1d7"
        Me.ButtonOpenQDVEvents.Name = "ButtonOpenQDVEvents"
        '
        'ButtonOpenEstimateEvents
        '
        Me.ButtonOpenEstimateEvents.CommandName = "EventsManagement"
        Me.ButtonOpenEstimateEvents.Id = "d0182130-ecd7-4b80-8787-b596e21b9414"
        Me.ButtonOpenEstimateEvents.Name = "ButtonOpenEstimateEvents"
        '
        'ButtonOpenSetDatabaseEvents
        '
        Me.ButtonOpenSetDatabaseEvents.CommandName = "OpenSetDatabaseEvents"
        Me.ButtonOpenSetDatabaseEvents.Id = "6a5fff35-fcfd-4fbc-9d93-75e0c2cbf283"
        Me.ButtonOpenSetDatabaseEvents.Name = "ButtonOpenSetDatabaseEvents"
        '
        'RibbonGroupCollaboration
        '
        Me.RibbonGroupCollaboration.CommandName = "RibbonGroupCollaboration"
        Me.RibbonGroupCollaboration.Controls.Add(Me.DropDownSharing)
        Me.RibbonGroupCollaboration.Controls.Add(Me.DropDownScenarios)
        Me.RibbonGroupCollaboration.Controls.Add(Me.DropDownImportSettings)
        Me.RibbonGroupCollaboration.Controls.Add(Me.ButtonManagementDatabase)
        Me.RibbonGroupCollaboration.Controls.Add(Me.DropDownPartnerApplications)
        Me.RibbonGroupCollaboration.DialogLauncherButtonEnabled = False
        Me.RibbonGroupCollaboration.DialogLauncherButtonVisible = False
        Me.RibbonGroupCollaboration.Name = "RibbonGroupCollaboration"
        '
        'DropDownSharing
        '
        Me.DropDownSharing.CommandName = "DropDownSharing"
        Me.DropDownSharing.Id = "06a6d16d-6d15-4c21-ab6c-a389b486c524"
        Me.DropDownSharing.KeyTip = "FD"
        Me.DropDownSharing.Name = "DropDownSharing"
        Me.DropDownSharing.Popup = Me.PopupMenuSharing
        '
        'PopupMenuSharing
        '
        Me.PopupMenuSharing.Items.AddRange(New Elegant.Ui.Control() {Me.Separator83, Me.ButtonUserManagement, Me.Separator32, Me.ButtonShowSharing, Me.Separator31, Me.ButtonCreateFileFor, Me.ButtonCreateFileForParent, Me.ToggleUnlockFileForParent, Me.ButtonImportDataFrom})
        '
        'Separator83
        '
        Me.Separator83.Id = "8fded6db-0582-439f-9b45-2144decdf63a"
        Me.Separator83.Name = "Separator83"
        '
        'ButtonUserManagement
        '
        Me.ButtonUserManagement.CommandName = "UserManagement"
        Me.ButtonUserManagement.Id = "4937a550-41c3-4c15-a9b2-a1a0263382d0"
        Me.ButtonUserManagement.Name = "ButtonUserManagement"
        '
        'Separator32
        '
        Me.Separator32.Id = "25ea11b7-e9e2-4b3b-a2d6-ac21266e2deb"
        Me.Separator32.Name = "Separator32"
        '
        'ButtonShowSharing
        '
        Me.ButtonShowSharing.CommandName = "ShowSharingColumns"
        Me.ButtonShowSharing.Id = "9562aa89-3ff4-4821-917c-13c5e7160915"
        Me.ButtonShowSharing.Name = "ButtonShowSharing"
        '
        'Separator31
        '
        Me.Separator31.Id = "cfc59e55-ef87-4a66-a678-8d6fb19e5aa8"
        Me.Separator31.Name = "Separator31"
        '
        'ButtonCreateFileFor
        '
        Me.ButtonCreateFileFor.CommandName = "CreateFileFor"
        Me.ButtonCreateFileFor.Id = "1b739a8e-4c95-417c-b2a9-403559d22790"
        Me.ButtonCreateFileFor.Name = "ButtonCreateFileFor"
        '
        'ButtonCreateFileForParent
        '
        Me.ButtonCreateFileForParent.CommandName = "CreateFileForParent"
        Me.ButtonCreateFileForParent.Id = "f8f91ae2-dfc7-4dee-a1f7-6610af5ff226"
        Me.ButtonCreateFileForParent.Name = "ButtonCreateFileForParent"
        '
        'ToggleUnlockFileForParent
        '
        Me.ToggleUnlockFileForParent.CommandName = "UnLockFile"
        Me.ToggleUnlockFileForParent.Id = "d271bef1-4cf4-47f6-81f7-13bc6deccd7f"
        Me.ToggleUnlockFileForParent.Name = "ToggleUnlockFileForParent"
        '
        'ButtonImportDataFrom
        '
        Me.ButtonImportDataFrom.CommandName = "ImportDataFrom"
        Me.ButtonImportDataFrom.Id = "00172675-af65-447c-a986-90228c3a215c"
        Me.ButtonImportDataFrom.Name = "ButtonImportDataFrom"
        '
        'DropDownScenarios
        '
        Me.DropDownScenarios.CommandName = "DropDownScenarios"
        Me.DropDownScenarios.Id = "60022f97-7875-43ea-b6ca-db61c851bf40"
        Me.DropDownScenarios.KeyTip = "FD"
        Me.DropDownScenarios.Name = "DropDownScenarios"
        Me.DropDownScenarios.Popup = Me.PopupMenuScenario
        '
        'PopupMenuScenario
        '
        Me.PopupMenuScenario.Items.AddRange(New Elegant.Ui.Control() {Me.Separator33, Me.ButtonShowScenarioColumns, Me.Separator34, Me.ButtonCopyScenarioToQuantity, Me.ButtonCopyQuantityToScenario, Me.Separator35, Me.ButtonNewScenarioColumn, Me.ButtonDeleteScenarioColumn})
        '
        'Separator33
        '
        Me.Separator33.Id = "c65e1bf1-173f-4626-842f-a7649304795b"
        Me.Separator33.Name = "Separator33"
        '
        'ButtonShowScenarioColumns
        '
        Me.ButtonShowScenarioColumns.CommandName = "ShowScenarioColumns"
        Me.ButtonShowScenarioColumns.Id = "b0708148-bd96-4603-9949-2d370acf3240"
        Me.ButtonShowScenarioColumns.Name = "ButtonShowScenarioColumns"
        '
        'Separator34
        '
        Me.Separator34.Id = "7110d4d6-98da-4cf9-98bf-e29df83a7738"
        Me.Separator34.Name = "Separator34"
        '
        'ButtonCopyScenarioToQuantity
        '
        Me.ButtonCopyScenarioToQuantity.CommandName = "CopyScenarioToQuantity"
        Me.ButtonCopyScenarioToQuantity.Id = "12d8837a-a135-4e29-ab67-869ed55d56fa"
        Me.ButtonCopyScenarioToQuantity.Name = "ButtonCopyScenarioToQuantity"
        '
        'ButtonCopyQuantityToScenario
        '
        Me.ButtonCopyQuantityToScenario.CommandName = "CopyQuantityToScenario"
        Me.ButtonCopyQuantityToScenario.Id = "47735eb9-7ab8-4625-953c-e5c5b2efc8e8"
        Me.ButtonCopyQuantityToScenario.Name = "ButtonCopyQuantityToScenario"
        '
        'Separator35
        '
        Me.Separator35.Id = "e39a31f7-4cbd-45ad-b7ed-cc8c04a89b6f"
        Me.Separator35.Name = "Separator35"
        '
        'ButtonNewScenarioColumn
        '
        Me.ButtonNewScenarioColumn.CommandName = "NewScenarioColumn"
        Me.ButtonNewScenarioColumn.Id = "d43b5d30-70be-45f6-9c9e-02239bbac4ca"
        Me.ButtonNewScenarioColumn.Name = "ButtonNewScenarioColumn"
        '
        'ButtonDeleteScenarioColumn
        '
        Me.ButtonDeleteScenarioColumn.CommandName = "DeleteScenarioColumn"
        Me.ButtonDeleteScenarioColumn.Id = "00266604-339a-4a03-b095-0f405001a145"
        Me.ButtonDeleteScenarioColumn.Name = "ButtonDeleteScenarioColumn"
        '
        'DropDownImportSettings
        '
        Me.DropDownImportSettings.CommandName = "ImportSettings"
        Me.DropDownImportSettings.Id = "6bab6b94-2ff0-40db-a8b6-4fdc5eee8b41"
        Me.DropDownImportSettings.KeyTip = "FD"
        Me.DropDownImportSettings.Name = "DropDownImportSettings"
        '
        'ButtonManagementDatabase
        '
        Me.ButtonManagementDatabase.CommandName = "UpdateManagementDatabase"
        Me.ButtonManagementDatabase.Id = "b750ef46-bd78-4932-b9ee-58284000d444"
        Me.ButtonManagementDatabase.Name = "ButtonManagementDatabase"
        '
        'DropDownPartnerApplications
        '
        Me.DropDownPartnerApplications.CommandName = "DropDownPartnerApp"
        Me.DropDownPartnerApplications.Id = "b480498c-ac87-4998-b9ad-ed2411d2ad84"
        Me.DropDownPartnerApplications.Name = "DropDownPartnerApplications"
        Me.DropDownPartnerApplications.Popup = Me.PopupMenu42
        '
        'PopupMenu42
        '
        Me.PopupMenu42.Items.AddRange(New Elegant.Ui.Control() {Me.DropDownAutocad, Me.DropDownTopDown, Me.DropDownSchneiderElectric, Me.DropDownLegrand, Me.DropDownElecCalc})
        '
        'DropDownAutocad
        '
        Me.DropDownAutocad.CommandName = "DropDownAutoCad"
        Me.DropDownAutocad.Id = "2ad1d8fb-6d95-465c-ba7a-bc83574aa0d7"
        Me.DropDownAutocad.Name = "DropDownAutocad"
        Me.DropDownAutocad.Popup = Me.PopupMenu44
        '
        'PopupMenu44
        '
        Me.PopupMenu44.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonImportFromAutoCad, Me.ButtonSettingsAutocad})
        '
        'ButtonImportFromAutoCad
        '
        Me.ButtonImportFromAutoCad.CommandName = "ImportFromAutoCad"
        Me.ButtonImportFromAutoCad.Id = "1f2201db-dabe-4f93-9bc2-faecd8bf1e9d"
        Me.ButtonImportFromAutoCad.Name = "ButtonImportFromAutoCad"
        '
        'ButtonSettingsAutocad
        '
        Me.ButtonSettingsAutocad.CommandName = "SettingsAutoCad"
        Me.ButtonSettingsAutocad.Id = "840c2b72-dc37-4b7f-ad52-3449320b1d3b"
        Me.ButtonSettingsAutocad.Name = "ButtonSettingsAutocad"
        '
        'DropDownTopDown
        '
        Me.DropDownTopDown.CommandName = "DropDownTruePlanning"
        Me.DropDownTopDown.Id = "8af3f283-cddc-4ed3-bada-e89ccdd8235e"
        Me.DropDownTopDown.Name = "DropDownTopDown"
        Me.DropDownTopDown.Popup = Me.PopupMenu43
        '
        'PopupMenu43
        '
        Me.PopupMenu43.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonEditUnderTruePlanning, Me.Separator98, Me.ButtonExportToTruePlanning, Me.ButtonImportFromTruePlanning, Me.Separator99, Me.ButtonImplementTopDownColumns, Me.ButtonDeleteTPViewerInfo})
        '
        'ButtonEditUnderTruePlanning
        '
        Me.ButtonEditUnderTruePlanning.CommandName = "EditUnderTruePlanning"
        Me.ButtonEditUnderTruePlanning.Id = "eec211f7-6b84-4309-b6bd-c05148517532"
        Me.ButtonEditUnderTruePlanning.Name = "ButtonEditUnderTruePlanning"
        '
        'Separator98
        '
        Me.Separator98.Id = "ff7249de-e30d-47c0-82fc-2c47762a1a2f"
        Me.Separator98.Name = "Separator98"
        '
        'ButtonExportToTruePlanning
        '
        Me.ButtonExportToTruePlanning.CommandName = "ExportToTruePlanning"
        Me.ButtonExportToTruePlanning.Id = "a95f490a-512f-466b-80d4-e072f328fcdd"
        Me.ButtonExportToTruePlanning.Name = "ButtonExportToTruePlanning"
        '
        'ButtonImportFromTruePlanning
        '
        Me.ButtonImportFromTruePlanning.CommandName = "ImportFromTruePlanning"
        Me.ButtonImportFromTruePlanning.Id = "06fdf849-72ff-47a9-9fcd-c38bb2428bd5"
        Me.ButtonImportFromTruePlanning.Name = "ButtonImportFromTruePlanning"
        '
        'Separator99
        '
        Me.Separator99.Id = "45a59cac-2a8a-47e8-be24-4d320ee3c92d"
        Me.Separator99.Name = "Separator99"
        '
        'ButtonImplementTopDownColumns
        '
        Me.ButtonImplementTopDownColumns.CommandName = "ImplementTopDownColumn"
        Me.ButtonImplementTopDownColumns.Id = "55f674b9-3dd5-4570-9237-8627de1afeca"
        Me.ButtonImplementTopDownColumns.Name = "ButtonImplementTopDownColumns"
        '
        'ButtonDeleteTPViewerInfo
        '
        Me.ButtonDeleteTPViewerInfo.CommandName = "DeleteTPViewerInfo"
        Me.ButtonDeleteTPViewerInfo.Id = "5c340e58-1fb9-44ad-ac00-7cedee22077c"
        Me.ButtonDeleteTPViewerInfo.Name = "ButtonDeleteTPViewerInfo"
        '
        'DropDownSchneiderElectric
        '
        Me.DropDownSchneiderElectric.CommandName = "DropDownSchneiderElectric"
        Me.DropDownSchneiderElectric.Id = "4443494e-a519-473a-948e-ae7ad0bda44e"
        Me.DropDownSchneiderElectric.Name = "DropDownSchneiderElectric"
        Me.DropDownSchneiderElectric.Popup = Me.PopupMenu46
        '
        'PopupMenu46
        '
        Me.PopupMenu46.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonImportFromRapsodie, Me.ButtonSettingsRapsodie})
        '
        'ButtonImportFromRapsodie
        '
        Me.ButtonImportFromRapsodie.CommandName = "ImportFromRapsodie"
        Me.ButtonImportFromRapsodie.Id = "367604c4-90d9-4eeb-8439-0cd8833e2f53"
        Me.ButtonImportFromRapsodie.Name = "ButtonImportFromRapsodie"
        '
        'ButtonSettingsRapsodie
        '
        Me.ButtonSettingsRapsodie.CommandName = "SettingsRapsodie"
        Me.ButtonSettingsRapsodie.Id = "95a9c5aa-f28b-4465-9f73-18f6f5641ea4"
        Me.ButtonSettingsRapsodie.Name = "ButtonSettingsRapsodie"
        '
        'DropDownLegrand
        '
        Me.DropDownLegrand.Id = "67b76d84-3e38-47f5-8cdb-434cd92994f7"
        Me.DropDownLegrand.Name = "DropDownLegrand"
        Me.DropDownLegrand.Popup = Me.PopupMenu51
        '
        'PopupMenu51
        '
        Me.PopupMenu51.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonImportFromXLPro3, Me.ButtonSettingsXLPro3})
        '
        'ButtonImportFromXLPro3
        '
        Me.ButtonImportFromXLPro3.CommandName = "ImportFromXLPro3"
        Me.ButtonImportFromXLPro3.Id = "c3617df5-c257-4f92-9606-be090b725fce"
        Me.ButtonImportFromXLPro3.Name = "ButtonImportFromXLPro3"
        '
        'ButtonSettingsXLPro3
        '
        Me.ButtonSettingsXLPro3.CommandName = "SettingsXLPro3"
        Me.ButtonSettingsXLPro3.Id = "ccf69476-cedd-44d5-84a8-d2be401c2e92"
        Me.ButtonSettingsXLPro3.Name = "ButtonSettingsXLPro3"
        '
        'DropDownElecCalc
        '
        Me.DropDownElecCalc.Id = "f8fbf7f3-0301-4b50-b303-a9577d2d7921"
        Me.DropDownElecCalc.Name = "DropDownElecCalc"
        Me.DropDownElecCalc.Popup = Me.PopupMenu53
        '
        'PopupMenu53
        '
        Me.PopupMenu53.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonImportFromElecCalc, Me.ButtonSettingsElecCalc})
        '
        'ButtonImportFromElecCalc
        '
        Me.ButtonImportFromElecCalc.CommandName = "ImportFromElecCalc"
        Me.ButtonImportFromElecCalc.Id = "cbf73e39-6a3e-4cb4-8cfc-4d09abf76760"
        Me.ButtonImportFromElecCalc.Name = "ButtonImportFromElecCalc"
        '
        'ButtonSettingsElecCalc
        '
        Me.ButtonSettingsElecCalc.CommandName = "SettingsElecCalc"
        Me.ButtonSettingsElecCalc.Id = "e48fbc65-0472-4fd4-bc91-9d55c553097c"
        Me.ButtonSettingsElecCalc.Name = "ButtonSettingsElecCalc"
        '
        'RibbonGroupAutoDatabases
        '
        Me.RibbonGroupAutoDatabases.CommandName = "RibbonGroupAutoDatabases"
        Me.RibbonGroupAutoDatabases.Controls.Add(Me.DropDownUpdateEstimate)
        Me.RibbonGroupAutoDatabases.Controls.Add(Me.DropDownCreateDatabase)
        Me.RibbonGroupAutoDatabases.DialogLauncherButtonVisible = False
        Me.RibbonGroupAutoDatabases.Name = "RibbonGroupAutoDatabases"
        '
        'DropDownUpdateEstimate
        '
        Me.DropDownUpdateEstimate.CommandName = "DropDownUpdateEstimate"
        Me.DropDownUpdateEstimate.Id = "dbc8f51f-098b-4773-b465-728836590dc3"
        Me.DropDownUpdateEstimate.KeyTip = "FD"
        Me.DropDownUpdateEstimate.Name = "DropDownUpdateEstimate"
        Me.DropDownUpdateEstimate.Popup = Me.PopupMenu5
        '
        'PopupMenu5
        '
        Me.PopupMenu5.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonUpdateWhole, Me.ButtonUpdateRows1, Me.ButtonFastUpdateEstimate})
        '
        'ButtonUpdateWhole
        '
        Me.ButtonUpdateWhole.CommandName = "UpdateWholeEstimate"
        Me.ButtonUpdateWhole.Id = "4acaa0aa-b24e-41b3-8fe3-6772d85a98e9"
        Me.ButtonUpdateWhole.Name = "ButtonUpdateWhole"
        '
        'ButtonUpdateRows1
        '
        Me.ButtonUpdateRows1.CommandName = "UpdateRowsWhole"
        Me.ButtonUpdateRows1.Id = "75e865eb-b4a8-4c3e-a71f-f1780f3dead3"
        Me.ButtonUpdateRows1.Name = "ButtonUpdateRows1"
        '
        'ButtonFastUpdateEstimate
        '
        Me.ButtonFastUpdateEstimate.CommandName = "FastUpdateEstimate"
        Me.ButtonFastUpdateEstimate.Id = "d1f76d7c-dbd7-49f3-828b-34211cd0688a"
        Me.ButtonFastUpdateEstimate.Name = "ButtonFastUpdateEstimate"
        '
        'DropDownCreateDatabase
        '
        Me.DropDownCreateDatabase.CommandName = "DropDownCreateDatabase"
        Me.DropDownCreateDatabase.Id = "05dab2ce-aa68-414f-aa5d-c198ab57755c"
        Me.DropDownCreateDatabase.KeyTip = "FD"
        Me.DropDownCreateDatabase.Name = "DropDownCreateDatabase"
    End Sub

End Class
End Namespace

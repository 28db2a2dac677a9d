Namespace QDAPI
Partial Public Class UI

	Private Sub InitializeComponentPart5()

        DropDownOpenDatabases.CommandName = "OpenChoiceDatabases"
        DropDownOpenDatabases.Id = "e32635fd-ba61-4d91-a1e3-e6555d67fd7b"
        DropDownOpenDatabases.Name = "DropDownOpenDatabases"
        DropDownOpenDatabases.Popup = Me.PopupMenuDatabases
        PopupMenuDatabases.Items.AddRange(New Elegant.Ui.Control() {Me.Separator15, Me.ButtonOpenAllDatabase, Me.ButtonOpenFavoriteDatabase, Me.ButtonOpenSourceOfRow, Me.Separator90, Me.ButtonFavoriteDatabase, Me.ButtonSetPrefixDefinitions, Me.ButtonManagementPaths, Me.Separator17, Me.ButtonUpdateOverTheWeb, Me.ButtonSetRemoteSite, Me.Separator16, Me.ButtonOpenDiscountsList, Me.ButtonSetRebatesContext})
        Separator15.Id = "912958c4-236b-416f-8b6a-cd5d3075fc6b"
        Separator15.Name = "Separator15"
        ButtonOpenAllDatabase.CommandName = "OpenAllDatabases"
        ButtonOpenAllDatabase.Id = "f825c6c6-0c8c-40ab-9a6b-c6fa210fb162"
        ButtonOpenAllDatabase.Name = "ButtonOpenAllDatabase"
        ButtonOpenFavoriteDatabase.CommandName = "OpenFavoriteDatabase"
        ButtonOpenFavoriteDatabase.Id = "48377c7a-9821-4026-a444-787663a71e91"
        ButtonOpenFavoriteDatabase.Name = "ButtonOpenFavoriteDatabase"
        ButtonOpenSourceOfRow.CommandName = "OpenSourceOfRow"
        ButtonOpenSourceOfRow.Id = "cfc23ea5-1111-4e35-a7f0-5315e8c1ca12"
        ButtonOpenSourceOfRow.Name = "ButtonOpenSourceOfRow"
        Separator90.Id = "eb180b81-c84a-4d18-87fa-f1395bca23b3"
        Separator90.Name = "Separator90"
        ButtonFavoriteDatabase.CommandName = "FavoriteDatabases"
        ButtonFavoriteDatabase.Id = "53146e2a-1101-40d2-9a0b-ea13e3770e7f"
        ButtonFavoriteDatabase.Name = "ButtonFavoriteDatabase"
        ButtonSetPrefixDefinitions.CommandName = "SetPrefixDefinitions"
        ButtonSetPrefixDefinitions.Id = "02db714d-d9a9-453a-b34a-0ec70bc00acd"
        ButtonSetPrefixDefinitions.Name = "ButtonSetPrefixDefinitions"
        ButtonManagementPaths.CommandName = "OpenDatabasePaths"
        ButtonManagementPaths.Id = "461b1172-b83b-464e-ba3f-76439d39d186"
        ButtonManagementPaths.Name = "ButtonManagementPaths"
        Separator17.Id = "88266cc3-5797-4f25-99c1-bec574583d69"
        Separator17.Name = "Separator17"
        ButtonUpdateOverTheWeb.CommandName = "UpdateOverTheWeb"
        ButtonUpdateOverTheWeb.Id = "8896a695-1524-4063-adc5-76343229b93f"
        ButtonUpdateOverTheWeb.Name = "ButtonUpdateOverTheWeb"
        ButtonSetRemoteSite.CommandName = "SetRemoteSite"
        ButtonSetRemoteSite.Id = "8a21d2e7-a81b-4da2-b8a3-c7e7322fa33a"
        ButtonSetRemoteSite.Name = "ButtonSetRemoteSite"
        Separator16.Id = "b1ce2532-e06d-4357-ac17-b48e31db88d0"
        Separator16.Name = "Separator16"
        ButtonOpenDiscountsList.CommandName = "OpenDiscountsList"
        ButtonOpenDiscountsList.Id = "96493efe-5895-49f0-8a2b-cebdb241be15"
        ButtonOpenDiscountsList.Name = "ButtonOpenDiscountsList"
        ButtonSetRebatesContext.CommandName = "SetRebatesContext"
        ButtonSetRebatesContext.Id = "ca7a9855-e974-4639-9d65-8c08b3946064"
        ButtonSetRebatesContext.Name = "ButtonSetRebatesContext"
        ButtonRecordArticles.CommandName = "RecordArticles"
        ButtonRecordArticles.Id = "43039734-e137-41f1-8fad-622b03d2735b"
        ButtonRecordArticles.KeyTip = "G"
        ButtonRecordArticles.Name = "ButtonRecordArticles"
        ButtonUpdateArticles.CommandName = "UpdateArticles"
        ButtonUpdateArticles.Id = "5c8486b1-d642-4f84-a84b-0e3b4c736b71"
        ButtonUpdateArticles.KeyTip = "G"
        ButtonUpdateArticles.Name = "ButtonUpdateArticles"
        ButtonUpdateRows.CommandName = "UpdateRows"
        ButtonUpdateRows.Id = "ca2e0b79-13dc-4eea-af95-2e4f2ae94e7c"
        ButtonUpdateRows.KeyTip = "G"
        ButtonUpdateRows.Name = "ButtonUpdateRows"
        Separator91.Id = "8b049b05-a852-4fa6-b055-61110e34c0ed"
        Separator91.Name = "Separator91"
        ButtonRecordSet.CommandName = "RecordSet"
        ButtonRecordSet.Id = "c285b918-8b96-43c3-89d2-9734192d0053"
        ButtonRecordSet.KeyTip = "G"
        ButtonRecordSet.Name = "ButtonRecordSet"
        ButtonUpdateSet.CommandName = "UpdateSet"
        ButtonUpdateSet.Id = "3677aa66-e70a-433a-b72f-420c14b2b055"
        ButtonUpdateSet.KeyTip = "G"
        ButtonUpdateSet.Name = "ButtonUpdateSet"
        DropDownInsertReference.CommandName = "InsertReferenceUsingAPrefix"
        DropDownInsertReference.Id = "366b3503-45e4-4355-9ebe-71cb398d5790"
        DropDownInsertReference.Name = "DropDownInsertReference"
        DropDownInsertReference.Popup = Me.PopupMenuInsertReference
        PopupMenuInsertReference.Items.AddRange(New Elegant.Ui.Control() {Me.Separator13, Me.ButtonInsertReference, Me.ButtonInsertReferencePrefix, Me.Separator14, Me.ButtonInsertReferenceFromEstimate})
        Separator13.Id = "6d1a852a-fa8a-4cb8-b2fa-684491242650"
        Separator13.Name = "Separator13"
        ButtonInsertReference.CommandName = "InsertReference"
        ButtonInsertReference.Id = "b82f7fc9-ca0f-40e0-b87a-b06650d517c6"
        ButtonInsertReference.Name = "ButtonInsertReference"
        ButtonInsertReferencePrefix.CommandName = "InsertReferenceUsingAPrefix"
        ButtonInsertReferencePrefix.Id = "6787a6b4-4344-4d18-ad78-4fe0c8fe030a"
        ButtonInsertReferencePrefix.Name = "ButtonInsertReferencePrefix"
        Separator14.Id = "7092d838-a2fd-4f84-a857-3f492e51fd34"
        Separator14.Name = "Separator14"
        ButtonInsertReferenceFromEstimate.CommandName = "InsertReferenceFromEstimate"
        ButtonInsertReferenceFromEstimate.Id = "02bb76f1-75df-4f15-b2d8-2f59d183f473"
        ButtonInsertReferenceFromEstimate.Name = "ButtonInsertReferenceFromEstimate"
        Separator93.Id = "49124c58-ba69-4d01-b61b-ca6535b952f5"
        Separator93.Name = "Separator93"
        OpenSourceOfRowButton2.CommandName = "OpenSourceOfRow"
        OpenSourceOfRowButton2.Id = "8efb7139-6b7d-4b17-87f8-08392d04f40e"
        OpenSourceOfRowButton2.KeyTip = "G"
        OpenSourceOfRowButton2.Name = "OpenSourceOfRowButton2"
        RibbonGroupMicrosoftExcel.CommandName = "RibbonGroupMicrosoftExcel"
        RibbonGroupMicrosoftExcel.Controls.Add(Me.DropDownExcel)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.ButtonImportFromExcel)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.ButtonUpdateFromExcel)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.ButtonFileConverters)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.Separator22)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.SplitButtonCreateWorkbook)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.ButtonEditInRowWorkbook)
        RibbonGroupMicrosoftExcel.Controls.Add(Me.DeleteInRowWorkbook)
        RibbonGroupMicrosoftExcel.DialogLauncherButtonVisible = False
        RibbonGroupMicrosoftExcel.Name = "RibbonGroupMicrosoftExcel"
        DropDownExcel.CommandName = "DropDownExcel"
        DropDownExcel.Id = "6201a07f-544e-404d-8ec2-a2a439f978e8"
        DropDownExcel.KeyTip = "EX"
        DropDownExcel.Name = "DropDownExcel"
        DropDownExcel.Popup = Me.PopupMenuExcel
        PopupMenuExcel.Items.AddRange(New Elegant.Ui.Control() {Me.Separator39, Me.ButtonExportCompleteWorkbook, Me.ButtonExportToExcel, Me.ButtonExportWithFormulas, Me.ButtonExportFormulas, Me.Separator97, Me.ButtonEditUnderExcel, Me.Separator121, Me.ButtonUpdateWithNewBoQ})
        Separator39.Id = "10040bde-ce24-4fb6-a375-329d4bb00f6c"
        Separator39.Name = "Separator39"
        ButtonExportCompleteWorkbook.CommandName = "ExportToExcelComplete"
        ButtonExportCompleteWorkbook.Id = "beb54621-2a82-471e-9c4b-c2fd49dd273d"
        ButtonExportCompleteWorkbook.KeyTip = "EM"
        ButtonExportCompleteWorkbook.Name = "ButtonExportCompleteWorkbook"
        ButtonExportToExcel.CommandName = "ExportToExcel"
        ButtonExportToExcel.Id = "499952ff-b5bb-4aef-90da-421f3b43b98b"
        ButtonExportToExcel.KeyTip = "EW"
        ButtonExportToExcel.Name = "ButtonExportToExcel"
        ButtonExportWithFormulas.CommandName = "ExportToExcelWithFormulas"
        ButtonExportWithFormulas.Id = "d32e8076-78f0-4906-b1bf-2ff864768bf1"
        ButtonExportWithFormulas.KeyTip = "EF"
        ButtonExportWithFormulas.Name = "ButtonExportWithFormulas"
        ButtonExportFormulas.CommandName = "ExportToExcelFormulas"
        ButtonExportFormulas.Id = "fb6363cc-1df1-40de-b348-419df07b160a"
        ButtonExportFormulas.KeyTip = "ER"
        ButtonExportFormulas.Name = "ButtonExportFormulas"
        Separator97.Id = "f6268407-3088-4aed-9df8-d8f44f93ee41"
        Separator97.Name = "Separator97"
        ButtonEditUnderExcel.CommandName = "EditUnderExcel"
        ButtonEditUnderExcel.Id = "e38a28b7-1230-42b9-8b83-c5cc7d31ce39"
        ButtonEditUnderExcel.KeyTip = "EE"
        ButtonEditUnderExcel.Name = "ButtonEditUnderExcel"
        Separator121.Id = "c4b3f6d7-f923-4d61-8d00-5ce0a3b77ab5"
        Separator121.Name = "Separator121"
        ButtonUpdateWithNewBoQ.CommandName = "UpdateWithNewBoQ"
        ButtonUpdateWithNewBoQ.Id = "53a6161f-da73-4db6-be8a-75c1cce89d30"
        ButtonUpdateWithNewBoQ.Name = "ButtonUpdateWithNewBoQ"
        ButtonImportFromExcel.CommandName = "ImportFromExcel"
        ButtonImportFromExcel.Id = "17c27f8d-2714-4f92-bbc9-c11eec9a51af"
        ButtonImportFromExcel.KeyTip = "IE"
        ButtonImportFromExcel.Name = "ButtonImportFromExcel"
        ButtonUpdateFromExcel.CommandName = "UpdateFromExcel"
        ButtonUpdateFromExcel.Id = "f82fbd23-d890-4d72-950d-a75b3e539ecc"
        ButtonUpdateFromExcel.KeyTip = "UE"
        ButtonUpdateFromExcel.Name = "ButtonUpdateFromExcel"
        ButtonFileConverters.CommandName = "FileConverters"
        ButtonFileConverters.Id = "21b1d8a1-e1ad-463c-8ea5-59bac7bbb0a7"
        ButtonFileConverters.KeyTip = "FC"
        ButtonFileConverters.Name = "ButtonFileConverters"
        Separator22.Id = "f5c12fe8-d91b-4460-b3b0-66eb366c6812"
        Separator22.Name = "Separator22"
        SplitButtonCreateWorkbook.CommandName = "CreateWorkbook"
        SplitButtonCreateWorkbook.Id = "1aaff8d0-d56a-4fc9-b02b-f9a3f4aa3004"
        SplitButtonCreateWorkbook.Name = "SplitButtonCreateWorkbook"
        SplitButtonCreateWorkbook.Popup = Me.PopupMenu47
        PopupMenu47.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonCreateInWBSWorkbook, Me.ButtonCreateInMinutesWorkbook, Me.ButtonCreateInRowWorkbook})
        ButtonCreateInWBSWorkbook.CommandName = "CreateInWBSWorkbook"
        ButtonCreateInWBSWorkbook.Id = "f9a0c973-e049-4f99-b3d1-2b2adc05d876"
        ButtonCreateInWBSWorkbook.Name = "ButtonCreateInWBSWorkbook"
        ButtonCreateInMinutesWorkbook.CommandName = "CreateInMinutesWorkbook"
        ButtonCreateInMinutesWorkbook.Id = "e0a4940f-b5c4-49d7-81d8-1f5baacb040d"
        ButtonCreateInMinutesWorkbook.Name = "ButtonCreateInMinutesWorkbook"
        ButtonCreateInRowWorkbook.CommandName = "CreateInRowWorkbook"
        ButtonCreateInRowWorkbook.Id = "8e527dd3-3786-46a7-8717-1d74b8ab41aa"
        ButtonCreateInRowWorkbook.Name = "ButtonCreateInRowWorkbook"
        ButtonEditInRowWorkbook.CommandName = "EditInRowWorkbook"
        ButtonEditInRowWorkbook.Id = "a7bfc069-9e99-481f-9cea-fdb204a4aacc"
        ButtonEditInRowWorkbook.KeyTip = "G"
        ButtonEditInRowWorkbook.Name = "ButtonEditInRowWorkbook"
        DeleteInRowWorkbook.CommandName = "DeleteInRowWorkbook"
        DeleteInRowWorkbook.Id = "1debc5c0-bf12-4c38-b68e-8726b41b0625"
        DeleteInRowWorkbook.KeyTip = "G"
        DeleteInRowWorkbook.Name = "DeleteInRowWorkbook"
        RibbonGroupMicrosoftWord.CommandName = "RibbonGroupMicrosoftWord"
        RibbonGroupMicrosoftWord.Controls.Add(Me.DropDownWord)
        RibbonGroupMicrosoftWord.Controls.Add(Me.DropDownInRowDocument)
        RibbonGroupMicrosoftWord.Controls.Add(Me.ButtonMergeFields)
        RibbonGroupMicrosoftWord.DialogLauncherButtonEnabled = False
        RibbonGroupMicrosoftWord.DialogLauncherButtonVisible = False
        RibbonGroupMicrosoftWord.Name = "RibbonGroupMicrosoftWord"
        DropDownWord.CommandName = "DropDownWord"
        DropDownWord.Id = "6a9f5dc7-8b08-4c6f-a9c0-9851afa6693d"
        DropDownWord.KeyTip = "FD"
        DropDownWord.Name = "DropDownWord"
        DropDownWord.Popup = Me.PopupMenuDocuments
        PopupMenuDocuments.Items.AddRange(New Elegant.Ui.Control() {Me.Separator23, Me.ButtonShowTechnicalDocument, Me.ButtonRefereshTechnicalDocument, Me.ButtonNewTechnicalDocument, Me.Separator94, Me.ButtonCreateExternalDocument, Me.ButtonExternalDocument})
        Separator23.Id = "aba37bd3-171f-4ade-86f7-c7439cd2da8b"
        Separator23.Name = "Separator23"
        ButtonShowTechnicalDocument.CommandName = "ShowTechnicalDocument"
        ButtonShowTechnicalDocument.Id = "4e0e2ebb-bee8-4e1d-a3d6-a90f65f59427"
        ButtonShowTechnicalDocument.Name = "ButtonShowTechnicalDocument"
        ButtonRefereshTechnicalDocument.CommandName = "RefreshTechnicalDocument"
        ButtonRefereshTechnicalDocument.Id = "2be095f7-560e-474e-b5fa-06d95b1c863b"
        ButtonRefereshTechnicalDocument.Name = "ButtonRefereshTechnicalDocument"
        ButtonNewTechnicalDocument.CommandName = "NewTechnicalDocument"
        ButtonNewTechnicalDocument.Id = "97226bd0-93f7-49e4-a729-2171deda0f29"
        ButtonNewTechnicalDocument.Name = "ButtonNewTechnicalDocument"
        Separator94.Id = "14936afc-9751-4d9f-b447-33ebd518c536"
        Separator94.Name = "Separator94"
        ButtonCreateExternalDocument.CommandName = "CreateExternalDocument"
        ButtonCreateExternalDocument.Id = "6c5043ce-05cb-4a22-9cf9-23b1f44b1eeb"
        ButtonCreateExternalDocument.Name = "ButtonCreateExternalDocument"
        ButtonExternalDocument.CommandName = "EditExternalDocument"
        ButtonExternalDocument.Id = "44cc1716-5bb4-499c-8416-66a68598483c"
        ButtonExternalDocument.Name = "ButtonExternalDocument"
        DropDownInRowDocument.CommandName = "DropDownInRowDocument"
        DropDownInRowDocument.Id = "02b75671-705e-4df7-b60e-438d89a3e976"
        DropDownInRowDocument.Name = "DropDownInRowDocument"
        DropDownInRowDocument.Popup = Me.PopupMenu49
        PopupMenu49.Items.AddRange(New Elegant.Ui.Control() {Me.Separator117, Me.ButtonCreateInRowDocument, Me.ButtonEditInRowDocument, Me.ButtonDeleteInRowDocument, Me.Separator118, Me.ButtonImportDocument, Me.ButtonExportDocument})
        Separator117.Id = "560ecb7e-7ffe-42bd-afa9-3c3eb91efa5c"
        Separator117.Name = "Separator117"
        ButtonCreateInRowDocument.CommandName = "CreateInRowDocument"
        ButtonCreateInRowDocument.Id = "49d8cf0a-6d6b-4e7f-b881-835e6ef82fd6"
        ButtonCreateInRowDocument.KeyTip = "G"
        ButtonCreateInRowDocument.Name = "ButtonCreateInRowDocument"
        ButtonEditInRowDocument.CommandName = "EditInRowDocument"
        ButtonEditInRowDocument.Id = "1767eba5-2ade-4f09-a4d1-10f15e99a92f"
        ButtonEditInRowDocument.KeyTip = "G"
        ButtonEditInRowDocument.Name = "ButtonEditInRowDocument"
        ButtonDeleteInRowDocument.CommandName = "DeleteInRowDocument"
        ButtonDeleteInRowDocument.Id = "5fb8ba35-f670-4d80-a693-359f2cb94a9e"
        ButtonDeleteInRowDocument.KeyTip = "G"
        ButtonDeleteInRowDocument.Name = "ButtonDeleteInRowDocument"
        Separator118.Id = "589c4c99-94fb-4fde-8121-3e411d3915db"
        Separator118.Name = "Separator118"
        ButtonImportDocument.CommandName = "ImportInRowDocument"
        ButtonImportDocument.Id = "392c7d70-ac41-4555-b760-1d6667c4f3b2"
        ButtonImportDocument.KeyTip = "G"
        ButtonImportDocument.Name = "ButtonImportDocument"
        ButtonExportDocument.CommandName = "ExportInRowDocument"
        ButtonExportDocument.Id = "3f977208-5e30-403b-888f-967a6e7c1ed0"
        ButtonExportDocument.KeyTip = "G"
        ButtonExportDocument.Name = "ButtonExportDocument"
        ButtonMergeFields.CommandName = "MergeFields"
        ButtonMergeFields.Id = "6f29a287-5500-4f11-b3a8-1390f48093ac"
        ButtonMergeFields.Name = "ButtonMergeFields"
        RibbonGroupDataEdit.CommandName = "DataEditGroup"
        RibbonGroupDataEdit.Controls.Add(Me.ToggleButtonDataEditEdit)
        RibbonGroupDataEdit.Controls.Add(Me.ButtonDataEditNew)
        RibbonGroupDataEdit.Controls.Add(Me.ButtonDataEditDelete)
        RibbonGroupDataEdit.Controls.Add(Me.Separator88)
        RibbonGroupDataEdit.Controls.Add(Me.ButtonCreateEstimateMgt)
        RibbonGroupDataEdit.Controls.Add(Me.ButtonOpenEstimateMgt)
        RibbonGroupDataEdit.Controls.Add(Me.ButtonLinkEstimateMgt)
        RibbonGroupDataEdit.DialogLauncherButtonEnabled = False
        RibbonGroupDataEdit.DialogLauncherButtonVisible = False
        RibbonGroupDataEdit.Name = "RibbonGroupDataEdit"
        ToggleButtonDataEditEdit.CommandName = "DataEditEdit"
        ToggleButtonDataEditEdit.Id = "a350adab-20a7-4f2f-b558-fe7afe795458"
        ToggleButtonDataEditEdit.Name = "ToggleButtonDataEditEdit"
        ButtonDataEditNew.CommandName = "DataEditNew"
        ButtonDataEditNew.Id = "420e58f2-4618-4a0c-9301-5f530f1c5af5"
        ButtonDataEditNew.Name = "ButtonDataEditNew"
        ButtonDataEditDelete.CommandName = "DataEditDelete"
        ButtonDataEditDelete.Id = "790f70cc-1072-465b-8e6a-c4021a8b3bea"
        ButtonDataEditDelete.Name = "ButtonDataEditDelete"
        Separator88.Id = "6652c9b9-bcdf-4497-81e0-1b628f519502"
        Separator88.Name = "Separator88"
        ButtonCreateEstimateMgt.CommandName = "CreateEstimateMgt"
        ButtonCreateEstimateMgt.Id = "8ff3a0f4-5317-40a0-9e9f-060621b0cca6"
        ButtonCreateEstimateMgt.Name = "ButtonCreateEstimateMgt"
        ButtonOpenEstimateMgt.CommandName = "OpenEstimateMgt"
        ButtonOpenEstimateMgt.Id = "60b902c8-5dbf-4249-887d-51113e10e93b"
        ButtonOpenEstimateMgt.Name = "ButtonOpenEstimateMgt"
        ButtonLinkEstimateMgt.CommandName = "LinkEstimateMgt"
        ButtonLinkEstimateMgt.Id = "2e34aea2-2028-4ffb-8464-16263a4d72d8"
        ButtonLinkEstimateMgt.Name = "ButtonLinkEstimateMgt"
        RibbonGroupFiltering.CommandName = "Filtering"
        RibbonGroupFiltering.Controls.Add(Me.ButtonAddFilterMgt)
        RibbonGroupFiltering.Controls.Add(Me.ButtonDeleteFilterMgt)
        RibbonGroupFiltering.Controls.Add(Me.ComboBoxFilterMgt)
        RibbonGroupFiltering.Controls.Add(Me.Separator87)
        RibbonGroupFiltering.Controls.Add(Me.ButtonApplyFilter)
        RibbonGroupFiltering.Controls.Add(Me.ButtonDisplayAll)
        RibbonGroupFiltering.Controls.Add(Me.ButtonRefreshList)
        RibbonGroupFiltering.DialogLauncherButtonEnabled = False
        RibbonGroupFiltering.DialogLauncherButtonVisible = False
        RibbonGroupFiltering.Name = "RibbonGroupFiltering"
        ButtonAddFilterMgt.CommandName = "AddFilterMgt"
        ButtonAddFilterMgt.Id = "b02f1291-b8fe-462e-aafc-ddff8b21ea85"
        ButtonAddFilterMgt.KeyTip = "G"
        ButtonAddFilterMgt.Name = "ButtonAddFilterMgt"
        ButtonDeleteFilterMgt.CommandName = "DeleteFilterMgt"
        ButtonDeleteFilterMgt.Id = "fa3824c4-7f11-4607-933a-b900a67d92fa"
        ButtonDeleteFilterMgt.KeyTip = "G"
        ButtonDeleteFilterMgt.Name = "ButtonDeleteFilterMgt"
        ComboBoxFilterMgt.CommandName = "ManagementFilters"
        ComboBoxFilterMgt.FormattingEnabled = False
        ComboBoxFilterMgt.Id = "c88bfb53-bdee-45b6-ba19-d29a599e3db9"
        ComboBoxFilterMgt.Name = "ComboBoxFilterMgt"
        Separator87.Id = "55ddde5b-5ce0-477e-8058-01c6a811e02d"
        Separator87.Name = "Separator87"
        ButtonApplyFilter.CommandName = "ApplyFilter"
        ButtonApplyFilter.Id = "606928ab-5c7d-4044-bb45-7b65fa3dec4d"
        ButtonApplyFilter.Name = "ButtonApplyFilter"
        ButtonDisplayAll.CommandName = "DisplayAll"
        ButtonDisplayAll.Id = "d410b50f-4c3a-4b5f-800b-478368fae071"
        ButtonDisplayAll.Name = "ButtonDisplayAll"
        ButtonRefreshList.CommandName = "RefreshList"
        ButtonRefreshList.Id = "0c08c1c7-900c-4c0b-ba82-2602e16a7e08"
        ButtonRefreshList.Name = "ButtonRefreshList"
        RibbonGroupReport.Controls.Add(Me.ButtonProfileMgt)
        RibbonGroupReport.DialogLauncherButtonEnabled = False
        RibbonGroupReport.DialogLauncherButtonVisible = False
        RibbonGroupReport.Name = "RibbonGroupReport"
        ButtonProfileMgt.CommandName = "ProfileMgt"
        ButtonProfileMgt.Id = "5d114761-1fd1-419a-911a-a6cd31524f01"
        ButtonProfileMgt.Name = "ButtonProfileMgt"
        RibbonAddFiles.Controls.Add(Me.ButtonToEstimate)
        RibbonAddFiles.DialogLauncherButtonEnabled = False
        RibbonAddFiles.DialogLauncherButtonVisible = False
        RibbonAddFiles.Name = "RibbonAddFiles"
        ButtonToEstimate.CommandName = "ToEstimate"
        ButtonToEstimate.Id = "8c2d6aa0-ab4f-47bc-829b-9d9801d33a97"
        ButtonToEstimate.Name = "ButtonToEstimate"
        ViewTab.Controls.Add(Me.RibbonGroupShow)
        ViewTab.Controls.Add(Me.RibbonGroupSummarize)
        ViewTab.Controls.Add(Me.RibbonGroupProgress)
        ViewTab.Controls.Add(Me.RibbonGroupWindows)
        ViewTab.Controls.Add(Me.RibbonGroupNomenclatures)
        ViewTab.Controls.Add(Me.RibbonGroup2)
        ViewTab.KeyTip = "V"
        ViewTab.Name = "ViewTab"
        RibbonGroupShow.CommandName = "RibbonGroupShow"
        RibbonGroupShow.Controls.Add(Me.DropDownShowHideFlags)
        RibbonGroupShow.Controls.Add(Me.ButtonBoQSpacing)
        RibbonGroupShow.Controls.Add(Me.DropDownVisibleArea)
        RibbonGroupShow.Controls.Add(Me.ButtonSetDetails)
        RibbonGroupShow.Controls.Add(Me.Separator110)
        RibbonGroupShow.Controls.Add(Me.ButtonResetProfile)
        RibbonGroupShow.Controls.Add(Me.ButtonReindex)
        RibbonGroupShow.DialogLauncherButtonEnabled = False
        RibbonGroupShow.DialogLauncherButtonVisible = False
        RibbonGroupShow.Name = "RibbonGroupShow"
        DropDownShowHideFlags.CommandName = "DropDownShowHideFlags"
        DropDownShowHideFlags.Id = "828feb7d-9d84-4e54-a1db-6ddc6e42e9e5"
        DropDownShowHideFlags.Name = "DropDownShowHideFlags"
        DropDownShowHideFlags.Popup = Me.PopupMenu14
        PopupMenu14.Items.AddRange(New Elegant.Ui.Control() {Me.Separator51, Me.ToggleButtonGridlines, Me.ToggleButtonShowBottomView, Me.ToggleButtonShowDescription, Me.ToggleButtonShowColorMarks, Me.Separator52, Me.ToggleButtonShowAllRows, Me.ToggleButtonShowFirstRow, Me.ToggleButtonShowTotalRows, Me.ToggleButtonGroupDetails, Me.ToggleButtonNullQuantityRows, Me.Separator96, Me.ToggleButtonHatInNomen, Me.Separator53, Me.ToggleButtonVAT, Me.Separator54, Me.ToggleButtonHeaders, Me.ToggleButtonFormulaBar})
        Separator51.Id = "d2b68acc-3b92-49c1-bd89-8f769565767e"
        Separator51.Name = "Separator51"
        ToggleButtonGridlines.CommandName = "Gridlines"
        ToggleButtonGridlines.Id = "83942053-7eba-45c5-a610-b199e9445f87"
        ToggleButtonGridlines.Name = "ToggleButtonGridlines"
        ToggleButtonShowBottomView.CommandName = "ShowBottomView"
        ToggleButtonShowBottomView.Id = "e8a2a64d-1462-4680-9c94-160f8f2e21d2"
        ToggleButtonShowBottomView.Name = "ToggleButtonShowBottomView"
        ToggleButtonShowDescription.CommandName = "ShowDescription"
        ToggleButtonShowDescription.Id = "582f761c-48d2-486b-8fb3-1c1af21ad830"
        ToggleButtonShowDescription.Name = "ToggleButtonShowDescription"
        ToggleButtonShowColorMarks.CommandName = "ShowColorMarks"
        ToggleButtonShowColorMarks.Id = "6619fa89-0e57-4eea-9f8e-371ec02305c9"
        ToggleButtonShowColorMarks.Name = "ToggleButtonShowColorMarks"
        Separator52.Id = "7c85bebb-e46d-4696-bbc3-d2d1ce735097"
        Separator52.Name = "Separator52"
        ToggleButtonShowAllRows.CommandName = "ShowAllRows"
        ToggleButtonShowAllRows.Id = "ad695076-c3df-4a19-b807-b9ce2730bde5"
        ToggleButtonShowAllRows.Name = "ToggleButtonShowAllRows"
        ToggleButtonShowFirstRow.CommandName = "ShowFirstRows"
        ToggleButtonShowFirstRow.Id = "cff37c82-c66c-4f9d-802f-fb9978621c04"
        ToggleButtonShowFirstRow.Name = "ToggleButtonShowFirstRow"
        ToggleButtonShowTotalRows.CommandName = "ShowTotalRows"
        ToggleButtonShowTotalRows.Id = "ede63537-ff3c-407e-9529-9323e84d750b"
        ToggleButtonShowTotalRows.Name = "ToggleButtonShowTotalRows"
        ToggleButtonGroupDetails.CommandName = "GroupDetails"
        ToggleButtonGroupDetails.Id = "50555548-dc59-40e7-bd9b-601281009d9a"
        ToggleButtonGroupDetails.Name = "ToggleButtonGroupDetails"
        ToggleButtonNullQuantityRows.CommandName = "NullQuantityRows"
        ToggleButtonNullQuantityRows.Id = "73bfc573-f91d-454e-bc55-377a8fe536bb"
        ToggleButtonNullQuantityRows.Name = "ToggleButtonNullQuantityRows"
        Separator96.Id = "02ea2981-5136-4252-b6b1-a067e06f5c20"
        Separator96.Name = "Separator96"
        ToggleButtonHatInNomen.CommandName = "HatInNomenclatures"
        ToggleButtonHatInNomen.Id = "e19ffb12-b316-4d98-9436-e2ad172bd586"
        ToggleButtonHatInNomen.Name = "ToggleButtonHatInNomen"
        Separator53.Id = "b883ad24-b78e-4446-ada2-1346e0bdcff1"
        Separator53.Name = "Separator53"
        ToggleButtonVAT.CommandName = "ShowVAT"
        ToggleButtonVAT.Id = "a4848e76-38ff-429c-83df-2c9256715f57"
        ToggleButtonVAT.Name = "ToggleButtonVAT"
        Separator54.Id = "04b614f4-0c7a-4949-868a-97fa635c170f"
        Separator54.Name = "Separator54"
        ToggleButtonHeaders.CommandName = "Headers"
        ToggleButtonHeaders.Id = "fdbcbf78-dd2c-463c-a644-2be9eab3247c"
        ToggleButtonHeaders.Name = "ToggleButtonHeaders"
        ToggleButtonFormulaBar.CommandName = "FormulaBar"
        ToggleButtonFormulaBar.Id = "7e0eda77-31c9-4ec3-a495-9603116742c9"
        ToggleButtonFormulaBar.Name = "ToggleButtonFormulaBar"
        ButtonBoQSpacing.CommandName = "BoQSpacing"
        ButtonBoQSpacing.Id = "54bdc003-941c-4ebf-972d-772d4d4e286b"
        ButtonBoQSpacing.Name = "ButtonBoQSpacing"
        DropDownVisibleArea.Id = "00a10050-49a9-4767-8c13-ffcea20f0221"
        DropDownVisibleArea.Name = "DropDownVisibleArea"
        DropDownVisibleArea.Popup = Me.PopupMenu48
        PopupMenu48.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonSetVisibleArea, Me.ButtonEraseVisibleArea})
        ButtonSetVisibleArea.CommandName = "SetVisibleArea"
        ButtonSetVisibleArea.Id = "f798ce29-8c08-4ec0-bdf7-be167aa4116d"
        ButtonSetVisibleArea.Name = "ButtonSetVisibleArea"
        ButtonEraseVisibleArea.CommandName = "EraseVisibleArea"
        ButtonEraseVisibleArea.Id = "ee868f28-47fb-43fa-8c5a-0fdfb22a1562"
        ButtonEraseVisibleArea.Name = "ButtonEraseVisibleArea"
        ButtonSetDetails.CommandName = "SetDetails"
        ButtonSetDetails.Id = "f6a1dab5-c789-4ac6-824f-47c242674d7c"
        ButtonSetDetails.Name = "ButtonSetDetails"
        Separator110.Id = "af3ed3b6-0560-4029-9b60-0226304ee559"
        Separator110.Name = "Separator110"
        ButtonResetProfile.CommandName = "ResetProfile"
        ButtonResetProfile.Id = "115995db-5d53-4439-b5b8-e7e50dee9066"
        ButtonResetProfile.Name = "ButtonResetProfile"
        ButtonReindex.CommandName = "ReindexEstimate"
        ButtonReindex.Id = "6b2f98a9-46f5-4502-bf76-30ace3d129a6"
        ButtonReindex.Name = "ButtonReindex"
        RibbonGroupSummarize.CommandName = "RibbonGroupSummarize"
        RibbonGroupSummarize.Controls.Add(Me.DropDownBreakdown)
        RibbonGroupSummarize.Controls.Add(Me.DropDownAnalytics)
        RibbonGroupSummarize.DialogLauncherButtonEnabled = False
        RibbonGroupSummarize.DialogLauncherButtonVisible = False
        RibbonGroupSummarize.Name = "RibbonGroupSummarize"
        DropDownBreakdown.CommandName = "DropDownBreakdown"
        DropDownBreakdown.Id = "33004726-e719-4351-b6c4-d5665f9db61a"
        DropDownBreakdown.KeyTip = "FD"
        DropDownBreakdown.Name = "DropDownBreakdown"
        DropDownBreakdown.Popup = Me.PopupMenuBreakdown
        PopupMenuBreakdown.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonBreakdownSelection, Me.ButtonBreakdownEntireEstimate})
        ButtonBreakdownSelection.CommandName = "BreakdownSelection"
        ButtonBreakdownSelection.Id = "86253ffa-b578-4586-b87f-bf66bde4edc2"
        ButtonBreakdownSelection.Name = "ButtonBreakdownSelection"
        ButtonBreakdownEntireEstimate.CommandName = "BreakdownEntireEstimate"
        ButtonBreakdownEntireEstimate.Id = "915e8050-b0f6-4b33-8b0b-b66400f20e86"
        ButtonBreakdownEntireEstimate.Name = "ButtonBreakdownEntireEstimate"
        DropDownAnalytics.CommandName = "ButtonViewReports"
        DropDownAnalytics.Id = "79a4bb5d-9892-4602-a90f-efbeb109ec65"
        DropDownAnalytics.KeyTip = "FD"
        DropDownAnalytics.Name = "DropDownAnalytics"
        DropDownAnalytics.Popup = Me.PopupMenu52
        PopupMenu52.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonViewReports, Me.Separator128, Me.ButtonCreateDataSource, Me.ButtonReportingEngine, Me.ButtonReportDesigner})
        ButtonViewReports.CommandName = "ButtonViewReports"
        ButtonViewReports.Id = "c1f6a80d-dc24-490f-90bb-cc26e15f0608"
        ButtonViewReports.Name = "ButtonViewReports"
        Separator128.Id = "a413f341-2108-4529-8bc1-d71a784bfe6f"
        Separator128.Name = "Separator128"
        ButtonCreateDataSource.CommandName = "ButtonCreateDataSource"
        ButtonCreateDataSource.Id = "d3209dd5-4298-441b-bd42-7d3f78829c2b"
        ButtonCreateDataSource.Name = "ButtonCreateDataSource"
        ButtonReportingEngine.CommandName = "ButtonReportingEngine"
        ButtonReportingEngine.Id = "8fe5b2d6-79cd-4937-a749-0a265ffefac5"
        ButtonReportingEngine.Name = "ButtonReportingEngine"
        ButtonReportDesigner.CommandName = "ButtonReportDesigner"
        ButtonReportDesigner.Id = "7fd7de9f-d243-4146-851b-bca8ab8a0b15"
        ButtonReportDesigner.Name = "ButtonReportDesigner"
        RibbonGroupProgress.CommandName = "RibbonGroupProgress"
        RibbonGroupProgress.Controls.Add(Me.DropDownProgress)
        RibbonGroupProgress.DialogLauncherButtonEnabled = False
        RibbonGroupProgress.DialogLauncherButtonVisible = False
        RibbonGroupProgress.Name = "RibbonGroupProgress"
        DropDownProgress.CommandName = "DropDownProgress"
        DropDownProgress.Id = "425f13f5-4dc7-44cb-a28a-cea2169062ea"
        DropDownProgress.KeyTip = "FD"
        DropDownProgress.Name = "DropDownProgress"
        DropDownProgress.Popup = Me.PopupMenu4
        PopupMenu4.Items.AddRange(New Elegant.Ui.Control() {Me.Separator38, Me.ButtonSelectVersion, Me.ButtonSetPercentOfSelection})
        Separator38.Id = "446a6ba1-cc5e-4c35-adca-9d7a96a336fa"
        Separator38.Name = "Separator38"
        ButtonSelectVersion.CommandName = "SelectProgressVersion"
        ButtonSelectVersion.Id = "a19e2acd-e7c7-42c4-8b2c-fc253d6f90d7"
        ButtonSelectVersion.Name = "ButtonSelectVersion"
        ButtonSetPercentOfSelection.CommandName = "SetProgressPercentOnSelection"
        ButtonSetPercentOfSelection.Id = "4175803e-5925-4617-9ce6-045a356ec874"
        ButtonSetPercentOfSelection.Name = "ButtonSetPercentOfSelection"
        RibbonGroupWindows.CommandName = "RibbonGroupWindows"
        RibbonGroupWindows.Controls.Add(Me.DropDownArrangeAll)
        RibbonGroupWindows.Controls.Add(Me.DropDownSwitchWindows)
        RibbonGroupWindows.Controls.Add(Me.DropDownFreezePanes)
        RibbonGroupWindows.DialogLauncherButtonEnabled = False
        RibbonGroupWindows.DialogLauncherButtonVisible = False
        RibbonGroupWindows.Name = "RibbonGroupWindows"
        DropDownArrangeAll.CommandName = "DropDownArrangeAll"
        DropDownArrangeAll.Id = "e480897d-925e-4176-b447-c86b3b4d3535"
        DropDownArrangeAll.Name = "DropDownArrangeAll"
        DropDownArrangeAll.Popup = Me.PopupMenu15
        PopupMenu15.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonWindowHorizontal, Me.ButtonWindowVertical, Me.ButtonWindowCascade, Me.ButtonWindowArrangeIcons})
        ButtonWindowHorizontal.CommandName = "WindowHorizontal"
        ButtonWindowHorizontal.Id = "2948beb9-ce97-4685-886e-147e06ce771a"
        ButtonWindowHorizontal.Name = "ButtonWindowHorizontal"
        ButtonWindowHorizontal.Tag = "Horizontal"
        ButtonWindowVertical.CommandName = "WindowVertical"
        ButtonWindowVertical.Id = "f4f5048c-2d7f-4c38-bfa9-8cbbf19d12b7"
        ButtonWindowVertical.Name = "ButtonWindowVertical"
        ButtonWindowVertical.Tag = "Vertical"
        ButtonWindowCascade.CommandName = "WindowCascade"
        ButtonWindowCascade.Id = "2a149393-2517-4a38-9b11-685d8fdbc85b"
        ButtonWindowCascade.Name = "ButtonWindowCascade"
        ButtonWindowCascade.Tag = "Cascade"
        ButtonWindowArrangeIcons.CommandName = "WindowArrangeIcons"
        ButtonWindowArrangeIcons.Id = "b3521889-938d-4457-af22-dc66d9956722"
        ButtonWindowArrangeIcons.Name = "ButtonWindowArrangeIcons"
        ButtonWindowArrangeIcons.Tag = "ArrangeIcons"
        DropDownSwitchWindows.CommandName = "DropDownSwitchWindows"
        DropDownSwitchWindows.Id = "25e01d1f-59c2-487d-8690-e82355753587"
        DropDownSwitchWindows.Name = "DropDownSwitchWindows"
        DropDownSwitchWindows.Popup = Me.SwitchWindowsMenu
        DropDownFreezePanes.CommandName = "DropDownFreezePanes"
        DropDownFreezePanes.Id = "0cf281e2-acdb-4fca-b525-b4dae6ed646f"
        DropDownFreezePanes.Name = "DropDownFreezePanes"
        DropDownFreezePanes.Popup = Me.PopupMenu10
        PopupMenu10.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonFreezePanes, Me.ButtonFreezeTopRows, Me.ButtonFreezeLeftColumns})
        ButtonFreezePanes.CommandName = "FreezePanes"
        ButtonFreezePanes.Id = "ba0c7f16-1a5e-4e99-87e3-f0b4387ddb80"
        ButtonFreezePanes.Name = "ButtonFreezePanes"
        ButtonFreezeTopRows.CommandName = "FreezeTopRows"
        ButtonFreezeTopRows.Id = "d0bb0934-6ae9-45b4-babf-9ca360f725e9"
        ButtonFreezeTopRows.Name = "ButtonFreezeTopRows"
        ButtonFreezeLeftColumns.CommandName = "FreezeLeftColumns"
        ButtonFreezeLeftColumns.Id = "217454af-0840-4bb5-ac73-8ee493f7a224"
        ButtonFreezeLeftColumns.Name = "ButtonFreezeLeftColumns"
        RibbonGroupNomenclatures.CommandName = "RibbonGroupNomenclatures"
        RibbonGroupNomenclatures.Controls.Add(Me.cmbNomenGroupBy)
        RibbonGroupNomenclatures.Controls.Add(Me.cmbSort2)
        RibbonGroupNomenclatures.Controls.Add(Me.cmdNomenFilter)
        RibbonGroupNomenclatures.Controls.Add(Me.cmbNomenTask)
        RibbonGroupNomenclatures.Controls.Add(Me.cmbNomenColor)
        RibbonGroupNomenclatures.Controls.Add(Me.cmbNomenMode)
        RibbonGroupNomenclatures.DialogLauncherButtonEnabled = False
        RibbonGroupNomenclatures.DialogLauncherButtonVisible = False
        RibbonGroupNomenclatures.Name = "RibbonGroupNomenclatures"
        cmbNomenGroupBy.CommandName = "NomenclaturesGroupBy"
        cmbNomenGroupBy.FormattingEnabled = False
        cmbNomenGroupBy.Id = "16a1c25a-a5a5-4ae8-a69a-73c64f88177f"
        cmbNomenGroupBy.Name = "cmbNomenGroupBy"
        cmbSort2.CommandName = "NomenclaturesSortBy"
        cmbSort2.FormattingEnabled = False
        cmbSort2.Id = "1be436cc-fa34-44f1-9dc1-1fce68e7e9f7"
        cmbSort2.Name = "cmbSort2"
        cmdNomenFilter.CommandName = "NomenclaturesFilter"
        cmdNomenFilter.FormattingEnabled = False
        cmdNomenFilter.Id = "414ed5cf-2a24-4ecd-8680-b27ed042fa42"
        cmdNomenFilter.Name = "cmdNomenFilter"
        cmbNomenTask.CommandName = "NomenclaturesTask"
        cmbNomenTask.FormattingEnabled = False
        cmbNomenTask.Id = "eefe3cbf-e9f1-4918-8884-44d8734516ba"
        cmbNomenTask.Name = "cmbNomenTask"
        cmbNomenColor.CommandName = "NomenclaturesColor"
        cmbNomenColor.FormattingEnabled = False
        cmbNomenColor.Id = "43c00b16-bb83-4315-b818-505022d8b5ab"
        cmbNomenColor.Name = "cmbNomenColor"
        cmbNomenMode.CommandName = "NomenclaturesMode"
        cmbNomenMode.FormattingEnabled = False
        cmbNomenMode.Id = "4435e392-b5ff-4a88-8550-82691cadb1e0"
        cmbNomenMode.Name = "cmbNomenMode"
        RibbonGroup2.Controls.Add(Me.ButtonShowLanguage)
        RibbonGroup2.DialogLauncherButtonVisible = False
        RibbonGroup2.Name = "RibbonGroup2"
        ButtonShowLanguage.CommandName = "ShowLanguage"
        ButtonShowLanguage.Id = "89b0527d-a8b0-4bef-85ad-c03ec5d0059f"
        ButtonShowLanguage.Name = "ButtonShowLanguage"
        BuildTab.Controls.Add(Me.RibbonGroup1)
        BuildTab.Controls.Add(Me.RibbonGroupColumnsManagement)
        BuildTab.Controls.Add(Me.RibbonGroupEstimateTools)
        BuildTab.Controls.Add(Me.RibbonGroupExportOrEdit)
        BuildTab.KeyTip = "B"
        BuildTab.Name = "BuildTab"
        RibbonGroup1.Controls.Add(Me.Button2)
        RibbonGroup1.Controls.Add(Me.ButtonSaveCnvSettings)
        RibbonGroup1.Controls.Add(Me.Separator70)
        RibbonGroup1.Controls.Add(Me.ButtonSelectTemplate)
        RibbonGroup1.Controls.Add(Me.ButtonSelectBOQSheets)
        RibbonGroup1.Controls.Add(Me.DropDownBuildIdentify)
        RibbonGroup1.DialogLauncherButtonVisible = False
        RibbonGroup1.Name = "RibbonGroup1"
        Button2.CommandName = "LoadCnvSettings"
        Button2.Id = "a9547568-3300-4c95-ba18-aef42d6b8396"
        Button2.KeyTip = "P"
        Button2.Name = "Button2"
        ButtonSaveCnvSettings.CommandName = "SaveCnvSettings"
        ButtonSaveCnvSettings.Id = "f1dae887-67cd-4383-ab2e-206ffe3e28b6"
        ButtonSaveCnvSettings.KeyTip = "P"
        ButtonSaveCnvSettings.Name = "ButtonSaveCnvSettings"
        Separator70.Id = "ef5e7190-8244-4d93-8534-d5fa447d9a03"
        Separator70.Name = "Separator70"
        ButtonSelectTemplate.CommandName = "SelectTemplate"
        ButtonSelectTemplate.Id = "815b7917-1907-4a2a-8d31-aa2f4117b04b"
        ButtonSelectTemplate.KeyTip = "P"
        ButtonSelectTemplate.Name = "ButtonSelectTemplate"
        ButtonSelectBOQSheets.CommandName = "SelectBOQSheets"
        ButtonSelectBOQSheets.Id = "371cd65e-432d-4127-aff2-3ffd2ca39b0e"
        ButtonSelectBOQSheets.KeyTip = "P"
        ButtonSelectBOQSheets.Name = "ButtonSelectBOQSheets"
        DropDownBuildIdentify.CommandName = "DropDownImplement"
        DropDownBuildIdentify.Id = "18497440-9af1-4522-9c75-6520dfb0c3bc"
        DropDownBuildIdentify.KeyTip = "FD"
        DropDownBuildIdentify.Name = "DropDownBuildIdentify"
        DropDownBuildIdentify.Popup = Me.PopupMenu39
        PopupMenu39.Items.AddRange(New Elegant.Ui.Control() {Me.ToggleButtonIdentReference, Me.ToggleButtonIdent5fields, Me.Separator36, Me.ToggleButtonTreeFieldReference, Me.ToggleButtonTreeFieldFamily, Me.ToggleButtonTreeFieldUserDefinedField, Me.ToggleButtonTreeFieldManufacturer})
        ToggleButtonIdentReference.CommandName = "IdentificationReference"
        ToggleButtonIdentReference.Id = "fa7648ab-f724-4802-bdcc-fbfe55e89aef"
        ToggleButtonIdentReference.Name = "ToggleButtonIdentReference"
        ToggleButtonIdentReference.Tag = "True"
        ToggleButtonIdent5fields.CommandName = "Identification5fields"
        ToggleButtonIdent5fields.Id = "7ee94bd2-12bf-41f2-90a9-052700ffa6bf"
        ToggleButtonIdent5fields.Name = "ToggleButtonIdent5fields"
        Separator36.Id = "1b84b9da-1475-4d6f-b084-c60ea421804c"
        Separator36.Name = "Separator36"
        ToggleButtonTreeFieldReference.CommandName = "TreeFieldIdentificationReference"
        ToggleButtonTreeFieldReference.Id = "c71bc21d-9776-46a5-a835-2f121702af4b"
        ToggleButtonTreeFieldReference.Name = "ToggleButtonTreeFieldReference"
        ToggleButtonTreeFieldReference.Tag = "Reference"
        ToggleButtonTreeFieldFamily.CommandName = "TreeFieldIdentificationFamily"
        ToggleButtonTreeFieldFamily.Id = "ba6bfa0c-bfc1-486f-9753-59d52e1e939c"
        ToggleButtonTreeFieldFamily.Name = "ToggleButtonTreeFieldFamily"
        ToggleButtonTreeFieldFamily.Tag = "Family"
        ToggleButtonTreeFieldUserDefinedField.CommandName = "TreeFieldIdentificationUserDefinedField"
        ToggleButtonTreeFieldUserDefinedField.Id = "e8c95cf3-69da-4b68-9284-fa7061019a4f"
        ToggleButtonTreeFieldUserDefinedField.Name = "ToggleButtonTreeFieldUserDefinedField"
        ToggleButtonTreeFieldUserDefinedField.Tag = "UserDefinedField"
        ToggleButtonTreeFieldManufacturer.CommandName = "TreeFieldIdentificationManufacturer"
        ToggleButtonTreeFieldManufacturer.Id = "706aa7f4-67b0-4830-9d07-aafb674795b1"
        ToggleButtonTreeFieldManufacturer.Name = "ToggleButtonTreeFieldManufacturer"
        ToggleButtonTreeFieldManufacturer.Tag = "Manufacturer"
        RibbonGroupColumnsManagement.CommandName = "RibbonGroupColumnsManagement"
        RibbonGroupColumnsManagement.Controls.Add(Me.DropDownImplement)
        RibbonGroupColumnsManagement.Controls.Add(Me.MapColumnToWBSButton)
        RibbonGroupColumnsManagement.Controls.Add(Me.MapColumnButton)
        RibbonGroupColumnsManagement.Controls.Add(Me.ButtonLoadMapping)
        RibbonGroupColumnsManagement.Controls.Add(Me.ButtonCopyMapping)
        RibbonGroupColumnsManagement.Controls.Add(Me.Separator62)
        RibbonGroupColumnsManagement.Controls.Add(Me.ButtonAutoLeveling)
        RibbonGroupColumnsManagement.Controls.Add(Me.ButtonMatchbothBOQs)
        RibbonGroupColumnsManagement.Controls.Add(Me.ButtonIncludeRows)
        RibbonGroupColumnsManagement.Controls.Add(Me.ButtonExcludeRows)
        RibbonGroupColumnsManagement.DialogLauncherButtonVisible = False
        RibbonGroupColumnsManagement.KeyTip = "ZC"
        RibbonGroupColumnsManagement.Name = "RibbonGroupColumnsManagement"
        DropDownImplement.CommandName = "DropDownImplement"
        DropDownImplement.Id = "5c245057-a56b-4a69-b57c-03d10a2bc1aa"
        DropDownImplement.KeyTip = "FD"
        DropDownImplement.Name = "DropDownImplement"
        DropDownImplement.Popup = Me.PopupMenu30
        PopupMenu30.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonSetHeaderRow, Me.ButtonRemoveMapping})
        ButtonSetHeaderRow.CommandName = "SetHeaderRow"
        ButtonSetHeaderRow.Id = "0dfb0b1a-fd94-4b76-a563-2e452776fd5c"
        ButtonSetHeaderRow.Name = "ButtonSetHeaderRow"
        ButtonRemoveMapping.CommandName = "RemoveMapping"
        ButtonRemoveMapping.Id = "84140fd6-7405-4f04-8682-e0892c6f07ea"
        ButtonRemoveMapping.Name = "ButtonRemoveMapping"
        MapColumnToWBSButton.CommandName = "MapColumnToWBS"
        MapColumnToWBSButton.Id = "a5349d44-e49f-48e4-bb0d-0285c72605e6"
        MapColumnToWBSButton.KeyTip = "P"
        MapColumnToWBSButton.Name = "MapColumnToWBSButton"
        MapColumnButton.CommandName = "MapColumn"
        MapColumnButton.Id = "67845ab4-1419-4a01-9567-b02bfd2a8004"
        MapColumnButton.KeyTip = "P"
        MapColumnButton.Name = "MapColumnButton"
        ButtonLoadMapping.CommandName = "LoadMapping"
        ButtonLoadMapping.Id = "559fb3c1-e60c-494b-bef1-a4acfde9c188"
        ButtonLoadMapping.KeyTip = "P"
        ButtonLoadMapping.Name = "ButtonLoadMapping"
        ButtonCopyMapping.CommandName = "CopyMapping"
        ButtonCopyMapping.Id = "766401f0-1a79-4612-8561-7436c398bd46"
        ButtonCopyMapping.KeyTip = "P"
        ButtonCopyMapping.Name = "ButtonCopyMapping"
        Separator62.Id = "13a5026d-9753-4985-aa61-e297ff2ae056"
        Separator62.Name = "Separator62"
        ButtonAutoLeveling.CommandName = "AutoLeveling"
        ButtonAutoLeveling.Id = "d9943c78-f537-411a-b8cb-23e55477c84e"
        ButtonAutoLeveling.KeyTip = "P"
        ButtonAutoLeveling.Name = "ButtonAutoLeveling"
        ButtonMatchbothBOQs.CommandName = "MatchbothBOQs"
        ButtonMatchbothBOQs.Id = "2ba4d253-e486-4771-ad96-edb1b30cf895"
        ButtonMatchbothBOQs.Name = "ButtonMatchbothBOQs"
        ButtonIncludeRows.CommandName = "IncludeRows"
        ButtonIncludeRows.Id = "c753d39b-fc27-4c77-9c46-790b85041449"
        ButtonIncludeRows.KeyTip = "P"
        ButtonIncludeRows.Name = "ButtonIncludeRows"
        ButtonExcludeRows.CommandName = "ExcludeRows"
        ButtonExcludeRows.Id = "a94c9e43-40eb-44d7-91fd-48ad17b02569"
        ButtonExcludeRows.KeyTip = "P"
        ButtonExcludeRows.Name = "ButtonExcludeRows"
        RibbonGroupEstimateTools.CommandName = "RibbonGroupEstimateTools"
        RibbonGroupEstimateTools.Controls.Add(Me.ButtonCheckEstimateData)
        RibbonGroupEstimateTools.Controls.Add(Me.ButtonBuildEstimate)
        RibbonGroupEstimateTools.DialogLauncherButtonVisible = False
        RibbonGroupEstimateTools.KeyTip = "ZP"
        RibbonGroupEstimateTools.Name = "RibbonGroupEstimateTools"
        ButtonCheckEstimateData.CommandName = "CheckEstimateData"
        ButtonCheckEstimateData.Id = "729be773-f17c-4c2d-a9e7-5f8cede0628d"
        ButtonCheckEstimateData.KeyTip = "P"
        ButtonCheckEstimateData.Name = "ButtonCheckEstimateData"
        ButtonBuildEstimate.CommandName = "BuildEstimate"
        ButtonBuildEstimate.Id = "dfe7e562-9fd1-4cb0-95ef-aae3eac0b597"
        ButtonBuildEstimate.KeyTip = "P"
        ButtonBuildEstimate.Name = "ButtonBuildEstimate"
        RibbonGroupExportOrEdit.CommandName = "RibbonGroupExportOrEdit"
        RibbonGroupExportOrEdit.Controls.Add(Me.ButtonExportDBToMsExcel)
        RibbonGroupExportOrEdit.Controls.Add(Me.ExportDbToOpenOffice)
        RibbonGroupExportOrEdit.DialogLauncherButtonVisible = False
        RibbonGroupExportOrEdit.KeyTip = "ZE"
        RibbonGroupExportOrEdit.Name = "RibbonGroupExportOrEdit"
        ButtonExportDBToMsExcel.CommandName = "ExportDbToMsExcel"
        ButtonExportDBToMsExcel.Id = "4a3f6960-76ee-4ac8-82a4-4f6f6d0e2382"
        ButtonExportDBToMsExcel.KeyTip = "P"
        ButtonExportDBToMsExcel.Name = "ButtonExportDBToMsExcel"
        ExportDbToOpenOffice.CommandName = "ExportDbToOpenOffice"
        ExportDbToOpenOffice.Id = "c1cb6dd4-d7dd-4f03-ad71-0606033a66db"
        ExportDbToOpenOffice.KeyTip = "P"
        ExportDbToOpenOffice.Name = "ExportDbToOpenOffice"
        AdministrationTab.Controls.Add(Me.RibbonGroupLayout)
        AdministrationTab.Controls.Add(Me.RibbonGroupConfiguration)
        AdministrationTab.Controls.Add(Me.RibbonGroupBackup)
        AdministrationTab.KeyTip = "M"
        AdministrationTab.Name = "AdministrationTab"
        RibbonGroupLayout.CommandName = "RibbonGroupLayout"
        RibbonGroupLayout.Controls.Add(Me.ToggleButtonEditMode)
        RibbonGroupLayout.Controls.Add(Me.Separator59)
        RibbonGroupLayout.Controls.Add(Me.DropDownLayout)
        RibbonGroupLayout.Controls.Add(Me.ButtonMoveColumnLeft2)
        RibbonGroupLayout.Controls.Add(Me.ButtonMoveColumnRight2)
        RibbonGroupLayout.Controls.Add(Me.Separator50)
        RibbonGroupLayout.Controls.Add(Me.ButtonAddColumn)
        RibbonGroupLayout.Controls.Add(Me.ButtonAddSetOfFields2)
        RibbonGroupLayout.Controls.Add(Me.ButtonFieldsManager)
        RibbonGroupLayout.DialogLauncherButtonVisible = False
        RibbonGroupLayout.Name = "RibbonGroupLayout"
        ToggleButtonEditMode.CommandName = "EditMode"
        ToggleButtonEditMode.Id = "d28a10bf-d0c2-4acb-9a13-ea635d3b6580"
        ToggleButtonEditMode.Name = "ToggleButtonEditMode"
        Separator59.Id = "2df4571d-d415-4c3f-a49b-1fab3f0fe946"
        Separator59.Name = "Separator59"
        DropDownLayout.CommandName = "DropDownLayout"
        DropDownLayout.Id = "eb836228-b193-4199-b1bb-b235d533e603"
        DropDownLayout.KeyTip = "FD"
        DropDownLayout.Name = "DropDownLayout"
        DropDownLayout.Popup = Me.PopupMenu11
        PopupMenu11.Items.AddRange(New Elegant.Ui.Control() {Me.Separator46, Me.ButtonAddColumns, Me.ButtonAddReturnColumn, Me.ButtonAddSetOfFields, Me.ButtonInsertFreeField, Me.SplitButtonInsertSpecialColumn, Me.ButtonPasteColumns, Me.Separator44, Me.ButtonDeleteSelectedColumn, Me.ButtonCutSelectedColumn, Me.Separator47, Me.ButtonMoveColumnRight, Me.ButtonMoveColumnLeft, Me.Separator48, Me.ButtonDefaultLayout, Me.ButtonDefaultColumnTitles, Me.ButtonResetLayoutForUsers, Me.ButtonSaveColumnLayout, Me.ButtonLoadColumnLayout, Me.ButtonFieldManager})
        Separator46.Id = "92a70a62-8357-4517-9eab-4f1174b2cfe3"
        Separator46.Name = "Separator46"
        ButtonAddColumns.CommandName = "AddColumns"
        ButtonAddColumns.Id = "8b250682-e53c-49a4-96e1-1b345ec35640"
        ButtonAddColumns.Name = "ButtonAddColumns"
        ButtonAddReturnColumn.CommandName = "AddReturnColumn"
        ButtonAddReturnColumn.Id = "a286d642-dbc2-43a3-b76e-46831e8d6be1"
        ButtonAddReturnColumn.Name = "ButtonAddReturnColumn"
        ButtonAddSetOfFields.CommandName = "AddSetOfFields"
        ButtonAddSetOfFields.Id = "c5878efb-b4e1-4a03-af48-2b144373b531"
        ButtonAddSetOfFields.Name = "ButtonAddSetOfFields"
        ButtonInsertFreeField.CommandName = "InsertFreeField"
        ButtonInsertFreeField.Id = "66ad8d13-52f2-404e-84a4-a210684bd1c6"
        ButtonInsertFreeField.Name = "ButtonInsertFreeField"
        SplitButtonInsertSpecialColumn.CommandName = "InsertSpecialColumn"
        SplitButtonInsertSpecialColumn.Id = "bdcfcac6-324d-49e0-940c-89ca24515405"
        SplitButtonInsertSpecialColumn.Name = "SplitButtonInsertSpecialColumn"
        SplitButtonInsertSpecialColumn.Popup = Me.PopupMenu40
        PopupMenu40.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonOwner, Me.ButtonMergeID, Me.ButtonMergingDate, Me.ButtonSourceFile, Me.Separator92, Me.ButtonLanguages, Me.ButtonDocument, Me.ButtonWorkbook})
        ButtonOwner.CommandName = "InsertSpecialColumnOwner"
        ButtonOwner.Id = "3d982207-a816-43ec-a003-ba6fa0384c45"
        ButtonOwner.Name = "ButtonOwner"
        ButtonMergeID.CommandName = "InsertSpecialColumnMergeID"
        ButtonMergeID.Id = "8ad34d5a-159d-4c08-8d6a-f7e0f4525ff9"
        ButtonMergeID.Name = "ButtonMergeID"
        ButtonMergingDate.CommandName = "InsertSpecialColumnMergingDate"
        ButtonMergingDate.Id = "3d706aa1-dc91-42f7-aa25-54c4e705e370"

    End Sub

End Class
End Namespace

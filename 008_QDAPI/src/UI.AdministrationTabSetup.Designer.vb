Imports QDAPI.Elegant.Ui
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports QDAPI.Framework


Namespace QDAPI
Partial Public Class UI

    Private Sub InitializeComponentPart6()
        '
        'ButtonMergingDate
        '
        Me.ButtonMergingDate.Name = "ButtonMergingDate"
        '
        'ButtonSourceFile
        '
        Me.ButtonSourceFile.CommandName = "InsertSpecialColumnSourceFile"
        Me.ButtonSourceFile.Id = "b6b7d0a7-c9f8-43a8-8c35-da2995b9b525"
        Me.ButtonSourceFile.Name = "ButtonSourceFile"
        '
        'Separator92
        '
        Me.Separator92.Id = "2cf9dbfa-5777-42c8-8f50-bdbfc42d2c65"
        Me.Separator92.Name = "Separator92"
        '
        'ButtonLanguages
        '
        Me.ButtonLanguages.CommandName = "InsertSpecialColumnLanguages"
        Me.ButtonLanguages.Id = "f3d15e96-1c7b-4d54-a382-ce7b89f47d13"
        Me.ButtonLanguages.Name = "ButtonLanguages"
        '
        'ButtonDocument
        '
        Me.ButtonDocument.CommandName = "InsertSpecialColumnDocument"
        Me.ButtonDocument.Id = "6efa8b28-f024-4a7c-bd90-2277efce5232"
        Me.ButtonDocument.Name = "ButtonDocument"
        '
        'ButtonWorkbook
        '
        Me.ButtonWorkbook.CommandName = "InsertSpecialColumnWorkbook"
        Me.ButtonWorkbook.Id = "a26dbd53-bc91-487f-ba76-bc756fb56bca"
        Me.ButtonWorkbook.Name = "ButtonWorkbook"
        '
        'ButtonPasteColumns
        '
        Me.ButtonPasteColumns.CommandName = "PasteColumn"
        Me.ButtonPasteColumns.Id = "84939514-f748-417d-b7a4-82816383bbe0"
        Me.ButtonPasteColumns.Name = "ButtonPasteColumns"
        '
        'Separator44
        '
        Me.Separator44.Id = "62a40447-80a2-4c8f-9d5d-2df8f148505f"
        Me.Separator44.Name = "Separator44"
        '
        'ButtonDeleteSelectedColumn
        '
        Me.ButtonDeleteSelectedColumn.CommandName = "DeleteSelectedColumns"
        Me.ButtonDeleteSelectedColumn.Id = "173062c8-e7f2-4dc6-8f59-987457a859a0"
        Me.ButtonDeleteSelectedColumn.Name = "ButtonDeleteSelectedColumn"
        '
        'ButtonCutSelectedColumn
        '
        Me.ButtonCutSelectedColumn.CommandName = "CutSelectedColumns"
        Me.ButtonCutSelectedColumn.Id = "8810bfa0-c8e8-4434-852f-67b0c6af3727"
        Me.ButtonCutSelectedColumn.Name = "ButtonCutSelectedColumn"
        '
        'Separator47
        '
        Me.Separator47.Id = "6be5aa79-d10d-4c5b-b659-80f2c1f18611"
        Me.Separator47.Name = "Separator47"
        '
        'ButtonMoveColumnRight
        '
        Me.ButtonMoveColumnRight.CommandName = "MoveSelectedColumnRight"
        Me.ButtonMoveColumnRight.Id = "e6ebb136-f2c5-4ff5-b66d-8a9414cc6244"
        Me.ButtonMoveColumnRight.Name = "ButtonMoveColumnRight"
        '
        'ButtonMoveColumnLeft
        '
        Me.ButtonMoveColumnLeft.CommandName = "MoveSelectedColumnLeft"
        Me.ButtonMoveColumnLeft.Id = "982d0377-caff-49b5-9772-c2dcb3cb76d8"
        Me.ButtonMoveColumnLeft.Name = "ButtonMoveColumnLeft"
        '
        'Separator48
        '
        Me.Separator48.Id = "753dd514-8a5c-48d6-9c09-f0db26422818"
        Me.Separator48.Name = "Separator48"
        '
        'ButtonDefaultLayout
        '
        Me.ButtonDefaultLayout.CommandName = "DefaultLayout"
        Me.ButtonDefaultLayout.Id = "700d9bcf-5434-4084-9de6-a8b8505705bf"
        Me.ButtonDefaultLayout.Name = "ButtonDefaultLayout"
        '
        'ButtonDefaultColumnTitles
        '
        Me.ButtonDefaultColumnTitles.CommandName = "DefaultColumnTitles"
        Me.ButtonDefaultColumnTitles.Id = "3c7ef6e5-5126-4c11-8829-de08346b9c88"
        Me.ButtonDefaultColumnTitles.Name = "ButtonDefaultColumnTitles"
        '
        'ButtonResetLayoutForUsers
        '
        Me.ButtonResetLayoutForUsers.CommandName = "ResetColumnLayout"
        Me.ButtonResetLayoutForUsers.Id = "a5e9ca2f-f24a-49fd-932e-9338951f39b6"
        Me.ButtonResetLayoutForUsers.Name = "ButtonResetLayoutForUsers"
        '
        'ButtonSaveColumnLayout
        '
        Me.ButtonSaveColumnLayout.CommandName = "SaveColumnLayout"
        Me.ButtonSaveColumnLayout.Id = "fdc52378-eab9-455d-80d3-7714dcb7a3d8"
        Me.ButtonSaveColumnLayout.Name = "ButtonSaveColumnLayout"
        '
        'ButtonLoadColumnLayout
        '
        Me.ButtonLoadColumnLayout.CommandName = "LoadColumnLayout"
        Me.ButtonLoadColumnLayout.Id = "81484e02-7207-453a-8ab2-d56c382b6ac3"
        Me.ButtonLoadColumnLayout.Name = "ButtonLoadColumnLayout"
        '
        'ButtonFieldManager
        '
        Me.ButtonFieldManager.CommandName = "FieldsManager"
        Me.ButtonFieldManager.Id = "39530b9c-eea7-43e7-b6ee-d4430e0a9d15"
        Me.ButtonFieldManager.Name = "ButtonFieldManager"
        '
        'ButtonMoveColumnLeft2
        '
        Me.ButtonMoveColumnLeft2.CommandName = "MoveSelectedColumnLeft"
        Me.ButtonMoveColumnLeft2.Id = "dcfea233-0e96-4da2-94c0-8ab6ded860e4"
        Me.ButtonMoveColumnLeft2.KeyTip = "G"
        Me.ButtonMoveColumnLeft2.Name = "ButtonMoveColumnLeft2"
        '
        'ButtonMoveColumnRight2
        '
        Me.ButtonMoveColumnRight2.CommandName = "MoveSelectedColumnRight"
        Me.ButtonMoveColumnRight2.Id = "709ca238-a83f-4d20-bea2-6b03f0b425f1"
        Me.ButtonMoveColumnRight2.KeyTip = "G"
        Me.ButtonMoveColumnRight2.Name = "ButtonMoveColumnRight2"
        '
        'Separator50
        '
        Me.Separator50.Id = "af85a164-3e0c-4bd0-8441-7bd080988e6f"
        Me.Separator50.Name = "Separator50"
        '
        'ButtonAddColumn
        '
        Me.ButtonAddColumn.CommandName = "AddColumns"
        Me.ButtonAddColumn.Id = "40a47320-c679-4f9f-9150-65dc824a74e3"
        Me.ButtonAddColumn.KeyTip = "G"
        Me.ButtonAddColumn.Name = "ButtonAddColumn"
        '
        'ButtonAddSetOfFields2
        '
        Me.ButtonAddSetOfFields2.CommandName = "AddSetOfFields"
        Me.ButtonAddSetOfFields2.Id = "ba1f3060-5b20-48ee-bfd3-699b60931376"
        Me.ButtonAddSetOfFields2.KeyTip = "G"
        Me.ButtonAddSetOfFields2.Name = "ButtonAddSetOfFields2"
        '
        'ButtonFieldsManager
        '
        Me.ButtonFieldsManager.CommandName = "FieldsManager"
        Me.ButtonFieldsManager.Id = "7f4245b7-7a89-4ba3-9e22-339aa6f7dddf"
        Me.ButtonFieldsManager.KeyTip = "P"
        Me.ButtonFieldsManager.Name = "ButtonFieldsManager"
        '
        'RibbonGroupConfiguration
        '
        Me.RibbonGroupConfiguration.CommandName = "RibbonGroupConfiguration"
        Me.RibbonGroupConfiguration.Controls.Add(Me.ButtonPermissions)
        Me.RibbonGroupConfiguration.Controls.Add(Me.ButtonNumberingRules2)
        Me.RibbonGroupConfiguration.Controls.Add(Me.DropDownGeneralSettings)
        Me.RibbonGroupConfiguration.DialogLauncherButtonVisible = False
        Me.RibbonGroupConfiguration.Name = "RibbonGroupConfiguration"
        '
        'ButtonPermissions
        '
        Me.ButtonPermissions.CommandName = "Permissions"
        Me.ButtonPermissions.Id = "ef4d6178-b2a8-4fe3-9f92-24e4f92d64a0"
        Me.ButtonPermissions.Name = "ButtonPermissions"
        '
        'ButtonNumberingRules2
        '
        Me.ButtonNumberingRules2.CommandName = "NumberingRules"
        Me.ButtonNumberingRules2.Id = "c45eb6b1-cc71-48d1-be01-f180b89de43a"
        Me.ButtonNumberingRules2.Name = "ButtonNumberingRules2"
        '
        'DropDownGeneralSettings
        '
        Me.DropDownGeneralSettings.Id = "45e28c86-5a3b-4305-b2dc-0233af0fd2b8"
        Me.DropDownGeneralSettings.Name = "DropDownGeneralSettings"
        Me.DropDownGeneralSettings.Popup = Me.PopupMenu50
        '
        'PopupMenu50
        '
        Me.PopupMenu50.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonPerformanceTuning, Me.ButtonDomainSettings, Me.ButtonOpenLogFilesMnu, Me.ButtonGeneralSettings, Me.Separator120, Me.ButtonCustomizeRibbonMnu})
        '
        'ButtonGeneralSettings
        '
        Me.ButtonGeneralSettings.CommandName = "GeneralSettings"
        Me.ButtonGeneralSettings.Id = "de543ef3-b232-4d46-871c-a671a7ce5462"
        Me.ButtonGeneralSettings.Name = "ButtonGeneralSettings"
        '
        'RibbonGroupBackup
        '
        Me.RibbonGroupBackup.CommandName = "RibbonGroupBackup"
        Me.RibbonGroupBackup.Controls.Add(Me.DropDownBackup)
        Me.RibbonGroupBackup.Controls.Add(Me.DropDownArchive)
        Me.RibbonGroupBackup.DialogLauncherButtonVisible = False
        Me.RibbonGroupBackup.Name = "RibbonGroupBackup"
        '
        'DropDownBackup
        '
        Me.DropDownBackup.CommandName = "DropDownBackup"
        Me.DropDownBackup.Id = "0ac9b82d-527a-4922-b6a9-f5d05b8e083f"
        Me.DropDownBackup.Name = "DropDownBackup"
        Me.DropDownBackup.Popup = Me.PopupMenu21
        '
        'PopupMenu21
        '
        Me.PopupMenu21.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonBackupSettings, Me.ButtonMakeBackup})
        '
        'ButtonBackupSettings
        '
        Me.ButtonBackupSettings.CommandName = "BackupSettings"
        Me.ButtonBackupSettings.Id = "20d98796-469c-4125-9a73-655158ff8c4d"
        Me.ButtonBackupSettings.Name = "ButtonBackupSettings"
        '
        'ButtonMakeBackup
        '
        Me.ButtonMakeBackup.CommandName = "MakeBackup"
        Me.ButtonMakeBackup.Id = "6827b1f6-b2a3-471d-b097-aa1879d74d79"
        Me.ButtonMakeBackup.Name = "ButtonMakeBackup"
        '
        'DropDownArchive
        '
        Me.DropDownArchive.CommandName = "DropDownArchive"
        Me.DropDownArchive.Id = "77664f5b-75a3-46c6-b25a-f4b83bc9849a"
        Me.DropDownArchive.Name = "DropDownArchive"
        Me.DropDownArchive.Popup = Me.PopupMenu22
        '
        'PopupMenu22
        '
        Me.PopupMenu22.Items.AddRange(New Elegant.Ui.Control() {Me.ButtonMoveFiles, Me.ButtonRemoveSelection})
        '
        'ButtonMoveFiles
        '
        Me.ButtonMoveFiles.CommandName = "MoveFiles"
        Me.ButtonMoveFiles.Id = "2b6bb3bd-08dd-4ef2-90d0-1f1e1c1c3358"
        Me.ButtonMoveFiles.Name = "ButtonMoveFiles"
        '
        'ButtonRemoveSelection
        '
        Me.ButtonRemoveSelection.CommandName = "RemoveSelection"
        Me.ButtonRemoveSelection.Id = "3955839f-7c3e-489c-bea9-8d0a107a8499"
        Me.ButtonRemoveSelection.Name = "ButtonRemoveSelection"
        '
        'ButtonEditProjectVariables
        '
        Me.ButtonEditProjectVariables.CommandName = "EditProjectVariables"
        Me.ButtonEditProjectVariables.Id = "a5593230-cda4-492e-8842-856ec208290d"
        Me.ButtonEditProjectVariables.Name = "ButtonEditProjectVariables"
        '
        'SetNumberingValueOfNumberingButton
        '
        Me.SetNumberingValueOfNumberingButton.CommandName = "SetNumberingValue"
        Me.SetNumberingValueOfNumberingButton.Id = "bc7b558b-afce-4504-8eb0-a159b5aeb850"
        Me.SetNumberingValueOfNumberingButton.KeyTip = "V"
        Me.SetNumberingValueOfNumberingButton.Name = "SetNumberingValueOfNumberingButto" &
    "n"
        '
        'button33
        '
        Me.button33.CommandName = "CreateTable"
        Me.button33.Id = "6985754e-10e4-4ebf-9962-e4cf87ef5fcb"
        Me.button33.KeyTip = "C"
        Me.button33.Name = "button33"
        '
        'SaveOfApplicationMenuButton
        '
        Me.SaveOfApplicationMenuButton.Id = "cd754006-931a-43a7-9fb4-88c3fd1486ec"
        Me.SaveOfApplicationMenuButton.KeyTip = "S"
        Me.SaveOfApplicationMenuButton.Name = "SaveOfApplicationMenuButton"
        '
        'Button126
        '
        Me.Button126.Id = "b9be4fa1-2dc9-4a45-9db2-eadf6fba92f1"
        Me.Button126.Name = "Button126"
        '
        'Button47
        '
        Me.Button47.Id = "d9f6e4d0-9ee0-47f3-8b09-b1b1d6804a37"
        Me.Button47.Name = "Button47"
        '
        'Button3
        '
        Me.Button3.CommandName = "CutCells"
        Me.Button3.Id = "c684e15b-7ef4-4032-98c3-7c3625631db6"
        Me.Button3.Name = "Button3"
        '
        'Button5
        '
        Me.Button5.CommandName = "CutCells"
        Me.Button5.Id = "cd3b2726-9987-46df-961d-6034c9156edd"
        Me.Button5.Name = "Button5"
        '
        'Button26
        '
        Me.Button26.CommandName = "CutCells"
        Me.Button26.Id = "1103e241-473e-4092-9f38-edc4ad28d3c7"
        Me.Button26.Name = "Button26"
        '
        'Button4
        '
        Me.Button4.CommandName = "CopyCells"
        Me.Button4.Id = "ce9031d3-58ad-4a9d-a377-59e0048b8bcf"
        Me.Button4.Name = "Button4"
        '
        'Button37
        '
        Me.Button37.CommandName = "CopyCells"
        Me.Button37.Id = "9671b0df-5a12-4c5f-a3ce-9ea53614b678"
        Me.Button37.Name = "Button37"
        '
        'Button44
        '
        Me.Button44.CommandName = "InsertTask"
        Me.Button44.Id = "50ebd25c-06b0-4a6e-90c3-bcad5f4e7d4d"
        Me.Button44.Name = "Button44"
        '
        'Button45
        '
        Me.Button45.CommandName = "InsertTask"
        Me.Button45.Id = "aabbfa5f-fd6e-486a-9f69-4213ba87b97f"
        Me.Button45.Name = "Button45"
        '
        'Button46
        '
        Me.Button46.CommandName = "InsertTask"
        Me.Button46.Id = "eaf42324-8336-4429-9c4a-42a93691214d"
        Me.Button46.Name = "Button46"
        '
        'Button48
        '
        Me.Button48.CommandName = "InsertTask"
        Me.Button48.Id = "15d5e53d-0621-4384-984b-726f1cb8f2a9"
        Me.Button48.Name = "Button48"
        '
        'Separator95
        '
        Me.Separator95.Id = "c355e67a-139d-468b-9135-b97d3345f7a9"
        Me.Separator95.Name = "Separator95"
        '
        'DropDown3
        '
        Me.DropDown3.CommandName = "DropDownRemoveForcedValues"
        Me.DropDown3.Id = "02b6d9db-1a9e-4801-8e4a-5058c1372ce4"
        Me.DropDown3.Name = "DropDown3"
        Me.DropDown3.Popup = Me.PopupMenu9
        '
        'ToggleButton22
        '
        Me.ToggleButton22.CommandName = "ShowAllRows"
        Me.ToggleButton22.Id = "77ff747f-795a-43dd-be24-5f7927f8c631"
        Me.ToggleButton22.Name = "ToggleButton22"
        '
        'Button29
        '
        Me.Button29.Id = "ffe7e108-9d83-46f4-9248-82600359ea47"
        Me.Button29.Name = "Button29"
        '
        'Button43
        '
        Me.Button43.Id = "1e891262-ba25-42fd-8735-3fc5c7758fbf"
        Me.Button43.Name = "Button43"
        '
        'Button52
        '
        Me.Button52.Id = "128ff1c6-1d05-459b-b976-b7b63dd5b25b"
        Me.Button52.Name = "Button52"
        '
        'Separator124
        '
        Me.Separator124.Id = "a4858540-262c-4e69-83f3-1fc835087e91"
        Me.Separator124.Name = "Separator124"
        '
        'Button53
        '
        Me.Button53.Id = "b3daa507-c2c9-4f2c-8e5a-dae70cde4598"
        Me.Button53.Name = "Button53"
        '
        'Button54
        '
        Me.Button54.Id = "0e0c27ea-bce4-47f8-af98-1467894c395f"
        Me.Button54.Name = "Button54"
        '
        'Separator18
        '
        Me.Separator18.Id = "43310d06-c4f4-4d14-8f82-ea54c5605599"
        Me.Separator18.Name = "Separator18"
        '
        'Separator125
        '
        Me.Separator125.Id = "2a09cb3b-ac95-4082-a50b-b1c1ba25792d"
        Me.Separator125.Name = "Separator125"
        '
        'FormControlsHorizontalLayoutPanel
        '
        Me.FormControlsHorizontalLayoutPanel.Controls.Add(Me.ShowContextualTabsCheckBox)
        Me.FormControlsHorizontalLayoutPanel.Controls.Add(Me.RTLCheckBox)
        Me.FormControlsHorizontalLayoutPanel.Controls.Add(Me.VisualThemeComboBox)
        Me.FormControlsHorizontalLayoutPanel.Controls.Add(Me.ApplicationButtonStyleComboBox)
        Me.FormControlsHorizontalLayoutPanel.Name = "FormControlsHorizontalLayoutPanel"
        '
        'ShowContextualTabsCheckBox
        '
        Me.ShowContextualTabsCheckBox.Checked = True
        Me.ShowContextualTabsCheckBox.CheckState = CheckState2.Checked
        Me.ShowContextualTabsCheckBox.Id = "a9ff59d2-3818-4470-aa17-a4a650f801fc"
        Me.ShowContextualTabsCheckBox.Name = "ShowContextualTabsCheckBox"
        '
        'RTLCheckBox
        '
        Me.RTLCheckBox.Id = "e645f602-e36c-470b-b8f6-ebef8e95c3e7"
        Me.RTLCheckBox.Name = "RTLCheckBox"
        '
        'VisualThemeComboBox
        '
        Me.VisualThemeComboBox.Editable = False
        Me.VisualThemeComboBox.FormattingEnabled = True
        Me.VisualThemeComboBox.Id = "49208c07-e06a-49c1-b497-eea774c7c4e1"
        Me.VisualThemeComboBox.Name = "VisualThemeComboBox"
        '
        'ApplicationButtonStyleComboBox
        '
        Me.ApplicationButtonStyleComboBox.Editable = False
        Me.ApplicationButtonStyleComboBox.FormattingEnabled = False
        Me.ApplicationButtonStyleComboBox.Id = "829b74a0-12b7-401c-a05d-16b55dde70e9"
        Me.ApplicationButtonStyleComboBox.Name = "ApplicationButtonStyleComboBox"
        '
        'Separator129
        '
        Me.Separator129.Id = "26a1df29-88af-4eb9-a514-0dadbf4787e8"
        Me.Separator129.Name = "Separator129"
        '
        'ToggleButtonMapNegotiation
        '
        Me.ToggleButtonMapNegotiation.Id = "e6814d52-919b-4cb4-b56c-b0a7ca0ee38e"
        Me.ToggleButtonMapNegotiation.Name = "ToggleButtonMapNegotiation"
        '
        'ToggleButtonMapEfficiency
        '
        Me.ToggleButtonMapEfficiency.Id = "fc9b83ba-d187-4e3c-9246-9f0d487b1243"
        Me.ToggleButtonMapEfficiency.Name = "ToggleButtonMapEfficiency"
        '
    End Sub

End Class
End Namespace

Option Explicit On
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.Transactions
Imports DevExpress.XtraEditors.Repository
Imports DocumentFormat.OpenXml.Bibliography
Imports Qdv.CommonApi
Imports LorsaTro.Data
Imports QdvUserApi = Qdv.userapi
Imports LorsaTro.Common
Imports QDAPI.Windows
Imports System.Windows.Forms.Design
Imports System.Data.SqlTypes
Imports Qdv.AddInApi
Imports KsGanttApi = KS.Gantt
Imports QDAPI.Elegant.Ui
Imports DevExpress.XtraEditors
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DevExpress.Utils


Namespace QDAPI
Partial Public Class UI


    ''' <summary>
    ''' Controls part 4
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeComponentPart4()
        Me.DropDownCreateDatabase.Popup = Me.PopupMenu7
        Me.PopupMenu7.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonBuildEstimateDatabase, Me.ButtonBuildContractDatabase})
        '
        'ButtonBuildEstimateDatabase
        '
        Me.ButtonBuildEstimateDatabase.CommandName = "BuildEstimateDatabase"
        Me.ButtonBuildEstimateDatabase.Id = "d09a99fd-2664-4920-8fcc-1b510ab029bc"
        Me.ButtonBuildEstimateDatabase.Name = "ButtonBuildEstimateDatabase"
        '
        'ButtonBuildContractDatabase
        '
        Me.ButtonBuildContractDatabase.CommandName = "BuildContractDatabase"
        Me.ButtonBuildContractDatabase.Id = "86941c2c-2eb2-4f36-90f7-f42afee6b92c"
        Me.ButtonBuildContractDatabase.Name = "ButtonBuildContractDatabase"
        '
        'RibbonGroupFormulas
        '
        Me.RibbonGroupFormulas.CommandName = "RibbonGroupFormulas"
        Me.RibbonGroupFormulas.Controls.Add(Me.DropDownGlobalVariables)
        Me.RibbonGroupFormulas.Controls.Add(Me.ButtonManageNames)
        Me.RibbonGroupFormulas.Controls.Add(Me.ButtonPasteName)
        Me.RibbonGroupFormulas.Controls.Add(Me.ButtonWriteVariables)
        Me.RibbonGroupFormulas.Controls.Add(Me.DropDownTargetValue)
        Me.RibbonGroupFormulas.DialogLauncherButtonVisible = False
        Me.RibbonGroupFormulas.Name = "RibbonGroupFormulas"
        '
        'DropDownGlobalVariables
        '
        Me.DropDownGlobalVariables.CommandName = "DropDownGlobalVariables"
        Me.DropDownGlobalVariables.Id = "b7be0e11-e7ed-4237-88f1-e3e1136a5edf"
        Me.DropDownGlobalVariables.KeyTip = "FD"
        Me.DropDownGlobalVariables.Name = "DropDownGlobalVariables"
        Me.DropDownGlobalVariables.Popup = Me.PopupMenu6
        '
        'PopupMenu6
        '
        Me.PopupMenu6.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonViewGlobalVariables, Me.ButtonEditGlobalVariables, Me.ButtonRemovePMPVariables})
        '
        'ButtonViewGlobalVariables
        '
        Me.ButtonViewGlobalVariables.CommandName = "ViewGlobalVariables"
        Me.ButtonViewGlobalVariables.Id = "8f492351-a9ef-447a-9c5b-43abaf194ca7"
        Me.ButtonViewGlobalVariables.Name = "ButtonViewGlobalVariables"
        '
        'ButtonEditGlobalVariables
        '
        Me.ButtonEditGlobalVariables.CommandName = "EditGlobalVariables"
        Me.ButtonEditGlobalVariables.Id = "f5ff8ee6-71c9-4740-bd8d-c3a2a65504cc"
        Me.ButtonEditGlobalVariables.Name = "ButtonEditGlobalVariables"
        '
        'ButtonRemovePMPVariables
        '
        Me.ButtonRemovePMPVariables.CommandName = "RemovePMPVariables"
        Me.ButtonRemovePMPVariables.Id = "11bb10b5-1376-443a-bc45-33d53e405906"
        Me.ButtonRemovePMPVariables.Name = "ButtonRemovePMPVariables"
        '
        'ButtonManageNames
        '
        Me.ButtonManageNames.CommandName = "ManageNames"
        Me.ButtonManageNames.Id = "2b56fd2f-23c5-47e6-9608-64a158b400f8"
        Me.ButtonManageNames.KeyTip = "X"
        Me.ButtonManageNames.Name = "ButtonManageNames"
        '
        'ButtonPasteName
        '
        Me.ButtonPasteName.CommandName = "PasteName"
        Me.ButtonPasteName.Id = "61744311-7b81-4750-a9cd-3caf32d3daa5"
        Me.ButtonPasteName.KeyTip = "X"
        Me.ButtonPasteName.Name = "ButtonPasteName"
        '
        'ButtonWriteVariables
        '
        Me.ButtonWriteVariables.CommandName = "WriteVariable"
        Me.ButtonWriteVariables.Id = "320f4c3e-039d-4580-9e9a-34643ea31a01"
        Me.ButtonWriteVariables.KeyTip = "X"
        Me.ButtonWriteVariables.Name = "ButtonWriteVariables"
        '
        'DropDownTargetValue
        '
        Me.DropDownTargetValue.CommandName = "DropDownTargetValue"
        Me.DropDownTargetValue.Id = "bb13a5ff-c052-4e70-a8b5-62b520929290"
        Me.DropDownTargetValue.KeyTip = "FD"
        Me.DropDownTargetValue.Name = "DropDownTargetValue"
        Me.DropDownTargetValue.Popup = Me.PopupMenu8
        '
        'PopupMenu8
        '
        Me.PopupMenu8.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator102, Me.ButtonSettingsTargetValue, Me.ButtonSetCompensationRow, Me.ButtonReachCompensationRow})
        '
        'Separator102
        '
        Me.Separator102.Id = "6b21cf22-36fe-4c71-ae18-416487d3d7bb"
        Me.Separator102.Name = "Separator102"
        '
        'ButtonSettingsTargetValue
        '
        Me.ButtonSettingsTargetValue.CommandName = "SettingsTargetValue"
        Me.ButtonSettingsTargetValue.Id = "20249b4e-2005-4128-b318-a4cc28cd0b67"
        Me.ButtonSettingsTargetValue.Name = "ButtonSettingsTargetValue"
        '
        'ButtonSetCompensationRow
        '
        Me.ButtonSetCompensationRow.CommandName = "SetCompensationRow"
        Me.ButtonSetCompensationRow.Id = "f52c8c57-2a50-473b-a0f5-85e247c1be37"
        Me.ButtonSetCompensationRow.Name = "ButtonSetCompensationRow"
        '
        'ButtonReachCompensationRow
        '
        Me.ButtonReachCompensationRow.CommandName = "ReachCompensationRow"
        Me.ButtonReachCompensationRow.Id = "a883f6b6-0eeb-4a39-84b1-9721adbe724c"
        Me.ButtonReachCompensationRow.Name = "ButtonReachCompensationRow"
        '
        'RibbonGroupUserMacro
        '
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro1)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro2)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro3)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro4)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro5)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro6)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro7)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro8)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro9)
        Me.RibbonGroupUserMacro.Controls.Add(Me.ButtonUserMacro10)
        Me.RibbonGroupUserMacro.DialogLauncherButtonVisible = False
        Me.RibbonGroupUserMacro.Name = "RibbonGroupUserMacro"
        '
        'ButtonUserMacro1
        '
        Me.ButtonUserMacro1.CommandName = "UserMacro1"
        Me.ButtonUserMacro1.Id = "0d27e271-8395-4154-a351-58104c2ba2b3"
        Me.ButtonUserMacro1.Name = "ButtonUserMacro1"
        '
        'ButtonUserMacro2
        '
        Me.ButtonUserMacro2.CommandName = "UserMacro2"
        Me.ButtonUserMacro2.Id = "10d2fb0c-c406-47a1-91d0-a84139630535"
        Me.ButtonUserMacro2.Name = "ButtonUserMacro2"
        '
        'ButtonUserMacro3
        '
        Me.ButtonUserMacro3.CommandName = "UserMacro3"
        Me.ButtonUserMacro3.Id = "da624dc5-be94-4379-9817-7fed04bb23a4"
        Me.ButtonUserMacro3.Name = "ButtonUserMacro3"
        '
        'ButtonUserMacro4
        '
        Me.ButtonUserMacro4.CommandName = "UserMacro4"
        Me.ButtonUserMacro4.Id = "8ae8b098-b588-458a-b35c-c892fcfba65e"
        Me.ButtonUserMacro4.Name = "ButtonUserMacro4"
        '
        'ButtonUserMacro5
        '
        Me.ButtonUserMacro5.CommandName = "UserMacro5"
        Me.ButtonUserMacro5.Id = "505cd701-40ba-40b7-a294-6442f22ce92e"
        Me.ButtonUserMacro5.Name = "ButtonUserMacro5"
        '
        'ButtonUserMacro6
        '
        Me.ButtonUserMacro6.CommandName = "UserMacro6"
        Me.ButtonUserMacro6.Id = "123ea178-8c92-41fd-b040-21ff7d179a4e"
        Me.ButtonUserMacro6.Name = "ButtonUserMacro6"
        '
        'ButtonUserMacro7
        '
        Me.ButtonUserMacro7.CommandName = "UserMacro7"
        Me.ButtonUserMacro7.Id = "b54782f0-42bc-4a95-82b4-5f25e660111d"
        Me.ButtonUserMacro7.Name = "ButtonUserMacro7"
        '
        'ButtonUserMacro8
        '
        Me.ButtonUserMacro8.CommandName = "UserMacro8"
        Me.ButtonUserMacro8.Id = "813c30c8-7bce-4c41-a20a-cd3fe71ee89b"
        Me.ButtonUserMacro8.Name = "ButtonUserMacro8"
        '
        'ButtonUserMacro9
        '
        Me.ButtonUserMacro9.CommandName = "UserMacro9"
        Me.ButtonUserMacro9.Id = "224ab648-0985-4e91-ac76-2f3c5be31bea"
        Me.ButtonUserMacro9.Name = "ButtonUserMacro9"
        '
        'ButtonUserMacro10
        '
        Me.ButtonUserMacro10.CommandName = "UserMacro10"
        Me.ButtonUserMacro10.Id = "204c899f-cf7c-43a7-99e5-ba54def1c2fb"
        Me.ButtonUserMacro10.Name = "ButtonUserMacro10"
        '
        'ButtonShortSave
        '
        Me.ButtonShortSave.CommandName = "Save"
        Me.ButtonShortSave.Id = "63a1f581-bea8-416b-98ad-6fbeaf17f1e6"
        Me.ButtonShortSave.KeyTip = "X"
        Me.ButtonShortSave.Name = "ButtonShortSave"
        '
        'DropDownUndo
        '
        Me.DropDownUndo.CommandName = "Undo"
        Me.DropDownUndo.Id = "017283e9-34c0-42ba-82b3-3b00e7a3e93f"
        Me.DropDownUndo.Name = "DropDownUndo"
        Me.DropDownUndo.Popup = Me.UndoMenu
        '
        'UndoMenu
        '
        Me.UndoMenu.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonUndo1, Me.ButtonUndo2})
        '
        'ButtonUndo1
        '
        Me.ButtonUndo1.CommandName = "UndoMenu"
        Me.ButtonUndo1.Id = "c0b9d620-1614-494d-8ff0-0db58dba7b20"
        Me.ButtonUndo1.Name = "ButtonUndo1"
        '
        'ButtonUndo2
        '
        Me.ButtonUndo2.CommandName = "UndoMenu"
        Me.ButtonUndo2.Id = "95295600-0c2e-4e2d-afe4-a93f35c2f629"
        Me.ButtonUndo2.Name = "ButtonUndo2"
        '
        'DropDownRedo
        '
        Me.DropDownRedo.CommandName = "Redo"
        Me.DropDownRedo.Id = "638cccd5-5a67-42a4-846e-eedd7a85849a"
        Me.DropDownRedo.Name = "DropDownRedo"
        Me.DropDownRedo.Popup = Me.RedoMenu
        '
        'RedoMenu
        '
        Me.RedoMenu.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Button122, Me.UndoButton})
        '
        'Button122
        '
        Me.Button122.CommandName = "RedoMenu"
        Me.Button122.Id = "990305c6-381e-4e0e-a098-48cb3b6be44d"
        Me.Button122.Name = "Button122"
        '
        'UndoButton
        '
        Me.UndoButton.CommandName = "RedoMenu"
        Me.UndoButton.Id = "9877cdb2-f6de-409d-817a-e6dd5d63fa07"
        Me.UndoButton.Name = "UndoButton"
        '
        'HomeTab
        '
        Me.HomeTab.CommandName = "HomeTabClicked"
        Me.HomeTab.Controls.Add(Me.RibbonGroupGlossary)
        Me.HomeTab.Controls.Add(Me.RibbonGroupFont)
        Me.HomeTab.Controls.Add(Me.RibbonGroupAlignment)
        Me.HomeTab.Controls.Add(Me.RibbonGroupNavigate)
        Me.HomeTab.Controls.Add(Me.RibbonGroupCells)
        Me.HomeTab.Controls.Add(Me.RibbonGroupCompute)
        Me.HomeTab.Controls.Add(Me.RibbonGroupHidden)
        Me.HomeTab.KeyTip = "H"
        Me.HomeTab.Name = "HomeTab"
        '
        'RibbonGroupGlossary
        '
        Me.RibbonGroupGlossary.CommandName = "RibbonGroupGlossary"
        Me.RibbonGroupGlossary.Controls.Add(Me.DropDownPaste)
        Me.RibbonGroupGlossary.Controls.Add(Me.DropDownCut)
        Me.RibbonGroupGlossary.Controls.Add(Me.DropDownCopy)
        Me.RibbonGroupGlossary.Controls.Add(Me.ToggleButtonFormatPainter)
        Me.RibbonGroupGlossary.DialogLauncherButtonCommandName = "Glossary"
        Me.RibbonGroupGlossary.KeyTip = "ZC"
        Me.RibbonGroupGlossary.Name = "RibbonGroupGlossary"
        '
        'DropDownPaste
        '
        Me.DropDownPaste.CommandName = "DropDownPaste"
        Me.DropDownPaste.Id = "39fb253f-bf35-4a04-be1d-039c5ef171d7"
        Me.DropDownPaste.KeyTip = "FD"
        Me.DropDownPaste.Name = "DropDownPaste"
        Me.DropDownPaste.Popup = Me.PopupMenuPaste
        '
        'PopupMenuPaste
        '
        Me.PopupMenuPaste.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonPasteCells, Me.ButtonPasteRows, Me.ButtonPasteSpecial, Me.Separator103, Me.ButtonPasteTaskOrBranchSameLevel, Me.ButtonPasteTaskOrBranchNextLevel})
        '
        'ButtonPasteCells
        '
        Me.ButtonPasteCells.CommandName = "PasteCells"
        Me.ButtonPasteCells.Id = "c84dbdc8-b84e-4c88-bc30-f7749b755eb1"
        Me.ButtonPasteCells.Name = "ButtonPasteCells"
        '
        'ButtonPasteRows
        '
        Me.ButtonPasteRows.CommandName = "PasteRows"
        Me.ButtonPasteRows.Id = "a7b65a17-c8de-4c41-8fb3-6a6abc6b7961"
        Me.ButtonPasteRows.Name = "ButtonPasteRows"
        '
        'ButtonPasteSpecial
        '
        Me.ButtonPasteSpecial.CommandName = "PasteSpecial"
        Me.ButtonPasteSpecial.Id = "50c97c45-42eb-42da-8963-6996271b0f77"
        Me.ButtonPasteSpecial.Name = "ButtonPasteSpecial"
        '
        'Separator103
        '
        Me.Separator103.Id = "54abbc41-bcf8-45dc-b446-db39eb082abc"
        Me.Separator103.Name = "Separator103"
        '
        'ButtonPasteTaskOrBranchSameLevel
        '
        Me.ButtonPasteTaskOrBranchSameLevel.CommandName = "PasteTaskOrBranchSameLevel"
        Me.ButtonPasteTaskOrBranchSameLevel.Id = "3ad00a80-2c67-4579-9599-9909f34be647"
        Me.ButtonPasteTaskOrBranchSameLevel.Name = "ButtonPasteTaskOrBranchSameLevel"
        '
        'ButtonPasteTaskOrBranchNextLevel
        '
        Me.ButtonPasteTaskOrBranchNextLevel.CommandName = "PasteTaskOrBranchNextLevel"
        Me.ButtonPasteTaskOrBranchNextLevel.Id = "0aadb3d0-cade-48e4-a3f8-7d161f95b605"
        Me.ButtonPasteTaskOrBranchNextLevel.Name = "ButtonPasteTaskOrBranchNextLevel"
        '
        'DropDownCut
        '
        Me.DropDownCut.CommandName = "DropDownCut"
        Me.DropDownCut.Id = "5d9e6fc5-671d-4ae4-ba9e-ddb67d3e6fd9"
        Me.DropDownCut.KeyTip = "AG"
        Me.DropDownCut.Name = "DropDownCut"
        Me.DropDownCut.Popup = Me.popupMenuCut
        '
        'popupMenuCut
        '
        Me.popupMenuCut.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonCutCells, Me.ButtonCutRows, Me.Separator104, Me.ButtonCutTaskOrBranch})
        '
        'ButtonCutCells
        '
        Me.ButtonCutCells.CommandName = "CutCells"
        Me.ButtonCutCells.Id = "b7090d3e-2f68-4428-83bf-c664868413ed"
        Me.ButtonCutCells.Name = "ButtonCutCells"
        '
        'ButtonCutRows
        '
        Me.ButtonCutRows.CommandName = "CutRows"
        Me.ButtonCutRows.Id = "1e302eaa-145c-408c-bfc8-de240d9841e1"
        Me.ButtonCutRows.Name = "ButtonCutRows"
        '
        'Separator104
        '
        Me.Separator104.Id = "9853178b-7b06-493c-999e-09aa2c03f9ee"
        Me.Separator104.Name = "Separator104"
        '
        'ButtonCutTaskOrBranch
        '
        Me.ButtonCutTaskOrBranch.CommandName = "CutTaskOrBranch"
        Me.ButtonCutTaskOrBranch.Id = "b2e6f07b-940c-46c1-9cab-ab76434bf05c"
        Me.ButtonCutTaskOrBranch.Name = "ButtonCutTaskOrBranch"
        '
        'DropDownCopy
        '
        Me.DropDownCopy.CommandName = "DropDownCopy"
        Me.DropDownCopy.Id = "cd0add95-d076-4b4b-8f73-856fed8a7aea"
        Me.DropDownCopy.KeyTip = "AG"
        Me.DropDownCopy.Name = "DropDownCopy"
        Me.DropDownCopy.Popup = Me.PopupMenuCopy
        '
        'PopupMenuCopy
        '
        Me.PopupMenuCopy.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonCopyCells, Me.ButtonCopyRows, Me.Separator105, Me.ButtonCopyTaskOrBranch})
        '
        'ButtonCopyCells
        '
        Me.ButtonCopyCells.CommandName = "CopyCells"
        Me.ButtonCopyCells.Id = "a8ef7d52-d62d-4747-b1d5-6e1557dc9d5f"
        Me.ButtonCopyCells.Name = "ButtonCopyCells"
        '
        'ButtonCopyRows
        '
        Me.ButtonCopyRows.CommandName = "CopyRows"
        Me.ButtonCopyRows.Id = "755f5dc8-f265-4fc2-b5e2-0342c7c5cb37"
        Me.ButtonCopyRows.Name = "ButtonCopyRows"
        '
        'Separator105
        '
        Me.Separator105.Id = "b4a29fed-d4d2-4da2-9abd-72cfe855196a"
        Me.Separator105.Name = "Separator105"
        '
        'ButtonCopyTaskOrBranch
        '
        Me.ButtonCopyTaskOrBranch.CommandName = "CopyTaskOrBranch"
        Me.ButtonCopyTaskOrBranch.Id = "f3f3031c-7df3-4310-931a-e5ddfe390204"
        Me.ButtonCopyTaskOrBranch.Name = "ButtonCopyTaskOrBranch"
        '
        'ToggleButtonFormatPainter
        '
        Me.ToggleButtonFormatPainter.CommandName = "FormatPainter"
        Me.ToggleButtonFormatPainter.Id = "a02ae498-443c-4875-8751-260aa3ac7c77"
        Me.ToggleButtonFormatPainter.Name = "ToggleButtonFormatPainter"
        '
        'RibbonGroupFont
        '
        Me.RibbonGroupFont.CommandName = "RibbonGroupFont"
        Me.RibbonGroupFont.Controls.Add(Me.ComboBoxFont)
        Me.RibbonGroupFont.Controls.Add(Me.ButtonGroupBoldItalic)
        Me.RibbonGroupFont.Controls.Add(Me.ComboBoxFontSize)
        Me.RibbonGroupFont.Controls.Add(Me.ButtonGroupBorders)
        Me.RibbonGroupFont.Controls.Add(Me.ButtonGroupFontFlags)
        Me.RibbonGroupFont.Controls.Add(Me.ButtonGroupColors)
        Me.RibbonGroupFont.DialogLauncherButtonCommandName = "FontLauncher"
        Me.RibbonGroupFont.KeyTip = "ZF"
        Me.RibbonGroupFont.Name = "RibbonGroupFont"
        '
        'ComboBoxFont
        '
        Me.ComboBoxFont.CommandName = "FontFamily"
        Me.ComboBoxFont.FormattingEnabled = False
        Me.ComboBoxFont.Id = "366dcbbe-ec81-475f-bb48-0f3764b03ed3"
        Me.ComboBoxFont.KeyTip = "FF"
        Dim myFontFamilies As New System.Collections.Generic.List(Of String)
        For Each ff As System.Drawing.FontFamily In System.Drawing.FontFamily.Families
            myFontFamilies.Add(ff.Name)
        Next
        Try
            Me.ComboBoxFont.Items = myFontFamilies
        Catch ex As Exception

        End Try
        Me.ComboBoxFont.Name = "ComboBoxFont"
        '
        'ButtonGroupBoldItalic
        '
        Me.ButtonGroupBoldItalic.CommandName = "ButtonGroupBoldItalic"
        Me.ButtonGroupBoldItalic.Controls.Add(Me.ToggleButtonBold)
        Me.ButtonGroupBoldItalic.Controls.Add(Me.ToggleButtonItalic)
        Me.ButtonGroupBoldItalic.Controls.Add(Me.ToggleButtonInderline)
        Me.ButtonGroupBoldItalic.Controls.Add(Me.ToggleButtonStrikeThrough)
        Me.ButtonGroupBoldItalic.Name = "ButtonGroupBoldItalic"
        '
        'ToggleButtonBold
        '
        Me.ToggleButtonBold.CommandName = "Bold"
        Me.ToggleButtonBold.Id = "75abe472-ccd6-48bd-9829-4d30bd743d77"
        Me.ToggleButtonBold.KeyTip = "1"
        Me.ToggleButtonBold.Name = "ToggleButtonBold"
        Me.ToggleButtonBold.Tag = "Bold"
        '
        'ToggleButtonItalic
        '
        Me.ToggleButtonItalic.CommandName = "Italic"
        Me.ToggleButtonItalic.Id = "19a84c0f-0f3c-41bf-9ef0-bac8a4864a9f"
        Me.ToggleButtonItalic.KeyTip = "2"
        Me.ToggleButtonItalic.Name = "ToggleButtonItalic"
        Me.ToggleButtonItalic.Tag = "Italic"
        '
        'ToggleButtonInderline
        '
        Me.ToggleButtonInderline.CommandName = "Underline"
        Me.ToggleButtonInderline.Id = "aa9eec06-a39e-4875-bf31-037bf44fa8ad"
        Me.ToggleButtonInderline.KeyTip = "3"
        Me.ToggleButtonInderline.Name = "ToggleButtonInderline"
        Me.ToggleButtonInderline.Tag = "Underline"
        '
        'ToggleButtonStrikeThrough
        '
        Me.ToggleButtonStrikeThrough.CommandName = "StrikeThrough"
        Me.ToggleButtonStrikeThrough.Id = "ece1656f-eebc-40b5-83f3-7e85bcf91659"
        Me.ToggleButtonStrikeThrough.Name = "ToggleButtonStrikeThrough"
        Me.ToggleButtonStrikeThrough.Tag = "Strikeout"
        '
        'ComboBoxFontSize
        '
        Me.ComboBoxFontSize.CommandName = "FontSize"
        Me.ComboBoxFontSize.FormattingEnabled = False
        Me.ComboBoxFontSize.Id = "9dbdae3b-73d3-4052-865e-27cd037c2e51"
        Me.ComboBoxFontSize.KeyTip = "FS"
        Me.ComboBoxFontSize.Items.AddRange(New String() {"8", "9", "10", "11", "12", "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72"})
        Me.ComboBoxFontSize.Name = "ComboBoxFontSize"
        '
        'ButtonGroupBorders
        '
        Me.ButtonGroupBorders.CommandName = "ButtonGroupBorders"
        Me.ButtonGroupBorders.Controls.Add(Me.DropDownBorders)
        Me.ButtonGroupBorders.Name = "ButtonGroupBorders"
        '
        'DropDownBorders
        '
        Me.DropDownBorders.CommandName = "Border"
        Me.DropDownBorders.Id = "f93991cb-a19b-4f7a-be6e-e6337f738e0c"
        Me.DropDownBorders.Name = "DropDownBorders"
        Me.DropDownBorders.Popup = Me.PopupMenuBorders
        Me.DropDownBorders.Tag = "Bottom"
        '
        'PopupMenuBorders
        '
        Me.PopupMenuBorders.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator4, Me.ButtonBottomBorder, Me.ButtonTopBorder, Me.ButtonLeftBorder, Me.ButtonRightBorder, Me.Separator2, Me.ButtonNoBorder, Me.ButtonAllBorders, Me.ButtonOutsideBorders, Me.ButtonThickBox, Me.Separator3, Me.ButtonMoreBorders})
        '
        'Separator4
        '
        Me.Separator4.Id = "ee13cc16-3064-4c4c-9f9a-cad2d292abbd"
        Me.Separator4.Name = "Separator4"
        '
        'ButtonBottomBorder
        '
        Me.ButtonBottomBorder.CommandName = "Border"
        Me.ButtonBottomBorder.Id = "e6fe4b0a-5ccd-4fad-845a-869d4c62ed01"
        Me.ButtonBottomBorder.Name = "ButtonBottomBorder"
        Me.ButtonBottomBorder.Tag = "Bottom"
        '
        'ButtonTopBorder
        '
        Me.ButtonTopBorder.CommandName = "Border"
        Me.ButtonTopBorder.Id = "bb2ff8eb-b5d6-413d-a985-8edae3f7a90e"
        Me.ButtonTopBorder.Name = "ButtonTopBorder"
        Me.ButtonTopBorder.Tag = "Top"
        '
        'ButtonLeftBorder
        '
        Me.ButtonLeftBorder.CommandName = "Border"
        Me.ButtonLeftBorder.Id = "cfdafdad-dbeb-4baf-b05d-78992b109841"
        Me.ButtonLeftBorder.Name = "ButtonLeftBorder"
        Me.ButtonLeftBorder.Tag = "Left"
        '
        'ButtonRightBorder
        '
        Me.ButtonRightBorder.CommandName = "Border"
        Me.ButtonRightBorder.Id = "37e493fb-a589-4707-ae2d-2e059b898f75"
        Me.ButtonRightBorder.Name = "ButtonRightBorder"
        Me.ButtonRightBorder.Tag = "Right"
        '
        'Separator2
        '
        Me.Separator2.Id = "ce953ae2-0adc-42fc-b6a4-32408e70bf3b"
        Me.Separator2.Name = "Separator2"
        '
        'ButtonNoBorder
        '
        Me.ButtonNoBorder.CommandName = "Border"
        Me.ButtonNoBorder.Id = "7c8069f8-24c8-459e-aaf5-e5ecff8b813f"
        Me.ButtonNoBorder.Name = "ButtonNoBorder"
        Me.ButtonNoBorder.Tag = "No"
        '
        'ButtonAllBorders
        '
        Me.ButtonAllBorders.CommandName = "Border"
        Me.ButtonAllBorders.Id = "28db44fe-afd1-4982-a93b-4217f229d126"
        Me.ButtonAllBorders.Name = "ButtonAllBorders"
        Me.ButtonAllBorders.Tag = "All"
        '
        'ButtonOutsideBorders
        '
        Me.ButtonOutsideBorders.CommandName = "Border"
        Me.ButtonOutsideBorders.Id = "04a95c7c-4058-45ba-8876-0765d220c4b7"
        Me.ButtonOutsideBorders.Name = "ButtonOutsideBorders"
        Me.ButtonOutsideBorders.Tag = "Outside"
        '
        'ButtonThickBox
        '
        Me.ButtonThickBox.CommandName = "Border"
        Me.ButtonThickBox.Id = "da15456c-45e0-447b-9ffd-c058069c0e0e"
        Me.ButtonThickBox.Name = "ButtonThickBox"
        Me.ButtonThickBox.Tag = "Thick"
        '
        'Separator3
        '
        Me.Separator3.Id = "707f1564-acf7-4ea8-a429-5377faf6ffa1"
        Me.Separator3.Name = "Separator3"
        '
        'ButtonMoreBorders
        '
        Me.ButtonMoreBorders.CommandName = "MoreBorders"
        Me.ButtonMoreBorders.Id = "7bf57496-8da5-49a5-a603-3cfc2e754efd"
        Me.ButtonMoreBorders.Name = "ButtonMoreBorders"
        '
        'ButtonGroupFontFlags
        '
        Me.ButtonGroupFontFlags.CommandName = "ButtonGroupFontFlags"
        Me.ButtonGroupFontFlags.Controls.Add(Me.ButtonSizeMore)
        Me.ButtonGroupFontFlags.Controls.Add(Me.ButtonSizeLess)
        Me.ButtonGroupFontFlags.Controls.Add(Me.ButtonApplyFonts)
        Me.ButtonGroupFontFlags.Controls.Add(Me.ButtonApplyPolice)
        Me.ButtonGroupFontFlags.Name = "ButtonGroupFontFlags"
        '
        'ButtonSizeMore
        '
        Me.ButtonSizeMore.CommandName = "SizeMore"
        Me.ButtonSizeMore.Id = "411098ff-22b1-48ab-9972-89d1c8d9a189"
        Me.ButtonSizeMore.KeyTip = "3"
        Me.ButtonSizeMore.Name = "ButtonSizeMore"
        '
        'ButtonSizeLess
        '
        Me.ButtonSizeLess.CommandName = "SizeLess"
        Me.ButtonSizeLess.Id = "91494a4c-8b17-455d-95c1-20009c98f3d6"
        Me.ButtonSizeLess.KeyTip = "3"
        Me.ButtonSizeLess.Name = "ButtonSizeLess"
        '
        'ButtonApplyFonts
        '
        Me.ButtonApplyFonts.CommandName = "ApplyFonts"
        Me.ButtonApplyFonts.Id = "bc842cf3-5113-44f3-a403-711f21b0354b"
        Me.ButtonApplyFonts.KeyTip = "3"
        Me.ButtonApplyFonts.Name = "ButtonApplyFonts"
        '
        'ButtonApplyPolice
        '
        Me.ButtonApplyPolice.CommandName = "ApplyPolice"
        Me.ButtonApplyPolice.Id = "9e5c61ab-5b14-4ddc-abc0-335825034b3c"
        Me.ButtonApplyPolice.Name = "ButtonApplyPolice"
        '
        'ButtonGroupColors
        '
        Me.ButtonGroupColors.CommandName = "ButtonGroupColors"
        Me.ButtonGroupColors.Controls.Add(Me.DropDownPaintBackGround)
        Me.ButtonGroupColors.Controls.Add(Me.DropDownFontColor)
        Me.ButtonGroupColors.Controls.Add(Me.DropDownMarkers)
        Me.ButtonGroupColors.Name = "ButtonGroupColors"
        '
        'DropDownPaintBackGround
        '
        Me.DropDownPaintBackGround.CommandName = "PaintBackgrounLastColor"
        Me.DropDownPaintBackGround.Id = "4e11d8d0-4489-48b1-b46c-5f34f9059ac4"
        Me.DropDownPaintBackGround.Name = "DropDownPaintBackGround"
        Me.DropDownPaintBackGround.Popup.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.MoreColorsButton1, Me.ToggleButtonBackgroundNoFill})
        '
        'MoreColorsButton1
        '
        Me.MoreColorsButton1.Id = "ab0a053c-3f01-4ef6-b9d0-301747eb5f9a"
        Me.MoreColorsButton1.Name = "MoreColorsButton1"
        '
        'ToggleButtonBackgroundNoFill
        '
        Me.ToggleButtonBackgroundNoFill.CommandName = "BackGroundNoFill"
        Me.ToggleButtonBackgroundNoFill.Id = "f0f4510a-7212-4fc6-b2f9-56e9fe1f91be"
        Me.ToggleButtonBackgroundNoFill.Name = "ToggleButtonBackgroundNoFill"
        '
        'DropDownFontColor
        '
        Me.DropDownFontColor.CommandName = "LastFontColor"
        Me.DropDownFontColor.Id = "e32b7724-f464-4f6a-9c60-498ca509cd9e"
        Me.DropDownFontColor.Name = "DropDownFontColor"
        Me.DropDownFontColor.Popup.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.MoreColorsButton2, Me.ToggleButtonForegroundNoFill})
        '
        'MoreColorsButton2
        '
        Me.MoreColorsButton2.Id = "9c1755e8-136a-4eac-b6b6-d323f6383d4e"
        Me.MoreColorsButton2.Name = "MoreColorsButton2"
        '
        'ToggleButtonForegroundNoFill
        '
        Me.ToggleButtonForegroundNoFill.Id = "97d45fd7-3b0c-45c1-ae72-e6630a64ceff"
        Me.ToggleButtonForegroundNoFill.Name = "ToggleButtonForegroundNoFill"
        '
        'DropDownMarkers
        '
        Me.DropDownMarkers.CommandName = "ColorMarker"
        Me.DropDownMarkers.Id = "614dc144-f068-4a9e-ac0b-23cd8ba46ce6"
        Me.DropDownMarkers.Name = "DropDownMarkers"
        Me.DropDownMarkers.Popup = Me.popupMenuMarkers
        Me.DropDownMarkers.Tag = "White"
        '
        'popupMenuMarkers
        '
        Me.popupMenuMarkers.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonEraseMarker, Me.Separator7, Me.ButtonYellowMarker, Me.ButtonGreenMarker, Me.ButtonBlueMarker, Me.ButtonPinkMarker, Me.ButtonOrangeMarker, Me.ButtonPurpleMarker, Me.ButtonRedMarker})
        '
        'ButtonEraseMarker
        '
        Me.ButtonEraseMarker.CommandName = "EraseMarker"
        Me.ButtonEraseMarker.Id = "1904aea1-b4de-4d0e-9ead-376c57ee30a4"
        Me.ButtonEraseMarker.KeyTip = "P"
        Me.ButtonEraseMarker.Name = "ButtonEraseMarker"
        Me.ButtonEraseMarker.Tag = "White"
        '
        'Separator7
        '
        Me.Separator7.Id = "3f452c24-1925-4b1d-b3f6-192c9be7268c"
        Me.Separator7.Name = "Separator7"
        '
        'ButtonYellowMarker
        '
        Me.ButtonYellowMarker.CommandName = "YellowMarker"
        Me.ButtonYellowMarker.Id = "7f3105b1-aa2a-4435-96d0-c155f53346aa"
        Me.ButtonYellowMarker.Name = "ButtonYellowMarker"
        Me.ButtonYellowMarker.Tag = "Yellow"
        '
        'ButtonGreenMarker
        '
        Me.ButtonGreenMarker.CommandName = "GreenMarker"
        Me.ButtonGreenMarker.Id = "c92c1b09-2c03-47a2-908b-c99e948258a5"
        Me.ButtonGreenMarker.Name = "ButtonGreenMarker"
        Me.ButtonGreenMarker.Tag = "Green"
        '
        'ButtonBlueMarker
        '
        Me.ButtonBlueMarker.CommandName = "BlueMarker"
        Me.ButtonBlueMarker.Id = "07609fa9-adce-42c8-84bc-88778ede3ec5"
        Me.ButtonBlueMarker.KeyTip = "Q"
        Me.ButtonBlueMarker.Name = "ButtonBlueMarker"
        Me.ButtonBlueMarker.Tag = "Blue"
        '
        'ButtonPinkMarker
        '
        Me.ButtonPinkMarker.CommandName = "PinkMarker"
        Me.ButtonPinkMarker.Id = "bbf9a96b-91dd-40cb-938c-4eda32957455"
        Me.ButtonPinkMarker.Name = "ButtonPinkMarker"
        Me.ButtonPinkMarker.Tag = "Pink"
        '
        'ButtonOrangeMarker
        '
        Me.ButtonOrangeMarker.CommandName = "OrangeMarker"
        Me.ButtonOrangeMarker.Id = "8d172992-727a-44f2-9f33-b114cb8db089"
        Me.ButtonOrangeMarker.Name = "ButtonOrangeMarker"
        Me.ButtonOrangeMarker.Tag = "Orange"
        '
        'ButtonPurpleMarker
        '
        Me.ButtonPurpleMarker.CommandName = "PurpleMarker"
        Me.ButtonPurpleMarker.Id = "b090f977-cb3b-455a-a101-7fd8983ae097"
        Me.ButtonPurpleMarker.Name = "ButtonPurpleMarker"
        Me.ButtonPurpleMarker.Tag = "Purple"
        '
        'ButtonRedMarker
        '
        Me.ButtonRedMarker.CommandName = "RedMarker"
        Me.ButtonRedMarker.Id = "44b9965f-abe5-49c3-a405-e65e504a446e"
        Me.ButtonRedMarker.KeyTip = "V"
        Me.ButtonRedMarker.Name = "ButtonRedMarker"
        Me.ButtonRedMarker.Tag = "Red"
        '
        'RibbonGroupAlignment
        '
        Me.RibbonGroupAlignment.CommandName = "RibbonGroupAlignment"
        Me.RibbonGroupAlignment.Controls.Add(Me.DropDownCenterAndMerge)
        Me.RibbonGroupAlignment.Controls.Add(Me.ButtonGroupHalign)
        Me.RibbonGroupAlignment.DialogLauncherButtonCommandName = "AlignmentLauncher"
        Me.RibbonGroupAlignment.DialogLauncherButtonEnabled = False
        Me.RibbonGroupAlignment.KeyTip = "ZW"
        Me.RibbonGroupAlignment.Name = "RibbonGroupAlignment"
        '
        'DropDownCenterAndMerge
        '
        Me.DropDownCenterAndMerge.CommandName = "MergeAndCenter"
        Me.DropDownCenterAndMerge.Id = "2f58bc52-9dda-4a1e-ae8a-b1afc39d1f28"
        Me.DropDownCenterAndMerge.Name = "DropDownCenterAndMerge"
        Me.DropDownCenterAndMerge.Popup = Me.popupMenuMerge
        '
        'popupMenuMerge
        '
        Me.popupMenuMerge.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonMergeAndCenter, Me.ButtonCenterAcross, Me.ButtonMergeCells, Me.ButtonUnmergeCells})
        '
        'ButtonMergeAndCenter
        '
        Me.ButtonMergeAndCenter.CommandName = "MergeAndCenter"
        Me.ButtonMergeAndCenter.Id = "83009db2-75cd-44f8-be65-7294a4252b95"
        Me.ButtonMergeAndCenter.Name = "ButtonMergeAndCenter"
        '
        'ButtonCenterAcross
        '
        Me.ButtonCenterAcross.CommandName = "CenterAcross"
        Me.ButtonCenterAcross.Id = "fb009e38-a831-4a07-80cc-aa6a5c6d7171"
        Me.ButtonCenterAcross.Name = "ButtonCenterAcross"
        '
        'ButtonMergeCells
        '
        Me.ButtonMergeCells.CommandName = "MergeCells"
        Me.ButtonMergeCells.Id = "9c29310d-21ce-4492-9fa0-157fa2a2ddce"
        Me.ButtonMergeCells.Name = "ButtonMergeCells"
        '
        'ButtonUnmergeCells
        '
        Me.ButtonUnmergeCells.CommandName = "UnmergeCells"
        Me.ButtonUnmergeCells.Id = "db7f70d9-1016-4408-b938-1579fd7954d5"
        Me.ButtonUnmergeCells.Name = "ButtonUnmergeCells"
        '
        'ButtonGroupHalign
        '
        Me.ButtonGroupHalign.CommandName = "ButtonGroupHalign"
        Me.ButtonGroupHalign.Controls.Add(Me.ToggleButtonAlignLeft)
        Me.ButtonGroupHalign.Controls.Add(Me.ToggleButtonAlignCenter)
        Me.ButtonGroupHalign.Controls.Add(Me.ToggleButtonAlignRight)
        Me.ButtonGroupHalign.Controls.Add(Me.ToggleButtonAlignJustify)
        Me.ButtonGroupHalign.Name = "ButtonGroupHalign"
        '
        'ToggleButtonAlignLeft
        '
        Me.ToggleButtonAlignLeft.CommandName = "AlignLeft"
        Me.ToggleButtonAlignLeft.Id = "26ab3f71-21eb-4a84-863a-dd0284e225e2"
        Me.ToggleButtonAlignLeft.KeyTip = "AL"
        Me.ToggleButtonAlignLeft.Name = "ToggleButtonAlignLeft"
        Me.ToggleButtonAlignLeft.Pressed = True
        Me.ToggleButtonAlignLeft.Tag = "JustifyLeft"
        '
        'ToggleButtonAlignCenter
        '
        Me.ToggleButtonAlignCenter.CommandName = "AlignCenter"
        Me.ToggleButtonAlignCenter.Id = "6a410f9c-294b-48f5-b937-4ff1732a6dde"
        Me.ToggleButtonAlignCenter.KeyTip = "AC"
        Me.ToggleButtonAlignCenter.Name = "ToggleButtonAlignCenter"
        Me.ToggleButtonAlignCenter.Tag = "JustifyCenter"
        '
        'ToggleButtonAlignRight
        '
        Me.ToggleButtonAlignRight.CommandName = "AlignRight"
        Me.ToggleButtonAlignRight.Id = "6ebacc91-9d1c-4af8-a214-35f1be84528a"
        Me.ToggleButtonAlignRight.KeyTip = "AR"
        Me.ToggleButtonAlignRight.Name = "ToggleButtonAlignRight"
        Me.ToggleButtonAlignRight.Tag = "JustifyRight"
        '
        'ToggleButtonAlignJustify
        '
        Me.ToggleButtonAlignJustify.CommandName = "AlignJustify"
        Me.ToggleButtonAlignJustify.Id = "9ad6b9dc-e67e-48ee-b8dd-3f3b8251b91f"
        Me.ToggleButtonAlignJustify.KeyTip = "AJ"
        Me.ToggleButtonAlignJustify.Name = "ToggleButtonAlignJustify"
        Me.ToggleButtonAlignJustify.Tag = "JustifyFill"
        '
        'RibbonGroupNavigate
        '
        Me.RibbonGroupNavigate.CommandName = "RibbonGroupNavigate"
        Me.RibbonGroupNavigate.Controls.Add(Me.DropDownFind)
        Me.RibbonGroupNavigate.Controls.Add(Me.DropDownGoto)
        Me.RibbonGroupNavigate.Controls.Add(Me.SplitButtonListBookmark)
        Me.RibbonGroupNavigate.Controls.Add(Me.DropDownTasks)
        Me.RibbonGroupNavigate.Controls.Add(Me.DropDownNumbers)
        Me.RibbonGroupNavigate.DialogLauncherButtonVisible = False
        Me.RibbonGroupNavigate.KeyTip = "ZE"
        Me.RibbonGroupNavigate.Name = "RibbonGroupNavigate"
        '
        'DropDownFind
        '
        Me.DropDownFind.CommandName = "Find"
        Me.DropDownFind.Id = "680732fb-123f-4cb6-8632-8c02788623e0"
        Me.DropDownFind.Name = "DropDownFind"
        Me.DropDownFind.Popup = Me.PopupMenuFind
        '
        'PopupMenuFind
        '
        Me.PopupMenuFind.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonFind, Me.ButtonReplace})
        '
        'ButtonFind
        '
        Me.ButtonFind.CommandName = "Find"
        Me.ButtonFind.Id = "71ba1b0b-7f88-4a79-bb39-23d1604b8633"
        Me.ButtonFind.Name = "ButtonFind"
        '
        'ButtonReplace
        '
        Me.ButtonReplace.CommandName = "Replace"
        Me.ButtonReplace.Id = "f7c6b6f7-4d4d-4072-b5f0-f78f491833fd"
        Me.ButtonReplace.Name = "ButtonReplace"
        '
        'DropDownGoto
        '
        Me.DropDownGoto.CommandName = "DropDownGoto"
        Me.DropDownGoto.Id = "da2be855-4d2e-4375-b14a-53e5be994013"
        Me.DropDownGoto.KeyTip = "FD"
        Me.DropDownGoto.Name = "DropDownGoto"
        Me.DropDownGoto.Popup = Me.PopupMenuGoto
        '
        'PopupMenuGoto
        '
        Me.PopupMenuGoto.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonGotoCellReference, Me.ButtonGotoTask, Me.ButtonGotoBookmark, Me.ButtonGotoParentTask})
        '
        'ButtonGotoCellReference
        '
        Me.ButtonGotoCellReference.CommandName = "GotoCellReference"
        Me.ButtonGotoCellReference.Id = "697c9747-a2f0-411b-8e5a-a77eddc78ab9"
        Me.ButtonGotoCellReference.Name = "ButtonGotoCellReference"
        '
        'ButtonGotoTask
        '
        Me.ButtonGotoTask.CommandName = "GotoTask"
        Me.ButtonGotoTask.Id = "f88285cc-3273-4858-916f-f9564c6bc10d"
        Me.ButtonGotoTask.Name = "ButtonGotoTask"
        '
        'ButtonGotoBookmark
        '
        Me.ButtonGotoBookmark.CommandName = "GotoBookmark"
        Me.ButtonGotoBookmark.Id = "f581bf06-170b-4ed0-9a44-750c326ce3b6"
        Me.ButtonGotoBookmark.Name = "ButtonGotoBookmark"
        '
        'ButtonGotoParentTask
        '
        Me.ButtonGotoParentTask.CommandName = "GotoParentTask"
        Me.ButtonGotoParentTask.Id = "bbabb62a-0a8b-43a2-ab7d-0dd7817c7381"
        Me.ButtonGotoParentTask.Name = "ButtonGotoParentTask"
        '
        'SplitButtonListBookmark
        '
        Me.SplitButtonListBookmark.CommandName = "ListBookmark"
        Me.SplitButtonListBookmark.Id = "eb48efd3-b8bb-4743-82a8-2d1c92b79cd1"
        Me.SplitButtonListBookmark.Name = "SplitButtonListBookmark"
        Me.SplitButtonListBookmark.Popup = Me.popupMenuBookmarks
        '
        'DropDownTasks
        '
        Me.DropDownTasks.CommandName = "DropDownTasks"
        Me.DropDownTasks.Id = "fae1b79d-f2ae-4c14-ac92-e583c69c0367"
        Me.DropDownTasks.KeyTip = "FD"
        Me.DropDownTasks.Name = "DropDownTasks"
        Me.DropDownTasks.Popup = Me.popupMenuTasks
        '
        'popupMenuTasks
        '
        Me.popupMenuTasks.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator21, Me.ButtonExpandAll, Me.ButtonCollapseBranches, Me.Separator37, Me.ButtonInsertTask2, Me.ButtonInsertSubTask2, Me.Separator89, Me.ButtonDeleteTaskOrBranch2})
        '
        'Separator21
        '
        Me.Separator21.Id = "30325595-e7a0-4dd6-81db-d4d9a5d420e6"
        Me.Separator21.Name = "Separator21"
        '
        'ButtonExpandAll
        '
        Me.ButtonExpandAll.CommandName = "ExpandAllBranches"
        Me.ButtonExpandAll.Id = "44b21315-d0c1-4061-9df0-519a788431ab"
        Me.ButtonExpandAll.KeyTip = "U"
        Me.ButtonExpandAll.Name = "ButtonExpandAll"
        '
        'ButtonCollapseBranches
        '
        Me.ButtonCollapseBranches.CommandName = "CollapseBranches"
        Me.ButtonCollapseBranches.Id = "86dfed93-e78e-4fbe-b2ff-84e1c3288c15"
        Me.ButtonCollapseBranches.KeyTip = "R"
        Me.ButtonCollapseBranches.Name = "ButtonCollapseBranches"
        '
        'Separator37
        '
        Me.Separator37.Id = "e36116c7-1c20-4878-bf03-c844f9287bd8"
        Me.Separator37.Name = "Separator37"
        '
        'ButtonInsertTask2
        '
        Me.ButtonInsertTask2.CommandName = "InsertTask"
        Me.ButtonInsertTask2.Id = "656025bf-a2ab-49a6-8271-d9aaca925dd8"
        Me.ButtonInsertTask2.Name = "ButtonInsertTask2"
        '
        'ButtonInsertSubTask2
        '
        Me.ButtonInsertSubTask2.CommandName = "InsertSubTask"
        Me.ButtonInsertSubTask2.Id = "120a2857-67ff-4549-8611-973f8299017f"
        Me.ButtonInsertSubTask2.Name = "ButtonInsertSubTask2"
        '
        'Separator89
        '
        Me.Separator89.Id = "deb4a6a3-b2bd-4c6d-a771-4fd41dfc2c02"
        Me.Separator89.Name = "Separator89"
        '
        'ButtonDeleteTaskOrBranch2
        '
        Me.ButtonDeleteTaskOrBranch2.CommandName = "DeleteTaskOrBranch"
        Me.ButtonDeleteTaskOrBranch2.Id = "852f5d74-5fd5-486a-aa64-f6fe053882c6"
        Me.ButtonDeleteTaskOrBranch2.Name = "ButtonDeleteTaskOrBranch2"
        '
        'DropDownNumbers
        '
        Me.DropDownNumbers.CommandName = "DropDownNumbers"
        Me.DropDownNumbers.Id = "8316aac3-b176-4235-b529-3a31a99a285c"
        Me.DropDownNumbers.KeyTip = "FD"
        Me.DropDownNumbers.Name = "DropDownNumbers"
        Me.DropDownNumbers.Popup = Me.PopupMenuNumbering
        '
        'PopupMenuNumbering
        '
        Me.PopupMenuNumbering.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator12, Me.ButtonNumberCurrentBranch, Me.ButtonNumberEntireEstimate, Me.Separator11, Me.ButtonNumberingRules})
        '
        'Separator12
        '
        Me.Separator12.Id = "dbaa75aa-c563-4862-b3ce-a400569f955f"
        Me.Separator12.Name = "Separator12"
        '
        'ButtonNumberCurrentBranch
        '
        Me.ButtonNumberCurrentBranch.CommandName = "NumberCurrentBranch"
        Me.ButtonNumberCurrentBranch.Id = "46eb1884-8939-4962-82b1-64272e88ba28"
        Me.ButtonNumberCurrentBranch.Name = "ButtonNumberCurrentBranch"
        '
        'ButtonNumberEntireEstimate
        '
        Me.ButtonNumberEntireEstimate.CommandName = "NumberEntireEstimate"
        Me.ButtonNumberEntireEstimate.Id = "1867ca06-e527-4dd0-b5c9-4c6387700578"
        Me.ButtonNumberEntireEstimate.Name = "ButtonNumberEntireEstimate"
        '
        'Separator11
        '
        Me.Separator11.Id = "225bb94c-6cfc-45ab-871c-78425fcff740"
        Me.Separator11.Name = "Separator11"
        '
        'ButtonNumberingRules
        '
        Me.ButtonNumberingRules.CommandName = "NumberingRulesMain"
        Me.ButtonNumberingRules.Id = "8d8ec3bd-689e-42e2-881e-c4c5d96c5082"
        Me.ButtonNumberingRules.Name = "ButtonNumberingRules"
        '
        'RibbonGroupCells
        '
        Me.RibbonGroupCells.CommandName = "RibbonGroupCells"
        Me.RibbonGroupCells.Controls.Add(Me.DropDownSelection)
        Me.RibbonGroupCells.Controls.Add(Me.Separator45)
        Me.RibbonGroupCells.Controls.Add(Me.DropDownInsert)
        Me.RibbonGroupCells.Controls.Add(Me.DropDownDelete)
        Me.RibbonGroupCells.Controls.Add(Me.DropDownFormat)
        Me.RibbonGroupCells.DialogLauncherButtonVisible = False
        Me.RibbonGroupCells.KeyTip = "ZE"
        Me.RibbonGroupCells.Name = "RibbonGroupCells"
        '
        'DropDownSelection
        '
        Me.DropDownSelection.CommandName = "DropDownSelection"
        Me.DropDownSelection.Id = "15445148-56bf-4e42-af72-d5ae5cbb55ea"
        Me.DropDownSelection.KeyTip = "FD"
        Me.DropDownSelection.Name = "DropDownSelection"
        Me.DropDownSelection.Popup = Me.PopupMenu12
        '
        'PopupMenu12
        '
        Me.PopupMenu12.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator66, Me.ButtonEditSelection, Me.ButtonAdjustQuantities, Me.Separator67, Me.ButtonSelectAll, Me.ButtonInverseSelection})
        '
        'Separator66
        '
        Me.Separator66.Id = "1edfb61e-df53-4fba-b061-ed2f2ba680cc"
        Me.Separator66.Name = "Separator66"
        '
        'ButtonEditSelection
        '
        Me.ButtonEditSelection.CommandName = "EditSelection"
        Me.ButtonEditSelection.Id = "8ee48740-0ac2-458c-86f0-96e87e0a622a"
        Me.ButtonEditSelection.Name = "ButtonEditSelection"
        '
        'ButtonAdjustQuantities
        '
        Me.ButtonAdjustQuantities.CommandName = "AdjustQuantities"
        Me.ButtonAdjustQuantities.Id = "8108afa2-386c-4681-92d4-bb1e899540ca"
        Me.ButtonAdjustQuantities.Name = "ButtonAdjustQuantities"
        '
        'Separator67
        '
        Me.Separator67.Id = "c8e2f66a-bd0a-4dce-bfc1-f74cb0bd181d"
        Me.Separator67.Name = "Separator67"
        '
        'ButtonSelectAll
        '
        Me.ButtonSelectAll.CommandName = "SelectAll"
        Me.ButtonSelectAll.Id = "629f7f25-a296-4f70-9ec4-4e49d5f373c0"
        Me.ButtonSelectAll.Name = "ButtonSelectAll"
        '
        'ButtonInverseSelection
        '
        Me.ButtonInverseSelection.CommandName = "InverseSelection"
        Me.ButtonInverseSelection.Id = "b0e93a82-80b1-4a24-bd87-27d039f308fd"
        Me.ButtonInverseSelection.Name = "ButtonInverseSelection"
        '
        'Separator45
        '
        Me.Separator45.Id = "25335e6a-bf01-496a-a844-9d55a2cf480f"
        Me.Separator45.Name = "Separator45"
        '
        'DropDownInsert
        '
        Me.DropDownInsert.CommandName = "InsertGeneral"
        Me.DropDownInsert.Id = "573733e5-2539-4743-a27c-fcba83a2fc0e"
        Me.DropDownInsert.Name = "DropDownInsert"
        Me.DropDownInsert.Popup = Me.PopupMenuInsert
        '
        'PopupMenuInsert
        '
        Me.PopupMenuInsert.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator9, Me.ButtonInsertCells, Me.ButtonInsertHyperlink, Me.ButtonInsertRowBefore, Me.ButtonInsertRowAfter, Me.ButtonInsertFirstRow, Me.ButtonInsertColumns, Me.ButtonInsertSheet, Me.Separator8, Me.ButtonInsertTask, Me.ButtonInsertSubTask, Me.Separator106, Me.ButtonInsertParent, Me.Separator65, Me.ButtonInsertTaskInGantt, Me.ButtonInsertGroupInGantt})
        '
        'Separator9
        '
        Me.Separator9.Id = "856b1201-2be5-4e40-a17c-26941ea6d2a5"
        Me.Separator9.Name = "Separator9"
        '
        'ButtonInsertCells
        '
        Me.ButtonInsertCells.CommandName = "InsertCells"
        Me.ButtonInsertCells.Id = "dce9741e-a603-4b0c-8f2f-844b33e29b91"
        Me.ButtonInsertCells.Name = "ButtonInsertCells"
        '
        'ButtonInsertHyperlink
        '
        Me.ButtonInsertHyperlink.CommandName = "InsertHyperlink"
        Me.ButtonInsertHyperlink.Id = "3587c46e-b028-42ec-aecf-5af42efa0b98"
        Me.ButtonInsertHyperlink.Name = "ButtonInsertHyperlink"
        '
        'ButtonInsertRowBefore
        '
        Me.ButtonInsertRowBefore.CommandName = "InsertRowBefore"
        Me.ButtonInsertRowBefore.Id = "b36d393f-1174-4c72-b700-24eb983c26b8"
        Me.ButtonInsertRowBefore.Name = "ButtonInsertRowBefore"
        '
        'ButtonInsertRowAfter
        '
        Me.ButtonInsertRowAfter.CommandName = "InsertRowAfter"
        Me.ButtonInsertRowAfter.Id = "bbfd8a15-e7b3-4e2e-981e-6f18eb91c765"
        Me.ButtonInsertRowAfter.Name = "ButtonInsertRowAfter"
        '
        'ButtonInsertFirstRow
        '
        Me.ButtonInsertFirstRow.CommandName = "InsertFirstRow"
        Me.ButtonInsertFirstRow.Id = "34c67afc-5555-4262-8540-6b5ace9a17d6"
        Me.ButtonInsertFirstRow.Name = "ButtonInsertFirstRow"
        '
        'ButtonInsertColumns
        '
        Me.ButtonInsertColumns.CommandName = "InsertColumns"
        Me.ButtonInsertColumns.Id = "160836b4-a26b-4698-937f-8c7596b52341"
        Me.ButtonInsertColumns.Name = "ButtonInsertColumns"
        '
        'ButtonInsertSheet
        '
        Me.ButtonInsertSheet.CommandName = "InsertSheet"
        Me.ButtonInsertSheet.Id = "4d5ce4fe-8688-43c2-90c9-a86b5b1e50c8"
        Me.ButtonInsertSheet.Name = "ButtonInsertSheet"
        '
        'Separator8
        '
        Me.Separator8.Id = "4b97418a-f580-44f2-9266-78def2d6d411"
        Me.Separator8.Name = "Separator8"
        '
        'ButtonInsertTask
        '
        Me.ButtonInsertTask.CommandName = "InsertTask"
        Me.ButtonInsertTask.Id = "74ea7bbb-3dba-4959-a7c6-2b245ce02a39"
        Me.ButtonInsertTask.Name = "ButtonInsertTask"
        '
        'ButtonInsertSubTask
        '
        Me.ButtonInsertSubTask.CommandName = "InsertSubTask"
        Me.ButtonInsertSubTask.Id = "676fa259-da3c-4686-8d3a-4252b246822d"
        Me.ButtonInsertSubTask.Name = "ButtonInsertSubTask"
        '
        'Separator106
        '
        Me.Separator106.CommandName = "InsertParent"
        Me.Separator106.Id = "e60a43e8-0b70-45e9-86f7-1cecade8020f"
        Me.Separator106.Name = "Separator106"
        '
        'ButtonInsertParent
        '
        Me.ButtonInsertParent.CommandName = "InsertParent"
        Me.ButtonInsertParent.Id = "8c52c6fa-78f3-4927-b419-601f56cda5a6"
        Me.ButtonInsertParent.Name = "ButtonInsertParent"
        '
        'Separator65
        '
        Me.Separator65.Id = "d6904fc6-2c85-494b-96a9-0ed247efee9c"
        Me.Separator65.Name = "Separator65"
        '
        'ButtonInsertTaskInGantt
        '
        Me.ButtonInsertTaskInGantt.CommandName = "InsertTaskInGantt"
        Me.ButtonInsertTaskInGantt.Id = "1ebe2540-fd33-4bf2-8188-8d147785bfac"
        Me.ButtonInsertTaskInGantt.Name = "ButtonInsertTaskInGantt"
        '
        'ButtonInsertGroupInGantt
        '
        Me.ButtonInsertGroupInGantt.CommandName = "InsertGroupInGantt"
        Me.ButtonInsertGroupInGantt.Id = "7ee9cf9d-cce5-464d-a351-b229d6deead1"
        Me.ButtonInsertGroupInGantt.Name = "ButtonInsertGroupInGantt"
        '
        'DropDownDelete
        '
        Me.DropDownDelete.CommandName = "DeleteGeneral"
        Me.DropDownDelete.Id = "e9ee308b-2495-4abf-a082-0ec0f620cd27"
        Me.DropDownDelete.Name = "DropDownDelete"
        Me.DropDownDelete.Popup = Me.PopupMenuDelete
        '
        'PopupMenuDelete
        '
        Me.PopupMenuDelete.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator1, Me.ButtonDeleteCells, Me.ButtonDeleteHyperlink, Me.ButtonDeleteRows, Me.ButtonDeleteColumns, Me.ButtonDeleteSheet, Me.Separator5, Me.ButtonClearCellsContent, Me.ButtonClearAll, Me.Separator10, Me.ButtonDeleteTaskOrBranch, Me.Separator107, Me.ButtonDeleteParent, Me.Separator68, Me.ButtonDeleteInGantt})
        '
        'Separator1
        '
        Me.Separator1.Id = "00645e23-90ad-4bf9-a8c1-00f795fba80d"
        Me.Separator1.Name = "Separator1"
        '
        'ButtonDeleteCells
        '
        Me.ButtonDeleteCells.CommandName = "DeleteCells"
        Me.ButtonDeleteCells.Id = "4ddc833c-047f-4ebf-a4d1-20b914710092"
        Me.ButtonDeleteCells.Name = "ButtonDeleteCells"
        '
        'ButtonDeleteHyperlink
        '
        Me.ButtonDeleteHyperlink.CommandName = "DeleteHyperlink"
        Me.ButtonDeleteHyperlink.Id = "b095a719-b3cf-49c6-b884-45b7c52436f2"
        Me.ButtonDeleteHyperlink.Name = "ButtonDeleteHyperlink"
        '
        'ButtonDeleteRows
        '
        Me.ButtonDeleteRows.CommandName = "DeleteRows"
        Me.ButtonDeleteRows.Id = "fa73a1e4-7855-4b26-a99e-0eca1950e9c3"
        Me.ButtonDeleteRows.Name = "ButtonDeleteRows"
        '
        'ButtonDeleteColumns
        '
        Me.ButtonDeleteColumns.CommandName = "DeleteColumns"
        Me.ButtonDeleteColumns.Id = "43388e66-567b-467d-b6dc-40d7a35feabe"
        Me.ButtonDeleteColumns.Name = "ButtonDeleteColumns"
        '
        'ButtonDeleteSheet
        '
        Me.ButtonDeleteSheet.CommandName = "DeleteSheet"
        Me.ButtonDeleteSheet.Id = "e8efddf3-e7db-4a51-94a8-0a24cea63203"
        Me.ButtonDeleteSheet.Name = "ButtonDeleteSheet"
        '
        'Separator5
        '
        Me.Separator5.Id = "4d7ab6cf-6fbf-4ae9-a8bc-6418060ae0bc"
        Me.Separator5.Name = "Separator5"
        '
        'ButtonClearCellsContent
        '
        Me.ButtonClearCellsContent.CommandName = "ClearCellsContent"
        Me.ButtonClearCellsContent.Id = "0c6e1d15-d071-40fc-82ee-2999148a8efb"
        Me.ButtonClearCellsContent.Name = "ButtonClearCellsContent"
        '
        'ButtonClearAll
        '
        Me.ButtonClearAll.CommandName = "ClearAll"
        Me.ButtonClearAll.Id = "6110103e-3dfb-42e7-a1c5-b56e15fdeb58"
        Me.ButtonClearAll.Name = "ButtonClearAll"
        '
        'Separator10
        '
        Me.Separator10.Id = "e2deb942-7811-4aff-878c-4a8c92d2b36d"
        Me.Separator10.Name = "Separator10"
        '
        'ButtonDeleteTaskOrBranch
        '
        Me.ButtonDeleteTaskOrBranch.CommandName = "DeleteTaskOrBranch"
        Me.ButtonDeleteTaskOrBranch.Id = "ff08c182-45b0-4c3b-95e8-023b36adae02"
        Me.ButtonDeleteTaskOrBranch.Name = "ButtonDeleteTaskOrBranch"
        '
        'Separator107
        '
        Me.Separator107.Id = "36f16b2d-b1b2-4bca-bf93-9d7152f5fcb4"
        Me.Separator107.Name = "Separator107"
        '
        'ButtonDeleteParent
        '
        Me.ButtonDeleteParent.CommandName = "DeleteParent"
        Me.ButtonDeleteParent.Id = "d964dd25-a15a-45a3-9611-3977681b9e58"
        Me.ButtonDeleteParent.Name = "ButtonDeleteParent"
        '
        'Separator68
        '
        Me.Separator68.Id = "268d28dc-14b0-43eb-b888-ea18330ebdb4"
        Me.Separator68.Name = "Separator68"
        '
        'ButtonDeleteInGantt
        '
        Me.ButtonDeleteInGantt.CommandName = "DeleteInGantt"
        Me.ButtonDeleteInGantt.Id = "a7d6de6f-675c-4abe-b0de-c7bf63917bda"
        Me.ButtonDeleteInGantt.Name = "ButtonDeleteInGantt"
        '
        'DropDownFormat
        '
        Me.DropDownFormat.CommandName = "DropDownFormat"
        Me.DropDownFormat.Id = "9d2df607-543e-4ceb-8f9c-7872ec4b151a"
        Me.DropDownFormat.KeyTip = "FD"
        Me.DropDownFormat.Name = "DropDownFormat"
        Me.DropDownFormat.Popup = Me.PopupMenuFormatCells
        '
        'PopupMenuFormatCells
        '
        Me.PopupMenuFormatCells.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator26, Me.ButtonRowHeight, Me.ButtonAutofitRowHeight, Me.Separator25, Me.ButtonColumnWidth, Me.ButtonAutofitColumnWidth, Me.ButtonDefaultWidth, Me.Separator27, Me.DropDownHideRows, Me.Separator28, Me.ButtonRenameSheet, Me.ButtonMoveSheet, Me.Separator29, Me.ToggleButtonLockUnlockCells, Me.Separator30, Me.ButtonFormatCells})
        '
        'Separator26
        '
        Me.Separator26.Id = "e1cbd104-48cf-43e0-9e30-c3ed6d1cd2e8"
        Me.Separator26.Name = "Separator26"
        '
        'ButtonRowHeight
        '
        Me.ButtonRowHeight.CommandName = "RowHeight"
        Me.ButtonRowHeight.Id = "ea805516-fbe5-465d-a1db-f812eb418e19"
        Me.ButtonRowHeight.Name = "ButtonRowHeight"
        '
        'ButtonAutofitRowHeight
        '
        Me.ButtonAutofitRowHeight.CommandName = "AutofitRowHeight"
        Me.ButtonAutofitRowHeight.Id = "8e59343c-40c9-4c93-bbb2-eaa25f05e04f"
        Me.ButtonAutofitRowHeight.Name = "ButtonAutofitRowHeight"
        '
        'Separator25
        '
        Me.Separator25.Id = "b45dd716-27a1-432c-808c-1bf2aceb9ac0"
        Me.Separator25.Name = "Separator25"
        '
        'ButtonColumnWidth
        '
        Me.ButtonColumnWidth.CommandName = "ColumnWidth"
        Me.ButtonColumnWidth.Id = "d6fdf407-79a1-492a-b9f7-bf8619b43007"
        Me.ButtonColumnWidth.Name = "ButtonColumnWidth"
        '
        'ButtonAutofitColumnWidth
        '
        Me.ButtonAutofitColumnWidth.CommandName = "AutofitColumnWidth"
        Me.ButtonAutofitColumnWidth.Id = "3fd37d4a-ee32-47f0-a98d-b04bd4e71578"
        Me.ButtonAutofitColumnWidth.Name = "ButtonAutofitColumnWidth"
        '
        'ButtonDefaultWidth
        '
        Me.ButtonDefaultWidth.CommandName = "DefaultWidth"
        Me.ButtonDefaultWidth.Id = "57394bb0-4798-4bce-9b62-d67ec95e1279"
        Me.ButtonDefaultWidth.Name = "ButtonDefaultWidth"
        '
        'Separator27
        '
        Me.Separator27.Id = "490ec110-afc7-4681-92b3-d664a5e63b86"
        Me.Separator27.Name = "Separator27"
        '
        'DropDownHideRows
        '
        Me.DropDownHideRows.CommandName = "DropDownHideRows"
        Me.DropDownHideRows.Id = "69fdc50d-751e-4ea5-9018-eb2af18190f8"
        Me.DropDownHideRows.Name = "DropDownHideRows"
        Me.DropDownHideRows.Popup = Me.PopupMenu16
        '
        'PopupMenu16
        '
        Me.PopupMenu16.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonHideRows, Me.ButtonHideColumns, Me.ButtonHideSheet, Me.Separator58, Me.ButtonUnhideRows, Me.ButtonUnhideColumns, Me.ButtonUnhideSheet})
        '
        'ButtonHideRows
        '
        Me.ButtonHideRows.CommandName = "HideRows"
        Me.ButtonHideRows.Id = "74051028-6561-4bb3-bb4d-6e0d13e2d8e8"
        Me.ButtonHideRows.Name = "ButtonHideRows"
        '
        'ButtonHideColumns
        '
        Me.ButtonHideColumns.CommandName = "HideColumns"
        Me.ButtonHideColumns.Id = "da45a2c6-bf6e-49ee-870a-ceb469790579"
        Me.ButtonHideColumns.Name = "ButtonHideColumns"
        '
        'ButtonHideSheet
        '
        Me.ButtonHideSheet.CommandName = "HideSheet"
        Me.ButtonHideSheet.Id = "57b5f043-3e3b-4176-8ebc-fd11fa5c0e9a"
        Me.ButtonHideSheet.Name = "ButtonHideSheet"
        '
        'Separator58
        '
        Me.Separator58.Id = "25833e5e-27e7-4391-9686-4b86be3a719d"
        Me.Separator58.Name = "Separator58"
        '
        'ButtonUnhideRows
        '
        Me.ButtonUnhideRows.CommandName = "UnhideRows"
        Me.ButtonUnhideRows.Id = "5f9547ca-1352-4f81-b0b9-44f9e9c0505a"
        Me.ButtonUnhideRows.Name = "ButtonUnhideRows"
        '
        'ButtonUnhideColumns
        '
        Me.ButtonUnhideColumns.CommandName = "UnhideColumns"
        Me.ButtonUnhideColumns.Id = "0c3f8ff9-12aa-4bc4-8140-25ad8882588a"
        Me.ButtonUnhideColumns.Name = "ButtonUnhideColumns"
        '
        'ButtonUnhideSheet
        '
        Me.ButtonUnhideSheet.CommandName = "UnhideSheet"
        Me.ButtonUnhideSheet.Id = "f40379ff-5541-4145-8295-2b4af3ec18f3"
        Me.ButtonUnhideSheet.Name = "ButtonUnhideSheet"
        '
        'Separator28
        '
        Me.Separator28.Id = "2b78d622-7646-45a8-b8e0-9cab6e561325"
        Me.Separator28.Name = "Separator28"
        '
        'ButtonRenameSheet
        '
        Me.ButtonRenameSheet.CommandName = "RenameSheet"
        Me.ButtonRenameSheet.Id = "880a9eb6-521a-4b67-9f23-8341b090e6b7"
        Me.ButtonRenameSheet.Name = "ButtonRenameSheet"
        '
        'ButtonMoveSheet
        '
        Me.ButtonMoveSheet.CommandName = "MoveSheet"
        Me.ButtonMoveSheet.Id = "31ad1638-ad33-4045-b59f-3d4589dddf2d"
        Me.ButtonMoveSheet.Name = "ButtonMoveSheet"
        '
        'Separator29
        '
        Me.Separator29.Id = "7c3a7c83-0cb2-4ee4-bc25-1c0c58fe4129"
        Me.Separator29.Name = "Separator29"
        '
        'ToggleButtonLockUnlockCells
        '
        Me.ToggleButtonLockUnlockCells.CommandName = "LockUnlockCells"
        Me.ToggleButtonLockUnlockCells.Id = "bfc5557b-6d03-4e96-9473-05ea5679875d"
        Me.ToggleButtonLockUnlockCells.Name = "ToggleButtonLockUnlockCells"
        '
        'Separator30
        '
        Me.Separator30.Id = "118d2bc6-84f6-4212-9ede-25435203f75b"
        Me.Separator30.Name = "Separator30"
        '
        'ButtonFormatCells
        '
        Me.ButtonFormatCells.CommandName = "FormatCells"
        Me.ButtonFormatCells.Id = "d7ba324f-34a6-4ffc-9d7d-19d7baa2111b"
        Me.ButtonFormatCells.Name = "ButtonFormatCells"
        '
        'RibbonGroupCompute
        '
        Me.RibbonGroupCompute.CommandName = "RibbonGroupCompute"
        Me.RibbonGroupCompute.Controls.Add(Me.DropDownCompute)
        Me.RibbonGroupCompute.Controls.Add(Me.CheckBoxOption)
        Me.RibbonGroupCompute.Controls.Add(Me.CheckBoxTotalUnit)
        Me.RibbonGroupCompute.Controls.Add(Me.CheckBoxForced)
        Me.RibbonGroupCompute.DialogLauncherButtonEnabled = False
        Me.RibbonGroupCompute.Name = "RibbonGroupCompute"
        '
        'DropDownCompute
        '
        Me.DropDownCompute.CommandName = "ComputeAll"
        Me.DropDownCompute.Id = "f7c0a929-c6d2-45db-bad0-3618d60f7f8b"
        Me.DropDownCompute.Name = "DropDownCompute"
        Me.DropDownCompute.Popup = Me.PopupMenu2
        '
        'PopupMenu2
        '
        Me.PopupMenu2.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.Separator40, Me.ButtonComputeAll, Me.ButtonComputeCosts, Me.ButtonRefreshData, Me.Separator41, Me.DropDownRemoveForcedValues, Me.DropDownForceAllSellingPrices, Me.Separator42, Me.ButtonRemoveAllOptions, Me.Separator101, Me.ButtonGetValue})
        '
        'Separator40
        '
        Me.Separator40.Id = "12dd444c-bcee-4f0c-87ee-5b822919876a"
        Me.Separator40.Name = "Separator40"
        '
        'ButtonComputeAll
        '
        Me.ButtonComputeAll.CommandName = "ComputeAll"
        Me.ButtonComputeAll.Id = "e64ec2af-253c-4a8f-b6f7-b2aec2e53b86"
        Me.ButtonComputeAll.Name = "ButtonComputeAll"
        '
        'ButtonComputeCosts
        '
        Me.ButtonComputeCosts.CommandName = "ComputeCosts"
        Me.ButtonComputeCosts.Id = "794919a8-c6f9-4ded-acbc-f60f60d8b028"
        Me.ButtonComputeCosts.Name = "ButtonComputeCosts"
        '
        'ButtonRefreshData
        '
        Me.ButtonRefreshData.CommandName = "Refresh"
        Me.ButtonRefreshData.Id = "f47ea44d-fd0b-4b06-8093-b19dab94edb3"
        Me.ButtonRefreshData.Name = "ButtonRefreshData"
        '
        'Separator41
        '
        Me.Separator41.Id = "ac93916c-bf64-48f6-af09-318db9f1d428"
        Me.Separator41.Name = "Separator41"
        '
        'DropDownRemoveForcedValues
        '
        Me.DropDownRemoveForcedValues.CommandName = "DropDownRemoveForcedValues"
        Me.DropDownRemoveForcedValues.Id = "f7a5a4d6-3da6-466e-a54f-ae0af224ac11"
        Me.DropDownRemoveForcedValues.Name = "DropDownRemoveForcedValues"
        Me.DropDownRemoveForcedValues.Popup = Me.PopupMenu9
        '
        'PopupMenu9
        '
        Me.PopupMenu9.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonRemoveForcedInBoq, Me.ButtonRemoveForcedInDetails})
        '
        'ButtonRemoveForcedInBoq
        '
        Me.ButtonRemoveForcedInBoq.CommandName = "RemoveForcedInBoq"
        Me.ButtonRemoveForcedInBoq.Id = "b4b50efa-25d8-40e2-8639-04d6ad003057"
        Me.ButtonRemoveForcedInBoq.Name = "ButtonRemoveForcedInBoq"
        '
        'ButtonRemoveForcedInDetails
        '
        Me.ButtonRemoveForcedInDetails.CommandName = "RemoveForcedInDetails"
        Me.ButtonRemoveForcedInDetails.Id = "b0187a66-6375-4baa-9441-0e2152fc2736"
        Me.ButtonRemoveForcedInDetails.Name = "ButtonRemoveForcedInDetails"
        '
        'DropDownForceAllSellingPrices
        '
        Me.DropDownForceAllSellingPrices.CommandName = "ForceAllSellingPrices"
        Me.DropDownForceAllSellingPrices.Id = "faf347d7-f2a3-4812-8fb7-ba272233481e"
        Me.DropDownForceAllSellingPrices.Name = "DropDownForceAllSellingPrices"
        Me.DropDownForceAllSellingPrices.Popup = Me.PopupMenu45
        '
        'PopupMenu45
        '
        Me.PopupMenu45.Items.AddRange(New QDAPI.Elegant.Ui.Control() {Me.ButtonForcePricesInWBS, Me.ButtonForceIncidenceAtWBS, Me.Separator100, Me.ButtonForcePricesInMinutes})
        '
        'ButtonForcePricesInWBS
        '
        Me.ButtonForcePricesInWBS.CommandName = "ForceAllSellingPricesWBS"
        Me.ButtonForcePricesInWBS.Id = "5c10624f-943f-445f-b776-f70c9acb17fc"
        Me.ButtonForcePricesInWBS.Name = "ButtonForcePricesInWBS"
        '
        'ButtonForceIncidenceAtWBS
        '
        Me.ButtonForceIncidenceAtWBS.CommandName = "ForceAllSellingPricesIncidence"
        Me.ButtonForceIncidenceAtWBS.Id = "f1b82bb0-7b15-49ea-8694-3eae3648abcd"
        Me.ButtonForceIncidenceAtWBS.Name = "ButtonForceIncidenceAtWBS"
        '
        'Separator100
        '
        Me.Separator100.Id = "44f49bd5-5b7e-48a4-86f6-2d46691fa38d"
        Me.Separator100.Name = "Separator100"
        '
        'ButtonForcePricesInMinutes
        '
        Me.ButtonForcePricesInMinutes.CommandName = "ForceAllSellingPricesMinutes"
        Me.ButtonForcePricesInMinutes.Id = "2c41d202-5a0b-4c21-bca0-574abb478f8c"
        Me.ButtonForcePricesInMinutes.Name = "ButtonForcePricesInMinutes"
        '
        'Separator42
        '
        Me.Separator42.Id = "b57f36ca-0067-49fa-910d-01a82e7ff2f2"
        Me.Separator42.Name = "Separator42"
        '
        'ButtonRemoveAllOptions
        '
        Me.ButtonRemoveAllOptions.CommandName = "RemoveAllOptions"
        Me.ButtonRemoveAllOptions.Id = "cce7db20-cf98-406c-acb7-a470e865bef5"
        Me.ButtonRemoveAllOptions.Name = "ButtonRemoveAllOptions"
        '
        'Separator101
        '
        Me.Separator101.Id = "42c0a9a0-916f-47d4-8a58-974001fe9876"
        Me.Separator101.Name = "Separator101"
        '
        'ButtonGetValue
        '
        Me.ButtonGetValue.CommandName = "GetValue"
        Me.ButtonGetValue.Id = "2739f2af-894c-4375-8aa0-fecb4fbf5401"
        Me.ButtonGetValue.Name = "ButtonGetValue"
        '
        'CheckBoxOption
        '
        Me.CheckBoxOption.CommandName = "SetResetOption"
        Me.CheckBoxOption.Id = "dff9900e-1e98-4e47-90f1-966c9a76ccc5"
        Me.CheckBoxOption.KeyTip = "G"
        Me.CheckBoxOption.Name = "CheckBoxOption"
        '
        'CheckBoxTotalUnit
        '
        Me.CheckBoxTotalUnit.CommandName = "SetUnitTotal"
        Me.CheckBoxTotalUnit.Id = "53a1871e-c33d-441c-af63-a4203c2f8656"
        Me.CheckBoxTotalUnit.KeyTip = "D"
        Me.CheckBoxTotalUnit.Name = "CheckBoxTotalUnit"
        '
        'CheckBoxForced
        '
        Me.CheckBoxForced.CommandName = "SetResetForced"
        Me.CheckBoxForced.Id = "51e3b41d-e089-4d6f-be7e-36c653efff83"
        Me.CheckBoxForced.KeyTip = "D"
        Me.CheckBoxForced.Name = "CheckBoxForced"
        '
        'RibbonGroupHidden
        '
        Me.RibbonGroupHidden.CommandName = "RibbonGroupHidden"
        Me.RibbonGroupHidden.Controls.Add(Me.Button49)
        Me.RibbonGroupHidden.Controls.Add(Me.Button50)
        Me.RibbonGroupHidden.Controls.Add(Me.DropDownUndo)
        Me.RibbonGroupHidden.Controls.Add(Me.DropDownRedo)
        Me.RibbonGroupHidden.Controls.Add(Me.ButtonShortSave)
        Me.RibbonGroupHidden.DialogLauncherButtonEnabled = False
        Me.RibbonGroupHidden.Name = "RibbonGroupHidden"
        '
        'Button49
        '
        Me.Button49.Id = "b4465d81-55d5-4772-b8ce-febd65df6158"
        Me.Button49.Name = "Button49"
        '
        'Button50
        '
        Me.Button50.CommandName = "NewEstimate"
        Me.Button50.Id = "7034caa0-745a-48d5-a12c-525ae28b9278"
        Me.Button50.Name = "Button50"
        '
        'DataTab
        '
        Me.DataTab.Controls.Add(Me.RibbonGroupDatabases)
        Me.DataTab.Controls.Add(Me.RibbonGroupMicrosoftExcel)
        Me.DataTab.Controls.Add(Me.RibbonGroupMicrosoftWord)
        Me.DataTab.Controls.Add(Me.RibbonGroupDataEdit)
        Me.DataTab.Controls.Add(Me.RibbonGroupFiltering)
        Me.DataTab.Controls.Add(Me.RibbonGroupReport)
        Me.DataTab.Controls.Add(Me.RibbonAddFiles)
        Me.DataTab.KeyTip = "D"
        Me.DataTab.Name = "DataTab"
        '
        'RibbonGroupDatabases
        '
        Me.RibbonGroupDatabases.CommandName = "RibbonGroupDatabases"
        Me.RibbonGroupDatabases.Controls.Add(Me.DropDownOpenDatabases)
        Me.RibbonGroupDatabases.Controls.Add(Me.ButtonRecordArticles)
        Me.RibbonGroupDatabases.Controls.Add(Me.ButtonUpdateArticles)
        Me.RibbonGroupDatabases.Controls.Add(Me.ButtonUpdateRows)
        Me.RibbonGroupDatabases.Controls.Add(Me.Separator91)
        Me.RibbonGroupDatabases.Controls.Add(Me.ButtonRecordSet)
        Me.RibbonGroupDatabases.Controls.Add(Me.ButtonUpdateSet)
        Me.RibbonGroupDatabases.Controls.Add(Me.DropDownInsertReference)
        Me.RibbonGroupDatabases.Controls.Add(Me.Separator93)
        Me.RibbonGroupDatabases.Controls.Add(Me.OpenSourceOfRowButton2)
        Me.RibbonGroupDatabases.DialogLauncherButtonCommandName = "OpenAllDatabases"
        Me.RibbonGroupDatabases.Name = "RibbonGroupDatabases"

    End Sub

End Class
End Namespace

Imports QDAPI.Elegant.Ui

Namespace QDAPI
Partial Public Class UI
    Inherits System.Windows.Forms.Form

    Private WithEvents DropDownBreakdown As DropDown
    Private WithEvents DropDownRequests As DropDown
    Private WithEvents DropDownProgress As DropDown
    Private WithEvents DropDownUpdateEstimate As DropDown
    Private WithEvents ButtonApplyFonts As Button
    Private WithEvents DropDownGlobalVariables As DropDown
    Private WithEvents ButtonManageNames As Button
    Private WithEvents ButtonPasteName As Button
    Private WithEvents ButtonWriteVariables As Button
    Private WithEvents DropDownCreateDatabase As DropDown
    Private WithEvents DropDownTargetValue As DropDown
    Private WithEvents CheckBoxForced As CheckBox
    Private WithEvents DropDownSelection As DropDown
    Private WithEvents Separator45 As Elegant.Ui.Separator
    Private WithEvents DropDownImportSettings As Elegant.Ui.Button
    Public WithEvents DropDownBorders As SplitButton
    Public WithEvents DropDownMarkers As SplitButton
    Private WithEvents VisualThemeComboBox As ComboBox
    Private WithEvents ApplicationButtonStyleComboBox As ComboBox
    Private WithEvents DropDownUndo As SplitButton
    Private WithEvents DropDownRedo As SplitButton
    Private WithEvents ButtonShortSave As Button
End Class
End Namespace

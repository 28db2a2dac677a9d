Imports Qdv.CommonApi
Imports DevExpress.XtraEditors
Imports LorsaTro
Imports LorsaTro.Data
Imports UserApi.Main

Namespace QDAPI
Partial Public Class UI

    'QuickLinks Tool Bar

    'Bibliotheque---------------------------------------------
    ''' <summary>
    ''' Private fields are reachable from every partial file of UI but from nothing outside it, so
    ''' their handlers must live in this class.
    ''' </summary>
    Private WithEvents ButtonEditInRowWorkbook As Elegant.Ui.Button
    Private WithEvents DeleteInRowWorkbook As Elegant.Ui.Button
    Private WithEvents Separator22 As Elegant.Ui.Separator

    'Documents-------------------------------------
    Private WithEvents DropDownWord As Elegant.Ui.DropDown
    Private WithEvents ButtonCreateInRowDocument As Elegant.Ui.Button
    Private WithEvents ButtonEditInRowDocument As Elegant.Ui.Button
    Private WithEvents ButtonDeleteInRowDocument As Elegant.Ui.Button

    'Microsoft Excel--------------------------------
    Private WithEvents DropDownExcel As Elegant.Ui.DropDown

    'Format Cells ---------------------------

    'Share Estimate--------------------------------------------------------
    Private WithEvents DropDownSharing As Elegant.Ui.DropDown

    'QuantityTakeOff estimate  Libraries Scenarios -------------------
    Private WithEvents DropDownScenarios As Elegant.Ui.DropDown

    'Compute estimate---------------------------------------------------------------
    ''' <summary>
    ''' These check boxes are Private while the buttons in this group are Friend, so other code in
    ''' the assembly cannot read them directly.
    ''' </summary>
    Private WithEvents CheckBoxOption As Elegant.Ui.CheckBox
    Private WithEvents CheckBoxTotalUnit As Elegant.Ui.CheckBox
    Private WithEvents DropDownNumbers As Elegant.Ui.DropDown

End Class
End Namespace

Namespace QDAPI
Partial Public Class UI
#Region " Éléments de l'interface Windows Form Designer"
    Private WithEvents RibbonGroupEstimateTools As QDAPI.Elegant.Ui.RibbonGroup
    Private WithEvents ButtonBuildEstimate As QDAPI.Elegant.Ui.Button
    Private WithEvents DropDownLayout As QDAPI.Elegant.Ui.DropDown
    Private WithEvents ButtonMoveColumnLeft2 As QDAPI.Elegant.Ui.Button
    Private WithEvents ButtonMoveColumnRight2 As QDAPI.Elegant.Ui.Button
    Private WithEvents ButtonAddColumn As QDAPI.Elegant.Ui.Button
    Private WithEvents ButtonAddSetOfFields2 As QDAPI.Elegant.Ui.Button
    Private WithEvents ButtonFieldsManager As QDAPI.Elegant.Ui.Button
#End Region

End Class
End Namespace

Namespace QDAPI
Partial Public Class UI

    Public WithEvents LblTime As Elegant.Ui.Label
    Private WithEvents ButtonCreateEstimateMgt As Elegant.Ui.Button
    Public WithEvents ComboBoxFilterMgt As Elegant.Ui.ComboBox
    Private WithEvents ButtonImportDocument As Elegant.Ui.Button
    Private WithEvents ButtonExportDocument As Elegant.Ui.Button
End Class
End Namespace

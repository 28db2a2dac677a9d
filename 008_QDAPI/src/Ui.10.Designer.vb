Namespace QDAPI
Partial Class UI
    Inherits Elegant.Ui.Form

    Public WithEvents lblFreeText As Elegant.Ui.Label
    Private WithEvents DropDownAnalytics As Elegant.Ui.DropDown
End Class
End Namespace

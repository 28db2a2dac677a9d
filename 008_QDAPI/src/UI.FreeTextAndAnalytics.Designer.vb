Namespace QDAPI
Partial Class UI

    Public WithEvents lblFreeText As Elegant.Ui.Label
    Private WithEvents DropDownAnalytics As Elegant.Ui.DropDown
End Class
End Namespace

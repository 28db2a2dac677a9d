Namespace QDAPI
Partial Public Class UI

    Public WithEvents UserProfileLabel As Elegant.Ui.Label
    Private WithEvents DropDownPartnerApplications As Elegant.Ui.DropDown
    Public WithEvents ButtonApplyPolice As Elegant.Ui.Button
End Class
End Namespace

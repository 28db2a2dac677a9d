' Declares the link and macro controls of UI as WithEvents fields.
Namespace QDAPI
Partial Public Class UI

    Private WithEvents DropDownLinks As Elegant.Ui.DropDown
    Private WithEvents ButtonCreateOptionalLink As Elegant.Ui.Button
    ''' <summary>
    ''' Public, so code outside UI can reach it.
    ''' </summary>
    Public WithEvents ButtonDeleteLink As Elegant.Ui.Button

    Private WithEvents DropDownMacros As Elegant.Ui.DropDown

    Private WithEvents ButtonCreateStandardLink As Elegant.Ui.ToggleButton

End Class
End Namespace

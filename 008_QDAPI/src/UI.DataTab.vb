' Declares the data-command buttons of UI as WithEvents fields, so methods with Handles clauses
' can receive their events.
Namespace QDAPI
Partial Public Class UI

    Private WithEvents ButtonRecordArticles As Elegant.Ui.Button
    Private WithEvents ButtonUpdateArticles As Elegant.Ui.Button
    Private WithEvents ButtonUpdateRows As Elegant.Ui.Button
    Private WithEvents ButtonRecordSet As Elegant.Ui.Button
    Private WithEvents ButtonUpdateSet As Elegant.Ui.Button
    Private WithEvents ButtonImportFromExcel As Elegant.Ui.Button
    Private WithEvents ButtonUpdateFromExcel As Elegant.Ui.Button
    Private WithEvents ButtonFileConverters As Elegant.Ui.Button
    ''' <summary>
    ''' Typed as a SplitButton, not a DropDown, despite its name.
    ''' </summary>
    Private WithEvents DropDownInsertReference As Elegant.Ui.SplitButton

End Class
End Namespace

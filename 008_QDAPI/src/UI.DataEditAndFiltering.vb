' Holds references to ribbon controls for font size, printing, help, paging, filters, data
' editing, refresh and opening databases. Each field is declared WithEvents, so handler methods in
' this partial class can bind to its events through Handles clauses.
Namespace QDAPI
Partial Public Class UI
    Private WithEvents ComboBoxFontSize As Elegant.Ui.ComboBox
    Private WithEvents Separator86 As Elegant.Ui.Separator
    Private WithEvents Separator84 As Elegant.Ui.Separator
    Private WithEvents Separator85 As Elegant.Ui.Separator
    Private WithEvents ButtonPrintout As Elegant.Ui.Button
    Private WithEvents ButtonHelpPageHelp As Elegant.Ui.Button
    ''' <summary>
    ''' Public, unlike most fields here, so code outside UI can reach this label.
    ''' </summary>
    Public WithEvents PagingLabel As Elegant.Ui.Label
    Private WithEvents ButtonAddFilterMgt As Elegant.Ui.Button
    Private WithEvents ButtonDeleteFilterMgt As Elegant.Ui.Button
    Private WithEvents Separator87 As Elegant.Ui.Separator
    Private WithEvents Separator88 As Elegant.Ui.Separator
    Private WithEvents Button42 As Elegant.Ui.Button
    ''' <summary>
    ''' Also Public, so callers outside UI can reach the refresh button.
    ''' </summary>
    Public WithEvents ButtonRefreshData As Elegant.Ui.Button
    Private WithEvents Separator91 As Elegant.Ui.Separator
    Private WithEvents Separator93 As Elegant.Ui.Separator
    Private WithEvents ButtonDataEditNew As Elegant.Ui.Button
    Private WithEvents ButtonDataEditDelete As Elegant.Ui.Button
    Private WithEvents ButtonOpenEstimateMgt As Elegant.Ui.Button
    Private WithEvents DropDownOpenDatabases As Elegant.Ui.SplitButton
    Private WithEvents OpenSourceOfRowButton2 As Elegant.Ui.Button

End Class
End Namespace

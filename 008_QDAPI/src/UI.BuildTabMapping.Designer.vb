Imports QDAPI.Elegant.Ui
Imports LorsaTro.Common
Imports QDAPI.Win

Namespace QDAPI
Partial Public Class UI

    Public WithEvents ButtonDisplayLinks As Button
    Private WithEvents SeparatorAbout As Separator
    Private WithEvents SeparatorVersion As Separator
    Private WithEvents ButtonUpdateNow As Button
    Private WithEvents Separator81 As Separator
    Private WithEvents Separator80 As Separator
    Private WithEvents Separator82 As Separator
    Private WithEvents ButtonCheckEstimateData As Button
    Private WithEvents Button2 As Button
    Private WithEvents ButtonSelectTemplate As Button
    Private WithEvents ButtonSelectBOQSheets As Button
    Private WithEvents ButtonAutoLeveling As Button
    Private WithEvents ButtonSaveCnvSettings As Button
    Private WithEvents ButtonCopyMapping As Button
    Private WithEvents ButtonLoadMapping As Button
    Private WithEvents DropDownBuildIdentify As DropDown
    Private WithEvents ButtonIncludeRows As Button
    Private WithEvents ButtonExcludeRows As Button
    Private WithEvents Separator62 As Separator
    Private WithEvents Separator70 As Separator
    Private WithEvents MapColumnButton As Button
    Private WithEvents Button38 As Button
    Private WithEvents MapColumnToWBSButton As Button
    Private WithEvents PanelPrintPage As Panel
End Class
End Namespace

Namespace QDAPI
Partial Public Class UI

    Private WithEvents ButtonZoomToFit As QDAPI.Elegant.Ui.Button
    Private WithEvents ButtonCenterToday As QDAPI.Elegant.Ui.Button
    Private WithEvents ButtonSetGanttASAP As QDAPI.Elegant.Ui.Button
End Class
End Namespace

' Scrollable control used as the base for BackstageView and Gallery.
Namespace QDAPI.Elegant.Ui
Public Class ContainerControl
   Inherits ScrollableControl

End Class
End Namespace

' Slider control that adds no members beyond Control.
Namespace QDAPI.Elegant.Ui
Public Class Slider
   Inherits Control
End Class
End Namespace

' Separator control that adds no members beyond Control.
Namespace QDAPI.Elegant.Ui
Public Class Separator
   Inherits Control

End Class
End Namespace

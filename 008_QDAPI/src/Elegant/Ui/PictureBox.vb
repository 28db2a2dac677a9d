' Picture box control that adds no members beyond Control.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class PictureBox
   Inherits Control
End Class
End Namespace

' Button subtype that adds no members beyond Button.
Namespace QDAPI.Elegant.Ui
Public Class MoreColorsButton
   Inherits Button

End Class
End Namespace

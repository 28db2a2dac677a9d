' Button control whose state all comes from Control, adding no members.
Namespace QDAPI.Elegant.Ui
Public Class Button
   Inherits Control

End Class
End Namespace

' Controls area of the status bar, adding no members beyond Control.
Namespace QDAPI.Elegant.Ui
Public Class StatusBarControlsArea
   Inherits Control


End Class
End Namespace

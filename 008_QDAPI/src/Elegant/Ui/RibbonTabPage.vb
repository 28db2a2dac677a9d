' Declares its own Visible, defaulting to True, which hides Control.Visible for code typed as
' RibbonTabPage.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class RibbonTabPage
   Inherits Control

   Public Property Visible As Boolean = True

End Class
End Namespace

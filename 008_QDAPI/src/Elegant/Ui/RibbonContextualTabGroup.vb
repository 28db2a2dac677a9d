' Contextual tab group with a visibility flag and its own tab pages.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class RibbonContextualTabGroup

   Public Property Visible As Boolean

   Public Property TabPages As New RibbonTabPageCollection

End Class
End Namespace

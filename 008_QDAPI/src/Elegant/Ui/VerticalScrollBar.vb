' Vertical scroll bar built on ScrollBarBase, adding no members.
Namespace QDAPI.Elegant.Ui
Public Class VerticalScrollBar
   Inherits ScrollBarBase
End Class
End Namespace

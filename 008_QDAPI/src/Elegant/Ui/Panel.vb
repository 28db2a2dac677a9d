' Scrollable control used as the base for backstage pages and control strips.
Imports QDAPI


Namespace QDAPI.Elegant.Ui
Public Class Panel
   Inherits ScrollableControl
End Class
End Namespace

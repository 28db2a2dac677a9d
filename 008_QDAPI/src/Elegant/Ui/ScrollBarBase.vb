' Abstract base for scroll bars that adds nothing to Control.
Namespace QDAPI.Elegant.Ui
Public MustInherit Class ScrollBarBase
   Inherits Control
End Class
End Namespace

' Application menu, a PopupMenu whose Items list it inherits unchanged.
Namespace QDAPI.Elegant.Ui
Public Class ApplicationMenu
    Inherits PopupMenu
End Class
End Namespace

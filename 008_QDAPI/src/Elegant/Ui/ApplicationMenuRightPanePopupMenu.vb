' Popup menu for the application menu's right pane, adding no members.
Namespace QDAPI.Elegant.Ui
Public Class ApplicationMenuRightPanePopupMenu
   Inherits PopupMenu

End Class
End Namespace

' Notifications area of the status bar, adding no members beyond Control.
Namespace QDAPI.Elegant.Ui
Public Class StatusBarNotificationsArea
   Inherits Control
End Class
End Namespace

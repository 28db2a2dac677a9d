' Popup menu whose Items list gets this menu as parent, so AddRange links added controls to it.
Imports QDAPI


Namespace QDAPI.Elegant.Ui
Public Class PopupMenu
   Inherits Popup

   Public ReadOnly Property Items As New ListWithEvents(Of Control)

   Public Sub New()
      Items.parent = Me
   End Sub

End Class
End Namespace

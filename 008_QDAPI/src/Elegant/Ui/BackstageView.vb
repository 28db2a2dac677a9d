' Backstage container whose Items list gets this view as parent, so AddRange links the added
' controls back to it.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class BackstageView
   Inherits ContainerControl

   Public ReadOnly Property Items As New ListWithEvents(Of Control)
   Public Sub New()
      MyBase.new()
      Items.parent = Me
   End Sub


End Class
End Namespace

' Redeclares Id without ignore attributes, so unlike Control.Id it is serialized; its copy
' constructor leaves all copying to Control.
Namespace QDAPI.Elegant.Ui
Public Class TextBoxBase
   Inherits Control

   Public Property Id As String

   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(cmbOld As Control)
      MyBase.New(cmbOld)
   End Sub
End Class
End Namespace

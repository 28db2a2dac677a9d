' Abstract button base that passes both constructors, including the copy constructor, straight to
' Control.
Namespace QDAPI.Elegant.Ui
Public MustInherit Class ButtonBase
   Inherits Control

   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(contrOld As ButtonBase)
      MyBase.New(contrOld)
   End Sub


End Class
End Namespace

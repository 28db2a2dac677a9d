' Adds a Pressed flag that XML skips; the copy constructor sets it after Control has copied the
' shared state.
Imports QDAPI


Namespace QDAPI.Elegant.Ui
Public MustInherit Class ToggleButtonBase
   Inherits ButtonBase

   <Xml.Serialization.XmlIgnore>
   Public Property Pressed As Boolean

   Public Sub New()
      MyBase.new()
   End Sub

   Public Sub New(contrOld As ToggleButtonBase)
      MyBase.New(contrOld)
      Pressed = contrOld.Pressed

   End Sub
End Class
End Namespace

' Status bar whose two untyped area properties are kept out of XML serialization.
Namespace QDAPI.Elegant.Ui
Public Class StatusBar
   Inherits Control

   <Xml.Serialization.XmlIgnore>
   Public Property ControlsArea As Object

   <Xml.Serialization.XmlIgnore>
   Public Property NotificationsArea As Object

End Class
End Namespace

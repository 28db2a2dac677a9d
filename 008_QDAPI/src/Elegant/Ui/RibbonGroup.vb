' Ribbon group strip whose three dialog launcher settings live only in memory, because both the
' XML and JSON serializers skip them.
Imports Newtonsoft
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class RibbonGroup
    Inherits ControlStrip

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
    Public Property DialogLauncherButtonVisible As Boolean

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
    Public Property DialogLauncherButtonEnabled As Boolean

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
    Public Property DialogLauncherButtonCommandName As String

End Class
End Namespace

' Holds a command's enabled flag, name and data; the copy constructor assigns all three, so both
' commands share the same Data object.
Namespace QDAPI.Elegant.Ui
Public Class Command
   Public Property Enabled As Boolean = True

   <Xml.Serialization.XmlIgnore>
   Public Property Data As Object
   Public Property Name As String

   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(cmdOld As Command)
      Enabled = cmdOld.Enabled
      Data = cmdOld.Data
      Name = cmdOld.Name
   End Sub

End Class
End Namespace

' Holds the ribbon's tab pages and current tab name for serialization. Only XML skips Id, while
' both serializers skip the contextual tab groups.
Imports Newtonsoft
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class Ribbon

   <Xml.Serialization.XmlIgnore>
   Public Property Id As String

    Public Property CurrentTabPageName As String

    Public Property TabPages As New RibbonTabPageCollection


   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
    Public ReadOnly Property ContextualTabGroups As New ListWithEvents(Of RibbonContextualTabGroup)
End Class

End Namespace

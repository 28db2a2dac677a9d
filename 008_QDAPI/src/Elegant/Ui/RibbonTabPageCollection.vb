' Typed list of RibbonTabPage items with a read-only Ribbon property.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class RibbonTabPageCollection
   Inherits ListWithEvents(Of RibbonTabPage)
   Public ReadOnly Property Ribbon As Ribbon
End Class
End Namespace

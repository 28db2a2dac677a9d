' Typed wrapper over the untyped inner ArrayList of CollectionBase. AddRange gives every Control
' among the items this list's parent, then appends all of them. Insert and Remove change only the
' list.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public MustInherit Class CollectionWithEvents : Inherits CollectionBase
End Class

Public Class ListWithEvents(Of T) : Inherits CollectionWithEvents
   Public parent As Control
   Public Sub AddRange(items As T())

      For Each c As Object In items
         If TypeOf c Is Control Then
            DirectCast(c, Control).parent = parent
         End If
      Next

      InnerList.AddRange(items)
   End Sub

   Public Sub Insert(index As Integer, item As T)
      InnerList.Insert(index, item)
   End Sub

   Public Sub Remove(item As T)
      InnerList.Remove(item)
   End Sub


End Class
End Namespace

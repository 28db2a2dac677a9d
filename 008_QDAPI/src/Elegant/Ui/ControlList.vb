' Wraps a private List(Of Control) as an IList so that a control's children carry a parent link.
' Every member delegates to the inner list. Add is the only member that also writes the owner into
' the item, so controls placed through Insert or the indexer keep whatever parent they already
' had.
Imports Newtonsoft

Namespace QDAPI.Elegant.Ui
Public Class ControlList
   Implements IList(Of Control)

   Private lstCtrls As New List(Of Control)

   ''' <summary>
   ''' The owner is set by the Control constructor, and both serializers skip it so the list does
   ''' not loop back up the tree.
   ''' </summary>
   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public parent As Control

   Default Public Property Item(index As Integer) As Control Implements IList(Of Control).Item
      Get
         Return lstCtrls(index)
      End Get
      Set(value As Control)
         lstCtrls(index) = value
      End Set
   End Property

   Public ReadOnly Property Count As Integer Implements ICollection(Of Control).Count
      Get
         Return lstCtrls.Count
      End Get
   End Property

   ''' <summary>
   ''' Always returns False, so callers may add and remove items freely.
   ''' </summary>
   Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of Control).IsReadOnly
      Get
         Return False
      End Get
   End Property

   Public Sub Insert(index As Integer, item As Control) Implements IList(Of Control).Insert
      lstCtrls.Insert(index, item)
   End Sub

   Public Sub RemoveAt(index As Integer) Implements IList(Of Control).RemoveAt
      lstCtrls.RemoveAt(index)
   End Sub

   ''' <summary>
   ''' A Nothing item throws here before anything is added; while parent is still Nothing, the
   ''' item's parent becomes Nothing.
   ''' </summary>
   Public Sub Add(item As Control) Implements ICollection(Of Control).Add
      item.parent = parent
      lstCtrls.Add(item)
   End Sub

   Public Sub Clear() Implements ICollection(Of Control).Clear
      lstCtrls.Clear()
   End Sub

   Public Sub CopyTo(array() As Control, arrayIndex As Integer) Implements ICollection(Of Control).CopyTo
      lstCtrls.CopyTo(array, arrayIndex)
   End Sub

   Public Function IndexOf(item As Control) As Integer Implements IList(Of Control).IndexOf
      Return lstCtrls.IndexOf(item)
   End Function

   Public Function Contains(item As Control) As Boolean Implements ICollection(Of Control).Contains
      Return lstCtrls.Contains(item)
   End Function

   Public Function Remove(item As Control) As Boolean Implements ICollection(Of Control).Remove
      Return lstCtrls.Remove(item)
   End Function

   Public Function GetEnumerator() As IEnumerator(Of Control) Implements IEnumerable(Of Control).GetEnumerator
      Return lstCtrls.GetEnumerator()
   End Function

   Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return lstCtrls.GetEnumerator()
   End Function
End Class
End Namespace

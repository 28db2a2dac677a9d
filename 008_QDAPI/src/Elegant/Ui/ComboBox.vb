Namespace QDAPI.Elegant.Ui
Public Class ComboBox
   Inherits TextBoxBase

   ''' <summary>
   ''' Editable starts True, while the other Boolean members start False.
   ''' </summary>
   Public Property Editable As Boolean = True

   <Xml.Serialization.XmlIgnore>
   Public Property FormattingEnabled As Boolean

   ''' <summary>
   ''' Items are left out of XML, so after an XML load only SelectedIndex comes back and may point
   ''' past the list.
   ''' </summary>
   <Xml.Serialization.XmlIgnore>
   Public Property Items As New List(Of String)

   Public Property SelectedIndex As Integer

   Public Sub New()
   End Sub

   Public Sub New(cmbOld As ComboBox)
      MyBase.New(cmbOld)
      Editable = cmbOld.Editable
      FormattingEnabled = cmbOld.FormattingEnabled
      ' This copies the entries into a new List, so the copy and the original keep separate Items lists.
      Items = New List(Of String)(cmbOld.Items)
      ' SelectedIndex is copied as is and is not checked against the Items count.
      SelectedIndex = cmbOld.SelectedIndex
   End Sub

End Class
End Namespace

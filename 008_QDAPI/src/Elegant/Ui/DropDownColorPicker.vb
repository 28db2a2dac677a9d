' Color picker that holds a popup menu, mask and default images, and a selected color, all three
' kept out of XML. The copy constructor copies Control's state plus SelectedColor; the images and
' Popup are not copied.
Imports QDAPI


Namespace QDAPI.Elegant.Ui
Public Class DropDownColorPicker
   Inherits Control

   Public Property Popup As New PopupMenu

   <Xml.Serialization.XmlIgnore>
   Public Property SmallImageColorMask As Bitmap

   <Xml.Serialization.XmlIgnore>
   Public Property SelectedColor As Color

   <Xml.Serialization.XmlIgnore>
   Public Property DefaultSmallImage As Bitmap

   Public Sub New()
      MyBase.New()
   End Sub

   Public Sub New(colPickerOld As DropDownColorPicker)
      MyBase.New(colPickerOld)
      SelectedColor = colPickerOld.SelectedColor
   End Sub

End Class
End Namespace

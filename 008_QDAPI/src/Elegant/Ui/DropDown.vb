' Button that creates a new Popup for each drop-down instance.
Imports QDAPI


Namespace QDAPI.Elegant.Ui
Public Class DropDown
   Inherits ButtonBase

   Public Property Popup As New Popup
End Class
End Namespace

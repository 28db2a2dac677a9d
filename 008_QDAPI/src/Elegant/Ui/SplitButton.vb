' Split button that creates a new Popup for each instance.
Namespace QDAPI.Elegant.Ui
Public Class SplitButton
   Inherits Control

   Public Property Popup As New Popup
End Class
End Namespace

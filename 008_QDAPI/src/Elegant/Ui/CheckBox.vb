' Check box that stores Checked and CheckState as two separate values.
Namespace QDAPI.Elegant.Ui
Public Class CheckBox
   Inherits Control

   Public Property [Checked] As Boolean

   Public Property [CheckState] As CheckState2

End Class
End Namespace

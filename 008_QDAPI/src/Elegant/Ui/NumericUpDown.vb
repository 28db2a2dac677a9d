' Numeric up-down built on TextBoxBase, so its own Id is serialized.
Namespace QDAPI.Elegant.Ui
Public Class NumericUpDown
   Inherits TextBoxBase
End Class
End Namespace

' Combo box for fonts, inheriting Items, SelectedIndex and Editable unchanged.
Namespace QDAPI.Elegant.Ui
Public Class FontComboBox
   Inherits ComboBox
End Class
End Namespace

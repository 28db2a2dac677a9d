' Panel used as the base for HorizontalLayoutPanel and RibbonGroup.
Namespace QDAPI.Elegant.Ui
Public Class ControlStrip
   Inherits Panel
End Class
End Namespace

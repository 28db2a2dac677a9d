' ControlStrip subtype that adds no members beyond ControlStrip.
Namespace QDAPI.Elegant.Ui
Public Class HorizontalLayoutPanel
   Inherits ControlStrip

End Class
End Namespace

' Gallery container whose entries sit in the Controls list it inherits.
Namespace QDAPI.Elegant.Ui
Public Class Gallery
   Inherits ContainerControl

End Class
End Namespace

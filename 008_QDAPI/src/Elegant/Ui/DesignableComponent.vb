' Component subtype that serves as the base for ContextMenuExtenderProvider.
Namespace QDAPI.Elegant.Ui
Public Class DesignableComponent
   Inherits Component
End Class
End Namespace

' Designable component for context menus that declares no members of its own.
Namespace QDAPI.Elegant.Ui
Public Class ContextMenuExtenderProvider
   Inherits DesignableComponent
End Class
End Namespace

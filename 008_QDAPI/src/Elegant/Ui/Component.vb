' Root component type with no members, serving as base of DesignableComponent.
Namespace QDAPI.Elegant.Ui
Public Class Component
End Class
End Namespace

' Backstage page, a Panel that adds no members of its own.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class BackstageViewPage
    Inherits Panel

End Class
End Namespace

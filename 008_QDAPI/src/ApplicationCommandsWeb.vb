' Holds one shared, settable command for creating a standard link.
Imports QDAPI

Namespace QDAPI
Public Class ApplicationCommandsWeb
    Public Shared Property CreateStandardLink As Elegant.Ui.Command


End Class
End Namespace

' Form frame skinner type that declares no members of its own.
Imports QDAPI

Namespace QDAPI.Elegant.Ui
Public Class FormFrameSkinner


End Class
End Namespace

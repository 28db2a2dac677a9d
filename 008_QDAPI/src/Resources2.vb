' Holds four shared, settable strings for freeze-pane and file-lock commands.
Namespace QDAPI
Public class Resources2
    Public Shared Property UnfreezePanes As String
    Public Shared Property FreezePanes As String
    Public Shared Property UnlockFileForParent As String
    Public Shared Property LockFileForParent As String
End Class
End Namespace

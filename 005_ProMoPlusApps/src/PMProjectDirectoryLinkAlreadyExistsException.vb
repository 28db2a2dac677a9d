''' <summary>
''' Exception that carries a directory name, passed to its constructor and kept in DirectoryName.
''' </summary>
Public Class PMProjectDirectoryLinkAlreadyExistsException : Inherits ApplicationException
  Public Sub New(ByVal dirName As String)
    DirectoryName = dirName
  End Sub
  Public DirectoryName As String
End Class

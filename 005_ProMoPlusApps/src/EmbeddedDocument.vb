' Holds Whoown, a project ID, a file name, a path and a document type as public fields.
#Region "Imports directives"
Option Explicit On
Option Strict On
#End Region

Public Class EmbeddedDocument
  Public Whoown As String
  Public ProjectID As Integer
  Public FileName As String
  Public FilePath As String
  Public DocumentType As DocumentType
End Class

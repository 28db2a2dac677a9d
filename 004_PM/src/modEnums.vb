''' <summary>
''' Declares shared types: a delegate for DataGridFormatCellEventArgs events, a FormMode state enum,
''' and an interface adding control values by numeric or string id.
''' </summary>
Public Delegate Sub FormatCellEventHandler(ByVal sender As Object, ByVal e As DataGridFormatCellEventArgs)

Public Enum FormMode
  Insert
  Update
  View
  Loading
End Enum

Friend Interface IPMControlValue
  Sub AddPMControlValue(ByVal listTableName As String, ByVal id As Integer, ByVal number As String, ByVal parentId As Integer, ByVal listTable As ListTable)
  Sub AddPMControlValue(ByVal listTableName As String, ByVal id As String, ByVal text As String, ByVal listTable As ListTable)
End Interface

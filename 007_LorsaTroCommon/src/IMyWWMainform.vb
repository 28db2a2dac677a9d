''' <summary>
''' Contract a main form fulfils so shared code can check user worksheets, toggle copy-paste
''' shortcuts, fill undo and redo menus, and show selection statistics.
''' </summary>
Public Interface IMyWWMainform

  Function IsUserSheet(Sheet As SpreadsheetGear.IWorksheet) As Boolean

  Sub AddCopyPasteShortcuts()
  Sub RemoveCopyPasteShortcuts(AlsoDisableRibbon As Boolean)
  Sub FillUndoMenu(UndoButtons As List(Of Elegant.Ui.Button))
  Sub FillRedoMenu(RedoButtons As List(Of Elegant.Ui.Button))

  WriteOnly Property SelectionAvg As String
  WriteOnly Property SelectionCount As String
  WriteOnly Property SelectionSum As String

  ReadOnly Property FormatPainter As Elegant.Ui.Command

End Interface

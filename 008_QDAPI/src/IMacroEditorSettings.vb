' Read-write macro editor settings: Integer dock sizes, heights, widths and main-window left/top
' position, plus one String of syntax editor options.
Namespace QDAPI
Public Interface IMacroEditorSettings
    Property MacroEditorBottomDockHeight As Integer
    Property MacroEditorExplorerHeight As Integer
    Property MacroEditorLeftDockWidth As Integer
    Property MacroEditorMainWindowHeight As Integer
    Property MacroEditorMainWindowLeft As Integer
    Property MacroEditorMainWindowTop As Integer
    Property MacroEditorMainWindowWidth As Integer
    Property MacroEditorQuickHelpHeight As Integer
    Property MacroEditorRightDockWidth As Integer
    Property SyntaxEditorOptions As String
End Interface
End Namespace

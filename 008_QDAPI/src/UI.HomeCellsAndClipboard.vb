' Declares the ribbon and application-menu controls of the UI class as WithEvents fields. Nothing
' here creates them, so each one stays Nothing until it is assigned.
Imports QDAPI.Elegant.Ui

Namespace QDAPI
Partial Public Class UI

#Region "Object models"

    ''' <summary>
    ''' Because these are WithEvents fields, assigning a new control to one moves any Handles-bound
    ''' handlers to that instance. Assigning Nothing detaches those handlers.
    ''' </summary>
    Private WithEvents ToggleButtonAlignRight As ToggleButton
    Private WithEvents ToggleButtonAlignJustify As ToggleButton
    Private WithEvents RibbonGroupAlignment As RibbonGroup
    Private WithEvents RibbonGroupCells As RibbonGroup
    Private WithEvents DropDownInsert As SplitButton
    Private WithEvents DropDownDelete As SplitButton
    Private WithEvents DropDownFormat As DropDown
    Private WithEvents RibbonGroupGlossary As RibbonGroup
    Private WithEvents DropDownCut As DropDown
    Private WithEvents DropDownCopy As DropDown
    ''' <summary>
    ''' Unlike most fields here, this one is Public, so code outside the class can read it or
    ''' replace the control. The same applies to ButtonDeleteRows and ButtonClearCellsContent.
    ''' </summary>
    Public WithEvents ButtonInsertRowBefore As Button
    Private WithEvents DropDownPaste As DropDown
    Public WithEvents ButtonDeleteRows As Button
    Public WithEvents ButtonClearCellsContent As Button
    Private WithEvents applicationMenu1 As ApplicationMenu
    Private WithEvents DropDownTasks As DropDown
    Private WithEvents popupMenuTasks As PopupMenu
    Private WithEvents ButtonExpandAll As Button
    Private WithEvents ButtonCollapseBranches As Button
    Private WithEvents CloseOfApplicationMenuButton As Button
    Private WithEvents separator20 As Separator
    Private WithEvents CreateDocumentWorkspaceOfPublishButton As Button
    Private WithEvents DocumentManagmentServerOfPublishButton As Button
    Private WithEvents BlogOfPublishButton As Button


#End Region


   
End Class
End Namespace

' Declares the designer-managed part of the Excel_Editor window: its menu, button, label,
' status-bar and panel controls, a SpreadsheetGear workbook view and formula bar, and the private
' state the form's logic works on. The Dispose override releases the designer's component
' container before the base form tears down its own resources. The fields hold project and user
' identity, temporary directories, admin and lock flags, the workbook set with its calculation
' workbook, locale separators and a currency table. All of them start at the language defaults
' (Nothing or False) until other code assigns them.
Imports System.ComponentModel
Imports SpreadsheetGear
Imports SpreadsheetGear.Charts
Imports System.Drawing.Color
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Drawing.Image
Imports SpreadsheetGear.Drawing.Printing
Imports SpreadsheetGear.Evaluation.AST
Imports SpreadsheetGear.Windows.Forms
Imports System.Drawing.Printing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Excel_Editor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure MyBase.Dispose still runs if disposing the component
        ' container throws, so the form's window handle and child controls are released either
        ' way.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True), not
            ' during finalization, and only if the designer actually created it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring the controls WithEvents lets handlers bind to them with Handles clauses; assigning
    ''' a new object to one of these fields moves those handlers to the new instance.
    ''' </summary>
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents StampToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuBar As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripStatusBarLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents EditAndLockToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents PanelButtons As System.Windows.Forms.Panel
    Friend WithEvents ButtonLock As System.Windows.Forms.Button
    Friend WithEvents ButtonExcel As System.Windows.Forms.Button
    Friend WithEvents ButtonPDF As System.Windows.Forms.Button
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents LabelWorkbookName As System.Windows.Forms.Label
    Friend WithEvents LabelProjectName As System.Windows.Forms.Label
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents AdministrationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RebuildToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonStamp As System.Windows.Forms.Button
    ''' <summary>
    ''' WorkbookView1 is the SpreadsheetGear control that renders and edits a workbook on screen.
    ''' </summary>
    Friend WithEvents WorkbookView1 As SpreadsheetGear.Windows.Forms.WorkbookView
    ''' <summary>
    ''' FormulaBar1 shows and edits the contents of the active cell in the workbook view it is
    ''' linked to.
    ''' </summary>
    Friend WithEvents FormulaBar1 As SpreadsheetGear.Windows.Forms.FormulaBar
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuPasteValues As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ExportToPDFFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PasteValuesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportFromQDVToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonImportFromQDV As System.Windows.Forms.Button
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PrintToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonPrint As System.Windows.Forms.Button
    Friend WithEvents ToolStripMenuUndo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuRedo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LabelWait As System.Windows.Forms.Label
    Friend WithEvents TrackBarZoom As System.Windows.Forms.TrackBar
    Friend WithEvents PanelInStatusStrip As System.Windows.Forms.Panel
    Friend WithEvents lblAverage As System.Windows.Forms.Label
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents lblSum As System.Windows.Forms.Label
    Friend WithEvents lblZoom As System.Windows.Forms.Label

#Region "Fields"
    ''' <summary>
    ''' Public fields, so code outside the form can read and set them directly; both are False until
    ''' assigned.
    ''' </summary>
    Public Test_Environment As Boolean
    Public IsCalculationWorkbookSaved As Boolean
    Private ProjectUniqueID As String
    Private RootTempDirectory As String
    Private NameOfCurrentUser As String
    ''' <summary>
    ''' Stays Nothing until assigned, so any code that reads it must handle a missing list.
    ''' </summary>
    Private _userBranchAccessList As List(Of String)
    Private CallerIsAProjectAdmin As Boolean
    Private CallerIsUCCAdmin As Boolean
    Private ForCreation As Boolean
    Private WasRebuilt As Boolean

    ''' <summary>
    ''' One statement declares two String fields; both start as Nothing.
    ''' </summary>
    Private folderName, OldWorkSheetSelected As String
    Private CalculationsAreDeactivated As Boolean

    ' --- things that we need, if we are working embedded ---
    Private ProMoPlusAPI As ProMoPlus_API.ProMoPlusAPI
    Private _localTempDir As String
    Private _projectRowID As Integer
    Private _UCCmgmt As ProMoPlus_API.IUCCManagement  ' Interface that makes the UCC folder and files accessible
    Private _masterCalcWbkFileName As String
    Private _masterInputWbkFileName As String

    ''' <summary>
    ''' In SpreadsheetGear, workbooks opened in the same workbook set share calculation and one
    ''' lock, and formulas can refer across them, so CalculationWorkbook is expected to live in this
    ''' set.
    ''' </summary>
    Private WorkbookSet As SpreadsheetGear.IWorkbookSet
    Private CalculationWorkbook As SpreadsheetGear.IWorkbook

    Private AllWorkbooksMustRemainLocked As Boolean

    Private MenuClass As Menus

    Private CusExcel As ProMoPlus_API.IExcelEditor

    Private ListSeparator As String   'We need this character to distinguish the elements within the argument of a formula
    ''' <summary>
    ''' Kept as a String like ListSeparator, so it can be used directly in string concatenation and
    ''' replacement.
    ''' </summary>
    Private DecimalMark As String

    ''' <summary>
    ''' A Dictionary throws on Add with a key that already exists and on indexer reads of a missing
    ''' key, so lookups by currency key must use keys that are actually present or use TryGetValue.
    ''' </summary>
    Private _currencies As Dictionary(Of String, ProMoPlus_API.PMCurrency)

    ''' <summary>
    '''  A class for storing the context of a sheet to recall afterwards.
    ''' </summary>
    Private SavedContext As Context

#End Region

End Class

' The least customisation library that lets the Excel editor open and run its jobs: the customer of
' the PM program writes its own and deploys it as <PMapp directory>\bin\Customize_Excel_Editor.dll.
Imports System.IO
Imports System.Windows.Forms
Imports ProMoPlus_API
Imports SpreadsheetGear

Namespace Customize_Excel_Editor

    ''' <summary>
    ''' Implements IExcelEditor with the least behaviour the editor needs. RebuildTreeOrganization
    ''' is the only member that builds state: it fills _treeImage, which TreeImage then returns, and
    ''' it opens one workbook per BU in XLE_WorkbookSet. Most other members are constants or empty
    ''' bodies.
    ''' </summary>
    Public Class Customize_Excel_Editor
        Implements IExcelEditor

        ''' <summary>
        ''' Nothing until RebuildTreeOrganization first runs; each rebuild replaces the whole array.
        ''' </summary>
        Private _treeImage As BUInTree()

        Public Property Properties As Dictionary(Of String, Object) Implements IExcelEditor.Properties
        Public Property MasterCalculationFileName As String Implements IExcelEditor.MasterCalculationFileName
        Public Property MasterInputFileName As String Implements IExcelEditor.MasterInputFileName
        Public Property XLE_ConsolidationWorbookName As String = "Consolidation.xlsx" Implements IExcelEditor.XLE_ConsolidationWorbookName
        ''' <summary>
        ''' Put in front of a BU's code to make its input file name; BU code B1 gives "BUB1.xlsx".
        ''' </summary>
        Public Property XLE_InputWorkbookNamePrefix As String = "BU" Implements IExcelEditor.XLE_InputWorkbookNamePrefix
        Public Property XLE_GlobalPassword As String = "" Implements IExcelEditor.XLE_GlobalPassword
        Public Property XLE_ConsolidationWorkbook As IWorkbook Implements IExcelEditor.XLE_ConsolidationWorkbook
        Public Property XLE_Currencies As Dictionary(Of String, PMCurrency) Implements IExcelEditor.XLE_Currencies
        Public Property XLE_OrganisationOfBUs As BUOrganisation() Implements IExcelEditor.XLE_OrganisationOfBUs
        Public Property XLE_ProMoPlusAPI As ProMoPlusAPI Implements IExcelEditor.XLE_ProMoPlusAPI
        Public Property XLE_ProjectDirectory As String Implements IExcelEditor.XLE_ProjectDirectory
        Public Property XLE_TreeView As TreeView Implements IExcelEditor.XLE_TreeView
        Public Property XLE_VersionAsLetter As String Implements IExcelEditor.XLE_VersionAsLetter
        Public Property XLE_WorkbookSet As IWorkbookSet Implements IExcelEditor.XLE_WorkbookSet
        Public Property XLE_WorkbookView As SpreadsheetGear.Windows.Forms.WorkbookView Implements IExcelEditor.XLE_WorkbookView
        Public Property XLE_leadBUCode As String Implements IExcelEditor.XLE_leadBUCode
        Public Property XLE_salesComBUCode As String Implements IExcelEditor.XLE_salesComBUCode

        Public ReadOnly Property TreeImage As BUInTree() Implements IExcelEditor.TreeImage
            Get
                Return _treeImage
            End Get
        End Property

        ''' <summary>
        ''' Always False, so this library never asks the editor for a rebuild.
        ''' </summary>
        Public ReadOnly Property NeedARebuild As Boolean Implements IExcelEditor.NeedARebuild
            Get
                Return False
            End Get
        End Property

        Public Sub Init() Implements IExcelEditor.Init
        End Sub

        ''' <summary>
        ''' The tree: the consolidation ("MAIN"), then one node a BU under its parent, each with its
        ''' input workbook (the saved one of the project directory, else a new one from the master).
        ''' </summary>
        Public Sub RebuildTreeOrganization(wbk As IWorkbook) Implements IExcelEditor.RebuildTreeOrganization
            ' XLE_TreeView, XLE_OrganisationOfBUs, XLE_WorkbookSet, XLE_ProjectDirectory and
            ' MasterInputFileName must all be set before this runs. The tree list starts with the
            ' consolidation entry, and each kept BU is appended in order.
            Dim tree As New List(Of BUInTree)
            ' Clearing first means calling this again does not add the same nodes twice.
            XLE_TreeView.Nodes.Clear()
            Dim main As TreeNode = XLE_TreeView.Nodes.Add("MAIN", "Consolidation")
            tree.Add(New BUInTree With {.BUID = "MAIN", .BUNode = main, .FullName = "Consolidation", .IsParticipating = True, .Workbook = wbk})
            For Each bu As BUOrganisation In XLE_OrganisationOfBUs
                ' Entries whose BUID is 0 get no node and no workbook.
                If bu.BUID = 0 Then Continue For
                ' Find searches every level by node key, and the keys are "MAIN" or a
                ' TerrangaCode. A parent is found only if its node was added earlier in this loop,
                ' so parents must come before their children in XLE_OrganisationOfBUs. Otherwise
                ' the BU is attached under MAIN.
                Dim parents As TreeNode() = XLE_TreeView.Nodes.Find(If(bu.ParentBUID, ""), True)
                Dim node As TreeNode = If(parents.Length > 0, parents(0), main).Nodes.Add(bu.TerrangaCode, bu.BUName)
                node.Tag = bu.TerrangaCode
                Dim fileName As String = XLE_InputWorkbookNamePrefix & bu.TerrangaCode & ".xlsx"
                Dim savedFile As String = Path.Combine(XLE_ProjectDirectory, fileName)
                ' A saved copy wins over the master. With project directory D and code B1,
                ' D\BUB1.xlsx is opened if it exists, and MasterInputFileName otherwise.
                Dim book As IWorkbook = XLE_WorkbookSet.Workbooks.Open(If(File.Exists(savedFile), savedFile, MasterInputFileName), XLE_GlobalPassword)
                ' Whichever file was opened, the workbook now carries the BU's own file name.
                book.FullName = fileName
                ' The workbook must define the names BU_Name and BU_ID; these two lines stamp the
                ' BU's name and code into them.
                book.Names("BU_Name").RefersToRange.Value = bu.BUName
                book.Names("BU_ID").RefersToRange.Value = bu.TerrangaCode
                ' Clearing the flag keeps the values written just above from counting as unsaved
                ' user edits.
                book.IsModified = False
                tree.Add(New BUInTree With {.BUID = bu.TerrangaCode, .BUNode = node, .FullName = bu.BUName, .IsParticipating = bu.IsParticipating, .Workbook = book})
            Next
            main.ExpandAll()
            ' TreeImage returns an array copy of the list, taken only after every node is built.
            _treeImage = tree.ToArray()
        End Sub

        Public Function CheckRulesAnWarn() As Boolean Implements IExcelEditor.CheckRulesAnWarn
            Return True
        End Function

        ''' <summary>1 in progress, 2 ready for calculation.</summary>
        Public Function GetWorkbookStatus(wbk As IWorkbook) As Integer Implements IExcelEditor.GetWorkbookStatus
            ' Compares the displayed text of the Status cell exactly. "Ready for Calculation"
            ' gives 2; any other text, such as the master's "In Progress", gives 1.
            Return If(wbk.Names("Status").RefersToRange.Text = "Ready for Calculation", 2, 1)
        End Function

        ''' <summary>Copies the values of the UCC sheet's input (unlocked) cells.</summary>
        Public Function RestoreInputWorkbook(source As IWorkbook, destination As IWorkbook, bu As BUInTree, resetFactorsToDefault As Boolean) As String Implements IExcelEditor.RestoreInputWorkbook
            ' Overwrites only the unlocked cells of the destination's UCC sheet. The empty string
            ' returned is the function's result.
            CopyInputCells(source.Worksheets("UCC"), destination.Worksheets("UCC"))
            Return ""
        End Function

        Public Sub RestoreCalculationWorkbook(source As IWorkbook, destination As IWorkbook) Implements IExcelEditor.RestoreCalculationWorkbook
            CopyInputCells(source.Worksheets("Conso_UCC"), destination.Worksheets("Conso_UCC"))
        End Sub

        ''' <summary>
        ''' Walks the source's used range cell by cell and copies values into the same addresses on
        ''' the destination.
        ''' </summary>
        Private Shared Sub CopyInputCells(source As IWorksheet, destination As IWorksheet)
            ' If either sheet is Nothing, nothing is copied.
            If source Is Nothing OrElse destination Is Nothing Then Return
            Dim used As IRange = source.UsedRange
            ' The indices are zero-based and absolute. A used range of B2:C4 gives Row 1 and
            ' RowCount 3, so rows 1 to 3, and columns 1 to 2.
            For r As Integer = used.Row To used.Row + used.RowCount - 1
                For c As Integer = used.Column To used.Column + used.ColumnCount - 1
                    ' Only the destination's lock state counts, so the destination's protection
                    ' decides which cells may change, not the source's.
                    If Not destination.Cells(r, c).Locked Then destination.Cells(r, c).Value = source.Cells(r, c).Value
                Next
            Next
        End Sub

        ''' <summary>
        ''' This hook and the ones below have empty bodies, so these editor calls do nothing in this
        ''' library.
        ''' </summary>
        Public Sub RangeSelectionChangedInWorkbooks() Implements IExcelEditor.RangeSelectionChangedInWorkbooks
        End Sub

        Public Sub StoreConfigurationAsValuesForComparison() Implements IExcelEditor.StoreConfigurationAsValuesForComparison
        End Sub

        Public Sub UpdateConsolidationWorkbookFromProMoPlusImage() Implements IExcelEditor.UpdateConsolidationWorkbookFromProMoPlusImage
        End Sub

        Public Sub UpdateProMoPlusImageFromCalculationWorkbook() Implements IExcelEditor.UpdateProMoPlusImageFromCalculationWorkbook
        End Sub

        Public Sub BeginProjectSaving(number As String) Implements IExcelEditor.BeginProjectSaving
        End Sub

        Public Sub SetProjectReturnFields(returnFields As Dictionary(Of String, Object)) Implements IExcelEditor.SetProjectReturnFields
        End Sub
    End Class

End Namespace

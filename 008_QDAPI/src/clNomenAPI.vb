' Builds a spreadsheet of an estimate's article rows, grouped, summed and sorted, either in a new
' workbook or in a report sheet laid out from a template. Both public entry points fill
' FieldPositions and store the estimate and settings. They then call OpenView, which rebuilds the
' column tables and formula templates, writes the two header rows and runs AddRowsFromMinutes.
' That method creates SQLite temp views and tables, reads grouped and detail rows, and writes them
' with category, total and grand-total rows. Hidden columns from 1000 upward hold per-row data
' that totals, locking, colouring and sorting read back.
Imports LorsaTro.Data
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Utility
Imports System.Globalization
Imports System.Data.SQLite
Imports QDAPI.Estimate
Imports LorsaTro.Common

Namespace QDAPI
''' <summary>
''' All members share one set of fields: each entry point overwrites the workbook, settings, column
''' tables and temp SQLite objects, so two builds running on the same instance at once would mix
''' their state.
''' </summary>
Public Class clNomenAPI
    Private Const FirstRowToUse As Integer = 2
    Private estimate As Estimate
    Private wbset As IWorkbookSet
    Private wbook As IWorkbook
    Private wsheet As IWorksheet
    ''' <summary>
    ''' The active worksheet seen through SpreadsheetGear's IValues interface, used for the SetText,
    ''' SetNumber and SetFormula writes by zero-based row and column. It has to be reassigned
    ''' whenever wsheet changes, as both entry points do.
    ''' </summary>
    Private Cells As IValues
    ''' <summary>
    ''' Column definitions of the chosen view, keyed by ColumnId. Most lookups here use Item, which
    ''' throws for a missing key, so ids placed in FieldPositions, the field lists or
    ''' ReferenceColumnID are expected to exist in it.
    ''' </summary>
    Private VarColsNomen As Dictionary(Of String, ColumnDefiner)
    ''' <summary>
    ''' Maps each used sheet column to the ColumnId written there, sorted by column. Shown fields
    ''' take their FieldPositions column; fields needed only for calculation or technical use get
    ''' columns from 1010 upward, beyond the hidden limit, so formulas can still reference them.
    ''' </summary>
    Private VarInfoOnPosition As New SortedList(Of Integer, String)
    ''' <summary>
    ''' Set from NomenclaturesGroupBy by both entry points. The column it names is always requested
    ''' in the query, becomes a grouping column in grouped modes, and in the WBS view must equal
    ''' ActualTaskIndex.
    ''' </summary>
    Private ReferenceColumnID As String
    Private FirstVisibleColumn As Integer = 1
    ''' <summary>
    ''' Highest column of a shown, feature-allowed field, computed by FillInfoOnPositionTables; it
    ''' bounds every row-wide format, colour, lock and merge range.
    ''' </summary>
    Private MaxCol As Integer = 0
    ''' <summary>
    ''' For each sheet row holding a grouped row, the references of its detail rows in expansion
    ''' order (keys 0, 1, 2, ...). Filled by ExpandRowForFormulas, cleared at the start of each
    ''' Normal run, and read by Lockreturnfields to reach every underlying Minutes row.
    ''' </summary>
    Private taskreferences As New SortedList(Of Integer, SortedList(Of Integer, TaskReference))
    ''' <summary>
    ''' While True, every quantity-based filter in GetFilters also requires bq.BOQInternalQuantity
    ''' &lt;&gt; 0.
    ''' </summary>
    Private BoQQuantity As Boolean = True
    ''' <summary>
    ''' Names of the temp SQLite objects built per run: NomenView is the filtered view the final
    ''' queries read, NomenView2 the view produced by the estimate, Nomenclatures2 the table holding
    ''' the grouped result. Suffixes B, $n and All name their companion objects.
    ''' </summary>
    Private NomenView, NomenView2, Nomenclatures2 As String
    ''' <summary>
    ''' Last task index opened; the WBS filters compare the reference column with it.
    ''' </summary>
    Private ActualTaskIndex As String

    Private Enum ClassState
        Idle = 0
        Busy = 1
        Init = 2
    End Enum

    ''' <summary>
    ''' The _OVH variants order groups by an overhead workbook sheet (see FillGroupByInfo) and give
    ''' rows outline levels; the TotalsOnly variants write one row per group without expanded
    ''' details.
    ''' </summary>
    Public Enum ModeIds
        TotalsOnly = 1
        UngroupedRows = 2
        GroupedRows = 3
        TotalsOnly_OVH = 4
        UngroupedRows_OVH = 5
        GroupedRows_OVH = 6
    End Enum

    ''' <summary>
    ''' Applied only in the Normal view, by GetFilters; AllRows adds no condition.
    ''' </summary>
    Public Enum Filter1IDs
        ArticlesWithCostAndQuantity = 1
        ArticlesFromDatabasesWithQuantity = 2
        AllRowsWithValuesAndQuantities = 3
        AllRowsWithQuantity = 4
        ArticlesWithCost = 5
        ArticlesFromDatabases = 6
        AllRowsWithValues = 7
        AllRows = 8
    End Enum

    ''' <summary>
    ''' Values are written into column 1003 of each row. Total formulas sum only rows of type
    ''' GroupRow, the value every row read from the grouped query receives, so titles, totals and
    ''' expanded details are not counted twice.
    ''' </summary>
    Public Enum RowType
        NotDefined = 0
        GroupRow = 1
        ExpandedRow = 2
        TotalRow = 3
        GrandTotalRow = 4
        SpacingRow = 5
        CategoryTitle = 6
    End Enum

    ''' <summary>
    ''' Options for one build: filter, grouping and sort columns, colour filter, fonts, mode,
    ''' language and view type. Passed by the caller and kept in ThisNomensettings for the whole
    ''' run.
    ''' </summary>
    Public Class NomenSettings
        Public NomenclaturesFilter1 As Filter1IDs = Filter1IDs.AllRows
        Public NomenclaturesGroupBy As String = ""
        Public NomenclaturesSortBy As String = ""
        Public NomenclaturesIncludeHat As Boolean = False
        ''' <summary>
        ''' When its integer value is not 0, AddRowsFromMinutes restricts rows to that LineColor
        ''' value.
        ''' </summary>
        Public NomenclaturesColor As ColorIdx = ColorIdx.White
        Public NomenclaturesShowColorMarkers As Boolean = True
        Public NomenclaturesFontSize As Integer = 11
        Public NomenclaturesFontName As String = "Calibri"
        ''' <summary>
        ''' Default task index: "001" padded with zeros to 24 characters. In the Normal view, when
        ''' the significant part of the index is "001", no BoQ restriction is added, so every task
        ''' is read.
        ''' </summary>
        Public NomenclaturesTask As String = "001".PadRight(24, "0"c)
        ''' <summary>
        ''' ARGB colour for category title, total and grand-total rows; the font colour on those
        ''' rows is derived from it.
        ''' </summary>
        Public NomenclaturesTaskColor As Integer = SpreadsheetGear.Colors.LightGray.ToArgb
        Public NomenclaturesGridlines As Boolean = True
        Public NomenclaturesMode As ModeIds = ModeIds.GroupedRows
        ''' <summary>
        ''' Two letters such as "fr" or a five-character culture such as "en-US", used by
        ''' HandleLanguageFields to pick a translated DESCRIPTION_/UNIT_ column.
        ''' </summary>
        Public NomenclaturesLanguage As String = ""
        Public NomenclaturesCulture As CultureInfo = Nothing
        Public ViewType As Estimate.ViewType = Estimate.ViewType.Normal
    End Class


    Private ThisNomensettings As NomenSettings

    ''' <summary>
    ''' Names the workbook after the view type and, outside report mode, hides the columns from 1000
    ''' to the last one and sets the base font and header colours. Needs wbook, wsheet and
    ''' ThisNomensettings to be set beforehand.
    ''' </summary>
    Private Sub Initialize()

        FirstVisibleColumn = 1

        Select Case ThisNomensettings.ViewType
            Case Estimate.ViewType.Normal
                wbook.FullName = "Nomenclatures"
            Case Estimate.ViewType.Gantt
                wbook.FullName = "Gantt"
            Case Estimate.ViewType.WBS
                wbook.FullName = "WBSMinutes"
        End Select
        wbook.WindowInfo.DisplayWorkbookTabs = False

        If Not ForReports Then
            ' Columns 1000 and beyond hold the technical per-row values and the calculation-only
            ' fields, so they are kept out of sight.
            wsheet.Cells(0, 1000, 0, wsheet.WorkbookSet.MaxColumns - 1).EntireColumn.Hidden = True
            wsheet.Cells.Font.Name = "Calibri"
            wsheet.Cells.Font.Size = 11
            wsheet.Cells(0, 0).EntireRow.Interior.Color = SpreadsheetGear.Colors.LightGray
            wsheet.Cells(1, 0).EntireRow.Interior.Color = SpreadsheetGear.Colors.LightSteelBlue
            wsheet.Cells(0, 0).EntireColumn.Interior.Color = SpreadsheetGear.Colors.LightGray
            wsheet.Cells(0, 0, 1, 0).Font.Bold = False
            wsheet.Cells(0, 0, 1, 0).Font.Italic = False
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the column position tables and formula templates, then the overhead ordering.
    ''' FillColumnHeaders and AddRowsFromMinutes read both, so this has to run before them.
    ''' </summary>
    Private Sub ReInit()

        FillInfoOnPositionTables()
        FillGroupByInfo()

    End Sub

    ''' <summary>
    ''' Builds a new workbook for the estimate. Fields, when given, sets the column order with the
    ''' first field in column 1; when Nothing, each definition's PositionOfField is used.
    ''' WithFormulas False returns a values-only export without technical or hidden columns.
    ''' </summary>
    Public Function GetNomenclaturesWbook(estimate As Estimate, NomenSettings As NomenSettings, Fields As List(Of String), WithFormulas As Boolean) As IWorkbook

        ForReports = False

        ' The workbook set uses the application's culture, so formulas and number formats follow
        ' it.
        Dim culture As New CultureInfo(My.Application.Culture.Name)
        wbset = SpreadsheetGear.Factory.GetWorkbookSet(culture)
        ' Background calculation is off; the sum sort in AddRowsFromMinutes calls Calculate itself
        ' before copying values.
        wbset.BackgroundCalculation = False
        wbset.ReferenceStyle = SpreadsheetGear.ReferenceStyle.A1

        wbook = wbset.Workbooks.Add
        wsheet = wbook.Worksheets(0)
        Cells = wsheet

        Select Case NomenSettings.ViewType
            Case Estimate.ViewType.Normal
                VarColsNomen = estimate.GetColumnDefinitionMap(Estimate.View.Nomenclatures, True, "")
            Case Estimate.ViewType.Gantt
                VarColsNomen = estimate.GetColumnDefinitionMap(Estimate.View.Gantt, True, "")
            Case Estimate.ViewType.WBS
                VarColsNomen = estimate.GetColumnDefinitionMap(Estimate.View.WBS, True, "")
        End Select

        ' Column 0 is the marker column, so positions start at 1. Example: Fields {"Reference",
        ' "Description"} gives Reference → 1 and Description → 2. A field listed twice makes Add
        ' throw.
        FieldPositions = New Dictionary(Of String, Integer)
        If Fields Is Nothing Then
            For Each coldef In VarColsNomen.Values
                ' Definitions with PositionOfField 0 or less are not shown, though they may still
                ' be queried for calculation.
                If coldef.PositionOfField > 0 Then
                    FieldPositions.Add(coldef.ColumnId, coldef.PositionOfField)
                End If
            Next
        Else
            Dim index As Integer = 1
            For Each field In Fields
                FieldPositions.Add(field, index)
                index += 1
            Next
        End If

        ' The estimate has to be stored before GetReturnFields, which queries its connection, and
        ' before Initialize and OpenView.
        Me.estimate = estimate
        ThisNomensettings = NomenSettings
        ReferenceColumnID = NomenSettings.NomenclaturesGroupBy
        ' Read once per build; Lockreturnfields looks up Minutes row ids in it while rows are
        ' written.
        ReturnFields = GetReturnFields()
        Initialize()
        OpenView(NomenSettings.NomenclaturesTask)

        ' GetExportWorkbook works on the same wbook and returns it, pasting values over formulas
        ' and removing helper columns, so no formulas remain in this case.
        If Not WithFormulas Then
            wbook = GetExportWorkbook()
        End If
        ' Hides every row from the end of the used range down to the last row; with header content
        ' in row 0, RowCount is the index of the first row after the data.
        wsheet.Cells(wsheet.UsedRange.RowCount, 0, wbset.MaxRows - 1, 0).EntireRow.Hidden = True
        wsheet.Cells("A1").Select()
        wsheet.WindowInfo.ScrollColumn = 0
        wsheet.WindowInfo.ScrollRow = 0

        Return wbook

    End Function

    ''' <summary>
    ''' Writes the same output into an existing report sheet. Field columns and their formats come
    ''' from the template sheet rather than from the column definitions, and ForReports makes the
    ''' rest of the class keep the sheet's own fonts and colours.
    ''' </summary>
    Public Sub WriteNomenclaturesWbook(estimate As Estimate, NomenSettings As NomenSettings, TemplateSheet As IWorksheet, SheetToWrite As IWorksheet)

        ForReports = True

        'write here the wbook and worksheet where you are working

        SheetToWrite.Cells.Clear()
        ' The sheet is cleared, unhidden and its rows deleted so nothing from a previous report
        ' stays under the new rows.
        SheetToWrite.Cells.EntireRow.Hidden = False
        SheetToWrite.UsedRange.EntireRow.Delete()

        ' Every write in the class goes through wsheet and Cells, so both are redirected to the
        ' report sheet and its workbook set.
        wsheet = SheetToWrite
        wbook = wsheet.Workbook
        wbset = wbook.WorkbookSet
        Cells = wsheet

        Select Case NomenSettings.ViewType
            Case Estimate.ViewType.Normal
                VarColsNomen = estimate.GetColumnDefinitionMap(Estimate.View.Nomenclatures, True, "")
            Case Estimate.ViewType.Gantt
                VarColsNomen = estimate.GetColumnDefinitionMap(Estimate.View.Gantt, True, "")
            Case Estimate.ViewType.WBS
                VarColsNomen = estimate.GetColumnDefinitionMap(Estimate.View.WBS, True, "")
        End Select

        FieldPositions = New Dictionary(Of String, Integer)

        For I As Integer = 26 To 255
            'scan the field list in the template workbook
            If TemplateSheet.Cells(7, I).Text = "" Then Exit For
            FieldPositions.Add(TemplateSheet.Cells(7, I).Text, I - 25)
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Bold = TemplateSheet.Cells(11, I).Font.Bold
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Italic = TemplateSheet.Cells(11, I).Font.Italic
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Underline = TemplateSheet.Cells(11, I).Font.Underline
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Strikethrough = TemplateSheet.Cells(11, I).Font.Strikethrough
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Color = TemplateSheet.Cells(11, I).Font.Color
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Name = TemplateSheet.Cells(11, I).Font.Name
            SheetToWrite.Cells(0, I - 25).EntireColumn.Font.Size = TemplateSheet.Cells(11, I).Font.Size
            SheetToWrite.Cells(0, I - 25).EntireColumn.Interior.Color = TemplateSheet.Cells(11, I).Interior.Color
            SheetToWrite.Cells(0, I - 25).EntireColumn.HorizontalAlignment = TemplateSheet.Cells(11, I).HorizontalAlignment
            SheetToWrite.Cells(0, I - 25).EntireColumn.WrapText = TemplateSheet.Cells(11, I).WrapText
            SheetToWrite.Cells(0, I - 25).EntireColumn.NumberFormat = TemplateSheet.Cells(11, I).NumberFormat
        Next

        Me.estimate = estimate
        ThisNomensettings = NomenSettings
        ReferenceColumnID = NomenSettings.NomenclaturesGroupBy
        ' Same order as in GetNomenclaturesWbook: estimate and settings first, then return fields,
        ' Initialize and OpenView.
        ReturnFields = GetReturnFields()
        Initialize()
        OpenView(NomenSettings.NomenclaturesTask)

        wsheet.Cells(wsheet.UsedRange.RowCount, 0, wbset.MaxRows - 1, 0).EntireRow.Hidden = True
        wsheet.Cells("A1").Select()
        wsheet.WindowInfo.ScrollColumn = 0
        wsheet.WindowInfo.ScrollRow = 0

    End Sub

    ''' <summary>
    ''' Runs one build for a task index inside BeginUpdate/EndUpdate; EndUpdate sits in Finally so
    ''' the workbook set is released even when a query throws. A Nothing index writes nothing.
    ''' </summary>
    Private Sub OpenView(Taskindex As String)
        'this function opens the Nomenclatures
        'The estimate variable should have the correct global database (of the estimate) selected and attached

        If Taskindex Is Nothing Then Exit Sub

        wsheet.WindowInfo.DisplayHeadings = False
        ' Stored for the WBS filters in AddRowsFromMinutes, which compare against ActualTaskIndex
        ' rather than the argument.
        If ActualTaskIndex <> Taskindex Then ActualTaskIndex = Taskindex

        Try
            wbset.BeginUpdate()

            ReInit()

            FillColumnHeaders()

            ' Data starts at row 2 because rows 0 and 1 hold the parent-name and field-name
            ' headers.
            AddRowsFromMinutes(Taskindex, 2, AddType.Normal, True)


        Finally
            wbset.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Every value concatenated into SQL text in this class passes through here. Example: a'b
    ''' becomes a''b, and Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        'doubles the quotes of a value written inside a SQL string literal
        Return If(value, "").Replace("'", "''")
    End Function

#Region "Manage Rows Data"

    ''' <summary>
    ''' Normal drives the full output; Formulas only selects the per-row, unaggregated column list
    ''' used for the detail query that fills expanded rows.
    ''' </summary>
    Private Enum AddType
        Normal
        Formulas = 6
    End Enum

    ''' <summary>
    ''' Field id → sheet column for every shown field, built by the entry points before anything
    ''' else runs.
    ''' </summary>
    Private FieldPositions As Dictionary(Of String, Integer)
    ''' <summary>
    ''' True when writing into a report sheet: fonts, column colours and per-column formats copied
    ''' from the template are kept instead of being reset.
    ''' </summary>
    Private ForReports As Boolean

    Private Enum TypeOfRange
        CellInNomenclatures = 1
        CellInHeader = 2
        CellsForCopyDown = 3
        RowsInNomenclatures = 4
        RowsInHeader = 5
        Columns = 6
        Sheet = 7
        RowsNotDefined = 8
        CellsNotDefined = 9
    End Enum

    ''' <summary>
    ''' Decides whether a column goes into the query. DataMinutesPLDetail columns are excluded
    ''' first; otherwise a column is kept when it is shown, grouped, needed by a formula or
    ''' technical, or is the group, sort or reference column, or is the chosen language description
    ''' or unit. The addKind argument does not change the result.
    ''' </summary>
    Private Function FieldNeededInView(addKind As AddType, coldef As ColumnDefiner) As Boolean

        'manage the FromWhichtable and add the mandatory fields (if necessary)

        If coldef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
            Return False
        ElseIf FieldPositions.ContainsKey(coldef.ColumnId) Then
            Return True
        ElseIf GroupByList.ContainsKey(coldef.ColumnId) Then
            Return True
        ElseIf NeededForCalculAll.ContainsKey(coldef.ColumnId) Then
            Return True
        ElseIf TechnicalList.ContainsKey(coldef.ColumnId) Then
            Return True
        ElseIf ThisNomensettings.NomenclaturesGroupBy = coldef.ColumnId Then
            Return True
        ElseIf ThisNomensettings.NomenclaturesSortBy = coldef.ColumnId Then
            Return True
        ElseIf ReferenceColumnID = coldef.ColumnId Then
            Return True
        ElseIf coldef.ColumnId = DescriptionField Then
            Return True
        ElseIf coldef.ColumnId = UnitField Then
            Return True
        Else
            Return False
        End If

    End Function

    Dim ColumnDescLanguages As New List(Of String)
    Dim ColumnUnitLanguages As New List(Of String)
    Dim DescriptionField As String = ""
    Dim UnitField As String = ""
    ''' <summary>
    ''' Collects the translated DESCRIPTION_ and UNIT_ columns that are shown. Only when none of a
    ''' kind is shown, picks the one matching NomenclaturesLanguage: "fr" looks for DESCRIPTION_fr,
    ''' "en-US" for DESCRIPTION_en_US, other lengths pick nothing. The picked field is queried and
    ''' replaces the Description or Unit text when it is not empty.
    ''' </summary>
    Private Sub HandleLanguageFields()

        'gather the fields actually present in the selected Nomenclatures
        ColumnDescLanguages.Clear()
        ColumnUnitLanguages.Clear()
        DescriptionField = ""
        UnitField = ""
        For Each coldef In VarColsNomen.Values
            ' The prefix tested is "DESCRIPTION_"; StartsWith is case-sensitive, so only ids with
            ' that upper-case prefix match.
            If coldef.ColumnId.StartsWith("Description".ToUpper + "_") Then
                If FieldPositions.ContainsKey(coldef.ColumnId) Then ColumnDescLanguages.Add(coldef.ColumnId.ToUpper)
            End If
            If coldef.ColumnId.StartsWith("Unit".ToUpper + "_") Then
                If FieldPositions.ContainsKey(coldef.ColumnId) Then ColumnUnitLanguages.Add(coldef.ColumnId.ToUpper)
            End If
        Next

        If ThisNomensettings.NomenclaturesLanguage <> "" Then
            Select Case ThisNomensettings.NomenclaturesLanguage.Length
                Case 2
                    'we are dealing with an abbreviation, this is a language that can have different culture
                    If ColumnDescLanguages.Count = 0 AndAlso VarColsNomen.ContainsKey("Description".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage) Then DescriptionField = "Description".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage
                    If ColumnUnitLanguages.Count = 0 AndAlso VarColsNomen.ContainsKey("Unit".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage) Then UnitField = "Unit".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage
                Case 5
                    'we are dealing with a culture = the language (from the same county)
                    If ColumnDescLanguages.Count = 0 AndAlso VarColsNomen.ContainsKey("Description".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage.Replace("-", "_")) Then DescriptionField = "Description".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage.Replace("-", "_")
                    If ColumnUnitLanguages.Count = 0 AndAlso VarColsNomen.ContainsKey("Unit".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage.Replace("-", "_")) Then UnitField = "Unit".ToUpper + "_" + ThisNomensettings.NomenclaturesLanguage.Replace("-", "_")
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Returns the SELECT column list for the grouped query (Normal) or the per-row detail query
    ''' (Formulas), and fills ColList with every column the minutes view must provide. It calls
    ''' HandleLanguageFields first so FieldNeededInView sees the language fields. Summed columns
    ''' carry {0}, or {1} for QuantityInOptions, where the caller inserts a quantity factor through
    ''' String.Format.
    ''' </summary>
    Private Function GetRelevantCols(addKind As AddType, ByRef ColList As Dictionary(Of String, Integer)) As String

        'assemble the different column parts of the query using the VarColsNomen (a structure of columns definitions) and build the necessary columns in the SELECT part

        HandleLanguageFields()

        Dim Col As String = ""
        ColList = New Dictionary(Of String, Integer)

        For Each coldef In VarColsNomen.Values

            'we add the needed columns into the ColList for further handling

            If FieldNeededInView(addKind, coldef) Then
                If Not ColList.ContainsKey(coldef.ColumnId) Then ColList.Add(coldef.ColumnId, 0)
                ' A column can have a companion forced field; it is requested too so the value
                ' loop can read it when the main value is 0.
                Dim takeForFormula As String = estimate.GetTakeForcedField(coldef)
                If takeForFormula <> "" Then
                    If Not ColList.ContainsKey(takeForFormula) Then ColList.Add(takeForFormula, 0)
                End If
            End If
        Next

        'this manages the price columns if SUM
        For Each Key As String In ColList.Keys
            ' Every key is looked up with Item here, so each id added above has to exist in
            ' VarColsNomen; the four fixed ids are added only after this loop, which keeps them
            ' out of these lookups.
            Dim coldef As ColumnDefiner = VarColsNomen.Item(Key)

            Select Case addKind
                Case AddType.Normal
                    If Col.Length > 0 Then Col = Col & ","
                    ' Summed columns: ungrouped modes select the row value, grouped and totals
                    ' modes sum it. After the caller's String.Format, sum(m.TotalCost{0}) becomes
                    ' sum(m.TotalCost*QTYPart1) as TotalCost, and QuantityInOptions becomes
                    ' sum(m.Quantity*QTYPart1o).
                    If coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Numeric Or coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Price AndAlso SumList.ContainsKey(coldef.ColumnId) Then
                        'this simulates the sum of the fields (these fields are not sum out then can be summed)
                        Select Case ThisNomensettings.NomenclaturesMode
                            Case ModeIds.UngroupedRows, ModeIds.UngroupedRows_OVH
                                If Key = "QuantityInOptions" Then
                                    Col = Col + "m." + "Quantity{1}" + " as " + coldef.ColumnId 'qty of options is not multyplied by global qty ( only for MT & WF)
                                Else
                                    Col = Col + "m." + coldef.ColumnId + "{0}" + " as " + coldef.ColumnId 'pos1 in formula is not for ungrouped rows
                                End If
                            Case Else
                                If Key = "QuantityInOptions" Then
                                    Col = Col + "sum(m.Quantity{1})" + " as " + coldef.ColumnId 'qty of options is not multyplied by global qty ( only for MT & WF)
                                Else
                                    Col = Col + "sum(m." + coldef.ColumnId + "{0})" + " as " + coldef.ColumnId
                                End If
                        End Select
                    ElseIf GroupByList.ContainsKey(coldef.ColumnId) Then
                        ' Grouping columns are selected as they are, since each group has a single
                        ' value for them.
                        Col = Col + String.Format("m.{0} as {0}", coldef.ColumnIDWithBrackets)
                    Else
                        'this manages the other columns if SUM and if GroupBy
                        'That case occurs when the column is not used in formulas, but is selected as column.
                        Select Case ThisNomensettings.NomenclaturesMode
                            ' Columns neither summed nor grouped: totals modes output a neutral
                            ' constant per format, ungrouped modes the row value, grouped modes
                            ' the value only when it is the same in every row of the group.
                            Case ModeIds.TotalsOnly, ModeIds.TotalsOnly_OVH
                                Select Case coldef.FieldFormat
                                    Case Qdv.CommonApi.FieldFormat.Numeric, Qdv.CommonApi.FieldFormat.Price
                                        Col = Col + String.Format("0 as {0}", coldef.ColumnId)
                                    Case Qdv.CommonApi.FieldFormat.DateTime
                                        Col = Col + String.Format("2415020.5 as {0}", coldef.ColumnId)
                                    Case Else
                                        Col = Col + String.Format("'' as {0}", coldef.ColumnIDWithBrackets)
                                End Select
                            Case ModeIds.UngroupedRows, ModeIds.UngroupedRows_OVH
                                If coldef.ColumnId = "QuantityInMinutes" Then
                                    Col = Col + "m.Quantity as " + coldef.ColumnId
                                Else
                                    Col = Col + "m." + coldef.ColumnIDWithBrackets + " as " + coldef.ColumnIDWithBrackets
                                End If
                            ' min = max tests whether all rows of the group agree. Example:
                            ' suppliers A and A give A; A and B give NULL, which the writer shows
                            ' empty or as ~ for article differentiators.
                            Case ModeIds.GroupedRows, ModeIds.GroupedRows_OVH
                                If coldef.ColumnId = "LineNumber" Then
                                    Col = Col + "m." + coldef.ColumnId + " as " + coldef.ColumnId
                                ElseIf coldef.ColumnId = "AlterDate" Then
                                    Col = Col + String.Format("max(m.{0}) as {0}", coldef.ColumnId)
                                ElseIf coldef.ColumnId = "QuantityInMinutes" Then
                                    Col = Col + String.Format("case when min(m.{0}) = max(m.{0}) then m.{0} else null end as {1}", "Quantity", "QuantityInMinutes")
                                Else
                                    Col = Col + String.Format("case when min(m.{0}) = max(m.{0}) then m.{0} else null end as {0}", coldef.ColumnIDWithBrackets)
                                End If
                        End Select
                    End If
                ' Per-row list for the detail query: no aggregation, but summed columns still get
                ' the quantity factor, so detail values add up to the group sums.
                Case AddType.Formulas
                    If Col.Length > 0 Then Col = Col & ","
                    If coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Numeric Or coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Price AndAlso SumList.ContainsKey(coldef.ColumnId) Then
                        'this simulates (if we are here) the sum of the fields (these fields are not sum out then can be summed)
                        If Key = "QuantityInOptions" Then
                            Col = Col + "(m.Quantity{1})" + " as " + coldef.ColumnId 'qty of options is not multyplied by global qty ( only for MT & WF)
                        Else
                            Col = Col + "(m." + coldef.ColumnId + "{0})" + " as " + coldef.ColumnId 'pos1 in formula is not for ungrouped rows
                        End If
                    Else
                        If coldef.ColumnId = "QuantityInMinutes" Then
                            Col = Col + "m.Quantity as QuantityInMinutes"
                        Else
                            Col = Col + "m." + coldef.ColumnIDWithBrackets + " as " + coldef.ColumnIDWithBrackets
                        End If
                    End If
            End Select
        Next

        'unique Fields
        Select Case addKind
            ' Fixed columns every writer reads: NumOfRows (1 per row, or the group's row count),
            ' ids, screen position and error flags. In grouped modes an error flag becomes 1 as
            ' soon as the rows disagree, otherwise it keeps the shared value.
            Case AddType.Normal
                If Col.Length > 0 Then Col = Col + ","
                Select Case ThisNomensettings.NomenclaturesMode
                    Case ModeIds.UngroupedRows, ModeIds.UngroupedRows_OVH
                        Col = Col + " 1 as NumOfRows, m.TaskIndex as TaskIndex, m.LineNumber as Linenr, PosOnScreen, m.BoQHexIndex as BoQHexIndex, IDInMinutes"
                        Col = Col & ", m.DataIsWrong as DataIsWrong"
                        Col = Col & ", m.SellingDataIsWrong as SellingDataIsWrong"
                    Case Else
                        Col = Col + " Count(*) as NumOfRows, m.TaskIndex as TaskIndex, m.LineNumber as Linenr, PosOnScreen, m.BoQHexIndex as BoQHexIndex, IDInMinutes"
                        Col = Col & ", case when min(m.DataIsWrong) = max(m.DataIsWrong) then m.DataIsWrong else 1 end as DataIsWrong"
                        Col = Col & ", case when min(m.SellingDataIsWrong) = max(m.SellingDataIsWrong) then m.SellingDataIsWrong else 1 end as SellingDataIsWrong"
                End Select
            Case AddType.Formulas
                If Col.Length > 0 Then Col = Col + ","
                Col = Col + " 1 as NumOfRows, m.TaskIndex as TaskIndex, m.LineNumber as Linenr, PosOnScreen, m.BoQHexIndex as BoQHexIndex, IDInMinutes"
                Col = Col & ", m.DataIsWrong as DataIsWrong"
                Col = Col & ", m.SellingDataIsWrong as SellingDataIsWrong"
        End Select

        ' Ovh_Position comes from the Nomenclatures_Order join that the caller adds when
        ' UseOverheadOrder is set.
        If UseOverheadOrder Then
            'we do not yet automatically topresent like this because the columns will be liste as per the order in the estimate 
            'Normal presentation for export is then disturbed
            Select Case addKind
                Case AddType.Normal, AddType.Formulas
                    Col = Col & ", Ovh_Position"
                Case Else
                    Col = Col & ", 0 as Ovh_Position"
            End Select

        End If

        ' The view must carry these ids even when no field needs them, because the writers read
        ' TaskIndex, line number and error flags from every row.
        If ColList.ContainsKey("TaskIndex") = False Then ColList.Add("TaskIndex", 0)
        If ColList.ContainsKey("LineNumber") = False Then ColList.Add("LineNumber", 0)
        If ColList.ContainsKey("DataIsWrong") = False Then ColList.Add("DataIsWrong", 0)
        If ColList.ContainsKey("SellingDataIsWrong") = False Then ColList.Add("SellingDataIsWrong", 0)

        Return Col

    End Function


    ''' <summary>
    ''' Returns extra AND conditions for the selected filter, or an empty string outside the Normal
    ''' view. WithValueparts adds the value-field condition, which only the total clauses ask for.
    ''' Quantity filters also test the BoQ quantity while BoQQuantity is True.
    ''' </summary>
    Private Function GetFilters(WithValueparts As Boolean) As String

        'this generates the filter part of the query

        Dim temp As String = ""
        Dim filters As String

        ' Gantt and WBS views ignore Filter1 entirely.
        If ThisNomensettings.ViewType <> Estimate.ViewType.Normal Then Return ""

        Select Case ThisNomensettings.NomenclaturesFilter1
            Case Filter1IDs.AllRows
                temp = ""
            Case Filter1IDs.AllRowsWithQuantity
                'additional Quantity of the selected rows = 0 is checked in Minutespl
                temp = " AND mn.Quantity <> 0"
                If BoQQuantity Then temp = temp & " AND bq.BOQInternalQuantity <> 0"
            Case Filter1IDs.AllRowsWithValues
                If WithValueparts Then temp = " AND " & GetWhereClauseForValueFields()
            Case Filter1IDs.AllRowsWithValuesAndQuantities
                temp = If(WithValueparts, " AND " + GetWhereClauseForValueFields(), "") + " AND mn.Quantity <> 0"
                If BoQQuantity Then temp = temp & " AND bq.BOQInternalQuantity <> 0"
            Case Filter1IDs.ArticlesFromDatabases
                temp = " AND mn.DatabaseSource <> ''"
            Case Filter1IDs.ArticlesFromDatabasesWithQuantity
                temp = " AND mn.DatabaseSource <> ''" & " AND mn.Quantity <> 0"
                If BoQQuantity Then temp = temp & " AND bq.BOQInternalQuantity <> 0"
            Case Filter1IDs.ArticlesWithCost
                temp = " AND mn.TotalCost > 0"
            Case Filter1IDs.ArticlesWithCostAndQuantity
                temp = " AND mn.TotalCost > 0" & " AND mn.Quantity <> 0"
                If BoQQuantity Then temp = temp & " AND bq.BOQInternalQuantity <> 0"
            Case Else
                temp = ""
        End Select
        filters = temp
        Return filters
    End Function


    ''' <summary>
    ''' ORs a nonzero test over every non-progress value column: the four fixed per-unit columns and
    ''' numeric DataMinutesExtended columns without formula. Example: columns A and B give " (A
    ''' &lt;&gt; 0  OR B &lt;&gt; 0 )".
    ''' </summary>
    Private Function GetWhereClauseForValueFields() As String
        'this function has been originally written to manage Nomenclatures
        Dim condition As String = ""

        For Each coldef In VarColsNomen.Values
            If coldef.ProgressField = "" Then
                Dim tosend As String = ""
                Select Case coldef.HardColumnName
                    Case "CostPerUnitMT"
                        tosend = coldef.ColumnId & " <> 0 "
                    Case "TimePerUnit"
                        tosend = coldef.ColumnId & " <> 0 "
                    Case "TotalCostPerUnit"
                        tosend = coldef.ColumnId & " <> 0 "
                    Case "TotalTimePerUnit"
                        tosend = coldef.ColumnId & " <> 0 "
                    Case Else
                        If coldef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended And coldef.UseWhat = UseWhatEnum.Numeric And coldef.Formula = "" Then 'for real variables
                            tosend = coldef.ColumnId & " <> 0 "
                        End If
                End Select
                If tosend <> "" Then
                    If condition = "" Then
                        condition = " (" & tosend
                    Else
                        condition = condition & " OR " & tosend
                    End If
                End If
            End If
        Next

        If condition <> "" Then
            condition = condition & ")"
        Else
            ' With no value column the clause still needs a condition, so the caller's WHERE or
            ' AND stays valid SQL.
            condition = " LineNumber = -1"
        End If

        Return condition

    End Function

    ''' <summary>
    ''' BoQ index → parent index, fetched per Normal run; single rows whose BoQ index is listed get
    ''' a coloured marker cell, and grouped rows with any listed detail turn pink.
    ''' </summary>
    Private ParenttaskList As Dictionary(Of String, String)

    ''' <summary>
    ''' Writes the rows for a task from Startrow and returns the number of sheet rows used. Steps:
    ''' build column lists and WHERE clauses, let the estimate build the minutes views, copy them
    ''' into filtered temp tables exposed as NomenView, group into Nomenclatures2, read the grouped
    ''' rows plus a per-row detail table, then write titles, rows, totals and the grand total, and
    ''' finally sort by summed columns if needed.
    ''' </summary>
    Private Function AddRowsFromMinutes(taskindex As String, Startrow As Integer, addKind As AddType, SelectMatchingRow As Boolean, Optional ExpectedRows As Integer = 0) As Integer

        'Special remark: this function should NOT handle the blocking considering profiles: this should be managed separately.
        'For Nomenclatures we do not want any profile to be considered

        Dim actualRow As Integer = Startrow
        Dim actualTotalRow As Integer = Startrow
        Dim querySelect As String = ""
        Dim querySelectExcel As String = ""
        Dim cmd As SQLiteCommand
        ' EmbeddedExcel is one of TechnicalFields, so FillInfoOnPositionTables gives it a column
        ' before this runs.
        Dim colEmbeddedExcel As Integer = TechnicalList.Item("EmbeddedExcel")
        Dim SortByColHasSum As Boolean = False

        If addKind = AddType.Normal Then ParenttaskList = estimate.GetParenttaskList()

        'Create a view on a single task

        NomenView = "ANomenView"
        NomenView2 = "ANomenView2"
        Nomenclatures2 = "ANomenclatures2"

        'globalqty applies only to progress
        estimate.Initialize(False)

        Dim compiledInfos As New Dictionary(Of String, Integer)
        Dim col As String = GetRelevantCols(addKind, compiledInfos)


        ' Fills the placeholders left by GetRelevantCols: {0} with *QTYPart1 and {1} with
        ' *QTYPart1o.
        col = String.Format(col, "*QTYPart1", "*QTYPart1o") 'we remove the qty for Minutes the symbole is +/->
        col = col + ", BaseLineNumber"
        Dim qVar As String = ""
        Dim qVarExcel As String = ""
        Dim qVarTotal As String = ""
        Dim qVarTotalExcel As String = ""

        ' qVar selects ordinary rows and qVarExcel the rows whose TaskIndex equals the fixed
        ' marker value; LineNumber > 0 and an empty ReferenceToInternalArticle apply to both.
        If taskindex <> "" Then
            Select Case ThisNomensettings.ViewType
                Case Estimate.ViewType.Normal
                    ' With IncludeHat every task except the marker is read; otherwise only tasks
                    ' whose index starts with 001.
                    If ThisNomensettings.NomenclaturesIncludeHat Then
                        'LineNumber > 0 to avoid empty phase/tasks (pricing templates, groups, column, ...)
                        qVar = " WHERE mn.LineNumber > 0 AND mn.TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
                        qVarExcel = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
                    Else
                        qVar = " WHERE mn.LineNumber > 0 AND mn.TaskIndex like '001%' AND mn.ReferenceToInternalArticle = ''"
                        If estimate.Hat Then
                            qVarExcel = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''" & " AND ba.BoQHexIndex like '001%'" 'picks up embedded excels in the hat
                        Else
                            qVarExcel = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
                        End If
                    End If
                    ' A task below the root restricts both clauses to BoQ indexes starting with
                    ' the task's significant part.
                    Dim significantPart As String = Common.SignificantPart(taskindex)
                    If significantPart = "001" Then
                        'no action
                    Else
                        'like parent of the above
                        qVar = qVar & " AND bq.BoQHexIndex like '" + SqlText(significantPart) + "%'"
                        qVarExcel = qVarExcel & " AND ba.BoQHexIndex like '" + SqlText(significantPart) + "%'"
                    End If
                ' Gantt view: the task index is matched against the BoQ key, the minutes key, or
                ' the minutes key with a BoQ fallback when it is NULL, depending on the estimate's
                ' Gantt feature.
                Case Estimate.ViewType.Gantt
                    qVar = " WHERE mn.LineNumber > 0 AND mn.TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
                    qVarExcel = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
                    Select Case estimate.GanttFeature
                        Case Estimate.EGantt.WBS
                            qVar = qVar & " AND bq.BoQKeyInGantt = '" & SqlText(taskindex) & "'"
                            qVarExcel = qVarExcel & " AND bq.BoQKeyInGantt = '" & SqlText(taskindex) & "'"
                        Case Estimate.EGantt.WBSAndMinutes
                            qVar = qVar & " AND (Gantt1.KeyInGantt = '" & SqlText(taskindex) & "' OR " & "Gantt1.KeyInGantt IS NULL AND bq.BoQKeyInGantt = '" & SqlText(taskindex) & "')"
                            qVarExcel = qVarExcel & " AND (Gantt1.KeyInGantt = '" & SqlText(taskindex) & "' OR " & "Gantt1.KeyInGantt IS NULL AND bq.BoQKeyInGantt = '" & SqlText(taskindex) & "')"
                        Case Else
                            qVar = qVar & " AND Gantt1.KeyInGantt = '" & SqlText(taskindex) & "'"
                            qVarExcel = qVarExcel & " AND Gantt1.KeyInGantt = '" & SqlText(taskindex) & "'"
                    End Select
                Case Estimate.ViewType.WBS
                    qVar = " WHERE mn.LineNumber > 0 AND mn.TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
                    qVarExcel = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
            End Select
        Else
            Select Case ThisNomensettings.ViewType
                Case Estimate.ViewType.Gantt
                    qVar = qVar & " AND Gantt1.KeyInGantt = 'A'"
                    qVarExcel = qVarExcel & " AND Gantt1.KeyInGantt = 'A'"
                Case Estimate.ViewType.WBS
                    qVar = " WHERE mn.LineNumber > 0 AND mn.TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''" 'for WBS, the taskindex is totally insignificant
                    qVarExcel = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
            End Select
        End If

        ' Normal view: the total clauses get the value-field condition and the colour filter, the
        ' row clauses only the plain filter. Both pairs are passed to CreateMinutesView.
        Select Case ThisNomensettings.ViewType
            Case Estimate.ViewType.Normal
                qVarTotal = qVar + GetFilters(True)
                qVarTotalExcel = qVarExcel + GetFilters(True)
                qVar = qVar + GetFilters(False)
                qVarExcel = qVarExcel + GetFilters(False)
                If CInt(ThisNomensettings.NomenclaturesColor) <> 0 Then
                    qVarTotal = qVarTotal & " AND LineColor = " & CInt(ThisNomensettings.NomenclaturesColor)
                    qVarTotalExcel = qVarTotalExcel & " AND LineColor = " & CInt(ThisNomensettings.NomenclaturesColor)
                End If
            Case Estimate.ViewType.Gantt
                qVarTotal = qVar
                qVarTotalExcel = qVarExcel
            Case Estimate.ViewType.WBS
                qVarTotal = qVar
                qVarTotalExcel = qVarExcel
                ' WBS view: the reference column is compared with ActualTaskIndex in the total
                ' clauses, through the minutes or BoQ alias according to its source table. ListBox
                ' columns are filtered on the copied table instead, through whereTaskIndex below.
                If VarColsNomen.ContainsKey(ReferenceColumnID) Then
                    Select Case VarColsNomen(ReferenceColumnID).FromWhichTable
                        Case FromWhichTableEnum.ListBox
                            'filtered later on the created view
                        Case FromWhichTableEnum.Minutes
                            qVarTotal = qVarTotal & " AND mn." & VarColsNomen(ReferenceColumnID).HardColumnName & " = " & "'" & SqlText(ActualTaskIndex) & "'"
                            qVarTotalExcel = qVarTotalExcel & " AND mn." & VarColsNomen(ReferenceColumnID).HardColumnName & " = " & "'" & SqlText(ActualTaskIndex) & "'"
                        Case FromWhichTableEnum.WBS
                            qVarTotal = qVarTotal & " AND bq." & VarColsNomen(ReferenceColumnID).HardColumnName & " = " & "'" & SqlText(ActualTaskIndex) & "'"
                            qVarTotalExcel = qVarTotalExcel & " AND bq." & VarColsNomen(ReferenceColumnID).HardColumnName & " = " & "'" & SqlText(ActualTaskIndex) & "'"
                        Case Else
                            qVarTotal = qVarTotal & " AND " & ReferenceColumnID & " = " & "'" & SqlText(ActualTaskIndex) & "'"
                            qVarTotalExcel = qVarTotalExcel & " AND " & ReferenceColumnID & " = " & "'" & SqlText(ActualTaskIndex) & "'"
                    End Select
                End If
        End Select

        ' The estimate's base table is built before the views that read it.
        estimate.CreateBaseTable()

        ' CreateMinutesView returns one ViewInfo per part. One part is copied as it is; several
        ' parts are copied into numbered tables and joined on KeyForJoin below. The B variant,
        ' built only when DatabaseOfEstimate is set, supplies the rows the queries label QDV_Type
        ' 2.
        Dim tempqVarTotalsMVs As List(Of ViewInfo) = estimate.CreateMinutesView(ThisNomensettings.ViewType, compiledInfos, NomenView2, Estimate.KindAndNames.KindAndNames, 60, True, Nothing, Nothing, ViewUsage.ForNomenclatures, False, qVarTotal, qVar, False, False, "", False)
        If estimate.DatabaseOfEstimate Then estimate.CreateMinutesView(ThisNomensettings.ViewType, compiledInfos, NomenView2 & "B", Estimate.KindAndNames.KindAndNames, 60, True, Nothing, Nothing, ViewUsage.ForNomenclatures, True, qVarTotalExcel, qVarExcel, False, False, "", False)

        cmd = estimate.EstimateConnection.CreateCommand()

        If tempqVarTotalsMVs.Count = 1 Then
            Dim whereTaskIndex As String = ""

            If ThisNomensettings.ViewType = Estimate.ViewType.WBS AndAlso VarColsNomen.ContainsKey(ReferenceColumnID) AndAlso VarColsNomen(ReferenceColumnID).FromWhichTable = FromWhichTableEnum.ListBox Then
                whereTaskIndex = " AND " + ReferenceColumnID + " = " & "'" & SqlText(ActualTaskIndex) & "'"
            End If

            ' Only rows of the current progress statement are copied into the table; the view then
            ' exposes the copy under the name the later queries use.
            cmd.CommandText = "Drop table if exists " + NomenView + "$1"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "Create temp table " + NomenView + "$1 as Select * from " + NomenView2 + " WHERE ProgressStatementItBelongs = " & estimate.ProgressStatement & whereTaskIndex
            cmd.ExecuteNonQuery()
            ' NomenView may exist as a table or as a view from an earlier run; the table drop is
            ' attempted with its error ignored, then the view is dropped.
            Try
                cmd.CommandText = "DROP TABLE IF EXISTS " + NomenView
                cmd.ExecuteNonQuery() 'sometimes it does through an error we will have to understand one day
            Catch ex As Exception
            End Try
            cmd.CommandText = "DROP VIEW IF EXISTS " + NomenView
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE TEMP VIEW " + NomenView + " as Select * From " + NomenView + "$1"
            cmd.ExecuteNonQuery()
            If estimate.DatabaseOfEstimate Then
                cmd.CommandText = "Drop table if exists " + NomenView + "B$1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "Create temp table " + NomenView + "B$1 as Select * from " + NomenView2 + "B WHERE ProgressStatementItBelongs = " & estimate.ProgressStatement & whereTaskIndex
                cmd.ExecuteNonQuery()
                cmd.CommandText = "DROP VIEW IF EXISTS " + NomenView + "B"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE TEMP VIEW " + NomenView + "B as Select * From " + NomenView + "B$1"
                cmd.ExecuteNonQuery()
            End If
        Else
            ' Several parts: part 1 supplies KeyForJoin, TaskIndex and LineNumber, every part adds
            ' its other columns, and INNER JOINs on KeyForJoin keep only keys present in all
            ' parts. whereClause repeats the value, WBS and colour conditions on the joined view.
            Dim whereClause As String = ""
            Select Case ThisNomensettings.ViewType
                Case Estimate.ViewType.Normal
                    Select Case ThisNomensettings.NomenclaturesFilter1
                        Case Filter1IDs.AllRowsWithValuesAndQuantities, Filter1IDs.AllRowsWithValues
                            'for table Nomenclatures, this is a must because otherwise some formulas end up yielding a Groupvariable
                            whereClause = " WHERE " & GetWhereClauseForValueFields()
                    End Select
                Case Estimate.ViewType.WBS
                    whereClause = " WHERE " & ReferenceColumnID & " = " & "'" & SqlText(ActualTaskIndex) & "'"
            End Select
            If CInt(ThisNomensettings.NomenclaturesColor) <> 0 Then
                If whereClause = "" Then
                    whereClause = " WHERE LineColor = " & CInt(ThisNomensettings.NomenclaturesColor)
                Else
                    whereClause = whereClause & " AND LineColor = " & CInt(ThisNomensettings.NomenclaturesColor)
                End If
            End If

            Dim col1 As String = NomenView + "$1.KeyForJoin, " + NomenView + "$1.TaskIndex, " + NomenView + "$1.LineNumber"
            Dim from1 As String = " FROM " + NomenView + "$1"

            For I As Integer = 1 To tempqVarTotalsMVs.Count
                cmd.CommandText = "Drop table if exists " + NomenView + "$" & I
                cmd.ExecuteNonQuery()
                cmd.CommandText = "Create temp table " + NomenView + "$" & I & " as Select * from " + NomenView2 + "$" & I & " WHERE ProgressStatementItBelongs = " & estimate.ProgressStatement
                cmd.ExecuteNonQuery()
                Dim temp As String = estimate.GetAllColumnsFromTable(NomenView + "$" & I, True)
                ' Columns every part shares are removed from the list so the joined SELECT names
                ' them once.
                temp = temp.Replace(" ProgressStatementItBelongs,", "").Replace(" KeyForJoin,", "").Replace(" TaskIndex,", "").Replace(" LineNumber,", "").Replace(" KeyForJoin1,", "")
                col1 = col1 + ", " + temp
                If I > 1 Then from1 = from1 & " INNER JOIN " & NomenView & "$" & I & " ON " & NomenView & "$1.KeyForJoin = " & NomenView & "$" & I & ".KeyForJoin"
            Next

            Try
                cmd.CommandText = "DROP TABLE IF EXISTS " + NomenView
                cmd.ExecuteNonQuery() 'sometimes it does through an error we will have to understand one day
            Catch ex As Exception
            End Try
            cmd.CommandText = "DROP VIEW IF EXISTS " + NomenView
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE TEMP VIEW " + NomenView + " as Select " & col1 & " " & from1 & whereClause
            cmd.ExecuteNonQuery()

            If estimate.DatabaseOfEstimate Then
                col1 = NomenView + "B$1.KeyForJoin, " + NomenView + "B$1.TaskIndex, " + NomenView + "B$1.LineNumber"
                from1 = " FROM " + NomenView + "B$1"

                For I As Integer = 1 To tempqVarTotalsMVs.Count
                    cmd.CommandText = "Drop table if exists " + NomenView + "B$" & I
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Create temp table " + NomenView + "B$" & I & " as Select * from " + NomenView2 + "B$" & I & " WHERE ProgressStatementItBelongs = " & estimate.ProgressStatement
                    cmd.ExecuteNonQuery()
                    Dim temp As String = estimate.GetAllColumnsFromTable(NomenView + "B$" & I, True)
                    temp = temp.Replace(" ProgressStatementItBelongs,", "").Replace(" KeyForJoin,", "").Replace(" TaskIndex,", "").Replace(" LineNumber,", "").Replace(" KeyForJoin1,", "")
                    col1 = col1 + ", " + temp
                    If I > 1 Then from1 = from1 & " INNER JOIN " & NomenView & "B$" & I & " ON " & NomenView & "B$1.KeyForJoin = " & NomenView & "B$" & I & ".KeyForJoin"
                Next

                cmd.CommandText = "DROP VIEW IF EXISTS " + NomenView + "B"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE TEMP VIEW " + NomenView + "B as Select " & col1 & " " & from1 & whereClause
                cmd.ExecuteNonQuery()
            End If

        End If


        ' Totals modes read one view holding both sources, so each group total covers both; the
        ' other modes keep the sources apart through QDV_Type.
        If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly OrElse ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH Then

            'This creates the view on All for totals purposes
            cmd.CommandText = "DROP VIEW IF EXISTS " + NomenView + "All"
            cmd.ExecuteNonQuery()
            If estimate.DatabaseOfEstimate Then
                cmd.CommandText = "CREATE TEMP VIEW " + NomenView + "All as Select * From " + NomenView + " UNION ALL Select * From " + NomenView + "B"
            Else
                cmd.CommandText = "CREATE TEMP VIEW " + NomenView + "All as Select * From " + NomenView
            End If
            cmd.ExecuteNonQuery()

        End If

        ' Second column list, per row, for the detail query that fills expanded rows.
        Dim FormAdditionalfields As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim additionalCol As String = GetRelevantCols(AddType.Formulas, FormAdditionalfields)
        additionalCol = String.Format(additionalCol, "*QTYPart1", "*QTYPart1o") 'we remove the qty for Minutes the symbole is +/->
        additionalCol = additionalCol + ", BaseLineNumber"
        Dim qVarTotalplus As String = ""
        Dim qVarTotalGroupBy As String = ""
        Dim qVarTotalExcelplus As String = ""


        ' Group columns: the four free-text columns are grouped through UPPER so case variants
        ' merge; the plain names feed the ORDER BY of both queries so groups come in the same
        ' order.
        If addKind = AddType.Normal Then
            For Each Key As String In GroupByList.Keys
                If Key = "Manufacturer" Or Key = "Family" Or Key = "Supplier" Or Key = "UserDefinedField" Then
                    qVarTotalplus = qVarTotalplus + "UPPER (m." + Key + ")" + ","
                Else
                    qVarTotalplus = qVarTotalplus + "m." + Key + ","
                End If
                qVarTotalExcelplus = qVarTotalExcelplus + Key + ","
            Next
            qVarTotalplus = qVarTotalplus.TrimEnd(","c)
            qVarTotalExcelplus = qVarTotalExcelplus.TrimEnd(","c)
            qVarTotalGroupBy = qVarTotalplus
        End If

        Dim tempKind As String = ""
        Dim tempKindExcel As String = ""
        Dim tempTask As String = ""

        Dim compoundfrom As String = ""
        Dim compoundOrderBy As String = ""

        'sort by
        Select Case ThisNomensettings.ViewType
            ' Normal view: order by the group column (its UPPER alias for the four free-text
            ' columns, or Ovh_Position with overhead order), then by the sort column. Numeric sort
            ' columns sort descending; if such a column is summed it is left out here and sorted
            ' on the sheet after calculation.
            Case Estimate.ViewType.Normal
                compoundfrom = ThisNomensettings.NomenclaturesGroupBy
                If compoundfrom = "Manufacturer" Or compoundfrom = "Family" Or compoundfrom = "Supplier" Or compoundfrom = "UserDefinedField" Then
                    col = col + ", UPPER(" + compoundfrom + ") as UPPER_" & compoundfrom
                    If additionalCol <> "" Then additionalCol = additionalCol + ", UPPER(" + compoundfrom + ") as UPPER_" & compoundfrom
                    compoundOrderBy = "UPPER_" & compoundfrom
                Else
                    compoundOrderBy = compoundfrom
                    If UseOverheadOrder Then compoundOrderBy = "Ovh_Position"
                End If
                Dim sortBy As String = ThisNomensettings.NomenclaturesSortBy
                If sortBy <> "" Then
                    Select Case sortBy
                        Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                            col = col + ", UPPER(" + sortBy + ") as UPPER_" + sortBy
                            If additionalCol <> "" Then additionalCol = additionalCol + ", UPPER(" + sortBy + ") as UPPER_" + sortBy
                            sortBy = "UPPER_" + sortBy
                    End Select
                    Dim sortDirection As String = ""
                    If VarColsNomen.ContainsKey(sortBy) Then
                        If VarColsNomen.Item(sortBy).FieldFormat = Qdv.CommonApi.FieldFormat.Price Or VarColsNomen.Item(sortBy).FieldFormat = Qdv.CommonApi.FieldFormat.Numeric Then
                            sortDirection = " Desc"
                            Dim coldef As ColumnDefiner = VarColsNomen.Item(sortBy)
                            If coldef.NeedsSum Then SortByColHasSum = True
                        End If
                    End If
                    If SortByColHasSum = False Then 'because if we do a sort by a numeric field , we have to do it after the sum
                        If compoundOrderBy = "" Then
                            compoundOrderBy = sortBy & sortDirection
                        Else
                            compoundOrderBy = compoundOrderBy & ", " & sortBy & sortDirection
                        End If
                    End If
                End If
            ' Gantt orders by task and key, WBS by the reference column, each followed by the
            ' group and the sort column.
            Case Estimate.ViewType.Gantt
                compoundfrom = "TaskInGantt, KeyInGantt"
                compoundOrderBy = compoundfrom & ", " & ThisNomensettings.NomenclaturesGroupBy
                If ThisNomensettings.NomenclaturesSortBy <> "" Then
                    compoundOrderBy = compoundOrderBy & ", " & ThisNomensettings.NomenclaturesSortBy
                End If
            Case Estimate.ViewType.WBS
                compoundfrom = ReferenceColumnID
                compoundOrderBy = compoundfrom & ", " & ThisNomensettings.NomenclaturesGroupBy
                If ThisNomensettings.NomenclaturesSortBy <> "" Then
                    compoundOrderBy = compoundOrderBy & ", " & ThisNomensettings.NomenclaturesSortBy
                End If
        End Select
        ' With overhead order the INNER JOIN on Nomenclatures_Order keeps only groups whose value
        ' appears in the overhead sheet, each carrying its position.
        Dim fromClause As String = " FROM " + NomenView + " m "
        Dim fromBase As String = " FROM " + NomenView + "B m "
        If UseOverheadOrder Then
            fromClause = " FROM " + NomenView & " m INNER JOIN Nomenclatures_Order o On m." & ThisNomensettings.NomenclaturesGroupBy & " = o.KindID "
            fromBase = " FROM " + NomenView + "B m INNER JOIN Nomenclatures_Order o On m." & ThisNomensettings.NomenclaturesGroupBy & " = o.KindID "
        End If
        If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly OrElse ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH Then
            'This uses the view on All for totals purposes
            If UseOverheadOrder Then
                fromClause = " FROM " + NomenView + "All" + " m INNER JOIN Nomenclatures_Order o On m." & ThisNomensettings.NomenclaturesGroupBy & " = o.KindID "
            Else
                fromClause = " FROM " + NomenView + "All" + " m "
            End If
        End If

        Dim orderBy As String = ""

        If qVarTotalplus <> "" Then
            If compoundOrderBy <> "" Then
                orderBy = " ORDER BY " & compoundOrderBy & ", " & qVarTotalExcelplus
            Else
                orderBy = " ORDER BY " & qVarTotalExcelplus
            End If
        Else
            If compoundOrderBy <> "" Then
                orderBy = " ORDER BY " & compoundOrderBy
            Else
                orderBy = ""
            End If
        End If

        ' The two sources are combined with UNION ALL and labelled QDV_Type 1 and 2; in SQLite the
        ' trailing ORDER BY applies to the whole union.
        Select Case addKind
            Case AddType.Normal
                If estimate.DatabaseOfEstimate AndAlso ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly AndAlso ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly_OVH Then
                    If qVarTotalplus <> "" Then
                        querySelect = "SELECT " + col + ", 1 as QDV_Type " + fromClause + " GROUP BY " + qVarTotalplus & " UNION ALL " + "SELECT " + col + ", 2 as QDV_Type " + fromBase + " GROUP BY " + qVarTotalGroupBy + orderBy
                    Else
                        querySelect = "SELECT " + col + ", 1 as QDV_Type " + fromClause + " UNION ALL " + "SELECT " + col + ", 2 as QDV_Type " + fromBase + orderBy
                    End If
                Else
                    If qVarTotalplus <> "" Then
                        querySelect = "SELECT " + col + ", 1 as QDV_Type " + fromClause + " GROUP BY " + qVarTotalplus & orderBy
                    Else
                        querySelect = "SELECT " + col + ", 1 as QDV_Type " + fromClause + orderBy
                    End If
                End If

        End Select


        If addKind = AddType.Normal Then

            ' The grouped rows are stored in a temp table first so they can be re-read ordered by
            ' compoundOrderBy and RowID, which keeps insertion order among equal keys.
            taskreferences.Clear()

            'we fill a temp table with all the records not sorted (but selected)
            cmd.CommandText = "DROP TABLE IF EXISTS " + Nomenclatures2
            cmd.ExecuteNonQuery()
            cmd.CommandText = "CREATE TEMP TABLE " + Nomenclatures2 + " AS " + querySelect
            cmd.ExecuteNonQuery()
        End If
        cmd.Dispose()

        If addKind = AddType.Normal Then
            If compoundOrderBy <> "" Then
                querySelect = "SELECT * FROM " + Nomenclatures2 + " m ORDER BY " + compoundOrderBy + ", RowID"
            Else
                querySelect = "SELECT * FROM " + Nomenclatures2 + " m ORDER BY RowID"
            End If

            ' The detail query is ordered by the same keys plus QDV_Type, PosOnScreen and LineNr,
            ' so its rows arrive group by group in the grouped order; ExpandRowForFormulas and the
            ' single-row branch step DetailIdx through it in that order.
            Dim ordertemp As String = compoundOrderBy
            If qVarTotalExcelplus <> "" Then
                If ordertemp <> "" Then
                    ordertemp = ordertemp & ", " & qVarTotalExcelplus
                Else
                    ordertemp = qVarTotalExcelplus
                End If
            End If
            If ordertemp <> "" Then
                ordertemp = ordertemp & ", QDV_Type, PosOnScreen, LineNr"
            Else
                ordertemp = "QDV_Type, PosOnScreen, LineNr"
            End If
            If estimate.DatabaseOfEstimate AndAlso ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly AndAlso ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly_OVH Then
                querySelectExcel = "SELECT " + additionalCol + ", 1 as QDV_Type " + fromClause + " UNION ALL " + "SELECT " + additionalCol + ", 2 as QDV_Type " + fromBase + " ORDER BY " + ordertemp
            Else
                querySelectExcel = "SELECT " + additionalCol + ", 1 as QDV_Type " + fromClause + " ORDER BY " + ordertemp
            End If

        End If

        Dim dtNomenclatures As New DataTable
        Dim da As New SQLiteDataAdapter(querySelect, estimate.EstimateConnection)

        da.Fill(dtNomenclatures)

        Dim dtNomenclaturesExcel As New DataTable
        If additionalCol <> "" And addKind = AddType.Normal Then
            da = New SQLiteDataAdapter(querySelectExcel, estimate.EstimateConnection)
            da.Fill(dtNomenclaturesExcel)
        End If
        da.Dispose()


        ' Names of the columns actually returned; a positioned field missing from the result is
        ' left blank.
        Dim sl_Detail As New SortedList
        For colIdx As Integer = 0 To dtNomenclatures.Columns.Count - 1
            sl_Detail.Add(dtNomenclatures.Columns(colIdx).ColumnName, Nothing)
        Next

        Dim colDescription As Integer = If(FieldPositions.ContainsKey("Description"), FieldPositions.Item("Description"), -1)

        If dtNomenclatures.Rows.Count > 0 Then

            ' GroupByColumnId decides when a new category starts, SortByColumnId gives its label;
            ' outside the Gantt view both are the group column.
            Dim GroupByColumnId As String = compoundfrom
            'GroupByColumnId will be "" if no group by is selected
            Dim SortByColumnId As String = compoundfrom
            ' Gantt groups by KeyInGantt and labels by TaskInGantt.
            If ThisNomensettings.ViewType = Estimate.ViewType.Gantt Then
                GroupByColumnId = "KeyInGantt"
                SortByColumnId = "TaskInGantt"
            End If

            Dim DetailIdx As Integer = 0


            For rowIdx As Integer = 0 To dtNomenclatures.Rows.Count - 1

                'we get the values to fill in the row
                Dim dRow As DataRow = dtNomenclatures.Rows(rowIdx)
                Dim numOfRows As Integer = CInt(dRow("NumOfRows"))

                If addKind = AddType.Normal Then

                    ' The first row always opens a category, whatever its group value.
                    If actualRow = Startrow Then 'When we are at the top of a nomenclatures worksheet
                        If GroupByColumnId = "" Then
                            tempKind = ""
                        Else
                            ' A NULL group value is shown with the NA symbol and compared as that
                            ' text.
                            If IsDBNull(dRow(GroupByColumnId)) Then
                                'no ungrouped option available yet
                                tempKind = My.Resources.Resources.ResourceManager.GetString("General_SymbolNA", ThisNomensettings.NomenclaturesCulture)
                            Else
                                tempKind = dRow(GroupByColumnId).ToString.ToUpper 'compound needs to be set to upper by the select, see elsewhere in this function
                            End If
                        End If
                        If SortByColumnId = "" Then
                            tempTask = ""
                        Else
                            If IsDBNull(dRow(SortByColumnId)) Then
                                'no ungrouped option available yet
                                tempTask = My.Resources.Resources.ResourceManager.GetString("General_SymbolNA", ThisNomensettings.NomenclaturesCulture)
                            Else
                                tempTask = CStr(dRow(SortByColumnId))
                            End If
                        End If
                        ' FillHeaderRow may write several rows and moves actualRow past them.
                        FillHeaderRow(tempTask, actualRow, dRow)
                    End If

                    If GroupByColumnId = "" Then
                        tempKindExcel = ""
                    Else
                        If IsDBNull(dRow(GroupByColumnId)) Then
                            'no ungrouped option available yet
                            tempKindExcel = My.Resources.Resources.ResourceManager.GetString("General_SymbolNA", ThisNomensettings.NomenclaturesCulture)
                        Else
                            tempKindExcel = dRow(GroupByColumnId).ToString.ToUpper 'compound needs to be set to upper by the select, see elsewhere in this function
                        End If
                    End If

                    ' A new group value closes the previous category and opens the next one.
                    If tempKindExcel <> tempKind Then 'When the group changes
                        Select Case ThisNomensettings.NomenclaturesMode
                            Case ModeIds.TotalsOnly
                                ' In TotalsOnly each group is one row, so the label of the
                                ' finished group goes into the description of the row just
                                ' written.
                                If colDescription >= 0 Then Cells.SetText(actualRow - 1, colDescription, tempTask)
                        End Select
                        If SortByColumnId = "" Then
                            tempTask = ""
                        Else
                            If IsDBNull(dRow(SortByColumnId)) Then
                                'no ungrouped option available yet
                                tempTask = My.Resources.Resources.ResourceManager.GetString("General_SymbolNA", ThisNomensettings.NomenclaturesCulture)
                            Else
                                tempTask = CStr(dRow(SortByColumnId))
                            End If
                        End If
                        FillHeaderRow(tempTask, actualRow, dRow)
                        tempKind = tempKindExcel
                    End If
                End If
                'the row is filled up, but not yet to the detail values.

                Dim DataIsWrong As Boolean = CBool(dRow("DataIsWrong"))
                Dim SellingDataIsWrong As Boolean = CBool(dRow("SellingDataIsWrong"))

                Dim sl_DependsOnCalcCosts As SortedList = estimate.GetFieldsDependingOnCalcCosts()
                Dim sl_DependsOnCalcSellingPrices As SortedList = estimate.GetFieldsDependingOnCalcSellingPrices()

                ' 1 for rows of the first source, 2 for the B source, as labelled in the query;
                ' written into column 1005.
                Dim QDV_Type As Integer = CInt(dRow("QDV_Type"))

                Select Case addKind
                    Case AddType.Normal

                        ' Technical columns: 1000 = rows aggregated, 1003 = row type GroupRow.
                        Cells.SetNumber(actualRow, 1000, numOfRows) 'different absolute rows in the Minutes table
                        Cells.SetNumber(actualRow, 1003, 1)

                        ' Outline level in column 1009: the group's overhead level, plus one below
                        ' its title except in TotalsOnly_OVH; the row outline level is clamped to
                        ' 8, the deepest allowed.
                        If UseOverheadOrder AndAlso LevelsByRow.ContainsKey(CInt(dRow("Ovh_Position"))) Then
                            Select Case ThisNomensettings.NomenclaturesMode
                                Case ModeIds.TotalsOnly_OVH 'Totals only
                                    Cells.SetNumber(actualRow, 1009, LevelsByRow.Item(CInt(dRow("Ovh_Position"))).Level)
                                Case Else
                                    Cells.SetNumber(actualRow, 1009, LevelsByRow.Item(CInt(dRow("Ovh_Position"))).Level + 1)
                            End Select
                            wsheet.Cells(actualRow, 0).EntireRow.OutlineLevel = CInt(Math.Min(Cells(actualRow, 1009).Number, 8))
                            'OutlineLevel of rows or columns, returned as an Integer.
                            'between 0 and 8 for rows and between 0 and 7 for columns
                            'RowDeep + 1 is the same as the level structure defined in the OVH generator
                        ElseIf ShowOutline Then
                            ' Without an overhead position, rows still get outline level 1 in
                            ' TotalsOnly_OVH and 2 otherwise.
                            Select Case ThisNomensettings.NomenclaturesMode
                                Case ModeIds.TotalsOnly_OVH 'Ungrouped and total only
                                    Cells.SetNumber(actualRow, 1009, 1)
                                Case Else
                                    Cells.SetNumber(actualRow, 1009, 2)
                            End Select
                            wsheet.Cells(actualRow, 0).EntireRow.OutlineLevel = CInt(Cells(actualRow, 1009).Number)
                        End If

                        Select Case ThisNomensettings.NomenclaturesMode
                            Case ModeIds.TotalsOnly, ModeIds.TotalsOnly_OVH 'Totals only
                                Cells.SetNumber(actualRow, 1005, QDV_Type)
                                Cells.SetText(actualRow, 0, "")
                            Case Else
                                Cells.SetNumber(actualRow, 1005, QDV_Type)
                                ' Several rows: column 0 gets the plus symbol, the detail rows are
                                ' written hidden below, and actualTotalRow marks the last of them
                                ' so the next group row follows it.
                                If numOfRows > 1 Then
                                    Cells.SetText(actualRow, 0, My.Resources.Resources.ResourceManager.GetString("General_SymbolPlus", ThisNomensettings.NomenclaturesCulture))
                                    ExpandRowForFormulas(actualRow, dtNomenclaturesExcel, DetailIdx)
                                    actualTotalRow = actualRow + numOfRows
                                Else
                                    ' One row: DetailIdx still advances by one so the detail
                                    ' cursor stays aligned; the row's own ids go into technical
                                    ' columns 1001, 1002, 1004 and 1006 to 1008.
                                    DetailIdx += 1

                                    Cells.SetText(actualRow, 0, "")
                                    Dim indice As String = CStr(dRow("TaskIndex"))
                                    Cells.SetText(actualRow, 1001, indice)
                                    Dim linenr As Integer = CInt(dRow("Linenr"))
                                    Cells.SetNumber(actualRow, 1002, linenr)
                                    Dim BoQHexIndex As String = CStr(dRow("BoQHexIndex"))
                                    Cells.SetText(actualRow, 1008, BoQHexIndex)

                                    ' Marker colour: OrangeRed when the BoQ index maps to itself
                                    ' in ParenttaskList, Pink when it maps to another index.
                                    If ParenttaskList.ContainsKey(BoQHexIndex) Then
                                        If ParenttaskList.Item(BoQHexIndex) = BoQHexIndex Then
                                            wsheet.Cells(actualRow, 0).Interior.Color = SpreadsheetGear.Colors.OrangeRed
                                        Else
                                            wsheet.Cells(actualRow, 0).Interior.Color = SpreadsheetGear.Colors.Pink
                                        End If
                                    End If

                                    Dim Usedrowid As Long = CLng(dRow("IdInMinutes"))
                                    Cells.SetNumber(actualRow, 1004, Usedrowid)

                                    'the reference number and linenr are stored for callup of script in line and driving those scripts.

                                    Dim BaseLineNumber As Integer = CInt(dRow("BaseLineNumber"))
                                    Cells.SetNumber(actualRow, 1006, BaseLineNumber)

                                    '(this has to be done for minutesrows and variable rows)
                                    Select Case ThisNomensettings.ViewType
                                        Case Estimate.ViewType.Normal
                                        Case Estimate.ViewType.Gantt
                                            Dim Keyingantt As String = CStr(dRow("KeyInGantt"))
                                            ' Column 1007 holds the row's Gantt key or WBS
                                            ' reference value.
                                            Cells.SetText(actualRow, 1007, Keyingantt)
                                        Case Estimate.ViewType.WBS
                                            Dim referenceID As String = CStr(dRow(ReferenceColumnID))
                                            Cells.SetText(actualRow, 1007, referenceID)
                                    End Select
                                End If
                        End Select
                End Select
                'all rows (original Minutes rows) are filled. we have to add the variable totals by default, user can remove by setting to 0
                For Each VarInfo In VarInfoOnPosition.Keys
                    Dim coldef As ColumnDefiner = VarColsNomen.Item(VarInfoOnPosition.Item(VarInfo))
                    Dim varname As String = coldef.ColumnId
                    ' AndAlso binds tighter than OrElse: a field qualifies when it has a per-row
                    ' formula, or, in totals modes, when it has any formula.
                    If Formulas.ContainsKey(varname) OrElse (ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly OrElse ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH) AndAlso FormulasAll.ContainsKey(varname) Then
                        Select Case coldef.SumType
                            Case ColumnDefiner.ESumType.Formula
                                Dim NumberFormula As String = FormulasAll.Item(varname)
                                ' The template holds {0} where a row number belongs; sheet rows
                                ' are zero-based, so actualRow 9 gives row 10 in the formula.
                                Dim formula As String = String.Format(NumberFormula, (actualRow + 1).ToString)
                                Cells.SetFormula(actualRow, VarInfo, formula)
                            Case ColumnDefiner.ESumType.Sum
                                If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly OrElse ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH Then
                                    Cells.SetText(actualRow, VarInfo, "")
                                ElseIf numOfRows = 1 Then
                                    Dim NumberFormula As String = FormulasAll.Item(varname)
                                    Dim formula As String = String.Format(NumberFormula, (actualRow + 1).ToString)
                                    Cells.SetFormula(actualRow, VarInfo, formula)
                                Else
                                    ' R1C1 form: sums this column over the numOfRows hidden detail
                                    ' rows just below. Example: numOfRows 3 on row 9 sums rows 10
                                    ' to 12, zero-based.
                                    Dim NumberFormula As String = "=SUM(R[1]C:R[" & numOfRows.ToString & "]C)"
                                    wsheet.Cells(actualRow, VarInfo).FormulaR1C1 = NumberFormula
                                End If
                            Case ColumnDefiner.ESumType.None
                                If numOfRows = 1 Then
                                    Dim NumberFormula As String = FormulasAll.Item(varname)
                                    Dim formula As String = String.Format(NumberFormula, (actualRow + 1).ToString)
                                    Cells.SetFormula(actualRow, VarInfo, formula)
                                Else
                                    Cells.SetText(actualRow, VarInfo, "")
                                End If
                            Case Else
                                Dim NumberFormula As String = FormulasAll.Item(varname)
                                Dim formula As String = String.Format(NumberFormula, (actualRow + 1).ToString)
                                Cells.SetFormula(actualRow, VarInfo, formula)
                        End Select
                    Else
                        If sl_Detail.ContainsKey(varname) Then
                            Dim vl_Temp As Object = dRow(varname)
                            ' NULL from a grouped column means the rows disagree; entry columns
                            ' that differentiate articles show ~, others stay empty.
                            If IsDBNull(vl_Temp) Then
                                If coldef.AllowEntry = 1 AndAlso coldef.DifferentiatorForArticles Then
                                    Cells.SetText(actualRow, VarInfo, "~")
                                Else
                                    Cells.SetText(actualRow, VarInfo, "")
                                End If
                            Else
                                Select Case coldef.FieldFormat
                                    Case Qdv.CommonApi.FieldFormat.CheckBox
                                        Cells.SetText(actualRow, VarInfo, CStr(CBool(vl_Temp)))
                                    Case Qdv.CommonApi.FieldFormat.DateTime
                                        ' Dates are stored as Julian day numbers; year 1900 is
                                        ' shown empty, 1901 as #Error, others as OLE automation
                                        ' dates.
                                        Dim dateObj As Date = Common.DateTimeFromJulianDay(CDbl(vl_Temp), 0)

                                        If dateObj.Year = 1900 Then
                                            'No Date = Date set to 1900
                                            Cells.SetText(actualRow, VarInfo, "")
                                        ElseIf dateObj.Year = 1901 Then
                                            'Syntax error
                                            Cells.SetText(actualRow, VarInfo, "#Error")
                                        Else
                                            Cells.SetNumber(actualRow, VarInfo, dateObj.ToOADate)
                                        End If
                                    Case Qdv.CommonApi.FieldFormat.Numeric, Qdv.CommonApi.FieldFormat.Price
                                        ' A grouped row has no single line number, so 0 is
                                        ' written.
                                        If numOfRows > 1 And coldef.ColumnId = "LineNumber" Then

                                            'LineNumber can not be mixed up
                                            Cells.SetNumber(actualRow, VarInfo, 0)

                                        ElseIf (sl_DependsOnCalcCosts.ContainsKey(coldef.ColumnId) AndAlso (DataIsWrong Or estimate.MustRecalcDetailRows Or estimate.MustReFreshGantt)) Or (sl_DependsOnCalcSellingPrices.ContainsKey(coldef.ColumnId) AndAlso (SellingDataIsWrong Or estimate.MustRecalcDetailRowsSelling)) Then
                                            ' Values depending on costs or selling prices show the
                                            ' NA symbol while the row or the estimate is flagged
                                            ' for recalculation.
                                            Cells.SetText(actualRow, VarInfo, My.Resources.Resources.ResourceManager.GetString("General_SymbolNA", ThisNomensettings.NomenclaturesCulture))
                                        Else
                                            ' A zero with a forced companion field: a missing
                                            ' companion shows ~, a companion equal to 1 shows the
                                            ' text 0.
                                            Dim usecoldef As String = estimate.GetTakeForcedField(coldef)
                                            If usecoldef <> "" AndAlso vl_Temp = 0 Then
                                                Dim usedValue As Object = dRow(usecoldef)
                                                If IsNothing(usedValue) OrElse IsDBNull(usedValue) Then
                                                    Cells.SetText(actualRow, VarInfo, "~")
                                                ElseIf usedValue = 1 Then
                                                    Cells.SetText(actualRow, VarInfo, "0")
                                                Else
                                                    Cells.SetNumber(actualRow, VarInfo, 0) 'that should never be needed
                                                End If
                                            ElseIf coldef.ShowDefaultValue = 0 AndAlso coldef.DefaultValueNumericField <> 0 AndAlso coldef.DefaultValueNumericField = vl_Temp Then
                                                Cells.SetText(actualRow, VarInfo, "")
                                            ElseIf vl_Temp > 1.0E+40 OrElse vl_Temp < -1.0E+40 Then 'if we are above that boundary than it is an error
                                                Cells.SetText(actualRow, VarInfo, My.Resources.Resources.ResourceManager.GetString("General_SymbolError", ThisNomensettings.NomenclaturesCulture))
                                            Else
                                                Cells.SetNumber(actualRow, VarInfo, CDbl(vl_Temp))
                                            End If
                                        End If
                                    Case Qdv.CommonApi.FieldFormat.Text, Qdv.CommonApi.FieldFormat.StandardValue
                                        ' The <Multi> value is replaced by its localised resource
                                        ' text.
                                        If coldef.ColumnId = "TaskInGantt" AndAlso vl_Temp.ToString = "<Multi>" Then
                                            Cells.SetText(actualRow, VarInfo, My.Resources.Resources.ResourceManager.GetString("Gantt_Multiple", ThisNomensettings.NomenclaturesCulture))
                                        Else
                                            Select Case coldef.FromWhichTable
                                                Case FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.DataBoQFreeCols
                                                    If coldef.ShowDefaultValue = 0 AndAlso vl_Temp.ToString = coldef.DefaultValueTextField Then
                                                        Cells.SetText(actualRow, VarInfo, "")
                                                    Else
                                                        Cells.SetText(actualRow, VarInfo, vl_Temp.ToString)
                                                    End If
                                                ' The language columns picked by
                                                ' HandleLanguageFields override Description and Unit
                                                ' when they hold text.
                                                Case Else
                                                    'Description fields coming from languages are shown here
                                                    If DescriptionField <> "" AndAlso coldef.ColumnId = "Description" AndAlso dRow(DescriptionField).ToString <> "" Then
                                                        Cells.SetText(actualRow, VarInfo, dRow(DescriptionField).ToString)
                                                    ElseIf UnitField <> "" AndAlso coldef.ColumnId = "Unit" AndAlso dRow(UnitField).ToString <> "" Then
                                                        Cells.SetText(actualRow, VarInfo, dRow(UnitField).ToString)
                                                    Else
                                                        Cells.SetText(actualRow, VarInfo, vl_Temp.ToString)
                                                    End If
                                            End Select
                                        End If
                                End Select
                            End If
                        End If
                    End If
                Next

                Dim parentID As DBidx = CType(If(QDV_Type = 2, 2, 0), DBidx) '2 = ParentID when Variable expanded row, 0 = ParentID per default
                ' groupIndex is Body only when column 1003 holds 2; main rows were given 1 above.
                Dim groupIndex As GroupIdx = GroupIdx.None
                If Cells(actualRow, 1003).Number = 2 Then
                    groupIndex = GroupIdx.Body
                End If

                ColorFieldsInRow(actualRow, parentID, groupIndex)

                ' Rows with an embedded workbook lock and colour the fields that workbook returns.
                If Cells(actualRow, colEmbeddedExcel).Text <> "" Then
                    Lockreturnfields(actualRow)
                End If

                ' When details were written, the next group starts after the last detail row;
                ' otherwise on the next row.
                If actualRow < actualTotalRow Then
                    actualRow = actualTotalRow + 1
                Else
                    actualRow = actualRow + 1
                End If


            Next
        End If

        ' After the last group: TotalsOnly labels the last row, the other modes close the last
        ' category. Column 1009 is set to 1 first, so the overhead total branch walks up to level
        ' 1.
        If actualRow <> Startrow And addKind = AddType.Normal Then
            Select Case ThisNomensettings.NomenclaturesMode
                Case ModeIds.TotalsOnly, ModeIds.TotalsOnly_OVH
                    If colDescription >= 0 Then Cells.SetText(actualRow - 1, colDescription, tempTask)

            End Select
            If ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly Then
                Cells.SetNumber(actualRow, 1009, 1)
                FillTotalRow(tempTask, actualRow)
            End If

        End If
        ' The grand total goes below everything, only in the Normal view.
        If addKind = AddType.Normal And ThisNomensettings.ViewType = Estimate.ViewType.Normal Then
            FillGrandTotalRow(actualRow)
            actualRow += 1
        End If


        'sort the rows within each category if the sort field needs a sum
        Dim compoundOrderByCol As Integer = 0

        ' Sheet sort key: the sort field's column, descending, with numeric text treated as
        ' numbers.
        Dim sortArray(0) As SpreadsheetGear.SortKey
        If ThisNomensettings.NomenclaturesSortBy IsNot Nothing AndAlso FieldPositions.ContainsKey(ThisNomensettings.NomenclaturesSortBy) Then
            compoundOrderByCol = FieldPositions.Item(ThisNomensettings.NomenclaturesSortBy)
            sortArray(0) = New SpreadsheetGear.SortKey(compoundOrderByCol, SpreadsheetGear.SortOrder.Descending, SpreadsheetGear.SortDataOption.TextAsNumbers)
        End If
        ' Sorting by a summed column needs the sums, so formulas are calculated and replaced by
        ' values before rows are moved.
        If SortByColHasSum AndAlso compoundOrderByCol > 0 Then

            'recalculate the formulas
            wsheet.WorkbookSet.Calculate()
            wsheet.UsedRange.Copy(wsheet.UsedRange, SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)

            Dim sortstarter As Integer = actualRow - 1

            ' Hidden detail rows are deleted bottom-up so the indexes still to visit do not shift;
            ' actualRow tracks the removals.
            For I As Integer = sortstarter To Startrow Step -1
                If wsheet.Cells(I, 0).EntireRow.Hidden Then
                    wsheet.Cells(I, 0).EntireRow.Delete()
                    actualRow -= 1
                End If
            Next
            Dim sortRowStart As Integer = 0
            Dim sortRowEnd As Integer = 0

            ' Walking upward, the highest GroupRow seen marks a block end and the category title
            ' above it marks the start; each block is sorted on its own, so rows never leave their
            ' category.
            For I As Integer = actualRow - 1 To Startrow Step -1
                If wsheet.Cells(I, 1003).Value = RowType.GroupRow AndAlso I > sortRowEnd Then
                    sortRowEnd = I
                ElseIf wsheet.Cells(I, 1003).Value = RowType.CategoryTitle Then
                    sortRowStart = I + 1
                    If sortRowEnd > sortRowStart Then
                        wsheet.Cells(sortRowStart, 0, sortRowEnd, 0).EntireRow.Sort(SpreadsheetGear.SortOrientation.Rows, False, sortArray)
                    End If
                    sortRowEnd = 0
                End If
            Next
        End If

        ' Counts data, title, spacing, total and grand-total rows, minus any deleted detail rows.
        Return actualRow - Startrow

    End Function

    ''' <summary>
    ''' Colours a data row: a base colour from the source, group and line-colour marker fills
    ''' columns 1 to MaxCol, then each non-white column colour is mixed into it. For reports the
    ''' column colour is read from the row below, which still carries the colour copied from the
    ''' template; otherwise it comes from the column definition.
    ''' </summary>
    Private Sub ColorFieldsInRow(ActualRow As Integer, dbIndex As DBidx, groupIndex As GroupIdx)
        Dim defaultLineColor As ColorIdx = ColorIdx.White
        If ColLineColor > -1 AndAlso ThisNomensettings.NomenclaturesShowColorMarkers AndAlso IsNumeric(wsheet.Cells(ActualRow, ColLineColor).Value) Then
            defaultLineColor = clColorMixer.GetLineColor(CType(CInt(wsheet.Cells(ActualRow, ColLineColor).Value), Estimate.ColorMarking))
        End If
        wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(clColorMixer.GetColor(dbIndex, groupIndex, defaultLineColor))

        For i As Integer = 1 To MaxCol
            Dim cellBackColor As System.Drawing.Color = System.Drawing.Color.Transparent
            If ForReports Then
                cellBackColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(wsheet.Cells(ActualRow + 1, i).Interior.Color)
            ElseIf VarInfoOnPosition.ContainsKey(i) Then
                cellBackColor = VarColsNomen(VarInfoOnPosition(i)).BackColor
            End If
            If cellBackColor.ToArgb <> System.Drawing.Color.White.ToArgb Then
                wsheet.Cells(ActualRow, i).Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(clColorMixer.MixColors(clColorMixer.GetColor(dbIndex, groupIndex, defaultLineColor), cellBackColor))
            End If
        Next

    End Sub

#Region "Manage the LineSelection field"
    Private ReturnFields As Dictionary(Of Long, List(Of String)) = Nothing

    ''' <summary>
    ''' Maps Minutes row ids to the variable ids their workbooks return, from VarsUsage entries of
    ''' type 2 in the current progress statement. Entries on data rows (LineNumber &gt; 0) map to
    ''' that row; entries on a task's LineNumber 0 row are copied to every row of that task whose
    ''' WorkbookID equals the entry's WBookID. Each list holds an id once.
    ''' </summary>
    Private Function GetReturnFields() As Dictionary(Of Long, List(Of String))
        'establish a list of global returnfields present in the workbook
        'read the formulas which were set in the vc's and search if these contained return fields

        Dim RFields As New Dictionary(Of Long, List(Of String))

        'first we check the global vars, this may be returnfields as well
        'when working with the rowID, we may not encounter problems with assembly/pricing duplicates
        Dim query As String = "SELECT Distinct ColumnID, IdInMinutes From VarsUsage v INNER JOIN Minutes m ON v.IDInMinutes = m.RowID WHERE ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND Type = 2 AND LineNumber > 0"
        Dim da As New SQLiteDataAdapter(query, estimate.EstimateConnection)
        Dim dt As New DataTable
        da.Fill(dt)
        da.Dispose()

        For Each dr As DataRow In dt.Rows
            Dim ColumnID As String = dr(0).ToString
            Dim Rowid As Long = CLng(dr(1))

            If Not RFields.ContainsKey(Rowid) Then RFields.Add(Rowid, New List(Of String))
            If Not RFields(Rowid).Contains(ColumnID) Then
                RFields(Rowid).Add(ColumnID)
            End If
        Next

        'then we check the lv's, these do not have to be "returnfields"

        query = "SELECT Distinct ColumnID, m1.RowID, m1.Taskindex, m1.lineNumber From VarsUsage v INNER JOIN Minutes m ON v.IDInMinutes = m.RowID INNER JOIN Minutes m1 ON m.TaskIndex = m1.TaskIndex AND v.WBookID = m1.WorkbookID WHERE m.ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND m1.ProgressStatementItBelongs = " & estimate.ProgressStatement & " AND Type = 2 AND m.LineNumber = 0"
        da = New SQLiteDataAdapter(query, estimate.EstimateConnection)
        dt = New DataTable
        da.Fill(dt)
        da.Dispose()

        For Each dr As DataRow In dt.Rows
            Dim ColumnID As String = dr(0).ToString
            Dim Rowid As Long = CLng(dr(1))

            If Not RFields.ContainsKey(Rowid) Then RFields.Add(Rowid, New List(Of String))
            If Not RFields(Rowid).Contains(ColumnID) Then
                RFields(Rowid).Add(ColumnID)
            End If
        Next

        Return RFields

    End Function

    ''' <summary>
    ''' Locks the cells of each returned field that has a sheet column and colours them dark blue;
    ''' fields without a column are skipped.
    ''' </summary>
    Private Sub Lockreturnfields(row As String, rowID As Long)
        'the script sets the listed variables for completion allowed by user, as linked variables to the table

        If ReturnFields.ContainsKey(rowID) Then
            For Each FieldVar As String In ReturnFields.Item(rowID)
                'No control is done: user has to change this variable by hand
                If VarColsNomen.ContainsKey(FieldVar) Then
                    Dim coldef As ColumnDefiner = VarColsNomen.Item(FieldVar)
                    If FieldPositions.ContainsKey(FieldVar) Then 'output can be set to a variable with an out of screen column location code
                        wsheet.Cells(CInt(row), FieldPositions.Item(FieldVar)).Locked = True
                        wsheet.Cells(CInt(row), FieldPositions.Item(FieldVar)).Font.Color = SpreadsheetGear.Colors.DarkBlue
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Skipped in totals modes. A single row (column 1000 = 1) uses its own row id from column
    ''' 1004; a grouped row goes through the detail references ExpandRowForFormulas stored for it.
    ''' </summary>
    Private Sub Lockreturnfields(row As Integer)

        If ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly AndAlso ThisNomensettings.NomenclaturesMode <> ModeIds.TotalsOnly_OVH Then

            If Cells(row, 1000).Number = 1 Then
                Dim rowID As Long = CLng(Cells(row, 1004).Number)
                Lockreturnfields(CStr(row), rowID)
            Else
                Dim refs As SortedList(Of Integer, TaskReference) = taskreferences.Item(row)
                For Each reference As TaskReference In refs.Values
                    Lockreturnfields(CStr(row), reference.RowIDInBase)
                Next
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Makes a category title row: locked, without validation, in task colours and bold. Its
    ''' technical columns mark it as 0 rows and type CategoryTitle, which FillTotalRow searches for.
    ''' </summary>
    Private Sub FormatAsHeaderRow(ActualRow As Integer)

        Dim BackColor As System.Drawing.Color = System.Drawing.Color.FromArgb(ThisNomensettings.NomenclaturesTaskColor)
        Dim ForeColor As System.Drawing.Color = clColorMixer.GetMatchingForeColor(BackColor)

        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Locked = True

        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Validation.Delete()
        If MaxCol > 0 Then
            wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(BackColor)
            wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Font.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(ForeColor)
        End If
        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Bold = True
        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Size = ThisNomensettings.NomenclaturesFontSize
        Cells.SetNumber(ActualRow, 1000, 0)
        Cells.SetNumber(ActualRow, 1003, 6) 'RowType: CategoryTitle

    End Sub

    ''' <summary>
    ''' Opens a new category at ActualRow and advances it past what it writes. TotalsOnly writes
    ''' nothing and TotalsOnly_OVH writes only with overhead order. Without overhead order it closes
    ''' the previous category with a total and a spacing row, then writes one title row.
    ''' </summary>
    Private Sub FillHeaderRow(Groupname As String, ByRef ActualRow As Integer, drow As DataRow)

        Select Case ThisNomensettings.NomenclaturesMode
            Case ModeIds.TotalsOnly
            Case Else
                If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH AndAlso Not UseOverheadOrder Then Exit Sub
                If UseOverheadOrder Then
                    ' With overhead order a title is written for each ancestor level not shown
                    ' yet, outermost first. Example: rows 12 (level 1, A), 13 (level 2, A1), 14
                    ' (level 2, A2): a group at 13 writes A then A1; a later group at 14 meets A
                    ' already shown and writes only A2.
                    If LevelsByRow.ContainsKey(CInt(drow("Ovh_Position"))) Then
                        Dim ActualPos As Integer = CInt(drow("Ovh_Position"))
                        If ActualPos = 0 Then ActualPos = 11
                        Dim ActualLevel As Integer = LevelsByRow.Item(ActualPos).Level
                        Dim LookupStart As Integer = ActualPos
                        'reset alreadyshown on the rows down
                        If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH Then
                            ActualLevel -= 1
                            ' In TotalsOnly_OVH the group itself is a single row, so the search
                            ' starts one level higher and one position up.
                            LookupStart -= 1
                        End If
                        Dim FoundRows As New List(Of Integer)
                        While ActualLevel > 0
                            ' LookupStart is reused as the loop variable, so each higher level is
                            ' searched from where the previous one was found; meeting a row
                            ' already shown ends the whole walk through Exit While.
                            For LookupStart = LookupStart To 11 Step -1
                                If LevelsByRow.Item(LookupStart).Level = ActualLevel Then
                                    If LevelsByRow.Item(LookupStart).AlreadyShown Then
                                        Exit While
                                    Else
                                        FoundRows.Add(LookupStart)
                                        Exit For
                                    End If
                                End If
                            Next
                            ActualLevel -= 1
                        End While
                        FoundRows.Sort()
                        For a As Integer = 0 To FoundRows.Count - 1
                            LookupStart = FoundRows.Item(a)
                            If ColDesc > 0 Then
                                Cells.SetText(ActualRow, ColDesc, LevelsByRow.Item(LookupStart).Description)
                            End If
                            FormatAsHeaderRow(ActualRow)
                            Cells.SetNumber(ActualRow, 1009, LevelsByRow.Item(LookupStart).Level)
                            wsheet.Cells(ActualRow, 0).EntireRow.OutlineLevel = LevelsByRow.Item(LookupStart).Level
                            Dim shownInfo As GroupByInfo = LevelsByRow.Item(LookupStart)
                            shownInfo.AlreadyShown = True
                            LevelsByRow.Item(LookupStart) = shownInfo
                            ' The previous category is closed only before the first title written
                            ' here.
                            If a = 0 Then
                                FillTotalRow("", ActualRow)
                            End If
                            ActualRow += 1
                        Next
                        Exit Sub
                    End If
                Else
                    FillTotalRow("", ActualRow)
                    FillSpacingRow(ActualRow)

                    If ColDesc > 0 Then
                        Cells.SetText(ActualRow, ColDesc, Groupname)
                    End If

                    FormatAsHeaderRow(ActualRow)
                    ActualRow += 1
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Writes totals for the category that just ended. Non-overhead UngroupedRows and GroupedRows
    ''' add a total row and advance ActualRow; OVH modes store the sums in title rows instead.
    ''' Nothing is written in TotalsOnly or before the first data row.
    ''' </summary>
    Private Sub FillTotalRow(Groupname As String, ByRef ActualRow As Integer)

        If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly Then Exit Sub
        If ActualRow = 2 Then Exit Sub

        Dim BackColor As System.Drawing.Color = System.Drawing.Color.FromArgb(ThisNomensettings.NomenclaturesTaskColor)
        Dim ForeColor As System.Drawing.Color = clColorMixer.GetMatchingForeColor(BackColor)
        Dim Formulas As New List(Of FormulaInfo)

        If UseOverheadOrder = False Then
            Select Case ThisNomensettings.NomenclaturesMode
                Case ModeIds.UngroupedRows, ModeIds.GroupedRows
                    If ColDesc > 0 Then
                        Cells.SetText(ActualRow, ColDesc, String.Format(My.Resources.Resources.ResourceManager.GetString("Nomen_TotalRow", ThisNomensettings.NomenclaturesCulture), Groupname))
                        wsheet.Cells(ActualRow, ColDesc).HorizontalAlignment = SpreadsheetGear.HAlign.Right
                    End If

                    wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Locked = True

                    wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Validation.Delete()

                    If MaxCol > 0 Then
                        wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(BackColor)
                        wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Font.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(ForeColor)
                    End If
                    wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Bold = True
                    wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Size = ThisNomensettings.NomenclaturesFontSize
                    Cells.SetNumber(ActualRow, 1000, 0)
                    Cells.SetNumber(ActualRow, 1003, 3) 'RowType: Total Row

                    ' Walks up to the category title. Example: title at row 2, data rows 3 to 7,
                    ' ActualRow 8: value 6, EndRow 7, StartRow 2, so the range covers the title
                    ' and its rows and the result goes to row 8.
                    Dim StartRow As Integer = ActualRow - 1
                    Do While Cells(StartRow, 1003).Number <> 6
                        StartRow -= 1
                    Loop
                    Dim Tempinfo As New FormulaInfo
                    Dim value As Integer = ActualRow - StartRow
                    Tempinfo.EndRow = ActualRow - 1
                    Tempinfo.StartRow = Tempinfo.EndRow - value + 1
                    Tempinfo.RowToStore = ActualRow
                    Formulas.Add(Tempinfo)

                    ActualRow += 1
                ' OVH modes keep the total in the title row itself and do not advance ActualRow.
                Case ModeIds.UngroupedRows_OVH, ModeIds.GroupedRows_OVH
                    'the totals are stored in the category title row
                    Dim StartRow As Integer = ActualRow - 1
                    Do While Cells(StartRow, 1003).Number <> 6
                        StartRow -= 1
                    Loop
                    Dim Tempinfo As New FormulaInfo
                    Dim value As Integer = ActualRow - StartRow
                    Tempinfo.EndRow = ActualRow - 1
                    Tempinfo.StartRow = Tempinfo.EndRow - value + 1
                    Tempinfo.RowToStore = StartRow
                    Formulas.Add(Tempinfo)
            End Select
        Else
            If ActualRow = 2 Then Exit Sub 'no total BEFORE the first row
            ' Overhead order: for each level from the previous row's level minus one down to the
            ' level in ActualRow, the nearest row above at that level receives the sum of the rows
            ' below it. Example: previous row at level 3, ActualRow at level 1: the level-2 title,
            ' then the level-1 title further up, each sum to ActualRow - 1. Each search continues
            ' upward from the last row found.
            Dim startingposition As Integer = CInt(Cells(ActualRow, 1009).Number)
            Dim LastRowPosition As Integer = CInt(Cells(ActualRow - 1, 1009).Number)
            Dim ReverseEndRow As Integer = ActualRow - 1
            For a As Integer = LastRowPosition - 1 To startingposition Step -1
                For ReverseEndRow = ReverseEndRow To 2 Step -1
                    If Cells(ReverseEndRow, 1009).Number = a Then
                        Dim Tempinfo As New FormulaInfo
                        Tempinfo.StartRow = ReverseEndRow + 1
                        Tempinfo.EndRow = ActualRow - 1
                        Tempinfo.RowToStore = ReverseEndRow
                        Formulas.Add(Tempinfo)
                        Exit For
                    End If
                Next
            Next
        End If

        ' Summed fields get a SUMIF on one-based column 1004, the row-type column 1003, equal to
        ' 1, so only grouped data rows count, not titles, details or nested totals; if any cell
        ' text in the range contains #, the total shows #N/A. Example: rows 2 to 7 give R3C:R8C.
        ' Formula fields get their template at the stored row.
        For Each info As FormulaInfo In Formulas
            For Each VarInfo As Integer In VarInfoOnPosition.Keys
                Dim coldef As ColumnDefiner = VarColsNomen.Item(VarInfoOnPosition.Item(VarInfo))
                If coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Numeric Or coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Price AndAlso SumList.ContainsKey(coldef.ColumnId) Then
                    Dim NumberFormula As String = "SUMIF(R" & info.StartRow + 1 & "C1004:R" & info.EndRow + 1 & "C1004" & Common.ListSeparator & """=1""" & Common.ListSeparator & "R" & info.StartRow + 1 & "C:R" & info.EndRow + 1 & "C)"
                    Dim formula As String = "=IF(COUNTIF(R" & info.StartRow + 1 & "C:R" & info.EndRow + 1 & "C" & Common.ListSeparator & " ""*#*"") = 0 " & Common.ListSeparator & NumberFormula & Common.ListSeparator & """#N/A"")"
                    wsheet.Cells(info.RowToStore, VarInfo).FormulaR1C1 = formula
                ElseIf FormulasAll.ContainsKey(coldef.ColumnId) Then
                    Dim FillRow As Boolean = False
                    Select Case coldef.HardColumnName
                        Case "CoefficientMT", "CoefficientMTPct", "CoefficientWF", "CoefficientWFPct"
                            FillRow = True
                        Case Else
                            If coldef.SumType = ColumnDefiner.ESumType.Formula Then
                                FillRow = True
                            End If
                    End Select
                    If FillRow Then
                        Dim NumberFormula As String = FormulasAll.Item(coldef.ColumnId)
                        Dim formula As String = String.Format(NumberFormula, (info.RowToStore + 1).ToString)
                        Cells.SetFormula(info.RowToStore, VarInfo, formula)
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Adds a grey bordered row between categories only in UngroupedRows and GroupedRows, never
    ''' before the first data row, and advances ActualRow.
    ''' </summary>
    Private Sub FillSpacingRow(ByRef ActualRow As Integer)

        If ActualRow = 2 Then Exit Sub

        Select Case ThisNomensettings.NomenclaturesMode
            Case ModeIds.TotalsOnly 'total row is not an option!
            Case ModeIds.UngroupedRows_OVH, ModeIds.GroupedRows_OVH, ModeIds.TotalsOnly_OVH 'Overhead could be used
            Case Else


                wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Interior.Color = SpreadsheetGear.Colors.LightGray
                wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Borders(7).LineStyle = SpreadsheetGear.LineStyle.None
                wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Borders(5).LineStyle = SpreadsheetGear.LineStyle.Continuous
                wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Borders(2).LineStyle = SpreadsheetGear.LineStyle.Continuous
                wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Borders(5).Color = SpreadsheetGear.Colors.Black
                wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Borders(2).Color = SpreadsheetGear.Colors.Black
                wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Bold = False
                wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Size = ThisNomensettings.NomenclaturesFontSize
                wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Locked = True
                wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Validation.Delete()
                Cells.SetNumber(ActualRow, 1000, 0)
                Cells.SetNumber(ActualRow, 1003, 5) 'RowType: SpacingRow
                ActualRow += 1

        End Select

    End Sub

    ''' <summary>
    ''' Writes the grand total at ActualRow in a font two points larger, with the same formula
    ''' fields as total rows.
    ''' </summary>
    Private Sub FillGrandTotalRow(ActualRow As Integer)

        Dim BackColor As System.Drawing.Color = System.Drawing.Color.FromArgb(ThisNomensettings.NomenclaturesTaskColor)
        Dim ForeColor As System.Drawing.Color = clColorMixer.GetMatchingForeColor(BackColor)

        If ColDesc > 0 Then
            Cells.SetText(ActualRow, ColDesc, My.Resources.Resources.ResourceManager.GetString("Nomen_GrandTotalRow", ThisNomensettings.NomenclaturesCulture))
            wsheet.Cells(ActualRow, ColDesc).HorizontalAlignment = SpreadsheetGear.HAlign.Right
        End If

        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Locked = True
        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Validation.Delete()
        wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(BackColor)
        wsheet.Cells(ActualRow, 1, ActualRow, MaxCol).Font.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(ForeColor)
        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Bold = True
        wsheet.Cells(ActualRow, 0, ActualRow, MaxCol).Font.Size = ThisNomensettings.NomenclaturesFontSize + 2
        Cells.SetNumber(ActualRow, 1000, 0)
        Cells.SetNumber(ActualRow, 1003, 4) 'RowType: Grand Total Row

        For Each VarInfo As Integer In VarInfoOnPosition.Keys
            Dim coldef As ColumnDefiner = VarColsNomen.Item(VarInfoOnPosition.Item(VarInfo))
            If coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Numeric Or coldef.FieldFormat = Qdv.CommonApi.FieldFormat.Price AndAlso SumList.ContainsKey(coldef.ColumnId) Then
                Dim NumberFormula As String
                ' TotalsOnly writes only data rows from the third row, so a plain SUM works; the
                ' other modes use the GroupRow SUMIF over all rows above.
                If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly Then
                    NumberFormula = "SUM(R3C:R[-1]C)"
                Else
                    NumberFormula = "SUMIF(R1C1004:R[-1]C1004" & Common.ListSeparator & """=1""" & Common.ListSeparator & "R1C:R[-1]C)"
                End If
                Dim formula As String = "=IF(COUNTIF(R1C:R[-1]C" & Common.ListSeparator & """*#*"") = 0" & Common.ListSeparator & NumberFormula & Common.ListSeparator & " ""#N/A"")"
                wsheet.Cells(ActualRow, VarInfo).FormulaR1C1 = formula
            ElseIf FormulasAll.ContainsKey(coldef.ColumnId) Then
                Dim FillRow As Boolean = False
                Select Case coldef.HardColumnName
                    Case "CoefficientMT", "CoefficientMTPct", "CoefficientWF", "CoefficientWFPct"
                        FillRow = True
                    Case Else
                        If coldef.SumType = ColumnDefiner.ESumType.Formula Then
                            FillRow = True
                        End If
                End Select
                If FillRow Then
                    Dim NumberFormula As String = FormulasAll.Item(coldef.ColumnId)
                    Dim formula As String = String.Format(NumberFormula, (ActualRow + 1).ToString)
                    Cells.SetFormula(ActualRow, VarInfo, formula)
                End If
            End If
        Next

    End Sub

#Region "Create Group info by rows if required"

    ''' <summary>
    ''' One row of the overhead sheet: its outline level, its title and whether a title row for it
    ''' has been written in this run.
    ''' </summary>
    Private Structure GroupByInfo
        Dim Level As Integer
        Dim Description As String
        Dim AlreadyShown As Boolean
    End Structure
    ''' <summary>
    ''' True in OVH modes; rows then get outline levels from column 1009.
    ''' </summary>
    Private ShowOutline As Boolean = False
    ''' <summary>
    ''' Overhead sheet row number (from 11) → GroupByInfo; the same numbers are stored as
    ''' Ovh_Position in Nomenclatures_Order.
    ''' </summary>
    Dim LevelsByRow As Dictionary(Of Integer, GroupByInfo) = New Dictionary(Of Integer, GroupByInfo)
    ''' <summary>
    ''' Set only when an overhead sheet matches the group column; enables the Nomenclatures_Order
    ''' join and the title hierarchy.
    ''' </summary>
    Dim UseOverheadOrder As Boolean = False

#End Region

    ''' <summary>
    ''' Keeps two internal-article columns, and TaskInGantt when the estimate has no Gantt, from
    ''' being shown; such fields are also left out of FirstVisibleColumn and MaxCol.
    ''' </summary>
    Private Function FieldAllowedAccordingToFeatures(coldef As ColumnDefiner)
        If coldef.ColumnId = "InternalArticleName" Then
            Return False
        ElseIf coldef.ColumnId = "ReferenceToInternalArticle" Then
            Return False
        ElseIf coldef.ColumnId = "TaskInGantt" And estimate.GanttFeature = Estimate.EGantt.NoGantt Then
            Return False
        Else
            Return True
        End If
    End Function

#Region "Fill dictionaries in relation to the column position"

    ''' <summary>
    ''' Rebuilds the column tables for the current settings: sum, grouping, calculation and
    ''' technical field lists, the description column, the column of every needed field (shown or
    ''' from 1010 up), FirstVisibleColumn and MaxCol, then the formula templates, which need the
    ''' final columns.
    ''' </summary>
    Private Sub FillInfoOnPositionTables()  'Pos in VarInfo       Pos in VarCols
        'fills the non VarInfo variables needed  for further processing
        VarInfoOnPosition.Clear()

        'the sum field list identifies all sum fields present in Nomenclatures

        GroupByList = New Dictionary(Of String, Integer) 'pos of additional groupby cols
        SumList = New Dictionary(Of String, String) 'pos of additional cols to sum
        ' Quantities are always summed.
        SumList.Add("Quantity", CStr(-1))
        SumList.Add("QuantityInOptions", CStr(-1))

        'preparing the NeededForCalcul list to be used when expanding

        'these are the variables to be taken into account: If we expand, the other variables only refer to the totals
        NeededForCalcul = New Dictionary(Of String, Integer)
        NeededForCalculAll = New Dictionary(Of String, Integer)

        ' GetFieldsForNomenCalc(False) feeds both lists; (True) adds fields only to the All list,
        ' which covers group totals and which CreateFormulas uses to resolve column letters.
        Dim coldeftemp As List(Of String) = estimate.GetFieldsForNomenCalc(False)
        For Each Varname As String In coldeftemp
            NeededForCalcul.Add(Varname, -1)
            NeededForCalculAll.Add(Varname, -1)
        Next

        coldeftemp = estimate.GetFieldsForNomenCalc(True)
        For Each Varname As String In coldeftemp
            If Not NeededForCalculAll.ContainsKey(Varname) Then NeededForCalculAll.Add(Varname, -1)
        Next

        Select Case ThisNomensettings.ViewType
            Case Estimate.ViewType.Gantt
                NeededForCalcul.Add("KeyInGantt", -1)
            Case Estimate.ViewType.WBS
                NeededForCalcul.Add(ReferenceColumnID, -1)
        End Select


        ' -1 means no column; the header, total and colouring code checks for it.
        ColReference = -1
        ColLineColor = -1
        ColDesc = -1
        DescColumnID = ""

        TechnicalList = New Dictionary(Of String, Integer)
        For I = 0 To UBound(TechnicalFields)
            TechnicalList.Add(TechnicalFields(I), -1)
        Next
        Select Case ThisNomensettings.ViewType
            Case Estimate.ViewType.Gantt
                TechnicalList.Add("TaskInGantt", -1)
                TechnicalList.Add("KeyInGantt", -1)

            Case Estimate.ViewType.WBS
                TechnicalList.Add(ReferenceColumnID, -1)

        End Select

        ' Per-unit columns and plain numeric free columns become technical so their values are
        ' always queried. Description, or the leftmost shown DESCRIPTION_ column when Description
        ' is not shown, sets ColDesc, the column for group and total labels.
        For Each coldef In VarColsNomen.Values
            If (coldef.HardColumnName = "CostPerUnitMT") Or (coldef.HardColumnName = "TimePerUnit") Or (coldef.HardColumnName = "TotalCostPerUnit") Or (coldef.HardColumnName = "TotalTimePerUnit") Then
                If coldef.ProgressField = "" AndAlso Not TechnicalList.ContainsKey(coldef.ColumnId) Then
                    TechnicalList.Add(coldef.ColumnId, -1)
                End If
            ElseIf (coldef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Or coldef.FromWhichTable = FromWhichTableEnum.DataBoQFreeCols) And coldef.UseWhat = UseWhatEnum.Numeric And coldef.Formula = "" Then 'for real variables
                If coldef.ProgressField = "" AndAlso Not TechnicalList.ContainsKey(coldef.ColumnId) Then
                    TechnicalList.Add(coldef.ColumnId, -1)
                End If
            ElseIf coldef.ColumnId = "Description" AndAlso FieldPositions.ContainsKey(coldef.ColumnId) Then
                DescColumnID = coldef.ColumnId
                ColDesc = FieldPositions.Item(coldef.ColumnId)
            ElseIf coldef.ColumnId.StartsWith("Description".ToUpper + "_") AndAlso FieldPositions.ContainsKey(coldef.ColumnId) AndAlso DescColumnID <> "Description" Then
                If ColDesc = -1 OrElse FieldPositions.Item(coldef.ColumnId) < ColDesc Then
                    DescColumnID = coldef.ColumnId
                    ColDesc = FieldPositions.Item(coldef.ColumnId)
                End If
            End If
        Next

        If DescColumnID = "" Then DescColumnID = "Description"
        If TechnicalList.ContainsKey(DescColumnID) = False Then TechnicalList.Add(DescColumnID, -1)

        'we count the columns
        FirstVisibleColumn = 1000
        ' Needed fields without a screen column get consecutive columns from 1010, one per field,
        ' in definition order.
        Dim InitialProgressColumn As Integer = 1010
        MaxCol = 0

        For Each coldef In VarColsNomen.Values
            ' Grouped modes group by every article differentiator except Gantt data columns, plus
            ' the group, reference and non-summed sort column; totals modes only by the group
            ' column; ungrouped modes by none.
            If ThisNomensettings.NomenclaturesMode = ModeIds.GroupedRows OrElse ThisNomensettings.NomenclaturesMode = ModeIds.GroupedRows_OVH Then
                If (coldef.ProgressField = "" AndAlso coldef.DifferentiatorForArticles) And Not coldef.FromWhichTable = FromWhichTableEnum.DataMinutesGantt Or ThisNomensettings.NomenclaturesGroupBy = coldef.ColumnId Or (ThisNomensettings.NomenclaturesSortBy = coldef.ColumnId AndAlso coldef.NeedsSum = False) Or ReferenceColumnID = coldef.ColumnId Then
                    'fourth option = manage numeric fields, if so the field should not be sorted by even if it is needed to sort by it)
                    'we add the grouping fields which are not already present
                    GroupByList.Add(coldef.ColumnId, -1)
                End If
            ElseIf ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly OrElse ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH Then
                If ThisNomensettings.NomenclaturesGroupBy = coldef.ColumnId Then GroupByList.Add(coldef.ColumnId, -1)
            End If
            If coldef.NeedsSum Then SumList.Add(coldef.ColumnId, CStr(-1))

            If FieldPositions.ContainsKey(coldef.ColumnId) Then
                VarInfoOnPosition.Add(FieldPositions.Item(coldef.ColumnId), coldef.ColumnId)
                If FieldAllowedAccordingToFeatures(coldef) Then
                    FirstVisibleColumn = Math.Min(FirstVisibleColumn, FieldPositions.Item(coldef.ColumnId))
                    MaxCol = Math.Max(MaxCol, FieldPositions.Item(coldef.ColumnId))
                End If
                If NeededForCalcul.ContainsKey(coldef.ColumnId) Then NeededForCalcul.Item(coldef.ColumnId) = FieldPositions.Item(coldef.ColumnId)
                If NeededForCalculAll.ContainsKey(coldef.ColumnId) Then NeededForCalculAll.Item(coldef.ColumnId) = FieldPositions.Item(coldef.ColumnId)
                If TechnicalList.ContainsKey(coldef.ColumnId) Then
                    TechnicalList.Item(coldef.ColumnId) = FieldPositions.Item(coldef.ColumnId)
                    If coldef.ColumnId = "Reference" Then ColReference = FieldPositions.Item(coldef.ColumnId)
                    If coldef.ColumnId = "LineColor" Then ColLineColor = FieldPositions.Item(coldef.ColumnId)
                End If
            ElseIf coldef.ColumnId IsNot Nothing AndAlso (NeededForCalculAll.ContainsKey(coldef.ColumnId) Or TechnicalList.ContainsKey(coldef.ColumnId)) Then

                VarInfoOnPosition.Add(InitialProgressColumn, coldef.ColumnId)
                If NeededForCalcul.ContainsKey(coldef.ColumnId) Then NeededForCalcul.Item(coldef.ColumnId) = InitialProgressColumn
                If NeededForCalculAll.ContainsKey(coldef.ColumnId) Then NeededForCalculAll.Item(coldef.ColumnId) = InitialProgressColumn
                If TechnicalList.ContainsKey(coldef.ColumnId) Then
                    TechnicalList.Item(coldef.ColumnId) = InitialProgressColumn
                    If coldef.ColumnId = "Reference" Then ColReference = InitialProgressColumn
                    If coldef.ColumnId = "LineColor" Then ColLineColor = InitialProgressColumn
                End If
                InitialProgressColumn += 1
            End If
        Next

        CreateFormulas()

    End Sub

#End Region

#Region "Integrate non optimised functions in Nomenclatures"
    Private DescColumnID As String = ""
    Private ColDesc As Integer = -1
    Private TechnicalList As Dictionary(Of String, Integer)
    Private ColReference As Integer = -1
    Private ColLineColor As Integer = -1
    ''' <summary>
    ''' Always treated as technical, so they are queried and given a column even when not shown.
    ''' </summary>
    Private TechnicalFields() As String = {"Manufacturer", "Reference", "Family", "UserDefinedField", "Quantity", "DatabasePath", "DatabaseSource", "EmbeddedExcel", "TotalCost", "LineColor"}
    Private GroupByList As Dictionary(Of String, Integer)
    Private NeededForCalcul As Dictionary(Of String, Integer)
    Private NeededForCalculAll As Dictionary(Of String, Integer)
    Private SumList As Dictionary(Of String, String)

    ''' <summary>
    ''' Formulas holds the per-row formulas of fields marked ForNomsInsteadOfMins, used on detail
    ''' rows and as row formulas; FormulasAll holds those plus group formulas, in the current
    ''' culture's formula format. Both keep {0} for the row number.
    ''' </summary>
    Private Formulas As Dictionary(Of String, String)
    Private FormulasAll As Dictionary(Of String, String)

    ''' <summary>
    ''' Row range of a total and the row that receives it, all zero-based.
    ''' </summary>
    Private Structure FormulaInfo
        Dim StartRow As Integer
        Dim EndRow As Integer
        Dim RowToStore As Integer
    End Structure

    ''' <summary>
    ''' In OVH modes of the Normal view, finds the overhead sheet whose IV4 cell names the group
    ''' column's set of fields, skipping sheets whose IV3 reads TEMPLATE, loads its rows into
    ''' LevelsByRow and fills Nomenclatures_Order with each row's title and position. The table is
    ''' dropped on every call, so no ordering from a previous run survives.
    ''' </summary>
    Private Sub FillGroupByInfo()

        UseOverheadOrder = False
        ShowOutline = False
        LevelsByRow.Clear()
        Dim cmd As SQLiteCommand
        cmd = New SQLiteCommand("Drop table if exists NomenClatures_Order", estimate.EstimateConnection)
        cmd.ExecuteNonQuery()
        If ThisNomensettings.ViewType = Estimate.ViewType.Normal Then
            Select Case ThisNomensettings.NomenclaturesMode
                Case ModeIds.TotalsOnly_OVH, ModeIds.UngroupedRows_OVH, ModeIds.GroupedRows_OVH


                    If VarColsNomen.ContainsKey(ThisNomensettings.NomenclaturesGroupBy) Then

                        Dim coldef As ColumnDefiner = VarColsNomen.Item(ThisNomensettings.NomenclaturesGroupBy)
                        Dim setofFields As String = ""
                        Dim ListBox As Integer = 0
                        ' How a title is built from the overhead row: 2 = first column, 3 = first
                        ' column with the second in brackets, 4 = second with the first in
                        ' brackets, 5 = second, padding, first in brackets. Rows join only where
                        ' this text equals the group column's value.
                        Select Case coldef.HardColumnName
                            Case "MaterialKindID", "TimeKindID", "PlannerKindID"
                                setofFields = coldef.SetOfFields
                                ListBox = 2
                            Case "KindAndNameMT", "KindAndNameWF"
                                setofFields = coldef.SetOfFields
                                ListBox = 3
                            Case "NameAndKindMT", "NameAndKindWF"
                                setofFields = coldef.SetOfFields
                                ListBox = 4
                            Case Else
                                If coldef.ListBox >= 2 Then
                                    setofFields = ThisNomensettings.NomenclaturesGroupBy
                                    ListBox = coldef.ListBox
                                End If
                        End Select

                        For Each sheet As IWorksheet In estimate.GetOverheadWorkbook().Worksheets
                            If setofFields <> "" AndAlso sheet.Cells("IV4").Text = setofFields AndAlso sheet.Cells("IV3").Text <> "TEMPLATE" Then

                                cmd.CommandText = "Create temp table NomenClatures_Order (KindID Nchar(15) DEFAULT '' NOT NULL,  Ovh_Position Integer DEFAULT 0 NOT NULL)"
                                cmd.ExecuteNonQuery()
                                cmd.CommandText = "CREATE UNIQUE INDEX NomenClatures_Order_Index1 ON NomenClatures_Order (KindID)"
                                cmd.ExecuteNonQuery()
                                cmd.CommandText = "CREATE UNIQUE INDEX NomenClatures_Order_Index2 ON NomenClatures_Order (Ovh_Position)"
                                cmd.ExecuteNonQuery()
                                ' Unique indexes with INSERT OR IGNORE keep the first position of
                                ' a repeated title, while LevelsByRow still gets every row.
                                cmd.CommandText = "Insert Or Ignore Into NomenClatures_Order (KindID, Ovh_Position) Values(@KindID, @Ovh_Position)"
                                cmd.Parameters.Add("@KindID", DbType.String)
                                cmd.Parameters.Add("@Ovh_Position", DbType.Int32)

                                UseOverheadOrder = True

                                'Fill the Nomenclatures_Order table with the partidas
                                Dim nbOfRows As Integer = estimate.GetNbOfRows(sheet)
                                ' Reads rows 11 to 11 + nbOfRows inclusive; row 11 gets an empty
                                ' title.
                                For ActualRow As Integer = 11 To 11 + nbOfRows
                                    Dim temp As New GroupByInfo
                                    temp.Level = sheet.Cells(ActualRow, 0).EntireRow.OutlineLevel
                                    If ActualRow = 11 Then
                                        temp.Description = ""
                                    Else
                                        Select Case ListBox
                                            Case 2
                                                temp.Description = sheet.Cells(ActualRow, 0).Text
                                            Case 3
                                                temp.Description = sheet.Cells(ActualRow, 0).Text & "  [" & sheet.Cells(ActualRow, 1).Text.Trim & "]"
                                            Case 4
                                                temp.Description = sheet.Cells(ActualRow, 1).Text.Trim & "  [" & sheet.Cells(ActualRow, 0).Text & "]"
                                            Case 5
                                                temp.Description = sheet.Cells(ActualRow, 1).Text.Trim & " ".PadRight(100) & "[" & sheet.Cells(ActualRow, 0).Text & "]"
                                        End Select
                                    End If
                                    temp.AlreadyShown = False
                                    LevelsByRow.Add(ActualRow, temp)
                                    cmd.Parameters("@KindID").Value = temp.Description
                                    cmd.Parameters("@Ovh_Position").Value = ActualRow
                                    cmd.ExecuteNonQuery()
                                Next
                            End If
                        Next
                    End If
                    ' Outline display is on in every OVH mode, even when no overhead sheet
                    ' matched.
                    ShowOutline = True
                    wsheet.WindowInfo.DisplayOutline = True
                    wsheet.Outline.SummaryRow = SpreadsheetGear.SummaryRow.Above
                Case Else
                    ShowOutline = False
                    wsheet.WindowInfo.DisplayOutline = False
                    wsheet.Outline.SummaryRow = SpreadsheetGear.SummaryRow.Above
            End Select
        End If
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Turns field formulas into sheet formula templates: each [field] becomes that field's column
    ''' letters followed by {0}, later replaced by a one-based row number. Fields marked
    ''' ForNomsInsteadOfMins go into both dictionaries; coefficient columns use their group formula
    ''' and SumType Formula fields their formula, in FormulasAll only.
    ''' </summary>
    Private Sub CreateFormulas()

        Formulas = New Dictionary(Of String, String)
        FormulasAll = New Dictionary(Of String, String)

        'for all numeric values, formulas are set for the total group (manages also detail)

        For Each varname As String In NeededForCalculAll.Keys
            'key is Varname
            'value is MinutesColumn

            Dim coldef As ColumnDefiner = VarColsNomen.Item(varname)
            Dim formulatemp As String = coldef.Formula

            If coldef.ForNomsInsteadOfMins = 1 And formulatemp <> "" Then 'for real variables

                For Each varnametemp As String In NeededForCalculAll.Keys
                    Dim x As Integer = NeededForCalculAll.Item(varnametemp)
                    formulatemp = formulatemp.Replace("[" + varnametemp + "]", Common.GetColumnAsLetters(x) & "{0}")
                Next
                Formulas.Add(varname, formulatemp)
                formulatemp = Common.FormatFormulaToCurrentCulture(formulatemp)
                FormulasAll.Add(varname, formulatemp)
            Else

                Select Case coldef.HardColumnName
                    Case "CoefficientMT", "CoefficientMTPct", "CoefficientWF", "CoefficientWFPct"
                        formulatemp = coldef.FormulaOnGroups
                        If formulatemp <> "" Then
                            For Each varnametemp As String In NeededForCalculAll.Keys
                                Dim x As Integer = NeededForCalculAll.Item(varnametemp)
                                formulatemp = formulatemp.Replace("[" + varnametemp + "]", Common.GetColumnAsLetters(x) & "{0}")
                            Next
                            formulatemp = Common.FormatFormulaToCurrentCulture(formulatemp)
                            FormulasAll.Add(varname, formulatemp)
                        End If
                    Case Else
                        If coldef.SumType = ColumnDefiner.ESumType.Formula Then
                            formulatemp = coldef.Formula
                            For Each varnametemp As String In NeededForCalculAll.Keys
                                Dim x As Integer = NeededForCalculAll.Item(varnametemp)
                                formulatemp = formulatemp.Replace("[" + varnametemp + "]", Common.GetColumnAsLetters(x) & "{0}")
                            Next
                            formulatemp = Common.FormatFormulaToCurrentCulture(formulatemp)
                            FormulasAll.Add(varname, formulatemp)
                        End If

                End Select
            End If
        Next


    End Sub

    ''' <summary>
    ''' Resets the header rows and columns 0 to 1000 (hidden, unmerged, cleared, borders). Outside
    ''' report mode it then shows and formats each positioned field column from its definition and
    ''' writes parent names in row 0 and field names in row 1. Runs of equal parent names are
    ''' merged, and column 0 becomes the narrow marker column.
    ''' </summary>
    Private Sub FillColumnHeaders()

        'sets the Nomenclatures columnheaders

        Dim Column1 As Integer = 0
        Dim Column2 As Integer = 1

        wsheet.WindowInfo.DisplayZeros = False
        wsheet.WindowInfo.DisplayGridlines = False

        Dim seRange As IRange

        seRange = wsheet.Cells(0, 0, 0, 1000)
        seRange.EntireColumn.Hidden = True
        CommonUtility.SafeUnMergeRange(seRange)

        wsheet.Cells(0, 0).EntireColumn.Hidden = False

        'we make all headers as default
        If Not ForReports Then
            seRange.EntireColumn.Font.Name = ThisNomensettings.NomenclaturesFontName
            seRange.EntireColumn.Font.Size = ThisNomensettings.NomenclaturesFontSize
            seRange.EntireColumn.Font.Bold = False
            seRange.EntireColumn.Font.Italic = False
            seRange.EntireColumn.Font.Strikethrough = False
            seRange.EntireColumn.Font.Underline = SpreadsheetGear.UnderlineStyle.None

        End If
        seRange.EntireColumn.Borders.LineStyle = SpreadsheetGear.LineStyle.None
        seRange.EntireColumn.Borders(7).LineStyle = SpreadsheetGear.LineStyle.Continuous
        seRange.EntireColumn.Borders(6).LineStyle = SpreadsheetGear.LineStyle.None
        If Not ForReports Then
            seRange.EntireColumn.Interior.Color = SpreadsheetGear.Colors.White
        End If

        seRange.EntireColumn.ClearContents()
        seRange.EntireColumn.Validation.Delete()
        wsheet.Cells(0, 1000, 1, 1020).EntireColumn.ClearContents()


        If Not ForReports Then

            For I = 0 To VarInfoOnPosition.Count - 1

                Dim pos As Integer = VarInfoOnPosition.Keys(I)
                Dim coldef As ColumnDefiner = VarColsNomen(VarInfoOnPosition.Values(I))
                ' Columns 1000 and beyond stay hidden and unformatted; they only get a field name
                ' in row 1.
                If pos < 1000 Then 'temporary variables are placed beyond column 1000
                    seRange = wsheet.Cells(0, pos)
                    With seRange
                        .ColumnWidth = coldef.Width
                        .EntireColumn.Hidden = IIf(coldef.Visible = 1, False, True)
                        .EntireColumn.Locked = True
                        If FieldAllowedAccordingToFeatures(coldef) = False Then .EntireColumn.Hidden = True
                    End With

                    seRange = wsheet.Cells(0, pos).EntireColumn
                    With seRange
                        If coldef.HardColumnName = "FullNameMT" OrElse coldef.HardColumnName = "FullNameWF" OrElse coldef.ListBox = 5 Then
                            .WrapText = False
                            .HorizontalAlignment = SpreadsheetGear.HAlign.Left
                        Else
                            .WrapText = Not coldef.DoNotWordWrap
                            .HorizontalAlignment = coldef.HAlign
                        End If

                        .VerticalAlignment = coldef.VAlign
                        ' The text format @ is shown as general on the sheet.
                        If coldef.NumberFormat = "@" Then
                            .NumberFormat = "general"
                        Else
                            .NumberFormat = clGlobalization.FormatNumberToGlobal(coldef.FieldFormat, coldef.NumberFormat)
                        End If
                        If coldef.BackColor = System.Drawing.Color.White Then
                            .Interior.Color = SpreadsheetGear.Colors.Transparent
                        Else
                            .Interior.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(coldef.BackColor)
                        End If
                        .Font.Color = SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(coldef.ForeColor)
                    End With
                End If
                If coldef.ParentNameL("") <> "" AndAlso FieldPositions.ContainsKey(coldef.ColumnId) Then Cells.SetText(Column1, FieldPositions.Item(coldef.ColumnId), coldef.ParentNameL(""))
                Cells.SetText(Column2, pos, coldef.ShownFieldNameLCur("", True, False))
            Next

        End If

        ' In totals modes the description column holds group labels, so it is headed with the
        ' group column's names.
        If ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly OrElse ThisNomensettings.NomenclaturesMode = ModeIds.TotalsOnly_OVH Then 'Totals only mode: The description field will contain the taskname
            If VarColsNomen.ContainsKey(ThisNomensettings.NomenclaturesGroupBy) AndAlso ColDesc > 0 Then
                Dim coldef As ColumnDefiner = VarColsNomen.Item(ThisNomensettings.NomenclaturesGroupBy)
                Cells.SetText(Column1, ColDesc, coldef.ParentNameL(""))
                Cells.SetText(Column2, ColDesc, coldef.ShownFieldNameLCur("", True, False))
            End If
        End If
        'Merge the first row
        Dim StartMerge As Integer = 1
        While StartMerge < MaxCol
            Dim EndMerge As Integer
            For EndMerge = StartMerge To MaxCol - 1
                If wsheet.Cells(Column1, StartMerge).Text <> wsheet.Cells(Column1, EndMerge + 1).Text Then Exit For
            Next
            If EndMerge > StartMerge Then
                CommonUtility.SafeMergeRange(wsheet.Cells(Column1, StartMerge, Column1, EndMerge))
            End If
            StartMerge = EndMerge + 1
        End While

        seRange = wsheet.Cells(Column1, 0, Column2, MaxCol)
        seRange.Font.Name = "Calibri"
        seRange.Font.Size = 11
        seRange = wsheet.Cells(Column1, 0, Column1, MaxCol)
        seRange.Interior.Color = SpreadsheetGear.Colors.LightGray
        seRange = wsheet.Cells(Column2, 0, Column2, MaxCol)
        seRange.Interior.Color = SpreadsheetGear.Colors.LightSteelBlue
        seRange = wsheet.Cells(Column1, 0, Column1, MaxCol)
        seRange.Borders(5).LineStyle = SpreadsheetGear.LineStyle.Continuous
        seRange.Borders(5).Color = SpreadsheetGear.Colors.Black
        seRange = wsheet.Cells(Column2, 0, Column2, MaxCol)
        seRange.Borders(5).LineStyle = SpreadsheetGear.LineStyle.Continuous
        seRange.Borders(5).Color = SpreadsheetGear.Colors.Black
        seRange = wsheet.Cells(Column1, 0, Column2, MaxCol)
        seRange.HorizontalAlignment = SpreadsheetGear.HAlign.Center
        seRange.VerticalAlignment = SpreadsheetGear.VAlign.Center
        seRange.Locked = True
        seRange.Validation.Delete()
        seRange.WrapText = True

        ' Column 0 is the marker column: visible, 4 wide, centred, with a border and no content.
        wsheet.Cells(0, 0).EntireColumn.Hidden = False
        wsheet.Cells(0, 0).EntireColumn.Interior.Color = wsheet.Cells(0, 0).Interior.Color
        wsheet.Cells(0, 0).EntireColumn.Cells.Borders(6).LineStyle = SpreadsheetGear.LineStyle.Continuous
        wsheet.Cells(0, 0).EntireColumn.Cells.Borders(6).Color = SpreadsheetGear.Colors.Black
        wsheet.Cells(0, 0).EntireColumn.ColumnWidth = 4
        wsheet.Cells(0, 0).EntireColumn.HorizontalAlignment = SpreadsheetGear.HAlign.Center
        wsheet.Cells(0, 0).EntireColumn.VerticalAlignment = SpreadsheetGear.VAlign.Center
        wsheet.Cells(0, 0).EntireColumn.ClearContents()

    End Sub

    ''' <summary>
    ''' Writes the detail rows below a grouped row from the detail table, starting at DetailIdx and
    ''' advancing it once per row. Each row gets technical ids, a TaskReference for Lockreturnfields
    ''' and the calculation fields; the rows are then hidden, and the grouped row's marker turns
    ''' pink if any detail has a parent-task entry.
    ''' </summary>
    Private Sub ExpandRowForFormulas(row As Integer, DetailRows As DataTable, ByRef DetailIdx As Integer)

        'DataIsWrong not used in the data since it has to be calculated per line. Also the price columns!

        Dim StartOfAggregate As Integer = CInt(Cells(row, 1000).Number) 'how many aggregated rows are present
        Dim sl_DependsOnCalcCosts As SortedList = estimate.GetFieldsDependingOnCalcCosts()
        Dim sl_DependsOnCalcSellingPrices As SortedList = estimate.GetFieldsDependingOnCalcSellingPrices()

        Dim RowReferences As New SortedList(Of Integer, TaskReference)
        Dim TotalLineNr As Integer = 0
        Dim HasBaseRows As Boolean = False

        For actualrow As Integer = row + 1 To row + StartOfAggregate

            Dim detailrow As DataRow = Nothing

            ' Relies on the detail table being in the grouped order; otherwise details would come
            ' from another group.
            detailrow = DetailRows.Rows(DetailIdx)
            Dim DataIsWrong As Boolean = CBool(detailrow("DataIsWrong"))
            Dim SellingDataIsWrong As Boolean = CBool(detailrow("SellingDataIsWrong"))

            ' Details are marked as one row of type ExpandedRow, which the category SUMIF totals
            ' skip, while the grouped row's own SUM reads them.
            Cells.SetNumber(actualrow, 1000, 1)
            Cells.SetNumber(actualrow, 1003, 2) 'RowType: ExpandedRow
            If ShowOutline Then
                Cells.SetNumber(actualrow, 1009, Cells(row, 1009).Number)
                wsheet.Cells(actualrow, 0).EntireRow.OutlineLevel = wsheet.Cells(row, 0).EntireRow.OutlineLevel
            End If

            Dim indice As String = CStr(detailrow("TaskIndex"))
            Cells.SetText(actualrow, 1001, indice)
            Dim linenr As Integer = CInt(detailrow("Linenr"))
            Cells.SetNumber(actualrow, 1002, linenr)
            Dim BoQHexIndex As String = CStr(detailrow("BoQHexIndex"))
            Cells.SetText(actualrow, 1008, BoQHexIndex)
            If ParenttaskList.ContainsKey(BoQHexIndex) Then HasBaseRows = True

            Dim Usedrowid As Long = CLng(detailrow("IdInMinutes"))
            Cells.SetNumber(actualrow, 1004, Usedrowid)

            Dim QDV_Type As Integer = CInt(detailrow("QDV_Type"))
            Cells.SetNumber(actualrow, 1005, QDV_Type)

            'the reference number is stored for callup of script in line and driving those scripts.

            Dim BaseLineNumber As Integer = CInt(detailrow("BaseLineNumber"))
            Cells.SetNumber(actualrow, 1006, BaseLineNumber)

            Dim EmbeddedExcel As String = CStr(detailrow("EmbeddedExcel"))
            Dim Reference As String = ""

            '(this has to be done for minutesrows and variable rows)
            Select Case ThisNomensettings.ViewType
                Case Estimate.ViewType.Normal
                Case Estimate.ViewType.Gantt
                    Reference = CStr(detailrow("KeyInGantt"))
                    Cells.SetText(actualrow, 1007, Reference)

                    'Re use KeyInGantt for the minimal Row of referencing
                Case Estimate.ViewType.WBS
                    Reference = CStr(detailrow(ReferenceColumnID))
                    Cells.SetText(actualrow, 1007, Reference)
            End Select
            ' Detail rows carry their own embedded-workbook reference in the EmbeddedExcel column.
            Cells.SetText(actualrow, TechnicalList.Item("EmbeddedExcel"), EmbeddedExcel)

            Dim taskRef As New TaskReference
            taskRef.Taskindex = indice
            taskRef.Linenumber = linenr
            taskRef.BoQHexIndex = BoQHexIndex
            taskRef.KeyInGanttOrWBS = Reference
            taskRef.RowIDInBase = Usedrowid
            taskRef.BaseLineNumber = BaseLineNumber
            RowReferences.Add(TotalLineNr, taskRef)
            TotalLineNr += 1

            ' The list is stored again on each pass; after the last pass it holds every detail of
            ' this grouped row.
            If taskreferences.ContainsKey(row) Then
                taskreferences.Item(row) = RowReferences
            Else
                taskreferences.Add(row, RowReferences)
            End If

            ' Only NeededForCalcul fields are written, enough for the row formulas of detail rows
            ' to find their inputs.
            For Each Varname As String In NeededForCalcul.Keys

                Dim VarInfo As Integer = NeededForCalcul.Item(Varname)
                Dim coldef As ColumnDefiner = VarColsNomen.Item(Varname)
                Dim varname2 As String = coldef.ColumnId

                Dim vl_Temp As Object
                If Formulas.ContainsKey(varname2) Then
                    Dim NumberFormula As String = Formulas.Item(varname2)
                    Dim formula As String = String.Format(NumberFormula, (actualrow + 1).ToString)
                    Cells.SetFormula(actualrow, VarInfo, formula)
                Else
                    vl_Temp = detailrow(varname2)
                    Select Case coldef.FieldFormat
                        Case Qdv.CommonApi.FieldFormat.CheckBox
                            Cells.SetText(actualrow, VarInfo, CStr(CBool(vl_Temp)))
                        Case Qdv.CommonApi.FieldFormat.DateTime
                            Dim dateObj As Date = Common.DateTimeFromJulianDay(CDbl(vl_Temp), 0)
                            Dim varDouble As Double = dateObj.ToOADate

                            Cells.SetNumber(actualrow, VarInfo, varDouble)
                        Case Qdv.CommonApi.FieldFormat.Numeric, Qdv.CommonApi.FieldFormat.Price
                            If (sl_DependsOnCalcCosts.ContainsKey(coldef.ColumnId) AndAlso (DataIsWrong Or estimate.MustRecalcDetailRows Or estimate.MustReFreshGantt)) Or (sl_DependsOnCalcSellingPrices.ContainsKey(coldef.ColumnId) AndAlso (SellingDataIsWrong Or estimate.MustRecalcDetailRowsSelling)) Then
                                Cells.SetText(actualrow, VarInfo, My.Resources.Resources.ResourceManager.GetString("General_SymbolNA", ThisNomensettings.NomenclaturesCulture))
                            Else
                                Cells.SetNumber(actualrow, VarInfo, CDbl(vl_Temp))
                            End If
                        Case Qdv.CommonApi.FieldFormat.Text, Qdv.CommonApi.FieldFormat.StandardValue
                            Cells.SetText(actualrow, VarInfo, vl_Temp.ToString)

                    End Select
                End If

            Next
            DetailIdx += 1
        Next

        ' Details stay hidden; the plus symbol in column 0 marks their grouped row.
        wsheet.Cells(row + 1, 0, row + StartOfAggregate, 0).EntireRow.Hidden = True

        If HasBaseRows Then
            wsheet.Cells(row, 0).Interior.Color = SpreadsheetGear.Colors.Pink
        End If

    End Sub

#End Region

#End Region

#Region "Complex formulas on rows - make shorter formulas for big volumes"

    ''' <summary>
    ''' Merges runs of equal text in one header row between firstCol and lastCol, using the same
    ''' walk as the parent-name merge in FillColumnHeaders.
    ''' </summary>
    Private Sub MergeHeaderFields(wsheet As IWorksheet, headerRow As Integer, firstCol As Integer, lastCol As Integer)

        'this procedure merges the cells in the headers
        'Cells are to be merged only if merging does not hide information
        While firstCol < lastCol
            Dim endMergePos As Integer
            For endMergePos = firstCol To lastCol - 1
                If wsheet.Cells(headerRow, firstCol).Text <> wsheet.Cells(headerRow, endMergePos + 1).Text Then Exit For
            Next
            If endMergePos > firstCol Then
                'We have at least two merge cells, A1:B1 A2:B2
                CommonUtility.SafeMergeRange(wsheet.Cells(headerRow, firstCol, headerRow, endMergePos))
            End If
            firstCol = endMergePos + 1
        End While
    End Sub

#End Region

    ''' <summary>
    ''' Turns the built sheet into an export copy: values replace formulas, a hidden top row
    ''' receives every ColumnId, parent names are rewritten and re-merged, and technical, hidden and
    ''' marker columns are deleted, leaving three header rows frozen above the data.
    ''' </summary>
    Private Function GetExportWorkbook() As IWorkbook

        'This function reset the workbook in such a way that it can be saved
        'Columns and header row are inserted
        'hidden columns are deleted

        wsheet.Unprotect("")
        ' Pasting values first keeps the results once the technical columns that the total
        ' formulas read are deleted below.
        wsheet.UsedRange.Copy(wsheet.UsedRange, SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)

        CommonUtility.SafeUnMergeRange(wsheet.Cells(0, 0, 0, 1000))
        ' The inserted row moves the parent names to row 1 and the field names to row 2.
        wsheet.Cells(0, 0).EntireRow.Insert()
        wsheet.Cells(0, 0).EntireRow.NumberFormat = "@"
        wsheet.Cells(0, 0).EntireRow.Hidden = True
        wsheet.Cells(0, 0).EntireRow.WrapText = False
        wsheet.Cells(0, 0).EntireRow.HorizontalAlignment = SpreadsheetGear.HAlign.Left
        wsheet.Cells(0, 0).EntireRow.VerticalAlignment = SpreadsheetGear.VAlign.Center

        Dim MaxPosDefined As Integer = 0
        For Each Pos As Integer In VarInfoOnPosition.Keys
            If VarColsNomen.ContainsKey(VarInfoOnPosition.Item(Pos)) Then
                Dim coldef As ColumnDefiner = VarColsNomen.Item(VarInfoOnPosition.Item(Pos))
                wsheet.Cells(0, Pos).Value = coldef.ColumnId
                ' Unmerging left each parent name only in the first cell of its run, so it is
                ' written into every field column to allow re-merging after columns are deleted.
                If FieldPositions.ContainsKey(coldef.ColumnId) Then wsheet.Cells(1, FieldPositions.Item(coldef.ColumnId)).Value = coldef.ParentNameL("")
            End If
            If Pos < 1000 AndAlso Pos > MaxPosDefined Then MaxPosDefined = Pos
        Next
        ' Removes everything right of the last shown position through column 1100, including the
        ' technical and calculation-only columns.
        wsheet.Cells(0, MaxPosDefined + 1, 0, 1100).EntireColumn.Delete()
        ' Right to left, so deleting a hidden column does not shift the columns still to test.
        For I = MaxPosDefined To 0 Step -1
            If wsheet.Cells(0, I).EntireColumn.Hidden Then
                wsheet.Cells(0, I).EntireColumn.Delete()
            End If
        Next
        ' Column 0 held the marker.
        wsheet.Cells(0, 0).EntireColumn.Delete()
        MergeHeaderFields(wsheet, 1, 0, MaxPosDefined)

        wsheet.WindowInfo.FreezePanes = False
        ' Freezing at A4 keeps the three header rows above the scrolling data.
        wsheet.Cells("A4").Select()
        wsheet.WindowInfo.FreezePanes = True

        wsheet.Cells(0, MaxPosDefined + 1, 0, wbset.MaxColumns - 1).EntireColumn.Hidden = True
        wsheet.Cells(wsheet.UsedRange.RowCount, 0, wbset.MaxRows - 1, 0).EntireRow.Hidden = True

        Return wbook


    End Function

End Class
End Namespace

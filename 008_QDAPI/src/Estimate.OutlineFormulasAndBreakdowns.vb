' Prepares the sheets of the overhead workbook and computes breakdown totals for collapsed groups
' of the estimate. The sheet pass copies the outline levels of the first block of rows into the
' two blocks below it and bolds header rows. It then fills the factor cells and installs outline
' and SUMIF formulas in each block, inside one BeginUpdate/EndUpdate bracket. The two
' CalculateCollapsedGroupBreakdownFields overloads read comma-separated breakdown keys from a
' field dictionary and build SUM(CASE ...) queries for each one. They run these over the MyBoQView
' view, which must be rebuilt through CreateMinutesView before every query, and write each result
' back into the dictionary. Both use the shared VarColsMinutes, ProgressStatement and
' EstimateConnection.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports Qdv.CommonApi
Imports System.Math
Imports LorsaTro.Data
Imports System.Windows.Forms
Imports QDAPI
Imports System.Resources
Imports SpreadsheetGear
Imports LorsaTro.Common
Imports Stimulsoft.Report.Styles

Namespace QDAPI

Partial Public Class Estimate
    Implements IDisposable


    ''' <summary>
    ''' Walks every sheet of OverheadWorkbook and hands each sheet of a supported kind to the
    ''' one-sheet overload. The kind is the merged text at IV2, and sheets marked TEMPLATE in IV3
    ''' are skipped.
    ''' </summary>
    Public Sub ImplementFormulasForNestedOutlines()
        For Each Worksheet As IWorksheet In OverheadWorkbook.Worksheets
            ' The same five kinds are checked again inside the one-sheet overload, so that
            ' overload can also be called directly on any sheet.
            Select Case Worksheet.Range("IV2").MergeArea.Text
                Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW", "LIST BOX"
                    If Worksheet.Cells("IV3").Text <> "TEMPLATE" Then
                        ' The sheet is unprotected only for the rebuild and is protected again
                        ' straight after it.
                        Worksheet.Unprotect("")
                        ImplementFormulasForNestedOutlines(Worksheet)
                        Worksheet.Protect("")
                    End If
                Case Else
            End Select
        Next
    End Sub


    Public Sub PutXsProperlyInWBS()
        Dim WBSSheet As IWorksheet = GetWBSWorkbook().Sheets(1)
    End Sub

    ''' <summary>
    ''' Rebuilds one sheet that has three blocks, each closed by a "TOTAL ..." marker in column IV.
    ''' The first block, from row 11 up to the core total, is the model. Rows between the core and
    ''' overhead totals, and between the overhead and optional totals, copy its outline levels and
    ''' bold state, and then each block gets its outline and SUMIF formulas.
    ''' </summary>
    Public Sub ImplementFormulasForNestedOutlines(Sheet As IWorksheet)
        With Sheet.WorkbookSet
            Try

                ' BeginUpdate batches all cell changes on the workbook set. The Finally block
                ' calls EndUpdate even when the kind check below leaves through Exit Sub.
                .BeginUpdate()

                Select Case Sheet.Range("IV2").MergeArea.Text
                    Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW", "LIST BOX"
                    Case Else
                        Exit Sub
                End Select

                CorrectFormulasInOverhead(Sheet, GetNbOfRows(Sheet), 11, True)

                ' Finds the first sheet marked SUMMARY in IV2. Its name feeds the FACTOR2 formula
                ' and stays empty when no such sheet exists.
                Dim PrecisionSheetName As String = ""
                For Each Worksheet As IWorksheet In Sheet.Workbook.Worksheets
                    If Worksheet.Cells("IV2").Text = "SUMMARY" Then
                        PrecisionSheetName = Worksheet.Name
                        Exit For
                    End If
                Next
                Dim LastColumn As Integer = GetLastColumn(Sheet)
                Dim CoreEstimateHeaderRow, OverheadTaskHeaderRow, OptionalAreaHeaderRow As Integer
                CoreEstimateHeaderRow = 0
                OverheadTaskHeaderRow = 0
                OptionalAreaHeaderRow = 0
                ' Column index 255 is column IV, which holds the block markers. A marker that is
                ' never found leaves its row at 0, so every offset below is then computed from 0.
                ' If a marker appears twice, the last one wins.
                For RowCount As Integer = 12 To Sheet.UsedRange.RowCount - 1

                    If Sheet.Cells(RowCount, 255).Text = "TOTAL CORE ESTIMATE" Then
                        CoreEstimateHeaderRow = RowCount
                    ElseIf Sheet.Cells(RowCount, 255).Text = "TOTAL OVERHEAD TASK" Then
                        OverheadTaskHeaderRow = RowCount
                    ElseIf Sheet.Cells(RowCount, 255).Text = "TOTAL OPTIONAL AREA" Then
                        OptionalAreaHeaderRow = RowCount
                    End If

                Next


                AlignOutlinesInOptionsAnOverhead(Sheet)


                ImplementOutlinesForColumns(Sheet)

                ' Row OptionalAreaHeaderRow + 3 holds the factor tags for each column. The values
                ' are written to the row just above the core total marker.
                For ColPointer As Integer = 0 To LastColumn
                    Select Case Sheet.Cells(OptionalAreaHeaderRow + 3, ColPointer).Text
                        Case "FACTOR1"
                            Sheet.Cells(CoreEstimateHeaderRow - 1, ColPointer).Value = 1
                        Case "FACTOR2"
                            If PrecisionSheetName <> "" Then
                                ' Single quotes in the sheet name are doubled, as a quoted sheet
                                ' reference requires. For example, Bob's becomes 'Bob''s'!$D$36.
                                Sheet.Cells(CoreEstimateHeaderRow - 1, ColPointer).Formula = "='" & PrecisionSheetName.Replace("'", "''") & "'!$D$36"
                            End If
                        Case Else
                            ' nothing to do , the user will need to choose them if it relevant
                    End Select

                Next

                ' Stores each model row's outline level as a number in column IV. The mirror rows
                ' below point at these cells through formulas, so the levels show in all three
                ' blocks.
                For rowNumber As Integer = 11 To CoreEstimateHeaderRow - 2
                    Sheet.Cells(rowNumber, 255).Value = Sheet.Range(rowNumber, 0).EntireRow.OutlineLevel
                Next

                ' The bold range starts at column 2, so it is only formatted when the sheet has at
                ' least three columns.
                If LastColumn >= 2 Then

                    For rowNumber As Integer = 11 To CoreEstimateHeaderRow - 2

                        If RowIsAHeaderRow(Sheet, rowNumber) Then

                            Sheet.Range(rowNumber, 2, rowNumber, LastColumn).Font.Bold = True
                        Else
                            Sheet.Range(rowNumber, 2, rowNumber, LastColumn).Font.Bold = False
                        End If

                    Next

                    ' Row rowNumber of the second block maps to model row 12 + (rowNumber -
                    ' (CoreEstimateHeaderRow + 3)). For example, with the core total at row 50,
                    ' row 52 maps to row 11, the first model row, and row 53 maps to row 12.
                    For rowNumber As Integer = CoreEstimateHeaderRow + 2 To OverheadTaskHeaderRow - 2
                        ' The number after "IV" is the model row index plus one, because 0-based
                        ' indexes become 1-based in formulas. Row 52 in the example gets =IV12,
                        ' which points at index 11.
                        Sheet.Cells(rowNumber, 255).Formula = "=IV" & ((12 + (rowNumber - (CoreEstimateHeaderRow + 3))) + 1.ToString())
                        ' The outline level is copied directly here, so the grouping matches the
                        ' model rows even before the column IV formulas recalculate.
                        Sheet.Range(rowNumber, 0).EntireRow.OutlineLevel = Sheet.Range(12 + (rowNumber - (CoreEstimateHeaderRow + 3)), 0).EntireRow.OutlineLevel
                        If (12 + (rowNumber - (CoreEstimateHeaderRow + 3))) < 65535 Then
                            If RowIsAHeaderRow(Sheet, 12 + (rowNumber - (CoreEstimateHeaderRow + 3))) Then
                                Sheet.Range(rowNumber, 2, rowNumber, LastColumn).Font.Bold = True
                            Else
                                Sheet.Range(rowNumber, 2, rowNumber, LastColumn).Font.Bold = False
                            End If
                        End If
                    Next

                    ' The third block follows the same mapping, measured from the overhead total
                    ' marker. Its first row, OverheadTaskHeaderRow + 2, also maps to model row 11.
                    For rowNumber As Integer = OverheadTaskHeaderRow + 2 To OptionalAreaHeaderRow - 2
                        Sheet.Cells(rowNumber, 255).Formula = "=IV" & ((12 + (rowNumber - (OverheadTaskHeaderRow + 3))) + 1.ToString())
                        Sheet.Range(rowNumber, 0).EntireRow.OutlineLevel = Sheet.Range(12 + (rowNumber - (OverheadTaskHeaderRow + 3)), 0).EntireRow.OutlineLevel
                        If (12 + (rowNumber - (OverheadTaskHeaderRow + 3))) + 1 < 65535 Then
                            If RowIsAHeaderRow(Sheet, 12 + (rowNumber - (OverheadTaskHeaderRow + 3))) Then
                                Sheet.Range(rowNumber, 2, rowNumber, LastColumn).Font.Bold = True
                            Else
                                Sheet.Range(rowNumber, 2, rowNumber, LastColumn).Font.Bold = False
                            End If
                        End If
                    Next
                End If


                ' Each block gets two calls in turn: outline formulas from its first data row,
                ' then SUMIF formulas over its data rows, ending at its own total row. The first
                ' block starts at row 12 for the outline formulas and at row 11 for SUMIF.
                ImplementOutlineFormulas(Sheet, CoreEstimateHeaderRow, 12, LastColumn)
                ImplementSumIfFormula(Sheet, CoreEstimateHeaderRow, 11, CoreEstimateHeaderRow - 1, 1, CoreEstimateHeaderRow, LastColumn)
                ImplementOutlineFormulas(Sheet, OverheadTaskHeaderRow, CoreEstimateHeaderRow + 3, LastColumn)
                ImplementSumIfFormula(Sheet, OverheadTaskHeaderRow, CoreEstimateHeaderRow + 2, OverheadTaskHeaderRow - 1, 1, OverheadTaskHeaderRow, LastColumn)
                ImplementOutlineFormulas(Sheet, OptionalAreaHeaderRow, OverheadTaskHeaderRow + 3, LastColumn)
                ImplementSumIfFormula(Sheet, OptionalAreaHeaderRow, OverheadTaskHeaderRow + 2, OptionalAreaHeaderRow - 1, 1, OptionalAreaHeaderRow, LastColumn)


            Finally
                .EndUpdate()
            End Try
        End With

    End Sub

#Region "Create views with multisheeting"

    ''' <summary>
    ''' Computes breakdown values for one task over the inclusive line range
    ''' MinLineNumber..MaxLineNumber and stores them in Fields(originalKey)(row). Keys of Fields
    ''' that contain commas are read as "resultVar,itemField,breakdownField,values", with the values
    ''' separated by "|".
    ''' </summary>
    Private Sub CalculateCollapsedGroupBreakdownFields(ByVal Fields As Dictionary(Of String, Dictionary(Of Integer, Object)), ByVal TaskIndex As String, ByVal MinLineNumber As Integer, ByVal MaxLineNumber As Integer, ByVal row As Integer)

        ' The Base table is joined in the expanded query further down, so it is created before any
        ' SQL runs.
        If DatabaseOfEstimate Then
            CreateBaseTable()
        End If

        Dim SelectCommand As String = ""
        Dim FunctionArgument As String = ""
        Dim FunctionArgumentBase As String = ""
        ' NewVarsValues holds one SUM expression per result variable for the main query, and
        ' NewVarsValuesBase holds the weighted variant for the Base join. Both are SortedLists, so
        ' a result variable name repeated across keys throws on Add.
        Dim NewVarsValues As New SortedList(Of String, String)
        Dim NewVarsValuesBase As New SortedList(Of String, String)
        Dim VarBreakdownsOnOriginalFields As New SortedList(Of String, String)
        ' Despite its name, this dictionary only collects the column names the view must expose;
        ' every value stored in it is 0.
        Dim CurrencyRates As New Dictionary(Of String, Integer)
        Dim BreakdownFieldsContainingQuantities As New List(Of String)

        Initialize(False)

        For Each FieldItem As String In Fields.Keys
            If FieldItem.Contains(",") Then
                Dim BreakdownArray() As String = FieldItem.Split(",")
                Dim BreakdownVar As String = ""
                Dim ItemToBreakdownOn As String = ""
                Dim ItemToBreakdownOnMnemonic As String = ""
                Dim BreakDownFields As String = ""
                Dim BreakDownValues As String = ""
                ' Keys that do not split into exactly four parts are ignored.
                If BreakdownArray.Length = 4 Then
                    BreakdownVar = BreakdownArray(0)
                    ItemToBreakdownOn = BreakdownArray(1)
                    ' When the item is a unit field, its total field is summed instead. The
                    ' variable is remembered so the sum can be divided back by the row quantity
                    ' after the query.
                    Dim TotalField As String = GetTotalFieldFromUnitField(ItemToBreakdownOn)
                    If TotalField <> "" Then
                        ItemToBreakdownOn = TotalField
                        BreakdownFieldsContainingQuantities.Add(BreakdownVar)
                    End If
                    ItemToBreakdownOnMnemonic = BreakdownArray(2)
                    ' A trailing "#" on the breakdown field marks it as currency-based. The bare
                    ' field name is used as the SQL column.
                    BreakDownFields = ItemToBreakdownOnMnemonic.TrimEnd("#")
                    ' Turns the value list into an SQL IN list, escaping single quotes. For
                    ' example, A|B'C becomes 'A','B''C'.
                    BreakDownValues = "'" & BreakdownArray(3).Replace("'", "''").Replace("|", "','") & "'"
                    ' The SUM expression is only built when both columns exist among the minutes
                    ' columns. The two columns are still added to the view column list below.
                    If VarColsMinutes.ContainsKey(ItemToBreakdownOn) AndAlso VarColsMinutes.ContainsKey(BreakDownFields) Then
                        Dim Sum As String = ""
                        Dim SumBase As String = ""
                        If ItemToBreakdownOnMnemonic.Contains("#") Then
                            ' Currency items are divided by the matching rate column, whose name
                            ' comes from replacing "Currency" with "CurrencyRate". For example,
                            ' Currency2 becomes CurrencyRate2.
                            Dim CurrencyRate As String = BreakDownFields.Replace("Currency", "CurrencyRate")
                            Sum = "SUM(CASE WHEN " & BreakDownFields & " IN (" & BreakDownValues & ") THEN " & ItemToBreakdownOn & "/" & CurrencyRate & " ELSE 0.0 END) AS " & BreakdownVar
                            ' The Base variant weights each minutes line by ba.Quantity /
                            ' m.Quantity, and a zero minutes quantity adds 0. For example, a value
                            ' of 100 with m.Quantity 10 and ba.Quantity 4 adds 40.
                            SumBase = "SUM(CASE WHEN " & BreakDownFields & " IN (" & BreakDownValues & ") THEN " & ItemToBreakdownOn & "/" & CurrencyRate & " ELSE 0.0 END * CASE WHEN m.Quantity = 0 Then 0.0 Else ba.Quantity/m.Quantity End) AS " & BreakdownVar
                            If Not CurrencyRates.ContainsKey(CurrencyRate) Then
                                CurrencyRates.Add(CurrencyRate, 0)
                            End If
                        Else
                            Sum = "SUM(CASE WHEN " & BreakDownFields & " IN (" & BreakDownValues & ") THEN " & ItemToBreakdownOn & " ELSE 0.0 END) AS " & BreakdownVar
                            SumBase = "SUM(CASE WHEN " & BreakDownFields & " IN (" & BreakDownValues & ") THEN " & ItemToBreakdownOn & " ELSE 0.0 END * CASE WHEN m.Quantity = 0 Then 0.0 Else ba.Quantity/m.Quantity End) AS " & BreakdownVar
                        End If
                        NewVarsValues.Add(BreakdownVar, Sum)
                        NewVarsValuesBase.Add(BreakdownVar, SumBase)
                        VarBreakdownsOnOriginalFields.Add(BreakdownVar, FieldItem)
                    End If
                    If Not CurrencyRates.ContainsKey(ItemToBreakdownOn) Then
                        CurrencyRates.Add(ItemToBreakdownOn, 0)
                    End If
                    If Not CurrencyRates.ContainsKey(BreakDownFields) Then
                        CurrencyRates.Add(BreakDownFields, 0)
                    End If
                End If
            End If
        Next
        ' The WHERE clauses below filter on TaskIndex, ReferenceToInternalArticle and Quantity, so
        ' the view must always contain those columns.
        If Not CurrencyRates.ContainsKey("TaskIndex") Then
            CurrencyRates.Add("TaskIndex", 0)
        End If
        If Not CurrencyRates.ContainsKey("ReferenceToInternalArticle") Then
            CurrencyRates.Add("ReferenceToInternalArticle", 0)
        End If
        If Not CurrencyRates.ContainsKey("Quantity") Then
            CurrencyRates.Add("Quantity", 0)
        End If
        If NewVarsValues.Count > 0 Then

            ' Create the view with the calculations
            If CreateMinutesView(Estimate.ViewType.Normal, CurrencyRates, "MyBoQView", Estimate.KindAndNames.MnemonicOnly, 60, False, Nothing, Nothing, Estimate.ViewUsage.Normal, False, "", "", False, False, "", False).Count > 1 Then
                ' Reached when the view call returns more than one entry. The user sees the "too
                ' many breakdown fields" message and no field is updated.
                Common.MyMsgBoxForAPI(My.Resources.NumberOfBreakdownFieldsTooHigh, MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
                Exit Sub
            End If
            ' Joins every SUM expression into one select list, so all breakdowns come back as
            ' columns of a single row.
            For Each Name As String In NewVarsValues.Keys
                If SelectCommand = "" Then
                    SelectCommand = SelectCommand & "Select " & NewVarsValues(Name)
                Else
                    SelectCommand = SelectCommand & "," & NewVarsValues(Name)
                End If
            Next
            SelectCommand = SelectCommand & " FROM MyBoQView m "
            ' The task index is bound as a parameter. ProgressStatement and the line bounds are
            ' numbers concatenated into the SQL.
            SelectCommand = SelectCommand & " WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @TaskIndex AND ReferenceToInternalArticle = '' AND LineNumber >= " & MinLineNumber & " AND LineNumber <= " & MaxLineNumber

            Dim Adapter As SQLiteDataAdapter
            FunctionArgument = SelectCommand
            ' With an estimate database, the result sums the plain query and the Base-weighted
            ' query, combined with UNION ALL. Each variable then equals its direct amount plus its
            ' share through Base.
            If DatabaseOfEstimate Then
                FunctionArgument = ""
                FunctionArgumentBase = ""

                ' Create the Query for Expanded BoQ

                For Each Name As String In NewVarsValuesBase.Keys
                    If FunctionArgumentBase = "" Then
                        FunctionArgumentBase = FunctionArgumentBase & "Select " & NewVarsValuesBase(Name)
                        FunctionArgument = FunctionArgument & "Select SUM(" & Name & ") AS " & Name
                    Else
                        FunctionArgumentBase = FunctionArgumentBase & "," & NewVarsValuesBase(Name)
                        FunctionArgument = FunctionArgument & ", SUM(" & Name & ") AS " & Name
                    End If
                Next
                ' Base rows are linked to minutes rows by RowID = IDInMinutes. In this query the
                ' task index and the line range are filtered on the Base side.
                FunctionArgumentBase = FunctionArgumentBase & " FROM MyBoQView m INNER JOIN Base ba On m.RowID = ba.IDInMinutes "
                FunctionArgumentBase = FunctionArgumentBase & " WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND ba.TaskIndex = @TaskIndex AND ba.LineNumber >= " & MinLineNumber & " AND ba.LineNumber <= " & MaxLineNumber

                ' Merge queries
                FunctionArgument = FunctionArgument & " FROM (" & SelectCommand & " UNION ALL " & FunctionArgumentBase & ")"

            End If
            Adapter = New SQLiteDataAdapter(FunctionArgument, EstimateConnection)
            ' The parameter is added after the outer query is built. It binds @TaskIndex in both
            ' halves of the UNION.
            Adapter.SelectCommand.Parameters.AddWithValue("@TaskIndex", TaskIndex)
            Dim UCollapsedGroupBoQDataTable As New DataTable()
            Adapter.Fill(UCollapsedGroupBoQDataTable)
            ' An aggregate query with no GROUP BY yields one row, and its columns are named after
            ' the result variables.
            If UCollapsedGroupBoQDataTable.Rows.Count = 1 Then
                For Each Name As String In NewVarsValues.Keys
                    Dim Value As Double = UCollapsedGroupBoQDataTable.Rows(0)(Name)
                    ' Divides totals of unit fields by the row quantity to turn them back into
                    ' unit values. For example, a total of 500 on a quantity of 20 gives 25. A
                    ' zero quantity leaves the total unchanged.
                    If BreakdownFieldsContainingQuantities.Contains(Name) AndAlso CDbl(Fields("Quantity")(row)) <> 0 Then
                        Value = Value / Fields("Quantity")(row)
                    End If
                    Fields(VarBreakdownsOnOriginalFields(Name))(row) = Value
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Progress-statement overload: the group is found by BoQProgressPosOnScreen and
    ''' MinProgressLineNumber instead of a task index. Breakdown items can point at different
    ''' progress levels, so the SQL is built, and the view created, once for each level.
    ''' </summary>
    Private Sub CalculateCollapsedGroupBreakdownFields(ByVal Fields As Dictionary(Of String, Dictionary(Of Integer, Object)), ByVal BoQProgressPosOnScreen As Double, ByVal MinProgressLineNumber As Double, ByVal row As Integer)

        ' ProgressLevels maps a progress line number to its progress statement level.
        ' ProgressExtensions gives the column-name suffix of each level.
        Dim ProgressLevels As Dictionary(Of Integer, Integer) = GetProgressLevels()
        Dim ProgressExtensions As Dictionary(Of Integer, String) = GetProgressExtensions()
        Dim SelectCommand As New Dictionary(Of Integer, Dictionary(Of String, String))
        Dim VarBreakdownsOnOriginalFields As New Dictionary(Of Integer, Dictionary(Of String, String))
        Dim CurrencyRates As New Dictionary(Of Integer, Dictionary(Of String, Integer))
        Dim ItemsToBreakDownOnThatContainQuantities As New Dictionary(Of String, Integer)
        Dim QuantityOfItemBreakedDown As New Dictionary(Of Integer, Double)

        Initialize(False)
        ' This one command object is reused for the group-header lookup and for the range-end
        ' lookup.
        Dim UCollapsedGroupBoQCommand As New SQLite.SQLiteCommand("", EstimateConnection)
        For Each FieldItem As String In Fields.Keys
            If FieldItem.Contains(",") Then
                Dim BreakdownArray() As String = FieldItem.Split(",")
                Dim BreakdownVar As String = ""
                Dim ItemToBreakdownOn As String = ""
                Dim ItemToBreakdownOnMnemonic As String = ""
                Dim BreakDownFields As String = ""
                Dim BreakDownFieldsMnemonic As String = ""
                Dim DisplayedBreakDownFields As String = ""
                Dim BreakDownValues As String = ""
                Dim Progresslevel As Integer = ProgressStatement
                Dim ProgressLineNumber As Integer
                Dim Extension As String = ""
                If BreakdownArray.Length = 4 Then
                    BreakdownVar = BreakdownArray(0)
                    ItemToBreakdownOn = BreakdownArray(1)
                    ItemToBreakdownOnMnemonic = GetFieldMnemonic(ItemToBreakdownOn)
                    ' A field name with a progress extension refers to another progress level. If
                    ' it has no extension, the level is taken from the column's own ProgressLevel,
                    ' where 0 means the current statement.
                    Extension = GetExtension(BreakdownArray(1))
                    If Extension <> "" Then
                        ' The extension text is turned into a line number by dropping "$" and
                        ' mapping "_" to "-". The result is converted implicitly to Integer.
                        ProgressLineNumber = Extension.Replace("$", "").Replace("_", "-")
                        If ProgressLevels.ContainsKey(ProgressLineNumber) Then
                            ' the total of breakdown can be in the minute for first progress.
                            Progresslevel = ProgressLevels(ProgressLineNumber)
                        End If
                    ElseIf VarColsMinutes.ContainsKey(ItemToBreakdownOn) Then
                        ProgressLineNumber = VarColsMinutes(ItemToBreakdownOn).ProgressLevel
                        If ProgressLineNumber <> 0 AndAlso ProgressLevels.ContainsKey(ProgressLineNumber) Then
                            Progresslevel = ProgressLevels(ProgressLineNumber)
                        End If
                    End If
                    ' As in the other overload, a unit field is replaced by its total field with
                    ' the same extension kept. The variable is recorded with its level so it can
                    ' be divided by that level's group quantity.
                    Dim TotalField As String = GetTotalFieldFromUnitField(ItemToBreakdownOnMnemonic)
                    If TotalField <> "" Then
                        ItemToBreakdownOnMnemonic = TotalField
                        ItemToBreakdownOn = TotalField & Extension
                        ItemsToBreakDownOnThatContainQuantities.Add(BreakdownVar, Progresslevel)
                    End If
                    DisplayedBreakDownFields = BreakdownArray(2)
                    ' BreakDownFields is the raw column name used in the SQL, with every "#"
                    ' removed. BreakDownFieldsMnemonic is the resolved mnemonic, used only for the
                    ' existence check below.
                    BreakDownFields = DisplayedBreakDownFields.Replace("#", "")
                    BreakDownFieldsMnemonic = GetFieldMnemonic(DisplayedBreakDownFields).TrimEnd("#")
                    BreakDownValues = "'" & BreakdownArray(3).Replace("'", "''").Replace("|", "','") & "'"
                    ' The group-header check and the quantity capture run only once per progress
                    ' level, for the first breakdown item that reaches them. Every item at that
                    ' level is skipped when the line at MinProgressLineNumber is missing or its
                    ' IsGroupHeader is not 1.
                    If Not CurrencyRates.ContainsKey(Progresslevel) Then
                        CurrencyRates.Add(Progresslevel, New Dictionary(Of String, Integer))
                        ' check if the line is a group header

                        UCollapsedGroupBoQCommand.CommandText = "Select IsGroupHeader, Quantity from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoQLinkedToParent Where m.ProgressStatementItBelongs = " & Progresslevel & " AND b.ProgressStatementItBelongs = " & Progresslevel & " AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen AND ProgressLineNumber = @MinProgressLineNumber"
                        ' Looks up the header line of the group at this level. Its Quantity is
                        ' stored for the later division of quantity-based items.
                        UCollapsedGroupBoQCommand.Parameters.AddWithValue("@BoQProgressPosOnScreen", BoQProgressPosOnScreen)
                        UCollapsedGroupBoQCommand.Parameters.AddWithValue("@MinProgressLineNumber", MinProgressLineNumber)
                        Dim Adapter As New SQLiteDataAdapter(UCollapsedGroupBoQCommand)
                        Dim UGroupTable As New DataTable()
                        Adapter.Fill(UGroupTable)
                        If UGroupTable.Rows.Count = 0 OrElse UGroupTable.Rows(0)("IsGroupHeader") <> 1 Then
                            Continue For
                        End If
                        QuantityOfItemBreakedDown.Add(Progresslevel, UGroupTable.Rows(0)("Quantity"))
                    End If
                    If Not QuantityOfItemBreakedDown.ContainsKey(Progresslevel) Then
                        Continue For
                    End If
                    ' SQL is only built when both mnemonics exist among the minutes columns. A
                    ' Dictionary keyed by result variable throws if the same variable is added
                    ' twice at one level.
                    If VarColsMinutes.ContainsKey(ItemToBreakdownOnMnemonic) AndAlso VarColsMinutes.ContainsKey(BreakDownFieldsMnemonic) Then
                        Dim Sum As String = ""
                        ' Currency breakdowns divide by the rate column, whose name is made by
                        ' replacing "Currency" in the field name.
                        If DisplayedBreakDownFields.Contains("#") Then
                            Dim CurrencyRate As String = BreakDownFields.Replace("Currency", "CurrencyRate")
                            Sum = "SUM(CASE WHEN " & BreakDownFields & " IN (" & BreakDownValues & ") THEN " & ItemToBreakdownOn & "/" & CurrencyRate & " ELSE 0.0 END) AS " & BreakdownVar
                            If Not CurrencyRates(Progresslevel).ContainsKey(CurrencyRate) Then
                                CurrencyRates(Progresslevel).Add(CurrencyRate, 0)
                            End If
                        Else
                            Sum = "SUM(CASE WHEN " & BreakDownFields & " IN (" & BreakDownValues & ") THEN " & ItemToBreakdownOn & " ELSE 0.0 END) AS " & BreakdownVar
                        End If
                        If Not SelectCommand.ContainsKey(Progresslevel) Then
                            SelectCommand.Add(Progresslevel, New Dictionary(Of String, String))
                        End If
                        If Not VarBreakdownsOnOriginalFields.ContainsKey(Progresslevel) Then
                            VarBreakdownsOnOriginalFields.Add(Progresslevel, New Dictionary(Of String, String))
                        End If
                        SelectCommand(Progresslevel).Add(BreakdownVar, Sum)
                        VarBreakdownsOnOriginalFields(Progresslevel).Add(BreakdownVar, FieldItem)
                    End If
                    ' Both columns are still added to the column list of this level's view, even
                    ' when no SUM was built.
                    If Not CurrencyRates(Progresslevel).ContainsKey(ItemToBreakdownOn) Then
                        CurrencyRates(Progresslevel).Add(ItemToBreakdownOn, 0)
                    End If
                    If Not CurrencyRates(Progresslevel).ContainsKey(BreakDownFields) Then
                        CurrencyRates(Progresslevel).Add(BreakDownFields, 0)
                    End If
                End If
            End If
        Next

        ' Levels that got no SUM expression are not in SelectCommand, so no view or query is run
        ' for them.
        For Each Progresslevel As Integer In SelectCommand.Keys
            Dim Query As String = ""
            UCollapsedGroupBoQCommand.CommandText = "Select Min(ProgressLineNumber) from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoQLinkedToParent Where m.ProgressStatementItBelongs = " & Progresslevel & " AND b.ProgressStatementItBelongs = " & Progresslevel & " AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen AND ProgressLineNumber > @MinProgressLineNumber AND IsGroupHeader < 2"
            UCollapsedGroupBoQCommand.Parameters.AddWithValue("@BoQProgressPosOnScreen", BoQProgressPosOnScreen)
            UCollapsedGroupBoQCommand.Parameters.AddWithValue("@MinProgressLineNumber", MinProgressLineNumber)
            Dim Result As Object = UCollapsedGroupBoQCommand.ExecuteScalar()
            ' If no later line qualifies, 20000 is used as the exclusive upper bound.
            Dim MaxProgressLineNumber As Double = 20000
            If Result IsNot Nothing AndAlso Not IsDBNull(Result) Then
                MaxProgressLineNumber = CDbl(Result)
            End If
            ' Each level's view must carry its own quantity column: plain Quantity for the current
            ' statement, or Quantity plus the level's extension otherwise.
            If Progresslevel = ProgressStatement Then
                If Not CurrencyRates(Progresslevel).ContainsKey("Quantity") Then
                    CurrencyRates(Progresslevel).Add("Quantity", 0)
                End If
            Else
                If Not CurrencyRates(Progresslevel).ContainsKey("Quantity" & ProgressExtensions(Progresslevel)) Then
                    CurrencyRates(Progresslevel).Add("Quantity" & ProgressExtensions(Progresslevel), 0)
                End If
            End If
            ' The view is rebuilt with this level's columns, so MyBoQView always matches the query
            ' that follows.
            If CreateMinutesView(Estimate.ViewType.Normal, CurrencyRates(Progresslevel), "MyBoQView", Estimate.KindAndNames.MnemonicOnly, 60, False, Nothing, Nothing, Estimate.ViewUsage.Normal, False, "", "", False, False, "", False).Count > 1 Then
                Common.MyMsgBoxForAPI(My.Resources.NumberOfBreakdownFieldsTooHigh, MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
                Exit Sub
            End If

            For Each Name As String In SelectCommand(Progresslevel).Keys
                If Query = "" Then
                    Query = Query & "Select " & SelectCommand(Progresslevel)(Name)
                Else
                    Query = Query & "," & SelectCommand(Progresslevel)(Name)
                End If
            Next
            Query = Query & " FROM MyBoQView m "
            ' The range is half-open: the minimum line is included and the next qualifying line is
            ' excluded.
            Query = Query & " WHERE m.ProgressStatementItBelongs = " & Progresslevel & " AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen AND ProgressLineNumber >= @MinProgressLineNumber AND ProgressLineNumber < @MaxProgressLineNumber"
            Dim Adapter As New SQLiteDataAdapter(Query, EstimateConnection)
            Adapter.SelectCommand.Parameters.AddWithValue("@BoQProgressPosOnScreen", BoQProgressPosOnScreen)
            Adapter.SelectCommand.Parameters.AddWithValue("@MinProgressLineNumber", MinProgressLineNumber)
            Adapter.SelectCommand.Parameters.AddWithValue("@MaxProgressLineNumber", MaxProgressLineNumber)
            Dim UCollapsedGroupBoQDataTable As New DataTable()
            Adapter.Fill(UCollapsedGroupBoQDataTable)
            If UCollapsedGroupBoQDataTable.Rows.Count = 1 Then
                For Each Name As String In SelectCommand(Progresslevel).Keys
                    Dim Value As Double = UCollapsedGroupBoQDataTable.Rows(0)(Name)
                    ' Quantity-based items are divided by the header quantity captured for their
                    ' own level, and a zero quantity leaves the total as it is.
                    If ItemsToBreakDownOnThatContainQuantities.ContainsKey(Name) Then
                        Dim Quantity As Double = QuantityOfItemBreakedDown(ItemsToBreakDownOnThatContainQuantities(Name))
                        If Quantity <> 0 Then
                            Value = Value / Quantity
                        End If
                    End If
                    ' Results are written back under the original comma-separated key, at the
                    ' given row.
                    Fields(VarBreakdownsOnOriginalFields(Progresslevel)(Name))(row) = Value
                Next
            End If
        Next
        UCollapsedGroupBoQCommand.Dispose()

    End Sub

    ''' <summary>
    ''' Builds the named view used to load columns into an overhead sheet. All of the work is
    ''' delegated to GetDataTableToLoadUserColsOfExpandedBoQ, with the breakdown, selling and
    ''' multisheet options passed through unchanged.
    ''' </summary>
    Private Sub CreateViewToLoadColumnsInOverhead(ByVal worksheet As IWorksheet, ByVal ViewName As String, ByVal Breakdown As String, ByVal Selling As Boolean, ByVal MultiplesheetBreakdown As String, ByVal MultiplesheetFieldItem As String, Optional ByVal SetOfField As String = "", Optional TimeKindIds As Dictionary(Of Integer, String) = Nothing)
        Dim Sheet As IWorksheet = worksheet

        ' create view from BoQView that will give us all info we will need
        ' this is the full view created from BoQ that contains all the columns, adapted for Overhead workbook
        Dim VarColsExpandedBoQComputed As SortedList(Of Integer, String) = Nothing
        Dim InverseVarColsExpandedBoQComputed As Dictionary(Of Integer, Integer) = Nothing
        Dim TaskIndexReferencedInTable As Boolean = True
        GetDataTableToLoadUserColsOfExpandedBoQ(Sheet, TaskIndexReferencedInTable, VarColsExpandedBoQComputed, InverseVarColsExpandedBoQComputed, Breakdown, ViewName, Selling, MultiplesheetBreakdown, MultiplesheetFieldItem, SetOfField, TimeKindIds)

    End Sub

#End Region


End Class

End Namespace

' Prepares a RowQueries object so rows of an estimate can be recalculated in spreadsheet form and
' written back to the SQLite estimate database. CalcInit creates two SpreadsheetGear workbooks
' whose first sheet holds one column per field in FieldsNeedCalcul: row 1 holds the field names
' and row 2 holds the translated formula. The second workbook repeats that formula down to row
' MaxViews+1. Along the way it builds the SELECT text and data adapter for each calculation view,
' and the UPDATE commands for each target table. For the database estimate in SellingPrices mode,
' RowQueriesForAll must already be initialised, because its views and adapters are reused.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Math
Imports Qdv.CommonApi
Imports QDAPI
Imports QDAPI._Common
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class Estimate

    Implements IDisposable
#Region "Private Methods"

    ''' <summary>
    ''' Fills every calculation member of queries for the given mode; the early jumps to Terminai
    ''' leave the object only partly initialised, so callers see whatever was set before the jump.
    ''' </summary>
    Private Sub CalcInit(queries As RowQueries, mode As CalcMode)
        ' Characters that end an overhead reference after its marker; the reference is the text up
        ' to the first of these.
        Dim specialChars() As Char = {"+"c, "-"c, "*"c, "/"c, ","c, ";"c, "("c, ")"c}
        With queries
            Dim cult As New CultureInfo(My.Application.Culture.Name)
            ' Invariant culture makes formulas parse with "." as the decimal point and "," as the
            ' argument separator, whatever the user's locale.
            .CalculationWorkbookSet1 = Factory.GetWorkbookSet(CultureInfo.InvariantCulture)
            .CalculationWorkbookSet2 = Factory.GetWorkbookSet(CultureInfo.InvariantCulture)
            .CalculationWorkbook1 = .CalculationWorkbookSet1.Workbooks.Add
            .CalculationWorkbook2 = .CalculationWorkbookSet2.Workbooks.Add
            ' The extra sheet gives each workbook a sheet at index 1, which holds the named
            ' parameter cells defined below.
            .CalculationWorkbook1.Worksheets.Add()
            .CalculationWorkbook2.Worksheets.Add()

            ' Sheet 0 of each workbook is the calculation grid; sheet 1 holds Rounding, Quantity
            ' and IsGroupHeader.
            .CalculationWorksheet1 = .CalculationWorkbook1.Worksheets(0)
            .CalculationWorksheet2 = .CalculationWorkbook2.Worksheets(0)

            .CalculationWorksheet11 = .CalculationWorkbook1.Worksheets(1)
            .CalculationWorksheet21 = .CalculationWorkbook2.Worksheets(1)

            ' The Values accessors of the same sheets are used for fast SetText and SetFormula
            ' calls without going through Range objects.
            .CalculationValues1 = .CalculationWorksheet1
            .CalculationValues2 = .CalculationWorksheet2

            .CalculationValues11 = .CalculationWorksheet11
            .CalculationValues21 = .CalculationWorksheet21

            ' With background calculation off, results are available as soon as cell values
            ' change, so the caller can read them back in step.
            .CalculationWorkbookSet1.BackgroundCalculation = False
            .CalculationWorkbookSet2.BackgroundCalculation = False
            .FieldsCalculDependent = New SortedList

            ' FnTaskInGantt is registered only when the TaskInGantt column has a formula; it is
            ' added to both workbook sets so formulas parse the same way in each.
            If VarColsMinutes.ContainsKey("TaskInGantt") Then
                Dim Col As ColumnDefiner = VarColsMinutes("TaskInGantt")
                If Col.Formula <> "" Then
                    .CalculationWorkbookSet1.Add(New FnTaskInGantt(Me))
                    .CalculationWorkbookSet2.Add(New FnTaskInGantt(Me))
                End If
            End If
            ' ConvertUnits is registered in both workbook sets whatever the mode.
            .CalculationWorkbookSet1.Add(New ConvertUnits(Me))
            .CalculationWorkbookSet2.Add(New ConvertUnits(Me))

            ' Accumulators for update column lists: a single list for Minutes, and one list per
            ' SetOfFields for the MT, WF and PL tables.
            .MinutesQuery = ""
            .MinutesMTQuery = New Dictionary(Of String, String)
            .MinutesWFQuery = New Dictionary(Of String, String)
            .MinutesPLQuery = New Dictionary(Of String, String)

            ' Field maps grouped by target table; MT, WF and PL keep a list per SetOfFields, while
            ' PD and XT map one key to one field.
            .FieldsMinutes = New SortedList(Of String, CalcMap)
            .FieldsMinutesMT = New SortedList(Of String, List(Of CalcMap))
            .FieldsMinutesWF = New SortedList(Of String, List(Of CalcMap))
            .FieldsMinutesPL = New SortedList(Of String, List(Of CalcMap))
            .FieldsMinutesPD = New SortedList(Of String, CalcMap)
            .FieldsMinutesXT = New SortedList(Of String, CalcMap)
            .AllFields = New SortedList(Of Integer, CalcMap)

            ' Sheet!Name references collected from {overhead} markers in formulas.
            .OverheadFields = New List(Of String)

            ' Defines the three names once per workbook, pointing at column B of sheet 1, with a
            ' text label beside each in column A.
            If .CalculationWorkbook1.Names.Count = 0 Then
                Dim sheet1Name = .CalculationWorksheet11.Name
                .CalculationWorkbook1.Names.Add("Rounding", "=" & sheet1Name & "!$B$1")
                .CalculationWorkbook1.Names.Add("Quantity", "=" & sheet1Name & "!$B$2")
                ' Only workbook 1 gets a default Quantity of 1 here.
                .CalculationWorkbook1.Names("Quantity").RefersToRange.Value = 1
                .CalculationWorkbook1.Names.Add("IsGroupHeader", "=" & sheet1Name & "!$B$3")
                .CalculationValues11.SetText(0, 0, "Rounding")
                .CalculationValues11.SetText(1, 0, "Quantity")
                .CalculationValues11.SetText(2, 0, "IsGroupHeader")
            End If
            ' The rounding precision is refreshed on every call, even when the names already
            ' exist.
            .CalculationWorkbook1.Names("Rounding").RefersToRange.Value = Roundings.RoundingDecimalsInDetail

            ' Same named cells for workbook 2; its Quantity cell is left without a value here.
            If .CalculationWorkbook2.Names.Count = 0 Then
                Dim sheet2Name = .CalculationWorksheet21.Name
                .CalculationWorkbook2.Names.Add("Rounding", "=" & sheet2Name & "!$B$1")
                .CalculationWorkbook2.Names.Add("Quantity", "=" & sheet2Name & "!$B$2")
                .CalculationWorkbook2.Names.Add("IsGroupHeader", "=" & sheet2Name & "!$B$3")
                .CalculationValues21.SetText(0, 0, "Rounding")
                .CalculationValues21.SetText(1, 0, "Quantity")
                .CalculationValues21.SetText(2, 0, "IsGroupHeader")
            End If
            .CalculationWorkbook2.Names("Rounding").RefersToRange.Value = Roundings.RoundingDecimalsInDetail

            ' The database estimate in SellingPrices mode shares the view layout of
            ' RowQueriesForAll instead of creating its own views.
            If DatabaseOfEstimate And mode = CalcMode.SellingPrices Then
                .ViewFields = RowQueriesForAll.ViewFields
                .Views = RowQueriesForAll.Views
            Else
                ' Maps each selected view field to the index of the view that provides it; that
                ' value is read back below as the index into TheQuery, and 0 is used when a field
                ' is absent.
                .ViewFields = New Dictionary(Of String, Integer)

                For Each Field In .FieldsNeedCalcul.Keys
                    Dim fieldMnemo As String = GetFieldMnemonic(Field)
                    Dim extension As String = GetExtension(Field)
                    Dim Col As ColumnDefiner = VarColsMinutes(fieldMnemo)
                    ' In CollapsedGroups mode the line selling price columns are read from their
                    ' group counterparts, so those group columns must be in the view.
                    If mode = CalcMode.CollapsedGroups And Col.ColumnId = "LineSellingPricePerUnit" Then
                        If Not .ViewFields.ContainsKey("GroupSellingPricePerUnit" & extension) Then .ViewFields.Add("GroupSellingPricePerUnit" & extension, 0)
                    ElseIf mode = CalcMode.CollapsedGroups And Col.ColumnId = "LineSellingTotalPrice" Then
                        If Not .ViewFields.ContainsKey("GroupSellingTotalPrice" & extension) Then .ViewFields.Add("GroupSellingTotalPrice" & extension, 0)
                    End If
                    ' Fields from DataMinutesPLDetail are never selected through the view; they
                    ' are handled through FieldsMinutesPD instead.
                    If Col.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then If Not .ViewFields.ContainsKey(fieldMnemo & extension) Then .ViewFields.Add(fieldMnemo & extension, 0)
                Next

                ' Columns needed to rebuild the SELECT lists below and to apply throughput,
                ' quantity factor and local throughput handling.
                If .ViewFields.Count > 0 Then
                    If Not .ViewFields.ContainsKey("SetDepth") Then .ViewFields.Add("SetDepth", 0)
                    If Not .ViewFields.ContainsKey("SetVisibility") Then .ViewFields.Add("SetVisibility", 0)
                    If Not .ViewFields.ContainsKey("QuantityPerUnit") Then .ViewFields.Add("QuantityPerUnit", 0)
                    If mustHandleThroughPut AndAlso Not .ViewFields.ContainsKey("THROUGHPUT_PACE") Then .ViewFields.Add("THROUGHPUT_PACE", 0)
                    If mustHandleQuantityFactor AndAlso Not .ViewFields.ContainsKey("QUANTITY_FACTOR") Then .ViewFields.Add("QUANTITY_FACTOR", 0)
                    If mustHandleLocalThroughput AndAlso Not .ViewFields.ContainsKey("LOCAL_THROUGHPUT") Then .ViewFields.Add("LOCAL_THROUGHPUT", 0)
                    ' RowID is needed whenever quantity formulas, quantity factors or local
                    ' throughput have to be matched back to their row.
                    If mustHandleFormulaOnQuantity OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                        If Not .ViewFields.ContainsKey("RowID") Then .ViewFields.Add("RowID", 0)
                    End If
                    ' These columns are kept out of the calculation view's field list.
                    Dim FieldsToExclude As New List(Of String)({"DataIsWrong", "SellingDataIsWrong", "IsGroupHeader", "ReferenceToInternalArticle", "Guid", "BOQGuid"})
                    ' The collapsed-groups report gets views prefixed ViewR_, other queries View_,
                    ' each suffixed with the mode name.
                    If queries Is RowQueriesForCollapsedGroupsReport Then
                        .Views = CreateMinutesView(ViewType.Normal, .ViewFields, "ViewR_" & mode.ToString, KindAndNames.MnemonicOnly, 60, False, FieldsToExclude, Nothing, ViewUsage.ForCalculation, False, "", "", False, False, "", False)
                    Else
                        .Views = CreateMinutesView(ViewType.Normal, .ViewFields, "View_" & mode.ToString, KindAndNames.MnemonicOnly, 60, False, FieldsToExclude, Nothing, ViewUsage.ForCalculation, False, "", "", False, False, "", False)
                    End If
                    ' Without views there is nothing to query, so the whole setup stops here.
                    If .Views Is Nothing Then GoTo Terminai
                End If
            End If
            ' One SELECT text and one adapter slot per view; the field loop below appends column
            ' lists into TheQuery by view index.
            If .Views IsNot Nothing Then
                ReDim .TheQuery(.Views.Count - 1)
                ReDim .daCalcRowsMinutes(.Views.Count - 1)
            ElseIf DoNotCreateMinutesView Then
                GoTo Terminai
            End If

            ' Builds a CalcMap per field, appends it to the view SELECT list and to its table's
            ' update list, then translates its formula into cell references on row 2.
            For Each Field In .FieldsNeedCalcul.Keys
                Dim fieldMnemo As String = GetFieldMnemonic(Field)
                Dim extension As String = GetExtension(Field)
                Dim position As Integer = GetPosition(Field)
                Dim x_Index As Integer = 0
                ' The view index chosen for this field decides which TheQuery string gets its
                ' column.
                If .ViewFields.ContainsKey(fieldMnemo & extension) Then x_Index = .ViewFields.Item(fieldMnemo & extension)
                Dim fieldMap As New CalcMap
                fieldMap.ColumnID = fieldMnemo & extension
                Dim Col As ColumnDefiner = VarColsMinutes.Item(fieldMnemo)
                ' A progress field borrows the definition of the column it tracks; the extension
                ' becomes "$" plus the level with "-" turned into "_", so level -1 gives "$_1".
                If Col.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(Col.ProgressField) Then
                    extension = "$" & Col.ProgressLevel.ToString.Replace("-", "_")
                    Col = VarColsMinutes.Item(Col.ProgressField)
                End If
                fieldMap.fieldformat = Col.FieldFormat
                ' Only fields whose FieldsNeedCalcul value is "Formula" get a spreadsheet formula
                ' below.
                fieldMap.formula = IIf(.FieldsNeedCalcul(Field) = "Formula", True, False)
                fieldMap.Hardfieldname = Col.HardColumnName
                ' The index of the field in the sorted FieldsNeedCalcul list is also its column on
                ' the calculation sheets and its key in AllFields.
                fieldMap.Position = .FieldsNeedCalcul.IndexOfKey(Field)
                fieldMap.FromWhichTable = Col.FromWhichTable
                fieldMap.IsWBSOrHostingOriented = Col.IsWBSOrHostingOriented
                fieldMap.SumGroupsKind = 0
                ' A group summing kind is kept only for numeric formats and only for kinds 1, 6
                ' and 7; every other case stays 0.
                Select Case Col.FieldFormat
                    Case FieldFormat.Double, FieldFormat.Currency, FieldFormat.Integer, FieldFormat.Percent
                        Select Case Col.SumGroupsKind
                            Case 1, 6, 7
                                fieldMap.SumGroupsKind = Col.SumGroupsKind
                        End Select
                End Select
                ' Running totals used while summing groups start empty for each setup.
                fieldMap.IntermediateSum = 0.0
                fieldMap.IntermediateStr = ""
                Dim resultat As String
                Dim ResultAlgebric As String

                ' Position is unique per key of FieldsNeedCalcul, so this Add cannot collide
                ' within one call.
                .AllFields.Add(fieldMap.Position, fieldMap)
                ' Group price columns are aliased to the field name, so downstream code reads them
                ' under the line column's name.
                If mode = CalcMode.CollapsedGroups And Col.ColumnId = "LineSellingPricePerUnit" Then
                    .TheQuery(x_Index) += ", GroupSellingPricePerUnit" & extension & " AS " & Field
                ElseIf mode = CalcMode.CollapsedGroups And Col.ColumnId = "LineSellingTotalPrice" Then
                    .TheQuery(x_Index) += ", GroupSellingTotalPrice" & extension & " AS " & Field
                ElseIf Col.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then
                    .TheQuery(x_Index) += ", " & Field & " "
                End If
                ' Row 1 of both sheets labels each column with its field key.
                .CalculationValues1.SetText(0, fieldMap.Position, Field)
                .CalculationValues2.SetText(0, fieldMap.Position, Field)

                ' Only fields without an extension are routed to a table's update lists;
                ' progress-level fields are calculated but not added to any of these lists.
                If extension = "" Then

                    Select Case Col.FromWhichTable
                        Case FromWhichTableEnum.Minutes
                            If Col.ColumnId = "LineColor" Then
                                ' LineColor is stored in the FreeField column of the Minutes
                                ' table.
                                .MinutesQuery += ", FreeField "
                            Else
                                .MinutesQuery += ", " & Col.HardColumnName & " "
                            End If
                            If Not .FieldsMinutes.ContainsKey(Col.ColumnId) Then .FieldsMinutes.Add(Col.ColumnId, fieldMap)
                        Case FromWhichTableEnum.DataMinutesMT
                            If Not .MinutesMTQuery.ContainsKey(Col.SetOfFields) Then .MinutesMTQuery.Add(Col.SetOfFields, "")
                            ' The " name " substring test keeps a column from being listed twice
                            ' in the same SetOfFields update list.
                            If Not .MinutesMTQuery(Col.SetOfFields).Contains(" " & Col.HardColumnName & " ") Then .MinutesMTQuery(Col.SetOfFields) += ", " & Col.HardColumnName & " "
                            If .FieldsMinutesMT.ContainsKey(Col.SetOfFields) Then
                                .FieldsMinutesMT(Col.SetOfFields).Add(fieldMap)
                            Else
                                Dim theList As New List(Of CalcMap)
                                theList.Add(fieldMap)
                                .FieldsMinutesMT.Add(Col.SetOfFields, theList)
                            End If
                        Case FromWhichTableEnum.DataMinutesWF
                            If Not .MinutesWFQuery.ContainsKey(Col.SetOfFields) Then .MinutesWFQuery.Add(Col.SetOfFields, "")
                            If Not .MinutesWFQuery(Col.SetOfFields).Contains(" " & Col.HardColumnName & " ") Then .MinutesWFQuery(Col.SetOfFields) += ", " & Col.HardColumnName & " "
                            If .FieldsMinutesWF.ContainsKey(Col.SetOfFields) Then
                                .FieldsMinutesWF(Col.SetOfFields).Add(fieldMap)
                            Else
                                Dim theList As New List(Of CalcMap)
                                theList.Add(fieldMap)
                                .FieldsMinutesWF.Add(Col.SetOfFields, theList)
                            End If
                        Case FromWhichTableEnum.DataMinutesPL
                            If Not .MinutesPLQuery.ContainsKey(Col.SetOfFields) Then .MinutesPLQuery.Add(Col.SetOfFields, "")
                            If Not .MinutesPLQuery(Col.SetOfFields).Contains(" " & Col.HardColumnName & " ") Then .MinutesPLQuery(Col.SetOfFields) += ", " & Col.HardColumnName & " "
                            If .FieldsMinutesPL.ContainsKey(Col.SetOfFields) Then
                                .FieldsMinutesPL(Col.SetOfFields).Add(fieldMap)
                            Else
                                Dim theList As New List(Of CalcMap)
                                theList.Add(fieldMap)
                                .FieldsMinutesPL.Add(Col.SetOfFields, theList)
                            End If
                        ' Detail fields keep their period position and are keyed by SetOfFields
                        ' plus the full field key; a repeated key makes SortedList.Add raise.
                        Case FromWhichTableEnum.DataMinutesPLDetail
                            fieldMap.PDPosition = position
                            .FieldsMinutesPD.Add(Col.SetOfFields & "|" & Field, fieldMap)
                        ' Extended fields are keyed by ColumnId, which must be unique among the
                        ' fields set up here.
                        Case FromWhichTableEnum.DataMinutesExtended
                            .FieldsMinutesXT.Add(Col.ColumnId, fieldMap)
                    End Select
                End If

                resultat = Col.Formula
                ' The real MT or WF selling price per unit is forced to zero when the column is
                ' not part of the selling price per unit.
                If (Col.HardColumnName = "RealSellingPricePerUnitMT" Or Col.HardColumnName = "RealSellingPricePerUnitWF") And Col.IsPartOfSellingPricePerUnit = 0 Then
                    resultat = "=0"
                End If

                ' In collapsed modes, columns with summing kind 3 use their group formula instead
                ' of the line formula.
                If mode = CalcMode.CollapsedGroups Or mode = CalcMode.CollapsedSets Then
                    If Col.SumGroupsKind = 3 Then resultat = Col.FormulaOnGroups
                End If
                ' The untranslated formula is kept for the error message shown if the translated
                ' one fails.
                ResultAlgebric = resultat
                If resultat <> "" And fieldMap.formula Then
                    ' Removes the rounding wrapper by plain text replacement, so only the exact
                    ' spelling "ROUND(" ... ",Rounding)" is affected.
                    If Roundings.NoRoundInMinutes Then
                        resultat = resultat.Replace("ROUND(", "").Replace(",Rounding)", "")
                    End If
                    ' Every reference to the quantity field is multiplied by the Quantity named
                    ' cell, so it scales with the quantity held there.
                    resultat = resultat.Replace("[" & QuantityRep & "]", "(Quantity * [" & QuantityRep & "])")
                    resultat = resultat.Replace("{AutoAdapt}", "")
                    ' Expands SumSellingPrices into a sum of row-2 cells of the fields whose
                    ' IsPartOfSellingPricePerUnit is 1 or 3. With two qualifying fields at indexes
                    ' 3 and 5, pos becomes "<col3>2 +<col5>2 +" and the trim drops the final "+".
                    ' If no field qualifies, the keyword is replaced by nothing.
                    If resultat.Contains("SumSellingPrices") Then
                        Dim pos As String = ""
                        For Each champ In .FieldsNeedCalcul.Keys
                            If (VarColsMinutes.ContainsKey(champ) AndAlso (VarColsMinutes.Item(champ).IsPartOfSellingPricePerUnit = 1 Or VarColsMinutes.Item(champ).IsPartOfSellingPricePerUnit = 3)) Then
                                Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                pos &= Common.GetColumnAsLetters(n) & "2 +"
                            End If
                        Next
                        pos = pos.TrimEnd("+"c)
                        resultat = resultat.Replace("SumSellingPrices", pos)
                    End If
                    ' Same expansion for SumCalculatedPrices, using fields whose
                    ' IsPartOfSellingPricePerUnit is 2 or 3.
                    If resultat.Contains("SumCalculatedPrices") Then
                        Dim pos As String = ""
                        For Each champ In .FieldsNeedCalcul.Keys
                            If (VarColsMinutes.ContainsKey(champ) AndAlso (VarColsMinutes.Item(champ).IsPartOfSellingPricePerUnit = 2 Or VarColsMinutes.Item(champ).IsPartOfSellingPricePerUnit = 3)) Then
                                Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                pos &= Common.GetColumnAsLetters(n) & "2 +"
                            End If
                        Next
                        pos = pos.TrimEnd("+"c)
                        resultat = resultat.Replace("SumCalculatedPrices", pos)
                    End If
                    ' SumCosts sums the row-2 cells of fields with IsPartOfCostPerUnit equal to 1.
                    If resultat.Contains("SumCosts") Then
                        Dim pos As String = ""
                        For Each champ In .FieldsNeedCalcul.Keys
                            If (VarColsMinutes.ContainsKey(champ) AndAlso VarColsMinutes.Item(champ).IsPartOfCostPerUnit = 1) Then
                                Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                pos &= Common.GetColumnAsLetters(n) & "2 +"
                            End If
                        Next
                        pos = pos.TrimEnd("+"c)
                        resultat = resultat.Replace("SumCosts", pos)
                    End If
                    ' ForcedSum sums the forced selling price fields: TakeForcedSellingPrice by
                    ' key, and the MT and WF variants by hard column name.
                    If resultat.Contains("ForcedSum") Then
                        Dim pos As String = ""
                        For Each champ In .FieldsNeedCalcul.Keys
                            If VarColsMinutes.ContainsKey(champ) Then
                                If champ = "TakeForcedSellingPrice" OrElse VarColsMinutes(champ).HardColumnName = "TakeForcedSellingPriceMT" OrElse VarColsMinutes(champ).HardColumnName = "TakeForcedSellingPriceWF" Then
                                    Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                    pos &= Common.GetColumnAsLetters(n) & "2 +"
                                End If
                            End If
                        Next
                        pos = pos.TrimEnd("+"c)
                        resultat = resultat.Replace("ForcedSum", pos)
                    End If
                    ' SumPDCosts and SumPDTimes both sum every period input field of this column's
                    ' SetOfFields.
                    If resultat.Contains("SumPDCosts") Then
                        Dim pos As String = ""
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_InputPerUnitPeriods" Then
                                Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                pos &= Common.GetColumnAsLetters(n) & "2 +"
                            End If
                        Next
                        pos = pos.TrimEnd("+"c)
                        resultat = resultat.Replace("SumPDCosts", pos)
                    End If
                    If resultat.Contains("SumPDTimes") Then
                        Dim pos As String = ""
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_InputPerUnitPeriods" Then
                                Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                pos &= Common.GetColumnAsLetters(n) & "2 +"
                            End If
                        Next
                        pos = pos.TrimEnd("+"c)
                        resultat = resultat.Replace("SumPDTimes", pos)
                    End If
                    ' Builds "(" + input*rate + ... + ")" over the periods, pairing each input
                    ' period field with the rate field that has the same period position; the
                    ' first matching rate ends the inner search.
                    If resultat.Contains("SumPDTimeXTimeRate") Then
                        Dim pos As String = "("
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_InputPerUnitPeriods" Then
                                Dim n As Integer = GetPosition(champ)
                                Dim o As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                pos &= Common.GetColumnAsLetters(o) & "2*"
                                For Each champ1 In .FieldsNeedCalcul.Keys
                                    If GetFieldMnemonic(champ1) = Col.SetOfFields & "_RateOrFactorPeriods" Then
                                        Dim n1 As Integer = GetPosition(champ1)
                                        If n = n1 Then
                                            Dim p As Integer = .FieldsNeedCalcul.IndexOfKey(champ1)
                                            pos &= Common.GetColumnAsLetters(p) & "2+"
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        pos = pos.TrimEnd("+"c) & ")"
                        resultat = resultat.Replace("SumPDTimeXTimeRate", pos)
                    End If
                    ' The unit and total period tokens resolve to the single cell of the matching
                    ' field whose period position equals this field's own position.
                    If resultat.Contains("UnitPDCost") Then
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_InputPerUnitPeriods" AndAlso GetPosition(champ) = position Then
                                Dim p As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                resultat = resultat.Replace("UnitPDCost", Common.GetColumnAsLetters(p) & "2")
                                Exit For
                            End If
                        Next
                    End If
                    If resultat.Contains("UnitPDTime") Then
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_InputPerUnitPeriods" AndAlso GetPosition(champ) = position Then
                                Dim p As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                resultat = resultat.Replace("UnitPDTime", Common.GetColumnAsLetters(p) & "2")
                                Exit For
                            End If
                        Next
                    End If
                    ' TotalPDCost points at the total cost field of the same period as this field.
                    If resultat.Contains("TotalPDCost") Then
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_TotalCostPeriods" AndAlso GetPosition(champ) = position Then
                                Dim p As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                resultat = resultat.Replace("TotalPDCost", Common.GetColumnAsLetters(p) & "2")
                                Exit For
                            End If
                        Next
                    End If
                    ' TotalPDTime points at the total time field of the same period as this field.
                    If resultat.Contains("TotalPDTime") Then
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_TotalTimePeriods" AndAlso GetPosition(champ) = position Then
                                Dim p As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                resultat = resultat.Replace("TotalPDTime", Common.GetColumnAsLetters(p) & "2")
                                Exit For
                            End If
                        Next
                    End If
                    ' PDTimeRate points at the rate or factor field of the same period as this
                    ' field.
                    If resultat.Contains("PDTimeRate") Then
                        For Each champ In .FieldsNeedCalcul.Keys
                            If GetFieldMnemonic(champ) = Col.SetOfFields & "_RateOrFactorPeriods" AndAlso GetPosition(champ) = position Then
                                Dim p As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                                resultat = resultat.Replace("PDTimeRate", Common.GetColumnAsLetters(p) & "2")
                                Exit For
                            End If
                        Next
                    End If
                    ' Handles {overhead} markers from the last one back, so cutting text out never
                    ' shifts a marker still to be found. The case-insensitive search stops when
                    ' none is left or the marker is at index 0.
                    Do Until False
                        Dim p As Integer = resultat.ToLower.LastIndexOf("{overhead}")
                        If p <= 0 Then Exit Do
                        Dim resultatSubStr As String = resultat.Substring(p)
                        Dim n As Integer = resultatSubStr.IndexOfAny(specialChars)
                        Dim fieldNames As String
                        If n > 0 Then
                            ' The reference is read from offset MaxViews of the tail up to the
                            ' first special character, or to the end of the formula when none
                            ' follows.
                            fieldNames = resultatSubStr.Substring(MaxViews, n - MaxViews)
                        Else
                            fieldNames = resultatSubStr.Substring(MaxViews)
                        End If
                        ' Drops a leading quote and the quote before "!" so that 'Sheet'!Name and
                        ' Sheet!Name are recorded the same way.
                        fieldNames = fieldNames.TrimStart("'"c).Replace("'!", "!")
                        ' Cuts the MaxViews characters starting at the marker out of the formula.
                        resultat = resultat.Substring(0, p) & resultat.Substring(p + MaxViews)
                        If Not .OverheadFields.Contains(fieldNames) Then
                            .OverheadFields.Add(fieldNames)
                            ' For each recorded Sheet!Name, creates the sheet in both workbooks
                            ' when workbook 1 lacks it, and defines the name on workbook 1's sheet
                            ' as =A1; entries without exactly one "!" are skipped.
                            For Each name In .OverheadFields
                                Dim commonNames = name.Split("!"c)
                                If commonNames.Length = 2 Then
                                    Dim theWorkbook1 = .CalculationWorkbook1.Worksheets.Item(commonNames(0))
                                    Dim theWorkbook2 = .CalculationWorkbook2.Worksheets.Item(commonNames(0))
                                    If theWorkbook1 Is Nothing Then
                                        theWorkbook1 = .CalculationWorkbook1.Worksheets.Add()
                                        theWorkbook1.Name = commonNames(0)
                                        theWorkbook2 = .CalculationWorkbook2.Worksheets.Add()
                                        theWorkbook2.Name = commonNames(0)
                                    End If
                                    If theWorkbook1.Names.Item(commonNames(1)) Is Nothing Then
                                        theWorkbook1.Names.Add(commonNames(1), "=A1")
                                    End If
                                End If
                            Next
                        End If
                    Loop
                    ' Replaces [field] references with the row-2 cell of that field, using only
                    ' fields with the same extension as the current one. Keys containing "|" are
                    ' matched whole, others by mnemonic, so [Cost] becomes the cell of column Cost
                    ' in row 2.
                    For Each champ In .FieldsNeedCalcul.Keys
                        Dim champMnemo As String = GetFieldMnemonic(champ)
                        If GetExtension(champ) = extension Then
                            Dim n As Integer = .FieldsNeedCalcul.IndexOfKey(champ)
                            If champ.Contains("|") Then
                                resultat = resultat.Replace("[" & champ & "]", Common.GetColumnAsLetters(n) & "2")
                            Else
                                resultat = resultat.Replace("[" & champMnemo & "]", Common.GetColumnAsLetters(n) & "2")
                            End If
                        End If
                    Next
                    ' The formula body, without its leading "=", becomes the argument of the
                    ' custom FnTaskInGantt function.
                    If Col.ColumnId = "TaskInGantt" Then
                        resultat = "=FnTaskInGantt(" & resultat.Substring(1) & ")"
                    End If
                    ' Records that this mnemonic is calculated by formula.
                    If Not .FieldsCalculDependent.ContainsKey(fieldMnemo) Then
                        .FieldsCalculDependent.Add(fieldMnemo, Nothing)
                    End If
                    Try
                        ' An empty formula "=" would not parse, so it becomes =0.
                        If resultat = "=" Then resultat = "=0"

                        .CalculationValues1.SetFormula(1, fieldMap.Position, resultat)
                        ' In CollapsedGroups mode, workbook 1 wraps a Quantity formula so that a
                        ' zero result becomes 1: IF(x=0, 1, x).
                        If fieldMap.ColumnID = "Quantity" AndAlso mode = CalcMode.CollapsedGroups Then
                            Dim NewReult As String
                            NewReult = "=IF(" & resultat.TrimStart("="c) & "=0, 1, " & resultat.TrimStart("="c) & ")"
                            .CalculationValues1.SetFormula(1, fieldMap.Position, NewReult)
                        End If
                        .CalculationValues2.SetFormula(1, fieldMap.Position, resultat)
                        ' Copying the row-2 formula down to row MaxViews+1 lets relative
                        ' references shift by row, so each row of sheet 2 computes one data row.
                        .CalculationWorksheet2.Cells(1, fieldMap.Position).Copy _
                         (.CalculationWorksheet2.Cells(2, fieldMap.Position, MaxViews, fieldMap.Position), _
                          PasteType.Formulas,
                          PasteOperation.None, False, False)

                    Catch ex As Exception
                        ' A message is shown only in AllReports mode, or in CollapsedGroups mode
                        ' for a group formula; other modes fail silently.
                        If mode = CalcMode.AllReports Then
                            Common.MyMsgBoxForAPI(String.Format(My.Resources.FormulaInvalidWill, ResultAlgebric, Col.ShownName("")), MsgBoxStyle.Critical, My.Resources.InvalidFormula, Nothing)
                        ElseIf mode = CalcMode.CollapsedGroups And Col.SumGroupsKind = 3 Then
                            Common.MyMsgBoxForAPI(String.Format(My.Resources.FormulaWhenGrouped, ResultAlgebric, Col.ShownName("")), MsgBoxStyle.Critical, My.Resources.InvalidFormula, Nothing)
                        End If
                        ' A formula that fails to parse becomes =NA() in both workbooks and down
                        ' the whole column of sheet 2, so every affected row shows the error.
                        .CalculationValues1.SetFormula(1, fieldMap.Position, "=NA()")
                        .CalculationValues2.SetFormula(1, fieldMap.Position, "=NA()")
                        .CalculationWorksheet2.Cells(1, fieldMap.Position).Copy _
                         (.CalculationWorksheet2.Cells(2, fieldMap.Position, MaxViews, fieldMap.Position), _
                          PasteType.Formulas,
                          PasteOperation.None, False, False)
                    End Try

                    ' Global variable names are matched case-insensitively against the uppercased
                    ' formula.
                    resultat = resultat.ToUpper
                    If (resultat.Contains("GLV_") OrElse resultat.Contains("PMP_") OrElse resultat.Contains("MGT_") OrElse resultat.Contains("SYS_")) Then
                        For Each aRow As DataRow In GlobalVars.Rows
                            If resultat.Contains(aRow("VarName").toupper) Then
                                ' Each global variable used is defined as =NA() in both workbooks,
                                ' so formulas parse now; its value is filled in after the loop.
                                .CalculationWorkbook1.Names.Add(aRow("Varname"), "=NA()")
                                .CalculationWorkbook2.Names.Add(aRow("Varname"), "=NA()")
                                .IsUsingGlobalVars = True
                            End If
                        Next
                    End If

                End If

            Next

            ' Global variable values are loaded only when some formula refers to them.
            If .IsUsingGlobalVars Then
                FillWorkBookWithGlobalVariables(.CalculationWorkbook1)
                FillWorkBookWithGlobalVariables(.CalculationWorkbook2)
            End If

            ' The shared SellingPrices layout also shares the finished SELECT texts and data
            ' adapters of RowQueriesForAll.
            If DatabaseOfEstimate And mode = CalcMode.SellingPrices Then
                .TheQuery = RowQueriesForAll.TheQuery
                .daCalcRowsMinutes = RowQueriesForAll.daCalcRowsMinutes
            ElseIf .Views IsNot Nothing Then
                For x As Integer = 0 To .Views.Count - 1
                    ' Views that gained no columns get no adapter, so their slot in
                    ' daCalcRowsMinutes stays Nothing.
                    If .TheQuery(x) = "" Then Continue For
                    ' Views after the first always start with RowID and the two progress position
                    ' columns; CollapsedGroups adds task, line and group header columns.
                    If x > 0 Then
                        Select Case mode
                            Case CalcMode.CollapsedGroups 'SELECT ... FROM ...
                                .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber, TaskIndex, LineNumber, IsGroupHeader" & .TheQuery(x) & " FROM " & .Views(x).ViewName
                            Case Else
                                .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber" & .TheQuery(x) & " FROM " & .Views(x).ViewName
                        End Select
                    Else 'x = 0
                        ' The first view carries the row-level columns, chosen by mode: set depth
                        ' and visibility for collapsed sets, group headers for collapsed groups,
                        ' and error flags for both.
                        Select Case mode
                            Case CalcMode.CollapsedSets 'SELECT ... FROM ...
                                .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber, TaskIndex, LineNumber, SetDepth, SetVisibility, DataIsWrong, SellingDataIsWrong" & .TheQuery(x) & " FROM " & .Views(x).ViewName
                            Case CalcMode.CollapsedGroups 'SELECT ... FROM ...
                                .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber, TaskIndex, LineNumber, IsGroupHeader, DataIsWrong, SellingDataIsWrong" & .TheQuery(x) & " FROM " & .Views(x).ViewName
                            Case CalcMode.AllReports, CalcMode.Reports, CalcMode.All, CalcMode.Costs, CalcMode.SellingPrices
                                ' The database estimate also reads the internal article reference,
                                ' set depth, quantity per unit and the optional throughput and
                                ' quantity factor columns that were added to the view above.
                                If DatabaseOfEstimate Then
                                    Dim moreFields As String = ""
                                    If mustHandleThroughPut Then moreFields &= ", THROUGHPUT_PACE"
                                    If mustHandleQuantityFactor Then moreFields &= ", QUANTITY_FACTOR"
                                    If mustHandleLocalThroughput Then moreFields &= ", LOCAL_THROUGHPUT"
                                    .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber, ReferenceToInternalArticle, SetDepth, QuantityPerUnit" & moreFields & .TheQuery(x) & " FROM " & .Views(x).ViewName
                                Else
                                    .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber" & .TheQuery(x) & " FROM " & .Views(x).ViewName
                                End If
                            Case Else 'SELECT ...FROM ...
                                .TheQuery(x) = "SELECT RowID, BoQProgressPosOnScreen, ProgressLineNumber" & .TheQuery(x) & " FROM " & .Views(x).ViewName
                        End Select
                    End If
                    ' Each adapter runs its SELECT against the estimate connection.
                    .daCalcRowsMinutes(x) = New SQLite.SQLiteDataAdapter(.TheQuery(x), EstimateConnection)
                    ' With AcceptChangesDuringUpdate off, rows keep their changed state after an
                    ' Update instead of having AcceptChanges called on them.
                    .daCalcRowsMinutes(x).AcceptChangesDuringUpdate = False
                Next
            End If
            ' The Minutes update command is built only when some field targets the Minutes table;
            ' MT, WF and PL get one command per SetOfFields.
            If .MinutesQuery <> "" Then .MinutesUpdCmd = CalcInitCreateCmd(.MinutesQuery, "Minutes", .FieldsNeedCalcul, "")
            .MinutesMTUpdCmd = New Dictionary(Of String, SQLite.SQLiteCommand)
            For Each unChamp In .MinutesMTQuery.Keys
                .MinutesMTUpdCmd.Add(unChamp, CalcInitCreateCmd(.MinutesMTQuery(unChamp), "DataMinutesMT", .FieldsNeedCalcul, unChamp))
            Next
            .MinutesWFUpdCmd = New Dictionary(Of String, SQLite.SQLiteCommand)
            For Each unChamp In .MinutesWFQuery.Keys
                .MinutesWFUpdCmd.Add(unChamp, CalcInitCreateCmd(.MinutesWFQuery(unChamp), "DataMinutesWF", .FieldsNeedCalcul, unChamp))
            Next
            .MinutesPLUpdCmd = New Dictionary(Of String, SQLite.SQLiteCommand)
            For Each unChamp In .MinutesPLQuery.Keys
                .MinutesPLUpdCmd.Add(unChamp, CalcInitCreateCmd(.MinutesPLQuery(unChamp), "DataMinutesPL", .FieldsNeedCalcul, unChamp))
            Next
            ' Detail and extended table commands are always built, over their fixed value columns.
            .MinutesPDUpdCmd = CalcInitCreateCmd("Value", "DataMinutesPLDetail", .FieldsNeedCalcul, "")
            .MinutesXTUpdNCmd = CalcInitCreateCmd("NumericValues", "DataMinutesExtended", .FieldsNeedCalcul, "")
            .MinutesXTUpdTCmd = CalcInitCreateCmd("TextValue", "DataMinutesExtended", .FieldsNeedCalcul, "")
        End With
' Target of the early exits above.
Terminai:
    End Sub

#End Region 'Private Methods


End Class 'Estimate
End Namespace

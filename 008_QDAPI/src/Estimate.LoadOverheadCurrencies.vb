' Fills the per-currency summary blocks of a worksheet with totals read from the estimate's SQLite
' tables, for either cost or selling figures. LoadCurrencies decides which sheet columns to fill
' and which SQL aggregate feeds each one. That is either a single total column (5 for cost, 8 for
' selling) or every recognised column of the sheet. It then builds up to eight grouped queries
' whose select lists are left as a {0} placeholder, zeroes the target cells, and hands the queries
' to LoadCurrenciesPart for block 0, for block 1 when Hat is set, and for block 2.
' LoadCurrenciesPart fills the placeholder, adds each currency's sums onto the matching sheet row,
' and folds unmatched currencies into the estimate-currency row while recording them in
' MissingList. GetFieldsPartOf builds the quoted IN lists, and SetNumberInSheet writes every
' result.
Imports System.Data.SQLite
Imports SpreadsheetGear.Advanced.Cells
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports Qdv.CommonApi
Imports Qdv.UserApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Must be copied in other part of Estimate (Selling)"

#End Region

    ''' <summary>
    ''' Returns the ColumnId or SetOfFields values of the VarColsMinutes entries that count toward
    ''' the requested price part, quoted and comma-joined for a SQL IN list. With Selling True only
    ''' Extended, Material and Workforce have a branch, so TimeFrameM and TimeFrameW give an empty
    ''' string. Material, workforce and time-frame entries are de-duplicated by SetOfFields, but
    ''' extended ColumnIds are not checked for repeats.
    ''' </summary>
    Private Function GetFieldsPartOf(Selling As Boolean, FieldsArePartOf As FieldsPartOf) As String
        Dim Listpart As New List(Of String)
        For Each item In VarColsMinutes.Values
            If Selling Then
                Select Case FieldsArePartOf
                    Case FieldsPartOf.Extended
                        ' Selling extended fields require the flag value 3, while every other
                        ' branch requires 1. ListBox columns are handled exactly like extended
                        ' ones.
                        If item.IsPartOfSellingPricePerUnit = 3 AndAlso
                            (item.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Or
                            item.FromWhichTable = FromWhichTableEnum.ListBox) Then
                            Listpart.Add(item.ColumnId)
                        End If
                    Case FieldsPartOf.Material
                        If item.IsPartOfSellingPricePerUnit = 1 AndAlso
                            item.FromWhichTable = FromWhichTableEnum.DataMinutesMT AndAlso
                            Not Listpart.Contains(item.SetOfFields) Then
                            Listpart.Add(item.SetOfFields)
                        End If
                    Case FieldsPartOf.Workforce
                        If item.IsPartOfSellingPricePerUnit = 1 AndAlso
                            item.FromWhichTable = FromWhichTableEnum.DataMinutesWF AndAlso
                            Not Listpart.Contains(item.SetOfFields) Then
                            Listpart.Add(item.SetOfFields)
                        End If
                End Select
            Else
                Select Case FieldsArePartOf
                    Case FieldsPartOf.Extended
                        If item.IsPartOfCostPerUnit = 1 AndAlso
                            (item.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Or
                            item.FromWhichTable = FromWhichTableEnum.ListBox) Then
                            Listpart.Add(item.ColumnId)
                        End If
                    Case FieldsPartOf.Material
                        If item.IsPartOfCostPerUnit = 1 AndAlso
                            item.FromWhichTable = FromWhichTableEnum.DataMinutesMT AndAlso
                            Not Listpart.Contains(item.SetOfFields) Then
                            Listpart.Add(item.SetOfFields)
                        End If
                    Case FieldsPartOf.Workforce
                        If item.IsPartOfCostPerUnit = 1 AndAlso
                            item.FromWhichTable = FromWhichTableEnum.DataMinutesWF AndAlso
                            Not Listpart.Contains(item.SetOfFields) Then
                            Listpart.Add(item.SetOfFields)
                        End If
                    ' Time-frame fields are split by the data type of their set of fields: money
                    ' types go to TimeFrameM and all others to TimeFrameW, matching the two
                    ' time-frame queries built in LoadCurrencies.
                    Case FieldsPartOf.TimeFrameM
                        If item.IsPartOfCostPerUnit = 1 AndAlso
                            item.FromWhichTable = FromWhichTableEnum.DataMinutesPL AndAlso
                            GetSetOfFieldInfo(item.SetOfFields).DataType = SOF_Info.QField_Type.Money AndAlso
                            Not Listpart.Contains(item.SetOfFields) Then
                            Listpart.Add(item.SetOfFields)
                        End If
                    Case FieldsPartOf.TimeFrameW
                        If item.IsPartOfCostPerUnit = 1 AndAlso
                            item.FromWhichTable = FromWhichTableEnum.DataMinutesPL AndAlso
                            GetSetOfFieldInfo(item.SetOfFields).DataType <> SOF_Info.QField_Type.Money AndAlso
                            Not Listpart.Contains(item.SetOfFields) Then
                            Listpart.Add(item.SetOfFields)
                        End If
                End Select
            End If
        Next
        ' Example: entries A and B give ", 'A', 'B'", and Trim(",") drops only the leading comma,
        ' leaving " 'A', 'B'". With no matching entries the result is an empty string.
        Dim Final As String = ""
        For Each item2 In Listpart
            Final = Final & ", '" & item2 & "'"
        Next
        Final = Final.Trim(",")
        Return Final
    End Function
    ''' <summary>
    ''' Writes a number, but a magnitude above 1.0E+40 becomes an =NA() formula instead. Callers
    ''' read the existing cell with a 1.0E+70 fallback, so if that fallback is returned the sum
    ''' exceeds the limit and the cell shows #N/A rather than a huge number.
    ''' </summary>
    Private Sub SetNumberInSheet(ByVal Values As IValues, ByVal row As Integer, ByVal column As Integer, ByVal value As Double)

        If value > 1.0E+40 OrElse value < -1.0E+40 Then
            Values.SetFormula(row, column, "=NA()")
        Else
            Values.SetNumber(row, column, value)
        End If
    End Sub
    ''' <summary>
    ''' Fills the cost totals (Selling False) or the selling totals (Selling True) per currency.
    ''' With UserCols False, a single total column is filled from the fields flagged as part of the
    ''' unit price. With UserCols True, each recognised column of the sheet is filled from its own
    ''' set of fields. MissingList receives, per query slot, the currencies that found no row in the
    ''' sheet.
    ''' </summary>
    Private Sub LoadCurrencies(worksheet As SpreadsheetGear.IWorksheet, Selling As Boolean,
                               UserCols As Boolean, MissingList As Dictionary(Of String, List(Of String)))
        Initialize(False)
        Dim Nbmultipl As String = ""
        Dim Nbmultiplnum As String = ""
        ' The quantity multiplier depends on the database kind. With DatabaseOfEstimate, lines
        ' whose TaskIndex is the all-Y value use QuantityInBase: for QuantityInBase 10 and
        ' Quantity 4, Nbmultipl is 2.5 and Nbmultiplnum is 10. For another line with
        ' BoQInternalQuantity 3 and Quantity 4 they are 3 and 12. Nbmultiplnum is always the
        ' multiplier times Quantity.
        If DatabaseOfEstimate Then
            Nbmultipl = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase/Quantity ELSE BoQInternalQuantity END"
            Nbmultiplnum = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase ELSE BoQInternalQuantity * Quantity END"
        Else
            Nbmultipl = "BoQInternalQuantity"
            Nbmultiplnum = "BoQInternalQuantity * Quantity"
        End If
        Dim values As IValues = worksheet
        Dim FieldsCurrencyMT As New SortedList(Of Integer, String)
        Dim FieldsCurrencyWF As New SortedList(Of Integer, String)
        Dim FieldsCurrencyPL As New SortedList(Of Integer, String)
        Dim FieldsCurrencyTimeFrameW As New SortedList(Of Integer, String)
        Dim FieldsCurrencyExt As New SortedList(Of Integer, String)
        Dim FieldsCurrencyWithOptionsMT As New SortedList(Of Integer, String)
        Dim FieldsCurrecyWihtOptionsWF As New SortedList(Of Integer, String)
        Dim FieldsCurrencyInt As New SortedList(Of Integer, String)
        Dim Columnstofill As New List(Of Integer)
        Dim CriteriaMT As String = ""
        Dim CriteriaWF As String = ""
        Dim CriteriaMinutesOptions As String = ""
        Dim CriteriaMTOptions As String = ""
        Dim CriteriaWFOptions As String = ""
        ' The estimate's own currency is read from row 2, column 5. It labels the single row of
        ' the extended query, and its sheet row receives the sums of currencies that have no row
        ' of their own.
        Dim currencyOfEstimate As String = GetTextFromCell(values, 2, 5, "")
        Dim CriteriaUserListItemExt As String = ""
        Dim CriteriaUserListItemMT As String = ""
        Dim CriteriaUserListItemWF As String = ""
        Dim CriteriaUserListItemPL As String = ""
        Dim CriteriaTFrameM As String = ""
        Dim CriteriaTFrameW As String = ""

        ' Without user columns, each query is limited to the fields that GetFieldsPartOf reports
        ' for this pass. The time-frame limits are built only when TimeFrameUsed is set, because
        ' the time-frame queries run only then.
        If Not UserCols Then
            CriteriaUserListItemExt = " AND d.ColumnID IN (" & GetFieldsPartOf(Selling, FieldsPartOf.Extended) & ")"
            CriteriaUserListItemMT = " AND d.SetOfFields IN (" & GetFieldsPartOf(Selling, FieldsPartOf.Material) & ")"
            CriteriaUserListItemWF = " AND d.SetOfFields IN (" & GetFieldsPartOf(Selling, FieldsPartOf.Workforce) & ")"
            If TimeFrameUsed Then
                CriteriaTFrameM = " AND d.SetOfFields IN (" & GetFieldsPartOf(Selling, FieldsPartOf.TimeFrameM) & ")"
                CriteriaTFrameW = " AND d.SetOfFields IN (" & GetFieldsPartOf(Selling, FieldsPartOf.TimeFrameW) & ")"
            End If
        End If
        ' In the selling pass, material and workforce lines are split by forced price. Lines with
        ' no forced price at minute or detail level are summed in their own currency. A
        ' minute-level forced price goes to the Minutes query in CurrencyOfForcedPrice, and a
        ' detail-level one goes to the options queries in the forced-price currency. The cost pass
        ' applies no such filter.
        If Selling Then
            CriteriaMT = " AND m.TakeForcedSellingPrice = 0 AND d.TakeForcedSellingPriceMT = 0"
            CriteriaWF = " AND m.TakeForcedSellingPrice = 0 AND d.TakeForcedSellingPriceWF = 0"
            CriteriaMinutesOptions = " AND m.TakeForcedSellingPrice = 1"
            CriteriaMTOptions = " AND m.TakeForcedSellingPrice = 0 AND d.TakeForcedSellingPriceMT = 1"
            CriteriaWFOptions = " AND m.TakeForcedSellingPrice = 0 AND d.TakeForcedSellingPriceWF = 1"

        End If
        ' Each query keeps {0} as the placeholder for the select list that LoadCurrenciesPart
        ' fills, and groups by currency so that one row comes back per currency. All queries keep
        ' only lines with linenumber above zero in the current progress statement and an empty
        ' ReferenceToInternalArticle, and they exclude the all-Z TaskIndex. The Hat pass rewrites
        ' that exclusion.
        Dim CurrencyMT As String = "SELECT CurrencyMT AS Currency, {0} FROM DataMinutesMT d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
        " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent" &
        " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & CriteriaMT & CriteriaUserListItemMT &
        " GROUP BY CurrencyMT"
        Dim CurrencyPL As String = "SELECT CurrencyPL AS Currency, {0} FROM DataMinutesPL d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
        " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent" &
        " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & CriteriaTFrameM &
        " GROUP BY CurrencyPL"
        ' The left join to Workforce matches on TimeKindId and SetOfFields, so detail lines
        ' without a workforce match are still counted.
        Dim CurrencyWF As String = "SELECT CurrencyWF AS Currency, {0} FROM DataMinutesWF d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
        " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent LEFT JOIN Workforce w on d.TimeKindId = w.TimeKindId AND d.SetOfFields = w.SetOfFields" &
        " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & CriteriaWF & CriteriaUserListItemWF &
        " GROUP BY CurrencyWF"
        ' Non-money time-frame lines join Workforce on PlannerKindID and are grouped by the
        ' workforce currency. Money lines in CurrencyPL are grouped by their own currency column
        ' instead.
        Dim CurrencyTimeFrameW As String = "SELECT CurrencyWF AS Currency, {0} FROM DataMinutesPL d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
        " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent LEFT JOIN Workforce w on d.PlannerKindID = w.TimeKindId AND d.SetOfFields = w.SetOfFields" &
        " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & CriteriaTFrameW &
        " GROUP BY CurrencyWF"
        ' Extended values have no currency column, so the estimate currency is written as a
        ' literal, with single quotes doubled to keep the SQL string valid. Because there is no
        ' GROUP BY, the aggregate yields exactly one row.
        Dim CurrencyExt As String = "SELECT '" & Replace(currencyOfEstimate, "'", "''") & "' AS Currency, {0} FROM DataMinutesExtended d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
        " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent" &
        " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & If(Selling, " AND m.TakeForcedSellingPrice = 0 ", "") & CriteriaUserListItemExt
        Dim CurrencyMTWithOptions As String = ""
        Dim CurrencyWFWithOptions As String = ""
        Dim CurrencyPLWithOptions As String = ""
        ' The three forced-price queries are built only in the selling pass. In the cost pass they
        ' stay empty strings, and LoadCurrenciesPart skips them.
        If Selling Then
            CurrencyPLWithOptions = "SELECT CurrencyOfForcedPrice AS Currency, {0} FROM Minutes m" &
            " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent" &
            " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
            " AND m.ProgressStatementItBelongs = " & ProgressStatement &
            " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & CriteriaMinutesOptions &
            " GROUP BY CurrencyOfForcedPrice"
            CurrencyMTWithOptions = "SELECT CurrencyOfForcedPriceMT AS Currency, {0} FROM DataMinutesMT d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
            " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent" &
            " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
            " AND m.ProgressStatementItBelongs = " & ProgressStatement &
            " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & CriteriaMTOptions & CriteriaUserListItemMT &
            " GROUP BY CurrencyOfForcedPriceMT"
            CurrencyWFWithOptions = "SELECT CurrencyOfForcedPriceWF AS Currency, {0} FROM DataMinutesWF d INNER JOIN Minutes m ON d.IDInMinutes = m.RowID" &
            " INNER JOIN Boq b ON m.TaskIndex = b.BoQLinkedToParent LEFT JOIN Workforce w on d.TimeKindId = w.TimeKindId AND d.SetOfFields = w.SetOfFields" &
            " WHERE linenumber > 0 AND b.ProgressStatementItBelongs = " & ProgressStatement &
            " AND m.ProgressStatementItBelongs = " & ProgressStatement &
            " AND ReferenceToInternalArticle = '' AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" &
            CriteriaWFOptions & CriteriaUserListItemWF &
            " GROUP BY CurrencyOfForcedPriceWF"
        End If
        'In fact I treat the first "fantom" row as user column
        If Not UserCols Then
            ' The single total column is 8 for selling and 5 for cost. In the selling pass the
            ' time-frame field lists stay empty, so slots 6 and 7 run no query even when
            ' TimeFrameUsed is set.
            If Selling Then
                FieldsCurrencyMT.Add(8, "SUM(" & Nbmultipl & "*TotalSellingPriceMT)")
                FieldsCurrencyWF.Add(8, "SUM(" & Nbmultipl & "*TotalSellingPriceWF)")
                FieldsCurrencyInt.Add(8, "SUM(" & Nbmultiplnum & "*NumericValues)")
                FieldsCurrencyExt.Add(8, "SUM(" & Nbmultipl & "*LineSellingTotalPrice)")
                FieldsCurrencyWithOptionsMT.Add(8, "SUM(" & Nbmultipl & "*TotalSellingPriceMT)")
                FieldsCurrecyWihtOptionsWF.Add(8, "SUM(" & Nbmultipl & "*TotalSellingPriceWF)")


                Columnstofill.Add(8)
            Else
                FieldsCurrencyMT.Add(5, "SUM(" & Nbmultipl & "*TotalMaterial)")
                FieldsCurrencyWF.Add(5, "SUM(" & Nbmultipl & "*TotalCostForTime)")
                FieldsCurrencyPL.Add(5, "SUM(" & Nbmultipl & "*TotalCostPL)")
                FieldsCurrencyTimeFrameW.Add(5, "SUM(" & Nbmultipl & "*TotalCostPL)")
                FieldsCurrencyInt.Add(5, "SUM(" & Nbmultiplnum & "*NumericValues)")

                Columnstofill.Add(5)
            End If
        End If
        Dim nbrows = GetNbOfRows(worksheet)
        Dim lastColumn As Integer = GetLastColumn(worksheet)
        ' Each sheet column qualifies when its row 7 holds a key of VarColsMinutes and its kind is
        ' not one of the four excluded kinds. Its HardColumnName then maps it to one query and one
        ' aggregate.
        If UserCols Then
            For I = 1 To lastColumn
                Dim Ktype As SortOfColumn = GetColumnKind(worksheet, I)
                If Not worksheet.Cells(7, I).Text = "" AndAlso
                    Not Ktype = SortOfColumn.FreeColumnWhichReturnsCostFactor AndAlso
                    Not Ktype = SortOfColumn.FreeColumnWhichReturnsSellingFactor AndAlso
                    Not Ktype = SortOfColumn.SlaveList AndAlso
                    Not Ktype = SortOfColumn.UserColumn Then
                    Dim SetofFields As String = worksheet.Cells(7, I).Text
                    If VarColsMinutes.ContainsKey(SetofFields) Then
                        Dim column As ColumnDefiner = VarColsMinutes.Item(SetofFields)


                        Dim formulaWFindex = "SUM(" & Nbmultipl & " * {0})"
                        ' The CASE filter lets one grouped query feed several columns. Take column
                        ' 12 with set of fields X and HardColumnName TotalMaterial, with
                        ' DatabaseOfEstimate False: the cost pass adds "SUM(CASE WHEN
                        ' d.SetOfFields = 'X' THEN BoQInternalQuantity * TotalMaterial ELSE 0.0
                        ' END) AS Col12" to the material query. Extended columns match by ColumnID
                        ' and use Nbmultiplnum.
                        Dim formulaMT = "SUM(CASE WHEN d.SetOfFields = '" & column.SetOfFields & "' THEN " & Nbmultipl & " * {0} ELSE 0.0 END)"
                        Dim formulaWF = "SUM(CASE WHEN d.SetOfFields = '" & column.SetOfFields & "' THEN " & Nbmultipl & " * {0} ELSE 0.0 END)"
                        Dim formulaPL = "SUM(CASE WHEN d.SetOfFields = '" & column.SetOfFields & "' THEN " & Nbmultipl & " * {0} ELSE 0.0 END)"
                        Dim formulaExt = "SUM(CASE WHEN d.ColumnID = '" & column.ColumnId & "' THEN " & Nbmultiplnum & " * {0} ELSE 0.0 END)"
                        Dim name = worksheet.Cells(8, I).Text

                        If Not name = "" Then
                            Dim list = worksheet.Cells(9, I).Text
                            list = "'" & list.Replace(",", "','") & "'"
                            Dim formulaItemList = "SUM(" & "BoQInternalQuantity" & " * CASE WHEN " & name & " IN (" & list & ") THEN {0} ELSE 0.0 END)"
                        End If

                        Select Case column.HardColumnName
                            Case "TotalMaterial"
                                If Not Selling Then
                                    FieldsCurrencyMT.Add(I, String.Format(formulaMT, "TotalMaterial"))
                                    Columnstofill.Add(I)
                                End If
                            ' Money time-frame columns go to slot 6 and all others to slot 7. Both
                            ' queries run only when TimeFrameUsed is set; otherwise the column is
                            ' only zeroed.
                            Case "TotalCostPL"
                                If Not Selling Then
                                    If GetSetOfFieldInfo(column.SetOfFields).DataType = SOF_Info.QField_Type.Money Then
                                        FieldsCurrencyPL.Add(I, String.Format(formulaPL, "TotalCostPL"))
                                    Else
                                        FieldsCurrencyTimeFrameW.Add(I, String.Format(formulaPL, "TotalCostPL"))
                                    End If
                                    Columnstofill.Add(I)
                                End If
                            ' In the selling pass, material and workforce columns feed both the
                            ' normal query and the detail-level forced-price query, and both sums
                            ' add into the same sheet column.
                            Case "TotalSellingPriceMT"
                                If Selling Then
                                    FieldsCurrencyMT.Add(I, String.Format(formulaMT, "TotalSellingPriceMT"))
                                    FieldsCurrencyWithOptionsMT.Add(I, String.Format(formulaMT, "TotalSellingPriceMT"))
                                    Columnstofill.Add(I)
                                End If
                            Case "TotalCostForTime"
                                If Not Selling Then
                                    FieldsCurrencyWF.Add(I, String.Format(formulaWF, "TotalCostForTime"))
                                    Columnstofill.Add(I)
                                End If
                            Case "TotalSellingPriceWF"
                                If Selling Then
                                    FieldsCurrencyWF.Add(I, String.Format(formulaWF, "TotalSellingPriceWF"))
                                    FieldsCurrecyWihtOptionsWF.Add(I, String.Format(formulaWF, "TotalSellingPriceWF"))
                                    Columnstofill.Add(I)
                                End If
                            Case "TotalTime"
                                If Not Selling Then
                                    FieldsCurrencyWF.Add(I, String.Format(formulaWF, "TotalTime"))
                                    Columnstofill.Add(I)
                                End If
                            ' Extended and list columns are filled in exactly one pass: the
                            ' selling pass when their ColumnId is in FieldsCalculDependent,
                            ' otherwise the cost pass.
                            Case Else
                                If column.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Or
                                    column.FromWhichTable = FromWhichTableEnum.ListBox Then
                                    If RowQueriesForSellingPrices.FieldsCalculDependent.ContainsKey(column.ColumnId) Then
                                        If Selling Then
                                            FieldsCurrencyInt.Add(I, String.Format(formulaExt, "NumericValues"))

                                            Columnstofill.Add(I)
                                        End If
                                    Else
                                        If Not Selling Then
                                            FieldsCurrencyInt.Add(I, String.Format(formulaExt, "NumericValues"))

                                            Columnstofill.Add(I)
                                        End If
                                    End If
                                End If

                        End Select
                    End If

                End If


            Next
        End If
        Dim AllMissing As String = ""
        ' Block J starts at row 11 + (nbrows + 3) * J; for nbrows 4, the blocks cover rows 11-14,
        ' 18-21 and 25-28. Every target cell is set to zero first because LoadCurrenciesPart adds
        ' onto the existing values, so repeated loads would otherwise accumulate. Block 1 is
        ' zeroed even when Hat is not set.
        For J = 0 To 2
            Dim rowinsheet As Integer = 11 + (nbrows + 3) * J
            For I = rowinsheet To rowinsheet + nbrows - 1
                For Each column In Columnstofill
                    values.SetNumber(I, column, 0.0)
                    If Not Selling And J = 0 Then
                        Dim CurrencyOfCurrentrow = GetTextFromCell(values, I, 0, "").ToUpper.Trim
                        If Not CurrencyOfCurrentrow = "" Then AllMissing = AllMissing & ListSeparator & CurrencyOfCurrentrow

                    End If
                Next
            Next
        Next
        ' Slot order matters, because LoadCurrenciesPart reports missing currencies only for slots
        ' above 1. Each slot pairs a query with the field list whose keys become the Col aliases.
        ' Slot 0 pairs the extended query with FieldsCurrencyInt, and slot 3, the minute-level
        ' forced-price query, pairs with FieldsCurrencyExt.
        Dim queriesList(7) As LoadCurrencyStruc
        queriesList(0).query = CurrencyExt
        queriesList(1).query = CurrencyMT
        queriesList(2).query = CurrencyWF
        queriesList(3).query = CurrencyPLWithOptions
        queriesList(4).query = CurrencyMTWithOptions
        queriesList(5).query = CurrencyWFWithOptions
        queriesList(0).fields = FieldsCurrencyInt
        queriesList(1).fields = FieldsCurrencyMT
        queriesList(2).fields = FieldsCurrencyWF
        queriesList(3).fields = FieldsCurrencyExt
        queriesList(4).fields = FieldsCurrencyWithOptionsMT
        queriesList(5).fields = FieldsCurrecyWihtOptionsWF
        ' Slots 6 and 7 stay empty unless TimeFrameUsed is set. Slot 7 reads the time-frame
        ' fields that are not money.
        If TimeFrameUsed Then
            queriesList(6).query = CurrencyPL
            queriesList(7).query = CurrencyTimeFrameW
            queriesList(6).fields = FieldsCurrencyPL
            queriesList(7).fields = FieldsCurrencyTimeFrameW
        End If
        ' Block 0 runs the queries unchanged. LoadCurrenciesPart swaps the quantity columns itself
        ' for blocks 1 and 2.
        LoadCurrenciesPart(queriesList, 0, values, lastColumn, nbrows, currencyOfEstimate, MissingList)
        If Hat Then
            ' LoadCurrencyStruc elements are assigned without New, so they are values, and the
            ' clone gives independent copies. The Hat rewrite below therefore leaves queriesList
            ' intact for block 2. The rewrite selects only the all-Z and all-Y TaskIndex lines
            ' instead of excluding the all-Z one.
            Dim queriesList2 = CType(queriesList.Clone, LoadCurrencyStruc())
            For J = 0 To UBound(queriesList2)
                If Not queriesList2(J).query Is Nothing Then
                    queriesList2(J).query = queriesList2(J).query.Replace("AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", "AND TaskIndex IN('ZZZZZZZZZZZZZZZZZZZZZZZZ','YYYYYYYYYYYYYYYYYYYYYYYY')")
                End If
            Next

            LoadCurrenciesPart(queriesList2, 1, values, lastColumn, nbrows, currencyOfEstimate, MissingList)
        End If
        LoadCurrenciesPart(queriesList, 2, values, lastColumn, nbrows, currencyOfEstimate, MissingList)
    End Sub
    ''' <summary>
    ''' Runs each non-empty query for one block and adds its per-currency sums to that block's rows;
    ''' parts 1 and 2 first rewrite the quantity columns by text replacement. rowsum gathers, per
    ''' sheet column, the values whose currency has no row in the block. At the end it is added to
    ''' the row of the default currency.
    ''' </summary>
    Private Sub LoadCurrenciesPart(queries() As LoadCurrencyStruc, Part As Integer, values As IValues, lastcolumn As Integer,
                                   nbrows As Integer, defaultcurrency As String, MissingList As Dictionary(Of String, List(Of String)))

        Dim DBReader As SQLiteDataReader
        Dim rowsum(lastcolumn) As Double
        Dim rowinsheet As Integer = 11 + (nbrows + 3) * Part
        Dim currency As String
        For I = 0 To UBound(queries)
            ' Comparing a String to Nothing with = also treats an empty string as Nothing. This
            ' skips both the unset slots 6 and 7 and the empty forced-price queries of the cost
            ' pass.
            If Not queries(I).query = Nothing Then
                Dim MissingThisOne As New List(Of String)
                Dim Query = queries(I).query
                Dim fields = queries(I).fields
                ' A slot with no fields runs no query, so its {0} placeholder is never sent to the
                ' database.
                If Not fields.Count = 0 Then
                    Dim listfields As String = ""
                    ' Each aggregate is aliased Col plus its sheet column; for example, key 5
                    ' gives "SUM(...) AS Col5". This alias is how each result is read back into
                    ' the same column. The leading comma is trimmed afterwards.
                    For Each Field In fields.Keys
                        listfields = listfields & "," & fields.Item(Field) & " AS Col" & Field
                    Next
                    listfields = listfields.Trim(",")
                    Query = String.Format(Query, listfields)
                    ' The replacement is textual over the whole query. Block 2 sums the extra
                    ' quantity that comes with options, and block 1 uses QuantityInBaseFromHat.
                    ' Nbmultiplnum is rewritten the same way because it is built from the same
                    ' column names.
                    If Part = 2 Then
                        Query = Query.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)")
                        Query = Query.Replace("QuantityInBase", "QuantityInBaseOfOptions")
                    ElseIf Part = 1 Then
                        Query = Query.Replace("QuantityInBase", "QuantityInBaseFromHat")
                    End If
                    DBReader = GetReader(Query)
                    While DBReader.Read()
                        Dim alreadydone As Boolean = False
                        currency = ""
                        If Not IsDBNull(DBReader("Currency")) Then
                            currency = DBReader("Currency")
                            ' The database currency is compared as read against the upper-cased,
                            ' trimmed sheet text, and only the first matching row in the block
                            ' receives the sums. A blank currency cell is skipped except at row
                            ' 11, where it can only match an empty currency value.
                            For J As Integer = rowinsheet To rowinsheet + nbrows - 1
                                Dim currencyincurrentrow = GetTextFromCell(values, J, 0, "").ToUpper.Trim
                                If currencyincurrentrow = "" And J > 11 Then
                                ElseIf currency = currencyincurrentrow Then
                                    For Each column In fields.Keys
                                        SetNumberInSheet(values, J, column,
                                        GetNumberFromCell(values, J, column, 1.0E+70) + ReadDouble(DBReader, "Col" & column))

                                    Next
                                    alreadydone = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' Rows whose currency is null, or has no row in the block, end up here.
                        ' Each nonzero column value goes into rowsum, and the currency is recorded
                        ' once per such column, so it can appear more than once.
                        If Not alreadydone Then
                            For Each column In fields.Keys
                                If Not ReadDouble(DBReader, "Col" & column) = 0.0 Then
                                    rowsum(column) += ReadDouble(DBReader, "Col" & column)
                                    MissingThisOne.Add(currency)
                                End If

                            Next
                        End If


                    End While
                    DBReader.Close()
                    ' Only block 0 reports, and only for slots 2 to 7, under keys Currency2 to
                    ' Currency7. Dictionary.Add throws if the caller's MissingList already holds
                    ' that key.
                    If MissingThisOne.Count > 0 And I > 1 And Part = 0 Then
                        Dim KeyTostring = "Currency" & I
                        MissingList.Add(KeyTostring, MissingThisOne)
                    End If
                End If

            End If
        Next
        ' The unmatched sums go to the first row whose currency equals the default currency; if no
        ' row matches, they are not written. Zero totals are skipped, so those cells keep their
        ' current value.
        For I = rowinsheet To rowinsheet + nbrows - 1
            Dim currencyincurrentrow = GetTextFromCell(values, I, 0, "").ToUpper.Trim
            If Not currencyincurrentrow = "" Then
                If defaultcurrency.ToUpper.Trim = currencyincurrentrow Then
                    For J = 0 To UBound(rowsum)
                        If Not rowsum(J) = 0.0 Then
                            SetNumberInSheet(values, I, J, GetNumberFromCell(values, I, J, 1.0E+70) + rowsum(J))
                        End If
                    Next
                    Exit For
                End If

            End If

        Next
    End Sub

End Class
End Namespace

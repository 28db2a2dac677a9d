' Loads grouped totals from the estimate's SQLite database into overhead worksheets, writes named
' overhead cells back into global variables, and keeps outline levels and subtotal formulas on
' those sheets in step. LoadOverheadSheetPart is called once per part. For part 0 of a
' non-predefined kind it first rebuilds the row labels (kinds or Gantt tasks). Every part then
' matches query records to those labels and fills numeric columns, summing unmatched records into
' an "Other" row. Part blocks are stacked vertically, each nbrows + 3 rows tall, so the nbrows
' that part 0 returns ByRef fixes where later parts write. Gantt cell comments are saved by task
' key and column before rows are rewritten, then re-attached afterwards.
Imports System.Data.SQLite
Imports System.Data.OleDb
Imports System.Math
Imports SpreadsheetGear, SpreadsheetGear.Advanced.Cells
Imports NCalc
Imports CVIDLLs
Imports STDLLs
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports GemBox.Spreadsheet
Imports System.Data.Common
Imports EidClass
Imports LorsaTro.Common
Imports Qdv.UserApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Returns True when any numeric value written to the sheet is non-zero. nbrows is an output
    ''' for part 0 and an input for later parts. MissingKinds collects predefined kinds that the
    ''' query returned but the sheet has no row for.
    ''' </summary>
    Private Function LoadOverheadSheetPart(query As String, Part As Integer, KindId As String, PredefinedKinds As Boolean, ByRef nbrows As Integer, Values As IValues, worksheet As IWorksheet,
                    fields As SortedList(Of Integer, String), MissingKinds As List(Of String), UseGetDataTableMethod As Boolean) As Boolean
        Dim dicGanttComments As New Dictionary(Of String, String)
        Dim rowh As Integer
        ' Each part occupies nbrows + 3 rows below a base of 11. For example, nbrows = 10 and Part
        ' = 2 give 11 + 13 * 2 = 37, and a Gantt sheet adds 2 more, giving 39.
        Dim FirstDataRow As Integer = 11 + (nbrows + 3) * Part
        If (KindId = "KeyInGantt") Then
            FirstDataRow += 2
        End If
        ' The same block offset without the base is subtracted later to read labels that only part
        ' 0's block holds.
        Dim GanttOffset As Integer = (nbrows + 3) * Part
        Dim LastColumn As Integer = 0
        ' Only part 0 of a non-predefined kind rebuilds the label rows; later parts reuse the
        ' labels and the nbrows value it produced.
        If (Not PredefinedKinds And Part = 0) Then
            Dim sqlcom As New SQLiteCommand("", EstimateConnection)

            If (KindId = "KeyInGantt") Then
                ' The Gantt columns are read by index below: 0 text, 1 start, 2 end, 3 duration, 4
                ' key, 5 IsGroup, 6 outline level. Only tasks of the current progress statement
                ' with a non-negative duration are read, in Position order.
                sqlcom.CommandText = "Select Distinct TextInGantt,StartDate,EndDate,Duration,KeyInGantt,IsGroup,OutlineLevel From Gantt WHERE ProgressStatementItBelongs = " & ProgressStatement & _
                " AND Duration >= 0 Order by Position"
            Else
                ' KindId is a column name concatenated into the SQL. Grouping on UPPER makes case
                ' variants collapse into one row, so dr(0) is one original spelling and dr(1) the
                ' upper form that is later matched.
                sqlcom.CommandText = "Select " & KindId & ", UPPER(" & KindId & ") From Minutes WHERE linenumber > 0 AND " &
                    "ProgressStatementItBelongs = " & ProgressStatement & " AND ReferenceToInternalArticle = '' Group by UPPER(" &
                    KindId & ") Order by UPPER(" & KindId & ")"
            End If

            Dim adp As New SQLiteDataAdapter(sqlcom)
            Dim dt As New DataTable
            adp.Fill(dt)
            ' Existing Gantt comments are stored under the key in column 246 plus the column index
            ' (key "T12", column 5 gives "T125"), and their shapes are deleted so the rows can be
            ' rewritten. The same keys re-attach them at the end, wherever the task ends up.
            If (KindId = "KeyInGantt") Then
                Dim NbOfRows = GetNbOfRows(worksheet)
                LastColumn = GetLastColumn(worksheet)
                If (LastColumn >= 3) Then
                    For rowh = 13 To 13 + NbOfRows - 1
                        For colh = 3 To LastColumn
                            If (worksheet.Cells(rowh, colh).Comment IsNot Nothing) Then
                                If (worksheet.Cells(rowh, 246).Text <> "") Then
                                    Dim cmk As String = worksheet.Cells(rowh, 246).Text & colh
                                    ' For a repeated key and column, the first comment found is
                                    ' kept.
                                    If (Not dicGanttComments.ContainsKey(cmk)) Then
                                        dicGanttComments.Add(cmk, worksheet.Cells(rowh, colh).Comment.ToString)
                                    End If
                                End If
                                If (worksheet.Cells(rowh, colh).Comment.Shape IsNot Nothing) Then
                                    worksheet.Cells(rowh, colh).Comment.Shape.Delete()
                                End If
                            End If
                        Next
                    Next
                End If
            End If
            ' At least 3 rows are always reserved, even when the query returns nothing.
            nbrows = Max(3, dt.Rows.Count)
            If (nbrows > MaxNrOfRowsInOverhead) Then
                nbrows = 2501
                If (KindId = "KeyInGantt") Then
                    MyMsgBoxForAPI(String.Format(My.Resources.MaxNumberOfGanttTasks, MaxNrOfRowsInOverhead), MsgBoxStyle.Exclamation, My.Resources.WarningX, Nothing)
                End If
            End If
            ' Gantt sheets get one spare row at the end of the block. It is removed again near the
            ' end when no "Other" data needs it.
            If (nbrows < 2501 AndAlso KindId = "KeyInGantt") Then
                nbrows += 1
            End If
            ' The row count is applied before any value is written, because every block offset
            ' below depends on it.
            SetNbOfRows(worksheet, nbrows)
            If (KindId = "KeyInGantt") Then
                ' The sheet is unprotected with an empty password so outline levels, hidden state
                ' and colours can change. It is protected again after the label loop.
                worksheet.Unprotect("")
                worksheet.Outline.SummaryRow = SummaryRow.Above
                ' The three Gantt blocks (labels, start dates, end dates) sit one nbrows + 3
                ' stride apart. The start-date block is unhidden only when Hat is set.
                worksheet.Range(FirstDataRow, 0, FirstDataRow + nbrows, 0).EntireRow.Hidden = False 'gantt start labels
                If (Hat) Then
                    worksheet.Range(FirstDataRow + (nbrows + 3) * 1, 0, FirstDataRow + (nbrows + 3) * 1 + nbrows, 0).EntireRow.Hidden = False 'gantt start dates
                End If
                worksheet.Range(FirstDataRow + (nbrows + 3) * 2, 0, FirstDataRow + (nbrows + 3) * 2 + nbrows, 0).EntireRow.Hidden = False 'gantt end dates
            End If
            ' With three or fewer results, the three reserved rows are blanked first, so values
            ' from an earlier, larger load do not survive in rows the loop does not reach.
            If (dt.Rows().Count <= 3) Then
                For i = FirstDataRow To FirstDataRow + 2
                    Values.SetText(i, 0, "")
                    If (KindId = "KeyInGantt") Then
                        Values.SetNumber(i, 1, 0)
                        Values.SetNumber(i, 2, 0)
                        Values.SetText(i, 246, "")
                        Values.SetText(i, 247, "") 'MarkAsGroup
                        worksheet.Cells(i, 0).EntireRow.OutlineLevel = 1 'gantt start labels
                        worksheet.Cells(i + (nbrows + 3) * 1, 0).EntireRow.OutlineLevel = 1 'gantt start dates
                        worksheet.Cells(i + (nbrows + 3) * 2, 0).EntireRow.OutlineLevel = 1 'gantt end dates
                        worksheet.Cells(i, 0).EntireRow.Interior.Color = Colors.Transparent 'gantt start labels
                        worksheet.Cells(i + (nbrows + 3) * 1, 0).EntireRow.Interior.Color = Colors.Transparent 'gantt start dates
                        worksheet.Cells(i + (nbrows + 3) * 2, 0).EntireRow.Interior.Color = Colors.Transparent 'gantt end dates
                    End If
                Next
            End If
            Dim rowNumber As Integer = FirstDataRow
            Dim SetRangenames As Boolean = False
            For Each dr As DataRow In dt.Rows
                ' A label is rewritten only when it differs. Any change sets SetRangenames, which
                ' forces a workbook recalculation after the loop.
                If (dr(0).ToString() <> "") Then
                    If (Values.Item(rowNumber, 0) Is Nothing OrElse Values.Item(rowNumber, 0).Text <> dr(0).ToString()) Then
                        Values.SetText(rowNumber, 0, dr(0).ToString())
                        SetRangenames = True
                    End If

                    If (KindId = "KeyInGantt") Then
                        ' The Julian-day dates from the database are stored in the sheet as OLE
                        ' Automation date numbers.
                        Dim t1 As Date = DateTimeFromJulianDay(dr(1), 0)
                        Dim t2 As Date = DateTimeFromJulianDay(dr(2), 0)
                        Values.SetNumber(rowNumber, 1, t1.ToOADate)
                        Dim pr As Double
                        ' In compatibility mode the stored Duration is used. Otherwise it is end
                        ' minus start in days, so start day 10 and end day 13.5 give 3.5.
                        If (DisplayOptions.GetFlag(clDisplayOptions.FL.CompatibleWithVersion7_11)) Then
                            pr = dr(3)
                        Else
                            Dim pr1 = t2 - t1
                            pr = pr1.TotalDays
                        End If
                        Values.SetNumber(rowNumber, 2, pr)

                        Values.SetText(rowNumber, 246, dr(4).ToString())
                        ' The task's outline level is applied to the matching row in all three
                        ' Gantt blocks so they fold together.
                        worksheet.Cells(rowNumber, 0).EntireRow.OutlineLevel = dr(6) 'gantt start labels
                        worksheet.Cells(rowNumber + (nbrows + 3) * 1, 0).EntireRow.OutlineLevel = dr(6) 'gantt start dates
                        worksheet.Cells(rowNumber + (nbrows + 3) * 2, 0).EntireRow.OutlineLevel = dr(6) 'gantt end dates

                        ' Group tasks get "x" in column 247 and a light grey row in each block.
                        ' Other tasks are cleared to transparent so earlier shading does not
                        ' linger.
                        If (dr(5) = 1) Then
                            Values.SetText(rowNumber, 247, "x") 'group
                            worksheet.Cells(rowNumber, 0).EntireRow.Interior.Color = Colors.LightGray 'gantt start labels
                            worksheet.Cells(rowNumber + (nbrows + 3) * 1, 0).EntireRow.Interior.Color = Colors.LightGray 'gantt start dates
                            worksheet.Cells(rowNumber + (nbrows + 3) * 2, 0).EntireRow.Interior.Color = Colors.LightGray 'gantt end dates
                        Else
                            Values.SetText(rowNumber, 247, "")
                            worksheet.Cells(rowNumber, 0).EntireRow.Interior.Color = Colors.Transparent 'gantt start labels
                            worksheet.Cells(rowNumber + (nbrows + 3) * 1, 0).EntireRow.Interior.Color = Colors.Transparent 'gantt start dates
                            worksheet.Cells(rowNumber + (nbrows + 3) * 2, 0).EntireRow.Interior.Color = Colors.Transparent 'gantt end dates
                        End If
                    Else
                        ' The upper-case form goes into column 246; the data pass below matches
                        ' query records against it.
                        Values.SetText(rowNumber, 246, dr(1).ToString())
                    End If
                Else
                    ' A row with an empty kind gets a formula pointing at the names sheet instead
                    ' of a literal label.
                    Values.SetFormula(rowNumber, 0, "=QDV_Names!$A$7")
                End If
                rowNumber += 1
                ' When the row counter reaches the cap, the next row is labelled "Other" and no
                ' further kinds are written.
                If (rowNumber >= FirstDataRow + MaxNrOfRowsInOverhead) Then
                    Values.SetText(rowNumber, 0, My.Resources.Other)
                    Values.SetText(rowNumber, 246, My.Resources.Other)
                    Exit For
                End If
            Next
            If (KindId = "KeyInGantt") Then
                worksheet.Protect("")
            End If
            If (SetRangenames) Then
                worksheet.WorkbookSet.Calculate()
            End If
        End If

        If (Part = 0) Then
            ' Range names are built once, from part 0's geometry. The marker cell passed depends
            ' on whether the kinds are predefined.
            FillRangeNames(If(PredefinedKinds, "IV4", "IV2"), worksheet, nbrows, FirstDataRow)
        End If

        ' The data pass needs both a query and at least one field column. For Gantt part 0 without
        ' it, the spare row is dropped in the ElseIf branch.
        If (query <> "" And fields.Count > 0) Then

            Dim reader As SQLiteDataReader = Nothing
            reader = GetReader(query)
            Try
            ' rowb is the last row of this part's block and serves as the "Other" row.
            Dim rowb As Integer = FirstDataRow + nbrows - 1
            Dim OtherRecord As Boolean = False
            Dim OtherData As New Dictionary(Of Integer, Double)
            While (reader.Read())
                Dim RecordFound As Boolean = False
                Dim KindInDB As String = ""
                ' For these four kinds the query supplies an upper-cased "UpperKind" column. Every
                ' other kind is read from its own column name.
                Select Case KindId
                    Case "UserDefinedField", "Supplier", "Manufacturer", "Family"
                        KindInDB = reader.Item("UpperKind")
                    Case Else
                        KindInDB = reader.Item(KindId)
                End Select
                ' Gantt records with an empty key are ignored; empty kinds of other types are
                ' still placed.
                If (KindInDB <> "" OrElse KindId <> "KeyInGantt") Then

                    ' The label is read from a different place in each case. Gantt keys come from
                    ' part 0's column 246 via GanttOffset, trimmed and upper-cased. Predefined
                    ' kinds come from column 0 of this part. Other kinds come from part 0's column
                    ' 246 as stored.
                    For rowh = FirstDataRow To rowb
                        If (PredefinedKinds) AndAlso (RowIsAHeaderRow(worksheet, rowh)) Then Continue For
                        Dim val As String = ""
                        If (KindId = "KeyInGantt") Then
                            val = GetTextFromCell2(worksheet, rowh - GanttOffset, 246, "").ToUpper.Trim()
                        Else
                            If (PredefinedKinds) Then
                                val = GetTextFromCell2(worksheet, rowh, 0, "").ToUpper.Trim()
                            Else
                                val = GetTextFromCell2(worksheet, rowh - GanttOffset, 246, "")
                            End If
                        End If
                        ' Blank label rows are skipped, except the first row, which takes records
                        ' whose kind is empty.
                        If (val = "") And rowh > FirstDataRow Then Continue For
                        If (KindId = "KeyInGantt") Then
                            If (KindInDB.ToUpper <> val) Then
                                Continue For
                            End If
                        Else
                            ' Predefined kinds compare upper-case forms. Other kinds compare
                            ' KindInDB exactly against the upper form stored in column 246, so the
                            ' query must return that form. An empty KindInDB matches the first row
                            ' it reaches.
                            If (KindInDB.ToUpper <> "") AndAlso
                            ((KindInDB.ToUpper <> val AndAlso PredefinedKinds) OrElse (KindInDB <> val AndAlso Not PredefinedKinds)) Then
                                Continue For
                            End If
                        End If
                        ' Each field key n is read from the query column "Col" & n and written to
                        ' sheet column n of the matched row.
                        For Each col As Integer In fields.Keys
                            Dim d As Double = ReadDouble(reader, "Col" & col)
                            If d <> 0 Then
                                LoadOverheadSheetPart = True
                            End If
                            SetNumberInSheet(Values, rowh, col, d)
                        Next
                        RecordFound = True
                        OtherRecord = True
                        ' Predefined kinds rescan from the top for every record. For other kinds,
                        ' the search start moves past the matched row, so records are expected to
                        ' arrive in the same order as the labels.
                        If (PredefinedKinds) Then
                            Exit For
                        End If
                        FirstDataRow = rowh + 1
                        Exit For
                    Next
                    ' Each predefined kind without a row is reported once through MissingKinds.
                    If (Not RecordFound AndAlso PredefinedKinds) AndAlso Not MissingKinds.Contains(KindInDB) Then
                        MissingKinds.Add(KindInDB)
                    ElseIf (Not RecordFound AndAlso Not PredefinedKinds) Then
                        ' The first unmatched record creates every field key, zeros included, so
                        ' later additions always find their key. For example, Col5 values 2 then 3
                        ' leave OtherData(5) = 5.
                        If (OtherData.Count > 0) Then
                            For Each col As Integer In fields.Keys
                                Dim d As Double = ReadDouble(reader, "Col" & col)
                                If d <> 0 Then
                                    OtherData(col) += d
                                End If
                            Next
                        Else
                            For Each col As Integer In fields.Keys
                                Dim d As Double = ReadDouble(reader, "Col" & col)
                                OtherData.Add(col, d)
                            Next
                        End If
                        If (OtherRecord) Or (KindId <> "KeyInGantt") Then
                            While (reader.Read())
                                For Each col As Integer In fields.Keys
                                    Dim d As Double = ReadDouble(reader, "Col" & col)
                                    If d <> 0 Then
                                        OtherData(col) += d
                                    End If
                                Next
                            End While
                            Exit While
                        End If
                    End If
                End If
            End While
            ' For Gantt part 0, the spare row's start, duration and key cells are cleared whether
            ' or not it receives "Other" totals.
            If (KindId = "KeyInGantt" AndAlso Part = 0) Then
                Values.SetText(rowb, 1, "")
                Values.SetNumber(rowb, 2, 0)
                Values.SetText(rowb, 246, "")
            End If
            If (OtherData.Count > 0) Then
                ' The "Other" label is written before the summed field values go into the last
                ' row.
                Values.SetText(rowb - GanttOffset, 0, My.Resources.Other)
                For Each col As Integer In fields.Keys
                    SetNumberInSheet(Values, rowb, col, OtherData(col))
                Next
            ElseIf (KindId = "KeyInGantt" AndAlso Part = 0 AndAlso nbrows < 2501) Then
                SetNbOfRows(worksheet, nbrows - 1)
                nbrows = nbrows - 1
            End If
            Finally
                ' The reader is closed even when reading or writing throws.
                reader.Close()
            End Try
        ElseIf (KindId = "KeyInGantt" AndAlso Part = 0 AndAlso nbrows < 2501) Then
            SetNbOfRows(worksheet, nbrows - 1)
            nbrows = nbrows - 1
        End If
        ' Saved comments are re-attached by key and column, now that tasks may sit on different
        ' rows.
        If (KindId = "KeyInGantt" And dicGanttComments.Count > 0) Then
            Dim NbOfRows = GetNbOfRows(worksheet)
            LastColumn = GetLastColumn(worksheet)
            If (LastColumn >= 3) Then
                For rowh = 13 To 13 + NbOfRows - 1
                    For colh = 3 To LastColumn
                        Dim cmk As String = worksheet.Cells(rowh, 246).Text & colh
                        If (dicGanttComments.ContainsKey(cmk)) Then
                            worksheet.Cells(rowh, colh).AddComment(dicGanttComments.Item(cmk))
                        End If
                    Next
                Next
            End If
        End If
    End Function
#Region "GlobalVars"
    ''' <summary>
    ''' Only names starting with GLVOUT_, PMPOUT_ or MGTOUT_ are written back. The prefix is
    ''' rewritten to GLV_, PMP_ or MGT_ to find the variable's row in GlobalVars by its key.
    ''' ChangedAndUsedInFormula is passed through to every write.
    ''' </summary>
    Public Function WriteGlobalVars(Optional ByRef ChangedAndUsedInFormula As Boolean = False) As Boolean
        Dim ListOfWorksheets As New List(Of String)
        Dim wb As IWorkbook = GetOverheadWorkbook()
        Dim ChangesWritten As Boolean = False
        For Each nm As IName In wb.Names
            Dim NameWithoutPrefixes = nm.Name
            Dim SkipThisName As Boolean = False
            ' SkipThisName is set True for the names that are processed; all other names are
            ' ignored.
            If (nm.Name.StartsWith("GLVOUT_")) Then
                NameWithoutPrefixes = NameWithoutPrefixes.Replace("GLVOUT_", "GLV_")
                SkipThisName = True '"GLV_"
            ElseIf (nm.Name.StartsWith("PMPOUT_")) Then
                NameWithoutPrefixes = NameWithoutPrefixes.Replace("PMPOUT_", "PMP_")
                ListOfWorksheets.Add(NameWithoutPrefixes.ToUpper)
                SkipThisName = True '"PMP_"
            ElseIf (nm.Name.StartsWith("MGTOUT_")) Then
                NameWithoutPrefixes = NameWithoutPrefixes.Replace("MGTOUT_", "MGT_")
                ListOfWorksheets.Add(NameWithoutPrefixes.ToUpper)
                SkipThisName = True '"MGT_"
            End If
            If (SkipThisName) Then
                Dim GlobalVarRow As DataRow = GlobalVars.Rows.Find(NameWithoutPrefixes)
                ' Names with no matching global variable, and read-only variables, are left alone.
                If (GlobalVarRow IsNot Nothing AndAlso Not GlobalVarRow.Item("Access") = EGlobalVarAccess.Access_ReadOnly) Then 'Name exists?
                    ' Only names that refer to exactly one cell are copied.
                    If (nm.RefersToRange IsNot Nothing AndAlso nm.RefersToRange.CellCount = 1) Then
                        Select Case nm.RefersToRange.ValueType
                            Case SpreadsheetGear.ValueType.Number
                                ' A number is written as a date when the cell's format is a date
                                ' or time (the serial is converted with FromOADate), and as a
                                ' numeric value otherwise.
                                Select Case nm.RefersToRange.NumberFormatType
                                    Case NumberFormatType.Date, NumberFormatType.Time, NumberFormatType.DateTime
                                        If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeDate, DateTime.FromOADate(nm.RefersToRange.Value),
                                                                                    EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                            ' A failed write skips to the next name without
                                            ' setting ChangesWritten.
                                            Continue For
                                        End If
                                        ChangesWritten = True
                                    Case Else
                                        If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeNumeric, CDbl(nm.RefersToRange.Value),
                                                                                        EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                            Continue For
                                        End If
                                        ChangesWritten = True
                                End Select
                            Case SpreadsheetGear.ValueType.Text
                                If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeString, nm.RefersToRange.Text,
                                                                    EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                    Continue For
                                End If
                                ChangesWritten = True
                            Case SpreadsheetGear.ValueType.Logical
                                ' Logical cells are stored as the string form of the Boolean
                                ' value.
                                If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeString, nm.RefersToRange.Value.ToString,
                                                                    EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                    Continue For
                                End If
                                ChangesWritten = True
                            Case SpreadsheetGear.ValueType.Empty
                                If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeString, "",
                                                                    EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                    Continue For
                                End If
                                ChangesWritten = True
                            ' An error cell writes a fixed value that depends on the variable's
                            ' existing type: "#Error", -999999999 or 1 January 1901.
                            Case SpreadsheetGear.ValueType.Error
                                Select Case CType(GlobalVarRow.Item("Type"), EGlobalVarType)
                                    Case EGlobalVarType.TypeString
                                        If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeString, "#Error",
                                                                                EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                            Continue For
                                        End If
                                        ChangesWritten = True
                                    Case EGlobalVarType.TypeNumeric
                                        If (Not WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeNumeric, -999999999,
                                                                            EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                            Continue For
                                        End If
                                        ChangesWritten = True
                                    Case EGlobalVarType.TypeDate
                                        If (WriteGlobalVariableNoTypeChange(NameWithoutPrefixes, EGlobalVarType.TypeDate, New DateTime(1901, 1, 1),
                                                                            EGlobalVarAccess.Access_NoChange, False, True, ChangedAndUsedInFormula)) Then
                                            ChangesWritten = True
                                        End If
                                        Continue For
                                End Select
                        End Select
                    End If
                End If
            End If
        Next
        ' GlobalVarsChanged runs once, after all names, and only when at least one write
        ' succeeded.
        If (ChangesWritten) Then
            GlobalVarsChanged()
        End If
        Return ChangesWritten
    End Function
    ''' <summary>
    ''' Rows are walked bottom-up from two rows above the totals row. SumRow(level) keeps the lowest
    ''' row seen at each level since its last reset. A row whose level is below that of the row
    ''' under it is a group header and gets subtotals over the rows down to SumRow(level + 1). For
    ''' example, with rows 20 (level 1), 21 and 22 (level 2), row 20 sums rows 21 to 22 at indent 2,
    ''' and SumRow(2) is then reset.
    ''' </summary>
    Private Sub ImplementOutlineFormulas(Sheet As IWorksheet, RowTotals As Integer, FirstRow As Integer, LastColumn As Integer)
        Dim SumRow(8) As Integer
        Dim LastOutline As Integer = 0
        For i As Integer = RowTotals - 2 To FirstRow Step -1
            If Sheet.Range(i, 0).EntireRow.OutlineLevel < LastOutline Then
                ImplementSumIfFormula(Sheet, i, i + 1, SumRow(Sheet.Range(i, 0).EntireRow.OutlineLevel + 1), Sheet.Range(i, 0).EntireRow.OutlineLevel + 1, RowTotals, LastColumn)
                SumRow(Sheet.Range(i, 0).EntireRow.OutlineLevel + 1) = 0
            End If
            If SumRow(Sheet.Range(i, 0).EntireRow.OutlineLevel) = 0 Then SumRow(Sheet.Range(i, 0).EntireRow.OutlineLevel) = i
            LastOutline = Sheet.Range(i, 0).EntireRow.OutlineLevel
        Next
    End Sub

    ''' <summary>
    ''' Builds SUMIF formulas that add a column over rows StartRow to EndRow where column IV equals
    ''' Indent. The indices are zero-based, hence the + 1. For example, column 3, rows 20 to 22,
    ''' indent 2 and a comma separator give =SUMIF(IV21:IV23,2,D21:D23).
    ''' </summary>
    Private Sub ImplementSumIfFormula(Sheet As IWorksheet, Row As Integer, StartRow As Integer, EndRow As Integer, Indent As Integer, TotalRow As Integer, LastColumn As Integer)
        For col As Integer = 2 To LastColumn
            Dim ColumnLetter As String = ""
            Dim Fml As String = ""
            If (Not IsNothing(Sheet.Cells(TotalRow, col).Formula)) Then
                Fml = Sheet.Cells(TotalRow, col).Formula.ToUpper
            End If
            ' On TIMEFRAMEW sheets, column 6 and columns flagged 1 in row 9 are blanked when
            ' column F is visible and summed when it is hidden, whatever the total row holds.
            If (Sheet.Cells("IV2").Text = "TIMEFRAMEW" AndAlso (col = 6 Or Sheet.Cells(9, col).Value = 1)) Then
                If (Not Sheet.Cells("$F:$F").EntireColumn.Hidden) Then
                    Sheet.Cells(Row, col).Value = ""
                Else
                    ColumnLetter = GetColumnAsLetters(col)
                    Sheet.Cells(Row, col).Formula = String.Format("=SUMIF(IV{1}:IV{2}{4}{3}{4}{0}{1}:{0}{2})", ColumnLetter, (StartRow + 1.ToString),
                                                        EndRow + 1.ToString, Indent.ToString, ListSeparator)
                End If
                Continue For
            End If
            ' Padding with four spaces gives a four-character prefix even for empty or short
            ' formulas. Only columns whose total row starts with "=SUM" get a subtotal.
            If (Microsoft.VisualBasic.Left(Fml & Space(4), 4) = "=SUM") Then
                ColumnLetter = GetColumnAsLetters(col)
                Sheet.Cells(Row, col).Formula = String.Format("=SUMIF(IV{1}:IV{2}{4}{3}{4}{0}{1}:{0}{2})", ColumnLetter, (StartRow + 1.ToString),
                                                    EndRow + 1.ToString, Indent.ToString, ListSeparator)
            Else
                ' Constant values in other columns are cleared; existing formulas are kept.
                If (Not Sheet.Cells(Row, col).HasFormula) Then
                    Sheet.Cells(Row, col).Value = ""
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Applies only to sheets whose IV2 marker is one of the five listed. The three total rows are
    ''' found by text in column 255 from row 12 down, and all three must exist. Protection is
    ''' restored only if it was on before.
    ''' </summary>
    Public Sub AlignOutlinesInOptionsAnOverhead(Sheet As IWorksheet)
        Dim b As Boolean = Sheet.ProtectContents
        Sheet.Unprotect("")
        Try
            Select Case Sheet.Cells("IV2").Text
                Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW", "LIST BOX"
                Case Else
                    Exit Try
            End Select
            Dim CoreTotalRow As Integer = 0
            Dim OvhdTotalRow As Integer = 0
            Dim OptTotalRow As Integer = 0
            For row As Integer = 12 To Sheet.UsedRange.RowCount - 1
                If (Sheet.Cells(row, 255).Text = "TOTAL CORE ESTIMATE") Then
                    CoreTotalRow = row
                ElseIf (Sheet.Cells(row, 255).Text = "TOTAL OVERHEAD TASK") Then
                    OvhdTotalRow = row
                ElseIf (Sheet.Cells(row, 255).Text = "TOTAL OPTIONAL AREA") Then
                    OptTotalRow = row
                End If
            Next
            If (CoreTotalRow = 0 Or OvhdTotalRow = 0 Or OptTotalRow = 0) Then
                Exit Try
            End If
            ' Core rows keep the same distance from their total row in the other blocks. For
            ' example, with core total 40 and overhead total 80, core row 15 maps to row 55.
            For row As Integer = 12 To CoreTotalRow - 2
                Sheet.Cells(row + (OvhdTotalRow - CoreTotalRow), 0).EntireRow.OutlineLevel = Sheet.Cells(row, 0).EntireRow.OutlineLevel
                Sheet.Cells(row + (OptTotalRow - CoreTotalRow), 0).EntireRow.OutlineLevel = Sheet.Cells(row, 0).EntireRow.OutlineLevel
            Next
            ' Formats of the first two columns are copied to both blocks. Those cells then get a
            ' fixed colour index and are locked, so only the core block's labels stay editable.
            Sheet.Range(12, 0, CoreTotalRow - 2, 1).Copy(Sheet.Range(12 + (OvhdTotalRow - CoreTotalRow), 0, CoreTotalRow + (OvhdTotalRow - CoreTotalRow) - 2, 1), PasteType.Formats, PasteOperation.None, False, False)
            Sheet.Range(12, 0, CoreTotalRow - 2, 1).Copy(Sheet.Range(12 + (OptTotalRow - CoreTotalRow), 0, CoreTotalRow + (OptTotalRow - CoreTotalRow) - 2, 1), PasteType.Formats, PasteOperation.None, False, False)
            Sheet.Range(12 + (OvhdTotalRow - CoreTotalRow), 0, CoreTotalRow + (OvhdTotalRow - CoreTotalRow) - 2, 1).Interior.ColorIndex = -2
            Sheet.Range(12 + (OptTotalRow - CoreTotalRow), 0, CoreTotalRow + (OptTotalRow - CoreTotalRow) - 2, 1).Interior.ColorIndex = -2
            Sheet.Range(12 + (OvhdTotalRow - CoreTotalRow), 0, CoreTotalRow + (OvhdTotalRow - CoreTotalRow) - 2, 1).Locked = True
            Sheet.Range(12 + (OptTotalRow - CoreTotalRow), 0, CoreTotalRow + (OptTotalRow - CoreTotalRow) - 2, 1).Locked = True
        Finally
            If (b) Then Sheet.Protect("")
        End Try
    End Sub

    Private Sub ImplementOutlinesForColumns(Sheet As IWorksheet)
    End Sub
#End Region
End Class
End Namespace

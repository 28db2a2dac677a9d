' Builds the SQL text and SQLite adapters that roll the detail lines of each task (Linenumber > 0)
' up into that task's line-0 row, storing everything on the SumQueries object passed in. The loop
' sorts every column in FieldsNeedSum by the table it lives in and by its SumType, and grows local
' strings of aggregate fragments, input column names and quoted column ids. Each non-empty group
' then becomes a sum query, which aggregates detail lines per task and joins the line-0 row to get
' the target RowID, and a row-0 query, which loads the existing line-0 rows under the same column
' names. Each row-0 query gets a data adapter with a command builder. The keyed child tables also
' get a clean-up query for line-0 rows that no detail line matches any more. Every query keeps {0}
' and {1} placeholders, and a group with nothing to sum leaves its members unset.
Imports System.Data.SQLite

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable
    ''' <summary>
    ''' Supposed to initialise once and then fast buil the 25 sums, from long minimum version 
    ''' </summary>
    ''' <param name="queries"></param>
    Private Sub CalcInitSum(queries As SumQueries)
        ' Every member reached with a leading dot belongs to queries, so a second call overwrites
        ' the previous texts, lists and adapters.
        With queries
            ' The ColumnIdsExt strings collect quoted ColumnId values, one list per aggregate
            ' kind, for the ColumnID IN (...) filters on DataMinutesExtended; items start with a
            ' comma and are trimmed after the loop.
            Dim ColumnIdsExtSum As String = ""
            Dim ColumnIdsExtMinMax As String = ""
            Dim ColumnIdsExtMin As String = ""
            Dim ColumnIdsExtMax As String = ""
            Dim ColumnIdsExtMinDate As String = ""
            ' The Fields...SumCalc strings hold the aggregate expressions for each sum subquery's
            ' SELECT list; every item starts with ", " so it can follow the fixed key columns
            ' directly, which is why they are never trimmed.
            Dim FieldsExtSumCalc As String = ""
            Dim fieldsExtSumMinMax As String = ""
            Dim FieldsExtSumMin As String = ""
            Dim FieldsExtSumMax As String = ""
            Dim FieldsExtSumMinDate As String = ""
            Dim FieldsPDSumCalc As String = ""
            Dim FieldsMinutesSumCalc As String = ""
            Dim FieldsMTSumCalc As String = ""
            Dim FieldsWFSumCalc As String = ""
            Dim FieldsPLSumCalc As String = ""
            Dim FieldsPLDetailSumCalc As String = ""
            ' The AllAdditional strings list the plain column names for the outer sum query and
            ' the row-0 query, so both return the same names that the aggregates use as aliases.
            Dim AllAdditionalMinuteInputFields As String = ""
            Dim AllAdditionalMTInputFields As String = ""
            Dim AllAdditionalWFInputFields As String = ""
            Dim AllAdditionalPLInputFields As String = ""
            Dim AllAdditionalPLDetailInputFields As String = ""
            Dim AllAdditionalXTInputFields As String = ""


            ' The lists are created new here rather than cleared, so they hold only the hard
            ' column names found in this pass.
            .FieldsMinutesSum = New List(Of String)
            .FieldsMinutesMTSum = New List(Of String)
            .FieldsMinutesWFSum = New List(Of String)
            .FieldsMinutesPLSum = New List(Of String)
            ' The ColumnDefiner found through VarColsMinutes picks the target table with
            ' FromWhichTable and the aggregate with SumType; a table value not handled below adds
            ' nothing.
            For Each CF As String In .FieldsNeedSum.Keys
                Dim CD As ColumnDefiner = VarColsMinutes(CF)
                Select Case CD.FromWhichTable
                    Case FromWhichTableEnum.Minutes
                        ' Val gives the value the detail lines share, or "~" when they differ; Sum,
                        ' Min and Max aggregate under the column's own name too. Any other SumType
                        ' adds no aggregate, but the field is still added to the input field list
                        ' and to FieldsMinutesSum.
                        Select Case CD.SumType
                            Case ColumnDefiner.ESumType.Sum
                                FieldsMinutesSumCalc &= ", SUM( " & CD.HardColumnName & ") as " & CD.HardColumnName
                            Case ColumnDefiner.ESumType.Val
                                FieldsMinutesSumCalc &= ", CASE WHEN MIN( " & CD.HardColumnName & ") = MAX( " & CD.HardColumnName & ") THEN MIN( " & CD.HardColumnName & ") ELSE '~' END as " & CD.HardColumnName
                            Case ColumnDefiner.ESumType.Min
                                FieldsMinutesSumCalc &= ", MIN( " & CD.HardColumnName & ") as " & CD.HardColumnName
                            Case ColumnDefiner.ESumType.Max
                                FieldsMinutesSumCalc &= ", MAX( " & CD.HardColumnName & ") as " & CD.HardColumnName
                        End Select
                        ' Minutes columns sit on the Minutes row itself, so one name serves as the
                        ' aggregate alias, the outer select column and the row-0 column; this
                        ' branch has no duplicate check.
                        AllAdditionalMinuteInputFields &= ", " & CD.HardColumnName
                        .FieldsMinutesSum.Add(CD.HardColumnName)
                    Case FromWhichTableEnum.DataMinutesMT
                        ' Every SUM, MIN, MAX or CASE fragment for a column contains "(name)", so
                        ' a second key that maps to the same hard column adds no second aggregate
                        ' and no second input field. For example, after ", SUM(Qty) as Qty" a
                        ' repeat of Qty finds "(Qty)" and is skipped.
                        If Not FieldsMTSumCalc.Contains("(" & CD.HardColumnName & ")") Then
                            Select Case CD.SumType
                                Case ColumnDefiner.ESumType.Sum
                                    FieldsMTSumCalc &= ", SUM(" & CD.HardColumnName & ") as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Val
                                    FieldsMTSumCalc &= ", CASE WHEN MIN(" & CD.HardColumnName & ") = MAX(" & CD.HardColumnName & ") THEN MIN(" & CD.HardColumnName & ") ELSE '~' END as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Min
                                    FieldsMTSumCalc &= ", MIN(" & CD.HardColumnName & ") as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Max
                                    FieldsMTSumCalc &= ", MAX(" & CD.HardColumnName & ") as " & CD.HardColumnName
                            End Select
                            AllAdditionalMTInputFields &= ", " & CD.HardColumnName
                        End If
                        ' The list gets each name once, separately from the SQL check, so it stays
                        ' unique even when the SQL text already had the column.
                        If Not .FieldsMinutesMTSum.Contains(CD.HardColumnName) Then .FieldsMinutesMTSum.Add(CD.HardColumnName)

                    Case FromWhichTableEnum.DataMinutesWF
                        If Not FieldsWFSumCalc.Contains("(" & CD.HardColumnName & ")") Then
                            Select Case CD.SumType
                                Case ColumnDefiner.ESumType.Sum
                                    FieldsWFSumCalc &= ", SUM(" & CD.HardColumnName & ") as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Val
                                    FieldsWFSumCalc &= ", CASE WHEN MIN(" & CD.HardColumnName & ") = MAX(" & CD.HardColumnName & ") THEN MIN(" & CD.HardColumnName & ") ELSE '~' END as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Min
                                    FieldsWFSumCalc &= ", MIN(" & CD.HardColumnName & ") as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Max
                                    FieldsWFSumCalc &= ", MAX(" & CD.HardColumnName & ") as " & CD.HardColumnName
                            End Select
                            AllAdditionalWFInputFields &= ", " & CD.HardColumnName
                        End If
                        If Not .FieldsMinutesWFSum.Contains(CD.HardColumnName) Then .FieldsMinutesWFSum.Add(CD.HardColumnName)
                    Case FromWhichTableEnum.DataMinutesPL
                        If Not FieldsPLSumCalc.Contains("(" & CD.HardColumnName & ")") Then
                            Select Case CD.SumType
                                Case ColumnDefiner.ESumType.Sum
                                    FieldsPLSumCalc &= ", SUM(" & CD.HardColumnName & ") as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Val
                                    FieldsPLSumCalc &= ", CASE WHEN MIN(" & CD.HardColumnName & ") = MAX(" & CD.HardColumnName & ") THEN MIN(" & CD.HardColumnName & ") ELSE '~' END as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Min
                                    FieldsPLSumCalc &= ", MIN(" & CD.HardColumnName & ") as " & CD.HardColumnName
                                Case ColumnDefiner.ESumType.Max
                                    FieldsPLSumCalc &= ", MAX(" & CD.HardColumnName & ") as " & CD.HardColumnName
                            End Select
                            AllAdditionalPLInputFields &= ", " & CD.HardColumnName
                        End If
                        If Not .FieldsMinutesPLSum.Contains(CD.HardColumnName) Then .FieldsMinutesPLSum.Add(CD.HardColumnName)
                    Case FromWhichTableEnum.DataMinutesPLDetail
                        ' All PLDetail columns share the single Value column and are told apart by
                        ' their ColumnID rows, so SUM(Value) is added once for all of them and
                        ' every such column is summed whatever its SumType.
                        If Not FieldsPLDetailSumCalc.Contains("Value") Then
                            FieldsPLDetailSumCalc &= ", SUM(Value) as Value"
                            AllAdditionalPLDetailInputFields &= ", Value"
                        End If
                        ' These quoted ids form the ColumnID IN (...) filter for the PLDetail
                        ' queries; they are not select columns.
                        FieldsPDSumCalc &= ", '" & CD.ColumnId & "'"
                    Case FromWhichTableEnum.DataMinutesExtended 'Dermed ved vi også, hvilket felt vi kalder
                        ' Extended values are rows keyed by ColumnID, with NumericValues and
                        ' TextValue columns, so each aggregate kind has one shared fragment and
                        ' its own id list. Each column joins exactly one list, chosen by SumType
                        ' and, for Min, by FieldFormat.
                        Select Case CD.SumType
                            Case ColumnDefiner.ESumType.Sum
                                ' The Contains guard keeps the fragment single, while the column
                                ' id is still appended for every Sum column.
                                If Not FieldsExtSumCalc.Contains("NumericValues") Then
                                    FieldsExtSumCalc &= ", SUM(NumericValues) as NumericValues"
                                    AllAdditionalXTInputFields &= ", NumericValues"
                                End If
                                ColumnIdsExtSum &= ", '" & CD.ColumnId & "'" 'og at vist felt altid hedder value
                            Case ColumnDefiner.ESumType.Val
                                ' Val returns MIN and MAX of TextValue as TextValueMin and
                                ' TextValueMax; unlike the Minutes-table Val, no '~' is produced
                                ' in SQL for these columns.
                                If Not fieldsExtSumMinMax.Contains("TextValue") Then
                                    fieldsExtSumMinMax &= ", MIN(TextValue) as TextValueMin"
                                    fieldsExtSumMinMax &= ", MAX(TextValue) as TextValueMax"
                                End If
                                ColumnIdsExtMinMax &= ", '" & CD.ColumnId & "'" 'og at vist felt altid hedder value
                            Case ColumnDefiner.ESumType.Min
                                ' Date-formatted Min columns get their own query. There the CASE
                                ' turns NumericValues at or below 2425030 into NULL, which MIN
                                ' skips. For example, values 100 and 2425100 give 2425100, where a
                                ' plain Min would give 100. If no value passes the threshold, the
                                ' result is NULL.
                                If CD.FieldFormat = Qdv.CommonApi.FieldFormat.Dato Then
                                    If Not FieldsExtSumMinDate.Contains("NumericValues") Then
                                        FieldsExtSumMinDate &= ", MIN(Case When NumericValues > 2425030 Then NumericValues Else NULL END) as NumericValues"
                                    End If
                                    ColumnIdsExtMinDate &= ", '" & CD.ColumnId & "'" 'og at vist felt altid hedder value
                                Else
                                    If Not FieldsExtSumMin.Contains("NumericValues") Then
                                        FieldsExtSumMin &= ", MIN(NumericValues) as NumericValues"
                                    End If
                                    ColumnIdsExtMin &= ", '" & CD.ColumnId & "'" 'og at vist felt altid hedder value
                                End If

                            Case ColumnDefiner.ESumType.Max
                                If Not FieldsExtSumMax.Contains("NumericValues") Then
                                    FieldsExtSumMax &= ", MAX(NumericValues) as NumericValues"
                                End If
                                ColumnIdsExtMax &= ", '" & CD.ColumnId & "'" 'og at vist felt altid hedder value
                        End Select
                End Select
            Next

            ' Only the leading comma is removed, so ", '7', '9'" becomes " '7', '9'", which is
            ' still valid inside IN(...). Each id is added together with its fragment, so a
            ' section that runs never has an empty IN list.
            ColumnIdsExtSum = ColumnIdsExtSum.TrimStart(","c)
            ColumnIdsExtMinMax = ColumnIdsExtMinMax.TrimStart(","c)
            ColumnIdsExtMin = ColumnIdsExtMin.TrimStart(","c) 'Minimum perhaps better with a zero
            ColumnIdsExtMax = ColumnIdsExtMax.TrimStart(","c)
            ColumnIdsExtMinDate = ColumnIdsExtMinDate.TrimStart(","c)
            FieldsPDSumCalc = FieldsPDSumCalc.TrimStart(","c)
            ' TempLine0Q picks the line-0 row of each task for the statement in {0}, and its RowID
            ' is what the sums are tied to. {1} follows "Linenumber = 0" directly, so it must be
            ' empty or an extra condition starting with AND.
            Dim TempLine0Q As String = "(SELECT  TaskIndex, RowID FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1}) AS line0"

            ' Detail lines are grouped per TaskIndex and limited to tasks that have a line-0 row
            ' passing the same {0} and {1} filter, so the aggregates never cover tasks outside
            ' that filter.
            Dim TempSumQ As String = "(SELECT TaskIndex " & FieldsMinutesSumCalc & " FROM Minutes" _
        & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
        & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
        & " GROUP BY TaskIndex) AS sums"

            .MinutesSumQuery = "SELECT line0.TaskIndex " & AllAdditionalMinuteInputFields _
        & " FROM " & TempLine0Q _
        & " Inner Join " & TempSumQ _
        & " ON line0.taskindex = sums.taskindex"
            ' Returns the same column names as MinutesSumQuery plus RowID, the key that the
            ' command builder uses for its generated commands.
            .MinutesRow0Query = "SELECT RowID, TaskIndex " & AllAdditionalMinuteInputFields _
        & " FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1}"

            ' SQLiteCommandBuilder derives the UPDATE, INSERT and DELETE commands from this
            ' select, which is why every row-0 query includes a RowID; the adapter is bound to
            ' EstimateConnection.
            .daCalcRowsMinutesSumUpd = New SQLiteDataAdapter(.MinutesRow0Query, EstimateConnection)
            .cmdBuilderCalcRowsMinutesSumUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesSumUpd)

            'Field MT
            If FieldsMTSumCalc <> "" Then
                ' MT, WF and PL sums group by TaskIndex and SetOfFields, so a task gets one
                ' aggregate row for each field set found on its detail lines.
                TempSumQ = "(SELECT  TaskIndex, SetOfFields " & FieldsMTSumCalc _
        & " FROM Minutes m" _
        & " Inner Join DataMinutesMT d" _
        & " ON m.RowID = d.IDInMinutes" _
        & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
        & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
        & " GROUP BY TaskIndex, SetOfFields" _
        & ") AS sums"

                ' The line-0 RowID is renamed IDInMinutes so that, with SetOfFields, the row
                ' matches the key columns of MinutesMTRow0Query and points at one DataMinutesMT
                ' child of the line-0 row.
                .MinutesMTSumQuery = "SELECT RowID as IDInMinutes, SetOfFields" & AllAdditionalMTInputFields _
            & " FROM " & TempSumQ _
            & " Inner Join " & TempLine0Q _
            & " ON sums.taskindex = line0.taskindex"

                ' d.RowID is the child row's own key, which the command builder needs to update
                ' DataMinutesMT rows; m.RowID is exposed only as IdInMinutes.
                .MinutesMTRow0Query = "SELECT d.RowID, IdInMinutes, SetOfFields" & AllAdditionalMTInputFields _
            & " FROM Minutes m" _
            & " INNER JOIN DataMinutesMT d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0 {1}"

                .daCalcRowsMinutesMTSumUpd = New SQLiteDataAdapter(.MinutesMTRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesMTSumUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesMTSumUpd)

                ' The clean-up source lists the line-0 MT child rows. It compares
                ' ProgressStatementItBelongs with 0 directly and keeps only the {1} slot, unlike
                ' the sum and row-0 queries.
                Dim TempMTSource As String = "(SELECT TaskIndex, m.RowID, SetOfFields FROM Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes"
                TempMTSource &= " WHERE ProgressStatementItBelongs = 0 and Linenumber = 0 AND Taskindex IN (SELECT TaskIndex FROM Minutes WHERE"
                TempMTSource &= " ProgressStatementItBelongs = 0 and Linenumber = 0 {1})) AS line0"

                ' DISTINCT leaves one row per (TaskIndex, SetOfFields) that occurs on any detail
                ' line with statement 0.
                Dim TempDispMTSource As String = "(SELECT  Distinct TaskIndex, SetOfFields FROM Minutes m"
                TempDispMTSource &= " Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = 0 and Linenumber > 0) AS sums"
                .MinutesMTCleanUpQuery = "SELECT RowID as IDInMinutes, Line0.SetOfFields FROM " & TempMTSource _
            & " Left Join " & TempDispMTSource _
            & " ON sums.taskindex = line0.taskindex AND sums.SetOfFields = line0.SetOfFields" _
            & " Where sums.SetOfFields IS NULL"
            End If

            ' WF follows the MT pattern on DataMinutesWF, with its own fragments, input list,
            ' adapter and clean-up query.
            If FieldsWFSumCalc <> "" Then
                TempSumQ = "(SELECT  TaskIndex, SetOfFields " & FieldsWFSumCalc _
        & " FROM Minutes m" _
        & " Inner Join DataMinutesWF d" _
        & " ON m.RowID = d.IDInMinutes" _
        & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
        & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
        & " GROUP BY TaskIndex, SetOfFields" _
        & ") AS sums"

                .MinutesWFSumQuery = "SELECT RowID as IDInMinutes, SetOfFields" & AllAdditionalWFInputFields _
            & " FROM " & TempSumQ _
            & " Inner Join " & TempLine0Q _
            & " ON sums.taskindex = line0.taskindex"

                .MinutesWFRow0Query = "SELECT d.RowID, IdInMinutes, SetOfFields" & AllAdditionalWFInputFields _
            & " FROM Minutes m" _
            & " INNER JOIN DataMinutesWF d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0 {1}"

                .daCalcRowsMinutesWFSumUpd = New SQLiteDataAdapter(.MinutesWFRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesWFSumUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesWFSumUpd)


                Dim TempWFSource As String = "(SELECT  TaskIndex, m.RowID, SetOfFields FROM Minutes m Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes"
                TempWFSource &= " WHERE ProgressStatementItBelongs = 0 and Linenumber = 0 AND Taskindex IN (SELECT  Distinct TaskIndex FROM Minutes WHERE"
                TempWFSource &= " ProgressStatementItBelongs = 0 and Linenumber = 0 {1})) AS line0"

                Dim TempDispWFSource As String = "(SELECT  Distinct TaskIndex, SetOfFields FROM Minutes m"
                TempDispWFSource &= " Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = 0 and Linenumber > 0) AS sums"
                .MinutesWFCleanUpQuery = "SELECT RowID as IDInMinutes, Line0.SetOfFields FROM " & TempWFSource _
            & " Left Join " & TempDispWFSource _
            & " ON sums.taskindex = line0.taskindex AND sums.SetOfFields = line0.SetOfFields" _
            & " Where sums.SetOfFields IS NULL"
            End If

            ' PL follows the same pattern on DataMinutesPL.
            If FieldsPLSumCalc <> "" Then
                TempSumQ = "(SELECT  TaskIndex, SetOfFields " & FieldsPLSumCalc _
        & " FROM Minutes m" _
        & " Inner Join DataMinutesPL d" _
        & " ON m.RowID = d.IDInMinutes" _
        & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
        & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
        & " GROUP BY TaskIndex, SetOfFields" _
        & ") AS sums"

                .MinutesPLSumQuery = "SELECT RowID as IDInMinutes, SetOfFields" & AllAdditionalPLInputFields _
            & " FROM " & TempSumQ _
            & " Inner Join " & TempLine0Q _
            & " ON sums.taskindex = line0.taskindex"

                .MinutesPLRow0Query = "SELECT d.RowID, IdInMinutes, SetOfFields" & AllAdditionalPLInputFields _
            & " FROM Minutes m" _
            & " INNER JOIN DataMinutesPL d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0 {1}"

                .daCalcRowsMinutesPLSumUpd = New SQLiteDataAdapter(.MinutesPLRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesPLSumUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesPLSumUpd)

                Dim TempPLSource As String = "(SELECT  TaskIndex, m.RowID, SetOfFields FROM Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes"
                TempPLSource &= " WHERE ProgressStatementItBelongs = 0 and Linenumber = 0 AND Taskindex IN (SELECT  Distinct TaskIndex FROM Minutes WHERE"
                TempPLSource &= " ProgressStatementItBelongs = 0 and Linenumber = 0 {1})) AS line0"

                Dim TempDispPLSource As String = "(SELECT  Distinct TaskIndex, SetOfFields FROM Minutes m"
                TempDispPLSource &= " Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = 0 and Linenumber > 0) AS sums"
                .MinutesPLCleanUpQuery = "SELECT RowID as IDInMinutes, Line0.SetOfFields FROM " & TempPLSource _
            & " Left Join " & TempDispPLSource _
            & " ON sums.taskindex = line0.taskindex AND sums.SetOfFields = line0.SetOfFields" _
            & " Where sums.SetOfFields IS NULL"
            End If

            If FieldsPLDetailSumCalc <> "" Then
                ' PLDetail sums group by TaskIndex, ColumnID and Position and are filtered to the
                ' ids in FieldsPDSumCalc, so each id and position gets its own SUM(Value).
                TempSumQ = "(SELECT  TaskIndex, ColumnID, Position, SetOfFields " & FieldsPLDetailSumCalc _
        & " FROM Minutes m" _
        & " Inner Join DataMinutesPLDetail d" _
        & " ON m.RowID = d.IDInMinutes" _
        & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
        & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
        & " AND ColumnID IN(" & FieldsPDSumCalc & ")" _
        & " GROUP BY TaskIndex, ColumnID, Position" _
        & ") AS sums"

                ' Output is keyed by IDInMinutes, ColumnID and Position, with SetOfFields coming
                ' from the sums subquery, in line with the columns of MinutesPDRow0Query.
                .MinutesPDSumQuery = "SELECT RowID as IDInMinutes, ColumnID, Position, SetOfFields" & AllAdditionalPLDetailInputFields _
            & " FROM " & TempSumQ _
            & " Inner Join " & TempLine0Q _
            & " ON sums.taskindex = line0.taskindex"

                ' {1} sits after the ColumnID filter here, so it is still appended as one more AND
                ' condition.
                .MinutesPDRow0Query = "SELECT d.RowID, IdInMinutes, ColumnID, Position, SetOfFields" & AllAdditionalPLDetailInputFields _
            & " FROM Minutes m" _
            & " INNER JOIN DataMinutesPLDetail d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0" _
            & " AND ColumnID IN(" & FieldsPDSumCalc & ") {1}"

                .daCalcRowsMinutesPDSumUpd = New SQLiteDataAdapter(.MinutesPDRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesPDSumUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesPDSumUpd)

                ' PLDetail clean-up matches on ColumnID instead of SetOfFields and has no
                ' FieldsPDSumCalc filter, so it returns any line-0 PLDetail row whose ColumnID
                ' appears on no detail line of that task.
                Dim TempPDSource As String = "(SELECT  TaskIndex, m.RowID, ColumnID FROM Minutes m Inner Join DataMinutesPLDetail d ON m.RowID = d.IDInMinutes"
                TempPDSource &= " WHERE ProgressStatementItBelongs = 0 and Linenumber = 0 AND Taskindex IN (SELECT  Distinct TaskIndex FROM Minutes WHERE"
                TempPDSource &= " ProgressStatementItBelongs = 0 and Linenumber = 0 {1})) AS line0"

                Dim TempDispPDSource As String = "(SELECT  Distinct TaskIndex, ColumnID FROM Minutes m"
                TempDispPDSource &= " Inner Join DataMinutesPLDetail d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = 0 and Linenumber > 0) AS sums"
                .MinutesPDCleanUpQuery = "SELECT RowID as IDInMinutes, line0.ColumnID FROM " & TempPDSource _
            & " Left Join " & TempDispPDSource _
            & " ON sums.taskindex = line0.taskindex AND sums.ColumnID = line0.ColumnID" _
            & " Where sums.ColumnID IS NULL"

            End If

            ' Extended Sum adds up NumericValues per ColumnID and TaskIndex, only for the ids in
            ' ColumnIdsExtSum, so other extended columns on the same lines are left out.
            If FieldsExtSumCalc <> "" Then
                TempSumQ = "(SELECT  TaskIndex, ColumnID " & FieldsExtSumCalc _
        & " FROM Minutes m" _
        & " Inner Join DataMinutesExtended d" _
        & " ON m.RowID = d.IDInMinutes" _
        & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
        & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
        & " AND ColumnID IN(" & ColumnIdsExtSum & ")" _
        & " GROUP BY ColumnID, TaskIndex) AS sums"

                ' Each row is keyed by IDInMinutes and ColumnID, and the summed column keeps the
                ' name NumericValues, so it matches the row-0 query below by name.
                .MinutesXTSumQuery = "SELECT RowID as IDInMinutes, ColumnID" & AllAdditionalXTInputFields _
            & " FROM " & TempSumQ _
            & " Inner Join " & TempLine0Q _
            & " ON sums.taskindex = line0.taskindex"

                ' Loads the line-0 extended rows for the same ids; d.RowID is the key the command
                ' builder uses.
                .MinutesXTRow0Query = "SELECT d.RowID, IdInMinutes, ColumnID" & AllAdditionalXTInputFields _
                        & " FROM Minutes m" _
            & " INNER JOIN DataMinutesExtended d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0" _
            & " AND ColumnID IN(" & ColumnIdsExtSum & ") {1}"

                .daCalcRowsMinutesXTSumUpd = New SQLiteDataAdapter(.MinutesXTRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesXTSumUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesXTSumUpd)

                ' Extended clean-up matches line-0 and detail rows on ColumnID and has no
                ' ColumnIdsExtSum filter, so it covers every extended column.
                Dim TempXTSource As String = "(SELECT  TaskIndex, m.RowID, ColumnID FROM Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes"
                TempXTSource &= " WHERE ProgressStatementItBelongs = 0 and Linenumber = 0 AND Taskindex IN (SELECT  Distinct TaskIndex FROM Minutes WHERE"
                TempXTSource &= " ProgressStatementItBelongs = 0 and Linenumber = 0 {1})) AS line0"

                Dim TempDispXTSource As String = "(SELECT  Distinct TaskIndex, ColumnID FROM Minutes m"
                TempDispXTSource &= " Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes WHERE ProgressStatementItBelongs = 0 and Linenumber > 0) AS sums"
                .MinutesXTCleanUpQuery = "SELECT RowID as IDInMinutes, line0.ColumnID FROM " & TempXTSource _
                & " Left Join " & TempDispXTSource _
                & " ON sums.taskindex = line0.taskindex AND sums.ColumnID = line0.ColumnID" _
                & " Where sums.ColumnID IS NULL"

            End If

            ' The Val section has no input-field list: it names TextValueMin and TextValueMax
            ' outright, while its row-0 query loads TextValue, so the two sides do not share
            ' column names.
            If fieldsExtSumMinMax <> "" Then
                TempSumQ = "(SELECT  TaskIndex, ColumnID " & fieldsExtSumMinMax _
                    & " FROM Minutes m" _
                    & " Inner Join DataMinutesExtended d" _
                    & " ON m.RowID = d.IDInMinutes" _
                    & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
                    & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
                    & " AND ColumnID IN(" & ColumnIdsExtMinMax & ")" _
                    & " GROUP BY ColumnID, TaskIndex) AS sums"

                ' Row identity is IDInMinutes with ColumnID, as in the Sum section; this section
                ' and the Min, Max and MinDate sections build no clean-up query.
                .MinutesXTMinMaxQuery = "SELECT RowID as IDInMinutes, ColumnID, TextValueMin, TextValueMax" _
                    & " FROM " & TempSumQ _
                    & " Inner Join " & TempLine0Q _
                    & " ON sums.taskindex = line0.taskindex"
                .MinutesXTMinMaxRow0Query = "SELECT d.RowID, IdInMinutes, ColumnID, TextValue" _
                    & " FROM Minutes m" _
                    & " INNER JOIN DataMinutesExtended d" _
                    & " ON m.RowID = d.IDInMinutes" _
                    & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0" _
                    & " AND ColumnID IN(" & ColumnIdsExtMinMax & ") {1}"
                .daCalcRowsMinutesXTMinMaxUpd = New SQLiteDataAdapter(.MinutesXTMinMaxRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesXTMinMaxUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesXTMinMaxUpd)
            End If

            ' Min keeps the Sum shape but uses MIN(NumericValues) and ColumnIdsExtMin, and keeps
            ' the alias NumericValues to line up with its row-0 query.
            If FieldsExtSumMin <> "" Then
                TempSumQ = "(SELECT  TaskIndex, ColumnID " & FieldsExtSumMin _
                & " FROM Minutes m" _
                & " Inner Join DataMinutesExtended d" _
                & " ON m.RowID = d.IDInMinutes" _
                & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
                & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
                & " AND ColumnID IN(" & ColumnIdsExtMin & ")" _
                & " GROUP BY ColumnID, TaskIndex) AS sums"

                .MinutesXTMinQuery = "SELECT RowID as IDInMinutes, ColumnID, NumericValues" _
         & " FROM " & TempSumQ _
         & " Inner Join " & TempLine0Q _
         & " ON sums.taskindex = line0.taskindex"

                .MinutesXTMinRow0Query = "SELECT d.RowID, IdInMinutes, ColumnID, NumericValues" _
            & " FROM Minutes m" _
            & " INNER JOIN DataMinutesExtended d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0" _
            & " AND ColumnID IN(" & ColumnIdsExtMin & ") {1}"

                .daCalcRowsMinutesXTMinUpd = New SQLiteDataAdapter(.MinutesXTMinRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesXTMinUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesXTMinUpd)
            End If

            ' Max works the same way with MAX(NumericValues) and ColumnIdsExtMax; date-formatted
            ' columns with SumType Max land here, since only Min has a date split.
            If FieldsExtSumMax <> "" Then
                TempSumQ = "(SELECT  TaskIndex, ColumnID " & FieldsExtSumMax _
                       & " FROM Minutes m" _
                       & " Inner Join DataMinutesExtended d" _
                       & " ON m.RowID = d.IDInMinutes" _
                       & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
                       & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
                       & " AND ColumnID IN(" & ColumnIdsExtMax & ")" _
                       & " GROUP BY ColumnID, TaskIndex) AS sums"

                .MinutesXTMaxQuery = "SELECT RowID as IDInMinutes, ColumnID, NumericValues" _
          & " FROM " & TempSumQ _
          & " Inner Join " & TempLine0Q _
          & " ON sums.taskindex = line0.taskindex"

                .MinutesXTMaxRow0Query = "SELECT d.RowID, IdInMinutes, ColumnID, NumericValues" _
          & " FROM Minutes m" _
          & " INNER JOIN DataMinutesExtended d" _
          & " ON m.RowID = d.IDInMinutes" _
          & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0" _
          & " AND ColumnID IN(" & ColumnIdsExtMax & ") {1}"

                .daCalcRowsMinutesXTMaxUpd = New SQLiteDataAdapter(.MinutesXTMaxRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesXTMaxUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesXTMaxUpd)

            End If
            ' MinDate reuses the Min shape, but its fragment is the thresholded CASE expression,
            ' and it uses the id list that holds only date-formatted Min columns.
            If FieldsExtSumMinDate <> "" Then
                TempSumQ = "(SELECT  TaskIndex, ColumnID " & FieldsExtSumMinDate _
                & " FROM Minutes m" _
                & " Inner Join DataMinutesExtended d" _
                & " ON m.RowID = d.IDInMinutes" _
                & " WHERE ProgressStatementItBelongs = {0} and Linenumber > 0" _
                & " AND Taskindex IN (SELECT  TaskIndex FROM Minutes WHERE ProgressStatementItBelongs = {0} and Linenumber = 0 {1})" _
                & " AND ColumnID IN(" & ColumnIdsExtMinDate & ")" _
                & " GROUP BY ColumnID, TaskIndex) AS sums"

                ' The aggregate alias is NumericValues, so even a NULL minimum comes back under
                ' the same name as in the row-0 query.
                .MinutesXTMinDateQuery = "SELECT RowID as IDInMinutes, ColumnID, NumericValues" _
         & " FROM " & TempSumQ _
         & " Inner Join " & TempLine0Q _
         & " ON sums.taskindex = line0.taskindex"

                .MinutesXTMinDateRow0Query = "SELECT d.RowID, IdInMinutes, ColumnID, NumericValues" _
            & " FROM Minutes m" _
            & " INNER JOIN DataMinutesExtended d" _
            & " ON m.RowID = d.IDInMinutes" _
            & " WHERE ProgressStatementItBelongs = {0} and LineNumber = 0" _
            & " AND ColumnID IN(" & ColumnIdsExtMinDate & ") {1}"

                .daCalcRowsMinutesXTMinDateUpd = New SQLiteDataAdapter(.MinutesXTMinDateRow0Query, EstimateConnection)
                .cmdBuilderCalcRowsMinutesXTMinDateUpd = New SQLiteCommandBuilder(.daCalcRowsMinutesXTMinDateUpd)
            End If
        End With
    End Sub


End Class
End Namespace

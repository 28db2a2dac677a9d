' Finds values used in the current progress statement's BoQ and minutes data that have no matching
' entry in their lookup tables: list-box kinds, material, workforce and planner kinds, and
' currencies. It also finds unresolved internal-article references and duplicated internal article
' names, and, when all of that comes back empty, child values not allowed under their parent in
' slave lists. Each check builds a SELECT … EXCEPT query into one shared SQLite command, runs it
' through a shared adapter and collects the first column of the result into the returned
' dictionary. The same query text is then reused as an IN subquery to append one locating row per
' occurrence to an optional caller-supplied table. The MustCheckKindsAndCurrencies flag gates the
' work and is updated at the end, so later calls can skip rechecking once a full check came back
' clean.
Namespace QDAPI
Partial Public Class Estimate

    ''' <summary>
    ''' Returns a dictionary from a column key to the list of offending values for that column.
    ''' Columns with nothing to report get no entry, so an empty dictionary means every check that
    ''' ran came back clean or that no check ran. An empty taskindex checks the whole progress
    ''' statement; otherwise only rows of that task, or of that BoQ item for free columns, are
    ''' checked. A non-null sheet narrows the run to the single check named by two of its cells.
    ''' ReturnDatatable, when given, receives appended detail rows.
    ''' </summary>
    Public Function CheckKindIDsAndCurrencies(forced As Boolean, taskindex As String, Check As CheckKinds, Optional sheet As SpreadsheetGear.IWorksheet = Nothing, Optional ReturnDatatable As DataTable = Nothing) As Dictionary(Of String, List(Of String))
        ' Runs before anything below reads VarColsMinutes, SlaveLists or the connection, on every
        ' call, including calls whose gate then skips all queries.
        Initialize(False)
        ' Assigning to the function name sets the return value. The dictionary is filled in place
        ' through this name and is returned empty when the gate below is false.
        CheckKindIDsAndCurrencies = New Dictionary(Of String, List(Of String))
        Dim ListBoxCheckWhere As String = ""
        Dim ListBoxType As String = ""
        ' Without a sheet both strings stay empty. With one, the IV2 text is compared below with
        ' LIST BOX, MATERIAL, WORKFORCE, TIMEFRAMEM, TIMEFRAMEW and CURRENCIES, and the IV4 text
        ' with a column id or SetOfFields, so that only the matching check runs.
        If Not sheet Is Nothing Then
            ListBoxCheckWhere = sheet.Cells("IV2").Text
            ListBoxType = sheet.Cells("IV4").Text
        End If
        ' The command and adapter are created once and reused for every query. The adapter holds
        ' this same command object, so each adp.Fill runs whatever CommandText was set last.
        ' @taskindex is bound once here and stays bound until the slave-list pass clears the
        ' parameters.
        Dim cmd As New SQLite.SQLiteCommand("", EstimateConnection)
        cmd.Parameters.AddWithValue("@taskindex", taskindex)
        ' Holds the detail query of the current check. It is not reset between columns; each
        ' branch that reaches the Fill below assigns it first.
        Dim CmdMissingValues As String = ""
        Dim adp As New SQLite.SQLiteDataAdapter(cmd)
        ' The main block runs only when an earlier call left MustCheckKindsAndCurrencies set, when
        ' the caller forces it, or when a sheet asks for a specific check. Otherwise the method
        ' returns an empty dictionary without querying.
        If MustCheckKindsAndCurrencies Or forced Or Not (sheet Is Nothing) Then
            Dim dt As DataTable
            ' Each variable column is examined once. The branch chosen by ListBox and
            ' HardColumnName builds the query, and columns matching no branch leave through
            ' Continue For before any query runs.
            For Each ColMinutes In VarColsMinutes.Values
                ' The column id is the default dictionary key and the Mnemonic of the detail rows.
                ' Only the reference and article-name checks replace it with a fixed key.
                Dim HardColumnName As String = ColMinutes.ColumnId
                If ColMinutes.ListBox >= 2 Then ' list box
                    ' In VB, And binds tighter than Or, and neither operator short-circuits. So
                    ' the column is skipped when only references are requested, or when a sheet is
                    ' given that is not a list-box check for exactly this column id. Example: IV2
                    ' = LIST BOX with IV4 equal to this ColumnId lets the check run; any other
                    ' pair skips it.
                    If Check = CheckKinds.References Or ((Not sheet Is Nothing) And (ListBoxCheckWhere <> "LIST BOX" Or ListBoxType <> ColMinutes.ColumnId)) Then Continue For
                    ' Each list-box column has its own lookup table, named LIST_ followed by the
                    ' column id, whose KindID column holds the allowed values.
                    Dim KindsTable As String = "LIST_" & ColMinutes.ColumnId
                    ' Values of minutes-level columns live in DataMinutesExtended, keyed by the
                    ' minutes RowID. The Else branch reads BoQ-level values from DataBoQFreeCols,
                    ' keyed by the BoQ RowID.
                    If ColMinutes.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                        If taskindex = "" Then
                            ' EXCEPT returns the distinct used values absent from KindID, so a
                            ' value used on ten lines is reported once. Lines with LineNumber 0,
                            ' empty text and rows carrying a ReferenceToInternalArticle are left
                            ' out, so referencing lines are never checked against the list.
                            cmd.CommandText = "Select Distinct TextValue from Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber <> 0 AND ColumnId = '" & ColMinutes.ColumnId & "' AND ReferenceToInternalArticle = '' AND TextValue <> '' " &
                                "EXCEPT Select KindID from " & KindsTable
                            ' The detail query reuses the finished missing-values query as an IN
                            ' subquery, so it must be built after cmd.CommandText is set, and it
                            ' shares the same @taskindex binding. It lists every line holding a
                            ' missing value, joined to the BoQ row the minutes belong to, and is
                            ' ordered by value and then screen position so equal values sit
                            ' together.
                            CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, TextValue as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                                      "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                                      "Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes " &
                                                      "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber <> 0 AND ColumnId = '" & ColMinutes.ColumnId & "' AND ReferenceToInternalArticle = '' AND " &
                                                      "TextValue IN (" & cmd.CommandText & ") ORDER BY TextValue, BoQPosOnScreen, LineNumber"
                        Else
                            ' Same as the whole-estimate form with an added TaskIndex = @taskindex
                            ' filter, which narrows both the missing set and the detail rows to
                            ' one task.
                            cmd.CommandText = "Select Distinct TextValue from Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber <> 0 AND ColumnId = '" & ColMinutes.ColumnId & "' AND ReferenceToInternalArticle = '' AND TextValue <> '' " &
                                "EXCEPT Select KindID from " & KindsTable
                            CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, TextValue as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                "Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes " &
                                "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber <> 0 AND ColumnId = '" & ColMinutes.ColumnId & "' AND ReferenceToInternalArticle = '' AND " &
                                "TextValue IN (" & cmd.CommandText & ") ORDER BY TextValue, BoQPosOnScreen, LineNumber"
                        End If
                    Else
                        ' BoQ free columns have no minutes lines. The detail rows therefore report
                        ' LineNumber as 0 and the BoQHexIndex as TaskIndex, so they fit the same
                        ' result columns as the minutes checks.
                        If taskindex = "" Then
                            cmd.CommandText = "Select Distinct TextValue from BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND ColumnId = '" & ColMinutes.ColumnId & "' AND TextValue <> '' " &
                                "EXCEPT Select KindID from " & KindsTable
                            CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, TextValue as MissingValue, BoQLabel, 0 as LineNumber, BoQHexindex as TaskIndex from BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND ColumnId = '" & ColMinutes.ColumnId & "' AND TextValue IN (" & cmd.CommandText & ") ORDER BY TextValue, BoQPosOnScreen"
                        Else
                            ' For a single item the filter compares BoQHexIndex with @taskindex,
                            ' so here taskindex names a BoQ row rather than a minutes task.
                            cmd.CommandText = "Select Distinct TextValue from BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoQHexIndex = @taskindex AND ColumnId = '" & ColMinutes.ColumnId & "' AND TextValue <> '' " &
                                "EXCEPT Select KindID from " & KindsTable
                            CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, TextValue as MissingValue, BoQLabel, 0 as LineNumber, BoQHexindex as TaskIndex from BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND BoQHexIndex = @taskindex AND ColumnId = '" & ColMinutes.ColumnId & "' AND TextValue IN (" & cmd.CommandText & ") ORDER BY TextValue, BoQPosOnScreen"
                        End If
                    End If
                Else
                    ' Non-list columns are recognised by their HardColumnName. The kind checks
                    ' compare against the Material or Workforce table restricted to the column's
                    ' SetOfFields, and the currency checks compare against Currency.CurrencyID.
                    Select Case ColMinutes.HardColumnName
                        Case "MaterialKindID"
                            ' On a sheet, the material check runs only when IV2 reads MATERIAL and
                            ' IV4 equals this column's SetOfFields. References-only runs always
                            ' skip it.
                            If Check = CheckKinds.References Or ((Not sheet Is Nothing) And (ListBoxCheckWhere <> "MATERIAL" Or ListBoxType <> ColMinutes.SetOfFields)) Then Continue For
                            If taskindex = "" Then
                                ' Both sides of the EXCEPT are restricted to this SetOfFields, so
                                ' a kind defined only under another set of fields still counts as
                                ' missing. Unlike the workforce and planner checks, there is no
                                ' LineNumber filter here.
                                cmd.CommandText = "Select Distinct MaterialKindID from Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND MaterialKindID <> '' " &
                                "EXCEPT Select MaterialKindID from Material WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                ' The two ProgressStatementItBelongs conditions keep both the BoQ
                                ' side and the minutes side of the join inside the current
                                ' statement.
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, MaterialKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                          "MaterialKindID IN (" & cmd.CommandText & ")  ORDER BY MaterialKindID, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct MaterialKindID from Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND MaterialKindID <> '' " &
                                "EXCEPT Select MaterialKindID from Material WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, MaterialKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                          "MaterialKindID IN (" & cmd.CommandText & ")  ORDER BY MaterialKindID, BoQPosOnScreen, LineNumber"
                            End If
                        Case "TimeKindID"
                            ' Workforce counterpart of the material check, selected on a sheet by
                            ' WORKFORCE plus a matching SetOfFields.
                            If Check = CheckKinds.References Or ((Not sheet Is Nothing) And (ListBoxCheckWhere <> "WORKFORCE" Or ListBoxType <> ColMinutes.SetOfFields)) Then Continue For
                            If taskindex = "" Then
                                ' Only lines with LineNumber > 0 are considered, so rows with zero
                                ' or negative line numbers never produce a missing workforce kind.
                                cmd.CommandText = "Select Distinct TimeKindID from Minutes m Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND TimeKindID <> '' " &
                                "EXCEPT Select TimeKindID from Workforce WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, TimeKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                          "TimeKindID IN (" & cmd.CommandText & ")  ORDER BY TimeKindID, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct TimeKindID from Minutes m Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND TimeKindID <> '' " &
                                "EXCEPT Select TimeKindID from Workforce WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, TimeKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                          "TimeKindID IN (" & cmd.CommandText & ")  ORDER BY TimeKindID, BoQPosOnScreen, LineNumber"
                            End If
                        Case "PlannerKindID"
                            ' Planner kinds are checked for either TIMEFRAMEM or TIMEFRAMEW on the
                            ' sheet. A sheet with any other check value, or with a matching value
                            ' but a different SetOfFields, skips the column.
                            If Check = CheckKinds.References Or ((Not sheet Is Nothing) And ((ListBoxCheckWhere <> "TIMEFRAMEM" And ListBoxCheckWhere <> "TIMEFRAMEW") Or ListBoxType <> ColMinutes.SetOfFields)) Then Continue For
                            ' The table holding valid planner kinds depends on the data type of
                            ' the set of fields. Material types compare against
                            ' Material.MaterialKindID; every other type compares against
                            ' Workforce.TimeKindID.
                            If GetSetOfFieldInfo(ColMinutes.SetOfFields).DataType = DataTypeEnum.Material Then

                                If taskindex = "" Then
                                    ' Same shape as the material check, but it reads PlannerKindID
                                    ' from DataMinutesPL and keeps only lines with LineNumber > 0.
                                    cmd.CommandText = "Select Distinct PlannerKindID from Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND PlannerKindID <> '' " &
                                    "EXCEPT Select MaterialKindID from Material WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                    CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, PlannerKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                              "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                              "Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes " &
                                              "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                              "PlannerKindID IN (" & cmd.CommandText & ")  ORDER BY PlannerKindID, BoQPosOnScreen, LineNumber"
                                Else
                                    cmd.CommandText = "Select Distinct PlannerKindID from Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND PlannerKindID <> '' " &
                                    "EXCEPT Select MaterialKindID from Material WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                    CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, PlannerKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                              "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                              "Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes " &
                                              "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                              "PlannerKindID IN (" & cmd.CommandText & ")  ORDER BY PlannerKindID, BoQPosOnScreen, LineNumber"
                                End If
                            Else
                                If taskindex = "" Then
                                    ' For workforce-backed planner sets the queries are identical,
                                    ' except that the EXCEPT side reads TimeKindID from Workforce.
                                    cmd.CommandText = "Select Distinct PlannerKindID from Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND PlannerKindID <> '' " &
                                    "EXCEPT Select TimeKindID from Workforce WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                    CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, PlannerKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                              "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                              "Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes " &
                                              "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                              "PlannerKindID IN (" & cmd.CommandText & ")  ORDER BY PlannerKindID, BoQPosOnScreen, LineNumber"
                                Else
                                    cmd.CommandText = "Select Distinct PlannerKindID from Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND PlannerKindID <> '' " &
                                    "EXCEPT Select TimeKindID from Workforce WHERE SetOfFields = '" & ColMinutes.SetOfFields & "'"
                                    CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, PlannerKindID as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                              "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                              "Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes " &
                                              "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND LineNumber > 0 AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND ReferenceToInternalArticle = '' AND " &
                                              "PlannerKindID IN (" & cmd.CommandText & ")  ORDER BY PlannerKindID, BoQPosOnScreen, LineNumber"
                                End If
                            End If
                        Case "CurrencyMT"
                            ' Because And binds tighter than Or, this reads as References-only, or
                            ' (sheet given and IV2 not CURRENCIES). IV4 is not compared, so one
                            ' CURRENCIES sheet runs all four currency checks together.
                            If Check = CheckKinds.References Or (Not sheet Is Nothing) And ListBoxCheckWhere <> "CURRENCIES" Then Continue For
                            If taskindex = "" Then
                                ' A currency is checked only on lines with a non-zero
                                ' CostPerUnitMT. A line with cost 0 and an unknown currency is
                                ' never reported.
                                cmd.CommandText = "Select Distinct CurrencyMT from Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND CostPerUnitMT <> 0 AND ReferenceToInternalArticle = '' AND CurrencyMT <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyMT as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND CostPerUnitMT <> 0 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyMT IN (" & cmd.CommandText & ")  ORDER BY CurrencyMT, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct CurrencyMT from Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND CostPerUnitMT <> 0 AND ReferenceToInternalArticle = '' AND CurrencyMT <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyMT as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND CostPerUnitMT <> 0 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyMT IN (" & cmd.CommandText & ")  ORDER BY CurrencyMT, BoQPosOnScreen, LineNumber"
                            End If
                        Case "CurrencyPL"
                            If Check = CheckKinds.References Or (Not sheet Is Nothing) And ListBoxCheckWhere <> "CURRENCIES" Then Continue For
                            If taskindex = "" Then
                                ' Planner lines apply the same rule to TotalCostPerUnit: zero-cost
                                ' lines are ignored whatever their currency.
                                cmd.CommandText = "Select Distinct CurrencyPL from Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TotalCostPerUnit <> 0 AND ReferenceToInternalArticle = '' and CurrencyPL <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyPL as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TotalCostPerUnit <> 0 AND ReferenceToInternalArticle = '' and " &
                                          "CurrencyPL IN (" & cmd.CommandText & ")  ORDER BY CurrencyPL, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct CurrencyPL from Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TotalCostPerUnit <> 0 AND ReferenceToInternalArticle = '' and CurrencyPL <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyPL as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesPL d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TotalCostPerUnit <> 0 AND ReferenceToInternalArticle = '' and " &
                                          "CurrencyPL IN (" & cmd.CommandText & ")  ORDER BY CurrencyPL, BoQPosOnScreen, LineNumber"
                            End If
                        Case "CurrencyOfForcedPrice"
                            If Check = CheckKinds.References Or (Not sheet Is Nothing) And ListBoxCheckWhere <> "CURRENCIES" Then Continue For
                            If taskindex = "" Then
                                ' The forced-price currency is a column of Minutes itself, so
                                ' there is no data-table join and no SetOfFields filter. Only
                                ' lines with TakeForcedSellingPrice = 1 are checked.
                                cmd.CommandText = "Select Distinct CurrencyOfForcedPrice from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TakeForcedSellingPrice = 1 AND ReferenceToInternalArticle = '' AND CurrencyOfForcedPrice <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                ' BoQ is still joined to supply the label and screen order of each
                                ' detail row.
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyOfForcedPrice as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TakeForcedSellingPrice = 1 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyOfForcedPrice IN (" & cmd.CommandText & ")  ORDER BY CurrencyOfForcedPrice, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct CurrencyOfForcedPrice from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND TakeForcedSellingPrice = 1 AND ReferenceToInternalArticle = '' AND CurrencyOfForcedPrice <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyOfForcedPrice as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND TakeForcedSellingPrice = 1 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyOfForcedPrice IN (" & cmd.CommandText & ")  ORDER BY CurrencyOfForcedPrice, BoQPosOnScreen, LineNumber"
                            End If
                        Case "CurrencyOfForcedPriceMT"
                            If Check = CheckKinds.References Or (Not sheet Is Nothing) And ListBoxCheckWhere <> "CURRENCIES" Then Continue For
                            If taskindex = "" Then
                                ' Material forced prices are filtered by SetOfFields and by
                                ' TakeForcedSellingPriceMT = 1 on the DataMinutesMT row.
                                cmd.CommandText = "Select Distinct CurrencyOfForcedPriceMT from Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceMT = 1 AND ReferenceToInternalArticle = '' AND CurrencyOfForcedPriceMT <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyOfForcedPriceMT as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceMT = 1 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyOfForcedPriceMT IN (" & cmd.CommandText & ")  ORDER BY CurrencyOfForcedPriceMT, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct CurrencyOfForcedPriceMT from Minutes m Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceMT = 1 AND ReferenceToInternalArticle = '' AND CurrencyOfForcedPriceMT <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyOfForcedPriceMT as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceMT = 1 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyOfForcedPriceMT IN (" & cmd.CommandText & ")  ORDER BY CurrencyOfForcedPriceMT, BoQPosOnScreen, LineNumber"
                            End If
                        Case "CurrencyOfForcedPriceWF"
                            If Check = CheckKinds.References Or (Not sheet Is Nothing) And ListBoxCheckWhere <> "CURRENCIES" Then Continue For
                            If taskindex = "" Then
                                ' Workforce forced prices follow the same pattern, using
                                ' DataMinutesWF and TakeForcedSellingPriceWF = 1.
                                cmd.CommandText = "Select Distinct CurrencyOfForcedPriceWF from Minutes m Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceWF = 1 AND ReferenceToInternalArticle = '' AND CurrencyOfForcedPriceWF <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyOfForcedPriceWF as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceWF = 1 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyOfForcedPriceWF IN (" & cmd.CommandText & ")  ORDER BY CurrencyOfForcedPriceWF, BoQPosOnScreen, LineNumber"
                            Else
                                cmd.CommandText = "Select Distinct CurrencyOfForcedPriceWF from Minutes m Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceWF = 1 AND ReferenceToInternalArticle = '' AND CurrencyOfForcedPriceWF <> '' " &
                                "EXCEPT Select CurrencyID from Currency"
                                CmdMissingValues = "Select '" & HardColumnName & "' as Mnemonic, CurrencyOfForcedPriceWF as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                          "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                          "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
                                          "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND SetOfFields = '" & ColMinutes.SetOfFields & "' AND TakeForcedSellingPriceWF = 1 AND ReferenceToInternalArticle = '' AND " &
                                          "CurrencyOfForcedPriceWF IN (" & cmd.CommandText & ")  ORDER BY CurrencyOfForcedPriceWF, BoQPosOnScreen, LineNumber"
                            End If
                        Case "ReferenceToInternalArticle"
                            ' Reference checks run only without a sheet and only when Check
                            ' includes references. The key is replaced so the caller can tell
                            ' references apart from column ids.
                            If Check = CheckKinds.KindsAndCurrencies Or (Not sheet Is Nothing) Then Continue For
                            HardColumnName = "#References#"
                            If sheet Is Nothing Then
                                If taskindex = "" Then
                                    ' A reference counts as missing when no minutes row of this
                                    ' statement, with TaskIndex equal to the literal in the
                                    ' subquery, carries it as InternalArticleName.
                                    cmd.CommandText = "Select Distinct ReferenceToInternalArticle from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND ReferenceToInternalArticle <> '' AND ReferenceToInternalArticle NOT IN " &
                           "(Select Distinct InternalArticleName from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY')"
                                    ' The Mnemonic of the detail rows is the literal
                                    ' ReferenceToInternalArticle, not the #References# key used in
                                    ' the dictionary.
                                    CmdMissingValues = "Select 'ReferenceToInternalArticle' as Mnemonic, ReferenceToInternalArticle as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                              "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                              "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND ReferenceToInternalArticle IN (" & cmd.CommandText & ") " &
                              " ORDER BY ReferenceToInternalArticle, BoQPosOnScreen, LineNumber"
                                Else
                                    ' Only references used by the given task are tested, but they
                                    ' are still resolved against article names from the whole
                                    ' statement.
                                    cmd.CommandText = "Select Distinct ReferenceToInternalArticle from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND ReferenceToInternalArticle <> '' AND ReferenceToInternalArticle NOT IN " &
                      "(Select Distinct InternalArticleName from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY')"
                                    CmdMissingValues = "Select 'ReferenceToInternalArticle' as Mnemonic, ReferenceToInternalArticle as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                                        "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                                      "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = @taskindex AND ReferenceToInternalArticle IN (" & cmd.CommandText & ") " &
                                                      " ORDER BY ReferenceToInternalArticle, BoQPosOnScreen, LineNumber"
                                End If
                            End If
                        Case "InternalArticleName"
                            ' Duplicate names are searched only over the whole estimate. A sheet,
                            ' a task index or a KindsAndCurrencies-only request skips this column.
                            If Check = CheckKinds.KindsAndCurrencies Or (Not sheet Is Nothing) Or taskindex <> "" Then Continue For
                            HardColumnName = "#ArticleNames#"
                            If sheet Is Nothing Then
                                If taskindex = "" Then
                                    ' GROUP BY … HAVING Count(*) > 1 returns names defined more
                                    ' than once, so the values reported here are duplicates rather
                                    ' than missing ones. Example: two article rows both named A
                                    ' give A; a single row named B gives nothing.
                                    cmd.CommandText = "Select InternalArticleName from Minutes Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND " &
                                "InternalArticleName <> '' Group By InternalArticleName Having Count(*) > 1"
                                    ' Detail rows list every article row carrying a duplicated
                                    ' name, ordered so that the copies sit together.
                                    CmdMissingValues = "Select 'InternalArticleName' as Mnemonic, InternalArticleName as MissingValue, BoQLabel, LineNumber, TaskIndex from BoQ b " &
                                              "Inner Join Minutes m ON b.BoQLinkedToParent = m.TaskIndex " &
                                              "Where b.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND m.ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND " &
                                              "InternalArticleName IN (" & cmd.CommandText & ")  ORDER BY InternalArticleName, BoQPosOnScreen, LineNumber"
                                End If
                            End If
                        ' Columns with any other HardColumnName are not checked at all.
                        Case Else
                            Continue For
                    End Select
                End If
                ' A fresh DataTable per column keeps rows from earlier columns out of this
                ' column's list.
                dt = New DataTable
                adp.Fill(dt)
                Dim KindIDs As New List(Of String)
                For Each MyRow As DataRow In dt.Rows
                    ' Column 0 of each result row is the offending value, so the list holds one
                    ' entry per distinct value returned.
                    KindIDs.Add(MyRow(0).ToString)
                    Select Case ColMinutes.HardColumnName
                        Case "ReferenceToInternalArticle"
                            ' Each unresolved reference also flags the minutes rows that carry it.
                            ' The value is embedded as an SQL string literal, so single quotes are
                            ' doubled: ab'c becomes ab''c.
                            SetDataIsWrongFlags("ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND ReferenceToInternalArticle = '" & MyRow(0).ToString.Replace("'", "''") & "'", True, 1, True, False, New List(Of String))
                    End Select
                Next
                ' Only non-empty lists are added. Dictionary.Add throws if the key already exists,
                ' so no two checked columns may produce the same key.
                If KindIDs.Count > 0 Then CheckKindIDsAndCurrencies.Add(HardColumnName, KindIDs)
                ' Detail rows are fetched only when something was found, a detail query exists and
                ' the caller passed a table. Fill appends to ReturnDatatable, so rows from every
                ' column accumulate there in column order.
                If dt.Rows.Count > 0 AndAlso CmdMissingValues <> "" AndAlso Not (ReturnDatatable Is Nothing) Then
                    ' Changing CommandText is enough, because the adapter's select command is this
                    ' same object.
                    cmd.CommandText = CmdMissingValues
                    adp.Fill(ReturnDatatable)
                End If
            Next
            ' Slave lists are checked only when the first pass found nothing, so one call reports
            ' either kind, currency and reference problems or slave-list problems, never both.
            ' This pass does not look at Check, taskindex or the sheet cells.
            If CheckKindIDsAndCurrencies.Count = 0 AndAlso (MustCheckKindsAndCurrencies Or forced Or Not (sheet Is Nothing)) Then
                For Each MyType In SlaveLists.Keys
                    Select Case VarColsMinutes(MyType).HardColumnName
                        ' Combined name-and-kind columns fall into this empty Case and are never
                        ' checked.
                        Case "FullNameMT", "FullNameWF", "NameAndKindMT", "NameAndKindWF", "KindAndNameMT", "KindAndNameWF"

                        Case Else
                            ' Each slave column is paired with the parent column it depends on.
                            ' AllowedChildValues maps a parent value to a comma-separated list of
                            ' the child values allowed under it.
                            Dim MyParent As String = SlaveLists(MyType).ParentColumnID
                            Dim ColFilter As New Dictionary(Of String, Integer)
                            Dim AllowedValues As Dictionary(Of String, String) = SlaveLists(MyType).AllowedChildValues
                            Dim KindIDs As New List(Of String)
                            ' The view needs the slave and parent columns plus the columns used to
                            ' filter and label the detail rows below; the integer values are all
                            ' 0.
                            ColFilter.Add(MyType, 0)
                            ColFilter.Add(MyParent, 0)
                            ColFilter.Add("LineNumber", 0)
                            ColFilter.Add("TaskIndex", 0)
                            ColFilter.Add("WBS_Item", 0)
                            ColFilter.Add("ReferenceToInternalArticle", 0)
                            If CreateMinutesView(ViewType.Normal, ColFilter, "SlaveView", KindAndNames.MnemonicOnly, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False).Count = 1 Then ' from Kinds and currencies. Modify only when view with KAN has size 60 (internal kinds)
                                ' Pairs are distinct and sorted by parent and then child, and rows
                                ' with an empty child are left out.
                                cmd.CommandText = "Select DISTINCT " & MyType & " as slave, " & MyParent & " as parent From SlaveView Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & MyType & " <> '' Order by " & MyParent & ", " & MyType
                                dt = New DataTable
                                adp.Fill(dt)
                                ' The sentinel makes the first row's parent compare as different,
                                ' unless that parent is literally #####, so its allowed values get
                                ' loaded.
                                Dim currentparent As String = "#####"
                                Dim currentallowedvalues As New List(Of String)
                                For Each MyRow As DataRow In dt.Rows
                                    Dim kind As String = MyRow(0).ToString
                                    Dim parent As String = MyRow(1).ToString
                                    ' A parent with no entry in AllowedChildValues leaves the list
                                    ' empty, so every child under it is reported. Split does not
                                    ' trim, so list entries must match the child value exactly,
                                    ' spaces included. Example: with X,Y allowed for parent A,
                                    ' child Y passes and child Z is reported as A - Z.
                                    If currentparent <> parent Then
                                        If AllowedValues.ContainsKey(parent) Then
                                            currentallowedvalues = AllowedValues(parent).Split(",").ToList
                                        Else
                                            currentallowedvalues.Clear()
                                        End If
                                    End If
                                    If Not currentallowedvalues.Contains(kind) Then
                                        If parent = "" Then
                                            ' An empty parent is shown with the Blank resource
                                            ' text, so the entry never starts with a bare dash.
                                            KindIDs.Add(My.Resources.Blank & " - " & kind)
                                        Else
                                            KindIDs.Add(parent & " - " & kind)
                                        End If
                                    End If
                                Next
                            End If
                            If KindIDs.Count > 0 Then
                                ' The key joins the parent and slave column ids with a comma, for
                                ' example P,S, which keeps it distinct from the single column ids
                                ' used in the first pass.
                                Dim MyHardColumnName As String = MyParent & "," & MyType
                                CheckKindIDsAndCurrencies.Add(MyHardColumnName, KindIDs)
                                If Not (ReturnDatatable Is Nothing) Then
                                    For Each MissingValue In KindIDs
                                        ' The display string is split back into parent and child.
                                        ' Removing the Blank text and splitting on - turns A - Z
                                        ' into A and Z, and Blank - Z into an empty parent and Z,
                                        ' which matches the empty parent stored in the view.
                                        Dim s As String() = MissingValue.Replace(My.Resources.Blank, "").Split("-")
                                        ' Clearing drops every parameter, including the @taskindex
                                        ' bound at the start. The queries that follow in this pass
                                        ' bind only these three values and do not use @taskindex.
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@missingvalue", MissingValue)
                                        cmd.Parameters.AddWithValue("@parentvalue", s(0).Trim)
                                        cmd.Parameters.AddWithValue("@childvalue", s(1).Trim)
                                        ' When both columns are BoQ free columns, only BoQ-level
                                        ' rows (LineNumber = 0) are listed. Otherwise every
                                        ' matching line of the view is listed, with WBS_Item used
                                        ' as the label.
                                        If VarColsMinutes(MyParent).FromWhichTable = FromWhichTableEnum.DataBoQFreeCols AndAlso VarColsMinutes(MyType).FromWhichTable = FromWhichTableEnum.DataBoQFreeCols Then
                                            CmdMissingValues = "Select '" & MyHardColumnName & "' as Mnemonic, @missingvalue as MissingValue, WBS_Item as BoQLabel, LineNumber, TaskIndex from SlaveView m Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber = 0 AND " &
                                                  "ReferenceToInternalArticle = '' AND " & MyParent & "=@parentvalue AND " & MyType & "=@childvalue ORDER BY WBS_Item, LineNumber"
                                        Else
                                            CmdMissingValues = "Select '" & MyHardColumnName & "' as Mnemonic, @missingvalue as MissingValue, WBS_Item as BoQLabel, LineNumber, TaskIndex from SlaveView m Where ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND " &
                                                  "ReferenceToInternalArticle = '' AND " & MyParent & "=@parentvalue AND " & MyType & "=@childvalue ORDER BY WBS_Item, LineNumber"
                                        End If
                                        cmd.CommandText = CmdMissingValues
                                        ' Each missing pair appends its own group of rows to
                                        ' ReturnDatatable, in the order of KindIDs.
                                        adp.Fill(ReturnDatatable)
                                    Next
                                End If
                            End If
                    End Select
                Next
            End If
            ' An empty result clears the flag only after a full check: no sheet, whole estimate
            ' and all check kinds. Partial or sheet-driven runs that find nothing leave the flag
            ' as it was, while any finding sets it so the next call checks again.
            If CheckKindIDsAndCurrencies.Count = 0 Then
                If sheet Is Nothing And taskindex = "" And Check = CheckKinds.KindsCurrenciesAndReferences Then MustCheckKindsAndCurrencies = False
            Else
                MustCheckKindsAndCurrencies = True
            End If
        End If
        ' Both are disposed on every normal return, including calls where the gate skipped all
        ' queries.
        adp.Dispose()
        cmd.Dispose()
    End Function

End Class
End Namespace

Imports System.Math
Imports LorsaTro.Common
Imports System.Globalization
Imports System.Data.SQLite
Imports System.Runtime.Serialization.Formatters.Binary
Imports QDAPI
Imports LorsaTro.Data
Imports LorsaTro.Common.Constants
Imports LorsaTro.Common.OverheadBuilder
Imports SpreadsheetGear

Namespace QDAPI

Partial Public Class Estimate
    Implements IDisposable
#Region "Embedded spreadsheet support"
    ''' <summary>
    ''' Returns True only when at least one row was written back through WriteRowInfo. ChangesDone
    ''' receives the first differing field found: its line, column, old value, new value and WBS
    ''' item. WithResetOfCalcFlag only matters when nothing changed; in that case it clears
    ''' EmbeddedExcelNeedsCalc.
    ''' </summary>
    Private Function CalculateEmbeddedWorkbook(ByVal TaskIndex As String, ByVal LineNumber As Integer, ByVal WithResetOfCalcFlag As Boolean, Optional ByRef ChangesDone As EmbeddedChanges = Nothing) As Boolean
        Dim result As Boolean = False

        ' Points either at the per-line dictionary in RowModifs (LineNumber 0) or at ModifiedRow
        ' (any other line), whichever receives the RET_ values.
        Dim ResultRow As Dictionary(Of String, Object)
        ' Keys are the field names found in IN_ and RET_ names. With a non-zero LineNumber,
        ' GetRowInfo fills it with that line's current values, and those values are later compared
        ' with the workbook results.
        Dim MinutesRow As Dictionary(Of String, Object)
        ' Otherwise, the selected row (LineNumber) will be used in the INPUT form of MINUTES. and the "REsults" fields will have a value just for that line

        Dim EmbeddedWorkbook As Byte()
        ' When the row has no stored workbook, the whole calculation is skipped, but the final
        ' UPDATE still runs with this variable left as Nothing.
        EmbeddedWorkbook = GetRowInfoBlob(TaskIndex, LineNumber, "EmbeddedExcel")

        Dim VColParms As ColumnDefiner

        MinutesRow = New Dictionary(Of String, Object)

        If EmbeddedWorkbook IsNot Nothing Then

            Dim TheCI As New CultureInfo(My.Application.Culture.Name)

            ' The workbook is opened inside the overhead workbook's set, so the later Calculate on
            ' the set recalculates it together with the other workbooks in that set.
            Dim TheWbSet As IWorkbookSet = OverheadWorkbook.WorkbookSet
            Dim TheWb As IWorkbook = TheWbSet.Workbooks.OpenFromMemory(EmbeddedWorkbook)
            Try

            Dim TheNames As INames = TheWb.Names
            ' Maps a field name to a map from line number to value. It is used only for LineNumber
            ' 0, where GetRowInfo is asked for all lines, and the code below reads each entry by
            ' line number.
            Dim LocalNamesMap As Dictionary(Of String, Dictionary(Of Integer, Object)) = New Dictionary(Of String, Dictionary(Of Integer, Object))

            Dim NameList As IEnumerator = TheNames.GetEnumerator
            While NameList.MoveNext
                Dim CurNode As IName = NameList.Current
                Dim nm As String = CurNode.Name
                ' Global variables are looked up with the full name, prefix included, as the
                ' primary key of GlobalVars. A name with no matching variable gets #N/A so
                ' formulas cannot use a stale value.
                If nm.StartsWith("GLV_") OrElse nm.StartsWith("PMP_") OrElse nm.StartsWith("MGT_") OrElse nm.StartsWith("SYS_") Then
                    Dim FRow As System.Data.DataRow = Me.GlobalVars.Rows.Find(nm)
                    If FRow IsNot Nothing Then
                        If FRow("Type") = EGlobalVarType.TypeString Then
                            WriteNameWithString(TheNames(nm), CStr(FRow("StringValue")))
                        Else
                            WriteNameWithValue(TheNames(nm), CDbl(FRow("DoubleValue")), False)
                        End If
                    Else
                        WriteNameWithNA(TheNames(nm))
                    End If

                ElseIf nm.StartsWith("IN_") Then
                    Dim FldName As String = nm.Substring(3)
                    If LineNumber = 0 Then
                        FldName = FldName.Split(".")(0)
                    End If
                    If VarColsMinutes.ContainsKey(FldName) Then
                        Dim VC As Integer = 0
                        ' FieldAllowedAsInputForEmbedded returns VC through ByRef, and VC selects
                        ' which of two warnings is shown. ReportedEmbeddedFields outlives this
                        ' call, so each disallowed field is reported at most once while it stays
                        ' in that set. The field is still added to the maps below even when it is
                        ' disallowed.
                        If Not FieldAllowedAsInputForEmbedded(VarColsMinutes(FldName), VC) AndAlso Not ReportedEmbeddedFields.Contains(FldName) Then
                            ' Mostrar mensaje aquí y evitar duplicados
                            Dim LabelCmd As SQLiteCommand = New SQLiteCommand("Select BoQLabel from Boq Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @TaskIndex", EstimateConnection)
                            LabelCmd.Parameters.AddWithValue("@TaskIndex", TaskIndex)
                            ' Fetches the BoQ label of the task only to make the warning readable.
                            ' A missing or NULL label leaves an empty string.
                            Dim theLabel As Object = LabelCmd.ExecuteScalar
                            LabelCmd.Dispose()
                            Dim theLabelString As String = ""
                            If theLabel IsNot Nothing AndAlso Not IsDBNull(theLabel) Then
                                theLabelString = theLabel.ToString
                            End If
                            If VC = 2 Then
                                MyMsgBoxForAPI(String.Format(My.Resources.FieldNotAllowedAsInputField2, FldName, theLabelString, LineNumber, vbCrLf), vbExclamation, My.Resources.WarningX, 0)
                            Else
                                MyMsgBoxForAPI(String.Format(My.Resources.FieldNotAllowedAsInputField, FldName, theLabelString, LineNumber, vbCrLf), vbExclamation, My.Resources.WarningX, 0)
                            End If
                            ReportedEmbeddedFields.Add(FldName)
                        End If
                        ' Values start as Nothing placeholders; GetRowInfo fills them in later.
                        If Not MinutesRow.ContainsKey(FldName) Then MinutesRow.Add(FldName, Nothing)
                        If Not LocalNamesMap.ContainsKey(FldName) Then LocalNamesMap.Add(FldName, Nothing)
                    Else
                        WriteNameWithNA(TheNames(nm))
                    End If
                ElseIf nm.StartsWith("RET_") Then
                    ' RET_ names follow the same naming rule as IN_ names. An unknown field is
                    ' simply ignored here rather than set to #N/A, because RET_ cells are outputs.
                    Dim FldName As String = nm.Substring(4)
                    If LineNumber = 0 Then
                        FldName = FldName.Split(".")(0)
                    End If
                    If VarColsMinutes.ContainsKey(FldName) Then
                        If Not MinutesRow.ContainsKey(FldName) Then MinutesRow.Add(FldName, Nothing)
                        If Not LocalNamesMap.ContainsKey(FldName) Then LocalNamesMap.Add(FldName, Nothing)
                    End If
                End If
            End While

            ' Skipped when no IN_ or RET_ name maps to a known column. In that case no row data is
            ' read and only global variables feed the calculation.
            If MinutesRow.Count > 0 Then
                Dim TheName As IName
                If LineNumber = 0 Then
                    ' WorkbookID, WBS_Item and SYNCHRONIZEWHENUNIQUE are requested alongside the
                    ' fields. WorkbookID matches name suffixes to lines, WBS_Item goes into
                    ' ChangesDone and warnings, and SYNCHRONIZEWHENUNIQUE drives the unique-field
                    ' warning.
                    LocalNamesMap.Add("WorkbookID", Nothing)
                    If Not LocalNamesMap.ContainsKey("WBS_Item") Then LocalNamesMap.Add("WBS_Item", Nothing)
                    If Not LocalNamesMap.ContainsKey("SYNCHRONIZEWHENUNIQUE") Then LocalNamesMap.Add("SYNCHRONIZEWHENUNIQUE", Nothing)
                    ' Called with -1 as the line. The loop below reads each filled entry as values
                    ' keyed by line number, covering the task's lines.
                    GetRowInfo(TaskIndex, -1, -1, LocalNamesMap, False, True, True, False, KindAndNames.MnemonicOnly, False)
                    NameList = TheNames.GetEnumerator
                    While NameList.MoveNext
                        TheName = NameList.Current
                        Dim CurNode As IName = TheName
                        Dim nm As String = CurNode.Name
                        If nm.StartsWith("IN_") Then
                            Dim FldNames As String() = nm.Substring(3).Split(".")
                            Dim FldName As String = FldNames(0)
                            ' The part after the dot is the workbook ID that selects which lines
                            ' feed this input cell.
                            Dim WorkBookIDColumn As String = FldNames(1)
                            If LocalNamesMap.ContainsKey(FldName) Then
                                Dim FoundID As Boolean = False
                                Dim SumOfValues As Double = 0.0
                                For Each LineNumIdx As Integer In LocalNamesMap(FldName).Keys
                                    If LocalNamesMap("WorkbookID")(LineNumIdx) = WorkBookIDColumn Then
                                        Select Case VarColsMinutes(FldName).FieldFormat
                                            Case Qdv.CommonApi.FieldFormat.NumericInteger, Qdv.CommonApi.FieldFormat.NumericFloat
                                                SumOfValues += LocalNamesMap(FldName)(LineNumIdx)
                                                FoundID = True
                                            Case Else
                                                If Not FoundID Then
                                                    WriteName(TheName, LocalNamesMap(FldName)(LineNumIdx), VarColsMinutes(FldName).FieldFormat)
                                                    FoundID = True
                                                Else
                                                    MyMsgBoxForAPI(String.Format(My.Resources.WorkbookIDUsedMoreThanOnce, WorkBookIDColumn), vbExclamation, My.Resources.WarningX, 0)
                                                    Exit For
                                                End If
                                        End Select
                                    End If
                                Next
                                ' No line carries this workbook ID, so the cell gets #N/A.
                                ' Non-numeric values were already written inside the loop, so only
                                ' the numeric sum is written here.
                                If Not FoundID Then
                                    WriteNameWithNA(TheName)
                                Else
                                    If VarColsMinutes(FldName).FieldFormat = Qdv.CommonApi.FieldFormat.NumericFloat OrElse VarColsMinutes(FldName).FieldFormat = Qdv.CommonApi.FieldFormat.NumericInteger Then
                                        WriteName(TheName, SumOfValues, VarColsMinutes(FldName).FieldFormat)
                                    End If
                                End If

                            End If
                        End If
                    End While
                Else
                    ' With a single line, its values are read directly into MinutesRow. Each key
                    ' is then written into the IN_ name of the same field, or #N/A when the value
                    ' is Nothing.
                    If Not MinutesRow.ContainsKey("WBS_Item") Then MinutesRow.Add("WBS_Item", Nothing)
                    If Not MinutesRow.ContainsKey("SYNCHRONIZEWHENUNIQUE") Then MinutesRow.Add("SYNCHRONIZEWHENUNIQUE", Nothing)
                    GetRowInfo(TaskIndex, LineNumber, GetRowInfoMode.Fields, MinutesRow, False, Nothing, True, False, KindAndNames.MnemonicOnly, False)
                    For Each FieldName As String In MinutesRow.Keys
                        Dim CellName As String = "IN_" & FieldName
                        VColParms = VarColsMinutes(FieldName)
                        If MinutesRow(FieldName) Is Nothing Then
                            WriteNameWithNA(TheNames(CellName))
                        Else
                            WriteName(TheNames(CellName), MinutesRow(FieldName), VColParms.FieldFormat)
                        End If
                    Next
                End If
            End If
            ' Recalculation happens after every input is written, so the RET_ names read below
            ' reflect this row's data and the current global variables.
            TheWbSet.Calculate
            Dim ModifiedRow As New Dictionary(Of String, Object)
            Dim RowModifs As New Dictionary(Of Integer, Dictionary(Of String, Object))
            NameList = TheNames.GetEnumerator
            While NameList.MoveNext
                Dim CurNode As IName = NameList.Current
                Dim nm As String = CurNode.Name
                If nm.StartsWith("RET_") Then
                    Dim FieldName As String = nm.Substring(4)
                    Dim WorkBookIDColumn As String = ""

                    Dim LineNbr As Integer = 0
                    If LineNumber = 0 Then
                        Dim WorkIdx As Integer
                        Dim FTokens As String() = FieldName.Split(".")
                        FieldName = FTokens(0)
                        WorkBookIDColumn = FTokens(1)
                        For Each WorkIdx In LocalNamesMap("WorkbookID").Keys
                            If LocalNamesMap("WorkbookID")(WorkIdx) = WorkBookIDColumn Then
                                If LineNbr = 0 Then
                                    LineNbr = WorkIdx
                                Else
                                    MyMsgBoxForAPI(String.Format(My.Resources.WorkbookIDUsedMoreThanOnce, WorkBookIDColumn), vbExclamation, My.Resources.WarningX, 0)
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    If VarColsMinutes.ContainsKey(FieldName) Then
                        If LineNumber = 0 Then
                            With VarColsMinutes(FieldName)
                                ' Warns when a result targets a unique field on a line whose
                                ' unique fields are synchronized, either by the global editing
                                ' option or by that line's own SYNCHRONIZEWHENUNIQUE value of 1.
                                ' The value is still collected below.
                                If .IsUniqueField AndAlso LineNbr <> 0 AndAlso (EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) OrElse LocalNamesMap("SYNCHRONIZEWHENUNIQUE")(LineNbr) = 1) Then
                                    MyMsgBoxForAPI(String.Format(My.Resources.MinutesWorkbookAndUniqueFields, LocalNamesMap("WBS_Item")(LineNbr), LineNbr, .ShownName, vbCrLf & "-"), vbExclamation, My.Resources.WarningX, 0)
                                End If
                            End With
                        Else
                            With VarColsMinutes(FieldName)
                                If .IsUniqueField AndAlso (EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) OrElse MinutesRow("SYNCHRONIZEWHENUNIQUE") = 1) Then
                                End If
                            End With
                        End If
                        If LineNumber = 0 Then
                            ' With no matching workbook ID there is no line to update, so this
                            ' RET_ name is dropped.
                            If LineNbr = 0 Then Continue While ' In this event, the workbook ID does not exist
                            ' All RET_ values aimed at the same line are grouped so the line is
                            ' written once.
                            If Not RowModifs.ContainsKey(LineNbr) Then RowModifs.Add(LineNbr, New Dictionary(Of String, Object))
                            ResultRow = RowModifs(LineNbr)
                        Else
                            ResultRow = ModifiedRow
                        End If

                        ' A name whose definition is the literal =0 yields no value, and its field
                        ' is left out of the result row.
                        If CurNode.RefersTo <> "=0" Then
                            VColParms = VarColsMinutes(FieldName)
                            ' Results that set kind or name columns, or any column whose ListBox
                            ' is 2 or more, set MustCheckKindsAndCurrencies, which is shared state
                            ' on the estimate.
                            Select Case VColParms.HardColumnName

                                Case "KindAndNameMT", "KindAndNameWF", "NameAndKindMT", "NameAndKindWF", "MaterialKindID", "TimeKindID", "PlannerKindID"
                                    MustCheckKindsAndCurrencies = True
                            End Select
                            If VColParms.ListBox >= 2 Then MustCheckKindsAndCurrencies = True
                            Select Case VColParms.FieldFormat
                                ' Integer results: no range gives 0, a number is converted with
                                ' CInt, and an empty cell gives 0. Any other content, such as text
                                ' or an error, adds nothing, so that field keeps its stored value.
                                Case Qdv.CommonApi.FieldFormat.NumericInteger
                                    If CurNode.RefersToRange Is Nothing Then
                                        ResultRow.Add(FieldName, 0)
                                    Else
                                        If CurNode.RefersToRange.ValueType = SpreadsheetGear.ValueType.Number AndAlso IsNumeric(CurNode.RefersToRange.Value) Then
                                            ResultRow.Add(FieldName, CInt(CurNode.RefersToRange.Value))
                                        ElseIf CurNode.RefersToRange.Value Is Nothing OrElse CurNode.RefersToRange.Value.ToString = "" Then
                                            ResultRow.Add(FieldName, 0)
                                        End If
                                    End If

                                ' Float results: an empty cell gives 0, while a missing range or
                                ' non-numeric content both store 1.0E+70 instead of leaving the
                                ' field out.
                                Case Qdv.CommonApi.FieldFormat.NumericFloat
                                    If CurNode.RefersToRange Is Nothing Then
                                        ResultRow.Add(FieldName, 1.0E+70)
                                    Else
                                        If CurNode.RefersToRange.ValueType = SpreadsheetGear.ValueType.Number AndAlso IsNumeric(CurNode.RefersToRange.Value) Then
                                            ResultRow.Add(FieldName, CDbl(CurNode.RefersToRange.Value))
                                        ElseIf CurNode.RefersToRange.Value Is Nothing OrElse CurNode.RefersToRange.Value.ToString = "" Then
                                            ResultRow.Add(FieldName, 0)
                                        Else
                                            ResultRow.Add(FieldName, 1.0E+70)
                                        End If
                                    End If
                                ' Text results: a missing range stores the literal #Error, an
                                ' empty cell stores an empty string, and anything else is stored
                                ' as its string form, so numbers become text here.
                                Case Qdv.CommonApi.FieldFormat.FreeText

                                    If CurNode.RefersToRange Is Nothing Then
                                        ResultRow.Add(FieldName, "#Error")
                                    Else
                                        If CurNode.RefersToRange.Value Is Nothing Then
                                            ResultRow.Add(FieldName, "")
                                        Else
                                            ResultRow.Add(FieldName, CurNode.RefersToRange.Value.ToString())
                                        End If
                                    End If

                                ' Date results: a numeric cell is read as an OLE Automation date
                                ' serial. A missing range or non-numeric content stores a fixed
                                ' fallback date of 1 January 1901.
                                Case Qdv.CommonApi.FieldFormat.DateTime
                                    If CurNode.RefersToRange Is Nothing Then
                                        ResultRow.Add(FieldName, New DateTime(1901, 1, 1))
                                    Else
                                        If CurNode.RefersToRange.ValueType = SpreadsheetGear.ValueType.Number AndAlso IsNumeric(CurNode.RefersToRange.Value) Then
                                            ResultRow.Add(FieldName, DateTime.FromOADate(CDbl(CurNode.RefersToRange.Value)))
                                        Else
                                            ResultRow.Add(FieldName, New DateTime(1901, 1, 1))
                                        End If
                                    End If
                            End Select
                        End If
                    End If
                End If
            End While
            ' The workbook is saved after calculation, in the Excel 97-2003 binary format, so the
            ' stored blob keeps the computed results. TheWb is set to Nothing so the Finally block
            ' does not close it twice.
            EmbeddedWorkbook = TheWb.SaveToMemory(SpreadsheetGear.FileFormat.Excel8)
            TheWb.Close
            TheWb = Nothing
            If LineNumber = 0 Then
                Dim VarName As String
                For Each RowUpdate As Integer In RowModifs.Keys
                    Dim Modified As Boolean = False
                    Try
                        For Each VarName In RowModifs(RowUpdate).Keys
                            If RowModifs(RowUpdate)(VarName) <> LocalNamesMap(VarName)(RowUpdate) Then
                                Modified = True
                                ChangesDone.WBS_item = CStr(LocalNamesMap("WBS_Item")(RowUpdate))
                                ChangesDone.LineNumber = RowUpdate
                                ChangesDone.ColumnID = VarName
                                ChangesDone.OldValue = LocalNamesMap(VarName)(RowUpdate)
                                ChangesDone.NewValue = RowModifs(RowUpdate)(VarName)
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                        Modified = True
                    End Try
                    If Modified Then
                        ' The whole dictionary of returned values for the line is written, not
                        ' only the field that differed.
                        WriteRowInfo(RowModifs(RowUpdate), TaskIndex, RowUpdate, False, False, True, False, False)
                        result = True
                    End If
                Next
            Else
                Dim ModifiedRows As Boolean = False
                Try
                    For Each FieldName As String In ModifiedRow.Keys
                        If MinutesRow(FieldName) <> ModifiedRow(FieldName) Then
                            ModifiedRows = True
                            ChangesDone.WBS_item = CStr(MinutesRow("WBS_Item"))
                            ChangesDone.LineNumber = LineNumber
                            ChangesDone.ColumnID = FieldName
                            ChangesDone.OldValue = MinutesRow(FieldName)
                            ChangesDone.NewValue = ModifiedRow(FieldName)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ModifiedRows = True
                End Try
                If ModifiedRows Then
                    WriteRowInfo(ModifiedRow, TaskIndex, LineNumber, False, False, True, False, False)
                    result = True
                End If
            End If

            ' Now update VarsUsage
            Dim CmdVarsGV As New SQLiteCommand("Select u.IDInMinutes, g.StringValue, g.DoubleValue, g.VarName " &
                                               "From GlobalVars g INNER JOIN VarsUsage u ON g.VarName = u.VarName " &
                                               "INNER JOIN Minutes m ON m.RowID = u.IDINMinutes WHERE m.ProgressStatementItBelongs = " & ProgressStatement &
                                               " AND g.ProgressStatementItBelongs = " & ProgressStatement & " AND m.Taskindex = @TaskIndex AND m.LineNumber = " & LineNumber, EstimateConnection)
            CmdVarsGV.Parameters.AddWithValue("@TaskIndex", TaskIndex)
            Dim Adaptt As New SQLiteDataAdapter(CmdVarsGV)
            Dim TheTable As New DataTable
            Adaptt.Fill(TheTable)

            ' The same command object is reused for the UPDATE. Its parameters are cleared first
            ' so that only the four update parameters remain.
            CmdVarsGV.Parameters.Clear()
            CmdVarsGV.CommandText = "UPDATE VarsUsage SET StringValue = @StringValue, DoubleValue = @DoubleValue WHERE IDInMinutes = @IDInMinutes AND VarName = @VarName"
            AddParameter2Cmd(CmdVarsGV, "@StringValue", DbType.String, 8, "")
            AddParameter2Cmd(CmdVarsGV, "@DoubleValue", DbType.Double, 8, 0)
            AddParameter2Cmd(CmdVarsGV, "@IDInMinutes", DbType.Int64, 8, 0)
            AddParameter2Cmd(CmdVarsGV, "@VarName", DbType.String, 8, "")
            ' One UPDATE per used variable, keyed by the Minutes row ID and the variable name.
            For Each TheData As System.Data.DataRow In TheTable.Rows
                CmdVarsGV.Parameters("@StringValue").Value = TheData("StringValue")
                CmdVarsGV.Parameters("@DoubleValue").Value = TheData("DoubleValue")
                CmdVarsGV.Parameters("@IDInMinutes").Value = TheData("IDInMinutes")
                CmdVarsGV.Parameters("@VarName").Value = TheData("VarName")
                CmdVarsGV.ExecuteNonQuery()
            Next
            Adaptt.Dispose()
            CmdVarsGV.Dispose()
            Finally
                ' Closes the workbook only when an exception interrupted processing before the
                ' normal close.
                If TheWb IsNot Nothing Then TheWb.Close
            End Try
        End If

        Dim UpdString As String = ""

        ' When rows changed, EmbeddedExcelNeedsCalc is set to 1. Otherwise it is reset to 0 only
        ' on request, and if not requested the flag is left as stored; the workbook blob is saved
        ' in every case.
        If result Then
            UpdString = "Update Minutes Set EmbeddedExcel = @EmbeddedExcel, EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @TaskIndex AND LineNumber = " & LineNumber
        Else
            If WithResetOfCalcFlag Then
                UpdString = "Update Minutes Set EmbeddedExcel = @EmbeddedExcel, EmbeddedExcelNeedsCalc = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @TaskIndex AND LineNumber = " & LineNumber
            Else
                UpdString = "Update Minutes Set EmbeddedExcel = @EmbeddedExcel Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @TaskIndex AND LineNumber = " & LineNumber
            End If
        End If
        Dim SaveCmd As New SQLiteCommand(UpdString, EstimateConnection)
        AddParameter2Cmd(SaveCmd, "@EmbeddedExcel", DbType.Object, 8, EmbeddedWorkbook)
        SaveCmd.Parameters.AddWithValue("@TaskIndex", TaskIndex)
        SaveCmd.ExecuteNonQuery()
        SaveCmd.Dispose()
        Return result
    End Function

#End Region
End Class

End Namespace

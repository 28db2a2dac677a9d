' Writes a dictionary of field values into one row of a task's Minutes in the SQLite estimate
' database, then carries the effects of that write through the estimate. A working copy of the
' fields is preprocessed for quantity formulas, the RowID is resolved, and an internal transaction
' is opened. Initial values are captured where later comparisons need them, and GetUpdateCommands
' turns the fields into SQL commands; when a command affects no row, the missing detail row is
' inserted and the command is run again. The rest updates class-level state
' (MustReloadOverheadCosts, MustReFreshGantt, mustrecord), set quantities, the task header's
' totals and dirty flags, and may trigger recalculation. Any failure rolls back the internal
' transaction and is rethrown as a QDAPIException with STOP_CALCULATION.
#Region "Imports"
Imports QDAPI.Extensions
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports System.Data.SQLite
Imports QDAPI.clCalculationFlags
Imports LorsaTro.Common
Imports System.Linq
Imports Qdv.CommonApi
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports QDAPI.ColumnDefiner

#End Region
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Public Functions"
    ''' <summary>
    ''' TheRowID is ByRef: when -1 it is looked up from the task index and row number, and the found
    ''' id is written back to the caller. FieldsInitial is also ByRef: a caller may pass the row's
    ''' earlier values, and when it is Nothing but needed, it is built and read here and handed
    ''' back. Row 0 is the task's header row. The returned string is an empty string whenever row is
    ''' 0 or SpecialUsage is set.
    ''' </summary>
    Private Function WriteRowInfoInternal(ByVal fields As Dictionary(Of String, Object), ByRef TheRowID As Long, ByVal taskindex As String,
                                   ByVal row As Integer,
                                   ByVal immediateupdate As Boolean,
                                   ByVal CheckEmbeddedWorkbook As Boolean,
                                   Optional ByVal AdaptQuantitiesInSet As Boolean = False,
                                   Optional ByVal SpecialUsage As Boolean = False,
                                   Optional ByVal ForUpdate As Boolean = False,
                                    Optional ByRef FieldsInitial As Dictionary(Of String, Object) = Nothing, Optional ByVal insertingArticlesOrSets As Boolean = False) As String

        ' PreProcessForFormulaOnQuantity and the AlterDate stamp work on this copy, so they leave
        ' the caller's keys untouched. Several later checks still read the original fields, and
        ' the TaskInGantt branch writes into it.
        Dim fields2 As New Dictionary(Of String, Object)(fields)

        'once all inputs are known, we may have to update formula's in the 
        'FORMULA_FOR_QUANTITY field (either directly in the field, or in the 
        'formulas for the quantities for set members)
        'This is done from here
        Dim retstr As String = ""

        ' Runs before the initial values are read and before the update commands are built, so any
        ' formula changes it makes to fields2 are written with the rest.
        PreProcessForFormulaOnQuantity(fields2, TheRowID, taskindex, row, insertingArticlesOrSets)

        ' IsHeaderSet is true only when the set-header feature flag is on and this write carries
        ' SetDepth. Later it forces the quantities of the surrounding set to be adapted.
        Dim IsHeaderSet As Boolean = False ' this gets set only if mustHandleIsHeaderOfSet is set 
        If (mustHandleIsHeaderOfSet = True) Then
            If fields2.ContainsKey("SetDepth") Then
                IsHeaderSet = True
            End If
        End If
        ' immediateupdate_ is the effective mode and can only be switched off here or by a stale
        ' header. The original immediateupdate is still used further down to choose between the
        ' incremental and deferred paths.
        Dim immediateupdate_ As Boolean = immediateupdate
        If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then 'excel workbook
            immediateupdate_ = False
        End If

        Dim DataAreWrong As String = ""
        Dim IfNotOKDataAreWrong As String = ""
        Dim NotOK As String = ""
        Dim ExtraStrMessage As String = ""
        ' Doubles single quotes so the task index can sit inside SQL literals, and treats Nothing
        ' as an empty string; for example A'B becomes A''B.
        Dim SafeTaskIndex As String = If(taskindex, "").Replace("'", "''")
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        ' With no RowID given, the row is found by progress statement, task index and line number.
        ' A missing row throws LINE_DOESNT_EXIST before any transaction is started, so there is
        ' nothing to roll back.
        If TheRowID = -1 Then
            cmd.CommandText = "SELECT RowID from Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND " _
                & "TaskIndex = '" & SafeTaskIndex & "' AND LineNumber = " & Format(row, "0")
            Dim dummy As Object = cmd.ExecuteScalar
            If dummy Is Nothing OrElse IsDBNull(dummy) Then
                retstr = ""
                cmd.Dispose()
                Throw New QDAPIException(QDAPIException.ERROR_ADDRESS.LINE_DOESNT_EXIST, "")
            Else
                TheRowID = CInt(dummy)
            End If
        End If
        If immediateupdate_ = True Then
            cmd.CommandText = "SELECT DataIsWrong from Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND " _
                & "TaskIndex = '" & SafeTaskIndex & "' AND LineNumber = 0"
            Dim dummy As Object = cmd.ExecuteScalar
            If dummy Is Nothing OrElse IsDBNull(dummy) Then
                retstr = ""
                cmd.Dispose()
                Throw New QDAPIException(QDAPIException.ERROR_ADDRESS.LINE_DOESNT_EXIST, "")
            Else
                If dummy <> 0 Then
                    immediateupdate_ = False
                End If
            End If
        End If
        Try
            ' CommitAndStartInternalTransaction is called twice, the second time with the label
            ' WriteRowInfo. The Catch block pairs this with RollbackInternalTransaction under the
            ' same TransactionsAreManual condition.
            If Not TransactionsAreManual Then
                CommitAndStartInternalTransaction("")
                CommitAndStartInternalTransaction("WriteRowInfo")
            End If

            Dim ChangesAffectTotalCost As Boolean = False
            Dim ChangesAffectSellingPrice As Boolean = False
            Dim ChangesMakeDataWrong As Boolean = False
            Dim DataAreWrongIdx As Integer = 0
            Dim initialgroupheader As Dictionary(Of String, Object) = Nothing
            ' Snapshot of the header's sum fields taken before the write. After the row is
            ' recalculated, the row's change is added onto this snapshot to produce the new header
            ' totals.
            If immediateupdate_ = True Then
                initialgroupheader = New Dictionary(Of String, Object)
                AddSumFields(initialgroupheader, False)
                GetRowInfo(taskindex, 0, GetRowInfoMode.Fields, initialgroupheader,
                           False, 0, True, False, KindAndNames.KindAndNames, True)
            End If

            ' Initial values are needed for immediate or ForUpdate writes, or when any field that
            ' drives quantities, cost or selling price per unit, or curve input periods is
            ' written. Input periods count only when SpecialUsage is off.
            Dim RequiresInitialValues As Boolean = False
            If immediateupdate Or ForUpdate Then
                RequiresInitialValues = True
            Else
                For Each key As String In fields.Keys
                    If key = "FORMULA_FOR_QUANTITY" OrElse key = QuantityRep OrElse key = "QuantityPerUnit" OrElse key = "ForcedSellingPricePerUnit" OrElse
                            key.EndsWith("_CostPerUnit") OrElse key.EndsWith("_ForcedSellingPricePerUnit") OrElse (Not SpecialUsage AndAlso key.EndsWith("_InputPerUnitPeriods")) Then
                        RequiresInitialValues = True
                    End If
                Next
            End If
            ' Only filled when the caller did not supply it. It starts from the caller's keys plus
            ' the sum fields, and GetRowInfo then overwrites every value with what is stored for
            ' the row.
            If RequiresInitialValues And FieldsInitial Is Nothing Then
                FieldsInitial = New Dictionary(Of String, Object)(fields)
                AddSumFields(FieldsInitial, False)
                ' For data rows, companion keys are requested next to the written ones: the
                ' quantity fields and SetDepth, currency columns for prices, and curve columns for
                ' period inputs. They let GetUpdateCommands and the later comparisons see the
                ' row's context.
                If row > 0 Then
                    For Each key As String In fields2.Keys
                        If key = QuantityRep Or key = "QuantityPerUnit" OrElse (mustHandleThroughPut AndAlso key = "THROUGHPUT_PACE") OrElse (mustHandleQuantityFactor AndAlso key = "QUANTITY_FACTOR") OrElse (mustHandleLocalThroughput AndAlso key = "LOCAL_THROUGHPUT") Then
                            If Not FieldsInitial.ContainsKey(QuantityRep) Then
                                FieldsInitial.Add(QuantityRep, Nothing)
                            End If
                            If Not FieldsInitial.ContainsKey("QuantityPerUnit") Then
                                FieldsInitial.Add("QuantityPerUnit", Nothing)
                            End If
                            If Not FieldsInitial.ContainsKey("SetDepth") Then
                                FieldsInitial.Add("SetDepth", Nothing)
                            End If
                        End If
                        If key = "ForcedSellingPricePerUnit" Then
                            If Not FieldsInitial.ContainsKey("CurrencyOfForcedPrice") Then
                                FieldsInitial.Add("CurrencyOfForcedPrice", Nothing)
                            End If
                        End If
                        If key.EndsWith("_CostPerUnit") Then
                            ' Cost columns stored in DataMinutesPLDetail get no currency
                            ' companion. For others, X_CostPerUnit adds X_Currency.
                            If VarColsMinutes.ContainsKey(key) AndAlso VarColsMinutes(key).FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then
                                Dim Currencykey As String = key.Replace("_CostPerUnit", "_Currency")
                                If Not FieldsInitial.ContainsKey(Currencykey) Then
                                    FieldsInitial.Add(Currencykey, Nothing)
                                End If
                            End If
                        End If
                        If key.EndsWith("_ForcedSellingPricePerUnit") Then
                            Dim Currencykey As String = ""
                            If key.EndsWith("_ForcedSellingPricePerUnit") Then
                                ' Example: Y_ForcedSellingPricePerUnit becomes
                                ' Y_CurrencyOfForcedPrice.
                                Currencykey = key.Replace("_ForcedSellingPricePerUnit", "_CurrencyOfForcedPrice")
                            Else
                                Currencykey = ForcedSellingRep(key).Replace("_ForcedSellingPricePerUnit", "_CurrencyOfForcedPrice")
                            End If
                            If Not FieldsInitial.ContainsKey(Currencykey) Then
                                FieldsInitial.Add(Currencykey, Nothing)
                            End If
                        End If
                        ' Example: Z_InputPerUnitPeriods adds Z_Curve, unless SpecialUsage is set.
                        If Not SpecialUsage AndAlso key.EndsWith("_InputPerUnitPeriods") Then
                            Dim Curvekey As String = key.Replace("_InputPerUnitPeriods", "_Curve")
                            If Not FieldsInitial.ContainsKey(Curvekey) Then
                                FieldsInitial.Add(Curvekey, Nothing)
                            End If
                        End If
                    Next
                    ' IsGroupHeader is always requested for data rows because the header-impact
                    ' test further down indexes it directly. The throughput, quantity factor and
                    ' local throughput keys are requested so the hosting-row comparison has an
                    ' initial value.
                    If Not FieldsInitial.ContainsKey("IsGroupHeader") Then FieldsInitial.Add("IsGroupHeader", Nothing)
                    If mustHandleThroughPut Then
                        If Not FieldsInitial.ContainsKey("THROUGHPUT_PACE") Then FieldsInitial.Add("THROUGHPUT_PACE", Nothing)
                        If Me.DatabaseOfEstimate Then
                            If Not FieldsInitial.ContainsKey("InternalArticleName") Then FieldsInitial.Add("InternalArticleName", Nothing)
                            If Not FieldsInitial.ContainsKey("ReferenceToInternalArticle") Then FieldsInitial.Add("ReferenceToInternalArticle", Nothing)
                        End If
                    End If
                    If mustHandleQuantityFactor Then
                        If Not FieldsInitial.ContainsKey("QUANTITY_FACTOR") Then FieldsInitial.Add("QUANTITY_FACTOR", Nothing)
                    End If
                    If mustHandleLocalThroughput Then
                        If Not FieldsInitial.ContainsKey("LOCAL_THROUGHPUT") Then FieldsInitial.Add("LOCAL_THROUGHPUT", Nothing)
                    End If
                End If
                ' Reads the current stored values of every key in FieldsInitial for this row,
                ' before any update runs.
                GetRowInfo(taskindex, row, GetRowInfoMode.Fields, FieldsInitial,
                           False, 0, True, False, KindAndNames.KindAndNames, True)
            End If

            ' Data rows get a fresh AlterDate, overwriting any passed value. The exception is a
            ' write whose only field is SetVisibility, which is not stamped.
            If row > 0 Then
                If fields2.ContainsKey("AlterDate") Then
                    fields2("AlterDate") = Now()
                Else
                    If fields2.Count <> 1 OrElse fields2.Keys(0) <> "SetVisibility" Then
                        fields2.Add("AlterDate", Now())
                    End If
                End If
            End If

            ' Returns one command per target table or column, each paired with its RowID,
            ' SetOfField and ColumnID. The ByRef flags report whether the change touches total
            ' cost, selling price or data validity, and they drive every later propagation step.
            Dim ListOfCommands As Dictionary(Of SQLiteCommand, WriteCommandInfo) = GetUpdateCommands(fields2, FieldsInitial, taskindex, row, TheRowID,
                                                                                               ChangesAffectTotalCost, ChangesAffectSellingPrice, DataAreWrongIdx, ChangesMakeDataWrong, ForUpdate)
            ' In the workbook task of an estimate database, the edited row is flagged at once with
            ' SetDataIsWrongFlags when cost, price or validity is affected.
            If DatabaseOfEstimate And taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" AndAlso (ChangesMakeDataWrong Or ChangesAffectTotalCost Or ChangesAffectSellingPrice) Then
                SetDataIsWrongFlags("RowID = " & TheRowID, ChangesMakeDataWrong Or ChangesAffectTotalCost, 1, True, True, Nothing)
            End If
            'treat task in gantt
            If fields.ContainsKey("TaskInGantt") Then
                ' A non-empty string is mapped to its Gantt key. If AdaptCorrespondingKeyInGantt
                ' fails, the literal #Error is stored instead. Empty strings are turned into
                ' Nothing in the caller's dictionary before WriteTaskInGantt is called, and
                ' non-string values are passed through as they are.
                If TypeOf (fields("TaskInGantt")) Is String AndAlso fields("TaskInGantt") <> "" Then
                    Dim TaskInGanttValue As String = ""
                    If Not AdaptCorrespondingKeyInGantt(TheRowID, fields("TaskInGantt"), taskindex) Then
                        TaskInGanttValue = "#Error"
                    Else
                        TaskInGanttValue = fields("TaskInGantt")
                    End If
                    cmd.CommandText = "Update Minutes Set TaskInGantt = '" & TaskInGanttValue.Replace("'", "''") & "' Where RowID = " & TheRowID
                    cmd.ExecuteNonQuery()
                Else
                    If TypeOf (fields("TaskInGantt")) Is String Then fields("TaskInGantt") = Nothing
                    WriteTaskInGantt(TheRowID, fields("TaskInGantt"))
                End If
            End If
            ' An UPDATE that affects no row means the detail row for that set or column does not
            ' exist yet. The branches below insert it and rerun the command. The prefix tests are
            ' ordered so the longer ones win: "update dataminutespldetail" and the
            ' plannerdataiswrong flag update are checked before the shorter "update
            ' dataminutespl".
            For Each cm1 As SQLiteCommand In ListOfCommands.Keys
                Dim extracmd As String = ""
                If cm1.ExecuteNonQuery = 0 Then
                    Dim cmd2 As New SQLiteCommand("", EstimateConnection)
                    ' A Minutes update that hits nothing cannot be repaired by an insert. Every
                    ' command is disposed and the loop stops, so the remaining commands are not
                    ' run.
                    If cm1.CommandText.ToLower.StartsWith("update minutes") Then
                        cmd2.Dispose()
                        For Each remaining As SQLiteCommand In ListOfCommands.Keys
                            remaining.Dispose()
                        Next
                        Exit For
                    ElseIf cm1.CommandText.ToLower.StartsWith("update dataminutespl set  plannerdataiswrong = 1 where") Then
                        cmd2.Dispose()
                        cm1.Dispose()
                        Continue For
                    ElseIf cm1.CommandText.ToLower.StartsWith("update dataminutesmt") Then
                        ' The new material row takes its default kind from the set's _KindID
                        ' column and the master currency. Header rows (row 0) get only the key
                        ' columns. The task's embedded workbooks are marked as needing
                        ' calculation.
                        Dim colinf As ColumnDefiner = VarColsMinutes(ListOfCommands(cm1).SetOfField & "_KindID")
                        If row = 0 Then
                            extracmd = "Insert INTO DataMinutesMT (IDInMinutes,SetOfFields) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).SetOfField & "')"
                        Else
                            extracmd = "Insert INTO DataMinutesMT (IDInMinutes,SetOfFields,MaterialKindID,CurrencyMT) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).SetOfField & "', '" & colinf.DefaultValueTextField & "', '" & MasterCurrency & "')"
                        End If
                        SQLiteExecNonQuery("Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = '" & SafeTaskIndex & "' AND NOT EmbeddedExcel IS NULL", cmd2)
                    ElseIf cm1.CommandText.ToLower.StartsWith("update dataminuteswf") Then
                        Dim colinf As ColumnDefiner = VarColsMinutes(ListOfCommands(cm1).SetOfField & "_KindID")
                        If row = 0 Then
                            extracmd = "Insert INTO DataMinutesWF (IDInMinutes,SetOfFields) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).SetOfField & "')"
                        Else
                            extracmd = "Insert INTO DataMinutesWF (IDInMinutes,SetOfFields,TimeKindID) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).SetOfField & "', '" & colinf.DefaultValueTextField & "')"
                        End If
                        SQLiteExecNonQuery("Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = '" & SafeTaskIndex & "' AND NOT EmbeddedExcel IS NULL", cmd2)
                    ElseIf cm1.CommandText.ToLower.StartsWith("update dataminutespldetail") Then
                        Dim colinf As ColumnDefiner = VarColsMinutes(ListOfCommands(cm1).ColumnID)
                        ' Position is taken from the text after "Position = " in the command, for
                        ' example "... Position = 3" gives 3. This relies on that clause ending
                        ' the command text.
                        Dim Position As String = cm1.CommandText.Substring(cm1.CommandText.IndexOf("Position = ") + 11).Trim
                        extracmd = "Insert INTO DataMinutesPLDetail (IDInMinutes,ColumnID,SetOfFields, Position) Values(" & ListOfCommands(cm1).RowID & ",'" & colinf.ColumnId & _
                            "','" & colinf.SetOfFields & "', " & Position & ")"
                        'check if some info for a setoffields is first without a col (i.e. we need a default row in table DataMinutesPL)
                        'We check this by counting the rows for the setoffields in DataMinutesPL
                        Dim cmd3 As New SQLiteCommand("Select count(*) from DataMinutesPL Where IdInMinutes = " & ListOfCommands(cm1).RowID & " AND SetOfFields = '" & colinf.SetOfFields & "'", EstimateConnection)
                        ' A detail value can arrive before its set has a DataMinutesPL row, so a
                        ' default parent row is inserted first, with the same defaults as the
                        ' plain DataMinutesPL branch.
                        If cmd3.ExecuteScalar = 0 Then
                            Dim setoffields As String = colinf.SetOfFields
                            colinf = VarColsMinutes(setoffields & "_KindID")
                            Dim extracmd2 As String = ""
                            If row = 0 Then
                                extracmd2 = "Insert INTO DataMinutesPL (IDInMinutes,SetOfFields) Values(" & ListOfCommands(cm1).RowID & ",'" & setoffields & "')"
                            Else
                                extracmd2 = "Insert INTO DataMinutesPL (IDInMinutes,SetOfFields,PlannerKindID, CurrencyPL) Values(" & ListOfCommands(cm1).RowID & ",'" & setoffields & "', '" & colinf.DefaultValueTextField & "', '" & MasterCurrency & "')"
                            End If
                            SQLiteExecNonQuery(extracmd2, cmd2)
                            SQLiteExecNonQuery("Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = '" & SafeTaskIndex & "' AND NOT EmbeddedExcel IS NULL", cmd2)
                        End If
                        cmd3.Dispose()
                    ElseIf cm1.CommandText.ToLower.StartsWith("update dataminutespl") Then
                        Dim colinf As ColumnDefiner = VarColsMinutes(ListOfCommands(cm1).SetOfField & "_KindID")
                        If row = 0 Then
                            extracmd = "Insert INTO DataMinutesPL (IDInMinutes,SetOfFields) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).SetOfField & "')"
                        Else
                            extracmd = "Insert INTO DataMinutesPL (IDInMinutes,SetOfFields,PlannerKindID,CurrencyPL) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).SetOfField & "', '" & colinf.DefaultValueTextField & "', '" & MasterCurrency & "')"
                        End If
                        SQLiteExecNonQuery("Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = '" & SafeTaskIndex & "' AND NOT EmbeddedExcel IS NULL", cmd2)
                    ElseIf cm1.CommandText.ToLower.StartsWith("update dataminutesextended") Then
                        extracmd = "Insert INTO DataMinutesExtended (IDInMinutes,ColumnID) Values(" & ListOfCommands(cm1).RowID & ",'" & ListOfCommands(cm1).ColumnID & "')"
                    End If
                    ' After the missing row is inserted, the original UPDATE is run again so the
                    ' values land in the new row.
                    If extracmd <> "" Then
                        SQLiteExecNonQuery(extracmd, cmd2)
                        cm1.ExecuteNonQuery()
                    End If
                    cmd2.Dispose()
                End If
                ' Each command is disposed once handled. Commands are owned by this loop after
                ' GetUpdateCommands returns them.
                cm1.Dispose()
            Next
            ' Writing InternalArticleName in an estimate database always flags the row as wrong,
            ' whatever flags GetUpdateCommands returned.
            If DatabaseOfEstimate AndAlso fields2.ContainsKey("InternalArticleName") Then
                SetDataIsWrongFlags("RowID = " & TheRowID, True, 1, True, True, Nothing)
            End If
            Dim embeddedworkbookHasChanged As Boolean = False
            ' When the EmbeddedExcel field itself is written, the workbook is adapted. Otherwise
            ' the method checks whether the written fields are workbook inputs, and that result
            ' can trigger the incremental recalculation below.
            If CheckEmbeddedWorkbook Then
                If fields2.ContainsKey("EmbeddedExcel") Then
                    EmbeddedWorkbookAdapted(TheRowID, taskindex, row, fields2("EmbeddedExcel"))
                Else
                    embeddedworkbookHasChanged = EmbeddedWorkbookCheckInputChanged(TheRowID, taskindex, row, fields2)
                    CheckAndSetMinutesWorkbookNeedsCalc(taskindex, fields2)
                End If
            End If
            ' Cached set and group results are cleared when cost or price changes. In the workbook
            ' task, everything is cleared (empty task index, row -1); otherwise only what concerns
            ' this task and row.
            If ChangesAffectSellingPrice Or ChangesAffectTotalCost Then
                If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then
                    RemoveCalculatedDataForSetsAndGroups("", -1, 1)
                Else
                    'we should force even if headings of sets are locked
                    RemoveCalculatedDataForSetsAndGroups(taskindex, row, 1)
                End If
            End If

            ' Scanned only while the flag is still false. Any written column that is one of the
            ' listed kind or classification columns, is a list box (ListBox >= 2) or feeds GetData
            ' formulas sets it. VarColsMinutes must know every key, AlterDate included.
            If MustReloadOverheadCosts = False Then
                For Each key As String In fields2.Keys
                    Dim colinfo As ColumnDefiner = VarColsMinutes(key)
                    Dim colname As String = colinfo.HardColumnName
                    Select Case colname
                        Case "MaterialKindID", "TimeKindID", "PlannerKindID",
                            "Family", "Manufacturer", "Supplier",
                            "UserDefinedField", "TaskInGantt", "CurrencyMT"
                            MustReloadOverheadCosts = True
                            Exit For
                        Case Else
                            If colinfo.ListBox >= 2 OrElse FieldsUsedInGetDataFormulas.Contains(key) Then
                                MustReloadOverheadCosts = True
                                Exit For
                            End If
                    End Select
                Next
            End If

            ' Requests a Gantt refresh when the Gantt feature is on and a task link, set start
            ' date or set duration column was written.
            If GanttFeature <> clOptions.GanttFeatureOptions.No AndAlso MustReFreshGantt = False Then
                For Each key As String In fields2.Keys
                    Dim colname As String = VarColsMinutes(key).ColumnId
                    If colname = "TaskInGantt" OrElse colname = "Gantt_SetStartDate" OrElse colname = "Gantt_SetDuration" Then
                        MustReFreshGantt = True
                        Exit For
                    End If
                Next
            End If


            ' The remaining propagation runs only for data rows written without SpecialUsage.
            ' Header writes, including the recursive one below, skip it.
            If row > 0 AndAlso SpecialUsage = False Then
                If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput OrElse (mustHandleIsHeaderOfSet AndAlso IsHeaderSet = True) Then

                    If DatabaseOfEstimate AndAlso (mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput) Then
                        ' In the workbook sheet, the hosting rows are refreshed when throughput
                        ' pace, quantity factor, local throughput or a non-empty internal article
                        ' name differs from its initial value. For example, THROUGHPUT_PACE going
                        ' from 2 to 3 triggers it, while clearing the article name does not.
                        If taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" Then 'excel work sheet
                            Dim MustCheckHostingRows As Boolean = False
                            If Not FieldsInitial Is Nothing AndAlso Not fields Is Nothing Then
                                If mustHandleThroughPut AndAlso FieldsInitial.ContainsKey("THROUGHPUT_PACE") AndAlso fields.ContainsKey("THROUGHPUT_PACE") Then
                                    Dim ThroughputPaceInitial As Double = FieldsInitial("THROUGHPUT_PACE")
                                    Dim ThroughputPace As Double = fields("THROUGHPUT_PACE")
                                    If ThroughputPaceInitial <> ThroughputPace Then
                                        MustCheckHostingRows = True
                                    End If
                                End If
                                If mustHandleQuantityFactor AndAlso Not MustCheckHostingRows AndAlso FieldsInitial.ContainsKey("QUANTITY_FACTOR") AndAlso fields.ContainsKey("QUANTITY_FACTOR") Then
                                    Dim QuantityFactorInitial As Double = FieldsInitial("QUANTITY_FACTOR")
                                    Dim QuantityFactor As Double = fields("QUANTITY_FACTOR")
                                    If QuantityFactorInitial <> QuantityFactor Then
                                        MustCheckHostingRows = True
                                    End If
                                End If
                                If mustHandleLocalThroughput AndAlso Not MustCheckHostingRows AndAlso FieldsInitial.ContainsKey("LOCAL_THROUGHPUT") AndAlso fields.ContainsKey("LOCAL_THROUGHPUT") Then
                                    Dim LocalThroughputInitial As Double = FieldsInitial("LOCAL_THROUGHPUT")
                                    Dim LocalThroughput As Double = fields("LOCAL_THROUGHPUT")
                                    If LocalThroughputInitial <> LocalThroughput Then
                                        MustCheckHostingRows = True
                                    End If
                                End If
                                If Not MustCheckHostingRows AndAlso FieldsInitial.ContainsKey("InternalArticleName") AndAlso fields.ContainsKey("InternalArticleName") Then
                                    Dim InternalArticleNameInitial As String = FieldsInitial("InternalArticleName").trim
                                    Dim InternalArticleName As String = fields("InternalArticleName").trim
                                    If InternalArticleName <> "" AndAlso InternalArticleName <> InternalArticleNameInitial Then
                                        MustCheckHostingRows = True
                                    End If
                                End If
                            End If
                            If MustCheckHostingRows = True Then
                                UpdateHostingRowsForReference(row)
                            End If
                        End If
                    End If

                    ' Set quantities are recomputed when a row that was in a set (initial SetDepth
                    ' > 0) changes depth, for example 2 to 0, or when a set header is written. The
                    ' set bounds are found using the initial depth, which is 0 when it was not
                    ' compared.
                    If AdaptQuantitiesInSet Then
                        Dim SetDepth As Integer = 0
                        Dim SetDepthInitial As Integer = 0
                        Dim MustRecomputeQuantitiesInSet As Boolean = False
                        If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput OrElse (mustHandleIsHeaderOfSet AndAlso IsHeaderSet = True) Then
                            If Not FieldsInitial Is Nothing AndAlso Not fields Is Nothing AndAlso FieldsInitial.ContainsKey("SetDepth") AndAlso fields.ContainsKey("SetDepth") Then
                                SetDepthInitial = FieldsInitial("SetDepth")
                                SetDepth = fields("SetDepth")
                                If SetDepthInitial > 0 AndAlso SetDepthInitial <> SetDepth Then
                                    MustRecomputeQuantitiesInSet = True
                                End If
                            End If
                        End If
                        If MustRecomputeQuantitiesInSet OrElse (mustHandleIsHeaderOfSet AndAlso IsHeaderSet = True) Then
                            Dim TopRow As Integer = 0
                            Dim BottomRow As Integer = 0
                            GetTopAndBottomRowsOfSet(taskindex, row, TopRow, BottomRow, SetDepthInitial)
                            AdaptQuantitiesInSets2(taskindex, TopRow, BottomRow)
                        End If
                    End If
                End If

                Dim ChangeAffectsSellingPrice_ As Boolean = False
                Dim ChangeAffectsTotalCosts_ As Boolean = False

                Dim ChangesAffectGroupHeader As Boolean
                ChangesAffectGroupHeader = False
                ' Quantities are checked against the set only when the change invalidates data and
                ' set adaptation was requested. A true result counts as affecting the group
                ' header.
                If ChangesMakeDataWrong And AdaptQuantitiesInSet Then
                    ChangesAffectGroupHeader = CheckAndAdaptQuantities(taskindex, row, row, False)
                End If
                ' Without initial values, or when the row is itself a group header, the change is
                ' treated as affecting the header, which rules out the incremental path.
                If FieldsInitial Is Nothing OrElse FieldsInitial("IsGroupHeader") > 0 Then
                    ChangesAffectGroupHeader = True
                End If
                'In some screens (side info), we display global in sum columns which takes info from located in columns.
                'if such columns are in the passed column and such sumcolumns are nosplit and impact the global amount, we must do a global recalc
                Dim MustDoGlobalRecalc As Boolean = False
                ' Writing any column summed as normal, weighted or special sum forces a global
                ' recalculation instead of an incremental header adjustment.
                For Each key As String In fields2.Keys
                    Dim colinf As ColumnDefiner = VarColsMinutes(key)
                    Dim SumType As ColumnDefiner.ESumType = colinf.SumType
                    Select Case SumType
                        Case ESumType.NormalSum, ESumType.WeightedSum, ESumType.SpecialSum
                            MustDoGlobalRecalc = True
                            Exit For
                        Case Else
                    End Select
                Next
                ' Incremental path: it needs immediateupdate, no header impact and no global
                ' recalc. The row's embedded workbook and spreadsheet formulas are recalculated
                ' first, so the row's new totals can be read back.
                If (ChangesAffectTotalCost Or ChangesAffectSellingPrice Or embeddedworkbookHasChanged) AndAlso (immediateupdate And Not ChangesAffectGroupHeader And Not MustDoGlobalRecalc) Then
                    Try
                        CalculateEmbeddedWorkbooks(taskindex, row, False, False, Nothing)
                        CalcRowsWithSpreadsheet(taskindex, row, CalcMode.All, False, 0, 0, False, False, 0, False)
                    Catch ex As QDAPIException
                        Throw ex
                    End Try
                    ' The header adjustment needs the header snapshot, which exists only when
                    ' immediateupdate_ stayed true: not the workbook task, and a header that was
                    ' not stale.
                    If immediateupdate_ Then
                        'in minutes in a set template, the amount in header can be adapted by the user and
                        'the quantity to be calculated correctly.
                        'We have to then take into account the changes done in the quantities in the set and 
                        'apply them on the header
                        Dim MinutesHeader As New Dictionary(Of String, Object)
                        AddSumFields(MinutesHeader, False)
                        GetRowInfo(taskindex, row, GetRowInfoMode.Fields, MinutesHeader,
                                   False, 0, True, False, KindAndNames.KindAndNames, True)

                        ' For every sum field, header = header + new - old, applied per position
                        ' for positioned columns. For example, a header of 100 with a row going
                        ' from 10 to 15 becomes 105. A magnitude of 1E+40 or more on either side
                        ' sets the header to the special value 1E+70 and raises the matching
                        ' affects flag.
                        For Each key As String In MinutesHeader.Keys
                            If TypeOf (MinutesHeader(key)) Is Dictionary(Of Integer, Object) Then
                                Dim minutedct As Dictionary(Of Integer, Object) = CType(MinutesHeader(key), Dictionary(Of Integer, Object)) 'new values
                                Dim setdct As Dictionary(Of Integer, Object) = CType(FieldsInitial(key), Dictionary(Of Integer, Object)) 'initial values
                                Dim groupdct As Dictionary(Of Integer, Object) = CType(initialgroupheader(key), Dictionary(Of Integer, Object)) ' header initial value
                                For position As Integer = 0 To VarColsMinutes(key).NrOfPositions - 1
                                    Dim NewVal As Double = 0
                                    Dim OldVal As Double = 0
                                    Dim AmountInHeader As Double = 0
                                    If minutedct.ContainsKey(position) Then
                                        NewVal = minutedct(position)
                                    End If
                                    If setdct.ContainsKey(position) Then
                                        OldVal = setdct(position)
                                    End If
                                    If groupdct.ContainsKey(position) Then
                                        AmountInHeader = groupdct(position)
                                    End If
                                    If Math.Abs(AmountInHeader) < 1.0E+40 And Math.Abs(NewVal) < 1.0E+40 Then
                                        'add now to the amount in the header, the difference between 
                                        'the two values
                                        AmountInHeader = AmountInHeader + NewVal - OldVal
                                    Else
                                        ' if any of the values is too big it maps onto the special value 1E+70
                                        If Math.Abs(AmountInHeader) >= 1.0E+40 Then
                                            AmountInHeader = 1.0E+70
                                            ChangeAffectsSellingPrice_ = True
                                        End If
                                        If Math.Abs(NewVal) >= 1.0E+40 Then
                                            AmountInHeader = 1.0E+70
                                            ChangeAffectsTotalCosts_ = True
                                        End If
                                    End If
                                    If groupdct.ContainsKey(position) Then
                                        groupdct(position) = AmountInHeader
                                    Else
                                        groupdct.Add(position, AmountInHeader)
                                    End If
                                Next
                            Else
                                If Math.Abs(initialgroupheader(key)) < 1.0E+40 And
                                    Math.Abs(MinutesHeader(key)) < 1.0E+40 Then
                                    initialgroupheader(key) += MinutesHeader(key) - FieldsInitial(key)
                                Else
                                    If Math.Abs(initialgroupheader(key)) >= 1.0E+40 Then
                                        initialgroupheader(key) = 1.0E+70
                                        ChangeAffectsSellingPrice_ = True
                                    End If
                                    If Math.Abs(MinutesHeader(key)) >= 1.0E+40 Then
                                        initialgroupheader(key) = 1.0E+70
                                        ChangeAffectsTotalCosts_ = True
                                    End If
                                End If
                            End If
                        Next
                        ' The adjusted totals are written to row 0 through a recursive call with
                        ' immediateupdate and CheckEmbeddedWorkbook off and SpecialUsage on.
                        ' Because row is 0, the recursion stops after the write.
                        WriteRowInfoInternal(initialgroupheader, -1, taskindex, 0, False, False, False, True, False, Nothing, insertingArticlesOrSets)
                        ' BoQ items linked to this task receive the new header selling and cost
                        ' totals, formatted with a dot decimal. The BoQ is then recomputed.
                        SQLiteExecNonQuery("UPDATE BoQ SET " _
                                    & "BOQSellingDataFromMinute = " & CommonFunctions.FormatWithDot(initialgroupheader("GroupSellingTotalPrice")) & ", " _
                                    & "BOQCostDataFromMinute = " & CommonFunctions.FormatWithDot(initialgroupheader("TotalCost")) _
                                    & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") _
                                    & " AND BOQLinkedToParent = '" & SafeTaskIndex & "'", cmd)
                        ComputeBoQOnly(False, False, taskindex, False)
                    End If
                End If

                ' Reached only when the incremental adjustment saturated the header's selling side
                ' but not its cost side. The dirty flags are set here because the header can no
                ' longer be trusted.
                If ChangeAffectsTotalCosts_ = False And ChangeAffectsSellingPrice_ = True Then
                    'The flags to signal the need to recalculate at project level and in BoQ are supposed to take into account both selling price
                    'and total costs. In a lot of screens, you do not mix up selling prices and total costs, so that you have a
                    'flag SellingDataIsWrong and a flag DataIsWrong.
                    'However, in Minutes, everything is in one screen and since massive changes can easily occur, you can end up with both 
                    'selling prices affected and costs affected, for example when a set is put in the header and then the amount per item
                    'inside of it is changed.
                    'So these flags are only set here if there can be only a selling price change or only a cost change.
                    If ChangesAffectTotalCost Then
                        ' A cost change sets both header flags and marks the header's embedded
                        ' workbook for calculation when one exists. A price-only change sets just
                        ' SellingDataIsWrong. The matching BoQ flags follow in both cases.
                        SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SellingDataIsWrong = 1, DataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber = 0", SafeTaskIndex), cmd)
                        SetBoQIsWrongFlags(True, taskindex)
                    ElseIf ChangesAffectSellingPrice Then
                        SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber = 0", SafeTaskIndex), cmd)
                        SetBoQIsWrongFlags(False, taskindex)
                    End If
                End If
                ' Deferred path: without an incremental update, or when the header or global sums
                ' are affected, the header and BoQ are flagged as wrong, using the same rules as
                ' above.
                If Not immediateupdate OrElse ChangesAffectGroupHeader OrElse MustDoGlobalRecalc Then
                    If ChangesAffectTotalCost Then
                        SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SellingDataIsWrong = 1, DataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber = 0", SafeTaskIndex), cmd)
                        SetBoQIsWrongFlags(True, taskindex)
                    ElseIf ChangesAffectSellingPrice Then
                        SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber = 0", SafeTaskIndex), cmd)
                        SetBoQIsWrongFlags(False, taskindex)
                    End If

                    If ChangesAffectGroupHeader OrElse MustDoGlobalRecalc Then
                        ' Recalculation happens only when the CalculateAfterEditingInMinutes flag
                        ' is on. The workbook task recalculates all its rows (-1) in cost mode,
                        ' and every other task index goes through ComputeTask.
                        If immediateupdate AndAlso CalculationFlags.GetFlag(clCalculationFlags.FL.CalculateAfterEditingInMinutes) Then
                            Try
                                Select Case taskindex
                                    Case "YYYYYYYYYYYYYYYYYYYYYYYY"
                                        CalculateEmbeddedWorkbooks(taskindex, -1, False, False, Nothing)
                                        CalcRowsWithSpreadsheet(taskindex, -1, CalcMode.Costs, False, 0, 0, False, False, 0, False)
                                    Case "ZZZZZZZZZZZZZZZZZZZZZZZZ"
                                        ComputeTask(taskindex, False, False)
                                    Case Else
                                        ComputeTask(taskindex, False, False)
                                End Select
                            Catch ex As QDAPIException
                                Throw ex
                            End Try
                        End If
                    End If
                End If

                ' The returned text joins the non-empty messages with line breaks, in a fixed
                ' order: data-wrong text, then not-OK text, then extra message.
                DataAreWrong = IfNotOKDataAreWrong
                If NotOK <> "" Then
                    If DataAreWrong <> "" Then
                        DataAreWrong &= vbNewLine & NotOK
                    Else
                        DataAreWrong = NotOK
                    End If
                End If
                If ExtraStrMessage <> "" Then
                    If DataAreWrong <> "" Then
                        DataAreWrong &= vbNewLine & ExtraStrMessage
                    Else
                        DataAreWrong = ExtraStrMessage
                    End If
                End If
                retstr = DataAreWrong
            End If
            ' mustrecord is raised for undo on every write except one whose only field is
            ' SetVisibility. This is judged on the caller's fields and applies to header writes as
            ' well.
            If fields.Count = 1 Then
                Dim fieldname As String = fields.Keys(0)
                If fieldname <> "SetVisibility" Then
                    'set mustrecord to true for undo
                    'even if the setting is not recorded in minutes the change needs to be remembered
                    mustrecord = True
                End If
            Else
                mustrecord = True
            End If


        Catch ex As Exception
            ' Every failure, including QDAPIException, rolls back the internal transaction when
            ' transactions are not manual, clears RollBackInfo, and is rethrown wrapped as
            ' STOP_CALCULATION.
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            retstr = ""
            cmd.Dispose()
            Throw New QDAPIException(QDAPIException.ERROR_ADDRESS.STOP_CALCULATION, ex)
        End Try
        ' The shared command serves the lookups and header SQL, so it is disposed only once every
        ' step has finished.
        cmd.Dispose()
        Return retstr
    End Function

#End Region

End Class
End Namespace

' Writes the formula results computed for one estimate row back into the SQLite estimate database,
' comparing each new value with the row's current data before writing. Values come from row 1 of
' one of two calculation value sets held in RowQueries, and they are routed to several targets in
' turn: the main minutes row, per-set MT, WF and PL rows, PL detail positions and extended
' columns. Each target uses a prepared update command held in RowQueries, and when an update
' touches no row an insert is done instead. Side effects land in class-level flags such as
' MustCheckKindsAndCurrencies and MustReFreshGantt. The ByRef arguments report kind changes and
' insert counts, and the returned Boolean reports whether certain values changed.
Imports System.Data.SQLite

Namespace QDAPI
    Partial Public Class Estimate
        Implements IDisposable

        ''' <summary>
        ''' drow holds the current data, and a column's value is read as
        ''' drow(ViewFields(ColumnID))(ColumnID), so ViewFields must map every written column ID to
        ''' the index of the DataRow that holds it. DetailTable holds the current PD values keyed by
        ''' column ID and then by position. NrOfInsertions is only ever incremented, so a caller can
        ''' add up inserts over many rows. KindIdsAdapted is only ever set to True here, never
        ''' cleared. The result is True only for the changes named in the branches below, not for
        ''' every change that is written.
        ''' </summary>
        Private Function AdaptWithResultsOfCalc(queries As RowQueries, RowID As Long, drow() As DataRow, ResultOfDbase As Boolean, ByRef KindIdsAdapted As Boolean, DetailTable As Dictionary(Of String, Dictionary(Of Integer, Double)), ForPLDetail As Boolean, ByRef NrOfInsertions As Integer) As Boolean
            Dim result As Boolean = False
            Dim calcVal As SpreadsheetGear.Advanced.Cells.IValues
            With queries
                ' ResultOfDbase selects the value set, and it also changes the rules later on: MT
                ' and WF rows are then inserted whenever their update misses, and extended columns
                ' with SumGroupsKind 1, 6 or 7 are written even when they have no formula.
                If ResultOfDbase Then
                    calcVal = .CalculationValues2
                Else
                    calcVal = .CalculationValues1
                End If
                ' Every formula field's parameter is bound on each pass, but the single main
                ' update runs only if at least one compared value differs.
                Dim MinutesRowChanged As Boolean = False
                If Not .MinutesUpdCmd Is Nothing Then
                    .MinutesUpdCmd.Parameters("@RowID").Value = RowID
                    For Each map In .FieldsMinutes.Values
                        ' Fields without a formula are neither compared nor bound here.
                        If map.formula Then
                            ' This runs before any comparison, so every PL row of this minutes row
                            ' is flagged wrong on each call. It happens whenever Quantity is
                            ' formula-driven, timeframe sets exist and per-timeframe details are
                            ' off, even if the quantity is unchanged.
                            If map.ColumnID = "Quantity" AndAlso SetsWithTimeFrames.Count > 0 AndAlso Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                                Dim sqlText As String = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where IDInMinutes = " & RowID
                                Dim sqlcmd As New SQLiteCommand(sqlText, EstimateConnection)
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.Dispose()
                            End If
                            ' LineColor is stored as a character: the number (NaN becomes 0) is
                            ' turned into @ColorChar by GetColorChar. The change test still
                            ' compares the numeric value held in drow.
                            If map.ColumnID = "LineColor" Then
                                Dim NewValue As Double = calcVal(1, map.Position).Number
                                If Double.IsNaN(NewValue) Then
                                    NewValue = 0.0
                                End If
                                .MinutesUpdCmd.Parameters("@ColorChar").Value = GetColorChar(NewValue)
                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                    result = True
                                    MinutesRowChanged = True
                                End If
                            ElseIf map.fieldformat = Qdv.CommonApi.FieldFormat.CopyValue Then
                                Dim NewValue As String = calcVal(1, map.Position).Text
                                If NewValue Is Nothing Then
                                    NewValue = "#Error"
                                End If
                                ' On the compensation row, CurrencyOfForcedPrice keeps its stored
                                ' value. The parameter is rebound to the drow value and no change
                                ' is recorded for it.
                                If CompensationRowID = RowID AndAlso map.ColumnID = "CurrencyOfForcedPrice" Then
                                    .MinutesUpdCmd.Parameters("@" + map.Hardfieldname).Value = drow(.ViewFields(map.ColumnID))(map.ColumnID)
                                Else
                                    .MinutesUpdCmd.Parameters("@" + map.Hardfieldname).Value = NewValue
                                    ' A changed text field marks the row for update but does not
                                    ' set the function result.
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                        MinutesRowChanged = True
                                        ' A new forced-price currency makes the kind and currency
                                        ' checks run again later.
                                        If map.ColumnID = "CurrencyOfForcedPrice" Then
                                            MustCheckKindsAndCurrencies = True
                                            KindIdsAdapted = True
                                        End If
                                        ' Gantt keys are renamed at once, passing the new text and
                                        ' an empty string.
                                        If map.ColumnID = "TaskInGantt" Then
                                            AdaptCorrespondingKeyInGantt(RowID, NewValue, "")
                                        End If
                                    End If
                                End If
                            ElseIf map.fieldformat = Qdv.CommonApi.FieldFormat.Date Then
                                ' Date results are OLE Automation date numbers and are stored as
                                ' Julian days. If FromOADate throws, for example on NaN or an
                                ' out-of-range value, 1 January 1901 is used instead. Date changes
                                ' do not set the function result.
                                Dim NewValue As Double = calcVal(1, map.Position).Number
                                Try
                                    NewValue = Common.JulianDayFromDateTime(Date.FromOADate(NewValue), 0)
                                Catch ex As Exception
                                    NewValue = Common.JulianDayFromDateTime(New Date(1901, 1, 1), 0)
                                End Try
                                .MinutesUpdCmd.Parameters("@" + map.Hardfieldname).Value = NewValue
                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                    MinutesRowChanged = True
                                    ' A changed Gantt start date asks for a Gantt refresh.
                                    If map.ColumnID = "Gantt_SetStartDate" Then
                                        MustReFreshGantt = True
                                    End If
                                End If
                            Else
                                ' For numeric fields, NaN is replaced by 1.0E+70 before it is
                                ' stored and compared, so an erroring cell still gets a concrete
                                ' stored value.
                                Dim NewValue As Double = calcVal(1, map.Position).Number
                                If Double.IsNaN(NewValue) Then
                                    NewValue = 1.0E+70
                                End If
                                ' On the compensation row, the forced selling price and its switch
                                ' keep their stored values. Continue For skips the comparison, so
                                ' they never mark the row as changed.
                                If CompensationRowID = RowID Then
                                    If map.ColumnID = "ForcedSellingPricePerUnit" OrElse map.ColumnID = "TakeForcedSellingPrice" Then
                                        .MinutesUpdCmd.Parameters("@" + map.Hardfieldname).Value = drow(.ViewFields(map.ColumnID))(map.ColumnID)
                                        Continue For
                                    End If
                                End If
                                .MinutesUpdCmd.Parameters("@" + map.Hardfieldname).Value = NewValue
                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                    ' A change to SumForced alone triggers the update but leaves
                                    ' the function result False.
                                    If map.ColumnID <> "SumForced" Then
                                        result = True
                                    End If
                                    MinutesRowChanged = True
                                    If map.ColumnID = "Gantt_SetDuration" Then
                                        MustReFreshGantt = True
                                    End If
                                End If
                            End If
                        End If
                    Next map
                    ' One update per row writes all bound parameters together.
                    If MinutesRowChanged Then
                        .MinutesUpdCmd.ExecuteNonQuery()
                    End If
                End If

                ' MT data is kept per set of fields: FieldsMinutesMT and MinutesMTUpdCmd share the
                ' set name as their key, so each set has its own prepared command.
                If .MinutesMTUpdCmd IsNot Nothing AndAlso .MinutesMTUpdCmd.Count > 0 Then

                    For Each sof In .FieldsMinutesMT
                        ' The change flag resets for each set, so only the sets that changed are
                        ' written.
                        Dim MinutesMTFieldChanged As Boolean = False
                        Dim SetOfFields As String = sof.Key
                        .MinutesMTUpdCmd(SetOfFields).Parameters("@IDInMinutes").Value = RowID
                        .MinutesMTUpdCmd(SetOfFields).Parameters("@SetOfFields").Value = SetOfFields
                        For Each map In sof.Value
                            If map.formula Then
                                If map.fieldformat = Qdv.CommonApi.FieldFormat.CopyValue Then
                                    Dim NewValue As String
                                    If calcVal(1, map.Position).Text Is Nothing Then
                                        NewValue = "#Error"
                                    Else
                                        NewValue = calcVal(1, map.Position).Text
                                    End If
                                    .MinutesMTUpdCmd(SetOfFields).Parameters("@" + map.Hardfieldname).Value = NewValue
                                    ' A change in a material kind or in an MT currency makes the
                                    ' kind and currency checks run again.
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                        Select Case map.Hardfieldname
                                            Case "MaterialKindID", "CurrencyMT", "CurrencyOfForcedPriceMT"
                                                MustCheckKindsAndCurrencies = True
                                                KindIdsAdapted = True

                                        End Select
                                        MinutesMTFieldChanged = True
                                    End If
                                Else
                                    Dim NewValue As Double = calcVal(1, map.Position).Number
                                    If Double.IsNaN(NewValue) Then
                                        NewValue = 1.0E+70
                                    End If
                                    .MinutesMTUpdCmd(SetOfFields).Parameters("@" + map.Hardfieldname).Value = NewValue
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                        MinutesMTFieldChanged = True
                                    End If
                                End If
                            End If

                        Next map
                        ' ExecuteNonQuery returns the number of affected rows, so 0 means this row
                        ' has no MT record yet for the set.
                        If MinutesMTFieldChanged Then
                            result = True
                            If .MinutesMTUpdCmd(SetOfFields).ExecuteNonQuery = 0 Then
                                ' For values computed by the calculation, an insert is made only
                                ' when at least one kind, currency, cost, rebate, forced price or
                                ' coefficient field of the set is formula-driven. For database
                                ' results the insert is always made.
                                Dim MustInsert As Boolean = False
                                If Not ResultOfDbase Then
                                    For Each map In sof.Value
                                        If map.formula Then
                                            Select Case map.Hardfieldname
                                                Case "MaterialKindID", "CurrencyMT", "CurrencyOfForcedPriceMT",
                                                    "CostPerUnitMT", "Rebate", "RebateCode", "ForcedSellingPricePerUnitMT",
                                                    "TakeForcedSellingPriceMT", "CoefficientMT"
                                                    MustInsert = True
                                                    Exit For

                                            End Select
                                        End If
                                    Next map
                                End If
                                If ResultOfDbase Or MustInsert Then
                                    ' The insert creates a skeleton row with an empty kind and the
                                    ' master currency. The update is then run again with the
                                    ' parameters already bound, which fills in the computed
                                    ' values.
                                    Dim sqlText As String = "Insert INTO DataMinutesMT (IDInMinutes,SetOfFields,MaterialKindID,CurrencyMT) Values(" & RowID & ",@SetOfFields, '', @CurrencyMT)"
                                    Dim sqlcmd As New SQLiteCommand(sqlText, EstimateConnection)
                                    sqlcmd.Parameters.AddWithValue("@SetOfFields", SetOfFields)
                                    sqlcmd.Parameters.AddWithValue("@CurrencyMT", MasterCurrency)
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.Dispose()
                                    NrOfInsertions += 1
                                    .MinutesMTUpdCmd(SetOfFields).ExecuteNonQuery()
                                End If
                            End If
                        End If

                    Next sof

                End If
                ' WF rows follow the same per-set update-or-insert pattern as MT, with their own
                ' command dictionary keyed by set name.
                If .MinutesWFUpdCmd IsNot Nothing AndAlso .MinutesWFUpdCmd.Count > 0 Then

                    For Each sof In .FieldsMinutesWF
                        Dim MinutesWFFieldChanged As Boolean = False
                        Dim SetOfFields As String = sof.Key
                        .MinutesWFUpdCmd(SetOfFields).Parameters("@IDInMinutes").Value = RowID
                        .MinutesWFUpdCmd(SetOfFields).Parameters("@SetOfFields").Value = SetOfFields
                        For Each map In sof.Value
                            If map.formula Then
                                If map.fieldformat = Qdv.CommonApi.FieldFormat.CopyValue Then
                                    Dim NewValue As String
                                    If calcVal(1, map.Position).Text Is Nothing Then
                                        NewValue = "#Error"
                                    Else
                                        NewValue = calcVal(1, map.Position).Text
                                    End If
                                    .MinutesWFUpdCmd(SetOfFields).Parameters("@" + map.Hardfieldname).Value = NewValue
                                    ' A change to the time kind or to the WF forced-price currency
                                    ' makes the kind and currency checks run again.
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                        Select Case map.Hardfieldname
                                            Case "TimeKindID", "CurrencyOfForcedPriceWF"
                                                MustCheckKindsAndCurrencies = True
                                                KindIdsAdapted = True
                                        End Select
                                        MinutesWFFieldChanged = True
                                    End If
                                Else
                                    Dim NewValue As Double = calcVal(1, map.Position).Number
                                    If Double.IsNaN(NewValue) Then
                                        NewValue = 1.0E+70
                                    End If
                                    .MinutesWFUpdCmd(SetOfFields).Parameters("@" + map.Hardfieldname).Value = NewValue
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                        MinutesWFFieldChanged = True
                                    End If
                                End If
                            End If

                        Next map
                        ' A changed set sets the result, and an update that touches no row falls
                        ' through to the insert rules.
                        If MinutesWFFieldChanged Then
                            result = True
                            If .MinutesWFUpdCmd(SetOfFields).ExecuteNonQuery = 0 Then
                                Dim MustInsert As Boolean = False
                                ' For values computed by the calculation, an insert is made only
                                ' when at least one of the listed time, kind, coefficient or
                                ' forced-price fields is formula-driven.
                                If Not ResultOfDbase Then
                                    For Each map In sof.Value
                                        If map.formula Then
                                            Select Case map.Hardfieldname
                                                Case "TimeKindID", "CurrencyOfForcedPriceWF", "TimePerUnit",
                                                    "CoefficientWF", "ForcedSellingPricePerUnitWF", "TakeForcedSellingPriceWF"
                                                    MustInsert = True
                                                    Exit For
                                            End Select
                                        End If
                                    Next map
                                End If
                                If ResultOfDbase Or MustInsert Then
                                    ' The skeleton WF row carries only the key columns and an
                                    ' empty TimeKindID. Re-running the update afterwards writes
                                    ' the computed values.
                                    Dim sqlText As String = "Insert INTO DataMinutesWF (IDInMinutes,SetOfFields,TimeKindID) Values(" & RowID & ",@SetOfFields, '')"
                                    Dim sqlcmd As New SQLiteCommand(sqlText, EstimateConnection)
                                    sqlcmd.Parameters.AddWithValue("@SetOfFields", SetOfFields)
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.Dispose()
                                    NrOfInsertions += 1
                                    .MinutesWFUpdCmd(SetOfFields).ExecuteNonQuery()
                                End If
                            End If
                        End If

                    Next sof

                End If
                ' PL rows also track whether planner data has become stale (MinutesPLPLWrongSince
                ' or MinutesPLMustInsert) and whether a default curve should be applied. All three
                ' are reset for each set.
                If .MinutesPLUpdCmd IsNot Nothing AndAlso .MinutesPLUpdCmd.Count > 0 Then

                    For Each sof In .FieldsMinutesPL
                        Dim MinutesPLFieldChanged As Boolean = False
                        Dim DefaultCurve As String = ""
                        Dim MinutesPLPLWrongSince As Boolean = False
                        Dim MinutesPLMustInsert As Boolean = False
                        Dim SetOfFields As String = sof.Key
                        .MinutesPLUpdCmd(SetOfFields).Parameters("@IDInMinutes").Value = RowID
                        .MinutesPLUpdCmd(SetOfFields).Parameters("@SetOfFields").Value = SetOfFields
                        For Each map In sof.Value
                            If map.formula Then
                                If map.fieldformat = Qdv.CommonApi.FieldFormat.CopyValue Then
                                    Dim NewValue As String
                                    If calcVal(1, map.Position).Text Is Nothing Then
                                        NewValue = "#Error"
                                    Else
                                        NewValue = calcVal(1, map.Position).Text
                                    End If
                                    .MinutesPLUpdCmd(SetOfFields).Parameters("@" + map.Hardfieldname).Value = NewValue
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                        Select Case map.Hardfieldname
                                            Case "PlannerKindID", "CurrencyPL"
                                                MustCheckKindsAndCurrencies = True
                                                KindIdsAdapted = True
                                                ' With timeframe details off, a changed planner kind
                                                ' or currency means the stored planner data must be
                                                ' flagged wrong, whether the row is inserted or
                                                ' updated.
                                                If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then MinutesPLMustInsert = True
                                            ' A new curve invalidates the planner data computed
                                            ' from the old one.
                                            Case "Curve"
                                                MinutesPLPLWrongSince = True
                                        End Select
                                        MinutesPLFieldChanged = True
                                    End If
                                Else
                                    Dim NewValue As Double = calcVal(1, map.Position).Number
                                    If Double.IsNaN(NewValue) Then
                                        NewValue = 1.0E+70
                                    End If
                                    .MinutesPLUpdCmd(SetOfFields).Parameters("@" + map.Hardfieldname).Value = NewValue
                                    If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then

                                        Select Case map.Hardfieldname
                                            Case "Instruction"
                                                MinutesPLPLWrongSince = True
                                                ' When Instruction moves away from a stored 0, the
                                                ' set's DefaultCurve is remembered. This happens
                                                ' only if the set has a default curve and its Curve
                                                ' column has no formula that would supply one.
                                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) = 0 Then
                                                    Dim ssi As SetOfFieldInfo = GetSetOfFieldInfo(SetOfFields)
                                                    If ssi.DefaultCurve <> "" AndAlso VarColsMinutes(SetOfFields & "_Curve").ColumnXLFormula = "" Then
                                                        DefaultCurve = ssi.DefaultCurve
                                                    End If
                                                End If
                                            ' Changes to timing or escalation inputs invalidate
                                            ' the planner data.
                                            Case "StartPeriod", "Duration", "NoEscalation"
                                                MinutesPLPLWrongSince = True

                                            ' With timeframe details off, a changed PL unit cost
                                            ' also marks the planner data wrong.
                                            Case "CostPerUnitPL"
                                                If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then MinutesPLMustInsert = True
                                        End Select
                                        MinutesPLFieldChanged = True
                                    End If
                                End If
                            End If

                        Next map
                        If MinutesPLFieldChanged Then
                            result = True
                            ' When the update touches no row, MinutesPLDoInsert is True, so a
                            ' skeleton row is always inserted here, whatever ResultOfDbase is. The
                            ' update is then repeated to fill it in.
                            If .MinutesPLUpdCmd(SetOfFields).ExecuteNonQuery = 0 Then
                                Dim MinutesPLDoInsert As Boolean = True
                                If ResultOfDbase Or MinutesPLDoInsert Then
                                    Dim sqlText As String
                                    ' A new row is created already flagged PlannerDataIsWrong = 1
                                    ' when its planner inputs changed, so it is not taken as valid
                                    ' planner data.
                                    If MinutesPLPLWrongSince Or MinutesPLMustInsert Then
                                        sqlText = "Insert INTO DataMinutesPL (IDInMinutes,SetOfFields,PlannerKindID,PlannerDataIsWrong) Values(" & RowID &
                                            ",@SetOfFields, '',1)"
                                    Else
                                        sqlText = "Insert INTO DataMinutesPL (IDInMinutes,SetOfFields,PlannerKindID) Values(" & RowID & ",@SetOfFields, '')"
                                    End If
                                    Dim sqlcmd As New SQLiteCommand(sqlText, EstimateConnection)
                                    sqlcmd.Parameters.AddWithValue("@SetOfFields", SetOfFields)
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.Dispose()
                                    ' Stale planner data is reported through KindIdsAdapted in
                                    ' both the insert path and the update path.
                                    If MinutesPLPLWrongSince Then
                                        KindIdsAdapted = True
                                    End If
                                    NrOfInsertions += 1
                                    .MinutesPLUpdCmd(SetOfFields).ExecuteNonQuery()
                                End If
                            Else
                                ' When the row already exists, the update does not touch
                                ' PlannerDataIsWrong, so the wrong flag is set by a separate
                                ' statement.
                                If MinutesPLPLWrongSince Or MinutesPLMustInsert Then
                                    Dim sqlText As String = "Update DataMinutesPL Set PlannerDataIsWrong = 1 Where " &
                                           " IDInMinutes = " & RowID & " AND SetOfFields = @SetOfFields"
                                    Dim sqlcmd As New SQLiteCommand(sqlText, EstimateConnection)
                                    sqlcmd.Parameters.AddWithValue("@SetOfFields", SetOfFields)
                                    sqlcmd.ExecuteNonQuery()
                                    sqlcmd.Dispose()
                                End If
                                If MinutesPLPLWrongSince Then
                                    KindIdsAdapted = True
                                End If
                            End If
                            ' The default curve is written only where Curve is still empty. For
                            ' example, if Instruction goes from 0 to 1 for a set with a default
                            ' curve, the curve is filled in only if the row has none yet; a curve
                            ' that is already set stays as it is.
                            If DefaultCurve <> "" Then
                                Dim sqlText As String = "Update DataMinutesPL Set Curve = @Curve Where " &
                                          " IDInMinutes = " & RowID & " AND SetOfFields = @SetOfFields AND Curve = ''"
                                Dim sqlcmd As New SQLiteCommand(sqlText, EstimateConnection)
                                sqlcmd.Parameters.AddWithValue("@Curve", DefaultCurve)
                                sqlcmd.Parameters.AddWithValue("@SetOfFields", SetOfFields)
                                sqlcmd.ExecuteNonQuery()
                                sqlcmd.Dispose()
                            End If
                        End If
                    Next sof
                End If
                ' PL detail positions are written only when per-timeframe cost and time details
                ' are on, or when the caller asks for them through ForPLDetail.
                If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) OrElse ForPLDetail Then
                    If .FieldsMinutesPD.Count > 0 Then
                        .MinutesPDUpdCmd.Parameters("@IDInMinutes").Value = RowID
                        ' Each PD entry maps a column ID and a position (PDPosition) to a cell in
                        ' the calculation values. All entries share one update command, whose
                        ' @IDInMinutes is bound once per row.
                        For Each fld In .FieldsMinutesPD
                            Dim map = fld.Value
                            If map.formula Then
                                .MinutesPDUpdCmd.Parameters("@ColumnID").Value = map.ColumnID
                                .MinutesPDUpdCmd.Parameters("@Position").Value = map.PDPosition
                                Dim NewValue As Double = calcVal(1, map.Position).Number
                                If Double.IsNaN(NewValue) Then
                                    NewValue = 1.0E+70
                                End If
                                ' A position missing from DetailTable counts as 0, so a new value
                                ' of 0 for a missing position causes no write and no change.
                                Dim OldValue As Double = 0
                                If DetailTable.ContainsKey(map.ColumnID) AndAlso DetailTable(map.ColumnID).ContainsKey(map.PDPosition) Then
                                    OldValue = DetailTable(map.ColumnID)(map.PDPosition)
                                End If
                                If OldValue <> NewValue Then
                                    result = True
                                    .MinutesPDUpdCmd.Parameters("@Value").Value = NewValue
                                    ' A value of 0 is stored by having no row at all. The delete
                                    ' runs on a clone of the update command, so the already-bound
                                    ' @IDInMinutes, @ColumnID and @Position are reused while the
                                    ' shared command's text stays unchanged.
                                    If NewValue = 0.0 Then
                                        Dim sqlCmd As SQLiteCommand = .MinutesPDUpdCmd.Clone
                                        sqlCmd.CommandText = "Delete From DataMinutesPLDetail Where " &
                                            "IDInMinutes = @IDInMinutes AND ColumnID = @ColumnID AND Position = @Position"
                                        sqlCmd.ExecuteNonQuery()
                                        sqlCmd.Dispose()
                                    Else
                                        ' When the update touches no row, the detail row does not
                                        ' exist yet and is inserted with the same bound values.
                                        If .MinutesPDUpdCmd.ExecuteNonQuery = 0 Then
                                            Dim sqlCmd As SQLiteCommand = .MinutesPDUpdCmd.Clone
                                            ' The part of the PD key before the first "|" is the
                                            ' set of fields the detail row belongs to.
                                            Dim SetOfFields() As String = fld.Key.Split("|"c)
                                            sqlCmd.Parameters("@SetOfFields").Value = SetOfFields(0)
                                            sqlCmd.CommandText = "INSERT INTO DataMinutesPLDetail (IDInMinutes, " &
                                                "SetOfFields, " &
                                                "ColumnID, " &
                                                "Position, " &
                                                "Value) VALUES(@IDInMinutes,@SetOfFields,@ColumnID,@Position,@Value)"
                                            sqlCmd.ExecuteNonQuery()
                                            sqlCmd.Dispose()
                                            NrOfInsertions += 1
                                        End If
                                    End If
                                End If
                            End If
                        Next fld
                    End If
                End If
                ' Extended columns use two prepared commands, one for text values and one for
                ' numeric values. Both are bound to the row once, and each field binds its own
                ' @ColumnID from the dictionary key.
                If .FieldsMinutesXT.Count > 0 Then
                    .MinutesXTUpdNCmd.Parameters("@IDInMinutes").Value = RowID
                    .MinutesXTUpdTCmd.Parameters("@IDInMinutes").Value = RowID
                    For Each fld In .FieldsMinutesXT
                        Dim map = fld.Value
                        ' A field is written when it has a formula, or when the values come from
                        ' the database and its SumGroupsKind is 1, 6 or 7.
                        If map.formula OrElse (ResultOfDbase AndAlso (map.SumGroupsKind = 1 OrElse
                            map.SumGroupsKind = 6 OrElse map.SumGroupsKind = 7)) Then
                            If map.fieldformat = Qdv.CommonApi.FieldFormat.CopyValue Then
                                .MinutesXTUpdTCmd.Parameters("@ColumnID").Value = fld.Key
                                Dim NewValue As String
                                If calcVal(1, map.Position).Text Is Nothing Then
                                    NewValue = "#Error"
                                Else
                                    NewValue = calcVal(1, map.Position).Text
                                End If
                                ' Any changed extended text value sets the result and also
                                ' requests the kind and currency checks, whatever the column is.
                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                    MustCheckKindsAndCurrencies = True
                                    result = True
                                    KindIdsAdapted = True
                                    .MinutesXTUpdTCmd.Parameters("@TextValue").Value = NewValue
                                    ' An empty text value is stored by deleting the extended row.
                                    ' The delete runs on a clone that reuses the bound
                                    ' @IDInMinutes and @ColumnID.
                                    If NewValue = "" Then
                                        Dim sqlCmd As SQLiteCommand = .MinutesXTUpdTCmd.Clone
                                        sqlCmd.CommandText = "Delete From DataMinutesExtended Where " &
                                            "IDInMinutes = @IDInMinutes AND ColumnID = @ColumnID"
                                        sqlCmd.ExecuteNonQuery()
                                        sqlCmd.Dispose()
                                    Else
                                        ' If the text update touches no row, the extended row is
                                        ' inserted with the text value.
                                        If .MinutesXTUpdTCmd.ExecuteNonQuery = 0 Then
                                            Dim sqlCmd As SQLiteCommand = .MinutesXTUpdTCmd.Clone
                                            sqlCmd.CommandText = "INSERT INTO DataMinutesExtended (IDInMinutes, " &
                                                "ColumnID, " &
                                                "TextValue) VALUES(@IDInMinutes,@ColumnID,@TextValue)"
                                            sqlCmd.ExecuteNonQuery()
                                            sqlCmd.Dispose()
                                            NrOfInsertions += 1
                                        End If
                                    End If
                                End If
                            ElseIf map.fieldformat = Qdv.CommonApi.FieldFormat.Date Then
                                .MinutesXTUpdNCmd.Parameters("@ColumnID").Value = fld.Key
                                ' Dates go through the same OLE Automation to Julian day
                                ' conversion as in the main table, with the same 1 January 1901
                                ' fallback.
                                Dim NewValue As Double = calcVal(1, map.Position).Number
                                Try
                                    NewValue = Common.JulianDayFromDateTime(Date.FromOADate(NewValue), 0)
                                Catch ex As Exception
                                    NewValue = Common.JulianDayFromDateTime(New Date(1901, 1, 1), 0)
                                End Try
                                ' Unlike text and numbers, a date is never deleted. It is updated,
                                ' or inserted when no row exists.
                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                    result = True
                                    .MinutesXTUpdNCmd.Parameters("@NumericValues").Value = NewValue
                                    If .MinutesXTUpdNCmd.ExecuteNonQuery = 0 Then
                                        Dim sqlCmd As SQLiteCommand = .MinutesXTUpdNCmd.Clone
                                        sqlCmd.CommandText = "INSERT INTO DataMinutesExtended (IDInMinutes, " &
                                            "ColumnID, " &
                                            "NumericValues) VALUES(@IDInMinutes,@ColumnID,@NumericValues)"
                                        sqlCmd.ExecuteNonQuery()
                                        sqlCmd.Dispose()
                                        NrOfInsertions += 1
                                    End If

                                End If
                            Else
                                .MinutesXTUpdNCmd.Parameters("@ColumnID").Value = fld.Key
                                ' NaN becomes 1.0E+70 here as well, so an erroring cell is stored
                                ' rather than removed.
                                Dim NewValue As Double = calcVal(1, map.Position).Number
                                If Double.IsNaN(NewValue) Then
                                    NewValue = 1.0E+70
                                End If
                                If drow(.ViewFields(map.ColumnID))(map.ColumnID) <> NewValue Then
                                    result = True
                                    .MinutesXTUpdNCmd.Parameters("@NumericValues").Value = NewValue
                                    ' A numeric 0 is stored by having no row, the same as PD
                                    ' details. The delete is done on a clone of the numeric
                                    ' command.
                                    If NewValue = 0.0 Then
                                        Dim sqlCmd As SQLiteCommand = .MinutesXTUpdNCmd.Clone
                                        sqlCmd.CommandText = "Delete From DataMinutesExtended Where " &
                                            "IDInMinutes = @IDInMinutes AND ColumnID = @ColumnID"
                                        sqlCmd.ExecuteNonQuery()
                                        sqlCmd.Dispose()
                                    Else
                                        ' A changed nonzero number is updated in place, or
                                        ' inserted when no extended row exists yet.
                                        If .MinutesXTUpdNCmd.ExecuteNonQuery = 0 Then
                                            Dim sqlCmd As SQLiteCommand = .MinutesXTUpdNCmd.Clone
                                            sqlCmd.CommandText = "INSERT INTO DataMinutesExtended (IDInMinutes, " &
                                                "ColumnID, " &
                                                "NumericValues) VALUES(@IDInMinutes,@ColumnID,@NumericValues)"
                                            sqlCmd.ExecuteNonQuery()
                                            sqlCmd.Dispose()
                                            NrOfInsertions += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next fld
                End If
            End With
            ' True when a counted change was seen in any group: LineColor, numeric main fields
            ' other than SumForced, any changed MT, WF or PL set, or any changed PD or extended
            ' value.
            Return result
        End Function
    End Class
End Namespace

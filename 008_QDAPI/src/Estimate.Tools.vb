' Turns one edited field of an estimate row into parameterized SQL pieces: GetUpdateString looks
' up the field's column definition, compares the new value with the old one and returns UpdateInfo
' entries keyed by column id. Each entry holds an assignment such as "Col = @Col", a literal
' assignment, or the marker "Delete". Through ByRef flags it reports whether costs, selling prices
' or set quantities need recalculating, and it raises the class-level MustReFreshGantt and
' MustRecalcDetailRowsSelling flags. It also writes derived values back into OldFields and adds
' placeholder keys to Fields, so that the ContainsKey checks on Fields skip a second companion
' update for those keys. Quantity, per-unit quantity, throughput, quantity factor and local
' throughput are kept consistent by recomputing one of them from the others.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports Qdv.CommonApi
Imports LorsaTro.Data
Imports LorsaTro.Data.BaseUtilities
Imports LorsaTro.Common
Imports System.Transactions
Imports Qdv.UserApi
Imports System.Linq

Imports Newtonsoft.Json
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Attributes"

#End Region

#Region "Constructors"

#End Region

#Region "Finalize"

#End Region

#Region "Properties"

#End Region

#Region "Methods"

#Region "Public Shared Functions or Subs (API)"

#End Region

#Region "Private Functions or Subs"

#Region "Row management"
    ''' <summary>
    ''' Builds the update entries for the single column named by field. Fields holds the new values
    ''' and OldFields the current row values, and OldFields may be Nothing. Position is read only
    ''' for DataMinutesPLDetail columns whose value is a per-position dictionary. ForUpdate turns on
    ''' the ReplaceWhenUpdating rules, which can keep an existing value instead of overwriting it.
    ''' SetWrong, SetSellingWrong, currentdepth and MayCalcGroupQuantities are only ever raised or
    ''' assigned here, never reset, so callers see the accumulated state. The result is empty when
    ''' nothing needs writing.
    ''' </summary>
    Private Function GetUpdateString(ByVal field As String, ByVal Fields As Dictionary(Of String, Object), ByVal OldFields As Dictionary(Of String, Object), ByVal taskindex As String, ByVal row As Integer, ByRef SetWrong As Boolean, ByRef SetSellingWrong As Boolean, ByRef currentdepth As Integer, ByRef MayCalcGroupQuantities As Boolean, ByVal Position As Integer, ByVal ForUpdate As Boolean) As Dictionary(Of String, UpdateInfo)
        Initialize(False)
        Dim tempDico As New Dictionary(Of String, UpdateInfo)
        ' The column definition drives everything below: FromWhichTable decides how the values are
        ' read, FieldFormat picks the branch, HardColumnName names both the SQL column and its
        ' parameter, and ColumnId is the key of the returned entry.
        Dim ColDef As ColumnDefiner = VarColsMinutes(field)
        Dim NewVal As Object = Nothing
        Dim OldVal As Object = Nothing
        ' DataMinutesPLDetail values may arrive as a Dictionary(Of Integer, Object) indexed by
        ' Position, so these columns are unpacked differently from the others.
        If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
            If row > 0 Then
                ' On rows above 0, a non-empty "<SetOfFields>_Curve" in the old values makes the
                ' method return an empty dictionary, so none of the set's detail values are
                ' written. That is the same key that the Instruction handling further down fills
                ' with the set's default curve.
                If OldFields IsNot Nothing AndAlso OldFields.ContainsKey(ColDef.SetOfFields & "_Curve") AndAlso OldFields(ColDef.SetOfFields & "_Curve") <> "" Then
                    Return tempDico
                End If
            End If
            ' Any DataMinutesPLDetail edit that gets past the curve check raises SetWrong, even
            ' when the value turns out unchanged and no entry is produced.
            SetWrong = True
            ' When the value is not a per-position dictionary, the old and new values are forced
            ' to 1 and 0 so that they differ. In the DoubleValue branch this writes 0 unless a
            ' ReplaceWhenUpdating rule keeps the old value.
            If TypeOf (Fields(field)) IsNot Dictionary(Of Integer, Object) Then
                OldVal = 1R
                NewVal = 0
            Else
                ' The new value comes from the Position key of the incoming dictionary, which must
                ' contain that key or the indexer throws. The old value is taken only when both
                ' the old dictionary and its Position entry exist.
                NewVal = CType(Fields(field), Dictionary(Of Integer, Object))(Position)
                If OldFields IsNot Nothing AndAlso OldFields.ContainsKey(field) Then
                    Dim dic As Dictionary(Of Integer, Object) = OldFields(field)
                    If dic IsNot Nothing AndAlso dic.ContainsKey(Position) Then
                        OldVal = dic(Position)
                    End If
                End If
            End If
        Else
            ' For every other table the new value is read directly, so Fields must contain field.
            ' With no old row, or no old value for the field, OldVal stays Nothing, and each
            ' branch then treats the field as changed.
            NewVal = Fields(field)
            If OldFields IsNot Nothing AndAlso OldFields.ContainsKey(field) Then
                OldVal = OldFields(field)
            End If
        End If

        ' Only the Logical, Date, DoubleValue, BigInteger, Progress and Text formats produce
        ' entries. Any other format falls through, and the method returns with only the flags
        ' touched above.
        Select Case ColDef.FieldFormat
            Case FieldFormat.Logical
                ' Booleans are compared in their SQL form, so a new True matches an old value
                ' equal to Bool2SQLValue(True). Unlike the other formats, no ReplaceWhenUpdating
                ' rule applies here.
                If OldVal Is Nothing OrElse OldVal <> Bool2SQLValue(CBool(NewVal)) Then
                    Dim p As New SQLiteParameter("@" & ColDef.HardColumnName, Bool2SQLValue(CBool(NewVal)))
                    p.DbType = DbType.Int32
                    p.Size = 4
                    Dim ui As New UpdateInfo
                    ui.updQuery = ColDef.HardColumnName & " = @" & ColDef.HardColumnName
                    ui.param = p
                    tempDico.Add(ColDef.ColumnId, ui)
                    ' Membership in FieldsNeedCalcul of the cost or selling-price row queries is
                    ' what raises SetWrong or SetSellingWrong. The same test follows every write
                    ' below.
                    If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) Then
                        SetWrong = True
                    End If
                    If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) Then
                        SetSellingWrong = True
                    End If
                End If
            Case FieldFormat.Date
                ' An empty string means no date and becomes 1900-01-01. Year 1900 is treated as
                ' the unset marker further down, both for choosing "Delete" and for the
                ' ReplaceWhenUpdating = 0 rule.
                If TypeOf (NewVal) Is String Then
                    If NewVal = "" Then
                        NewVal = New Date(1900, 1, 1)
                    Else
                        NewVal = CDate(NewVal)
                    End If
                End If
                ' Dates are compared through their string form, and only when both values exist.
                ' When there is no old value, the write always happens.
                If Not OldVal Is Nothing AndAlso Not NewVal Is Nothing Then
                    If OldVal.ToString() = NewVal.ToString() Then
                        Exit Select
                    End If
                    ' When ForUpdate is set, ReplaceWhenUpdating = 1 always overwrites and any
                    ' value other than 0 or 1 keeps the old date. With 0, the old date is kept
                    ' unless its year is 1900 or earlier. For example, an old date in 1900 is
                    ' replaced and an old date in a later year is kept.
                    If ForUpdate AndAlso ColDef.ReplaceWhenUpdating <> 1 Then
                        If ColDef.ReplaceWhenUpdating <> 0 Then
                            Exit Select
                        Else
                            Dim OV As Date = CDate(OldVal)
                            If OV.Year > 1900 Then
                                Exit Select
                            End If
                        End If
                    End If
                End If
                ' Dates are stored as a Julian day number in a Double parameter, computed by
                ' Common.JulianDayFromDateTime with 0 as its second argument.
                Dim p As New SQLiteParameter("@" & ColDef.HardColumnName, Common.JulianDayFromDateTime(CDate(NewVal), 0))
                p.DbType = DbType.Double
                p.Size = 8
                Dim ui As New UpdateInfo
                ' For DataMinutesExtended and ListBox columns, clearing the date (year 1900)
                ' produces the "Delete" marker instead of an assignment. The parameter is still
                ' attached.
                If (ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse ColDef.FromWhichTable = FromWhichTableEnum.ListBox) AndAlso
                                    NewVal.year = 1900 Then
                    ui.updQuery = "Delete"
                Else
                    ui.updQuery = ColDef.HardColumnName & " = @" & ColDef.HardColumnName
                End If
                ui.param = p
                tempDico.Add(ColDef.ColumnId, ui)
                If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) Then
                    SetWrong = True
                End If
                If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) Then
                    SetSellingWrong = True
                End If
                ' Columns aggregated with Sum, SumEstimate, Min or Max also raise SetWrong, in
                ' this branch and in the numeric and text branches below.
                Select Case ColDef.SumType
                    Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.SumEstimate, ColumnDefiner.ESumType.Min, ColumnDefiner.ESumType.Max
                        SetWrong = True
                    Case Else
                End Select
                If field = "Gantt_SetStartDate" Then
                    MustReFreshGantt = True
                End If

            Case FieldFormat.DoubleValue
                ' Nothing writes nothing, silently. A non-numeric value, such as text, shows the
                ' NotPossibleToWriteTextValue warning through MyMsgBoxForAPI and also writes
                ' nothing.
                If Not IsNumeric(NewVal) Then
                    If Not IsNothing(NewVal) Then
                        MyMsgBoxForAPI(String.Format(My.Resources.NotPossibleToWriteTextValue, ColDef.ShownName(""), vbCrLf), MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                    End If
                    Exit Select
                Else
                    NewVal = CDbl(NewVal)
                End If
                ' AndAlso binds tighter than OrElse, so a missing old value always writes.
                ' Otherwise the value must have changed and one more condition must hold: not
                ' ForUpdate, or ReplaceWhenUpdating = 1, or ReplaceWhenUpdating = 0 with the old
                ' value still at the column default. Example: with ForUpdate, rule 0 and default
                ' 0, moving from 0 to 5 writes, while moving from 3 to 5 keeps 3.
                If OldVal Is Nothing OrElse OldVal <> NewVal AndAlso
                               (Not ForUpdate OrElse
                                    ColDef.ReplaceWhenUpdating = 1 OrElse
                                    (ColDef.ReplaceWhenUpdating = 0 AndAlso
                                    OldVal = ColDef.DefaultValueNumericField)
                               ) Then
                    Dim p As New SQLiteParameter("@" & ColDef.HardColumnName, NewVal)
                    p.DbType = DbType.Double
                    p.Size = 8
                    Dim ui As New UpdateInfo
                    ' Setting an extended or list-box numeric column back to its default yields
                    ' "Delete", so the column's default stands in for an empty value.
                    If (ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse ColDef.FromWhichTable = FromWhichTableEnum.ListBox) AndAlso
                                    NewVal = ColDef.DefaultValueNumericField Then
                        ui.updQuery = "Delete"
                    Else
                        ui.updQuery = ColDef.HardColumnName & " = @" & ColDef.HardColumnName
                    End If
                    ui.param = p
                    tempDico.Add(ColDef.ColumnId, ui)
                    'Specific updates of related rows
                    If field = "THROUGHPUT_PACE" OrElse field = "QUANTITY_FACTOR" Then
                        SetWrong = True
                    Else
                        If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) OrElse RowQueriesForCosts.SpecialRefs.ContainsKey(field) Then
                            SetWrong = True
                        End If
                    End If
                    If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) Then
                        SetSellingWrong = True
                    End If
                    Select Case ColDef.SumType
                        Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.SumEstimate, ColumnDefiner.ESumType.Min, ColumnDefiner.ESumType.Max
                            SetWrong = True
                        Case Else
                    End Select
                    If field = "Gantt_SetDuration" Then
                        MustReFreshGantt = True
                    End If
                    ' A change to the QuantityRep column triggers a recomputation of
                    ' QuantityPerUnit, which needs the old row. SetDepth strictly between 0 and
                    ' MaxViews marks a set row, and any other depth falls to the ElseIf further
                    ' down.
                    If ColDef.ColumnId = QuantityRep AndAlso
                        Not OldFields Is Nothing Then
                        If OldFields("SetDepth") > 0 And OldFields("SetDepth") < MaxViews Then
                            Dim MT As Double = 1
                            Dim WF As Double = 1
                            Dim LT As Double = 1
                            Dim nrows As Integer
                            Dim Qt As Double
                            Dim Qu As Double
                            GetStatusOfSet(taskindex, row, nrows, Qt, Qu, -1)   'We are working with the non effective set, we will take the quantity of the 1st element of the set
                            ' With a non-empty set and a non-zero Qu from GetStatusOfSet,
                            ' QuantityPerUnit = NewVal / Qu * rate / WF, where rate is LT unless
                            ' LT is 1 and MT otherwise. Example: NewVal 120, Qu 4, MT 2, WF 1.5
                            ' and LT 1 give 120 / 4 * 2 / 1.5 = 40; with LT 3 the result is 60.
                            If nrows > 0 And Qu <> 0 Then
                                ' MT comes from GetThroughPutValueFromBase when DatabaseOfEstimate
                                ' is set and the row has a ReferenceToInternalArticle, and
                                ' otherwise from the old THROUGHPUT_PACE. MT, WF and LT each fall
                                ' back to 1 when absent or not positive, which makes that factor
                                ' neutral and keeps the division by WF away from zero. The same
                                ' derivation is repeated in each branch below.
                                If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                    Dim ReferenceToInternalArticle As String = ""
                                    If DatabaseOfEstimate AndAlso mustHandleThroughPut Then
                                        ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                        If ReferenceToInternalArticle <> "" Then
                                            MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                        Else
                                            MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                        End If
                                    ElseIf mustHandleThroughPut Then
                                        MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                    End If
                                    If MT <= 0 Then
                                        MT = 1
                                    End If
                                    If mustHandleQuantityFactor Then
                                        WF = CDbl(OldFields("QUANTITY_FACTOR"))
                                    End If
                                    If WF <= 0 Then
                                        WF = 1
                                    End If
                                    If mustHandleLocalThroughput Then
                                        LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                                    End If
                                    If LT <= 0 Then
                                        LT = 1
                                    End If
                                End If
                                ' LT = 1 is read as "no local throughput", so the article
                                ' throughput MT is used instead. Local throughput takes precedence
                                ' whenever it is set.
                                p = New SQLiteParameter("@QuantityPerUnit", NewVal / Qu * If(LT = 1, MT, LT) / WF)
                                p.DbType = DbType.Double
                                p.Size = 8
                                ' The derived value is also stored in OldFields, so later reads of
                                ' OldFields("QuantityPerUnit") through the same dictionary see it.
                                OldFields("QuantityPerUnit") = NewVal / Qu * If(LT = 1, MT, LT) / WF
                                ui = New UpdateInfo
                                ui.updQuery = "QuantityPerUnit = @QuantityPerUnit"
                                ui.param = p
                                tempDico.Add("QuantityPerUnit", ui)
                                ' The Nothing placeholder records that QuantityPerUnit already has
                                ' an entry for this edit.
                                If Not Fields.ContainsKey("QuantityPerUnit") Then
                                    Fields.Add("QuantityPerUnit", Nothing)
                                End If

                            ElseIf mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                Dim ReferenceToInternalArticle As String = ""
                                If DatabaseOfEstimate AndAlso mustHandleThroughPut Then
                                    ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                    If ReferenceToInternalArticle <> "" Then
                                        MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                    Else
                                        MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                    End If
                                ElseIf mustHandleThroughPut Then
                                    MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                End If
                                If MT <= 0 Then
                                    MT = 1
                                End If
                                If mustHandleQuantityFactor Then
                                    WF = CDbl(OldFields("QUANTITY_FACTOR"))
                                End If
                                If WF <= 0 Then
                                    WF = 1
                                End If
                                If mustHandleLocalThroughput Then
                                    LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                                End If
                                If LT <= 0 Then
                                    LT = 1
                                End If
                                p = New SQLiteParameter("@QuantityPerUnit", NewVal * If(LT = 1, MT, LT) / WF)
                                p.DbType = DbType.Double
                                p.Size = 8
                                OldFields("QuantityPerUnit") = NewVal / Qu * If(LT = 1, MT, LT) / WF
                                ui = New UpdateInfo
                                ui.updQuery = "QuantityPerUnit = @QuantityPerUnit"
                                ui.param = p
                                tempDico.Add("QuantityPerUnit", ui)
                                If Not Fields.ContainsKey("QuantityPerUnit") Then
                                    Fields.Add("QuantityPerUnit", Nothing)
                                End If
                            End If
                            ' Every set row within the depth range records its depth and requests
                            ' a group-quantity calculation, even when neither sub-branch wrote
                            ' anything.
                            currentdepth = OldFields("SetDepth")
                            MayCalcGroupQuantities = True

                        ElseIf mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                            Dim MT As Double = 1
                            Dim WF As Double = 1
                            Dim LT As Double = 1
                            Dim ReferenceToInternalArticle As String = ""
                            If DatabaseOfEstimate AndAlso mustHandleThroughPut Then
                                ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                If ReferenceToInternalArticle <> "" Then
                                    MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                Else
                                    MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                End If
                            ElseIf mustHandleThroughPut Then
                                MT = CDbl(OldFields("THROUGHPUT_PACE"))
                            End If
                            If MT <= 0 Then
                                MT = 1
                            End If
                            If mustHandleQuantityFactor Then
                                WF = CDbl(OldFields("QUANTITY_FACTOR"))
                            End If
                            If WF <= 0 Then
                                WF = 1
                            End If
                            If mustHandleLocalThroughput Then
                                LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                            End If
                            If LT <= 0 Then
                                LT = 1
                            End If
                            p = New SQLiteParameter("@QuantityPerUnit", NewVal * If(LT = 1, MT, LT) / WF)
                            p.DbType = DbType.Double
                            p.Size = 8
                            OldFields("QuantityPerUnit") = NewVal * If(LT = 1, MT, LT) / WF
                            ui = New UpdateInfo
                            ui.updQuery = "QuantityPerUnit = @QuantityPerUnit"
                            ui.param = p
                            tempDico.Add("QuantityPerUnit", ui)
                            If Not Fields.ContainsKey("QuantityPerUnit") Then
                                Fields.Add("QuantityPerUnit", Nothing)
                            End If
                        End If
                    ElseIf (mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput) Then
                        If Not OldFields Is Nothing Then
                            ' The new pace ThW takes the place of MT, but when LT is not 1, LT
                            ' wins and the pace does not affect the result. Example:
                            ' QuantityPerUnit 40, ThW 2, WF 1.5 and LT 1 give a quantity of 40 / 2
                            ' * 1.5 = 30, which is the inverse of 30 * 2 / 1.5 = 40.
                            If ColDef.ColumnId = "THROUGHPUT_PACE" Then
                                Dim ThW As Double = NewVal
                                Dim WF As Double = 1
                                Dim LT As Double = 1
                                If ThW <= 0 Then
                                    ThW = 1
                                End If
                                If mustHandleQuantityFactor Then
                                    WF = CDbl(OldFields("QUANTITY_FACTOR"))
                                End If
                                If WF <= 0 Then
                                    WF = 1
                                End If
                                If mustHandleLocalThroughput Then
                                    LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                                End If
                                If LT <= 0 Then
                                    LT = 1
                                End If
                                ' Only depth-0 rows recompute their quantity here. For rows inside
                                ' sets, the rate-change check after this block requests a
                                ' group-quantity calculation instead.
                                If OldFields("SetDepth") = 0 Then
                                    Dim Qu As Double = CDbl(OldFields("QuantityPerUnit"))
                                    Dim ColDefQ As ColumnDefiner = VarColsMinutes(QuantityRep)
                                    p = New SQLiteParameter("@" & ColDefQ.HardColumnName, Qu / If(LT = 1, ThW, LT) * WF)
                                    p.DbType = DbType.Double
                                    p.Size = 8
                                    OldFields(QuantityRep) = Qu / If(LT = 1, ThW, LT) * WF
                                    ui = New UpdateInfo
                                    ui.updQuery = ColDefQ.HardColumnName & " = @" & ColDefQ.HardColumnName
                                    ui.param = p
                                    tempDico.Add(QuantityRep, ui)
                                    If Not Fields.ContainsKey(QuantityRep) Then
                                        Fields.Add(QuantityRep, Nothing)
                                    End If
                                    SetWrong = True
                                End If
                            ElseIf ColDef.ColumnId = "QUANTITY_FACTOR" Then
                                ' The new factor replaces WF. MT is looked up only when throughput
                                ' is handled and is 1 otherwise, and LT follows the same fallback
                                ' rules as above.
                                Dim WF As Double = NewVal
                                Dim MT As Double = 1
                                Dim LT As Double = 1
                                If WF <= 0 Then
                                    WF = 1
                                End If
                                If mustHandleThroughPut Then
                                    Dim ReferenceToInternalArticle As String = ""
                                    If DatabaseOfEstimate Then
                                        ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                        If ReferenceToInternalArticle <> "" Then
                                            MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                        Else
                                            MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                        End If
                                    Else
                                        MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                    End If
                                    If MT <= 0 Then
                                        MT = 1
                                    End If
                                End If
                                If mustHandleLocalThroughput Then
                                    LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                                End If
                                If LT <= 0 Then
                                    LT = 1
                                End If
                                ' Example: QuantityPerUnit 40, MT 2, LT 1 and a new factor of 1.5
                                ' give a quantity of 40 / 2 * 1.5 = 30.
                                If OldFields("SetDepth") = 0 Then
                                    Dim Qu As Double = CDbl(OldFields("QuantityPerUnit"))
                                    Dim ColDefQ As ColumnDefiner = VarColsMinutes(QuantityRep)
                                    p = New SQLiteParameter("@" & ColDefQ.HardColumnName, Qu / If(LT = 1, MT, LT) * WF)
                                    p.DbType = DbType.Double
                                    p.Size = 8
                                    OldFields(QuantityRep) = Qu / If(LT = 1, MT, LT) * WF
                                    ui = New UpdateInfo
                                    ui.updQuery = ColDefQ.HardColumnName & " = @" & ColDefQ.HardColumnName
                                    ui.param = p
                                    tempDico.Add(QuantityRep, ui)
                                    If Not Fields.ContainsKey(QuantityRep) Then
                                        Fields.Add(QuantityRep, Nothing)
                                    End If
                                    SetWrong = True
                                End If
                            ElseIf ColDef.ColumnId = "LOCAL_THROUGHPUT" Then
                                ' The new local throughput replaces LT. A value of 0 or less
                                ' becomes 1, which switches the rate back to MT.
                                Dim LT As Double = NewVal
                                Dim MT As Double = 1
                                Dim WF As Double = 1
                                If LT <= 0 Then
                                    LT = 1
                                End If
                                If mustHandleThroughPut Then
                                    Dim ReferenceToInternalArticle As String = ""
                                    If DatabaseOfEstimate Then
                                        ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                        If ReferenceToInternalArticle <> "" Then
                                            MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                        Else
                                            MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                        End If
                                    Else
                                        MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                    End If
                                    If MT <= 0 Then
                                        MT = 1
                                    End If
                                End If
                                If mustHandleQuantityFactor Then
                                    WF = CDbl(OldFields("QUANTITY_FACTOR"))
                                End If
                                If WF <= 0 Then
                                    WF = 1
                                End If
                                If OldFields("SetDepth") = 0 Then
                                    Dim Qu As Double = CDbl(OldFields("QuantityPerUnit"))
                                    Dim ColDefQ As ColumnDefiner = VarColsMinutes(QuantityRep)
                                    p = New SQLiteParameter("@" & ColDefQ.HardColumnName, Qu / If(LT = 1, MT, LT) * WF)
                                    p.DbType = DbType.Double
                                    p.Size = 8
                                    OldFields(QuantityRep) = Qu / If(LT = 1, MT, LT) * WF
                                    ui = New UpdateInfo
                                    ui.updQuery = ColDefQ.HardColumnName & " = @" & ColDefQ.HardColumnName
                                    ui.param = p
                                    tempDico.Add(QuantityRep, ui)
                                    If Not Fields.ContainsKey(QuantityRep) Then
                                        Fields.Add(QuantityRep, Nothing)
                                    End If
                                    SetWrong = True
                                End If
                            ElseIf ColDef.ColumnId = "QuantityPerUnit" Then
                                If OldFields("SetDepth") = 0 Then
                                    Dim ReferenceToInternalArticle As String = ""
                                    Dim MT As Double = 1
                                    Dim WF As Double = 1
                                    Dim LT As Double = 1
                                    If DatabaseOfEstimate AndAlso mustHandleThroughPut Then
                                        ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                        If ReferenceToInternalArticle <> "" Then
                                            MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                        Else
                                            MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                        End If
                                    ElseIf mustHandleThroughPut Then
                                        MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                    End If
                                    If MT <= 0 Then
                                        MT = 1
                                    End If
                                    If mustHandleQuantityFactor Then
                                        WF = CDbl(OldFields("QUANTITY_FACTOR"))
                                    End If
                                    If WF <= 0 Then
                                        WF = 1
                                    End If
                                    If mustHandleLocalThroughput Then
                                        LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                                    End If
                                    If LT <= 0 Then
                                        LT = 1
                                    End If
                                    Dim Qu As Double = NewVal
                                    Dim ColDefQ As ColumnDefiner = VarColsMinutes(QuantityRep)
                                    p = New SQLiteParameter("@" & ColDefQ.HardColumnName, Qu / If(LT = 1, MT, LT) * WF)
                                    p.DbType = DbType.Double
                                    p.Size = 8
                                    OldFields(QuantityRep) = Qu / If(LT = 1, MT, LT) * WF
                                    ui = New UpdateInfo
                                    ui.updQuery = ColDefQ.HardColumnName & " = @" & ColDefQ.HardColumnName
                                    ui.param = p
                                    tempDico.Add(QuantityRep, ui)
                                    If Not Fields.ContainsKey(QuantityRep) Then
                                        Fields.Add(QuantityRep, Nothing)
                                    End If
                                    SetWrong = True
                                End If
                            End If
                        End If
                    End If
                    ' A rate change on a row inside a set (SetDepth > 0) only requests the
                    ' group-quantity calculation. The old row must contain SetDepth.
                    If (mustHandleThroughPut AndAlso ColDef.ColumnId = "THROUGHPUT_PACE") OrElse
                            (mustHandleQuantityFactor AndAlso ColDef.ColumnId = "QUANTITY_FACTOR") OrElse
                            (mustHandleLocalThroughput AndAlso ColDef.ColumnId = "LOCAL_THROUGHPUT") Then
                        If OldFields IsNot Nothing AndAlso OldFields("SetDepth") > 0 Then
                            MayCalcGroupQuantities = True
                        End If
                    End If
                    ' A change to QuantityPerUnit on a set row writes the QuantityRep column. The
                    ' new value is used as is when no throughput or factor is handled, and is
                    ' scaled by rate / WF otherwise. This happens when the set has rows or when
                    ' any rate is handled.
                    If ColDef.ColumnId = "QuantityPerUnit" AndAlso
                        Not OldFields Is Nothing Then
                        If OldFields("SetDepth") > 0 And OldFields("SetDepth") < MaxViews Then
                            Dim MT As Double = 1
                            Dim WF As Double = 1
                            Dim LT As Double = 1
                            Dim nrows As Integer
                            Dim Qt As Double
                            Dim Qu As Double
                            GetStatusOfSet(taskindex, row, nrows, Qt, Qu, -1)   'We are working with the non effective set, we will take the quantity of the 1st element of the set
                            If nrows > 0 OrElse mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput Then
                                    Dim ReferenceToInternalArticle As String = ""
                                    If DatabaseOfEstimate AndAlso mustHandleThroughPut Then
                                        ReferenceToInternalArticle = OldFields("ReferenceToInternalArticle").ToString()
                                        If ReferenceToInternalArticle <> "" Then
                                            MT = GetThroughPutValueFromBase(ReferenceToInternalArticle)
                                        Else
                                            MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                        End If
                                    ElseIf mustHandleThroughPut Then
                                        MT = CDbl(OldFields("THROUGHPUT_PACE"))
                                    End If
                                    If MT <= 0 Then
                                        MT = 1
                                    End If
                                    If mustHandleQuantityFactor Then
                                        WF = CDbl(OldFields("QUANTITY_FACTOR"))
                                    End If
                                    If WF <= 0 Then
                                        WF = 1
                                    End If
                                    If mustHandleLocalThroughput Then
                                        LT = CDbl(OldFields("LOCAL_THROUGHPUT"))
                                    End If
                                    If LT <= 0 Then
                                        LT = 1
                                    End If
                                End If
                                Dim ColDefQ As ColumnDefiner = VarColsMinutes(QuantityRep)
                                If Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                                    p = New SQLiteParameter("@" & ColDefQ.HardColumnName, NewVal)
                                Else
                                    p = New SQLiteParameter("@" & ColDefQ.HardColumnName, NewVal * If(LT = 1, MT, LT) / WF)
                                End If
                                p.DbType = DbType.Double
                                p.Size = 8
                                If Not mustHandleThroughPut AndAlso Not mustHandleQuantityFactor AndAlso Not mustHandleLocalThroughput Then
                                    OldFields(QuantityRep) = NewVal * Qu
                                Else
                                    OldFields(QuantityRep) = NewVal * Qu * If(LT = 1, MT, LT) / WF
                                End If
                                ui = New UpdateInfo
                                ui.updQuery = ColDefQ.HardColumnName & " = @" & ColDefQ.HardColumnName
                                ui.param = p
                                tempDico.Add(QuantityRep, ui)
                                If Not Fields.ContainsKey(QuantityRep) Then
                                    Fields.Add(QuantityRep, Nothing)
                                End If
                                SetWrong = True
                            End If
                            currentdepth = OldFields("SetDepth")
                            MayCalcGroupQuantities = True
                        End If
                    End If

                    ' A change to Quantity while the CostAndTimeDetailsForTimeframes flag is off
                    ' marks every set in SetsWithTimeFrames with "PlannerDataIsWrong = 1". Each
                    ' entry is keyed "<set>_DataIsWrong" and has no parameter.
                    If ColDef.ColumnId = "Quantity" And
                        Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                        For Each FrameSet As String In SetsWithTimeFrames
                            ui = New UpdateInfo
                            ui.updQuery = "PlannerDataIsWrong = 1"
                            ui.param = Nothing
                            tempDico.Add(FrameSet & "_DataIsWrong", ui)
                        Next
                    End If

                    ' When the forced selling price changes and its currency is neither in this
                    ' edit nor computed by a formula: a non-zero price with an empty old currency
                    ' sets the currency to MasterCurrency. A zero price only adds the placeholder
                    ' key and writes no currency. A non-zero price with an existing currency
                    ' writes nothing.
                    If ColDef.ColumnId = "ForcedSellingPricePerUnit" Then
                        If Not Fields.ContainsKey("CurrencyOfForcedPrice") Then
                            Dim Cdef2 As ColumnDefiner = VarColsMinutes("CurrencyOfForcedPrice")
                            If Cdef2.Formula = "" Then
                                If NewVal <> 0 AndAlso OldFields IsNot Nothing AndAlso
                                    OldFields("CurrencyOfForcedPrice") = "" Then
                                    p = New SQLiteParameter("@CurrencyOfForcedPrice", MasterCurrency)
                                    p.DbType = DbType.String
                                    p.Size = 8
                                    ui = New UpdateInfo
                                    ui.updQuery = "CurrencyOfForcedPrice = @CurrencyOfForcedPrice"
                                    ui.param = p
                                    tempDico.Add("CurrencyOfForcedPrice", ui)
                                    Fields.Add("CurrencyOfForcedPrice", Nothing)
                                ElseIf NewVal = 0 Then
                                    Fields.Add("CurrencyOfForcedPrice", Nothing)
                                End If
                            End If
                        End If
                    End If

                    ' The companion currency id is made by replacing "_CostPerUnit" with
                    ' "_Currency" in the column id, so "X_CostPerUnit" pairs with "X_Currency". A
                    ' zero cost clears CurrencyMT to an empty string, and a non-zero cost with an
                    ' empty old currency fills in MasterCurrency.
                    If ColDef.HardColumnName = "CostPerUnitMT" Then
                        Dim temp As String = ColDef.ColumnId.Replace("_CostPerUnit", "_Currency")
                        If Not Fields.ContainsKey(temp) Then
                            If NewVal <> 0 AndAlso OldFields IsNot Nothing AndAlso
                                    OldFields(temp) = "" Then
                                p = New SQLiteParameter("@CurrencyMT", MasterCurrency)
                                p.DbType = DbType.String
                                p.Size = 8
                                ui = New UpdateInfo
                                ui.updQuery = "CurrencyMT = @CurrencyMT"
                                ui.param = p
                                tempDico.Add(temp, ui)
                                Fields.Add(temp, Nothing)
                            ElseIf NewVal = 0 Then
                                ui = New UpdateInfo
                                ui.updQuery = "CurrencyMT = ''"
                                ui.param = Nothing
                                tempDico.Add(temp, ui)
                                Fields.Add(temp, Nothing)
                            End If
                        End If
                    End If

                    If ColDef.ColumnId.EndsWith("_ForcedSellingPricePerUnit") Then
                        Dim _ColDef As ColumnDefiner = ColDef
                        If Not ColDef.ColumnId.EndsWith("_ForcedSellingPricePerUnit") Then
                            _ColDef = VarColsMinutes(ForcedSellingRep(ColDef.ColumnId))
                        End If
                        ' The companion currency column is "<prefix>_CurrencyOfForcedPrice".
                        ' Whether CurrencyOfForcedPriceMT or CurrencyOfForcedPriceWF is written
                        ' depends on whether the price column belongs to DataMinutesMT.
                        Dim temp As String = _ColDef.ColumnId.Replace("_ForcedSellingPricePerUnit", "_CurrencyOfForcedPrice")
                        If Not Fields.ContainsKey(temp) Then
                            Dim Cdef2 As ColumnDefiner = VarColsMinutes(temp)
                            If Cdef2.Formula = "" Then
                                If NewVal <> 0 AndAlso OldFields IsNot Nothing AndAlso
                                    OldFields(temp) = "" Then
                                    If _ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesMT Then
                                        p = New SQLiteParameter("@CurrencyOfForcedPriceMT", MasterCurrency)
                                        p.DbType = DbType.String
                                        p.Size = 8
                                        ui = New UpdateInfo
                                        ui.updQuery = "CurrencyOfForcedPriceMT = @CurrencyOfForcedPriceMT"
                                        ui.param = p
                                        tempDico.Add(temp, ui)
                                    Else
                                        p = New SQLiteParameter("@CurrencyOfForcedPriceWF", MasterCurrency)
                                        p.DbType = DbType.String
                                        p.Size = 8
                                        ui = New UpdateInfo
                                        ui.updQuery = "CurrencyOfForcedPriceWF = @CurrencyOfForcedPriceWF"
                                        ui.param = p
                                        tempDico.Add(temp, ui)
                                    End If
                                    Fields.Add(temp, Nothing)
                                ElseIf NewVal = 0 Then
                                    If _ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesMT Then
                                        ui = New UpdateInfo
                                        ui.updQuery = "CurrencyOfForcedPriceMT = ''"
                                        ui.param = Nothing
                                        tempDico.Add(temp, ui)
                                    Else
                                        ui = New UpdateInfo
                                        ui.updQuery = "CurrencyOfForcedPriceWF = ''"
                                        ui.param = Nothing
                                        tempDico.Add(temp, ui)
                                    End If
                                    Fields.Add(temp, Nothing)
                                End If
                            End If
                        End If
                    End If

                    ' Editing Instruction, StartPeriod, Duration or NoEscalation marks the
                    ' column's set of fields with "PlannerDataIsWrong = 1" under
                    ' "<SetOfFields>_DataIsWrong", and raises SetWrong.
                    Select Case ColDef.HardColumnName
                        Case "Instruction", "StartPeriod", "Duration", "NoEscalation"
                            SetWrong = True
                            ui = New UpdateInfo
                            ui.updQuery = "PlannerDataIsWrong = 1"
                            ui.param = Nothing
                            tempDico.Add(ColDef.SetOfFields & "_DataIsWrong", ui)
                        ' CostPerUnitPL marks the set as wrong only while the
                        ' CostAndTimeDetailsForTimeframes flag is off.
                        Case "CostPerUnitPL"
                            If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                                'WIP article was never calculated
                                ui = New UpdateInfo
                                ui.updQuery = "PlannerDataIsWrong = 1"
                                ui.param = Nothing
                                tempDico.Add(ColDef.SetOfFields & "_DataIsWrong", ui)
                            End If

                    End Select
                    ' Per-period input columns of DataMinutesPLDetail mark their set as wrong,
                    ' under the same "_DataIsWrong" key, only while that flag is off.
                    If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail AndAlso
                        ColDef.ColumnId.EndsWith("_InputPerUnitPeriods") AndAlso
                        Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                        'In case of calculating PL_DataIsWrong PL_InputPerUnitPeriods changes are handled through AddedResources recalculation
                        ui = New UpdateInfo
                        ui.updQuery = "PlannerDataIsWrong = 1"
                        ui.param = Nothing
                        tempDico.Add(ColDef.SetOfFields & "_DataIsWrong", ui)
                    End If

                    ' A non-zero Instruction assigns the set's default curve, if it has one, as a
                    ' quoted SQL literal with single quotes doubled. For example, a curve named
                    ' a'b becomes 'a''b'. The entry is keyed "<SetOfFields>_Curve".
                    If ColDef.HardColumnName = "Instruction" AndAlso NewVal <> 0 Then
                        Dim fldsInfo As SetOfFieldInfo = GetSetOfFieldInfo(ColDef.SetOfFields)
                        If fldsInfo.DefaultCurve <> "" Then
                            ui = New UpdateInfo
                            ui.updQuery = "Curve = '" & fldsInfo.DefaultCurve.Replace("'", "''") & "'"
                            ui.param = Nothing
                            tempDico.Add(ColDef.SetOfFields & "_Curve", ui)
                        End If
                    End If
                End If
                Exit Select

            ' Big integers go through CInt, so values outside the Int32 range throw. Nothing
            ' counts as non-numeric here and shows the warning. The same ReplaceWhenUpdating rule
            ' as for doubles decides whether to write.
            Case FieldFormat.BigInteger
                If Not IsNumeric(NewVal) Then
                    MyMsgBoxForAPI(String.Format(My.Resources.NotPossibleToWriteTextValue, ColDef.ShownName(""), vbCrLf), MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                    Exit Select
                Else
                    NewVal = CInt(NewVal)
                End If
                If OldVal Is Nothing OrElse OldVal <> NewVal AndAlso
                                   (Not ForUpdate OrElse
                                        ColDef.ReplaceWhenUpdating = 1 OrElse
                                        (ColDef.ReplaceWhenUpdating = 0 AndAlso
                                        OldVal = ColDef.DefaultValueNumericField)
                                   ) Then
                    ' LineColor has no column of its own. Its color character from GetColorChar is
                    ' written at position 9 of FreeField. An empty FreeField becomes 8 spaces, the
                    ' character and 41 spaces. Otherwise substr(Freefield,0,9), which yields the
                    ' first 8 characters, is joined with the character and with everything from
                    ' position 10 on.
                    If ColDef.ColumnId = "LineColor" Then
                        Dim c As String = GetColorChar(CInt(NewVal))
                        Dim temp As String = Space(8) & c & Space(41)
                        Dim ui As New UpdateInfo
                        ui.updQuery = "FreeField = CASE WHEN length(Freefield) = 0 THEN '" & temp & "' ELSE substr(Freefield,0,9) || '" & c & "' || substr(Freefield,10) END"
                        ui.param = Nothing
                        tempDico.Add(ColDef.ColumnId, ui)
                        Exit Select
                    Else
                        Dim p As New SQLiteParameter("@" & ColDef.HardColumnName, NewVal)
                        p.DbType = DbType.Int64
                        p.Size = 8
                        Dim ui As New UpdateInfo
                        If (ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse ColDef.FromWhichTable = FromWhichTableEnum.ListBox) AndAlso
                                        NewVal = ColDef.DefaultValueNumericField Then
                            ui.updQuery = "Delete"
                        Else
                            ui.updQuery = ColDef.HardColumnName & " = @" & ColDef.HardColumnName
                        End If
                        ui.param = p
                        tempDico.Add(ColDef.ColumnId, ui)
                        If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) Then
                            SetWrong = True
                        End If
                        If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) Then
                            SetSellingWrong = True
                        End If
                        Select Case ColDef.SumType
                            Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.SumEstimate, ColumnDefiner.ESumType.Min, ColumnDefiner.ESumType.Max
                                SetWrong = True
                            Case Else
                        End Select
                        ' Changing SetDepth records the new depth and requests group quantities.
                        ' It then asks GetStatusOfSet about the set at that depth. With rows and a
                        ' non-zero Qu, the quantity is rewritten as Qt * Qu, for example 5 * 3 =
                        ' 15.
                        If ColDef.ColumnId = "SetDepth" Then
                            'Mise à jour des données sur le planning
                            If IsNumeric(NewVal) Then
                                currentdepth = CInt(NewVal)
                            End If

                            MayCalcGroupQuantities = True
                            Dim nrows As Integer
                            Dim Qt As Double
                            Dim Qu As Double
                            GetStatusOfSet(taskindex, row, nrows, Qt, Qu, currentdepth)
                            If nrows > 0 And Qu <> 0 Then
                                Dim ColDefQ As ColumnDefiner = VarColsMinutes(QuantityRep)
                                p = New SQLiteParameter("@" & ColDefQ.HardColumnName, Qt * Qu)
                                p.DbType = DbType.Double
                                p.Size = 8
                                ui = New UpdateInfo
                                ui.updQuery = ColDefQ.HardColumnName & " = @" & ColDefQ.HardColumnName
                                ui.param = p
                                tempDico.Add(QuantityRep, ui)
                                If Not Fields.ContainsKey("QuantityPerUnit") Then
                                    Fields.Add("QuantityPerUnit", Nothing)
                                End If
                                SetWrong = True
                            End If
                        End If
                    End If
                End If
                Exit Select

            ' Progress values are never compared with the old value. They are written unless
            ' ForUpdate is set with rule 0 and a non-empty old value, or with any rule other than
            ' 0 or 1.
            Case FieldFormat.Progress
                If Not ForUpdate OrElse
                            ColDef.ReplaceWhenUpdating = 1 OrElse
                            (ColDef.ReplaceWhenUpdating = 0 AndAlso
                            (OldVal Is Nothing OrElse OldVal = "")
                            ) Then
                    Dim p As New SQLiteParameter("@" & ColDef.HardColumnName, NewVal)
                    p.DbType = DbType.Object
                    p.Size = 8
                    Dim ui As New UpdateInfo
                    ' Only DataMinutesExtended (not ListBox) turns an empty or Nothing progress
                    ' value into "Delete".
                    If (ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended) AndAlso
                                    (NewVal Is Nothing OrElse
                                    (TypeOf (NewVal) Is String AndAlso NewVal = "")) Then
                        ui.updQuery = "Delete"
                    Else
                        ui.updQuery = ColDef.HardColumnName & " = @" & ColDef.HardColumnName
                    End If
                    ui.param = p
                    tempDico.Add(ColDef.ColumnId, ui)
                    If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) Then
                        SetWrong = True
                    End If
                    If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) Then
                        SetSellingWrong = True
                    End If
                End If
            Case FieldFormat.Text
                ' The text is normalized with CaseTrim when NeedsCaseTrim selects the column, and
                ' is otherwise only converted with CStr, before being compared and bound.
                If NeedsCaseTrim(ColDef.HardColumnName) Then
                    NewVal = CaseTrim(CStr(NewVal))
                Else
                    NewVal = CStr(NewVal)
                End If

                Dim p As New SQLiteParameter("@" & ColDef.HardColumnName, NewVal)
                p.DbType = DbType.String
                p.Size = 8

                ' Under ForUpdate, InternalArticleName is always replaceable. With
                ' ReplaceWhenUpdating = 0, the old text is replaced only when it equals the
                ' column's default text, or when it is empty for MaterialKindID, TimeKindID or
                ' PlannerKindID.
                If OldVal Is Nothing OrElse OldVal <> NewVal AndAlso
                                (Not ForUpdate OrElse
                                 ColDef.ColumnId = "InternalArticleName" OrElse
                                 ColDef.ReplaceWhenUpdating = 1 OrElse
                                 (ColDef.ReplaceWhenUpdating = 0 AndAlso
                                  (
                                      OldVal.ToString() = ColDef.DefaultValueTextField OrElse
                                      (OldVal = "" AndAlso (
                                                ColDef.HardColumnName = "MaterialKindID" OrElse
                                                ColDef.HardColumnName = "TimeKindID" OrElse
                                                ColDef.HardColumnName = "PlannerKindID")
                                      )
                                 )
                                 )
                               ) Then
                    Dim ui As New UpdateInfo
                    ' For extended and list-box columns, the five-space string or the column
                    ' default text counts as empty and produces "Delete".
                    If (ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse ColDef.FromWhichTable = FromWhichTableEnum.ListBox) AndAlso
                                    (NewVal = "     " OrElse NewVal = ColDef.DefaultValueTextField) Then
                        ui.updQuery = "Delete"
                    Else
                        ui.updQuery = ColDef.HardColumnName & " = @" & ColDef.HardColumnName
                    End If
                    ui.param = p
                    tempDico.Add(ColDef.ColumnId, ui)
                    ' ReferenceToInternalArticle always raises both SetWrong and SetSellingWrong.
                    ' Other text columns raise them by membership in FieldsNeedCalcul or
                    ' SpecialRefs of the respective row queries.
                    If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) OrElse
                                  RowQueriesForCosts.SpecialRefs.ContainsKey(field) OrElse field = "ReferenceToInternalArticle" Then
                        SetWrong = True
                    End If
                    If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) OrElse
                                  RowQueriesForSellingPrices.SpecialRefs.ContainsKey(field) OrElse field = "ReferenceToInternalArticle" Then
                        SetSellingWrong = True
                    End If
                    Select Case ColDef.SumType
                        Case ColumnDefiner.ESumType.Sum, ColumnDefiner.ESumType.SumEstimate, ColumnDefiner.ESumType.Min, ColumnDefiner.ESumType.Max
                            SetWrong = True
                        Case Else
                    End Select
                    Select Case ColDef.HardColumnName
                        ' A curve change invalidates both the costs and the planner data of its
                        ' set of fields.
                        Case "Curve"
                            SetWrong = True
                            'Mise à jour des données sur le planning
                            Dim ui1 As New UpdateInfo
                            ui1.updQuery = "PlannerDataIsWrong = 1"
                            ui1.param = Nothing
                            tempDico.Add(ColDef.SetOfFields & "_DataIsWrong", ui1)
                        ' PlannerKindID and CurrencyPL mark the set as wrong only while the
                        ' CostAndTimeDetailsForTimeframes flag is off.
                        Case "PlannerKindID", "CurrencyPL"
                            If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                                'WIP article was never calculated
                                Dim ui2 As New UpdateInfo
                                ui2.updQuery = "PlannerDataIsWrong = 1"
                                ui2.param = Nothing
                                tempDico.Add(ColDef.SetOfFields & "_DataIsWrong", ui2)
                            End If
                        Case Else
                    End Select
                End If
                Exit Select
        End Select
        ' Because SetWrong is ByRef and never cleared here, a True carried in from an earlier call
        ' also reaches this point. Outside modAllTimeDetails mode, it requests recalculation of
        ' the detail rows' selling prices, except for the row identified by CompensationTask and
        ' CompensationLineNumber.
        If SetWrong And Not CalculationMode = CalculationModeEnum.modAllTimeDetails Then
            'Per example should occur when saving the details of a simple article created inside a planner article
            If taskindex <> CompensationTask OrElse row <> CompensationLineNumber Then
                MustRecalcDetailRowsSelling = True
            End If
        End If

        ' The returned entries are keyed by ColumnId or by derived keys such as
        ' "<set>_DataIsWrong", "<set>_Curve" and the currency companions, and Dictionary.Add
        ' rejects duplicates. An empty result means nothing needs writing, although the flags may
        ' still have been raised.
        Return tempDico
    End Function

#End Region

#End Region

#End Region

End Class
End Namespace

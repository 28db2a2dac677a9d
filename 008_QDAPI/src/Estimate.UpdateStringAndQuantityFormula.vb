' Turns field edits on an estimate row into SQLite update fragments, and prepares the field
' dictionary for quantity-related columns. GetUpdateString looks up the column definition of one
' field and builds a typed SQLiteParameter through its ByRef argument. It returns a "col = @col"
' assignment, a literal SQL expression for the line colour, or the word "Delete" when a value in
' the extended or list-box tables equals that column's empty or default value.
' PreProcessForFormulaOnQuantity rewrites the dictionary in place, depending on the estimate's
' mustHandle flags: it normalises the quantity factor and local throughput, evaluates the quantity
' formula, and derives quantity, quantity per unit and evaluated quantity from one another. Both
' methods read shared state of the partial class, namely the column definitions and the mustHandle
' flags.
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports SpreadsheetGear
Imports System.Data.SQLite
Imports LorsaTro.Data
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "CALCULATION FUNCTIONS DIRTY STUFF"
#Region "Setting the handlings"

#End Region
#End Region


    ''' <summary>
    ''' Builds the SQL fragment and parameter for a single field of Fields. Every branch except the
    ''' LineColor one replaces param. A format that matches no Case leaves param as the caller
    ''' passed it and returns an empty string.
    ''' </summary>
    Private Function GetUpdateString(field As String, Fields As Dictionary(Of String, Object), ByRef param As SQLiteParameter) As String
        ' Ensures that VarColsMin has been filled on this estimate. 
        ' See InitializeVarColsMin for the <<uncommon>> program architecture to avoid accessing the database each time
        ' this function is called
        Initialize(False)

        ' Stays empty when colDef.FieldFormat matches none of the cases below.
        Dim result As String = ""
        Dim colDef As ColumnDefiner = VarColsMinutes(field)
        Dim value = Fields(field)

        Select Case colDef.FieldFormat
            Case FieldFormat.AsCheckbox
                ' The checkbox is stored as an Int32 produced by Common.Bool2SQLValue. CBool
                ' accepts Booleans, numbers and "True"/"False" strings.
                param = New SQLiteParameter("@" & colDef.HardColumnName, Common.Bool2SQLValue(CBool(value)))
                param.DbType = DbType.Int32
                param.Size = 4
                result = colDef.HardColumnName & " = @" & colDef.HardColumnName

            Case FieldFormat.AsDate
                ' Only string input is converted here. A DateTime passes through unchanged, and an
                ' empty string becomes 1 Jan 1900, the value treated below as "no date".
                If TypeOf (value) Is String Then
                    If value = "" Then
                        value = New DateTime(1900, 1, 1)
                    Else
                        value = CDate(value)
                    End If
                End If
                ' Dates are stored as a Julian day number in a Double column, not as text.
                param = New SQLiteParameter("@" & colDef.HardColumnName, Common.JulianDayFromDateTime(CDate(value), 0))
                param.DbType = DbType.Double
                param.Size = 8

                If colDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended _
                    OrElse colDef.FromWhichTable = FromWhichTableEnum.ListBox Then
                    ' Late-bound access to Year on an Object. Any date in 1900 counts as empty, so
                    ' 15 Jun 1900 also yields "Delete", not only 1 Jan 1900.
                    If value.year = 1900 Then
                        result = "Delete"
                    Else
                        result = colDef.HardColumnName & " = @" & colDef.HardColumnName
                    End If
                Else
                    result = colDef.HardColumnName & " = @" & colDef.HardColumnName
                End If

            Case FieldFormat.AsDouble
                ' The parameter keeps the raw value, while the default comparison uses the
                ' converted Double. For example, the string "0" with a numeric default of 0 gives
                ' CDbl 0, which matches the default and returns "Delete".
                param = New SQLiteParameter("@" & colDef.HardColumnName, value)
                param.DbType = DbType.Double
                param.Size = 8
                value = CDbl(value)
                If (colDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended _
                    OrElse colDef.FromWhichTable = FromWhichTableEnum.ListBox) _
                    AndAlso (value = colDef.DefaultValueNumericField) Then
                    result = "Delete"
                Else
                    result = colDef.HardColumnName & " = @" & colDef.HardColumnName
                End If

            Case FieldFormat.AsInteger
                ' LineColor is written into the FreeField text rather than bound as a parameter,
                ' so param is left untouched in this branch.
                If colDef.ColumnId = "LineColor" Then
                    Dim c As String = GetColorChar(CType(CInt(value), ColorMarking))
                    Dim s As String = Space(8) & c & Space(41)
                    ' SQLite's substr(X,0,9) returns only the first 8 characters, because position
                    ' 0 lies before the first character. The ELSE branch therefore keeps
                    ' characters 1–8, puts c at position 9 and keeps everything from position 10.
                    ' An empty FreeField becomes 8 spaces, c and 41 spaces, which is 50 characters
                    ' with c also at position 9.
                    result = "FreeField = CASE WHEN length(Freefield) = 0 THEN '" & s & "' ELSE substr(Freefield,0,9) || '" & c & "' || substr(Freefield,10) END"
                Else
                    ' Same default-value rule as the Double case, but bound as Int64 and compared
                    ' after CInt. A value of 3.6 therefore compares as 4.
                    param = New SQLiteParameter("@" & colDef.HardColumnName, value)
                    param.DbType = DbType.Int64
                    param.Size = 8
                    value = CInt(value)
                    If (colDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended _
                    OrElse colDef.FromWhichTable = FromWhichTableEnum.ListBox) _
                    AndAlso (value = colDef.DefaultValueNumericField) Then
                        result = "Delete"
                    Else
                        result = colDef.HardColumnName & " = @" & colDef.HardColumnName
                    End If
                End If

            Case FieldFormat.AsObject
                ' Objects are never checked against a default, so this branch never returns
                ' "Delete".
                param = New SQLiteParameter("@" & colDef.HardColumnName, value)
                param.DbType = DbType.Object
                param.Size = 8
                result = colDef.HardColumnName & " = @" & colDef.HardColumnName

            Case FieldFormat.AsString
                ' Case trimming applies only to the columns for which NeedsCaseTrim returns True.
                ' Other values are just converted to String.
                If NeedsCaseTrim(colDef.HardColumnName) Then
                    value = CommonFunctions.CaseTrim(CStr(value))
                Else
                    value = CStr(value)
                End If
                param = New SQLiteParameter("@" & colDef.HardColumnName, value)
                param.DbType = DbType.[String]
                param.Size = 8
                ' The comparison uses the trimmed or converted text. A value of exactly five
                ' spaces, or one equal to DefaultValueTextField, yields "Delete" in the extended
                ' and list-box tables.
                If (colDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended _
                    OrElse colDef.FromWhichTable = FromWhichTableEnum.ListBox) _
                    AndAlso (value = "     " OrElse value = colDef.DefaultValueTextField) Then
                    result = "Delete"
                Else
                    result = colDef.HardColumnName & " = @" & colDef.HardColumnName
                End If

        End Select

        Return result
    End Function

    ''' <summary>
    ''' Adjusts fields before an update so that quantity, quantity per unit, evaluated quantity and
    ''' formula stay consistent. Entries are replaced by Remove followed by Add, and fields is
    ''' modified in place.
    ''' </summary>
    Private Sub PreProcessForFormulaOnQuantity(
        ByRef fields As Dictionary(Of String, Object),
        TheRowID As Long,
        taskindex As String,
        ByRef row As Integer,
        insertingArticlesOrSets As Boolean)
        ' Stays -1 unless one of the three flags below needs a row id. The later GetCurrentSetInfo
        ' and throughput calls then receive -1.
        Dim realRowID As Long = -1

        If Me.mustHandleQuantityFactor OrElse Me.mustHandleLocalThroughput OrElse Me.mustHandleFormulaOnQuantity Then
            realRowID = TheRowID
            ' A TheRowID of -1 means the caller did not know the row id, so it is looked up from
            ' the task index and row.
            If realRowID = -1 Then
                realRowID = GetRowID(taskindex, row)
            End If
        End If

        ' Mono-level properties
        If Me.mustHandleQuantityFactor AndAlso taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" AndAlso
                        fields.ContainsKey("QUANTITY_FACTOR") Then
            ' Only factors other than 1 are checked. The factor is reset to 1 when set info cannot
            ' be read or when the second and fourth outputs of GetCurrentSetInfo are equal, the
            ' same comparison used for the non-set test further down.
            If CDbl(fields("QUANTITY_FACTOR")) <> 1 Then
                Dim _SetDepth As Integer = 0
                Dim _TotalSetItems As Integer = 0
                Dim _CurrentLvlItems As Integer = 0
                Dim _CurrentLvlTheoreticalQty As Double = 0
                Dim _CurrentLvlSpecialInfo As String = ""
                Dim _variablesLst As New List(Of String)

                If Not GetCurrentSetInfo(realRowID, _SetDepth, _TotalSetItems, _CurrentLvlItems, _CurrentLvlTheoreticalQty,
                                         False, _CurrentLvlSpecialInfo, _variablesLst) OrElse
                                _SetDepth = _CurrentLvlItems Then
                    ' This won't be a calculation variable !
                    fields.Remove("QUANTITY_FACTOR")
                    fields.Add("QUANTITY_FACTOR", 1)
                End If
            End If
        End If
        If Me.mustHandleLocalThroughput AndAlso taskindex = "YYYYYYYYYYYYYYYYYYYYYYYY" AndAlso
                        fields.ContainsKey("LOCAL_THROUGHPUT") Then
            ' Same rule as for QUANTITY_FACTOR: a local throughput other than 1 is reset to 1 when
            ' there is no set info, or when the set depth equals the fourth output.
            If CDbl(fields("LOCAL_THROUGHPUT")) <> 1 Then
                Dim _SetDepth As Integer = 0
                Dim _TotalSetItems As Integer = 0
                Dim _CurrentLvlItems As Integer = 0
                Dim _CurrentLvlTheoreticalQty As Double = 0
                Dim _CurrentLvlSpecialInfo As String = ""
                Dim _variablesLst As New List(Of String)

                If Not GetCurrentSetInfo(realRowID, _SetDepth, _TotalSetItems, _CurrentLvlItems, _CurrentLvlTheoreticalQty,
                                         False, _CurrentLvlSpecialInfo, _variablesLst) OrElse
                                    _SetDepth = _CurrentLvlItems Then
                    fields.Remove("LOCAL_THROUGHPUT")
                    fields.Add("LOCAL_THROUGHPUT", 1)
                End If
            End If
        End If

        ' formulas
        Dim EvaluateSum As Boolean
        ' EvaluateSum and SumToEvaluate carry the formula's set-wide sum to the evaluated-quantity
        ' step further down.
        Dim SumToEvaluate As Double
        If Me.mustHandleFormulaOnQuantity Then
            EvaluateSum = False
            SumToEvaluate = 0
            If fields.ContainsKey("FORMULA_FOR_QUANTITY") AndAlso
                            fields.Count > 1 AndAlso fields("FORMULA_FOR_QUANTITY") = "{FORUNDO}" Then
                'in the BDD, when the field is set to empty string, 
                ' AND IF IT FOUNDS THAT THE DB VALUE WAS NULL (happened with undo ?) then it adds the undone formula that must be REMOVED from fields
                fields.Remove("FORMULA_FOR_QUANTITY")
            End If

            If fields.ContainsKey("FORMULA_FOR_QUANTITY") Then
                ' An empty formula becomes "0" so that it is evaluated as a zero quantity. The
                ' final step turns "0" back into "", so an empty formula is stored empty with a
                ' recomputed quantity.
                If fields("FORMULA_FOR_QUANTITY") = "" Then
                    fields.Remove("FORMULA_FOR_QUANTITY")
                    fields.Add("FORMULA_FOR_QUANTITY", "0")
                End If
                If fields("FORMULA_FOR_QUANTITY") <> "" Then
                    Dim QWasChanged As Boolean = False
                    ' Both start at 1.0E+70, the same value written below when a division would be
                    ' by zero. Whatever EvaluateTheQuantityFormula leaves in them is written back.
                    Dim theEvaluatedQ As Double = 1.0E+70
                    Dim theQPerUnit As Double = 1.0E+70

                    Dim setDepth As Integer = 0
                    Dim SumOfEvaluatedQsInSet As Double = 0

                    EvaluateTheQuantityFormula(realRowID,
                     CStr(fields("FORMULA_FOR_QUANTITY")),
                     QWasChanged, theEvaluatedQ, theQPerUnit, setDepth, SumOfEvaluatedQsInSet)

                    ' Whenever a formula is present, the evaluated quantity replaces any quantity
                    ' the caller supplied under QuantityRep.
                    If Not fields.ContainsKey(QuantityRep) Then
                        fields.Add(QuantityRep, theEvaluatedQ)
                    Else
                        If fields(QuantityRep) <> theEvaluatedQ Then
                            fields.Remove(QuantityRep)
                            fields.Add(QuantityRep, theEvaluatedQ)
                        End If
                    End If
                    ' Quantity per unit is written when the formula changed the quantity, or when
                    ' throughput or factor handling is active. Otherwise any caller-supplied entry
                    ' is kept.
                    If QWasChanged Then
                        If Not fields.ContainsKey("QuantityPerUnit") Then
                            fields.Add("QuantityPerUnit", theQPerUnit)
                        Else
                            If fields("QuantityPerUnit") <> theQPerUnit Then
                                fields.Remove("QuantityPerUnit")
                                fields.Add("QuantityPerUnit", theQPerUnit)
                            End If
                        End If
                    ElseIf Me.mustHandleThroughPut OrElse
                                Me.mustHandleQuantityFactor OrElse
                                Me.mustHandleLocalThroughput Then
                        If Not fields.ContainsKey("QuantityPerUnit") Then
                            fields.Add("QuantityPerUnit", theQPerUnit)
                        Else
                            If fields("QuantityPerUnit") <> theQPerUnit Then
                                fields.Remove("QuantityPerUnit")
                                fields.Add("QuantityPerUnit", theQPerUnit)
                            End If
                        End If
                    End If
                    ' With evaluated-quantity handling, the set sum returned by the evaluation
                    ' later becomes EVALUATED_QUANTITY.
                    If Me.mustHandleEvaluatedQuantity Then
                        EvaluateSum = True
                        SumToEvaluate = SumOfEvaluatedQsInSet
                    End If
                End If
                ' Any formula present, even one just reset to "0", marks both the cost data and
                ' the selling data as needing recalculation.
                If Not fields.ContainsKey("DataIsWrong") Then
                    fields.Add("DataIsWrong", 1)
                Else
                    If fields("DataIsWrong") <> 1 Then
                        fields.Remove("DataIsWrong")
                        fields.Add("DataIsWrong", 1)
                    End If
                End If
                If Not fields.ContainsKey("SellingDataIsWrong") Then
                    fields.Add("SellingDataIsWrong", 1)
                Else
                    If fields("SellingDataIsWrong") <> 1 Then
                        fields.Remove("SellingDataIsWrong")
                        fields.Add("SellingDataIsWrong", 1)
                    End If
                End If
            End If
            ' now, we try to see, if it has any link with real quantities and the others root variables 

            If fields.ContainsKey("QuantityPerUnit") OrElse
                        fields.ContainsKey(QuantityRep) OrElse
                        (Me.mustHandleEvaluatedQuantity AndAlso fields.ContainsKey("EVALUATED_QUANTITY")) Then
                ' Runs when at least one of quantity per unit, quantity or evaluated quantity is
                ' present. It derives the others from it, using the throughput, quantity factor,
                ' local throughput and set level.
                Dim _SetDepth As Integer = 0
                Dim _TotalSetItems As Integer = 0
                Dim gotSetInfo As Boolean = False
                Dim _CurrentLvlTheoreticalQty As Double = 0
                Dim _currentsetdepth As Integer = 0
                Dim TheRealRowID As Long = TheRowID
                Dim _specialinfo As String = ""

                Dim variablesLst As New List(Of String)
                TheRealRowID = realRowID
                ' The outputs are passed in a different order than in the earlier calls: the third
                ' argument is _currentsetdepth and the fourth is _TotalSetItems. True is passed
                ' here instead of False, and variablesLst receives the set's variables.
                gotSetInfo = GetCurrentSetInfo(TheRealRowID, _SetDepth, _currentsetdepth, _TotalSetItems,
                                               _CurrentLvlTheoreticalQty, True, _specialinfo, variablesLst)

                Dim NeedToConsideringEvaluatingQFromCalculations = False
                Dim EvaluatedQ As Double = 1
                ' For a non-set row, the theoretical quantity is forced to 1. The evaluated
                ' quantity comes from getQuantityEvalWBS, except while inserting articles or sets,
                ' when EvaluatedQ stays 1.
                If Not gotSetInfo OrElse _SetDepth = _TotalSetItems Then ' it's not a set, so we simply take our qperunit as multiplying factor
                    'this value and the total qty as new qty per unit
                    If Me.mustHandleEvaluatedQuantity Then
                        If Not insertingArticlesOrSets Then
                            EvaluatedQ = getQuantityEvalWBS("", TheRealRowID)
                        End If
                        NeedToConsideringEvaluatingQFromCalculations = True
                    End If
                    _CurrentLvlTheoreticalQty = 1
                End If

                If EvaluateSum OrElse (fields.ContainsKey("EVALUATED_QUANTITY") And
                                       (Not fields.ContainsKey("QuantityPerUnit"))) OrElse
                                        fields.ContainsKey("QuantityPerUnit") OrElse
                                        fields.ContainsKey(QuantityRep) Then
                    ' we must keep safe from dividing per 0 !
                    Dim FactorForQPerUnit As Double = 1
                    Dim _qfactor As Double = 1
                    Dim _locThghpt As Double = 1

                    ' FactorForQPerUnit stays 1 unless throughput is handled. The effective
                    ' multiplier used below is the local throughput when it differs from 1, and
                    ' the row throughput otherwise.
                    If Me.mustHandleThroughPut Then
                        FactorForQPerUnit = GetThroughPutForRowID(realRowID)

                    End If
                    If Me.mustHandleQuantityFactor OrElse
                                    Me.mustHandleLocalThroughput Then
                        GetQuantityFactorAndLocalThroughputForRowID(realRowID, _qfactor, _locThghpt)
                    End If
                    ' A sum produced by the formula evaluation overrides any EVALUATED_QUANTITY
                    ' the caller passed.
                    If EvaluateSum AndAlso Me.mustHandleEvaluatedQuantity Then
                        If Not fields.ContainsKey("EVALUATED_QUANTITY") Then
                            fields.Add("EVALUATED_QUANTITY", SumToEvaluate)
                        Else
                            fields.Remove("EVALUATED_QUANTITY")
                            fields.Add("EVALUATED_QUANTITY", SumToEvaluate)
                        End If

                    Else
                        ' we don't have anymore the possibility to update the eval_quantity from the formula (because we have a set, and its formula
                        ' is maybe outside of the set; or we don't have any formula
                        Dim _TotalEvaluatedQty As Double = 1
                        ' Non-set rows use the WBS evaluated quantity. Rows inside a set take it
                        ' from the set variables instead.
                        If NeedToConsideringEvaluatingQFromCalculations Then
                            _TotalEvaluatedQty = EvaluatedQ
                        Else
                            If Me.mustHandleEvaluatedQuantity AndAlso gotSetInfo And _SetDepth <> _TotalSetItems Then ' we must recalculate it from spare variables !
                                ' OTHERWISE, we just take the evaluated quantity as final value
                                'So, we only calculate for non-sets 
                                For Each _specialvariable As String In variablesLst
                                    ' Each variable overwrites _TotalEvaluatedQty, so the last one
                                    ' in variablesLst decides. A result of 0 is replaced by 1.
                                    Dim SubEvaludQ As Double = GetEvaluatedQuantityFromSetVariables(_specialvariable)
                                    If SubEvaludQ = 0 Then
                                        _TotalEvaluatedQty = 1
                                    Else
                                        _TotalEvaluatedQty = SubEvaludQ
                                    End If
                                    'only one variable is expected !
                                Next

                            End If
                        End If
                        ' A supplied evaluated quantity drives the others. For example,
                        ' EVALUATED_QUANTITY 10, total 2, throughput 4, local throughput 1, factor
                        ' 1 and theoretical quantity 1 give a quantity per unit of 5 and a
                        ' quantity of 10 / (2 / 4) = 20.
                        If fields.ContainsKey("EVALUATED_QUANTITY") AndAlso Me.mustHandleEvaluatedQuantity Then ' then we don't recalculate anything !
                            If fields.ContainsKey("QuantityPerUnit") Then fields.Remove("QuantityPerUnit")
                            If _TotalEvaluatedQty <> 0 Then
                                fields.Add("QuantityPerUnit", fields("EVALUATED_QUANTITY") / _TotalEvaluatedQty)
                            Else
                                fields.Add("QuantityPerUnit", 1.0E+70)
                            End If
                            If fields.ContainsKey(QuantityRep) Then fields.Remove(QuantityRep)
                            fields.Add(QuantityRep, (fields("EVALUATED_QUANTITY") / (_TotalEvaluatedQty / If(_locThghpt = 1, FactorForQPerUnit, _locThghpt))) * _qfactor * _CurrentLvlTheoreticalQty)
                        ElseIf fields.ContainsKey("QuantityPerUnit") Then
                            ' Quantity per unit drives the others here. For example, a quantity
                            ' per unit of 5, total 2, throughput 4, quantity factor 2 and
                            ' theoretical quantity 1 give EVALUATED_QUANTITY 10 and a quantity of
                            ' (5 × 4) / 2 = 10.
                            If Me.mustHandleEvaluatedQuantity Then
                                If fields.ContainsKey("EVALUATED_QUANTITY") Then
                                    fields.Remove("EVALUATED_QUANTITY")
                                End If
                                fields.Add("EVALUATED_QUANTITY", fields("QuantityPerUnit") * _TotalEvaluatedQty)
                            End If
                            If fields.ContainsKey(QuantityRep) Then fields.Remove(QuantityRep)
                            fields.Add(QuantityRep, ((fields("QuantityPerUnit") * If(_locThghpt = 1, FactorForQPerUnit, _locThghpt)) / _qfactor) * _CurrentLvlTheoreticalQty)
                        ElseIf fields.ContainsKey(QuantityRep) = True Then
                            If Me.mustHandleEvaluatedQuantity Then
                                If fields.ContainsKey("EVALUATED_QUANTITY") Then
                                    fields.Remove("EVALUATED_QUANTITY")
                                End If
                                ' Only the quantity is known here. For example, quantity 20,
                                ' theoretical quantity 2, multiplier 1 and factor 1 give a
                                ' quantity per unit of 10 and EVALUATED_QUANTITY 10 ×
                                ' _TotalEvaluatedQty. A theoretical quantity of 0 yields 1.0E+70
                                ' instead of a division.
                                If _CurrentLvlTheoreticalQty <> 0 Then
                                    fields.Add("EVALUATED_QUANTITY", (((fields(QuantityRep) / _CurrentLvlTheoreticalQty) * If(_locThghpt = 1, FactorForQPerUnit, _locThghpt)) / _qfactor) * _TotalEvaluatedQty)
                                Else
                                    fields.Add("EVALUATED_QUANTITY", 1.0E+70)
                                End If
                            End If
                            If fields.ContainsKey("QuantityPerUnit") Then fields.Remove("QuantityPerUnit")
                            If _CurrentLvlTheoreticalQty <> 0 Then
                                fields.Add("QuantityPerUnit", ((fields(QuantityRep) / _CurrentLvlTheoreticalQty) * If(_locThghpt = 1, FactorForQPerUnit, _locThghpt)) / _qfactor)
                            Else
                                fields.Add("QuantityPerUnit", 1.0E+70)
                            End If
                        End If
                    End If
                ElseIf fields.ContainsKey("QuantityPerUnit") Then
                    If Me.mustHandleThroughPut OrElse Me.mustHandleQuantityFactor Then
                        If Me.mustHandleEvaluatedQuantity Then
                            If Not gotSetInfo OrElse (_SetDepth = _TotalSetItems) Then
                                Dim EvaluatedQPerUnit As Double = CDbl(fields("QuantityPerUnit"))
                                If Not fields.ContainsKey("EVALUATED_QUANTITY") Then
                                    fields.Add("EVALUATED_QUANTITY", EvaluatedQPerUnit)
                                Else
                                    fields.Remove("EVALUATED_QUANTITY")
                                    fields.Add("EVALUATED_QUANTITY", EvaluatedQPerUnit)
                                End If

                            End If
                        End If
                    End If
                End If

            End If
            ' The set variables are rewritten only when checkAndAdaptVariablesForSets changes
            ' them. The whole set is marked dirty and its formulas evaluated with the adapted text
            ' in either case.
            If Me.mustHandleVariablesForSets Then
                If fields.ContainsKey("VARIABLES_FOR_SETS") Then
                    Dim tmp As String = CStr(fields("VARIABLES_FOR_SETS"))
                    Dim tmp1 As String = tmp
                    tmp1 = checkAndAdaptVariablesForSets(tmp1)
                    If tmp1 <> tmp Then
                        fields.Remove("VARIABLES_FOR_SETS")
                        fields.Add("VARIABLES_FOR_SETS", tmp1)

                    End If
                    Me.MarkWholeSetAsDirtyAndEvaluateItsFormulas(realRowID, tmp1)
                End If
            End If
        End If

        ' Rows carrying SetDepth are flagged as wrong, and every row of the set below this task
        ' index and row is marked dirty as well.
        If Me.mustHandleFormulaOnQuantity OrElse
                    Me.mustHandleThroughPut OrElse
                    Me.mustHandleQuantityFactor OrElse
                    Me.mustHandleLocalThroughput Then
            If fields.ContainsKey("SetDepth") Then
                If Not fields.ContainsKey("DataIsWrong") Then
                    fields.Add("DataIsWrong", 1)
                Else
                    If fields("DataIsWrong") <> 1 Then
                        fields.Remove("DataIsWrong")
                        fields.Add("DataIsWrong", 1)
                    End If
                End If
                MarkAllRowsBelongingToASetBelowAsDirty(taskindex, row, CInt(fields("SetDepth")))
            End If

            ' When no formula was supplied, one is built from the evaluated quantity, or from the
            ' quantity per unit if evaluated quantity is not handled. Common.DecimalSeparator is
            ' replaced by a period, so 12,5 becomes 12.5 when the separator is a comma.
            If Me.mustHandleFormulaOnQuantity AndAlso Me.mustHandleEvaluatedQuantity AndAlso fields.ContainsKey("EVALUATED_QUANTITY") Then
                Dim _field As String = fields("EVALUATED_QUANTITY").ToString
                If _field = "0" Then _field = ""
                If Not fields.ContainsKey("FORMULA_FOR_QUANTITY") Then
                    fields.Add("FORMULA_FOR_QUANTITY", _field.Replace(CType(QDAPI.Common.DecimalSeparator, String), "."))
                End If
            ElseIf Me.mustHandleFormulaOnQuantity AndAlso
                        Not Me.mustHandleEvaluatedQuantity AndAlso
                        fields.ContainsKey("QuantityPerUnit") Then
                Dim _field As String = fields("QuantityPerUnit").ToString
                If _field = "0" Then _field = ""
                If Not fields.ContainsKey("FORMULA_FOR_QUANTITY") Then
                    fields.Add("FORMULA_FOR_QUANTITY", _field.Replace(CType(QDAPI.Common.DecimalSeparator, String), "."))
                End If
            End If
            ' A formula of "0", whether it came from an empty formula earlier or from a zero
            ' quantity just above, is stored as an empty string.
            If Me.mustHandleFormulaOnQuantity AndAlso
                        fields.ContainsKey("FORMULA_FOR_QUANTITY") AndAlso
                        fields("FORMULA_FOR_QUANTITY") = "0" Then
                fields.Remove("FORMULA_FOR_QUANTITY")
                fields.Add("FORMULA_FOR_QUANTITY", "")
            End If
        End If
    End Sub

End Class
End Namespace

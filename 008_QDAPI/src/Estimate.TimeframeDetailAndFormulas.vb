Imports System.ComponentModel
Imports LorsaTro.ExtendedPropertyGrid
Imports Qdv.CommonApi
Imports LorsaTro.Common
Imports LorsaTro.Common.Common
Imports System.Data.SQLite


Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Charts


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Timeframe"

#Region "returns a Dictionary containing all column ids and values (in columnID/value format)"
    ''' <summary>
    ''' Returns, for one estimate row, a map from column ID to position-to-value. Keys built here
    ''' are "&lt;set&gt;_RateOrFactorPeriods" and "&lt;set&gt;_InputPerUnitPeriods"; the first
    ''' branch also returns any ColumnID stored in DataMinutesPLDetail.
    ''' </summary>
    Private Function GetDetailTable(ByVal RowID As Long, ByVal ForPLDetail As Boolean) As Dictionary(Of String, Dictionary(Of Integer, Double))
        Dim Columns As New Dictionary(Of String, Dictionary(Of Integer, Double))
        Dim MyCommand As New SQLiteCommand("", EstimateConnection)


        ' Stored per-period detail is either read as is, or built below from timeframe rates,
        ' curves and the gantt.
        If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Or ForPLDetail Then
            Dim CostLandMapLayout = "Select ColumnID, Position, Value From DataMinutesPLDetail Where IdInMinutes = " & RowID.ToString
            ' The inner joins mean a set with no TimeframeRates or Workforce row for its planner
            ' kind gets no _RateOrFactorPeriods column. With NoEscalation = 1, every position
            ' carries FixedRateOrFactor.
            Dim TimeframeLandMapQuery = "Select d.SetOfFields || '_RateOrFactorPeriods' as ColumnID, Position, CASE WHEN NoEscalation = 1 THEN FixedRateOrFactor ELSE t.TimeRate END as Value From DataMinutesPL d Inner Join TimeframeRates t On d.SetOffields = t.SetOfFields AND d.PlannerKindID = t.TimeKindID Inner Join Workforce w ON d.SetOffields = w.SetOffields AND d.PLannerKIndID = w.TimeKindID Where IDInMinutes = " & RowID.ToString

            MyCommand.CommandText = CostLandMapLayout & " Union All " & TimeframeLandMapQuery
            Dim MyTable As New DataTable()
            Dim DA As New SQLiteDataAdapter(MyCommand)
            DA.Fill(MyTable)
            Dim SetID As String
            Dim Pos As Integer
            Dim Val As Double
            For Each MyRow As DataRow In MyTable.Rows
                SetID = MyRow(0)
                Pos = MyRow(1)
                Val = MyRow(2)
                If Not Columns.ContainsKey(SetID) Then
                    Columns.Add(SetID, New Dictionary(Of Integer, Double))
                End If
                ' A position repeated within one column, across either branch of the union, makes
                ' Add fail.
                Columns(SetID).Add(Pos, Val)
            Next
        Else
            ' The left join keeps sets that have no Workforce row for their planner kind.
            Dim CostLandMapLayout = "Select d.SetOfFields, PlannerKindID, Instruction, Curve, Startperiod, Duration, NoEscalation, CostOnly From DataMinutesPL d Left Join Workforce w ON d.SetOffields = w.SetOffields AND d.PLannerKIndID = w.TimeKindID  Where IDInMinutes = " & RowID.ToString
            MyCommand.CommandText = CostLandMapLayout
            Dim MyTable1 As New DataTable()
            Dim DA1 As New SQLiteDataAdapter(MyCommand)
            DA1.Fill(MyTable1)
            ' Each set must appear at most once for the row, because the Add calls below fail on a
            ' repeated column key.
            For Each MyRow As DataRow In MyTable1.Rows
                'set and column are the same (id of the set)
                'prepare periods for inputs that must follow timeframe rates (from planner)

                '**** PROCESS DATA FOR TIME FRAME STUFF ***********
                If TimeframeRates.ContainsKey(CStr(MyRow(0))) Then
                    If TimeframeRates(CStr(MyRow(0))).ContainsKey(CStr(MyRow(1))) Then
                        If MyRow("NoEscalation") = 1 Then
                            ' This is a copy with every position overwritten by the fixed rate, so
                            ' the cached per-period rates in TimeframeRates stay unchanged for
                            ' other rows.
                            Dim newDict = New Dictionary(Of Integer, Double)(TimeframeRates(CStr(MyRow(0)))(CStr(MyRow(1))))
                            For Each Pos As Integer In TimeframeRates(CStr(MyRow(0)))(CStr(MyRow(1))).Keys
                                ' FixedTimeFrameRates must hold the same set and kind as
                                ' TimeframeRates, or this lookup throws KeyNotFoundException.
                                newDict(Pos) = FixedTimeFrameRates(CStr(MyRow(0)))(CStr(MyRow(1)))
                            Next
                            Columns.Add(MyRow(0) & "_RateOrFactorPeriods", newDict)
                        Else
                            ' The cached dictionary instance is stored here, not a copy, so
                            ' writing into this column would change TimeframeRates for later rows.
                            Columns.Add(MyRow(0) & "_RateOrFactorPeriods", TimeframeRates(CStr(MyRow(0)))(CStr(MyRow(1))))
                        End If
                    End If
                End If

                ' An empty curve means per-period inputs are read as stored in DataMinutesPLDetail
                ' instead of being computed.
                If MyRow(3) = "" Then
                    If Not Columns.ContainsKey(MyRow(0) & "_InputPerUnitPeriods") Then Columns.Add(MyRow(0) & "_InputPerUnitPeriods", New Dictionary(Of Integer, Double))
                    ' The column ID is embedded in a SQL literal, so apostrophes are doubled.
                    MyCommand.CommandText = "Select ColumnID, Position, Value From DataMinutesPLDetail Where IdInMinutes = " & RowID.ToString & " AND ColumnID = '" & Replace(CStr(MyRow(0) & "_InputPerUnitPeriods"), "'", "''") & "'"
                    Dim MyTable As New DataTable
                    ' DA1 keeps MyCommand as its select command, so changing CommandText above
                    ' changes what this Fill runs. MyTable1 was filled before the loop, so reusing
                    ' the command here leaves the outer rows as they are.
                    DA1.Fill(MyTable)
                    For Each MyRow1 As DataRow In MyTable.Rows
                        Dim pos As Integer = MyRow1(1)
                        Dim Val As Double = MyRow1(2)
                        Columns(MyRow(0) & "_InputPerUnitPeriods").Add(pos, Val)
                    Next
                ElseIf SetsWithTimeFrameCurvesFollowingPlanner.Contains(MyRow(0)) Then
                    Dim WhereClause As String = ""
                    WhereClause = "Where m.RowID = " & RowID.ToString & " AND Curve <> ''"
                    ' In the WBS-and-minutes query the WBS branch takes only rows with no direct
                    ' gantt link and the second branch takes the direct links, so a row is not
                    ' counted from both.
                    Dim BoQWhereClause As String = WhereClause & " AND g.KeyInGantt is Null"
                    Dim MyTableDetailsForMyGantt As DataTable

                    Select Case GanttFeature
                        Case EGantt.Minutes, EGantt.MinutesNoHost
                            ' Only in this mode does a row carry the link's percent; the WBS modes
                            ' use 100.
                            MyCommand.CommandText = "Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, t.StartDate, t.EndDate, t.Duration, g.percent as Percent From Minutes m Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields Inner Join DataMinutesGantt g On m.rowid = g.IdInMinutes Inner Join Gantt t On g.KeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs " & WhereClause & " Order By d.SetOfFields, m.rowid"
                        Case EGantt.WBS
                            MyCommand.CommandText = "Select m.RowID, m.TaskIndex, m.Linenumber, d.SetOfFields, d.Instruction, d.Curve, t.StartDate, t.EndDate, t.Duration, 100 as Percent From BoQ b Inner Join Minutes m ON b.BoQHexIndex = m.TaskIndex AND b.ProgressStatementItBelongs = m.ProgressStatementItBelongs Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields Inner Join Gantt t On b.BoQKeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs " & WhereClause & " Order By d.SetOfFields, m.rowid"
                        Case EGantt.WBSAndMinutes
                            ' Aliases in the first branch name the columns of the combined result.
                            MyCommand.CommandText = "Select m.RowID as RowID, m.TaskIndex as TaskIndex, m.Linenumber as Linenumber, d.SetOfFields as SetOfFields, d.Instruction as Instruction, d.Curve as Curve, t.StartDate as StartDate, t.EndDate as EndDate, t.Duration as Duration, 100 as Percent From BoQ b Inner Join Minutes m ON b.BoQHexIndex = m.TaskIndex AND b.ProgressStatementItBelongs = m.ProgressStatementItBelongs Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields Inner Join Gantt t On b.BoQKeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs Left Join DataMinutesGantt g On m.rowid = g.IdInMinutes  " & BoQWhereClause & " UNION ALL " & "Select m.RowID as RowID, m.TaskIndex as TaskIndex, m.Linenumber as Linenumber, d.SetOfFields as SetOfFields, d.Instruction as Instruction, d.Curve as Curve, t.StartDate as StartDate, t.EndDate as EndDate, t.Duration as Duration, 100 as Percent From Minutes m Inner Join DataMinutesPL d On m.RowID = d.IDInMinutes Inner Join SetOfFieldInfo s On d.SetOfFields = s.SetOfFields Inner Join DataMinutesGantt g On m.rowid = g.IdInMinutes Inner Join Gantt t On g.KeyInGantt = t.KeyInGantt AND m.ProgressStatementItBelongs = t.ProgressStatementItBelongs " & WhereClause & " Order By d.SetOfFields, m.rowid"
                    End Select

                    MyTableDetailsForMyGantt = New DataTable
                    DA1.Fill(MyTableDetailsForMyGantt)

                    If MyTableDetailsForMyGantt.Rows.Count = 0 Then
                        'If there's no row then the gantt is not displayed, the curve is then set to 0 (all figures at 0)
                        Columns.Add(MyRow(0) & "_InputPerUnitPeriods", CalculateTimeFrameFields(CStr(MyRow(0)), CStr(MyRow(3)), CDbl(MyRow(2)), CDbl(MyRow(4)), CDbl(MyRow(5))))
                    Else
                        'on parcours le datatable 
                        Dim MyDict As New Dictionary(Of Integer, Double)
                        For kk As Integer = 0 To MyTableDetailsForMyGantt.Rows.Count - 1
                            'We check that row to see if its startdate, enddate and curve in 
                            Dim MyRow1 As DataRow = MyTableDetailsForMyGantt.Rows(kk)

                            ' All gantt rows write into the same MyDict; the last argument is True
                            ' only for the first row.
                            GetDetailFollowingCurve(MyRow1, MyDict, kk = 0)
                        Next
                        Columns.Add(MyRow(0) & "_InputPerUnitPeriods", MyDict)

                    End If

                    'If the set covers 50% of the duration of the estimate then the input is at 0 for the first half and at 100 % for the second half
                    'If the set covers the whole duration of the estimate the curve is linear
                    'If the set is executed gradually during the execution of the estimate then the curve is crescent

                Else 'if this set doesn't follow the planner
                    Columns.Add(MyRow(0) & "_InputPerUnitPeriods", CalculateTimeFrameFields(CStr(MyRow(0)), CStr(MyRow(3)), CDbl(MyRow(2)), CDbl(MyRow(4)), CDbl(MyRow(5))))
                End If
            Next
        End If

        MyCommand.Dispose()
        Return Columns
    End Function
#End Region

    Private Function AdaptWithSetAndWBSandGlobalVariables(ByVal formulaInThere As String, ByVal listOfHeadingVariables As List(Of String), ByVal localWBSVariables As fastComputationVariablesBuffer) As String
        'Performance tests show that maybe the best way is to remain with the dictionaries (minimizing accesses to hard drive), the datareaders
        'offer better performance in the loop (with a SpreadsheetGear Range.evaluate)
        'With the 1 variablex2 formulas method (real time reading of variables in the hard drive) the datareader is not better than the ListOfVariables 
        'seems to be better than a dictionary of key/value pairs for storing variable values. But it s not always the better method it seems
        'in some situations (reading of 2 times the same variable) the dictionary offers better performance.

        'They are no Set Variables. All seems clear and easy as variable names are real names
        'Only global variables are still with their hexadecimal values if in the name scheme

        'KEEP IN MIND THAT WE DON'T CHECK THAT TJXBiCR ARE DISTINCT IN THE DICTIONARY AND THUS THAT THE DICTIONARY IS BALANCED
        'Could not add an item with same key in it (with the add). We now figure that it is not a balanced dictionary
        'This persisted in editing a Bid from the new minute by minute editor

        'if there is no heading variable at all and we don't have global variables with brakets in the name
        'we just check the formula and return it

        Dim GlobalVariablesWithDot As New Dictionary(Of String, String)
        ' Dotted global variables are fetched only when the formula contains "[."; otherwise none
        ' can be resolved.
        If formulaInThere.Contains("[.") Then
            GlobalVariablesWithDot = GetGlobalVariablesWithDot()  'From Workbook collection of global variables, this only returns the global variables with a dot in the name
        End If

        ' Nothing can be substituted here. The formula is returned unchanged unless it holds
        ' something that looks like a cell reference, which turns it into =NA().
        If GlobalVariablesWithDot.Count = 0 AndAlso listOfHeadingVariables.Count = 0 AndAlso (IsNothing(localWBSVariables) OrElse IsNothing(localWBSVariables.variables) OrElse localWBSVariables.variables.Count = 0) Then  '(localWBSVARIABLES will eventually add variables from the Workbook collection)
            If AnalyzeFormula(formulaInThere) Then
                formulaInThere = "=NA()"
            End If
            Return formulaInThere
        ElseIf formulaInThere.Trim = "" OrElse formulaInThere.Trim = "=" Then
            If AnalyzeFormula(formulaInThere) Then
                formulaInThere = "=NA()"
            End If
            Return formulaInThere
        End If

        'Variables in formula start and end with [    (closing bracket might be followed by the period and be on variables with 2 periods, it is taken into account in subroutine)
        Dim ListOfVariables As New List(Of String)
        Dim ListOfVariableNamesWithoutPeriodNorYear As New List(Of String)
        Dim IsInVariable As Boolean = False
        Dim Variable As String = ""
        Dim Start As Integer = 0

        For i As Integer = 0 To formulaInThere.Length - 1
            Dim c As String = formulaInThere.Substring(i, 1)
            ' A new "[" restarts the name and drops any unclosed one. A "]" outside a name is
            ' ignored, and an unclosed name at the end is not recorded.
            If c = "[" Then
                IsInVariable = True
                Variable = ""
                Start = i
            ElseIf c = "]" And IsInVariable Then
                ' Each occurrence is kept as name:index of "[" for the replacement step, so a name
                ' must not contain ":".
                ListOfVariables.Add(Variable & ":" & Start.ToString)
                If Not ListOfVariableNamesWithoutPeriodNorYear.Contains(Variable.ToUpper.Trim) Then
                    ListOfVariableNamesWithoutPeriodNorYear.Add(Variable.ToUpper.Trim)
                End If
                IsInVariable = False
            ElseIf IsInVariable Then
                Variable = Variable & c
            End If
        Next


        If ListOfVariableNamesWithoutPeriodNorYear.Count = 0 Then
            'check if there, anywhere, a variable not between [ and ] 
            'if yes we return NA()
            If AnalyzeFormula(formulaInThere) Then
                formulaInThere = "=NA()"
            End If
            Return formulaInThere
        End If
        'Start by all heading variables from the for the - 2 highest levels (only one variable there)
        'Then by the variables of the local set (on that line)

        Dim variablefound As Integer = 0

        'Dictionary needed as there's more than 1 variable, if listofVariables is empty this is more complex
        Dim localVariablesDictionary As New Dictionary(Of String, String)

        If listOfHeadingVariables.Count > 0 Then
            ' The list is copied before reversing so the caller's list keeps its order. Only the
            ' first definition of a name is kept, so after reversal the last entry in
            ' listOfHeadingVariables wins: ["a=1", "a=2"] gives A=2.
            Dim TempListOfHeadingVariables = New List(Of String)(listOfHeadingVariables)
            TempListOfHeadingVariables.Reverse()
            For Each stringVariable As String In TempListOfHeadingVariables
                'Going through variables one set after the other
                Dim LV As String()
                LV = SQLiteConvert.Split(stringVariable & ";", ";"c)

                'LV is an array with the following for example : Mydistance=100.50 fmr=10
                'We reverse this to allow a child set to define a variable that could be redefined by a parent set

                For l = 0 To LV.Length - 1
                    Dim PosEqual As Integer = LV(l).IndexOf("=")
                    ' Pieces with no "=" or with nothing before it are skipped. The value is
                    ' everything after the first "=", so it may itself contain "=".
                    If PosEqual > 0 Then
                        Dim MyVar As String = LV(l).Substring(0, PosEqual).Trim.ToUpper
                        'Values For variables come from the localvariables string 
                        If ListOfVariableNamesWithoutPeriodNorYear.Contains(MyVar) Then
                            Dim MyVal As String = LV(l).Substring(PosEqual + 1).Trim
                            If MyVar <> "" Then
                                'We check if we already have the variable, just add it in there
                                'If not we check that the value is correct (quoted if a string, without commas if numeric), and add it
                                If Not localVariablesDictionary.ContainsKey(MyVar) Then
                                    If MyVal.Trim.StartsWith("""") Then
                                        ' A value opened with a quote is closed if needed: "abc
                                        ' becomes "abc", and a lone quote becomes an empty string
                                        ' literal.
                                        If Not MyVal.Trim.EndsWith("""") Or (MyVal.Trim.Length = 1) Then
                                            MyVal = MyVal.Trim & """"
                                        End If
                                    Else  'this is not a string variable. We avoid decimalseparator problems
                                        ' Numbers are written with "." so they read the same
                                        ' whatever the current decimal separator; with "," as the
                                        ' separator, 100,50 becomes 100.50.
                                        If MyVal.Contains(Common.DecimalSeparator) Then
                                            MyVal = MyVal.Replace(Common.DecimalSeparator, ".")
                                        End If
                                    End If
                                    localVariablesDictionary.Add(MyVar, MyVal)
                                    variablefound = variablefound + 1
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

        ' variablefound counts distinct names resolved. Only names used in the formula are ever
        ' added, so reaching the total skips the remaining lookups.
        If variablefound < ListOfVariableNamesWithoutPeriodNorYear.Count Then
            'We now get variables from the  formulas
            If Not IsNothing(localWBSVariables) Then
                If Not IsNothing(localWBSVariables.variables) AndAlso localWBSVariables.variables.Count > 0 Then
                    For Each variablename In ListOfVariableNamesWithoutPeriodNorYear
                        ' Precedence is heading variables, then WBS variables, then dotted global
                        ' variables; a name already resolved is never overwritten.
                        If Not localVariablesDictionary.ContainsKey(variablename) AndAlso localWBSVariables.variables.ContainsKey(variablename) Then
                            'DictionaryOfVariableValues(variablename) is not set but is expected, we seek for it
                            'the values in Local variables are more important
                            If Not localVariablesDictionary.ContainsKey(variablename) Then
                                Dim myVariableValue = localWBSVariables.variables(variablename)
                                'we don't check again that the value is correct (quoted if it is a string, proper decimal separator if numeric
                                If myVariableValue.Trim.StartsWith("""") Then
                                    If Not myVariableValue.Trim.EndsWith("""") Or (myVariableValue.Trim.Length = 1) Then
                                        myVariableValue = myVariableValue.Trim & """"
                                    End If
                                Else  'this is not a string variable. We avoid decimalseparator problems
                                    If myVariableValue.Contains(Common.DecimalSeparator) Then
                                        myVariableValue = myVariableValue.Replace(Common.DecimalSeparator, ".")
                                    End If
                                End If
                                localVariablesDictionary.Add(variablename, myVariableValue)
                                variablefound = variablefound + 1
                            End If
                        End If
                    Next
                End If
            End If

                Dim AllGlobalVariables As Dictionary(Of String, GlobalVarInfo) = Nothing
                If variablefound < ListOfVariableNamesWithoutPeriodNorYear.Count Then
                    For Each variableName In ListOfVariableNamesWithoutPeriodNorYear
                        If Not localVariablesDictionary.ContainsKey(variableName) AndAlso Not localVariablesDictionary.ContainsKey(variableName) AndAlso GlobalVariablesWithDot.ContainsKey(variableName) Then
                            'DictionaryOfVariableValues(variablename) is not set but is expected, we seek for it
                            'local variables (in the form tmywd=123.56 are more important than global variables with a name like A.B
                            'First we must have the global variables for everyset (not only the local ones)
                            If IsNothing(AllGlobalVariables) Then
                                ' Loaded once, and only when a dotted name is still missing.
                                AllGlobalVariables = GetGlobalVariables(-1)
                            End If
                            Dim myvalueString As String = ""
                            ' GlobalVariablesWithDot maps the upper-case name used in the formula
                            ' to the key in AllGlobalVariables.
                            Dim myVariableNameInTheList As String = GlobalVariablesWithDot(variableName)
                            Dim myGlobalVariable As GlobalVarInfo = AllGlobalVariables(myVariableNameInTheList)

                            Select Case myGlobalVariable.VarType
                                Case EGlobalVarType.TypeString
                                    myvalueString = Chr(34) & CStr(myGlobalVariable.Value) & Chr(34)
                                Case EGlobalVarType.TypeNumeric
                                    Dim myValueDouble As Double = CDbl(myGlobalVariable.Value)
                                    ' Double.ToString gives no group separator, so swapping the
                                    ' decimal separator is enough: 12,5 becomes 12.5.
                                    myvalueString = myValueDouble.ToString.Replace(Common.DecimalSeparator, ".")
                                Case Else
                                    ' Any other type is read as a date and passed as its OLE
                                    ' Automation serial, which is whole days plus the time as a
                                    ' fraction, so 6 hours adds 0.25.
                                    Dim myValueDouble As Double = (CDate(myGlobalVariable.Value)).ToOADate
                                    myvalueString = myValueDouble.ToString.Replace(Common.DecimalSeparator, ".")
                            End Select
                            localVariablesDictionary.Add(variableName, myvalueString)
                            variablefound = variablefound + 1
                        End If

                    Next
                End If
        End If

        ' Positions in ListOfVariables are indexes of "[" in the original formula, in
        ' left-to-right order, so each replacement shifts the later ones by the running length
        ' change. Example: "=[A]+[B]" with A=10 and B=2: [A] at 1 becomes "10" (change -1), so
        ' [B], recorded at 5, is found at 4, giving "=10+2".
        Dim TotalAddedToPosition As Integer = 0
        'Now we replace the variables in the original formula string

        For Each stringVariable In ListOfVariables
            Dim var1 As String()
            var1 = SQLiteConvert.Split(stringVariable, ":"c)
            Dim Pos As Integer = CInt(var1(1))
            ' Length uses the untrimmed name, so spaces inside the brackets are replaced too,
            ' while the lookup uses the trimmed upper-case name.
            Dim posToadd1 As Integer = var1(0).Length + 2 'length of original variable, [ and ]
            If localVariablesDictionary.ContainsKey(var1(0).Trim.ToUpper) Then
                Dim VALVARIABLE = localVariablesDictionary(var1(0).Trim.ToUpper)
                Dim added = VALVARIABLE.Length - (var1(0).Length + 2)

                Dim formula1 = formulaInThere.Substring(0, Pos + TotalAddedToPosition)
                Dim formula2 = formulaInThere.Substring(Pos + posToadd1 + TotalAddedToPosition)
                formulaInThere = formula1 & VALVARIABLE & formula2
                TotalAddedToPosition = TotalAddedToPosition + added
            Else
                ' One unresolved variable turns the whole formula into =NA(), and later variables
                ' are not substituted.
                formulaInThere = "=NA()"
                Exit For
            End If
        Next

        ' This runs on the substituted text, so a variable value that looks like a cell reference
        ' also yields =NA().
        If AnalyzeFormula(formulaInThere) Then
            formulaInThere = "=NA()"
        End If

        Return formulaInThere
    End Function

    ''' <summary>
    ''' Returns True when, outside double-quoted text, some token holds a letter followed later by a
    ''' digit, which is taken as a cell reference. Tokens are split only by quotes and / + - * ( ) \
    ''' ^ &amp;, so "=A1+2" yields the token "=A1".
    ''' </summary>
    Private Function AnalyzeFormula(ByVal formulaToAnalyze As String) As Boolean
        Dim isConstant As Boolean = False
        Dim Str As String = ""


        If formulaToAnalyze = "=NA()" Then
            Return False
        End If

        For i As Integer = 0 To formulaToAnalyze.Length - 1
            Dim c As String = formulaToAnalyze.Substring(i, 1)
            Select Case c
                Case Chr(34)
                    ' Quotes toggle string mode, and text inside quotes is never tested.
                    If isAReference(Str) Then
                        Return True
                    End If
                    If Not isConstant Then 'If we start enterring the contant
                        isConstant = True
                    Else
                        isConstant = False
                    End If
                    Str = ""
                Case "/", "+", "-", "*", "(", ")", "\", "^", "&"
                    'Exit the string if it was a string and return true if it is a reference
                    If isAReference(Str) Then
                        Return True
                    End If
                    Str = "" 'str = "" if Str wasa string or a reference
                Case Else
                    'add to a string
                    If Not isConstant Then
                        'Quick test to see if c is the letter of a column range
                        If isAReference(Str) Then
                            Return True
                        End If

                        Str = Str & formulaToAnalyze.Substring(i, 1)
                    Else 'if we are enterring a string constant then str is treated as a constant and can be anything (until chr(34) comes along
                        'able to end the constant part
                        Str = ""
                    End If
            End Select
        Next
        If isAReference(Str) Then 'this is because we may exit the loop with a non empty string (a reference) if it is at the end of the string
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when a letter appears before any digit: "B2" and "X_1" count, "2B" and "AB" do not, and
    ''' strings shorter than two characters never do.
    ''' </summary>
    Private Function isAReference(ByVal stringToAnalyze As String) As Boolean
        If stringToAnalyze.Length < 2 Then
            Return False
        End If
        Dim NumberFound As Boolean = False
        For i As Integer = 0 To stringToAnalyze.Length - 1
            Dim c = stringToAnalyze.ToUpper.Substring(i, 1)
            If c >= "A" AndAlso c <= "Z" Then
                NumberFound = True
            ElseIf c >= "0" AndAlso c <= "9" Then
                If NumberFound Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Keeps only name=value pairs whose value is a quoted string with both quotes, or digits and
    ''' dots, and rejoins them with ";". With "," as the decimal separator, a=1,5; b="x"; c=abc; d=
    ''' gives a=1.5;b="x".
    ''' </summary>
    Private Function checkAndAdaptVariablesForSets(ByVal stringVariable As String) As String
        'not quoted (starting with "):one lowcase letter in the variable name, us-balanced expression (global variables have previously been filtered and formulas
        'in the variables have been calculated)
        'checked that separatortosearch and closer exist and are coherent (in the right order
        Dim LV() As String = stringVariable.Split(";"c)
        Dim output As String = ""
        For i As Integer = 0 To LV.Length - 1
            Dim y = LV(i).Split("="c)
            ' A piece with more than one "=" is dropped.
            If y.Length = 2 Then
                Dim localvalue = y(0).Trim
                If localvalue = "" Then
                    Continue For
                End If
                Dim rv = y(1).Trim
                If rv = "" Then
                    Continue For
                End If
                If rv.StartsWith(Chr(34)) Then
                    'a string
                    If rv.EndsWith(Chr(34)) AndAlso rv.Length > 1 Then
                        'we don't accept to have a value with only one " which is not according to the rules of formula syntax
                        output = output & ";" & localvalue & "=" & rv
                    End If
                ElseIf rv.Length > 0 Then
                    'replace possible "," with "."
                    rv = rv.Replace(Common.DecimalSeparator, ".")
                    Dim isANumber As Boolean = True
                    For k As Integer = 0 To rv.Length - 1
                        Dim c = rv.Substring(k, 1)
                        ' Only digits and dots pass, so a sign or exponent drops the pair; a lone
                        ' "." is rejected below.
                        If c < "0" OrElse c > "9" Then
                            If c <> "." Then
                                isANumber = False
                                Exit For
                            End If
                        End If
                    Next
                    If rv = "." Then isANumber = False
                    If isANumber Then output = output & ";" & localvalue & "=" & rv
                End If
            End If
        Next
        If output.StartsWith(";") Then output = output.Substring(1)
        Return output
    End Function

    ''' <summary>
    ''' Marks as wrong, in the main statement, the line and the following lines up to the last one
    ''' before a SetDepth of 0 or less, then stores the new depth on the line only.
    ''' </summary>
    Private Sub MarkAllRowsBelongingToASetBelowAsDirty(ByVal taskindex As String, ByVal lineNumber As Integer, ByVal newSetDepth As Integer)
        'We only do that operation if the new depth is an indention 
        'and only on the rows under the current line that are at a depth under the indented set
        'we use the correct setdepth
        Dim safeTaskIndex As String = Replace(taskindex, "'", "''")
        Dim Query As String = "SELECT LineNumber, SetDepth FROM Minutes WHERE ProgressStatementItBelongs = 0 AND TaskIndex = '" & safeTaskIndex & "' AND LineNumber >= " & lineNumber.ToString & " ORDER BY LineNumber"
        Dim MyReader As SQLiteDataReader = GetReader(Query)
        ' The scan starts at the line itself; if its current depth is 0 or less, only that line is
        ' marked.
        Dim lineNumberThisSetEndsAt As Integer = lineNumber
        ' If the line does not exist, nothing is updated.
        If MyReader.HasRows Then
            'find all data of the current set starting at newlinenumber so we overwrite the lineNumberThisSetEndsAt number
            While MyReader.Read
                ' Depths are read before the new depth is written, so the range follows the old
                ' layout.
                Dim lnfs As Integer = MyReader.GetInt32(MyReader.GetOrdinal("LineNumber"))
                Dim setd As Integer = MyReader.GetInt32(MyReader.GetOrdinal("SetDepth"))
                If setd <= 0 Then
                    Exit While
                Else
                    lineNumberThisSetEndsAt = lnfs
                End If
            End While
            Dim updatethings As String = "UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = 0 AND TaskIndex = '" & safeTaskIndex & "' AND LineNumber >= " & lineNumber.ToString & " AND LineNumber <= " & lineNumberThisSetEndsAt.ToString
            Dim MyCommand As New SQLiteCommand(updatethings, EstimateConnection)
            MyCommand.ExecuteNonQuery()

            Dim MyCommandText As String = "UPDATE Minutes SET SetDepth = " & newSetDepth.ToString & " WHERE ProgressStatementItBelongs = 0 AND TaskIndex = '" & safeTaskIndex & "' AND LineNumber = " & lineNumber.ToString

            MyCommand.CommandText = MyCommandText
            MyCommand.ExecuteNonQuery()
            MyCommand.Dispose()

            'The following sets DataMinutes as dirty for every line that belongs to the new set
            EvaluateFormulasForQuantityFromRowToRow(taskindex, lineNumber, lineNumberThisSetEndsAt)
        End If
        MyReader.Close()
    End Sub

#End Region
End Class
End Namespace

Imports System.Data.SQLite
Imports System.Transactions
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Microsoft.VisualBasic.FileIO
Imports LorsaTro.Common

Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports Qdv.CommonApi
Imports System.Security.Cryptography
Imports System.Threading
Imports DevExpress.XtraEditors
Imports System.Windows.Forms


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Private and Shared members"


    'these variables store the sets of fields whose dependency is to be considered for lines with BoqInternalQuantity <> 0

    'to store the fields for the sum in reports. The fields to sum up and the group column etc




    '----------


#End Region

#Region "Public Processing Functions"

    'Computation function for reports
    Public Sub ComputeTasksForReports(ForcedComputation As Boolean)

        'first we must check, if any of the fields is computable, because after that check we mark mustrecalcreport as false
        Dim FieldsDependingOnCalcReports As SortedList = GetFieldsDependingOnCalcReports()
        ' Returning here leaves MustRecalcReport unchanged.
        If FieldsDependingOnCalcReports.Count = 0 Then
            Exit Sub
        End If

        ' A forced call recomputes even when MustRecalcReport is clear.
        If ForcedComputation = False AndAlso MustRecalcReport = False Then Exit Sub
        Dim SelectCmd As New SQLiteCommand("", EstimateConnection)

        stopWatch = Stopwatch.StartNew

        Dim ExitSubWithCheckInTransaction As Boolean = False
        ' The flag records that this call opened the internal transaction, so only then is it
        ' committed at the end. With manual transactions or pending RollBackInfo, the current
        ' transaction is used as is.
        If TransactionsAreManual = False AndAlso RollBackInfo = "" Then '
            CommitAndStartInternalTransaction("ComputeBoq")
            ExitSubWithCheckInTransaction = True

        End If

        ' Allowed detail rounding is -1 to 7 inclusive. The check comes after the transaction is
        ' opened.
        If Roundings.RoundingDecimalsInDetail < -1 Or Roundings.RoundingDecimalsInDetail > 7 Then
            Throw New QDAPIException(30097)
        End If

        Initialize(False)
        Dim RestartCalc As String = ""


        ' The passes for these two task indices run before the general pass over the minutes.
        If DatabaseOfEstimate = True Then
            CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, CalcMode.Reports, True, 0, 0, False, False, 0, False)
        End If
        If Hat = True Then
            CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, CalcMode.Reports, True, 0, 0, False, False, 0, False)
        End If

        'compute the minutes data
        CalcRowsWithSpreadsheet("", -1, CalcMode.Reports, True, 0, 0, False, False, 0, False)


        'And compute the detail rows for reports

        'compute for row 0
        CalculateSums(SumQueriesForReports, RestartCalc)
        ' Row 0 is computed after the report sums, and only when it has fields of its own.
        If RowQueriesForRow0.AllFields.Count > 0 Then
            CalcRowsWithSpreadsheet("", 0, CalcMode.Row0, True, 0, 0, False, False, 0, False)
        End If

        ' Reached only when every pass succeeded, so an exception leaves the flag set for the next
        ' call.
        MustRecalcReport = False
        SelectCmd.Dispose()

        If ExitSubWithCheckInTransaction = True Then
            CommitAndStartInternalTransaction("")
        End If


    End Sub

    ''' <summary>
    ''' Copies each task's top line (LineNumber = 0) of TheCurrentProgressStatement into every BoQ
    ''' row linked to that task. WhereClauseBoQ is appended right after "LineNumber = 0", so it must
    ''' be empty or start with " AND".
    ''' </summary>
    Private Sub UpdateBoQWithMinuteInfo(SellingPricesToo As Boolean, WhereClauseBoQ As String)
        Dim UpdateCmd As New SQLiteCommand("", EstimateConnection)
        Dim ReaderB As SQLiteDataReader

        If SellingPricesToo Then
            UpdateCmd.CommandText = "Update BoQ SET BOQSellingDataFromMinute = @GroupSellingTotalPrice, BOQCostDataFromMinute = @TotalCost WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQLinkedToParent = @TaskIndex"
            AddParameter2Cmd(UpdateCmd, "@GroupSellingTotalPrice", DbType.Double, 8, 0)
            AddParameter2Cmd(UpdateCmd, "@TotalCost", DbType.Double, 8, 0)
            AddParameter2Cmd(UpdateCmd, "@TaskIndex", DbType.String, 0, 0)
            ReaderB = GetReader("Select TaskIndex, TotalCost, GroupSellingTotalPrice from Minutes WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber = 0" & WhereClauseBoQ)
            While ReaderB.Read
                ' Only the selling price goes through RoundForWBS; the cost is copied unrounded.
                UpdateCmd.Parameters("@GroupSellingTotalPrice").Value = RoundForWBS(ReaderB("GroupSellingTotalPrice"), CStr(ReaderB("TaskIndex")))
                UpdateCmd.Parameters("@TotalCost").Value = ReaderB("TotalCost")
                UpdateCmd.Parameters("@TaskIndex").Value = ReaderB("TaskIndex")
                UpdateCmd.ExecuteNonQuery()
            End While
            ReaderB.Close()
        Else
            UpdateCmd.CommandText = "Update BoQ SET BOQCostDataFromMinute = @TotalCost WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQLinkedToParent = @TaskIndex"
            AddParameter2Cmd(UpdateCmd, "@TotalCost", DbType.Double, 8, 0)
            AddParameter2Cmd(UpdateCmd, "@TaskIndex", DbType.String, 0, 0)
            ReaderB = GetReader("Select TaskIndex, TotalCost from Minutes WHERE ProgressStatementItBelongs = " & TheCurrentProgressStatement & " AND LineNumber = 0" & WhereClauseBoQ)
            While ReaderB.Read
                UpdateCmd.Parameters("@TotalCost").Value = ReaderB("TotalCost")
                UpdateCmd.Parameters("@TaskIndex").Value = ReaderB("TaskIndex")
                UpdateCmd.ExecuteNonQuery()
            End While
            ReaderB.Close()
        End If
        UpdateCmd.Dispose()


    End Sub


    ''' <summary>
    ''' Returns the factor for free rows that offsets forced prices; 1 means no change.
    ''' DiffInducedByForcedMinutes and both SYS_ globals are written before the first possible
    ''' return, so they are set even when the factor is 1.
    ''' </summary>
    Private Function CalculateCompensationFactorForMinutes() As Double

        'this function calculates the factor to be applied to minutes when there where forced selling prices in the estimate.
        'it also sets the values for
        'SYS_DiffInducedByForcedMinutes
        'SYS_CompensatedInMinutes
        'as global variables

        Dim SelectCmd As New SQLiteCommand("", EstimateConnection)
        Dim BoQRowQuantity As String = "BoQInternalQuantity * Quantity"
        If DatabaseOfEstimate Then
            BoQRowQuantity = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase ELSE BoQInternalQuantity * Quantity END"
        End If

        Dim DifferenceToCompensate As Double = 0

        'first the difference that came from tasks priced forced in the tasksheet
        SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (ForcedSellingPricePerUnit*CASE WHEN CurrencyRate IS NULL THEN 1 ELSE CurrencyRate END)) " &
            "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
            "Left Join Currency c On m.CurrencyOfForcedPrice = c.CurrencyID " &
            "Where b.ProgressStatementItBelongs = " & ProgressStatement &
            " AND m.ProgressStatementItBelongs = " & ProgressStatement &
            " AND TakeForcedSellingPrice = 1 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"

        ' Through the left join, a forced price whose currency has no Currency row gets a NULL
        ' CurrencyRate, and the CASE counts it at rate 1.
        Dim ObjResult As Object = SelectCmd.ExecuteScalar()
        If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
            ' The MT, WF and user-field corrections run only when the task-level forced sum is not
            ' NULL. SUM over no rows gives NULL, so with no task-forced rows nothing is
            ' subtracted.
            DifferenceToCompensate += ObjResult

            'Correct the difference by the difference in one time costs (selling price in MT for forced rows), if any
            SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (CalculatedSellingPricePerUnitMT)) " &
            "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
            "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
            "Where b.ProgressStatementItBelongs = " & ProgressStatement &
            " AND m.ProgressStatementItBelongs = " & ProgressStatement &
             " AND TakeForcedSellingPrice = 1 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"

            ObjResult = SelectCmd.ExecuteScalar()
            If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
                DifferenceToCompensate -= ObjResult
            End If

            'Correct the difference by the difference in work force costs (selling price in WF for forced rows), if any
            SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (CalculatedSellingPricePerUnitWF)) " &
            "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
            "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
            "Where b.ProgressStatementItBelongs = " & ProgressStatement &
            " AND m.ProgressStatementItBelongs = " & ProgressStatement &
             " AND TakeForcedSellingPrice = 1 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"

            ObjResult = SelectCmd.ExecuteScalar()
            If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
                DifferenceToCompensate -= ObjResult
            End If

            'Correct the difference by the difference in user fields (for database), if any
            Dim VarColumn As ColumnDefiner
            For Each VarColumn In VarColsMinutes.Values
                If VarColumn.IsPartOfSellingPricePerUnit = 1 Or VarColumn.IsPartOfSellingPricePerUnit = 3 Then
                    SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (NumericValues)) " &
                    "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
                    "Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes " &
                    "Where b.ProgressStatementItBelongs = " & ProgressStatement &
                    " AND m.ProgressStatementItBelongs = " & ProgressStatement &
                    " AND TakeForcedSellingPrice = 1 AND d.ColumnID = @ColumnId AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
                    ' Cleared before and after each query, so @ColumnId never stays on the shared
                    ' command for the later queries without parameters.
                    SelectCmd.Parameters.Clear()
                    SelectCmd.Parameters.AddWithValue("@ColumnId", If(VarColumn.ColumnId, ""))

                    ObjResult = SelectCmd.ExecuteScalar()
                    SelectCmd.Parameters.Clear()
                    If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
                        DifferenceToCompensate -= ObjResult
                    End If
                End If

            Next

        End If

        'Now the difference coming from unit forced prices in the detail rows. First for Time and Material
        SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (ForcedSellingPricePerUnitMT*CASE WHEN CurrencyRate IS NULL THEN 1 ELSE CurrencyRate END - CalculatedSellingPricePerUnitMT)) " &
        "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
        "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes " &
        "Left Join Currency c On d.CurrencyOfForcedPriceMT = c.CurrencyID " &
        "Where b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND TakeForcedSellingPrice = 0 AND TakeForcedSellingPriceMT = 1 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"


        ' TakeForcedSellingPrice = 0 keeps rows already counted in the task-level sum out of this
        ' one, so no forced row is counted twice.
        ObjResult = SelectCmd.ExecuteScalar()
        If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
            DifferenceToCompensate += ObjResult
        End If

        'and second for work force 
        SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (ForcedSellingPricePerUnitWF*CASE WHEN CurrencyRate IS NULL THEN 1 ELSE CurrencyRate END - CalculatedSellingPricePerUnitWF)) " &
        "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
        "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
        "Inner Join Workforce w ON d.SetOfFields = w.SetOfFields AND d.TimeKindID = w.TimeKindID " &
        "Left Join Currency c On w.CurrencyWF = c.CurrencyID " &
        "Where b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND TakeForcedSellingPrice = 0 AND TakeForcedSellingPriceWF = 1 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"


        ' The work force currency comes from the Workforce row matched on SetOfFields and
        ' TimeKindID, not from the detail row as for MT.
        ObjResult = SelectCmd.ExecuteScalar()
        If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
            DifferenceToCompensate += ObjResult
        End If


        'Set the value of the global variable for the difference not able to be compensated in minutes
        DiffInducedByForcedMinutes = DifferenceToCompensate
        ' Exactly one global carries the difference, and the other gets 0.
        ' SYS_CompensatedInMinutes carries it when compensation is on, and
        ' SYS_DiffInducedByForcedMinutes otherwise.
        If Me.CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) Then
            'As a function cannot assign values to global variables just print a message and put the number of the amount of compensated money
            WriteGlobalVariable("SYS_DiffInducedByForcedMinutes", EGlobalVarType.TextOrNumber, 0, EGlobalVarAccess.ReadWrite, False, True, False, False)
            WriteGlobalVariable("SYS_CompensatedInMinutes", EGlobalVarType.TextOrNumber, DiffInducedByForcedMinutes, EGlobalVarAccess.ReadWrite, False, True, False, False)
        Else
            WriteGlobalVariable("SYS_DiffInducedByForcedMinutes", EGlobalVarType.TextOrNumber, DiffInducedByForcedMinutes, EGlobalVarAccess.ReadWrite, False, True, False, False)
            WriteGlobalVariable("SYS_CompensatedInMinutes", EGlobalVarType.TextOrNumber, 0, EGlobalVarAccess.ReadWrite, False, True, False, False)
        End If

        'Now the factor. First check if there are any flags forced and build the possitibas that can gom wrong
        'Variables not forced, export values,ZERO etc.
        If DifferenceToCompensate = 0 Then SelectCmd.Dispose() : Return 1


        'Variables forced and 
        For Each VarColumn In VarColsMinutes.Values
            ' A user field of kind 1 or 3 read from DataMinutesExtended or a ListBox stops
            ' compensation. Factor 1 is returned whatever the flag. If the flag was on, it is
            ' switched off and the globals are rewritten as uncompensated.
            If VarColumn.IsPartOfSellingPricePerUnit = 1 Or VarColumn.IsPartOfSellingPricePerUnit = 3 Then
                If VarColumn.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Or VarColumn.FromWhichTable = FromWhichTableEnum.ListBox Then

                    'It's forced. If the user wanted to compensate, show him a message explaning why we cannot !!!!
                    If Me.CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) Then
                        MyMsgBoxForAPI(String.Format(My.Resources.CannotCompensateBecauseOfUserFields, vbCrLf), MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                        Me.CalculationFlags.SetFlag(clCalculationFlags.FL.CompensateInMinutes, False, False)

                        'As a function cannot assign values to global variables just print a message and put the number of the amount of compensated money
                        WriteGlobalVariable("SYS_DiffInducedByForcedMinutes", EGlobalVarType.TextOrNumber, DiffInducedByForcedMinutes, EGlobalVarAccess.ReadWrite, False, True, False, False)
                        WriteGlobalVariable("SYS_CompensatedInMinutes", EGlobalVarType.TextOrNumber, 0, EGlobalVarAccess.ReadWrite, False, True, False, False)

                    End If
                    SelectCmd.Dispose()
                    Return 1
                End If
            End If
        Next



        'the factor
        Dim SumToCompensate As Double = 0
        'What is compensated from variable prices
        SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (CalculatedSellingPricePerUnitMT)) " &
        "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
        "Inner Join DataMinutesMT d ON m.RowID = d.IDInMinutes  " &
        "Where b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND TakeForcedSellingPrice = 0 AND TakeForcedSellingPriceMT = 0 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ' AND ReferenceToInternalArticle = ''"

        ' SumToCompensate leaves out rows forced at task or row level and rows with a
        ' ReferenceToInternalArticle. The factor is therefore spread only over freely calculated
        ' MT and WF rows.
        ObjResult = SelectCmd.ExecuteScalar()
        If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
            SumToCompensate += ObjResult
        End If

        SelectCmd.CommandText = "Select SUM(" & BoQRowQuantity & " * (CalculatedSellingPricePerUnitWF)) " &
        "From BoQ b Inner Join Minutes m On b.BoQLinkedToParent = m.TaskIndex " &
        "Inner Join DataMinutesWF d ON m.RowID = d.IDInMinutes " &
        "Where b.ProgressStatementItBelongs = " & ProgressStatement &
        " AND m.ProgressStatementItBelongs = " & ProgressStatement &
        " AND TakeForcedSellingPrice = 0 AND TakeForcedSellingPriceWF = 0 AND m.Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ' AND ReferenceToInternalArticle = ''"

        ObjResult = SelectCmd.ExecuteScalar()
        If ObjResult IsNot Nothing AndAlso IsDBNull(ObjResult) = False AndAlso IsNumeric(ObjResult) Then
            SumToCompensate += ObjResult
        End If

        'Plus what will be induced
        Dim Factor As Double = 1

        ' With SumToCompensate = 0 nothing can be scaled, so the factor stays 1. A warning appears
        ' only when compensation was requested.
        If SumToCompensate <> 0 Then

            ' With S the calculated selling price of the free rows and D the difference from
            ' forced prices, the factor is (S - D) / S = 1 - D / S. Example: S = 1000 and D = 200
            ' give 0.8, so the free rows drop to 800 and absorb the 200; D = -100 gives 1.1.
            Factor = -(DifferenceToCompensate - SumToCompensate) / SumToCompensate

        Else
            If Me.CalculationFlags.GetFlag(clCalculationFlags.FL.CompensateInMinutes) Then
                MyMsgBoxForAPI(My.Resources.CannotCompensateForcedPricesMinutes, MsgBoxStyle.Exclamation, My.Resources.CannotCompensate, 0)
            End If
        End If

        SelectCmd.Dispose()
        Return Factor


    End Function


    Private Function RoundForWBS(ByVal field As Double, ByVal taskindex As String) As Double
        ' CompensationTask is always rounded to RoundingDecimalsInBoQ, even under proportional
        ' rounding. Every other task follows the proportional setting.
        If Roundings.ProportionalRounding = True And taskindex <> CompensationTask Then

            Return RoundProportional(field, Roundings.ProportionalRoundings)

        Else
            Return RoundNumber(field, Roundings.RoundingDecimalsInBoQ)
        End If
    End Function

    'Get the fields the calculation of which depends on the field calculcated in the coll parameter
    Public Function GetFieldsDependingOnCalcCosts() As SortedList

        ' Builds the row queries if needed. The clone lets callers add or remove keys without
        ' changing the cached list.
        Initialize(False)

        'Get the column info resulting from the sort, if present, that is a clone of the variable in RowQueries to use only one instance

        'of the variable
        Return RowQueriesForAll.FieldsCalculDependent.Clone

    End Function

    'get the fields whose calculation or format depends on the fields calculated in the user defined report
    Public Function GetFieldsDependingOnCalcReports() As SortedList

        Initialize(False)

        Return RowQueriesForReports.FieldsCalculDependent.Clone

    End Function

    Public Function GetFieldsForNomenCalc(ForCoefficients As Boolean) As List(Of String)

        'this function is used to get a sorted list of fields that should be compute after writing lines
        'as some of the coefficients in minutes are only valid for the transaction

        GetFieldsForNomenCalc = New List(Of String)

        Initialize(False)

        ' The result follows the key order of DependencyTree. A field flagged both ForNomen and
        ' ForNomenCoeff appears in either call.
        For Each col As String In DependencyTree.Keys
            Dim dependencyinfo As DependencyInfo = DependencyTree.Item(col)

            If Not ForCoefficients And dependencyinfo.ForNomen Then
                GetFieldsForNomenCalc.Add(col)
            Else
                If ForCoefficients And dependencyinfo.ForNomenCoeff Then
                    GetFieldsForNomenCalc.Add(col)
                End If
            End If
        Next


    End Function


    ''' <summary>
    ''' With AlsoInitialize False, the caller must make sure DependencyTree is already built.
    ''' </summary>
    Private Function GetPredecessorsOfField(ByVal Field As String, Optional ByVal AlsoInitialize As Boolean = True) As List(Of String)

        If AlsoInitialize Then Initialize(False)

        GetPredecessorsOfField = New List(Of String)

        AddPredecessorsOfField(Field, GetPredecessorsOfField)

    End Function

    Private Sub AddPredecessorsOfField(ByVal field As String, ByVal lst As List(Of String))

        ' The start field is listed too. The Contains check at entry ends recursion on cycles and
        ' on fields reached twice. Every field reached must be a key of DependencyTree, since the
        ' indexer throws for a missing key.
        If lst.Contains(field) Then Exit Sub

        lst.Add(field)

        For Each fld As String In DependencyTree(field).Predecessors
            If Not lst.Contains(fld) Then AddPredecessorsOfField(fld, lst)
        Next

        'Add also any non-level dependency
        If DependencyTree(field).SpecialPredecessor <> "" Then
            Dim NonLevelPredecessor As String = DependencyTree(field).SpecialPredecessor
            If Not lst.Contains(NonLevelPredecessor) Then AddPredecessorsOfField(NonLevelPredecessor, lst)
        End If

    End Sub

    Private Function GetSuccessorsOfField(ByVal Field As String, ByVal OnlyCostFields As Boolean) As List(Of String)

        GetSuccessorsOfField = New List(Of String)

        Initialize(False)

        AddSuccessorsOfField(Field, OnlyCostFields, GetSuccessorsOfField)

    End Function

    Private Sub AddSuccessorsOfField(ByVal field As String, ByVal OnlyCostFields As Boolean, ByVal lst As List(Of String))

        If lst.Contains(field) Then Exit Sub

        lst.Add(field)

        For Each fld As String In DependencyTree(field).Successors
            ' With OnlyCostFields, selling successors are skipped, along with anything reachable
            ' only through them. Special successors below are followed without this filter.
            If OnlyCostFields AndAlso DependencyTree(fld).calc = DependencyInfo.calculation.Selling Then Continue For
            If Not lst.Contains(fld) Then AddSuccessorsOfField(fld, OnlyCostFields, lst)
        Next

        'Add also any non-level dependency
        For Each NonLevelSuccessor As String In DependencyTree(field).SpecialSuccessors
            If Not lst.Contains(NonLevelSuccessor) Then AddSuccessorsOfField(NonLevelSuccessor, OnlyCostFields, lst)
        Next

    End Sub

    'get the fields whose calculation depends on the fields calculated for the selling prices
    Public Function GetFieldsDependingOnCalcSellingPrices() As SortedList

        Initialize(False)

        ' Returns Nothing when the selling row queries were never built, so callers must check for
        ' it.
        If RowQueriesForSellingPrices Is Nothing Then Return Nothing
        Return RowQueriesForSellingPrices.FieldsCalculDependent.Clone

    End Function


#End Region

#Region "Read functions"

    'ReadFunctions get data about the current or a progress statement from the data base

    'Finds if the boq lines should be computed by checking a flag in the top of the boq table in the current estimate
    Private Function GetMustComputeBOQFlag() As Integer

        ' MustRecalcAllBoQRows overrides the stored flags, and a missing row with this BoqHexIndex
        ' also leads to a full recompute.
        If MustRecalcAllBoQRows Then Return BOQFlagsForComputation.Data

        Dim Reader As SQLiteDataReader = GetReader("SELECT BOQDataIsWrong, BOQSellingDataIsWrong FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BoqHexIndex = '001000000000000000000000'")
        If Not Reader.HasRows Then Reader.Close() : Return BOQFlagsForComputation.Data

        Reader.Read()
        ' When both flags are set, Data takes precedence over SellingData.
        If Reader.GetBoolean(Reader.GetOrdinal("BOQDataIsWrong")) Then

            Reader.Close()
            Return BOQFlagsForComputation.Data

        ElseIf Reader.GetBoolean(Reader.GetOrdinal("BOQSellingDataIsWrong")) Then

            Reader.Close()
            Return BOQFlagsForComputation.SellingData

        Else

            Reader.Close()
            Return BOQFlagsForComputation.None

        End If

    End Function

    'Reads the mismatch flags of task to decide if this tasks must be calculated or not
    Private Function GetMustComputeTaskFlag(TaskIndex As String) As Integer

        'Read the mismatch flags of task to decide if this tasks must be calculated or not

        Dim Reader As SQLiteDataReader = GetReader(String.Format("SELECT DataIsWrong, SellingDataIsWrong FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '{0}' AND LineNumber = 0", Replace(TaskIndex, "'", "''")))
        If Reader.HasRows Then
            Reader.Read()
            ' Recompute-all and Gantt refresh force Data before the row's own flags are read.
            ' MustRecalcAllDetailRowsSelling is checked last, so it never downgrades a row flagged
            ' DataIsWrong.
            If MustRecalcAllDetailRows = True Or MustReFreshGantt = True Then
                GetMustComputeTaskFlag = MinutesFlagsForComputation.Data
            ElseIf Reader.GetBoolean(Reader.GetOrdinal("DataIsWrong")) Then
                GetMustComputeTaskFlag = MinutesFlagsForComputation.Data
            ElseIf Reader.GetBoolean(Reader.GetOrdinal("SellingDataIsWrong")) Then
                GetMustComputeTaskFlag = MinutesFlagsForComputation.SellingData
            ElseIf MustRecalcAllDetailRowsSelling = True Then
                GetMustComputeTaskFlag = MinutesFlagsForComputation.SellingData
            Else
                GetMustComputeTaskFlag = MinutesFlagsForComputation.None
            End If
        Else
            ' A task without a top line throws 30096 when the BoQ still has rows under its
            ' significant part, and 30089 otherwise. The value assigned before each Throw is never
            ' returned.
            Reader.Close()
            If GetCount(String.Format("FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex LIKE '{0}%'", GetSignificantPart(TaskIndex))) > 0 Then
                GetMustComputeTaskFlag = MinutesFlagsForComputation.None
                Throw New QDAPIException(30096)
            Else
                GetMustComputeTaskFlag = MinutesFlagsForComputation.None
                Throw New QDAPIException(30089)
            End If
        End If
        Reader.Close()

    End Function

    Public Function BranchContainsGroups(ByVal HexID As String) As Boolean


        Dim ResultOfCount As Object = Nothing

        ' An empty HexID counts group headers across all tasks; otherwise only in tasks whose
        ' index starts with the significant part. LineNumber > 0 leaves task top lines out.
        If HexID = "" Then
            ResultOfCount = GetCount("FROM Minutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND IsGroupHeader > 0")
        Else
            ResultOfCount = GetCount(String.Format("FROM Minutes WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex LIKE '{0}%' AND LineNumber > 0 AND IsGroupHeader > 0", GetSignificantPart(HexID)))
        End If

        If CInt(ResultOfCount) = 0 Then Return False Else Return True

    End Function

#End Region

#Region "Columns collapse/expand functions"


#End Region

#Region "Calculation functions"

    ''' <summary>
    ''' Returns False without calculating when there is no customer BoQ workbook; otherwise returns
    ''' the result of AdaptHasReferenceInBoQFields.
    ''' </summary>
    Public Overloads Function CalculateBoQ() As Boolean
        Dim WB As SpreadsheetGear.IWorkbookSet = GetCustomerBoQs(False, -1)
        If WB Is Nothing Then Return False
        WB.BeginUpdate()
        Try
            RaiseEvent Progress(ProgressEvents.ComputeCustomerBoQ, "")

            ClearLookupTables()
            ' DoTheBoQCalculation is True only while the workbook calculates. The Finally resets
            ' it and pairs EndUpdate with BeginUpdate even when the calculation throws.
            DoTheBoQCalculation = True
            ' The group caches start empty for each calculation.
            CollapsedGroupInfo.Clear()
            GroupInfoForTasksRead.Clear()
            AllowedColumnIdsForCollapsedGroupInfo.Clear()
            WB.Calculate()
            ClearUnusedNamesInOverhead()
            CalculateBoQ = AdaptHasReferenceInBoQFields()

            ' Cleared only when the calculation finished without an exception.
            MustReFreshCustomerBoQ = False

        Finally
            DoTheBoQCalculation = False
            WB.EndUpdate()
        End Try

    End Function

#End Region

End Class
End Namespace

' Keeps dirty flags on rows of the Minutes table in the estimate's SQLite database, and
' recalculates the embedded workbooks held in those rows. Changed fields become flags
' (DataIsWrong, SellingDataIsWrong, EmbeddedExcelNeedsCalc), filtered by progress statement and
' task index. The VarsUsage table lists the defined names each row's workbook uses, so later
' checks can join it against changed columns or current global variable values. When a workbook
' blob is replaced, its names are read again to rebuild VarsUsage before recalculation. The
' recalculation functions select rows and hand each one to CalculateEmbeddedWorkbook, returning
' True if any call returned True.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Presentation
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Data.Common
Imports LorsaTro.Data
Imports System.Data.SqlClient
Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Turns a list of changed field ids into dirty flags on Minutes rows. A cost change also marks
    ''' selling data wrong. Separately, any row whose workbook reads one of the changed columns as
    ''' an IN_ input is flagged for workbook recalculation.
    ''' </summary>
    Private Sub CheckMinutesNeedsCalc(taskindex As String, fieldsChanged As List(Of String), SetForAllChilds As Boolean)
        ' A change to KeyInGantt also counts as a change to TaskInGantt. The caller's list is
        ' changed in place, so the added entry is also checked in the loop below and appears in
        ' the final IN list.
        If fieldsChanged.Contains("KeyInGantt") Then
            fieldsChanged.Add("TaskInGantt")
        End If
        ' RowQueriesForCosts and RowQueriesForSellingPrices are read just below, so initialization
        ' must happen first.
        Me.Initialize(False)
        Dim CostChanged As Boolean = False
        Dim SellChanged As Boolean = False
        Dim SetPlanner As Boolean = False
        For Each field As String In fieldsChanged
            If RowQueriesForCosts IsNot Nothing Then
                ' A field counts if the calculation needs it or if it appears as a special
                ' reference. One match is enough to set the flag, and later fields cannot clear
                ' it.
                If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(field) OrElse RowQueriesForCosts.SpecialRefs.ContainsKey(field) Then
                    CostChanged = True
                End If
            End If
            If RowQueriesForSellingPrices IsNot Nothing Then
                If RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(field) OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey(field) Then
                    SellChanged = True
                End If
            End If
        Next
        ' In the WBS Gantt modes, a key change forces a cost recalculation and planner flags, but
        ' only when some sets have time-frame curves that follow the planner.
        If fieldsChanged.Contains("KeyInGantt") Then
            Select Case Me.GanttFeature
                Case EGantt.WBS, EGantt.WBSAndMinutes
                    If SetsWithTimeFrameCurvesFollowingPlanner.Count > 0 Then
                        CostChanged = True
                        SetPlanner = True
                    End If
            End Select
        End If
        Dim cmd As New SQLite.SQLiteCommand("", Me.EstimateConnection)
        ' The same filter is reused by both flag updates, by SetPlannerDataIsWrongFlags and by the
        ' VarsUsage query. With an empty taskindex, every row of the current progress statement
        ' matches.
        Dim Conditions As String = "ProgressStatementItBelongs = " & Me.ProgressStatement
        If taskindex <> "" Then
            If SetForAllChilds Then
                ' LIKE with a trailing % matches the task and everything below it. For example, a
                ' significant part of 001002 matches both 001002 and 001002003.
                Conditions &= " And TaskIndex Like '" & CommonFunctions.GetSignificantPart(taskindex).Replace("'", "''") & "%'"
            Else
                Conditions &= " And TaskIndex = '" & taskindex.Replace("'", "''") & "'"
            End If
        End If
        ' The cost branch already sets SellingDataIsWrong, so ElseIf avoids a second update. Rows
        ' without a workbook get EmbeddedExcelNeedsCalc reset to 0 rather than left unchanged.
        If CostChanged Then
            cmd.CommandText = "Update Minutes Set DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END Where " & Conditions
            cmd.ExecuteNonQuery()
        ElseIf SellChanged Then
            cmd.CommandText = "Update Minutes Set SellingDataIsWrong = 1 Where " & Conditions
            cmd.ExecuteNonQuery()
        End If

        If SetPlanner Then
            Me.SetPlannerDataIsWrongFlags(Conditions, True)
        End If

        Dim FieldsPart As String = ""
        For Each field As String In fieldsChanged
            ' Each field id is quoted for the IN list, with embedded quotes doubled. For example,
            ' Qty and Price become 'Qty','Price' after the trailing comma is trimmed.
            FieldsPart &= "'" & field.Replace("'", "''") & "',"
        Next
        FieldsPart = FieldsPart.TrimEnd(","c)
        ' Type 1 is the marker EmbeddedWorkbookAdapted writes for IN_ names. Only workbooks that
        ' read one of the changed columns as input are flagged, whatever the cost and selling
        ' results above.
        cmd.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID IN (Select DISTINCT m.RowID from Minutes m INNER JOIN VarsUsage v ON v.IDInMinutes = m.RowID Where " & Conditions & " AND Type = 1 AND ColumnID IN (" & FieldsPart & "))"
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Decides whether a column may feed an embedded workbook. Reason 1 means the column depends on
    ''' the selling-price calculation, 2 means AllowedDef is 4, and 3 means one of the combined
    ''' kind/name columns. A refusal caused by a predecessor leaves Reason at whatever value the
    ''' caller passed in.
    ''' </summary>
    Public Function FieldAllowedAsInputForEmbedded(coldef As ColumnDefiner, Optional ByRef Reason As Integer = 0) As Boolean
        Me.Initialize(False)

        Dim FieldId As String = coldef.ColumnId
        If Me.RowQueriesForSellingPrices IsNot Nothing AndAlso Me.RowQueriesForSellingPrices.FieldsCalculDependent.Contains(FieldId) Then
            Reason = 1
            Return False
        End If
        If coldef.AllowedDef = 4 Then
            Reason = 2
            Return False
        End If
        Select Case coldef.HardColumnName
            Case "KindAndNameMT", "KindAndNameWF", "NameAndKindMT", "NameAndKindWF", "FullNameMT", "FullNameWF"
                Reason = 3
                Return False
        End Select
        ' The column is also refused when any field returned by GetPredecessorsOfField depends on
        ' the selling-price calculation. The first such predecessor ends the check.
        Dim Predecessors As List(Of String) = Me.GetPredecessorsOfField(FieldId, True)
        For Each predececessor As String In Predecessors
            If Me.RowQueriesForSellingPrices IsNot Nothing AndAlso Me.RowQueriesForSellingPrices.FieldsCalculDependent.Contains(predececessor) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Flags the line-0 row of the given task, but only when that row holds a workbook. It returns
    ''' True even when no row was updated.
    ''' </summary>
    Private Function CheckAndSetMinutesWorkbookNeedsCalc(taskindex As String, fields As Dictionary(Of String, Object)) As Boolean
        Dim cmd As New SQLite.SQLiteCommand("Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex = '" & taskindex.Replace("'", "''") & "' AND LineNumber = 0 AND NOT EmbeddedExcel IS NULL", Me.EstimateConnection)
        cmd.ExecuteNonQuery()
        Return True
    End Function

#Region "Gérer la mise à jour de colonnes qui sont présentes lorsque l'on récupère les libellés. En particulier, suivant les cas, l'une ou l'autre des colonnes libellés en références dans un classeur embarqué"
    Private Function EmbeddedWorkbookCheckInputChanged(RowID As Long, taskindex As String, linenumber As Integer, fields As Dictionary(Of String, Object)) As Boolean

        ' SQLite SUBSTR is 1-based, so starting at position 4 removes the three-character IN_
        ' prefix. For example, IN_Qty yields Qty.
        Dim query As String = "Select SUBSTR(VarName,4) as VarName from VarsUsage Where IDInMinutes = " & RowID & " AND VarName LIKE 'IN_%'"
        Dim da As New SQLite.SQLiteDataAdapter(query, Me.EstimateConnection)
        Dim DT As New DataTable
        da.Fill(DT)
        da.Dispose()
        ' Done ends both loops at the first IN_ variable that has a predecessor among the changed
        ' field keys.
        Dim Done As Boolean = False
        For Each dbr As DataRow In DT.Rows
            Dim coldefID As String = dbr.Item(0).ToString
            Dim tmp As List(Of String) = Me.GetPredecessorsOfField(coldefID, True)
            For Each field As String In tmp
                If fields.ContainsKey(field) Then
                    Done = True
                    Exit For
                End If
            Next
            If Done Then Exit For
        Next
        ' Only this one row is flagged. The return value tells the caller whether a flag was set.
        If Done Then
            query = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID = " & RowID
            Dim cmd As New SQLite.SQLiteCommand(query, Me.EstimateConnection)
            cmd.ExecuteNonQuery()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rebuilds this row's VarsUsage entries from the defined names in its workbook, then
    ''' recalculates it. A Nothing blob removes every usage for the row and returns without
    ''' recalculating.
    ''' </summary>
    Private Sub EmbeddedWorkbookAdapted(RowID As Long, taskindex As String, linenumber As Integer, Excelblob As Byte())
        Dim cmd As New SQLite.SQLiteCommand("", Me.EstimateConnection)
        If Excelblob Is Nothing Then
            cmd.CommandText = "DELETE From VarsUsage Where IDInMinutes = " & RowID
            cmd.ExecuteNonQuery()
            Exit Sub
        End If
        ' MyNames is a temporary staging table. It is dropped first so that names from an earlier
        ' call do not leak into this one.
        cmd.CommandText = "DROP TABLE IF EXISTS MyNames"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "CREATE TEMP TABLE MyNames (VarName Nchar(80) DEFAULT '' NOT NULL, ColumnID nvarchar(80) DEFAULT '' NOT NULL, WbookID nvarchar(80) DEFAULT '' NOT NULL, Type integer DEFAULT '' NOT NULL )"
        cmd.ExecuteNonQuery()
        Dim names As SpreadsheetGear.INames = SpreadsheetGear.Factory.GetWorkbookSet().Workbooks.OpenFromMemory(Excelblob).Names
        Dim xOverheadAlreadyDone As Boolean = False
        For Each name As SpreadsheetGear.IName In names
            Dim namename As String = name.Name
            ' Global-family names are stored by name only, with empty ColumnID and WbookID.
            If namename.StartsWith("GLV_") OrElse namename.StartsWith("PMP_") OrElse namename.StartsWith("MGT_") OrElse namename.StartsWith("SYS_") Then
                cmd.CommandText = "INSERT INTO MyNames (VarName) Values('" & namename.Replace("'", "''") & "')"
                cmd.ExecuteNonQuery()
            ElseIf namename.StartsWith("IN_") Then
                Dim var As String = namename.Substring(3)
                Dim wbookid As String = ""
                ' On line-0 rows, the text after the prefix is column.workbookId. For example,
                ' IN_Qty.W1 gives ColumnID Qty and WbookID W1. A name without a dot raises
                ' IndexOutOfRangeException at tmp(1).
                If linenumber = 0 Then
                    Dim tmp() As String = var.Split("."c)
                    var = tmp(0)
                    wbookid = tmp(1)
                End If
                ' The full name, prefix included, is kept as VarName. Type 1 marks inputs, which
                ' the joins in CheckMinutesNeedsCalc and the IN_ filter in
                ' EmbeddedWorkbookCheckInputChanged depend on.
                cmd.CommandText = "INSERT INTO MyNames (VarName, ColumnID, WbookID, Type) Values('" & namename.Replace("'", "''") & "', '" & var.Replace("'", "''") & "', '" & wbookid.Replace("'", "''") & "', 1)"
                cmd.ExecuteNonQuery()
            ElseIf namename.StartsWith("RET_") Then
                Dim var As String = namename.Substring(4)
                Dim wbookid As String = ""
                If linenumber = 0 Then
                    Dim tmp() As String = var.Split("."c)
                    var = tmp(0)
                    wbookid = tmp(1)
                End If
                ' Type 2 marks RET_ return values, stored the same way as inputs.
                cmd.CommandText = "INSERT INTO MyNames (VarName, ColumnID, WbookID, Type) Values('" & namename.Replace("'", "''") & "', '" & var.Replace("'", "''") & "', '" & wbookid.Replace("'", "''") & "', 2)"
                cmd.ExecuteNonQuery()
            ElseIf namename.StartsWith("OVH_") Then
                ' Any number of OVH_ names collapse into a single OVH_Overhead entry.
                If Not xOverheadAlreadyDone Then
                    cmd.CommandText = "INSERT INTO MyNames (VarName) Values('OVH_Overhead')"
                    cmd.ExecuteNonQuery()
                    xOverheadAlreadyDone = True
                End If
            End If
        Next
        ' Usages no longer present in the workbook are deleted first. The insert below then adds
        ' new names, and existing rows are left as they are.
        cmd.CommandText = "DELETE from VarsUsage Where IDInMinutes = " & RowID & " AND VarName NOT IN (Select VarName from Mynames)"
        cmd.ExecuteNonQuery()

        ' With OR IGNORE, a row rejected by a table constraint is skipped instead of making the
        ' whole statement fail.
        cmd.CommandText = "INSERT OR IGNORE into VarsUsage (IDInMinutes, VarName, ColumnID, WbookID, Type) Select " & RowID & ", VarName, ColumnID, WbookID, Type From MyNames"
        cmd.ExecuteNonQuery()
        ' et à recalculer
        Me.CalculateEmbeddedWorkbook(taskindex, linenumber, False, Nothing)
    End Sub
#End Region

#Region "Gérer le recalcul des workbooks embarqués"


    ''' <summary>
    ''' The query passed in must return TaskIndex and LineNumber columns. Every row is calculated
    ''' with no early exit, and the result is True if at least one calculation returned True.
    ''' </summary>
    Private Function CalculateEmbeddedWorkbooks(query As String, WithResetOfCalcFlag As Boolean, Optional ByRef Changesdone As EmbeddedChanges = Nothing) As Boolean
        Dim done As Boolean = False
        Dim da As New SQLite.SQLiteDataAdapter(query, Me.EstimateConnection)
        Dim DT As New DataTable
        da.Fill(DT)
        For Each Row As DataRow In DT.Rows
            If Me.CalculateEmbeddedWorkbook(CType(Row.Item("TaskIndex"), String), CType(Row.Item("LineNumber"), Integer), WithResetOfCalcFlag, Changesdone) Then done = True
        Next
        Return done
    End Function

    ''' <summary>
    ''' Works only on line-0 rows. When forced, every row that holds a workbook is calculated;
    ''' otherwise only rows whose EmbeddedExcelNeedsCalc equals 1.
    ''' </summary>
    Private Function CalculateMinuteWorkbooks(Taskindex As String, forced As Boolean, WithResetOfCalcFlag As Boolean, Optional ByRef Changesdone As EmbeddedChanges = Nothing) As Boolean
        Dim done As Boolean
        Dim xQuery As String = ""
        If forced Then
            xQuery = "Select TaskIndex From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber = 0 AND NOT EmbeddedExcel IS NULL"
        Else
            xQuery = "Select TaskIndex From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber = 0 AND EmbeddedExcelNeedsCalc = 1"
        End If
        ' An empty Taskindex leaves the selection open to all tasks of the current progress
        ' statement.
        If Taskindex <> "" Then
            xQuery &= " AND Taskindex = '" & Taskindex.Replace("'", "''") & "'"
        End If
        Dim da As New SQLite.SQLiteDataAdapter(xQuery, Me.EstimateConnection)
        Dim DT As New DataTable
        da.Fill(DT)
        da.Dispose()
        done = False
        For Each Row As DataRow In DT.Rows
            If Me.CalculateEmbeddedWorkbook(CStr(Row.Item(0)), 0, WithResetOfCalcFlag, Changesdone) Then done = True
        Next

        ' Ensuite, il faut balayer les minutes "HIT" dont le classeur embarqué n'était pas à recalculer, mais qui utilise des variables globales impactées par l'item que l'on vient de traiter
        ' et qui permettent d'optimiser le recalcul en évitant de recalculer des classeur alors que cela est inutile
        If Not forced Then
            ' LEFT JOIN lets a variable with no matching GlobalVars row come back with a null
            ' type, which counts as stale. AND binds tighter than OR, so type 1 compares
            ' DoubleValue and type 0 compares StringValue.
            Dim MinutesQuery As String = "Select Distinct TaskIndex From VarsUsage u" &
                " LEFT JOIN GlobalVars g ON g.VarName = u.VarName AND g.ProgressStatementItBelongs = " & Me.ProgressStatement &
                " INNER JOIN Minutes m ON m.RowID = u.IDINMinutes" &
                " WHERE m.ProgressStatementItBelongs = " & Me.ProgressStatement & " AND Linenumber = 0" &
                " AND (u.varname like 'GLV_%' OR u.varname like 'PMP_%' OR u.varname like 'MGT_%' OR u.varname like 'SYS_%') " &
                " AND (g.Type = 1 AND g.DoubleValue <> u.DoubleValue OR g.type = 0 AND g.StringValue <> u.StringValue OR g.type is null)"

            ' Ensuite, il faut balayer les minutes non forcées qui utilisent des variables de retour en provenance du classeur embarqué paramétrant la minute présente
            Dim RETMinutesQuery As String = "Select Distinct TaskIndex From VarsUsage u" &
                " INNER JOIN Minutes m ON m.RowID = u.IDINMinutes" &
                " WHERE m.ProgressStatementItBelongs = " & Me.ProgressStatement & " AND Linenumber = 0 AND u.VarName LIKE 'RET_%'"

            ' Without a task, both queries are limited to task indexes beginning with 001.
            If Taskindex <> "" Then
                MinutesQuery &= " AND TaskIndex = '" & Taskindex.Replace("'", "''") & "'"
                RETMinutesQuery &= " AND TaskIndex = '" & Taskindex.Replace("'", "''") & "'"
            Else
                MinutesQuery &= " AND TaskIndex Like '001%'"
                RETMinutesQuery &= " AND TaskIndex Like '001%'"
            End If

            ' INTERSECT keeps only tasks that both use a stale global and expose RET_ values. For
            ' example, a task whose GLV_Rate changed but which has no RET_ names is not picked up
            ' here.
            xQuery = MinutesQuery & " INTERSECT " & RETMinutesQuery
            da = New SQLite.SQLiteDataAdapter(xQuery, Me.EstimateConnection)
            DT = New DataTable
            da.Fill(DT)
            da.Dispose()
            ' This list does not exclude tasks already calculated in the first loop, so a task can
            ' be calculated twice in one call.
            For Each Row As DataRow In DT.Rows
                If Me.CalculateEmbeddedWorkbook(CStr(Row.Item(0)), 0, WithResetOfCalcFlag, Changesdone) Then done = True
            Next

        End If

        Return done
    End Function

#End Region


End Class

End Namespace

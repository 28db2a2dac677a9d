Imports System.Diagnostics.Eventing
Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DocumentFormat.OpenXml.Bibliography
Imports DocumentFormat.OpenXml.EMMA
Imports EidClass
Imports GemBox.Spreadsheet
Imports KS
Imports Newtonsoft.Json
Imports LorsaTro.Common
Imports LorsaTro.Common.Security.Cryptography
Imports LorsaTro.Data
Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports Stimulsoft.Base
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Export
Imports Stimulsoft.Report.StiOptions.Export
Imports System.Data.SQLite

Imports System.Runtime.CompilerServices
Namespace QDAPI
Partial Public Class Estimate : Implements IDisposable

    Friend Function GetDataFromWBS1(Guid As String, ColumnRef As Integer) As Object
        Try
            'This functions copies one cell from the WBS to the current cell.
            'the first parameter is the guid reference to the WBS, the second
            'Colummnref is the referenceNumber of the column on the screen.

            Dim CMD As New SQLiteCommand("", EstimateConnection)
            ' IF NOT EXISTS makes this a no-op after the first call.
            CMD.CommandText = "CREATE INDEX IF NOT EXISTS KeyOnBoQGuid ON BoQ (ProgressStatementItBelongs, BOQGuid, BoQPosOnScreen)"
            CMD.ExecuteNonQuery()
            stopWatch = Stopwatch.StartNew()
            CMD.CommandText = "Select BoQPosOnScreen From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQGuid = @Guid"
            CMD.Parameters.AddWithValue("@Guid", Guid)
            Dim P = CMD.ExecuteScalar
            CMD.Dispose()
            ' A Guid absent from this progress statement returns Nothing.
            If P Is Nothing OrElse IsDBNull(P) Then Return Nothing
            ' The WBS sheet row is BoQPosOnScreen + 1; position 4 reads sheet row 5.
            Dim i As Integer = CInt(P) + 1
            If UsedWBSGuidReferencesFromBoQ Is Nothing Then UsedWBSGuidReferencesFromBoQ = New List(Of String)
            ' Each Guid is recorded once.
            If UsedWBSGuidReferencesFromBoQ.Contains(Guid) = False Then UsedWBSGuidReferencesFromBoQ.Add(Guid)
            Dim WBSSheet As IWorksheet = GetWBSWorkbook.Worksheets(0)
            Dim WBSHiddenInfoSheet As IWorksheet = GetWBSWorkbook.Worksheets(1)
            ' Column 226 holds a one-based row of the hidden info sheet, hence the - 1.
            Dim JSonRow As Integer = WBSSheet.Cells(i, 226).value - 1
            ' A 0 in column 221 switches to the row in column 228, but only for ColumnRef above 1.
            If WBSSheet.Cells(i, 221).value = 0 AndAlso ColumnRef > 1 Then
                'Then we have split tasks and we must take the information from that parts rather than from the head part
                JSonRow = WBSSheet.Cells(i, 228).Value - 1
            End If
            ' The map from column ID in row 1 of the hidden sheet to column index covers the first
            ' 256 columns. It is built once and kept for later calls. IDs must be unique: Add
            ' throws on a repeat, and the call then returns Nothing.
            If ColumnRefs Is Nothing Then
                ColumnRefs = New Dictionary(Of Integer, Integer)
                For j As Integer = 0 To 255
                    If IsNumeric(WBSHiddenInfoSheet.Cells(1, j).Value) Then
                        Dim ColIDToCheck As Integer = CInt(WBSHiddenInfoSheet.Cells(1, j).Value)
                        ColumnRefs.Add(ColIDToCheck, j)
                    End If
                Next

            End If
            If ColumnRefs.ContainsKey(ColumnRef) Then
                Dim j As Integer = ColumnRefs(ColumnRef)
                Return WBSHiddenInfoSheet.Cells(JSonRow, j).value
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Friend Function GetDataFromWBSExtended1(ReferenceColumnID As String, ReferenceValue As String, ColumnIDToSum As String,
                                           Optional TakeTreeQuantitities As Boolean = True, Optional TakeOptions As Boolean = False) As Object
        'This function is used by formulas contained in the default WBS file. Therefore, its returned value
        'overwrite what is coming from the WBS table.
        'This function searches for Referencevalue in the minutes Table based on the column in Referencevalue
        'and gets the contents of the fiels identified by Columnidxtosum.
        'All values foind are summed. Hence, the first parameter identifies a unique line in the BOQ, while
        'the second one is a cumulative value of multiple lines

        'Values needed to compute the progression (PerQuantity etc. are recorded in the user TaskInfo table.
        'Therefore, we must query that table for WBS related values.
        Try
            'The next block creates the WBSSheet reference if not yet done in this call of "GetData...")
            Dim WBSSheet As IWorksheet = GetWBSWorkbook.Worksheets(0)
            Dim WBSHiddenInfoSheet As IWorksheet = GetWBSWorkbook.Worksheets(1)
            If ColumnRefs Is Nothing Then
                ColumnRefs = New Dictionary(Of Integer, Integer)
                For i As Integer = 0 To 255
                    If IsNumeric(WBSHiddenInfoSheet.Cells(1, i).Value) Then
                        Dim ColIDToCheck As Integer = CInt(WBSHiddenInfoSheet.Cells(1, i).Value)
                        ColumnRefs.Add(ColIDToCheck, i)
                    End If
                Next
            End If
            ' A non-numeric or unknown column ID returns Nothing, not 0.
            If Not IsNumeric(ReferenceColumnID) OrElse Not ColumnRefs.ContainsKey(CInt(ReferenceColumnID)) Then Return Nothing
            If Not IsNumeric(ColumnIDToSum) OrElse Not ColumnRefs.ContainsKey(CInt(ColumnIDToSum)) Then Return Nothing
            Dim CMD As New SQLiteCommand("", EstimateConnection)
            ' This cache is filled once from minute rows with BoQPosOnScreen >= 0, keyed by hidden
            ' sheet row. Both dictionaries share the keys. Two tasks mapped to one row make Add
            ' throw, and the call returns Nothing.
            If RowsWithInternalQuantity Is Nothing Then
                Dim NewRowsWithInternalQuantity As New Dictionary(Of Integer, Double)
                Dim NewRowsWithInternalQuantityOptions As New Dictionary(Of Integer, Double)
                CMD.CommandText = "Select BoQPosOnScreen, BOQInternalQuantity, BOQInternalQuantityWithOptions From BoQ Where ProgressStatementItBelongs = " &
                                   ProgressStatement & " AND BoQIsAMinute = 1"
                Dim adap As New SQLiteDataAdapter(CMD)
                Dim T As New DataTable
                adap.Fill(T)
                For Each R As DataRow In T.Rows
                    Dim BoQRow As Integer = CInt(R(0))
                    If BoQRow >= 0 Then
                        BoQRow += 1
                        Dim WBSRow As Integer = WBSSheet.Cells(BoQRow, 226).value - 1
                        NewRowsWithInternalQuantity.Add(WBSRow, R(1))
                        NewRowsWithInternalQuantityOptions.Add(WBSRow, R(2))
                    End If
                Next
                RowsWithInternalQuantity = NewRowsWithInternalQuantity
                RowsWithInternalQuantityOptions = NewRowsWithInternalQuantityOptions
            End If
            Dim ReturnValue As Double = 0  'Summationsvariable für Returnwert
            'Now identify the column to be summed
            Dim ColumnToSum As Integer = ColumnRefs(CInt(ColumnIDToSum))

            Dim ColToCheck As Integer = ColumnRefs(CInt(ReferenceColumnID))
            Dim VarColMinutes As Integer = 0
            ' Only "User" columns take a match mode, from the ListBox of the VarColsMinutes entry
            ' named in row 7. All other columns use exact match.
            If WBSHiddenInfoSheet.Cells(0, ColToCheck).Text = "User" Then
                Dim QueryID As String = WBSHiddenInfoSheet.Cells(7, ColToCheck).Text
                If VarColsMinutes.ContainsKey(QueryID) Then VarColMinutes = VarColsMinutes(QueryID).ListBox
            End If
            For Each k As Integer In RowsWithInternalQuantity.Keys
                ' VarColMinutes sets the match mode. Below 3 the cell must equal ReferenceValue.
                ' At 3 it must start with the value and a space, so "A1" matches "A1 Concrete".
                ' Above 3 it must contain the value in brackets, "[A1]". An empty ReferenceValue
                ' also matches empty cells in every mode.
                If (VarColMinutes < 3 AndAlso WBSHiddenInfoSheet.Cells(k, ColToCheck).Text = ReferenceValue) OrElse
                   (VarColMinutes = 3 AndAlso WBSHiddenInfoSheet.Cells(k, ColToCheck).Text.StartsWith(ReferenceValue & " ")) OrElse
                   (VarColMinutes > 3 AndAlso WBSHiddenInfoSheet.Cells(k, ColToCheck).Text.Contains("[" & ReferenceValue & "]")) OrElse
                    (ReferenceValue = "" AndAlso WBSHiddenInfoSheet.Cells(k, ColToCheck).Text = "") Then
                    ' Non-numeric cells are skipped; when nothing matches the result is 0.
                    If IsNumeric(WBSHiddenInfoSheet.Cells(k, ColumnToSum).Value) Then
                        If TakeTreeQuantitities Then
                            If TakeOptions = True Then
                                ' With options only the option share counts. Example: cell 5,
                                ' internal quantity 10, quantity with options 14 gives 5 * (14 -
                                ' 10) = 20; without TakeOptions the same row adds 5 * 10 = 50.
                                ReturnValue += WBSHiddenInfoSheet.Cells(k, ColumnToSum).Value * (RowsWithInternalQuantityOptions(k) - RowsWithInternalQuantity(k))
                            Else
                                ReturnValue += WBSHiddenInfoSheet.Cells(k, ColumnToSum).Value * RowsWithInternalQuantity(k)
                            End If
                        Else
                            ' Without tree quantities each matching cell is added once,
                            ' unweighted.
                            ReturnValue += WBSHiddenInfoSheet.Cells(k, ColumnToSum).Value
                        End If
                    End If
                End If
            Next
            Return ReturnValue
        Catch ex As Exception
        End Try
        Return Nothing
    End Function


    Friend Function GetDataFromOverhead1(NameOfCell As String) As Object
        'This functions copies one cell range from the HiddenWBS sheet to the current cell.
        'The functions returns the value, not the formula
        Try
            Dim CopyRange As SpreadsheetGear.IName = GetOverheadWorkbook.Names(NameOfCell)
            If CopyRange IsNot Nothing AndAlso CopyRange.RefersToRange IsNot Nothing Then
                ' Each name is recorded once, and only when it refers to a range.
                If UsedOverheadWBSNames Is Nothing Then UsedOverheadWBSNames = New List(Of String)
                If UsedOverheadWBSNames.Contains(NameOfCell) = False Then UsedOverheadWBSNames.Add(NameOfCell)
                Return CopyRange.RefersToRange.Value
            Else
                Return Nothing
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Public Function ParseFormulaFromBoQ(CellInBOQ As IRange) As List(Of FormulaInfo)
        'This function recomputes the formula and its inputparameters from
        'a specifyied cell.
        LastFormulaInfo = New List(Of FormulaInfo)
        ' The flag is reset in Finally, so a failed evaluation still leaves it False; the error
        ' itself reaches the caller.
        EvaluateFormulaOnly = True

        Try
            Dim z As Object
            ' Only formulas containing getdata, in any letter case, are evaluated. Substring(1)
            ' drops the leading "=", and other cells return an empty list.
            If CellInBOQ.Formula.ToLower.Contains("getdata") Then
                z = CellInBOQ.Worksheet.EvaluateValue(CellInBOQ.Formula.Substring(1))
            End If
        Finally
            EvaluateFormulaOnly = False
        End Try
        Return LastFormulaInfo
    End Function

    Public Shared Sub ExplainQueryPlan(query As String, connection As SQLiteConnection)
        'Disabled
    End Sub

    Public Shared Sub ExplainQueryPlan(cmd As SQLiteCommand)
        'Disabled
    End Sub

    ''' <summary>
    ''' Returns False with nothing written when a check fails, True once the link is stored.
    ''' </summary>
    Public Function LinkTasks(ParentTaskIndex As String, ChildTaskIndex As String, WithCalculation As Boolean) As Boolean
        'Checks whether linking is possible and creates the link between both tasks
        Dim cmd As New SQLiteCommand("Select BoQIsAMinute, BoQLinkedToParent, BoQByTotal, BoQGuid From BOQ Where ProgressStatementItBelongs = " &
         ProgressStatement & " AND BOQHexIndex = @TaskIndex", EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", ParentTaskIndex)
        Dim adap As New SQLiteDataAdapter(cmd)
        Dim t As New DataTable()
        adap.Fill(t)
        ' Zero rows or several rows with this index both fail the link.
        If t.Rows.Count <> 1 Then Return False  'There must be one parenttask!
        ' Both tasks need a nonzero BoQIsAMinute. Every check runs before anything is written, so
        ' a False return leaves the database unchanged.
        If t.Rows(0)(0) = 0 Then Return False  'Target Parent task may not be a minute calculation
        ' A parent must be linked to itself, so a task already linked to another one is rejected.
        If t.Rows(0)(1).ToString() <> ParentTaskIndex Then Return False  'Parent task may not be linked to other tasks
        Dim ByTotal As Integer = Common.Bool2SQLValue(CBool(t.Rows(0)("BoQByTotal")))
        Dim BoQGuid As String = CStr(t.Rows(0)("BoQGuid"))
        cmd.CommandText = "Select BoQIsAMinute, BoQLinkedToParent From BOQ Where ProgressStatementItBelongs = " &
         ProgressStatement & " AND BOQHexIndex = @TaskIndex"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@TaskIndex", ChildTaskIndex)
        t = New DataTable
        ' adap wraps cmd, so this Fill runs the child query with the child's parameter; the parent
        ' row was already read into the earlier table.
        adap.Fill(t)
        If t.Rows.Count <> 1 Then Return False  'There must be one child!
        If t.Rows(0)(0) = 0 Then Return False  'ChildTask must be a minute calculation
        'Es ist aber nicht notwendig, dass die ChildTask ungelinkt ist. So fange ich das nächste Statement ab.
        cmd.Parameters.Clear()
        ' The child's own minute rows are deleted before it is linked, so they do not stay next to
        ' the parent's.
        DeleteFromMinutesTables("", "Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & Replace(ChildTaskIndex, "'", "''") & "'", cmd)
        cmd.Parameters.Clear()
        ' Every row whose parent is ChildTaskIndex moves under the new parent. It takes the
        ' parent's Guid and ByTotal, and its progress position is reset to 0. ByTotal is the SQL
        ' value of a Boolean, never user text.
        cmd.CommandText = "Update BOQ Set BOQLinkedToParent = @ParentTaskIndex, BoQLinkedGuid = @BoQGuid, BoQByToTal = " & ByTotal &
        ", BoQProgressPosOnScreen = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQLinkedToParent = @ChildTaskIndex"
        cmd.Parameters.AddWithValue("@ParentTaskIndex", ParentTaskIndex)
        cmd.Parameters.AddWithValue("@BoQGuid", BoQGuid)
        cmd.Parameters.AddWithValue("@ChildTaskIndex", ChildTaskIndex)
        cmd.ExecuteNonQuery()
        SetBoQIsWrongFlags(True, "")
        RecalcInternalQuantitiesTotals("")

        MustReloadOverheadCosts = True
        If GanttFeature <> EGantt.NoGantt Then MustReFreshGantt = True
        ' Without WithCalculation only the flags and internal quantity totals are refreshed. With
        ' it, only the parent task's minutes are recomputed.
        If WithCalculation Then
            UpdateBoQWithMinuteInfo(True, " AND TaskIndex = '" & Replace(ParentTaskIndex, "'", "''") & "'")
            ComputeBoQOnly(True, True, ParentTaskIndex, False)
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        End If
        mustrecord = True
        Return True
    End Function

    ''' <summary>
    ''' Returns "" for an unknown task or a null Guid.
    ''' </summary>
    Private Function GetGuidFromTask(TaskIndex As String, ProgressStatement As Integer) As String
        Dim cmd As New SQLiteCommand("Select BoQGuid From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexindex = @TaskIndex", EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", TaskIndex)
        Dim obj As Object = cmd.ExecuteScalar()
        cmd.Dispose()
        If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then
            Return obj.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Both outputs are "" unless exactly one row has the Guid.
    ''' </summary>
    Private Sub GetTaskFromGuid(Guid As String, ProgressStatement As Integer, ByRef HexIndex As String, ByRef LinkedToParent As String)
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        cmd.CommandText = "Select BoQHexIndex, BoQLinkedToParent From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQGuid = @Guid"
        cmd.Parameters.AddWithValue("@Guid", Guid)
        Dim adap As New SQLiteDataAdapter(cmd)
        Dim t As New DataTable()
        adap.Fill(t)
        cmd.Dispose()
        adap.Dispose()
        If t.Rows.Count = 1 Then
            HexIndex = CStr(t.Rows(0)(0))
            LinkedToParent = CStr(t.Rows(0)(1))
            Exit Sub
        End If
        HexIndex = ""
        LinkedToParent = ""
    End Sub

    ''' <summary>
    ''' Whereclause is appended as raw SQL after the fixed conditions, so it must be empty or begin
    ''' with AND.
    ''' </summary>
    Public Sub FillLinkedToParentFromLinkedGuid(Whereclause As String, MergedTasks As Boolean)
        'This is needed due to bug 84 and should be called upon the end of each ProcessSaveMessage
        'It checks for BoQLinkedGuid and sets the corresponding BoQLinkedToParent values if needed
        'It also checks whether one of the LinkedGuid-Tasks has been deleted and correspondingly sets the
        'BoQlinkedGuid back to ""
        Dim cmd As New SQLiteCommand("Select Distinct BOQLinkedGuid From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedGuid <> '' " & Whereclause, EstimateConnection)
        Dim adap As New SQLiteDataAdapter(cmd)
        Dim t As New DataTable()
        adap.Fill(t)
        For Each r As DataRow In t.Rows  'So kann ich einfach gleichzeitig unten neue Datensätze einfügen
            Dim Guid As String = CStr(r(0))
            Dim HexIndex As String = ""
            Dim LinkedToParent As String = ""
            ' With MergedTasks, rows link to the task holding the Guid even when that task is
            ' linked elsewhere. Otherwise they follow that task's own parent.
            GetTaskFromGuid(Guid, ProgressStatement, HexIndex, LinkedToParent)
            Dim TaskToUse = HexIndex   'Immer verbinden, auch wenn die Aufgabe schon gelinkt ist und zu einer anderen verbunden wurde
            If Not MergedTasks Then TaskToUse = LinkedToParent
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Guid", Guid)
            ' An empty value also results when several rows share the Guid, since GetTaskFromGuid
            ' accepts exactly one.
            If TaskToUse = "" Then
                'So the Minutetask has been deleted and we must undo the link
                'Use the default task for that as there is no other chance
                cmd.CommandText = "Select BoQHexIndex from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQlinkedGuid = @Guid " & Whereclause
                Dim tparent As New DataTable()
                ' adap was built on cmd, so this Fill runs the BoQHexIndex query set just above,
                ' not the Distinct query that filled t.
                adap.Fill(tparent)
                For Each rparent As DataRow In tparent.Rows
                    Dim ParentTask = CStr(rparent("BoQHexIndex"))
                    ' Default rows are checked for each affected task while the rows still carry
                    ' the Guid, because the update below clears it.
                    CheckAndCreateDefaultRows(ParentTask)
                Next
                cmd.CommandText = "Update BoQ Set BoQLinkedToParent = BoQHexIndex, BoQlinkedGuid = '' Where ProgressStatementItBelongs = " &
                                   ProgressStatement & " AND BoQLinkedGuid = @Guid " & Whereclause
                cmd.ExecuteNonQuery()
            ElseIf Not MergedTasks AndAlso TaskToUse <> HexIndex Then
                'OK, the task is there, but the LinkedGuid is not linkedtoparent. So unlink it hoping the best.
                Dim ChildGuid As String = GetGuidFromTask(LinkedToParent, ProgressStatement)
                cmd.CommandText = "Update BoQ Set BoQLinkedToParent = @TaskToUse, BoQLinkedGuid = @ChildGuid Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedGuid = @Guid " & Whereclause
                cmd.Parameters.AddWithValue("@TaskToUse", TaskToUse)
                cmd.Parameters.AddWithValue("@ChildGuid", ChildGuid)
                cmd.ExecuteNonQuery()
            Else
                'OK, we have LinkedGuid -> update LinkedToParent only
                cmd.CommandText = "Update BoQ Set BoQLinkedToParent = @TaskToUse Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedGuid = @Guid " & Whereclause
                cmd.Parameters.AddWithValue("@TaskToUse", TaskToUse)
                cmd.ExecuteNonQuery()
            End If
        Next
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' WhereClause is appended as raw SQL, so it must be empty or begin with AND.
    ''' </summary>
    Private Sub FillLinkedGuidFromLinkedToParent(WhereClause As String)
        'This is needed due to bug 84 und should be called upon the end of each ProcessSaveMessage
        'It updates the LinkedGuid for Tasks that are taken in the Minutestable
        'and have a minute in their Childs
        Dim cmd As New SQLiteCommand("Select Distinct BOQLinkedToParent From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent <> BoQHexIndex " & WhereClause, EstimateConnection)
        Dim adap As New SQLiteDataAdapter(cmd)
        Dim t As New DataTable()
        adap.Fill(t)
        For Each r As DataRow In t.Rows  'So kann ich einfach gleichzeitig unten neue Datensätze einfügen
            Dim HexIndex As String = CStr(r(0))
            ' If the parent no longer exists, its linked rows get "" here.
            Dim Guid As String = GetGuidFromTask(HexIndex, ProgressStatement)
            cmd.Parameters.Clear()
            cmd.CommandText = "Update BoQ Set BoQLinkedGuid = @Guid Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent = @HexIndex AND BoQLinkedToParent <> BoQHexIndex " & WhereClause
            cmd.Parameters.AddWithValue("@Guid", Guid)
            cmd.Parameters.AddWithValue("@HexIndex", HexIndex)
            cmd.ExecuteNonQuery()
        Next

        cmd.Parameters.Clear()
        ' This runs after the relinking loop, so tasks linked to themselves end with an empty
        ' BoQLinkedGuid.
        cmd.CommandText = "Update BoQ Set BoQLinkedGuid = '' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent = BoQHexIndex " & WhereClause
        cmd.ExecuteNonQuery()
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike the overload, this covers every progress statement and leaves BoQLinkedGuid of
    ''' self-linked tasks unchanged.
    ''' </summary>
    Friend Sub FillLinkedGuidFromLinkedToParent()
        'This is needed due to bug 84 und should be called upon the end of each ProcessSaveMessage
        'It updates the LinkedGuid for Tasks that are taken in the Minutestable
        'and have a minute in their Childs
        Dim cmd As New SQLiteCommand("Select Distinct BOQLinkedToParent, ProgressStatementItBelongs From BoQ Where BoQLinkedToParent <> BoQHexIndex", EstimateConnection)
        Dim adap As New SQLiteDataAdapter(cmd)
        Dim t As New DataTable()
        adap.Fill(t)
        For Each r As DataRow In t.Rows  'So kann ich einfach gleichzeitig unten neue Datensätze einfügen
            Dim HexIndex As String = CStr(r(0))
            Dim ProgStat As Integer = CInt(r(1))
            Dim Guid As String = GetGuidFromTask(HexIndex, ProgStat)
            cmd.Parameters.Clear()
            cmd.CommandText = "Update BoQ Set BoQLinkedGuid = @Guid Where ProgressStatementItBelongs = " & ProgStat & " AND BoQLinkedToParent = @HexIndex AND BoQLinkedToParent <> BoQHexIndex "
            cmd.Parameters.AddWithValue("@Guid", Guid)
            cmd.Parameters.AddWithValue("@HexIndex", HexIndex)
            cmd.ExecuteNonQuery()
        Next
        cmd.Dispose()
    End Sub


    Public Sub ChangeParentLink(CurrentParent As String, NewParent As String)
        ' Minutes are copied to NewParent before the old parent's minute rows are deleted;
        ' reversing the two steps would lose them.
        CopyMinutesFromParentToChild(CurrentParent, NewParent)
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        DeleteFromMinutesTables("", "Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & Replace(CurrentParent, "'", "''") & "'", cmd)
        Dim ChildGuid As String = GetGuidFromTask(NewParent, ProgressStatement)
        cmd.Parameters.Clear()
        ' The old parent is linked to itself, so it matches here too and ends up linked to
        ' NewParent with the other tasks.
        cmd.CommandText = "Update BoQ Set BoQLinkedToParent = @NewParent, BoQLinkedGuid = @ChildGuid Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent = @CurrentParent"
        cmd.Parameters.AddWithValue("@NewParent", NewParent)
        cmd.Parameters.AddWithValue("@ChildGuid", ChildGuid)
        cmd.Parameters.AddWithValue("@CurrentParent", CurrentParent)
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
        ' NewParent now links to itself, and self-linked tasks carry an empty BoQLinkedGuid.
        cmd.CommandText = "Update BoQ Set BoQLinkedGuid = '' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @NewParent"
        cmd.Parameters.AddWithValue("@NewParent", NewParent)
        cmd.ExecuteNonQuery()
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
    End Sub

    Public Function DeleteLink(TaskIndex As String, NewParent As String) As String
        'When no NewParent is specified, the first child in the PosOnScreen table is used instead.
        Dim UsedNewParent As String = ""
        Dim cmd As New SQLiteCommand("Select BoQLinkedToParent From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @TaskIndex", EstimateConnection)
        cmd.Parameters.AddWithValue("@TaskIndex", TaskIndex)
        Dim obj As Object = cmd.ExecuteScalar
        ' An unknown TaskIndex returns "" and raises no event.
        If obj Is Nothing OrElse IsDBNull(obj) Then
            'We must do nothing here because there is no parent for this task
        Else
            Dim CurrentParent As String = obj.ToString
            If CurrentParent = TaskIndex Then  'Then we have a parent link for this task
                'So we must check whether there are childtasks and choose the topmost one as the new parent
                'The old parent is always a parent, even if there are no other childs (because we create a default linesomehow)
                cmd.CommandText = "Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent = @TaskIndex AND BoQHexIndex <> BoQLinkedToParent ORDER BY BOQPosOnScreen"
                Dim adap As New SQLiteDataAdapter(cmd)
                Dim t As New DataTable()
                adap.Fill(t)
                ' A parent without children changes nothing and returns "", though the change
                ' event is still raised.
                If t.Rows.Count >= 1 Then
                    ' Children are ordered by BOQPosOnScreen, so the topmost child becomes the
                    ' parent when none is given.
                    If NewParent = "" Then NewParent = t.Rows(0)(0).ToString()   'the first child will be the new parent
                    UsedNewParent = NewParent
                    CopyMinutesFromParentToChild(CurrentParent, NewParent)
                    Dim ChildGuid As String = GetGuidFromTask(NewParent, ProgressStatement)
                    'Originally I deleted in this case the minutes related to old parent task (not to the new parent task, which I
                    'had to protect against (Guids only). Only for aesthetic reasons, the newly collected minutes under the newparent will should go.
                    'So it is still open to delete the parent minutes.
                    cmd.Parameters.Clear()
                    ' The <> test excludes the old parent, so it stays linked to itself; NewParent
                    ' matches and is relinked to itself.
                    cmd.CommandText = "Update BoQ Set BoQLinkedToParent = @NewParent, BoQLinkedGuid = @ChildGuid Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQLinkedToParent <> BoQHexIndex AND BoQLinkedToParent = @CurrentParent"
                    cmd.Parameters.AddWithValue("@NewParent", NewParent)
                    cmd.Parameters.AddWithValue("@ChildGuid", ChildGuid)
                    cmd.Parameters.AddWithValue("@CurrentParent", CurrentParent)
                    cmd.ExecuteNonQuery()
                End If
            Else
                'There is a parent link, but we must dis-arrange its contents before deleting it. Otherwise adding to the parent's minutes
                'would cause a duplication of minute values
                CopyMinutesFromParentToChild(CurrentParent, TaskIndex)
            End If
            mustrecord = True
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        End If
        Return UsedNewParent
    End Function


End Class
End Namespace

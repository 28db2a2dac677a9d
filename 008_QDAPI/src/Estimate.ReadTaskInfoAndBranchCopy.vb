' Reads single bill-of-quantities tasks out of the SQLite estimate and moves or copies minute
' lines and free-column values between a task and its parent branch. It also converts tasks priced
' by total back to per-unit pricing. Every query is restricted to one progress statement.
' Free-column values are split by GetFieldsToCopyFromBranch into a set that follows the branch and
' a set that stays with the task: the Move methods shift only the second set, while
' CopyFromParentBranch duplicates only the first. RemoveTotalModeEverywhere rewrites minute
' quantities before it rescales prices and clears the total-mode flag, and then calls
' SetDataIsWrongFlags.
Imports System.Data.SQLite
Imports System.Transactions
Imports GemBox.Spreadsheet
Imports System.Threading

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Column Titles"
#End Region

    ''' <summary>
    ''' Fills the caller's TaskInfo from the BoQ row whose BOQHexIndex equals taskindex in the
    ''' current progress statement. When UseTaskMask is off, every listed column is copied. When it
    ''' is on, only the columns whose TaskMaskObject flag is True are copied, and RowID can only be
    ''' filled this way. Fields that are not read keep whatever the object already held.
    ''' </summary>
    Public Sub GetTaskInfo(ByVal taskindex As String, ByRef taskinfoobject As TaskInfo)
        ' The index must be exactly 24 characters; any other length raises 30017 before the
        ' database is touched.
        If Len(taskindex) <> 24 Then
            Throw New QDAPIException(30017)
        End If
        ' Single quotes are doubled so that an index containing a quote stays inside the SQL
        ' string literal.
        Dim RD As SQLiteDataReader = GetReader("SELECT * FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = '" & Replace(taskindex, "'", "''") & "'")
        ' A missing task raises 30019. The reader is closed here by hand because this check runs
        ' before the Try whose Finally would otherwise close it.
        If Not RD.HasRows Then
            RD.Close()
            Throw New QDAPIException(30019)
        End If
        Try
        RD.Read()
        With taskinfoobject
            ' Unmasked path: unlike most fields in the masked branch, the string columns that feed
            ' the identity and owner fields pass through EnsureNotNullString.
            If Not .UseTaskMask Then
                .HexIndex = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQHexIndex")))
                .PosOnScreen = EnsureNotNullString(RD.GetInt32(RD.GetOrdinal("BOQPosOnScreen")))
                .Label = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQLabel")))
                .Unit = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQUnit")))
                .Quantity = RD.GetDouble(RD.GetOrdinal("BOQQuantity"))
                .PricePerUnit = RD.GetDouble(RD.GetOrdinal("BOQPricePerUnit"))
                .TotalPrice = RD.GetDouble(RD.GetOrdinal("BOQTotalPrice"))
                .Coeff = RD.GetDouble(RD.GetOrdinal("BOQCoeff"))
                .ByTotal = RD.GetBoolean(RD.GetOrdinal("BOQByTotal"))
                .ForcedMode = RD.GetByte(RD.GetOrdinal("BOQForcedMode"))
                .ForcedPrice = RD.GetDouble(RD.GetOrdinal("BOQForcedPrice"))
                .ForcedCoeff = RD.GetDouble(RD.GetOrdinal("BOQForcedCoeff"))
                .DataIsWrong = RD.GetBoolean(RD.GetOrdinal("BOQDataIsWrong"))
                .CostDataFromMinute = RD.GetDouble(RD.GetOrdinal("BOQCostDataFromMinute"))
                .IsAMinute = RD.GetBoolean(RD.GetOrdinal("BOQIsAMinute"))
                .SellingPricePerUnit = RD.GetDouble(RD.GetOrdinal("BOQSellingPricePerUnit"))
                .SellingTotalPrice = RD.GetDouble(RD.GetOrdinal("BOQSellingTotalPrice"))
                .ForcedSellingPricePerUnit = RD.GetDouble(RD.GetOrdinal("BOQForcedSellingPricePerUnit"))
                .ForcedSellingTotalPrice = RD.GetDouble(RD.GetOrdinal("BOQForcedSellingTotalPrice"))
                .InternalQuantity = RD.GetDouble(RD.GetOrdinal("BOQInternalQuantity"))
                .InternalQuantityWithOptions = RD.GetDouble(RD.GetOrdinal("BOQInternalQuantityWithOptions"))
                ' A NULL memo leaves .DataMemo untouched rather than clearing it, so a reused
                ' TaskInfo keeps its previous memo bytes.
                Dim Test As Object
                Test = RD.GetValue(RD.GetOrdinal("BOQDataMemo"))
                If IsDBNull(Test) Then
                Else
                    .DataMemo = CType(Test, Byte())
                End If
                .Description = RD.GetString(RD.GetOrdinal("BOQDescription"))
                .SellingDataIsWrong = RD.GetBoolean(RD.GetOrdinal("BOQSellingDataIsWrong"))
                .SheetInExcel = RD.GetInt32(RD.GetOrdinal("BOQSheetInExcel"))
                .LineInExcel = RD.GetInt32(RD.GetOrdinal("BOQLineInExcel"))
                .ColumnInExcel = RD.GetInt32(RD.GetOrdinal("BOQColumnInExcel"))
                .IsAnOption = RD.GetByte(RD.GetOrdinal("BOQIsAnOption"))
                .SellingDataFromMinute = RD.GetDouble(RD.GetOrdinal("BOQSellingDataFromMinute"))
                .SPPerUnitAfterCoeffs = RD.GetDouble(RD.GetOrdinal("BOQSPPerUnitAfterCoeffs"))
                .SPTotalAfterCoeffs = RD.GetDouble(RD.GetOrdinal("BOQSPTotalAfterCoeffs"))
                .TheTaskOwner = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQTheTaskOwner")))
                .Guid = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQGuid")))
                .LinkedToParent = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQLinkedToParent")))
                .TypeOfLink = RD.GetByte(RD.GetOrdinal("BOQTypeOfLink"))
                .LinkID = RD.GetInt32(RD.GetOrdinal("BOQLinkID"))
                .CoCText00 = RD.GetString(RD.GetOrdinal("BOQCoCText00"))
                .CoCValue00 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue00"))
                .CoCText01 = RD.GetString(RD.GetOrdinal("BOQCoCText01"))
                .CoCValue01 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue01"))
                .CoCText02 = RD.GetString(RD.GetOrdinal("BOQCoCText02"))
                .CoCValue02 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue02"))
                .CoCText03 = RD.GetString(RD.GetOrdinal("BOQCoCText03"))
                .CoCValue03 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue03"))
                .CoCText04 = RD.GetString(RD.GetOrdinal("BOQCoCText04"))
                .CoCValue04 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue04"))
                .AlternateQty00 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty00"))
                .AlternateQty01 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty01"))
                .AlternateQty02 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty02"))
                .AlternateQty03 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty03"))
                .AlternateQty04 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty04"))
            Else
                If .TaskMaskObject.RowID = True Then
                    .RowID = RD.GetInt64(RD.GetOrdinal("RowID"))
                End If
                If .TaskMaskObject.HexIndex = True Then
                    .HexIndex = RD.GetString(RD.GetOrdinal("BOQHexIndex"))
                End If
                If .TaskMaskObject.PosOnScreen = True Then
                    .PosOnScreen = RD.GetInt32(RD.GetOrdinal("BOQPosOnScreen"))
                End If
                If .TaskMaskObject.Label = True Then
                    .Label = RD.GetString(RD.GetOrdinal("BOQLabel"))
                End If
                If .TaskMaskObject.Unit = True Then
                    .Unit = RD.GetString(RD.GetOrdinal("BOQUnit"))
                End If
                If .TaskMaskObject.Quantity = True Then
                    .Quantity = RD.GetDouble(RD.GetOrdinal("BOQQuantity"))
                End If
                If .TaskMaskObject.PricePerUnit = True Then
                    .PricePerUnit = RD.GetDouble(RD.GetOrdinal("BOQPricePerUnit"))
                End If
                If .TaskMaskObject.TotalPrice = True Then
                    .TotalPrice = RD.GetDouble(RD.GetOrdinal("BOQTotalPrice"))
                End If
                If .TaskMaskObject.Coeff = True Then
                    .Coeff = RD.GetDouble(RD.GetOrdinal("BOQCoeff"))
                End If
                If .TaskMaskObject.ByTotal = True Then
                    .ByTotal = RD.GetBoolean(RD.GetOrdinal("BOQByTotal"))
                End If
                If .TaskMaskObject.ForcedMode = True Then
                    .ForcedMode = RD.GetByte(RD.GetOrdinal("BOQForcedMode"))
                End If
                If .TaskMaskObject.ForcedPrice = True Then
                    .ForcedPrice = RD.GetDouble(RD.GetOrdinal("BOQForcedPrice"))
                End If
                If .TaskMaskObject.ForcedCoeff = True Then
                    .ForcedCoeff = RD.GetDouble(RD.GetOrdinal("BOQForcedCoeff"))
                End If
                If .TaskMaskObject.DataIsWrong = True Then
                    .DataIsWrong = RD.GetBoolean(RD.GetOrdinal("BOQDataIsWrong"))
                End If
                If .TaskMaskObject.CostDataFromMinute = True Then
                    .CostDataFromMinute = RD.GetDouble(RD.GetOrdinal("BOQCostDataFromMinute"))
                End If
                If .TaskMaskObject.IsAMinute = True Then
                    .IsAMinute = RD.GetBoolean(RD.GetOrdinal("BOQIsAMinute"))
                End If
                If .TaskMaskObject.SellingPricePerUnit = True Then
                    .SellingPricePerUnit = RD.GetDouble(RD.GetOrdinal("BOQSellingPricePerUnit"))
                End If
                If .TaskMaskObject.SellingTotalPrice = True Then
                    .SellingTotalPrice = RD.GetDouble(RD.GetOrdinal("BOQSellingTotalPrice"))
                End If
                If .TaskMaskObject.ForcedSellingPricePerUnit = True Then
                    .ForcedSellingPricePerUnit = RD.GetDouble(RD.GetOrdinal("BOQForcedSellingPricePerUnit"))
                End If
                If .TaskMaskObject.ForcedSellingTotalPrice = True Then
                    .ForcedSellingTotalPrice = RD.GetDouble(RD.GetOrdinal("BOQForcedSellingTotalPrice"))
                End If
                If .TaskMaskObject.InternalQuantity = True Then
                    .InternalQuantity = RD.GetDouble(RD.GetOrdinal("BOQInternalQuantity"))
                End If
                If .TaskMaskObject.InternalQuantityWithOptions = True Then
                    .InternalQuantityWithOptions = RD.GetDouble(RD.GetOrdinal("BOQInternalQuantityWithOptions"))
                End If
                If .TaskMaskObject.DataMemo = True Then
                    ' Any failure while reading the blob is swallowed. DataMemo is then left as
                    ' before, or as the freshly sized array if the second GetBytes call is the one
                    ' that fails.
                    Try
                        Dim header As Long = -1
                        ' Calling GetBytes with a Nothing buffer returns the blob's length instead
                        ' of copying, so a 10-byte memo yields header = 10 and a 10-element array
                        ' below.
                        header = RD.GetBytes(RD.GetOrdinal("BOQDataMemo"), 0, Nothing, 0, 0)
                        If header > -1 Then
                            .DataMemo = New Byte(CInt(header) - 1) {}
                            Dim read As Long = RD.GetBytes(RD.GetOrdinal("BOQDataMemo"), 0, .DataMemo, 0, CInt(header))
                        End If
                    Catch
                    End Try
                End If
                If .TaskMaskObject.Description = True Then
                    .Description = RD.GetString(RD.GetOrdinal("BOQDescription"))
                End If
                If .TaskMaskObject.SellingDataIsWrong = True Then
                    .SellingDataIsWrong = RD.GetBoolean(RD.GetOrdinal("BOQSellingDataIsWrong"))
                End If
                If .TaskMaskObject.SheetInExcel = True Then .SheetInExcel = RD.GetInt32(RD.GetOrdinal("BOQSheetInExcel"))
                If .TaskMaskObject.LineInExcel = True Then .LineInExcel = RD.GetInt32(RD.GetOrdinal("BOQLineInExcel"))
                If .TaskMaskObject.ColumnInExcel = True Then .ColumnInExcel = RD.GetInt32(RD.GetOrdinal("BOQColumnInExcel"))
                If .TaskMaskObject.IsAnOption = True Then
                    .IsAnOption = RD.GetByte(RD.GetOrdinal("BOQIsAnOption"))
                End If
                If .TaskMaskObject.SellingDataFromMinute = True Then
                    .SellingDataFromMinute = RD.GetDouble(RD.GetOrdinal("BOQSellingDataFromMinute"))
                End If
                If .TaskMaskObject.SPPerUnitAfterCoeffs = True Then
                    .SPPerUnitAfterCoeffs = RD.GetDouble(RD.GetOrdinal("BOQSPPerUnitAfterCoeffs"))
                End If
                If .TaskMaskObject.SPTotalAfterCoeffs = True Then
                    .SPTotalAfterCoeffs = RD.GetDouble(RD.GetOrdinal("BOQSPTotalAfterCoeffs"))
                End If
                If .TaskMaskObject.TheTaskOwner = True Then
                    .TheTaskOwner = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQTheTaskOwner")))
                End If
                If .TaskMaskObject.Guid = True Then
                    .Guid = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQGuid")))
                End If
                If .TaskMaskObject.LinkedToParent = True Then
                    .LinkedToParent = EnsureNotNullString(RD.GetString(RD.GetOrdinal("BOQLinkedToParent")))
                End If
                If .TaskMaskObject.TypeOfLink = True Then
                    .TypeOfLink = RD.GetByte(RD.GetOrdinal("BOQTypeOfLink"))
                End If
                If .TaskMaskObject.LinkID = True Then
                    .LinkID = RD.GetInt32(RD.GetOrdinal("BOQLinkID"))
                End If
                ' Text, value and alternate-quantity columns are switched on and off in groups of
                ' five by one mask flag each, never one column at a time.
                If .TaskMaskObject.CoCTexts = True Then
                    .CoCText00 = RD.GetString(RD.GetOrdinal("BOQCoCText00"))
                    .CoCText01 = RD.GetString(RD.GetOrdinal("BOQCoCText01"))
                    .CoCText02 = RD.GetString(RD.GetOrdinal("BOQCoCText02"))
                    .CoCText03 = RD.GetString(RD.GetOrdinal("BOQCoCText03"))
                    .CoCText04 = RD.GetString(RD.GetOrdinal("BOQCoCText04"))
                End If
                If .TaskMaskObject.CoCValues = True Then
                    .CoCValue00 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue00"))
                    .CoCValue01 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue01"))
                    .CoCValue02 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue02"))
                    .CoCValue03 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue03"))
                    .CoCValue04 = RD.GetDouble(RD.GetOrdinal("BOQCoCValue04"))
                End If
                If .TaskMaskObject.AlternateQuantities = True Then
                    .AlternateQty00 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty00"))
                    .AlternateQty01 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty01"))
                    .AlternateQty02 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty02"))
                    .AlternateQty03 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty03"))
                    .AlternateQty04 = RD.GetDouble(RD.GetOrdinal("BOQAlternateQty04"))
                End If
            End If
        End With
        Finally
            ' Runs whether the field reads succeed or throw, so the reader opened above is always
            ' released once past the HasRows check.
            RD.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns a text containing a string with the allowed fields, not including estimate internal fields. Used for Copy from..
    ''' </summary>
    ''' <param name="fields">If not nothing will contain all those columns (optional)</param>
    ''' <returns></returns>
    Private Function GetFieldsToCopyFromBranch(Optional fields As List(Of String) = Nothing) As String
        ' A caller-supplied list is appended to, not cleared. Without one, a throwaway list is
        ' used and only the returned text matters.
        If fields Is Nothing Then fields = New List(Of String)
        Dim Text As String = ""
        For Each CD As ColumnDefiner In VarColsMinutes.Values
            ' A column is kept only when bit 8 of AllowEntryDef is set and bit 4 is clear. For
            ' example, values 8 and 9 qualify, while 12 and 4 do not.
            If (CD.AllowEntryDef And 8) <> 0 Then
                If (CD.AllowEntryDef And 4) <> 0 Then
                Else
                    ' WBS_MergingDate is excluded even when its flags would qualify it.
                    If CD.ColumnId = "WBS_MergingDate" Then
                    Else
                        Text = Text & "'" & Replace(CD.ColumnId, "'", "''") & "',"
                        fields.Add(CD.ColumnId)
                    End If
                End If
            End If
        Next
        ' Each kept id is quoted and followed by a comma. Trimming the trailing comma leaves a
        ' list such as 'A','C' that is ready for an SQL IN clause.
        Text = Text.TrimEnd(","c)
        Return Text
    End Function

    ''' <summary>
    ''' Moves tasks upto a branch, losing everything afterwards (does not need recalc)
    ''' </summary>
    ''' <param name="FromTaskIndex"></param>
    ''' <param name="ToParentBranch"></param>
    Private Sub MoveUpToBranch(FromTaskIndex As String, ToParentBranch As String)
        ' Reattaches every minute line of FromTaskIndex in TheCurrentProgressStatement to
        ' ToParentBranch by rewriting its TaskIndex.
        Dim cmd As New SQLiteCommand("UPDATE Minutes SET TaskIndex = '" & Replace(ToParentBranch, "'", "''") & "' WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & Replace(FromTaskIndex, "'", "''") & "'", EstimateConnection)
        cmd.ExecuteNonQuery()
        ' A negative id from GetRowIDWBS is treated as no matching row, and the free-column step
        ' is then skipped.
        Dim IdFrom As Long = GetRowIDWBS(FromTaskIndex)
        Dim IdTo As Long = GetRowIDWBS(ToParentBranch)
        If IdFrom >= 0 AndAlso IdTo >= 0 Then
            ' Only the columns outside the copy-from-branch set move, by relinking their rows from
            ' the task's id to the branch's id. Branch-copyable columns stay where they are.
            SQLiteExecNonQuery("UPDATE DataBoQFreeCols SET IdInBoq = " & IdTo & " WHERE IdInBoQ = " & IdFrom & " AND ColumnID NOT IN (" & GetFieldsToCopyFromBranch() & ")", cmd)
        End If
    End Sub
    ''' <summary>
    ''' Reverses MoveUpToBranch: minute lines go from the branch back to ToTaskIndex, and the
    ''' task-specific free columns follow them.
    ''' </summary>
    Private Sub MoveDownFromBranch(FromParentBranch As String, ToTaskIndex As String)
        Dim cmd As New SQLiteCommand("UPDATE Minutes SET TaskIndex = '" & Replace(ToTaskIndex, "'", "''") & "' WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = '" & Replace(FromParentBranch, "'", "''") & "'", EstimateConnection)
        cmd.ExecuteNonQuery()

        ' After the lines change owner, the target task is checked for recalculation of its
        ' WBS_Guid and WBS_HexIndex columns before the free-column rows are relinked.
        Dim aColsToCalc As New List(Of String)
        aColsToCalc.Add("WBS_Guid")

        aColsToCalc.Add("WBS_HexIndex")
        CheckMinutesNeedsCalc(ToTaskIndex, aColsToCalc, True)

        ' Here IdFrom holds the destination task's id and IdTo holds the source branch's id, so
        ' the UPDATE below moves rows from IdTo to IdFrom.
        Dim IdFrom As Long = GetRowIDWBS(ToTaskIndex)
        Dim IdTo As Long = GetRowIDWBS(FromParentBranch)
        If IdFrom >= 0 AndAlso IdTo >= 0 Then
            SQLiteExecNonQuery("UPDATE DataBoQFreeCols SET IdInBoq = " & IdFrom & " WHERE IdInBoQ = " & IdTo & " AND ColumnID NOT IN (" & GetFieldsToCopyFromBranch() & ")", cmd)
        End If
    End Sub
#Region "Copy from.."
    ''' <summary>
    ''' Copies branch-level data onto TaskIndex from a source task, which by default is the parent
    ''' derived from TaskIndex. The copied data is the copyable free columns, the task owner, the
    ''' Gantt link and, in whole-estimate IDIQ mode, the five CoC values. ImportSharedEstimate with
    ''' an explicit source skips the free-column and owner/Gantt steps.
    ''' </summary>
    Public Sub CopyFromParentBranch(TaskIndex As String, Optional CopyFromTask As String = "", Optional ImportSharedEstimate As Boolean = False)
        Dim TheParentBranch As String = GetSignificantPart(TaskIndex)
        Dim CopyToParentTask As String
        If CopyFromTask = "" Then
            ' The last three characters of the significant part are dropped and the rest is padded
            ' with zeros. For example, a 6-character part ABCDEF becomes ABC followed by 21 zeros
            ' once cut to 24 characters on the next line.
            CopyToParentTask = Left(TheParentBranch, Len(TheParentBranch) - 3) + "0000000000000000000000000"
        Else
            CopyToParentTask = CopyFromTask
        End If
        ' Both the derived parent and an explicit CopyFromTask are forced to the 24-character
        ' index length.
        CopyToParentTask = Left(CopyToParentTask, 24)

        'Figure out what minutes are affected, including the parent minutes
        Dim SelectedMinutesAff As List(Of Long) = GetRowIDsWBS(TaskIndex)

        ' TheFromIndex is the source task's row id. A negative value means the source was not
        ' found, and no free columns are copied.
        Dim TheFromIndex As Long = GetRowIDWBS(CopyToParentTask)

        Dim cmd As New SQLiteCommand("", EstimateConnection)

        ' The adapter wraps cmd itself, so each later change to cmd.CommandText also changes what
        ' da.Fill runs.
        Dim da As New SQLiteDataAdapter(cmd)

        'GET ALL the cols
        Dim headers As String = GetAllColumnsFromTable("DataBoQFreeCols", True)

        'Copy the details
        If (ImportSharedEstimate = False) Or (CopyFromTask = "") Then
            ' SelectedMinutesAff comes from GetRowIDsWBS(TaskIndex). Each id receives its own copy
            ' of the source's copyable free-column rows.
            For Each TheRowId As String In SelectedMinutesAff
                If TheRowId >= 0 Then
                    If TheFromIndex >= 0 Then
                        Dim headerus As String = headers
                        ' In the SELECT list, the IDInBoQ column name is replaced by the literal
                        ' target id. The inserted rows therefore carry the target's id, while
                        ' every other column is taken from the source row.
                        headerus = headerus.Replace("IDInBoQ", TheRowId)
                        ' INSERT OR REPLACE lets a row that clashes with an existing one on a
                        ' uniqueness constraint overwrite it instead of failing. Running the copy
                        ' again therefore refreshes values rather than erroring.
                        cmd.CommandText = "INSERT OR REPLACE INTO DataBoQFreeCols (" & headers & ") SELECT " & headerus & " FROM DataBoQFreeCols Where IdInBoQ = " & TheFromIndex & " AND ColumnID IN (" & GetFieldsToCopyFromBranch() & ")"
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next
        End If

        'Copy parent task..
        If ImportSharedEstimate = False Then
            ' Reads the source task's owner and Gantt settings. The CoC columns are selected as
            ' well, but only the first three values are used here.
            cmd.CommandText = "Select BoQTheTaskOwner, BoQKeyInGantt, BoQGanttMode, BOQCoCValue00, BOQCoCValue01, BOQCoCValue02, BOQCoCValue03, BOQCoCValue04 from BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex = '" & Replace(CopyToParentTask, "'", "''") & "'"
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim aVal As String = CType(dt.Rows(0)(0), String)
                Dim TheKeyInGantt As String = CType(dt.Rows(0)(1), String)
                Dim TheGanttMode As Integer = CType(dt.Rows(0)(2), Integer)
                ' An empty owner is not propagated. Otherwise every BoQ row whose hex index starts
                ' with TaskIndex's significant part gets the source owner, through the LIKE prefix
                ' match.
                If aVal <> "" Then
                    cmd.CommandText = "Update BoQ Set BoQTheTaskOwner = '" & aVal.Replace("'", "''") & "' Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex LIKE '" & Replace(GetSignificantPart(TaskIndex), "'", "''") & "%'"
                    cmd.ExecuteNonQuery()
                End If
                ' The Gantt key is copied only when the source is in Gantt mode 1, has a non-empty
                ' key, and GanttInWBS is on.
                If (TheGanttMode = 1) AndAlso (TheKeyInGantt <> "") AndAlso GanttInWBS Then
                    cmd.CommandText = "Update BoQ Set BoQGanttMode = 1, BoQKeyInGantt = '" & TheKeyInGantt.Replace("'", "''") & "'  Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex LIKE '" & Replace(GetSignificantPart(TaskIndex), "'", "''") & "%'"
                    cmd.ExecuteNonQuery()
                End If
            End If
        End If

        ' This step runs in whole-estimate IDIQ mode regardless of ImportSharedEstimate, because
        ' the five CoC values must match the source across the branch.
        If IdiqMode = IdiqModeKind.WholeEstimate Then
            cmd.CommandText = "Select BOQCoCValue00, BOQCoCValue01, BOQCoCValue02, BOQCoCValue03, BOQCoCValue04 from BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex = '" & Replace(CopyToParentTask, "'", "''") & "'"
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                ' The CoC values are bound as parameters, so doubles are written without
                ' formatting them as text. The same LIKE prefix limits the update to the branch
                ' under TaskIndex.
                cmd.CommandText = "Update BoQ Set BOQCoCValue00 = @BOQCoCValue00, BOQCoCValue01 = @BOQCoCValue01, BOQCoCValue02 = @BOQCoCValue02, BOQCoCValue03 = @BOQCoCValue03, BOQCoCValue04 = @BOQCoCValue04 Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex LIKE '" & Replace(GetSignificantPart(TaskIndex), "'", "''") & "%'"
                AddParameter2Cmd(cmd, "@BOQCoCValue00", DbType.Double, 4, CType(dt.Rows(0)(0), Double))
                AddParameter2Cmd(cmd, "@BOQCoCValue01", DbType.Double, 4, CType(dt.Rows(0)(1), Double))
                AddParameter2Cmd(cmd, "@BOQCoCValue02", DbType.Double, 4, CType(dt.Rows(0)(2), Double))
                AddParameter2Cmd(cmd, "@BOQCoCValue03", DbType.Double, 4, CType(dt.Rows(0)(3), Double))
                AddParameter2Cmd(cmd, "@BOQCoCValue04", DbType.Double, 4, CType(dt.Rows(0)(4), Double))
                cmd.ExecuteNonQuery()
            End If
        End If
        cmd.Dispose()
        da.Dispose()
    End Sub
#End Region
    ''' <summary>
    ''' Converts every task in total mode to per-unit mode. Minute quantities are divided by the
    ''' task quantity, and the forced price is rescaled to a per-unit figure. Flags are then reset
    ''' through SetDataIsWrongFlags and mustrecord.
    ''' </summary>
    Public Sub RemoveTotalModeEverywhere()
        Dim TheQH As String = "Quantity"
        ' The quantity column may have been renamed through Replacements. In that case the
        ' uppercased replacement id is used, and quantities are read from the extended-data table
        ' instead of Minutes.Quantity.
        If Replacements.ContainsKey("Quantity") Then
            TheQH = Replacements("Quantity").ToUpper
        End If

        'get BOQs/Minutes with Total Mode and something in TheQH
        Dim AReader As New SQLite.SQLiteCommand("Select BoQHexIndex, BoQQuantity From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQISAMinute = 1 AND BoQByTotal = 1", EstimateConnection)
        Dim ADa As SQLiteDataAdapter = New SQLiteDataAdapter(AReader)
        Dim aDt As New DataTable
        ADa.Fill(aDt)
        Dim TheTaskIdx, TheWBSId As String
        Dim TheFactor As Double
        Dim TheFactorStr As String
        For Each AR As DataRow In aDt.Rows
            TheTaskIdx = AR(0).ToString
            ' The quantity is parsed from its string form in the current culture, so its decimal
            ' separator must match DecimalSeparator.
            TheFactor = CType(AR(1).ToString, Double)
            ' A quantity of 0 becomes 1, so the divisions below leave values unchanged instead of
            ' dividing by zero.
            If TheFactor = 0 Then TheFactor = 1
            ' SQL needs a dot as the decimal mark. For example, 2,5 in a comma-separator culture
            ' becomes 2.5 in the statement.
            TheFactorStr = TheFactor.ToString.Replace(DecimalSeparator, ".").Trim
            'CHange Quantity
            If TheQH.ToUpper = "Quantity".ToUpper Then
                ' Every minute line with LineNumber above 0 is divided by the task quantity. For
                ' example, a line of 20 under a task quantity of 4 becomes 5.
                Using ACmd As New SQLite.SQLiteCommand("UPDATE Minutes SET Quantity = Quantity / " & TheFactorStr & " Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TheTaskIdx.Replace("'", "''") & "' AND LineNumber > 0", EstimateConnection)
                    ACmd.ExecuteNonQuery()
                End Using
            Else
                ' We need to get the RowIDS. 
                Dim AIns As New SQLiteCommand("SELECT RowID from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = '" & TheTaskIdx.Replace("'", "''") & "' AND LineNumber > 0", Me.EstimateConnection)
                ' With a renamed quantity column, the RowIDs of the task's minute lines are
                ' collected first. The matching DataMinutesExtended value of each line is then
                ' divided on its own.
                Dim ADaIn As New SQLiteDataAdapter(AIns)
                Dim ADtIn As New DataTable
                ADaIn.Fill(ADtIn)
                For Each MinuteRow As DataRow In ADtIn.Rows
                    TheWBSId = CType(MinuteRow(0), Long).ToString
                    Using ACmd As New SQLiteCommand("UPDATE DataMinutesExtended SET NumericValues = NumericValues / " & TheFactorStr & " Where IDInMinutes = " & TheWBSId & " AND ColumnID = '" & Replace(TheQH, "'", "''") & "'", EstimateConnection)
                        ACmd.ExecuteNonQuery()
                    End Using
                Next
                ADtIn.Dispose()
                ADaIn.Dispose()
                AIns.Dispose()
            End If
        Next

        'change mode
        AReader = New SQLite.SQLiteCommand("Update BoQ set BoQForcedPrice = BoQForcedPrice / BoQQuantity Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQByTotal <> 0 AND BoQQuantity <> 0", EstimateConnection)
        ' This must run before BoQByTotal is cleared, because it selects rows by that flag. It
        ' also covers non-minute rows in total mode, unlike the loop above. For example, a forced
        ' price of 100 with quantity 4 becomes 25. Rows with quantity 0 keep their forced price.
        AReader.ExecuteNonQuery()
        ' Clearing the total-mode flag last ends the conversion. A second call would then find no
        ' rows to change.
        AReader = New SQLite.SQLiteCommand("Update BoQ set BoQByTotal = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQByTotal <> 0", EstimateConnection)
        AReader.ExecuteNonQuery()
        AReader.Dispose()

        ' After quantities and prices change, SetDataIsWrongFlags is called with an empty index
        ' and the arguments shown.
        SetDataIsWrongFlags("", True, 1, True, False, Nothing)

        aDt.Dispose()
        ADa.Dispose()
        ' mustrecord is set so the calling code sees that the estimate has been changed.
        mustrecord = True
    End Sub

End Class
End Namespace

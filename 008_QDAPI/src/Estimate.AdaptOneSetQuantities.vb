' Recomputes the quantities of the lines nested under a set head in the current progress
' statement's minutes, multiplying each line's per-unit quantity by the quantity of the line one
' level up. The lines are read in line order, either directly from the Minutes table or, when
' QuantityRep names another column, through a view built under the function's own name. The
' quantity worked out for each depth is kept in an array indexed by depth, so a deeper line can
' always use its parent's value. Changed rows are written back, and QuantityChangedInSet is raised
' once at the end, carrying the last changed line.
Option Strict Off
Option Explicit On

Imports LorsaTro.Data
Imports System.Data.SQLite
Imports LorsaTro.Common
Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Namespace QDAPI
Partial Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Row is the set head's line number at CurrentDepth. The function returns True only if at
    ''' least one later line was changed. When NotOutsideGivenRange is set, lines after lastrow are
    ''' left alone.
    ''' </summary>
    Private Function AdaptQuantitiesInSet(ByVal CurrentDepth As Integer, ByVal taskindex As String, ByVal row As Integer, ByVal lastrow As Integer, ByVal NotOutsideGivenRange As Boolean) As Boolean
        Dim SingularCmd As SQLiteCommand
        Dim SingularRead As SQLiteDataReader
        Dim EditedCount As Integer = 0
        Dim AdaptedQtyIsDone As Boolean = False
        Dim LineLastChangedField As Integer = 0
        SingularCmd = GetNewCommand()
        Dim LastLineOfSet As Integer
        Dim Quantity As Double, QuantityPerUnit As Double
        Dim LineNumber As Integer, SetDepth As Integer
        Dim AdaptedQty() As Double
        Dim NoReset() As Boolean
        Dim AdaptedSetDepth As Integer
        Dim IsUnitary As Boolean = False
        Dim MinutesMsU As Boolean
        Dim RowID As Long
        Dim IsAMinutes As Boolean
        Dim ColumnInfo As ColumnDefiner
        Dim PrecRes As Boolean

        ' The set may run past lastrow. Only NotOutsideGivenRange cuts it back to lastrow;
        ' otherwise the whole set is processed.
        LastLineOfSet = GetLastLineOfSet(CurrentDepth, taskindex, row)
        If LastLineOfSet > lastrow Then
            If NotOutsideGivenRange Then LastLineOfSet = lastrow
        End If

        ' A set with nothing after its head, or depth 0, has no children to adapt.
        If LastLineOfSet <= row OrElse CurrentDepth = 0 Then
            SingularCmd.Dispose()
            Return False
        End If

        ' For a column other than Quantity, a view exposing that column plus QuantityPerUnit,
        ' SetDepth and ReferenceToInternalArticle is created first. The SELECT below then reads
        ' from that view.
        If Not QuantityRep = "Quantity" Then
            Dim AliasDict As Dictionary(Of String, Integer)
            AliasDict = New Dictionary(Of String, Integer)
            AliasDict.Add(QuantityRep, 0)
            AliasDict.Add("QuantityPerUnit", 0)
            AliasDict.Add("SetDepth", 0)
            AliasDict.Add("ReferenceToInternalArticle", 0)
            CreateMinutesView(ViewType.Normal, AliasDict, "AdaptQuantitiesInSet", KindAndNames.MnemonicOnly, 60,
                              False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)
            ' The task index is embedded with single quotes doubled. Ordering by LineNumber
            ' matters, because the loop relies on a parent always coming before its children.
            SingularRead = GetReader("SELECT LineNumber, " & QuantityRep & ", QuantityPerUnit, SetDepth, ReferenceToInternalArticle, " & _
                                     "RowID FROM AdaptQuantitiesInSet WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND  " & _
                                     "TaskIndex = " & ChrW(39) & Replace(taskindex, "'", "''") & ChrW(39) & " AND LineNumber >= " & Format(row, "0") & " AND LineNumber <= " & Format(LastLineOfSet, "0") & " ORDER BY ProgressStatementItBelongs, TaskIndex, LineNumber ASC")
        Else
            SingularRead = GetReader("SELECT LineNumber, " & QuantityRep & ", QuantityPerUnit, SetDepth, ReferenceToInternalArticle, " & _
                                     "RowID FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND  " & _
                                     "TaskIndex = " & ChrW(39) & Replace(taskindex, "'", "''") & ChrW(39) & " AND LineNumber >= " & Format(row, "0") & " AND LineNumber <= " & Format(LastLineOfSet, "0") & " ORDER BY ProgressStatementItBelongs, TaskIndex, LineNumber ASC")
        End If

        ' Both reads below fetch columns by name, so the same code works for either source.
        MinutesMsU = False
        If SingularRead.HasRows Then
            SingularRead.Read()
            AdaptedSetDepth = CurrentDepth
            If QuantityRep = "Quantity" Then
                Quantity = SingularRead.GetDouble(SingularRead.GetOrdinal("Quantity"))
            Else
                Quantity = SingularRead.GetDouble(SingularRead.GetOrdinal(QuantityRep))
            End If
            ' A head or line is unitary when it has a non-blank ReferenceToInternalArticle. The
            ' lines directly under a unitary line are not recomputed, and the walk stops there.
            IsUnitary = If(SingularRead("ReferenceToInternalArticle").ToString.Trim = "", False, True)
            ' The arrays start with room for 21 depths. They grow in steps of 20 whenever a deeper
            ' SetDepth appears.
            ReDim AdaptedQty(20)
            ReDim NoReset(20)
            If UBound(AdaptedQty) < AdaptedSetDepth Then
                ReDim Preserve AdaptedQty(AdaptedSetDepth + 20)
            End If
            If UBound(NoReset) < AdaptedSetDepth Then
                ReDim Preserve NoReset(AdaptedSetDepth + 20)
            End If
            AdaptedQty(AdaptedSetDepth) = Quantity
            NoReset(AdaptedSetDepth) = IsUnitary

            ' Each remaining row is a candidate child. AdaptedSetDepth tracks the depth of the
            ' previous accepted row.
            Do While SingularRead.Read
                RowID = SingularRead.GetInt64(SingularRead.GetOrdinal("RowID"))
                QuantityPerUnit = SingularRead.GetDouble(SingularRead.GetOrdinal("QuantityPerUnit"))
                LineNumber = SingularRead.GetInt32(SingularRead.GetOrdinal("LineNumber"))
                SetDepth = CInt(SingularRead("SetDepth"))
                ' The walk ends at the first row that skips a level, returns to the head's depth
                ' or shallower, or sits under a unitary parent. A row with LineNumber 100000 is
                ' exempt from the unitary check.
                If SetDepth > AdaptedSetDepth + 1 OrElse SetDepth <= CurrentDepth OrElse (NoReset(SetDepth - 1) AndAlso Not LineNumber = 100000) Then
                    Exit Do
                End If
                AdaptedSetDepth = SetDepth
                IsUnitary = If(SingularRead("ReferenceToInternalArticle").ToString.Trim = "", False, True)

                If UBound(AdaptedQty) < AdaptedSetDepth Then
                    ReDim Preserve AdaptedQty(AdaptedSetDepth + 20)
                End If
                If UBound(NoReset) < AdaptedSetDepth Then
                    ReDim Preserve NoReset(AdaptedSetDepth + 20)
                End If
                ' Since depth rises by at most one per row, slot SetDepth-1 always holds the
                ' nearest preceding line one level up. Example: head 10 at depth 1, child at depth
                ' 2 with per-unit 3 gives 30, grandchild at depth 3 with per-unit 2 gives 60, and
                ' the next depth-2 line with per-unit 4 gives 40.
                AdaptedQty(AdaptedSetDepth) = SingularRead.GetDouble(SingularRead.GetOrdinal("QuantityPerUnit")) * AdaptedQty(AdaptedSetDepth - 1)
                NoReset(AdaptedSetDepth) = IsUnitary
                If QuantityRep = "Quantity" Then
                    ' The row is touched only if its quantity really differs, so EditedCount is 0
                    ' for unchanged rows. A change flags the row's data and selling data as wrong,
                    ' and asks for recalculation only when an embedded workbook exists.
                    SingularCmd.CommandText = "UPDATE Minutes SET Quantity = @Quantity, DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END WHERE Rowid = " & RowID & " AND Quantity <> @Quantity"
                    AddParameter2Cmd(SingularCmd, "@Quantity", DbType.Double, 4, QuantityPerUnit * AdaptedQty(AdaptedSetDepth - 1))

                    EditedCount = SingularCmd.ExecuteNonQuery
                Else
                    IsAMinutes = False
                    ' Custom quantity columns can only be adjusted when they live in the extended
                    ' minutes data. Any other source shows a warning and returns False without
                    ' raising the event.
                    ColumnInfo = VarColsMinutes.Item(QuantityRep)
                    Select Case ColumnInfo.FromWhichTable
                        Case FromWhichTableEnum.DataMinutesExtended
                            PrecRes = AdjustFieldInDataMinuteExtended(SingularCmd, ColumnInfo.ColumnId, QuantityPerUnit * AdaptedQty(AdaptedSetDepth - 1), RowID, True, IsAMinutes)
                            If PrecRes Then
                                MinutesMsU = True
                            End If
                        Case Else
                            MyMsgBoxForAPI(My.Resources.DevQtyReplacement, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
                            SingularRead.Close()
                            SingularCmd.Dispose()
                            Return False
                    End Select
                End If
                ' Either way of updating sets MinutesMsU. It is cleared again after the line is
                ' recorded, so each row is judged on its own.
                If EditedCount > 0 Then
                    MinutesMsU = True
                End If
                If MinutesMsU Then
                    AdaptedQtyIsDone = True
                    LineLastChangedField = LineNumber
                    MinutesMsU = False
                End If
            Loop
        End If
        SingularRead.Close()

        SingularCmd.Dispose()

        ' The event fires once per call, not once per changed row.
        If AdaptedQtyIsDone Then
            RaiseEvent QuantityChangedInSet(taskindex, LineLastChangedField)
        End If

        Return AdaptedQtyIsDone
    End Function

End Class
End Namespace

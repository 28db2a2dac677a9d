' Reads quantity scenarios from the first sheet of a scenarios workbook and can apply one of them
' to the estimate's BoQ quantities. The workbook comes from the constructor argument or from the
' estimate's "#SCENARIOS#" blob. Each scenario is a column starting SplitColumns + 26 columns in.
' Row 1 holds a merged parent header, row 2 the scenario name, and from row 3 down column 0 holds
' the BoQ GUID for each quantity. GetAvailableScenarios lists and caches scenarios keyed "PARENT /
' NAME". ApplyScenarioToQuantityColumn and GetScenarioQuantityValues both call it first, so a
' missing workbook ends them early, and then rescan the sheet for the matching column.
Imports SpreadsheetGear
Imports Qdv.CommonApi

Namespace QDAPI
Public Class clScenarios
    Private workbook As SpreadsheetGear.IWorkbook = Nothing
    ''' <summary>
    ''' Filled on the first successful GetAvailableScenarios call and reused afterwards, so later
    ''' workbook changes aren't reflected.
    ''' </summary>
    Private availableSceanrios As Dictionary(Of String, scenarioInfo) = Nothing
    Private theEstimate As Estimate = Nothing

    Public Structure scenarioInfo
        Dim scenarioName As String
        Dim scenarioParentName As String
    End Structure

    ''' <summary>
    ''' If no workbook is passed in and the estimate holds no "#SCENARIOS#" blob, workbook stays
    ''' Nothing and every query returns its no-scenarios result.
    ''' </summary>
    Public Sub New(ByVal estimate As Estimate, Optional ByRef theWorkbook As SpreadsheetGear.IWorkbook = Nothing)
        theEstimate = estimate
        If IsNothing(theWorkbook) Then
            Dim binaryData As Byte()
            binaryData = estimate.GetBlobFromEnviron("#SCENARIOS#", 0, False)
            If Not IsNothing(binaryData) Then
                Dim tempWorkbook As IWorkbook = SpreadsheetGear.Factory.GetWorkbookSet.Workbooks.OpenFromMemory(binaryData)
                workbook = tempWorkbook
            End If
        Else
            workbook = theWorkbook
        End If
    End Sub

    Public Function GetAvailableScenarios() As Dictionary(Of String, scenarioInfo)
        If IsNothing(workbook) Then
            Return Nothing
        ElseIf Not IsNothing(availableSceanrios) Then
            Return availableSceanrios
        Else
            ' Cell indices are zero-based. With 2 split columns, scenarios start at column index
            ' 28.
            Dim firstColumn As Integer = workbook.Worksheets(0).WindowInfo.SplitColumns + 26
            Dim ScenariosToReturn As New Dictionary(Of String, scenarioInfo)
            For i As Integer = firstColumn To workbook.Worksheets(0).UsedRange.ColumnCount - 1
                If workbook.Worksheets(0).Cells(2, i).Text.Trim <> "" Then
                    Dim theScenario As New scenarioInfo
                    theScenario.scenarioName = workbook.Worksheets(0).Cells(2, i).Text.Trim
                    ' The parent name comes from the top-left cell of the merged area in row 1, so
                    ' all columns under one merged header share it.
                    theScenario.scenarioParentName = workbook.Worksheets(0).Cells(1, i).EntireMergeArea.Cells(0, 0).Text.Trim
                    ' Keys are upper-cased, and when two columns produce the same key the first
                    ' one is kept.
                    Dim scenariokey As String = theScenario.scenarioParentName.ToUpper & " / " & theScenario.scenarioName.ToUpper
                    If Not ScenariosToReturn.ContainsKey(scenariokey) Then
                        ScenariosToReturn.Add(scenariokey, theScenario)
                    End If
                End If
            Next
            availableSceanrios = ScenariosToReturn
            Return ScenariosToReturn
        End If
    End Function

    ''' <summary>
    ''' scenarioIdentifier must already be in upper-cased "PARENT / NAME" form, because it is
    ''' compared with = against a key built the same way.
    ''' </summary>
    Public Function ApplyScenarioToQuantityColumn(ByVal scenarioIdentifier As String) As ScenarioApplyToQuantityResult
        If IsNothing(GetAvailableScenarios()) Then
            Return ScenarioApplyToQuantityResult.NoScenariosSheetImported
        Else
            Dim firstColumn As Integer = workbook.Worksheets(0).WindowInfo.SplitColumns + 26
            Dim FoundScenario As Boolean = False
            For i As Integer = firstColumn To workbook.Worksheets(0).UsedRange.ColumnCount - 1
                If workbook.Worksheets(0).Cells(2, i).Text.Trim <> "" Then
                    Dim theScenario As New scenarioInfo
                    theScenario.scenarioName = workbook.Worksheets(0).Cells(2, i).Text.Trim
                    theScenario.scenarioParentName = workbook.Worksheets(0).Cells(1, i).EntireMergeArea.Cells(0, 0).Text.Trim
                    Dim scenariokey As String = theScenario.scenarioParentName.ToUpper & " / " & theScenario.scenarioName.ToUpper
                    If scenariokey = scenarioIdentifier Then
                        FoundScenario = True
                        Dim QuantitiesToApply As New Dictionary(Of String, Double)
                        'עכשיו נאסוף את כל הנתונים ממנו ונכניס לרשימת הערכים
                        For j As Integer = 3 To workbook.Worksheets(0).UsedRange.RowCount - 1
                            If workbook.Worksheets(0).Cells(j, 0).Text.Trim <> "" Then
                                ' Numbers are used as they are and empty cells count as 0. Any
                                ' other content aborts with ParseError before the database is
                                ' touched.
                                If workbook.Worksheets(0).Cells(j, i).ValueType = SpreadsheetGear.ValueType.Number Then
                                    QuantitiesToApply.Add(workbook.Worksheets(0).Cells(j, 0).Text.Trim, CDbl(workbook.Worksheets(0).Cells(j, i).Value))
                                ElseIf workbook.Worksheets(0).Cells(j, i).ValueType = SpreadsheetGear.ValueType.Empty Then
                                    QuantitiesToApply.Add(workbook.Worksheets(0).Cells(j, 0).Text.Trim, 0.0)
                                Else
                                    theEstimate.setScenarioCommentToQuantityColumn(scenarioIdentifier)
                                    theEstimate.MustBeSaved = True
                                    Return ScenarioApplyToQuantityResult.ParseError
                                End If
                            End If
                        Next
                        Dim Cmd As New System.Data.SQLite.SQLiteCommand
                        Cmd.Connection = theEstimate.EstimateConnection
                        ' Reads BoQ rows of progress statement 0 whose hex index starts with
                        ' "001".
                        Dim reader As System.Data.SQLite.SQLiteDataReader = theEstimate.GetReader("SELECT ROWID, BOQGuid, BOQQuantity, BOQHexIndex FROM BoQ WHERE ProgressStatementItBelongs = 0 AND BOQHexIndex LIKE '001%'")
                        Dim fieldsNotInScenario As Boolean = False
                        Dim PeriodIndexes As New Dictionary(Of String, Double)

                        While reader.Read
                            Dim BoqGuid As String = reader.GetString(reader.GetOrdinal("BOQGuid"))
                            Dim rowid As Long = reader.GetInt64(reader.GetOrdinal("ROWID"))
                            Dim BOQHexIndex As String = reader.GetString(reader.GetOrdinal("BOQHexIndex"))
                            ' A matched row gets the new quantity and is flagged for both cost and
                            ' selling recalculation. Any BoQ row without a scenario value turns
                            ' the result into a partial apply.
                            If QuantitiesToApply.ContainsKey(BoqGuid) Then
                                Cmd.CommandText = "UPDATE BoQ SET BOQQuantity = @BOQQuantity, BoqDataIsWrong = 1, BoqSellingDataIsWrong = 1 WHERE RowID = @RowID"
                                Cmd.Parameters.Clear()
                                Common.AddParameter2Cmd(Cmd, "@BOQQuantity", DbType.Double, 4, QuantitiesToApply.Item(BoqGuid))
                                Cmd.Parameters.AddWithValue("@RowID", rowid)
                                Cmd.ExecuteNonQuery()
                                ' Maps each updated row's hex index to its quantity so the WBS
                                ' sheet can be updated below.
                                PeriodIndexes.Add(BOQHexIndex, QuantitiesToApply.Item(BoqGuid))
                            Else
                                fieldsNotInScenario = True
                            End If
                        End While
                        reader.Close()
                        Cmd.Dispose()

                        Dim wbSheet As IWorksheet = theEstimate.WBSWorkbook.Worksheets(0)
                        ' Column 220 holds a 24-character hex index. On a matching row, the
                        ' quantity column (index 3) is overwritten to mirror the database.
                        For k As Integer = 2 To wbSheet.UsedRange.RowCount
                            If wbSheet.Cells(k, 220).Text.Trim.Length = 24 Then
                                If PeriodIndexes.ContainsKey(wbSheet.Cells(k, 220).Text.Trim) Then
                                    wbSheet.Cells(k, 3).Value = PeriodIndexes(wbSheet.Cells(k, 220).Text.Trim)
                                End If
                            End If
                        Next
                        ' Runs only after both the database and the WBS sheet hold the new
                        ' quantities.
                        theEstimate.RecalcInternalQuantities(False, "", True)

                        ' Both outcomes record the active scenario. The quantity-column comment
                        ' gets the identifier only when every BoQ row was covered, and is cleared
                        ' otherwise.
                        If Not fieldsNotInScenario Then
                            'החלה הושלמה בהצלחה
                            theEstimate.WriteGlobalVariable("SYS_Active_Scenario_Name", Estimate.EGlobalVarType.str, scenarioIdentifier, Estimate.EGlobalVarAccess.unprotected_read, True, True, False, False)
                            theEstimate.setScenarioCommentToQuantityColumn(scenarioIdentifier)
                            theEstimate.MustBeSaved = True
                            Return ScenarioApplyToQuantityResult.Succeeded
                        Else
                            'ההחלה נעשתה אבל לא הכל נקבע, כלומר יש שדות שנותרו בעבר שלא השתנו
                            theEstimate.WriteGlobalVariable("SYS_Active_Scenario_Name", Estimate.EGlobalVarType.str, scenarioIdentifier, Estimate.EGlobalVarAccess.unprotected_read, True, True, False, False)
                            theEstimate.setScenarioCommentToQuantityColumn("")
                            theEstimate.MustBeSaved = True
                            Return ScenarioApplyToQuantityResult.ErrorInApplyingOrSomeDataNotPresentInScenario
                        End If
                    End If
                End If
            Next
            ' A found scenario has already returned inside the loop, so reaching here means no
            ' column matched.
            If Not FoundScenario Then
                Return ScenarioApplyToQuantityResult.ScenarioNotFound
            End If
        End If
    End Function
    ''' <summary>
    ''' Scans the sheet like the apply method, but stores NaN for non-numeric, non-empty cells
    ''' instead of aborting. It returns Nothing when there is no workbook or no column matches.
    ''' </summary>
    Public Function GetScenarioQuantityValues(ByVal scenarioIdentifier As String) As Dictionary(Of String, Double)
        If IsNothing(GetAvailableScenarios()) Then
            Return Nothing
        Else
            Dim firstColumn As Integer = workbook.Worksheets(0).WindowInfo.SplitColumns + 26
            For i As Integer = firstColumn To workbook.Worksheets(0).UsedRange.ColumnCount - 1
                If workbook.Worksheets(0).Cells(2, i).Text.Trim <> "" Then
                    Dim theScenario As New scenarioInfo
                    theScenario.scenarioName = workbook.Worksheets(0).Cells(2, i).Text.Trim
                    theScenario.scenarioParentName = workbook.Worksheets(0).Cells(1, i).EntireMergeArea.Cells(0, 0).Text.Trim
                    Dim scenariokey As String = theScenario.scenarioParentName.ToUpper & " / " & theScenario.scenarioName.ToUpper
                    If scenariokey = scenarioIdentifier Then
                        Dim QuantitiesToApply As New Dictionary(Of String, Double)
                        'עכשיו נאסוף את כל הנתונים ממנו ונכניס לרשימת הערכים
                        For j As Integer = 3 To workbook.Worksheets(0).UsedRange.RowCount - 1
                            If workbook.Worksheets(0).Cells(j, 0).Text.Trim <> "" Then
                                If workbook.Worksheets(0).Cells(j, i).ValueType = SpreadsheetGear.ValueType.Number Then
                                    QuantitiesToApply.Add(workbook.Worksheets(0).Cells(j, 0).Text.Trim, CDbl(workbook.Worksheets(0).Cells(j, i).Value))
                                ElseIf workbook.Worksheets(0).Cells(j, i).ValueType = SpreadsheetGear.ValueType.Empty Then
                                    QuantitiesToApply.Add(workbook.Worksheets(0).Cells(j, 0).Text.Trim, 0.0)
                                Else
                                    QuantitiesToApply.Add(workbook.Worksheets(0).Cells(j, 0).Text.Trim, Double.NaN)
                                End If
                            End If
                        Next

                        Return QuantitiesToApply
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function
End Class
End Namespace

' Recomputes aggregated timeframe values of an estimate held in SQLite and writes them back to the
' stored rows. The SumQueries object passed in supplies, for each category, a template for the
' computed values, a template for the stored rows, the list of columns to copy and an adapter that
' reads and writes the stored rows. For each category with a non-empty template, the method fills
' one table with computed values and one with stored rows, sorted on the same keys. It reconciles
' the two tables and sends the result through that category's adapter. Minutes totals are matched
' by position, while every other category runs a merge walk that updates matching rows, inserts
' missing ones and deletes stale ones. The categories always run in the order written, and the PD
' category also needs a calculation flag.
Imports System.Data.SQLite
Imports Qdv.CommonApi.CommonProcedures
Imports QDAPI.Common
Imports QDAPI.Estimates
Imports QDAPI.Estimates.clEstimateRow

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Calculation"
    ''' <summary>
    ''' Calculates the values for all timeframes that contain the Parts
    ''' </summary>
    ''' <param name="queries">A object that contains all the required info and parameters for the tasks performed by this helper. There are the following Helpers:
    ''' <para>1. Calculation: In Estimate, it performs the sum of the totals of the children Parts</para>
    ''' <para>2. Evolution: In TimeFrames, it recalculates the Volumes and Values for Absolute or Percentual Evolution rows</para>
    ''' <para>3. PercentageTotals: In Assignments, it performs the sum of the Percentages in a Transformation .</para>
    ''' </param>
    ''' <param name="Whereclause">A where clause that could be applied to the queries
    ''' <para>1. Calculation: New WhereClause for CalculateSums, to calculate after a creation or duplication of Estimate</para>
    ''' <para>2. Evolution: ""</para>
    ''' <para>3. PercentageTotals: Timeframes' Tags</para>
    ''' </param>
    Private Sub CalculateSums(ByVal queries As Estimate.SumQueries, ByVal Whereclause As String)
        ' Local reference to the caller's SumQueries object. Every query template, field list and
        ' update adapter used below comes from it, so the stored rows are only written through
        ' those adapters.
        Dim tlqueries As SumQueries = queries
        ' One select adapter on the estimate connection, created with empty SQL, is reused for
        ' every computed-value query. Its command text is replaced before each Fill, and the Using
        ' block disposes it when the method ends.
        Using daCalcSums As New SQLiteDataAdapter("", EstimateConnection)
        ' Receives computed values. Later categories assign a new DataTable before filling, so
        ' columns from an earlier query cannot mix with the next query's result.
        Dim dtCalcSums As New DataTable
        'row 0
        Dim dtCalcRowsSum0Upd As DataTable

        'minutes.totals
        RaiseEvent Progress(ProgressEvents.CalculateMinutesTotals, "")

        'minutes.totals
        daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesSumQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY line0.TaskIndex"
        daCalcSums.Fill(dtCalcSums)
        ' With no computed totals, nothing is read or written for this step and stored totals keep
        ' their values.
        If dtCalcSums.Rows.Count > 0 Then
            dtCalcRowsSum0Upd = New DataTable
            ' Stored rows are sorted by TaskIndex as well, so the positional copy below pairs rows
            ' for the same task.
            tlqueries.daCalcRowsMinutesSumUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY TaskIndex"
            tlqueries.daCalcRowsMinutesSumUpd.Fill(dtCalcRowsSum0Upd)
            ' Totals are copied purely by position, so both tables must have the same row count.
            ' For example, 5 computed against 5 stored rows copy pairwise, while 5 against 4
            ' writes nothing for this step and only shows the mismatch message.
            If dtCalcRowsSum0Upd.Rows.Count = dtCalcSums.Rows.Count Then
                For I As Integer = 0 To dtCalcRowsSum0Upd.Rows.Count - 1
                    For Each sfd As String In tlqueries.FieldsMinutesSum
                        ' Only the columns listed in FieldsMinutesSum are overwritten. Keys and
                        ' any other columns of the stored row stay as they were read.
                        dtCalcRowsSum0Upd.Rows(I).Item(sfd) = dtCalcSums.Rows(I).Item(sfd)
                    Next
                Next
                ' Sends the modified rows back through the adapter owned by this category.
                tlqueries.daCalcRowsMinutesSumUpd.Update(dtCalcRowsSum0Upd)
            Else
                ' After the message, execution continues with the next category, so the other
                ' categories are still recalculated.
                MyMsgBoxForAPI(My.Resources.MismatchNumberOfRows, MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
            End If
        End If

        ' An empty template switches a category off. Every category below is guarded the same way,
        ' so a SumQueries object can enable any subset of them.
        If tlqueries.MinutesMTSumQuery <> "" Then
            'minutes.tasks.multiplyingtasks: Calculateset = "" no need as calculations set up at field level when set to ""
            dtCalcSums = New DataTable
            'RECALCULATE SUMS IN ALL COLUMNS OF ALL TIMEFRAME CELLS NOT ALREADY COVERED
            'THAT MATCH RELATION CONTAINED IN CALCULATESET. So long for ACCUMULATIONS,ASSIGNMENTS,.....
            'REMOVE CALCULATESET from setoffields
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesMTSumQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, SetOfFields"
            ' Computed rows sorted by IDInMinutes, then SetOfFields. The merge walk below only
            ' works because the stored rows use exactly the same order.
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            'RECALCULATE SUMS IN ALL COLUMNS OF ALL TIMEFRAME CELLS NOT ALREADY COVERED 
            'THAT MATCH RELATION CONTAINED IN CALCULATESET. So long for ACCUMULATIONS,ASSIGNMENTS,.....
            'REMOVE CALCULATESET from setoffields
            tlqueries.daCalcRowsMinutesMTSumUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesMTRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, SetOfFields"
            ' Stored rows for the same where clause. This table is updated in place, extended with
            ' new rows and trimmed, then written back as a whole.
            tlqueries.daCalcRowsMinutesMTSumUpd.Fill(dtCalcRowsSum0Upd)

            Dim I As Integer = 0
            'OJO MULTIPLES RESULTADOS: EN ESTE PLAN PENSAR Q IDINMINUTES tambien esta en dtCalcSums. De este manera si que se reinicia para cada idinminutes y la comparacion es valida...

            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Both keys are equal, so the stored row is refreshed with the computed field
                ' values and the walk moves to the next stored row.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso
                        dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso
                        dtCalcSums.Rows(J).Item("SetOfFields") = dtCalcRowsSum0Upd.Rows(I).Item("SetOfFields") Then
                    For Each sfd As String In tlqueries.FieldsMinutesMTSum
                        dtCalcRowsSum0Upd.Rows(I).Item(sfd) = dtCalcSums.Rows(J).Item(sfd)
                    Next
                    I += 1
                Else
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                        (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                         (dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso
                          dtCalcSums.Rows(J).Item("SetOfFields") > dtCalcRowsSum0Upd.Rows(I).Item("SetOfFields")))) Then
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("SetOfFields") = dtCalcSums.Rows(J).Item("SetOfFields")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        For Each sfd As String In tlqueries.FieldsMinutesMTSum
                            drCalcRowsSum0Upd.Item(sfd) = dtCalcSums.Rows(J).Item(sfd)
                        Next

                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            I += 1
                        End If
                        ' The added row keeps the Added state until Update, so it becomes an
                        ' insert.
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)

                    End If
                End If
                ' Moves to the next computed row after an update or an insert.
                J += 1
            End While
            ' Stored rows left after the walk had no computed counterpart and are deleted. The
            ' loop stops at the first row that is not Unchanged, which includes the rows appended
            ' above.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' One Update call writes the inserts, modifications and deletions collected in the
            ' table to the database.
            tlqueries.daCalcRowsMinutesMTSumUpd.Update(dtCalcRowsSum0Upd)
        End If

        ' Same keyed merge on IDInMinutes and SetOfFields as the block above. It uses the WF
        ' templates, adapter and FieldsMinutesWFSum column list.
        If tlqueries.MinutesWFSumQuery <> "" Then
            'minutes.tasks.workforce
            dtCalcSums = New DataTable
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesWFSumQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, SetOfFields"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesWFSumUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesWFRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, SetOfFields"
            tlqueries.daCalcRowsMinutesWFSumUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0

            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Equal IDInMinutes and SetOfFields: the listed WF columns are copied onto the
                ' stored row.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso
                        dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso
                        dtCalcSums.Rows(J).Item("SetOfFields") = dtCalcRowsSum0Upd.Rows(I).Item("SetOfFields") Then
                    For Each sfd As String In tlqueries.FieldsMinutesWFSum
                        dtCalcRowsSum0Upd.Rows(I).Item(sfd) = dtCalcSums.Rows(J).Item(sfd)
                    Next
                    I += 1
                Else
                    ' A stored row whose key sorts before the computed key can no longer be
                    ' matched and is marked deleted. J is kept for the retry.
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                          (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                           (dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso
                            dtCalcSums.Rows(J).Item("SetOfFields") > dtCalcRowsSum0Upd.Rows(I).Item("SetOfFields")))) Then
                        dtCalcRowsSum0Upd.Rows(I).Delete()

                        I += 1
                        Continue While
                    Else
                        ' A computed key with no stored row gets a new row carrying both keys and
                        ' the WF column values.
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()

                        drCalcRowsSum0Upd.Item("SetOfFields") = dtCalcSums.Rows(J).Item("SetOfFields")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")

                        For Each sfd As String In tlqueries.FieldsMinutesWFSum
                            drCalcRowsSum0Upd.Item(sfd) = dtCalcSums.Rows(J).Item(sfd)
                        Next

                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)

                    End If
                End If
                J += 1
            End While

            ' Deletes trailing stored rows that no computed row reached, stopping at the appended
            ' Added rows.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While

            ' Persists this category's changes before the next category is read.
            tlqueries.daCalcRowsMinutesWFSumUpd.Update(dtCalcRowsSum0Upd)
        End If

        'minutes
        If tlqueries.MinutesPLSumQuery <> "" Then
            'minutes.tasks.progress: Calculateset = "" no need as calculations set up at field level when set to ""
            dtCalcSums = New DataTable
            'RECALCULATE SUMS IN ALL COLUMNS OF ALL TIMEFRAME CELLS NOT ALREADY COVERED
            'THAT MATCH RELATION CONTAINED IN CALCULATESET. So long for ACCUMULATIONS,ASSIGNMENTS,.....
            'REMOVE CALCULATESET from setoffields
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesPLSumQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, SetOfFields"
            ' Third run of the IDInMinutes/SetOfFields merge, copying FieldsMinutesPLSum through
            ' the PL adapter.
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            'RECALCULATE SUMS IN ALL COLUMNS OF ALL TIMEFRAME CELLS NOT ALREADY COVERED 
            'THAT MATCH RELATION CONTAINED IN CALCULATESET. So long for ACCUMULATIONS,ASSIGNMENTS,.....
            'REMOVE CALCULATESET from setoffields
            tlqueries.daCalcRowsMinutesPLSumUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesPLRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, SetOfFields"
            tlqueries.daCalcRowsMinutesPLSumUpd.Fill(dtCalcRowsSum0Upd)

            Dim I As Integer = 0
            'OJO MULTIPLES RESULTADOS: EN ESTE PLAN PENSAR Q IDINMINUTES tambien esta en dtCalcSums. De este manera si que se reinicia para cada idinminutes y la comparacion es valida...

            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Matching keys refresh the stored row with the PL columns.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso
                        dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso
                        dtCalcSums.Rows(J).Item("SetOfFields") = dtCalcRowsSum0Upd.Rows(I).Item("SetOfFields") Then
                    For Each sfd As String In tlqueries.FieldsMinutesPLSum
                        dtCalcRowsSum0Upd.Rows(I).Item(sfd) = dtCalcSums.Rows(J).Item(sfd)
                    Next
                    I += 1
                Else
                    ' A stale stored row, smaller in key order and still Unchanged, is deleted
                    ' without consuming the computed row.
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                        (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                         (dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso
                          dtCalcSums.Rows(J).Item("SetOfFields") > dtCalcRowsSum0Upd.Rows(I).Item("SetOfFields")))) Then
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        ' A missing key becomes a new row with both keys and the PL column values.
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("SetOfFields") = dtCalcSums.Rows(J).Item("SetOfFields")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        For Each sfd As String In tlqueries.FieldsMinutesPLSum
                            drCalcRowsSum0Upd.Item(sfd) = dtCalcSums.Rows(J).Item(sfd)
                        Next

                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            ' Skips the new row only when it was appended at the current end
                            ' position.
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)

                    End If
                End If
                J += 1
            End While
            ' Any Unchanged stored rows not reached by the walk are removed.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Writes the PL changes through its own adapter.
            tlqueries.daCalcRowsMinutesPLSumUpd.Update(dtCalcRowsSum0Upd)
        End If

        ' Runs only when the CostAndTimeDetailsForTimeframes flag is set and a template exists.
        ' With the flag off, stored rows of this category are neither refreshed nor removed.
        If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) AndAlso tlqueries.MinutesPDSumQuery <> "" Then
            dtCalcSums = New DataTable
            ' The key has three parts here, IDInMinutes, ColumnID and Position, and both queries
            ' must sort by all three in this order.
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesPDSumQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID, Position"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesPDSumUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesPDRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID, Position"
            tlqueries.daCalcRowsMinutesPDSumUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0
            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' A match needs all three key parts equal, and only the Value column is copied.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") AndAlso dtCalcSums.Rows(J).Item("Position") = dtCalcRowsSum0Upd.Rows(I).Item("Position") Then
                    dtCalcRowsSum0Upd.Rows(I).Item("Value") = dtCalcSums.Rows(J).Item("Value")
                    I += 1
                Else
                    ' Lexicographic comparison of the three keys, relying on AndAlso binding
                    ' tighter than OrElse. For example, computed (5,2,1) against stored (5,1,9)
                    ' deletes the stored row, because ColumnID 2 > 1 decides before Position is
                    ' looked at.
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                            (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") > dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") AndAlso dtCalcSums.Rows(J).Item("Position") > dtCalcRowsSum0Upd.Rows(I).Item("Position"))) Then
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        ' New rows also take SetOfFields from the computed row, although
                        ' SetOfFields is not part of the matching key here.
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("ColumnID") = dtCalcSums.Rows(J).Item("ColumnID")
                        drCalcRowsSum0Upd.Item("SetOfFields") = dtCalcSums.Rows(J).Item("SetOfFields")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        drCalcRowsSum0Upd.Item("Position") = dtCalcSums.Rows(J).Item("Position")
                        drCalcRowsSum0Upd.Item("Value") = dtCalcSums.Rows(J).Item("Value")

                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            ' Same end-of-table adjustment as in the other categories, so the new
                            ' row is not revisited.
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)

                    End If
                End If
                J += 1
            End While
            ' Removes stored rows beyond the last computed key.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Persists the PD changes.
            tlqueries.daCalcRowsMinutesPDSumUpd.Update(dtCalcRowsSum0Upd)

        End If

        'minutes
        If tlqueries.MinutesXTSumQuery <> "" Then
            ' Keyed on IDInMinutes and ColumnID, and only NumericValues is carried over.
            dtCalcSums = New DataTable
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTSumQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesXTSumUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            tlqueries.daCalcRowsMinutesXTSumUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0

            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Both key parts equal: the stored NumericValues is replaced by the computed one.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") Then
                    dtCalcRowsSum0Upd.Rows(I).Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                    I += 1
                Else
                    ' A stored row whose (IDInMinutes, ColumnID) sorts before the computed pair is
                    ' stale and is deleted.
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                            (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") > dtCalcRowsSum0Upd.Rows(I).Item("ColumnID"))) Then
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        ' A missing (IDInMinutes, ColumnID) pair is inserted with its computed
                        ' NumericValues.
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("ColumnID") = dtCalcSums.Rows(J).Item("ColumnID")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        drCalcRowsSum0Upd.Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)
                    End If
                End If
                J += 1
            End While
            ' Removes stored rows the walk never reached.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Persists the XT sum changes.
            tlqueries.daCalcRowsMinutesXTSumUpd.Update(dtCalcRowsSum0Upd)
        End If

        'minutes
        If tlqueries.MinutesXTMinMaxQuery <> "" Then 'minutes or any row different from task are text fields, double obstaculizates.
            ' Text cells are merged on IDInMinutes and ColumnID. The stored TextValue is derived
            ' from the computed TextValueMin and TextValueMax columns.
            dtCalcSums = New DataTable
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMinMaxQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesXTMinMaxUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMinMaxRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            tlqueries.daCalcRowsMinutesXTMinMaxUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0
            Dim J = 0
            While J < dtCalcSums.Rows.Count
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") Then
                    ' When min and max agree, the aggregated texts compared equal and that text is
                    ' stored. Otherwise "~" marks mixed content. For example, A and A give A,
                    ' while A and B give min A, max B and so "~".
                    If dtCalcSums.Rows(J).Item("TextValueMin") = dtCalcSums.Rows(J).Item("TextValueMax") Then
                        dtCalcRowsSum0Upd.Rows(I).Item("TextValue") = dtCalcSums.Rows(J).Item("TextValueMin")
                    Else
                        dtCalcRowsSum0Upd.Rows(I).Item("TextValue") = "~"
                    End If
                    I += 1
                Else
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                            (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") > dtCalcRowsSum0Upd.Rows(I).Item("ColumnID"))) Then
                        ' A stale stored text row is deleted the same way as in the numeric
                        ' categories.
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("ColumnID") = dtCalcSums.Rows(J).Item("ColumnID")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        ' New rows get their TextValue from the same min/max rule as matched rows.
                        If dtCalcSums.Rows(J).Item("TextValueMin") = dtCalcSums.Rows(J).Item("TextValueMax") Then
                            drCalcRowsSum0Upd.Item("TextValue") = dtCalcSums.Rows(J).Item("TextValueMin")
                        Else
                            drCalcRowsSum0Upd.Item("TextValue") = "~"
                        End If

                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)
                    End If
                End If
                J += 1
            End While
            ' Deletes unreached stored text rows.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Persists the text min/max changes.
            tlqueries.daCalcRowsMinutesXTMinMaxUpd.Update(dtCalcRowsSum0Upd)
        End If

        'minutes
        If tlqueries.MinutesXTMinQuery <> "" Then 'minutes or any row different from task are text fields, double obstaculizates.
            ' Same two-key merge as the XT sum block, fed by the Min template. The aggregation
            ' itself is done by the query, and only NumericValues is copied.
            dtCalcSums = New DataTable
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMinQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesXTMinUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMinRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            tlqueries.daCalcRowsMinutesXTMinUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0
            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Equal keys: copy the computed NumericValues.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") Then
                    dtCalcRowsSum0Upd.Rows(I).Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                    I += 1
                Else
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                            (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") > dtCalcRowsSum0Upd.Rows(I).Item("ColumnID"))) Then
                        ' A smaller stored key means the row is stale, so it is deleted while J
                        ' stays put.
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("ColumnID") = dtCalcSums.Rows(J).Item("ColumnID")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        drCalcRowsSum0Upd.Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            ' Skips the new row when it was appended at index I.
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)
                    End If
                End If
                J += 1
            End While
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Persists the XT min changes.
            tlqueries.daCalcRowsMinutesXTMinUpd.Update(dtCalcRowsSum0Upd)
        End If

        'minutes
        If tlqueries.MinutesXTMaxQuery <> "" Then 'minutes or any row different from task are text fields, double obstaculizates.
            ' Two-key merge fed by the Max template, copying only NumericValues.
            dtCalcSums = New DataTable
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMaxQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesXTMaxUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMaxRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            tlqueries.daCalcRowsMinutesXTMaxUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0
            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Equal keys: copy the computed NumericValues.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") Then
                    dtCalcRowsSum0Upd.Rows(I).Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                    I += 1
                Else
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                            (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") > dtCalcRowsSum0Upd.Rows(I).Item("ColumnID"))) Then
                        ' A smaller stored key means the row is stale, so it is deleted while J
                        ' stays put.
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("ColumnID") = dtCalcSums.Rows(J).Item("ColumnID")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        drCalcRowsSum0Upd.Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            ' Skips the new row when it was appended at index I.
                            I += 1
                        End If
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)
                    End If
                End If
                J += 1
            End While
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Persists the XT max changes.
            tlqueries.daCalcRowsMinutesXTMaxUpd.Update(dtCalcRowsSum0Upd)
        End If

        'minutes
        If tlqueries.MinutesXTMinDateQuery <> "" Then 'minutes or any row different from task are text fields, double obstaculizates.
            ' Two-key merge fed by the MinDate template. Like the other XT numeric steps, it
            ' stores the computed NumericValues.
            dtCalcSums = New DataTable
            daCalcSums.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMinDateQuery, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            daCalcSums.Fill(dtCalcSums)
            dtCalcRowsSum0Upd = New DataTable
            tlqueries.daCalcRowsMinutesXTMinDateUpd.SelectCommand.CommandText = String.Format(tlqueries.MinutesXTMinDateRow0Query, TheCurrentProgressStatement, Whereclause) & " ORDER BY IDInMinutes, ColumnID"
            tlqueries.daCalcRowsMinutesXTMinDateUpd.Fill(dtCalcRowsSum0Upd)
            Dim I = 0
            Dim J = 0
            While J < dtCalcSums.Rows.Count
                ' Equal keys: copy the computed NumericValues.
                If dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") = dtCalcRowsSum0Upd.Rows(I).Item("ColumnID") Then
                    dtCalcRowsSum0Upd.Rows(I).Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                    I += 1
                Else
                    If (dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged AndAlso
                            (dtCalcSums.Rows(J).Item("IDInMinutes") > dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") OrElse
                            dtCalcSums.Rows(J).Item("IDInMinutes") = dtCalcRowsSum0Upd.Rows(I).Item("IDInMinutes") AndAlso dtCalcSums.Rows(J).Item("ColumnID") > dtCalcRowsSum0Upd.Rows(I).Item("ColumnID"))) Then
                        ' A smaller stored key means the row is stale, so it is deleted while J
                        ' stays put.
                        dtCalcRowsSum0Upd.Rows(I).Delete()
                        I += 1
                        Continue While
                    Else
                        Dim drCalcRowsSum0Upd As DataRow = Nothing
                        drCalcRowsSum0Upd = dtCalcRowsSum0Upd.NewRow()
                        drCalcRowsSum0Upd.Item("ColumnID") = dtCalcSums.Rows(J).Item("ColumnID")
                        drCalcRowsSum0Upd.Item("IDInMinutes") = dtCalcSums.Rows(J).Item("IDInMinutes")
                        drCalcRowsSum0Upd.Item("NumericValues") = dtCalcSums.Rows(J).Item("NumericValues")
                        'nested timeframes, reemplaza nested por Minutes
                        If dtCalcRowsSum0Upd.Rows.Count = I Then
                            I += 1
                        End If
                        ' The new row keeps the Added state and becomes an insert on Update.
                        dtCalcRowsSum0Upd.Rows.Add(drCalcRowsSum0Upd)
                    End If
                End If
                J += 1
            End While
            ' Deletes unreached stored rows.
            While dtCalcRowsSum0Upd.Rows.Count > I AndAlso dtCalcRowsSum0Upd.Rows(I).RowState = DataRowState.Unchanged
                dtCalcRowsSum0Upd.Rows(I).Delete()
                I += 1
            End While
            ' Persists the last category. Each category has been written separately by this point.
            tlqueries.daCalcRowsMinutesXTMinDateUpd.Update(dtCalcRowsSum0Upd)
        End If

        ' Clears only the local reference. The caller's SumQueries object and its adapters stay
        ' alive and are not disposed here.
        tlqueries = Nothing
        End Using

    End Sub


#End Region


End Class
End Namespace

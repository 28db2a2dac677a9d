' Keeps the title rows of overhead and planner worksheets grouped, inserts template columns into
' those sheets, books Gantt resources against a per-resource load timeline, builds the estimate's
' column DTO, recalculates planner-detail rows through SQLite, rebuilds the database tree and
' writes scenario comments. Column insertion depends on the title helpers: UnmergeTitles runs
' before columns are inserted or deleted, and MergeTitles regroups the titles afterwards.
' TryAssigningResource attaches a relation, recalculates the task and then hands the result to
' AdaptAssignation, which checks capacity on a copy of the timeline; every failure removes the
' relation again. CalculatePlDetailFields opens a transaction only when none is active and commits
' only the one it opened.
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports KS.Gantt
Imports LorsaTro.Common
Imports Generic = System.Collections.Generic
Imports Qdv.CommonApi
Imports DataContracts
Imports Qdv.UserApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Breaks the merges in rows 4 and 5 for each removable column, from the one after the last
    ''' non-removable column up to the last column. It then copies the first cell's formats back
    ''' over the old merged range, so each column keeps the group's look. Nothing happens unless
    ''' there are at least two removable columns.
    ''' </summary>
    Public Shared Sub UnmergeTitles(sheet As IWorksheet)
        Dim LastNonRemovableColumn As Integer = GetLastNonRemovableColumn(sheet)
        Dim LastColumn As Integer = GetLastColumn(sheet)
        If LastColumn > LastNonRemovableColumn + 1 Then
            For Col As Integer = LastNonRemovableColumn + 1 To LastColumn
                If sheet.Cells(4, Col).MergeArea.ColumnCount > 1 Then
                    ' The range is captured before unmerging because afterwards MergeArea is only
                    ' the single cell, and the format copy needs the whole former span.
                    Dim r As IRange = sheet.Cells(4, Col).MergeArea
                    CommonUtility.SafeUnMergeRange(sheet.Cells(4, Col).MergeArea)
                    sheet.Cells(4, Col).Copy(r, PasteType.Formats)
                End If
                If sheet.Cells(5, Col).MergeArea.ColumnCount > 1 Then
                    Dim r As IRange = sheet.Cells(5, Col).MergeArea
                    ' Clears the left border that MergeTitles puts on row-5 groups, so that it
                    ' does not remain on the first cell after the unmerge.
                    sheet.Cells(5, Col).MergeArea.Borders(BordersIndex.EdgeLeft).LineStyle = LineStyle.None
                    CommonUtility.SafeUnMergeRange(sheet.Cells(5, Col).MergeArea)
                    sheet.Cells(5, Col).Copy(r, PasteType.Formats)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unmerges first and then walks the removable columns left to right, with CurrentCol marking
    ''' the start of the current group. A free-set column, one whose cell at LastRow+5 reads
    ''' FREE_SET, stays in its group while the row-4 text matches. Any other column stays in its
    ''' group while the row-7 and row-8 texts match. When a group ends, it is merged if it spans
    ''' more than one column.
    ''' </summary>
    Public Shared Sub MergeTitles(sheet As IWorksheet)
        Call UnmergeTitles(sheet)
        Dim LastNonRemovableColumn As Integer = GetLastNonRemovableColumn(sheet)
        Dim LastColumn As Integer = GetLastColumn(sheet)
        Dim LastRow As Integer = GetLastRow(sheet)
        If LastColumn > LastNonRemovableColumn + 1 Then
            Dim CurrentCol As Integer = LastNonRemovableColumn + 1
            Dim CurrentColIsFreeSet As Boolean = If(sheet.Cells(LastRow + 5, LastNonRemovableColumn + 1).Text = "FREE_SET", True, False)
            Dim FieldKindTitle As String = sheet.Cells(4, LastNonRemovableColumn + 1).Text
            Dim RepTitle As String = sheet.Cells(7, LastNonRemovableColumn + 1).Text
            Dim MagColumnTitle As String = sheet.Cells(8, LastNonRemovableColumn + 1).Text
            ' Merges happen only when a group ends, so the loop goes one column past LastColumn to
            ' let the last group be compared with the column after it.
            For Col As Integer = LastNonRemovableColumn + 2 To LastColumn + 1
                Dim Col1IsFreeSet As Boolean = If(sheet.Cells(LastRow + 5, Col).Text = "FREE_SET", True, False)
                ' A free-set column with the same row-4 title as a free-set group extends that
                ' group, so nothing is done and CurrentCol stays put.
                If Not (CurrentColIsFreeSet And Col1IsFreeSet And sheet.Cells(4, Col).Text = FieldKindTitle) Then
                    ' Only row 4 is merged for a free set, because its row-5 cells hold the
                    ' individual field titles.
                    If CurrentColIsFreeSet Then
                        If CInt(Col - 1) > CurrentCol Then CommonUtility.SafeMergeRange(sheet.Cells(4, CurrentCol, 4, Col - 1))
                        CurrentCol = Col
                        CurrentColIsFreeSet = If(sheet.Cells(LastRow + 5, Col).Text = "FREE_SET", True, False)
                        FieldKindTitle = sheet.Cells(4, Col).Text
                        RepTitle = sheet.Cells(7, Col).Text
                        MagColumnTitle = sheet.Cells(8, Col).Text
                    Else
                        ' The empty Then branch lets a non-free-set column join the group.
                        ' Example: columns 10 and 11 share rows 7 and 8 and column 12 differs, so
                        ' at Col 12 rows 4 and 5 are merged over 10..11 and the next group starts
                        ' at 12.
                        If RepTitle = sheet.Cells(7, Col).Text _
                         AndAlso MagColumnTitle = sheet.Cells(8, Col).Text _
                         AndAlso Not Col1IsFreeSet Then
                        Else
                            If CInt(Col - 1) > CurrentCol Then
                                CommonUtility.SafeMergeRange(sheet.Cells(4, CurrentCol, 4, Col - 1))
                                CommonUtility.SafeMergeRange(sheet.Cells(5, CurrentCol, 5, Col - 1))
                                sheet.Cells(5, CurrentCol).MergeArea.Borders(BordersIndex.EdgeLeft).LineStyle = LineStyle.Continuous
                            End If
                            CurrentCol = Col
                            CurrentColIsFreeSet = If(sheet.Cells(LastRow + 5, Col).Text = "FREE_SET", True, False)
                            FieldKindTitle = sheet.Cells(4, Col).Text
                            RepTitle = sheet.Cells(7, Col).Text
                            MagColumnTitle = sheet.Cells(8, Col).Text
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Public Function OvHInsertColumnsAndSets(SheetID As String, KindOfColumn As KindOfColumns, InsertAt As Integer, Optional NrCols As Integer = 1, Optional Sheet As IWorksheet = Nothing) As Integer
        'inserts one or more columns at col InsertAt in the planner overhead sheet indicated by SheetID
        'if the there is no sheet provided. If Sheet is Nothing, the sheet with SheetID as Component Dimension will be modified
        'if InsertAt does not exist the columns will be inserted at the end
        'if InsertAt exists, all columns will be inserted before InsertAt
        'if InsertAt belongs to a merged free set of fields the columns will be inserted before the complete set
        OvHInsertColumnsAndSets = -1
        ' A set of fields always takes five columns, which matches the five template columns IO:IS
        ' copied below, whatever NrCols was passed.
        If KindOfColumn = KindOfColumns.SetOfFieldsColumns Then NrCols = 5
        If Sheet Is Nothing Then
            For Each WorkSheet As IWorksheet In GetOverheadWorkbook.Worksheets
                ' Sheets marked TEMPLATE in IV3 are skipped, and if several sheets carry SheetID
                ' in IV4, the last one in workbook order is used.
                If WorkSheet.Cells("IV3").Text <> "TEMPLATE" Then
                    If WorkSheet.Cells("IV4").Text = SheetID Then Sheet = WorkSheet
                End If
            Next
            If Sheet Is Nothing Then Exit Function
        End If
        If CanAddColumns(Sheet) Then
            Sheet.Unprotect("")
            Dim LastNonRemovableColumn As Integer = GetLastNonRemovableColumn(Sheet)
            Dim LastColumn As Integer = GetLastColumn(Sheet)
            Dim ColumnKind As SortOfColumn = GetColumnKind(Sheet, InsertAt)
            ' Only positions from the first removable column up to one past the last column are
            ' accepted; any other InsertAt appends the columns after the last column.
            If InsertAt > LastNonRemovableColumn And InsertAt <= (LastColumn + 1) Then
                If Sheet.Range(4, InsertAt).MergeArea.ColumnCount > 1 And ColumnKind = SortOfColumn.BelongsToOfAFreeSetOfField Then
                    InsertAt = Sheet.Range(4, InsertAt).MergeArea.Column
                End If
            Else
                InsertAt = LastColumn + 1
            End If
            ' Example: with LastColumn 200 and five columns to insert, 205 is below 220 and the
            ' insert goes ahead; with LastColumn 216 it would reach 221, so error 30215 is thrown.
            If LastColumn >= 0 And LastColumn + NrCols < 220 Then ' Sureness There is Still One Column Left

                UnmergeTitles(Sheet)
                ' Titles are unmerged first so that the insert does not cut through merged ranges;
                ' MergeTitles rebuilds them afterwards.
                Sheet.Range(1, InsertAt, 1, InsertAt + NrCols - 1).EntireColumn.Insert()
                ' The insert pushed every column to its right, including the template columns,
                ' NrCols places along. Deleting NrCols empty columns just past the data, after a
                ' one-column gap, shifts the templates back to their fixed addresses IE, IO:IS and
                ' IU, which the copies below use.
                Sheet.Range(1, LastColumn + NrCols + 2, 1, LastColumn + NrCols * 2 + 1).EntireColumn.Delete()

                Select Case KindOfColumn
                    Case KindOfColumns.ReturnDataColumn
                        For i As Integer = InsertAt To InsertAt + NrCols - 1
                            ' The return-data template is copied column by column into each new
                            ' column.
                            Sheet.Range("IU1").EntireColumn.Copy(Sheet.Range(1, i).EntireColumn)
                        Next
                    Case KindOfColumns.FreeColumn, KindOfColumns.SetFactorsColumn, KindOfColumns.SlaveListColumn
                        ' A single template column is copied across the whole new span in one
                        ' call.
                        Sheet.Range("IE1").EntireColumn.Copy(Sheet.Range(1, InsertAt, 1, InsertAt + NrCols - 1).EntireColumn)
                    Case KindOfColumns.SetOfFieldsColumns
                        Sheet.Range("IO1:IS1").EntireColumn.Copy(Sheet.Range(1, InsertAt, 1, InsertAt + 4).EntireColumn)
                End Select
                ' The template columns may be hidden, so the copied columns are made visible.
                Sheet.Range(1, InsertAt, 1, InsertAt + NrCols - 1).EntireColumn.Hidden = False
                ' With four panes (frozen rows and columns), the scrolling pane is moved back when
                ' it has scrolled past the insert point, so the new columns come into view.
                If Sheet.WindowInfo.Panes.Count = 4 Then
                    If Sheet.WindowInfo.Panes(3).ScrollColumn > InsertAt Then Sheet.WindowInfo.Panes(3).ScrollColumn = InsertAt
                End If
                MergeTitles(Sheet)
                ' For list-box sheets with A10 set to True, the same insertion is repeated on each
                ' sheet sharing this IV4 value and having a non-empty IV5. It reuses InsertAt and
                ' LastColumn from this sheet, so those sheets must have the same column layout.
                If Sheet.Cells("IV2").Text = "LIST BOX" AndAlso Sheet.Cells("A10").Value = True Then
                    For Each WS As IWorksheet In Sheet.Workbook.Worksheets
                        If WS.Cells("IV4").Text = Sheet.Cells("IV4").Text Then
                            If WS.Cells("IV5").Text <> "" Then
                                WS.Unprotect("")
                                UnmergeTitles(WS)
                                WS.Range(1, InsertAt, 1, InsertAt + NrCols - 1).EntireColumn.Insert()
                                WS.Range(1, LastColumn + NrCols + 2, 1, LastColumn + NrCols * 2 + 1).EntireColumn.Delete()
                                Select Case KindOfColumn
                                    Case KindOfColumns.ReturnDataColumn
                                        For i As Integer = InsertAt To InsertAt + NrCols - 1
                                            WS.Range("IU1").EntireColumn.Copy(WS.Range(1, i).EntireColumn)
                                        Next
                                    Case KindOfColumns.FreeColumn, KindOfColumns.SetFactorsColumn, KindOfColumns.SlaveListColumn
                                        WS.Range("IE1").EntireColumn.Copy(WS.Range(1, InsertAt, 1, InsertAt + NrCols - 1).EntireColumn)
                                    Case KindOfColumns.SetOfFieldsColumns
                                        WS.Range("IO1:IS1").EntireColumn.Copy(WS.Range(1, InsertAt, 1, InsertAt + 4).EntireColumn)
                                End Select
                                WS.Range(1, InsertAt, 1, InsertAt + NrCols - 1).EntireColumn.Hidden = False
                                MergeTitles(WS)
                                WS.Protect("")
                            End If
                        End If
                    Next
                End If
                ' A successful insertion returns the column where the new columns start, which may
                ' differ from the InsertAt that was passed in.
                OvHInsertColumnsAndSets = InsertAt
            Else
                Throw New QDAPIException(30215, "")
            End If
        Else
            Throw New QDAPIException(30214, "")
        End If
        ' On planner sheets, rows 10 and 11 of columns 3 to 200 are unlocked and coloured again
        ' after each insertion, so they stay editable once the sheet is protected below.
        If Sheet.Cells("IV2").Text = "PLANNER" Then
            Sheet.Cells(10, 3, 11, 200).Locked = False
            Sheet.Cells(10, 3, 11, 200).Interior.ColorIndex = 34
        End If
        Sheet.Protect("")
    End Function

    ''' <summary>
    ''' Attaches the resource to the task and work item at the given factor and recalculates. If
    ''' either collection refuses the relation, the count does not change, and the method undoes its
    ''' change and returns False. If the work hours then exceed the target, factor is rescaled by
    ''' interpolation: with 8 old hours, 16 new hours and 12 wanted, factor = (12-8)/(16-8) = 0.5.
    ''' The new factor is written back ByRef even when reduced factors are not allowed and False is
    ''' returned.
    ''' </summary>
    Private Function TryAssigningResource(ResourceItem As ResourceItem, taskitem As TaskItem, workitem As WorkItem, work As Double, ResourceItems As Generic.Dictionary(Of ResourceItem, Generic.SortedList(Of Date, Double)), ByRef factor As Double, ReducedFactorAllowed As Boolean) As Boolean
        Dim resrel As New ResourceRelation(ResourceItem, factor)
        Dim c1 As Integer = taskitem.Resources.Count
        taskitem.Resources.Add(resrel)
        If taskitem.Resources.Count = c1 Then Return False
        Dim c2 As Integer = workitem.AssignedResources.Count
        workitem.AssignedResources.Add(resrel)
        Dim oldworkhours As Double = workitem.WorkHours
        taskitem.Recalculate(True)
        ' At this point only the task list holds the relation, because the work item rejected it,
        ' so only the task needs undoing.
        If workitem.AssignedResources.Count = c2 Then
            taskitem.Resources.Remove(resrel)
            taskitem.Recalculate(True)
            Return False
        End If
        ' Both values are rounded to four decimals so that floating-point noise in the
        ' recalculation does not count as going over the target.
        If Math.Round(workitem.WorkHours, 4) > Math.Round(work, 4) Then
            Dim newworkhours As Double = workitem.WorkHours
            factor = (work - oldworkhours) / (newworkhours - oldworkhours)
            If ReducedFactorAllowed Then
                resrel.ProposedUnit = factor
                taskitem.Recalculate(True)
            Else
                taskitem.Resources.Remove(resrel)
                workitem.AssignedResources.Remove(resrel)
                taskitem.Recalculate(True)
                Return False
            End If
        End If
        ' The capacity check runs last, after the work hours are settled, because it reads the
        ' relation's final Unit.
        If AdaptAssignation(ResourceItems, ResourceItem, taskitem, resrel) Then
            Return True
        Else
            taskitem.Resources.Remove(resrel)
            workitem.AssignedResources.Remove(resrel)
            taskitem.Recalculate(True)
            Return False
        End If
    End Function
    ''' <summary>
    ''' Keeps, for each resource, a sorted list that maps a date to the total load starting at that
    ''' date, with 0 marking the end of the load. The relation's Unit is added over the task's
    ''' start-to-end span, and False is returned if the load goes above 1 at any point. Example:
    ''' {1:0.5, 5:0} plus a task from 3 to 7 with Unit 0.4 gives {1:0.5, 3:0.9, 5:0.4, 7:0}; with
    ''' Unit 0.6 the load at 3 would be 1.1, so False is returned.
    ''' </summary>
    Private Function AdaptAssignation(ResourceItems As Generic.Dictionary(Of ResourceItem, Generic.SortedList(Of Date, Double)), ResourceItem As ResourceItem, TaskItem As TaskItem, ResourceRelation As ResourceRelation) As Boolean
        If Not ResourceItems.ContainsKey(ResourceItem) Then
            ResourceItems.Add(ResourceItem, New Generic.SortedList(Of Date, Double)())
        End If
        Dim sl As Generic.SortedList(Of Date, Double) = ResourceItems(ResourceItem)
        If sl.Count = 0 Then
            'add start- and end-dates with units 1 and 0
            sl.Add(TaskItem.StartDate, ResourceRelation.Unit)
            sl.Add(TaskItem.EndDate, 0)
        Else
            ' All changes are made on a copy, so an early False leaves the stored timeline as it
            ' was.
            Dim slModif As New Generic.SortedList(Of Date, Double)(sl)
            Dim currentdate As Date
            Dim previousunit As Double = 0
            Dim startdateAdded As Boolean = False
            Dim addstartdatearoundhere As Boolean = False
            For i As Integer = 0 To sl.Count - 1
                currentdate = sl.Keys(i)
                If TaskItem.StartDate < currentdate Then
                    slModif.Add(TaskItem.StartDate, previousunit + ResourceRelation.Unit)
                    If slModif(TaskItem.StartDate) > 1 Then Return False
                    ' Inserting the start date ahead of sl key i places it at index i in slModif,
                    ' so moving i past it makes the inner loop start at the first key after the
                    ' start.
                    i += 1
                    startdateAdded = True
                ElseIf TaskItem.StartDate = currentdate Then
                    previousunit = slModif(currentdate)
                    slModif(currentdate) = slModif(currentdate) + ResourceRelation.Unit
                    If slModif(currentdate) > 1 Then Return False
                    i += 1
                    startdateAdded = True
                Else
                    ' Keys before the task start only update the running load, so an inserted
                    ' start date inherits the load that is active at that moment.
                    previousunit = slModif(currentdate)
                    Continue For
                End If

                For j As Integer = i To slModif.Count - 1
                    currentdate = slModif.Keys(j)
                    If TaskItem.EndDate > currentdate Then
                        previousunit = slModif(currentdate)
                        slModif(currentdate) = slModif(currentdate) + ResourceRelation.Unit
                        If slModif(currentdate) > 1 Then Return False
                        Continue For
                    ElseIf TaskItem.EndDate < currentdate Then
                        ' When the task ends between two keys, the load that was running before
                        ' the end resumes, so the end date gets previousunit rather than 0.
                        slModif.Add(TaskItem.EndDate, previousunit)
                        addstartdatearoundhere = True
                        Exit For
                    ElseIf TaskItem.EndDate = currentdate Then
                        addstartdatearoundhere = True
                        Exit For
                    End If
                Next
                ' Only the first key at or after the start is handled by the outer loop; the inner
                ' loop has already covered the rest of the task span.
                Exit For
            Next
            ' If the task starts after every existing date, it opens a new segment that carries
            ' only its own Unit.
            If Not startdateAdded Then
                slModif.Add(TaskItem.StartDate, ResourceRelation.Unit)
            End If
            ' If the task ends after every existing date, a closing 0 entry is added.
            If Not addstartdatearoundhere Then
                slModif.Add(TaskItem.EndDate, 0)
            End If
            'now replace old date
            ResourceItems(ResourceItem) = slModif
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses the supplied column map, or builds the Minutes view map when Nothing is passed. Each
    ''' column DTO is kept, and each DataMinutesPLDetail column also gets one copy per time-frame
    ''' row, carrying TimeFrameIndex and the two period texts. WBS columns, the two percent display
    ''' flags and the WBS field comments are added to the result.
    ''' </summary>
    Public Function GetDTO(ByVal minutesVarCols As Generic.Dictionary(Of String, ColumnDefiner)) As EstimateDTO
        Dim MCols As Generic.Dictionary(Of String, ColumnDefiner).ValueCollection = If(minutesVarCols, GetColumnDefinitionMap(View.Minutes, False, "")).Values
        Dim colDTOs = From cd As ColumnDefiner In MCols Select dto = cd.GetDTO
        Dim lst As Generic.List(Of ColumnDefinerDTO) = colDTOs.ToList
        ' colDTOs is a LINQ query, so looping over it again calls cd.GetDTO a second time for each
        ' column.
        For Each dt As ColumnDefinerDTO In colDTOs
            If dt.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then 'add time frame information !
                ' Each row of VV is one time frame, with its two period texts in columns 0 and 1.
                Dim VV(,) As String = SetPlannerCols.GetTextValuesForRow(GetSetOfFieldInfo(dt.SetOfFields), Common.EShowInHeader.UseDefault)
                For i As Integer = 0 To VV.GetUpperBound(0)
                    Dim dtx As New ColumnDefinerDTO
                    dtx.AllowEntry = dt.AllowEntry
                    dtx.ColumnId = dt.ColumnId
                    dtx.DefaultValue = dt.DefaultValue
                    dtx.FieldFormat = dt.FieldFormat
                    dtx.FieldSize = dt.FieldSize
                    dtx.FromWhichTable = dt.FromWhichTable
                    dtx.HardColumnName = dt.HardColumnName
                    dtx.Comment = dt.Comment
                    dtx.IsVisible = dt.IsVisible
                    dtx.SetOfFieldNameL = dt.SetOfFieldNameL
                    dtx.SetOfFields = dt.SetOfFields
                    dtx.ShownFieldNameL = dt.ShownFieldNameL
                    dtx.ShownName = dt.ShownName
                    dtx.TimeFrameIndex = i
                    dtx.TimeFramePeriod1 = VV(i, 0)
                    dtx.TimeFramePeriod2 = VV(i, 1)
                    lst.Add(dtx)
                Next
            End If
        Next
        Dim eDTO As New EstimateDTO With {.FullPathOnDisk = Me.FullPathOnDisk, .WBSColumnsList = GetColumnDefinitionWBS.Values.ToList, .MinutesColumnsList = lst, .DisplayNegotiationAsPercent = Me.DisplayOptions.GetFlag(clDisplayOptions.FL.NegotiationAsPercent), .DisplayEfficiencyAsPercent = Me.DisplayOptions.GetFlag(clDisplayOptions.FL.EfficiencyAsPercent), .WBSCommentsList = New List(Of WbsCommentDTO)()}

        ' Only WBS fields that the repository knows and that carry a non-empty comment add an
        ' entry to the comments list.
        For Each x In eDTO.WBSColumnsList
            Dim wf As WbsField = WbsFieldsRepository.GetField(x.ColumnKey)
            If wf IsNot Nothing AndAlso Not String.IsNullOrEmpty(wf.Comment) Then
                eDTO.WBSCommentsList.Add(New WbsCommentDTO() With {.ColumnKey = x.ColumnKey, .Comment = wf.Comment})
            End If
        Next
        Return eDTO
    End Function

    ''' <summary>
    ''' Skipped entirely while the CostAndTimeDetailsForTimeframes flag is set. It marks the Minutes
    ''' rows of the current progress statement as DataIsWrong: all rows linked to DataMinutesPL when
    ''' MustRecalcPLDetails is set, otherwise only the rows flagged PlannerDataIsWrong. It then
    ''' recalculates the database-of-estimate, Hat and main Minutes rows, and only after that clears
    ''' the planner flags.
    ''' </summary>
    Public Sub CalculatePlDetailFields()
        If Not CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then

            Dim hadToStartTransaction As Boolean = False
            Try
                If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then
                    BeginTransaction("Estimate10", False)
                    hadToStartTransaction = True
                End If

                Using ComNonQuery As New SQLiteCommand("", EstimateConnection)

                If MustRecalcPLDetails Then
                    ComNonQuery.CommandText = "Update Minutes Set DataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND RowID IN (Select Distinct IdInMinutes From DataMinutesPL)"
                Else ' Must only If team has been changed
                    ComNonQuery.CommandText = "Update Minutes Set DataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND RowID IN (Select Distinct IdInMinutes From DataMinutesPL Where PlannerDataIsWrong = 1)"
                End If
                Dim NrOfRows As Integer = ComNonQuery.ExecuteNonQuery
                Dim cm As CalcMode
                ' Modes 0 to 2 recalculate only costs and mode 3 recalculates everything; any
                ' other value leaves cm at its default.
                Select Case CalculationMode
                    Case 0, 1, 2 : cm = CalcMode.Costs
                    Case 3 : cm = CalcMode.All
                End Select

                If DatabaseOfEstimate Then
                    CalcRowsWithSpreadsheet("YYYYYYYYYYYYYYYYYYYYYYYY", -1, cm, False, 0, 0, False, False, 0, True)
                End If
                If Hat Then
                    CalcRowsWithSpreadsheet("ZZZZZZZZZZZZZZZZZZZZZZZZ", -1, cm, False, 0, 0, False, False, 0, True)
                End If

                CalcRowsWithSpreadsheet("", -1, cm, False, 0, 0, False, False, 0, True)

                ' Any row marked above means the time-frame detail view must be refreshed later.
                If NrOfRows > 0 Then MustRefreshTimeFrameDetails = True
                MustRecalcPLDetails = False

                'set flag planner data is wrong of DataMinutesPL to false
                ComNonQuery.CommandText = "Update DataMinutesPL Set PlannerDataIsWrong = 0 Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                NrOfRows = ComNonQuery.ExecuteNonQuery

                End Using
            Finally
                ' Commits only a transaction this method opened, and does so even when the
                ' recalculation throws.
                If hadToStartTransaction Then CommitTransaction(False, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a new tree, stores it in the DbaseTree member and then sorts the database by it. The
    ''' change event is raised only when the sort changed the order, and SortingDone tells the
    ''' caller whether it did. MustAdaptDbaseTree is cleared because the tree is now current.
    ''' </summary>
    Public Function GetDatabaseofEstimateTree(ByVal TreeStructureBound As QDVDatabase.IndexFields, Optional ByRef SortingDone As Boolean = False) As DbaseTree
        DbaseTree = New DbaseTree(Me, TreeStructureBound)
        DbaseTree.FillTree()
        SortingDone = DbaseTree.SortDbaseAccordingToTree
        If SortingDone Then Me.RaiseDbaseChangedEvent(WhatIsChanged.TaskData, "YYYYYYYYYYYYYYYYYYYYYYYY", 0)
        MustAdaptDbaseTree = False
        Return DbaseTree
    End Function

    ''' <summary>
    ''' Puts the last applied scenario text on the quantity headers: the planner sheet's first
    ''' column from 26 to 255 whose row-1 value is 3, and cell (0, 3) of the WBS sheet. Old comments
    ''' are always cleared, so a blank or whitespace-only comment simply removes them.
    ''' </summary>
    Public Sub setScenarioCommentToQuantityColumn(comment As String)
        If Not IsNothing(WBSWorkbook) Then
            Dim WBSSheet As IWorksheet = WBSWorkbook.Worksheets(0)
            Dim PlannerSheet As IWorksheet = WBSWorkbook.Worksheets(1)
            Dim rowWhereQuantityStd As Integer = 3
            Dim firstColFoundWhereTypeIsEqualWith3 As Integer = -1
            For i = 26 To 255
                If PlannerSheet.Cells(1, i).Value = 3 Then
                    firstColFoundWhereTypeIsEqualWith3 = i
                    Exit For
                End If
            Next
            If firstColFoundWhereTypeIsEqualWith3 > -1 Then
                If Not IsNothing(PlannerSheet.Cells(10, firstColFoundWhereTypeIsEqualWith3).Comment) Then
                    PlannerSheet.Cells(10, firstColFoundWhereTypeIsEqualWith3).ClearComments()
                End If
                If Not IsNothing(PlannerSheet.Cells(11, firstColFoundWhereTypeIsEqualWith3).Comment) Then
                    PlannerSheet.Cells(11, firstColFoundWhereTypeIsEqualWith3).ClearComments()
                End If
                ' Row 10 gets the comment only when it is not merged across columns; otherwise row
                ' 11 is used, and only if it is a single cell. If neither holds, no planner
                ' comment is written.
                If PlannerSheet.Cells(10, firstColFoundWhereTypeIsEqualWith3).EntireMergeArea.ColumnCount = 1 Then
                    If comment.Trim() <> "" Then
                        PlannerSheet.Cells(10, firstColFoundWhereTypeIsEqualWith3).AddComment(My.Resources.LastAppliedScenario + vbNewLine + comment.Trim())
                    End If
                ElseIf PlannerSheet.Cells(11, firstColFoundWhereTypeIsEqualWith3).EntireMergeArea.ColumnCount = 1 AndAlso PlannerSheet.Cells(11, firstColFoundWhereTypeIsEqualWith3).EntireMergeArea.RowCount = 1 Then
                    If comment.Trim() <> "" Then
                        PlannerSheet.Cells(11, firstColFoundWhereTypeIsEqualWith3).AddComment(My.Resources.LastAppliedScenario + vbNewLine + comment.Trim())
                    End If
                End If
            End If

            If Not IsNothing(WBSSheet.Cells(0, rowWhereQuantityStd).Comment) Then
                WBSSheet.Cells(0, rowWhereQuantityStd).ClearComments()
            End If
            If comment.Trim() <> "" Then
                WBSSheet.Cells(0, rowWhereQuantityStd).AddComment(My.Resources.LastAppliedScenario + vbNewLine + comment.Trim())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the global variable SYS_Active_Scenario_Name and returns its trimmed text. It returns
    ''' an empty string when the variable is missing or its entry is Nothing.
    ''' </summary>
    Public Function GetCurrentScenarioName() As String
        GetCurrentScenarioName = ""
        Dim vars As Generic.Dictionary(Of String, GlobalVarInfo) = GetGlobalVariables(-1)
        If vars.ContainsKey("SYS_Active_Scenario_Name") Then
            Dim vr As GlobalVarInfo = vars("SYS_Active_Scenario_Name")
            If Not IsNothing(vr) Then
                GetCurrentScenarioName = vr.Value.ToString().Trim()
            Else
                GetCurrentScenarioName = ""
            End If
        Else
            GetCurrentScenarioName = ""
        End If
    End Function

End Class
End Namespace

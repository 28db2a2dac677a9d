' Saves an estimate's Gantt chart and keeps the estimate's Gantt table in step with it. SaveGantt
' first swaps the dates of any task whose end is before its start. It then stores the compressed
' chart XML and the list of collapsed groups. When asked, it compares every current task and group
' against the rows stored for the current progress statement, and flags the rows whose cost or
' selling price depend on the changed Gantt fields. GetAllGanttTaskInfo supplies the snapshot this
' comparison relies on, with outline levels from GetOutlineLevel. AdaptNegativeDurations calls
' SaveGantt(True) only when told to, and SaveGantt calls it back with False, so the two never
' recurse.
Imports System.Data.SQLite
Imports stdole
Imports System.Drawing
Imports LorsaTro.Data
Imports QDV
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Formatting
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Advanced
Imports Stimulsoft.Report
Imports System.Data.Common
Imports QDV.DocumentExportApi
Imports System.Threading
Imports EstimateInfos
Imports System.Web.UI
Imports LorsaTro.Common
Imports QDV.QDVButton
Imports GemBox.Spreadsheet
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports QDV.ExternalTools
Imports System.Text.RegularExpressions
Imports QDV.ExternalTools.ClsEidClass
Imports System.Xml.Serialization
Imports System.Transactions
Imports System.Security.Cryptography.X509Certificates

Imports KS.Gantt
Imports QDAPI.Estimate

Namespace QDAPI
Partial Public Class Estimate

    Implements IDisposable

#Region "members"


    'following variables momorize if during an activity on an Estimate, all detail rows
    'must be recalculated, in case any change is detected.
    'this is avoiding recalculating them again and again.

#End Region

#Region "Saving and Loading Gantt"
    Public Function SaveGantt(AdaptAlsoGanttTable As Boolean) As Boolean
        ' Without a chart nothing is stored and the caller gets False, the same result as "nothing
        ' changed".
        If Gantt1 Is Nothing Then Return False

        ' False is passed because this method is itself the save; passing True would call
        ' SaveGantt again.
        AdaptNegativeDurations(False)

        If AdaptAlsoGanttTable Then

            ' Collects the set-of-fields identifiers of every minute column bound to the
            ' PlannerKindID hard column, because these are the sets whose start date may follow
            ' the planner.
            Dim TaskIDs As New List(Of String)

            For Each ColDef In VarColsMinutes.Values
                If ColDef.HardColumnName = "PlannerKindID" Then
                    TaskIDs.Add(ColDef.SetOfFields)
                End If
            Next
            For Each TaskID In TaskIDs
                Dim SOFI = GetSetOfFieldInfo(TaskID)
                ' The set's start date is overwritten with the chart's earliest date only if it is
                ' meant to follow the planner and differs.
                If SOFI.StartDateFollowsPlanner AndAlso SOFI.StartDate <> Gantt1.MinDate Then
                    ' A MinDate that falls in the year of Date.MaxValue is never copied into the
                    ' set of fields.
                    If Gantt1.MinDate.Year <> Date.MaxValue.Year Then
                        SOFI.StartDate = Gantt1.MinDate
                        SetSetOfFieldInfo(TaskID, SOFI, True)
                    End If
                End If
            Next
        End If

        ' The whole chart is serialized to XML, turned into UTF-8 bytes, compressed and written as
        ' a blob under "#GANTT#".
        Dim Source As String = SerializeXML()
        Dim SourceAsByteArray As Byte() = StringAsUtf8Bytes(Source)
        Dim comp As Byte() = MyAPI.CompressByteArray(SourceAsByteArray, "MyName")

        ' If compression yields Nothing, no blob is written for this save.
        If comp IsNot Nothing Then
            SaveBlobToEnviron("#GANTT#", comp, -1, False)
        End If

        'store also CollapseProperty of Groups
        Dim GroupsCollaped As String = ""
        ' A group key is written only when the group is collapsed in the chart and also listed in
        ' CollapsedGanttGroups. For example, collapsed groups G1 and G3 give "G1,G3".
        For Each GroupItem In Gantt1.Groups
            If Not GroupItem.IsExpanded Then
                If CollapsedGanttGroups.Contains(GroupItem.Key) Then
                    GroupsCollaped &= GroupItem.Key & ","
                End If
            End If
        Next
        GroupsCollaped = GroupsCollaped.TrimEnd(","c)

        ' The flag is opened only around this one SetInformation call and closed immediately
        ' after.
        AllowWritingPrivateVariables = True
        SetInformation("#GanttCollapsedGroups#", Nothing, GroupsCollaped, False, True)
        AllowWritingPrivateVariables = False


        ' When only the blob is saved, False is returned even though something was written, so
        ' callers cannot read it as "table changed".
        If Not AdaptAlsoGanttTable Then Return False
        'the code below has computer effects due to certain CostFields, so it is important that this function is not called
        'when only using the estimate elsewhere.


        Dim TaskInfo As Dictionary(Of String, GanttInfo) = GetAllGanttTaskInfo(True, True)
        ' Going over the limit only warns the user; every task is still synchronized below.
        If TaskInfo.Count > MaxNrOfRowsInOverhead Then
            Common.MyMsgBoxForAPI(String.Format(My.Resources.MaxNumberOfGanttTasks, MaxNrOfRowsInOverhead), vbExclamation, My.Resources.WarningX, Nothing)
        End If

        Using SQLDelta As New SQLiteCommand("", EstimateConnection)

        ' Every stored row of this progress statement starts as "Deleted". Rows matched by a
        ' current task get another status below, so only rows that disappeared from the chart keep
        ' "Deleted".
        SQLDelta.CommandText = "Select *, 'Deleted' as Status from Gantt Where ProgressStatementItBelongs =  " & ProgressStatement
        Dim DT As New DataTable
        Using DA As New SQLiteDataAdapter(SQLDelta)
            DA.Fill(DT)
        End Using
        ' Making KeyInGantt the primary key lets Rows.Find locate the stored row of each task key.
        Dim PrimaryKey0(0) As DataColumn
        PrimaryKey0(0) = DT.Columns("KeyInGantt")
        DT.PrimaryKey = PrimaryKey0
        ' These flags record whether the cost or selling-price row queries refer to each Gantt
        ' field. A change to a field is only escalated to cost or selling when one of these
        ' queries uses that field.
        Dim TaskInGanttUsed4Cost = (RowQueriesForCosts IsNot Nothing) AndAlso (RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("TaskInGantt") OrElse RowQueriesForCosts.SpecialRefs.ContainsKey("TaskInGantt"))
        Dim TaskInGanttUsed4Selling = (RowQueriesForSellingPrices IsNot Nothing) AndAlso (RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("TaskInGantt") OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey("TaskInGantt"))

        Dim GantStartDateUsed4Cost = (RowQueriesForCosts IsNot Nothing) AndAlso (RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("Gantt_StartDate") OrElse RowQueriesForCosts.SpecialRefs.ContainsKey("Gantt_StartDate"))
        Dim GantStartDateUsed4Selling = (RowQueriesForSellingPrices IsNot Nothing) AndAlso (RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("Gantt_StartDate") OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey("Gantt_StartDate"))
        Dim GanttEndDateUsed4Cost = (RowQueriesForCosts IsNot Nothing) AndAlso (RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("Gantt_EndDate") OrElse RowQueriesForCosts.SpecialRefs.ContainsKey("Gantt_EndDate"))
        Dim GanttEndDateUsed4Selling = (RowQueriesForSellingPrices IsNot Nothing) AndAlso (RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("Gantt_EndDate") OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey("Gantt_EndDate"))
        Dim GanttDurationUsed4Cost = (RowQueriesForCosts IsNot Nothing) AndAlso (RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("Gantt_Duration") OrElse RowQueriesForCosts.SpecialRefs.ContainsKey("Gantt_Duration"))
        Dim GanttDurationUsed4Selling = (RowQueriesForSellingPrices IsNot Nothing) AndAlso (RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("Gantt_Duration") OrElse RowQueriesForSellingPrices.SpecialRefs.ContainsKey("Gantt_Duration"))

        Dim mustcommittransaction As Boolean = False

        ' A transaction is opened only if none is active, and only one opened here is committed in
        ' the Finally block.
        If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then
            BeginTransaction("Estimate4", False)
            mustcommittransaction = True
        End If

        Try

            '*************************
            'Start loading dataTable with Actual Values from dbase
            '*************************
            SQLDelta.CommandText = "INSERT INTO Gantt (ProgressStatementItBelongs, KeyInGantt, TextInGantt, StartDate, EndDate, Duration, Position, IsGroup, OutlineLevel) VALUES (@ProgressStatementItBelongs, @KeyInGantt, @TextInGantt, @StartDate, @EndDate, @Duration, @Position, @IsGroup, @OutlineLevel)"
            ' SQLDelta is reused: its text was the select above, is now the insert, and later
            ' becomes the delete, which reuses the @KeyInGantt parameter added here.
            Common.AddParameter2Cmd(SQLDelta, "@KeyInGantt", DbType.String, 8, "")
            Common.AddParameter2Cmd(SQLDelta, "@TextInGantt", DbType.String, 8, "")
            Common.AddParameter2Cmd(SQLDelta, "@ProgressStatementItBelongs", DbType.Int32, 4, ProgressStatement)
            Common.AddParameter2Cmd(SQLDelta, "@StartDate", DbType.Double, 8, 0)
            Common.AddParameter2Cmd(SQLDelta, "@EndDate", DbType.Double, 8, 0)
            Common.AddParameter2Cmd(SQLDelta, "@Duration", DbType.Double, 8, 0)
            Common.AddParameter2Cmd(SQLDelta, "@Position", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(SQLDelta, "@IsGroup", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(SQLDelta, "@OutlineLevel", DbType.Int32, 4, 0)

            Using SQLUpdate As New SQLiteCommand("Update Gantt Set TextInGantt = @TextInGantt, StartDate = @StartDate, EndDate = @EndDate, Duration = @Duration, Position = @Position, IsGroup = @IsGroup, OutlineLevel = @OutlineLevel Where ProgressStatementItBelongs = @ProgressStatementItBelongs AND KeyInGantt = @KeyInGantt", EstimateConnection)
            Common.AddParameter2Cmd(SQLUpdate, "@KeyInGantt", DbType.String, 8, "")
            Common.AddParameter2Cmd(SQLUpdate, "@TextInGantt", DbType.String, 8, "")
            Common.AddParameter2Cmd(SQLUpdate, "@ProgressStatementItBelongs", DbType.Int32, 4, ProgressStatement)
            Common.AddParameter2Cmd(SQLUpdate, "@StartDate", DbType.Double, 8, 0)
            Common.AddParameter2Cmd(SQLUpdate, "@EndDate", DbType.Double, 8, 0)
            Common.AddParameter2Cmd(SQLUpdate, "@Duration", DbType.Double, 8, 0)
            Common.AddParameter2Cmd(SQLUpdate, "@Position", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(SQLUpdate, "@IsGroup", DbType.Int32, 4, 0)
            Common.AddParameter2Cmd(SQLUpdate, "@OutlineLevel", DbType.Int32, 4, 0)

            ' Each current task or group either updates its stored row, inserts a new one, or is
            ' marked "Normal" when nothing differs.
            For Each TaskKey In TaskInfo.Keys

                Dim mustchange As Boolean = False
                Dim mustchangeCosts As Boolean = False
                Dim mustchangeSelling As Boolean = False

                Dim DBaseDataRow = DT.Rows.Find(TaskKey)

                If DBaseDataRow IsNot Nothing Then
                    If DBaseDataRow("TextInGantt") <> TaskInfo(TaskKey).TextInGantt Then
                        mustchange = True
                        If TaskInGanttUsed4Cost Then mustchangeCosts = True
                        If TaskInGanttUsed4Selling Then mustchangeSelling = True
                    End If
                    ' Dates are stored as Julian day numbers, so the chart dates are converted
                    ' with the same call before comparing and before writing.
                    If DBaseDataRow("StartDate") <> Common.JulianDayFromDateTime(TaskInfo(TaskKey).StartDate, 0) Then
                        mustchange = True
                        ' A start date change can alter the duration, so queries using
                        ' Gantt_Duration also mark the row.
                        If GantStartDateUsed4Cost Or GanttDurationUsed4Cost Then mustchangeCosts = True
                        If GantStartDateUsed4Selling Or GanttDurationUsed4Selling Then mustchangeSelling = True
                    End If
                    If DBaseDataRow("EndDate") <> Common.JulianDayFromDateTime(TaskInfo(TaskKey).EndDate, 0) Then
                        mustchange = True
                        If GanttEndDateUsed4Cost Or GanttDurationUsed4Cost Then mustchangeCosts = True
                        If GanttEndDateUsed4Selling Or GanttDurationUsed4Selling Then mustchangeSelling = True
                    End If
                    If DBaseDataRow("Duration") <> TaskInfo(TaskKey).Duration Then
                        mustchange = True
                        If GanttDurationUsed4Cost Then mustchangeCosts = True
                        If GanttDurationUsed4Selling Then mustchangeSelling = True
                    End If
                    ' Position, group flag and outline level changes cause an update but never
                    ' escalate to cost or selling.
                    If DBaseDataRow("Position") <> TaskInfo(TaskKey).RowIndex Then mustchange = True
                    If DBaseDataRow("IsGroup") = 0 AndAlso TaskInfo(TaskKey).IsGroup = True Then mustchange = True
                    If DBaseDataRow("IsGroup") = 1 AndAlso TaskInfo(TaskKey).IsGroup = False Then mustchange = True
                    If DBaseDataRow("OutlineLevel") <> TaskInfo(TaskKey).OutlineLevel Then mustchange = True

                    If mustchange Then
                        SQLUpdate.Parameters("@KeyInGantt").Value = TaskKey
                        SQLUpdate.Parameters("@TextInGantt").Value = TaskInfo(TaskKey).TextInGantt
                        SQLUpdate.Parameters("@StartDate").Value = Common.JulianDayFromDateTime(TaskInfo(TaskKey).StartDate, 0)
                        SQLUpdate.Parameters("@EndDate").Value = Common.JulianDayFromDateTime(TaskInfo(TaskKey).EndDate, 0)
                        SQLUpdate.Parameters("@Duration").Value = TaskInfo(TaskKey).Duration
                        SQLUpdate.Parameters("@Position").Value = TaskInfo(TaskKey).RowIndex
                        SQLUpdate.Parameters("@IsGroup").Value = If(TaskInfo(TaskKey).IsGroup, 1, 0)
                        SQLUpdate.Parameters("@OutlineLevel").Value = TaskInfo(TaskKey).OutlineLevel

                        SQLUpdate.ExecuteNonQuery()
                        ' A status has one value, so cost takes priority. A row whose text changed
                        ' while both the cost and the selling queries use TaskInGantt is marked
                        ' only "CostChanged".
                        If mustchangeCosts Then
                            DBaseDataRow("Status") = "CostChanged"
                        ElseIf mustchangeSelling Then
                            DBaseDataRow("Status") = "SellingChanged"
                        Else
                            DBaseDataRow("Status") = "Changed"
                        End If
                    Else
                        DBaseDataRow("Status") = "Normal"
                    End If
                Else
                    SQLDelta.Parameters("@KeyInGantt").Value = TaskKey
                    SQLDelta.Parameters("@TextInGantt").Value = TaskInfo(TaskKey).TextInGantt
                    SQLDelta.Parameters("@StartDate").Value = Common.JulianDayFromDateTime(TaskInfo(TaskKey).StartDate, 0)
                    SQLDelta.Parameters("@EndDate").Value = Common.JulianDayFromDateTime(TaskInfo(TaskKey).EndDate, 0)
                    SQLDelta.Parameters("@Duration").Value = TaskInfo(TaskKey).Duration
                    SQLDelta.Parameters("@Position").Value = TaskInfo(TaskKey).RowIndex
                    SQLDelta.Parameters("@IsGroup").Value = If(TaskInfo(TaskKey).IsGroup, 1, 0)
                    SQLDelta.Parameters("@OutlineLevel").Value = TaskInfo(TaskKey).OutlineLevel
                    SQLDelta.ExecuteNonQuery()
                    ' The inserted task is added to the table as "Added" so the pass after the
                    ' commit counts it as a change.
                    DBaseDataRow = DT.NewRow
                    DBaseDataRow("KeyInGantt") = TaskKey
                    DBaseDataRow("Status") = "Added"
                    DT.Rows.Add(DBaseDataRow)
                End If

            Next
            End Using

            '*************************
            'End loading dataTable with Actual Values from dbase
            '*************************

            WriteGlobalVariable("SYS_Gantt_StartDate", EGlobalVarType.GVT_Date, Gantt1.MinDate, EGlobalVarAccess.GlbVar_MustBeWriten, False, True, False, False)
            ' The chart's overall start and end dates and its project cost are published as global
            ' variables inside the same transaction as the table changes.
            WriteGlobalVariable("SYS_Gantt_EndDate", EGlobalVarType.GVT_Date, Gantt1.MaxDate, EGlobalVarAccess.GlbVar_MustBeWriten, False, True, False, False)
            'MUST BE CHECKED IN CASE GANTT_TOTALCOST CHANGED => not necessary for now, because SYS_Gantt_TotalCosts is Not writeable
            'so SYS_Gantt_TotalCosts is changed only after Gantt-Totalcosts
            Dim GanttTotalCosts As Double = Gantt1.CalcProjectCost
            WriteGlobalVariable("SYS_CostFromPlanner", EGlobalVarType.GVT_Value, GanttTotalCosts, EGlobalVarAccess.GlbVar_MustBeWriten, False, True, False, False)

        Finally
            If mustcommittransaction Then
                CommitTransaction(False, False)
            End If
        End Try

        ' This second pass runs after the commit and turns each row status into recalculation
        ' marks.
        Dim SomethingChanged As Boolean = False
        For Each dRow As DataRow In DT.Rows
            Dim DeltaStatus = dRow("Status")
            If DeltaStatus <> "Normal" Then

                ' Changed or added rows get no specific marking here. They are handled only by the
                ' general marking further down.
                If (DeltaStatus = "Changed") OrElse (DeltaStatus = "Added") Then
                    'In this case one must look, if some fields have changed and if it is a field not depending on gantt, then the global variables
                    'doesn't need to be recalculated
                    'it is only the rows that contain global variables, that are depending on Gantt
                ElseIf DeltaStatus = "Deleted" Then
                    ' For a removed task, cost dependence is checked first; selling dependence is
                    ' checked only if no cost query uses any Gantt field. Per-row marking is
                    ' skipped when all detail rows are already due for recalculation.
                    If (TaskInGanttUsed4Cost Or GantStartDateUsed4Cost Or GanttEndDateUsed4Cost Or GanttDurationUsed4Cost) Then
                        If MustRecalcAllDetailRows = False Then
                            'all detail rows must be recalculated
                            SetDataIsWrongOnGantt(dRow("KeyInGantt"), True, True)
                        End If
                    ElseIf TaskInGanttUsed4Selling Or GantStartDateUsed4Selling Or GanttEndDateUsed4Selling Or GanttDurationUsed4Selling Then
                        If MustRecalcAllDetailRowsSelling = False Then
                            'all detail rows must be recalculated
                            SetDataIsWrongOnGantt(dRow("KeyInGantt"), False, True)
                        End If
                    End If
                ElseIf DeltaStatus = "CostChanged" Then
                    If MustRecalcAllDetailRows = False Then
                        'all detail rows must be recalculated
                        SetDataIsWrongOnGantt(dRow("KeyInGantt"), True, True)
                    End If
                ElseIf DeltaStatus = "SellingChanged" Then
                    If MustRecalcAllDetailRowsSelling = False Then
                        'all detail rows must be recalculated
                        SetDataIsWrongOnGantt(dRow("KeyInGantt"), False, True)
                    End If
                End If
            End If
            ' Any row that is not "Normal" also marks Gantt-dependent data as wrong, asks for the
            ' overhead costs to be reloaded and sets mustrecord.
            If dRow("Status") <> "Normal" Then
                'Mark all Gantt Rows as WrongData, because all Gantt Infos depends on all Tasks
                SetDataIsWrongOnGantt(dRow("KeyInGantt"), Me.SomeTimeFrameFollowingPlannerUsed, False)
                Me.MustReloadOverheadCosts = True
                mustrecord = True
                SomethingChanged = True
            End If

            ' Only rows still marked "Deleted" are removed, i.e. stored keys that no longer exist
            ' among the chart's tasks and groups.
            If dRow("Status") = "Deleted" Then
                SQLDelta.CommandText = "DELETE FROM Gantt WHERE KeyInGantt = @KeyInGantt AND ProgressStatementItBelongs = " & ProgressStatement
                SQLDelta.Parameters("@KeyInGantt").Value = dRow("KeyInGantt")
                SQLDelta.ExecuteNonQuery()
            End If
        Next
        If SomethingChanged Then


            ' GanttTaskIds is cleared and the Gantt consistency check is run only when at least
            ' one row was added, changed or deleted.
            GanttTaskIds = Nothing

            AdaptGanttConsistencyWithDelete(False, "", 0, 0)
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)

        End If

        ' True means the table was modified; the database-changed event has already been raised in
        ' that case.
        Return SomethingChanged
        End Using

    End Function

    ''' <summary>
    ''' this function acts both on gantt and grid
    ''' Purpose was, that grid and gantt items need to be both based on the same numbers
    ''' This is important, because functions references refers by text and not by key
    ''' </summary>
    Public Sub CheckAndRenumberGanttTasks()

        Dim HasChanged As Boolean = False
        ' Tasks view mode is used for the renumbering; the Standard mode is restored at the end if
        ' it was active.
        If Gantt1.ViewMode = Gantt.ViewModes.Standard Then
            HasChanged = True
            Gantt1.ViewMode = Gantt.ViewModes.Tasks
        End If

        Gantt1.SuspendLayout()
        ' The collapsed keys are copied before ExpandAll so the same branches can be collapsed
        ' again afterwards.
        Dim CollapsedItems As New List(Of String)(CollapsedGanttGroups)
        Gantt1.ExpandAll()
        Dim NRGantt As Boolean = False
        ' With all groups expanded, every task and group has a row, so row indexes 0 to Rows-1
        ' cover all of them.
        Dim Rows As Integer = Gantt1.Tasks.Count + Gantt1.Groups.Count
        ' The check stops at the first row whose PositionOnScreen is missing, blank or not its
        ' one-based row. For example, row index 2 must hold 3.
        For i = 0 To Rows - 1
            Dim Item As GanttItem = Gantt1.ItemByRowIndex(i)
            If Not IsNothing(Item) Then
                Dim cas2 = Item.GetProperty("PositionOnScreen")
                If IsNothing(cas2) Then
                    NRGantt = True
                    Exit For
                ElseIf cas2.trim = "" Then
                    NRGantt = True
                    Exit For
                End If
                ' A dot is replaced by the local decimal separator so CDbl parses the stored
                ' number in the current culture.
                cas2 = cas2.replace(".", Common.DecimalSeparator)
                If CDbl(cas2.trim) <> (i + 1) Then
                    NRGantt = True
                    Exit For
                End If
            End If
        Next
        ' If any single row is out of order, every row is renumbered, not only the faulty one.
        If NRGantt Then
            For i = 0 To Rows - 1
                Dim Item As GanttItem = Gantt1.ItemByRowIndex(i)
                If Not IsNothing(Item) Then
                    ' The stored text is the one-based row number preceded by a space; the check
                    ' above trims it before parsing.
                    Item.SetProperty("PositionOnScreen", " " & i + 1.ToString.Trim)
                End If
            Next
        End If

        RestoreCollapsedGanttBranches(CollapsedItems)
        Gantt1.ResumeLayout()

        If HasChanged Then Gantt1.ViewMode = Gantt.ViewModes.Standard
    End Sub


    ''' <summary>
    ''' Group keys that no longer resolve to a group are skipped, so groups removed in the meantime
    ''' are ignored.
    ''' </summary>
    Private Sub RestoreCollapsedGanttBranches(CollapsedItems As List(Of String))
        If CollapsedItems.Count > 0 Then
            For Each GPK In CollapsedItems
                Dim GroupItem As GroupItem = Gantt1.Groups(GPK)
                If Not IsNothing(GroupItem) Then
                    GroupItem.Collapse()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Tasks are always returned, keyed by their Gantt key. Groups are added only with AlsoGroups,
    ''' and outline levels are filled only when both AlsoGroups and AlsoOutlineLevels are True.
    ''' </summary>
    Public Function GetAllGanttTaskInfo(AlsoGroups As Boolean, AlsoOutlineLevels As Boolean, Optional IgnoreGroupsHavingNoChildren As Boolean = False) As Dictionary(Of String, GanttInfo)
        Dim Infos As New Dictionary(Of String, GanttInfo)
        If Gantt1 IsNot Nothing Then
            For Each Task In Gantt1.Tasks
                ' Milestones are never returned, so they are neither stored in the Gantt table nor
                ' checked for negative durations.
                If Task.IsMilestone = False Then
                    Dim xx As New GanttInfo
                    xx.KeyInGantt = Task.Key
                    xx.TextInGantt = Task.Text
                    xx.StartDate = Task.StartDate
                    xx.EndDate = Task.EndDate
                    ' Duration is stored as a fractional number of days; for example, 36 hours
                    ' gives 1.5.
                    xx.Duration = Task.Duration.TotalDays
                    ' A numeric Tag overrides the chart row index as the stored position.
                    xx.RowIndex = If(IsNumeric(Task.Tag), Task.Tag, Task.RowIndex)
                    xx.IsGroup = False
                    xx.ParentKey = If(Task.ParentItem Is Nothing, "", Task.ParentItem.Key)
                    Infos.Add(Task.Key, xx)
                End If
            Next
            If AlsoGroups Then
                For Each Group In Gantt1.Groups
                    Dim xx As New GanttInfo

                    Dim mustretrieve As Boolean = True
                    ' With IgnoreGroupsHavingNoChildren, empty groups are left out entirely.
                    If IgnoreGroupsHavingNoChildren AndAlso Group.ChildItems.Count = 0 Then mustretrieve = False

                    If mustretrieve Then
                        xx.KeyInGantt = Group.Key
                        xx.TextInGantt = Group.Text
                        xx.StartDate = Group.StartDate
                        xx.EndDate = Group.EndDate
                        xx.Duration = Group.Duration.TotalDays
                        xx.RowIndex = If(IsNumeric(Group.Tag), Group.Tag, Group.RowIndex)
                        xx.IsGroup = True
                        xx.ParentKey = If(Group.ParentItem Is Nothing, "", Group.ParentItem.Key)
                        Infos.Add(Group.Key, xx)
                    End If
                Next

                If AlsoOutlineLevels Then
                    'calculate Outline levels.
                    Dim dbCopy As New Dictionary(Of String, GanttInfo)(Infos)
                    For Each Key In dbCopy.Keys
                        Dim taskinfo As GanttInfo = dbCopy(Key)
                        taskinfo.OutlineLevel = GetOutlineLevel(Key, dbCopy)
                        Infos(Key) = taskinfo
                    Next

                End If
            End If
        End If

        Return Infos
    End Function

    Private Function GetOutlineLevel(KeyInGantt As String, TaskInfo As Dictionary(Of String, GanttInfo)) As Integer

        ' The level starts at 1 for a root item and rises once per parent walked. A task in a
        ' group inside another group gets 3, and the walk stops at 8 whatever the real depth. Each
        ' parent key must be present in TaskInfo.
        Dim lev As Integer = 1
        Do
            If TaskInfo(KeyInGantt).ParentKey = "" Then Exit Do
            lev += 1
            KeyInGantt = TaskInfo(KeyInGantt).ParentKey

            If lev = 8 Then
                Exit Do
            End If
        Loop

        Return lev
    End Function

    Public Function GetAllGanttTaskIDs(Nodoubles As Boolean) As Dictionary(Of String, String)
        Dim Ids As New Dictionary(Of String, String)
        If Gantt1 IsNot Nothing Then
            For Each Task In Gantt1.Tasks
                If Task.IsMilestone = False Then
                    ' Tasks are keyed by their text. With Nodoubles, a text used by several tasks
                    ' maps to an empty key; otherwise the first task's key is kept.
                    If Ids.ContainsKey(Task.Text) Then
                        If Nodoubles Then
                            Ids(Task.Text) = ""
                        End If
                    Else
                        Ids.Add(Task.Text, Task.Key)
                    End If
                End If
            Next
        End If

        Return Ids
    End Function

    ''' <summary>
    ''' if negative durations, start and end dates will be switched
    ''' </summary>
    ''' <returns>true if negative durations were found and modified</returns>
    Private Function AdaptNegativeDurations(SaveWhenChanged As Boolean) As Boolean

        Dim changed = False

        ' Groups are read too but skipped below, because only task items have their dates swapped.
        Dim TaskInfo As Dictionary(Of String, GanttInfo) = GetAllGanttTaskInfo(True, False)

        For Each tKey In TaskInfo.Keys
            Dim Task = TaskInfo(tKey)
            ' A task running from day 10 to day 5 is changed to run from day 5 to day 10, and is
            ' then recalculated.
            If Task.EndDate < Task.StartDate AndAlso Not Task.IsGroup Then
                Dim TaskItem As TaskItem = Gantt1.Tasks.FindItemByKey(tKey)
                If TaskItem IsNot Nothing Then
                    TaskItem.StartDate = Task.EndDate
                    TaskItem.EndDate = Task.StartDate
                    TaskItem.Recalculate(False)
                    changed = True
                End If
            End If
        Next

        ' The rows are rearranged and dependent items moved only after at least one swap.
        If changed Then
            Gantt1.AutoArrangeRows()
            Gantt1.AutoMoveItems()
            ' With SaveWhenChanged the chart and table are saved. The event is raised only if
            ' SaveGantt reports a table change.
            If SaveWhenChanged Then
                If SaveGantt(True) Then
                    RaiseDbaseChangedEvent(WhatIsChanged.Gantt, "", 0)
                End If
            End If
        End If
        Return changed
    End Function

#End Region


End Class
End Namespace

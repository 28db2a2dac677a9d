' Pushes schedule dates from stored quantity rows into the in-memory Gantt and reshapes or merges
' that Gantt when several users share a plan. SetGanttFromMinutes aggregates start and end per
' Gantt key with SQL, writes changed dates onto matching tasks and saves. AdaptGanttForSharing
' trims Gantt1 to the tasks and groups whose "Owner" property matches the sharing mode. MergeGantt
' pulls items owned under a child estimate's UserPath into this Gantt; CopyGanttItem, CopyTaskItem
' and CopyGroupItem do the per-item copy. Every path that changes the chart ends in
' SaveGantt(True).
Imports System.Data.SQLite
Imports KS.Gantt

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Data"
#End Region

    ''' <summary>
    ''' Returns True only when at least one task date changed and SaveGantt succeeded; forced skips
    ''' the MustReFreshGantt check. Every other exit clears MustReFreshGantt and returns False,
    ''' including a failed save, so the refresh is not retried on its own.
    ''' </summary>
    Public Function SetGanttFromMinutes(forced As Boolean) As Boolean
        If Not forced And Not MustReFreshGantt Then Return False

        ' The Return statements inside this block still dispose the command.
        Using query As New SQLiteCommand("", EstimateConnection)
        ' Each mode groups rows by a Gantt key and gets the span as the earliest start and the
        ' latest start plus duration. Rows whose start is not above the fixed day threshold are
        ' left out, as are rows with the fixed TaskIndex value (except in MinutesNoHost).
        Select Case GanttFeature
            Case Estimate.EGantt.Minutes
                query.CommandText =
                   "Select KeyInGantt as MyKeyInGantt, " _
                   & "Min(Gantt_SetStartDate) as StartDate, " _
                   & "Max(Gantt_SetStartDate + Gantt_SetDuration) as EndDate " _
                   & "From Minutes m " _
                   & "Inner Join DataMinutesGantt d On m.RowID = d.IdInMinutes " _
                   & "Where m.ProgressStatementItBelongs = @ProgressStatement AND Gantt_SetStartDate > 2415025 AND TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' " _
                   & "GROUP BY KeyInGantt"
            Case Estimate.EGantt.MinutesNoHost
                query.CommandText =
                   "Select KeyInGantt as MyKeyInGantt, " _
                   & "Min(Gantt_SetStartDate) as StartDate, " _
                   & "Max(Gantt_SetStartDate + Gantt_SetDuration) as EndDate " _
                   & "From Minutes m " _
                   & "Inner Join DataMinutesGantt d On m.RowID = d.IdInMinutes " _
                   & "Where m.ProgressStatementItBelongs = @ProgressStatement AND Gantt_SetStartDate > 2415025  " _
                   & "GROUP BY KeyInGantt"
            ' Keys come from the BoQ row the minute points to, with both tables filtered to the
            ' same progress statement.
            Case Estimate.EGantt.WBS
                query.CommandText =
                   "Select BOQKeyInGantt as MyKeyInGantt, " _
                   & "Min(Gantt_SetStartDate) as StartDate, " _
                   & "Max(Gantt_SetStartDate + Gantt_SetDuration) as EndDate " _
                   & "From Minutes m " _
                   & "Inner Join BoQ b On m.TaskIndex = b.BoQHexIndex " _
                   & "Where m.ProgressStatementItBelongs = @ProgressStatement AND b.ProgressStatementItBelongs = @ProgressStatement AND Gantt_SetStartDate > 2415025 AND TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' " _
                   & "GROUP BY BOQKeyInGantt"
            ' Uses the per-minute Gantt key when a DataMinutesGantt row exists and otherwise falls
            ' back to the BoQ key. The left join keeps minutes that have no such row.
            Case Estimate.EGantt.WBSAndMinutes
                query.CommandText =
                  "Select CASE WHEN KeyInGantt IS NULL THEN BOQKeyInGantt ELSE KeyInGantt END as MyKeyInGantt, " _
                  & "Min(Gantt_SetStartDate) as StartDate, " _
                  & "Max(Gantt_SetStartDate + Gantt_SetDuration) as EndDate " _
                  & "From Minutes m " _
                  & "Inner Join BoQ b On m.TaskIndex = b.BoQHexIndex " _
                  & "Left Join DataMinutesGantt d On m.RowID = d.IdInMinutes " _
                  & "Where m.ProgressStatementItBelongs = @ProgressStatement AND b.ProgressStatementItBelongs = @ProgressStatement AND Gantt_SetStartDate > 2415025 AND TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' " _
                  & "GROUP BY MyKeyInGantt"

            ' Any other Gantt mode has nothing to sync, so the refresh request is dropped.
            Case Else
                MustReFreshGantt = False
                Return False
        End Select
        ' One parameter serves all four queries because each filters on @ProgressStatement.
        query.Parameters.AddWithValue("@ProgressStatement", ProgressStatement)
        Dim DT As New DataTable
        Using adapter As New SQLiteDataAdapter(query)
            adapter.Fill(DT)
        End Using

        ' An empty result or a missing Gantt skips straight to clearing the flag and returning
        ' False.
        If DT.Rows.Count > 0 AndAlso Gantt1 IsNot Nothing Then

            Dim MustSave As Boolean = False
            For Each row As DataRow In DT.Rows
                Dim MyKeyInGantt As String = CStr(row.Item("MyKeyInGantt"))
                ' Giorni da giulian day
                ' POICHè LE COPRINTE SONO IN MINUTEI NON VANNO CONVERTITE CON ClassificationNewMethod=0
                Dim MyGanttStartDate As DateTime = Common.DateTimeFromJulianDay(CDbl(row.Item("StartDate")), 0)
                Dim MyGanttEndDate As DateTime = Common.DateTimeFromJulianDay(CDbl(row.Item("EndDate")), 0)
                ' A zero-length span, such as a single minute with duration 0, is widened to one
                ' day so the task still shows. Start D and end D become end D+1.
                If MyGanttEndDate = MyGanttStartDate Then
                    MyGanttEndDate = MyGanttEndDate.AddDays(1)
                End If
                ' Rows whose end falls before their start are ignored, as are keys with no task in
                ' Gantt1.
                If MyGanttEndDate > MyGanttStartDate Then
                    Dim MyTaskItem As KS.Gantt.TaskItem = Gantt1.Tasks.FindItemByKey(MyKeyInGantt)
                    If MyTaskItem IsNot Nothing Then
                        If MyTaskItem.StartDate <> MyGanttStartDate Then
                            MustSave = True
                            MyTaskItem.StartDate = MyGanttStartDate
                        End If
                        If MyTaskItem.EndDate <> MyGanttEndDate Then
                            MustSave = True
                            MyTaskItem.EndDate = MyGanttEndDate
                        End If
                        ' Runs for every matched task, even when neither date changed.
                        MyTaskItem.Recalculate(False)

                    End If
                End If
            Next
            If MustSave Then
                ' Layout is redone only when a date actually moved, right before saving.
                Gantt1.AutoArrangeRows()
                Gantt1.AutoMoveItems()
                If SaveGantt(True) Then
                    RaiseDbaseChangedEvent(Estimate.WhatIsChanged.Gantt, "", 0)
                    MustReFreshGantt = False
                    Return True
                End If
            End If
        End If
        MustReFreshGantt = False
        Return False
        End Using


    End Function
#Region "Multi persona collaboration"

    ''' <summary>
    ''' Removes from Gantt1 every task that fails the owner rule for Sharing, then removes the empty
    ''' groups that fail it, and saves. Owner checks are prefix matches (StartsWith) on the "Owner"
    ''' property. Complete sharing or no Gantt leaves everything untouched.
    ''' </summary>
    Public Sub AdaptGanttForSharing(ParentUser As String, Sharing As PlannerSharing)
        ' If one person works A other works wp1, he may:
        '     1test) save plan without wp1 Taskes
        '     2test) save empty plan

        ' For less distraction, once person need to work without changes from others, 
        ' it may use a Gantt without groups from other persons


        If Gantt1 Is Nothing OrElse Sharing = PlannerSharing.Complete Then Return

        ' Holds tasks, despite its name, and is the only input to the deletion pass below.
        Dim GroupsToKeep As New List(Of KS.Gantt.TaskItem) ' I will keep Gantt tasks those for user owner, if I will share my child tasks and its children's.
        For Each task As KS.Gantt.TaskItem In Gantt1.Tasks
            Dim owner As String = CStr(task.GetProperty("Owner"))
            Select Case Sharing
                Case PlannerSharing.ChildTasks
                    If owner IsNot Nothing AndAlso owner.StartsWith(UserPath) Then
                        GroupsToKeep.Add(task)
                    End If
                Case PlannerSharing.ChildTasksAndMyTasks ' IL CARTELLIO DI UNA PERSONA DEVE SAPERE CHE LA PERSONA PIU IMPORTANTE HA TRUPPA
                    ' With no parent user, tasks without an owner are kept as shared. When a
                    ' parent user is given they are dropped, because the prefix test below needs a
                    ' non-null owner.
                    If ParentUser = "" Then
                        If owner Is Nothing OrElse owner = "" Then
                            GroupsToKeep.Add(task)
                            Continue For
                        End If
                    End If
                    If owner Is Nothing Then Continue For
                    If (ParentUser <> "" AndAlso owner.StartsWith(ParentUser)) OrElse owner.StartsWith(UserPath) Then
                        GroupsToKeep.Add(task)
                        Continue For
                    End If

                Case PlannerSharing.ChildTasksAndRelatedTasks
                    If owner IsNot Nothing AndAlso owner.StartsWith(UserPath) Then
                        GroupsToKeep.Add(task)
                    End If
                    ' Iterates over a snapshot because AddRelatedGanttTasks appends to
                    ' GroupsToKeep, and changing a list while enumerating it throws. Tasks reached
                    ' only through dependencies are kept whatever their owner.
                    For Each child As KS.Gantt.TaskItem In New List(Of TaskItem)(GroupsToKeep)
                        AddRelatedGanttTasks(child, GroupsToKeep)
                    Next

            End Select
        Next
        ' Remove tasks with owner not compliant
        Dim TaskToDelete As New List(Of KS.Gantt.TaskItem)
        ' Deletions are collected first so Gantt1.Tasks is not modified while it is enumerated.
        For Each Task As KS.Gantt.TaskItem In Gantt1.Tasks
            If Not GroupsToKeep.Contains(Task) Then
                TaskToDelete.Add(Task)
            End If
        Next
        For Each task As KS.Gantt.TaskItem In TaskToDelete
            Gantt1.Tasks.Remove(task)
        Next
        ' Repeats because deleting an empty group can leave its parent group empty. The loop ends
        ' on the first pass that finds nothing to delete. Groups that still have children are kept
        ' whatever their owner.
        Do
            Dim GroupsToDelete As New List(Of KS.Gantt.GroupItem)
            For Each Group As KS.Gantt.GroupItem In Gantt1.Groups
                If Group.ChildItems.Count = 0 Then
                    Dim owner As String = CStr(Group.GetProperty("Owner"))
                    Select Case Sharing
                        Case PlannerSharing.Complete
                            Continue For
                        Case PlannerSharing.ChildTasks, PlannerSharing.ChildTasksAndRelatedTasks
                            If owner IsNot Nothing AndAlso owner.StartsWith(UserPath) Then
                                Continue For
                            End If
                        Case PlannerSharing.ChildTasksAndMyTasks
                            ' Mirrors the task rules so that a group survives exactly when a task
                            ' with the same owner would.
                            If ParentUser = "" AndAlso (owner Is Nothing OrElse owner = "") Then
                                Continue For
                            End If
                            If owner IsNot Nothing AndAlso ((ParentUser <> "" AndAlso owner.StartsWith(ParentUser)) OrElse owner.StartsWith(UserPath)) Then
                                Continue For
                            End If

                    End Select
                    GroupsToDelete.Add(Group)
                End If
            Next
            If GroupsToDelete.Count = 0 Then Exit Do
            For Each Group As KS.Gantt.GroupItem In GroupsToDelete
                Gantt1.Groups.Remove(Group)
            Next

        Loop

        ' The result of the save is not checked.
        SaveGantt(True)
    End Sub
    ''' <summary>
    ''' Copies the scheduling fields, then rebuilds dependencies and resource links against the
    ''' objects of this estimate's Gantt1, matched by key. Links to tasks or resources that Gantt1
    ''' lacks are silently dropped, so callers must create every target item before copying.
    ''' </summary>
    Private Sub CopyTaskItem(src As TaskItem, dst As TaskItem, childuser As String)
        dst.ASAP = src.ASAP
        dst.CalendarKey = src.CalendarKey 'IT is a String
        dst.Duration = src.Duration
        dst.DurationType = src.DurationType

        dst.EarliestEndDate = src.EarliestEndDate
        dst.EarliestStartDate = src.EarliestStartDate
        dst.EndDateRule = src.EndDateRule
        dst.Estimated = src.Estimated
        dst.IsMilestone = src.IsMilestone
        dst.LatestEndDate = src.LatestEndDate
        dst.LatestStartDate = src.LatestStartDate
        dst.PercentDone = src.PercentDone
        dst.PercentDonePercent = src.PercentDonePercent
        dst.Priority = src.Priority
        dst.ProjectCalendarCombinationMode = src.ProjectCalendarCombinationMode


        dst.StartDateRule = src.StartDateRule
        dst.Status = src.Status


        dst.TaskType = src.TaskType

        ' Only the dependency type and delay type are copied beyond the constructor arguments of
        ' AddDependence.
        dst.Dependencies.Clear()
        For Each relation As KS.Gantt.TaskRelation In src.Dependencies
            Dim DstTask As KS.Gantt.TaskItem = Gantt1.Tasks.FindItemByKey(relation.Task.Key)
            If DstTask IsNot Nothing Then
                With dst.AddDependence(DstTask, relation.DelayDays, relation.TaskRelationMode)
                    .TaskRelationType = relation.TaskRelationType
                    .DelayDurationType = relation.DelayDurationType
                End With
            End If
        Next
        dst.Resources.Clear()
        For Each relation As ResourceRelation In src.Resources

            Dim DstResource As ResourceItem = Gantt1.Resources.FindItemByKey(relation.Resource.Key)
            If DstResource IsNot Nothing Then
                ' A new relation is built so it points at Gantt1's ResourceItem rather than the
                ' source chart's.
                Dim NewRelation As New ResourceRelation(DstResource, relation.ProposedUnit, relation.Responsible) ' #optimizeGantts to speed up

                dst.Resources.Add(NewRelation)
            End If
        Next

        ' Works are cleared and refilled from the source list. Unlike dependencies and resources,
        ' they are added without a lookup in Gantt1.
        dst.Works.Clear()
        For Each work As WorkItem In src.Works
            dst.Works.Add(work)
        Next
    End Sub
    Private Sub CopyGroupItem(src As GroupItem, dst As GroupItem, childuser As String)

    End Sub
    ''' <summary>
    ''' Copies the fields common to groups and tasks inside a BeginEdit/EndEdit pair, re-parents the
    ''' item, then hands off to the group or task copier by ItemType. Tag is cleared and Modified
    ''' set so the item is treated as changed.
    ''' </summary>
    Private Sub CopyGanttItem(src As GanttItem, dst As GanttItem, childuser As String)
        dst.BeginEdit()
        dst.DataGridRowBackgroundStyle = src.DataGridRowBackgroundStyle
        dst.DataGridRowForegroundStyle = src.DataGridRowForegroundStyle
        dst.Description = src.Description
        dst.EndDate = src.EndDate
        dst.FormatStyle = src.FormatStyle
        dst.Granularity = src.Granularity
        dst.Key = src.Key
        dst.LockToRow = False
        dst.Modified = True

        ' Re-parenting happens only when the parent key differs. The item leaves its old group and
        ' joins the group in Gantt1 with the source's parent key. If no such group exists, the
        ' item stays without a parent.
        If dst.ParentItemKey <> src.ParentItemKey Then
            Dim MyParentItem As GroupItem = dst.ParentItem
            If MyParentItem IsNot Nothing Then
                MyParentItem.RemoveChild(dst.Key)
            End If
            If src.ParentItemKey <> "" Then
                Dim NewParentItem As GroupItem = Gantt1.Groups.FindItemByKey(src.ParentItemKey)
                If NewParentItem IsNot Nothing AndAlso Not NewParentItem.ChildItems.Contains(dst) Then
                    NewParentItem.AddChild(dst)
                End If
            End If
        End If

        ' The property bag, which carries "Owner", is copied as XML so ownership travels with the
        ' item.
        dst.SetPropertiesXML(src.GetPropertiesXML)
        dst.RowBackgroundStyle = src.RowBackgroundStyle
        dst.StartDate = src.StartDate
        dst.Tag = Nothing
        dst.Text = src.Text

        ' on xml we have the data
        Select Case src.ItemType
            Case GanttItemType.Group
                CopyGroupItem(CType(src, GroupItem), CType(dst, GroupItem), childuser)
            Case GanttItemType.Task
                CopyTaskItem(CType(src, TaskItem), CType(dst, TaskItem), childuser)
        End Select
        dst.EndEdit()
    End Sub
    ''' <summary>
    ''' Makes the items in this Gantt whose owner starts with the child's UserPath mirror the
    ''' child's Gantt. Matching items are updated, items the child no longer has are deleted, and
    ''' items only the child has are created. It does nothing unless both estimates have a Gantt
    ''' mode and the child has Transparency set.
    ''' </summary>
    Public Sub MergeGantt(ChildEstimate As Estimate)
        'Il gantt child sarà salvato separatamente, ma qui devo mergiarlo
        'chiudoe riapro l'edit dei gruppi
        If GanttFeature = EGantt.None OrElse ChildEstimate.GanttFeature = EGantt.None OrElse Not ChildEstimate.Transparency Then Return
        Dim ChildPath = ChildEstimate.UserPath

        ' Both planners must be loaded before their Gantt1 collections are compared.
        LoadPlanner()
        ChildEstimate.LoadPlanner()

        ' Keys are items of ChildEstimate's Gantt and values are the matching items of this Gantt,
        ' so CopyGanttItem always copies from the child into this estimate.
        Dim ItemToUpdate As New Dictionary(Of GanttItem, GanttItem)
        Dim ItemToDelete As New List(Of GanttItem)
        Dim ItemToCreate As New List(Of GanttItem)

        ' Only the owner of this side's item is checked here. A key found on the child side is
        ' updated whatever owner it has there.
        For Each GroupOfChild As GroupItem In Gantt1.Groups
            Dim Owner As String = CStr(GroupOfChild.GetProperty("Owner"))
            If Owner IsNot Nothing AndAlso Owner.StartsWith(ChildPath) Then
                Dim GroupOnParent As GroupItem = ChildEstimate.Gantt1.Groups.FindItemByKey(GroupOfChild.Key)
                If GroupOnParent IsNot Nothing Then
                    ItemToUpdate.Add(GroupOnParent, GroupOfChild)
                Else
                    ItemToDelete.Add(GroupOfChild)
                End If

            End If
        Next
        For Each GroupOfParent As GroupItem In ChildEstimate.Gantt1.Groups
            Dim Owner As String = CStr(GroupOfParent.GetProperty("Owner"))
            If Owner IsNot Nothing AndAlso Owner.StartsWith(ChildPath) Then
                If Gantt1.Groups.FindItemByKey(GroupOfParent.Key) Is Nothing Then
                    ItemToCreate.Add(GroupOfParent)
                End If
            End If
        Next

        For Each TaskOfChild As TaskItem In Gantt1.Tasks
            Dim Owner As String = CStr(TaskOfChild.GetProperty("Owner"))
            If Owner IsNot Nothing AndAlso Owner.StartsWith(ChildPath) Then
                Dim TaskOnParent As KS.Gantt.TaskItem = ChildEstimate.Gantt1.Tasks.FindItemByKey(TaskOfChild.Key)

                If TaskOnParent IsNot Nothing Then
                    ItemToUpdate.Add(TaskOnParent, TaskOfChild)
                Else
                    ItemToDelete.Add(TaskOfChild)
                End If

            End If
        Next
        For Each TaskOfParent As TaskItem In ChildEstimate.Gantt1.Tasks
            Dim Owner As String = CStr(TaskOfParent.GetProperty("Owner"))
            If Owner IsNot Nothing AndAlso Owner.StartsWith(ChildPath) Then
                If Gantt1.Tasks.FindItemByKey(TaskOfParent.Key) Is Nothing Then
                    ItemToCreate.Add(TaskOfParent)
                End If
            End If
        Next


        For Each Item In ItemToDelete
            Select Case Item.ItemType
                Case GanttItemType.Group
                    Gantt1.Groups.Remove(CType(Item, GroupItem))
                Case GanttItemType.Task
                    Gantt1.Tasks.Remove(CType(Item, TaskItem))
            End Select
        Next

        ' New items are blank shells that carry only the key. They are registered for update so
        ' the copy loop fills them in.
        For Each Item In ItemToCreate
            Dim MyGanttItem As GanttItem = Nothing
            Select Case Item.ItemType
                Case GanttItemType.Group
                    MyGanttItem = New GroupItem
                    MyGanttItem.Key = Item.Key
                    Gantt1.Groups.Add(CType(MyGanttItem, GroupItem))
                Case GanttItemType.Task
                    MyGanttItem = New TaskItem
                    MyGanttItem.Key = Item.Key
                    Gantt1.Tasks.Add(CType(MyGanttItem, TaskItem))
            End Select

            ItemToUpdate.Add(Item, MyGanttItem)

        Next

        ' Copying starts only after every create and delete, so parent groups and dependency
        ' targets already exist in Gantt1 when CopyGanttItem and CopyTaskItem look them up by key.
        For Each Item In ItemToUpdate.Keys
            Dim dest = ItemToUpdate(Item)
            CopyGanttItem(Item, dest, ChildPath)
        Next
        Gantt1.AutoArrangeRows()
        Gantt1.AutoMoveItems()
        SaveGantt(True)

    End Sub
    ''' <summary>
    ''' Depth-first walk over dependencies that adds every task reachable from task. The Contains
    ''' check stops cycles: with A depending on B and B on A, starting from A adds B, and the
    ''' recursion into B stops because A is already in the list.
    ''' </summary>
    Private Sub AddRelatedGanttTasks(task As KS.Gantt.TaskItem, taskstokeep As List(Of KS.Gantt.TaskItem))
        For Each task2 As KS.Gantt.TaskRelation In task.Dependencies
            If Not taskstokeep.Contains(task2.Task) Then
                taskstokeep.Add(task2.Task)
                AddRelatedGanttTasks(task2.Task, taskstokeep)
            End If
        Next
    End Sub

#End Region

End Class
End Namespace

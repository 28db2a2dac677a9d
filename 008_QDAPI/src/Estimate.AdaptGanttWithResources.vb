' Rebuilds a Gantt chart's work items, skills and resources from the estimate's workforce data. It
' first finds the overhead sheet marked PLANNER and strips every task of its works and resources.
' Then, for each WORKFORCE sheet, it builds one SUM formula per kind row and creates a view
' through CreateViewToLoadColumnsInOverhead. It reads that view ordered by Gantt start date and
' turns each positive hour total into a WorkItem. That WorkItem is staffed through
' TryAssigningResource, first from existing resources of the matching skill and then from newly
' created ones. Task types changed at the start are restored in a Finally block, even if the
' rebuild fails.
Imports KS.Gantt
Imports QDV.Common.Common

Namespace QDAPI
Partial Class Estimate

    ''' <summary>
    ''' RemoveAll also clears every skill and resource before the rebuild. RemoveNotNeeded drops
    ''' unassigned resources and their unused skills afterwards. AdaptRates resets the hourly cost
    ''' of single-skill resources from the sheet rates.
    ''' </summary>
    Public Sub AdaptGanttWithResources(ByVal Gantt1 As Gantt, ByVal RemoveAll As Boolean, ByVal RemoveNotNeeded As Boolean, ByVal AdaptRates As Boolean)
        ' The hours expression is injected into every SUM formula. When DatabaseOfEstimate is set,
        ' it becomes a CASE expression instead of the plain BoQInternalQuantity column.
        Dim VarColsHours As String = "BoQInternalQuantity"
        If DatabaseOfEstimate Then
            VarColsHours = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN (QuantityInBase + QuantityInBaseFromHat)/Quantity ELSE BoQInternalQuantity END"
        End If

        'identify worksheet
        Dim WorksheetO As SpreadsheetGear.IWorksheet = Nothing
        ' Cell IV3 marks template sheets to skip, and IV2 holds the sheet context. Only the first
        ' non-template PLANNER sheet is used.
        For Each WS2 As SpreadsheetGear.IWorksheet In GetOverheadWorkbook().Worksheets
            If WS2.Cells("IV3").Text = "TEMPLATE" Then Continue For
            Dim Ctx As String = WS2.Cells("IV2").Text
            If Ctx <> "PLANNER" Then Continue For
            WorksheetO = WS2
            Exit For
        Next
        ' Without a planner sheet the method returns before touching any task, so the Gantt stays
        ' unchanged.
        If WorksheetO Is Nothing Then Exit Sub

        ' Records the original type of each task switched below, so the Finally block can put it
        ' back.
        Dim ModifiedTasks As Generic.Dictionary(Of TaskItem, TaskItem.TaskTypes) = New Generic.Dictionary(Of TaskItem, TaskItem.TaskTypes)
        Try
            'delete all work items in the planner
            For Each Task As TaskItem In Gantt1.Tasks
                ' Only Normal and GroupLine tasks have their type changed, and the original is
                ' saved first; every task loses its works and resources either way.
                Select Case Task.TaskType
                    Case TaskItem.TaskTypes.Normal, TaskItem.TaskTypes.GroupLine
                        ModifiedTasks.Add(Task, Task.TaskType)
                        Task.TaskType = 3
                    Case Else
                        'do nothing
                End Select
                Task.Works.Clear()
                Task.Resources.Clear()
            Next
            If RemoveAll = True Then
                Gantt1.Skills.Clear()
                Gantt1.Resources.Clear()
            End If
            Dim WBK As SpreadsheetGear.IWorkbook = GetOverheadWorkbook()
            ' Unit names come from rows 0 to 7, column 3, of QDV_Names. A unit's position in this
            ' array is the index passed to WorkforceUnitInHour.
            Dim Units(7) As String
            For Index = 0 To 7
                Units(Index) = WBK.Worksheets("QDV_Names").Cells(Index, 3).Text
            Next
            ' Counting the WORKFORCE sheets first decides whether skill names need a sheet prefix
            ' to stay unique.
            Dim NumberOfResourceSheets As Integer = 0
            For Each WS2 As SpreadsheetGear.IWorksheet In WBK.Worksheets
                If WS2.Cells("IV3").Text = "TEMPLATE" Then Continue For
                Dim Ctx As String = WS2.Cells("IV2").Text
                If Ctx <> "WORKFORCE" Then Continue For
                NumberOfResourceSheets += 1
            Next
            Dim MultipleResources As Boolean = NumberOfResourceSheets > 1
            For Each WS2 As SpreadsheetGear.IWorksheet In WBK.Worksheets
                If WS2.Cells("IV3").Text = "TEMPLATE" Then Continue For
                Dim Ctx As String = WS2.Cells("IV2").Text
                If Ctx <> "WORKFORCE" Then Continue For
                Dim ListOfFormulas As New SortedList(Of Integer, String)
                Dim ListOfCols As New Generic.Dictionary(Of String, Integer)

                ' Cell IV4 holds the prefix that replaces WORKFORCE_ in column names. For example,
                ' prefix ELEC turns WORKFORCE_TotalTime into ELEC_TotalTime.
                Dim PrefixInFile As String = WS2.Cells("IV4").Text

                Dim NbOfRows As Integer = GetNbOfRows(WS2)

                Dim VarTimeInOverhead As String = "WORKFORCE_TotalTime".Replace("WORKFORCE_", PrefixInFile & "_")
                Dim VarKindID As String = "WORKFORCE_KindID".Replace("WORKFORCE_", PrefixInFile & "_")

                Dim ListOfRows As New Generic.Dictionary(Of Integer, String)
                Dim ListOfKindNames As New Generic.Dictionary(Of Integer, String)
                Dim ListOfRates As New Generic.Dictionary(Of Integer, Double)
                Dim PerUnit As Boolean = ctx = "WORKFORCE"
                Dim WorkforceUnit As String = ""
                If PerUnit Then
                    WorkforceUnit = WS2.Cells("$I$3").Text
                Else
                    WorkforceUnit = WS2.Cells("$H$3").Text
                End If
                ' Array.IndexOf gives -1 when the unit text is not among the eight names.
                Dim WorkforceUnitIndex As Integer = Array.IndexOf(Units, WorkforceUnit)
                Dim WorkforceUnitInHour As Double = Me.WorkforceUnitInHour(WorkforceUnitIndex)

                ' Kind rows start at row 12, and rows with an empty kind ID in column 0 are
                ' skipped. Each list is keyed by the row number, which later names the view column
                ' read as "Col" & row, e.g. Col12.
                For Row = 12 To 12 + NbOfRows - 1
                    Dim KindID As String = WS2.Cells(Row, 0).Text
                    Dim KindName As String = WS2.Cells(Row, 1).Text
                    If KindID <> "" Then
                        ListOfRows.Add(Row, KindID)
                        ListOfKindNames.Add(Row, KindName)
                        If (PerUnit) Then
                            ' A rate is stored only when the cell is numeric. In the other branch
                            ' the rate is column 7 divided by column 6, e.g. 500 / 10 = 50, and a
                            ' zero divisor is skipped.
                            If WS2.Cells(Row, 6) IsNot Nothing AndAlso IsNumeric(WS2.Cells(Row, 6).Value) Then ListOfRates.Add(Row, WS2.Cells(Row, 6).Value)
                        Else
                            If WS2.Cells(Row, 7) IsNot Nothing AndAlso IsNumeric(WS2.Cells(Row, 7).Value) AndAlso WS2.Cells(Row, 6) IsNot Nothing AndAlso IsNumeric(WS2.Cells(Row, 6).Value) AndAlso WS2.Cells(Row, 6).Value > 0 Then ListOfRates.Add(Row, WS2.Cells(Row, 7).Value / WS2.Cells(Row, 6).Value)
                        End If

                        ' A formula is made only when the sheet's time column is in
                        ' VarColsMinutes. For kind K1 it reads SUM(<hours> * CASE WHEN ELEC_KindID
                        ' IN ('K1') THEN ELEC_TotalTime ELSE 0.0 END), so each task sums only the
                        ' time of that kind.
                        If VarColsMinutes.ContainsKey(VarTimeInOverhead) Then
                            If ListOfCols.ContainsKey(VarTimeInOverhead) = False Then ListOfCols.Add(VarTimeInOverhead, 0)
                            Dim VLoaded As String = "'" & KindID & "'"
                            Dim LoadingFunction As String = ""
                            LoadingFunction = "SUM(" & VarColsHours & " * CASE WHEN " & VarKindID & " IN (" & VLoaded & ") THEN " & VarTimeInOverhead & " ELSE 0.0 END)"
                            ListOfFormulas.Add(Row, LoadingFunction)
                            If ListOfCols.ContainsKey(VarKindID) = False Then ListOfCols.Add(VarKindID, 0)
                        End If

                    End If
                Next

                ' The key column becomes KeyInGantt, which FindItemByKey uses below to match
                ' reader rows to Gantt tasks.
                Dim CLabelI As Object = "TaskInGantt"
                Dim ClabelUsed As String = CLabelI
                Dim QueryI1 As String = "SELECT * from OverheadView ORDER BY GanttStartDate"
                If ListOfCols.ContainsKey(CLabelI) = False Then ListOfCols.Add(CLabelI, 0)
                If CLabelI = "TaskInGantt" Then
                    If ListOfCols.ContainsKey("KeyInGantt") = False Then ListOfCols.Add("KeyInGantt", 0)
                    ClabelUsed = "KeyInGantt"
                End If
                ' The view is built and read only if at least one kind row produced a formula;
                ' otherwise the sheet adds nothing.
                If ListOfFormulas.Count > 0 Then CreateViewToLoadColumnsInOverhead(WorksheetO, "OverheadView", ClabelUsed, False, "", "", PrefixInFile, ListOfRows)
                If QueryI1 <> "" And ListOfFormulas.Count > 0 Then
                    Dim RDX As System.Data.SQLite.SQLiteDataReader = Nothing
                    RDX = GetReader(QueryI1)
                    Try
                    Dim PrefixForSkill = PrefixInFile
                    ' With several workforce sheets a skill is named prefix@KindID, e.g. ELEC@K1;
                    ' with one sheet it is just K1.
                    If MultipleResources Then
                        PrefixForSkill &= "@"
                    Else
                        PrefixForSkill = ""
                    End If
                    Dim AllSkills As New Generic.Dictionary(Of String, SkillItem)
                    ' Maps skill text to each resource holding that skill and the resource's
                    ' booking timeline, keyed by date.
                    Dim ResourcesWithRates As New Generic.Dictionary(Of String, System.Collections.Generic.Dictionary(Of ResourceItem, Generic.SortedList(Of Date, Double)))
                    For Each Skill As SkillItem In Gantt1.Skills
                        AllSkills.Add(Skill.Text, Skill)
                        ResourcesWithRates.Add(Skill.Text, New Generic.Dictionary(Of ResourceItem, Generic.SortedList(Of Date, Double)))
                    Next
                    ' Resources are ordered by their Priority property. Adding a growing offset
                    ' keeps equal priorities distinct, so the SortedList never gets a duplicate
                    ' key and ties keep Gantt order. For example, two resources with priority 1
                    ' get keys 1.000001 and 1.000002.
                    Dim Resources As New Generic.SortedList(Of Double, ResourceItem)
                    Dim Order As Double = 0.000001
                    For Each Resource As ResourceItem In Gantt1.Resources
                        Dim Priority As Double = Resource.GetProperty("Priority")
                        Resources.Add(Priority + Order, Resource)
                        Order += 0.000001
                    Next
                    For Each Resource As ResourceItem In Resources.Values
                        ' One timeline instance is shared by all skills of a resource, so a
                        ' booking made through one skill is seen through the others. Skills not
                        ' already in the Gantt are ignored here.
                        Dim BUsage As New Generic.SortedList(Of Date, Double)
                        For Each Skill As SkillItem In Resource.Skills
                            If ResourcesWithRates.ContainsKey(Skill.Text) Then
                                ResourcesWithRates(Skill.Text).Add(Resource, BUsage)
                            End If
                        Next
                    Next
                    Do While RDX.Read
                        Dim TaskI As String = RDX.Item(ClabelUsed)
                        If TaskI <> "" Then
                            Dim TaskItemMatch As TaskItem = Gantt1.Tasks.FindItemByKey(TaskI)
                            If TaskItemMatch IsNot Nothing Then
                                For Each TmplCol As Integer In ListOfFormulas.Keys
                                    ' The view value is in the sheet's workforce unit and is
                                    ' converted to hours. For example, 3 units at 8 hours per unit
                                    ' gives 24 hours.
                                    Dim WorkforceHours As Double = ReadDouble(RDX, "Col" & TmplCol) * WorkforceUnitInHour
                                    If WorkforceHours > 0 Then
                                        Dim Skill As SkillItem
                                        ' A missing skill is created once, with the kind name as
                                        ' description. It is registered in the Gantt and in both
                                        ' lookup maps, so later rows reuse it.
                                        If AllSkills.ContainsKey(PrefixForSkill & ListOfRows(TmplCol)) Then
                                            Skill = AllSkills(PrefixForSkill & ListOfRows(TmplCol))
                                        Else
                                            Skill = New SkillItem
                                            Skill.Text = PrefixForSkill & ListOfRows(TmplCol)
                                            Skill.Description = ListOfKindNames(TmplCol)
                                            AllSkills.Add(Skill.Text, Skill)
                                            Gantt1.Skills.Add(Skill)
                                            ResourcesWithRates.Add(Skill.Text, New Generic.Dictionary(Of ResourceItem, Generic.SortedList(Of Date, Double)))
                                        End If
                                        Dim WorkItem As New WorkItem
                                        ' WorkHours starts at zero, and the passes below compare
                                        ' it with WorkforceHours until enough hours are assigned.
                                        WorkItem.WorkHours = 0
                                        WorkItem.Skill = Skill
                                        TaskItemMatch.Works.Add(WorkItem)

                                        're-estimate rate if asked
                                        If AdaptRates Then
                                            Dim ResourcesForSkill As List(Of ResourceItem) = ResourcesWithRates(Skill.Text).Keys.ToList
                                            For Each Res As ResourceItem In ResourcesForSkill
                                                ' Only resources with exactly one skill get the
                                                ' sheet rate, divided back to a per-hour cost. For
                                                ' example, 400 per unit at 8 hours per unit gives
                                                ' 50.
                                                If Res.Skills.Count = 1 Then
                                                    If ListOfRates.ContainsKey(TmplCol) Then Res.CostPerHour = ListOfRates(TmplCol) / WorkforceUnitInHour
                                                End If
                                            Next
                                        End If

                                        'try to find an existing matching resource, free at the start of the task
                                        Dim ResourcesForSkill2 As List(Of ResourceItem) = ResourcesWithRates(Skill.Text).Keys.ToList
                                        ' First pass: it tries each resource whose last booking
                                        ' date is not after the task start, with the flag False.
                                        ' It stops when an attempt fails and leaves
                                        ' ResFreeAtTheStart below 1.
                                        Dim ResFreeAtTheStart As Double = 1
                                        Dim LastResource As ResourceItem = Nothing
                                        For Each ResourceById As ResourceItem In ResourcesForSkill2
                                            LastResource = ResourceById
                                            Dim ClockForRes As SortedList(Of Date, Double) = ResourcesWithRates(Skill.Text)(ResourceById)
                                            If ClockForRes.Count = 0 OrElse ClockForRes.Keys(ClockForRes.Count - 1) <= TaskItemMatch.StartDate Then
                                                ResFreeAtTheStart = 1
                                                If Not TryAssigningResource(ResourceById, TaskItemMatch, WorkItem, WorkforceHours, ResourcesWithRates(Skill.Text), ResFreeAtTheStart, False) Then
                                                    If ResFreeAtTheStart < 1 Then Exit For
                                                End If
                                            End If
                                        Next
                                        ' Rounding to 4 decimals keeps tiny floating remainders,
                                        ' such as 23.99999 against 24, from triggering more
                                        ' passes. This second pass tries resources still booked
                                        ' after the start, with the flag True.
                                        If Math.Round(WorkItem.WorkHours, 4) < Math.Round(WorkforceHours, 4) Then
                                            For Each ResourceById As ResourceItem In ResourcesForSkill2
                                                Dim ClockForRes As SortedList(Of Date, Double) = ResourcesWithRates(Skill.Text)(ResourceById)
                                                If ClockForRes.Count > 0 AndAlso ClockForRes.Keys(ClockForRes.Count - 1) > TaskItemMatch.StartDate Then
                                                    Dim ResFreeAtTheEnd As Double = 1
                                                    If TryAssigningResource(ResourceById, TaskItemMatch, WorkItem, WorkforceHours, ResourcesWithRates(Skill.Text), ResFreeAtTheEnd, True) Then Exit For
                                                End If
                                            Next
                                        End If
                                        ' If hours are still short after the first pass stopped on
                                        ' a partly free resource, the last resource seen is tried
                                        ' again with the flag True.
                                        If Math.Round(WorkItem.WorkHours, 4) < Math.Round(WorkforceHours, 4) AndAlso ResFreeAtTheStart < 1 AndAlso LastResource IsNot Nothing AndAlso Not TryAssigningResource(LastResource, TaskItemMatch, WorkItem, WorkforceHours, ResourcesWithRates(Skill.Text), ResFreeAtTheStart, True) Then
                                            MsgBox("Info for development: This should never happen", MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
                                        End If
                                        Dim NewResource As ResourceItem = Nothing
                                        If Math.Round(WorkItem.WorkHours, 4) < Math.Round(WorkforceHours, 4) Then
                                            ' New resources are numbered after the skill's
                                            ' existing ones. For example, with two resources for
                                            ' skill ELEC@K1 the next is ELEC@K1_3. Creation
                                            ' continues until an attempt returns False, with at
                                            ' most 1000 as the top index.
                                            For IndexOfResource As Integer = ResourcesWithRates(Skill.Text).Count + 1 To 1000
                                                NewResource = New ResourceItem
                                                NewResource.Text = PrefixForSkill & ListOfRows(TmplCol) & "_" & IndexOfResource
                                                NewResource.Description = ListOfKindNames(TmplCol)
                                                NewResource.Role = ListOfKindNames(TmplCol)
                                                If ListOfRates.ContainsKey(TmplCol) Then NewResource.CostPerHour = ListOfRates(TmplCol) / WorkforceUnitInHour
                                                ' Priority 1 is used when everything was cleared,
                                                ' and 9 otherwise.
                                                NewResource.SetProperty("Priority", If(RemoveAll, "1", "9"))
                                                NewResource.Skills.Add(Skill)
                                                Gantt1.Resources.Add(NewResource)
                                                ResourcesWithRates(Skill.Text).Add(NewResource, New Generic.SortedList(Of Date, Double))

                                                ResFreeAtTheStart = 1
                                                If Not TryAssigningResource(NewResource, TaskItemMatch, WorkItem, WorkforceHours, ResourcesWithRates(Skill.Text), ResFreeAtTheStart, False) Then
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        ' If hours remain, the resources busy after the start are
                                        ' tried again with the flag True.
                                        If Math.Round(WorkItem.WorkHours, 4) < Math.Round(WorkforceHours, 4) Then
                                            For Each ResourceById2 As ResourceItem In ResourcesForSkill2
                                                Dim ClockForRes As SortedList(Of Date, Double) = ResourcesWithRates(Skill.Text)(ResourceById2)
                                                If ClockForRes.Count > 0 AndAlso ClockForRes.Keys(ClockForRes.Count - 1) > TaskItemMatch.StartDate Then
                                                    Dim ResFreeAtTheEnd As Double = 1
                                                    If TryAssigningResource(ResourceById2, TaskItemMatch, WorkItem, WorkforceHours, ResourcesWithRates(Skill.Text), ResFreeAtTheEnd, True) Then Exit For
                                                End If
                                            Next
                                        End If
                                        ' When hours are still short, the last created resource
                                        ' takes the remainder. When they are complete, that
                                        ' resource is taken out of the skill map and the Gantt.
                                        If Math.Round(WorkItem.WorkHours, 4) < Math.Round(WorkforceHours, 4) Then
                                            If Not TryAssigningResource(NewResource, TaskItemMatch, WorkItem, WorkforceHours, ResourcesWithRates(Skill.Text), ResFreeAtTheStart, True) Then
                                                MsgBox("Info for development: This should never happen", MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
                                            End If
                                        ElseIf NewResource IsNot Nothing Then
                                            ResourcesWithRates(Skill.Text).Remove(NewResource)
                                            Gantt1.Resources.Remove(NewResource)
                                        End If
                                    End If
                                Next
                                ' Recalculate runs once per matched task, after works for all kind
                                ' rows have been added.
                                TaskItemMatch.Recalculate(False)
                            End If
                        End If
                    Loop
                    Finally
                        ' The reader is closed even when assignment throws, before moving to the
                        ' next sheet.
                        If RDX IsNot Nothing Then RDX.Close()
                    End Try
                End If
            Next
            ' Resources with no assigned task are removed. A skill survives only if some remaining
            ' resource holds it, so skills created above but never staffed are dropped too.
            Dim UsedSkills As New List(Of SkillItem)
            If RemoveNotNeeded Then
                Dim ResourcesToRemove As New List(Of ResourceItem)
                For Each Resource As ResourceItem In Gantt1.Resources
                    If Resource.AssignedTasks.Count = 0 Then
                        ResourcesToRemove.Add(Resource)
                    Else
                        For Each Skill In Resource.Skills
                            If UsedSkills.Contains(Skill) = False Then UsedSkills.Add(Skill)
                        Next
                    End If
                Next
                For Each Resource As ResourceItem In ResourcesToRemove
                    Gantt1.Resources.Remove(Resource)
                Next
                Dim SkillsToRemove As New List(Of SkillItem)
                For Each Skill As SkillItem In Gantt1.Skills
                    If UsedSkills.Contains(Skill) = False Then SkillsToRemove.Add(Skill)
                Next
                For Each Skill As SkillItem In SkillsToRemove
                    Gantt1.Skills.Remove(Skill)
                Next
            End If
        Finally
            ' Restores the saved task types even after an exception, so the temporary type change
            ' never stays on the chart.
            For Each Task As TaskItem In ModifiedTasks.Keys
                Task.TaskType = ModifiedTasks(Task)
            Next
        End Try

    End Sub
End Class
End Namespace

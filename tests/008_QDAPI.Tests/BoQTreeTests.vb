''' <summary>
''' Checks the task tree of an estimate through the API: branch totals after tasks are added and
''' deleted, linked tasks, a task's data memo, and the labels given to new tasks. Each test builds
''' its own estimate from the shared fixture and works on the fixture's first task. Each test closes
''' its estimate in Finally, so a failing assertion does not leave it open. Totals are read only
''' after ComputeBoQ, which each test calls again after it changes rows or tasks.
''' </summary>
<Collection("api")>
Public Class BoQTreeTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub TheBranchTotal_IsTheSumOfItsTasks_AndFollowsADeletedTask()
        Dim est = F.NewEstimate("Tree")
        Try
            ' The two rows give 12 × 80 + 3 × 150 = 960 + 450 = 1410, the root total the
            ' assertions start from.
            F.AddRows(est, {12, 80}, {3, 150})
            Dim second As String = est.CreateNewTask(ApiFixture.Task, True)
            ' The new task's key is expected to carry 002 in its second group of digits, after the
            ' root branch's 001.
            Assert.Equal("001002000000000000000000", second)
            est.InsertRowsIntoDetail(second, 1, 1)
            ' The new task gets one row of 2 × 45 = 90, so the root branch is expected to total
            ' 1410 + 90 = 1500.
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Quantity", 2}, {"MATERIAL_CostPerUnit", 45}}, second, 1, True)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Dim root As New Estimate.TaskInfo
            est.GetTaskInfo("001000000000000000000000", root)
            Assert.Equal(1410.0 + 90.0, root.TotalPrice)

            ' The root is read again only after a second ComputeBoQ, and must fall back to the
            ' first task's 1410.
            est.DeleteTask(second, False, True)
            est.ComputeBoQ(True, False, False, False, Nothing)
            est.GetTaskInfo("001000000000000000000000", root)
            Assert.Equal(1410.0, root.TotalPrice)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ALinkedTask_TakesTheCostOfItsParent()
        Dim est = F.NewEstimate("Linked")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            Dim second As String = est.CreateNewTask(ApiFixture.Task, True)
            ' LinkTasks returns True and makes the fixture task the parent of the new one; the
            ' root then counts the parent's 1410 twice.
            Assert.True(est.LinkTasks(ApiFixture.Task, second, True))
            Assert.Equal(ApiFixture.Task, est.GetParentTask(second))
            est.ComputeBoQ(True, False, False, False, Nothing)
            Dim root As New Estimate.TaskInfo
            est.GetTaskInfo("001000000000000000000000", root)
            Assert.Equal(2 * 1410.0, root.TotalPrice)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub CopyingABranch_IsRefusedThroughTheDllUsage()
        Dim est = F.NewEstimate("Copied")
        Try
            Dim ex = Assert.Throws(Of QDAPIException)(Sub() est.CopyBranch(ApiFixture.Task))
            Assert.Equal(30217, ex.ErrorNumber)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ATasksDataMemo_IsReadBackAsWritten()
        Dim est = F.NewEstimate("Memo")
        Try
            Dim mask As New Estimate.TaskMask With {.DataMemo = True}
            ' The mask limits both the write and the read to the memo field, and the same mask
            ' object is used for both.
            est.WriteTaskInfo(New Estimate.TaskInfo With {.UseTaskMask = True, .TaskMaskObject = mask, .DataMemo = New Byte() {1, 2, 3}}, ApiFixture.Task)
            Dim task As New Estimate.TaskInfo With {.UseTaskMask = True, .TaskMaskObject = mask}
            est.GetTaskInfo(ApiFixture.Task, task)
            Assert.Equal(New Byte() {1, 2, 3}, task.DataMemo)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ANewTaskAfterALabelOfTwoLetters_StepsTheWholeLabel()
        Dim est = F.NewEstimate("Labels")
        Try
            Dim ti As New Estimate.TaskInfo
            est.GetTaskInfo(ApiFixture.Task, ti)
            ' The mask on Label alone means only the label is written. The next tasks then get AA
            ' and AB, so a single Z steps on to two letters.
            ti.Label = "Z"
            ti.UseTaskMask = True
            ti.TaskMaskObject = New Estimate.TaskMask With {.Label = True}
            est.WriteTaskInfo(ti, ApiFixture.Task)
            Dim second As String = est.CreateNewTask(ApiFixture.Task, True)
            Dim third As String = est.CreateNewTask(second, True)
            est.GetTaskInfo(second, ti)
            Assert.Equal("AA", ti.Label)
            est.GetTaskInfo(third, ti)
            Assert.Equal("AB", ti.Label)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

''' <summary>
''' Checks two sharing features. A branch of a child estimate, owned by a user, is pasted into its
''' parent with its rows and owner. A folder of published databases is listed by kind and opened
''' from that list.
''' </summary>
<Collection("api")>
Public Class SharingTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ABranchOfAChildEstimate_IsPastedIntoItsParent()
        Dim child = F.NewEstimate("Child")
        child.UserPath = "ALICE\"
        F.AddRows(child, {12, 80}, {3, 150})
        child.ComputeBoQ(True, False, False, False, Nothing)
        child.SaveEstimate(F.Dir & "Child.qdv", True)
        child.CloseEstimate()
        Dim parent = F.NewEstimate("Parent")
        ' The child is reopened from its saved file once the parent exists, and it must keep the
        ' UserPath set before saving.
        child = F.Api.OpenEstimate(F.Dir & "Child.qdv", 1, False, 0, "", "", False)
        Try
            Assert.Equal("ALICE\", child.UserPath)
            ' The parent's task is given to owner ALICE\, the child's UserPath.
            parent.PerformEditOwner("ALICE\", ApiFixture.Task, Estimate.ChildOptions.BranchAndSubBranchesAndMinutes)
            ' The child is attached under ChildEstimate only for the paste and detached right
            ' after it with False.
            parent.AttachEstimate(child.FullPathInCache, "ChildEstimate", True)
            Dim pasted As String = ""
            ' pasted is filled by the call with the index of the new branch.
            parent.PasteFromShared(ApiFixture.Task, ApiFixture.Task, True, False, pasted, True, "")
            parent.AttachEstimate(child.FullPathInCache, "ChildEstimate", False)
            Assert.Equal("001002000000000000000000", pasted)
            parent.ComputeBoQ(True, False, False, False, Nothing)
            Dim ti As New Estimate.TaskInfo
            parent.GetTaskInfo(pasted, ti)
            ' The pasted branch carries the child's rows, so its total is 12 × 80 + 3 × 150 =
            ' 1410.
            Assert.Equal(1410.0, ti.TotalPrice)
            parent.GetTaskInfo(ApiFixture.Task, ti)
            Assert.Equal("ALICE\", ti.TheTaskOwner)
        Finally
            child.CloseEstimate()
            parent.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheDatabasesOfAFolder_AreListedAndOpenedFromTheList()
        Dim dir As String = F.Dir & "published\"
        Directory.CreateDirectory(dir)
        Common.CreateArticleDatabase(dir & "Prices.qdb", True, New HostProgress, "")
        Common.CreateGroupDataBase(dir & "Walls.grp", True, "")
        ' A text file is put in the folder so the test can show that the lists hold only
        ' Prices.qdb and Walls.grp.
        File.WriteAllText(dir & "notes.txt", "")
        Dim list As New QDVDatabaseList
        list.Load(Nothing, dir, 1)
        Dim info = Assert.Single(list.ArticleDatabaseList)
        Assert.Equal("Prices.qdb", info.Name)
        Assert.Equal("Walls.grp", Assert.Single(list.SetDatabaseList).Name)
        ' OpenArticleDatabase accepts the list entry itself, not only a path.
        Dim db = F.Api.OpenArticleDatabase(info, False)
        Try
            db.CreateArticle("REF-3", "Brick", "Civil", "Maker", "")
            Assert.True(db.ArticleExists("REF-3"))
        Finally
            db.Close()
        End Try
    End Sub
End Class

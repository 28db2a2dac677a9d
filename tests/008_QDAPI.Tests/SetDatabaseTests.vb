<Collection("api")>
Public Class SetDatabaseTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ASetDatabase_IsCreatedOpenedAndHoldsSets()
        Dim file As String = F.Dir & "Sets.grp"
        Common.CreateGroupDataBase(file, True, "")
        Dim db As GroupDatabase = F.Api.OpenGroupDatabase(file)
        Try
            Dim id As Long = db.CreateGroup("SET-1", "Wall", "Civil", "", "", False)
            Assert.Equal(id, db.GetGroupRowID("SET-1", "Wall", "Civil", "", ""))
            db.DeleteGroup(id)
        Finally
            db.Close()
        End Try
    End Sub
End Class

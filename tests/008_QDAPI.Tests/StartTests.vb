''' <summary>
''' Checks what starting the API leaves under the fixture folder: the cache folder, a lastsaved
''' folder and the master estimate in common. It also checks that a Common that was never started
''' refuses to create an estimate, with error 30001.
''' </summary>
<Collection("api")>
Public Class StartTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub InitializeAPI_MakesTheFoldersAndTheMasterEstimate()
        Assert.Equal(F.Dir & "cache\", F.Api.GetCacheDir())
        Assert.True(Directory.Exists(F.Dir & "lastsaved"))
        Assert.True(File.Exists(F.Dir & "common\master estimate 028905.qdv"))
    End Sub

    <Fact>
    Public Sub AnApiNotStarted_RefusesEstimates()
        Dim ex = Assert.Throws(Of QDAPIException)(Sub() Call New Common().CreateEstimate(F.Dir & "x.qdv", True))
        Assert.Equal(30001, ex.ErrorNumber)
    End Sub
End Class

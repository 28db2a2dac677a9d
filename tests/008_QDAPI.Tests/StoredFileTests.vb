''' <summary>
''' Checks that a file and a macro stored inside an estimate under keys can be listed, renamed (the
''' macro), written back to disk and removed.
''' </summary>
<Collection("api")>
Public Class StoredFileTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub FilesAndMacros_AreStoredInTheEstimateAndComeBack()
        Dim est = F.NewEstimate("Stored")
        Dim source As String = F.Dir & "note.txt"
        File.WriteAllText(source, "hello")
        Try
            est.SaveFileAddedToEstimate("NOTE", source, "note.txt")
            est.SaveMacroToEstimate("M1", source, "First macro")
            est.RenameMacroInEstimate("M1", "Renamed")
            ' The files list maps the key NOTE to the file name given when it was stored, not to
            ' the source path.
            Assert.Equal("note.txt", est.GetAllFilesAddedFromEstimate()("NOTE"))
            ' Renaming changes the name listed for key M1, while the key itself stays the same.
            Assert.Equal("Renamed", est.GetAllMacrosFromEstimate()("M1"))
            est.GetFileAddedFromEstimate("NOTE", F.Dir & "back.txt")
            Assert.Equal("hello", File.ReadAllText(F.Dir & "back.txt"))
            est.RemoveMacroFromEstimate("M1")
            Assert.False(est.CheckIfMacroExists("M1"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

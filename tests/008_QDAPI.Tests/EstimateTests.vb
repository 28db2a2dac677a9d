''' <summary>
''' Exercises the life of an estimate file through the API. The tests cover create, fill, compute,
''' save and reopen; locking while open; passwords; expanding and compressing; opening a busy file
''' on a copy; and integrity checks. They also cover save extensions, edition limits, and the file
''' version going down and up. Many tests save under the fixture's directory and reopen from disk,
''' so values are read back from the file. Where a test checks silent messages, it empties the stack
''' first, so only messages raised by its own steps are seen.
''' </summary>
<Collection("api")>
Public Class EstimateTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub CreateAddRowsCalculateSaveReopen_KeepsRowsAndTotals_AndLeavesNoMessage()
        ' The stack is emptied first, so the Null check at the end sees only messages raised by
        ' this test.
        Common.EmptySilentMessageStack()
        Dim est = F.NewEstimate("Job")
        F.AddRows(est, {12, 80}, {3, 150})
        est.ComputeBoQ(True, False, False, False, Nothing)
        ' 12 × 80 + 3 × 150 = 960 + 450 = 1410.
        Assert.Equal(1410.0, F.Total(est))
        est.SaveEstimate(F.Dir & "Job.qdv", True)
        est.CloseEstimate()

        est = F.Api.OpenEstimate(F.Dir & "Job.qdv", 0)
        Try
            Assert.Equal(1410.0, F.Total(est))
            Assert.Equal("Row 2", CStr(F.Scalar(est, "SELECT Description FROM Minutes WHERE LineNumber = 2")))
            Assert.Null(Common.GetSilentMessageStack())
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AReopenedEstimate_TakesANewQuantity_AndANewQuantityPerUnit()
        ' On open the default columns switch throughput handling on; the rows have no pace.
        Dim est = F.NewEstimate("Reedit")
        F.AddRows(est, {12, 80}, {3, 150})
        est.SaveEstimate(F.Dir & "Reedit.qdv", True)
        est.CloseEstimate()

        ' The stack is emptied after the save, so only messages from the reopen and the writes
        ' count.
        Common.EmptySilentMessageStack()
        est = F.Api.OpenEstimate(F.Dir & "Reedit.qdv", 0)
        Try
            ' Row 1 gets quantity 20 (20 × 80 = 1600). Row 2 gets a quantity per unit of 5, which
            ' is read back as its quantity (5 × 150 = 750). The total is then 1600 + 750 = 2350.
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Quantity", 20}}, ApiFixture.Task, 1, True)
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"QuantityPerUnit", 5}}, ApiFixture.Task, 2, True)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal(20.0, CDbl(F.Scalar(est, "SELECT Quantity FROM Minutes WHERE LineNumber = 1")))
            Assert.Equal(5.0, CDbl(F.Scalar(est, "SELECT Quantity FROM Minutes WHERE LineNumber = 2")))
            Assert.Equal(2350.0, F.Total(est))
            Assert.Null(Common.GetSilentMessageStack())
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AnOpenEstimate_HoldsItsLockFile_AndCannotBeOpenedTwice()
        Dim est = F.NewEstimate("Locked")
        Try
            ' While the estimate is open, a .lck file sits beside it and the .qdv cannot be opened
            ' exclusively. A second OpenEstimate through the API fails with error 30095.
            Assert.True(File.Exists(F.Dir & "Locked.lck"))
            Assert.Throws(Of IOException)(Sub() File.Open(F.Dir & "Locked.qdv", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose())
            Dim ex = Assert.Throws(Of QDAPIException)(Sub() F.Api.OpenEstimate(F.Dir & "Locked.qdv", 0))
            Assert.Equal(30095, ex.ErrorNumber)
        Finally
            est.CloseEstimate()
        End Try
        ' Closing the estimate removes the lock file.
        Assert.False(File.Exists(F.Dir & "Locked.lck"))
    End Sub

    <Fact>
    Public Sub APasswordProtectedEstimate_OpensOnlyWithItsPassword()
        Dim est = F.NewEstimate("Secret")
        est.CloseEstimate()
        Dim expanded As String = ""
        ' The file is expanded and then compressed again with a password, so afterwards the .qdv
        ' opens only with pw.
        F.Api.ExpandEstimate(F.Dir & "Secret.qdv", expanded)
        Assert.True(F.Api.CompressEstimate(expanded, "pw"))
        Assert.ThrowsAny(Of Exception)(Sub() F.Api.OpenEstimate(F.Dir & "Secret.qdv", 0, Password:="wrong"))
        est = F.Api.OpenEstimate(F.Dir & "Secret.qdv", 0, Password:="pw")
        est.CloseEstimate()
    End Sub

    <Fact>
    Public Sub ExpandCheckAndCompress_RoundTrip()
        Dim est = F.NewEstimate("Packed")
        est.CloseEstimate()
        Dim expanded As String = ""
        ' ExpandEstimate returns 0 and puts the expanded file's path in expanded. Compressing from
        ' that path recreates the .qdv and removes the expanded file.
        Assert.Equal(0, F.Api.ExpandEstimate(F.Dir & "Packed.qdv", expanded))
        Assert.True(F.Api.CompressEstimate(expanded, ""))
        Assert.True(File.Exists(F.Dir & "Packed.qdv"))
        Assert.False(File.Exists(expanded))
    End Sub

    <Fact>
    Public Sub AFreeFileIsOpenedInPlace_AndReadOnlyOnACopy()
        Dim est = F.NewEstimate("Shared")
        est.CloseEstimate()
        Dim name As String = F.Dir & "Shared.qdv"
        ' With False, the free file keeps its name. With True, the name passed by reference is
        ' replaced by another path that exists on disk.
        F.Api.CheckIfFileInUse(name, False)
        Assert.Equal(F.Dir & "Shared.qdv", name)
        F.Api.CheckIfFileInUse(name, True)
        Assert.NotEqual(F.Dir & "Shared.qdv", name)
        Assert.True(File.Exists(name))
    End Sub

    <Fact>
    Public Sub IntegrityCheckAndRepair_RunOnTheOpenEstimate()
        Dim est = F.NewEstimate("Checked")
        Try
            ' Integrity is checked both before and after the index repair, so the repair must
            ' leave the database sound.
            Assert.True(est.CheckDatabaseIntegrity())
            est.RepairDatabaseIndices()
            Assert.True(est.CheckDatabaseIntegrity())
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub SavingUnderTheExpandedExtension_SavesTheZippedFile()
        Dim est = F.NewEstimate("SaveExpanded")
        F.AddRows(est, {12, 80}, {3, 150})
        est.ComputeBoQ(True, False, False, False, Nothing)
        ' Asked to save under .qdx, the estimate reports success, but its RealName ends in .qdv;
        ' that file reopens with the 1410 total.
        Assert.True(CBool(est.SaveEstimate(F.Dir & "Expanded.qdx", True)))
        Dim saved As String = est.RealName
        est.CloseEstimate()
        Assert.Equal(".qdv", Path.GetExtension(saved).ToLower())
        est = F.Api.OpenEstimate(saved, 0)
        Try
            Assert.Equal(1410.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub SavingUnderAnotherExtension_IsRefused()
        Dim est = F.NewEstimate("SaveOther")
        Try
            ' A .txt name throws error 30010 and writes no file.
            Dim ex = Assert.Throws(Of QDAPIException)(Sub() est.SaveEstimate(F.Dir & "Other.txt", True))
            Assert.Equal(30010, ex.ErrorNumber)
            Assert.False(File.Exists(F.Dir & "Other.txt"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AnEstimateOfAHigherEdition_IsRefusedByTheUnlicensedEdition()
        Dim est = F.NewEstimate("Enterprise")
        ' A direct SQL update raises the file's edition option to Business before saving.
        ' Reopening then throws with the UpgradingOperationCancelledByTheUser code.
        F.Scalar(est, "UPDATE GlobalOptions SET OptionNumber = " & CInt(LorsaTro.Common.LicenseVersion.QDV7Versions.Business) & " WHERE OptionLabel = '#FileEdition#'")
        est.SaveEstimate(F.Dir & "Enterprise.qdv", True)
        est.CloseEstimate()
        Dim ex = Assert.Throws(Of QDAPIException)(Sub() F.Api.OpenEstimate(F.Dir & "Enterprise.qdv", 0))
        Assert.Equal(CInt(ECommonErrorTypes.UpgradingOperationCancelledByTheUser), ex.ErrorNumber)
    End Sub

    <Fact>
    Public Sub TheUnlicensedEdition_DropsEnterpriseColumnsFromAWrite()
        Dim est = F.NewEstimate("Edition")
        Try
            ' LineTargetValue is reserved for the system here. With SkipNotAllowedFields, the
            ' write keeps Description, drops that column and leaves no extended row for it.
            Assert.True(est.GetColumnDefinition("LineTargetValue", Estimate.View.General).ReservedForSystem)
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Description", "Kept"}, {"LineTargetValue", 99}}, ApiFixture.Task, 1, True, SkipNotAllowedFields:=True)
            Assert.Equal("Kept", CStr(F.Scalar(est, "SELECT Description FROM Minutes WHERE LineNumber = 1")))
            Assert.Equal(0L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM DataMinutesExtended WHERE ColumnID = 'LineTargetValue'")))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub FileVersion_DowngradesAndUpgradesAgain()
        Dim est = F.NewEstimate("Versioned")
        est.CloseEstimate()
        Dim expanded As String = ""
        F.Api.ExpandEstimate(F.Dir & "Versioned.qdv", expanded)
        ' The expanded database is moved to a .s3db path so that SQLite can open it directly.
        Dim file As String = F.Dir & "Versioned.s3db"
        IO.File.Move(expanded, file)
        ' The function opens its own connection on each call, so it reads the version after the
        ' downgrade connection below has been disposed. Rounding to two places lets 289.05 compare
        ' exactly.
        Dim version = Function() As Decimal
                          Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & file)
                              c.Open()
                              Using cmd As New System.Data.SQLite.SQLiteCommand("SELECT OptionNumber FROM GlobalOptions WHERE OptionLabel = '#FileVersion#'", c)
                                  Return Math.Round(CDec(cmd.ExecuteScalar()), 2)
                              End Using
                          End Using
                      End Function
        Using c As New System.Data.SQLite.SQLiteConnection("Data Source=" & file)
            c.Open()
            ' After the downgrade to 288, no schema object whose name starts with Wbs may remain.
            Assert.True(Common.DowngradeToEstimateFileVersion(c, 288D))
            Using cmd As New System.Data.SQLite.SQLiteCommand("SELECT COUNT(*) FROM sqlite_master WHERE name LIKE 'Wbs%'", c)
                Assert.Equal(0L, CLng(cmd.ExecuteScalar()))
            End Using
        End Using
        Assert.Equal(288D, version())
        ' The upgrade works on the file path rather than on a connection, and must bring the
        ' version to 289.05.
        Assert.True(Common.UpgradeEstimateOrGlossary(file))
        Assert.Equal(289.05D, version())
    End Sub
End Class

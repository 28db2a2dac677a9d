''' <summary>
''' Covers the versions and progress statements of an estimate: how they are created and numbered,
''' restoring one into the current version, and freezing. It also checks what each version keeps:
''' totals, WBS values, WBS variables, global variables read by formulas and BoQ identifiers.
''' CreateNewProgressStatement returns the new version's number, or 0 when it refuses. In these
''' tests the letter A maps to saved version 1 and B to the current version 0.
''' </summary>
<Collection("api")>
Public Class VersionTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AVersion_IsCreatedListedAndRestored()
        Dim est = F.NewEstimate("Versions")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            ' Rate is written before the version is made, so the version holds a copy of it.
            est.WriteGlobalVariable("Rate", Estimate.EGlobalVarType.TypeNumeric, 1.5)
            est.ComputeBoQ(True, False, False, False, Nothing)
            ' A version's workbooks are read through temp files: a temp name the API could not
            ' take apart made a folder XXX in the working directory.
            If Directory.Exists("XXX") Then Directory.Delete("XXX", True)
            ' With 0 as first argument the call makes a plain version numbered 1, whereas 1 makes
            ' the estimate a progress statement (see the test below).
            Assert.Equal(1, est.CreateNewProgressStatement(0, "Tender", Date.Today))
            Assert.False(Directory.Exists("XXX"))
            Dim versions = est.GetCollectionOfVersions()
            Assert.Equal(1, versions("A"))
            Assert.Equal(0, versions("B"))
            ' After a version is made, the estimate works on B, the current version 0.
            Assert.Equal("B", est.GetVersionID())

            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"Quantity", 20}}, ApiFixture.Task, 1, True)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal(2050.0, F.Total(est))
            ' Copying version 1 into version 0 brings back quantity 12, so the total returns to
            ' 1410.
            est.CopyProgressStatement(1, 0, False)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Assert.Equal(1410.0, F.Total(est))
            ' The restored version's variables are written again, the frozen flag included.
            Assert.True(est.WriteGlobalVariable("Rate", Estimate.EGlobalVarType.TypeNumeric, 3))
            est.FreezeCurrentVersion("Restored", Date.Today)
            Assert.True(est.VersionFrozen)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AProgressStatement_IsCreatedAndOpened()
        Dim est = F.NewEstimate("Progress")
        F.AddRows(est, {12, 80}, {3, 150})
        est.ComputeBoQ(True, False, False, False, Nothing)
        ' 1 as first argument turns the estimate into progress statement number 1.
        Assert.Equal(1, est.CreateNewProgressStatement(1, "Month 1", Date.Today))
        Assert.True(est.IsProgressStatement)
        Assert.Equal(1, est.GetProgressNumber())
        est.SaveEstimate(F.Dir & "Progress.qdv", True)
        est.CloseEstimate()
        ' Opening with ProgressStatement:=1 loads that statement, which still totals 1410.
        est = F.Api.OpenEstimate(F.Dir & "Progress.qdv", 0, ProgressStatement:=1)
        Try
            Assert.Equal(1410.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub OnlyOneVersionIsFrozen_AndTheNextVersionTakesItsPlace()
        Dim est = F.NewEstimate("Frozen")
        Try
            est.FreezeCurrentVersion("Frozen", Date.Today)
            Assert.True(est.VersionFrozen)
            ' While the current version is frozen a progress statement is refused with 0, but a
            ' plain version is still made and clears the freeze.
            Assert.Equal(0, est.CreateNewProgressStatement(2, "Again", Date.Today))
            Assert.Equal(1, est.CreateNewProgressStatement(0, "Tender", Date.Today))
            Assert.False(est.VersionFrozen)
            Assert.Equal(1, est.GetCollectionOfVersions()("A"))
            Assert.Equal(2, est.CreateNewProgressStatement(0, "Second", Date.Today))
            ' Removing the latest version, number 2, leaves B mapped to version 0 again.
            est.RemoveLatestVersion()
            Assert.Equal(0, est.GetCollectionOfVersions()("B"))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AVersion_KeepsTheWbsValuesOfItsBoQRows()
        Dim est = F.NewEstimate("VersionWbs")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            est.LoadUserColsOfExpandedBoQ(est.GetWBSWorkbook().Worksheets(1), False, 12, 13)
            ' The expanded BoQ values are computed and StoreBlobs writes them before the version
            ' is made, so version 1 has WBS values to copy.
            est.StoreBlobs()
            Assert.Equal(1, est.CreateNewProgressStatement(0, "Tender", Date.Today))
            Dim guid As String = est.GetGuidFromHexIndex(ApiFixture.Task)
            ' Version 1 keeps the material total of the task's BoQ row, 1410, keyed by the row's
            ' GUID and the column definer name.
            Assert.Equal(1410.0, CDbl(F.Scalar(est, "SELECT WBSValue FROM VersionWBSInfo WHERE ProgressStatement = 1 AND ColumnDefiner = 'MATERIAL_TotalCost__' AND Guid = '" & guid & "'")))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AVersion_KeepsTheWbsVariablesItWasMadeWith()
        Dim est = F.NewEstimate("VersionVars")
        Try
            Dim err As Boolean
            Dim v As New Estimate.WBSVarInfo With {.VarName = "WBV_Height", .VarType = Estimate.EGlobalVarType.TypeNumeric, .Value = 3.5}
            Assert.True(est.WriteWBSVariableToBranchOrTask(v, ApiFixture.Task, False, err))
            ' The version is taken while the variable is 3.5, so the later write of 5 changes only
            ' the current version.
            Assert.Equal(1, est.CreateNewProgressStatement(0, "Tender", Date.Today))
            v.Value = 5
            Assert.True(est.WriteWBSVariableToBranchOrTask(v, ApiFixture.Task, False, err))
            Assert.Equal(5.0, CDbl(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task)("WBV_Height").Value))
            ' Passing version 1 reads the value kept in that version, and True or False as the
            ' second argument gives the same values here.
            Assert.Equal(3.5, CDbl(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task, False, 1)("WBV_Height").Value))
            Assert.Equal(5.0, CDbl(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task, True)("WBV_Height").Value))
            Assert.Equal(3.5, CDbl(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task, True, 1)("WBV_Height").Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AWbsFormula_ReadsAGlobalVariableOfAVersion()
        Dim est = F.NewEstimate("VersionFormula")
        Try
            est.WriteGlobalVariable("Rate", Estimate.EGlobalVarType.TypeNumeric, 1.5)
            Assert.Equal(1, est.CreateNewProgressStatement(0, "Tender", Date.Today))
            est.WriteGlobalVariable("Rate", Estimate.EGlobalVarType.TypeNumeric, 2)
            Dim sheet = est.GetWBSWorkbook().Worksheets(1)
            sheet.Unprotect("")
            ' Version A holds Rate 1.5 and B, the current version, holds 2. The formulas go into
            ' spare cells of the expanded sheet, which is unprotected first.
            sheet.Cells(20, 40).Formula = "=GetVariableFromVersion(""Rate"",""A"")"
            sheet.Cells(20, 41).Formula = "=GetVariableFromVersion(""Rate"",""B"")"
            sheet.WorkbookSet.Calculate()
            Assert.Equal(1.5, CDbl(sheet.Cells(20, 40).Value))
            Assert.Equal(2.0, CDbl(sheet.Cells(20, 41).Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AnIdentifierTwiceInTheCurrentVersion_IsRenewedThereAlone()
        Dim est = F.NewEstimate("VersionGuids")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            Assert.Equal(1, est.CreateNewProgressStatement(0, "Tender", Date.Today))
            Dim guid As String = est.GetGuidFromHexIndex(ApiFixture.Task)
            ' The task's GUID is copied onto another BoQ row of the current version (0), so it
            ' appears twice there.
            F.Scalar(est, "UPDATE BoQ SET BOQGuid = '" & guid & "' WHERE ProgressStatementItBelongs = 0 AND BOQHexIndex = '001000000000000000000000'")
            est.EnsureBoQGuids()
            ' After EnsureBoQGuids no row of version 0 keeps that GUID, while version 1's copy is
            ' left untouched.
            Assert.Equal(0L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM BoQ WHERE ProgressStatementItBelongs = 0 AND BOQGuid = '" & guid & "'")))
            Assert.Equal(1L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM BoQ WHERE ProgressStatementItBelongs = 1 AND BOQGuid = '" & guid & "'")))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheProgressStatements_AreNumberedAfterTheEstimate()
        Dim est = F.NewEstimate("ProgressIndex")
        Try
            F.AddRows(est, {12, 80})
            Assert.Equal(1, est.CreateNewProgressStatement(1, "Estimate", Date.Today))
            Assert.Equal(2, est.CreateNewProgressStatement(1, "Month 1", Date.Today))
            Dim versions = est.GetFullVersionsInfo()
            ' ProgressIndex counts from 0: the first statement (version 1) is numbered 0 and the
            ' second is numbered 1.
            Assert.Equal("0", versions(1).ProgressIndex)
            Assert.Equal("1", versions(2).ProgressIndex)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

Imports SpreadsheetGear

''' <summary>
''' Tests the WBS features of an estimate, starting with its default WBS workbook of condensed_boq
''' and expanded_boq. They cover cost breakdowns computed into expanded_boq columns and customer BoQ
''' workbooks linked to WBS values. They also cover WBS fields, variables and scenarios, and a WBS
''' sheet in the overhead whose return column feeds the detail rows. Most tests add rows of 12 × 80
''' and 3 × 150 to the fixture task, for a material total of 1410.
''' </summary>
<Collection("api")>
Public Class WbsTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    ' Columns of expanded_boq in the default WBS workbook: the material and workforce sums (keys 100, 101).
    Private Const MaterialColumn As Integer = 32, WorkforceColumn As Integer = 33, TaskRow As Integer = 13

    <Fact>
    Public Sub ANewEstimate_GetsTheDefaultWbsWorkbook_KeptThroughSaveAndReopen()
        Dim est = F.NewEstimate("Wbs")
        ' A new estimate gets condensed_boq as sheet 0 and expanded_boq as sheet 1.
        Assert.Equal("condensed_boq", est.GetWBSWorkbook().Worksheets(0).Name)
        Assert.Equal("expanded_boq", est.GetWBSWorkbook().Worksheets(1).Name)
        est.SaveEstimate(F.Dir & "Wbs.qdv", True)
        est.CloseEstimate()
        est = F.Api.OpenEstimate(F.Dir & "Wbs.qdv", 0)
        Try
            ' After reopening, the WBS workbook is found as a single Environ row with ID #BOQ#,
            ' and row 7 of expanded_boq still names column 29 WBS_Quantity.
            Assert.Equal(1L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM Environ WHERE ID = '#BOQ#'")))
            Assert.Equal("WBS_Quantity", est.GetWBSWorkbook().Worksheets(1).Cells(7, 29).Text)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheWbsBreakdown_SumsEachKindOfCostOnItsBoQRow()
        Dim est = F.NewEstimate("Breakdown")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.WriteRowInfo(New Dictionary(Of String, Object) From {{"WORKFORCE_CostPerUnit", 10}}, ApiFixture.Task, 2, True)
            est.ComputeBoQ(True, False, False, False, Nothing)
            Dim expanded As IWorksheet = est.GetWBSWorkbook().Worksheets(1)
            ' The sums appear in expanded_boq only through this call, which runs after ComputeBoQ
            ' so the rows already have their totals.
            est.LoadUserColsOfExpandedBoQ(expanded, False, 12, TaskRow)
            Assert.Equal(1410.0, CDbl(expanded.Cells(TaskRow, MaterialColumn).Value))
            Assert.Equal(30.0, CDbl(expanded.Cells(TaskRow, WorkforceColumn).Value))
            ' The two sums add up to the estimate total: 1410 + 30 = 1440.
            Assert.Equal(F.Total(est), CDbl(expanded.Cells(TaskRow, MaterialColumn).Value) + CDbl(expanded.Cells(TaskRow, WorkforceColumn).Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    ''' <summary>The host imports a customer BoQ of one sheet into an estimate with the WBS feature.</summary>
    Private Function ImportCustomerBoQ(est As Estimate, name As String) As IWorkbookSet
        Dim boqFile As String = F.Dir & name & ".xlsx"
        Dim customer As IWorkbook = Factory.GetWorkbook()
        customer.Worksheets(0).Cells("A2").Value = "Concrete and steel"
        customer.SaveAs(boqFile, FileFormat.OpenXMLWorkbook)
        ' The WBS feature is created before the customer BoQ is imported.
        est.CreateWBSFeature()
        Return est.ImportCustomerBoQ(boqFile)
    End Function

    <Fact>
    Public Sub ACustomerBoQCell_ReferencesATaskOfTheWbs_AndIsKept()
        Dim est = F.NewEstimate("CustomerBoQ")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            est.LoadUserColsOfExpandedBoQ(est.GetWBSWorkbook().Worksheets(1), False, 12, TaskRow)
            Dim boq As IWorkbookSet = ImportCustomerBoQ(est, "Customer")
            Dim cell As IRange = boq.Workbooks(0).Worksheets(0).Cells("B2")
            ' Key 100 is the material sum column of expanded_boq, so the cell is linked to the
            ' task's material total.
            Assert.True(est.AddWBSToBoQRef(ApiFixture.Task, 100, cell))
            Assert.True(est.HasWBSEntry(cell))
            ' CalculateBoQ evaluates the link, and the cell gets 1410.
            est.CalculateBoQ()
            Assert.Equal(1410.0, CDbl(cell.Value))
            ' The workbook GetOriginalBoQWorkbook returns holds both the customer's text and the
            ' computed value.
            Dim original As IWorkbook = est.GetOriginalBoQWorkbook(False)
            Assert.Equal("Concrete and steel", original.Worksheets(0).Cells("A2").Text)
            Assert.Equal(1410.0, CDbl(original.Worksheets(0).Cells("B2").Value))
            est.SaveCustomerBoQs()
            ' After SaveCustomerBoQs, the kept workbooks hold the link as a GetDataFromWBS
            ' formula, not only its value.
            Dim kept As IWorkbookSet = est.GetCustomerBoQs(True)
            Assert.StartsWith("=GetDataFromWBS(", kept.Workbooks(0).Worksheets(0).Cells("B2").Formula)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ALinkTypedInTheCustomerBoQ_IsCopiedIntoTheOriginalWorkbook()
        Dim est = F.NewEstimate("TypedLink")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            est.LoadUserColsOfExpandedBoQ(est.GetWBSWorkbook().Worksheets(1), False, 12, TaskRow)
            Dim boq As IWorkbookSet = ImportCustomerBoQ(est, "TypedLink")
            ' The link is typed by hand from the task's BoQ GUID and key 100, without
            ' AddWBSToBoQRef.
            Dim guid = CStr(F.Scalar(est, "SELECT BoQGuid FROM BoQ WHERE BoQHexIndex = '" & ApiFixture.Task & "'"))
            boq.Workbooks(0).Worksheets(0).Cells("B2").Formula = "=GetDataFromWBS(""" & guid & """,""100"")"
            est.CalculateBoQ()
            ' CalculateBoQ still copies the typed link's value, 1410, into the workbook
            ' GetOriginalBoQWorkbook returns.
            Assert.Equal(1410.0, CDbl(est.GetOriginalBoQWorkbook(False).Worksheets(0).Cells("B2").Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ACustomerBoQ_ReadsTheOverhead_ButNoDetailRowInTheUnlicensedEdition()
        Dim est = F.NewEstimate("CustomerBoQRefs")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            Dim sheet As IWorksheet = ImportCustomerBoQ(est, "CustomerRefs").Workbooks(0).Worksheets(0)
            ' Both links are added before CalculateBoQ, and the overhead cell O3 of Summary reads
            ' back as 1.
            Assert.True(est.AddOverheadToBoQRef(est.GetOverheadWorkbook().Worksheets("Summary").Cells("O3"), sheet.Cells("B2")))
            Assert.True(est.AddMinuteToBoQRef(ApiFixture.Task, 1, "TotalCost", True, False, False, sheet.Cells("C2")))
            est.CalculateBoQ()
            Assert.Equal(1.0, CDbl(sheet.Cells("B2").Value))
            ' The link to a detail line gives #VALUE! in this edition, while the overhead link is
            ' still filled.
            Assert.Equal("#VALUE!", sheet.Cells("C2").Text)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AWbsColumn_SumsOnlyItsCurrency_AndAPerUnitColumnIsScaledByTheQuantity()
        Dim est = F.NewEstimate("BreakdownRules")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            Dim expanded As IWorksheet = est.GetWBSWorkbook().Worksheets(1)
            expanded.Unprotect("")
            ' columns a user adds: material in EUR, material in USD, material per unit of the BoQ row
            For Each c In {New With {.Col = 34, .Unit = "", .Currency = "EUR"}, New With {.Col = 35, .Unit = "", .Currency = "USD"}, New With {.Col = 36, .Unit = "W", .Currency = ""}}
                expanded.Cells(0, c.Col).Value = "Field"
                expanded.Cells(1, c.Col).Value = 100 + c.Col
                expanded.Cells(6, c.Col).Value = c.Unit
                expanded.Cells(7, c.Col).Value = "MATERIAL_TotalCost"
                ' Only the two currency columns get a filter, while the W column sums all material
                ' per unit of the BoQ row.
                If c.Currency <> "" Then expanded.Cells(8, c.Col).Value = "MATERIAL_Currency" : expanded.Cells(9, c.Col).Value = c.Currency
            Next
            ' Column 29 is the WBS quantity of the task row, and the per-unit column is multiplied
            ' by it.
            expanded.Cells(TaskRow, 29).Value = 2
            est.LoadUserColsOfExpandedBoQ(expanded, False, 12, TaskRow)
            ' The EUR column takes all 1410 of material, so the rows carry EUR, and the USD column
            ' finds none and gives 0.
            Assert.Equal(1410.0, CDbl(expanded.Cells(TaskRow, 34).Value))
            Assert.Equal(0.0, CDbl(expanded.Cells(TaskRow, 35).Value))
            ' The per-unit column is scaled by the quantity: 1410 × 2 = 2820.
            Assert.Equal(2820.0, CDbl(expanded.Cells(TaskRow, 36).Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AWbsWorkbookWithABrokenHeader_IsNotStored()
        Dim est = F.NewEstimate("WbsHeader")
        ' A header cell at row 5, column 25 is changed to 99 before saving.
        est.GetWBSWorkbook().Worksheets(1).Cells(5, 25).Value = 99
        est.SaveEstimate(F.Dir & "WbsHeader.qdv", True)
        est.CloseEstimate()
        est = F.Api.OpenEstimate(F.Dir & "WbsHeader.qdv", 0)
        Try
            ' On reopening the cell reads 6 again, because the workbook with the changed header
            ' was not stored.
            Assert.Equal(6.0, CDbl(est.GetWBSWorkbook().Worksheets(1).Cells(5, 25).Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheWbsFields_AreReadFromTheWbsWorkbook_AndTheUnlicensedEditionDefinesNone()
        Dim est = F.NewEstimate("WbsFields")
        Try
            Dim repo = est.WbsFieldsRepository
            ' WBS_Quantity is a native field and MATERIAL_TotalCost a breakdown field, and the
            ' definition table holds eight rows.
            Assert.Equal(Qdv.CommonApi.WbsFieldKind.NativeField, repo.GetFieldByMnemonic("WBS_Quantity").Kind)
            Assert.Equal(Qdv.CommonApi.WbsFieldKind.BreakdownField, repo.GetFieldByMnemonic("MATERIAL_TotalCost").Kind)
            Assert.Equal(8L, CLng(F.Scalar(est, "SELECT COUNT(*) FROM WbsFieldsDefinition")))
            Dim extra = repo.CreateFieldInstance(Qdv.CommonApi.WbsFieldKind.UserField, "WBS_Extra")
            ' Adding a user field throws InvalidOperationException, with a message that mentions
            ' the edition.
            Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() repo.AddField(extra, "Admin"))
            Assert.Contains("edition", ex.Message)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheWbsValues_ReachThePivotDataOfTheEstimate()
        Dim est = F.NewEstimate("WbsPivot")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            est.ComputeBoQ(True, False, False, False, Nothing)
            est.LoadUserColsOfExpandedBoQ(est.GetWBSWorkbook().Worksheets(1), False, 12, TaskRow)
            Dim template As New PivotTemplate
            template.SynchronizeWithEstimate(est, True)
            Dim wbs As DataTable = Nothing
            ' The field is asked for in lower case, and the wbs table is filled by the call.
            F.Api.GetDataFromEstimates(Nothing, template, est, True, New List(Of String) From {"material_totalcost"}, wbs)
            ' DataTable.Select and column lookup by name ignore case, so taskindex and
            ' MATERIAL_TotalCost find their columns whatever case the table uses.
            Dim row = wbs.Select("taskindex = '" & ApiFixture.Task & "'").Single()
            Assert.Equal(1410.0, CDbl(row("MATERIAL_TotalCost")))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub AQuantityScenario_IsAppliedToTheBoQAndItsWbsRow()
        Dim est = F.NewEstimate("ScenarioApplied")
        Try
            F.AddRows(est, {12, 80}, {3, 150})
            Dim wb = Factory.GetWorkbook()
            Dim cells = wb.Worksheets(0).Cells
            cells(0, 0).Value = "Quantity scenarios"
            cells(1, 26).Value = "Phase 1"
            cells(2, 26).Value = "Option A"
            ' The scenario row is keyed by the task's GUID and gives it quantity 2.
            cells(3, 0).Value = est.GetGuidFromHexIndex(ApiFixture.Task)
            cells(3, 26).Value = 2
            ' Only the task is listed in the scenario and the call reports
            ' ErrorInApplyingOrSomeDataNotPresentInScenario, yet the task's quantity is still set,
            ' as the next check shows.
            Assert.Equal(Qdv.CommonApi.ScenarioApplyToQuantityResult.ErrorInApplyingOrSomeDataNotPresentInScenario, New clScenarios(est, wb).ApplyScenarioToQuantityColumn("PHASE 1 / OPTION A"))
            ' Row 3, column 3 of condensed_boq holds the task's quantity, now 2.
            Assert.Equal(2.0, CDbl(est.GetWBSWorkbook().Worksheets(0).Cells(3, 3).Value))
            est.ComputeBoQ(True, True, False, False, Nothing)
            ' Recomputed with the second flag True, the rows take the quantity 2: 2 × 1410 = 2820.
            Assert.Equal(2820.0, F.Total(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ATasksOwnWbsVariable_OverridesItsBranches_UntilRemoved()
        Dim est = F.NewEstimate("WbsVarOverride")
        Try
            Dim err As Boolean
            Dim branch As New Estimate.WBSVarInfo With {.VarName = "WBV_Height", .VarType = Estimate.EGlobalVarType.TypeNumeric, .Value = 3.5}
            Dim task As New Estimate.WBSVarInfo With {.VarName = "WBV_Height", .VarType = Estimate.EGlobalVarType.TypeNumeric, .Value = 5}
            ' The same variable is set on the branch and on its task, with different values.
            Assert.True(est.WriteWBSVariableToBranchOrTask(branch, "001000000000000000000000", False, err))
            Assert.True(est.WriteWBSVariableToBranchOrTask(task, ApiFixture.Task, False, err))
            ' The task's own value takes precedence over the branch's.
            Assert.Equal(5.0, CDbl(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task)("WBV_Height").Value))
            est.RemoveWBSVariableFromBranchOrTask("WBV_Height", ApiFixture.Task)
            ' Once the task's variable is removed, the task reads the value inherited from its
            ' branch.
            Assert.Equal(3.5, CDbl(est.GetWBSVariablesForBranchOrTask(ApiFixture.Task)("WBV_Height").Value))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    ''' <summary>
    ''' The host adds the WBS sheet to the overhead (copied from overhead.xls), fills it from the BoQ, and adds a column
    ''' there that returns a quantity factor per BoQ row (1 on the default row and the branch, 2 on the task).
    ''' </summary>
    Private Function AddWbsSheetReturningAFactor(est As Estimate) As IWorksheet
        est.CreateWBSSheetInOverhead()
        est.LoadWBSSheet()
        Dim sheet As IWorksheet = est.GetOverheadWorkbook().Worksheets("WBS")
        Dim col As Integer = est.OvHInsertColumnsAndSets("", Estimate.KindOfColumns.ReturnDataColumn, 9, 1, sheet)
        sheet.Unprotect("")
        ' Row 7 holds Quantity_Factor, the field name the detail lines read the column under.
        sheet.Cells(7, col).Value = "Quantity_Factor"
        sheet.Cells(11, col).Value = 1
        sheet.Cells(12, col).Value = 1
        sheet.Cells(OverheadTaskRow, col).Value = 2
        sheet.Protect("")
        est.CheckReturnColumns()
        est.OpenAndReadOverheadSheets()
        Return sheet
    End Function

    Private Function QuantityFactor(est As Estimate) As Double
        Return CDbl(est.GetRowInfo(ApiFixture.Task, New List(Of String) From {"Quantity_Factor"})(ApiFixture.Task)(1)("Quantity_Factor"))
    End Function

    ' Rows of the WBS sheet in the overhead: the branch and the task of a new estimate.
    Private Const OverheadTaskRow As Integer = 13

    <Fact>
    Public Sub AWbsSheetInTheOverhead_ListsTheBoQRows_AndReturnsItsColumnToTheirDetailRows()
        Dim est = F.NewEstimate("WbsOverhead")
        F.AddRows(est, {12, 80}, {3, 150})
        Dim sheet = AddWbsSheetReturningAFactor(est)
        ' The WBS sheet is hidden in the overhead, and A6 of its header shows Index.
        Assert.Equal(SheetVisibility.Hidden, sheet.Visible)
        Assert.Equal("Index", sheet.Cells("A6").Text)
        ' Column 245 holds each BoQ row's hex index, and the task sits on row 13.
        Assert.Equal(ApiFixture.Task, sheet.Cells(OverheadTaskRow, 245).Text)
        Assert.Equal("2", sheet.Cells(OverheadTaskRow, 1).Text)
        ' The factor 2 set on the task's row reaches its detail line.
        Assert.Equal(2.0, QuantityFactor(est))
        est.SaveEstimate(F.Dir & "WbsOverhead.qdv", True)
        est.CloseEstimate()
        est = F.Api.OpenEstimate(F.Dir & "WbsOverhead.qdv", 0)
        Try
            ' After reopening, the flag is still set, but the sheet is loaded and the overhead
            ' read again before the factor is asked for.
            Assert.True(est.WBSInOverhead)
            est.LoadWBSSheet()
            est.OpenAndReadOverheadSheets()
            Assert.Equal(2.0, QuantityFactor(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub TheWbsSheet_FollowsTheBoQ_AndKeepsTheValuesOfItsReturnColumns()
        Dim est = F.NewEstimate("WbsOverheadBoQ")
        Try
            Dim sheet = AddWbsSheetReturningAFactor(est)
            Dim second As String = est.CreateNewTask(ApiFixture.Task, True)
            est.LoadWBSSheet()
            ' A new task created after the fixture task lands on the next row, with its GUID in
            ' column 246.
            Assert.Equal(est.GetGuidFromHexIndex(second), sheet.Cells(OverheadTaskRow + 1, 246).Text)
            ' After the reload, the first task's factor 2 is still at column 9.
            Assert.Equal(2.0, CDbl(sheet.Cells(OverheadTaskRow, 9).Value))
            est.DeleteTask(second, False, True)
            est.LoadWBSSheet()
            ' After the new task is deleted and the sheet reloaded, its row is empty and row 15
            ' holds TOTAL OPTIONAL AREA in column 255.
            Assert.Equal("", sheet.Cells(OverheadTaskRow + 1, 246).Text)
            Assert.Equal("TOTAL OPTIONAL AREA", sheet.Cells(OverheadTaskRow + 2, 255).Text)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub RemovingTheWbsSheet_GivesTheDetailRowsTheirOwnQuantityFactorBack()
        Dim est = F.NewEstimate("WbsOverheadRemoved")
        Try
            F.AddRows(est, {12, 80})
            AddWbsSheetReturningAFactor(est)
            est.RemoveWBSSheetInOverhead()
            Assert.False(est.WBSInOverhead)
            Assert.Null(est.GetOverheadWorkbook().Worksheets("WBS"))
            Assert.Equal("NumericValues", est.GetColumnDefinition("Quantity_Factor", Estimate.View.General).HardColumnName)
            Assert.Equal(0.0, QuantityFactor(est))
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ABreakdownOfAFieldWithoutSums_CannotShowTotals()
        Dim est = F.NewEstimate("WbsTotals")
        Try
            Dim repo = est.WbsFieldsRepository
            Dim fld = repo.CreateFieldInstance(Qdv.CommonApi.WbsFieldKind.BreakdownField, "WBS_LevelShown")
            fld.BreakdownInfo.MasterBreakdown.BreakdownMainField = "WBS_Level"
            repo.SetFieldDefaultAllowedContexts(fld)
            ' A breakdown over WBS_Level with the default allowed contexts passes validation.
            Assert.True(repo.Validator.Validate(fld).IsValid)
            fld.BreakdownInfo.ShowTotals = True
            ' Turning on ShowTotals makes the same field invalid, because WBS_Level has no sums.
            Assert.False(repo.Validator.Validate(fld).IsValid)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class

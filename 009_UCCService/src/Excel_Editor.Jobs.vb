Imports System.IO
Imports SpreadsheetGear

Partial Public Class Excel_Editor

    ''' <summary>
    ''' The BU of the project whose code is given; an empty structure (BUID 0) when none has it.
    ''' </summary>
    Private Function GetBUOrgByCode(ByVal BUCode As String) As ProMoPlus_API.BUOrganisation
        If Not IsNothing(_UCCmgmt.OrganisationOfBUs) Then
            For Each BUOrg As ProMoPlus_API.BUOrganisation In _UCCmgmt.OrganisationOfBUs
                If BUOrg.TerrangaCode = BUCode Then Return BUOrg
            Next
        End If
        Return New ProMoPlus_API.BUOrganisation
    End Function

    ''' <summary>
    ''' Creates every participating BU input workbook anew from the master input workbook, under its
    ''' file name, in place of the one the tree held.
    ''' </summary>
    Private Sub RebuildAllWorkbooks()
        For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
            If CusExcel.TreeImage(iEntity).IsParticipating Then
                If Not IsNothing(CusExcel.TreeImage(iEntity).Workbook) Then
                    CusExcel.TreeImage(iEntity).Workbook.IsModified = False
                    CusExcel.TreeImage(iEntity).Workbook.Close()
                End If
                Dim InputWorkbook As IWorkbook = Nothing
                Dim ErrorMessage As String = OpenWithPassword(WorkbookSet, InputWorkbook, _masterInputWbkFileName)
                If ErrorMessage <> "" Then Throw New ApplicationException(ErrorMessage)
                InputWorkbook.FullName = CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(iEntity).BUID & ".xlsx"
                Dim BUOrg As ProMoPlus_API.BUOrganisation = GetBUOrgByCode(CusExcel.TreeImage(iEntity).BUID)
                Try
                    InputWorkbook.Names("BU_Name").RefersToRange.Value = BUOrg.BUName
                    InputWorkbook.Names("BU_ID").RefersToRange.Value = BUOrg.TerrangaCode
                Catch
                End Try
                CusExcel.TreeImage(iEntity).Workbook = InputWorkbook
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills each return field of the project with the consolidation workbook's defined name of the
    ''' same name; a field whose name is missing stays Nothing and is not written back.
    ''' </summary>
    Private Sub SetProjectReturnFields(ByVal ReturnFields As Dictionary(Of String, Object))
        If IsNothing(ReturnFields) Then Return
        For Each FieldName As String In New List(Of String)(ReturnFields.Keys)
            Try
                ReturnFields(FieldName) = CalculationWorkbook.Names(FieldName).RefersToRange.Value
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Evaluates a formula on the active sheet, for example SUM(A1:B3). False when it gives an error.
    ''' </summary>
    Private Function Evaluate(ByVal Formula As String, ByRef Value As Object) As Boolean
        Try
            Value = WorkbookView1.ActiveWorksheet.EvaluateValue(Formula)
            Return Not IsNothing(Value) AndAlso Not TypeOf Value Is ValueError
        Catch
            Return False
        End Try
    End Function

    Private Sub AdaptUndoRedoMenu()
        ToolStripMenuUndo.Enabled = WorkbookView1.AllowEditCommands AndAlso WorkbookView1.ActiveCommandManager.CanUndo
        ToolStripMenuRedo.Enabled = WorkbookView1.AllowEditCommands AndAlso WorkbookView1.ActiveCommandManager.CanRedo
    End Sub

    ''' <summary>
    ''' Saves a copy of the active workbook as an Excel file that the user chooses; the workbook in the
    ''' editor keeps its name.
    ''' </summary>
    Private Sub ExportToExcel()
        If IsNothing(WorkbookView1.ActiveWorkbook) Then Return
        Dim F As New SaveFileDialog
        F.Filter = "Excel files (*.xlsx)|*.xlsx"
        F.FileName = WorkbookView1.ActiveWorkbook.Name
        F.RestoreDirectory = True
        If F.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            File.WriteAllBytes(F.FileName, WorkbookView1.ActiveWorkbook.SaveToMemory(FileFormat.OpenXMLWorkbook))
        End If
    End Sub

    Private Sub ExportToExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportToMicrosoftExcelToolStripMenuItem.Click
        ExportToExcel()
    End Sub

    ''' <summary>
    ''' Fills the active input workbook from an estimate (.qdv) that the user chooses, as an estimate
    ''' fills its own workbooks: each name of the workbook that stands for a global variable (GLV_, PMP_,
    ''' MGT_, SYS_) takes the estimate's value. The master input workbook holds the names it wants.
    ''' </summary>
    Private Sub ImportFromQDV()
        ' Import is allowed only in edit mode, shown by the GreenYellow panel.
        If Not Panel2.BackColor = Color.GreenYellow Then
            [MsgBox]("Please enter edit mode first to edit this workbook!", MsgBoxStyle.Information, "Access denied!")
            Exit Sub
        End If
        ' The estimate API splits paths on "\", as the rest of the suite writes them (Mono's dialog gives "/").
        Dim EstimateFile As String = LorsaTro.ManagementBridge.MgmtUtility.SelectEstimate().Replace(Path.DirectorySeparatorChar, "\"c)
        If EstimateFile = "" Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Dim Api As New QDAPI.Common
        Dim Failure As Exception = Nothing
        Try
            Api.InitializeAPI(_localTempDir & "\" & RootTempDirectory & "\QDV\", "UCCService", "", "", "", "", "", QDAPI.Common.Usage.DLL, True)
            Dim Estimate As QDAPI.Estimate = Api.OpenEstimate(EstimateFile, 0)
            Try
                UnprotectWorkbook(WorkbookView1.ActiveWorkbook)
                Estimate.FillWorkBookWithGlobalVariables(WorkbookView1.ActiveWorkbook)
            Finally
                Estimate.CloseEstimate()
            End Try
        Catch ex As Exception
            Failure = ex
        Finally
            WorkbookView1.ActiveWorkbook.Protect(CusExcel.XLE_GlobalPassword, True, True)
            ' An estimate that failed to close leaves the API unable to release it: the first failure is told.
            Try
                Api.ReleaseAPI()
            Catch ex As Exception
                If IsNothing(Failure) Then Failure = ex
            End Try
            Me.Cursor = Cursors.Default
        End Try
        If IsNothing(Failure) Then
            [MsgBox]("Data successfully imported from: " & Path.GetFileName(EstimateFile) & "!", MsgBoxStyle.Information, "Import Successful")
        Else
            [MsgBox]("Cannot import from QDV estimate!" & vbCrLf & vbCrLf & Failure.Message, MsgBoxStyle.Critical, "Cannot import!")
        End If
    End Sub

    Private Sub ImportFromQDV_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonImportFromQDV.Click, ImportFromQDVToolStripMenuItem.Click
        ImportFromQDV()
    End Sub

    Private Sub Copy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click
        WorkbookView1.Copy()
    End Sub

    Private Sub Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteToolStripMenuItem.Click
        WorkbookView1.PasteSpecial(PasteType.Formulas, PasteOperation.None, False, False)
        AdaptUndoRedoMenu()
    End Sub

    Private Sub PasteValues_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PasteValuesToolStripMenuItem.Click
        WorkbookView1.PasteSpecial(PasteType.Values, PasteOperation.None, False, False)
        AdaptUndoRedoMenu()
    End Sub

    ''' <summary>
    ''' Keeps the locks of the workbooks being edited alive: a lock older than six minutes is free for
    ''' other users, and this runs every three.
    ''' </summary>
    Private Sub _timerEditing_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timerEditing.Tick
        If Test_Environment Then Return
        For Each BU As ProMoPlus_API.BUInTree In CusExcel.TreeImage
            If BU.LockedByUser Then
                If BU.BUID = "MAIN" Then
                    _UCCmgmt.RefreshCalculationWorkbookLock(_projectRowID)
                Else
                    _UCCmgmt.RefreshInputWorkbookLock(_projectRowID, GetBUOrgByCode(BU.BUID).BUID)
                End If
            End If
        Next
    End Sub

    Private Sub TrackBarZoom_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBarZoom.ValueChanged
        lblZoom.Text = TrackBarZoom.Value & "%"
        If Not IsNothing(WorkbookView1.ActiveWorkbook) Then WorkbookView1.ActiveWorksheetWindowInfo.Zoom = TrackBarZoom.Value
    End Sub

End Class

' Builds and runs the spreadsheet editor form: it loads the project's consolidation workbook,
' binds it and the per-node workbooks in CusExcel.TreeImage to WorkbookView1, and manages editing,
' protection, restore, import and quitting. LoadeUCC is the entry point: it opens the calculation
' workbook from the project temp folder or the master template, rebuilds the organisation tree,
' formats each participating node workbook, picks the node to show and decides whether everything
' stays locked. Panel2.BackColor is the shared edit-state flag: GreenYellow means edit mode, Red
' means editing is allowed but not yet entered, and DarkGray means all workbooks are locked. Each
' unprotect helper restores IsModified afterwards, so Quit only asks to save when the user
' actually changed data.
Imports SpreadsheetGear
Imports System.Globalization
Partial Public Class Excel_Editor

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set only by the Quit menu item, so that the Close call it makes does not run the save prompt
    ''' in FormClosing a second time.
    ''' </summary>
    Private _quitAlreadyConfirmed As Boolean = False


    ''' <summary>
    ''' Each failure path (no nodes, unreadable consolidation file, unopenable template, failed rule
    ''' check) releases all locks, closes and disposes the form and exits, so a caller must not
    ''' touch the form after such a return. LeadToARebuild is only set to True here, never reset, so
    ''' callers should pass it in as False.
    ''' </summary>
    Private Sub LoadeUCC(byVal CalledFromRebuild As Boolean, Optional ByRef LeadToARebuild As Boolean = False, Optional ByVal NodeNameToSelect As String = "")
        Dim myCalculationWorkbookAlreadyExists As Boolean  'Consolidation
        If IsNothing(CusExcel.XLE_OrganisationOfBUs) Then
            [MsgBox]("After a change made by you or another user to the project's structure, the project has no node at all. Excel Editor will be closed!", MsgBoxStyle.Exclamation, "")
            ReleaseAllLocks()
            Me.Close()
            Me.Dispose()
            Exit Sub
        End If
        ' GetProjectDir also creates the temp folders, so the File.Exists check below never fails
        ' for lack of a directory.
        Dim projDir As String = GetProjectDir()
        Dim myComparer As New CultureInfo(CultureInfo.CurrentCulture.Name)
        ' A new workbook set built with the current culture, so formulas and number formats follow
        ' the user's regional settings; it is shared with CusExcel so node workbooks open in the
        ' same set.
        WorkbookSet = Factory.GetWorkbookSet(myComparer)
        CusExcel.XLE_WorkbookSet = WorkbookSet
        ProMoPlusAPI.SetDefaultStartupPaths(WorkbookSet, "")

        myCalculationWorkbookAlreadyExists = False

        ' The cached Consolidation.xlsx is reused only on a normal load; a rebuild always starts
        ' again from the master template in the Else branch.
        If System.IO.File.Exists(projDir & "\" & "Consolidation.xlsx") And Not CalledFromRebuild Then
            Dim tx As String
            tx = OpenWithPassword(WorkbookSet, CalculationWorkbook, projDir & "\" & "Consolidation.xlsx")

            If Not tx = "" Then
                [MsgBox](tx, MsgBoxStyle.Critical, "")
                ReleaseAllLocks()
                Me.Close()
                Me.Dispose()
                Exit Sub
            End If
            ' Opening marks nothing as user work, so the flag is cleared before the workbook is
            ' handed to CusExcel.
            CalculationWorkbook.IsModified = False
            CusExcel.XLE_ConsolidationWorkbook = CalculationWorkbook
            CalculationWorkbook.FullName = CusExcel.XLE_ConsolidationWorbookName
            ' Order matters: data in the cached workbook is first pushed into the shared image,
            ' and only then is the workbook refreshed from that image.
            If ProjectIsActive Then
                CusExcel.UpdateProMoPlusImageFromCalculationWorkbook()
                CusExcel.UpdateConsolidationWorkbookFromProMoPlusImage()
            End If

        Else
            Try
                CalculationWorkbook = WorkbookSet.Workbooks.Open(_masterCalcWbkFileName)
            Catch ex As Exception
                [MsgBox](ex.Message, MsgBoxStyle.Critical, "")
                ReleaseAllLocks()
                Me.Close()
                Me.Dispose()
                Exit Sub
            End Try
            CalculationWorkbook.IsModified = False
            CusExcel.XLE_ConsolidationWorkbook = CalculationWorkbook
            CalculationWorkbook.FullName = CusExcel.XLE_ConsolidationWorbookName
            If ProjectIsActive Then
                CusExcel.UpdateConsolidationWorkbookFromProMoPlusImage()
            End If
            ' Only the template path sets this flag, and it makes RebuildAlleUCCWorkbooks run
            ' after the tree has been built.
            myCalculationWorkbookAlreadyExists = True
        End If

        UnprotectWorkbook(CalculationWorkbook)
        WorkbookView1.ActiveWorkbookSet = WorkbookSet
        WorkbookView1.ActiveWorkbook = CalculationWorkbook
        WorkbookView1.BackgroundCalculation = False

        UnprotectSheet(CalculationWorkbook.Worksheets("Settings"))
        ' SpreadsheetGear indices are zero-based, so column index 3 is column D of Settings.
        CalculationWorkbook.Worksheets("Settings").Range(0, 3).EntireColumn.Hidden = True
        UnprotectSheet(CalculationWorkbook.Worksheets("Organisation"))

        ' Rows 1 to 51 of column A on Organisation: any row whose text is blank after trimming is
        ' hidden, leaving only filled organisation lines visible.
        For i = 1 To 51
            If CalculationWorkbook.Worksheets("Organisation").Cells(i, 0).Text.Trim = "" Then CalculationWorkbook.Worksheets("Organisation").Range(i, 0).EntireRow.Hidden = True
        Next

        For jj = 0 To CalculationWorkbook.Sheets.Count - 1

            CalculationWorkbook.Worksheets(jj).Visible = SheetVisibility.Visible
        Next
        ' BeginUpdate and the matching EndUpdate in the Finally block run only when calculations
        ' are active, so each opened update is closed even if the tree rebuild throws.
        If Not CalculationsAreDeactivated Then
            WorkbookView1.BeginUpdate()
        End If
        Try
            CusExcel.RebuildTreeOrganization(CalculationWorkbook)
        Finally
            If Not CalculationsAreDeactivated Then
                ' Iterative calculation allows circular references: up to 1000 passes, stopping
                ' once no value changes by more than 0.001, followed by one full rebuild before
                ' switching to automatic mode.
                WorkbookSet.Iteration = True
                WorkbookSet.MaxIterations = 1000
                WorkbookSet.MaxChange = 0.001
                WorkbookSet.CalculateFullRebuild()
                WorkbookSet.Calculation = Calculation.Automatic
                WorkbookView1.EndUpdate()
            End If
        End Try

        If myCalculationWorkbookAlreadyExists Then
            RebuildAlleUCCWorkbooks()
        End If

        ' Index 0 is the MAIN node (see the selection code below), so only the per-unit entries
        ' from 1 upward get their sheets formatted.
        For i = 1 To CusExcel.TreeImage.Length - 1

            If CusExcel.TreeImage(i).IsParticipating Then
                ' The dirty flag is saved before and restored after hiding columns, so this layout
                ' work is not reported as an unsaved change.
                Dim myDirtyFlag As Boolean = CusExcel.TreeImage(i).Workbook.IsModified
                UnprotectSheet(CusExcel.TreeImage(i).Workbook.Worksheets("Settings"))
                CusExcel.TreeImage(i).Workbook.Worksheets("Settings").Range(0, 3).EntireColumn.Hidden = True
                UnprotectSheet(CusExcel.TreeImage(i).Workbook.Worksheets("UCC"))
                CusExcel.TreeImage(i).Workbook.Worksheets("UCC").Range(0, 0).EntireColumn.Hidden = True
                UnprotectSheet(CusExcel.TreeImage(i).Workbook.Worksheets("Risk"))
                CusExcel.TreeImage(i).Workbook.Worksheets("Risk").Range(0, 0).EntireColumn.Hidden = True
                UnprotectSheet(CusExcel.TreeImage(i).Workbook.Worksheets("Cash-Out"))
                CusExcel.TreeImage(i).Workbook.Worksheets("Cash-Out").Range(0, 0).EntireColumn.Hidden = True
                CusExcel.TreeImage(i).Workbook.IsModified = myDirtyFlag

            End If
        Next
        ' Starts on the first tree node; a requested node name or, failing that, the first unit in
        ' the user's access list overrides it. If neither matches, the first node stays selected.
        TreeView1.SelectedNode = TreeView1.Nodes(0)
        Dim myNodeHasBeenSelected As Boolean = False
        ' "MAIN" is a reserved name that selects TreeImage(0); any other non-empty name is
        ' compared against each unit's BUID.
        If NodeNameToSelect = "MAIN" Then
            TreeView1.SelectedNode = CusExcel.TreeImage(0).BUNode
            myNodeHasBeenSelected = True
        ElseIf NodeNameToSelect <> "" Then
            For i = 1 To CusExcel.TreeImage.Length - 1
                If CusExcel.TreeImage(i).BUID = NodeNameToSelect Then
                    TreeView1.SelectedNode = CusExcel.TreeImage(i).BUNode
                    myNodeHasBeenSelected = True
                    Exit For
                End If
            Next
        End If

        If Not myNodeHasBeenSelected Then
            For i = 1 To CusExcel.TreeImage.Length - 1
                If _userBranchAccessList.Contains(CusExcel.TreeImage(i).BUID) Then
                    TreeView1.SelectedNode = CusExcel.TreeImage(i).BUNode
                    Exit For
                End If
            Next
        End If
        LockAllWorkbooks()
        WorkbookView1.FormulaBar.Visible = False
        WorkbookView1.ActiveWorksheet.WindowInfo.DisplayHeadings = False
        ' Falls back to an empty project name when the management properties lack Project_Name.
        Dim P As String = If(_UCCmgmt.Properties.ContainsKey("Project_Name"), _UCCmgmt.Properties("Project_Name"), "")
        If ProjectIsActive Then
            LabelProjectName.Text = P & "        Revision: " & ProjectVerLetter
        Else
            LabelProjectName.Text = P & "        Revision: " & ProjectVerLetter & " (Locked)"
        End If

        ' Only a normal load evaluates the rebuild need; a call made during a rebuild skips it.
        ' Admins get no message; other users are told once, and only when workbooks were not
        ' already locked.
        If Not CalledFromRebuild Then
            If CusExcel.NeedARebuild AndAlso ProjectIsActive Then
                LeadToARebuild = True
                If Not AllWorkbooksMustRemainLocked Then
                    If CallerIsAProjectAdmin Or Caller_Is_UCC_admin Then
                        AllWorkbooksMustRemainLocked = True
                    Else
                        [MsgBox]("Because changes were made to templates or to project definition by the owner, the workbooks of this project must be rebuilt." & vbCrLf & vbCrLf & "Please ask project owner to rebuild workbooks. You won't be able to edit your workbooks until then.", MsgBoxStyle.Exclamation, "Must rebuild workbooks")
                    End If
                End If
                ' Whatever the caller's role, a pending rebuild on an active project leaves every
                ' workbook locked.
                AllWorkbooksMustRemainLocked = True
            End If
        End If

        ' A failed rule check aborts the whole load the same way as the earlier failures.
        If Not CusExcel.CheckRulesAnWarn Then
            ReleaseAllLocks()
            Me.Close()
            Me.Dispose()
            Exit Sub
        End If
        DeleteWorkbooksWhichAreNoLongerInOrganization()

        ' The locked state is shown by a gray panel, and the Lock/Edit menu is disabled so edit
        ' mode cannot be entered.
        If AllWorkbooksMustRemainLocked Then
            Panel2.BackColor = Color.DarkGray
            MenuClass.MenuLockAndEdit_Enable(False)
        End If
    End Sub
    ''' <summary>
    ''' Removes files from the project temp folder that no longer belong to a participating node.
    ''' CONSOLIDATION.XLSX and any file starting with "_" (the copies RestoreAllData reads) are
    ''' always kept.
    ''' </summary>
    Private Sub DeleteWorkbooksWhichAreNoLongerInOrganization()
        Dim projectDir = GetProjectDir()
        ' Holds indices 0 to 100; the counter check below stops collecting after the 101st entry,
        ' so at most 101 files are deleted per call.
        Dim DelList(100) As String

        Dim objDirInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(projectDir)
        Dim objFileInfoArray As System.IO.FileInfo() = objDirInfo.GetFiles()
        Dim myCount As Integer = 0
        For Each objFile As System.IO.FileInfo In objFileInfoArray
            ' Only the file name is upper-cased, so a file matches only if the prefix plus BUID
            ' plus ".XLSX" built below is already upper case.
            Dim tFname = objFile.Name.ToUpper
            If Not tFname = "CONSOLIDATION.XLSX" And Not Strings.Left(tFname, 1) = "_" Then
                Dim myIsInTree As Boolean = False
                ' Starts at 1, so the MAIN entry never protects a file from deletion.
                For i = 1 To CusExcel.TreeImage.Length - 1
                    If CusExcel.TreeImage(i).IsParticipating Then
                        If CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(i).BUID & ".XLSX" = tFname Then
                            myIsInTree = True
                            Exit For
                        End If
                    End If
                Next
                If Not myIsInTree Then
                    DelList(myCount) = objFile.FullName
                    myCount += 1
                    If myCount > 100 Then Exit For
                End If
            End If
        Next
        If myCount > 0 Then
            For i = 0 To myCount - 1
                ' A delete that fails, for example on a file still open, is ignored and the file
                ' simply remains until a later call.
                Try
                    System.IO.File.Delete(DelList(i))
                Catch ex As Exception

                End Try
            Next
        End If


    End Sub

    ''' <summary>
    ''' Builds the path as temp dir\RootTempDirectory\ProjectUniqueID_ProjectVerLetter, so each
    ''' project revision gets its own folder: ID "P17" with revision "B" gives ...\P17_B. Both
    ''' folder levels are created on demand.
    ''' </summary>
    Public Function GetProjectDir() As String
        Dim ProjectDir As String
        ProjectDir = _localTempDir & "\" & RootTempDirectory & "\" & ProjectUniqueID & "_" & ProjectVerLetter
        If Not System.IO.Directory.Exists(_localTempDir & "\" & RootTempDirectory) Then
            System.IO.Directory.CreateDirectory(_localTempDir & "\" & RootTempDirectory)
        End If
        If Not System.IO.Directory.Exists(ProjectDir) Then
            System.IO.Directory.CreateDirectory(ProjectDir)
        End If

        Return ProjectDir
    End Function
    ''' <summary>
    ''' Restores data from the "_"-prefixed copies in the project folder: first the consolidation
    ''' copy, to read the reset flag, then each participating node's copy, and finally the
    ''' consolidation workbook itself. Calculations are off for the whole run and are switched back
    ''' on in Finally. It always returns an empty string; open errors are shown in a message box and
    ''' that file is skipped.
    ''' </summary>
    Private Function RestoreAllData() As String
        Dim projdir As String = GetProjectDir()
        EnableDisableCalculations(False)
        Try
            Dim bookFromConsolidation As IWorkbook
            Dim FactorsMustBeResetToDefault As Boolean = False
            bookFromConsolidation = Nothing
            Dim tx As String
            If System.IO.File.Exists(projdir & "\" & "_Consolidation.xlsx") Then

                tx = OpenWithPassword(WorkbookSet, bookFromConsolidation, projdir & "\" & "_Consolidation.xlsx")
                If Not tx = "" Then
                    [MsgBox](tx, MsgBoxStyle.Critical, "")
                End If
                If Not IsNothing(bookFromConsolidation) Then bookFromConsolidation.IsModified = False
            End If
            If Not IsNothing(bookFromConsolidation) Then
                Try
                    ' A missing name throws, and that is treated as "no reset". Only the exact
                    ' text "=1" turns the reset on for every node restored below.
                    If bookFromConsolidation.Names("FactorsMustBeResetToDefault").RefersTo = "=1" Then FactorsMustBeResetToDefault = True
                Catch

                End Try
            End If
            For i = 1 To CusExcel.TreeImage.Length - 1
                If CusExcel.TreeImage(i).IsParticipating Then


                    Dim BookFromInputWorkbooksDirectory As IWorkbook = Nothing
                    ' Backup names are "_" + input prefix + BUID + ".xlsx"; a node without such a
                    ' file keeps its current data.
                    If System.IO.File.Exists(projdir & "\" & "_" & CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(i).BUID & ".xlsx") Then
                        tx = OpenWithPassword(WorkbookSet, BookFromInputWorkbooksDirectory, projdir & "\" & "_" & CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(i).BUID & ".xlsx")
                        If Not tx = "" Then
                            [MsgBox](tx, MsgBoxStyle.Critical, "")
                        End If
                        If Not IsNothing(BookFromInputWorkbooksDirectory) Then BookFromInputWorkbooksDirectory.IsModified = False
                    End If
                    If Not IsNothing(BookFromInputWorkbooksDirectory) Then
                        CusExcel.RestoreInputWorkbook(BookFromInputWorkbooksDirectory, CusExcel.TreeImage(i).Workbook, CusExcel.TreeImage(i), FactorsMustBeResetToDefault)
                    End If
                End If
            Next
            If Not IsNothing(bookFromConsolidation) Then
                Try
                    ' The flag is cleared in both the backup and the live workbook before
                    ' restoring, so the reset is applied only once.
                    bookFromConsolidation.Names("FactorsMustBeResetToDefault").RefersTo = "=0"
                    CalculationWorkbook.Names("FactorsMustBeResetToDefault").RefersTo = "=0"
                Catch

                End Try
                CusExcel.RestoreCalculationWorkbook(bookFromConsolidation, CalculationWorkbook)
            End If
        Finally
            EnableDisableCalculations(True)
        End Try

        Return ""

    End Function




    Private Sub WorkbookView1_ActiveTabChanged(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Forms.ActiveTabChangedEventArgs) Handles WorkbookView1.ActiveTabChanged

        Try
            ' Each sheet keeps its own zoom, so the zoom slider is synced on each tab change;
            ' errors, such as a value outside the slider's range, are ignored.
            TrackBarZoom.Value = WorkbookView1.ActiveWorksheetWindowInfo.Zoom
        Catch ex As Exception

        End Try

    End Sub

    Private Sub WorkbookView1_CellBeginEdit(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Forms.CellBeginEditEventArgs) Handles WorkbookView1.CellBeginEdit
        ' Outside edit mode every cell edit is cancelled before it starts, with a message
        ' explaining why.
        If Not EditAndLockToolStripMenuItem.Checked Then
            PostNonEditMessage()
            e.Cancel = True
            Exit Sub
        End If


    End Sub

    Private Sub WorkbookView1_CellEndEdit(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Forms.CellEndEditEventArgs) Handles WorkbookView1.CellEndEdit
        If Not EditAndLockToolStripMenuItem.Checked Then
            PostNonEditMessage()
            e.Cancel = True
        End If
        ' Refreshes the Undo/Redo menu after each edit; the key-up and mouse-up handlers below do
        ' the same, since the command stack can change through either.
        AdaptUndoRedoMenu()
    End Sub
    Private Sub WorkbookView1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles WorkbookView1.KeyUp
        AdaptUndoRedoMenu()
    End Sub
    Private Sub WorkbookView1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WorkbookView1.MouseUp
        AdaptUndoRedoMenu()
    End Sub
    Private Sub WorkbookView1_RangeSelectionChanged(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Forms.RangeSelectionChangedEventArgs) Handles WorkbookView1.RangeSelectionChanged
        Try


            ' While CusExcel has no view attached yet, for example during loading, the handler
            ' exits before updating anything.
            If Not IsNothing(CusExcel) Then
                If IsNothing(CusExcel.XLE_WorkbookView) Then
                    Exit Sub
                End If
                CusExcel.RangeSelectionChangedInWorkbooks()
            End If
            ' Statistics appear only for multi-cell selections: the selection address is wrapped
            ' in AVERAGE, COUNTA and SUM formulas and each result goes to its label. A single cell
            ' clears all three labels.
            If e.RangeSelection.CellCount > 1 Then
                Dim selectedAddress = e.RangeSelection.Address
                DisplayFunctionValue(String.Format("AVERAGE({0})", selectedAddress), lblAverage, "Average: ")
                DisplayFunctionValue(String.Format("COUNTA({0})", selectedAddress), lblCount, "Count: ")
                DisplayFunctionValue(String.Format("SUM({0})", selectedAddress), lblSum, "Sum: ")
            Else
                lblAverage.Text = ""
                lblCount.Text = ""
                lblSum.Text = ""
            End If
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Shows labelText followed by the evaluated result; when Evaluate reports failure the label is
    ''' emptied rather than showing a stale value.
    ''' </summary>
    Private Sub DisplayFunctionValue(ByVal formula As String, ByVal lbl As Label, ByVal labelText As String)
        Dim value As Object = Nothing
        If Evaluate(formula, value) Then
            lbl.Text = labelText + value.ToString()
        Else
            lbl.Text = ""
        End If
    End Sub


    Private Sub WorkbookView1_ShowError(ByVal sender As Object, ByVal e As SpreadsheetGear.Windows.Forms.ShowErrorEventArgs) Handles WorkbookView1.ShowError
        If Not e.Handled Then
            ' The editing control's locked-cell error is recognised by its message text and
            ' replaced with this form's own wording; other errors are left for default handling.
            If InStr(e.Message, "Locked cells cannot be modified") <> 0 Then
                If Not EditAndLockToolStripMenuItem.Checked Then
                    PostNonEditMessage()
                Else
                    [MsgBox]("Only blue cells can be edited!", MsgBoxStyle.Information, "Cannot edit cell")
                End If
                e.Handled = True
            End If
        End If


    End Sub
    Private Sub PostNonEditMessage()


        ' A red panel means the user may edit but has not entered edit mode; any other color is
        ' treated as having no edit rights.
        If Panel2.BackColor = Color.Red Then
            [MsgBox]("Please enter edit mode first to edit this workbook!", MsgBoxStyle.Information, "Access denied!")
        Else
            [MsgBox]("You don't own rights to edit this workbook!", MsgBoxStyle.Information, "Access denied!")
        End If
    End Sub
    Private Sub ContextMenuStrip_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked

        Dim myName As String = e.ClickedItem.Name
        If myName = "ToolStripMenuCopy" Then
            WorkbookView1.Copy()


        ElseIf myName = "ToolStripMenuPaste" Then  'paste
            ' Normal paste brings formulas only and plain paste brings values only, so formatting
            ' on the target sheet is kept.
            WorkbookView1.PasteSpecial(PasteType.Formulas, PasteOperation.None, False, False)

        ElseIf myName = "ToolStripMenuPasteValues" Then
            WorkbookView1.PasteSpecial(PasteType.Values, PasteOperation.None, False, False)
        ElseIf myName = "ToolStripMenuUndo" Then
            ' Undo and Redo run only when the command stack allows it, and the menu is refreshed
            ' afterwards either way.
            If WorkbookView1.ActiveCommandManager.CanUndo Then WorkbookView1.ActiveCommandManager.Undo()
            AdaptUndoRedoMenu()
        ElseIf myName = "ToolStripMenuRedo" Then
            If WorkbookView1.ActiveCommandManager.CanRedo Then WorkbookView1.ActiveCommandManager.Redo()
            AdaptUndoRedoMenu()
        End If

    End Sub

    Private Sub ButtonExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExcel.Click
        ExportToExcel()
    End Sub

    Private Sub ImportFromMicrosoftExcelToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ImportFromMicrosoftExcelToolStripMenuItem.Click
        ' Import is allowed only in edit mode, the GreenYellow panel state.
        If Not Panel2.BackColor = Color.GreenYellow Then
            [MsgBox]("Please enter edit mode first to edit this workbook!", MsgBoxStyle.Information, "Access denied!")
            Exit Sub
        End If
        Dim F As New OpenFileDialog
        F.Filter = "Excel files (*.xlsx)|*.xlsx|Excel files with macros (*.xlsm)|*.xlsm"
        F.RestoreDirectory = True
        UnprotectWorkbook(WorkbookView1.ActiveWorkbook)

        If F.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            EnableDisableCalculations(False)
            Me.Cursor = Cursors.WaitCursor
            Try
                Dim myComparer As New CultureInfo(CultureInfo.CurrentCulture.Name)
                Dim myBook As IWorkbook
                ' Data goes into the workbook of the node selected in the tree, so the tree
                ' selection and the active workbook are expected to match.
                Dim myBUInTree As ProMoPlus_API.BUInTree = CusExcel.TreeImage(GetNodeIndex(TreeView1.SelectedNode.Name))
                Dim myWorkbookSet As IWorkbookSet
                ' The source file opens in a separate workbook set, so its formulas and links do
                ' not join the project's set.
                myWorkbookSet = Factory.GetWorkbookSet(myComparer)
                ProMoPlusAPI.SetDefaultStartupPaths(myWorkbookSet, "")

                myBook = myWorkbookSet.Workbooks.Open(F.FileName)
                myBook.IsModified = False
                If Not IsNothing(myBook) Then
                    Dim tx = CusExcel.RestoreInputWorkbook(myBook, WorkbookView1.ActiveWorkbook, myBUInTree, False)
                    If tx = "" Then
                        [MsgBox]("Data successfully imported from: " & System.IO.Path.GetFileName(F.FileName) & "!", MsgBoxStyle.Information, "Import Successful")
                    Else
                        [MsgBox](tx, MsgBoxStyle.Critical, "")
                    End If
                End If
            Catch ex As Exception
                [MsgBox]("Cannot import from Excel file!" + vbCrLf + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Cannot import!")
            Finally
                EnableDisableCalculations(True)
                ' Runs after success or failure, so the active workbook is protected again with
                ' the global password even when import throws.
                WorkbookView1.ActiveWorkbook.Protect(CusExcel.XLE_GlobalPassword, True, True)

                Me.Cursor = Cursors.Default
            End Try
        End If

    End Sub



    ''' <summary>
    ''' Tries the global password first and then an empty one; any remaining error is swallowed. The
    ''' dirty flag is restored so unprotecting is not seen as an edit.
    ''' </summary>
    Private Sub UnprotectSheet(ByRef Worksheet As IWorksheet)
        Try

            Dim dirtyflag As Boolean = Worksheet.Workbook.IsModified
            Try
                Worksheet.Unprotect(CusExcel.XLE_GlobalPassword)
            Catch
                Worksheet.Unprotect("")
            End Try
            Worksheet.Workbook.IsModified = dirtyflag
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Same fallback as UnprotectSheet, but an error from the second attempt is passed to the
    ''' caller.
    ''' </summary>
    Private Sub UnprotectWorkbook(ByRef WorkBook As IWorkbook)
        Dim dirtyflag As Boolean = WorkBook.IsModified
        Try
            WorkBook.Unprotect(CusExcel.XLE_GlobalPassword)
        Catch
            WorkBook.Unprotect("")
        End Try
        WorkBook.IsModified = dirtyflag
    End Sub
    Private Sub UnprotectAllWorkbooks()
        ' Unlike the other loops, this one starts at index 0, so the MAIN entry is included when
        ' it has a workbook.
        For i = 0 To CusExcel.TreeImage.Length - 1
            If Not IsNothing(CusExcel.TreeImage(i).Workbook) Then UnprotectWorkbook(CusExcel.TreeImage(i).Workbook)
        Next

        UnprotectWorkbook(CalculationWorkbook)


    End Sub
    Private Sub EditAndLockToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditAndLockToolStripMenuItem.Click

        SetEditNotEdit(False)
    End Sub

    Private Sub Excel_Editor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only user-started closes are checked here; when Quit returns False the close is
        ' cancelled and the form stays open.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not _quitAlreadyConfirmed Then
            If Quit() Then

            Else
                e.Cancel = True
            End If
        End If
    End Sub
    Private Sub QuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QuitToolStripMenuItem.Click
        ' The confirmed flag is set before Close so FormClosing does not ask again.
        If Quit() Then
            _quitAlreadyConfirmed = True
            Me.Close()
            Me.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Outside edit mode it returns True at once. In edit mode it offers to save a modified active
    ''' workbook and releases that workbook's lock. Returning False, or a failed save, keeps the
    ''' editor open.
    ''' </summary>
    Private Function Quit() As Boolean
        If Panel2.BackColor = Color.GreenYellow Then
            If Not IsNothing(WorkbookView1.ActiveWorkbook) Then
                Dim bu2crId As String = ""
                If WorkbookView1.ActiveWorkbook.IsModified Then
                    Dim temp = [MsgBox]("Do you want to save your changes to the database?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore, "Save changes?")
                    If temp = MsgBoxResult.Yes Then
                        If Not SaveeUCC(True, False) Then Return False
                        ReleaseLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, bu2crId)

                    ElseIf temp = MsgBoxResult.No Then
                        ReleaseLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, bu2crId)
                    Else
                        Return False
                    End If
                Else
                    ReleaseLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, bu2crId)

                End If
            End If
        End If
        Return True
    End Function
End Class

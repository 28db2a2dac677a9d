' Rebuilds and saves a project's workbooks inside the Excel editor form, and toggles the status
' stamp of the active workbook. A rebuild first checks that each participating input workbook file
' still exists and reopens each one from disk. Then, under a lock on all input workbooks, it
' rewrites the underscore-prefixed working copies, reloads the editor, restores data, re-protects
' everything and marks it modified so SaveeUCC writes it all back. CusExcel.TreeImage is the
' shared state: entries from index 1 upward are visited, and only those with IsParticipating set
' are touched. Saving writes the consolidation and input workbooks to the project directory and
' collects each saved workbook's status. Unless running in the test environment, it then hands
' those statuses to _UCCmgmt.Save.
Imports SpreadsheetGear
Imports System.IO
Imports System.Windows.Forms
Imports ProMoPlus_API

Partial Public Class Excel_Editor
    Inherits System.Windows.Forms.Form

#Region "Rebuild"
    ''' <summary>
    ''' Asks for confirmation with Cancel as the default button, reopens the input workbooks and
    ''' calls RebuildEverything. Only if that returns True does it save everything with FromARebuild
    ''' set and leave edit mode. Every error exit also calls ExitEditMode(False), and the outer
    ''' Finally restores the cursor on every path, including cancel.
    ''' </summary>
    Private Sub RebuildToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RebuildToolStripMenuItem.Click
        Dim MyResponse As MsgBoxResult
        Dim ProjectDir As String
        Dim LoadSuccess As Boolean = False

        MyResponse = MsgBox("This will rebuild all workbooks, including input workbooks and save the result to the database. If you reduced the number of months, data being in removed months will be permanently deleted." & vbNewLine & vbNewLine & _
                            "Are you sure you want to proceed?", MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question, "Rebuild All?")
        Try
            ' ProjectDir is read before the Cancel check, so the directory lookup runs even when
            ' the user cancels.
            ProjectDir = GetProjectDir()
            If MyResponse = MsgBoxResult.Cancel Then Return

            Me.Cursor = Cursors.WaitCursor
            _UCCmgmt.LoadAllWorkbooks(_projectRowID, GetProjectDir(), False)
            ' This first pass only checks files. Each participating input workbook must still
            ' exist as prefix + BUID + ".xlsx" in the project directory before any workbook is
            ' closed, so a missing file aborts while all workbooks are still loaded.
            For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
                If CusExcel.TreeImage(iEntity).IsParticipating AndAlso Not IsNothing(CusExcel.TreeImage(iEntity).Workbook) Then
                    If Not File.Exists(ProjectDir & "\" & CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(iEntity).BUID & ".xlsx") Then
                        MsgBox("Cannot reload input workbooks probably because some were deleted by another user!" & vbNewLine & vbNewLine & _
                               "Please try reloadind Excel Editor!", MsgBoxStyle.Critical, "")
                        ExitEditMode(False)

                        Return  'current project was either locked or deleted in the meantime
                    End If
                End If
            Next

            Try
                'Save input workbooks to update setings (e.g. number of months may have changed!)
                Dim LoadedFileName As String
                Dim ErrorMessage As String
                For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
                    If CusExcel.TreeImage(iEntity).IsParticipating AndAlso Not IsNothing(CusExcel.TreeImage(iEntity).Workbook) Then
                        ' The name is captured before closing and written back after reopening, so
                        ' the workbook keeps the FullName it had in the editor rather than the
                        ' path it was reopened from.
                        LoadedFileName = CusExcel.TreeImage(iEntity).Workbook.FullName
                        CusExcel.TreeImage(iEntity).Workbook.IsModified = False
                        CusExcel.TreeImage(iEntity).Workbook.Close()
                        ' OpenWithPassword takes the workbook ByRef, so the reopened workbook goes
                        ' back into this tree entry. If it fails, the error is shown and the
                        ' rebuild stops.
                        ErrorMessage = OpenWithPassword(WorkbookSet, CusExcel.TreeImage(iEntity).Workbook, ProjectDir & "\" & CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(iEntity).BUID & ".xlsx")
                        If ErrorMessage <> "" Then
                            MsgBox(ErrorMessage, MsgBoxStyle.Critical, "")
                            ExitEditMode(False)
                            Return
                        End If
                        CusExcel.TreeImage(iEntity).Workbook.IsModified = False
                        CusExcel.TreeImage(iEntity).Workbook.FullName = LoadedFileName
                    End If
                Next
                ' This is reached only if every participating entry reopened. An exception from
                ' Close or from the property assignments lands in the Catch below and ends the
                ' rebuild.
                LoadSuccess = True
            Catch ex As Exception
                MsgBox("Cannot reload input workbooks probably because some were deleted by another user!" & vbNewLine & vbNewLine & _
                          "Please try reloadind Excel Editor!", MsgBoxStyle.Critical, "")
                ExitEditMode(False)
                Return
            End Try

            ' LoadSuccess is reset and reused to hold RebuildEverything's result. For an inactive
            ' project that result is True, so the save path below still runs, though SaveeUCC
            ' returns at once in that case.
            If LoadSuccess Then
                LoadSuccess = False

                'Load all workbooks (_edit).
                'Rebuild all workbooks (walk through and run all init functions). - catching errors!
                LoadSuccess = RebuildEverything(False)
            End If

            If LoadSuccess Then
                'Save all workbooks.
                MarkAllWorkbooksAsModified(True)
                SaveeUCC(True, True)
                ExitEditMode(False)
            End If
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the rebuild succeeded, or when the project is inactive (after a warning,
    ''' with nothing rebuilt). Returns False when the lock cannot be obtained, the project is no
    ''' longer valid, or the rebuild throws. FromTimer is passed as NoMessage, so timer-driven calls
    ''' show no lock messages.
    ''' </summary>
    Private Function RebuildEverything(ByVal FromTimer As Boolean) As Boolean
        If Not ProjectIsActive Then
            MsgBox("This project is locked (archived). You cannot rebuilt it!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Cannot rebuild!")
            Return True
        Else
            If GetLockOnAllInputWorkbooks(FromTimer) Then
                ' The Finally releases the input workbook locks and clears
                ' AllWorkbooksMustRemainLocked on every exit from this Try, including the Return
                ' False branches. When the lock was never obtained, nothing is released.
                Try
                    If Me._UCCmgmt.IsCurrentProjectValid Then
                        ' Order matters: working copies are rebuilt and reloaded first, then the
                        ' consolidation is refreshed and data restored. Only after that is the
                        ' configuration snapshot stored, sheets protected and every workbook
                        ' flagged modified so a later save writes them all.
                        RebuildAllWorkbooksFromScratch(True)    'Rebuild all workbooks (walk through and run all init functions).
                        CusExcel.UpdateConsolidationWorkbookFromProMoPlusImage()
                        RestoreAllData()

                        CusExcel.StoreConfigurationAsValuesForComparison()  'reset configuration
                        LockAllWorkbooks()
                        MarkAllWorkbooksAsModified(True)
                        Me.WasRebuilt = True
                    Else
                        MessageBox.Show("Cannot rebuild workbooks, current project was modified in the meantime, please reopen Excel editor.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If
                Catch ex As Exception
                    MsgBox("Cannot rebuild workbooks!" & vbNewLine & vbNewLine & _
                              ex.Message, MsgBoxStyle.Critical, "")
                    Return False
                Finally
                    ReleaseLockOnallInputWorkbooks()
                    AllWorkbooksMustRemainLocked = False
                End Try
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Asks _UCCmgmt to lock every input workbook of the project and returns its result; in the
    ''' test environment it succeeds without locking. NoMessage suppresses both the failure messages
    ''' and the exception text, and an exception yields False.
    ''' </summary>
    Private Function GetLockOnAllInputWorkbooks(Optional NoMessage As Boolean = False) As Boolean
        If Test_Environment Then Return True
        Dim UserName As String
        Dim ReasonUserCheckoutIsNothing As Boolean
        Dim InputWorkbookName As String
        Dim Success As Boolean
        Dim ProjectExists As Boolean

        Try
            InputWorkbookName = ""
            UserName = ""

            ' The three variables after the project id are read afterwards only to choose the
            ' failure message.
            Success = _UCCmgmt.LockAllInputWorkbooks(_projectRowID,
                                                          ProjectExists,
                                                          ReasonUserCheckoutIsNothing,
                                                          InputWorkbookName, UserName)

            If Not Success AndAlso Not NoMessage Then
                ' A missing project takes precedence over a checkout reason. If the project exists
                ' and ReasonUserCheckoutIsNothing is False, the failure shows no message.
                If Not ProjectExists Then
                    MessageBox.Show("Project does not exist anymore.")
                ElseIf ReasonUserCheckoutIsNothing Then
                    MessageBox.Show(String.Format("Input workbook '{0}' is locked by '{1}'.", InputWorkbookName, UserName))
                End If
            End If
            Return Success
        Catch ex As Exception
            If Not NoMessage Then
                MessageBox.Show(ex.Message)
            End If
            Return False
        End Try
    End Function

    Private Sub ReleaseLockOnallInputWorkbooks()
        _UCCmgmt.UnLockAllInputWorkbooks(_projectRowID)
    End Sub
    ''' <summary>
    ''' Deletes every "_*.xlsx" file in the project directory, then saves each participating loaded
    ''' input workbook and the calculation workbook under "_"-prefixed names with the global
    ''' password. It then clears the tree, enables the export and print menus, and reloads through
    ''' LoadeUCC. The "MAIN" node is selected when SelectMainNode is True.
    ''' </summary>
    Private Sub RebuildAllWorkbooksFromScratch(ByVal SelectMainNode As Boolean)
        'Clear all temporary workbooks
        Dim ProjectDir As String
        Dim DirInfo As DirectoryInfo
        Dim MyFileInfo As FileInfo
        Dim FileInfoList() As FileInfo

        ProjectDir = GetProjectDir()
        DirInfo = New DirectoryInfo(ProjectDir)
        ' The pattern matches any underscore-prefixed .xlsx in the directory, so only these
        ' working copies should use that prefix.
        FileInfoList = DirInfo.GetFiles("_*.xlsx")
        For Each MyFileInfo In FileInfoList
            MyFileInfo.Delete()
        Next

        'Re-creates temporarty workbooks (so that excel can start from scratch!)
        For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
            If CusExcel.TreeImage(iEntity).IsParticipating AndAlso Not IsNothing(CusExcel.TreeImage(iEntity).Workbook) Then
                ' SetDefaultStartupPaths is called before every SaveAs here and in SaveeUCC; keep
                ' that pairing when adding saves.
                ProMoPlusAPI.SetDefaultStartupPaths(WorkbookSet, "")
                CusExcel.TreeImage(iEntity).Workbook.SaveAs(ProjectDir & "\_" & CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(iEntity).BUID & ".xlsx", FileFormat.OpenXMLWorkbook, CusExcel.XLE_GlobalPassword)
            End If
        Next
        If Not IsNothing(CalculationWorkbook) Then
            ProMoPlusAPI.SetDefaultStartupPaths(WorkbookSet, "")
            CalculationWorkbook.SaveAs(ProjectDir & "\_Consolidation.xlsx", FileFormat.OpenXMLWorkbook, CusExcel.XLE_GlobalPassword)
        End If

        'Force RefeshTree()
        TreeView1.Nodes.Clear()
        MenuClass.MenuExportPDF_Enable(True)
        MenuClass.MenuExportExcel_Enable(True)
        MenuClass.MenuPrint_Enable(True)
        DisplayImport()

        'Select MAIN node
        If SelectMainNode Then
            LoadeUCC(True, False, "MAIN")
        Else
            LoadeUCC(True, False, "")
        End If
    End Sub

    ''' <summary>
    ''' Disabling switches to manual calculation and suspends view updates. Enabling turns on
    ''' iterative calculation (up to 1000 iterations, stopping once changes fall below 0.001), runs
    ''' a full rebuild calculation, returns to automatic mode and resumes the view. BeginUpdate and
    ''' EndUpdate must stay paired, as in RebuildAlleUCCWorkbooks; CalculationsAreDeactivated
    ''' mirrors the current state.
    ''' </summary>
    Private Sub EnableDisableCalculations(ByVal Enable As Boolean)
        If Enable Then
            WorkbookSet.Iteration = True
            WorkbookSet.MaxIterations = 1000
            WorkbookSet.MaxChange = 0.001
            WorkbookSet.CalculateFullRebuild()
            WorkbookSet.Calculation = Calculation.Automatic
            WorkbookView1.EndUpdate()
            CalculationsAreDeactivated = False
        Else
            WorkbookView1.BeginUpdate()
            WorkbookSet.Calculation = Calculation.Manual
            CalculationsAreDeactivated = True
        End If
    End Sub

    ''' <summary>
    ''' The Finally re-enables calculation and ends the view update even when RebuildAllWorkbooks or
    ''' LockAllWorkbooks throws.
    ''' </summary>
    Private Sub RebuildAlleUCCWorkbooks()
        EnableDisableCalculations(False)

        Try
            RebuildAllWorkbooks()
            LockAllWorkbooks()
        Finally
            EnableDisableCalculations(True)
        End Try
    End Sub

    ''' <summary>
    ''' SaveeUCC saves only workbooks whose flag is set, so True forces a full save and False marks
    ''' everything as already saved.
    ''' </summary>
    Private Sub MarkAllWorkbooksAsModified(ByVal Modified As Boolean)
        'Mark all input workbooks as modified!!
        For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
            If CusExcel.TreeImage(iEntity).IsParticipating Then
                CusExcel.TreeImage(iEntity).Workbook.IsModified = Modified
            End If
        Next

        'Mar consolidation workbook as modified
        CalculationWorkbook.IsModified = Modified
    End Sub

    ''' <summary>
    ''' Hides headings and protects each sheet and the workbook structure with the global password,
    ''' for the participating input workbooks and the calculation workbook.
    ''' </summary>
    Private Sub LockAllWorkbooks()
        Dim Modified As Boolean = False

        For lngWkb As Integer = 1 To CusExcel.TreeImage.Length - 1
            If CusExcel.TreeImage(lngWkb).IsParticipating Then
                ' The modified flag is saved before protecting and written back afterwards, so
                ' protection alone does not change whether SaveeUCC will save the workbook.
                Modified = CusExcel.TreeImage(lngWkb).Workbook.IsModified
                Dim MySheet2 As IWorksheet
                For Each MySheet2 In CusExcel.TreeImage(lngWkb).Workbook.Worksheets
                    MySheet2.WindowInfo.DisplayHeadings = False

                    ' Protect all worksheets
                    MySheet2.Protect(CusExcel.XLE_GlobalPassword)
                Next
                CusExcel.TreeImage(lngWkb).Workbook.Protect(CusExcel.XLE_GlobalPassword, True, True)
                CusExcel.TreeImage(lngWkb).Workbook.IsModified = Modified
            End If
        Next
        Modified = CalculationWorkbook.IsModified
        Dim MySheet As IWorksheet
        For Each MySheet In CalculationWorkbook.Worksheets
            MySheet.WindowInfo.DisplayHeadings = False

            ' Protect all worksheets
            MySheet.Protect(CusExcel.XLE_GlobalPassword)
        Next
        CalculationWorkbook.Protect(CusExcel.XLE_GlobalPassword, True, True)
        CalculationWorkbook.IsModified = Modified
    End Sub

    ''' <summary>
    ''' Get the position of a column
    ''' </summary>
    ''' <param name="MySheet"></param>
    ''' <param name="TextToMatch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetColumnPositionForIdentifier(ByVal MySheet As IWorksheet, ByVal TextToMatch As String) As Integer
        ' Scans row 0 from column 0 across the used range's column count and returns the
        ' zero-based index of the first cell whose displayed text equals TextToMatch exactly. When
        ' no cell matches, it also returns 0.
        Dim ColumnPosition As Integer
        For ColumnPosition = 0 To MySheet.UsedRange.ColumnCount - 1
            If MySheet.Cells(0, ColumnPosition).Text = TextToMatch Then
                Return ColumnPosition
            End If
        Next
        Return 0     ' Not found
    End Function

    ''' <summary>
    ''' Toggles the stamp by reading the active workbook's Status name. "In Progress" becomes ready,
    ''' and any other text becomes "In Progress"; for example, "Ready for Calculation" leads to
    ''' ChangeStampToggle(False).
    ''' </summary>
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStamp.Click
        If Not IsNothing(WorkbookView1.ActiveWorkbook) Then
            If WorkbookView1.ActiveWorkbook.Names("Status").RefersToRange.Text = "In Progress" Then
                ChangeStampToggle(True)
            Else
                ChangeStampToggle(False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unprotects the workbook and its Settings sheet, writes the Status text, then updates the
    ''' menu check and label. The Finally re-protects the sheet and workbook with the global
    ''' password even if the write fails.
    ''' </summary>
    Private Sub ChangeStampToggle(ByVal IsReady As Boolean)
        'Change to ready to calculate
        UnprotectWorkbook(WorkbookView1.ActiveWorkbook)
        UnprotectSheet(WorkbookView1.ActiveWorkbook.Worksheets("Settings"))
        Try
            If IsReady Then
                WorkbookView1.ActiveWorkbook.Names("Status").RefersToRange.Value = "Ready for Calculation"
                DisplayStampToggle(True)
            Else
                WorkbookView1.ActiveWorkbook.Names("Status").RefersToRange.Value = "In Progress"
                DisplayStampToggle(False)
            End If
        Finally
            WorkbookView1.ActiveWorkbook.Worksheets("Settings").Protect(CusExcel.XLE_GlobalPassword)
            WorkbookView1.ActiveWorkbook.Protect(CusExcel.XLE_GlobalPassword, True, True)
        End Try

    End Sub
    ''' <summary>
    ''' Label examples: the consolidation shows "Consolidation - In Progress", and an input workbook
    ''' with BU_Name "North" and BU_ID "12" shows "North (12) - Ready for Calculation". If BU_Name
    ''' is empty, the label is left unchanged.
    ''' </summary>
    Private Sub DisplayStampToggle(ByVal IsReady As Boolean)
        MenuClass.MenuStampAsReady_Checked(IsReady)
        If Not IsNothing(WorkbookView1.ActiveWorkbook) Then
            If WorkbookView1.ActiveWorkbook.Name.ToLower = CusExcel.XLE_ConsolidationWorbookName.ToLower Then
                LabelWorkbookName.Text = "Consolidation - " & WorkbookView1.ActiveWorkbook.Names("Status").RefersToRange.Text
            ElseIf WorkbookView1.ActiveWorkbook.Names("BU_Name").RefersToRange.Text <> "" Then
                LabelWorkbookName.Text = WorkbookView1.ActiveWorkbook.Names("BU_Name").RefersToRange.Text & " (" & WorkbookView1.ActiveWorkbook.Names("BU_ID").RefersToRange.Text & ") - " & WorkbookView1.ActiveWorkbook.Names("Status").RefersToRange.Text
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checked selects ready and unchecked selects "In Progress"; DisplayStampToggle then sets the
    ''' menu check to match the new state.
    ''' </summary>
    Private Sub StampToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StampToolStripMenuItem.Click
        If StampToolStripMenuItem.Checked Then
            ChangeStampToggle(True)
        Else
            ChangeStampToggle(False)
        End If
    End Sub
#End Region


#Region "Save"

    ''' <summary>
    ''' Check if file was modified and could be saved!!
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckIfSave() As Boolean
        ' Returns True when this caller has something to save: a modified calculation workbook for
        ' a project or UCC admin, or a modified participating input workbook whose BUID is in the
        ' branch access list (any branch for a UCC admin). A project admin's input workbooks count
        ' only through the access list, whereas SaveeUCC lets project admins save all branches.
        If (Me.CallerIsAProjectAdmin Or Me.CallerIsUCCAdmin) AndAlso Me.CalculationWorkbook.IsModified = True Then Return True
        If Not IsNothing(CusExcel.TreeImage) Then
            For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
                If CusExcel.TreeImage(iEntity).IsParticipating Then
                    If _userBranchAccessList.Contains(CusExcel.TreeImage(iEntity).BUID) OrElse Me.CallerIsUCCAdmin Then
                        If CusExcel.TreeImage(iEntity).Workbook.IsModified Then Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Save any open files (active entity).
    ''' </summary>
    ''' <returns>Return true if file was saved false otherwise.</returns>
    ''' <remarks></remarks>
    Private Function SaveeUCC(ByVal NoMessage As Boolean, Optional ByVal FromARebuild As Boolean = False) As Boolean
        ' Returns True when saved or when the project is inactive (nothing saved), and False after
        ' showing any exception. WorkbookStatuses maps each saved BUID to its GetWorkbookStatus
        ' value, with the consolidation under an empty key. A BUID saved twice makes Add throw,
        ' which ends the save with False.
        Dim ProjectDir As String
        Dim WorkbookStatuses As Dictionary(Of String, Integer)
        Dim LeaderCanEdit As Boolean

        If Not ProjectIsActive Then Return True

        Try
            ProjectDir = GetProjectDir()

            WorkbookStatuses = New Dictionary(Of String, Integer) 'collection of workbooks that changed


            'Save consolidation
            If (CallerIsAProjectAdmin Or CallerIsUCCAdmin Or FromARebuild) AndAlso CalculationWorkbook.IsModified Then
                CalculationWorkbook.FullName = CusExcel.XLE_ConsolidationWorbookName
                ProMoPlusAPI.SetDefaultStartupPaths(WorkbookSet, "")
                CalculationWorkbook.SaveAs((ProjectDir & "\Consolidation.xlsx"), FileFormat.OpenXMLWorkbook, CusExcel.XLE_GlobalPassword)
                WorkbookStatuses.Add("", CusExcel.GetWorkbookStatus(CalculationWorkbook))
            End If

            'Save input workbooks
            If Not IsNothing(CusExcel.TreeImage) Then
                For iEntity As Integer = 1 To CusExcel.TreeImage.Length - 1
                    If CusExcel.TreeImage(iEntity).IsParticipating Then
                        LeaderCanEdit = False
                        If CallerIsAProjectAdmin And Not FromARebuild Then
                            LeaderCanEdit = GetProjectLeaderCanEdit(CusExcel.TreeImage(iEntity).Workbook)
                        End If
                        ' Outside a rebuild, branches not in the access list are skipped unless
                        ' the caller is a UCC or project admin. During a rebuild, every
                        ' participating modified workbook is saved.
                        If Not FromARebuild Then
                            If _userBranchAccessList.Contains(CusExcel.TreeImage(iEntity).BUID) OrElse Me.CallerIsUCCAdmin OrElse CallerIsAProjectAdmin Then  'admin
                                ' can save all branches.
                            Else
                                Continue For
                            End If
                        End If
                        If CusExcel.TreeImage(iEntity).Workbook.IsModified Then
                            CusExcel.TreeImage(iEntity).Workbook.FullName = CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(iEntity).BUID & ".xlsx"
                            ProMoPlusAPI.SetDefaultStartupPaths(WorkbookSet, "")
                            CusExcel.TreeImage(iEntity).Workbook.SaveAs(ProjectDir & "\" & CusExcel.XLE_InputWorkbookNamePrefix & CusExcel.TreeImage(iEntity).BUID & ".xlsx", FileFormat.OpenXMLWorkbook, CusExcel.XLE_GlobalPassword)
                            WorkbookStatuses.Add(CusExcel.TreeImage(iEntity).BUID, CusExcel.GetWorkbookStatus(CusExcel.TreeImage(iEntity).Workbook))
                        End If
                    End If
                Next
            End If

            If Not Me.Test_Environment Then 'pass project data to database
                'Stop editing in DB

                Me._timerEditing.Stop()
                ' When the consolidation was saved, the project return fields are set before
                ' _UCCmgmt.Save, and IsCalculationWorkbookSaved is set only after Save returns.
                If WorkbookStatuses.ContainsKey("") Then 'update praoject BU if consolidation workbook was saved
                    SetProjectReturnFields(Me._UCCmgmt.ProjectReturnFields)
                End If
                Me._UCCmgmt.Save(_projectRowID, ProjectDir, WorkbookStatuses)
                If WorkbookStatuses.ContainsKey("") Then
                    Me.IsCalculationWorkbookSaved = True
                End If
            End If

            ' This runs after the database call, so the flags stay set if
            ' _UCCmgmt.Save throws.
            MarkAllWorkbooksAsModified(False)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, Nothing)
            Return False
        End Try
        ' The success box appears only when NoMessage is False; the rebuild path passes True.
        If Not NoMessage Then
            MsgBox("The project has been saved to the database!", MsgBoxStyle.Information, "Project saved!")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Tries the global password first, then opening without a password. Returns "" when either
    ''' succeeds, with the opened workbook written into MyWorkbook. If both fail, it returns a
    ''' message naming the file followed by both exception texts.
    ''' </summary>
    Private Function OpenWithPassword(ByRef MyWorkbookSet As IWorkbookSet, ByRef MyWorkbook As IWorkbook, ByVal FileName As String) As String
        Dim PasswordMessage As String = ""
        Dim OpenWithPasswordFailed As Boolean = False

        'Try to open with password
        Try
            MyWorkbook = MyWorkbookSet.Workbooks.Open(FileName, CusExcel.XLE_GlobalPassword)
        Catch ex As Exception
            PasswordMessage = ex.Message
            OpenWithPasswordFailed = True
        End Try

        If OpenWithPasswordFailed Then
            'Try to open without password
            Dim OpenWithNoPasswordFailed As Boolean = False
            Dim NoPasswordMessage As String = ""
            Try
                MyWorkbook = MyWorkbookSet.Workbooks.Open(FileName)
            Catch ex As Exception
                NoPasswordMessage = ex.Message
                OpenWithNoPasswordFailed = True
            End Try
            If OpenWithNoPasswordFailed Then
                Return "Cannot open: " & FileName & vbNewLine & vbNewLine & PasswordMessage & vbNewLine & vbNewLine & NoPasswordMessage
            End If
        End If

        Return ""
    End Function
#End Region

End Class

' Loads the project into the editor form, switches the workbook picked in the business-unit tree
' between viewing and editing, and takes or releases the database lock that editing needs. Load
' only shows a waiting state and starts Timer1, and the tick does the real loading, rebuilds and
' saves workbooks when required, locks them all and restores any saved selection. SetEditNotEdit
' treats Panel2's background colour as the mode: red asks for a lock and edit mode, DarkGray
' refuses, and anything else leaves edit mode. When the project has changed meanwhile,
' CheckIfChangedMeanwhile stores the current position in SavedContext and starts Timer1 again, so
' the full load runs once more and puts the user back on the same cell. Tree nodes are mapped to
' CusExcel.TreeImage entries by BUID.
Imports ProMoPlus_API
Imports SpreadsheetGear

Partial Public Class Excel_Editor
    Inherits System.Windows.Forms.Form

    ''''''''''''
    ' OPTIONS  '
    ''''''''''''
    ' Set to true for test purposes
    ''''''''''''''''''''
    ' Members - general
    ' Management class
    ' Excel objects
    ' the workbook that performs calculations
    ' menu management
    Private Function ReleaseLockOnWorkbook(ByVal WorkbookName As String, ByRef ErrorMessage As String) As Boolean
        ' In the test environment nothing is unlocked and the editing timer keeps running.
        If Test_Environment Then
            Return True
        End If
        ' Pairs with the _timerEditing.Start() made on entering edit mode, so the timer only runs
        ' while a lock is held.
        _timerEditing.Stop()
        ' The consolidation workbook has one project-level lock; input workbooks are locked per
        ' business unit through its BUID.
        If WorkbookName = CusExcel.XLE_ConsolidationWorbookName Then
            _UCCmgmt.UnLockCalculationWorkbook(_projectRowID)
        Else
            If WorkbookName.StartsWith(CusExcel.XLE_InputWorkbookNamePrefix) Then
                ' The business-unit code is the file name without extension minus its first two
                ' characters; for a name whose stem is "P_ABC", Substring(2) yields "ABC".
                Dim BUCode As String = System.IO.Path.GetFileNameWithoutExtension(WorkbookName)
                Dim BU As BUOrganisation = GetBUOrgByCode(BUCode.Substring(2))
                ' A BUID of 0 is taken as no match, and no unlock call is made then.
                If BU.BUID <> 0 Then
                    _UCCmgmt.UnLockInputWorkbook(_projectRowID, BU.BUID)
                End If
            End If
        End If
        ' Always returns True here and leaves ErrorMessage untouched, whatever the unlock calls
        ' did.
        Return True
    End Function

    ''' <summary>
    ''' Only sets the checked state of the Lock &amp; Edit menu entry; the lock itself is handled
    ''' elsewhere.
    ''' </summary>
    Private Sub SetLockUnlock(ByVal Lock As Boolean)
        MenuClass.MenuLockAndEdit_Checked(Lock)
    End Sub

    ''' <summary>
    ''' The heavy loading runs on the first Timer1 tick, so the form can appear with its waiting
    ''' state before the work starts.
    ''' </summary>
    Private Sub Galrotec_eUCC_Edit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Cursor = Cursors.WaitCursor
        SplitContainer1.Visible = False
        PanelButtons.Enabled = False
        MenuStrip1.Enabled = False
        ToolStripStatusBarLabel.Text = "Loading Project, please wait..."
        ToolStripProgressBar1.Maximum = 100
        ToolStripProgressBar1.Value = 20
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Disabling the timer first makes each tick run once; CheckIfChangedMeanwhile enables it
        ' again to repeat the whole load.
        Timer1.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        WorkbookView1.Visible = False
        LabelWait.Text = "Loading Project, please wait..."
        Try
            ' Centres the label in Panel2; a layout failure is ignored because the label is only
            ' cosmetic.
            LabelWait.Left = (Panel2.Width / 2) - (LabelWait.Width / 2)
            LabelWait.Top = (Panel2.Height / 2) - (LabelWait.Height / 2)
        Catch
        End Try

        LabelWait.Visible = True
        Dim DisplayMessage As Boolean
        Dim Message As String = ""
        DisplayMessage = False
        Try
            AssignComponentsToExcelEditor()
            Dim HasRebuilt As Boolean = False
            ' ForCreation is captured before loading, so the final message is chosen from its
            ' value at entry.
            Dim OldForCreation As Boolean = ForCreation
            ToolStripProgressBar1.Value = 0
            ' HasRebuilt is read after this call to decide whether the workbooks must be rebuilt
            ' and saved.
            LoadeUCC(False, HasRebuilt, "")
            ToolStripProgressBar1.Value = 60
            ' material loaded, currently assigned
            SplitContainer1.Visible = True
            PanelButtons.Enabled = True
            MenuStrip1.Enabled = True
            ' After each load every workbook starts in view mode, with edit, stamp, import and
            ' rebuild menus off.
            MenuClass.MenuLockAndEdit_Checked(False)
            MenuClass.MenuStampAsReady_Checked(False)
            MenuClass.MenuImportExcel_Enable(False)
            MenuClass.MenuImportQDV_Enable(False)
            MenuClass.MenuRebuildAll_Enable(False)
            ToolStripProgressBar1.Value = 90
            ' Only project admins or UCC admins trigger the rebuild; for other users nothing is
            ' rebuilt here.
            If HasRebuilt AndAlso (CallerIsAProjectAdmin Or Caller_Is_UCC_admin) Then
                ' When the rebuild fails, input workbooks are kept locked and any pending edit
                ' request from a saved context is dropped.
                If RebuildEverything(True) Then 'Wb were rebuilt
                    ' If the save fails, no message is set and AllWorkbooksMustRemainLocked keeps
                    ' its previous value.
                    If SaveeUCC(True, True) Then 'Wb have been successfully saved to DB
                        ToolStripProgressBar1.Value = 100
                        If Not OldForCreation Then
                            Message = "Workbooks have been rebuilt and saved to database to reflect changes made to project definition or templates by you or other users!"
                        Else
                            Message = "Workbooks have been successfully created and saved to database!"
                        End If
                        DisplayMessage = True
                        AllWorkbooksMustRemainLocked = False
                    End If
                Else
                    Message = "Cannot rebuild project because some workbooks are locked by other users!" & ControlChars.NewLine & ControlChars.NewLine & "Please try later."
                    ' The message is still shown at the end because it is non-empty;
                    ' DisplayMessage only picks the exclamation icon over the information icon.
                    DisplayMessage = False
                    AllWorkbooksMustRemainLocked = True
                    SavedContext.EditRequested = False
                End If
            End If
            ' Modified flags are cleared unless WasRebuilt is set, so freshly rebuilt workbooks
            ' keep their modified state.
            If Not WasRebuilt Then
                MarkAllWorkbooksAsModified(False)
            End If
            LockAllWorkbooks()
            ToolStripProgressBar1.Value = 100
            WorkbookView1.AllowEditCommands = False
            MenuClass.MenuCopy_Enable(False)
            MenuClass.MenuPaste_Enable(False)
            MenuClass.MenuPasteValues_Enable(False)
            ' DarkGray is the state SetEditNotEdit refuses outright, so an inactive project can
            ' only be viewed.
            If Me.ProjectIsActive = False Then
                Panel2.BackColor = Color.DarkGray
                MenuClass.MenuLockAndEdit_Enable(False)
            End If
            'Context management
            If SavedContext.IsActive Then
                ' Finds the participating tree entry whose workbook name matches the saved one;
                ' selecting its node raises AfterSelect, which activates that workbook before
                ' sheet, cell and scroll are restored.
                Dim FoundParticipatingNode = False
                Dim BuIndex As Integer
                For BuIndex = 0 To CusExcel.TreeImage.Length - 1
                    If CusExcel.TreeImage(BuIndex).IsParticipating Then
                        If Not IsNothing(CusExcel.TreeImage(BuIndex).Workbook) AndAlso SavedContext.SelectedWorkbookName = CusExcel.TreeImage(BuIndex).Workbook.Name Then
                            FoundParticipatingNode = True
                            Try
                                CusExcel.XLE_TreeView.SelectedNode = CusExcel.TreeImage(BuIndex).BUNode
                                WorkbookView1.ActiveWorkbook.Worksheets(SavedContext.SelectedSheetName).Select()
                                WorkbookView1.RangeSelection = WorkbookView1.ActiveWorksheet.Range(SavedContext.SelectedRow, SavedContext.SelectedCol)
                                WorkbookView1.ActiveWorksheetWindowInfo.ActivePane.ScrollRow = SavedContext.SelectedScrollRow
                                WorkbookView1.ActiveWorksheetWindowInfo.ActivePane.ScrollColumn = SavedContext.SelectedScrollCol
                                ' True is passed so CheckIfChangedMeanwhile does not schedule
                                ' another reload while the context is being restored.
                                If SavedContext.EditRequested Then
                                    SetEditNotEdit(True)
                                Else
                                    ExitEditMode(True)
                                End If
                                Exit For
                            Catch
                                ExitEditMode(True)
                                Exit For
                            End Try
                        End If
                    End If
                Next
                ' The saved workbook is no longer among the participating ones, so view mode is
                ' set.
                If Not FoundParticipatingNode Then
                    ExitEditMode(True)
                End If
            End If
            ' The saved context is used only once, whether or not it could be restored.
            SavedContext.IsActive = False
        Catch exc As Exception
            ' Any error while loading is reported, then all locks are released and the form closes.
            MsgBox("Cannot load project!" & ControlChars.NewLine & ControlChars.NewLine & exc.Message, MsgBoxStyle.Exclamation, "")
            ReleaseAllLocks()
            Me.Close()
            Me.Dispose()
            ' The Finally block still runs before this return, so the status bar and label are
            ' reset even though the form was closed.
            Return
        Finally
            ' Guarded because the form may already be closed and disposed by the Catch block.
            Try
                ToolStripStatusBarLabel.Text = ""
                ToolStripProgressBar1.Value = 0
            Catch
            End Try
            Me.Cursor = Cursors.Default
            LabelWait.Visible = False
            WorkbookView1.Visible = True
            WorkbookView1.ResumeLayout()
        End Try
        ' Shown after Finally, so the waiting label is gone and the workbook view is visible
        ' behind the message box.
        If Message <> "" Then
            If DisplayMessage Then
                MsgBox(Message, MsgBoxStyle.Information, "")
            Else
                MsgBox(Message, MsgBoxStyle.Exclamation, "")
            End If
        End If
        Try
            WorkbookView1.Focus()
        Catch
        End Try
    End Sub
    ''''''''''''''''''''''''''
    ' Click on Lock/Edit Menu
    ''''''''''''''''''''''''''
    Private Sub Button_Lock(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonLock.Click
        ' False means a user click, so a changed project triggers a reload via
        ' CheckIfChangedMeanwhile.
        SetEditNotEdit(False)
    End Sub

    ''' <summary>
    ''' Reads the named range Enable_Leader_Editing; "Y" or "YES" after trimming, in any case, gives
    ''' True, while any other text, a missing name or an exception gives False.
    ''' </summary>
    Private Function GetProjectLeaderCanEdit(ByVal Workbook As IWorkbook) As Boolean
        Try
            Dim ProjectLeaderAttribute As String = Workbook.Names("Enable_Leader_Editing").RefersToRange.Text.Trim.ToUpper()
            If ProjectLeaderAttribute = "Y" OrElse ProjectLeaderAttribute = "YES" Then
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Toggles between view and edit mode on the active workbook; FromRestoreContext is True only
    ''' when called while a saved context is restored.
    ''' </summary>
    Private Sub SetEditNotEdit(ByVal FromRestoreContext As Boolean)
        If Panel2.BackColor = Color.DarkGray Then
            Return
        End If
        ' GetNodeIndex returns 0 for an unknown name, so entry 0 of TreeImage is used then.
        Dim BuNodeIndex As Int32 = GetNodeIndex(TreeView1.SelectedNode.Name)
        Dim LockErrorMessage As String = String.Empty
        If Panel2.BackColor = Color.Red Then
            ' AllWorkbooksMustRemainLocked blocks only input workbooks; the MAIN node can still
            ' enter edit mode.
            If TreeView1.SelectedNode.Name <> "MAIN" Then
                If AllWorkbooksMustRemainLocked Then
                    MsgBox("Cannot set edit mode on input workbooks in this context because workooks must be rebuilt!", MsgBoxStyle.Exclamation, "Project is locked")
                    Return
                End If
            End If
            ' The consolidation workbook needs a project or UCC admin; an input workbook needs a
            ' UCC admin, a branch in the user's access list, or a project admin with the
            ' leader-editing flag set in that workbook.
            If WorkbookView1.ActiveWorkbook.Name.ToLower = CusExcel.XLE_ConsolidationWorbookName.ToLower Then
                If Not CallerIsAProjectAdmin And Not CallerIsUCCAdmin Then
                    MsgBox("You don't own sufficient rights to edit the consolidation workbook of this project!", MsgBoxStyle.Information, "Access denied!")
                    Return
                End If
            Else
                If CallerIsUCCAdmin = False Then
                    If _userBranchAccessList.Contains(TreeView1.SelectedNode.Name) = False Then
                        If CallerIsAProjectAdmin Then
                            If GetProjectLeaderCanEdit(WorkbookView1.ActiveWorkbook) Then
                                ' Jumps past the denial message when the leader-editing flag
                                ' allows a project admin in.
                                GoTo LetEdit
                            End If
                        End If
                        MsgBox("You don't own rights to edit this workbook!", MsgBoxStyle.Information, "Access denied!")
                        Return
                    End If
                End If
            End If
LetEdit:
            ' Checked before locking, so a changed project reloads first instead of locking a
            ' stale workbook.
            If CheckIfChangedMeanwhile(FromRestoreContext, True) Then Return
            ' When the lock is granted the project is reloaded, so editing starts from the stored
            ' state; a False reload keeps the form out of edit mode.
            If GetLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, LockErrorMessage) Then
                If Not ReloadAllEuCCProject() Then
                    Return
                End If
                SetLockUnlock(True)
                CusExcel.TreeImage(BuNodeIndex).LockedByUser = True
                WorkbookView1.FormulaBar.Visible = True
                WorkbookView1.ActiveWorksheet.WindowInfo.DisplayHeadings = False
                TreeView1.Enabled = False
                ' The tree is disabled and collapsed so the user cannot switch workbooks while
                ' holding a lock.
                SplitContainer1.Panel1Collapsed = True
                MenuClass.MenuStampAsReady_Enable(True)
                WorkbookView1.AllowEditCommands = True
                MenuClass.MenuCopy_Enable(True)
                MenuClass.MenuPaste_Enable(True)
                MenuClass.MenuPasteValues_Enable(True)
                If WorkbookView1.ActiveWorkbook.Name.ToLower = "Consolidation.xlsx".ToLower Then
                    MenuClass.MenuRebuildAll_Enable(True)
                Else
                    MenuClass.MenuRebuildAll_Enable(False)
                End If
                ' Cleared so that only changes made from now on lead ExitEditMode to ask about
                ' saving.
                WorkbookView1.ActiveWorkbook.IsModified = False
                _timerEditing.Start()
            End If
        Else
            ' ResumeLayout is skipped when a reload is scheduled; Timer1_Tick resumes layout in
            ' its Finally block.
            WorkbookView1.SuspendLayout()
            ExitEditMode(False)
            If CheckIfChangedMeanwhile(FromRestoreContext, False) Then Return
            WorkbookView1.ResumeLayout()
        End If

        ' Both branches end here, also when the lock was not granted, so import menus and workbook
        ' locks always match the current colour state.
        DisplayImport()
        LockAllWorkbooks()
        Try
            WorkbookView1.Focus()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a reload has been scheduled or the form has been closed, and the caller must then return at once.
    ''' While restoring a context it never reloads.
    ''' </summary>
    Private Function CheckIfChangedMeanwhile(ByVal FromRestoreContext As Boolean, ByVal GoingToEditMode As Boolean) As Boolean
        ' Reloads only when the project is no longer valid and no context is being restored, which
        ' stops a restore from scheduling another reload.
        If _UCCmgmt.IsCurrentProjectValid = False And Not FromRestoreContext Then
            _UCCmgmt.LoadCurrentProject()
            ' Without a business-unit organisation after reloading, the project cannot be shown,
            ' so all locks are released and the form closes.
            If IsNothing(CusExcel.XLE_OrganisationOfBUs) Then
                ReleaseAllLocks()
                Me.Close()
                Me.Dispose()
                Return True
            End If
            ' Stores workbook, sheet, cell, scroll and the wanted mode for the next tick; if
            ' reading them fails, IsActive stays unset and nothing is restored.
            Try
                SavedContext.SelectedWorkbookName = WorkbookView1.ActiveWorkbook.Name
                SavedContext.SelectedSheetName = WorkbookView1.ActiveSheet.Name()
                SavedContext.SelectedRow = WorkbookView1.RangeSelection.Row
                SavedContext.SelectedCol = WorkbookView1.RangeSelection.Column
                SavedContext.SelectedScrollRow = WorkbookView1.ActiveWorksheetWindowInfo.ActivePane.ScrollRow
                SavedContext.SelectedScrollCol = WorkbookView1.ActiveWorksheetWindowInfo.ActivePane.ScrollColumn
                If GoingToEditMode Then
                    SavedContext.EditRequested = True
                Else
                    SavedContext.EditRequested = False
                End If
                SavedContext.IsActive = True
            Catch
            End Try
            ToolStripProgressBar1.Maximum = 100
            ToolStripProgressBar1.Value = 20
            ToolStripStatusBarLabel.Text = "Rebuilding Project, please wait..."
            WorkbookView1.Visible = False
            LabelWait.Text = "Rebuilding Project. Please wait..."
            Try
                LabelWait.Left = (Panel2.Width / 2) - (LabelWait.Width / 2)
                LabelWait.Top = (Panel2.Height / 2) - (LabelWait.Height / 2)
            Catch
            End Try

            LabelWait.Visible = True
            ' Restarting Timer1 runs the full load path in Timer1_Tick, which then restores
            ' SavedContext.
            Timer1.Enabled = True

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Saves the view position, reloads via LoadeUCC for the selected business unit and restores
    ''' the position; returns False only when a rebuild is needed while an input workbook is active.
    ''' </summary>
    Private Function ReloadAllEuCCProject() As Boolean
        Dim SaveActiveWorkbookName As String = WorkbookView1.ActiveWorkbook.Name
        Dim SaveActiveSheetIndex As Int32 = WorkbookView1.ActiveWorksheet.Index
        Dim SaveActiveRow As Int32 = WorkbookView1.ActiveCell.Row
        Dim SaveActiveCol As Int32 = WorkbookView1.ActiveCell.Column
        Dim SaveActivePane As Int32 = WorkbookView1.ActiveWorksheet.WindowInfo.ActivePane.Index
        Dim SaveActiveScrollRow As Int32 = WorkbookView1.ActiveWorksheet.WindowInfo.ActivePane.ScrollRow
        Dim SaveActiveScrollCol As Int32 = WorkbookView1.ActiveWorksheetWindowInfo.ActivePane.ScrollColumn
        Dim HasRebuilt As Boolean = False
        ' The node Tag holds the BU id; an empty tag on the consolidation workbook is mapped to
        ' "MAIN".
        Dim SelectedBUID As String = CStr(TreeView1.SelectedNode.Tag)
        If SelectedBUID = "" Then
            If SaveActiveWorkbookName.ToLower = "Consolidation.xlsx".ToLower Then
                SelectedBUID = "MAIN"
            End If
        End If
        Dim OldForCreation As Boolean = False
        LoadeUCC(False, HasRebuilt, SelectedBUID)
        ' A rebuild on an input workbook means the loaded data no longer fits, so the caller must
        ' not continue editing.
        If HasRebuilt And WorkbookView1.ActiveWorkbook.Name.ToLower <> "Consolidation.xlsx".ToLower Then
            Return False
        End If
        Try
            ' Position is restored by workbook name and sheet index; any failure is ignored and
            ' the view stays where loading left it.
            WorkbookView1.ActiveWorkbook = WorkbookSet.Workbooks(SaveActiveWorkbookName)
            WorkbookView1.ActiveWorksheet = WorkbookView1.ActiveWorkbook.Worksheets(SaveActiveSheetIndex)
            WorkbookView1.RangeSelection = WorkbookView1.ActiveWorkbook.Worksheets(SaveActiveSheetIndex).Cells(SaveActiveRow, SaveActiveCol)
            WorkbookView1.ActiveWorksheetWindowInfo.Panes(SaveActivePane).ScrollRow = SaveActiveScrollRow
            WorkbookView1.ActiveWorksheetWindowInfo.Panes(SaveActivePane).ScrollColumn = SaveActiveScrollCol
        Catch
        End Try
        Return True
    End Function

    ' Release a lock
    ' If modified => ask if to save in database
    Private Sub ExitEditMode(ByVal ByPassCheck As Boolean)
        ' Cancels any cell edit still in progress before IsModified is read, so a half-typed value
        ' is not counted as a change.
        WorkbookView1.CancelEdit()
        Dim BuNodeIndex As Int32 = GetNodeIndex(TreeView1.SelectedNode.Name)
        Dim LockErrorMessage As String = String.Empty
        ' ByPassCheck True, used during loading and restore, skips the save prompt and the lock
        ' release and only resets the interface.
        If ByPassCheck = False Then
            If WorkbookView1.ActiveWorkbook.IsModified Then
                ' Yes saves and releases the lock, returning with edit mode on if saving fails; No
                ' reloads to discard changes; any other answer returns with edit mode on.
                Select Case MsgBox("Do you want to save changes to database?", _
                                   MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore, _
                                   "Save changes?")
                    Case MsgBoxResult.Yes
                        If Not SaveeUCC(True, False) Then
                            Return
                        End If
                        ReleaseLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, LockErrorMessage)
                    Case MsgBoxResult.No
                        If Not ReloadAllEuCCProject() Then
                            ReleaseLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, LockErrorMessage)
                            Exit Select
                        End If
                    Case Else ' Cancel button is pressed
                        Return
                End Select
            End If
            ' Also reached when nothing was modified, so an unchanged workbook still has its lock
            ' released here.
            If Not ReleaseLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, LockErrorMessage) Then
                MsgBox("The lock on workbook " & WorkbookView1.ActiveWorkbook.Name & " cannot be released!" & If(LockErrorMessage <> "", ControlChars.NewLine & ControlChars.NewLine & LockErrorMessage, ""), _
                       MsgBoxStyle.Exclamation, _
                       "Cannot release lock on this workbook!")
            End If
        End If
        ' IsModified is saved and put back around the interface changes so they do not alter the
        ' workbook's modified state.
        Dim SaveWorkbookIsModified As Boolean = WorkbookView1.ActiveWorkbook.IsModified
        SetLockUnlock(False)
        CusExcel.TreeImage(BuNodeIndex).LockedByUser = False
        WorkbookView1.FormulaBar.Visible = False
        WorkbookView1.ActiveWorksheet.WindowInfo.DisplayHeadings = False
        TreeView1.Enabled = True
        SplitContainer1.Panel1Collapsed = False
        MenuClass.MenuStampAsReady_Enable(False)
        WorkbookView1.ActiveWorkbook.IsModified = SaveWorkbookIsModified
        MenuClass.MenuImportExcel_Enable(False)
        MenuClass.MenuImportQDV_Enable(False)
        MenuClass.MenuRebuildAll_Enable(False)
        ' A project that needs rebuilding keeps its input workbooks locked after edit mode ends,
        ' and admins are told to have it rebuilt.
        If CusExcel.NeedARebuild AndAlso Me.ProjectIsActive AndAlso (CallerIsAProjectAdmin Or CallerIsUCCAdmin) Then
            MsgBox("Because changes were made to templates or to project definition by other users, the workbooks of this project must be rebuilt." & ControlChars.NewLine & ControlChars.NewLine & "Please ask project owner to rebuild workbooks and open project again.", MsgBoxStyle.Exclamation, "Must rebuild workbooks")
            AllWorkbooksMustRemainLocked = True
        End If
        WorkbookView1.AllowEditCommands = False
        MenuClass.MenuCopy_Enable(False)
        MenuClass.MenuPaste_Enable(False)
        MenuClass.MenuPasteValues_Enable(False)
    End Sub

    Private Sub TreeView1_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        AfterSelectTreeView(e.Node.Name)
    End Sub

    ''' <summary>
    ''' All rights-dependent menus are disabled first and enabled again only where the selected node
    ''' allows it.
    ''' </summary>
    Private Sub AfterSelectTreeView(ByVal NodeName As String)
        MenuClass.MenuLockAndEdit_Enable(False)
        MenuClass.MenuADMINISTRATION_Enable(False)
        If NodeName <> "" Then
            Dim BuNodeIndex As Int32 = GetNodeIndex(NodeName)
            ' The MAIN entry always shows the calculation workbook rather than a per-unit
            ' workbook.
            If CusExcel.TreeImage(BuNodeIndex).BUID = "MAIN" Then
                WorkbookView1.ActiveWorkbook = CalculationWorkbook
                WorkbookView1.Visible = True
                LabelWorkbookName.Text = "Consolidation"
                If CallerIsAProjectAdmin Or CallerIsUCCAdmin Then

                    MenuClass.MenuLockAndEdit_Enable(True)
                End If
                Dim Status As String = ""
                Try
                    If IsNothing(CusExcel.TreeImage(BuNodeIndex).Workbook) = False Then
                        Status = CusExcel.TreeImage(BuNodeIndex).Workbook.Names("Status").RefersToRange.Text
                    End If
                Catch
                End Try
                ' Only the exact Status text "In Progress" passes False; any other value, or a
                ' missing name, passes True.
                If Status = "In Progress" Then
                    DisplayStampToggle(False)
                Else
                    DisplayStampToggle(True)
                End If
                If CallerIsAProjectAdmin Or CallerIsUCCAdmin Then
                    MenuClass.MenuADMINISTRATION_Enable(True)
                End If
                ' Positioning to Conso_UCC B6 happens only on the first visit; later visits keep
                ' the user's last position.
                If CusExcel.TreeImage(BuNodeIndex).HasGotFocusOnce = False Then
                    WorkbookView1.ActiveWorksheet = CalculationWorkbook.Sheets("Conso_UCC")
                    WorkbookView1.ActiveWorksheet.WindowInfo.ScrollRow = 0
                    WorkbookView1.ActiveWorksheet.WindowInfo.ScrollColumn = 0
                    WorkbookView1.ActiveWorksheet.Cells("B6").Select()
                    CusExcel.TreeImage(BuNodeIndex).HasGotFocusOnce = True
                End If
            Else
                If IsNothing(CusExcel.TreeImage(BuNodeIndex).Workbook) = False Then
                    WorkbookView1.ActiveWorkbook = CusExcel.TreeImage(BuNodeIndex).Workbook
                    Dim Status As String = ""
                    Try
                        Status = CusExcel.TreeImage(BuNodeIndex).Workbook.Names("Status").RefersToRange.Text
                    Catch
                    End Try
                    WorkbookView1.Visible = True
                    If Status = "In Progress" Then
                        DisplayStampToggle(False)
                    Else
                        DisplayStampToggle(True)
                    End If
                    'the workbook is active, then we shall enable the button "lock and edit"
                    Dim CanEditUCCVar As Boolean = False
                    If CallerIsAProjectAdmin Then
                        CanEditUCCVar = GetProjectLeaderCanEdit(WorkbookView1.ActiveWorkbook)
                    End If
                    ' The empty Then branch leaves the menu disabled; it is enabled for a UCC
                    ' admin, a BUID in the access list, or a project admin with the leader-editing
                    ' flag.
                    If (CallerIsUCCAdmin = False) AndAlso (_userBranchAccessList.Contains(CusExcel.TreeImage(BuNodeIndex).BUID) = False) AndAlso (CallerIsAProjectAdmin = False OrElse CanEditUCCVar = False) Then
                    Else
                        MenuClass.MenuLockAndEdit_Enable(True)
                    End If
                    If CusExcel.TreeImage(BuNodeIndex).HasGotFocusOnce = False Then
                        WorkbookView1.ActiveWorksheet = WorkbookView1.ActiveWorkbook.Sheets("UCC")
                        WorkbookView1.ActiveWorksheet.WindowInfo.ScrollRow = 0
                        WorkbookView1.ActiveWorksheet.WindowInfo.ScrollColumn = 0
                        WorkbookView1.ActiveWorksheet.Cells("C3").Select()
                        CusExcel.TreeImage(BuNodeIndex).HasGotFocusOnce = True
                    End If
                Else
                    'display error message and hide workbook
                    WorkbookView1.Visible = False
                    LabelWorkbookName.Text = CusExcel.TreeImage(BuNodeIndex).FullName & " (" & CusExcel.TreeImage(BuNodeIndex).BUID & ")"
                End If
            End If
            FormulaBar1.Visible = False
            MenuClass.MenuStampAsReady_Enable(False)
            ' A lock the user held is requested again to confirm it is still his; the result
            ' updates both TreeImage and the menu check state.
            If CusExcel.TreeImage(BuNodeIndex).LockedByUser Then
                ' Reconfirm that still locked
                Dim ErrMessage As String = ""
                Dim ByUser As String = ""
                If GetLockOnWorkbook(WorkbookView1.ActiveWorkbook.Name, ByUser) Then
                    CusExcel.TreeImage(BuNodeIndex).LockedByUser = True
                Else
                    CusExcel.TreeImage(BuNodeIndex).LockedByUser = False
                End If
                SetLockUnlock(CusExcel.TreeImage(BuNodeIndex).LockedByUser)
            End If
            ' Forces DarkGray for input workbooks, which SetEditNotEdit refuses, while MAIN stays
            ' editable.
            If AllWorkbooksMustRemainLocked Then
                If CusExcel.TreeImage(BuNodeIndex).BUID <> "MAIN" Then
                    Panel2.BackColor = Color.DarkGray
                    MenuClass.MenuLockAndEdit_Enable(False)
                End If
            End If
            DisplayImport()
        End If
    End Sub
    ''' <summary>
    ''' Import menus are enabled only in the GreenYellow state and never for the consolidation
    ''' workbook or when no workbook is active.
    ''' </summary>
    Private Sub DisplayImport()
        If IsNothing(WorkbookView1.ActiveWorkbook) Then
            MenuClass.MenuImportExcel_Enable(False)
            MenuClass.MenuImportQDV_Enable(False)
        ElseIf Panel2.BackColor = Color.GreenYellow Then
            If WorkbookView1.ActiveWorkbook.Name.ToLower <> CusExcel.XLE_ConsolidationWorbookName.ToLower Then
                MenuClass.MenuImportExcel_Enable(True)
                MenuClass.MenuImportQDV_Enable(True)
            Else
                MenuClass.MenuImportExcel_Enable(False)
                MenuClass.MenuImportQDV_Enable(False)
            End If
        Else
            MenuClass.MenuImportExcel_Enable(False)
            MenuClass.MenuImportQDV_Enable(False)
        End If
    End Sub

    ''' <summary>
    ''' Linear search by BUID; a miss returns 0, the same as a match on the first entry.
    ''' </summary>
    Private Function GetNodeIndex(ByVal NodeKey As String) As Int32
        Dim idx As Int32
        For idx = 0 To CusExcel.TreeImage.Length - 1
            If CusExcel.TreeImage(idx).BUID = NodeKey Then
                Return idx
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Same search as GetNodeIndex, but returns the entry itself and Nothing on a miss.
    ''' </summary>
    Private Function GetNodeData(ByVal NodeKey As String) As BUInTree
        For idx As Int32 = 0 To CusExcel.TreeImage.Length - 1
            If CusExcel.TreeImage(idx).BUID = NodeKey Then
                Return CusExcel.TreeImage(idx)
            End If
        Next
        Return Nothing
    End Function


End Class

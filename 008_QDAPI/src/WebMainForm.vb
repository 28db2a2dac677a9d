' Computes the enabled, visible and checked state of every ribbon control for a web client and
' returns a snapshot of those controls keyed by name. EnableDisableControlsForWeb picks a rule
' table by user and transparency, shows the contextual tab groups that match the view, and works
' out whether the current cell counts as locked. It then walks the visible tab pages, and
' EnableHandleTabPage and EnableHandleControl descend recursively through groups, menus, panels
' and status bar parts. For each control, CheckIfEnabled reads letter flags from its rule row, a
' module-specific block adjusts the result, AdaptControlData fills in the checked or selected
' data, and AddControl records the control. The result dictionary is rebuilt on every call, while
' the rule tables, the remembered tab page and the derogation lists persist between calls.
Imports LorsaTro.Common

Namespace QDAPI
''' <summary>
''' Instance state carries over between calls: the cached user rule tables, the remembered tab page
''' and contextual group, and the derogation lists all persist, while the result dictionary is
''' replaced on each call.
''' </summary>
Public Class WebMainForm
    ''' <summary>
    ''' The module value chooses which rule workbook the no-user path loads and which
    ''' module-specific block in EnableHandleControl adjusts commands after the generic rules.
    ''' </summary>
    Public Enum EQDVModule
        Main
        Converter
        Management
    End Enum

    ''' <summary>
    ''' Shared by all instances, so the module rule table loaded by one form is reused by every
    ''' other form. It starts as an empty dictionary and is reloaded whenever it is found empty.
    ''' EnableHandleControl reads its infoMain row from this table for every control, whichever
    ''' table is active.
    ''' </summary>
    Private Shared ControlInfoMain As New Dictionary(Of String, Common.ControlInfo)
    ''' <summary>
    ''' Per-instance caches for the two user rule tables. Each is loaded the first time it is needed
    ''' and then kept for the life of the form.
    ''' </summary>
    Private ControlInfoChildNo As Dictionary(Of String, Common.ControlInfo)
    Private ControlInfoChildFull As Dictionary(Of String, Common.ControlInfo)
    Private ControlInfoVersions As Dictionary(Of String, Common.ControlInfo)
    ''' <summary>
    ''' The rule table chosen for the current call. After the first call it refers to one of the
    ''' cached tables, and it supplies the info row that CheckIfEnabled uses for most views.
    ''' </summary>
    Private MyControlInfo As New Dictionary(Of String, Common.ControlInfo)
    ''' <summary>
    ''' Raised only while EnableDisableControlsForWeb changes contextual tab visibility and the
    ''' current tab page, and lowered again right after.
    ''' </summary>
    Private OwnChanging As Boolean = False
    Public MyAPI As Common
    ''' <summary>
    ''' The tab page name and contextual group remembered at the moment a contextual group was
    ''' auto-selected, so that the earlier page can be restored once that group is hidden again.
    ''' </summary>
    Private OldTabPageName As String
    Private CurrentContextualTabgroup As QDAPI.Elegant.Ui.RibbonContextualTabGroup

    ''' <summary>
    ''' While MenusDerogationWasSet is True, controls whose module rule row has an x in
    ''' HideByDerogation are hidden, and tabs named in HiddenMenuTabsByDerogation are hidden at the
    ''' end of each pass.
    ''' </summary>
    Private MenusDerogationWasSet As Boolean = False
    Private HiddenMenuTabsByDerogation As New List(Of String)
    ''' <summary>
    ''' Maps control names to visibility. For a control without a derogation flag, its entry, when
    ''' present, overrides the control's Visible value on every pass.
    ''' </summary>
    Friend FlatListOfAllMenuControls As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Names in this list are disabled before any other enabling rule is consulted, ahead of the
    ''' caller's disableControls list.
    ''' </summary>
    Private AllwaysDisableControls As New List(Of String)

    ''' <summary>
    ''' Holds the result of the current pass, keyed by control name. It is replaced rather than
    ''' cleared at the start of each call, so a dictionary returned earlier is not emptied by a
    ''' later call.
    ''' </summary>
    Private ControlsRibbonFULL As Dictionary(Of String, IDataCtrl) = New Dictionary(Of String, IDataCtrl)

    Private UI As New UI
    Private _CurrentQDVModule As EQDVModule
    ''' <summary>
    ''' Selects the rule workbook on the no-user path and the module block applied in
    ''' EnableHandleControl.
    ''' </summary>
    Public ReadOnly Property CurrentQDVModule As EQDVModule
        Get
            Return _CurrentQDVModule
        End Get
    End Property

    ''' <summary>
    ''' Edition number compared against each rule row's AllowedInEdition and Edition thresholds; a
    ''' control whose threshold is above it is hidden or disabled. It holds 10 until Version is set.
    ''' </summary>
    Private _Version As LicenseVersion.QDV7Versions = CType(10, LicenseVersion.QDV7Versions)

    ''' <summary>
    ''' Entry point for one refresh. It returns every recorded ribbon control after its enabled,
    ''' visible and data state has been set. currentRange decides the lock state, and cellToCheck
    ''' feeds the formatting toggles. context is tested against column and sheet letters, while
    ''' context2 is the second context the BoQ views test (Header, Branch, Minute, Total and their
    ''' shared variants). MY_API must be able to load a rule workbook whenever the table needed is
    ''' not yet cached.
    ''' </summary>
    Public Function EnableDisableControlsForWeb(ByVal currentRange As SpreadsheetGear.IRange, ByVal cellToCheck As SpreadsheetGear.IRange,
                                             ByVal view As Common.QDVView, ByVal context As Common.Context, ByVal currentSettings As Common.CurrentSettings,
                                             ByVal disableControls As List(Of String), ByVal context2 As Common.Context, ByVal user As String,
                                             ByVal transparency As Boolean, ByVal progressStatement As Integer, ByVal profileInfo As List(Of String), ByVal spreading As String, MY_API As Common) As Dictionary(Of String, IDataCtrl)

        ' A fresh dictionary for each call; AddControl fills it during the walk below, one entry
        ' per recorded control name.
        ControlsRibbonFULL = New Dictionary(Of String, IDataCtrl)
        ' MyAPI is replaced on every call; in this method it serves to load rule workbooks.
        MyAPI = MY_API
        ' Rule table choice: a non-empty user with transparency gets the Full workbook, and a
        ' non-empty user without it gets the No workbook. An empty user gets the module workbook,
        ' e.g. GUI_Controls_Main.xlsx when CurrentQDVModule is Main.
        If user <> "" And transparency Then
            If ControlInfoChildFull Is Nothing Then
                ControlInfoChildFull = MyAPI.LoadControlInfo("GUI_Controls_Main_Full.xlsx")
            End If

            MyControlInfo = ControlInfoChildFull
        ElseIf user <> "" And Not transparency Then
            If ControlInfoChildNo Is Nothing Then
                ControlInfoChildNo = MyAPI.LoadControlInfo("GUI_Controls_Main_No.xlsx")
            End If

            MyControlInfo = ControlInfoChildNo
        Else
            ' The shared table is reloaded also when it is empty. This covers its initial empty
            ' dictionary as well as an earlier load that produced no rows.
            If ControlInfoMain Is Nothing OrElse ControlInfoMain.Count = 0 Then
                ControlInfoMain = MyAPI.LoadControlInfo("GUI_Controls_" & CurrentQDVModule.ToString() & ".xlsx")
            End If

            MyControlInfo = ControlInfoMain
        End If

        OwnChanging = True

        ' Visibility is captured before this call changes it, so that only a contextual group that
        ' has just become visible triggers the automatic tab switch below.
        Dim showPlanner As Boolean = UI.ContextualTabPlanner.Visible
        Dim showDatabase As Boolean = UI.ContextualTabDatabase.Visible
        Dim showReporting As Boolean = UI.ReportingContextualTab.Visible
        Dim showCashData As Boolean = UI.ContextualTabCashData.Visible

        ' Each contextual group is shown for its own set of views, and every other view hides it;
        ' the Planner group, for instance, appears only for PlannerG, PlannerRC, PlannerR and
        ' PlannerS.
        UI.ContextualTabPlanner.Visible = If(view = Common.QDVView.PlannerG OrElse view = Common.QDVView.PlannerRC OrElse view = Common.QDVView.PlannerR OrElse view = Common.QDVView.PlannerS, True, False)
        UI.ContextualTabDatabase.Visible = If(view = Common.QDVView.GroupLeft OrElse view = Common.QDVView.GroupRight OrElse view = Common.QDVView.GroupShapes OrElse view = Common.QDVView.ArticleManager, True, False)
        UI.ReportingContextualTab.Visible = If(view = Common.QDVView.ReportWBS OrElse view = Common.QDVView.ReportWBSDetail OrElse view = Common.QDVView.ReportMinutes OrElse view = Common.QDVView.ReportNomen OrElse view = Common.QDVView.ReportOverhead OrElse view = Common.QDVView.ReportPivot OrElse view = Common.QDVView.ReportCallOffContract OrElse view = Common.QDVView.FirstHeader OrElse view = Common.QDVView.NextHeader OrElse view = Common.QDVView.OptionsHeader OrElse view = Common.QDVView.Bottom OrElse view = Common.QDVView.WBSBottom, True, False)

        UI.ContextualTabCashData.Visible = If(view = Common.QDVView.Overhead And (context = Common.Context.NativeSheet Or context = Common.Context.UserSheet Or context = Common.Context.CashDataSheet Or context = Common.Context.ListSheet Or context = Common.Context.SummarySheet), True, False)
        UI.ContextualTabCashData.Visible = If(view = Common.QDVView.Overhead, True, False)

        ' The spreading group needs the Overhead view, a Version of at least 40, and a cash data
        ' sheet context in either of its two variants.
        UI.RibbonGroupSpreading.Visible = If(view = Common.QDVView.Overhead AndAlso Version >= 40 AndAlso (Context = Common.Context.CashDataSheet OrElse Context = Common.Context.CashDataSheetd), True, False)

        ' Only the first newly shown group is selected, in the order Reporting, Database, Planner,
        ' CashData. Its first tab page becomes current and the previous page name is saved. If no
        ' group was newly shown but the remembered group is now hidden, the saved page is restored
        ' and the memory cleared. A group that stays visible across calls does not take the
        ' current page again. Each group is expected to hold at least one tab page.
        If Not showReporting And UI.ReportingContextualTab.Visible Then
            OldTabPageName = UI.MainRibbon.CurrentTabPageName
            UI.MainRibbon.CurrentTabPageName = UI.ReportingContextualTab.TabPages(0).Name
            CurrentContextualTabgroup = UI.ReportingContextualTab
        ElseIf Not showDatabase And UI.ContextualTabDatabase.Visible Then
            OldTabPageName = UI.MainRibbon.CurrentTabPageName
            UI.MainRibbon.CurrentTabPageName = UI.ContextualTabDatabase.TabPages(0).Name
            CurrentContextualTabgroup = UI.ContextualTabDatabase
        ElseIf Not showPlanner And UI.ContextualTabPlanner.Visible Then
            OldTabPageName = UI.MainRibbon.CurrentTabPageName
            UI.MainRibbon.CurrentTabPageName = UI.ContextualTabPlanner.TabPages(0).Name
            CurrentContextualTabgroup = UI.ContextualTabPlanner
        ElseIf Not showCashData And UI.ContextualTabCashData.Visible Then
            OldTabPageName = UI.MainRibbon.CurrentTabPageName
            UI.MainRibbon.CurrentTabPageName = UI.ContextualTabCashData.TabPages(0).Name
            CurrentContextualTabgroup = UI.ContextualTabCashData
        ElseIf CurrentContextualTabgroup IsNot Nothing AndAlso Not CurrentContextualTabgroup.Visible AndAlso (OldTabPageName IsNot Nothing) Then
            UI.MainRibbon.CurrentTabPageName = OldTabPageName
            CurrentContextualTabgroup = Nothing
        End If

        OwnChanging = False

        ' The shortcut flag is True only in the Main module (enum value 0) for the Minutes,
        ' Database or OVH_Minutes views; the Converter module skips the call.
        If CurrentQDVModule <> EQDVModule.Converter Then
            SetCopyPasteShortCuts(CurrentQDVModule = 0 AndAlso (view = Common.QDVView.Minutes OrElse view = Common.QDVView.Database OrElse view = Common.QDVView.OVH_Minutes))
        End If
        ' Passing Nothing empties the undo and redo menus, so with no estimate open they and the
        ' window switch menu are left empty.
        If view = Common.QDVView.NoEstimateOpen Then
            FillRedoMenu(Nothing)
            FillUndoMenu(Nothing)
            ClearSwitchWindowsMenu()
        End If
        Dispatcher.ClientConnection.Log("EnableDisableControlsForWeb line 328")
        ' The lock state starts True. It becomes False only when the range reports a defined,
        ' unlocked state, or when an Overhead or GroupRight view is on a user sheet whose
        ' worksheet has no content protection. A null currentRange leaves it True, so every L rule
        ' in CheckIfEnabled treats the cell as locked.
        Dim locked As Boolean = True
        If Not currentRange Is Nothing Then
            ' SpreadsheetGear reports LockedDefined as False for a range mixing locked and
            ' unlocked cells, so such a range counts as locked unless one of the sheet rules below
            ' applies.
            If currentRange.LockedDefined And Not currentRange.Locked Then
                locked = False
            ElseIf view = Common.QDVView.Overhead AndAlso context = Common.Context.UserSheet AndAlso Not currentRange.Worksheet.ProtectContents Then
                locked = False
            ElseIf view = Common.QDVView.GroupRight AndAlso context = Common.Context.UserSheet AndAlso Not currentRange.Worksheet.ProtectContents Then
                locked = False
            Else
            End If
        Else
        End If
        Dispatcher.ClientConnection.Log("EnableDisableControlsForWeb line 341")

        ' Only visible main tabs are processed here, and they get no spreading value. As a result,
        ' spreading toggles on main tabs read as unchecked.
        For Each tab As QDAPI.Elegant.Ui.RibbonTabPage In UI.MainRibbon.TabPages
            If tab.Visible Then
                EnableHandleTabPage(cellToCheck, view, context, currentSettings, disableControls, tab, locked, context2, profileInfo)
            End If
        Next
        Dispatcher.ClientConnection.Log("EnableDisableControlsForWeb line 350")
        ' Contextual groups are processed when visible or when no estimate is open; in that case
        ' every group and page is processed regardless of visibility. The CashData group is also
        ' processed in the Overhead view even if hidden. Only this path passes the spreading value
        ' on.
        For Each contextualGroup As QDAPI.Elegant.Ui.RibbonContextualTabGroup In UI.MainRibbon.ContextualTabGroups
            If contextualGroup.Visible Or view = Common.QDVView.NoEstimateOpen OrElse (contextualGroup Is UI.ContextualTabCashData AndAlso view = Common.QDVView.Overhead) Then
                For Each tab As QDAPI.Elegant.Ui.RibbonTabPage In contextualGroup.TabPages
                    If tab.Visible OrElse view = Common.QDVView.NoEstimateOpen OrElse (contextualGroup Is UI.ContextualTabCashData AndAlso view = Common.QDVView.Overhead) Then
                        EnableHandleTabPage(cellToCheck, view, context, currentSettings, disableControls, tab, locked, context2, profileInfo, spreading)
                    End If
                Next
            End If
        Next
        Dispatcher.ClientConnection.Log("EnableDisableControlsForWeb line 364")

        Dispatcher.ClientConnection.Log("EnableDisableControlsForWeb line 380")
        ' Derogated tabs are hidden after the walk; this step only hides tabs and does not make
        ' any visible again.
        If MenusDerogationWasSet Then
            For Each tab As QDAPI.Elegant.Ui.RibbonTabPage In UI.MainRibbon.TabPages
                If HiddenMenuTabsByDerogation.Contains(tab.Name) Then tab.Visible = False
            Next
        End If

        ' Returns the dictionary built during this call. Controls skipped for a missing name,
        ' hidden by their rule row, or left early as an active freeze-panes button are absent from
        ' it.
        Return ControlsRibbonFULL
    End Function
    ''' <summary>
    ''' Replaces the undo menu contents; Nothing or an empty list leaves the menu empty.
    ''' </summary>
    Public Sub FillUndoMenu(ByVal UndoButtons As List(Of QDAPI.Elegant.Ui.Button))
        UI.UndoMenu.Items.Clear()
        If UndoButtons IsNot Nothing AndAlso UndoButtons.Count > 0 Then UI.UndoMenu.Items.AddRange(UndoButtons.ToArray)
    End Sub
    ''' <summary>
    ''' Replaces the redo menu contents in the same way; Nothing or an empty list leaves it empty.
    ''' </summary>
    Public Sub FillRedoMenu(ByVal RedoButtons As List(Of QDAPI.Elegant.Ui.Button))
        UI.RedoMenu.Items.Clear()
        If RedoButtons IsNot Nothing AndAlso RedoButtons.Count > 0 Then UI.RedoMenu.Items.AddRange(RedoButtons.ToArray)
    End Sub

    ''' <summary>
    ''' Empties the switch-window menu inside a BeginInit/EndInit pair so the changes are applied as
    ''' one batch. Each item's Tag and Command are cleared before the items are removed.
    ''' </summary>
    Private Sub ClearSwitchWindowsMenu()
        DirectCast(UI.SwitchWindowsMenu, System.ComponentModel.ISupportInitialize).BeginInit()
        For Each item As QDAPI.Elegant.Ui.ToggleButton In UI.SwitchWindowsMenu.Items
            item.Tag = Nothing
            item.Command = Nothing
        Next
        UI.SwitchWindowsMenu.Items.Clear()
        DirectCast(UI.SwitchWindowsMenu, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
    Private Sub SetCopyPasteShortCuts(Minutes As Boolean)
    End Sub

    ''' <summary>
    ''' Edition value read by EnableHandleControl and CheckIfEnabled; changing it affects only later
    ''' passes.
    ''' </summary>
    Public Property Version() As LicenseVersion.QDV7Versions
        Get
            Return _Version
        End Get
        Set(ByVal value As LicenseVersion.QDV7Versions)
            _Version = value
        End Set
    End Property

    ''' <summary>
    ''' Handles the ribbon groups of one tab page, skipping RibbonGroupHidden and any child that is
    ''' not a RibbonGroup. Walking from the last index down keeps the remaining indexes valid if
    ''' handling removes a child. Spreading defaults to empty, which is what main tabs receive.
    ''' </summary>
    Private Sub EnableHandleTabPage(ByVal Cell As SpreadsheetGear.IRange,
                                    ByVal View As Common.QDVView, ByVal Context As Common.Context, ByVal CurrentSettings As Common.CurrentSettings,
                                    ByVal DisableControls As List(Of String), ByVal tab As QDAPI.Elegant.Ui.RibbonTabPage, ByVal locked As Boolean, ByVal Context2 As Common.Context,
                                    ByVal ProfileInfo As List(Of String), Optional ByVal Spreading As String = "")
        Dispatcher.ClientConnection.Log("EnableHandleTabPage line 490 " & tab.Text)
        For i = tab.Controls.Count - 1 To 0 Step -1
            Dim ctrl = tab.Controls(i)
            If TypeOf ctrl Is QDAPI.Elegant.Ui.RibbonGroup AndAlso ctrl IsNot UI.RibbonGroupHidden Then
                Dispatcher.ClientConnection.Log("EnableHandleTabPage line 500 " & ctrl.Text)
                EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo, Spreading)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets one control's command, visibility, enabled state and data, then recurses into its
    ''' children by container type. It finally records the control with AddControl, so children are
    ''' recorded before their container. A control listed in the active table is enabled by rules;
    ''' one that is not listed is simply enabled. Early exits skip both the recursion and the
    ''' recording: a missing name, a Hidden or edition-blocked rule row, and an active freeze-panes
    ''' button outside the Overhead view.
    ''' </summary>
    Private Sub EnableHandleControl(ByVal Cell As SpreadsheetGear.IRange,
                                    ByVal View As Common.QDVView, ByVal Context As Common.Context, ByVal CurrentSettings As Common.CurrentSettings,
                                    ByVal DisableControls As List(Of String), ByVal control As QDAPI.Elegant.Ui.Control, ByVal locked As Boolean, ByVal Context2 As Common.Context,
                                    ByVal ProfileInfo As List(Of String), Optional ByVal Spreading As String = "")
        ' A nameless control is skipped entirely, children included, and does not appear in the
        ' result.
        If control Is Nothing OrElse control.Name Is Nothing Then Exit Sub

        ' A control that has only a CommandName gets its own Command, named after it and starting
        ' with the control's current enabled state. A control with neither a command nor a command
        ' name skips all the command-based rules below.
        If control IsNot Nothing AndAlso control.Command Is Nothing AndAlso control.CommandName <> "" Then
            control.Command = New QDAPI.Elegant.Ui.Command
            control.Command.Name = control.CommandName
            control.Command.Enabled = control.Enabled
        Else
        End If

        ' info comes from the active table and infoMain from the shared module table. When the
        ' name is missing from the module table, infoMain is a default ControlInfo, so its flags
        ' and thresholds hold whatever that type initialises.
        If MyControlInfo.ContainsKey(control.Name) Then
            Dim info As Common.ControlInfo = MyControlInfo.Item(control.Name)
            Dim infoMain As New Common.ControlInfo
            If ControlInfoMain.ContainsKey(control.Name) Then infoMain = ControlInfoMain.Item(control.Name)
            ' HideByDerogation is read from the module table. Its x hides the control only while
            ' MenusDerogationWasSet is True, and such a control never has its visibility restored
            ' from FlatListOfAllMenuControls.
            If infoMain.HideByDerogation IsNot Nothing AndAlso infoMain.HideByDerogation.Contains("x") Then
                If MenusDerogationWasSet Then
                    control.Visible = False
                End If
            Else
                If FlatListOfAllMenuControls.ContainsKey(control.Name) Then control.Visible = FlatListOfAllMenuControls(control.Name)
            End If

            ' An x in Hidden, or a Version below AllowedInEdition, hides and disables the control
            ' and detaches its command. Returning here means its children are not visited and it
            ' is not added to the result. Example: with Version 10 and AllowedInEdition 20 the
            ' control is hidden.
            If infoMain.Hidden IsNot Nothing Then
                If infoMain.Hidden.Contains("x") OrElse Version < infoMain.AllowedInEdition Then
                    control.Visible = False
                    If control.Command IsNot Nothing Then
                        control.Command.Enabled = False
                    End If
                    control.Enabled = False
                    control.Command = Nothing
                    Exit Sub
                End If
            End If

            ' The remaining rules need a command. A listed control without one keeps the Enabled
            ' value it already had, but is still recursed into and recorded.
            If control.Command IsNot Nothing Then
                ' While panes are frozen, this button is relabelled to unfreeze. In every view
                ' except Overhead it is then forced enabled and the method returns, bypassing the
                ' disable lists, the rule table and the recording by AddControl. In Overhead, and
                ' whenever panes are not frozen or there are no settings, it goes through the
                ' normal rules below.
                If control.Name = "ButtonFreezePanes" Then
                    If (CurrentSettings IsNot Nothing AndAlso CurrentSettings.FreezePanes) Then
                        control.Text = Resources2.UnfreezePanes
                        Select Case View
                            Case Common.QDVView.Overhead
                            Case Else
                                control.Command.Enabled = True
                                control.Enabled = True

                                Exit Sub
                        End Select
                    Else
                        control.Text = Resources2.FreezePanes
                    End If

                End If



                ' Precedence runs as follows: the class-wide always-disable list, then the
                ' caller's disableControls, then the standard link command while the standard link
                ' is on, and only otherwise the rule table through CheckIfEnabled. In every
                ' branch, Control.Enabled ends equal to Command.Enabled.
                If AllwaysDisableControls IsNot Nothing AndAlso AllwaysDisableControls.Contains(control.Name) Then
                    control.Command.Enabled = False
                    control.Enabled = False
                ElseIf DisableControls IsNot Nothing AndAlso DisableControls.Contains(control.Name) Then
                    control.Command.Enabled = False
                    control.Enabled = False
                ElseIf control.Command Is ApplicationCommandsWeb.CreateStandardLink AndAlso CurrentSettings IsNot Nothing AndAlso CurrentSettings.StandardLinkOn Then
                    control.Command.Enabled = True
                    control.Enabled = True
                Else
                    control.Command.Enabled = CheckIfEnabled(View, info, infoMain, Context, locked, Context2, CurrentSettings, ProfileInfo)

                    control.Enabled = control.Command.Enabled
                End If

                ' Module-specific adjustments run after the generic decision. In the Main module
                ' they can only disable a command, never enable one.
                If CurrentQDVModule = EQDVModule.Main Then
                    If CurrentSettings IsNot Nothing Then
                        Select Case control.Command.Name
                            ' In-row document commands follow whether a Word document exists:
                            ' create and import need none, while edit, delete and export need one.
                            ' FromBase disables all of them.
                            Case "CreateInRowDocument", "ImportInRowDocument"
                                If CurrentSettings.FromBase OrElse CurrentSettings.WordDocument Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If
                            Case "EditInRowDocument", "DeleteInRowDocument", "ExportInRowDocument"
                                If CurrentSettings.FromBase OrElse Not CurrentSettings.WordDocument Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If

                            ' Each workbook kind can be created only once: an existing in-row, WBS
                            ' or minutes workbook disables its own create command. Edit and delete
                            ' need an in-row or WBS workbook, and FromBase again disables all of
                            ' them.
                            Case "CreateInRowWorkbook"
                                If CurrentSettings.FromBase OrElse CurrentSettings.ExcelDocumentInRow Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If
                            Case "CreateInWBSWorkbook"
                                If CurrentSettings.FromBase OrElse CurrentSettings.ExcelDocumentWBS Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If
                            Case "CreateInMinutesWorkbook"
                                If CurrentSettings.FromBase OrElse CurrentSettings.ExcelDocumentMinutes Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If
                            Case "EditInRowWorkbook", "DeleteInRowWorkbook"
                                If CurrentSettings.FromBase OrElse Not (CurrentSettings.ExcelDocumentWBS Or CurrentSettings.ExcelDocumentInRow) Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If

                            ' ShowFirstRows is turned off while all rows are shown, but only if
                            ' the earlier rules had enabled it.
                            Case "ShowFirstRows"
                                If control.Command.Enabled AndAlso CurrentSettings.ShowAllRows Then
                                    control.Command.Enabled = False
                                    control.Enabled = False
                                End If


                        End Select
                        ' The spreading value reaches AdaptControlData only in the Main module;
                        ' the Converter and Management calls leave it empty.
                        AdaptControlData(View, control, info, Cell, CurrentSettings, Spreading)
                    Else
                        ' Without settings, the only Main-module adjustment is clearing a colour
                        ' picker's colour mask; no command data is written.
                        DisableIfColorpicker(control)
                    End If
                ElseIf CurrentQDVModule = EQDVModule.Converter Then
                    If CurrentSettings IsNot Nothing Then
                        ' In the Converter module, each listed command takes its enabled state
                        ' directly from a settings flag. This overrides the rule-table result and
                        ' the disable lists in either direction. Commands not listed keep their
                        ' earlier result, and with null settings nothing further runs.
                        Select Case control.Command.Name
                            Case "SetHeaderRow"
                                control.Command.Enabled = CurrentSettings.SetHeaderRow
                                control.Enabled = control.Command.Enabled
                            Case "ExcludeRows"
                                control.Command.Enabled = CurrentSettings.ExcludeRows
                                control.Enabled = control.Command.Enabled
                            Case "IncludeRows"
                                control.Command.Enabled = CurrentSettings.IncludeRows
                                control.Enabled = control.Command.Enabled
                            Case "LoadMapping"
                                control.Command.Enabled = CurrentSettings.LoadMapping
                                control.Enabled = control.Command.Enabled
                            Case "SaveMapping", "CopyMapping"
                                control.Command.Enabled = CurrentSettings.SaveMapping
                                control.Enabled = control.Command.Enabled
                            Case "RemoveMapping"
                                control.Command.Enabled = CurrentSettings.ClearMapping
                                control.Enabled = control.Command.Enabled
                            Case "BuildEstimate"
                                control.Command.Enabled = CurrentSettings.Build
                                control.Enabled = control.Command.Enabled
                            Case "CheckEstimateData"
                                control.Command.Enabled = CurrentSettings.Validate
                                control.Enabled = control.Command.Enabled
                            Case "AutoLeveling"
                                control.Command.Enabled = CurrentSettings.AutoLeveling
                                control.Enabled = control.Command.Enabled
                            Case "MatchbothBOQs"
                                control.Command.Enabled = CurrentSettings.MatchBothBOQs
                                control.Enabled = control.Command.Enabled
                            Case "MapColumn", "MapColumnToWBS"
                                control.Command.Enabled = CurrentSettings.MapColumn
                                control.Enabled = control.Command.Enabled
                            Case "SaveCnvSettings", "DropDownBuildIdentify", "DropDownImplement"
                                control.Command.Enabled = CurrentSettings.SaveSettings
                                control.Enabled = control.Command.Enabled

                        End Select
                        AdaptControlData(View, control, info, Cell, CurrentSettings)
                    End If

                ElseIf CurrentQDVModule = EQDVModule.Management Then

                    ' In the Management module only data is adapted, and not at all while
                    ' ManFeature is Zoom, filtering or alignment.
                    If CurrentSettings IsNot Nothing AndAlso CurrentSettings.ManFeature <> "Zoom" AndAlso CurrentSettings.ManFeature <> "filtering" _
                        AndAlso CurrentSettings.ManFeature <> "alignment" Then
                        AdaptControlData(View, control, info, Cell, CurrentSettings)
                    End If

                End If

            End If

        Else
            ' Controls that the active table does not list are enabled unconditionally, together
            ' with their command when they have one.
            If control.Command IsNot Nothing AndAlso control.Command.Name.StartsWith("WindowSelection") Then
                control.Command.Enabled = True
                control.Enabled = True
            ElseIf control.Command IsNot Nothing Then
                control.Command.Enabled = True
                control.Enabled = True
            Else
                control.Enabled = True
            End If
        End If

        ' Children are handled from last to first, and separators are never handled or recorded.
        ' Nested calls pass no spreading value except for the children of a RibbonGroup, so
        ' spreading toggles inside button groups, split buttons, drop-downs, panels and status bar
        ' parts read as unchecked.
        If TypeOf control Is QDAPI.Elegant.Ui.ButtonGroup Then
            Dim group As QDAPI.Elegant.Ui.ButtonGroup = control
            For i = group.Controls.Count - 1 To 0 Step -1
                Dim ctrl = group.Controls(i)
                If Not TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
            Next
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.SplitButton Then
            ' The popup is tidied while it is walked bottom-up. lastSep is the separator most
            ' recently passed with no surviving item found since. Meeting a second separator in
            ' that state marks the lower one for removal, and a separator still pending at the top
            ' is removed, as are items found disposed after handling. Example: S0, A, S1, S2, B
            ' becomes A, S1, B, while a separator at the very bottom is kept. Removal waits until
            ' after the loop so the indexes stay valid.
            Dim menu As QDAPI.Elegant.Ui.PopupMenu = CType(control, QDAPI.Elegant.Ui.SplitButton).Popup
            If menu IsNot Nothing Then
                Dim lastSep As QDAPI.Elegant.Ui.Control = Nothing
                Dim toRemove As New List(Of QDAPI.Elegant.Ui.Control)
                For i = menu.Items.Count - 1 To 0 Step -1
                    Dim ctrl As QDAPI.Elegant.Ui.Control = menu.Items(i)
                    If TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then
                        If lastSep IsNot Nothing Then toRemove.Add(lastSep)
                        lastSep = ctrl
                    Else
                        EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
                        If ctrl.IsDisposed Then
                            toRemove.Add(ctrl)
                        Else
                            lastSep = Nothing
                        End If
                    End If
                Next
                If lastSep IsNot Nothing Then toRemove.Add(lastSep)
                For Each ctrl In toRemove
                    menu.Items.Remove(ctrl)
                Next
            End If
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.DropDown Then
            ' A drop-down's popup gets the same separator tidying as a split button's popup.
            Dim menu As QDAPI.Elegant.Ui.PopupMenu = CType(control, QDAPI.Elegant.Ui.DropDown).Popup
            If menu IsNot Nothing Then
                Dim lastSep As QDAPI.Elegant.Ui.Control = Nothing
                Dim toRemove As New List(Of QDAPI.Elegant.Ui.Control)
                For i = menu.Items.Count - 1 To 0 Step -1
                    Dim ctrl As QDAPI.Elegant.Ui.Control = menu.Items(i)
                    If TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then
                        If lastSep IsNot Nothing Then toRemove.Add(lastSep)
                        lastSep = ctrl
                    Else
                        EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
                        If ctrl.IsDisposed Then
                            toRemove.Add(ctrl)
                        Else
                            lastSep = Nothing
                        End If
                    End If
                Next
                If lastSep IsNot Nothing Then toRemove.Add(lastSep)
                For Each ctrl In toRemove
                    menu.Items.Remove(ctrl)
                Next
            End If
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.BackstageViewPage Then
            ' Backstage pages and panels skip a child named PreviewControl, which is therefore
            ' neither handled nor recorded.
            For i = CType(control, QDAPI.Elegant.Ui.BackstageViewPage).Controls.Count - 1 To 0 Step -1
                Dim ctrl = CType(control, QDAPI.Elegant.Ui.BackstageViewPage).Controls(i)
                If ctrl.name <> "PreviewControl" AndAlso Not TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
            Next
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.RibbonGroup Then
            Dim group As QDAPI.Elegant.Ui.RibbonGroup = control
            ' The dialog launcher has no control of its own. Its rule row is looked up under the
            ' group name plus LauncherButton, so a group named G uses GLauncherButton. Its enabled
            ' state is left unchanged when that row is absent or the launcher is hidden or has no
            ' command name.
            If group.DialogLauncherButtonVisible And group.DialogLauncherButtonCommandName <> "" Then
                If MyControlInfo.ContainsKey(control.Name & "LauncherButton") Then
                    Dim info As Common.ControlInfo = MyControlInfo.Item(control.Name & "LauncherButton")
                    Dim infoMain As New Common.ControlInfo
                    If ControlInfoMain.ContainsKey(control.Name & "LauncherButton") Then infoMain = ControlInfoMain.Item(control.Name & "LauncherButton")
                    group.DialogLauncherButtonEnabled = CheckIfEnabled(View, info, infoMain, Context, locked, Context2, CurrentSettings, ProfileInfo)
                End If
            End If
            ' RibbonGroup children are the only nested controls that receive the spreading value.
            For i = group.Controls.Count - 1 To 0 Step -1
                Dim ctrl = group.Controls(i)
                If Not TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo, Spreading)
            Next
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.Panel Then
            For i = CType(control, QDAPI.Elegant.Ui.Panel).Controls.Count - 1 To 0 Step -1
                Dim ctrl = CType(control, QDAPI.Elegant.Ui.Panel).Controls(i)
                If ctrl.Name <> "PreviewControl" AndAlso Not TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
            Next
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.StatusBarPane Then
            For i = CType(control, QDAPI.Elegant.Ui.StatusBarPane).Controls.Count - 1 To 0 Step -1
                Dim ctrl = CType(control, QDAPI.Elegant.Ui.StatusBarPane).Controls(i)
                If Not TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
            Next
        ElseIf TypeOf control Is QDAPI.Elegant.Ui.StatusBarControlsArea Then
            For i = CType(control, QDAPI.Elegant.Ui.StatusBarControlsArea).Controls.Count - 1 To 0 Step -1
                Dim ctrl = CType(control, QDAPI.Elegant.Ui.StatusBarControlsArea).Controls(i)
                If Not TypeOf ctrl Is QDAPI.Elegant.Ui.Separator Then EnableHandleControl(Cell, View, Context, CurrentSettings, DisableControls, ctrl, locked, Context2, ProfileInfo)
            Next
        End If
        ' Recording happens after the children have been handled, so a container is added after
        ' all of its recorded descendants.
        AddControl(control)

    End Sub
    ' ADDED FOR TEST
    Public Sub AddControl(ByVal ctrl As QDAPI.Elegant.Ui.Control)
        ' Each control is stored as a new control object constructed from the live one: toggle
        ' buttons, combo boxes and colour pickers in DataCtrlAdvanced, and everything else in
        ' DataCtrlSimple. A name already present makes Dictionary.Add throw ArgumentException,
        ' which is caught, so the first control recorded under a name stays. Any other exception
        ' during construction likewise leaves the control unrecorded.
        Try

            If TypeOf ctrl Is QDAPI.Elegant.Ui.ToggleButton Then
                ControlsRibbonFULL.Add(ctrl.Name, New DataCtrlAdvanced With {.Control = New QDAPI.Elegant.Ui.ToggleButton(CType(ctrl, QDAPI.Elegant.Ui.ToggleButton))})
            ElseIf TypeOf ctrl Is QDAPI.Elegant.Ui.ComboBox Then
                ControlsRibbonFULL.Add(ctrl.Name, New DataCtrlAdvanced With {.Control = New QDAPI.Elegant.Ui.ComboBox(CType(ctrl, QDAPI.Elegant.Ui.ComboBox))})
            ElseIf TypeOf ctrl Is QDAPI.Elegant.Ui.DropDownColorPicker Then
                ControlsRibbonFULL.Add(ctrl.Name, New DataCtrlAdvanced With {.Control = New QDAPI.Elegant.Ui.DropDownColorPicker(CType(ctrl, QDAPI.Elegant.Ui.DropDownColorPicker))})
            Else
                ControlsRibbonFULL.Add(ctrl.Name, New DataCtrlSimple With {.Control = New QDAPI.Elegant.Ui.Control(ctrl)})
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes the display state into Command.Data: a Boolean for toggle buttons, a CheckState2 for
    ''' check boxes, the font name or size, and the selected colour for colour pickers. The three
    ''' callers in EnableHandleControl call it only with non-null settings and a control that has a
    ''' command.
    ''' </summary>
    Private Sub AdaptControlData(ByVal View As Common.QDVView, ByVal control As QDAPI.Elegant.Ui.Control, ByVal info As Common.ControlInfo, ByVal CellToCheck As SpreadsheetGear.IRange, ByVal settings As Common.CurrentSettings, Optional ByVal Spreading As String = "")
        If TypeOf control Is QDAPI.Elegant.Ui.ToggleButton Then
            ' Toggles are reset to False first, so a disabled toggle, or one without a matching
            ' case, shows unchecked.
            control.Command.Data = False
            ' Cell-based toggles need both an enabled control and a cell. The alignment toggles
            ' compare the cell's HorizontalAlignment, so a General-aligned cell leaves all four
            ' unchecked.
            If control.Enabled AndAlso CellToCheck IsNot Nothing Then
                Select Case control.CommandName
                    Case "AlignCenter"
                        control.Command.Data = (CellToCheck.HorizontalAlignment = SpreadsheetGear.HAlign.Center)
                    Case "AlignJustify"
                        control.Command.Data = (CellToCheck.HorizontalAlignment = SpreadsheetGear.HAlign.Justify)
                    Case "AlignLeft"
                        control.Command.Data = (CellToCheck.HorizontalAlignment = SpreadsheetGear.HAlign.Left)
                    Case "AlignRight"
                        control.Command.Data = (CellToCheck.HorizontalAlignment = SpreadsheetGear.HAlign.Right)
                    Case "Bold"
                        control.Command.Data = CellToCheck.Font.Bold
                    Case "Italic"
                        control.Command.Data = CellToCheck.Font.Italic
                    Case "StrikeThrough"
                        control.Command.Data = CellToCheck.Font.Strikethrough
                    Case "Underline"
                        ' Only single underline counts, so a double-underlined cell leaves this
                        ' toggle unchecked.
                        control.Command.Data = (CellToCheck.Font.Underline = SpreadsheetGear.UnderlineStyle.Single)
                    Case "LockUnlockCells"
                        control.Command.Data = CellToCheck.Locked

                    ' The spreading toggles act as one choice: with Spreading MANUAL only Manual
                    ' is checked, with AIDED only ManualAided, and an empty value checks none.
                    Case "Manual"
                        control.Command.Data = (Spreading = "MANUAL")
                    Case "ManualAided"
                        control.Command.Data = (Spreading = "AIDED")
                    Case "PropagateFormula"
                        control.Command.Data = (Spreading = "FORMULA")
                    Case "AutomaticWithCurve"
                        control.Command.Data = (Spreading = "AUTOMATIC")

                End Select
            End If

            ' Settings-based toggles are set only for enabled controls; a disabled one keeps the
            ' False written above.
            If control.Enabled Then
                Select Case control.CommandName
                    Case "Gridlines"
                        control.Command.Data = settings.Gridlines
                    Case "GroupDetails"
                        control.Command.Data = settings.GroupDetails
                    Case "NullQuantityRows"
                        control.Command.Data = settings.NullQuantityRows
                    Case "OverheadRows"
                        control.Command.Data = settings.OverheadRows
                    Case "SetDetails"
                        control.Command.Data = settings.SetDetails
                    Case "ShowAllRows"
                        control.Command.Data = settings.ShowAllRows
                    Case "ShowFirstRows"
                        control.Command.Data = settings.ShowFirstRow
                    Case "ShowTotalRows"
                        control.Command.Data = settings.ShowTotalRow
                    Case "ReportGlobalTotalRows"
                        control.Command.Data = settings.ReportGlobalTotalRows
                    Case "ReportShowTotalsInBranch"
                        control.Command.Data = settings.ReportShowTotalsInBranch
                    Case "EditMode"
                        control.Command.Data = settings.EditMode
                    Case "SetZoomToGranularity"
                        control.Command.Data = settings.ZoomToGranularity
                    ' SetZoomToGranularity and SetZoomToMinute are complementary, as are
                    ' ReportLockReport and ReportUnlockReport below. When both members of a pair
                    ' are enabled, exactly one of them shows checked.
                    Case "SetZoomToMinute"
                        control.Command.Data = (Not settings.ZoomToGranularity)
                    Case "ShowSharingColumns"
                        control.Command.Data = settings.ShowSharing
                    Case "Test"
                        control.Command.Data = True

                    ' Each report section toggle is checked when the current view is that section,
                    ' so at most one of these five is checked at a time.
                    Case "ReportHeader"
                        control.Command.Data = (View = Common.QDVView.FirstHeader)
                    Case "ReportPageHeader"
                        control.Command.Data = (View = Common.QDVView.NextHeader)
                    Case "ReportOptionPage"
                        control.Command.Data = (View = Common.QDVView.OptionsHeader)
                    Case "ReportFooter"
                        control.Command.Data = (View = Common.QDVView.Bottom)
                    Case "ReportWBSBottom"
                        control.Command.Data = (View = Common.QDVView.WBSBottom)


                    Case "ReportDetailedRows"
                        control.Command.Data = settings.ReportDetailedRows
                    Case "ReportDatabaseOfEstimate"
                        control.Command.Data = settings.ReportDatabaseOfEstimate
                    Case "ReportOverheadCostsMinute"
                        control.Command.Data = settings.ReportOverheadCostsMinute
                    Case "ReportPricesOnDetailedRows"
                        control.Command.Data = settings.ReportPricesOnDetailedRows
                    Case "ReportDetailsOfOptions"
                        control.Command.Data = settings.ReportDetailsOfOptions
                    Case "ReportGroupsContents"
                        control.Command.Data = settings.ReportGroupsContents
                    Case "ReportExpandAllSets"
                        control.Command.Data = settings.ReportExpandAllSets
                    Case "ReportHideGroupDetailPrices"
                        control.Command.Data = settings.ReportHideGroupDetailPrices
                    Case "ReportContractingFactors"
                        control.Command.Data = settings.ReportContractingFactors
                    Case "ReportValueAddedTaxRows"
                        control.Command.Data = settings.ReportTotalIncludingVAT
                    Case "ReportGrandTotalRow"
                        control.Command.Data = settings.ReportTotalExcludingVAT
                    Case "ReportCoreEstimate"
                        control.Command.Data = settings.ReportCoreEstimate
                    Case "ReportBottomAreaOfWBS"
                        control.Command.Data = settings.ReportBottomAreaOfWBS
                    Case "ReportOptionalArea"
                        control.Command.Data = settings.ReportOptionalArea
                    Case "ReportCurrenciesOnTotals"
                        control.Command.Data = settings.ReportCurrenciesOnTotals
                    Case "ReportPricesPerUnit"
                        control.Command.Data = settings.ReportPricesPerUnit
                    Case "ReportReferencesInColumnItem"
                        control.Command.Data = settings.ReportReferencesInColumnItem
                    Case "ReportNonSignificantZerosInReferences"
                        control.Command.Data = settings.ReportNonSignificantZerosInReferences
                    Case "ReportGridLines"
                        control.Command.Data = settings.ReportGridLines
                    Case "ReportColorMakers"
                        control.Command.Data = settings.ReportColorMakers
                    Case "ReportColorGroups"
                        control.Command.Data = settings.ReportColorGroups
                    Case "ReportColorBase"
                        control.Command.Data = settings.ReportColorBase
                    Case "ReportShowAllRows"
                        control.Command.Data = settings.ReportShowAllRows
                    Case "ReportNoHeadersInExport"
                        control.Command.Data = settings.ReportNoHeadersInExport
                    Case "ReportSubTotalsTitleColor"
                        control.Command.Data = settings.ReportSubTotalsTitleColor
                    Case "ReportDescriptionsOnSubTotals"
                        control.Command.Data = settings.ReportDescriptionsOnSubTotals
                    Case "ReportItemsOnSubTotals"
                        control.Command.Data = settings.ReportItemsOnSubTotals
                    Case "ReportIgnoreBOQStructure"
                        control.Command.Data = settings.ReportIgnoreBOQStructure
                    Case "ReportAccurateSellingPrices"
                        control.Command.Data = settings.ReportAccurateSellingPrices
                    Case "ReportLockReport"
                        control.Command.Data = settings.ReportLocked
                    Case "ReportUnlockReport"
                        control.Command.Data = (Not settings.ReportLocked)
                    Case "ReportSortAndGroupRows"
                        control.Command.Data = settings.ReportSortAndGroupRows
                    Case "ReportCoCWithDatabase"
                        control.Command.Data = settings.ReportCoCWithDatabase
                    Case "ReportCoCWithTable"
                        control.Command.Data = settings.ReportCoCWithTable
                    Case "ReportPageBreakBeforeOptions"
                        control.Command.Data = settings.ReportPageBreakBeforeOptions

                    Case "CreateStandardLink"
                        control.Command.Data = settings.StandardLinkOn
                    Case "AssignParent"
                        control.Command.Data = settings.AssignParentLinkOn
                    Case "Headers"
                        control.Command.Data = settings.ShowHeader
                    Case "FormulaBar"
                        control.Command.Data = settings.ShowFormulaBar
                    Case "ShowVAT"
                        control.Command.Data = settings.VatEnabled
                    Case "HatInNomenclatures"
                        control.Command.Data = settings.IncludeHat
                    Case "ShowBottomView"
                        control.Command.Data = settings.ShowBottomView
                    Case "ShowColorMarks"
                        control.Command.Data = settings.ShowColorMarks
                    Case "ShowDescription"
                        control.Command.Data = settings.ShowDescription


                    ' The lock toggle's caption flips with the parent lock state: when locked it
                    ' shows the unlock text, otherwise the lock text.
                    Case "UnLockFile"
                        control.Command.Data = settings.FileLockedForParent
                        If settings.FileLockedForParent Then
                            control.Text = Resources2.UnlockFileForParent
                        Else
                            control.Text = Resources2.LockFileForParent
                        End If
                    Case "Encrypt"
                        control.Command.Data = settings.Encrypted

                End Select
            End If

        ElseIf TypeOf control Is QDAPI.Elegant.Ui.CheckBox Then
            ' Check boxes start Unchecked and, unlike toggles, are set regardless of their enabled
            ' state.
            control.Command.Data = CheckState2.Unchecked
            Select Case control.CommandName
                Case "SetResetOption"
                    control.Command.Data = If(settings.SetResetOption, CheckState2.Checked, CheckState2.Unchecked)
                Case "SetUnitTotal"
                    control.Command.Data = If(settings.SetUnitTotal, CheckState2.Checked, CheckState2.Unchecked)
                Case "SetResetForced"
                    control.Command.Data = If(settings.SetResetForced, CheckState2.Checked, CheckState2.Unchecked)
                Case "ShowNullQuantityRows"
                    control.Command.Data = If(settings.NullQuantityRows, CheckState2.Checked, CheckState2.Unchecked)
                Case "ShowOverheadRows"
                    control.Command.Data = If(settings.OverheadRows, CheckState2.Checked, CheckState2.Unchecked)
                Case "FreezePanes"
                    control.Command.Data = If(settings.FreezePanes, CheckState2.Checked, CheckState2.Unchecked)
            End Select
        End If

        ' The font name and size are written only when settings carry a value, so an empty name or
        ' a size of 0 leaves the previous Data in place.
        If Not settings Is Nothing Then
            Select Case control.CommandName
                Case "FontFamily"
                    If settings.FontName <> "" Then control.Command.Data = settings.FontName
                Case "FontSize"
                    If settings.FontSize <> 0 Then control.Command.Data = settings.FontSize
                Case "NomenclaturesGroupBy", "NomenclaturesFilter"

            End Select


            ' An enabled colour picker gets its default small image as the colour mask, and the
            ' two named pickers take their colour from settings. A disabled picker loses the mask.
            If TypeOf control Is QDAPI.Elegant.Ui.DropDownColorPicker Then
                Dim dd As QDAPI.Elegant.Ui.DropDownColorPicker
                dd = control
                If control.Enabled Then
                    dd.SmallImageColorMask = dd.DefaultSmallImage
                    Select Case control.Name
                        Case "DropDownPaintBackGround"
                            dd.SelectedColor = settings.BackColor
                        Case "DropDownFontColor"
                            dd.SelectedColor = settings.ForeColor
                    End Select
                Else
                    dd.SmallImageColorMask = Nothing
                End If
            End If

        End If


    End Sub
    ''' <summary>
    ''' Clears the colour mask of a colour picker and leaves every other control type untouched.
    ''' </summary>
    Private Sub DisableIfColorpicker(ByVal control As QDAPI.Elegant.Ui.Control)
        If TypeOf control Is QDAPI.Elegant.Ui.DropDownColorPicker Then
            Dim dd As QDAPI.Elegant.Ui.DropDownColorPicker
            dd = control
            dd.SmallImageColorMask = Nothing
        End If
    End Sub

    Public Sub ToggleButtonTreeFieldIdentification(ByVal treeFieldIdentification As QDVDatabase.IndexFields)

    End Sub
    ''' <summary>
    ''' Decides enablement from the flag string that the rule row holds for the current view. An x
    ''' enables outright; otherwise each letter names one context value, tested in order, and the
    ''' first match decides. Most views then apply an L lock rule, a profile check and an edition
    ''' check. The profile check disables the control when ProfileInfo contains the row's profile
    ''' key. The edition check disables it when Version is below the row's edition threshold. Views
    ''' without a case return False.
    ''' </summary>
    Private Function CheckIfEnabled(ByVal View As Common.QDVView, ByVal info As Common.ControlInfo, ByVal infoMain As Common.ControlInfo,
                                    ByVal context As Common.Context, ByVal locked As Boolean, ByVal Context2 As Common.Context,
                                    ByVal CurrentSettings As Common.CurrentSettings, ByVal ProfileInfo As List(Of String)) As Boolean
        Dim enabled As Boolean

        ' An x, or an L while the cell is unlocked, enables the control at once. Otherwise
        ' Context2 must match a letter, and f, tested last, decides alone. Example: flags BL with
        ' Context2 Branch and a locked cell give True through B, while the same flags on an
        ' unlocked cell give True through L.
        Select Case View
            Case Common.QDVView.BoQCondensed
                If Not info.BoQCondensed.Contains("x") AndAlso Not (info.BoQCondensed.Contains("L") And Not locked) Then
                    If info.BoQCondensed.Contains("B") AndAlso Context2 = Common.Context.Branch Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("b") AndAlso Context2 = Common.Context.BranchShared Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("p") AndAlso Context2 = Common.Context.BranchPropagated Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("M") AndAlso Context2 = Common.Context.Minute Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("m") AndAlso Context2 = Common.Context.MinuteSharedm Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("s") AndAlso Context2 = Common.Context.MinuteShareds Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("a") AndAlso Context2 = Common.Context.MinuteShareda Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("T") AndAlso Context2 = Common.Context.Total Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("t") AndAlso Context2 = Common.Context.TotalShared Then
                        enabled = True
                    ElseIf info.BoQCondensed.Contains("f") Then
                        enabled = (Context2 = Common.Context.MinuteSharedf)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                ' The profile and edition gates apply only to a True result: a profile key listed
                ' in ProfileInfo, or a Version below EditionWBS, turns it off. A null ProfileInfo
                ' or an empty key skips the profile test.
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileWBS <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileWBS) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionWBS Then enabled = False
            ' This view is decided in two stages. First the column context must match a letter,
            ' uppercase for the plain contexts and lowercase for their d variants, with x enabling
            ' outright. The letters a and f are read in both stages against different contexts.
            Case Common.QDVView.BoQExpanded
                If Not info.BoQExpanded.Contains("x") Then
                    If info.BoQExpanded.Contains("A") AndAlso context = Common.Context.FreeArea Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("Z") AndAlso context = Common.Context.PricedCell Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("D") AndAlso context = Common.Context.DescriptionColumn Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("C") AndAlso context = Common.Context.CondensedRefColumn Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("U") AndAlso context = Common.Context.UserColumns Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("O") AndAlso context = Common.Context.OtherColumn Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("F") AndAlso context = Common.Context.FieldColumn Then
                        enabled = True

                    ElseIf info.BoQExpanded.Contains("a") AndAlso context = Common.Context.FreeAread Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("z") AndAlso context = Common.Context.PricedCelld Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("d") AndAlso context = Common.Context.DescriptionColumnd Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("c") AndAlso context = Common.Context.CondensedRefColumnd Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("u") AndAlso context = Common.Context.UserColumnsd Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("o") AndAlso context = Common.Context.OtherColumnd Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("f") Then
                        enabled = (context = Common.Context.FieldColumnd)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If


                ' A True first stage is kept only if the flags have no L, the cell is unlocked or
                ' the context is FreeArea. In every other case, including a False first stage,
                ' Context2 decides alone. Example: flags DLM with DescriptionColumn, a locked cell
                ' and Context2 Minute give True through M. With Context2 Total they give False.
                If enabled And (Not info.BoQExpanded.Contains("L") OrElse Not locked OrElse context = Common.Context.FreeArea) Then
                Else
                    If info.BoQExpanded.Contains("H") AndAlso Context2 = Common.Context.Header Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("B") AndAlso Context2 = Common.Context.Branch Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("b") AndAlso Context2 = Common.Context.BranchShared Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("p") AndAlso Context2 = Common.Context.BranchPropagated Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("M") AndAlso Context2 = Common.Context.Minute Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("m") AndAlso Context2 = Common.Context.MinuteSharedm Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("s") AndAlso Context2 = Common.Context.MinuteShareds Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("a") AndAlso Context2 = Common.Context.MinuteShareda Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("T") AndAlso Context2 = Common.Context.Total Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("t") AndAlso Context2 = Common.Context.TotalShared Then
                        enabled = True
                    ElseIf info.BoQExpanded.Contains("f") Then
                        enabled = (Context2 = Common.Context.MinuteSharedf)
                    Else
                        enabled = False
                    End If
                End If
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileWBS <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileWBS) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionWBS Then enabled = False
            ' Report views read infoMain, so they follow the shared module table even when a user
            ' table is active. Here L only disables: a True result survives only when the flags
            ' have no L or the cell is unlocked. The profile and edition checks use ProfileReport
            ' and EditionReport.
            Case Common.QDVView.ReportWBS
                If Not infoMain.ReportWBS.Contains("x") Then
                    If infoMain.ReportWBS.Contains("A") AndAlso context = Common.Context.FreeArea Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("D") AndAlso context = Common.Context.DescriptionColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("C") AndAlso context = Common.Context.CondensedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("U") AndAlso context = Common.Context.UserColumns Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("E") AndAlso context = Common.Context.ExpandedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("O") AndAlso context = Common.Context.OtherColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("T") AndAlso context = Common.Context.Total Then
                        enabled = True
                    ElseIf infoMain.ReportWBS.Contains("F") Then
                        enabled = (context = Common.Context.FieldColumn)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not infoMain.ReportWBS.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' Same letters and rules as ReportWBS, read from the ReportCallOffContract flags.
            Case Common.QDVView.ReportCallOffContract
                If Not infoMain.ReportCallOffContract.Contains("x") Then
                    If infoMain.ReportCallOffContract.Contains("A") AndAlso context = Common.Context.FreeArea Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("D") AndAlso context = Common.Context.DescriptionColumn Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("C") AndAlso context = Common.Context.CondensedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("U") AndAlso context = Common.Context.UserColumns Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("E") AndAlso context = Common.Context.ExpandedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("O") AndAlso context = Common.Context.OtherColumn Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("T") AndAlso context = Common.Context.Total Then
                        enabled = True
                    ElseIf infoMain.ReportCallOffContract.Contains("F") Then
                        enabled = (context = Common.Context.FieldColumn)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not infoMain.ReportCallOffContract.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' Same letters and rules as ReportWBS, read from the ReportWBSDetail flags.
            Case Common.QDVView.ReportWBSDetail
                If Not infoMain.ReportWBSDetail.Contains("x") Then
                    If infoMain.ReportWBSDetail.Contains("A") AndAlso context = Common.Context.FreeArea Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("D") AndAlso context = Common.Context.DescriptionColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("C") AndAlso context = Common.Context.CondensedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("U") AndAlso context = Common.Context.UserColumns Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("E") AndAlso context = Common.Context.ExpandedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("O") AndAlso context = Common.Context.OtherColumn Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("T") AndAlso context = Common.Context.Total Then
                        enabled = True
                    ElseIf infoMain.ReportWBSDetail.Contains("F") Then
                        enabled = (context = Common.Context.FieldColumn)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not infoMain.ReportWBSDetail.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' The minutes report has no E letter, so the expanded reference column enables nothing
            ' here unless x is set.
            Case Common.QDVView.ReportMinutes
                If Not infoMain.ReportMinutes.Contains("x") Then
                    If infoMain.ReportMinutes.Contains("A") AndAlso context = Common.Context.FreeArea Then
                        enabled = True
                    ElseIf infoMain.ReportMinutes.Contains("D") AndAlso context = Common.Context.DescriptionColumn Then
                        enabled = True
                    ElseIf infoMain.ReportMinutes.Contains("C") AndAlso context = Common.Context.CondensedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportMinutes.Contains("U") AndAlso context = Common.Context.UserColumns Then
                        enabled = True
                    ElseIf infoMain.ReportMinutes.Contains("O") AndAlso context = Common.Context.OtherColumn Then
                        enabled = True
                    ElseIf infoMain.ReportMinutes.Contains("T") AndAlso context = Common.Context.Total Then
                        enabled = True
                    ElseIf infoMain.ReportMinutes.Contains("F") Then
                        enabled = (context = Common.Context.FieldColumn)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not infoMain.ReportMinutes.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' Nomenclature report flags recognise only A, D, C, U and F before the shared lock,
            ' profile and edition checks.
            Case Common.QDVView.ReportNomen
                If Not infoMain.ReportNomen.Contains("x") Then
                    If infoMain.ReportNomen.Contains("A") AndAlso context = Common.Context.FreeArea Then
                        enabled = True
                    ElseIf infoMain.ReportNomen.Contains("D") AndAlso context = Common.Context.DescriptionColumn Then
                        enabled = True
                    ElseIf infoMain.ReportNomen.Contains("C") AndAlso context = Common.Context.CondensedRefColumn Then
                        enabled = True
                    ElseIf infoMain.ReportNomen.Contains("U") AndAlso context = Common.Context.UserColumns Then
                        enabled = True
                    ElseIf infoMain.ReportNomen.Contains("F") Then
                        enabled = (context = Common.Context.FieldColumn)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not infoMain.ReportNomen.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' Overhead report flags test sheet contexts instead: U and N for user and native
            ' sheets, u and n for their d variants.
            Case Common.QDVView.ReportOverhead
                If Not infoMain.ReportOverhead.Contains("x") Then
                    If infoMain.ReportOverhead.Contains("U") AndAlso context = Common.Context.UserSheet Then
                        enabled = True
                    ElseIf infoMain.ReportOverhead.Contains("N") AndAlso context = Common.Context.NativeSheet Then
                        enabled = True
                    ElseIf infoMain.ReportOverhead.Contains("u") AndAlso context = Common.Context.UserSheetd Then
                        enabled = True
                    ElseIf infoMain.ReportOverhead.Contains("n") Then
                        enabled = (context = Common.Context.NativeSheetd)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not infoMain.ReportOverhead.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' Pivot report controls are enabled only by x, and then pass the report profile and
            ' edition checks.
            Case Common.QDVView.ReportPivot
                enabled = infoMain.ReportPivot.Contains("x")
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileReport <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileReport) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionReport Then enabled = False
            ' Database, OVH_Minutes and Minutes share one letter set over sheet, column, row and
            ' cell contexts, where lowercase letters match the OtherUser or d variants. N, tested
            ' last, enables whenever the cell is unlocked, whatever the context. Example: flags RN
            ' on a HeaderRow context give True only for an unlocked cell. L then disables on a
            ' locked cell, and the minutes profile and edition apply.
            Case Common.QDVView.Database
                If Not info.Database.Contains("x") Then
                    If info.Database.Contains("S") AndAlso context = Common.Context.Sheet Then
                        enabled = True
                    ElseIf info.Database.Contains("O") AndAlso context = Common.Context.Column Then
                        enabled = True
                    ElseIf info.Database.Contains("o") AndAlso context = Common.Context.Columnd Then
                        enabled = True
                    ElseIf info.Database.Contains("H") AndAlso context = Common.Context.HeaderRow Then
                        enabled = True
                    ElseIf info.Database.Contains("h") AndAlso context = Common.Context.HeaderRowOtherUser Then
                        enabled = True
                    ElseIf info.Database.Contains("T") AndAlso context = Common.Context.TotalRow Then
                        enabled = True
                    ElseIf info.Database.Contains("t") AndAlso context = Common.Context.TotalRowOtherUser Then
                        enabled = True
                    ElseIf info.Database.Contains("E") AndAlso context = Common.Context.EndOfSheetRow Then
                        enabled = True
                    ElseIf info.Database.Contains("R") AndAlso context = Common.Context.Row Then
                        enabled = True
                    ElseIf info.Database.Contains("r") AndAlso context = Common.Context.RowOtherUser Then
                        enabled = True
                    ElseIf info.Database.Contains("C") AndAlso context = Common.Context.Cell Then
                        enabled = True
                    ElseIf info.Database.Contains("c") AndAlso context = Common.Context.CellOtherUser Then
                        enabled = True
                    ElseIf info.Database.Contains("D") AndAlso context = Common.Context.CellsForCopyDown Then
                        enabled = True
                    ElseIf info.Database.Contains("d") AndAlso context = Common.Context.CellsForCopyDownOtherUser Then
                        enabled = True
                    ElseIf info.Database.Contains("N") Then
                        enabled = Not locked
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not info.Database.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileMinutes <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileMinutes) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionMinutes Then enabled = False
            ' Same letters and rules as Database, read from the OVH_Minutes flags.
            Case Common.QDVView.OVH_Minutes
                If Not info.OVH_Minutes.Contains("x") Then
                    If info.OVH_Minutes.Contains("S") AndAlso context = Common.Context.Sheet Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("O") AndAlso context = Common.Context.Column Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("o") AndAlso context = Common.Context.Columnd Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("H") AndAlso context = Common.Context.HeaderRow Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("h") AndAlso context = Common.Context.HeaderRowOtherUser Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("T") AndAlso context = Common.Context.TotalRow Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("t") AndAlso context = Common.Context.TotalRowOtherUser Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("E") AndAlso context = Common.Context.EndOfSheetRow Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("R") AndAlso context = Common.Context.Row Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("r") AndAlso context = Common.Context.RowOtherUser Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("C") AndAlso context = Common.Context.Cell Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("c") AndAlso context = Common.Context.CellOtherUser Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("D") AndAlso context = Common.Context.CellsForCopyDown Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("d") AndAlso context = Common.Context.CellsForCopyDownOtherUser Then
                        enabled = True
                    ElseIf info.OVH_Minutes.Contains("N") Then
                        enabled = Not locked
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not info.OVH_Minutes.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileMinutes <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileMinutes) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionMinutes Then enabled = False
            ' Same letters and rules as Database, read from the Minutes flags.
            Case Common.QDVView.Minutes
                If Not info.Minutes.Contains("x") Then
                    If info.Minutes.Contains("S") AndAlso context = Common.Context.Sheet Then
                        enabled = True
                    ElseIf info.Minutes.Contains("O") AndAlso context = Common.Context.Column Then
                        enabled = True
                    ElseIf info.Minutes.Contains("o") AndAlso context = Common.Context.Columnd Then
                        enabled = True
                    ElseIf info.Minutes.Contains("H") AndAlso context = Common.Context.HeaderRow Then
                        enabled = True
                    ElseIf info.Minutes.Contains("h") AndAlso context = Common.Context.HeaderRowOtherUser Then
                        enabled = True
                    ElseIf info.Minutes.Contains("T") AndAlso context = Common.Context.TotalRow Then
                        enabled = True
                    ElseIf info.Minutes.Contains("t") AndAlso context = Common.Context.TotalRowOtherUser Then
                        enabled = True
                    ElseIf info.Minutes.Contains("E") AndAlso context = Common.Context.EndOfSheetRow Then
                        enabled = True
                    ElseIf info.Minutes.Contains("R") AndAlso context = Common.Context.Row Then
                        enabled = True
                    ElseIf info.Minutes.Contains("r") AndAlso context = Common.Context.RowOtherUser Then
                        enabled = True
                    ElseIf info.Minutes.Contains("C") AndAlso context = Common.Context.Cell Then
                        enabled = True
                    ElseIf info.Minutes.Contains("c") AndAlso context = Common.Context.CellOtherUser Then
                        enabled = True
                    ElseIf info.Minutes.Contains("D") AndAlso context = Common.Context.CellsForCopyDown Then
                        enabled = True
                    ElseIf info.Minutes.Contains("d") AndAlso context = Common.Context.CellsForCopyDownOtherUser Then
                        enabled = True
                    ElseIf info.Minutes.Contains("N") Then
                        enabled = Not locked
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                enabled = enabled AndAlso (Not info.Minutes.Contains("L") OrElse Not locked)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileMinutes <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileMinutes) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionMinutes Then enabled = False
            ' Nomenclatures, PlannerM and BoQ2 use a shorter letter set without any lock handling,
            ' and D, tested last, decides alone through CellsForCopyDown. All three use the
            ' nomenclature profile key and edition.
            Case Common.QDVView.Nomenclatures
                If Not info.Nomenclatures.Contains("x") Then
                    If info.Nomenclatures.Contains("S") AndAlso context = Common.Context.Sheet Then
                        enabled = True
                    ElseIf info.Nomenclatures.Contains("O") AndAlso context = Common.Context.Column Then
                        enabled = True
                    ElseIf info.Nomenclatures.Contains("o") AndAlso context = Common.Context.Columnd Then
                        enabled = True
                    ElseIf info.Nomenclatures.Contains("H") AndAlso context = Common.Context.HeaderRow Then
                        enabled = True
                    ElseIf info.Nomenclatures.Contains("R") AndAlso context = Common.Context.Row Then
                        enabled = True
                    ElseIf info.Nomenclatures.Contains("C") AndAlso context = Common.Context.Cell Then
                        enabled = True
                    ElseIf info.Nomenclatures.Contains("D") Then
                        enabled = (context = Common.Context.CellsForCopyDown)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileNomen <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileNomen) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionNomen Then enabled = False

            ' Same letter set as Nomenclatures, read from the PlannerM flags.
            Case Common.QDVView.PlannerM
                If Not info.PlannerM.Contains("x") Then
                    If info.PlannerM.Contains("S") AndAlso context = Common.Context.Sheet Then
                        enabled = True
                    ElseIf info.PlannerM.Contains("O") AndAlso context = Common.Context.Column Then
                        enabled = True
                    ElseIf info.PlannerM.Contains("o") AndAlso context = Common.Context.Columnd Then
                        enabled = True
                    ElseIf info.PlannerM.Contains("H") AndAlso context = Common.Context.HeaderRow Then
                        enabled = True
                    ElseIf info.PlannerM.Contains("R") AndAlso context = Common.Context.Row Then
                        enabled = True
                    ElseIf info.PlannerM.Contains("C") AndAlso context = Common.Context.Cell Then
                        enabled = True
                    ElseIf info.PlannerM.Contains("D") Then
                        enabled = (context = Common.Context.CellsForCopyDown)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileNomen <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileNomen) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionNomen Then enabled = False

            ' Overhead flags test sheet contexts, with the L rule folded into most letters. N, n,
            ' U, u, S, s, D, d, C, c and W need an unlocked cell when L is present, while M, m, B
            ' and b ignore the lock. N also accepts a list sheet, and M covers six plain sheet
            ' kinds while m covers their d variants. Example: flags UL on a locked user sheet give
            ' False.
            Case Common.QDVView.Overhead
                If Not info.Overhead.Contains("x") Then
                    If info.Overhead.Contains("N") AndAlso ((context = Common.Context.NativeSheet) Or (context = Common.Context.ListSheet)) AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("n") AndAlso ((context = Common.Context.NativeSheetd) Or (context = Common.Context.ListSheetd)) AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("M") AndAlso ((context = Common.Context.NativeSheet) Or (context = Common.Context.ListSheet) Or (context = Common.Context.SummarySheet) _
                                                                            Or (context = Common.Context.CustomColumnSheet) Or (context = Common.Context.CashDataSheet) Or (context = Common.Context.WBSSheet)) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("m") AndAlso ((context = Common.Context.NativeSheetd) Or (context = Common.Context.ListSheetd) Or (context = Common.Context.SummarySheetd) _
                                                                            Or (context = Common.Context.CustomColumnSheetd) Or (context = Common.Context.CashDataSheetd) Or (context = Common.Context.WBSSheetd)) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("B") AndAlso context = Common.Context.ListSheet Then
                        enabled = True
                    ElseIf info.Overhead.Contains("b") AndAlso context = Common.Context.ListSheetd Then
                        enabled = True
                    ElseIf info.Overhead.Contains("U") AndAlso context = Common.Context.UserSheet AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("u") AndAlso context = Common.Context.UserSheetd AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("S") AndAlso context = Common.Context.SummarySheet AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("s") AndAlso context = Common.Context.SummarySheetd AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("D") AndAlso context = Common.Context.CashDataSheet AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("d") AndAlso context = Common.Context.CashDataSheetd AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("C") AndAlso context = Common.Context.CustomColumnSheet AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("c") AndAlso context = Common.Context.CustomColumnSheetd AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("W") AndAlso context = Common.Context.WBSSheet AndAlso Not (info.Overhead.Contains("L") AndAlso locked = True) Then
                        enabled = True
                    ElseIf info.Overhead.Contains("w") AndAlso context = Common.Context.WBSSheetd Then
                        If info.Overhead.Contains("L") Then
                            enabled = Not locked
                        Else
                            enabled = True
                        End If
                    Else
                        enabled = False

                    End If
                Else
                    enabled = True
                End If

                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileOverhead <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileOverhead) Then enabled = False

                ' The edition threshold depends on the sheet: a user sheet compares
                ' EditionOverheadUser, and every other context compares EditionOverheadNative.
                If enabled AndAlso context = Common.Context.UserSheet AndAlso Version < infoMain.EditionOverheadUser Then enabled = False
                If enabled AndAlso (Not context = Common.Context.UserSheet) AndAlso Version < infoMain.EditionOverheadNative Then enabled = False
            ' With no estimate open only x enables, and no profile or edition check follows.
            Case Common.QDVView.NoEstimateOpen
                enabled = info.NoEstimate.Contains("x")
            ' Header and footer views read infoMain and skip the profile and edition checks. W
            ' enables in both the WBS and CoC report contexts.
            Case Common.QDVView.FirstHeader
                If Not infoMain.FirstHeader.Contains("x") Then
                    If infoMain.FirstHeader.Contains("W") AndAlso context = Common.Context.WBSReport Then
                        enabled = True
                    ElseIf infoMain.FirstHeader.Contains("W") AndAlso context = Common.Context.CoCReport Then
                        enabled = True
                    ElseIf infoMain.FirstHeader.Contains("M") AndAlso context = Common.Context.MinutesReport Then
                        enabled = True
                    ElseIf infoMain.FirstHeader.Contains("N") AndAlso context = Common.Context.NomenclaturesReport Then
                        enabled = True
                    ElseIf infoMain.FirstHeader.Contains("O") AndAlso context = Common.Context.OverheadReport Then
                        enabled = True
                    ElseIf infoMain.FirstHeader.Contains("P") AndAlso context = Common.Context.PivotReport Then
                        enabled = True
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If
            ' Same letters as FirstHeader, read from the NextHeader flags.
            Case Common.QDVView.NextHeader
                If Not infoMain.NextHeader.Contains("x") Then
                    If infoMain.NextHeader.Contains("W") AndAlso context = Common.Context.WBSReport Then
                        enabled = True
                    ElseIf infoMain.NextHeader.Contains("W") AndAlso context = Common.Context.CoCReport Then
                        enabled = True
                    ElseIf infoMain.NextHeader.Contains("M") AndAlso context = Common.Context.MinutesReport Then
                        enabled = True
                    ElseIf infoMain.NextHeader.Contains("N") AndAlso context = Common.Context.NomenclaturesReport Then
                        enabled = True
                    ElseIf infoMain.NextHeader.Contains("O") AndAlso context = Common.Context.OverheadReport Then
                        enabled = True
                    ElseIf infoMain.NextHeader.Contains("P") AndAlso context = Common.Context.PivotReport Then
                        enabled = True
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If
            ' Bottom and WBSBottom share the Bottom flags.
            Case Common.QDVView.Bottom, Common.QDVView.WBSBottom
                If Not infoMain.Bottom.Contains("x") Then
                    If infoMain.Bottom.Contains("W") AndAlso context = Common.Context.WBSReport Then
                        enabled = True
                    ElseIf infoMain.Bottom.Contains("W") AndAlso context = Common.Context.CoCReport Then
                        enabled = True
                    ElseIf infoMain.Bottom.Contains("M") AndAlso context = Common.Context.MinutesReport Then
                        enabled = True
                    ElseIf infoMain.Bottom.Contains("N") AndAlso context = Common.Context.NomenclaturesReport Then
                        enabled = True
                    ElseIf infoMain.Bottom.Contains("O") AndAlso context = Common.Context.OverheadReport Then
                        enabled = True
                    ElseIf infoMain.Bottom.Contains("P") AndAlso context = Common.Context.PivotReport Then
                        enabled = True
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If
            ' Same letters as FirstHeader, read from the OptionsHeader flags.
            Case Common.QDVView.OptionsHeader
                If Not infoMain.OptionsHeader.Contains("x") Then
                    If infoMain.OptionsHeader.Contains("W") AndAlso context = Common.Context.WBSReport Then
                        enabled = True
                    ElseIf infoMain.OptionsHeader.Contains("W") AndAlso context = Common.Context.CoCReport Then
                        enabled = True
                    ElseIf infoMain.OptionsHeader.Contains("M") AndAlso context = Common.Context.MinutesReport Then
                        enabled = True
                    ElseIf infoMain.OptionsHeader.Contains("N") AndAlso context = Common.Context.NomenclaturesReport Then
                        enabled = True
                    ElseIf infoMain.OptionsHeader.Contains("O") AndAlso context = Common.Context.OverheadReport Then
                        enabled = True
                    ElseIf infoMain.OptionsHeader.Contains("P") AndAlso context = Common.Context.PivotReport Then
                        enabled = True
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If
            ' Planner views enable only through x, then apply the planner profile and edition
            ' checks.
            Case Common.QDVView.PlannerG
                enabled = info.PlannerG.Contains("x")
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfilePlanner <> "" AndAlso ProfileInfo.Contains(infoMain.ProfilePlanner) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionPlanner Then enabled = False

            Case Common.QDVView.PlannerRC
                enabled = info.PlannerRC.Contains("x")
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfilePlanner <> "" AndAlso ProfileInfo.Contains(infoMain.ProfilePlanner) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionPlanner Then enabled = False

            Case Common.QDVView.PlannerR
                enabled = info.PlannerR.Contains("x")
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfilePlanner <> "" AndAlso ProfileInfo.Contains(infoMain.ProfilePlanner) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionPlanner Then enabled = False

            Case Common.QDVView.PlannerS
                enabled = info.PlannerS.Contains("x")
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfilePlanner <> "" AndAlso ProfileInfo.Contains(infoMain.ProfilePlanner) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionPlanner Then enabled = False
            ' BoQ1 enables only through x, then applies the BoQ profile and edition checks.
            Case Common.QDVView.BoQ1
                enabled = info.Boq1.Contains("x")
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileBoQ <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileBoQ) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionBoQ Then enabled = False
            ' Same letter set as Nomenclatures, read from the Boq2 flags and gated by the
            ' nomenclature profile and edition.
            Case Common.QDVView.BoQ2
                If Not info.Boq2.Contains("x") Then
                    If info.Boq2.Contains("S") AndAlso context = Common.Context.Sheet Then
                        enabled = True
                    ElseIf info.Boq2.Contains("O") AndAlso context = Common.Context.Column Then
                        enabled = True
                    ElseIf info.Boq2.Contains("o") AndAlso context = Common.Context.Columnd Then
                        enabled = True
                    ElseIf info.Boq2.Contains("H") AndAlso context = Common.Context.HeaderRow Then
                        enabled = True
                    ElseIf info.Boq2.Contains("R") AndAlso context = Common.Context.Row Then
                        enabled = True
                    ElseIf info.Boq2.Contains("C") AndAlso context = Common.Context.Cell Then
                        enabled = True
                    ElseIf info.Boq2.Contains("D") Then
                        enabled = (context = Common.Context.CellsForCopyDown)
                    Else
                        enabled = False
                    End If
                Else
                    enabled = True
                End If

                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileNomen <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileNomen) Then enabled = False
                If enabled AndAlso Version < infoMain.EditionNomen Then enabled = False
            ' AndAlso binds tighter than OrElse, so the lock clause applies only to the row
            ' letters a, d and u, while the column letters A, D and U enable regardless of L.
            ' Example: flags aL on ArticleSheet_Row with a locked cell give False, while AL on
            ' ArticleSheet_Column gives True. Group views skip the profile and edition checks.
            Case Common.QDVView.GroupLeft
                If Not info.GroupLeft.Contains("x") Then
                    enabled = (info.GroupLeft.Contains("A") AndAlso context = Common.Context.ArticleSheet_Column) OrElse
                      (info.GroupLeft.Contains("D") AndAlso context = Common.Context.DataSheet_Column) OrElse
                      (info.GroupLeft.Contains("U") AndAlso context = Common.Context.UserSheet_Column) OrElse
                      ((info.GroupLeft.Contains("a") AndAlso context = Common.Context.ArticleSheet_Row) OrElse
                      (info.GroupLeft.Contains("d") AndAlso context = Common.Context.DataSheet_Row) OrElse
                      (info.GroupLeft.Contains("u") AndAlso context = Common.Context.UserSheet_Row)) AndAlso
                      (Not info.GroupLeft.Contains("L") OrElse Not locked)
                Else
                    enabled = True
                End If
            ' Same rule as GroupLeft, read from the GroupRight flags.
            Case Common.QDVView.GroupRight
                If Not info.GroupRight.Contains("x") Then
                    enabled = (info.GroupRight.Contains("A") AndAlso context = Common.Context.ArticleSheet_Column) OrElse
                     (info.GroupRight.Contains("D") AndAlso context = Common.Context.DataSheet_Column) OrElse
                     (info.GroupRight.Contains("U") AndAlso context = Common.Context.UserSheet_Column) OrElse
                   ((info.GroupRight.Contains("a") AndAlso context = Common.Context.ArticleSheet_Row) OrElse
                   (info.GroupRight.Contains("d") AndAlso context = Common.Context.DataSheet_Row) OrElse
                   (info.GroupRight.Contains("u") AndAlso context = Common.Context.UserSheet_Row)) AndAlso
                     (Not info.GroupRight.Contains("L") OrElse Not locked)
                Else
                    enabled = True
                End If



            ' GroupShapes, NativeWorkbook and BottomWorkbook enable only through x, with no
            ' profile or edition check.
            Case Common.QDVView.GroupShapes
                enabled = info.GroupShapes.Contains("x")
            Case Common.QDVView.NativeWorkbook
                enabled = info.NativeWorkbook.Contains("x")
            ' The embedded workbook also accepts E with the Enabled context, and among the
            ' workbook views only it checks a profile key.
            Case Common.QDVView.EmbeddedWorkbook
                enabled = info.EmbeddedWorkbook.Contains("x") OrElse (info.EmbeddedWorkbook.Contains("E") AndAlso context = Common.Context.Enabled)
                If enabled And ProfileInfo IsNot Nothing AndAlso infoMain.ProfileEmbed <> "" AndAlso ProfileInfo.Contains(infoMain.ProfileEmbed) Then enabled = False
            Case Common.QDVView.BottomWorkbook

                enabled = info.BottomWorkbook.Contains("x")
            ' The converter view ignores the context argument and reads ConverterContext from
            ' CurrentSettings, so it needs non-null settings. H, F and Q match the header row,
            ' free area and header column.
            Case Common.QDVView.Converter
                If Not info.Converter.Contains("x") Then
                    enabled = (info.Converter.Contains("H") AndAlso CurrentSettings.ConverterContext = Common.Context.HeaderRow) OrElse
                      (info.Converter.Contains("F") AndAlso CurrentSettings.ConverterContext = Common.Context.FreeArea) OrElse
                      (info.Converter.Contains("Q") AndAlso CurrentSettings.ConverterContext = Common.Context.HeaderColumn)
                Else
                    enabled = True
                End If
            ' Management enables only through x. Neither it nor ArticleManager applies a profile
            ' or edition check.
            Case Common.QDVView.Management
                enabled = info.Management.Contains("x")
            Case Common.QDVView.ArticleManager
                ' ArticleManager accepts O for a column context and R for a row context.
                If Not info.ArticleManager.Contains("x") Then
                    enabled = (info.ArticleManager.Contains("O") AndAlso context = Common.Context.Column) OrElse
                      (info.ArticleManager.Contains("R") AndAlso context = Common.Context.Row)
                Else
                    enabled = True
                End If
            ' Any view not listed above disables the control.
            Case Else
                enabled = False
        End Select

        Return enabled
    End Function

End Class
End Namespace

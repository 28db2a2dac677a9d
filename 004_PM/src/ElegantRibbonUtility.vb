' Walks a ribbon's tab pages, contextual tab groups, a backstage view and status bars, and records
' every reachable control in a dictionary keyed by control name. It can also write one spreadsheet
' row per control, giving its path, command name, type, name, depth and text. The public entry
' points write the header row, then hand a shared row counter (ByRef) and the same dictionary
' through FillInfoFromTabPage and the recursive FillNextLevel, so every source lands in one sheet
' in call order. A Nothing worksheet switches off all sheet writes, and only the dictionary is
' built.
Imports Elegant.Ui
Imports Elegant.Ui.StatusBar
Imports Elegant.Ui.Form
Imports SpreadsheetGear

''' <summary>
''' Holds the ribbon to inspect; the backstage view and status bars are passed in per call instead.
''' </summary>
Public Class ElegantRibbonUtility
    ''' <summary>
    ''' Read by both entry points; CreateControlOverview tolerates Nothing here, CustomizePMMenu
    ''' does not.
    ''' </summary>
    Private _mainRibbon As Ribbon
    Public Sub New(mainRibbon As Ribbon)
        _mainRibbon = mainRibbon
    End Sub

    ''' <summary>
    ''' Emits the rows for one tab: each RibbonGroup gets a level-1 row, an optional launcher row,
    ''' then a level-2 row per direct child, with deeper children delegated to FillNextLevel at
    ''' level 3. Children of the tab that are not RibbonGroups are skipped entirely.
    ''' </summary>
    Private Sub FillInfoFromTabPage(sheet As IWorksheet, ByRef row As Integer, tab As RibbonTabPage, CtrlOverview As Dictionary(Of String, Control))
        For Each ctrl As Control In tab.Controls
            If TypeOf ctrl Is RibbonGroup Then
                If Not sheet Is Nothing Then
                    sheet.Cells(row, 0).Value = tab.Text
                    sheet.Cells(row, 1).Value = ctrl.Text
                    sheet.Cells(row, 7).Value = ctrl.CommandName
                    sheet.Cells(row, 8).Value = ctrl.GetType().ToString()
                    sheet.Cells(row, 9).Value = ctrl.Name
                    ' Column 10 holds the depth: 1 for the group, 2 for its direct children and
                    ' launcher, 3 and up for nested items.
                    sheet.Cells(row, 10).Value = 1
                    sheet.Cells(row, 11).Value = ctrl.Text
                End If
                ' The counter moves on even when no sheet is written, unlike the child rows below,
                ' which only advance it when a sheet exists.
                row += 1
                ' Dictionary.Add throws on a repeated key, so group names must stay distinct once
                ' lowercased, across all tabs and contextual tabs.
                CtrlOverview.Add(ctrl.Name.ToLowerInvariant, ctrl)
                Dim ribbonGroup As RibbonGroup = ctrl
                ' Launcher rows appear only when a sheet is being written; the launcher is never
                ' added to the dictionary.
                If Not sheet Is Nothing AndAlso ribbonGroup.DialogLauncherButtonVisible And ribbonGroup.DialogLauncherButtonCommandName <> "" Then
                    sheet.Cells(row, 0).Value = tab.Text
                    sheet.Cells(row, 1).Value = ctrl.Text
                    sheet.Cells(row, 2).Value = "DialogLauncherButton"
                    sheet.Cells(row, 7).Value = ribbonGroup.DialogLauncherButtonCommandName
                    sheet.Cells(row, 8).Value = "DialogLauncherButton"
                    sheet.Cells(row, 9).Value = ctrl.Name & "LauncherButton"
                    sheet.Cells(row, 10).Value = 2
                    sheet.Cells(row, 11).Value = ctrl.Text
                    row += 1
                End If
                ' Separators are skipped before any row or dictionary entry is made, so they leave
                ' no gap in the row numbering.
                For Each c As Control In ribbonGroup.Controls
                    If IsSeparator(sheet, row, c, 1) Then
                        Continue For
                    End If
                    If Not sheet Is Nothing Then
                        sheet.Cells(row, 0).Value = tab.Text
                        sheet.Cells(row, 1).Value = ctrl.Text
                        sheet.Cells(row, 2).Value = c.Name
                        sheet.Cells(row, 7).Value = c.CommandName
                        sheet.Cells(row, 8).Value = c.GetType().ToString()
                        sheet.Cells(row, 9).Value = c.Name
                        sheet.Cells(row, 10).Value = 2
                        sheet.Cells(row, 11).Value = ctrl.Text
                        row += 1
                    End If
                    ' Unnamed group children are keyed as "N/A " plus their text, which keeps the
                    ' text's case. Named ones use the lowercased name.
                    CtrlOverview.Add(If(String.IsNullOrEmpty(c.Name), "N/A " & c.Text, c.Name.ToLowerInvariant), c)
                    ' Level 3 puts the nested item's name in column 3; FillNextLevel copies
                    ' columns 0–2 (tab, group, this child's name) from the row just written.
                    FillNextLevel(sheet, row, c, 3, CtrlOverview)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recurses by container type: ButtonGroup, SplitButton and DropDown popups, BackstageViewPage,
    ''' Panel, StatusBarPane and StatusBarAreaBase. For each non-separator child it writes one row,
    ''' registers it, then descends with level + 1; any other control type ends the recursion. The
    ''' shared row counter orders rows depth-first: a parent, then its whole subtree, then its next
    ''' sibling.
    ''' </summary>
    Private Sub FillNextLevel(sheet As IWorksheet, ByRef row As Integer, control1 As Control, level As Integer, CtrlOverview As Dictionary(Of String, Control))
        ' ButtonGroup children are checked with a fixed level argument, but IsSeparator ignores
        ' that argument, so the result is unchanged.
        If TypeOf control1 Is ButtonGroup Then
            Dim ctrl As ButtonGroup = control1
            For Each c As Control In ctrl.Controls
                If IsSeparator(sheet, row, c, 1) Then
                    Continue For
                End If
                If Not sheet Is Nothing Then
                    ' Copies the ancestor path from the row above. That row is either the parent
                    ' or an earlier sibling's subtree, and both share columns 0..level-1. Example
                    ' at level 3: columns 0–2 come down and this item's name goes into column 3.
                    For i As Integer = 0 To level - 1
                        sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                    Next
                    sheet.Cells(row, level).Value = c.Name
                    sheet.Cells(row, 7).Value = c.CommandName
                    sheet.Cells(row, 8).Value = c.GetType().ToString()
                    sheet.Cells(row, 9).Value = c.Name
                    sheet.Cells(row, 10).Value = level
                    sheet.Cells(row, 11).Value = c.Text
                    row += 1
                End If
                ' Nested items are keyed only by lowercased name, so a repeated name, including
                ' two empty names, makes Add throw.
                If Not CtrlOverview Is Nothing Then
                    CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                End If
                FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
            Next
        ElseIf TypeOf control1 Is SplitButton Then
            Dim ctrl As Elegant.Ui.SplitButton = control1
            ' A SplitButton with no popup has no children, and nothing is written for it here.
            Dim popupMenu As PopupMenu = ctrl.Popup
            If Not popupMenu Is Nothing Then
                For Each c As Control In popupMenu.Items
                    If IsSeparator(sheet, row, c, level) Then
                        Continue For
                    End If
                    If Not sheet Is Nothing Then
                        For i As Integer = 0 To level - 1
                            sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                        Next
                        sheet.Cells(row, level).Value = c.Name
                        sheet.Cells(row, 7).Value = c.CommandName
                        sheet.Cells(row, 8).Value = c.GetType().ToString()
                        sheet.Cells(row, 9).Value = c.Name
                        sheet.Cells(row, 10).Value = level
                        sheet.Cells(row, 11).Value = c.Text
                        row += 1
                    End If
                    If Not CtrlOverview Is Nothing Then
                        CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                    End If
                    FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
                Next
            End If
        ElseIf TypeOf control1 Is DropDown Then
            Dim ctrl As Elegant.Ui.DropDown = control1
            Dim popupMenu As PopupMenu = ctrl.Popup
            If Not popupMenu Is Nothing Then
                For Each c As Control In popupMenu.Items
                    If IsSeparator(sheet, row, c, level) Then
                        Continue For
                    End If
                    If Not sheet Is Nothing Then
                        For i As Integer = 0 To level - 1
                            sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                        Next
                        sheet.Cells(row, level).Value = c.Name
                        sheet.Cells(row, 7).Value = c.CommandName
                        sheet.Cells(row, 8).Value = c.GetType().ToString()
                        sheet.Cells(row, 9).Value = c.Name
                        sheet.Cells(row, 10).Value = level
                        sheet.Cells(row, 11).Value = c.Text
                        row += 1
                    End If
                    If Not CtrlOverview Is Nothing Then
                        CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                    End If
                    FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
                Next
            End If
        ElseIf TypeOf control1 Is Elegant.Ui.BackstageViewPage Then
            For Each c As Control In DirectCast(control1, BackstageViewPage).Controls
                ' The backstage page's control named "PreviewControl" is left out, along with
                ' everything inside it.
                If c.Name = "PreviewControl" Then
                    Continue For
                End If
                If IsSeparator(sheet, row, c, level) Then
                    Continue For
                End If
                If Not sheet Is Nothing Then
                    For i As Integer = 0 To level - 1
                        sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                    Next
                    sheet.Cells(row, level).Value = c.Name
                    sheet.Cells(row, 7).Value = c.CommandName
                    sheet.Cells(row, 8).Value = c.GetType().ToString()
                    sheet.Cells(row, 9).Value = c.Name
                    sheet.Cells(row, 10).Value = level
                    sheet.Cells(row, 11).Value = c.Text
                    row += 1
                End If
                If Not CtrlOverview Is Nothing Then
                    CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                End If
                FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
            Next
        ElseIf TypeOf control1 Is Elegant.Ui.Panel Then
            ' Children are read as Object with late binding, because a Panel may hold members that
            ' are not Elegant.Ui controls.
            For Each c As Object In DirectCast(control1, Panel).Controls
                If c.Name = "PreviewControl" Then
                    Continue For
                End If
                If IsSeparator(sheet, row, c, level) Then
                    Continue For
                End If
                If Not sheet Is Nothing Then
                    For i As Integer = 0 To level - 1
                        sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                    Next
                    sheet.Cells(row, level).Value = c.Name
                    ' A late-bound CommandName lookup on a child without that member raises an
                    ' exception. It is swallowed so the row still gets its name, type and level.
                    Try
                        sheet.Cells(row, 7).Value = c.CommandName
                    Catch ex As Exception

                    End Try

                    sheet.Cells(row, 8).Value = c.GetType().ToString()
                    sheet.Cells(row, 9).Value = c.Name
                    sheet.Cells(row, 10).Value = level
                    If TypeOf c Is Control Then
                        sheet.Cells(row, 11).Value = DirectCast(c, Control).Text
                    End If
                    row += 1
                End If
                ' Only Elegant.Ui controls are registered and descended into; other children get a
                ' row but no dictionary entry.
                If TypeOf c Is Control Then
                    ' This is the one branch that checks for an existing key first, so a repeated
                    ' name inside a Panel keeps the first control instead of throwing.
                    If Not CtrlOverview Is Nothing AndAlso Not CtrlOverview.ContainsKey(c.name.ToLowerInvariant) Then
                        CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                    End If
                    FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
                End If
            Next
        ElseIf TypeOf control1 Is StatusBarPane Then
            For Each c As Control In DirectCast(control1, StatusBarPane).Controls
                If IsSeparator(sheet, row, c, level) Then
                    Continue For
                End If
                If Not sheet Is Nothing Then
                    For i As Integer = 0 To level - 1
                        sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                    Next
                    sheet.Cells(row, level).Value = c.Name
                    sheet.Cells(row, 7).Value = c.CommandName
                    sheet.Cells(row, 8).Value = c.GetType().ToString()
                    sheet.Cells(row, 9).Value = c.Name
                    sheet.Cells(row, 10).Value = level
                    If TypeOf c Is Control Then
                        sheet.Cells(row, 11).Value = DirectCast(c, Control).Text
                    End If
                    row += 1
                End If
                If Not CtrlOverview Is Nothing Then
                    CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                End If
                FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
            Next
        ElseIf TypeOf control1 Is StatusBarAreaBase Then
            For Each c As Control In DirectCast(control1, StatusBarAreaBase).Controls
                If IsSeparator(sheet, row, c, level) Then
                    Continue For
                End If
                If Not sheet Is Nothing Then
                    For i As Integer = 0 To level - 1
                        sheet.Cells(row, i).Value = sheet.Cells(row - 1, i).Value
                    Next
                    sheet.Cells(row, level).Value = c.Name
                    sheet.Cells(row, 7).Value = c.CommandName
                    sheet.Cells(row, 8).Value = c.GetType().ToString()
                    sheet.Cells(row, 9).Value = c.Name
                    sheet.Cells(row, 10).Value = level
                    If TypeOf c Is Control Then
                        sheet.Cells(row, 11).Value = DirectCast(c, Control).Text
                    End If
                    row += 1
                End If
                If Not CtrlOverview Is Nothing Then
                    CtrlOverview.Add(c.Name.ToLowerInvariant, c)
                End If
                FillNextLevel(sheet, row, c, level + 1, CtrlOverview)
            Next
        End If
    End Sub

    Private Sub PushMoreStuffForJavaScript(ByRef Sheet As IWorksheet, Row As Integer, control1 As Object)
    End Sub

    ''' <summary>
    ''' Decides by type alone: true only for Elegant.Ui.Separator. It writes nothing to the sheet
    ''' and leaves the row counter unchanged.
    ''' </summary>
    Private Function IsSeparator(ByRef Sheet As IWorksheet, ByRef Row As Integer, Control As Object, Level As Integer) As Boolean
        If TypeOf Control Is Elegant.Ui.Separator Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the name-to-control map from the ribbon, the backstage view and each status bar, in
    ''' that order. Any of the three sources may be Nothing. With createGuiControlsWbk False no
    ''' workbook is created and the walkers skip every cell write.
    ''' </summary>
    Public Function CreateControlOverview(SampleBackstageView As BackstageView, statusBars As IEnumerable(Of Elegant.Ui.StatusBar), createGuiControlsWbk As Boolean) As Dictionary(Of String, Control)

        Dim CtrlOverview As New Dictionary(Of String, Elegant.Ui.Control)
        Dim Sheet As IWorksheet = Nothing
        ' Row 0 becomes the header. Columns 0–6 are the path (tab, group, then control levels
        ' 2–6), followed by command name, type, name, level and text.
        If createGuiControlsWbk Then
            Sheet = Factory.GetWorkbook().Worksheets(0)
            Sheet.Cells(0, 0).Value = "Tab"
            Sheet.Cells(0, 1).Value = "Group"
            Sheet.Cells(0, 2).Value = "Control Level 2"
            Sheet.Cells(0, 3).Value = "Control Level 3"
            Sheet.Cells(0, 4).Value = "Control Level 4"
            Sheet.Cells(0, 5).Value = "Control Level 5"
            Sheet.Cells(0, 6).Value = "Control Level 6"
            Sheet.Cells(0, 7).Value = "CommandName"
            Sheet.Cells(0, 8).Value = "ControlType"
            Sheet.Cells(0, 9).Value = "ControlName"
            Sheet.Cells(0, 10).Value = "Level"
            Sheet.Cells(0, 11).Value = "Text"
        End If
        ' Data starts under the header. The counter is passed ByRef through every walker, so each
        ' one continues where the last stopped.
        Dim row As Integer = 1
        If Not _mainRibbon Is Nothing Then
            For Each tab As RibbonTabPage In _mainRibbon.TabPages
                FillInfoFromTabPage(Sheet, row, tab, CtrlOverview)
            Next

            ' Contextual tab pages are walked after all ordinary tabs, with the same counter and
            ' dictionary, so their rows follow directly.
            For Each tabGrp As RibbonContextualTabGroup In _mainRibbon.ContextualTabGroups
                For Each tab As RibbonTabPage In tabGrp.TabPages
                    FillInfoFromTabPage(Sheet, row, tab, CtrlOverview)
                Next
            Next
        End If
        ' Backstage items are filed under a fixed tab and group label, at level 2, with their
        ' children from level 3.
        If Not SampleBackstageView Is Nothing Then
            For Each ctrl As Elegant.Ui.Control In SampleBackstageView.Items
                If TypeOf ctrl Is Elegant.Ui.Separator Then
                    Continue For
                End If
                If createGuiControlsWbk Then
                    Sheet.Cells(row, 0).Value = "SampleBackstageView"
                    Sheet.Cells(row, 1).Value = "SampleBackstageView"
                    Sheet.Cells(row, 2).Value = ctrl.Name
                    Sheet.Cells(row, 7).Value = ctrl.CommandName
                    Sheet.Cells(row, 8).Value = ctrl.GetType().ToString()
                    Sheet.Cells(row, 9).Value = ctrl.Name
                    Sheet.Cells(row, 10).Value = 2
                    Sheet.Cells(row, 11).Value = ctrl.Text
                End If
                ' Incremented outside the sheet check, matching the group handling in
                ' FillInfoFromTabPage.
                row += 1
                CtrlOverview.Add(ctrl.Name.ToLowerInvariant, ctrl)
                FillNextLevel(Sheet, row, ctrl, 3, CtrlOverview)
            Next
        End If
        ' All status bars share one label and are processed in enumeration order. Names must be
        ' distinct across bars, because they share one dictionary.
        If Not statusBars Is Nothing Then
            For Each bar As Elegant.Ui.StatusBar In statusBars
                For Each ctrl As Elegant.Ui.Control In bar.Controls
                    If TypeOf ctrl Is Elegant.Ui.Separator Then
                        Continue For
                    End If
                    If createGuiControlsWbk Then
                        Sheet.Cells(row, 0).Value = "StatusBar"
                        Sheet.Cells(row, 1).Value = "SttusBar"
                        Sheet.Cells(row, 2).Value = ctrl.Name
                        Sheet.Cells(row, 7).Value = ctrl.CommandName
                        Sheet.Cells(row, 8).Value = ctrl.GetType().ToString()
                        Sheet.Cells(row, 9).Value = ctrl.Name
                        Sheet.Cells(row, 10).Value = 2
                        Sheet.Cells(row, 11).Value = ctrl.Text
                    End If
                    row += 1
                    CtrlOverview.Add(ctrl.Name.ToLowerInvariant, ctrl)
                    FillNextLevel(Sheet, row, ctrl, 3, CtrlOverview)
                Next
            Next
        End If
        ' Autofits the columns spanned by header cells 0 through 10.
        If createGuiControlsWbk Then
            Sheet.Cells(0, 0, 0, 10).EntireColumn.AutoFit()
        End If
        ' The worksheet lives only in a workbook created inside this call; only the dictionary is
        ' handed back.
        Return CtrlOverview
    End Function


    ''' <summary>
    ''' Same traversal as CreateControlOverview, but it always writes a sheet and takes a single
    ''' status bar. The ribbon and backstage view must be non-Nothing; only the status bar is
    ''' optional.
    ''' </summary>
    Public Function CustomizePMMenu(SampleBackstageView As BackstageView, StatusBar As Elegant.Ui.StatusBar)
        Dim CtrlOverview As New Dictionary(Of String, Elegant.Ui.Control)
        ' Uses SpreadsheetGear's Factory to create a new workbook on every call, and writes into
        ' its first sheet.
        Dim Sheet As IWorksheet = Factory.GetWorkbook().Worksheets(0)

        Sheet.Cells(0, 0).Value = "Tab"
        Sheet.Cells(0, 1).Value = "Group"
        Sheet.Cells(0, 2).Value = "Control Level 2"
        Sheet.Cells(0, 3).Value = "Control Level 3"
        Sheet.Cells(0, 4).Value = "Control Level 4"
        Sheet.Cells(0, 5).Value = "Control Level 5"
        Sheet.Cells(0, 6).Value = "Control Level 6"
        Sheet.Cells(0, 7).Value = "CommandName"
        Sheet.Cells(0, 8).Value = "ControlType"
        Sheet.Cells(0, 9).Value = "ControlName"
        Sheet.Cells(0, 10).Value = "Level"
        Sheet.Cells(0, 11).Value = "Text"

        Dim row As Integer = 1
        ' No null check here, so _mainRibbon must be set before this is called.
        For Each tab As RibbonTabPage In _mainRibbon.TabPages
            FillInfoFromTabPage(Sheet, row, tab, CtrlOverview)
        Next

        For Each tabGrp As RibbonContextualTabGroup In _mainRibbon.ContextualTabGroups
            For Each tab As RibbonTabPage In tabGrp.TabPages
                FillInfoFromTabPage(Sheet, row, tab, CtrlOverview)
            Next
        Next
        For Each ctrl As Elegant.Ui.Control In SampleBackstageView.Items
            If TypeOf ctrl Is Elegant.Ui.Separator Then
                Continue For
            End If
            Sheet.Cells(row, 0).Value = "SampleBackstageView"
            Sheet.Cells(row, 1).Value = "SampleBackstageView"
            Sheet.Cells(row, 2).Value = ctrl.Name
            Sheet.Cells(row, 7).Value = ctrl.CommandName
            Sheet.Cells(row, 8).Value = ctrl.GetType().ToString()
            Sheet.Cells(row, 9).Value = ctrl.Name
            Sheet.Cells(row, 10).Value = 2
            Sheet.Cells(row, 11).Value = ctrl.Text
            row += 1
            ' Backstage items are keyed by their name as-is, not lowercased. Lookups must
            ' therefore match case here, unlike keys built by CreateControlOverview.
            CtrlOverview.Add(ctrl.Name, ctrl)
            FillNextLevel(Sheet, row, ctrl, 3, CtrlOverview)
        Next
        ' A missing status bar just leaves those rows out; keys for its controls also keep their
        ' original case.
        If Not StatusBar Is Nothing Then
            For Each ctrl As Elegant.Ui.Control In StatusBar.Controls
                If TypeOf ctrl Is Elegant.Ui.Separator Then
                    Continue For
                End If
                Sheet.Cells(row, 0).Value = "StatusBar"
                Sheet.Cells(row, 1).Value = "SttusBar"
                Sheet.Cells(row, 2).Value = ctrl.Name
                Sheet.Cells(row, 7).Value = ctrl.CommandName
                Sheet.Cells(row, 8).Value = ctrl.GetType().ToString()
                Sheet.Cells(row, 9).Value = ctrl.Name
                Sheet.Cells(row, 10).Value = 2
                Sheet.Cells(row, 11).Value = ctrl.Text
                row += 1
                CtrlOverview.Add(ctrl.Name, ctrl)
                FillNextLevel(Sheet, row, ctrl, 3, CtrlOverview)
            Next
        End If
        ' Header row 0 spans columns 0–10, so this autofits those columns after all rows are
        ' filled.
        Sheet.Cells(0, 0, 0, 10).EntireColumn.AutoFit()

        Return CtrlOverview
    End Function

End Class

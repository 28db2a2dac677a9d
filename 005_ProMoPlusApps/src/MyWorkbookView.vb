' Hosts a SpreadsheetGear workbook view that edits cells through floating WinForms controls
' instead of its built-in cell editor, and reports every change through events rather than writing
' to the cell. A key press, F2 or mouse-up calls CreateMyControl, which looks up the PMControl of
' the active cell. From that, and from the value lists in ValidationListAddress, it builds, fills
' and sizes one editor over the cell with RepaintTextBox, then wires its handlers.
' MyControlLostFocus compares the editor with the stored value and raises MyEndEdit, and
' CancelEditMode then removes the editor. The _editMode flag and myEditControl are the state
' shared by these steps. Drops on cells are accepted or refused by the ViewBehavior callbacks,
' with ShiftPanel marking the target, and SetBehavior must run for MyInit to add that panel and
' switch off the built-in tools.
Option Strict Off
Imports System.Math
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data

Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports System.Globalization

Imports ProMoPlus.Common

Imports Microsoft.VisualBasic

''' <summary>
''' ToolboxItem(False) keeps the view out of the designer toolbox; it is placed and configured from
''' code through SetBehavior.
''' </summary>
<ToolboxItem(False)> Public Class MyWorkbookView
    Inherits WorkbookView

    ''' <summary>
    ''' True only while a floating editor is shown. CreateMyControl sets it through EnterEditMode's
    ''' ByRef parameter and LeaveEditMode clears it. While it is set, no second editor is built and
    ''' mouse-wheel scrolling is ignored.
    ''' </summary>
    Dim _editMode As Boolean = False
    ''' <summary>
    ''' Copied from CreateMyControl's isReadOnly argument for the current editor; when set,
    ''' MyControlLostFocus reports no change.
    ''' </summary>
    Dim _readOnlyMode As Boolean = False
    ''' <summary>
    ''' When False, mouse-up opens editors read-only, and the key, drag and list-delete handlers
    ''' return early.
    ''' </summary>
    Dim _enabledEditMode As Boolean = True
    ''' <summary>
    ''' The one active editor, or Nothing when none is shown; IsPMControlActive and ActivePMControl
    ''' read it.
    ''' </summary>
    Dim myEditControl As Control
    ''' <summary>
    ''' Keeps RepaintTextBox from starting again while it is already positioning the editor; its
    ''' Finally always clears it.
    ''' </summary>
    Dim RepaintBusy As Boolean = False
    Dim HorizontalScroll As Boolean = False
    Dim VerticalScroll As Boolean = False
    ''' <summary>
    ''' Starts with every flag False and no callbacks, so the base view behaves normally until
    ''' SetBehavior supplies another instance.
    ''' </summary>
    Dim Behavior As New ViewBehavior
    ''' <summary>
    ''' Set by OnMouseDoubleClick in OwnEdit mode and consumed by the next OnMouseUp, which raises
    ''' MyDoubleClick once.
    ''' </summary>
    Dim DoubleClicked As Boolean = False

    'PM-Control
    Public PMControls As Dictionary(Of String, PMControl)
    ''' <summary>
    ''' Keyed by PMControl.ControlName; each inner dictionary maps a code to its display text. Combo
    ''' and checked-list editors show the texts, and on commit a chosen text is mapped back to its
    ''' code by searching the values, so the first code found wins when two codes share a text.
    ''' </summary>
    Public ValidationListAddress As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Effect reported to the drag source whenever a drop target is accepted.
    ''' </summary>
    Dim DdE As DragDropEffects = DragDropEffects.All
    ''' <summary>
    ''' Drop marker laid over the sheet during a drag; OnDropableDestination sizes, places and shows
    ''' it, and the drag handlers hide it.
    ''' </summary>
    Dim ShiftPanel As New Panel
    Dim dragBoxFromMouseDown As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Cleared on every mouse-up and after a handled drop.
    ''' </summary>
    Dim DraggedObject As DataObject = Nothing
    ''' <summary>
    ''' Raised with the name passed by the raiser; no code here raises it.
    ''' </summary>
    Public Event ButtonClick(ByVal buttonName As String)
    Public Event CheckStateChanged(ByVal name As String, ByVal rng As IRange, ByVal checked As Boolean)
    Public Event TextBoxDoubleClick(ByVal rng As IRange)
    Public Event ListBoxDoubleClick(ByVal rng As IRange)
    Public Event TreeViewMouseDown(ByVal rng As IRange, ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event TreeViewKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
    ''' <summary>
    ''' Carries the PMControl stored in the tree's Tag, after the moved node has already been saved
    ''' back to it.
    ''' </summary>
    Public Event TreeViewDragDrop(ByVal sender As Object, ByVal e As DragEventArgs, ByVal PMctl As PMControl)
    Public Event TreeViewAfterSelect(ByVal rng As IRange, ByVal sender As Object, ByVal e As TreeViewEventArgs)

    ''' <summary>
    ''' Handlers set completed through ByRef to accept the drop; if it stays False the drop effect
    ''' is turned into None.
    ''' </summary>
    Public Event MyDragDrop(ByVal sender As MyWorkbookView, ByVal data As IDataObject, ByVal range As IRange, ByRef completed As Boolean)
    ''' <summary>
    ''' deltarows holds the number of rows to scroll, three per wheel notch with the sign inverted,
    ''' so a forward notch gives -3.
    ''' </summary>
    Public Event MyMouseWheel(ByVal sender As MyWorkbookView, ByVal e As myEventParams)
    ''' <summary>
    ''' Raised on Delete key-up with the current selection; a handler that sets handled keeps the
    ''' base view from processing the key.
    ''' </summary>
    Public Event MyDelete(ByVal sender As MyWorkbookView, ByVal e As ProMoPlus.Apps.MyWorkbookView.myEventParams)
    ''' <summary>
    ''' range is the active cell and values holds the new value or codes; raised only when
    ''' MyControlLostFocus finds a difference.
    ''' </summary>
    Public Event MyEndEdit(ByVal sender As MyWorkbookView, ByVal e As ProMoPlus.Apps.MyWorkbookView.myEventParams)
    Public Event MySearchNext(ByVal sender As MyWorkbookView, ByVal e As ProMoPlus.Apps.MyWorkbookView.myEventParams)
    Public Event MyArrowHandling(ByVal sender As MyWorkbookView, ByVal e As ProMoPlus.Apps.MyWorkbookView.myEventParams)
    ''' <summary>
    ''' Raised with Nothing after every key-down in the edit text box and after every mouse-up in
    ''' OwnEdit mode, including plain typing and clicks that changed nothing.
    ''' </summary>
    Public Event MyFinalEdit(ByVal sender As MyWorkbookView, ByVal e As ProMoPlus.Apps.MyWorkbookView.myEventParams)
    Public Event MyDoubleClick(ByVal sender As MyWorkbookView, ByVal e As ProMoPlus.Apps.MyWorkbookView.myEventParams)
    Public Event MyDragDropCompleted(ByVal sender As MyWorkbookView, ByVal e As DragDropEffects)

    ''' <summary>
    ''' Prepares the drop marker and switches off the view's own context menus and tools; only
    ''' SetBehavior calls it.
    ''' </summary>
    Private Sub MyInit()
        With ShiftPanel
            .Visible = False : .AllowDrop = False
            .BorderStyle = BorderStyle.FixedSingle
            .BackColor = System.Drawing.Color.Transparent
            ' The marker image is read from a resource embedded in this assembly under the name
            ' shown.
            .BackgroundImage = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ProMoPlus.Apps.dropHere.png"))
            .BackgroundImageLayout = ImageLayout.Center
        End With
        ' Added to the view's own Controls, so its Location is in view client pixels, the same
        ' space RangeToLocation returns.
        Me.Controls.Add(ShiftPanel)


        With Me
            ' Both context menus are removed and, below, the built-in explorers, designer and edit
            ' commands are disabled, so sheet content is changed only through the floating editors
            ' and the raised events.
            .ContextMenu = Nothing : .ContextMenuStrip = Nothing
            .AllowDrop = True

            .AllowChartExplorer = False
            .AllowEditCommands = False
            .AllowRangeExplorer = False
            .AllowShapeExplorer = False
            .AllowWorkbookDesigner = False
            .AllowWorkbookExplorer = False

        End With

    End Sub
    ''' <summary>
    ''' Stores the behavior and then runs MyInit, so the marker panel and the disabled tools exist
    ''' only after this has been called.
    ''' </summary>
    Public Sub SetBehavior(ByVal behavior As ViewBehavior)
        Me.Behavior = behavior
        MyInit()
    End Sub

    Public Function GetBehavior() As ViewBehavior
        Return Me.Behavior
    End Function

    ' default: edit allowed on cell level
    ''' <summary>
    ''' The color around the shown area of the sheet.
    ''' </summary>
    Public Property ExtraColor() As System.Drawing.Color
        Get
            Return Me.BackColor
        End Get
        Set(value As System.Drawing.Color)
            Me.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Switching the mode first cancels any open editor without committing it, so no editor opened
    ''' under the old mode survives the change.
    ''' </summary>
    Public Property EnabledEditMode() As Boolean
        Get
            Return _enabledEditMode
        End Get
        Set(ByVal value As Boolean)
            CancelEditMode()
            _enabledEditMode = value
        End Set
    End Property

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        Try
            ' No scrolling happens while an editor is open or when the sheet hides its vertical
            ' scroll bar.
            If _editMode OrElse Not (Me.ActiveWorkbook.WindowInfo.DisplayVerticalScrollBar) Then Return
            If Behavior.OwnMouseWheel Then
                ' Under Option Strict Off the division yields a Double that is rounded to even on
                ' assignment. One notch forward (Delta 120) gives 1 and then -3 rows; two notches
                ' back (Delta -240) give -2 and then 6; a half notch (Delta 60) gives 0.5, which
                ' rounds to 0.
                Dim delta As Integer = e.Delta / 120
                delta = delta * -3
                Dim convertParms As New myEventParams
                convertParms.deltarows = delta
                RaiseEvent MyMouseWheel(Me, convertParms)
                ' If no handler marks the parameters handled, the base view scrolls as usual.
                If Not convertParms.handled Then MyBase.OnMouseWheel(e)
            Else
                MyBase.OnMouseWheel(e)
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Try
            ' In OwnEdit mode F2 and Return are consumed here; every other key still goes to the
            ' base view for navigation.
            If Behavior.OwnEdit Then
                Select Case e.KeyCode
                    Case Keys.F2
                        ' On a locked cell F2 opens nothing, yet the key is still consumed.
                        If Me.ActiveCell.Locked Then
                        ElseIf EnabledEditMode Then
                            Dim val As String = Me.ActiveCell.Text
                            Dim pmctl As PMControl = PMDesc.GetPMControl(Me.ActiveCell)
                            ' The cell text is passed as the editor text, which only a read-only
                            ' text box shows; editable text boxes start from the stored code.
                            CreateMyControl(val, False)
                        End If
                        Return

                    ' Swallowing Return on key-down keeps the base view from moving the selection.
                    Case Keys.Return
                        Return

                End Select
            End If
            MyBase.OnKeyDown(e)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        Try
            ' With editing disabled in OwnEdit mode, no key-up reaches the base view at all.
            If Behavior.OwnEdit Then
                If Not EnabledEditMode Then Return
                Select Case e.KeyCode
                    Case Keys.Delete
                        Dim evp As New myEventParams
                        evp.range = Me.RangeSelection
                        ' The whole selection is passed, so a handler can clear several cells at
                        ' once.
                        RaiseEvent MyDelete(Me, evp)
                        If evp.handled Then
                            Return
                        End If
                    Case Keys.F2
                        Return

                    Case Keys.Return
                        Return

                End Select
            End If
            MyBase.OnKeyUp(e)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        Try
            ' In OwnEdit mode the base view never receives key presses; a printable character only
            ' opens an editor and is not typed into it.
            If Behavior.OwnEdit Then
                Select Case e.KeyChar
                    ' in case of Enter, use KeyUp to stay in edit mode
                    Case Microsoft.VisualBasic.ChrW(Keys.Return)

                    ' These three characters open no editor and are consumed.
                    Case Microsoft.VisualBasic.ChrW(25)

                    Case Microsoft.VisualBasic.ChrW(Keys.Tab)

                    Case Else
                        If Me.ActiveCell.Locked Then Return
                        If EnabledEditMode Then
                            Dim pmctl As PMControl = PMDesc.GetPMControl(Me.ActiveCell)
                            ' For an editable text box the typed character is not inserted,
                            ' because CreateMyControl fills such a box from the stored code.
                            CreateMyControl(e.KeyChar, False)
                        End If
                End Select
            Else
                MyBase.OnKeyPress(e)
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub


    ' handle edit: textbox, datetimepicker, combobox and checkbox
    Private Sub CreateMyControl(ByVal text As String, ByVal isReadOnly As Boolean)
        Try
            ' Only one editor can exist; while _editMode is set, every call returns without doing
            ' anything.
            If Not _editMode Then
                Dim EditTextBox As TextBox = Nothing
                Dim listCombobox As ComboBox = Nothing
                Dim editListBox As ListBox = Nothing
                Dim editCheckbox As CheckBox = Nothing
                Dim editDate As DateTimePicker = Nothing
                Dim editCheckedListBox As CheckedListBox = Nothing
                Dim editTreeView As TreeView = Nothing


                ' determine cell properties using PM control
                Dim pmctl As PMControl = PMDesc.GetPMControl((Me.ActiveCell))
                ' Cells without a PMControl get no editor.
                If pmctl Is Nothing Then Return
                ' A read-only opening of an empty or hyperlink control shows nothing.
                If isReadOnly AndAlso (pmctl.IsEmpty OrElse pmctl.IsHyperlink) Then
                    Return
                End If

                Dim ctlType As PMControlType = pmctl.Type

                ' Varchar text boxes open even in read-only mode, as a read-only box with scroll
                ' bars so long text can still be read.
                Dim alwaysEditableControl As Boolean = (ctlType = PMControlType.TEXTBOX AndAlso pmctl.ColumnType = PMColumnType.type_varchar) ' make allways editable

                _readOnlyMode = isReadOnly

                ' In read-only mode only multiple lists and varchar text boxes go further; every
                ' other type returns before a control is created.
                If _readOnlyMode AndAlso Not pmctl.IsMultipleList AndAlso Not (alwaysEditableControl) Then Return

                ' create control 
                Select Case ctlType
                    Case PMControlType.TEXTBOX
                        EditTextBox = New TextBox()
                        Me.myEditControl = EditTextBox
                        With EditTextBox
                            ' The cell alignment is mapped to the TextBox alignment by enum name
                            ' for Left, Right and Center; every other sheet alignment falls back
                            ' to Left.
                            Select Case Me.ActiveCell.HorizontalAlignment
                                Case HAlign.Left, HAlign.Right, HAlign.Center
                                    .TextAlign = CommonUtility.String2Enum(GetType(HorizontalAlignment), Me.ActiveCell.HorizontalAlignment.ToString, 0)
                                Case Else
                                    .TextAlign = HorizontalAlignment.Left
                            End Select
                            .BorderStyle = BorderStyle.FixedSingle
                            ' Word wrap is off, and Return and Tab are accepted so they reach
                            ' EditKeyDown, where they commit; Alt+Enter inserts a line break
                            ' instead.
                            .Multiline = True : .WordWrap = False
                            .AcceptsReturn = True : .AcceptsTab = True
                            ' A size of zero or less leaves MaxLength at 0, the framework's value
                            ' for no limit.
                            .MaxLength = If(pmctl.Size > 0, pmctl.Size, 0)
                            .ScrollBars = If(pmctl.Type = PMControlType.TEXTBOX AndAlso pmctl.ColumnType = PMColumnType.type_varchar, ScrollBars.Both, ScrollBars.None)
                            .ReadOnly = _readOnlyMode
                            ' A read-only box without scroll bars is disabled entirely, while a
                            ' read-only varchar box stays enabled so its text can be scrolled.
                            .Enabled = Not (_readOnlyMode AndAlso .ScrollBars = ScrollBars.None)
                        End With

                    Case PMControlType.MULTIPLELIST
                        editListBox = New ListBox()
                        Me.myEditControl = editListBox
                        With editListBox
                            .BorderStyle = BorderStyle.FixedSingle
                        End With

                    Case PMControlType.CALENDAR
                        editDate = New DateTimePicker()
                        Me.myEditControl = editDate
                        editDate.Format = DateTimePickerFormat.Short
                        editDate.Enabled = Not isReadOnly

                    Case PMControlType.CHECKBOX
                        editCheckbox = New CheckBox()
                        Me.myEditControl = editCheckbox
                        editCheckbox.Enabled = Not (isReadOnly)

                    Case PMControlType.COMBOLIST
                        listCombobox = New ComboBox()
                        Me.myEditControl = listCombobox
                        listCombobox.DropDownStyle = ComboBoxStyle.DropDownList
                        listCombobox.Enabled = Not (isReadOnly)

                    Case PMControlType.CHECKEDLISTBOX
                        editCheckedListBox = New CheckedListBox
                        Me.myEditControl = editCheckedListBox
                        editCheckedListBox.BorderStyle = BorderStyle.FixedSingle
                        editCheckedListBox.CheckOnClick = True

                    Case PMControlType.TREEVIEW
                        editTreeView = New TreeView
                        ' The tag carries the PMControl so the drag-and-drop handlers can save a
                        ' rearranged tree back to it.
                        editTreeView.Tag = pmctl
                        editTreeView.AllowDrop = True
                        Me.myEditControl = editTreeView

                End Select


                ' get value list
                Dim ValueList As List(Of String) = Nothing
                ' Without an entry for this control ValueList stays Nothing; the combo and
                ' checked-list fills below then throw, and the Catch removes the editor.
                If Me.ValidationListAddress.ContainsKey(pmctl.ControlName) Then
                    ValueList = Me.ValidationListAddress(pmctl.ControlName).Values.ToList()
                End If

                ' fill control
                Select Case ctlType
                    ' An editable box starts from the stored code; a read-only one shows the
                    ' cell's displayed text.
                    Case PMControlType.TEXTBOX
                        If isReadOnly Then
                            EditTextBox.Text = text
                        Else
                            EditTextBox.Text = pmctl.Code
                        End If

                    Case PMControlType.COMBOLIST
                        listCombobox.Items.AddRange(ValueList.ToArray())
                        ' If the current value is not among the items, no item is selected.
                        listCombobox.SelectedItem = pmctl.Value ' set current value

                    Case PMControlType.CHECKEDLISTBOX
                        With editCheckedListBox
                            .BeginUpdate()
                            ' Index 0 is always the "All" entry and the real values start at index
                            ' 1; CheckedListBox_ItemCheck and MyControlLostFocus depend on that
                            ' layout.
                            .Items.Add("All")
                            .Items.AddRange(ValueList.ToArray())

                            ' When the control holds fewer values than the list offers, the
                            ' matching items are checked one by one; with three options and one
                            ' stored value, only that item is checked. When the counts are equal,
                            ' only "All" is checked, and because the ItemCheck handler is attached
                            ' later, items 1 to n stay unchecked on screen.
                            If (ValueList.Count <> pmctl.Values.Count) Then
                                For index1 As Integer = 0 To editCheckedListBox.Items.Count - 1
                                    If pmctl.ContainsValue(editCheckedListBox.Items(index1)) Then
                                        editCheckedListBox.SetItemChecked(index1, True)
                                    End If
                                Next
                            Else
                                editCheckedListBox.SetItemCheckState(0, CheckState.Checked)
                            End If

                            .EndUpdate()
                        End With
                    Case PMControlType.MULTIPLELIST
                        With editListBox
                            .BeginUpdate()
                            ' Each code and text pair becomes a ListBoxItem that shows its text
                            ' and keeps its code for removal; the last item is selected so Delete
                            ' acts on it at once.
                            For Each kvp As KeyValuePair(Of Object, Object) In pmctl.CodesAndValues
                                editListBox.Items.Add(New ListBoxItem(kvp.Key, kvp.Value))
                            Next
                            If .Items.Count > 0 Then
                                .SelectedIndex = .Items.Count - 1
                            End If
                            .EndUpdate()
                        End With
                    Case PMControlType.CALENDAR
                        ' A missing value, or the sentinel date on a project control, opens the
                        ' picker on today's date instead.
                        If pmctl.Value Is Nothing OrElse (pmctl.IsProjectControl AndAlso _
                                                      Convert.ToDateTime(pmctl.Value) = #1/1/1900#) Then _
                                                      editDate.Value = Date.Today Else editDate.Value = Convert.ToDateTime(pmctl.Value)
                    Case PMControlType.CHECKBOX
                        ' Value is converted to Boolean implicitly under Option Strict Off.
                        editCheckbox.Checked = pmctl.Value
                    Case PMControlType.TREEVIEW
                        pmctl.LoadTree(editTreeView)
                    Case Else
                        ' Control types without a fill branch get no editor.
                        Return
                End Select

                ' define edit control properties as equal to the original cell
                Dim style As FontStyle = FontStyle.Regular
                If Me.ActiveCell.Font.Bold Then style = style Or FontStyle.Bold
                If Me.ActiveCell.Font.Italic Then style = style Or FontStyle.Italic
                If Me.ActiveCell.Font.Underline Then style = style Or FontStyle.Underline
                ' The font is scaled by the sheet zoom so the editor text matches what is drawn: a
                ' 10 pt cell at 150% zoom gives a 15 pt editor font.
                Dim vfaktor As Single = Me.ActiveCell.Font.Size
                vfaktor = (vfaktor * Me.ActiveWorksheet.WindowInfo.Zoom) / 100 ' calculate 
                Dim apmFont As New Drawing.Font(Me.ActiveCell.Font.Name, vfaktor, style, System.Drawing.GraphicsUnit.Point, 0)
                Me.myEditControl.Font = apmFont

                ' Cell colors are copied only when the cell has a fill; otherwise the editor keeps
                ' the framework's default colors.
                If Me.ActiveCell.Interior.Color <> SpreadsheetGear.Colors.Transparent Then
                    Me.myEditControl.BackColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(Me.ActiveCell.Interior.Color)
                    Me.myEditControl.ForeColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(Me.ActiveCell.Font.Color)
                End If

                ' repaint and put on a position and show
                EnterEditMode(Me._editMode)
                RepaintTextBox()
                ' Adding the editor to the view makes its Location relative to the view; Select
                ' gives it the focus, so the LostFocus wired below later commits it.
                Me.Controls.Add(Me.myEditControl)
                Me.myEditControl.Select()

                ' assign control event handlers
                Select Case ctlType
                    Case PMControlType.TEXTBOX
                        AddHandler EditTextBox.KeyDown, AddressOf EditKeyDown
                        AddHandler EditTextBox.LostFocus, AddressOf MyControlLostFocus
                        AddHandler EditTextBox.DoubleClick, AddressOf TextBox_DoubleClick
                        ' Integer and float columns get key filters that drop characters which
                        ' cannot form a number.
                        If pmctl.ColumnType = PMColumnType.type_integer Then AddHandler EditTextBox.KeyPress, AddressOf IntegerTextBoxKeyPress
                        If pmctl.ColumnType = PMColumnType.type_float Then AddHandler EditTextBox.KeyPress, AddressOf FloatTextBoxKeyPress

                    Case PMControlType.MULTIPLELIST
                        AddHandler editListBox.LostFocus, AddressOf MyControlLostFocus
                        AddHandler editListBox.KeyUp, AddressOf ListBox_KeyUp
                        AddHandler editListBox.DoubleClick, AddressOf ListBox_DoubleClick

                    Case PMControlType.CALENDAR
                        ' The calendar commits when its drop-down closes, and when the focus leaves it for
                        ' another control (Mono's picker raises no CloseUp; its drop-down, a window of its
                        ' own, takes the focus without leaving the picker).
                        AddHandler editDate.CloseUp, AddressOf MyControlLostFocus
                        AddHandler editDate.Leave, AddressOf MyControlLostFocus

                    Case PMControlType.CHECKBOX
                        ' A check box commits on its first change, and also on losing the focus
                        ' unchanged.
                        AddHandler editCheckbox.CheckedChanged, AddressOf MyControlLostFocus
                        AddHandler editCheckbox.LostFocus, AddressOf MyControlLostFocus
                    Case PMControlType.COMBOLIST
                        ' A combo commits as soon as a different entry is chosen.
                        AddHandler listCombobox.SelectedIndexChanged, AddressOf MyControlLostFocus
                        AddHandler listCombobox.LostFocus, AddressOf MyControlLostFocus
                    Case PMControlType.CHECKEDLISTBOX
                        AddHandler editCheckedListBox.ItemCheck, AddressOf CheckedListBox_ItemCheck
                        AddHandler editCheckedListBox.LostFocus, AddressOf MyControlLostFocus

                    Case PMControlType.TREEVIEW
                        AddHandler editTreeView.LostFocus, AddressOf MyControlLostFocus
                        AddHandler editTreeView.KeyUp, AddressOf TreeView_KeyUp
                        AddHandler editTreeView.AfterSelect, AddressOf TreeView_AfterSelect
                        AddHandler editTreeView.DragDrop, AddressOf TreeView_DragDrop
                        AddHandler editTreeView.DragEnter, AddressOf TreeView_DragEnter
                        AddHandler editTreeView.DragOver, AddressOf TreeView_DragOver
                        AddHandler editTreeView.MouseDown, AddressOf TreeView_MouseDown
                        AddHandler editTreeView.MouseUp, AddressOf TreeView_MouseUp
                        AddHandler editTreeView.ItemDrag, AddressOf TreeView_ItemDrag

                End Select
            End If
        Catch ex As Exception
            ' Any failure while building removes the partly built editor before the error is
            ' reported.
            Me.CancelEditMode()
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub


    Public Sub RepaintTextBox()
        ' Runs only while an editor is open and not already being positioned; the view can call it
        ' again after scrolling or resizing.
        If _editMode And Not (RepaintBusy) Then
            Try
                Dim vr, vc, vscrollcol, vscrollrow As Integer
                vr = Me.ActiveCell.Row
                vc = Me.ActiveCell.Column
                RepaintBusy = True
                ' The scroll origin is read from the scrolling pane: the only pane when unsplit,
                ' Item(1) with two panes, and Item(3), the lower right pane, with four.
                Select Case Me.ActiveWorksheet.WindowInfo.Panes().Count
                    Case 1 'unsplit worksheet
                        vscrollrow = Me.ActiveWorksheet.WindowInfo.ScrollRow
                        vscrollcol = Me.ActiveWorksheet.WindowInfo.ScrollColumn
                    Case 2 'vertically or horizontally split worksheet
                        vscrollrow = Me.ActiveWorksheet.WindowInfo.Panes().Item(1).ScrollRow
                        vscrollcol = Me.ActiveWorksheet.WindowInfo.Panes().Item(1).ScrollColumn
                    Case 4 'horizontally and vertically split worksheet
                        vscrollrow = Me.ActiveWorksheet.WindowInfo.Panes().Item(3).ScrollRow
                        vscrollcol = Me.ActiveWorksheet.WindowInfo.Panes().Item(3).ScrollColumn
                End Select

                ' calculate properties of edit control
                Dim ws As Integer = Me.ActiveWorksheet.WindowInfo.SplitRows
                Dim wc As Integer = Me.ActiveWorksheet.WindowInfo.SplitColumns

                Dim r1x, r1y, r3x, r3y, r1hx, r1hy, r2hx, r2hy, h, w As Double
                Dim x, y As Integer
                ' Four pixel points are measured: the top-left of the active cell, the corner just
                ' past its merge area, the scroll origin and the split origin.
                RangeToLocation(vr, vc, r1x, r1y)
                RangeToLocation(vr + Me.ActiveCell.MergeArea.RowCount, vc + Me.ActiveCell.MergeArea.ColumnCount, r3x, r3y)
                RangeToLocation(vscrollrow, vscrollcol, r1hx, r1hy)
                RangeToLocation(ws, wc, r2hx, r2hy)
                'vanaf deze stap is er een xx-kolom scroll/zoom/xsplit probleem
                If ws = 0 Or vr < ws Then
                    r1hy = 0
                    r2hy = 0
                End If
                If wc = 0 Or vc < wc Then
                    r1hx = 0
                    r2hx = 0
                End If
                If _editMode Then
                    ' Height is bottom minus top, and width gets one extra pixel. The position
                    ' moves the cell from the scroll origin to the split origin: with the scroll
                    ' origin at 300 and the split at 60, a cell measured at 340 is placed at 340 -
                    ' 300 + 60 = 100.
                    h = r3y - r1y
                    w = r3x - Math.Max(r1x, 0) + 1
                    y = r1y - r1hy + r2hy
                    ' An editor that would reach past the bottom is cut off above the horizontal
                    ' scroll bar: in a 400-pixel view with y = 390, a 17-pixel bar leaves h = -7.
                    If y + h > Me.Height Then
                        h = Me.Height - y - If(ActiveWorkbookWindowInfo.DisplayHorizontalScrollBar, SystemInformation.HorizontalScrollBarHeight, 0)
                    End If
                    ' x never goes below 0, and an editor that would reach past the right edge is
                    ' cut off before the vertical scroll bar.
                    x = Math.Max(CInt(r1x - r1hx + r2hx), 0)
                    If x + w > Me.Width Then
                        w = Me.Width - x - If(ActiveWorkbookWindowInfo.DisplayVerticalScrollBar, SystemInformation.VerticalScrollBarWidth, 0)
                    End If

                    ' scholing c/o ComboList en CheckedListBox
                    If TypeOf (myEditControl) Is CheckedListBox Then
                        ' A checked list gets five times the cell height so several entries are
                        ' visible, and a plain list box gets five extra pixels.
                        h *= 5
                    ElseIf TypeOf (Me.myEditControl) Is ListBox Then
                        h += 5
                    ElseIf TypeOf (Me.myEditControl) Is TextBox Then
                        With DirectCast(Me.myEditControl, TextBox)
                            ' A varchar box with scroll bars gets taller by one bar height when it
                            ' is shorter than font size plus bar; with 15 pt and a 17-pixel bar,
                            ' any height below 32 gains 17.
                            If .ScrollBars = ScrollBars.Both AndAlso h < Me.myEditControl.Font.Size + SystemInformation.HorizontalScrollBarHeight Then
                                h = h + SystemInformation.HorizontalScrollBarHeight
                            End If
                        End With
                    End If

                    Me.myEditControl.Location = New Point(x, y)
                    Me.myEditControl.Size = New Size(w, h)
                    Me.myEditControl.Update()
                End If
            Catch ex As Exception
                ' The error goes back to the caller, and Finally still clears RepaintBusy so later
                ' repaints are not blocked.
                Throw ex
            Finally
                RepaintBusy = False
            End Try
        End If
    End Sub


    <Diagnostics.DebuggerStepThrough()> Private Sub EditKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            Dim edittext As TextBox = CType(sender, TextBox)
            Dim changeCell As Boolean = False

            ' Alt+Enter appends a line break after the selected text, keeping the selection rather
            ' than replacing it, and does not commit.
            If e.Alt AndAlso e.KeyCode = Keys.Enter Then
                ' alt-enter, so you can insert line feeds in edit mode
                With edittext
                    .SelectedText &= vbCrLf
                End With
                e.Handled = True
                Return
            End If

            Select Case e.KeyCode
                ' Return and Tab commit through MyControlLostFocus, whose True result marks the
                ' edit as finished.
                Case Keys.Return, Keys.Tab
                    changeCell = EditLostFocus(sender, Nothing)
                ' Escape drops the edit without raising MyEndEdit and disposes the text box, which
                ' also takes it off the view.
                Case Keys.Escape
                    Me.LeaveEditMode()
                    edittext.Dispose()
            End Select

            If changeCell Then
                ' A committed Tab is handed to the base view, which moves the selection unless
                ' OwnArrowHandling is set; a committed Return keeps the cell.
                If Not Behavior.OwnArrowHandling Then
                    Select Case e.KeyCode
                        Case Keys.Tab
                            MyBase.OnKeyDown(e)
                        Case Keys.Up, Keys.Down, Keys.Right, Keys.Left
                            MyBase.OnKeyDown(e)
                        Case Keys.Prior, Keys.[Next], Keys.Home, Keys.[End]
                            MyBase.OnKeyDown(e)
                    End Select
                End If
            End If
            ' Raised after every key-down in the box, including ordinary characters.
            RaiseEvent MyFinalEdit(Me, Nothing)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    Private Function EditLostFocus(ByVal sender As Object, ByVal e As System.EventArgs) As Boolean
        Return MyControlLostFocus(sender, e)
    End Function

    ' check modification and raise EndEdit event
    Public Function MyControlLostFocus(ByVal sender As Object, ByVal e As System.EventArgs) As Boolean
        Try
            Dim modified As Boolean = False
            ' LeaveEditMode runs first, so the second of two commit events (a combo's selection
            ' change and then its LostFocus, or the LostFocus caused by removing the control)
            ' finds _editMode False and does nothing.
            If _editMode Then
                LeaveEditMode()
                ' Read-only editors return False without raising anything; Finally still removes
                ' them.
                If _readOnlyMode Then Return False ' no action in readonly mode
                ' The displayed cell text, with Nothing turned into an empty string, is what a
                ' combo's new choice is compared with.
                Dim curval As String = If(CommonUtility.IsNothing(Me.ActiveCell.Text), String.Empty, Me.ActiveCell.Text)
                Dim evp As New myEventParams
                Dim pmctl As PMControl = PMDesc.GetPMControl(Me.ActiveCell)
                evp.range = Me.ActiveCell

                If Not pmctl Is Nothing Then
                    Select Case pmctl.Type
                        Case PMControlType.TEXTBOX
                            ' The text is compared with the stored code, an empty string when
                            ' there is none, and the new text becomes the single value.
                            If If(pmctl.Code, "").ToString <> Me.myEditControl.Text Then
                                modified = True
                                evp.values.Add(Me.myEditControl.Text)
                            End If
                        Case PMControlType.CALENDAR
                            Dim pmDateControl As DateTimePicker = DirectCast(Me.myEditControl, DateTimePicker)
                            ' Any difference in the full date and time counts as a change.
                            If Date.Compare(pmctl.Value, pmDateControl.Value) <> 0 Then
                                modified = True
                                evp.values.Add(pmDateControl.Value)
                            End If
                        Case PMControlType.CHECKBOX
                            Dim chk As CheckBox = DirectCast(Me.myEditControl, CheckBox)
                            ' The stored code is read as a Boolean and compared with the box.
                            If CBool(pmctl.Code) <> chk.Checked Then
                                modified = True
                                evp.values.Add(chk.Checked)
                            End If
                        Case PMControlType.COMBOLIST
                            Dim cbx As ComboBox = DirectCast(Me.myEditControl, ComboBox)
                            Dim newval As String = cbx.SelectedItem
                            If curval <> newval Then
                                modified = True
                                ' The chosen text is mapped back to its code; when no entry
                                ' matches, as with no selection, FirstOrDefault gives Nothing and
                                ' that is sent as the value.
                                Dim newCode As String = ValidationListAddress(pmctl.ControlName).Where(Function(x) x.Value = newval).Select(Function(x) x.Key).FirstOrDefault
                                evp.values.Add(newCode)
                            End If
                        Case PMControlType.CHECKEDLISTBOX
                            Dim clbx As CheckedListBox = DirectCast(Me.myEditControl, CheckedListBox)
                            ' A change is assumed whenever a row is selected or the control
                            ' already held codes. With "All" checked a single Nothing is sent to
                            ' stand for every entry; otherwise one code is sent per checked item,
                            ' so with All, A and B listed and only B checked the values are B's
                            ' code. With nothing checked, the values list is empty.
                            modified = (clbx.SelectedItems.Count <> 0 OrElse pmctl.Codes.Count <> 0)
                            If modified Then
                                If clbx.GetItemCheckState(0) <> CheckState.Checked Then
                                    If clbx.CheckedItems.Count > 0 Then
                                        For Each newVal2 In clbx.CheckedItems
                                            Dim newVal As String = newVal2.ToString
                                            ' First throws when a checked text has no code, which
                                            ' leads to the Catch and a False result.
                                            Dim newCode As String = ValidationListAddress(pmctl.ControlName).Where(Function(x) x.Value = newVal).Select(Function(x) x.Key).First
                                            evp.values.Add(newCode)
                                        Next
                                    End If
                                Else
                                    evp.values.Add(Nothing)
                                End If
                            End If
                    End Select

                    If modified Then
                        RaiseEvent MyEndEdit(Me, evp)
                    End If
                End If
            End If
            ' True is returned whether or not anything changed; False only for read-only editors
            ' or after an error. Finally removes the editor in every case.
            Return True
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
            Return False
        Finally
            Me.CancelEditMode()
        End Try
    End Function

    ''' <summary>
    ''' Removes the editor without reporting anything; it is used on commit, on failure, on
    ''' sheet-tab change and when EnabledEditMode is set. The control is taken off the view but not
    ''' disposed, and any error is ignored.
    ''' </summary>
    Public Sub CancelEditMode()
        Try
            LeaveEditMode()
            If Not myEditControl Is Nothing Then
                Me.Controls.Remove(myEditControl)
                myEditControl = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnDragOver(ByVal drgevent As DragEventArgs)
        Try
            ' While editing is disabled the view takes no part in drags, not even passing them to
            ' the base view.
            If Not EnabledEditMode Then Return
            Dim x As Double = 0
            Dim y As Double = 0
            ' Whether the cell under the cursor accepts the data is decided anew on every move;
            ' without a callback, every drop is refused and the marker hidden.
            If Behavior.OnDropableDestination IsNot Nothing Then
                Me.OnDropableDestination(drgevent, Nothing)
            Else
                ShiftPanel.Visible = False
                drgevent.Effect = DragDropEffects.None
            End If
            MyBase.OnDragOver(drgevent)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnDragDrop(ByVal drgevent As DragEventArgs)
        Try
            If Not EnabledEditMode Then Return
            ShiftPanel.Visible = False
            drgevent.Effect = DdE
            Dim Selection As IRange = Nothing

            ' The base view gets a left-button release at point (0, 0) before the drop is
            ' evaluated.
            Dim mevs As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
            MyBase.OnMouseUp(mevs)

            If Behavior.OnDropableDestination IsNot Nothing Then

                ' The drop is checked again against the cell under the cursor, which is returned
                ' through Selection.
                If Me.OnDropableDestination(drgevent, Selection) Then
                    ShiftPanel.Visible = False
                    drgevent.Effect = DdE

                    Dim completed As Boolean
                    ' completed starts False, so the drop counts as done only when a handler sets
                    ' it.
                    RaiseEvent MyDragDrop(Me, drgevent.Data, Selection, completed)
                    If Not completed Then
                        drgevent.Effect = DragDropEffects.None
                    End If
                    DraggedObject = Nothing
                End If

            End If

            MyBase.OnDragDrop(drgevent)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the behavior callback whether the cell under the mouse may be dragged; with editing
    ''' disabled, or after any error, the answer is False.
    ''' </summary>
    <Diagnostics.DebuggerStepThrough()> Private Function OnDragableObject() As Boolean
        Try
            If Not EnabledEditMode Then Return False
            Dim Selection As IRange = Nothing

            Dim localXY As Point = Me.PointToClient(System.Windows.Forms.Cursor.Position)
            Selection = Me.LocationToRange(localXY)

            Return Behavior.OnDragableObject.Invoke(Selection)

        Catch ex As System.Exception
            CommonUtility.HandleGeneralError(ex, False, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the cursor into a cell, lets the behavior callback accept it and choose a
    ''' DropPosition, then places ShiftPanel to show where the data will go. It returns True only
    ''' when the callback accepts.
    ''' </summary>
    <Diagnostics.DebuggerStepThrough()> Private Function OnDropableDestination(ByVal drgevent As DragEventArgs, Optional ByRef Selection As IRange = Nothing) As Boolean
        Try
            If Not EnabledEditMode Then Return False
            Dim range As IRange = Nothing
            Dim row As Integer = 0
            Dim col As Integer = 0


            Dim clientXY As Point = Me.PointToClient(System.Windows.Forms.Cursor.Position)
            range = Me.LocationToRange(clientXY)

            ' Outside any cell LocationToRange gives Nothing; the marker is then left as it was
            ' and False is returned.
            If Not IsNothing(range) Then ' bugg by click far right of special scroll cell      

                ' get cell of dropped position
                Selection = range
                ' If the callback does not set it, the position stays at Above, the first enum
                ' member.
                Dim PositionToDrop As DropPosition
                ' check this is allowed then move
                If Behavior.OnDropableDestination.Invoke(drgevent.Data, range, PositionToDrop) Then

                    col = range.Column
                    row = range.Row

                    ' decide where to put the shift panel en the selection range
                    Dim x As Double
                    Dim y As Double
                    Select Case PositionToDrop
                        ' Above and Left are measured from the cell's top-left corner, and Below
                        ' and Right from the corner of the next row and column.
                        Case DropPosition.Above, DropPosition.Left
                            Me.RangeToLocation(row, col, x, y)
                        Case DropPosition.Below, DropPosition.Right
                            Me.RangeToLocation(row + 1, col + 1, x, y)

                        Case DropPosition.HorizontalMiddle
                            '  the control is to be put in the location
                            '  that cell will lose its contents

                            '  so highlight the cell itself...
                            Me.RangeToLocation(row, col, x, y)

                            Dim y2 As Double
                            Me.RangeToLocation(row + 1, col + 1, Nothing, y2)

                            ' The middle case uses the vertical midpoint of the cell: a top of 100
                            ' and a next-row top of 120 give 110.
                            y = (y + y2) / 2
                    End Select

                    ' higlight the target cell ie selection or cell below null cell
                    If Me.ActiveWorksheetWindowInfo.Panes.Count = 4 Then ' Split-Worksheet
                        Dim deltay, deltax As Double
                        Me.RangeToLocation(Me.ActiveWorksheetWindowInfo.SplitRows, Me.ActiveWorksheetWindowInfo.SplitColumns, deltax, deltay, RangeLocationFlags.VisibleOnly)
                        Dim deltay2, deltax2 As Double
                        Me.RangeToLocation(Me.ActiveWorksheetWindowInfo.Panes(3).ScrollRow, Me.ActiveWorksheetWindowInfo.Panes(3).ScrollColumn, deltax2, deltay2, RangeLocationFlags.VisibleOnly)
                        x = x + deltax - deltax2
                        y = y + deltay - deltay2
                    ElseIf Me.ActiveWorksheetWindowInfo.Panes.Count = 2 Then ' Split-Worksheet
                        Dim deltahx, deltahy As Double
                        Me.RangeToLocation(Me.ActiveWorksheetWindowInfo.SplitRows, Me.ActiveWorksheetWindowInfo.SplitColumns, deltahx, deltahy, RangeLocationFlags.None)
                        Dim deltavx, deltavy As Double
                        Me.RangeToLocation(Me.ActiveWorksheetWindowInfo.Panes(1).ScrollRow, Me.ActiveWorksheetWindowInfo.Panes(1).ScrollColumn, deltavx, deltavy, RangeLocationFlags.None)
                        x = x + deltahx - deltavx
                        y = y + deltahy - deltavy
                    End If

                    Select Case PositionToDrop
                        ' For vertical positions the marker covers the whole merged target cell,
                        ' placed at that cell's own corner rather than at the point computed
                        ' above, and sized from its Width and Height multiplied by the factors
                        ' shown.
                        Case DropPosition.Above, DropPosition.Below, DropPosition.HorizontalMiddle
                            Dim deltahx, deltahy As Double
                            Me.RangeToLocation(Selection.EntireMergeArea.Row, Selection.EntireMergeArea.Column, deltahx, deltahy, RangeLocationFlags.None)

                            ShiftPanel.Size = New Size(Selection.EntireMergeArea.Width * 1.33, (Selection.EntireMergeArea.Height) * 1.3)
                            ShiftPanel.Location = New Point(deltahx, deltahy)

                        Case DropPosition.Left, DropPosition.Right
                            ' For Left and Right the marker is a 4-pixel bar down the full height
                            ' of the view at the computed x.
                            ShiftPanel.Size = New Drawing.Size(4, Me.Height)
                            ShiftPanel.Location = New Point(x, 0)
                    End Select

                    ShiftPanel.Visible = True
                    drgevent.Effect = DdE
                    Return True
                End If ' can drop

                ' not on proper cell
                ShiftPanel.Visible = False
                drgevent.Effect = DragDropEffects.None
            End If

            Return False
        Catch ex As System.Exception
            CommonUtility.HandleGeneralError(ex, False, "")
            Return False
        End Try
    End Function

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnDragLeave(ByVal e As System.EventArgs)
        Try
            If Not EnabledEditMode Then Return
            ' The marker is hidden and the base view gets a synthetic left-button release, as on a
            ' drop.
            ShiftPanel.Visible = False
            MyBase.OnDragLeave(e)

            Dim mevs As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
            MyBase.OnMouseUp(mevs)

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    <Diagnostics.DebuggerStepThrough()> Protected Overrides Sub OnDragEnter(ByVal drgevent As DragEventArgs)
        Try
            If Not EnabledEditMode Then Return
            Dim x As Double = 0
            Dim y As Double = 0
            If Behavior.OnDropableDestination IsNot Nothing Then
                Me.OnDropableDestination(drgevent, Nothing)
            Else
                ShiftPanel.Visible = False
                drgevent.Effect = DragDropEffects.None
            End If
            MyBase.OnDragEnter(drgevent)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' In OwnEdit mode a double-click opens no editor of the base view: it is noted for the mouse-up
    ''' that follows, which raises MyDoubleClick; the first click has opened the sheet's own editor.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        If Behavior.OwnEdit Then
            DoubleClicked = True
        Else
            MyBase.OnMouseDoubleClick(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Try
            ' Base handling runs first, and the editor is then built for whatever the active cell
            ' is afterwards.
            MyBase.OnMouseUp(e)
            DraggedObject = Nothing

            ' With editing disabled, every mouse-up tries to open a read-only viewer;
            ' CreateMyControl shows one only for varchar text boxes and multiple lists.
            If Not EnabledEditMode Then
                CreateMyControl(Me.ActiveCell.Text, True)
                Return
            End If

            ' Only a single left click on an unlocked cell with no editor open creates an editable
            ' editor.
            If (e.Clicks = 1) AndAlso (e.Button = MouseButtons.Left) AndAlso Not (Me.ActiveCell.Locked) AndAlso Not (_editMode) Then

                CreateMyControl(Me.ActiveCell.Text, False)

            End If

            If Behavior.OwnEdit Then
                ' A double-click noted by OnMouseDoubleClick is reported once here, then the flag
                ' is cleared.
                If DoubleClicked Then
                    DoubleClicked = False
                    Dim params2 As New myEventParams
                    RaiseEvent MyDoubleClick(Me, params2)
                End If

                RaiseEvent MyFinalEdit(Me, Nothing)
            End If

        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets whatever flag is passed by reference; CreateMyControl passes _editMode.
    ''' </summary>
    Private Sub EnterEditMode(ByRef EditOrListMode As Boolean)
        EditOrListMode = True
    End Sub

    ''' <summary>
    ''' Only clears the flag; the editor stays on the view until CancelEditMode removes it.
    ''' </summary>
    Private Sub LeaveEditMode()
        _editMode = False
    End Sub

    ''' <summary>
    ''' True while CheckedListBox_ItemCheck is changing items itself, so the ItemCheck events raised
    ''' by those SetItemChecked calls return at once.
    ''' </summary>
    Private updating As Boolean
    ''' <summary>
    ''' Keeps the "All" entry at index 0 in step with the rest; ItemCheck fires before the clicked
    ''' item's own state changes.
    ''' </summary>
    Private Sub CheckedListBox_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs)
        If updating Then Return
        ' Cast the sender to a CheckedListBox
        Dim CheckedList As CheckedListBox = DirectCast(sender, CheckedListBox)
        ' Suspend painting of the list
        CheckedList.BeginUpdate()
        ' Here we set a boolean to let the handle know if the
        ' the operation is still running
        updating = True
        ' With All, A and B listed, checking All checks A and B, and unchecking All unchecks both.
        If e.Index = 0 AndAlso e.NewValue = CheckState.Checked Then
            ' Check every item in the CheckedListBox
            For i = 1 To CheckedList.Items.Count - 1
                CheckedList.SetItemChecked(i, True)
            Next
        ElseIf e.Index = 0 AndAlso e.NewValue = CheckState.Unchecked Then
            ' Uncheck every item in the CheckedListBox
            For i = 1 To CheckedList.Items.Count - 1
                CheckedList.SetItemChecked(i, False)
            Next
        Else
            ' Any change to a real item unchecks "All", even checking the last item that was still
            ' unchecked.
            CheckedList.SetItemChecked(0, False)
        End If
        ' Then end the Update initiated by BeginUpdate
        CheckedList.EndUpdate()
        ' And set the boolean to False
        updating = False
    End Sub

    ''' <summary>
    ''' Passes the active cell, not the text box, to the handlers.
    ''' </summary>
    Private Sub TextBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent TextBoxDoubleClick(Me.ActiveCell)
    End Sub

    ''' <summary>
    ''' Lets digits and control characters such as Backspace through and rejects anything else by
    ''' setting Handled. A minus is allowed at any position when the text has none yet, or when the
    ''' existing minus lies inside the selection about to be replaced: "12" accepts it, while "-12"
    ''' refuses it unless "-1" is selected.
    ''' </summary>
    Private Sub IntegerTextBoxKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not Char.IsDigit(e.KeyChar) Then
            If Char.IsControl(e.KeyChar) Then Return
            Dim edittext As TextBox = CType(sender, TextBox)
            If e.KeyChar = "-" Then
                If edittext.Text.IndexOf("-") >= 0 Then
                    If edittext.SelectedText.Contains(e.KeyChar) Then
                        Return
                    End If
                Else
                    Return
                End If
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub FloatTextBoxKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Not Char.IsDigit(e.KeyChar) Then
            If Char.IsControl(e.KeyChar) Then Return
            Dim edittext As TextBox = CType(sender, TextBox)
            ' The first character of the current culture's decimal separator is used.
            Dim sep As Char = CChar(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
            If e.KeyChar = "." OrElse e.KeyChar = "," Then
                ' Either '.' or ',' is turned into the culture separator, so typing '.' under a
                ' comma culture inserts ','.
                If e.KeyChar <> sep Then e.KeyChar = sep
            End If
            ' The separator and the minus each follow the rule of the integer filter: allowed
            ' once, or again only when the existing one is selected.
            If e.KeyChar = "-" OrElse e.KeyChar = sep Then
                If edittext.Text.IndexOf(e.KeyChar) >= 0 Then
                    If edittext.SelectedText.Contains(e.KeyChar) Then
                        Return
                    End If
                Else
                    Return
                End If
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub MyWorkbookView_ActiveTabChanged(ByVal sender As Object, ByVal e As ActiveTabChangedEventArgs) Handles Me.ActiveTabChanged
        ' Switching sheets drops any open editor without committing it.
        Me.CancelEditMode()
    End Sub


    ''' <summary>
    ''' Delete removes the selected entry from the PMControl at once, without any MyEndEdit. The
    ''' selection moves to the following entry, or to the previous one when the last was removed:
    ''' deleting index 2 of three selects index 1.
    ''' </summary>
    Private Sub ListBox_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If Not EnabledEditMode Then Return

        If e.KeyCode = Keys.Delete Then
            Dim lb As ListBox = DirectCast(sender, ListBox)
            Dim pmctl As PMControl = PMDesc.GetPMControl(Me.ActiveCell)
            If lb.SelectedIndex > -1 AndAlso Not pmctl Is Nothing Then
                Dim item As ListBoxItem = DirectCast(lb.SelectedItem, ListBoxItem)
                pmctl.RemoveValue(item.Code)
                lb.BeginUpdate()
                Dim index As Integer = lb.SelectedIndex
                lb.Items.RemoveAt(index)
                If index < lb.Items.Count Then
                    lb.SelectedIndex = index
                ElseIf lb.Items.Count > 0 Then
                    lb.SelectedIndex = index - 1
                End If
                lb.EndUpdate()
            End If
        End If
    End Sub

    Private Sub TreeView_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        RaiseEvent TreeViewKeyUp(sender, e)
    End Sub

    Private Sub ListBox_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
        RaiseEvent ListBoxDoubleClick(Me.ActiveCell)
    End Sub

    ''' <summary>
    ''' Writes a value into a protected sheet by lifting content protection only if it was on, then
    ''' putting it back.
    ''' </summary>
    Public Shared Sub SetRangeValue(ByVal functionName As String, ByVal targetRange As SpreadsheetGear.IRange, ByVal newValue As Object)
        Dim unprotected As Boolean = UnProtectContents(targetRange.Worksheet)
        targetRange.Value = newValue
        ProtectContents(targetRange.Worksheet, unprotected)
    End Sub
    ''' <summary>
    ''' Returns whether protection was on, and switches it off if so; pass the result to
    ''' ProtectContents to restore it.
    ''' </summary>
    Public Shared Function UnProtectContents(ByVal wsht As SpreadsheetGear.IWorksheet) As Boolean
        Dim result As Boolean = wsht.ProtectContents
        If result Then
            wsht.ProtectContents = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Turns protection on only when the flag is True, so a sheet that was unprotected stays
    ''' unprotected.
    ''' </summary>
    Public Shared Sub ProtectContents(ByVal wsht As SpreadsheetGear.IWorksheet, ByVal locked As Boolean)
        If locked Then
            wsht.ProtectContents = True
        End If
    End Sub

    Private Sub TreeView_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        Try
            Dim tw As TreeView = DirectCast(sender, TreeView)
            If Not tw.SelectedNode Is Nothing Then
                Dim pmctl As PMControl = PMDesc.GetPMControl(Me.ActiveCell)
                ' The selected node's Name is stored as the control's last selected code before
                ' the event is raised.
                If Not pmctl Is Nothing Then pmctl.LastSelectedCode = tw.SelectedNode.Name
            End If
            RaiseEvent TreeViewAfterSelect(Me.ActiveCell, sender, e)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub TreeView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        Try
            Dim tree As TreeView = DirectCast(sender, TreeView)
            ' Retrieve the client coordinates of the drop location.
            Dim targetPoint As Point = tree.PointToClient(New Point(e.X, e.Y))
            ' Retrieve the node at the drop location.
            Dim targetNode As TreeNode = tree.GetNodeAt(targetPoint)
            ' A drop outside any node changes nothing. Otherwise the dragged node is moved under
            ' the target, selected, and the whole tree is saved to the PMControl held in its Tag
            ' before TreeViewDragDrop is raised.
            If Not targetNode Is Nothing Then
                ' Retrieve the node that was dragged.
                Dim draggedNode As TreeNode = DirectCast(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
                ' Remove the node from its current location 
                ' and add it to the node at the drop location.
                tree.Nodes.Remove(draggedNode)
                targetNode.Nodes.Add(draggedNode)
                ' Save the tree
                tree.SelectedNode = draggedNode
                SaveTree(tree, DirectCast(tree.Tag, PMControl))
                RaiseEvent TreeViewDragDrop(sender, e, DirectCast(tree.Tag, PMControl))
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub TreeView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            ' Only TreeNode data, including convertible data, is accepted as a move; anything else
            ' is refused.
            If e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True) Then
                e.Effect = DragDropEffects.Move
                CurrentyDraggingTree = True
            Else
                e.Effect = DragDropEffects.None
                CurrentyDraggingTree = False
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub TreeView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Try
            Dim tree As TreeView = DirectCast(sender, TreeView)
            ' Retrieve the dragged node
            Dim draggedNode As TreeNode = DirectCast(e.Data.GetData("System.Windows.Forms.TreeNode"), TreeNode)
            ' Compute the location of the mouse pointer.
            Dim targetPoint As Point = tree.PointToClient(New Point(e.X, e.Y))
            ' Retrieve the node at the drop location.
            Dim parentNode As TreeNode = tree.GetNodeAt(targetPoint)
            ' Confirm that the target node isn't null (for example if you
            ' drag outside the control), that it is neither the dragged node
            ' nor its current parent, that it does not lie under an internal
            ' item, that a node with children is not dropped on an internal
            ' item and that you are not trying to move a node to a child node.
            If Not parentNode Is Nothing AndAlso Not draggedNode.Parent Is parentNode AndAlso Not draggedNode Is parentNode _
                AndAlso Not (Not parentNode.Parent Is Nothing AndAlso parentNode.Parent.Name = "-2") _
                AndAlso Not (parentNode.Name = "-2" AndAlso draggedNode.Nodes.Count > 0) Then
                ' Walks up from the target through its ancestors and refuses the drop if the
                ' dragged node appears among them.
                Do While (Not parentNode Is Nothing)
                    If parentNode Is draggedNode Then
                        e.Effect = DragDropEffects.None
                        Return
                    End If
                    parentNode = parentNode.Parent
                Loop
                ' Select th drop target effect.
                e.Effect = DragDropEffects.Move
            Else
                ' Cannot perfom a drop at this location.
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub
    Private CurrentyDraggingTree As Boolean
    ''' <summary>
    ''' Clears the drag flag that TreeView_ItemDrag and TreeView_DragEnter set.
    ''' </summary>
    Private Sub TreeView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        CurrentyDraggingTree = False
    End Sub

    Private Sub TreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Passes the active cell with the tree's own event so handlers know which cell the tree
        ' edits.
        RaiseEvent TreeViewMouseDown(Me.ActiveCell, sender, e)
    End Sub

    Private Sub TreeView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs)
        Try
            If Not EnabledEditMode Then Return
            Dim tree As TreeView = DirectCast(sender, TreeView)
            Dim curNode As TreeNode = DirectCast(e.Item, TreeNode)
            ' Nodes whose Name converts to a number below 1 cannot be dragged; a name that is not
            ' numeric throws in CInt and is reported by the Catch.
            If curNode Is Nothing OrElse CInt(curNode.Name) < 1 Then Return

            Dim moveEffect As DragDropEffects = DragDropEffects.Move
            CurrentyDraggingTree = True
            ' The TreeNode itself is the drag data, which TreeView_DragEnter recognizes by its
            ' type name.
            tree.DoDragDrop(e.Item, moveEffect)
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the tree depth-first and replaces the control's values with the result: each code
    ''' is "name;parentName", with "-1" for root nodes, and each value is the node text. A root "5"
    ''' with a child "7" gives codes "5;-1" and "7;5".
    ''' </summary>
    Public Shared Sub SaveTree(ByVal tw As TreeView, ByVal PMctl As PMControl)
        Dim codes As New List(Of Object)
        Dim values As New List(Of Object)
        For Each tn As TreeNode In tw.Nodes
            AddTreeCode(tn, codes, values)
        Next
        PMctl.AddValues(codes, values)
    End Sub

    Private Shared Sub AddTreeCode(ByVal tn As TreeNode, ByVal codes As List(Of Object), ByVal values As List(Of Object))
        ' Internal items are left out, but their children are still visited and keep the internal
        ' item's name as their parent.
        If Not TreeViewUtility.IsInternalTreeItem(CInt(tn.Name)) Then
            codes.Add(tn.Name & ";" & If(tn.Parent Is Nothing, "-1", tn.Parent.Name))
            values.Add(tn.Text)
        End If
        For Each childnode As TreeNode In tn.Nodes
            AddTreeCode(childnode, codes, values)
        Next
    End Sub

    Public ReadOnly Property IsPMControlActive() As Boolean
        Get
            ' True from the moment an editor is added until CancelEditMode clears the field.
            Return Not Me.myEditControl Is Nothing
        End Get
    End Property

    Public ReadOnly Property ActivePMControl() As Control
        Get
            Return Me.myEditControl
        End Get
    End Property

    Public Class ViewBehavior
        ''' <summary>
        ''' When True, keys, double-clicks and mouse-ups open the floating editors and raise events
        ''' instead of using the base view's editing.
        ''' </summary>
        Public OwnEdit As Boolean = False
        Public NoDoubleClick As Boolean = False
        Public OwnMouseWheel As Boolean = False
        ''' <summary>
        ''' When True, a Tab that committed an edit is not passed on to move the selection.
        ''' </summary>
        Public OwnArrowHandling As Boolean = False
        ''' <summary>
        ''' Decides for each drag position whether the data may land on the cell and, if so, where;
        ''' without it every drop is refused.
        ''' </summary>
        Public OnDropableDestination As DropableDestination = Nothing
        Public OnDragableObject As DragableObject = Nothing
        Public GetDragObject As DragObject = Nothing
    End Class
    Public Delegate Function DragableObject(ByVal SelectedRange As IRange) As Boolean
    Public Delegate Function DragObject() As DataObject
    ''' <summary>
    ''' Returns True to accept the drop and sets PositionToDrop through ByRef to choose how the
    ''' marker is drawn.
    ''' </summary>
    Public Delegate Function DropableDestination(ByVal data As IDataObject, ByVal selection As IRange, ByRef PositionToDrop As DropPosition) As Boolean
    Public Enum DropPosition
        Above
        Below
        HorizontalMiddle
        Left
        Right
    End Enum

    ''' <summary>
    ''' Event argument object passed by reference to handlers, so flags they set (handled) are read
    ''' back by the raiser after RaiseEvent returns.
    ''' </summary>
    Public Class myEventParams
        Public handled As Boolean = False
        Public range As IRange = Nothing
        Public deltarows As Integer = 0
        Public keyeventargs As KeyEventArgs = Nothing
        Public cancel As Boolean
        Public entry As String = ""
        ''' <summary>
        ''' Filled by MyControlLostFocus with the new value or codes; it may be empty, or hold a
        ''' single Nothing for "All".
        ''' </summary>
        Public values As New List(Of Object)
    End Class

    ''' <summary>
    ''' List box entry that shows its text through ToString and keeps its code for
    ''' PMControl.RemoveValue.
    ''' </summary>
    Private Structure ListBoxItem
        Public Code As Object
        Public Value As String

        Public Sub New(ByVal itemCode As Object, ByVal itemValue As String)
            Code = itemCode
            Value = itemValue
        End Sub

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Structure

End Class

' Converts Excel number and date formats between invariant (US) notation and the current
' application culture, wraps an optional progress notifier, and adapts the GUI interface for both
' desktop and web use. clGlobalization has two routes for number formats: plain text substitution
' of the decimal and group separators, and a round trip through two lazily created SpreadsheetGear
' workbooks, one invariant and one in the current culture, whose first cells are shared by every
' call. Date fields instead go through a table that maps named formats to culture patterns.
' clGuiWrapper forwards IGuiInterface calls to a desktop form when one is set. In web controller
' mode it builds ribbon control states itself and sends only those that changed since the previous
' call, keeping the last full state between calls.
Imports LorsaTro.Data
Imports System.Globalization
Imports LorsaTro.Common
Imports System.Runtime.CompilerServices
Imports SpreadsheetGear
Imports Qdv.CommonApi
Imports Dispatcher

Namespace QDAPI
Public Class clGlobalization


    ''' <summary>
    ''' Names used as keys in both format tables; for date fields one of these names is stored in
    ''' place of a pattern, and FormatNumberToUS turns a matching pattern back into its name.
    ''' </summary>
    Public Class DateFormats
        Public Const ShortDate As String = "ShortDate"
        Public Const LongDate As String = "LongDate"
        Public Const ShortTime As String = "ShortTime"
        Public Const LongTime As String = "LongTime"
        Public Const ShortDateShortTime As String = "ShortDateShortTime"
        Public Const ShortDateLongTime As String = "ShortDateLongTime"
        Public Const LongDateShortTime As String = "LongDateShortTime"
        Public Const LongDateLongTime As String = "LongDateLongTime"
        Public Const MonthAndDay As String = "MonthAndDay"
        Public Const YearAndMonth As String = "YearAndMonth"
    End Class

    ''' <summary>
    ''' Builds the table anew on each call from Application.CurrentCulture, so it follows culture
    ''' changes. Combined formats join the date and time patterns with one space, and every pattern
    ''' passes through AdaptDateFormat so time markers use the Excel AM/PM token.
    ''' </summary>
    Public Shared Function GetDateTimeFormatsForExcel() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {DateFormats.ShortDate, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.ShortDatePattern)},
            {DateFormats.LongDate, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.LongDatePattern)},
            {DateFormats.ShortTime, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.ShortTimePattern)},
            {DateFormats.LongTime, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.LongTimePattern)},
            {DateFormats.ShortDateShortTime, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & Application.CurrentCulture.DateTimeFormat.ShortTimePattern)},
            {DateFormats.ShortDateLongTime, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & Application.CurrentCulture.DateTimeFormat.LongTimePattern)},
            {DateFormats.LongDateShortTime, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.LongDatePattern & " " & Application.CurrentCulture.DateTimeFormat.ShortTimePattern)},
            {DateFormats.LongDateLongTime, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.LongDatePattern & " " & Application.CurrentCulture.DateTimeFormat.LongTimePattern)},
            {DateFormats.MonthAndDay, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.MonthDayPattern)},
            {DateFormats.YearAndMonth, AdaptDateFormat(Application.CurrentCulture.DateTimeFormat.YearMonthPattern)}
        }
    End Function

    ''' <summary>
    ''' Same keys and pattern combinations as GetDateTimeFormatsForExcel, but left in .NET notation
    ''' with no AM/PM adaptation.
    ''' </summary>
    Public Shared Function GetDateTimeFormatsNative() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {DateFormats.ShortDate, Application.CurrentCulture.DateTimeFormat.ShortDatePattern},
            {DateFormats.LongDate, Application.CurrentCulture.DateTimeFormat.LongDatePattern},
            {DateFormats.ShortTime, Application.CurrentCulture.DateTimeFormat.ShortTimePattern},
            {DateFormats.LongTime, Application.CurrentCulture.DateTimeFormat.LongTimePattern},
            {DateFormats.ShortDateShortTime, Application.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & Application.CurrentCulture.DateTimeFormat.ShortTimePattern},
            {DateFormats.ShortDateLongTime, Application.CurrentCulture.DateTimeFormat.ShortDatePattern & " " & Application.CurrentCulture.DateTimeFormat.LongTimePattern},
            {DateFormats.LongDateShortTime, Application.CurrentCulture.DateTimeFormat.LongDatePattern & " " & Application.CurrentCulture.DateTimeFormat.ShortTimePattern},
            {DateFormats.LongDateLongTime, Application.CurrentCulture.DateTimeFormat.LongDatePattern & " " & Application.CurrentCulture.DateTimeFormat.LongTimePattern},
            {DateFormats.MonthAndDay, Application.CurrentCulture.DateTimeFormat.MonthDayPattern},
            {DateFormats.YearAndMonth, Application.CurrentCulture.DateTimeFormat.YearMonthPattern}
        }
    End Function

    ''' <summary>
    ''' Created on first use by InitWorkbooks and kept for the process lifetime; each conversion
    ''' writes into and reads back from the two cells below, so those cells hold only the last
    ''' converted format.
    ''' </summary>
    Private Shared InvariantWorkbook As SpreadsheetGear.IWorkbook = Nothing
    Private Shared LocalizedWorkbook As SpreadsheetGear.IWorkbook = Nothing

    Private Shared InvariantCell As SpreadsheetGear.IRange = Nothing
    Private Shared LocalizedCell As SpreadsheetGear.IRange = Nothing

    ''' <summary>
    ''' Each workbook is created only once. The localized one takes the culture that is current at
    ''' that first call, so later changes to Application.CurrentCulture do not reach
    ''' FormatNumberToGlobal or FormatNumberToUS.
    ''' </summary>
    Private Shared Sub InitWorkbooks()
        If InvariantWorkbook Is Nothing Then
            InvariantWorkbook = SpreadsheetGear.Factory.GetWorkbook(CultureInfo.InvariantCulture)
            InvariantCell = InvariantWorkbook.Worksheets(0).Cells(0, 0)
        End If
        If LocalizedWorkbook Is Nothing Then
            LocalizedWorkbook = SpreadsheetGear.Factory.GetWorkbook(Application.CurrentCulture)
            LocalizedCell = LocalizedWorkbook.Worksheets(0).Cells(0, 0)
        End If
    End Sub

    Public Shared Function FormatNumberToGlobalByReplacing(numberformat As String) As String
        ' The placeholder keeps the new decimal sign from being swapped again by the next Replace:
        ' with decimal ',' and group '.', '#,##0.00' becomes '#,##0decimal00', then
        ' '#.##0decimal00', then '#.##0,00'.
        numberformat = numberformat.Replace(".", "decimal")
        numberformat = numberformat.Replace(",", ThousandSeparator)
        numberformat = numberformat.Replace("decimal", DecimalSeparator)
        Return numberformat
    End Function

    Public Shared Function FormatNumberToGlobal(numberformat As String) As String
        ' An empty format returns at once and never creates the workbooks.
        If numberformat = "" Then
            Return ""
        End If
        InitWorkbooks()
        ' The format is written in invariant notation and copied from cell to cell; the code
        ' relies on each workbook reporting NumberFormat in its own culture, so reading the
        ' localized cell gives the local notation.
        InvariantCell.NumberFormat = numberformat
        InvariantCell.Copy(LocalizedCell)
        numberformat = LocalizedCell.NumberFormat
        Return numberformat
    End Function

    Public Shared Function FormatNumberToGlobal(fieldformat As FieldFormat, numberformat As String) As String
        ' When the field format value is 4, numberformat is taken as a name from DateFormats, such
        ' as 'LongDate', and replaced by the culture's adapted pattern; any text that is not a
        ' known name comes back unchanged. Every other field format goes through the workbook
        ' conversion.
        If fieldformat = CType(4, FieldFormat) Then
            Dim formats As Dictionary(Of String, String) = GetDateTimeFormatsForExcel()
            If formats.ContainsKey(numberformat) Then
                Return formats(numberformat)
            Else
                Return numberformat
            End If
        Else
            Return FormatNumberToGlobal(numberformat)
        End If
    End Function

    Private Shared Function AdaptDateFormat(format As String) As String
        'Voir tableau: https://www.bevaresoftware.dk/kurser/Number%20and%20date%20format.pdf
        format = format.Replace("tt", "AM/PM")
        format = format.Replace("t", "AM/PM")
        Return format
    End Function

    Public Shared Function FormatNumberToUSByReplacing(numberformat As String) As String
        ' Reverse of FormatNumberToGlobalByReplacing, using the same placeholder: with decimal ','
        ' and group '.', '#.##0,00' gives '#.##0decimal00', then '#,##0decimal00', then
        ' '#,##0.00'.
        numberformat = numberformat.Replace(DecimalSeparator, "decimal")
        numberformat = numberformat.Replace(ThousandSeparator, ",")
        numberformat = numberformat.Replace("decimal", ".")
        Return numberformat
    End Function

    Public Shared Function FormatNumberToUS(numberformat As String) As String
        If numberformat = "" Then
            Return ""
        End If
        InitWorkbooks()

        ' Mirror of FormatNumberToGlobal: the format is written to the localized cell, copied to
        ' the invariant cell and read back in invariant notation.
        LocalizedCell.NumberFormat = numberformat
        LocalizedCell.Copy(InvariantCell)
        numberformat = InvariantCell.NumberFormat

        Return numberformat
    End Function

    Public Shared Function FormatNumberToUS(fieldformat As FieldFormat, numberformat As String) As String
        ' Reverse lookup over the adapted patterns. It returns the first name whose pattern equals
        ' numberformat exactly, so a pattern written differently from the culture's text comes
        ' back as is. If two names share one pattern, whichever the loop reaches first is
        ' returned.
        If fieldformat = CType(4, FieldFormat) Then
            Dim formats As Dictionary(Of String, String) = GetDateTimeFormatsForExcel()
            For Each Key In formats.Keys
                If formats(Key) = numberformat Then
                    Return Key
                End If
            Next
            Return numberformat
        Else
            Return FormatNumberToUS(numberformat)
        End If
    End Function

    ''' <summary>
    ''' Converts the list in place, element by element, by plain separator substitution rather than
    ''' through the workbooks.
    ''' </summary>
    Public Shared Sub FormatNumbersFromListToGlobal(ListWithNumbers As List(Of String))
        For i As Integer = 0 To ListWithNumbers.Count - 1
            ListWithNumbers(i) = FormatNumberToGlobalByReplacing(ListWithNumbers(i))
        Next
    End Sub

    ''' <summary>
    ''' In-place counterpart of FormatNumbersFromListToGlobal using FormatNumberToUSByReplacing.
    ''' </summary>
    Public Shared Sub FormatNumbersFromListToUS(ListWithNumbers As List(Of String))
        For i As Integer = 0 To ListWithNumbers.Count - 1
            ListWithNumbers(i) = FormatNumberToUSByReplacing(ListWithNumbers(i))
        Next
    End Sub

    ''' <summary>
    ''' The culture's separator is a string; converting it to Char keeps only its first character,
    ''' and both ByReplacing methods use that character.
    ''' </summary>
    Public Shared ReadOnly Property DecimalSeparator As Char
        Get
            Return Application.CurrentCulture.NumberFormat.NumberDecimalSeparator
        End Get
    End Property
    Public Shared ReadOnly Property ThousandSeparator As Char
        Get
            Return Application.CurrentCulture.NumberFormat.NumberGroupSeparator
        End Get
    End Property
    ''' <summary>
    ''' Comes from Common rather than from the current culture.
    ''' </summary>
    Public Shared ReadOnly Property ListSeparator As Char
        Get
            Return Common.ListSeparator
        End Get
    End Property

End Class

''' <summary>
''' Null-object wrapper: every call is skipped when no notifier was given, and OperationName then
''' returns an empty string, so callers never need to check for a missing progress bar.
''' </summary>
Public Class APIWaitingBar
    Private GuiWaitingBar As INotifyProgress = Nothing
    Public Sub New(GuiWaitingBar As INotifyProgress)
        Me.GuiWaitingBar = GuiWaitingBar
    End Sub

    Public Sub StartProcess(name As String, Optional maxValue As Integer = 100,
            Optional autoProgress As Boolean = True,
            Optional stopRunningProcess As Boolean = False)
        If Not GuiWaitingBar Is Nothing Then
            ' The fifth argument is always 5000 here; callers of this wrapper cannot change it.
            GuiWaitingBar.StartProcess(name, maxValue, autoProgress, stopRunningProcess, 5000)
        End If
    End Sub
    Public Sub StopProcess()
        If Not GuiWaitingBar Is Nothing Then
            GuiWaitingBar.StopProcess()
        End If
    End Sub
    ''' <summary>
    ''' Au redémarragge qddllupdateapi, arrêter tous les process standby
    ''' </summary>
    Public Sub StopAllProcesses()
        If Not GuiWaitingBar Is Nothing Then
            GuiWaitingBar.StopAllProcesses()
        End If
    End Sub

    Public Sub BeginBlock(blockName As String)
        If Not GuiWaitingBar Is Nothing Then
            GuiWaitingBar.BeginBlock(blockName)
        End If
    End Sub

    Public Sub EndBlock(blockName As String)
        If Not GuiWaitingBar Is Nothing Then
            GuiWaitingBar.EndBlock(blockName)
        End If
    End Sub

    Public Sub UpdateProgress(name As String, value As Integer)
        If Not GuiWaitingBar Is Nothing Then
            GuiWaitingBar.UpdateProgress(name, value)
        End If
    End Sub

    Public ReadOnly Property OperationName As String
        Get
            If Not GuiWaitingBar Is Nothing Then
                Return GuiWaitingBar.OperationName
            End If
            Return ""
        End Get
    End Property

End Class

''' <summary>
''' Implements IGuiInterface by forwarding to GuiMainForm when one is set. Without a form, calls do
''' nothing, except EnableDisableControls, which serves the web controller.
''' </summary>
Public Class clGuiWrapper
    Implements IGuiInterface

    Public GuiMainForm As IGuiInterface = Nothing
    Public WebMainForm As WebMainForm = Nothing
    Public MyAPI_for_web As Common

    ''' <summary>
    ''' Shared by all instances and starts with no notifier, so progress calls made before any
    ''' wrapper exists do nothing; each constructor replaces it with a bar for its own notifier.
    ''' </summary>
    Public Shared MainWaitingBar As New APIWaitingBar(Nothing)
    Public Shared ContextInfo As Common.ContextInfo
    Private GuiWaitingBar As INotifyProgress = Nothing

    ''' <summary>
    ''' Last full control state built on the web path; the next call compares its new state with
    ''' this one to decide what to send.
    ''' </summary>
    Public ControlsRibbonFULL_OLD As New Dictionary(Of String, IDataCtrl)

    Public Sub New(Mainform As IGuiInterface, WaitingBar As INotifyProgress)
        Me.GuiMainForm = Mainform
        Me.GuiWaitingBar = WaitingBar
        MainWaitingBar = New APIWaitingBar(WaitingBar)
    End Sub

    Public Property Version As LicenseVersion.QDV7Versions Implements IGuiInterface.Version
        Get
            If Not GuiMainForm Is Nothing Then
                Return GuiMainForm.Version
            End If
            ' Fallback version when no desktop form exists; the setter below drops the value in
            ' that case.
            Return CType(40, LicenseVersion.QDV7Versions)
        End Get
        Set(Value As LicenseVersion.QDV7Versions)
            If Not GuiMainForm Is Nothing Then
                GuiMainForm.Version = Value
            End If
        End Set
    End Property

    Public ReadOnly Property WaitingBar As INotifyProgress Implements IGuiInterface.WaitingBar
        Get
            Return GuiWaitingBar
        End Get
    End Property

    Public Sub AddRecentDocument(filePath As String, Optional type As String = Nothing) Implements IGuiInterface.AddRecentDocument
        If Not GuiMainForm Is Nothing Then
            GuiMainForm.AddRecentDocument(filePath, type)
        End If
    End Sub

    Public Sub RemoveCopyPasteShortcuts(AlsoDisableRibbon As Boolean) Implements IGuiInterface.RemoveCopyPasteShortcuts
        If Not GuiMainForm Is Nothing Then
            GuiMainForm.RemoveCopyPasteShortcuts(AlsoDisableRibbon)
        End If
    End Sub

    Public Sub AddCopyPasteShortcuts() Implements IGuiInterface.AddCopyPasteShortcuts
        If Not GuiMainForm Is Nothing Then
            GuiMainForm.AddCopyPasteShortcuts()
        End If
    End Sub

    Public Sub EnableDisableControls(CurrentRange As IRange, CellToCheck As IRange, View As Common.QDVView, Context As Common.Context,
                Optional CurrentSettings As Common.CurrentSettings = Nothing, Optional DisableControls As List(Of String) = Nothing,
                Optional Context2 As Common.Context = Common.Context.NoContext, Optional User As String = "",
                Optional Transparency As Boolean = True, Optional ProgressStatement As Integer = Nothing,
                Optional ProfileInfo As List(Of String) = Nothing, Optional Spreading As String = "") Implements IGuiInterface.EnableDisableControls
        If Not GuiMainForm Is Nothing Then
            GuiMainForm.EnableDisableControls(CurrentRange, CellToCheck, View, Context,
                     CurrentSettings, DisableControls,
                     Context2, User, Transparency, ProgressStatement, ProfileInfo, Spreading)

        ElseIf Common.UsageOfAPI = Common.Usage.WebController Then
            ' Created on the first web call and reused afterwards, with its version taken from
            ' LicenseVersion at that time.
            If WebMainForm Is Nothing Then
                WebMainForm = New WebMainForm
                WebMainForm.Version = LicenseVersion.WhichVersion
            End If
            ClientConnection.Log("EnableDisableControlsForWeb START")

            ' MyAPI_for_web is passed through to build the state of every ribbon control, keyed by
            ' control name.
            Dim ControlsRibbonFULL = WebMainForm.EnableDisableControlsForWeb(CurrentRange, CellToCheck, View, Context,
                     CurrentSettings, DisableControls,
                     Context2, User, Transparency, ProgressStatement, ProfileInfo, Spreading, MyAPI_for_web)

            ClientConnection.Log("EnableDisableControlsForWeb FINISH1")
            Dim ControlsRibbonFULL_CHANGES As New Dictionary(Of String, IDataCtrl)
            ' An empty stored state, on the first call or after a failed send, sends the whole
            ' set. Otherwise a control is sent when its key is new or its value is not Equals to
            ' the stored one, and keys that disappeared are not reported. Example: stored {A:x,
            ' B:y} and new {A:x, B:z, C:w} send B and C only.
            If ControlsRibbonFULL_OLD.Count = 0 Then
                ControlsRibbonFULL_CHANGES = ControlsRibbonFULL
            Else
                For Each ctrl In ControlsRibbonFULL
                    If Not ControlsRibbonFULL_OLD.ContainsKey(ctrl.Key) Then
                        ControlsRibbonFULL_CHANGES.Add(ctrl.Key, ctrl.Value)
                    Else
                        If Not ControlsRibbonFULL_OLD(ctrl.Key).Equals(ctrl.Value) Then
                            ControlsRibbonFULL_CHANGES.Add(ctrl.Key, ctrl.Value)
                        End If
                    End If
                Next
            End If
            ' The stored state is the full set, not the changes. If the send below fails, the
            ' stored state is cleared so every control is sent on the next call.
            ControlsRibbonFULL_OLD = ControlsRibbonFULL
            Dim obj = ControlsRibbonFULL("ComboBoxFont")


            ClientConnection.Log("EnableDisableControlsForWeb " & Date.Now.ToShortTimeString & " " & Date.Now.Millisecond.ToString & " FINISH2")
            ' Nothing goes to the browser when no control changed. A send failure is logged.
            If ControlsRibbonFULL_CHANGES.Count > 0 Then
                Try
                    ClientConnection.Log("RIBBON SIZE: " & ControlsRibbonFULL_CHANGES.Count.ToString)
                    ' Any exception in this block, whether from finding the connection for the
                    ' calling thread, building the payload or dispatching, is handled by the Catch
                    ' below.
                    Dim connection As ClientConnection = ClientConnection.GetClientConnectionFromCurrentThread
                    Dim MsgToSend As New ClientAction()
                    MsgToSend.type = "UPDATE_ENABLE_DISABLE"
                    ' Along with the changed controls, the payload carries the row, column, row
                    ' count and column count of CellToCheck.
                    MsgToSend.payload = New With {.data = ControlsRibbonFULL_CHANGES, .row = CellToCheck.Row, .col = CellToCheck.Column,
                        .rowCount = CellToCheck.RowCount, .colCount = CellToCheck.ColumnCount}
                    connection.Callbacks.dispatchToCaller.Invoke(MsgToSend)
                Catch ex As Exception
                    ClientConnection.Log("EnableDisableControlsForWeb send failed: " & ex.Message)
                    ControlsRibbonFULL_OLD = New Dictionary(Of String, IDataCtrl)
                End Try

            End If

        End If

    End Sub

End Class

End Namespace

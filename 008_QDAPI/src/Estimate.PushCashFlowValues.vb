' Spreads the totals returned by a SQLite query over the month columns of a cash-flow worksheet,
' one worksheet row per kind. It handles two layouts, time frames and time lists. The query is
' read into a DataTable whose rows carry KindID, Position and Total. Rows of the same kind must be
' consecutive, because each kind is matched once to a worksheet row and then all of its rows are
' consumed in a loop. Each row's position is turned into a date, and its total is written as
' fractions into month columns through the shared Values grid. Time frames also fill a payment row
' offset by AddRowsToOutcome, with the date moved by the kind's payment shift. Earliest start
' dates and latest end dates are kept in fixed columns beside the months.
Imports QDAPI.Qdv.EstimateApi

Imports ChilkatDotNet4
Imports LorsaTro.Common
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced
Imports SpreadsheetGear.Drawing
Imports System.Security.Permissions
Imports System.Security
Imports Stimulsoft.Report

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ' Connexion ï¿½ la base sQlite.

    Private Sub QueryAndPushValuesToCashFlowWorksheet(ByVal TimeFrameKinds() As TimeFramesKinds, ByRef Values As Cells.IValues, ByRef CashWorksheet As IWorksheet, ByVal Query As String, ByVal StartingRow As Integer, ByVal StartRowInTimeFrame As Integer, ByVal NbItemsInTimeFrame As Integer, ByVal StartColInCashFlow As Integer, ByVal LastColInCashFlow As Integer, ByVal CurrentSheetNameTF As String, ByVal StartDateInCashFlow As Date, ByVal InfoOnTimeFrame As SetOfFieldInfo, ByVal AddRowsToOutcome As Integer, ByVal ForTimeLists As Boolean)
        ' On rï¿½cupï¿½re la table associï¿½e ï¿½ cette feuille.
        Dim STimedTable As New DataTable
        ' The whole result is loaded into memory through EstimateConnection before any cell is
        ' touched. The loops below read only the KindID, Position and Total columns of each row.
        Using CommandTimed As New SQLite.SQLiteCommand(Query, EstimateConnection)
            Using DataAdapterTimed As New SQLite.SQLiteDataAdapter(CommandTimed)

                DataAdapterTimed.Fill(STimedTable)
            End Using
        End Using

        Dim RowCash As Integer = 0
        ' The first day of the month of StartDateInCashFlow is the month shown in column
        ' StartColInCashFlow. Each later column is one calendar month after the previous one, and
        ' the column searches below count months from this date.
        Dim DateForActualizationOnView As New DateTime(StartDateInCashFlow.Year, StartDateInCashFlow.Month, 1)
        Dim DateOfKindOnTimeFrame As DateTime = InfoOnTimeFrame.StartDate
        Dim RowActualToAdd As DateTime
        ' Any MainPeriod and SubPeriod pair not listed below keeps this Month default. For
        ' example, Year with Week stays Month.
        Dim StartPeriod As EPeriod = EPeriod.Month

        ' Set start period
        Select Case InfoOnTimeFrame.MainPeriod
            ' StartPeriod is the unit that one step of Position moves. It is the sub-period when
            ' there is one, and the main period when SubPeriod is None.
            Case EPeriod.Decade
                Select Case InfoOnTimeFrame.SubPeriod
                    Case EPeriod.Year : StartPeriod = EPeriod.Year
                    Case EPeriod.None : StartPeriod = EPeriod.Decade
                End Select
            Case EPeriod.Year
                Select Case InfoOnTimeFrame.SubPeriod
                    Case EPeriod.Quarter : StartPeriod = EPeriod.Quarter
                    Case EPeriod.Month : StartPeriod = EPeriod.Month
                    Case EPeriod.None : StartPeriod = EPeriod.Year
                End Select
            Case EPeriod.Quarter
                Select Case InfoOnTimeFrame.SubPeriod
                    Case EPeriod.Month : StartPeriod = EPeriod.Month
                    Case EPeriod.None : StartPeriod = EPeriod.Quarter
                End Select
            Case EPeriod.Month
                Select Case InfoOnTimeFrame.SubPeriod
                    Case EPeriod.Week : StartPeriod = EPeriod.Week
                    Case EPeriod.Day : StartPeriod = EPeriod.Day
                    Case EPeriod.None : StartPeriod = EPeriod.Month
                End Select
            Case EPeriod.Week
                Select Case InfoOnTimeFrame.SubPeriod
                    Case EPeriod.Day : StartPeriod = EPeriod.Day
                    Case EPeriod.None : StartPeriod = EPeriod.Week
                End Select
            Case EPeriod.Day
                StartPeriod = EPeriod.Day
        End Select

        ' Moves the time frame start back to the start of its sub-period, so that Position 0 falls
        ' on a period boundary.
        Select Case InfoOnTimeFrame.SubPeriod
            ' Walks the year back at most ten times until its text ends in 0. For example, 2017
            ' becomes 2010, which is then turned into 1 January 2010.
            Case EPeriod.Decade : Dim i As Integer = DateOfKindOnTimeFrame.Year
                For j As Integer = 0 To 9
                    ' Si l'annï¿½e est pleine
                    If i.ToString.EndsWith("0") Then Exit For
                    i = i - 1
                Next

                DateOfKindOnTimeFrame = New Date(i, 1, 1)
            Case EPeriod.Year : DateOfKindOnTimeFrame = New Date(DateOfKindOnTimeFrame.Year, 1, 1)
            Case EPeriod.Quarter

                ' Quarters start in January, April, July and October. A start of 17 May becomes 1
                ' April of the same year.
                Select Case DateOfKindOnTimeFrame.Month
                    Case 1, 2, 3 : DateOfKindOnTimeFrame = New Date(DateOfKindOnTimeFrame.Year, 1, 1)
                    Case 4, 5, 6 : DateOfKindOnTimeFrame = New Date(DateOfKindOnTimeFrame.Year, 4, 1)
                    Case 7, 8, 9 : DateOfKindOnTimeFrame = New Date(DateOfKindOnTimeFrame.Year, 7, 1)
                    Case 10, 11, 12 : DateOfKindOnTimeFrame = New Date(DateOfKindOnTimeFrame.Year, 10, 1)
                End Select
            Case Else
                ' 20160524 : If the date of the kind is not the start of the period, then put it at this start.
                If DateOfKindOnTimeFrame.Day > 1 Then
                    DateOfKindOnTimeFrame = New Date(DateOfKindOnTimeFrame.Year, DateOfKindOnTimeFrame.Month, 1)
                End If
        End Select

        Dim ThatLine As DataRow
        Dim CaptionTF As String
        Dim CaptionSheet As String

        ' On crï¿½e une ligne par kind. (Tout ceci a ï¿½tï¿½ triï¿½ par ordre alphabï¿½tique des noms de kinds.
        For i As Integer = 0 To STimedTable.Rows.Count - 1
            ' The loop variable i is also moved inside the inner While, which walks through all
            ' rows of one kind. It is then stepped back by one so that Next lands on the first row
            ' of the next kind.
            ThatLine = STimedTable.Rows(i)
            CaptionTF = ThatLine.Item("KindID").ToString.ToLower ' On regarde tous les kinds.

            ' The worksheet row for a kind is named by the lower-case sheet name, then " - ", then
            ' the kind ID. Matching is case-insensitive because both sides are lowered.
            CaptionSheet = CurrentSheetNameTF.ToLower & " - " & CaptionTF
            Dim LimitRowCash As Integer = 0

            If ForTimeLists = False Then
                ' For time frames the search covers only the NbItemsInTimeFrame rows of this
                ' frame. For time lists it runs to the end of the used range.
                LimitRowCash = StartRowInTimeFrame + NbItemsInTimeFrame - 1 ' We need to check until the end of the time frame.
            Else
                LimitRowCash = CashWorksheet.UsedRange.RowCount - 1
            End If

            For RowCash = StartRowInTimeFrame To LimitRowCash
                ' The line begin at 1 (or 0, whatever, because of merged cells).
                'That is not true for cash flow documet : finalizations ? time lists ?
                Dim CaptionCashFlow As String = ""
                If ForTimeLists = False Then
                    ' A time frame names its rows in column 1.
                    CaptionCashFlow = GetTextFromCell2(CashWorksheet, RowCash, 1, "").ToLower.Trim
                Else
                    ' A time list builds its name from the top-left cells of the merged areas at
                    ' columns 2 and 4, joined by " - ". This gives the same shape as CaptionSheet.
                    CaptionCashFlow = (CashWorksheet.Range(RowCash, 2)).MergeArea.Cells(0, 0).Text.ToLower.Trim & " - " & (CashWorksheet.Cells(RowCash, 4)).MergeArea.Cells(0, 0).Text.ToLower.Trim
                End If

                ' Empty rows are skipped, not treated as the end, so the scan still runs to
                ' LimitRowCash.
                If CaptionCashFlow = "" And ForTimeLists = True Then Continue For ' For time lists : The end of the list is reached.
                If CaptionCashFlow = "" And RowCash > StartRowInTimeFrame Then Continue For ' For time frame : Continue on the next line. (First Col is empty)
                ' Every row whose name differs is passed over. The first matching row takes all
                ' rows of this kind.
                If CaptionSheet.ToLower <> "" And CaptionSheet.ToLower <> CaptionCashFlow Then ' Il ne va pas y avoir deux fois le mï¿½me nom de kind. On continue ï¿½ chercher.
                    Continue For
                End If

                ' On continue.
                ' Shift payment : A shift payment can be defined or not, maybe increased or decreased. We proceed with the payment method here, to be able to insert a row more.
                Dim ShiftPaymentAtTheKind As Integer = 0
                Dim ShiftEndOfMonthAtTheKind As Boolean = False
                ' The payment shift applies only to time frames. It comes from the first
                ' TimeFrameKinds entry that has HasCashFlow and matches both the sheet and the
                ' kind. When no entry matches, or when TimeFrameKinds is Nothing, the shift stays
                ' 0.
                If ForTimeLists = False Then
                    ' Shift payment
                    If IsNothing(TimeFrameKinds) = False Then
                        For ttfk = 0 To TimeFrameKinds.Length - 1
                            If TimeFrameKinds(ttfk).HasCashFlow = True AndAlso TimeFrameKinds(ttfk).TimeFrameID.ToLower = CurrentSheetNameTF.ToLower AndAlso TimeFrameKinds(ttfk).KindID.ToLower = CaptionTF.ToLower Then
                                ShiftPaymentAtTheKind = TimeFrameKinds(ttfk).ShiftPaymentInDays
                                ShiftEndOfMonthAtTheKind = TimeFrameKinds(ttfk).ShiftEndOfMonth
                                Exit For
                            End If
                        Next
                    End If

                    ' Shifts below 0 or above 365 days are reset to 0, so the payment date is
                    ' never moved back or by more than a year.
                    If ShiftPaymentAtTheKind >= 0 And ShiftPaymentAtTheKind <= 365 Then
                        ' Do nothing
                    Else
                        ShiftPaymentAtTheKind = 0
                    End If
                Else
                    ShiftPaymentAtTheKind = 0
                    ShiftEndOfMonthAtTheKind = False
                End If

                Dim ImportanceRow As Integer

                ' The loop repeats while the current table row still belongs to the matched kind.
                ' Each pass adds one Position and Total pair into the same worksheet row.
                While CurrentSheetNameTF.ToLower & " - " & ThatLine.Item("KindID").ToString.ToLower = CaptionSheet
                    ' On prï¿½pare les valeurs.
                    ImportanceRow = CType(ThatLine.Item("Position"), Integer)

                    ' Handle the update of the cash flow 
                    ' Check the current date. All the dates concerned must be inside a month. If not, we put it in the month separated by an another month.
                    Select Case StartPeriod
                        ' The date of the entry is the aligned start plus Position periods. For
                        ' example, with Month and Position 3, a start of 1 January gives 1 April.
                        ' With Week and Position 2, a start of 1 March gives 15 March.
                        Case EPeriod.Decade : RowActualToAdd = DateOfKindOnTimeFrame.AddYears(ImportanceRow * MaxViews)
                        Case EPeriod.Year : RowActualToAdd = DateOfKindOnTimeFrame.AddYears(ImportanceRow)
                        Case EPeriod.Quarter : RowActualToAdd = DateOfKindOnTimeFrame.AddMonths(ImportanceRow * 3)
                        Case EPeriod.Month : RowActualToAdd = DateOfKindOnTimeFrame.AddMonths(ImportanceRow)
                        Case EPeriod.Week : RowActualToAdd = DateOfKindOnTimeFrame.AddDays(ImportanceRow * 7)
                        Case EPeriod.Day : RowActualToAdd = DateOfKindOnTimeFrame.AddDays(ImportanceRow)
                    End Select

                    Dim RowActualToAddPayment As Date
                    ' A shift of 30, 60, 90 or 120 days is read as whole calendar months, so 31
                    ' January plus 30 becomes 28 or 29 February. Any other shift is added as days,
                    ' so 1 March plus 45 becomes 15 April.
                    Select Case ShiftPaymentAtTheKind
                        Case 30 : RowActualToAddPayment = RowActualToAdd.AddMonths(1)
                        Case 60 : RowActualToAddPayment = RowActualToAdd.AddMonths(2)
                        Case 90 : RowActualToAddPayment = RowActualToAdd.AddMonths(3)
                        Case 120 : RowActualToAddPayment = RowActualToAdd.AddMonths(4)
                        Case Else : RowActualToAddPayment = RowActualToAdd.AddDays(ShiftPaymentAtTheKind)
                    End Select

                    ' Shift end of month (keep the function to convert a date and a shift in the next date).
                    Dim newyear, newmonth As Integer
                    ' With the end-of-month option, the payment moves to the first day of the
                    ' following month. The year rolls over after December, so 15 April becomes 1
                    ' May and 10 December 2020 becomes 1 January 2021.
                    newmonth = If(RowActualToAddPayment.Month < 12, RowActualToAddPayment.Month + 1, 1)
                    newyear = If(RowActualToAddPayment.Month < 12, RowActualToAddPayment.Year, RowActualToAddPayment.Year + 1)
                    If ShiftEndOfMonthAtTheKind = True Then RowActualToAddPayment = New DateTime(newyear, newmonth, 1)

                    ' 20160505 : Replace the loop "while", which raised bug when the day last day of month is 31 : because we keep the same day of the month always to find the good index of the month in the cash flow worksheet.
                    'ï¿½tant donnï¿½ qu'on a un tableau de Kind * Month, on va devoir calculer le mois qu'il faut et jouer avec la durï¿½e du kind
                    Dim NumberOfMonthToAddToFindTheRightMonth As Integer = 0
                    ' Counts months from the first column until the entry's year and month are
                    ' found. If no column matches, because the date is before the view or after
                    ' it, the count ends one past the last column, and the writes below go into
                    ' LastColInCashFlow.
                    Dim mdate As Date = DateForActualizationOnView
                    For cl As Integer = StartColInCashFlow To LastColInCashFlow
                        If mdate.Year = RowActualToAdd.Year And mdate.Month = RowActualToAdd.Month Then Exit For
                        mdate = mdate.AddMonths(1) : NumberOfMonthToAddToFindTheRightMonth += 1
                    Next
                    Dim NumberOfDayInMonth As Integer = Date.DaysInMonth(mdate.Year, mdate.Month)
                    ' Counts the days left in the month, the entry's own day included. For
                    ' example, 15 March gives 31 + 1 - 15 = 17, and the 1st of a month gives the
                    ' full month.
                    Dim NumberOfDaysRemaining As Integer = NumberOfDayInMonth + 1 - RowActualToAdd.Day 'the 1/1 is 31 days left
                    Dim ValueToAdd As Double = 1
                    Dim NumberOfMonthsImpacted As Integer = 1
                    ' ValueToAdd is the share of the first month that the entry covers, and the
                    ' rest goes to the next month. Week entries are split only when fewer than 7
                    ' days remain. Day entries have no branch here, so they always add their full
                    ' total to a single month.
                    If StartPeriod = EPeriod.Week Then
                        If NumberOfDaysRemaining < 7 Then 'weeks have 7 days : we dont take the 4th week who represents 3-4 days...
                            ValueToAdd = NumberOfDaysRemaining / 7
                        End If
                        NumberOfMonthsImpacted = 1
                    ElseIf StartPeriod = EPeriod.Month Then

                        If NumberOfDaysRemaining < NumberOfDayInMonth Then
                            ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                        End If


                        NumberOfMonthsImpacted = 1
                    ElseIf StartPeriod = EPeriod.Quarter Then
                        If NumberOfDaysRemaining < NumberOfDayInMonth Then
                            ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                        End If
                        NumberOfMonthsImpacted = 3
                    ElseIf StartPeriod = EPeriod.Year Then
                        If NumberOfDaysRemaining < NumberOfDayInMonth Then
                            ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                        End If
                        NumberOfMonthsImpacted = 12
                    ElseIf StartPeriod = EPeriod.Decade Then
                        If NumberOfDaysRemaining < NumberOfDayInMonth Then
                            ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                        End If
                        NumberOfMonthsImpacted = 120
                    End If
                    Dim oldValueStart As Double = 0
                    ' A cell holding 0 or no number counts as unset. Column 2 of the row keeps the
                    ' earliest entry date as an OLE Automation date.
                    If IsNothing(Values(RowCash, 2)) = False AndAlso IsNothing(Values(RowCash, 2).Number) = False Then oldValueStart = Values(RowCash, 2).Number
                    If (RowActualToAdd.ToOADate < oldValueStart) Or oldValueStart = 0 Then SetNumberInSheet(Values, RowCash, 2, RowActualToAdd.ToOADate)
                    Dim lastcolwithvalue As Integer = 0
                    ' The total is divided evenly over NumberOfMonthsImpacted columns. For a
                    ' quarter with Total 300 starting on 15 March, where ValueToAdd is 17/31,
                    ' March gets 100×17/31. April then gets 100×14/31 plus 100×17/31, and so on,
                    ' so the whole total is still written.
                    For ColCash As Integer = StartColInCashFlow + NumberOfMonthToAddToFindTheRightMonth To StartColInCashFlow + NumberOfMonthToAddToFindTheRightMonth + NumberOfMonthsImpacted - 1
                        If ColCash <= LastColInCashFlow Then
                            ' On ajoute la valeur suivante.
                            Dim OldValue As Double = 0
                            If IsNothing(Values(RowCash, ColCash)) = False AndAlso IsNothing(Values(RowCash, ColCash).Number) = False Then OldValue = Values(RowCash, ColCash).Number
                            ' The Double in this test counts as True when it is nonzero.
                            ' lastcolwithvalue therefore follows the rightmost column that
                            ' received a nonzero share.
                            If (lastcolwithvalue < ColCash AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then ' When add 0 in a column, same as do not add, so wo keep in mind the last col really updated.
                                lastcolwithvalue = ColCash
                            End If
                            ' Each write adds to the value already in the cell, so several entries
                            ' of one kind that fall in the same month are summed.
                            SetNumberInSheet(Values, RowCash, ColCash, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd)
                        Else
                            ' Shares whose column falls past the view are added into the last
                            ' column, so none of the total is dropped.
                            Dim OldValue As Double = 0
                            If IsNothing(Values(RowCash, LastColInCashFlow)) = False AndAlso IsNothing(Values(RowCash, LastColInCashFlow).Number) = False Then OldValue = Values(RowCash, LastColInCashFlow).Number

                            If (lastcolwithvalue < LastColInCashFlow AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then
                                lastcolwithvalue = LastColInCashFlow
                            End If
                            SetNumberInSheet(Values, RowCash, LastColInCashFlow, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd)
                        End If
                        If ValueToAdd < 1 Then
                            ' The part of the month that the entry does not cover moves one column
                            ' to the right. If that column is past the view, it goes into the last
                            ' column as well.
                            Dim RemainingWidth As Double = 1 - ValueToAdd 'the width of the month which has not been wrote

                            If ColCash + 1 <= LastColInCashFlow Then
                                ' On ajoute la valeur suivante.
                                Dim OldValue As Double = 0
                                If IsNothing(Values(RowCash, ColCash + 1)) = False AndAlso IsNothing(Values(RowCash, ColCash + 1).Number) = False Then OldValue = Values(RowCash, ColCash + 1).Number
                                If (lastcolwithvalue < ColCash + 1 AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then
                                    lastcolwithvalue = ColCash + 1
                                End If
                                SetNumberInSheet(Values, RowCash, ColCash + 1, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * RemainingWidth)
                            Else
                                Dim OldValue As Double = 0
                                If IsNothing(Values(RowCash, LastColInCashFlow)) = False AndAlso IsNothing(Values(RowCash, LastColInCashFlow).Number) = False Then OldValue = Values(RowCash, LastColInCashFlow).Number
                                If (lastcolwithvalue < LastColInCashFlow AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then
                                    lastcolwithvalue = LastColInCashFlow
                                End If
                                SetNumberInSheet(Values, RowCash, LastColInCashFlow, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * RemainingWidth)
                            End If

                        End If
                    Next
                    ' The latest end date goes to column 4 for time frames and to column MaxViews
                    ' for time lists.
                    Dim ColumnForOut As Integer = 0
                    If ForTimeLists = True Then
                        ColumnForOut = MaxViews
                    Else
                        ColumnForOut = 4
                    End If
                    If lastcolwithvalue >= StartColInCashFlow And lastcolwithvalue <= LastColInCashFlow Then
                        ' Rows 4 and 5 of each month column hold its year and month numbers. The
                        ' end date is the last day of that month, for example 30 April 2021.
                        Dim DateMonthForRow As Date = New Date(CInt(Values(4, lastcolwithvalue).Number), CInt(Values(5, lastcolwithvalue).Number), Date.DaysInMonth(CInt(Values(4, lastcolwithvalue).Number), CInt(Values(5, lastcolwithvalue).Number)))
                        Dim oldValueOut As Double = 0
                        If IsNothing(Values(RowCash, ColumnForOut)) = False AndAlso IsNothing(Values(RowCash, ColumnForOut).Number) = False Then oldValueOut = Values(RowCash, ColumnForOut).Number
                        ' Only a later date, or an empty cell, replaces the stored end date, so
                        ' the cell keeps the latest end over all entries.
                        If DateMonthForRow.ToOADate > oldValueOut Or oldValueOut = 0 Then
                            SetNumberInSheet(Values, RowCash, ColumnForOut, DateMonthForRow.ToOADate)
                        End If
                    End If
                    ' Time lists also keep the earliest entry date in column 7. Continue For then
                    ' moves to the next worksheet row, not the next table row, so i is not
                    ' advanced here.
                    If ForTimeLists = True Then
                        Dim oldValueOut As Double = 0
                        If IsNothing(Values(RowCash, 7)) = False AndAlso IsNothing(Values(RowCash, 7).Number) = False Then oldValueOut = Values(RowCash, 7).Number
                        If (RowActualToAdd.ToOADate < oldValueOut) Or oldValueOut = 0 Then SetNumberInSheet(Values, RowCash, 7, RowActualToAdd.ToOADate)
                        Continue For
                    Else
                        ' 20160920 : Third row for the payments.
                        Dim oldValueOut As Double = 0
                        ' For time frames, the payment row sits AddRowsToOutcome rows below the
                        ' work row. Its column 2 keeps the earliest payment date.
                        If IsNothing(Values(RowCash + AddRowsToOutcome, 2)) = False AndAlso IsNothing(Values(RowCash + AddRowsToOutcome, 2).Number) = False Then oldValueOut = Values(RowCash + AddRowsToOutcome, 2).Number
                        If (RowActualToAddPayment.ToOADate < oldValueOut) Or oldValueOut = 0 Then SetNumberInSheet(Values, RowCash + AddRowsToOutcome, 2, RowActualToAddPayment.ToOADate)
                        If ForTimeLists = False Then
                            ' The column and the month fractions are worked out again only when
                            ' the payment date is later than the work date. Otherwise the payment
                            ' row reuses the values found for the work date, and lastcolwithvalue
                            ' carries over from the work row.
                            If RowActualToAddPayment > RowActualToAdd Then
                                lastcolwithvalue = 0
                                mdate = DateForActualizationOnView
                                NumberOfMonthToAddToFindTheRightMonth = 0
                                For cl As Integer = StartColInCashFlow To LastColInCashFlow
                                    If mdate.Year = RowActualToAddPayment.Year And mdate.Month = RowActualToAddPayment.Month Then Exit For
                                    mdate = mdate.AddMonths(1) : NumberOfMonthToAddToFindTheRightMonth += 1
                                Next
                                NumberOfDayInMonth = Date.DaysInMonth(mdate.Year, mdate.Month)
                                NumberOfDaysRemaining = NumberOfDayInMonth + 1 - RowActualToAddPayment.Day 'the 1/1 is 31 days left
                                ValueToAdd = 1
                                NumberOfMonthsImpacted = 1
                                If StartPeriod = EPeriod.Week Then
                                    If NumberOfDaysRemaining < 7 Then 'weeks have 7 days : we dont take the 4th week who represents 3-4 days...
                                        ValueToAdd = NumberOfDaysRemaining / 7
                                    End If
                                    NumberOfMonthsImpacted = 1
                                ElseIf StartPeriod = EPeriod.Month Then

                                    If NumberOfDaysRemaining < NumberOfDayInMonth Then
                                        ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                                    End If


                                    NumberOfMonthsImpacted = 1
                                ElseIf StartPeriod = EPeriod.Quarter Then
                                    If NumberOfDaysRemaining < NumberOfDayInMonth Then
                                        ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                                    End If
                                    NumberOfMonthsImpacted = 3
                                ElseIf StartPeriod = EPeriod.Year Then
                                    If NumberOfDaysRemaining < NumberOfDayInMonth Then
                                        ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                                    End If
                                    NumberOfMonthsImpacted = 12
                                ElseIf StartPeriod = EPeriod.Decade Then
                                    If NumberOfDaysRemaining < NumberOfDayInMonth Then
                                        ValueToAdd = NumberOfDaysRemaining / NumberOfDayInMonth
                                    End If
                                    NumberOfMonthsImpacted = 120
                                End If
                            End If
                            ' Spreads the same total over the payment row, with the same overflow
                            ' and next-month rules as the work row, starting from the payment
                            ' month.
                            For ColCash As Integer = StartColInCashFlow + NumberOfMonthToAddToFindTheRightMonth To StartColInCashFlow + NumberOfMonthToAddToFindTheRightMonth + NumberOfMonthsImpacted - 1
                                If ColCash <= LastColInCashFlow Then
                                    ' On ajoute la valeur suivante.
                                    Dim OldValue As Double = 0
                                    If IsNothing(Values(RowCash + AddRowsToOutcome, ColCash)) = False AndAlso IsNothing(Values(RowCash + AddRowsToOutcome, ColCash).Number) = False Then OldValue = Values(RowCash + AddRowsToOutcome, ColCash).Number
                                    If (lastcolwithvalue < ColCash AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then ' When add 0 in a column, same as do not add, so wo keep in mind the last col really updated.
                                        lastcolwithvalue = ColCash
                                    End If
                                    SetNumberInSheet(Values, RowCash + AddRowsToOutcome, ColCash, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd)
                                Else
                                    Dim OldValue As Double = 0
                                    If IsNothing(Values(RowCash + AddRowsToOutcome, LastColInCashFlow)) = False AndAlso IsNothing(Values(RowCash + AddRowsToOutcome, LastColInCashFlow).Number) = False Then OldValue = Values(RowCash + AddRowsToOutcome, LastColInCashFlow).Number

                                    If (lastcolwithvalue < LastColInCashFlow AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then
                                        lastcolwithvalue = LastColInCashFlow
                                    End If
                                    SetNumberInSheet(Values, RowCash + AddRowsToOutcome, LastColInCashFlow, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd)
                                End If
                                If ValueToAdd < 1 Then
                                    Dim RemainingWidth As Double = 1 - ValueToAdd 'the width of the month which has not been wrote

                                    If ColCash + 1 <= LastColInCashFlow Then
                                        ' On ajoute la valeur suivante.
                                        Dim OldValue As Double = 0
                                        If IsNothing(Values(RowCash + AddRowsToOutcome, ColCash + 1)) = False AndAlso IsNothing(Values(RowCash + AddRowsToOutcome, ColCash + 1).Number) = False Then OldValue = Values(RowCash + AddRowsToOutcome, ColCash + 1).Number
                                        If (lastcolwithvalue < ColCash + 1 AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then
                                            lastcolwithvalue = ColCash + 1
                                        End If
                                        SetNumberInSheet(Values, RowCash + AddRowsToOutcome, ColCash + 1, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * RemainingWidth)
                                    Else
                                        Dim OldValue As Double = 0
                                        If IsNothing(Values(RowCash + AddRowsToOutcome, LastColInCashFlow)) = False AndAlso IsNothing(Values(RowCash + AddRowsToOutcome, LastColInCashFlow).Number) = False Then OldValue = Values(RowCash + AddRowsToOutcome, LastColInCashFlow).Number
                                        If (lastcolwithvalue < LastColInCashFlow AndAlso CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * ValueToAdd) Then
                                            lastcolwithvalue = LastColInCashFlow
                                        End If
                                        SetNumberInSheet(Values, RowCash + AddRowsToOutcome, LastColInCashFlow, OldValue + CDbl(ThatLine.Item("Total")) / NumberOfMonthsImpacted * RemainingWidth)
                                    End If

                                End If
                            Next
                            ' Column 4 of the payment row keeps the latest month end reached by a
                            ' payment. It uses the same rows 4 and 5 date headers as the work row.
                            If lastcolwithvalue >= StartColInCashFlow And lastcolwithvalue <= LastColInCashFlow Then
                                Dim DateMonthForRow As Date = New Date(CInt(Values(4, lastcolwithvalue).Number), CInt(Values(5, lastcolwithvalue).Number), Date.DaysInMonth(CInt(Values(4, lastcolwithvalue).Number), CInt(Values(5, lastcolwithvalue).Number)))
                                Dim oldValueOut2 As Double = 0
                                If IsNothing(Values(RowCash + AddRowsToOutcome, 4)) = False AndAlso IsNothing(Values(RowCash + AddRowsToOutcome, 4).Number) = False Then oldValueOut2 = Values(RowCash + AddRowsToOutcome, 4).Number
                                If DateMonthForRow.ToOADate > oldValueOut2 Or oldValueOut2 = 0 Then
                                    SetNumberInSheet(Values, RowCash + AddRowsToOutcome, 4, DateMonthForRow.ToOADate)
                                End If
                            End If
                        End If
                    End If
                    ' Ok, on passe au suivant.
                    i = i + 1
                    ' When the table runs out, Exit For leaves the worksheet scan. The outer loop
                    ' then ends because i has already reached the row count.
                    If i >= STimedTable.Rows.Count Then Exit For
                    ThatLine = STimedTable.Rows(i)
                End While
                ' The row now held by ThatLine belongs to another kind, so i steps back by one.
                ' Exit For then leaves the worksheet scan, and the outer Next starts the new kind
                ' at that row.
                i = i - 1 ' Ok.
                Exit For
            Next

        Next
    End Sub

End Class
End Namespace

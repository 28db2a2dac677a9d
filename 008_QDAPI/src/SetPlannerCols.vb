' Builds the header text for a time-based planner grid from a start date, a main period (decade,
' year, quarter, month, week or day) and an optional sub-period, returning a string array with one
' row per smallest time slot. The public overload that takes an Estimate.SetOfFieldInfo turns that
' object's header style and periods into this module's own enums and calls the date-driven
' overload, which does the work. It then copies each main-period title down into the rows below
' it. The date-driven overload has one branch per main/sub-period pair and caps the period count
' so the array never exceeds 75 rows. It shows a message and returns Nothing for an unsupported
' pair. Private helpers turn weekday and month numbers into resource strings, roll an impossible
' day over to the next month, and map a month to its quarter.
Imports LorsaTro.Common
Imports KS.Gantt
Namespace QDAPI
Public Module SetPlannerCols

    ''' <summary>
    ''' Period lengths used by the date-driven overload. As a sub-period, None means one row per
    ''' main period with no split. As a main period, None matches no branch, so the result is
    ''' Nothing.
    ''' </summary>
    Public Enum Period
        None
        Decade
        Year
        Quater
        Month
        Week
        Day
    End Enum

    ''' <summary>
    ''' How labels are rendered: Number gives digits and joins month and year with "/", while
    ''' FullWord and ShortWord take the long or short names from the resources. Number is the zero
    ''' value, which the code also tests as ShapeForWord = 0.
    ''' </summary>
    Public Enum WordShape
        Number
        FullWord
        ShortWord
    End Enum

    ''' <summary>
    ''' Maps a Monday-based weekday position (1 = Monday through 7 = Sunday) to its full or short
    ''' resource name. Positions outside 1 to 7 give the WrongWeekValue resource text, and the
    ''' Number shape just returns the position as digits, so 3 gives "3".
    ''' </summary>
    Private Function GetWeekInWord(ByVal WeekPosition As Integer, ByVal Shape As WordShape) As String
        Select Case Shape
            Case WordShape.FullWord
                Select Case WeekPosition
                    Case 1 : Return My.Resources.Monday
                    Case 2 : Return My.Resources.Tuesday
                    Case 3 : Return My.Resources.Wednesday
                    Case 4 : Return My.Resources.Thursday
                    Case 5 : Return My.Resources.Friday
                    Case 6 : Return My.Resources.Saturday
                    Case 7 : Return My.Resources.Sunday
                    Case Else : Return (My.Resources.WrongWeekValue)
                End Select
            Case WordShape.ShortWord
                Select Case WeekPosition
                    Case 1 : Return My.Resources.MondayShort
                    Case 2 : Return My.Resources.TuesdayShort
                    Case 3 : Return My.Resources.WednesdayShort
                    Case 4 : Return My.Resources.ThursdayShort
                    Case 5 : Return My.Resources.FridayShort
                    Case 6 : Return My.Resources.SaturdayShort
                    Case 7 : Return My.Resources.SundayShort
                    Case Else : Return My.Resources.WrongWeekValue
                End Select
            Case Else
                Return WeekPosition.ToString
        End Select
    End Function

    ''' <summary>
    ''' Same scheme for months: 1 to 12 map to the full or short month resource and any other value
    ''' to WrongMonthValue. The Number shape returns the digits, so 8 gives "8", and the callers
    ''' then join it to the year with "/".
    ''' </summary>
    Private Function GetMonthInWord(ByVal MonthPosition As Integer, ByVal Shape As WordShape) As String
        Select Case Shape
            Case WordShape.FullWord
                Select Case MonthPosition
                    Case 1 : Return My.Resources.January
                    Case 2 : Return My.Resources.February
                    Case 3 : Return My.Resources.March
                    Case 4 : Return My.Resources.April
                    Case 5 : Return My.Resources.May
                    Case 6 : Return My.Resources.June
                    Case 7 : Return My.Resources.July
                    Case 8 : Return My.Resources.August
                    Case 9 : Return My.Resources.September
                    Case 10 : Return My.Resources.October
                    Case 11 : Return My.Resources.November
                    Case 12 : Return My.Resources.December
                    Case Else : Return (My.Resources.WrongMonthValue)
                End Select
            Case WordShape.ShortWord
                Select Case MonthPosition
                    Case 1 : Return My.Resources.JanuaryShort
                    Case 2 : Return My.Resources.FebruaryShort
                    Case 3 : Return My.Resources.MarchShort
                    Case 4 : Return My.Resources.AprilShort
                    Case 5 : Return My.Resources.MayShort
                    Case 6 : Return My.Resources.JuneShort
                    Case 7 : Return My.Resources.JulyShort
                    Case 8 : Return My.Resources.AugustShort
                    Case 9 : Return My.Resources.SeptemberShort
                    Case 10 : Return My.Resources.OctoberShort
                    Case 11 : Return My.Resources.NovemberShort
                    Case 12 : Return My.Resources.DecemberShort
                    Case Else : Return (My.Resources.WrongMonthValue)
                End Select
            Case Else
                Return MonthPosition.ToString
        End Select
    End Function


    ''' <summary>
    ''' Entry point for callers holding a SetOfFieldInfo; UseDefault defers to the object's own
    ''' header setting. After the core overload builds the rows, column 0 holds a title only on the
    ''' first row of each main period. The loop below copies that title down so every row carries
    ''' the title of the period it belongs to.
    ''' </summary>
    Public Function GetTextValuesForRow(SetOfFieldInfo As Estimate.SetOfFieldInfo, Optional UseWhat As EShowInHeader = EShowInHeader.UseDefault) As String(,)

        If UseWhat = EShowInHeader.UseDefault Then UseWhat = SetOfFieldInfo.UseWhat

        ' Header styles other than these three leave ShapeForWord at its default value, Number.
        Dim ShapeForWord As WordShape
        Select Case UseWhat
            Case EShowInHeader.FullName : ShapeForWord = WordShape.FullWord
            Case EShowInHeader.ShortName : ShapeForWord = WordShape.ShortWord
            Case EShowInHeader.Numbers : ShapeForWord = WordShape.Number
        End Select

        Dim MainPeriod As Period
        ' A main period that matches none of these cases leaves MainPeriod at None, which makes
        ' the core overload return Nothing.
        Select Case SetOfFieldInfo.MainPeriod
            Case EPeriod.Decade : MainPeriod = Period.Decade
            Case EPeriod.Year : MainPeriod = Period.Year
            Case EPeriod.Quarter : MainPeriod = Period.Quater
            Case EPeriod.Month : MainPeriod = Period.Month
            Case EPeriod.Week : MainPeriod = Period.Week
            Case EPeriod.Day : MainPeriod = Period.Day
        End Select

        Dim SubPeriod As Period
        ' There is no mapping for a decade sub-period. Any unmatched value stays at the default
        ' None, and the main period is then shown unsplit.
        Select Case SetOfFieldInfo.SubPeriod
            Case EPeriod.None : SubPeriod = Period.None
            Case EPeriod.Year : SubPeriod = Period.Year
            Case EPeriod.Quarter : SubPeriod = Period.Quater
            Case EPeriod.Month : SubPeriod = Period.Month
            Case EPeriod.Week : SubPeriod = Period.Week
            Case EPeriod.Day : SubPeriod = Period.Day
        End Select

        ' The period count is passed by reference, so it can come back clamped to the branch's
        ' limit. The maximum is sent as a literal 0 and its output is dropped here.
        Dim Result As String(,) = GetTextValuesForRow(ShapeForWord, SetOfFieldInfo.StartDate, MainPeriod, SubPeriod, SetOfFieldInfo.Periods, 0)
        ' Nothing means the main period matched no branch or the period pair was rejected with a
        ' message.
        If Result Is Nothing Then Return Nothing
        Dim LastStr As String = ""
        For i = 0 To Result.GetUpperBound(0)
            ' Visual Basic's string = treats Nothing as equal to "", so title cells that were
            ' never set are caught here too. Example with twelve months under each year: rows 1 to
            ' 11 take the title of row 0, and row 12 starts the next year's title.
            If Result(i, 0) = "" Then
                Result(i, 0) = LastStr
            Else
                LastStr = Result(i, 0)
            End If
        Next
        Return Result

    End Function

    ''' <summary>
    ''' Returns an array of rows with three columns. Column 0 is the main-period title, set only on
    ''' the first row of each main period, or "" on row 0 when there is no split. Column 1 is the
    ''' text shown for the row. Column 2 is a key built from period letters and numbers, such as
    ''' "Y2024_Q3". NumberOfPeriods is clamped in place to the branch's limit, and
    ''' MaxNumberOfPeriods receives that limit. Unsupported pairs show a message through
    ''' MyMsgBoxForAPI and leave Result as Nothing.
    ''' </summary>
    Public Function GetTextValuesForRow(ShapeForWord As WordShape, BeginingDate As Date, MainPeriod As Period, SubPeriod As Period, ByRef NumberOfPeriods As Integer, ByRef MaxNumberOfPeriods As Integer) As String(,)

        Dim CurYear As Integer = BeginingDate.Year
        Dim CurMonth As Integer = BeginingDate.Month
        ' Quarter of the start month. The year branches use it as the first quarter and to decide
        ' whether a year title spans two calendar years.
        Dim CurQuater As Integer = GetQuarterFromMonth(CurMonth)
        Dim CurDay As Integer = BeginingDate.Day
        Dim NbOfDaysInMonth = Date.DaysInMonth(CurYear, CurMonth)
        ' .NET numbers DayOfWeek from Sunday = 0 to Saturday = 6; the week branches convert or
        ' compare this raw value.
        Dim CurDayOfWeek As Integer = BeginingDate.DayOfWeek
        Dim Result As String(,) = Nothing

        Select Case MainPeriod

            Case Period.Decade

                Select Case SubPeriod

                    Case Period.Year
                        ' The decade counter starts at the start year itself, not at a year ending
                        ' in 0. A start in 2024 therefore gives the decades 2024 - 2033, then 2034
                        ' - 2043, and so on.
                        Dim CurDecade As Integer = CurYear
                        Dim CurYearInLoop As Integer = CurYear

                        ' Ten year rows per decade: a request over 75 rows is cut to 7 decades (70
                        ' rows), and 7 is reported back as the limit.
                        If NumberOfPeriods * 10 > 75 Then NumberOfPeriods = 7
                        ReDim Result(NumberOfPeriods * 10 - 1, 2)
                        MaxNumberOfPeriods = 7
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            Dim SubPeriodCmp As Integer = 0
                            Do
                                Select Case ShapeForWord
                                    Case WordShape.Number
                                        Result(PeriodIdx * 10 + SubPeriodCmp, 1) = Format(CurYearInLoop, "0")
                                    Case WordShape.FullWord
                                        Result(PeriodIdx * 10 + SubPeriodCmp, 1) = My.Resources.Year & " " & Format(CurYearInLoop, "0")
                                    Case WordShape.ShortWord
                                        Result(PeriodIdx * 10 + SubPeriodCmp, 1) = "Y" & Format(CurYearInLoop, "0")
                                End Select
                                ' The key combines the decade start and the year, so the third row
                                ' of the first decade from 2024 is "T2024_Y2026".
                                Result(PeriodIdx * 10 + SubPeriodCmp, 2) = "T" & Format(CurDecade, "0") & "_Y" & Format(CurYearInLoop, "0")
                                CurYearInLoop += 1
                                SubPeriodCmp += 1
                            Loop Until SubPeriodCmp > 9
                            Select Case ShapeForWord
                                ' Only the first of the ten rows gets the title; the wrapper
                                ' overload fills the other nine.
                                Case WordShape.Number : Result(PeriodIdx * 10, 0) = Format(CurDecade, "0") & " - " & Format(CurDecade + 9, "0")
                                Case WordShape.FullWord : Result(PeriodIdx * 10, 0) = My.Resources.Decade & " " & Format(CurDecade, "0") & " - " & Format(CurDecade + 9, "0")
                                Case WordShape.ShortWord : Result(PeriodIdx * 10, 0) = My.Resources.DecemberShort & " " & Format(CurDecade, "0") & " - " & Format(CurDecade + 9, "0")
                            End Select
                            CurDecade += 10
                        Next

                    Case Period.None
                        ' Unsplit branches allow up to 75 periods, one row each.
                        If NumberOfPeriods > 75 Then NumberOfPeriods = 75
                        MaxNumberOfPeriods = 75
                        ReDim Result(NumberOfPeriods - 1, 2)
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            Select Case ShapeForWord
                                ' The end year is the first three digits of the start year
                                ' followed by "9". For four-digit years, 2024 gives "2024 - 2029"
                                ' and the next row, 2034, gives "2034 - 2039".
                                Case WordShape.Number : Result(PeriodIdx, 1) = Format(CurYear + PeriodIdx * 10, "0") & " - " & Left(Format(CurYear + PeriodIdx * 10, "0"), 3) & "9"
                                Case WordShape.FullWord : Result(PeriodIdx, 1) = My.Resources.Decade & " " & Format(CurYear + PeriodIdx * 10, "0") & " - " & Left(Format(CurYear + PeriodIdx * 10, "0"), 3) & "9"
                                Case WordShape.ShortWord : Result(PeriodIdx, 1) = My.Resources.DecemberShort & " " & Format(CurYear + PeriodIdx * 10, "0") & " - " & Left(Format(CurYear + PeriodIdx * 10, "0"), 3) & "9"
                            End Select
                            Result(PeriodIdx, 2) = "T" & Format(CurYear + PeriodIdx * 10, "0")
                        Next
                        ' Without a split there are no titles. Only the first title cell is set,
                        ' to an empty string, and the rest stay Nothing until the wrapper fills
                        ' them with that same empty string.
                        Result(0, 0) = ""

                    Case Else
                        ' Any other sub-period is rejected with a message, and Result stays
                        ' Nothing.
                        MyMsgBoxForAPI(My.Resources.DecadeMustSplitInYears, MsgBoxStyle.Critical, "", 0)

                End Select

            Case Period.Year

                Select Case SubPeriod

                    Case Period.Quater
                        Dim CurQ As Integer = CurQuater
                        Dim CurYearInLoop As Integer = CurYear
                        ' Four quarter rows per year: a request over 75 rows is cut to 18 years
                        ' (72 rows).
                        If NumberOfPeriods * 4 > 75 Then NumberOfPeriods = 18
                        MaxNumberOfPeriods = 18

                        ReDim Result(NumberOfPeriods * 4 - 1, 2)
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1


                            Dim SubPeriodCmp As Integer = 0
                            Do
                                Select Case ShapeForWord
                                    Case WordShape.Number : Result(PeriodIdx * 4 + SubPeriodCmp, 1) = Format(CurQ, "0")
                                    Case WordShape.FullWord : Result(PeriodIdx * 4 + SubPeriodCmp, 1) = My.Resources.Quater & " " & Format(CurQ, "0")
                                    Case WordShape.ShortWord : Result(PeriodIdx * 4 + SubPeriodCmp, 1) = "Q" & Format(CurQ, "0")
                                End Select
                                ' CurQ and CurYearInLoop carry on across periods. A start in
                                ' August 2024 (quarter 3) gives the keys Y2024_Q3, Y2024_Q4,
                                ' Y2025_Q1 and Y2025_Q2, and the next period begins at Y2025_Q3.
                                Result(PeriodIdx * 4 + SubPeriodCmp, 2) = "Y" & Format(CurYearInLoop, "0") & "_Q" & Format(CurQ, "0")
                                CurQ += 1
                                If CurQ > 4 Then CurQ = 1 : CurYearInLoop += 1
                                SubPeriodCmp += 1
                            Loop Until SubPeriodCmp > 3
                            Select Case ShapeForWord
                                Case WordShape.Number
                                    ' A period starting in quarter 1 is one calendar year, while
                                    ' any other start spans two. The August 2024 example is
                                    ' therefore titled "2024/2025" and the next period
                                    ' "2025/2026".
                                    If CurQuater = 1 Then
                                        Result(PeriodIdx * 4, 0) = Format(CurYear + PeriodIdx, "0")
                                    Else
                                        Result(PeriodIdx * 4, 0) = Format(CurYear + PeriodIdx, "0") & "/" & Format(CurYear + PeriodIdx + 1, "0")
                                    End If
                                Case WordShape.FullWord
                                    If CurQuater = 1 Then
                                        Result(PeriodIdx * 4, 0) = My.Resources.Year & " " & Format(CurYear + PeriodIdx, "0")
                                    Else
                                        Result(PeriodIdx * 4, 0) = My.Resources.Year & " " & Format(CurYear + PeriodIdx, "0") & "/" & Format(CurYear + PeriodIdx + 1, "0")
                                    End If
                                Case WordShape.ShortWord
                                    If CurQuater = 1 Then
                                        Result(PeriodIdx * 4, 0) = "Y" & Format(CurYear + PeriodIdx, "0")
                                    Else
                                        Result(PeriodIdx * 4, 0) = "Y" & Format(CurYear + PeriodIdx, "0") & "/" & Format(CurYear + PeriodIdx + 1, "0")
                                    End If
                            End Select
                        Next

                    Case Period.Month
                        Dim CurM As Integer = CurMonth
                        Dim CurYearInLoop As Integer = CurYear
                        ' Twelve month rows per year: a request over 75 rows is cut to 6 years (72
                        ' rows).
                        If NumberOfPeriods * 12 > 75 Then NumberOfPeriods = 6
                        MaxNumberOfPeriods = 6

                        ReDim Result(NumberOfPeriods * 12 - 1, 2)
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1

                            Dim SubPeriodCmp As Integer = 0
                            Do
                                Result(PeriodIdx * 12 + SubPeriodCmp, 1) = GetMonthInWord(CurM, ShapeForWord)
                                ' The month in the key is not padded, e.g. "Y2024_M8", and it
                                ' reads "Y2025_M1" after the December wrap. CurM and CurYearInLoop
                                ' carry on across periods just as the quarters do.
                                Result(PeriodIdx * 12 + SubPeriodCmp, 2) = "Y" & Format(CurYearInLoop, "0") & "_M" & CurM
                                CurM += 1
                                If CurM > 12 Then CurM = 1 : CurYearInLoop += 1
                                SubPeriodCmp += 1
                            Loop Until SubPeriodCmp > 11
                            Select Case ShapeForWord
                                Case WordShape.Number
                                    ' As with quarters, only a January start keeps the title to a
                                    ' single calendar year.
                                    If CurMonth = 1 Then
                                        Result(PeriodIdx * 12, 0) = Format(CurYear + PeriodIdx, "0")
                                    Else
                                        Result(PeriodIdx * 12, 0) = Format(CurYear + PeriodIdx, "0") & "/" & Format(CurYear + PeriodIdx + 1, "0")
                                    End If
                                Case WordShape.FullWord
                                    If CurMonth = 1 Then
                                        Result(PeriodIdx * 12, 0) = My.Resources.Year & " " & Format(CurYear + PeriodIdx, "0")
                                    Else
                                        Result(PeriodIdx * 12, 0) = My.Resources.Year & " " & Format(CurYear + PeriodIdx, "0") & "/" & Format(CurYear + PeriodIdx + 1, "0")
                                    End If
                                Case WordShape.ShortWord
                                    If CurMonth = 1 Then
                                        Result(PeriodIdx * 12, 0) = "Y" & Format(CurYear + PeriodIdx, "0")
                                    Else
                                        Result(PeriodIdx * 12, 0) = "Y" & Format(CurYear + PeriodIdx, "0") & "/" & Format(CurYear + PeriodIdx + 1, "0")
                                    End If
                            End Select
                        Next

                    Case Period.None
                        Dim CurYearInLoop As Integer = CurYear
                        If NumberOfPeriods > 75 Then NumberOfPeriods = 75
                        MaxNumberOfPeriods = 75
                        ReDim Result(NumberOfPeriods - 1, 2)
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            Select Case ShapeForWord
                                Case WordShape.Number
                                    ' Each row is a twelve-month span from the start month, so a
                                    ' non-January start shows two years, e.g. "2024/2025". The key
                                    ' below carries only the first year.
                                    If CurMonth = 1 Then
                                        Result(PeriodIdx, 1) = Format(CurYearInLoop, "0")
                                    Else
                                        Result(PeriodIdx, 1) = Format(CurYearInLoop, "0") & "/" & Format(CurYearInLoop + 1, "0")
                                    End If
                                Case WordShape.FullWord
                                    If CurMonth = 1 Then
                                        Result(PeriodIdx, 1) = My.Resources.Year & " " & Format(CurYearInLoop, "0")
                                    Else
                                        Result(PeriodIdx, 1) = My.Resources.Year & " " & Format(CurYearInLoop, "0") & "/" & My.Resources.Year & " " & Format(CurYearInLoop + 1, "0")
                                    End If
                                Case WordShape.ShortWord
                                    If CurMonth = 1 Then
                                        Result(PeriodIdx, 1) = "Y" & Format(CurYearInLoop, "0")
                                    Else
                                        Result(PeriodIdx, 1) = "Y" & Format(CurYearInLoop, "0") & "/Y" & Format(CurYearInLoop + 1, "0")
                                    End If
                            End Select
                            Result(PeriodIdx, 2) = "Y" & Format(CurYearInLoop, "0")
                            CurYearInLoop += 1
                        Next
                        Result(0, 0) = ""

                    Case Else
                        MyMsgBoxForAPI(My.Resources.YearMustSplitInQuatOrMonth, MsgBoxStyle.Critical, "", 0)

                End Select

            Case Period.Quater

                Select Case SubPeriod

                    Case Period.Month
                        Dim CurM As Integer = CurMonth
                        Dim CurQ As Integer = CurQuater
                        Dim CurYearInLoop As Integer = CurYear
                        ' Three month rows per quarter: a request over 75 rows is cut to 25
                        ' quarters, exactly 75 rows.
                        If NumberOfPeriods * 3 > 75 Then NumberOfPeriods = 25
                        MaxNumberOfPeriods = 25

                        ReDim Result(NumberOfPeriods * 3 - 1, 2)

                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1

                            ' A quarter here runs three months from wherever the start month
                            ' falls, not from a calendar quarter boundary.
                            Dim FirstM, FirstY, LastM, LastY As Integer
                            FirstM = CurM : FirstY = CurYearInLoop
                            LastM = FirstM : LastY = FirstY
                            ' This copy of the period's year advances when the three months cross
                            ' December. The rows of a November 2024 start therefore read November
                            ' 2024, December 2024 and January 2025, while CurYearInLoop waits for
                            ' CurQ to wrap.
                            Dim CurYearJustForTitle = CurYearInLoop
                            For SubPeriodCmp As Integer = 0 To 2
                                ' The Number shape joins month and year with "/", e.g. "11/2024";
                                ' the word shapes use a space instead.
                                Result(PeriodIdx * 3 + SubPeriodCmp, 1) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurYearJustForTitle, "0")
                                ' The key uses the running quarter counter and the month's own
                                ' year. A November 2024 start gives "Q4/2024_M11", "Q4/2024_M12"
                                ' and then "Q4/2025_M1".
                                Result(PeriodIdx * 3 + SubPeriodCmp, 2) = "Q" & Format(CurQ, "0") & "/" & Format(CurYearJustForTitle, "0") & "_M" & CurM
                                CurM += 1
                                If CurM > 12 Then CurM = 1 : CurYearJustForTitle += 1
                            Next
                            ' This finds the last month of the three-month span, wrapping into the
                            ' next year when needed. A start in month 11 ends in month 1 of the
                            ' following year, so the Number title reads "11/2024 - 1/2025".
                            If FirstM + 2 <= 12 Then
                                LastM = FirstM + 2 : LastY = FirstY
                            Else
                                LastM = FirstM + 2 - 12 : LastY = FirstY + 1
                            End If
                            Select Case ShapeForWord
                                Case WordShape.Number : Result(PeriodIdx * 3, 0) = Format(FirstM, "0") & "/" & Format(FirstY, "0") & " - " & Format(LastM, "0") & "/" & Format(LastY, "0")
                                Case WordShape.FullWord : Result(PeriodIdx * 3, 0) = My.Resources.Quater & ": " & GetMonthInWord(FirstM, ShapeForWord) & " " & Format(FirstY, "0") & " - " & GetMonthInWord(LastM, ShapeForWord) & " " & Format(LastY, "0")
                                Case Else : Result(PeriodIdx * 3, 0) = "Q: " & GetMonthInWord(FirstM, ShapeForWord) & " " & Format(FirstY, "0") & " - " & GetMonthInWord(LastM, ShapeForWord) & " " & Format(LastY, "0")
                            End Select
                            ' CurYearInLoop advances only here, once every four periods, which is
                            ' twelve months after the period that started the count.
                            CurQ += 1
                            If CurQ > 4 Then CurQ = 1 : CurYearInLoop += 1
                        Next

                    Case Period.None
                        If NumberOfPeriods > 75 Then NumberOfPeriods = 75
                        MaxNumberOfPeriods = 75
                        ReDim Result(NumberOfPeriods - 1, 2)
                        Dim CurM As Integer = CurMonth
                        Dim CurQ As Integer = CurQuater
                        Dim CurYearInLoop As Integer = CurYear

                        Dim FirstM As Integer = CurM
                        Dim FirstY As Integer = CurYearInLoop
                        Dim LastM As Integer = FirstM
                        Dim LastY As Integer = FirstY

                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            ' Each row spans three months from FirstM, and the next row starts the
                            ' month after LastM. Starting in November 2024, the Number rows read
                            ' "11/2024 - 1/2025" and then "2/2025 - 4/2025".
                            If FirstM + 2 <= 12 Then
                                LastM = FirstM + 2 : LastY = FirstY
                            Else
                                LastM = FirstM + 2 - 12 : LastY = FirstY + 1
                            End If
                            Select Case ShapeForWord
                                Case WordShape.Number : Result(PeriodIdx, 1) = Format(FirstM, "0") & "/" & Format(FirstY, "0") & " - " & Format(LastM, "0") & "/" & Format(LastY, "0")
                                Case WordShape.FullWord : Result(PeriodIdx, 1) = My.Resources.Quater & ": " & GetMonthInWord(FirstM, ShapeForWord) & " " & Format(FirstY, "0") & " - " & GetMonthInWord(LastM, ShapeForWord) & " " & Format(LastY, "0")
                                Case WordShape.ShortWord : Result(PeriodIdx, 1) = "Q: " & GetMonthInWord(FirstM, ShapeForWord) & " " & Format(FirstY, "0") & " - " & GetMonthInWord(LastM, ShapeForWord) & " " & Format(LastY, "0")
                            End Select
                            ' The key uses the quarter counter and its year, e.g. "Q4/2024" and
                            ' then "Q1/2025". This year changes when the counter wraps, not when
                            ' the months do.
                            Result(PeriodIdx, 2) = "Q" & Format(CurQ, "0") & "/" & Format(CurYearInLoop, "0")
                            CurQ += 1
                            If CurQ > 4 Then CurQ = 1 : CurYearInLoop += 1
                            FirstM = LastM + 1 : FirstY = LastY
                            If FirstM > 12 Then FirstM = 1 : FirstY += 1
                        Next
                        Result(0, 0) = ""

                    Case Else
                        MyMsgBoxForAPI(My.Resources.QuaterMustSplitInMonth, MsgBoxStyle.Critical, "", 0)

                End Select

            Case Period.Month
                Select Case SubPeriod
                    Case Period.Day
                        Dim CurD As Integer = CurDay
                        Dim CurM As Integer = CurMonth
                        Dim CurY As Integer = CurYear
                        ' A month can need 31 day rows, so any request whose count times 31
                        ' exceeds 75 (anything above 2) is cut to 2 months.
                        If NumberOfPeriods * 31 > 75 Then NumberOfPeriods = 2
                        MaxNumberOfPeriods = 2
                        ' The array length is the exact number of days in the N months from the
                        ' start month. Starting in February 2024 with 2 periods gives 29 + 31 = 60
                        ' rows.
                        Dim TotalDaysForNPeriods As Integer = 0
                        Dim CurMonthJustToGetDaysPerPeriod As Integer = BeginingDate.Month
                        Dim CurYearJustToGetDaysPerPeriod As Integer = BeginingDate.Year
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            TotalDaysForNPeriods += Date.DaysInMonth(CurYearJustToGetDaysPerPeriod, CurMonthJustToGetDaysPerPeriod)
                            CurMonthJustToGetDaysPerPeriod += 1
                            If CurMonthJustToGetDaysPerPeriod > 12 Then CurMonthJustToGetDaysPerPeriod = 1 : CurYearJustToGetDaysPerPeriod += 1
                        Next
                        ReDim Result(TotalDaysForNPeriods - 1, 2)
                        Dim DaysInMonth As Integer = 0
                        Dim MonthIdx As Integer = 0
                        DaysInMonth = Date.DaysInMonth(CurY, CurM)
                        ' A start on the 1st keeps each title to one month. A later start makes
                        ' each block of days run into the next month, so the title names both
                        ' months, e.g. "February 2024 - March 2024".
                        Dim IsFirstPeriodIsJustAMonth As Boolean = False
                        If CurDay = 1 Then IsFirstPeriodIsJustAMonth = True
                        If IsFirstPeriodIsJustAMonth Then
                            Result(MonthIdx, 0) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurY, "0")
                        Else
                            Result(MonthIdx, 0) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurY, "0") _
                                                & " - " & GetMonthInWord(If(CurM + 1 > 12, 1, CurM + 1), ShapeForWord) _
                                                & If(ShapeForWord = 0, "/", " ") & Format(If(CurM + 1 > 12, CurY + 1, CurY), "0")
                        End If
                        Dim DayIdx As Integer = 0
                        ' The upper bound only guards the loop; it ends through the Exit For once
                        ' every row up to TotalDaysForNPeriods is filled. MonthIdx is the row
                        ' index here, with one row per day.
                        For PeriodIdx As Integer = 0 To 10000
                            ' GetValidDate takes its arguments by reference, so this call can move
                            ' CurY, CurM, CurD and DaysInMonth on to the 1st of the next month.
                            Dim TempDate As Date = GetValidDate(CurY, CurM, CurD, DaysInMonth)
                            ' The Number shape uses the full DateTime.ToString() text; the other
                            ' shapes use the current culture's short date.
                            If ShapeForWord = 0 Then
                                Result(MonthIdx, 1) = TempDate.ToString()
                            Else
                                Result(MonthIdx, 1) = TempDate.ToShortDateString()
                            End If
                            ' The key looks like "M2/2024_D15", with the month unpadded.
                            Result(MonthIdx, 2) = "M" & CurM & "/" & Format(CurY, "0") & "_D" & Format(CurD, "0")
                            MonthIdx += 1
                            If MonthIdx > TotalDaysForNPeriods - 1 Then Exit For
                            DayIdx += 1
                            Dim GoToNextMonth As Boolean = False
                            ' DayIdx counts the rows under the current title, and once it reaches
                            ' the month length, the next row gets a new title. Starting 1 February
                            ' 2024: after the row for the 29th, DayIdx is 29, the date moves to 1
                            ' March, and row 29 gets "March 2024".
                            If DayIdx >= DaysInMonth Then GoToNextMonth = True
                            CurD += 1
                            ' This rolls the date over to the 1st of the next month, or into
                            ' January of the next year after December. It then reloads the month
                            ' length for the new month.
                            If CurD > DaysInMonth Then
                                CurD = 1
                                CurM += 1
                                If CurM > 12 Then CurM = 1 : DaysInMonth = Date.DaysInMonth(CurY, CurM) : CurY += 1
                                DaysInMonth = Date.DaysInMonth(CurY, CurM)
                            End If
                            TempDate = GetValidDate(CurY, CurM, CurD, DaysInMonth)
                            If GoToNextMonth Then
                                If IsFirstPeriodIsJustAMonth Then
                                    Result(MonthIdx, 0) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurY, "0")
                                Else
                                    Result(MonthIdx, 0) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurY, "0") _
                                                        & " - " & GetMonthInWord(If(CurM + 1 > 12, 1, CurM + 1), ShapeForWord) _
                                                        & If(ShapeForWord = 0, "/", " ") & Format(If(CurM + 1 > 12, CurY + 1, CurY), "0")
                                End If
                                DayIdx = 0
                            End If
                        Next
                    Case Period.None
                        If NumberOfPeriods > 75 Then NumberOfPeriods = 75
                        MaxNumberOfPeriods = 75
                        ReDim Result(NumberOfPeriods - 1, 2)
                        Dim CurM As Integer = CurMonth
                        Dim CurY As Integer = CurYear
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            ' A start after the 1st makes each row span two months, e.g. "February
                            ' 2024 - March 2024". The key names only the first month, e.g.
                            ' "M2/2024".
                            If CurDay = 1 Then
                                Result(PeriodIdx, 1) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurY, "0")
                            Else
                                Result(PeriodIdx, 1) = GetMonthInWord(CurM, ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(CurY, "0") _
                                                     & " - " & GetMonthInWord(If(CurM < 12, CurM + 1, 1), ShapeForWord) & If(ShapeForWord = 0, "/", " ") & Format(If(CurM < 12, CurY, CurY + 1), "0")
                            End If
                            Result(PeriodIdx, 2) = "M" & CurM & "/" & Format(CurY, "0")
                            CurM += 1
                            If CurM > 12 Then CurM = 1 : CurY += 1
                        Next
                        Result(0, 0) = ""
                    Case Else
                        MyMsgBoxForAPI(My.Resources.MonthMustSplitInDays, MsgBoxStyle.Critical, "", 0)
                End Select

            Case Period.Week

                Select Case SubPeriod
                    Case Period.Day
                        ' Converts .NET's Sunday = 0 into the Monday-based 1 to 7 that
                        ' GetWeekInWord expects, so Sunday becomes 7.
                        Dim DOW As Integer = If(CurDayOfWeek = 0, 7, CurDayOfWeek)
                        ' Seven day rows per week: a request over 75 rows is cut to 10 weeks (70
                        ' rows).
                        If NumberOfPeriods * 7 > 75 Then NumberOfPeriods = 10
                        MaxNumberOfPeriods = 10

                        Dim dat As Date = BeginingDate
                        Dim CurY1 As Integer = dat.Year

                        ' Weeks start on Monday, and week 1 is the first week holding at least
                        ' four days of the year. The numbers come from the current culture's
                        ' calendar.
                        Dim CurWeek As Integer = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dat, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
                        ReDim Result(NumberOfPeriods * 7 - 1, 2)
                        ' Running week counter used for titles and keys; it wraps in the
                        ' end-of-year step at the bottom of the loop.
                        Dim CurWeekJustForTitlePart As Integer = CurWeek
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            ' Fills seven consecutive days from the start weekday, with DOW
                            ' wrapping from 7 (Sunday) back to 1. A Wednesday start labels the
                            ' rows Wednesday through Tuesday, with keys such as "W10/2024_DW3".
                            For SubPeriodCmp As Integer = 0 To 6
                                Result(PeriodIdx * 7 + SubPeriodCmp, 1) = GetWeekInWord(DOW, ShapeForWord)
                                Result(PeriodIdx * 7 + SubPeriodCmp, 2) = "W" & Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0") & "_DW" & DOW
                                DOW += 1
                                If DOW > 7 Then DOW = 1
                            Next
                            Dim CurWeekForTitle As Integer
                            Dim CurYForTitle As Integer
                            CurWeekForTitle = CurWeekJustForTitlePart : CurYForTitle = CurY1
                            ' Under this week rule December 28 always lies in the last week of its
                            ' year, so its week number (52 or 53) is the count of weeks in CurY1.
                            ' It is recomputed for every period so the wrap follows each year's
                            ' own length.
                            Dim WeeksInYear As Integer = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(New Date(CurY1, 12, 28), Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
                            ' A start from Tuesday to Saturday (values 2 to 6) makes the seven
                            ' days cross into the next week, so the title names both weeks. That
                            ' second week is the next number, or week 1 of the next year after the
                            ' last week. Monday (1) and Sunday (0) give a single-week title.
                            If CurDayOfWeek > 1 Then
                                If CurWeekJustForTitlePart < WeeksInYear Then
                                    CurWeekForTitle = CurWeekJustForTitlePart + 1
                                Else
                                    CurWeekForTitle = 1
                                    CurYForTitle = CurY1 + 1
                                End If
                            End If
                            Select Case ShapeForWord
                                Case WordShape.Number
                                    If CurDayOfWeek > 1 Then
                                        Result(PeriodIdx * 7, 0) = Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0") _
                                                                & " - " & Format(CurWeekForTitle, "0") & "/" & Format(CurYForTitle, "0")
                                    Else
                                        Result(PeriodIdx * 7, 0) = Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0")
                                    End If
                                Case WordShape.FullWord
                                    If CurDayOfWeek > 1 Then
                                        Result(PeriodIdx * 7, 0) = My.Resources.Week & " " & Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0") _
                                                                & " - " & My.Resources.Week & " " & Format(CurWeekForTitle, "0") & "/" & Format(CurYForTitle, "0")
                                    Else
                                        Result(PeriodIdx * 7, 0) = My.Resources.Week & " " & Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0")
                                    End If
                                Case Else
                                    If CurDayOfWeek > 1 Then
                                        Result(PeriodIdx * 7, 0) = "W" & Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0") _
                                                                & " - W" & Format(CurWeekForTitle, "0") & "/" & Format(CurYForTitle, "0")
                                    Else
                                        Result(PeriodIdx * 7, 0) = "W" & Format(CurWeekJustForTitlePart, "0") & "/" & Format(CurY1, "0")
                                    End If
                            End Select
                            ' After the last week of the year the counter goes back to 1 and the
                            ' year advances.
                            If CurWeekJustForTitlePart >= WeeksInYear Then
                                CurWeekJustForTitlePart = 0
                                CurY1 += 1
                            End If
                            CurWeekJustForTitlePart += 1
                        Next
                    Case Period.None
                        If NumberOfPeriods > 75 Then NumberOfPeriods = 75
                        MaxNumberOfPeriods = 75
                        Dim dat As Date = BeginingDate
                        Dim CurY As Integer = dat.Year
                        ' One row per week, starting at the week that holds the start date. The
                        ' label follows the same two-week rule when the start falls from Tuesday
                        ' to Saturday, while the key names only the first week, e.g. "W10/2024".
                        Dim CurWeek As Integer = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dat, Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
                        ReDim Result(NumberOfPeriods - 1, 2)
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            Dim CurWeekForTitle As Integer
                            Dim CurYForTitle As Integer
                            CurWeekForTitle = CurWeek : CurYForTitle = CurY
                            ' Recomputed for the current year on every row, so the wrap below
                            ' follows that year's own 52 or 53 weeks.
                            Dim WeeksInYear As Integer = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(New Date(CurY, 12, 28), Globalization.CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
                            If CurDayOfWeek > 1 Then
                                If CurWeek < WeeksInYear Then
                                    CurWeekForTitle = CurWeek + 1
                                Else
                                    CurWeekForTitle = 1
                                    CurYForTitle = CurY + 1
                                End If
                            End If

                            Select Case ShapeForWord
                                Case WordShape.Number
                                    If CurDayOfWeek > 1 Then
                                        Result(PeriodIdx, 1) = Format(CurWeek, "0") & "/" & Format(CurY, "0") _
                                                                & " - " & Format(CurWeekForTitle, "0") & "/" & Format(CurYForTitle, "0")
                                    Else
                                        Result(PeriodIdx, 1) = Format(CurWeek, "0") & "/" & Format(CurY, "0")
                                    End If
                                Case WordShape.FullWord
                                    If CurDayOfWeek > 1 Then
                                        Result(PeriodIdx, 1) = My.Resources.Week & " " & Format(CurWeek, "0") & "/" & Format(CurY, "0") _
                                                                & " - " & My.Resources.Week & " " & Format(CurWeekForTitle, "0") & "/" & Format(CurYForTitle, "0")
                                    Else
                                        Result(PeriodIdx, 1) = My.Resources.Week & " " & Format(CurWeek, "0") & "/" & Format(CurY, "0")
                                    End If
                                Case Else
                                    If CurDayOfWeek > 1 Then
                                        Result(PeriodIdx, 1) = "W" & Format(CurWeek, "0") & "/" & Format(CurY, "0") & " - " _
                                                            & "W" & Format(CurWeekForTitle, "0") & "/" & Format(CurYForTitle, "0")
                                    Else
                                        Result(PeriodIdx, 1) = "W" & Format(CurWeek, "0") & "/" & Format(CurY, "0")
                                    End If
                            End Select
                            Result(PeriodIdx, 2) = "W" & Format(CurWeek, "0") & "/" & Format(CurY, "0")
                            ' Same wrap as the split weeks: the last week of the year is followed by
                            ' week 1 of the next year.
                            If CurWeek >= WeeksInYear Then CurWeek = 0 : CurY += 1
                            CurWeek += 1
                        Next
                        Result(0, 0) = ""
                    Case Else
                        MyMsgBoxForAPI(My.Resources.WeekMustSplitInDays, MsgBoxStyle.Critical, "", 0)
                End Select

            Case Period.Day
                Select Case SubPeriod
                    Case Period.None
                        If NumberOfPeriods > 75 Then NumberOfPeriods = 75
                        MaxNumberOfPeriods = 75
                        Dim dat As Date = BeginingDate
                        ReDim Result(NumberOfPeriods - 1, 2)
                        ' The Number shape gives the day's position (1, 2, ...), not the day of
                        ' the month. The other shapes show the real date counted from the start
                        ' date, short or long in the current culture.
                        For PeriodIdx As Integer = 0 To NumberOfPeriods - 1
                            Select Case ShapeForWord
                                Case WordShape.Number
                                    Result(PeriodIdx, 1) = Format(PeriodIdx + 1, "0")
                                Case WordShape.ShortWord
                                    Dim dat1 As Date = dat.AddDays(PeriodIdx)
                                    Result(PeriodIdx, 1) = dat1.ToShortDateString()
                                Case Else
                                    Dim dat1 As Date = dat.AddDays(PeriodIdx)
                                    Result(PeriodIdx, 1) = dat1.ToLongDateString()
                            End Select
                            ' The key is relative to the start date, with "D1" for the start date
                            ' itself.
                            Result(PeriodIdx, 2) = "D" & Format(PeriodIdx + 1, "0")
                        Next
                        Result(0, 0) = ""
                    Case Else
                        ' Days cannot be split, so any sub-period other than None is rejected.
                        MyMsgBoxForAPI(My.Resources.UsingDayMainPeriod, MsgBoxStyle.Critical, "", 0)
                End Select

        End Select

        ' Nothing reaches this point when MainPeriod is None or the sub-period was rejected.
        Return Result

    End Function


    ''' <summary>
    ''' Builds the date, and if the constructor throws because the day does not exist in that month,
    ''' uses the 1st of the next month instead. The caller's year, month and day are updated through
    ''' ByRef. Example: (2024, 4, 31) has no April 31, so it gives 1 May 2024 with the month set to
    ''' 5. On a December rollover the year also advances, and NbOfDaysInMonth becomes 31, the length
    ''' of January.
    ''' </summary>
    Private Function GetValidDate(ByRef CurrentYear As Integer, ByRef CurrentMonth As Integer, ByRef CurrentDay As Integer, ByRef NbOfDaysInMonth As Integer) As Date
        Dim ReturnValue As Date
        Dim IsDateError As Boolean = False
        Try
            ReturnValue = New Date(CurrentYear, CurrentMonth, CurrentDay)
        Catch
            IsDateError = True
        End Try
        If IsDateError Then
            CurrentDay = 1
            CurrentMonth += 1
            If CurrentMonth > 12 Then CurrentMonth = 1 : NbOfDaysInMonth = Date.DaysInMonth(CurrentYear, CurrentMonth) : CurrentYear += 1
            ReturnValue = New Date(CurrentYear, CurrentMonth, CurrentDay)
        End If

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Months 1 to 3 give 1, 4 to 6 give 2 and 7 to 9 give 3. Every other value, including
    ''' out-of-range ones such as 0 or 13, falls through to 4.
    ''' </summary>
    Private Function GetQuarterFromMonth(ByVal Month As Integer) As Integer
        Select Case Month
            Case 1, 2, 3 : Return 1
            Case 4, 5, 6 : Return 2
            Case 7, 8, 9 : Return 3
            Case Else : Return 4
        End Select
    End Function

End Module
End Namespace

' Exposes an estimate's column metadata, overhead named ranges and global variables so that
' reports and analyses can be built over them. The constructor keeps the estimate, and every query
' reads from it. The Minutes field query caches its result and, on that first call only, fills the
' per-field time-frame heading table. The overhead range query classifies each sheet by a tag cell
' before deciding whether a name qualifies. Two helpers read values straight from workbooks: one
' turns the estimate's coded period strings into real dates, and one checks whether a WBS column
' holds only numbers.
Imports GemBox.Spreadsheet
Imports SpreadsheetGear
Imports Qdv.CommonApi
Imports System.IO
Imports QD
Imports QDAPI
Namespace QDAPI
Partial Public Class clQDVAnalytics

    ''' <summary>
    ''' Headings and period count for one time-frame set of fields; HeadingInfo's first dimension
    ''' gives NumberOfPeriods.
    ''' </summary>
    Structure TimeFrameInfo
        Public HeadingInfo(,) As String
        Public NumberOfPeriods As Integer

    End Structure
    Private _Estimate As Estimate
    ''' <summary>
    ''' Keyed by Minutes column mnemonic and filled only during the first, uncached run of
    ''' GetAvailableFieldsInMinutes, so running that loop again would hit duplicate keys on Add.
    ''' </summary>
    Private _TimeFrameFields As New Dictionary(Of String, TimeFrameInfo)
    Private _TheFileName As String = ""
    ''' <summary>
    ''' Raw Minutes column map kept from the first GetAvailableFieldsInMinutes call; Nothing until
    ''' then.
    ''' </summary>
    Private _VarColsMinutes As Dictionary(Of String, ColumnDefiner) = Nothing

    Sub New(ByVal Estimate As Estimate)
        Stimulsoft.Base.StiLicense.Key = "YOUR_STIMULSOFT_LICENSE_KEY"
        _Estimate = Estimate
        _TheFileName = IO.Path.GetFileName(_Estimate.FullPathOnDisk)
    End Sub

    ''' <summary>
    ''' Builds one ColumnInfo per WBS column, keyed by the column key converted to a string, so a
    ''' repeated key makes Add throw. WBS fields never carry overhead list or time-frame flags.
    ''' </summary>
    Function GetAvailableFieldsInWBS() As Dictionary(Of String, ColumnInfo)
        Dim Result As New Dictionary(Of String, ColumnInfo)
        Dim Headers = _Estimate.GetColumnDefinitionWBS
        Dim i As Integer = 0
        For Each KVP In Headers
            Dim NewVariable = New ColumnInfo
            With NewVariable
                .KeyForWBS = KVP.Value.ColumnKey
                .ColumnMnemonic = KVP.Value.ColumnID
                .ColumnName = KVP.Value.ShownName
                .ParentName = ""
                .FieldFormatMinutes = 7
                .FieldFormatWBS = KVP.Value.TypeOfColumn
                .IsASumField = KVP.Value.IsASumField
                .IsAFreeListFromOverhead = False
                .IsASetOfFieldsListFromOverhead = False
                .IsATimeFrameSetOfField = False
                Result.Add(CStr(KVP.Value.ColumnKey), NewVariable)
            End With
            i += 1
        Next
        Return Result
    End Function
    Private LastColumnInExpanded As Integer = 0
    ''' <summary>
    ''' Cache for GetAvailableFieldsInMinutes; once set, later calls return the same dictionary
    ''' instance.
    ''' </summary>
    Private _AvailableFieldsInMinute As Dictionary(Of String, ColumnInfo) = Nothing
    Public SelectedWorksheet As SpreadsheetGear.IWorksheet
    ''' <summary>
    ''' Lower-cases and trims every key, so callers can match mnemonics without regard to case or
    ''' padding. Two keys that differ only in case both stay in the list.
    ''' </summary>
    Function GetMinuteFieldsDependingOnCalcSellingProcess() As List(Of String)
        Dim FieldSLInfo = _Estimate.GetFieldsDependingOnCalcSellingPrices

        Dim Result As New List(Of String)
        For Each Key As String In FieldSLInfo.Keys
            Result.Add(Key.ToLower.Trim)
        Next

        Return Result
    End Function
    ''' <summary>
    ''' Scans the overhead workbook of the given version and keeps named ranges fit for reporting.
    ''' It skips sheet-scoped names (they contain "!"), system names, names with no range, and
    ''' ranges on "_Template" sheets. The result is sorted by English sheet name.
    ''' </summary>
    Function GetValidNamedRangesInOverhead(ByVal Version As Integer) As List(Of OverheadNamedRange)
        Dim Result As New List(Of OverheadNamedRange)
        Dim WbOverhead = _Estimate.GetOverheadWorkbook(Version)
        For Each MyName As SpreadsheetGear.IName In WbOverhead.Names
            If Not MyName.Name.Contains("!") Then
                If Not MyName.Name.Contains("QDV_System") Then
                    If Not IsNothing(MyName.RefersToRange) Then
                        Dim MyRange As SpreadsheetGear.IRange = MyName.RefersToRange
                        ' User sheets accept only names beginning with "report_", ignoring case,
                        ' and drop their first column, so such a range needs at least three
                        ' columns. Other sheets accept names containing "_global_range_" but
                        ' exclude monthly and weekly time-frame sheets and need at least two
                        ' columns. For example, Report_Costs spanning two columns on a user sheet
                        ' is rejected because 2 > 2 is false.
                        If Not MyRange.Worksheet.Name.EndsWith("_Template") Then
                            Dim ColStartWith = 1
                            Dim KindOfSheet = GetKindOfSheet(MyRange.Worksheet)
                            Dim IsValid = False
                            If KindOfSheet = KindOfOverheadSheet.User Then
                                ColStartWith = 2 ' On saute la colonne 1
                                If MyName.Name.ToLower.StartsWith("REPORT_".ToLower) Then
                                    IsValid = True
                                End If
                            ElseIf MyName.Name.ToLower.Contains("_Global_Range_".ToLower) Then
                                IsValid = True
                                Select Case KindOfSheet
                                    Case KindOfOverheadSheet.TimeFrameM, KindOfOverheadSheet.TimeFrameW
                                        IsValid = False
                                    Case Else
                                        ' on laisse passer
                                End Select
                            End If
                            If IsValid Then
                                If MyRange.ColumnCount > ColStartWith Then
                                    Dim NewNamedRange = New OverheadNamedRange
                                    With NewNamedRange
                                        .Name = MyName.Name
                                        .RefersToRange = MyRange
                                        .SheetName = MyRange.Worksheet.Name
                                        .LocalizedSheetName = MyRange.Worksheet.Name
                                        .KindOfSheet = KindOfSheet
                                        ' GetEnglishNativeNames is called after LocalizedSheetName
                                        ' and KindOfSheet are set on the same object, and its
                                        ' result then replaces SheetName. That makes SheetName the
                                        ' English name used for sorting, while LocalizedSheetName
                                        ' keeps the workbook's own name.
                                        Dim SheetNameInEnglish = GetEnglishNativeNames(NewNamedRange)
                                        .SheetName = SheetNameInEnglish
                                    End With
                                    Result.Add(NewNamedRange)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Return Result.OrderBy(Function(x) x.SheetName).ToList
    End Function

    ''' <summary>
    ''' Identifies an overhead sheet by the tag text in cell IV2. A SUMMARY sheet maps to None, and
    ''' any unmatched or empty tag makes the sheet a User sheet.
    ''' </summary>
    Private Function GetKindOfSheet(ByVal Sheet As SpreadsheetGear.IWorksheet) As KindOfOverheadSheet
        Dim Result As KindOfOverheadSheet
        Select Case Sheet.Cells("IV2").Text
            Case "SUMMARY"
                Result = KindOfOverheadSheet.None
            Case "CURRENCIES"
                Result = KindOfOverheadSheet.Currencies
            Case "MATERIAL"
                Result = KindOfOverheadSheet.Material
            Case "WORKFORCE"
                Result = KindOfOverheadSheet.Workforce
            Case "TIMEFRAMEM"
                Result = KindOfOverheadSheet.TimeFrameM
            Case "TIMEFRAMEW"
                Result = KindOfOverheadSheet.TimeFrameW
            Case "FAMILIES"
                Result = KindOfOverheadSheet.Families
            Case "PLANNER"
                Result = KindOfOverheadSheet.Planner
            Case "CASHDATA"
                Result = KindOfOverheadSheet.CashData
            Case "MANUFACTURERS"
                Result = KindOfOverheadSheet.Manufacturers
            Case "SUPPLIERS"
                Result = KindOfOverheadSheet.Suppliers
            Case "USER DEFINED FIELDS"
                Result = KindOfOverheadSheet.UserDefinedFields
            Case "CUSTOM COLUMNS"
                Result = KindOfOverheadSheet.CustomColumns
            Case "LIST BOX"
                Result = KindOfOverheadSheet.ListBox
            Case "NAMES"
                Result = KindOfOverheadSheet.Names
            Case "WBS"
                Result = KindOfOverheadSheet.WBS
            Case Else
                Result = KindOfOverheadSheet.User
        End Select
        Return Result
    End Function
    ''' <summary>
    ''' Turns the Minutes column map into ColumnInfo entries keyed by mnemonic. It skips
    ''' system-reserved columns and the embedded-document and quantity-in-minutes/options columns.
    ''' Results are cached, so the first call alone does the work.
    ''' </summary>
    Function GetAvailableFieldsInMinutes() As Dictionary(Of String, ColumnInfo)
        If Not IsNothing(_AvailableFieldsInMinute) Then
            Return _AvailableFieldsInMinute
        End If
        Dim Result As New Dictionary(Of String, ColumnInfo)
        _VarColsMinutes = _Estimate.GetColumnDefinitionMap(Estimate.View.Minutes, False, "")
        Dim ColsToIgnore As New List(Of String)
        ColsToIgnore.Add("EmbeddedExcel")
        ColsToIgnore.Add("EmbeddedWord")
        ColsToIgnore.Add("QuantityInMinutes")
        ColsToIgnore.Add("QuantityInOptions")
        Dim TimeFrameSetOfFields As New Dictionary(Of String, TimeFrameInfo)
        Dim i As Integer = 0
        For Each KeyValue As KeyValuePair(Of String, ColumnDefiner) In _VarColsMinutes
            If Not KeyValue.Value.ReservedForSystem Then
                If Not ColsToIgnore.Contains(KeyValue.Key) Then
                    ' Suivant le type : 1: Ajout dans la section ListBox
                    '                         2: Ajout dans la section SetOfFields
                    '                         3: Ajout dans les champs normaux
                    If KeyValue.Value.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                        Dim NumberOfPeriods As Integer = 0
                        Dim HeadingInfo(,) As String
                        If TimeFrameSetOfFields.ContainsKey(KeyValue.Value.SetOfFields) Then
                            HeadingInfo = TimeFrameSetOfFields(KeyValue.Value.SetOfFields).HeadingInfo
                            NumberOfPeriods = TimeFrameSetOfFields(KeyValue.Value.SetOfFields).NumberOfPeriods
                        Else
                            HeadingInfo = SetPlannerCols.GetTextValuesForRow(_Estimate.GetSetOfFieldInfo(KeyValue.Value.SetOfFields), Common.EShowInHeader.UseDefault)
                            Dim NewTimeFrame = New TimeFrameInfo
                            With NewTimeFrame
                                .HeadingInfo = HeadingInfo
                                ' Each period is one row of HeadingInfo, so a heading array with
                                ' 12 rows gives NumberOfPeriods = 12.
                                .NumberOfPeriods = HeadingInfo.GetLength(0)
                                TimeFrameSetOfFields.Add(KeyValue.Value.SetOfFields, NewTimeFrame)
                                NumberOfPeriods = HeadingInfo.GetLength(0)
                            End With
                        End If
                        Dim NewTimeInfo = New TimeFrameInfo
                        With NewTimeInfo
                            .HeadingInfo = HeadingInfo
                            .NumberOfPeriods = NumberOfPeriods
                        End With
                        _TimeFrameFields.Add(KeyValue.Key, NewTimeInfo)
                    End If

                    Dim NewVariable = New ColumnInfo
                    With NewVariable
                        .KeyForWBS = -1
                        .ColumnMnemonic = KeyValue.Key
                        .ColumnName = KeyValue.Value.ShownFieldNameL("")
                        .ParentName = KeyValue.Value.ParentNameL("")
                        .FieldFormatMinutes = KeyValue.Value.FieldFormat
                        .FieldFormatWBS = Common.TypeOfBoQColumn.User
                        ' A column defined as report-only is flagged so callers can tell it apart
                        ' from editable fields. Only the Sum type counts as a sum field.
                        If KeyValue.Value.AllowedDef = exAllowedDef.ReportOnly Then
                            .ReportOnlyField = True
                        Else
                            .ReportOnlyField = False
                        End If
                        If KeyValue.Value.SumType = ColumnDefiner.ESumType.Sum Then
                            .IsASumField = True
                        Else
                            .IsASumField = False
                        End If
                        .IsAFreeListFromOverhead = False
                        .IsASetOfFieldsListFromOverhead = False
                        .HasPotentiallyAStructure = False
                        .IsATimeFrameSetOfField = False
                        ' The five overhead list boxes mark a column as a free list that may have
                        ' a structure.
                        Select Case KeyValue.Value.ListBox
                            Case EListBox.ListBox0, EListBox.ListBox1, EListBox.ListBox2, EListBox.ListBox3, EListBox.ListBox4
                                .IsAFreeListFromOverhead = True
                                .HasPotentiallyAStructure = True
                            Case Else
                                '' On ne fait rien
                        End Select
                        ' A column counts as a set-of-fields list only if it names a set of
                        ' fields, comes from the material, workforce or time-frame table, and its
                        ' mnemonic ends in "kindid", ignoring case. When it comes from the
                        ' time-frame table, it is also flagged as time-frame.
                        If (KeyValue.Value.SetOfFields <> "") AndAlso (KeyValue.Value.FromWhichTable = FromWhichTableEnum.DataMinutesMT _
                                                                      Or KeyValue.Value.FromWhichTable = FromWhichTableEnum.DataMinutesWF _
                                                                      Or KeyValue.Value.FromWhichTable = FromWhichTableEnum.DataMinutesPL) _
                                                                        AndAlso .ColumnMnemonic.ToLower.EndsWith("kindid") Then
                            .IsASetOfFieldsListFromOverhead = True
                            .HasPotentiallyAStructure = True
                            If KeyValue.Value.FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
                                .IsATimeFrameSetOfField = True
                            End If
                        End If
                        Result.Add(KeyValue.Key, NewVariable)
                    End With
                    i += 1
                End If
            End If
        Next
        _AvailableFieldsInMinute = Result
        Return Result
    End Function

    Function GetGlobalVariables(ByVal TheVersion As Integer) As Dictionary(Of String, Estimate.GlobalVarInfo)
        Return _Estimate.GetGlobalVariables(TheVersion)
    End Function

    ' ----------------------------------------------------------------------------------------------------------
    ' Traduction de la date telle qu'indiquée dans les données et la date réelle en jour
    ' ----------------------------------------------------------------------------------------------------------
    Private Function GetRealDateFromDateString(ByVal DateStringAsInQDV As String) As DateTime
        ' Year is obligatory
        Dim DateResult As DateTime = Date.Now
        Dim TempDateForYear As String = ""
        Dim WasADateFound As Boolean = False

        If DateStringAsInQDV.Contains("Y") Then
            TempDateForYear = DateStringAsInQDV.Substring(InStr(DateStringAsInQDV, "Y"), 4)
        ElseIf DateStringAsInQDV.Contains("/") Then
            TempDateForYear = DateStringAsInQDV.Substring(InStr(DateStringAsInQDV, "/"), 4)
        End If
        Dim TheYear As Integer = CInt(TempDateForYear)

        Dim TempDateForMonth As String = ""
        ' Month is not obligatory
        If DateStringAsInQDV.Contains("M") Then
            Dim ThePosOfM As Integer = InStr(DateStringAsInQDV, "M")
            ' String temp
            TempDateForMonth = Mid(DateStringAsInQDV + " ", ThePosOfM + 1, 2).Replace("/", "").Replace("_", "").Trim
        End If
        ' Week is not obligatory
        Dim TheWeek As Integer
        If DateStringAsInQDV.Contains("W") Then
        End If
        ' A quarter sets the month to the quarter's first month only when no "M" month was found:
        ' "Q3" gives month 7. A quarter digit outside 1 to 4 leaves the month empty, and it later
        ' defaults to 1.
        If DateStringAsInQDV.Contains("Q") Then
            If TempDateForMonth = "" Then
                Dim ThePosOfQ As Integer = InStr(DateStringAsInQDV, "Q")
                Dim TempDateQuarter As String = Mid(DateStringAsInQDV, ThePosOfQ + 1, 1)
                Select Case TempDateQuarter
                    Case "1"
                        TempDateForMonth = "1"
                    Case "2"
                        TempDateForMonth = "4"
                    Case "3"
                        TempDateForMonth = "7"
                    Case "4"
                        TempDateForMonth = "10"
                End Select
            End If
        End If
        ' Day is not obligatory
        Dim TempDateForDay As String = ""
        ' "DW" is checked before "D" because "D" alone would also match it. The single digit after
        ' "DW" is a 1-based day offset from the start of the week, so "DW" followed by 3 adds two
        ' days.
        If DateStringAsInQDV.Contains("DW") Then
            Dim DayForWeek As String = Mid(DateStringAsInQDV + " ", InStr(DateStringAsInQDV, "W") + 1, 2).Replace("/", "").Replace("_", "").Trim()
            ' The week number is taken from the two characters that follow the first "W" marker
            ' of the code.
            Dim StartDateForWeek As DateTime = GetWeekStartDate(CInt(DayForWeek), TheYear)
            Dim ThePosOfDw As Integer = InStr(DateStringAsInQDV, "DW")
            Dim TempDateForDayInWeek As String = Mid(DateStringAsInQDV + " ", ThePosOfDw + 2, 1).Replace("/", "").Replace("_", "").Trim
            DateResult = StartDateForWeek.AddDays(CInt(TempDateForDayInWeek) - 1)
            WasADateFound = True
        ElseIf DateStringAsInQDV.Contains("D") Then
            Dim ThePosOfD As Integer = InStr(DateStringAsInQDV, "D")
            ' String temp
            TempDateForDay = Mid(DateStringAsInQDV + " ", ThePosOfD + 1, 2).Replace("/", "").Replace("_", "").Trim
        End If
        ' A missing day or month defaults to 1, so a year-only code gives the first day of that
        ' year.
        If TempDateForDay = "" Then TempDateForDay = "1"
        If TempDateForMonth = "" Then TempDateForMonth = "1"
        ' SI IL N'Y AVAIT QUE YYYY, alors pas de mois !
        Dim TheDay As Integer = CInt(TempDateForDay)
        Dim TheMonth As Integer = CInt(TempDateForMonth)
        ' Si la date a été trouvée depuis le numéro de semaine dw05_2 par exemple, alors on n'interprete pas Jour/mois
        ' ce qui est fait pour créer la date la première fois -> c'est forcément le premier jour de la semaine
        If Not WasADateFound Then
            DateResult = New Date(TheYear, TheMonth, TheDay)
        End If

        Return DateResult
    End Function

    ''' <summary>
    ''' Looks in the worksheet at index 1 for the column whose header cell, row index 1 from column
    ''' index 26 on, equals KeyOfColumn. It then checks every non-empty cell from row index 12 down.
    ''' It returns False at the first non-numeric cell, and True when all are numeric or no column
    ''' matches.
    ''' </summary>
    Shared Function IsNumericInColumn(ByVal WbsWorkbook As IWorkbook, ByVal KeyOfColumn As Integer) As Boolean
        For i As Integer = 26 To WbsWorkbook.Worksheets.Item(1).UsedRange.ColumnCount - 1
            If IsNumeric(WbsWorkbook.Worksheets.Item(1).Cells(1, i).Value) AndAlso WbsWorkbook.Worksheets.Item(1).Cells(1, i).Value = KeyOfColumn Then
                ' Do we find the value at least once
                For j As Integer = 12 To WbsWorkbook.Worksheets.Item(1).UsedRange.RowCount - 1
                    If WbsWorkbook.Worksheets.Item(1).Cells(j, i).Text <> "" Then
                        If Not IsNumeric(WbsWorkbook.Worksheets.Item(1).Cells(j, i).Value) Then
                            Return False
                        End If
                    End If
                Next
                ' Only the first column with a matching key is checked.
                Exit For
            End If
        Next
        Return True
    End Function
End Class
End Namespace

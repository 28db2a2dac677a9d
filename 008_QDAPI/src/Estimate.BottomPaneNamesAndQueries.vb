' Trims the bottom pane of a minutes workbook so it keeps only the workbook names that its first
' sheet's formulas use, stores that workbook as a compressed blob, and declares the holder classes
' used by row and sum calculations. OptimizeBottomPaneOfMinutesByFeedingOnlyUsedNames asks
' GetValuesForPasteName for every candidate name and its value. It then splits each formula into
' words and keeps the words that match a candidate. Next it deletes all workbook names, re-adds
' only the matched ones, and lists them on a second sheet. RowQueries and SumQueries hold SQLite
' commands and adapters that their owner must release through their Dispose methods.
Imports System.Collections.Generic
Imports LorsaTro.Data
Imports Qdv.CommonApi
Imports LorsaTro.Common.BimBase
Imports System.Data.SQLite
Imports System.Data.Common
Imports SpreadsheetGear
Imports System.Linq

Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Variables"

#End Region

#Region "To Feed Names in BottomOfMinute output"
    ''' <summary>
    ''' The workbook is changed in place. Extra sheets are removed before the size check, so an
    ''' early exit still leaves a single-sheet workbook whose names are untouched.
    ''' </summary>
    Public Sub OptimizeBottomPaneOfMinutesByFeedingOnlyUsedNames(ByRef theBottomOfMinutesWorkbook As SpreadsheetGear.IWorkbook)
        If theBottomOfMinutesWorkbook.Sheets.Count > 1 Then
            ' Index 1 is deleted again and again because the later sheets shift down after each
            ' delete, until only the first sheet remains.
            Do While theBottomOfMinutesWorkbook.Sheets.Count > 1
                theBottomOfMinutesWorkbook.Sheets(1).Delete()
            Loop
        End If
        ' The keys of this map are the only names that can survive. Its values become the
        ' definitions of the re-added names.
        Dim pasteNames As Dictionary(Of String, Object) = GetValuesForPasteName(View.Minutes, Nothing)
        With theBottomOfMinutesWorkbook
            '   what is needed here is to find out the names which are really used
            '       in cell formulas only.
            Dim pasteNameList As New List(Of String)
            ' Keys are upper-cased so a name written in any case inside a formula still matches.
            For Each naam As String In pasteNames.Keys
                pasteNameList.Add(naam.ToUpper)
            Next
            ' The raw values interface reads cells by zero-based row and column without going
            ' through ranges.
            Dim vals As SpreadsheetGear.Advanced.Cells.IValues = .ActiveWorksheet
            Dim nameList As New List(Of String) 'So I add my names in a list.
            Const MinColumn As Integer = 0 '   these limits appeared 
            Const MinRow As Integer = 0 '      by intial tests.
            Dim MaxColumn As Integer = .ActiveWorksheet.UsedRange.ColumnCount - 1 '   Intiial test
            Dim MaxRow As Integer = .ActiveWorksheet.UsedRange.RowCount - 1 '  Initial test
            ' The guard multiplies the used extent less one in each direction. For example, 200
            ' rows by 60 columns gives 199*59 = 11741, so the user is warned and nothing is
            ' scanned. A single used row or column gives a product of 0 and always passes.
            If (MaxRow * MaxColumn) > 10000 Then
                Common.MsgBox(My.Resources.PleaseReduceNumberOfCells, MsgBoxStyle.Exclamation, "", 0)
                Exit Sub
            End If
            ' The bounds add the used range's start offset, so the scan reaches the last used row.
            ' For a used range starting at row 5 with 10 rows, MaxRow is 9 and the loop runs over
            ' rows 0 to 14. The same holds for columns.
            For r As Integer = MinRow To MaxRow + .ActiveWorksheet.UsedRange.Row
                For c As Integer = MinColumn To MaxColumn + .ActiveWorksheet.UsedRange.Column
                    Dim cell As SpreadsheetGear.Advanced.Cells.IValue = vals(r, c)
                    If IsNothing(cell) Then Continue For
                    If IsDBNull(cell) Then Continue For 'makes problems
                    ' Only formulas are scanned, because a name typed as a plain value does not
                    ' reference anything.
                    If Not cell.HasFormula Then Continue For
                    '           look first if it is between quotes → String
                    Dim theFormula As String = cell.Formula
                    Dim uncommented As String = ""
                    Dim betweenquotes As Boolean = False
                    ' Each double quote toggles the in-string state, and quoted text is dropped
                    ' along with the quotes. For example, =A1&"x+VALUE_Cost" becomes =A1&, so a
                    ' name inside a text literal is not counted. An escaped "" toggles twice and
                    ' stays inside the literal.
                    For e As Integer = 0 To theFormula.Length - 1
                        Dim oneletter As String = theFormula.Substring(e, 1)
                        If oneletter = """" Then
                            betweenquotes = Not betweenquotes
                        ElseIf Not betweenquotes Then
                            uncommented &= oneletter
                        End If
                    Next
                    For e As Integer = 0 To uncommented.Length - 1
                        Dim oneletter As String = Mid(uncommented, e + 1, 1)
                        ' Only these characters and the list separator end a word. Any other
                        ' character stays inside the word, and a name written
                        ' next to it is not matched.
                        If oneletter = "+" OrElse oneletter = "-" OrElse oneletter = "/" OrElse oneletter = "*" _
                           OrElse oneletter = "<" OrElse oneletter = ">" OrElse oneletter = ":" OrElse oneletter = "%" _
                           OrElse oneletter = "^" OrElse oneletter = " " OrElse oneletter = "(" OrElse oneletter = ")" _
                           OrElse oneletter = "@" OrElse oneletter = "&" OrElse oneletter = "=" OrElse oneletter = "\" _
                           OrElse oneletter = CStr(Common.ListSeparator) Then
                            ' The Mid statement overwrites the character in place with the pipe,
                            ' so the string length and positions never change. For example,
                            ' =VALUE_Cost*2 becomes |VALUE_Cost|2.
                            Mid(uncommented, e + 1, 1) = "|"
                        End If

                    Next
                    ' The formula is split on the pipe into candidate words such as function
                    ' names, cell references and workbook names.
                    Dim tab() As String = SQLiteConvert.Split(uncommented, "|"c)
                    '                   this "tab" contains words like "functions", variables, cellReferences
                    For ti As Integer = 0 To tab.Length - 1
                        Dim naam = tab(ti).Trim.ToUpper
                        ' Empty words are never kept.
                        If naam.Length < 1 Then Continue For
                        ' Words that are not candidate names, such as A1 or SUM, are dropped. A
                        ' name is kept only once, however many cells use it.
                        If Not pasteNameList.Contains(naam) Then Continue For
                        If Not nameList.Contains(naam) Then nameList.Add(naam)
                    Next
                Next
            Next

            '       Now I have a list of names actually used in minutes cell formulas.
            '       Let me remove from the workbook all names and then put those of pastenamelist 
            '       which are indeed used
            Dim nameName As New List(Of String)
            ' The names are copied to a list first, so that deleting them does not change the
            ' collection being enumerated.
            For Each nae As SpreadsheetGear.IName In .Names
                nameName.Add(nae.Name)
            Next
            ' A single Try wraps the whole loop. If one deletion throws, the remaining names after
            ' it stay in the workbook.
            Try
                For Each nom As String In nameName
                    .Names(nom).Delete()
                Next
            Catch ex As Exception
                'do nothing
            End Try
            ' The loop walks pasteNames rather than nameList, so each name is re-added with its
            ' original key casing.
            For Each paireNom As KeyValuePair(Of String, Object) In pasteNames
                If nameList.Contains(paireNom.Key.ToUpper) Then
                    Try
                        If IsNumeric(paireNom.Value) Then
                            ' A numeric value is stored as the text of a number. For example, the
                            ' integer 1 becomes the formula 1.
                            .Names.Add(paireNom.Key, CStr(CDbl(paireNom.Value)))
                        Else
                            Dim strValue As String = CStr(paireNom.Value)
                            ' A value already wrapped in double quotes is used as a string literal
                            ' as it stands.
                            If strValue.StartsWith("""") AndAlso strValue.EndsWith("""") Then
                                .Names.Add(paireNom.Key, CStr(paireNom.Value))
                            Else
                                ' Any other value is wrapped in quotes with inner quotes doubled.
                                ' For example, $0.00$ becomes "$0.00$", and ab"c becomes "ab""c".
                                .Names.Add(paireNom.Key, """" & CStr(paireNom.Value).Replace("""", """""") & """")
                            End If

                        End If
                    Catch ex As Exception
                        Try
                            ' If the real value cannot be added, the name still exists with a text
                            ' marker, so formulas that use it do not fail on an undefined name. A
                            ' second failure is ignored and the name stays undefined.
                            .Names.Add(paireNom.Key, """#ERROR#""")
                        Catch
                        End Try
                    End Try
                End If
            Next
            '   Now the output is filled with smaller worksheets
            Dim ws As SpreadsheetGear.IWorksheet = Nothing
            ' A second sheet is added to hold the list. The first sheet is then reselected so it
            ' stays the active one.
            If theBottomOfMinutesWorkbook.Sheets.Count < 2 Then
                ws = theBottomOfMinutesWorkbook.Worksheets.Add
                theBottomOfMinutesWorkbook.Worksheets(0).Select()
            Else
                ws = theBottomOfMinutesWorkbook.Worksheets(1)
            End If
            ' Old content is cleared so that names from an earlier run do not remain below the new
            ' list.
            ws.UsedRange.Clear()
            Dim row As Integer = 1
            For Each nm As String In nameList
                ' Names are written to column A starting at the second row, one per row, in the
                ' order they were first found during the scan.
                ws.Cells(row, 0).Value = nm
                row += 1
            Next
            ' Cell A1 holds a marker that tells readers of this sheet that it lists only the names
            ' in use.
            ws.Cells(0, 0).Value = "[ONLYUSEDNAMESARELISTED]"

        End With
    End Sub

    ''' <summary>
    ''' Builds the name-to-value map from the column definitions of the given view, the overhead
    ''' workbook's set sheets, the default currency and the global variables. Text columns get their
    ''' number format wrapped in $, and other columns get it wrapped in !. Every entry goes through
    ''' Dictionary.Add, so a key produced twice, for example a global variable named like a
    ''' generated key, throws and the whole call fails.
    ''' </summary>
    Public Function GetValuesForPasteName(View As Estimate.View, Optional ByVal globalVars As Dictionary(Of String, GlobalVarInfo) = Nothing) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        Dim theworkbook As SpreadsheetGear.IWorkbook = GetOverheadWorkbook()
        '       Je vais utiliser le code pour 'Evaluates" et "States" pour retrouver les numéros de colonnes
        Dim Columns As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View, True, "")
        Dim specialFields As New List(Of String)
        ' In the Minutes view these fields receive heading, bottom, set and group names even when
        ' they have no sum type.
        If View = View.Minutes Then
            specialFields.Add("Description".ToUpper)
            specialFields.Add("Unit".ToUpper)
            specialFields.Add("Reference".ToUpper)
            specialFields.Add("Manufacturer".ToUpper)
            specialFields.Add("Family".ToUpper)
            specialFields.Add("UserDefinedField".ToUpper)
            specialFields.Add("QuantityPerUnit".ToUpper)
            specialFields.Add("EVALUATED_QUANTITY".ToUpper)
            ' The quantity field name is added only when it is not already listed, so the list
            ' holds no duplicate.
            If Not specialFields.Contains(getQuantityRep().ToUpper) Then specialFields.Add(getQuantityRep().ToUpper)
            specialFields.Add("VARIABLES_FOR_SETS".ToUpper)
        End If
        For Each Column As ColumnDefiner In Columns.Values
            ' Hidden columns are skipped entirely, including the set label and parent lookups
            ' below.
            If Column.VisibleInBottom = VisibleInGridEnum.Hidden Then Continue For
            If View = View.Minutes Then
                Select Case Column.ColumnId
                    ' These two quantity columns never get names in the Minutes view.
                    Case "QuantityInMinutes", "QuantityInOptions"
                        Continue For
                End Select
            End If
            ' Only columns allowed in the bottom pane that do not come from the planner detail
            ' table get VALUE_, LABEL_ and PARENT_ names.
            If Column.AllowedInBottom = 1 And Not Column.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                If Column.FieldFormat = Qdv.CommonApi.FieldFormat.TextEnum Then
                    result.Add("VALUE_" & Column.ColumnId, "$" & Column.NumberFormat & "$")
                    If View = View.Minutes Then
                        ' AndAlso binds tighter than OrElse, so this reads as (has a real sum
                        ' type) OrElse (is a special field). For example, Unit with no sum type
                        ' still gets the four extra names because it is listed in specialFields.
                        If Column.SumType <> ColumnDefiner.ESumType.None AndAlso Column.SumType <> 0 OrElse specialFields.Contains(Column.ColumnId.ToUpper) Then
                            result.Add("HEADINGVALUE_" & Column.ColumnId, "$" & Column.NumberFormat & "$")
                            result.Add("BOTTOMVALUE_" & Column.ColumnId, "$" & Column.NumberFormat & "$")
                            result.Add("HEADINGOFSET_" & Column.ColumnId, "$" & Column.NumberFormat & "$")
                            result.Add("HEADINGOFGROUP_" & Column.ColumnId, "$" & Column.NumberFormat & "$")
                        End If
                    End If
                Else
                    result.Add("VALUE_" & Column.ColumnId, "!" & Column.NumberFormat & "!")
                    If View = View.Minutes Then
                        If Column.SumType <> ColumnDefiner.ESumType.None AndAlso Column.SumType <> 0 OrElse specialFields.Contains(Column.ColumnId.ToUpper) Then
                            result.Add("HEADINGVALUE_" & Column.ColumnId, "!" & Column.NumberFormat & "!")
                            result.Add("BOTTOMVALUE_" & Column.ColumnId, "!" & Column.NumberFormat & "!")
                            result.Add("HEADINGOFSET_" & Column.ColumnId, "!" & Column.NumberFormat & "!")
                            result.Add("HEADINGOFGROUP_" & Column.ColumnId, "!" & Column.NumberFormat & "!")
                        End If
                    End If
                End If
                result.Add("LABEL_" & Column.ColumnId, Column.ShownFieldNameL(""))
                ' A parent name is given per column only for columns outside a set. Set columns
                ' get theirs once, keyed by the set name, below.
                If Column.SetOfFields = "" AndAlso Not Column.ParentNameL("") = "" Then
                    result.Add("PARENT_" & Column.ColumnId, Column.ParentNameL(""))
                End If
            End If
            ' The material kind column carries the parent name of its whole set.
            If Column.FromWhichTable = FromWhichTableEnum.DataMinutesMT And Column.HardColumnName = "MaterialKindID" Then

                If Not Column.ParentNameL("") = "" Then
                    result.Add("PARENT_" & Column.SetOfFields, Column.ParentNameL(""))
                End If
            ElseIf Column.FromWhichTable = FromWhichTableEnum.DataMinutesWF And Column.HardColumnName = "TimeKindID" OrElse Column.FromWhichTable = FromWhichTableEnum.DataMinutesPL And Column.HardColumnName = "PlannerKindID" Then

                If Not Column.ParentNameL("") = "" Then
                    result.Add("PARENT_" & Column.SetOfFields, Column.ParentNameL(""))
                End If
                ' Sheets of the overhead workbook are identified by marker cells. IV3 flags
                ' templates, IV2 gives the sheet kind and IV4 the set name.
                For Each ws As SpreadsheetGear.IWorksheet In theworkbook.Worksheets
                    If ws.Cells("IV3").Text = "TEMPLATE" Then Continue For
                    If ws.Cells("IV2").Text = "WORKFORCE" OrElse ws.Cells("IV2").Text = "TIMEFRAMEW" Then
                        Dim setName As String = ws.Cells("IV4").Text
                        If setName = Column.SetOfFields Then
                            If ws.Cells("IV2").Text = "WORKFORCE" Then
                                ' The unit label is read from I3 on workforce sheets and from H3
                                ' on timeframe sheets. Only the first sheet whose set matches is
                                ' used.
                                result.Add("LABEL_" & setName & "_UnitOfTheList", ws.Cells("I3").Text)
                            Else
                                result.Add("LABEL_" & setName & "_UnitOfTheList", ws.Cells("H3").Text)
                            End If
                            Exit For
                        End If
                    End If
                Next


            End If
        Next  '   Column
        ' The currency label is added in every view, not only in Minutes.
        result.Add("LABEL_CurrencyOfEstimate", GetDefaultCurrency())
        If View = View.Minutes Then
            ' When evaluated quantities are handled, both evaluation quantities start at 1, so
            ' formulas that multiply by them are unchanged by default.
            If mustHandleEvaluatedQuantity Then
                result.Add("VALUE_QuantityForEvaluationSet", 1)
                result.Add("VALUE_QuantityForEvaluationWBS", 1)
            End If
            ' These set and group position names default to 0, meaning not inside a set or group
            ' and at depth 0.
            result.Add("VALUE_InsideASet", 0)
            result.Add("VALUE_InsideAGroup", 0)
            result.Add("VALUE_RealDepthOfSet", 0)
        End If
        '       c'est le moment de prendre les globalvars aussi:
        globalVars = GetGlobalVariables(-1)
        ' Each global variable is added under its own name with its current value.
        For Each naam As String In globalVars.Keys
            result.Add(naam, globalVars(naam).Value)
        Next


        Return result

    End Function
#End Region
    ''' <summary>
    ''' Saves the workbook to memory in the file format that the value 2 selects, compresses the
    ''' bytes, and stores them in the environment under the #MinutesOverview# key.
    ''' </summary>
    Public Sub saveBottomOfMinutesBlob(workbook As IWorkbook)
        Dim bytes1 As Byte() = workbook.SaveToMemory(CType(2, SpreadsheetGear.FileFormat))
        Dim zipped As Byte() = MyAPI.CompressByteArray(bytes1, "MyName")
        SaveBlobToEnviron("#MinutesOverview#", zipped, -1, True)
    End Sub

#Region "Private Classes"
    ''' <summary>
    ''' Holds the sheet, row and column of an overhead cell along with the quantity, price and
    ''' compensation values tied to it. ErrNumber starts as NoError until an error is set.
    ''' </summary>
    Public Class OverheadErrorData
        Public sheet As String
        Public row As Integer
        Public col As Integer
        Public Quantity As Double
        Public CalculatedSellingPrice As Double
        Public Compensation As Double
        Public ErrNumber As OverheadErrorNumber = OverheadErrorNumber.NoError
    End Class

    ''' <summary>
    ''' Groups the field maps, query texts, SQLite update commands and calculation workbooks used
    ''' for row calculations. Its Dispose releases only the adapters and commands, and skips any
    ''' that are Nothing.
    ''' </summary>
    Private Class RowQueries

        Public FieldsNeedCalcul As SortedList(Of String, String)
        Public ViewFields As New Dictionary(Of String, Integer)
        Public Views As List(Of Estimate.ViewInfo)
        Public SpecialRefs As SortedList(Of String, String)
        Public FieldsCalculDependent As SortedList
        Public OverheadFields As List(Of String)
        Public TheQuery() As String
        Public MinutesQuery As String
        Public MinutesMTQuery As Dictionary(Of String, String)
        Public MinutesWFQuery As Dictionary(Of String, String)
        Public MinutesPLQuery As Dictionary(Of String, String)
        Public MinutesUpdCmd As SQLiteCommand
        Public MinutesMTUpdCmd As Dictionary(Of String, SQLiteCommand)
        Public MinutesWFUpdCmd As Dictionary(Of String, SQLiteCommand)
        Public MinutesPLUpdCmd As Dictionary(Of String, SQLiteCommand)
        Public MinutesPDUpdCmd As SQLiteCommand
        Public MinutesXTUpdNCmd As SQLiteCommand
        Public MinutesXTUpdTCmd As SQLiteCommand
        Public FieldsMinutes As SortedList(Of String, CalcMap)
        Public FieldsMinutesMT As SortedList(Of String, List(Of CalcMap))
        Public FieldsMinutesWF As SortedList(Of String, List(Of CalcMap))
        Public FieldsMinutesPL As SortedList(Of String, List(Of CalcMap))
        Public FieldsMinutesPD As SortedList(Of String, CalcMap)
        Public FieldsMinutesXT As SortedList(Of String, CalcMap)
        Public AllFields As SortedList(Of Integer, CalcMap)
        ''' <summary>
        ''' Entries of this adapter array may be Nothing, so Dispose checks each one before
        ''' releasing it.
        ''' </summary>
        Public daCalcRowsMinutes() As SQLiteDataAdapter
        ''' <summary>
        ''' The paired workbook sets, workbooks, sheets and value interfaces give the calculation
        ''' two independent spreadsheets to evaluate formulas in.
        ''' </summary>
        Public CalculationWorkbookSet1 As SpreadsheetGear.IWorkbookSet
        Public CalculationWorkbookSet2 As SpreadsheetGear.IWorkbookSet
        Public CalculationWorkbook1 As SpreadsheetGear.IWorkbook
        Public CalculationWorkbook2 As SpreadsheetGear.IWorkbook
        Public CalculationWorksheet1 As SpreadsheetGear.IWorksheet
        Public CalculationWorksheet2 As SpreadsheetGear.IWorksheet
        Public CalculationWorksheet11 As SpreadsheetGear.IWorksheet
        Public CalculationWorksheet21 As SpreadsheetGear.IWorksheet
        Public CalculationValues1 As SpreadsheetGear.Advanced.Cells.IValues
        Public CalculationValues2 As SpreadsheetGear.Advanced.Cells.IValues
        Public CalculationValues11 As SpreadsheetGear.Advanced.Cells.IValues
        Public CalculationValues21 As SpreadsheetGear.Advanced.Cells.IValues
        Public IsUsingGlobalVars As Boolean = False

        Public Sub Dispose()
            If Not daCalcRowsMinutes Is Nothing Then
                For Each d In daCalcRowsMinutes
                    If Not d Is Nothing Then d.Dispose()
                Next
            End If
            If Not MinutesUpdCmd Is Nothing Then MinutesUpdCmd.Dispose()
            If Not MinutesMTUpdCmd Is Nothing Then
                For Each cmd In MinutesMTUpdCmd.Values
                    If Not cmd Is Nothing Then cmd.Dispose()
                Next
            End If
            If Not MinutesWFUpdCmd Is Nothing Then
                For Each cmd In MinutesWFUpdCmd.Values
                    If Not cmd Is Nothing Then cmd.Dispose()
                Next
            End If
            If Not MinutesPLUpdCmd Is Nothing Then
                For Each cmd In MinutesPLUpdCmd.Values
                    If Not cmd Is Nothing Then cmd.Dispose()
                Next
            End If
            If Not MinutesPDUpdCmd Is Nothing Then MinutesPDUpdCmd.Dispose()
            If Not MinutesXTUpdNCmd Is Nothing Then MinutesXTUpdNCmd.Dispose()
            If Not MinutesXTUpdTCmd Is Nothing Then MinutesXTUpdTCmd.Dispose()

        End Sub
    End Class

    ''' <summary>
    ''' Groups the SQL texts for sums, min/max, row-0 and cleanup queries per minutes table, along
    ''' with the adapters and command builders that write the sums back.
    ''' </summary>
    Private Class SumQueries

        Public FieldsNeedSum As SortedList
        Public MinutesSumQuery As String
        Public MinutesMTSumQuery As String
        Public MinutesWFSumQuery As String
        Public MinutesPLSumQuery As String
        Public MinutesPDSumQuery As String

        Public MinutesXTSumQuery As String
        Public MinutesXTMinMaxQuery As String
        Public MinutesXTMinQuery As String
        Public MinutesXTMaxQuery As String
        Public MinutesXTMinDateQuery As String

        Public MinutesRow0Query As String
        Public MinutesMTRow0Query As String
        Public MinutesWFRow0Query As String
        Public MinutesPLRow0Query As String
        Public MinutesPDRow0Query As String

        Public MinutesXTRow0Query As String
        Public MinutesXTMinMaxRow0Query As String
        Public MinutesXTMinRow0Query As String
        Public MinutesXTMaxRow0Query As String
        Public MinutesXTMinDateRow0Query As String
        Public MinutesMTCleanUpQuery As String
        Public MinutesWFCleanUpQuery As String
        Public MinutesPLCleanUpQuery As String
        Public MinutesPDCleanUpQuery As String
        Public MinutesXTCleanUpQuery As String
        Public FieldsMinutesSum As List(Of String)
        Public FieldsMinutesMTSum As List(Of String)
        Public FieldsMinutesWFSum As List(Of String)
        Public FieldsMinutesPLSum As List(Of String)
        Public daCalcRowsMinutesSumUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesMTSumUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesWFSumUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesPLSumUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesPDSumUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesXTSumUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesXTMinMaxUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesXTMinUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesXTMaxUpd As SQLiteDataAdapter
        Public daCalcRowsMinutesXTMinDateUpd As SQLiteDataAdapter
        Public cmdBuilderCalcRowsMinutesSumUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesMTSumUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesWFSumUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesPLSumUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesPDSumUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesXTSumUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesXTMinMaxUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesXTMinUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesXTMaxUpd As SQLiteCommandBuilder
        Public cmdBuilderCalcRowsMinutesXTMinDateUpd As SQLiteCommandBuilder


        ''' <summary>
        ''' The command builders are released before the adapters they were built on. Each member is
        ''' released only when it is set.
        ''' </summary>
        Public Sub Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesSumUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesSumUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesMTSumUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesMTSumUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesWFSumUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesWFSumUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesPLSumUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesPLSumUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesPDSumUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesPDSumUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesXTSumUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesXTSumUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesXTMinMaxUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesXTMinMaxUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesXTMinUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesXTMinUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesXTMaxUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesXTMaxUpd.Dispose()
            If Not Me.cmdBuilderCalcRowsMinutesXTMinDateUpd Is Nothing Then Me.cmdBuilderCalcRowsMinutesXTMinDateUpd.Dispose()
            If Not Me.daCalcRowsMinutesSumUpd Is Nothing Then Me.daCalcRowsMinutesSumUpd.Dispose()
            If Not Me.daCalcRowsMinutesMTSumUpd Is Nothing Then Me.daCalcRowsMinutesMTSumUpd.Dispose()
            If Not Me.daCalcRowsMinutesWFSumUpd Is Nothing Then Me.daCalcRowsMinutesWFSumUpd.Dispose()
            If Not Me.daCalcRowsMinutesPLSumUpd Is Nothing Then Me.daCalcRowsMinutesPLSumUpd.Dispose()
            If Not Me.daCalcRowsMinutesPDSumUpd Is Nothing Then Me.daCalcRowsMinutesPDSumUpd.Dispose()
            If Not Me.daCalcRowsMinutesXTSumUpd Is Nothing Then Me.daCalcRowsMinutesXTSumUpd.Dispose()
            If Not Me.daCalcRowsMinutesXTMinMaxUpd Is Nothing Then Me.daCalcRowsMinutesXTMinMaxUpd.Dispose()
            If Not Me.daCalcRowsMinutesXTMinUpd Is Nothing Then Me.daCalcRowsMinutesXTMinUpd.Dispose()
            If Not Me.daCalcRowsMinutesXTMaxUpd Is Nothing Then Me.daCalcRowsMinutesXTMaxUpd.Dispose()
            If Not Me.daCalcRowsMinutesXTMinDateUpd Is Nothing Then Me.daCalcRowsMinutesXTMinDateUpd.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Maps one calculated column to its position, hard field name, format and source table.
    ''' IntermediateSum and IntermediateStr hold running values, and PDPosition stays at -1 unless
    ''' it is assigned.
    ''' </summary>
    Private Class CalcMap
        Public ColumnID As String
        Public Position As Integer
        Public Hardfieldname As String
        Public fieldformat As FieldFormat
        Public formula As Boolean
        Public SumGroupsKind As Integer
        Public IntermediateSum As Double
        Public IntermediateStr As String
        Public PDPosition As Integer = -1
        Public FromWhichTable As FromWhichTableEnum
        Public IsWBSOrHostingOriented As Boolean
    End Class

#End Region

End Class
End Namespace

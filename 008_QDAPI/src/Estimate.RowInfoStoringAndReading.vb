' Reads estimate rows from the SQLite estimate database and reshapes them into dictionaries keyed
' by column and row index, or by task index, line number and column. StoreTheRow and
' CalculateAndStoreTheCollapsedRow fill a per-column dictionary indexed by row position. A RowIdx
' of 0 starts a fresh dictionary for each column, so a pass must begin at 0. The first copies view
' values and may overlay values taken from a base article; the second recalculates a collapsed set
' and rewrites each value by its column's sum kind. GetRowInfo, GetRowInfoBlob and GetRowInfoGantt
' are the public readers, and GetEmptyDataRow builds a single row of default values.
Imports System
Imports System.Data
Imports QDAPI.Common
Imports QDAPI.CommonFunctions
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing
Imports Stimulsoft.Report
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Stores the row in the dictionary of arrays of values
    ''' </summary>
    ''' <param name="drow">this is the dataset (of one row) of the entire information of this row in all views</param>
    ''' <param name="RowIdx">The result of this will be stored at this depth (number of row)</param>
    ''' <remarks></remarks>
    Private Sub StoreTheRow(drow As DataRow(), Fields As Dictionary(Of String, Dictionary(Of Integer, Object)),
                            RowIdx As Integer, dabase As SQLiteDataAdapter,
                            QueryBase As String(),
                            NeededFields As List(Of String),
                            DedicatedRow As Boolean,
                            LineNr As Integer,
                            ViewFields As Dictionary(Of String, Integer))

        ' rowinfo stays Nothing unless the row is a visible, non-dedicated reference to an article
        ' held in DbaseRows. Only then are base values overlaid on the stored ones below.
        Dim rowinfo As Dictionary(Of String, Object) = Nothing

        ' All five conditions must hold: the estimate is a database, the reference is non-empty,
        ' it is present in DbaseRows, SetVisibility is 1, and DedicatedRow is False. These values
        ' are read from drow(0), the first view row.
        If DatabaseOfEstimate AndAlso drow(0).Item("ReferenceToInternalArticle") <> "" AndAlso DbaseRows.ContainsKey(drow(0).Item("ReferenceToInternalArticle")) AndAlso drow(0).Item("SetVisibility") = 1 AndAlso Not DedicatedRow Then
            rowinfo = GetRowInfoFromFirstRowInBase(drow(0).Item("ReferenceToInternalArticle"), 1, dabase, QueryBase, NeededFields, ViewFields)
        End If


        ' A needed column is stored only when Fields already has a key for it; every other column
        ' is ignored.
        For Each Column In NeededFields
            Dim MinFields As String = Column
            If Fields.ContainsKey(MinFields) Then
                Dim f As FieldFormat = FieldFormat.Double
                Dim progLevel As Boolean = False
                Dim colID As String = ""
                Dim cdef As New ColumnDefiner
                Dim rowcolid As String = ""
                ' Comma keys have three parts. The first is the column read, the second picks the
                ' view row through ViewFields, and the third's mnemonic (minus a trailing '#')
                ' must be a known column. For these keys f stays Double and progLevel stays False.
                If Column.Contains(",") Then
                    MinFields = Column.Split(",")(0)
                    rowcolid = Column.Split(",")(1)
                    Dim ColName As String = GetFieldMnemonic(Column.Split(",")(2)).TrimEnd("#")
                    If Not VarColsMinutes.ContainsKey(GetFieldMnemonic(rowcolid)) Then Continue For
                    If Not VarColsMinutes.ContainsKey(ColName) Then Continue For
                Else
                    If Not VarColsMinutes.ContainsKey(GetFieldMnemonic(Column)) Then Continue For
                    ' Plain columns use their definer, switched to the progress field's definer
                    ' when that field is set and known, so the format and the PL-detail test
                    ' follow the progress column.
                    cdef = VarColsMinutes(GetFieldMnemonic(Column))
                    If cdef.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(cdef.ProgressField) Then cdef = VarColsMinutes(cdef.ProgressField)
                    f = cdef.FieldFormat
                    If cdef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                        progLevel = True
                        colID = cdef.ColumnId
                    End If
                End If

                ' RowIdx 0 replaces the column's dictionary and discards any earlier pass. Later
                ' rows use Add, which throws if the same RowIdx is stored twice for a column
                ' before the next reset.
                If RowIdx = 0 Then
                    Dim MinArray As New Dictionary(Of Integer, Object)
                    Fields(Column) = MinArray
                End If

                ' Progress-level detail values come from GetPLDetailValues using the row's RowID,
                ' not from the view rows.
                If progLevel Then
                    Fields(Column).Add(RowIdx, GetPLDetailValues(drow(0).Item("RowID"), colID, True))
                Else
                    If Column.Contains(",") Then
                        ' The view index comes from the key's second part and the column from its
                        ' first part; e.g. key "A,B,C" reads drow(ViewFields("B")).Item("A").
                        Fields(Column).Add(RowIdx, AdaptValueToFieldFormat(drow(ViewFields.Item(rowcolid)).Item(MinFields), f))
                    Else
                        Fields(Column).Add(RowIdx, AdaptValueToFieldFormat(drow(ViewFields.Item(MinFields)).Item(MinFields), f))
                    End If
                End If

                ' Base overlay: quantity-replacement columns keep the estimate value; forced
                ' fields take the base value whenever the base has one; all other columns are
                ' resolved by their group sum kind.
                If rowinfo IsNot Nothing Then
                    Dim col As ColumnDefiner = VarColsMinutes(GetFieldMnemonic(Column))
                    If col.ColumnId <> QuantityRep AndAlso Not QuantityReps.Contains(col.ColumnId) Then
                        If IsForcedFieldAll(col, False) Then
                            If rowinfo.ContainsKey(Column) Then Fields(Column).Item(RowIdx) = rowinfo(Column)
                        Else
                            ' A SumGroupsKind of 0 is promoted to 4 in two cases: plain text
                            ' columns (no list box) from DataMinutesExtended or DataBoQFreeCols,
                            ' and WBS- or hosting-oriented columns. E.g. a free text column with
                            ' kind 0 ends as 4 and may then take the base value below.
                            Dim SumKind = col.SumGroupsKind
                            If SumKind = 0 AndAlso col.FieldFormat = FieldFormat.Text AndAlso col.ListBox = ListboxType.None Then
                                If col.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse col.FromWhichTable = FromWhichTableEnum.DataBoQFreeCols Then
                                    SumKind = 4
                                End If
                            End If
                            If SumKind = 0 AndAlso col.IsWBSOrHostingOriented Then SumKind = 4
                            ' Kinds 6, 7 and any kind other than 0, 4 or 5 keep the value just
                            ' stored. Kind 0 clears it to the format's empty value (Nothing for
                            ' dates and blobs, 0, 0.0 or ""). Only kinds 4 and 5 continue.
                            Select Case SumKind
                                Case 6
                                    Continue For
                                Case 7
                                    Continue For
                                Case 0
                                    Select Case col.FieldFormat
                                        Case FieldFormat.Date
                                            Fields(Column).Item(RowIdx) = Nothing
                                        Case FieldFormat.Integer
                                            Fields(Column).Item(RowIdx) = 0
                                        Case FieldFormat.Double
                                            Fields(Column).Item(RowIdx) = 0.0#
                                        Case FieldFormat.Blob
                                            Fields(Column).Item(RowIdx) = Nothing
                                        Case FieldFormat.Text
                                            Fields(Column).Item(RowIdx) = ""
                                    End Select
                                    Continue For
                                Case 4, 5
                                Case Else
                                    Continue For
                            End Select

                            ' The listed structural columns keep the estimate's own value, and
                            ' SetDepth is raised from 0 to 1. Remaining columns take the base
                            ' value unless WBS- or hosting-oriented, so columns promoted to 4 for
                            ' that reason also keep their own value.
                            Select Case col.ColumnId
                                Case "Quantity", "QuantityPerUnit", "TaskIndex", "LineNumber", "IsGroupHeader", "ReferenceToInternalArticle", "SetVisibility", "DataIsWrong", "SellingDataIsWrong"
                                Case "SetDepth"
                                    If Fields(Column).Item(RowIdx) = 0 Then Fields(Column).Item(RowIdx) = 1
                                Case Else
                                    If Not col.IsWBSOrHostingOriented AndAlso rowinfo.ContainsKey(Column) Then
                                        Fields(Column).Item(RowIdx) = rowinfo(Column)
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' We store the row in the dictionary of arrays of values
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CalculateAndStoreTheCollapsedRow(taskindex As String, FirstRowOfCollapsedSet As Integer, LastRowOfCollapsedSet As Integer, Fields As Dictionary(Of String, Dictionary(Of Integer, Object)), RowIdx As Integer, RowIDOfCollapsedSet As Integer, FromBase As Boolean)
        ' The collapsed set range from FirstRowOfCollapsedSet to LastRowOfCollapsedSet is
        ' recalculated first, before any value is read from CollapsedSetInfo below.
        CalcRowsWithSpreadsheet(taskindex, -1, CalcMode.CollapsedSets, True, FirstRowOfCollapsedSet, LastRowOfCollapsedSet, False, False, 0.0#, False)
        ' Every key in Fields must exist in VarColsMinutes, because the lookup is direct. Values
        ' at RowIdx are written through the Item setter, which adds the entry when it is missing.
        For Each field In Fields.Keys
            Dim col As ColumnDefiner = VarColsMinutes(field)
            Dim cdef As ColumnDefiner = col
            ' cdef is the progress definer when one is set. The quantity-replacement test checks
            ' cdef against QuantityRep but col against QuantityReps.
            If col.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(col.ProgressField) Then cdef = VarColsMinutes(col.ProgressField)
            If cdef.ColumnId <> QuantityRep AndAlso Not QuantityReps.Contains(col.ColumnId) Then
                If Not IsForcedFieldAll(cdef, False) Then
                    ' Kind promotion follows StoreTheRow, with two differences. Hosting-oriented
                    ' columns become 4 only when FromBase is set. CurrencyWF and CurrencyRateWF
                    ' drop back to 0, so they are blanked rather than kept.
                    Dim SumKind = cdef.SumGroupsKind
                    If SumKind = 0 AndAlso cdef.FieldFormat = FieldFormat.Text AndAlso cdef.ListBox = ListboxType.None Then
                        If cdef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse cdef.FromWhichTable = FromWhichTableEnum.DataBoQFreeCols Then
                            SumKind = 4
                        End If
                    End If
                    If SumKind = 0 AndAlso cdef.IsWBSOriented(False) Then SumKind = 4
                    If SumKind = 0 AndAlso cdef.IsHostingOriented Then If FromBase Then SumKind = 4
                    If SumKind = 4 Then
                        Dim CurrName = cdef.HardColumnName
                        If CurrName = "CurrencyWF" OrElse CurrName = "CurrencyRateWF" Then SumKind = 0
                    End If
                    Select Case SumKind
                        Case 0
                            ' Kind 0 blanks the value, except TimeUnit, which gets the resource
                            ' string for the definer's unit; an unlisted unit leaves "". Blobs
                            ' become "" here, unlike Nothing in StoreTheRow.
                            Select Case cdef.HardColumnName
                                Case "TimeUnit"
                                    Dim tu As String = ""
                                    Select Case cdef.UnitOfTheList
                                        Case TimeUnits.Day
                                            tu = My.Resources.Resources.Day
                                        Case TimeUnits.HalfDay
                                            tu = My.Resources.Resources.HalfDay
                                        Case TimeUnits.Hour
                                            tu = My.Resources.Resources.Hour
                                        Case TimeUnits.HundredthOfHour
                                            tu = My.Resources.Resources.HourHundreths
                                        Case TimeUnits.Minute
                                            tu = My.Resources.Resources.Minute
                                        Case TimeUnits.Month
                                            tu = My.Resources.Resources.Month
                                        Case TimeUnits.Second
                                            tu = My.Resources.Resources.Second
                                        Case TimeUnits.Week
                                            tu = My.Resources.Resources.Week
                                        Case TimeUnits.Year
                                            tu = My.Resources.Resources.Year
                                    End Select
                                    Fields(field).Item(RowIdx) = tu
                                    Continue For
                                Case Else
                                    Select Case cdef.FieldFormat
                                        Case FieldFormat.Date
                                            Fields(field).Item(RowIdx) = Nothing
                                        Case FieldFormat.Integer
                                            Fields(field).Item(RowIdx) = 0
                                        Case FieldFormat.Double
                                            Fields(field).Item(RowIdx) = 0.0#
                                        Case FieldFormat.Blob
                                            Fields(field).Item(RowIdx) = ""
                                        Case FieldFormat.Text
                                            Fields(field).Item(RowIdx) = ""
                                    End Select
                            End Select

                            Continue For
                        ' Kinds 1, 2, 3, 6 and 7 take the value stored in CollapsedSetInfo for
                        ' this set's RowID and field. When none is stored they fall back to the
                        ' format's empty value.
                        Case 1, 2, 3, 6, 7
                            If CollapsedSetInfo.ContainsKey(RowIDOfCollapsedSet) AndAlso CollapsedSetInfo(RowIDOfCollapsedSet).ContainsKey(field) Then
                                Fields(field).Item(RowIdx) = CollapsedSetInfo(RowIDOfCollapsedSet).Item(field)
                                Continue For
                            Else
                                Select Case cdef.FieldFormat
                                    Case FieldFormat.Date
                                        Fields(field).Item(RowIdx) = Nothing
                                    Case FieldFormat.Integer
                                        Fields(field).Item(RowIdx) = 0
                                    Case FieldFormat.Double
                                        Fields(field).Item(RowIdx) = 0.0#
                                    Case FieldFormat.Blob
                                        Fields(field).Item(RowIdx) = ""
                                    Case FieldFormat.Text
                                        Fields(field).Item(RowIdx) = ""
                                End Select
                            End If
                            Continue For
                        Case 4, 5
                            ' Kinds 4 and 5 keep the current value, except that an empty
                            ' CurrencyMT or CurrencyPL is filled with MasterCurrency. Any other
                            ' kind is left untouched.
                            Select Case cdef.HardColumnName
                                Case "CurrencyMT", "CurrencyPL"
                                    If Fields(field).Item(RowIdx) = "" Then Fields(field).Item(RowIdx) = MasterCurrency
                            End Select
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resolves the task index and line number to a RowID, then delegates to the private overload.
    ''' </summary>
    Public Function GetRowInfoGantt(Taskindex As String, Linenumber As Integer) As GanttImage
        Return GetRowInfoGantt(GetRowID(Taskindex, Linenumber))
    End Function


    ''' <summary>
    ''' Given a RowID we retrieve a structure containing the image and text information
    ''' to recompose the gantt
    ''' </summary>
    ''' <param name="RowID">The row id</param>
    ''' <returns>Either an empty or valid image structure</returns>
    ''' <remarks></remarks>

    Private Function GetRowInfoGantt(RowID As Long) As GanttImage
        Dim IMG As New GanttImage
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        ' RowID is a Long joined directly into the SQL. Rows are sorted by TextInGantt, so Tasks
        ' are filled in that order.
        cmd.CommandText = "Select KeyInGantt, Percent, TextInGantt from DataMinutesGantt Where IDInMinutes = " & RowID & " Order by TextInGantt"
        Dim sqde As New SQLiteDataAdapter(cmd)
        Dim db As New DataTable
        sqde.Fill(db)

        ' When no rows are found, the returned GanttImage has nothing added to Tasks. Each row
        ' maps KeyInGantt to Key, Percent to Percent and TextInGantt to TaskID.
        If db.Rows.Count > 0 Then
            For i = 1 To db.Rows.Count
                Dim row As DataRow = db.Rows(i - 1)
                Dim TI As New GanttImage.GanttImg
                TI.Key = row(0).ToString()
                TI.Percent = row(1)
                TI.TaskID = row(2).ToString()
                IMG.Tasks.Add(TI)
            Next

        End If
        Return IMG
    End Function

    Public Function GetRowInfoBlob(RowID As Long, ColumnID As String, ByRef RowType As Common.RowType) As Byte()
        Dim Taskindex As String = ""
        Dim Linenumber As Integer = 0
        ' Converts the RowID to a task index and line number, which the overload then validates.
        GetTaskAndLineNr(RowID, Taskindex, Linenumber)
        Return GetRowInfoBlob(Taskindex, Linenumber, ColumnID, RowType)
    End Function

    Public Function GetRowInfoBlob(taskindex As String, linenumber As Integer, ColumnID As String, ByRef RowType As Common.RowType) As Byte()
        Dim ret As Byte() = Nothing
        ' The task index must be exactly 24 characters and the line number between 0 and 9999;
        ' otherwise QDAPIException 30017 or 30034 is thrown.
        If Len(taskindex) <> 24 Then Throw New QDAPIException(30017, "")
        If linenumber < 0 Or linenumber > 9999 Then Throw New QDAPIException(30034, "")
        Dim SSelect As String = ""
        ' Only known Blob columns stored in Minutes or DataMinutesExtended build a query. Any
        ' other column returns Nothing and leaves RowType as passed in.
        If VarColsMinutes.ContainsKey(ColumnID) Then
            Dim cdef As ColumnDefiner = VarColsMinutes(ColumnID)
            If cdef.FieldFormat = FieldFormat.Blob Then
                Select Case cdef.FromWhichTable
                    Case FromWhichTableEnum.Minutes
                        ' BoQ is joined on BoQLinkedToParent but filtered by BoQHexIndex, so the
                        ' Minutes rows read belong to the task that the given index is linked to.
                        ' Both tables are restricted to the current ProgressStatement.
                        SSelect = "SELECT " & cdef.HardColumnName & ", RowType FROM Minutes m Inner Join BoQ b On m.TaskIndex = b.BoQLinkedToParent WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND b.BoQHexIndex = @TaskIndex AND Linenumber = " & linenumber
                    Case FromWhichTableEnum.DataMinutesExtended
                        ' Extended values are matched to the Minutes row by RowID and to the
                        ' column by the definer's ColumnId.
                        SSelect = "SELECT " & cdef.HardColumnName & ", RowType FROM Minutes m Inner Join BoQ b On m.TaskIndex = b.BoQLinkedToParent INNER JOIN DataMinutesExtended d ON m.RowID = d.IDInMinutes WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND b.BoQHexIndex = @TaskIndex AND Linenumber = " & linenumber & " AND ColumnID = '" & cdef.ColumnId & "'"
                End Select
                If SSelect <> "" Then
                    Dim cmd = New SQLiteCommand(SSelect, EstimateConnection)
                    cmd.Parameters.AddWithValue("@TaskIndex", taskindex)
                    Dim sqde As SQLiteDataAdapter = New SQLiteDataAdapter(cmd)
                    Dim db As DataTable = New DataTable
                    sqde.Fill(db)

                    ' Only the first match is used. A DBNull blob becomes Nothing, and RowType is
                    ' set only when a row is found.
                    If db.Rows.Count > 0 Then
                        Dim row As DataRow = db.Rows(0)
                        ret = If(IsDBNull(row(0)), Nothing, row(0))
                        RowType = CType(row(1), Common.RowType)
                    End If
                End If
            End If
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Builds a FROM-less SELECT of constants with one aliased column per needed field, so the
    ''' single returned DataRow carries the same column names as real view rows.
    ''' </summary>
    Private Function GetEmptyDataRow(NeededFields As List(Of String)) As DataRow
        Dim SSelect As String = ""
        For Each col As String In NeededFields
            Dim cSearch As String = GetFieldMnemonic(col)
            If VarColsMinutes.ContainsKey(cSearch) Then
                Dim cdef As ColumnDefiner = VarColsMinutes(cSearch)
                If cdef.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(cdef.ProgressField) Then cdef = VarColsMinutes(cdef.ProgressField)
                Select Case cdef.ColumnId
                    ' Description and Unit get NULL. Other known columns get a constant by format:
                    ' a fixed date number for dates, '' for text and blob, 0.0 for double, and 0
                    ' otherwise.
                    Case "Description", "Unit"
                        SSelect &= ", NULL AS " & col
                    Case Else
                        Select Case cdef.FieldFormat
                            Case FieldFormat.Date
                                SSelect &= ", 2415020.5 AS " & col
                            Case FieldFormat.Text, FieldFormat.Blob
                                SSelect &= ", '' AS " & col
                            Case FieldFormat.Double
                                SSelect &= ", 0.0 AS " & col
                            Case Else
                                SSelect &= ", 0 AS " & col
                        End Select
                End Select
            Else
                ' An unknown comma key adds 0.0 aliased by its first part; e.g. "A,B,C" adds ",
                ' 0.0 AS A". An unknown plain key only raises a message and adds no column.
                If col.Contains(",") Then
                    col = col.Split(",")(0)
                    SSelect &= ", 0.0 AS " & col
                Else
                    MyMsgBoxForAPI("development", MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
                End If
            End If
        Next
        ' The leading comma is stripped; e.g. a double field A plus an unknown "B,C,D" give
        ' "Select  0.0 AS A, 0.0 AS B". When no column was added, Nothing is returned.
        If SSelect <> "" Then
            SSelect = SSelect.TrimStart(",")
            SSelect = "Select " & SSelect
            Dim cmd As New SQLiteCommand(SSelect, EstimateConnection)
            Dim sqde As New SQLiteDataAdapter(cmd)
            Dim db As New DataTable
            sqde.Fill(db)
            Return db.Rows(0)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' We return informations about rows and/or tasks in an Estimate.
    ''' </summary>
    ''' <param name="TaskIndex">Optional param. The TaskIndex (24 digits string) of the Task to filter on. If passed ""  the first level is understood</param>
    ''' <param name="Fields">Optional parameter. the list of fields to be filled in the dictionary (ie list of columnsID). If passed null or empty will bring an error TBU</param>
    ''' <param name="DoNotReturnLinkedTasks">Optional parameter. Default true. It says wether to return also tasks linked on the level specified by Taskindex.AFTER Version 1.0.12 value false in not allowed</param>
    ''' <param name="KindAndNames">Optional parameter wether to return the Fields as pure columnsID (KindAndNames.MnemonicOnly) otherwise as user text (KindAndNames.FieldText)</param>
    ''' <returns></returns>
    ''' <remarks>We NEVER return things with "CollapsedSets" </remarks>
    Public Function GetRowInfo(TaskIndex As String, Fields As List(Of String), Optional DoNotReturnLinkedTasks As Boolean = True, Optional KindAndNames As KindAndNames = KindAndNames.MnemonicOnly) As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of String, Object)))

        Initialize(False)
        Dim ret As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of String, Object)))

        Dim TI As String
        ' An empty task index means "001". Otherwise the significant part is used as a LIKE
        ' prefix, so every task beneath it is included.
        If TaskIndex = "" Then
            TI = "001"
        Else
            TI = CommonFunctions.GetSignificantPart(TaskIndex)
        End If

        Dim ViewFields As New Dictionary(Of String, Integer)
        Dim SpecialColDefiner As New Dictionary(Of String, ColumnDefiner)
        ' Only known columns at progress level 0 are requested; any other field is silently absent
        ' from the result. SpecialColDefiner keeps their definers for formatting.
        For Each col In Fields
            If VarColsMinutes.ContainsKey(col) AndAlso VarColsMinutes(col).ProgressLevel = 0 Then
                If Not ViewFields.ContainsKey(col) Then ViewFields.Add(col, 0)
                If Not SpecialColDefiner.ContainsKey(col) Then SpecialColDefiner.Add(col, VarColsMinutes(col))
            End If
        Next
        ' BoQLinkedToParent is always added so the view carries the column that the linked-task
        ' filter compares.
        ViewFields.Add("BoQLinkedToParent", 0)
        ' The requested columns may be spread over several views. The integer kept per field in
        ' ViewFields is used later as the index of the view row that holds it.
        Dim TotalViews = CreateMinutesView(ViewType.Normal, ViewFields, "MacroView", KindAndNames, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)
        ret = New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of String, Object)))
        Dim db(TotalViews.Count - 1) As DataTable

        For ides = 0 To TotalViews.Count - 1
            Dim sqde As New SQLiteDataAdapter("", EstimateConnection)
            If DoNotReturnLinkedTasks Then
                sqde.SelectCommand.CommandText = "Select m.* from " & TotalViews(ides).ViewName & " m Inner Join Boq b ON m.taskIndex = b.BoQHexIndex WHERE m.ProgressStatementItBelongs = " & ProgressStatement & " AND b.ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex Like @TI AND LineNumber > 0 AND BoQHexIndex = BoQLinkedToParent ORDER BY Taskindex, LineNumber"
            Else
                sqde.SelectCommand.CommandText = "Select * from " & TotalViews(ides).ViewName & "  Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex Like @TI AND LineNumber > 0 ORDER BY Taskindex, LineNumber"
            End If
            sqde.SelectCommand.Parameters.AddWithValue("@TI", TI & "%")
            db(ides) = New DataTable
            sqde.Fill(db(ides))
            sqde.Dispose()
            ' Rows of different views are paired by position, which relies on identical filters
            ' and ordering. A row-count mismatch shows a message and returns Nothing.
            If ides > 0 AndAlso db(ides).Rows.Count <> db(0).Rows.Count Then
                MyMsgBoxForAPI("Info for development: Expected number of rows does not match!", MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
                Return Nothing
            End If
        Next

        ' The result nests task index, then line number, then column ID to value. A repeated
        ' TaskIndex/LineNumber pair reuses the same inner dictionary, where Add throws on a
        ' repeated column.
        For currentrow = 0 To db(0).Rows.Count - 1
            Dim currentrows(TotalViews.Count - 1) As DataRow
            For ides = 0 To TotalViews.Count - 1
                currentrows(ides) = db(ides).Rows(currentrow)
            Next
            Dim ti1 As String = currentrows(0).Item("TaskIndex")
            Dim ln As Integer = currentrows(0).Item("LineNumber")
            If Not ret.ContainsKey(ti1) Then ret.Add(ti1, New Dictionary(Of Integer, Dictionary(Of String, Object)))
            Dim DTask = ret(ti1)
            If Not DTask.ContainsKey(ln) Then DTask.Add(ln, New Dictionary(Of String, Object))
            Dim DRow As Dictionary(Of String, Object) = DTask(ln)
            For Each col In SpecialColDefiner.Keys
                Dim FField As FieldFormat = SpecialColDefiner(col).FieldFormat
                ' PL-detail columns are read by RowID through GetPLDetailValues. All others come
                ' from the view row chosen by ViewFields and are converted by
                ' AdaptValueToFieldFormat.
                If SpecialColDefiner(col).FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                    DRow.Add(col, GetPLDetailValues(currentrows(0).Item("RowID"), col, False))
                Else
                    DRow.Add(col, AdaptValueToFieldFormat(currentrows(ViewFields(col)).Item(col), FField))
                End If
            Next
        Next

        Return ret
    End Function

End Class
End Namespace

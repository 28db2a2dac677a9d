Imports System.Math
Imports System.Collections.ObjectModel
Imports Qdv.CommonApi
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Data.SQLite
Imports GemBox.Document
Imports GemBox.Document.Tables
Imports SpreadsheetGear
Imports QDAPI.Common
Imports System.Runtime
Imports System.Transactions

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Data Retrieval"
    ''' <summary>
    ''' Fills Fields, which maps each column to a dictionary of output row index to value, with the
    ''' rows of one task, and returns the number of rows stored. Fields may gain extra calculation
    ''' columns. Collapsed sets are stored as one summed row. When NothingWhenDataIsWrong is True,
    ''' values that need recalculating come back as Nothing.
    ''' </summary>
    Public Function GetRowInfo(taskindex As String, MinLineNumber As Integer, MaxLineNumber As Integer, Fields As Dictionary(Of String, Dictionary(Of Integer, Object)), Collapsed As Boolean, DedicatedRow As Boolean, IgnoreCollapsedSets As Boolean, Optional NothingWhenDataIsWrong As Boolean = True,
                   Optional KindAndNames As KindAndNames = KindAndNames.KindAndNames, Optional ShowDeletedProgressStatements As Boolean = False, Optional BoQProgressPosOnScreen As Double = 0, Optional ForReports As Boolean = False, Optional OnlyDerogations As Boolean = False, Optional OnlyFirstLevelOfDbase As Boolean = False) As Integer
        Initialize(False)
        PrepareDbaseRefs() 'normally already done by Initialize, but not in case of readonly estimate

        'requirement
        If Not Fields.ContainsKey("IsGroupHeader") Then _
            Fields.Add("IsGroupHeader", Nothing)

        ' MinLineNumber 0 adds none of these calculation columns; -1 means the whole task.
        If MinLineNumber <> 0 Then
            'they are needed for all calculation, even when the user does not display these columns - they will be transferred to the html page but kept invisible
            If Not Fields.ContainsKey(QuantityRep) Then _
                Fields.Add(QuantityRep, Nothing)
            If Not Fields.ContainsKey("DataIsWrong") Then _
                Fields.Add("DataIsWrong", Nothing)
            If Not Fields.ContainsKey("SellingDataIsWrong") Then _
                Fields.Add("SellingDataIsWrong", Nothing)
            If Not Fields.ContainsKey("EmbeddedExcelNeedsCalc") Then _
                Fields.Add("EmbeddedExcelNeedsCalc", Nothing)
            If Not Fields.ContainsKey("LineNumber") Then _
                Fields.Add("LineNumber", Nothing)
            If Not Fields.ContainsKey("SetVisibility") Then _
                Fields.Add("SetVisibility", Nothing)
            If Not Fields.ContainsKey("SetDepth") Then _
                Fields.Add("SetDepth", Nothing)
            If DatabaseOfEstimate And Not Fields.ContainsKey("ReferenceToInternalArticle") Then _
                Fields.Add("ReferenceToInternalArticle", Nothing)
            For Each fld As String In HostingFieldsNeededForCalcReferencedRow
                If Not Fields.ContainsKey(fld) Then _
                    Fields.Add(fld, Nothing)
            Next
        End If


        If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo start")

        Dim SortedListPositions As New SortedList(Of Object, Integer)
        Dim CollapsedGroups As New Dictionary(Of Integer, List(Of String))

        ' The task index must be exactly 24 characters; an empty or Nothing index fails here as
        ' well.
        If Len(taskindex) <> 24 Then Throw New QDAPIException(30017, "")

        Dim RowsRead As Integer = 0

        'get the list of Fields and build the query, but select only the fields that are on the screen (being in the Fields dictionnary) + is wbs or hosting oriented
        Dim keylist As List(Of String)
        'add what has also to be selected for the calculations
        If Fields.Count = 0 Then
            keylist = New List(Of String)(VarColsMinutes.Keys())
        Else
            keylist = New List(Of String)(Fields.Keys)
        End If
        Dim needed As New Dictionary(Of String, Integer) 'the keys contain the fields
        GetNeededFields(keylist, needed, Collapsed)

        'this dictionary will contain the group info
        '- MinutesFields - but only to deduct wich fields are belonging to which table(TaskIndex + extension) - the info belonging to the groups is lacking
        '- CalculationFlags - false is not setis set by default here
        'HOWEVER, the flags are calculated here for all fields
        Dim grpfields As New Dictionary(Of String, Integer)

        ' grpfields takes every selected column that does not come from the progress detail table.
        ' Its values are used as view indexes into readrow.
        For Each fieldname As String In keylist
            Dim mnemonic As String = GetFieldMnemonic(fieldname)
            If VarColsMinutes.ContainsKey(mnemonic) Then
                If VarColsMinutes(mnemonic).FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then _
                    grpfields.Add(fieldname, 0)
            End If
        Next

        'included are also GroupSellingPricePerUnit, GroupSellingPricePerUnit1-10, GroupSellingTotalPrice, GroupSellingTotalPrice1-10 etc... corresponding to LineSellingPricePerUnit, LineSellingPricePerUnit1-10, LineSellingTotalPrice, LineSellingTotalPrice1-10 etc...
        For Each fieldname As String In keylist
            Dim mnemonic As String = GetFieldMnemonic(fieldname)
            Dim hostextension As String = GetExtension(fieldname)
            ' Each selected line selling column gets its group counterpart with the same
            ' extension, which the collapsed query then reads under the line name.
            If mnemonic = "LineSellingPricePerUnit" Then
                If Not grpfields.ContainsKey("GroupSellingPricePerUnit" + hostextension) Then _
                    grpfields.Add("GroupSellingPricePerUnit" + hostextension, 0)
            ElseIf mnemonic = "LineSellingTotalPrice" Then
                If Not grpfields.ContainsKey("GroupSellingTotalPrice" + hostextension) Then _
                    grpfields.Add("GroupSellingTotalPrice" + hostextension, 0)
            End If
        Next
        ' These columns are always read because the row loop tests them on every row.
        If Not grpfields.ContainsKey("ReferenceToInternalArticle") Then _
            grpfields.Add("ReferenceToInternalArticle", 0)
        If Not grpfields.ContainsKey("SetDepth") Then _
            grpfields.Add("SetDepth", 0)
        If Not grpfields.ContainsKey("SetVisibility") Then _
            grpfields.Add("SetVisibility", 0)

        If Not grpfields.ContainsKey("QuantityPerUnit") Then _
            grpfields.Add("QuantityPerUnit", 0)

        If mustHandleThroughPut AndAlso Not grpfields.ContainsKey("THROUGHPUT_PACE") Then _
            grpfields.Add("THROUGHPUT_PACE", 0)
        If mustHandleQuantityFactor AndAlso Not grpfields.ContainsKey("QUANTITY_FACTOR") Then _
            grpfields.Add("QUANTITY_FACTOR", 0)
        If mustHandleLocalThroughput AndAlso Not grpfields.ContainsKey("LOCAL_THROUGHPUT") Then _
            grpfields.Add("LOCAL_THROUGHPUT", 0)

        If Not grpfields.ContainsKey(QuantityRep) Then _
            grpfields.Add(QuantityRep, 0)


        'this list contains the => tables to present in the even link being used OR the name of the column to select in the BoQ table - items that need no calculations are searched in the sql query in both the spreadsheet and the minutes table.OtherFields
        Dim VarColList As New List(Of String)
        ' IsGroupHeader is selected only in collapsed mode, where the query filter and the group
        ' checks use it.
        If Collapsed Then VarColList.Add("IsGroupHeader")
        If Not VarColList.Contains("BOQGuid") Then VarColList.Add("BOQGuid")
        If Not VarColList.Contains("Guid") Then VarColList.Add("Guid")

        If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo Create MinutesView start")
        'it create the MinutesView which contains all columns which you will select for every progress statement
        Dim views As List(Of ViewInfo) = CreateMinutesView(ViewType.Normal, grpfields, "MinutesView", KindAndNames, 60, False, VarColList, needed, ViewUsage.Normal, False, "", "", ShowDeletedProgressStatements, Collapsed, "", OnlyDerogations)

        If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo Create MinutesView end")

        ' With no view to read, nothing is stored and 0 rows are reported.
        If views Is Nothing Then
            Return 0
        End If

        Dim querylist() As String =
            GetNeededQueries(views, keylist, grpfields, Collapsed, VarColList) 'adds as well EstimateFieldJoins to the ones of the views

        Dim qs() As String = New String(views.Count - 1) {}
        Dim qsproperty() As String = New String(views.Count - 1) {}
        Dim db As SQLiteDataAdapter
        Dim dbProperty As SQLiteDataAdapter = Nothing
        Dim dt() As DataTable = New DataTable(views.Count - 1) {}

        Dim InCollapsedGroup As Boolean = False
        Dim RowidMarker As Long = False 'Tracks the rowid of the good progressstatement
        Dim HostRowMarker As Integer = 0
        Dim GroupDepth0 As Integer = 0
        Dim GroupDepth As Integer
        Dim HierarchicRowNumber As Integer = 0
        Dim GroupLastLine As Integer = 0
        Dim Progresscriteria As String = ""
        Dim SameTaskIndex As Boolean = False
        Dim BoqGuidBeingCalculated As String = ""
        Dim ProgressPosOnScreen As Double = 0.0
        Dim BoqGuidToLookFor As String = ""

        Dim sqlToGetTaskIndex As New SQLiteCommand("", EstimateConnection)
        Try
        sqlToGetTaskIndex.Parameters.AddWithValue("@TaskIndex", taskindex)

        If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo before query and fill")
        ' The first view of another progress statement marks a drill-down. Rows are then found
        ' through the task's BoQ row, and the lookups below run at most once.
        For i = 0 To views.Count - 1
            If views(i).Progress <> ProgressStatement Then
                ' we are in a drill-down action
                SameTaskIndex = True 'we are in an always go through mode

                ' With a BoQ position given, rows are selected by that position and no lookup is
                ' needed.
                If BoQProgressPosOnScreen <> 0 Then Exit For

                If taskindex <> "" Then
                    sqlToGetTaskIndex.CommandText = "Select BoQGuid From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @TaskIndex"
                    BoqGuidBeingCalculated = sqlToGetTaskIndex.ExecuteScalar
                    sqlToGetTaskIndex.CommandText = "Select BoqProgressPosOnScreen From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @TaskIndex"
                    ProgressPosOnScreen = sqlToGetTaskIndex.ExecuteScalar
                End If

                ' The Guid is only needed to pick one row by its line number.
                If taskindex = "" OrElse MinLineNumber = -1 Then Exit For

                sqlToGetTaskIndex.CommandText = "Select Guid From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex = @TaskIndex AND LineNumber = " & CInt(MinLineNumber)
                BoqGuidToLookFor = sqlToGetTaskIndex.ExecuteScalar

                Exit For
            End If
        Next

        Dim GroupSuffixlessExtensions As Dictionary(Of Integer, String) = Nothing
        If IsProgressStatement And Collapsed Then GroupSuffixlessExtensions = GetProgressExtensions() 'we get the suffix less progress extensions in a dictionary

        'Create the queries for all views
        For i = 0 To views.Count - 1
            Dim Progress As Integer = views(i).Progress
            ' MinLineNumber -1 reads the whole task, and DedicatedRow reads exactly one line.
            ' Otherwise the current statement is read from MinLineNumber to MaxLineNumber, while
            ' other statements in a drill-down are matched by BoQ position.
            If MinLineNumber <> -1 Then
                If DedicatedRow Then
                    'this must be the only row on the screen
                    'normal row
                    If SameTaskIndex Then
                        ' In a drill-down the single row is found by its BoQ and the Guid looked
                        ' up above.
                        Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND BoQGuid = @BoQGuid AND Guid = @Guid"
                    Else
                        Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND TaskIndex = @TaskIndex AND Linenumber = " & MinLineNumber
                    End If
                Else
                    'normal rows
                    If SameTaskIndex Then
                        If Progress = ProgressStatement Then
                            Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND TaskIndex = @TaskIndex AND Linenumber >= " & MinLineNumber & " AND Linenumber <= " & MaxLineNumber
                        Else
                            'hosting row
                            If BoQProgressPosOnScreen <> 0 Then
                                Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen"
                            Else
                                Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND BoQGuid = @BoQGuid AND BoQProgressPosOnScreen = @ProgressPosOnScreen"
                            End If
                        End If
                    Else
                        Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND TaskIndex = @TaskIndex AND Linenumber >= " & MinLineNumber & " AND Linenumber <= " & MaxLineNumber
                    End If
                End If
            Else
                If SameTaskIndex Then
                    If BoQProgressPosOnScreen <> 0 Then
                        Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen"
                    Else
                        Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND BoQGuid = @BoQGuid AND BoQProgressPosOnScreen = @ProgressPosOnScreen"
                    End If
                Else
                    Progresscriteria = "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND TaskIndex = @TaskIndex"
                End If
            End If
            qs(i) = String.Format(querylist(i), Progresscriteria)
            ' The line criteria are passed as a format argument, so their {0} and {1} are not
            ' interpreted and stay literally in qsproperty.
            qsproperty(i) = String.Format(querylist(i), "ProgressStatementItBelongs = " + Format(Progress, "0") + " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber >= {0} AND LineNumber <= {1}")

            If Collapsed Then
                'we remove the records that have not to be shown

                If ShowDeletedProgressStatements OrElse Progress = ProgressStatement Then
                    ' Rows with IsGroupHeader 2 or more are left out. With deleted statements
                    ' shown, the filter applies to every view; otherwise it applies only to the
                    ' current statement.
                    qs(i) += " AND IsGroupHeader < 2"
                End If
                'Also in not collapse, we change the Getrowinfo as we are adding a column
                If GroupSuffixlessExtensions IsNot Nothing AndAlso GroupSuffixlessExtensions.ContainsKey(Progress) Then 'means its a reporting Progressstatement
                    ' For a reporting statement only the columns with its own suffixless extension
                    ' are replaced. The group column is read under the line column's name, so the
                    ' code reading the rows stays the same.
                    qs(i) = qs(i).Replace("LineSellingPricePerUnit" + GroupSuffixlessExtensions.Item(Progress), "GroupSellingPricePerUnit" + GroupSuffixlessExtensions.Item(Progress) + " as LineSellingPricePerUnit" + GroupSuffixlessExtensions.Item(Progress))
                    qs(i) = qs(i).Replace("LineSellingTotalPrice" + GroupSuffixlessExtensions.Item(Progress), "GroupSellingTotalPrice" + GroupSuffixlessExtensions.Item(Progress) + " as LineSellingTotalPrice" + GroupSuffixlessExtensions.Item(Progress))
                Else
                    ' Each line column, with or without extension, is replaced by the group column
                    ' carrying the same extension.
                    qs(i) = Regex.Replace(qs(i), "\bLineSellingPricePerUnit(\$\w+)?(?![\w$])", "GroupSellingPricePerUnit$1 as LineSellingPricePerUnit$1")
                    qs(i) = Regex.Replace(qs(i), "\bLineSellingTotalPrice(\$\w+)?(?![\w$])", "GroupSellingTotalPrice$1 as LineSellingTotalPrice$1")
                End If
            End If

            ' The positional reads and the line number scan below depend on this ordering.
            qs(i) += " ORDER BY LineNumber"
            qsproperty(i) += " ORDER BY LineNumber"
            db = New SQLiteDataAdapter(qs(i), EstimateConnection)

            ' Each parameter is bound only when its name occurs in the query. No name is contained
            ' in another: @BoQGuid does not contain @Guid, and @BoQProgressPosOnScreen does not
            ' contain @ProgressPosOnScreen. These Contains tests depend on that.
            If qs(i).Contains("@BoQProgressPosOnScreen") Then
                db.SelectCommand.Parameters.AddWithValue("@BoQProgressPosOnScreen", BoQProgressPosOnScreen)
            End If

            If qs(i).Contains("@ProgressPosOnScreen") Then
                db.SelectCommand.Parameters.AddWithValue("@ProgressPosOnScreen", ProgressPosOnScreen)
            End If

            If qs(i).Contains("@TaskIndex") Then
                db.SelectCommand.Parameters.AddWithValue("@TaskIndex", taskindex)
            End If

            If qs(i).Contains("@BoQGuid") Then
                db.SelectCommand.Parameters.AddWithValue("@BoQGuid", BoqGuidBeingCalculated)
            End If

            If qs(i).Contains("@Guid") Then
                db.SelectCommand.Parameters.AddWithValue("@Guid", BoqGuidToLookFor)
            End If

            dt(i) = New DataTable()
            db.Fill(dt(i))
            db.Dispose()

            If dbProperty IsNot Nothing Then dbProperty.Dispose()
            dbProperty = New SQLiteDataAdapter(qsproperty(i), EstimateConnection)
        Next
        If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo before reading fields")


        Dim EmptyRow As DataRow = Nothing

        'Reading each row from all tables
        Dim DtCurrentRowNumber(views.Count - 1) As Integer

        Dim LineNumberWhenShowingDeleted As New DataTable
        ' With deleted statements shown in a drill-down, the output follows the distinct
        ' ProgressLineNumbers across all statements of the views. A line present in only some
        ' statements still yields a row, with EmptyRow for the others. Example: views of
        ' statements 3, 3 and 5 give the list 3,5.
        If ShowDeletedProgressStatements AndAlso IsProgressStatement AndAlso SameTaskIndex Then
            Dim possiblehostingps As New List(Of String)
            Dim UsedPs As String = ""
            For Each view As ViewInfo In views
                If Not possiblehostingps.Contains(view.Progress) Then
                    possiblehostingps.Add(view.Progress)
                    UsedPs = UsedPs + view.Progress.ToString + ","
                End If
            Next
            UsedPs = UsedPs.TrimEnd(",")
            If BoQProgressPosOnScreen <> 0 Then
                sqlToGetTaskIndex.CommandText = "Select Distinct ProgressLineNumber from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoqLinkedToParent AND m.ProgressStatementItBelongs = b.ProgressStatementItbelongs Where m.ProgressStatementItBelongs IN (" + UsedPs + ") AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen Order by ProgressLineNumber"
                sqlToGetTaskIndex.Parameters.AddWithValue("@BoQProgressPosOnScreen", BoQProgressPosOnScreen)
            Else
                sqlToGetTaskIndex.CommandText = "Select Distinct ProgressLineNumber from Minutes m Inner Join BoQ b ON m.TaskIndex = b.BoqLinkedToParent AND m.ProgressStatementItBelongs = b.ProgressStatementItbelongs Where m.ProgressStatementItBelongs IN (" + UsedPs + ") AND BoQGuid = @BoQGuid AND BoQProgressPosOnScreen = @BoQProgressPosOnScreen Order by ProgressLineNumber"
                sqlToGetTaskIndex.Parameters.AddWithValue("@BoQGuid", BoqGuidBeingCalculated)
                sqlToGetTaskIndex.Parameters.AddWithValue("@BoQProgressPosOnScreen", ProgressPosOnScreen)
            End If
            Dim da2 = New SQLiteDataAdapter(sqlToGetTaskIndex)
            da2.Fill(LineNumberWhenShowingDeleted)
            da2.Dispose()
        Else
            ' Otherwise the rows of the first view drive the loop.
            LineNumberWhenShowingDeleted = dt(0)
        End If

        Dim MarkerForOriginalLoop As Integer = 0

        For j = 0 To LineNumberWhenShowingDeleted.Rows.Count - 1
            ' Indexed by view. grpfields maps a field name to the readrow index of the view that
            ' holds it.
            Dim readrow(views.Count) As DataRow
            Dim RowIDToHaveThroughCollapsedGroupInfo As Integer = -1
            ' Each pass yields at most one output row for this ProgressLineNumber, with one
            ' DataRow per view in readrow.
            Dim BoqProgressLineNumberToSearchFor As Double = LineNumberWhenShowingDeleted.Rows(j)("ProgressLineNumber")
            Dim LastProgressFound As Integer = -1
            Dim RowFound As Boolean = False
            Dim RowIDRead As Integer

            For i = 0 To views.Count - 1
                ' Consecutive views of the same progress statement share one row: only the first
                ' view of a run searches, and the others take the same row index and expect the
                ' same RowID. Views of one statement must therefore be adjacent in views.
                If views(i).Progress <> LastProgressFound Then 'only read one row for each progressstatement
                    LastProgressFound = views(i).Progress
                    ' A ProgressLineNumber of -1 makes rows be taken by position j instead of
                    ' being matched by line number. The first view sets the RowID the others are
                    ' checked against.
                    If BoqProgressLineNumberToSearchFor = -1 Then
                        If i = 0 Then
                            readrow(i) = dt(i).Rows(j)
                            RowIDRead = readrow(i).Item("RowID")
                            RowIDToHaveThroughCollapsedGroupInfo = RowIDRead
                            DtCurrentRowNumber(i) = j + 1
                            RowFound = True
                        ElseIf views(i).Progress = ProgressStatement Then
                            readrow(i) = dt(i).Rows(j)
                            If RowIDRead <> readrow(i).Item("RowID") Then MyMsgBoxForAPI("Info for development only: RowID does not match!", MsgBoxStyle.Exclamation, "", Nothing)
                            RowFound = True
                        Else
                            ' EmptyRow is built once, and the same instance is shared by every
                            ' view and row. The Is EmptyRow tests further down rely on that
                            ' reference identity, so it must not be replaced by a copy.
                            If EmptyRow Is Nothing Then EmptyRow = GetEmptyDataRow(keylist) 'we create an empty datarow
                            readrow(i) = EmptyRow
                        End If
                    Else 'we frst position in the Dtcurrentnumber because of the hosting row splitting
                        ' Each view keeps its own cursor in DtCurrentRowNumber, skips rows with a
                        ' smaller ProgressLineNumber and stops at the first equal or larger one.
                        ' This relies on ProgressLineNumber increasing along dt(i), which is
                        ' ordered by LineNumber. A larger value means this statement has no row
                        ' for the line, so it gets EmptyRow.
                        For k = DtCurrentRowNumber(i) To dt(i).Rows.Count - 1
                            'Perform the loop to fetch data only for the row number that exists in all tables
                            If dt(i).Rows(k).Item("ProgressLineNumber") = BoqProgressLineNumberToSearchFor Then
                                readrow(i) = dt(i).Rows(k)
                                RowIDRead = readrow(i).Item("RowID")
                                If i = 0 Then RowIDToHaveThroughCollapsedGroupInfo = RowIDRead
                                DtCurrentRowNumber(i) = k + 1
                                RowFound = True
                                Exit For
                            ElseIf dt(i).Rows(k).Item("ProgressLineNumber") > BoqProgressLineNumberToSearchFor Then
                                If EmptyRow Is Nothing Then EmptyRow = GetEmptyDataRow(keylist) 'we create an empty datarow
                                readrow(i) = EmptyRow
                                Exit For
                            Else
                                DtCurrentRowNumber(i) = k + 1
                            End If
                        Next
                        ' The scan ran off the end of dt(i) without a match, so this statement has
                        ' no row for the line.
                        If readrow(i) Is Nothing Then 'if we have an hosting row we shall not try to read it in dt(i) as it is absent... We can not take the else as well as in the collapsed mode we read the first row in the group 
                            If EmptyRow Is Nothing Then EmptyRow = GetEmptyDataRow(keylist) 'we create an empty datarow
                            readrow(i) = EmptyRow
                        End If
                    End If
                ElseIf readrow(i - 1) Is EmptyRow Then
                    readrow(i) = EmptyRow
                Else
                    ' DtCurrentRowNumber(i - 1) already points one past the row the previous view
                    ' used, hence the - 1.
                    readrow(i) = dt(i).Rows(DtCurrentRowNumber(i - 1) - 1)
                    If RowIDRead <> readrow(i).Item("RowID") Then MyMsgBoxForAPI("Info for development only: RowID does not match!", MsgBoxStyle.Exclamation, "", Nothing)
                    DtCurrentRowNumber(i) = DtCurrentRowNumber(i - 1)
                    RowFound = True
                End If
            Next

            'we got all rows
            If RowFound = True Then

                Dim Screenline As Integer = If(DedicatedRow, MinLineNumber, CInt(readrow(0).Item("LineNumber")))  'line number on screen (may differ in case of hosting row)

                If Not InCollapsedGroup Then
                    'we are out of a collapsed group, normally the current row
                    Dim erq As Boolean
                    ' A row copied from the article database is expanded into its base rows only
                    ' when its reference is known in DbaseRows and the call is not for a dedicated
                    ' row.
                    If DatabaseOfEstimate AndAlso readrow(0).Item("ReferenceToInternalArticle") <> "" AndAlso DbaseRows.ContainsKey(CStr(readrow(0).Item("ReferenceToInternalArticle"))) AndAlso Not DedicatedRow Then 'they should be only present if the BoqProgressPosOnScreen is conform with the one coming for a copy from a row in the productbase!

                        ' In collapsed mode a group header is not expanded. Otherwise the set is
                        ' expanded only when SetVisibility is 0, unless IgnoreCollapsedSets is
                        ' set. A set with SetVisibility 1 is stored further down as one collapsed
                        ' row instead.
                        If Not Collapsed OrElse CBool(readrow(0).Item("IsGroupHeader") = 0) Then 'we have a hit on the FULL productbase
                            If Not IgnoreCollapsedSets Then erq = readrow(0).Item("SetVisibility") = 0 Else erq = True
                        Else
                            erq = False
                        End If

                    Else
                        erq = False
                    End If

                    If erq Then
                        Dim baseRef As String = CStr(readrow(0).Item("ReferenceToInternalArticle"))
                        Dim QuantityFromHost As Double = readrow(grpfields(QuantityRep))(QuantityRep) 'the quantity of the eventual host row
                        Dim ParentHostDepth As Integer = CInt(readrow(0).Item("SetDepth"))                                     'the true depth of the row, from the BoqLinkedToParent of the 1st rows

                        Dim BaseCurrentRowNr As Integer = 2

                        'full copy of the full data base with references
                        CalcReferencedRow(If(ForReports, RowQueriesForAllReports, RowQueriesForAll), QuantityFromHost, baseRef, ParentHostDepth, BaseCurrentRowNr, DbaseRows(baseRef).MinLineNr, DbaseRows(baseRef).MaxLineNr, 1, True, readrow, False, True, Nothing, grpfields, OnlyFirstLevelOfDbase, 1)
                        'the last param is for collecting the record number while scanning the table
                        Dim RowNumberInner As Integer = RowsRead
                        ' RowsRead advances over the rows this adds. Rows RowNumberInner to
                        ' RowsRead - 1 are the expanded ones, and the first of them takes on the
                        ' host's values just below.
                        GetRowInfoFromBase(baseRef, Fields, 1, dbProperty, qsproperty, keylist, RowsRead, 2, QuantityFromHost, taskindex, Screenline, Collapsed, BaseCurrentRowNr - 1, grpfields, ForReports, OnlyFirstLevelOfDbase)
                        ' The first expanded row shows the host row's reference, line number,
                        ' quantity per unit, visibility and name.
                        If Fields.ContainsKey("ReferenceToInternalArticle") Then Fields("ReferenceToInternalArticle")(RowNumberInner) = baseRef
                        If Fields.ContainsKey("LineNumber") Then Fields("LineNumber")(RowNumberInner) = readrow(0).Item("LineNumber")
                        If Fields.ContainsKey("QuantityPerUnit") Then Fields("QuantityPerUnit")(RowNumberInner) = readrow(0).Item("QuantityPerUnit")
                        If Fields.ContainsKey("SetVisibility") Then Fields("SetVisibility")(RowNumberInner) = readrow(0).Item("SetVisibility")
                        If Fields.ContainsKey("InternalArticleName") Then Fields("InternalArticleName")(RowNumberInner) = readrow(0).Item("InternalArticleName")
                        '=> The group qties could differ, so we assume we can be only could be on the quantities and remaining hours
                        For index = RowNumberInner To RowsRead - 1
                            ' WBS- or hosting-oriented fields are copied from the host row onto
                            ' every expanded row, and dates stored as Julian days are converted.
                            ' When those features are on, the quantity formula, evaluated
                            ' quantity, quantity comment, quantity factor and local throughput go
                            ' only on the first row.
                            For Each fld As String In Fields.Keys
                                If VarColsMinutes.ContainsKey(GetFieldMnemonic(fld)) Then
                                    Dim FieldDefinition As ColumnDefiner = VarColsMinutes(GetFieldMnemonic(fld))
                                    If FieldDefinition.IsWBSOrHostingOriented Then
                                        Select Case FieldDefinition.FieldFormat
                                            Case FieldFormat.AANummer
                                                Fields(fld)(index) = DateTimeFromJulianDay(CDbl(readrow(grpfields(fld))(fld)), 0)
                                            Case Else
                                                If (mustHandleFormulaOnQuantity OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput) Then
                                                    If fld = "FORMULA_FOR_QUANTITY" OrElse fld = "EVALUATED_QUANTITY" OrElse fld = "COMMENT_ABOUT_QUANTITY" OrElse fld = "QUANTITY_FACTOR" OrElse fld = "LOCAL_THROUGHPUT" Then
                                                        If index = RowNumberInner Then
                                                            Fields(fld)(index) = readrow(grpfields(fld))(fld)
                                                        End If
                                                    Else
                                                        Fields(fld)(index) = readrow(grpfields(fld))(fld)
                                                    End If
                                                Else
                                                    Fields(fld)(index) = readrow(grpfields(fld))(fld)
                                                End If
                                        End Select
                                    End If
                                End If
                            Next
                        Next
                        ' The group prices on the first row are also taken from the host row.
                        If Fields.ContainsKey("GroupSellingPricePerUnit") Then Fields("GroupSellingPricePerUnit")(RowNumberInner) = readrow(0).Item("GroupSellingPricePerUnit") 'the info is overwritten on the spreadsheet when copying from the base
                        If Fields.ContainsKey("GroupSellingTotalPrice") Then Fields("GroupSellingTotalPrice")(RowNumberInner) = readrow(0).Item("GroupSellingTotalPrice") 'the info is overwritten on the spreadsheet when copying from the base
                    Else
                        If Not DedicatedRow AndAlso Screenline > MaxLineNumber AndAlso MinLineNumber <> -1 AndAlso Screenline <> 100000 Then Exit For 'if > than the max line number
                        StoreTheRow(readrow, Fields, RowsRead, dbProperty, qsproperty, keylist, DedicatedRow, Screenline, grpfields)
                        ' Exceptions while collecting group data are ignored; the row itself is
                        ' already stored and is counted below.
                        Try
                            ' The key is the row's ProgressLineNumber in BoQ position mode and its
                            ' RowID otherwise. BoQProgressPosOnScreen is fixed for the call, so
                            ' one key type is used and the Object keys stay comparable. A
                            ' duplicate key throws, which leaves that row without group data.
                            If Collapsed Then
                                'store the sortList positions for later collapsed group info collection
                                SortedListPositions.Add(If(BoQProgressPosOnScreen <> 0, BoqProgressLineNumberToSearchFor, RowIDToHaveThroughCollapsedGroupInfo), RowsRead)

                                Dim GroupHeadersList As New List(Of String)
                                Dim ExistsInGroupHeader As Boolean = False 'just not to add storage for group info if all rows are absent from the groupheader
                                'we check if the row is also a groupmember
                                For prg = 0 To views.Count - 1
                                    If ShowDeletedProgressStatements OrElse views(prg).Progress = ProgressStatement Then
                                        ' IsGroupHeader 1 marks a member of a collapsed group in
                                        ' that statement.
                                        If readrow(prg).Item("IsGroupHeader") = 1 Then
                                            'we put the record in the group
                                            ExistsInGroupHeader = True
                                        End If
                                    End If
                                Next
                                'we collect the quantity info
                                If ExistsInGroupHeader Then
                                    For Each fld As String In Fields.Keys
                                        'we can not just pick up the instructor info, as in some cases we have no group info(if sum over the sums, the hosting kind of data or if not all are present.
                                        If GetFieldMnemonic(fld) = "Quantity" Then
                                            ' Records Quantity fields whose statement has no row
                                            ' here, or, with deleted statements shown, whose row
                                            ' is not a group member. The header pass does not mark
                                            ' these as present.
                                            If (EmptyRow IsNot Nothing AndAlso readrow(grpfields(fld)) Is EmptyRow) OrElse (ShowDeletedProgressStatements AndAlso readrow(grpfields(fld)).Item("IsGroupHeader") <> 1) Then 'a Quantity field or - if we show the collapsed rows - with IsGroupHeader=1
                                                GroupHeadersList.Add(fld)
                                            End If
                                        End If
                                    Next
                                    ' Keyed by the output row index, which is RowsRead before the
                                    ' increment below.
                                    CollapsedGroups.Add(RowsRead, GroupHeadersList)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        RowsRead += 1 'this variable will keep the count of records read

                        'we mark it as first group record
                        If Not DedicatedRow AndAlso Not IgnoreCollapsedSets AndAlso readrow(0).Item("SetVisibility") = 1 AndAlso (readrow(0).Item("SetDepth") > 0 OrElse (DatabaseOfEstimate AndAlso readrow(0).Item("ReferenceToInternalArticle") <> "")) Then
                            If DatabaseOfEstimate AndAlso readrow(0).Item("ReferenceToInternalArticle") <> "" Then
                                ' A collapsed row copied from the article database is summed at
                                ' once over its own screen line and never opens a group.
                                CalculateAndStoreTheCollapsedRow(taskindex, Screenline, Screenline, Fields, RowsRead - 1, RowIDToHaveThroughCollapsedGroupInfo, True)
                            Else
                                ' From here on, following rows are not stored; they only extend
                                ' the group until a row closes it.
                                InCollapsedGroup = True
                                RowidMarker = RowIDToHaveThroughCollapsedGroupInfo
                                GroupDepth0 = Screenline
                                GroupLastLine = Screenline
                                ' The marker is at least 1, so any later row at SetDepth 1 or less
                                ' closes the group.
                                HostRowMarker = Math.Max(readrow(0).Item("SetDepth"), 1)
                                GroupDepth = HostRowMarker
                            End If
                        End If
                    End If
                Else

                    'we sum up the collapsedgroups if a new group is starting which is on the same level or at a lower level
                    Dim EndOfGroup As Boolean = False
                    ' The group ends when a row comes back to the host's depth or shallower, or
                    ' goes more than one level deeper than the previous row. Example: host at
                    ' SetDepth 1, then rows at 2, 3 and 2 stay in the group; a row at 1, or a row
                    ' at 5 right after a row at 3, closes it at GroupLastLine.
                    If readrow(0).Item("SetDepth") <= HostRowMarker OrElse readrow(0).Item("SetDepth") > (GroupDepth + 1) Then
                        HierarchicRowNumber = GroupLastLine
                        EndOfGroup = True
                    ElseIf j = LineNumberWhenShowingDeleted.Rows.Count - 1 Then
                        ' When the last row of the loop is reached inside a group, this row belongs
                        ' to the group and the group closes at its own screen line.
                        HierarchicRowNumber = Screenline
                    Else
                        GroupDepth = readrow(0).Item("SetDepth")
                        GroupLastLine = Screenline
                    End If

                    ' The collapsed row covers screen lines GroupDepth0 to HierarchicRowNumber.
                    ' Rows inside a group are never stored, so RowsRead - 1 is still the header
                    ' row stored when the group opened.
                    If HierarchicRowNumber > 0 Then
                        'we store the collapsed row
                        CalculateAndStoreTheCollapsedRow(taskindex, GroupDepth0, HierarchicRowNumber, Fields, RowsRead - 1, RowidMarker, False)
                        InCollapsedGroup = False
                        HierarchicRowNumber = 0
                    End If

                    If EndOfGroup Then
                        If Not DedicatedRow AndAlso Screenline > MaxLineNumber AndAlso MinLineNumber <> -1 AndAlso Screenline <> 100000 Then Exit For
                        'we start a new collapsed group
                        If j <> MarkerForOriginalLoop Then
                            MarkerForOriginalLoop = j
                            ' Reading this record again is how the row that closed the group gets
                            ' stored: on the next pass InCollapsedGroup is False, so the row goes
                            ' through the normal branch and may open a group of its own.
                            ' MarkerForOriginalLoop keeps any j from being stepped back more than
                            ' once.
                            j -= 1 'to read again the same record but creating a new collapsed emptyrow in the RTN array 
                            For i = 0 To views.Count - 1
                                ' Each view's cursor moves back by one so the scan finds the same
                                ' row again; the > 0 test keeps the cursors from going negative.
                                If DtCurrentRowNumber(i) > 0 Then DtCurrentRowNumber(i) -= 1
                            Next
                        End If
                    End If
                End If
            End If

        Next

        If Collapsed Then 'we calculate the Group Rows
            If CollapsedGroups.Count > 0 Then
                ' With DoTheBoQCalculation, the group info is read once per task and tracked in
                ' GroupInfoForTasksRead. Otherwise it is cleared and recalculated on every call.
                If DoTheBoQCalculation Then
                    'we read the CollapsedGroupInfo table in the db and add it to the collapsedGroupInfo dictionary
                    If Not GroupInfoForTasksRead.Contains(taskindex) Then
                        CalcRowsWithSpreadsheet(taskindex, -1, CalcMode.CollapsedGroups, True, 0, 0, ShowDeletedProgressStatements, ForReports, BoQProgressPosOnScreen, False)
                        GroupInfoForTasksRead.Add(taskindex)
                    End If
                Else
                    CollapsedGroupInfo.Clear()
                    CalcRowsWithSpreadsheet(taskindex, -1, CalcMode.CollapsedGroups, True, 0, 0, ShowDeletedProgressStatements, ForReports, BoQProgressPosOnScreen, False)
                End If
            End If

            ' Fields always holds IsGroupHeader from the start of the method, so this pass runs
            ' whenever Collapsed is set.
            If Fields.ContainsKey("IsGroupHeader") Then
                ' Keys are iterated in RowID or ProgressLineNumber order, and RowNr maps each one
                ' back to its output row.
                For Each RTN In SortedListPositions.Keys
                    Dim RowNr As Integer = SortedListPositions.Item(RTN)
                    ' Only rows whose group membership was recorded get group values.
                    If CollapsedGroups.ContainsKey(RowNr) Then
                        Dim InfoHostRow As Dictionary(Of String, Object) = Nothing
                        ' This needs ReferenceToInternalArticle in Fields. For DatabaseOfEstimate,
                        ' the top of the method adds it only when MinLineNumber is not 0.
                        If DatabaseOfEstimate AndAlso Fields("ReferenceToInternalArticle")(RowNr) <> "" AndAlso DbaseRows.ContainsKey(CStr(Fields("ReferenceToInternalArticle")(RowNr))) Then
                            'we receive the values read in the base row
                            InfoHostRow = GetRowInfoFromFirstRowInBase(CStr(Fields("ReferenceToInternalArticle")(RowNr)), 1, dbProperty, qsproperty, keylist, grpfields) 'in progressfirst mode 
                        End If

                        'we zero the quantity field and sum up 
                        Dim ConcatenatedRows As New List(Of String)
                        For Each fld As String In Fields.Keys
                            ' A field name with a comma is a breakdown field; these are filled
                            ' after this loop by CalculateCollapsedGroupBreakdownFields.
                            If fld.Contains(",") Then
                                ConcatenatedRows.Add(fld)
                            Else
                                ' Every other field name must map to a mnemonic in VarColsMinutes,
                                ' or this lookup throws.
                                Dim FieldInfo As ColumnDefiner = VarColsMinutes(GetFieldMnemonic(fld))
                                Dim ProgressFieldInfo As ColumnDefiner = FieldInfo
                                ' The summing rules come from the linked progress field when one
                                ' is defined, so a charge follows its quantity field.
                                If FieldInfo.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(FieldInfo.ProgressField) Then
                                    ProgressFieldInfo = VarColsMinutes(FieldInfo.ProgressField) 'we want to check if the charge is collapsable with the quantity field
                                End If
                                ' Forced fields are not summed. For an article row they take the
                                ' value read from the first row of the article in the base, when
                                ' that was read.
                                If IsForcedFieldAll(ProgressFieldInfo, False) Then
                                    'in this case we select as well the base info as it is not covered anyway 
                                    If DatabaseOfEstimate AndAlso Fields("ReferenceToInternalArticle")(RowNr) <> "" Then
                                        If Not (InfoHostRow Is Nothing) Then
                                            'happens if the ReferenceToInternalArticle is present in a collapsed group and if the hosting row is NOT to be shown, because 
                                            'the extension is out of view (OnlyInterfaceLanguage is set and we are in progress or buget mode). In that case we show the named row with empty fields and we put value in the 
                                            If InfoHostRow.ContainsKey(fld) Then
                                                Fields(fld)(RowNr) = InfoHostRow(fld)
                                            End If
                                        End If
                                    End If
                                Else
                                    Dim SumKind As SumGroupsEnum = ProgressFieldInfo.SumGroupsKind
                                    ' Free-text columns without a list, from the extended minutes
                                    ' or the free BoQ columns, keep their own value on the header
                                    ' instead of being reset. The same goes for WBS-oriented
                                    ' fields below.
                                    If SumKind = SumGroupsEnum.DoNotSumupGroups AndAlso ProgressFieldInfo.FieldFormat = FieldFormat.Vrije_Tekst AndAlso ProgressFieldInfo.ListBox = 0 Then
                                        If ProgressFieldInfo.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse ProgressFieldInfo.FromWhichTable = FromWhichTableEnum.DataBoQFreeCols Then
                                            SumKind = SumGroupsEnum.DoNotActOnCollapsedGroups
                                        End If
                                    End If
                                    If SumKind = SumGroupsEnum.DoNotSumupGroups AndAlso ProgressFieldInfo.IsWBSOriented(False) Then
                                        SumKind = SumGroupsEnum.DoNotActOnCollapsedGroups
                                    End If
                                    ' The CurrencyWF and CurrencyRateWF columns are always reset,
                                    ' whatever the rules above decided.
                                    If SumKind = SumGroupsEnum.DoNotActOnCollapsedGroups Then
                                        Select Case ProgressFieldInfo.HardColumnName
                                            Case "CurrencyWF", "CurrencyRateWF"
                                                SumKind = SumGroupsEnum.DoNotSumupGroups
                                        End Select
                                    End If

                                    Select Case SumKind
                                        ' When not summed, the header shows a neutral value for
                                        ' its format, and a TimeUnit column shows the localized
                                        ' name of its unit.
                                        Case SumGroupsEnum.DoNotSumupGroups
                                            Select Case ProgressFieldInfo.HardColumnName
                                                Case "TimeUnit"
                                                    Dim unit As String = ""
                                                    Select Case ProgressFieldInfo.UnitOfTheList
                                                        Case TimeUnits.Day : unit = My.Resources.Resources.Day
                                                        Case TimeUnits.HalfDay : unit = My.Resources.Resources.HalfDay
                                                        Case TimeUnits.Hour : unit = My.Resources.Resources.Hour
                                                        Case TimeUnits.HundredthOfHour : unit = My.Resources.Resources.HourHundreths
                                                        Case TimeUnits.Minute : unit = My.Resources.Resources.Minute
                                                        Case TimeUnits.Month : unit = My.Resources.Resources.Month
                                                        Case TimeUnits.Second : unit = My.Resources.Resources.Second
                                                        Case TimeUnits.Week : unit = My.Resources.Resources.Week
                                                        Case TimeUnits.Year : unit = My.Resources.Resources.Year
                                                    End Select
                                                    Fields(fld)(RowNr) = unit
                                                Case Else
                                                    Select Case ProgressFieldInfo.FieldFormat
                                                        Case FieldFormat.AANummer
                                                            Fields(fld)(RowNr) = Nothing
                                                        Case FieldFormat.Geheel_Getal
                                                            Fields(fld)(RowNr) = 0
                                                        Case FieldFormat.Komma_Getal
                                                            Fields(fld)(RowNr) = 0.0
                                                        Case FieldFormat.Uren
                                                            Fields(fld)(RowNr) = Nothing
                                                        Case FieldFormat.Vrije_Tekst
                                                            Fields(fld)(RowNr) = ""
                                                        Case Else
                                                    End Select
                                            End Select 'we have no info for the collapsed group
                                        Case SumGroupsEnum.SumupFromSelection, SumGroupsEnum.SumupFromFormulaOnList, SumGroupsEnum.CalculateFromFormula, SumGroupsEnum.SumupFromFormulaInDataEntry, SumGroupsEnum.SumupFromSelectionExcludingHostingRows
                                            ' Summed kinds take the value computed for the group
                                            ' under RTN. Without one, a missing group formula
                                            ' resets the field; otherwise the header keeps its own
                                            ' value.
                                            If CollapsedGroupInfo.ContainsKey(RTN) AndAlso CollapsedGroupInfo(RTN).ContainsKey(fld) Then
                                                Fields(fld)(RowNr) = CollapsedGroupInfo(RTN)(fld)
                                            ElseIf (SumKind = SumGroupsEnum.SumupFromFormulaOnList AndAlso ProgressFieldInfo.FormulaOnGroups = "") OrElse (SumKind = SumGroupsEnum.CalculateFromFormula AndAlso ProgressFieldInfo.Formula = "") Then
                                                Select Case ProgressFieldInfo.FieldFormat
                                                    Case FieldFormat.AANummer
                                                        Fields(fld)(RowNr) = Nothing
                                                    Case FieldFormat.Geheel_Getal
                                                        Fields(fld)(RowNr) = 0
                                                    Case FieldFormat.Komma_Getal
                                                        Fields(fld)(RowNr) = 0.0
                                                    Case FieldFormat.Uren
                                                        Fields(fld)(RowNr) = Nothing
                                                    Case FieldFormat.Vrije_Tekst
                                                        Fields(fld)(RowNr) = ""
                                                    Case Else
                                                End Select 'we have no info for the collapsed group
                                            End If
                                        Case SumGroupsEnum.DoNotActOnCollapsedGroups, SumGroupsEnum.SumupAlways
                                            Select Case ProgressFieldInfo.ColumnId
                                                Case "Quantity", QuantityRep
                                                    If Fields(fld)(RowNr) = 0 Then
                                                        Dim ext As String = GetExtension(fld)
                                                        ' A zero quantity on the header is set to 1 when the
                                                        ' summed group value for this progress field is
                                                        ' non-zero. This is skipped when the field was
                                                        ' recorded as absent for this row while reading.
                                                        If GetExtensionsProgess.ContainsKey(ext) AndAlso Not CollapsedGroups(RowNr).Contains(fld) Then 'we get injection info only for Progess stuff
                                                            If CollapsedGroupInfo.ContainsKey(RTN) AndAlso CollapsedGroupInfo(RTN).ContainsKey(fld) AndAlso CollapsedGroupInfo(RTN)(fld) <> 0 Then Fields(fld)(RowNr) = 1
                                                        End If
                                                    End If
                                                ' These bookkeeping columns keep the header row's
                                                ' own values.
                                                Case "SetDepth", "TaskIndex", "LineNumber", "IsGroupHeader", "ReferenceToInternalArticle", "DataIsWrong", "SellingDataIsWrong", "QuantityPerUnit"
                                                    'nothing
                                                Case Else
                                                    ' For fields that are neither WBS nor hosting
                                                    ' oriented, an article row takes the base value when
                                                    ' one was read. An empty CurrencyMT or CurrencyPL
                                                    ' then falls back to MasterCurrency.
                                                    If Not ProgressFieldInfo.IsWBSOrHostingOriented Then 'basically the HostedRowNumber column which has always to be put empty in collapsed group
                                                        If DatabaseOfEstimate AndAlso Fields("ReferenceToInternalArticle")(RowNr) <> "" Then
                                                            If Not (InfoHostRow Is Nothing) Then
                                                                'happens if the ReferenceToInternalArticle is present in a collapsed group and if the hosting row is NOT to be shown, because 
                                                                'the extension is out of view (OnlyInterfaceLanguage is set and we are in progress or buget mode). In that case we show the named row with empty fields and we put value in the 
                                                                If InfoHostRow.ContainsKey(fld) Then
                                                                    Fields(fld)(RowNr) = InfoHostRow(fld)
                                                                End If
                                                            End If
                                                        End If
                                                        Select Case ProgressFieldInfo.HardColumnName
                                                            Case "CurrencyMT", "CurrencyPL"
                                                                If Fields(fld)(RowNr) = "" Then Fields(fld)(RowNr) = MasterCurrency
                                                        End Select
                                                    End If
                                            End Select
                                    End Select
                                End If
                            End If
                        Next
                        'We scan the concatenatedrows to get the breakdown values.

                        If ConcatenatedRows.Count > 0 And taskindex <> "" Then
                            If BoQProgressPosOnScreen = 0 Then
                                ' RTN is a RowID here, since BoQProgressPosOnScreen is 0.
                                sqlToGetTaskIndex.CommandText = "Select LineNumber From Minutes Where RowID = " & RTN
                                Dim startpoint As Integer = sqlToGetTaskIndex.ExecuteScalar()
                                sqlToGetTaskIndex.CommandText = "Select Min(LineNumber) from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Taskindex = @TaskIndex AND LineNumber > " & startpoint & " AND IsGroupHeader < 2" 'we search for the a value > to have the good calcul period coming for the start of the Group
                                Dim potentialendpoint As Object = sqlToGetTaskIndex.ExecuteScalar() 'supposition that orderbylinenr is always one
                                Dim endpoint As Integer = 20000
                                If potentialendpoint IsNot Nothing AndAlso Not IsDBNull(potentialendpoint) Then endpoint = CInt(potentialendpoint) - 1
                                'now we have the calculperiod => we fill the concatenated rows with the values which were initiated with empty
                                CalculateCollapsedGroupBreakdownFields(Fields, taskindex, startpoint, endpoint, RowNr)
                            Else
                                ' In BoQ position mode the key is the ProgressLineNumber, passed
                                ' as a Double.
                                CalculateCollapsedGroupBreakdownFields(Fields, BoQProgressPosOnScreen, CDbl(RTN), RowNr)
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Values that still need recalculating come back as Nothing.
        If NothingWhenDataIsWrong Then 'the default is NothingWhenDataIsWrong = True

            'the line selectable and the reference to internal selectable are empty if DataIsWrong is wqual to 1
            If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo before adapt IsWrongs")

            ' Carries over between iterations of the loop below; see the rows at LineNumber
            ' 100000.
            Dim mustblanksellingonly As Boolean = False

            For dl = 0 To RowsRead - 1
                If Fields.ContainsKey("LineNumber") Then
                    Dim ln As String = Fields("LineNumber")(dl)
                    'a hosting row, an empty row or Total line
                    '!!!!! ne traite pas les SellingDataIsWrong!!!!
                    If CDbl(ln) = 0 AndAlso Not MustRecalcAllDetailRows AndAlso Not MustReFreshGantt AndAlso Not MustRecalcAllDetailRowsSelling AndAlso Fields("DataIsWrong")(dl) = 0 AndAlso Fields("SellingDataIsWrong")(dl) = 0 Then
                        ' The first line-0 row with no global recalc flag and neither wrong flag
                        ' set ends this pass; rows after it keep their values.
                        Exit For
                    End If
                    ' A line-0 row flagged as wrong, or any line-0 row during a global recalc,
                    ' loses its values in the columns allowed on headers and WBS rows.
                    If CDbl(ln) = 0 Then 'this is a Total line
                        Dim DataIsWrong As Integer = CInt(Fields("DataIsWrong")(dl))
                        Dim SellingDataIsWrong As Integer = CInt(Fields("SellingDataIsWrong")(dl))
                        If DataIsWrong = 1 Or MustRecalcAllDetailRows Or MustReFreshGantt Then
                            For Each fld As String In Fields.Keys
                                If VarColsMinutes.ContainsKey(fld) Then
                                    Dim fieldintro As ColumnDefiner = VarColsMinutes(fld)
                                    If fieldintro.AllowedInHeadersAndWBS Then
                                        Fields(fld)(dl) = Nothing
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                If Fields.ContainsKey("DataIsWrong") And Fields.ContainsKey("SellingDataIsWrong") Then 'this is a good line
                    Dim ColorItDataIsWrong As Integer = Fields("DataIsWrong")(dl)
                    Dim ColorItSellingDataIsWrong As Integer = Fields("SellingDataIsWrong")(dl)
                    Dim RecalcViaFormulaOnQuantities As Boolean = False
                    ' mustblanksellingonly carries over from an article row to the row that
                    ' follows. When the host row needs recalculating, a following row at
                    ' LineNumber 100000 without a reference has its calculated fields and quantity
                    ' cleared. Any other row resets the flag.
                    If mustHandleFormulaOnQuantity AndAlso DatabaseOfEstimate Then 'is only possible if we are in database mode (the only situation where we hide hosting rows
                        If Not (ColorItDataIsWrong = 1 Or MustRecalcAllDetailRows Or MustReFreshGantt) Then
                            If Fields.ContainsKey("ReferenceToInternalArticle") Then
                                Dim ReferenceToInternalArticle As String = Fields("ReferenceToInternalArticle")(dl)
                                Dim LineNumber As Integer = Fields("LineNumber")(dl)
                                If ReferenceToInternalArticle <> "" Then 'means we are not in a hosting row
                                    If Fields.ContainsKey("TaskIndex") AndAlso Fields.ContainsKey("LineNumber") Then
                                        Dim HostTaskIndex As String = Fields("TaskIndex")(dl)
                                        ' True makes this row's calculated fields be cleared
                                        ' below, as if DataIsWrong were 1.
                                        RecalcViaFormulaOnQuantities = GetDataIsWrongForHostingRow(HostTaskIndex, LineNumber)
                                        If RecalcViaFormulaOnQuantities Then 'we give the mark as if the ProductBaseSource element is changed, they do not recalcn but are only FL2Source
                                            mustblanksellingonly = True
                                        Else
                                            mustblanksellingonly = False
                                        End If
                                    Else
                                        mustblanksellingonly = False
                                    End If
                                Else
                                    If LineNumber = 100000 AndAlso mustblanksellingonly <> False Then
                                        For Each fld As String In Fields.Keys
                                            If RowQueriesForAll.FieldsCalculDependent.ContainsKey(fld) OrElse fld = QuantityRep Then
                                                Fields(fld)(dl) = Nothing
                                            End If
                                        Next
                                    Else
                                        mustblanksellingonly = False
                                    End If
                                End If
                            Else
                                mustblanksellingonly = False
                            End If
                        End If
                    Else
                        mustblanksellingonly = False
                    End If

                    ' This clears every calculation-dependent field, the Gantt start, end and
                    ' duration, and the quantity when quantity formulas are used. A global recalc
                    ' always takes this branch, and the selling-only branch is then skipped.
                    If ColorItDataIsWrong = 1 Or RecalcViaFormulaOnQuantities Or MustRecalcAllDetailRows Or MustReFreshGantt Then 'the case will always be executed in MustRecalcAllDetailRows is true
                        For Each fld As String In Fields.Keys
                            'If they are not FieldsCalculDependant => SellingSourceFields is filled in dl
                            If RowQueriesForAll.FieldsCalculDependent.ContainsKey(fld) OrElse fld = "Gantt_StartDate" OrElse fld = "Gantt_EndDate" OrElse fld = "Gantt_Duration" OrElse (mustHandleFormulaOnQuantity And fld = QuantityRep) Then 'the FieldsCalculDependant not only represents but also all SellingSourceFields
                                Fields(fld)(dl) = Nothing
                            End If                                              'also all the Progressextensions but in that case we have selling fields only
                        Next
                        If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then
                            For Each fieldprename As String In SetsWithTimeFrameCurves
                                For Each fld As String In Fields.Keys
                                    If fld = fieldprename + "_InputPerUnitPeriods" AndAlso Fields.ContainsKey(fieldprename + "_Curve") Then
                                        ' An input-per-unit-periods field is kept only when its
                                        ' curve holds an empty string; a Nothing or non-empty
                                        ' curve clears it.
                                        If Fields(fieldprename + "_Curve")(dl) Is Nothing OrElse Fields(fieldprename + "_Curve")(dl).ToString <> "" Then
                                            Fields(fld)(dl) = Nothing
                                        End If
                                    End If
                                Next
                            Next
                        End If
                    ElseIf ColorItSellingDataIsWrong = 1 Or MustRecalcAllDetailRowsSelling Then
                        ' Only fields that depend on selling prices are cleared, so cost values
                        ' stay visible.
                        For Each fld As String In Fields.Keys
                            'If they are FieldsCalculDependant => SellingSourceFields is not filled in dl
                            If RowQueriesForSellingPrices.FieldsCalculDependent.ContainsKey(fld) Then
                                Fields(fld)(dl) = Nothing
                            End If
                        Next
                    End If
                End If
            Next
        End If

        If PerformanceList IsNot Nothing Then PerformanceList.Add(Format(Me.stopWatch.ElapsedMilliseconds, "00000") + "      API Getrowinfo end")

        Return RowsRead 'return the number of lines read
        Finally
            If dbProperty IsNot Nothing Then dbProperty.Dispose()
            sqlToGetTaskIndex.Dispose()
        End Try
    End Function
#End Region

End Class
End Namespace

' Builds pivot data from one or more estimates by opening each estimate, creating SQLite temporary
' views over its minutes data and appending the selected columns into one result DataTable tagged
' with the estimate file name. When only one estimate is processed and the call is for the
' browser, it also fills three ByRef tables: WBS values read from the estimate's WBS workbook,
' Gantt tasks and groups, and global variables. Estimates passed in by the caller are used as they
' are and stay open. Estimates opened here by name are closed after their data is read. A
' temporary view or table is created before it is queried, and the same command and connection are
' reused throughout.
Imports System.Data.SQLite
Imports System.Data.SQLite.SQLiteConvert
Imports System.Runtime.Serialization.Formatters
Imports QDAPI.Data
Imports Qdv
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports SpreadsheetGear
Imports System.Security.Cryptography
Imports ChilkatDotNet4
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.API.Layout
Imports DocumentFormat.OpenXml.Drawing
Imports EidClass
Imports SpreadsheetGear.Advanced
Imports SpreadsheetGear.Shapes
Imports System.Transactions

Namespace QDAPI
Partial Public Class Common


#Region "Pivot tables"
    ''' <summary>
    ''' Get only datatable
    ''' </summary>
    ''' <param name="estimates"></param>
    ''' <param name="template">Fields in estimates</param>
    ''' <returns>Datatable</returns>
    Public Function GetDataFromEstimates(estimates As List(Of String), template As PivotTemplate, Optional estimate As Estimate = Nothing, Optional forQDVBrowser As Boolean = False, Optional listOfWBSColumnsToGet As List(Of String) = Nothing, Optional ByRef wbsDt As DataTable = Nothing, Optional listOfGanttColumnsToGet As List(Of String) = Nothing, Optional ByRef ganttDt As DataTable = Nothing, Optional listOfGlobalVarColumnsToGet As List(Of String) = Nothing, Optional ByRef globalVarDt As DataTable = Nothing) As DataTable
        ' With this flag True, the first row filter below is chosen, which keeps detail lines
        ' whose TaskIndex differs from the fixed value that the second filter selects.
        Dim forExcel As Boolean = True
        Dim result As New DataTable
        ' The ByRef outputs are replaced with empty tables at the start of every call, so a caller
        ' always gets a table back, even when the WBS, Gantt or global variable parts are skipped.
        wbsDt = New DataTable
        ganttDt = New DataTable
        globalVarDt = New DataTable

        'Number of columns in View
        Dim numberColumnsInView As Dictionary(Of String, PivotTemplate.FieldInfo) = New Dictionary(Of String, PivotTemplate.FieldInfo)
        ' Only fields flagged Selected are collected, keyed by FieldName. A repeated FieldName
        ' among the selected fields would make Add throw.
        For Each field In template.SelectedFields.Values
            If (field.Selected = True) Then
                numberColumnsInView.Add(field.FieldName, field)
            End If
        Next

        ' With no list of names but a live estimate, a single empty name is queued, and the loop
        ' below maps that empty name to the passed estimate instead of opening a file.
        If estimates Is Nothing AndAlso estimate IsNot Nothing Then
            estimates = New List(Of String)
            estimates.Add("")
        End If

        'Get data from each estimate
        For Each estimateName As String In estimates
            'Open estimate
            Dim aEstimate As Estimate
            ' An empty name uses the caller's estimate only when one was given. Any other name is
            ' opened from disk after raising the LoadData progress event.
            If estimateName = "" AndAlso estimate IsNot Nothing Then
                aEstimate = estimate
            Else
                RaiseEvent Progress(Estimate.ProgressEvents.LoadData, estimateName)
                aEstimate = OpenEstimate(estimateName, True, "")
            End If
            ' Both a passed estimate and an opened one are initialized before their column map and
            ' views are built.
            aEstimate.Initialize(False)

            'Get column definition
            Dim colDef As Dictionary(Of String, ColumnDefiner) = aEstimate.GetColumnDefinitionMap(Estimate.View.Nomenclatures, False, "")
            ' The command and the adapter share the estimate's connection. SQLite temporary tables
            ' and views belong to one connection, so every CREATE TEMP and SELECT below must keep
            ' using this same connection to see each other.
            Dim cmd As New SQLiteCommand("", aEstimate.EstimateConnection)
            Dim da As New SQLiteDataAdapter(cmd)

            'Get only used columns from Minutes view
            Dim columnsString As New Dictionary(Of String, Integer)
            ' GetRelevantCols fills columnsString with the columns that the view builder needs and
            ' returns the quantity select list. An empty return stops the whole call.
            Dim qtyColumn As String = GetRelevantCols(numberColumnsInView, colDef, columnsString, aEstimate, estimateName, forQDVBrowser)
            If qtyColumn = "" Then
                ' Returning Nothing here discards rows already collected from earlier estimates.
                ' Only an estimate opened by this method is closed first.
                If aEstimate IsNot estimate Then aEstimate.CloseEstimate()
                Return Nothing
            End If
            ' Any {0} and {1} placeholders in the returned text are filled in. For example, "a{0},
            ' b{1}" becomes "a*QTYPart1, b*QTYPart1o". BoQHexIndex is then added to every select.
            qtyColumn = String.Format(qtyColumn, "*QTYPart1", "*QTYPart1o")
            qtyColumn &= (" , BoQHexIndex")

            'Get from view "Minutes by OD"
            Dim whereField As String = ""
            Dim whereFieldOD As String = ""
            Dim view As String = "DataView"
            Dim viewOD As String = "DataView2"

            If forExcel Then
                whereField = " WHERE mn.LineNumber > 0 AND mn.TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"
            Else
                whereField = " WHERE mn.LineNumber > 0 AND mn.TaskIndex like '001%' AND mn.ReferenceToInternalArticle = ''"
            End If
            ' This filter keeps only lines whose TaskIndex equals the fixed value, which is the
            ' complement of the first filter's TaskIndex test. It feeds the separate "B" view.
            whereFieldOD = " WHERE mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND mn.ReferenceToInternalArticle = ''"

            'Create JOIN as series
            aEstimate.CreateBaseTable()
            ' The returned list has one entry per generated part. With one entry the data is
            ' queried straight from DataView2. With more, the parts come as DataView2$1 to
            ' DataView2$n and are joined below.
            Dim viewInfo As List(Of Estimate.ViewInfo) = aEstimate.CreateMinutesView(Estimate.ViewType.Normal, columnsString, viewOD, Estimate.KindAndNames.KindAndNames, 60, True, Nothing, Nothing, Estimate.ViewUsage.ForNomenclatures, False, whereField, whereField, False, False, "", False)
            ' A second set of views with a "B" suffix is created only when DatabaseOfEstimate is
            ' set, using the complementary filter and a True flag.
            If aEstimate.DatabaseOfEstimate Then aEstimate.CreateMinutesView(Estimate.ViewType.Normal, columnsString, viewOD & "B", Estimate.KindAndNames.KindAndNames, 60, True, Nothing, Nothing, Estimate.ViewUsage.ForNomenclatures, True, whereFieldOD, whereFieldOD, False, False, "", False)

            ' A Nothing name becomes empty, and apostrophes are doubled so the name stays a valid
            ' SQL string literal. For example, A'B.qdv becomes A''B.qdv.
            Dim estimateFileName = If(estimateName, "").Replace("'", "''")
            'Fill data for "Minutes by OD"
            If viewInfo.Count = 1 Then
                ' Only rows of the estimate's current progress statement are read. Fill appends to
                ' result, so rows from several estimates pile up in one table, and the adapter
                ' adds any column that the first fill did not create.
                cmd.CommandText = "SELECT '" & estimateFileName & "' as EstimateFile, " & qtyColumn & " FROM " & viewOD & " m WHERE ProgressStatementItBelongs = " & aEstimate.ProgressStatement
                da.Fill(result)
                If aEstimate.DatabaseOfEstimate Then
                    cmd.CommandText = "SELECT '" & estimateFileName & "' as EstimateFile, " & qtyColumn & " FROM " & viewOD & "B m WHERE ProgressStatementItBelongs = " & aEstimate.ProgressStatement
                    da.Fill(result)
                End If
            Else
                ' The select list starts with the key columns taken once from the first part. Each
                ' part then adds its remaining columns.
                Dim selectStr As String = view & "$1.KeyForJoin, " & view & "$1.TaskIndex, " & view & "$1.LineNumber"
                Dim joinStr As String = " FROM " & view & "$1"
                For i As Integer = 1 To viewInfo.Count
                    ' The table is dropped first so that a rerun on the same connection does not
                    ' fail on an existing name.
                    cmd.CommandText = "Drop table if exists " & view & "$" & i
                    cmd.ExecuteNonQuery()
                    ' Each part is copied into its own temporary table, filtered to the current
                    ' progress statement, before the join is built.
                    cmd.CommandText = "Create temp table " & view & "$" & i & " as Select * from " & viewOD & "$" & i & " WHERE ProgressStatementItBelongs = " & aEstimate.ProgressStatement
                    cmd.ExecuteNonQuery()
                    Dim str As String = aEstimate.GetAllColumnsFromTable(view & "$" & i, True)
                    ' The join and key columns appear in every part. Removing them from each
                    ' part's list leaves them in the joined view only once, through the first
                    ' part.
                    str = str.Replace(" ProgressStatementItBelongs,", "").Replace(" KeyForJoin,", "").Replace(" TaskIndex,", "").Replace(" LineNumber,", "").Replace(" KeyForJoin1,", "")
                    selectStr &= ", " & str
                    If i > 1 Then
                        ' Parts are chained on KeyForJoin. With three parts the clause reads FROM
                        ' DataView$1 INNER JOIN DataView$2 ON DataView$1.KeyForJoin =
                        ' DataView$2.KeyForJoin INNER JOIN DataView$3 ON DataView$1.KeyForJoin =
                        ' DataView$3.KeyForJoin. INNER JOIN drops keys that are missing from any
                        ' part.
                        joinStr &= " INNER JOIN " & view & "$" & i & " ON " & view & "$1.KeyForJoin = " & view & "$" & i & ".KeyForJoin"
                    End If
                Next

                ' SQLite raises an error when DROP TABLE names an existing view, so the error is
                ' swallowed here and the view is removed by the next statement.
                Try
                    cmd.CommandText = "DROP TABLE IF EXISTS " & view
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                End Try

                cmd.CommandText = "DROP VIEW IF EXISTS " & view
                cmd.ExecuteNonQuery()

                ' The temporary view gives the joined parts a single name, so the final SELECT can
                ' use the same quantity list as the single-part case.
                cmd.CommandText = "CREATE TEMP VIEW " & view & " as Select " & selectStr & " " & joinStr
                cmd.ExecuteNonQuery()

                If aEstimate.DatabaseOfEstimate Then
                    ' The "B" parts are rebuilt the same way, with their own key columns and join
                    ' chain.
                    selectStr = view & "B$1.KeyForJoin, " & view & "B$1.TaskIndex, " & view & "B$1.LineNumber"
                    joinStr = " FROM " & view & "B$1"
                    For i = 1 To viewInfo.Count
                        cmd.CommandText = "Drop table if exists " & view & "B$" & i
                        cmd.ExecuteNonQuery()
                        cmd.CommandText = "Create temp table " & view & "B$" & i & " as Select * from " & viewOD & "B$" & i & " WHERE ProgressStatementItBelongs = " & aEstimate.ProgressStatement
                        cmd.ExecuteNonQuery()
                        Dim str As String = aEstimate.GetAllColumnsFromTable(view & "B$" & i, True)
                        str = str.Replace(" ProgressStatementItBelongs,", "").Replace(" KeyForJoin,", "").Replace(" TaskIndex,", "").Replace(" LineNumber,", "").Replace(" KeyForJoin1,", "")
                        selectStr &= ", " & str
                        If i > 1 Then
                            joinStr &= " INNER JOIN " & view & "B$" & i & " ON " & view & "B$1.KeyForJoin = " & view & "B$" & i & ".KeyForJoin"
                        End If
                    Next

                    cmd.CommandText = "DROP VIEW IF EXISTS " & view & "B"
                    cmd.ExecuteNonQuery()

                    ' Both the temporary tables and this view are rebuilt on every pass, so each
                    ' estimate in the loop gets views from its own data.
                    cmd.CommandText = "CREATE TEMP VIEW " & view & "B as Select " & selectStr & " " & joinStr
                    cmd.ExecuteNonQuery()
                End If

                ' Both selects alias the view as m, matching the single-part queries above.
                cmd.CommandText = "SELECT '" & estimateFileName & "' as EstimateFile, " & qtyColumn & " FROM " & view & " m"
                da.Fill(result)
                If aEstimate.DatabaseOfEstimate Then
                    cmd.CommandText = "SELECT '" & estimateFileName & "' as EstimateFile, " & qtyColumn & " FROM " & view & "B m"
                    da.Fill(result)
                End If
            End If
            ' The WBS, Gantt and global variable tables are filled only when the list holds
            ' exactly one estimate, which includes the single placeholder for a passed estimate.
            If estimates.Count = 1 Then
                If forQDVBrowser AndAlso listOfWBSColumnsToGet IsNot Nothing AndAlso listOfWBSColumnsToGet.Count > 0 Then
                    'Map from properties table the type of column
                    Dim columnDefDict As Dictionary(Of Integer, ColumnsWBS) = New Dictionary(Of Integer, ColumnsWBS)
                    ' Every WBS field of the estimate is described and keyed by its NumericID. Two
                    ' fields with the same NumericID would make Add throw.
                    For Each field In aEstimate.WbsFieldsRepository.GetAllFields
                        Dim wbsField As New ColumnsWBS.ColumnsWbsBuilder
                        Dim numericID As Integer = field.NumericID
                        wbsField.Column = field.Formatting.ColumnPosition
                        wbsField.ColumnID = field.ConstructedID
                        wbsField.ColumnKey = field.NumericID
                        wbsField.HasFormula = field.HasFormula
                        wbsField.Importable = field.IsImportable
                        wbsField.ShownName = field.FieldName
                        ' A non-empty SubHeader is appended to the shown name after a space.
                        If Not String.IsNullOrEmpty(field.SubHeader) Then wbsField.ShownName &= " " & field.SubHeader
                        wbsField.IsASumField = field.IsTotalField
                        wbsField.Visible = aEstimate.WbsFieldsRepository.IsColumnVisible(field)

                        Dim typeOfAlternate As String = aEstimate.WbsFieldsRepository.GetFieldAlternateKind(field)
                        ' An alternate kind not listed here leaves TypeOfColumn at the builder's
                        ' default.
                        Select Case typeOfAlternate
                            Case "User"
                                wbsField.TypeOfColumn = TypeOfBoQColumn.User
                            Case "Field"
                                wbsField.TypeOfColumn = TypeOfBoQColumn.Field
                            Case "Expanded", "ExpandedField"
                                wbsField.TypeOfColumn = TypeOfBoQColumn.ExpandedRef
                            Case "Condensed"
                                wbsField.TypeOfColumn = TypeOfBoQColumn.Condensed
                        End Select
                        columnDefDict.Add(numericID, wbsField.ToColumnsWBS)
                    Next

                    'Using this Map of columns saved in WBS sheet
                    Dim colDefinitionDictWBS As Dictionary(Of String, ColumnDefiner) = aEstimate.GetColumnDefinitionMap(Estimate.View.Minutes, False, "")
                    ' The worksheet at index 1 is searched for column keys. Its column positions,
                    ' and the rows read later, are used as value coordinates.
                    Dim aWb As SpreadsheetGear.IWorkbook = aEstimate.GetWBSWorkbook
                    Dim aWs As SpreadsheetGear.IWorksheet = aWb.Worksheets(1)
                    Dim MapColumns As New Dictionary(Of String, colDefForWBSData)

                    For Each columnDef In columnDefDict
                        Dim aColumnName As String = columnDef.Value.ColumnID.Trim()
                        Dim q As Integer = -1
                        ' The search starts at column index 26 and stops at the first column whose
                        ' row index 1 value equals the field's NumericID. Fields with no matching
                        ' column are skipped.
                        For k = 26 To aWs.UsedRange.ColumnCount - 1
                            If aWs.Cells(1, k).Value = columnDef.Key Then
                                Dim aColumn As Common.ColumnsWBS = columnDef.Value
                                Select Case aColumn.TypeOfColumn
                                    Case TypeOfBoQColumn.Field
                                        ' For Field columns, the texts at row indexes 8 and 9 are
                                        ' appended with a pipe. For example, ID "X" with texts "T"
                                        ' and "C" becomes "X|T|C".
                                        Dim tableName As String = aWs.Cells(8, k).Text.Trim
                                        If tableName <> "" Then
                                            aColumnName &= "|" & tableName
                                        End If
                                        Dim colName As String = aWs.Cells(9, k).Text.Trim
                                        If colName <> "" Then
                                            aColumnName &= "|" & colName
                                        End If
                                End Select
                                q = k
                                Exit For
                            End If
                        Next
                        If q = -1 Then Continue For
                        ' The lookup key is the trimmed, lowercased name, plus "_∑" for sum
                        ' fields. A sum field "WBS_CostTotal" is therefore matched only by
                        ' "wbs_costtotal_∑". The requested list must hold lowercase entries.
                        If listOfWBSColumnsToGet.Contains(aColumnName.Trim().ToLower + If(columnDef.Value.IsASumField, "_∑", "")) Then
                            Dim aNewColDef As New colDefForWBSData
                            ' The stored ID keeps its original case, while the map key is
                            ' lowercased. When two definitions give the same key, the first one is
                            ' kept.
                            aNewColDef.columnID = aColumnName & If(columnDef.Value.IsASumField, "_∑", "")
                            aNewColDef.columnPosition = q
                            Select Case columnDef.Value.TypeOfColumn
                                Case TypeOfBoQColumn.Condensed
                                    ' Condensed columns are typed from a fixed list of IDs. An ID
                                    ' outside these lists keeps the default column type.
                                    Select Case columnDef.Value.ColumnID
                                        Case "WBS_Item", "WBS_Description", "WBS_Unit"
                                            aNewColDef.columnType = wbsColumnType.isText
                                        Case "WBS_Quantity", "WBS_CostPerUnit", "WBS_CostTotal", "WBS_Incidence", "WBS_SellingPriceBeforeCoeffPerUnit", "WBS_SellingPriceBeforeCoeffTotal", "WBS_MarketCoeff1", "WBS_MarketCoeff2", "WBS_MarketCoeff3", "WBS_MarketCoeff4", "WBS_MarketCoeff5", "WBS_ResultingFactor", "WBS_SellingPricePerunit", "WBS_SellingPriceTotal", "WBS_Incidence2", "WBS_CalculatedSellingPricePerUnit", "WBS_CalculatedSellingPriceTotal"
                                            aNewColDef.columnType = wbsColumnType.isNumeric
                                    End Select
                                Case TypeOfBoQColumn.Field
                                    ' Field columns take their type from the minutes column map's
                                    ' FieldFormat code. A missing or Nothing definition falls back
                                    ' to text, and an unlisted code keeps the default.
                                    If colDefinitionDictWBS.ContainsKey(columnDef.Value.ColumnID) Then
                                        Dim fieldDef As ColumnDefiner = colDefinitionDictWBS(columnDef.Value.ColumnID)
                                        If Not IsNothing(fieldDef) Then
                                            Select Case fieldDef.FieldFormat
                                                Case CType(7, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isBoolean
                                                Case CType(4, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isDate
                                                Case CType(2, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isNumeric
                                                Case CType(8, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isText
                                                Case CType(1, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isNumeric
                                                Case CType(6, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isText
                                                Case CType(5, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isText
                                                Case CType(3, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isText
                                                Case CType(9, Qdv.CommonApi.FieldFormat)
                                                    aNewColDef.columnType = wbsColumnType.isText
                                                Case Else
                                            End Select
                                        Else
                                            aNewColDef.columnType = wbsColumnType.isText
                                        End If
                                    Else
                                        aNewColDef.columnType = wbsColumnType.isText
                                    End If
                                Case TypeOfBoQColumn.User
                                    ' The type of a User column is decided by IsNumericInColumn
                                    ' over the workbook for that column key.
                                    If IsNumericInColumn(aWb, columnDef.Key) Then
                                        aNewColDef.columnType = wbsColumnType.isNumeric
                                    Else
                                        aNewColDef.columnType = wbsColumnType.isText
                                    End If
                            End Select
                            If Not MapColumns.ContainsKey(aNewColDef.columnID.Trim.ToLower) Then
                                MapColumns.Add(aNewColDef.columnID.Trim.ToLower, aNewColDef)
                            End If
                        End If
                    Next

                    ' The first column always holds the task index. The rest follow the map's
                    ' enumeration order, and the record builder below must fill values in that
                    ' same order.
                    wbsDt.Columns.Add("TaskIndex".ToLower, GetType(String))
                    For Each aDef In MapColumns
                        If Not wbsDt.Columns.Contains(aDef.Value.columnID) Then
                            Select Case aDef.Value.columnType
                                Case wbsColumnType.isBoolean
                                    wbsDt.Columns.Add(aDef.Value.columnID, GetType(Boolean))
                                Case wbsColumnType.isText
                                    wbsDt.Columns.Add(aDef.Value.columnID, GetType(String))
                                Case wbsColumnType.isNumeric
                                    wbsDt.Columns.Add(aDef.Value.columnID, GetType(Double))
                                Case wbsColumnType.isDate
                                    wbsDt.Columns.Add(aDef.Value.columnID, GetType(Date))
                                Case Else
                            End Select
                        End If
                    Next
                    Dim aWsData As SpreadsheetGear.IWorksheet = aWb.Worksheets(0)
                    ' Values are read through the low-level values interface of the worksheet at
                    ' index 1. Rows are walked on the worksheet at index 0.
                    Dim aValues As SpreadsheetGear.Advanced.Cells.IValues = aWs
                    Dim aRow As Integer = -1
                    Try
                        ' Rows start at index 2. The number in column index 226, minus one, gives
                        ' the row read in the values sheet. For example, 5 gives row 4, and a
                        ' result below 1 skips the row.
                        For i = 2 To aWsData.UsedRange.RowCount - 1
                            Dim lineVisible As Integer = aWsData.Cells(i, 221).Value
                            aRow = aWsData.Cells(i, 226).Value - 1
                            If lineVisible > 0 Then
                                Dim nonVisibleChapter As Integer = aWsData.Cells(i, 228).Value
                            End If
                            If aRow >= 1 Then
                                ' The record is sized to the table's columns, and c advances once
                                ' per mapped column so each value lands in its column's slot.
                                Dim aNewRecord(wbsDt.Columns.Count - 1) As Object
                                Dim c As Integer = 0
                                Dim taskIndex = aWsData.Cells(i, 220).Text.Trim
                                aNewRecord(c) = taskIndex
                                c += 1
                                For Each aDef In MapColumns
                                    Select Case aDef.Value.columnType
                                        Case wbsColumnType.isBoolean
                                            ' An empty cell is read as False, and any nonzero
                                            ' number as True.
                                            If IsNothing(aValues(aRow, aDef.Value.columnPosition)) = False Then
                                                If aValues(aRow, aDef.Value.columnPosition).Number = 0 Then
                                                    aNewRecord(c) = False
                                                Else
                                                    aNewRecord(c) = True
                                                End If
                                            Else
                                                aNewRecord(c) = False
                                            End If
                                        Case wbsColumnType.isText
                                            ' An empty text cell leaves the slot as Nothing, which
                                            ' the row stores as a null value.
                                            If IsNothing(aValues(aRow, aDef.Value.columnPosition)) = False Then
                                                aNewRecord(c) = aValues(aRow, aDef.Value.columnPosition).Text
                                            End If
                                        Case wbsColumnType.isNumeric
                                            ' Empty or non-numeric cells become 0.0, so numeric
                                            ' columns never receive null.
                                            If IsNothing(aValues(aRow, aDef.Value.columnPosition)) = False Then
                                                If IsNumeric(aValues(aRow, aDef.Value.columnPosition).Number) Then
                                                    aNewRecord(c) = aValues(aRow, aDef.Value.columnPosition).Number
                                                Else
                                                    aNewRecord(c) = 0.0
                                                End If
                                            Else
                                                aNewRecord(c) = 0.0
                                            End If
                                        Case wbsColumnType.isDate
                                            ' Dates are stored as OLE Automation numbers. An empty
                                            ' or non-numeric cell falls back to the value 1
                                            ' instead of null.
                                            Dim numericValue As Double = 1
                                            If IsNothing(aValues(aRow, aDef.Value.columnPosition)) = False AndAlso IsNumeric(aValues(aRow, aDef.Value.columnPosition).Number) Then
                                                numericValue = aValues(aRow, aDef.Value.columnPosition).Number
                                            End If
                                            aNewRecord(c) = Date.FromOADate(numericValue)
                                    End Select
                                    c += 1
                                Next
                                wbsDt.Rows.Add(aNewRecord)
                            End If
                        Next
                    Catch ex As Exception
                        ' A failure stops the row loop but keeps rows already added, and the
                        ' message shows the last values row tried.
                        MsgBox("INTERNAL MESSAGE: Error getting WBSs values!" & ex.Message & vbNewLine & aRow.ToString, MsgBoxStyle.Exclamation, "", 0)
                    End Try
                End If
            End If

            'Getting GANTT data
            'First query and test if there are GANTT table
            If estimates.Count = 1 Then
                ' Gantt data is read only when the estimate reports a nonzero Gantt feature. The
                ' lowercased GUID column is always first, and aCont counts the columns so that row
                ' arrays match the table width.
                If forQDVBrowser AndAlso listOfGanttColumnsToGet IsNot Nothing AndAlso listOfGanttColumnsToGet.Count > 0 AndAlso aEstimate.GanttFeature <> 0 Then
                    Dim aCont As Integer = 0

                    'agregar guid como elemento de control y key de la tabla

                    ganttDt.Columns.Add("GUID".ToLower, GetType(String))
                    aCont += 1
                    ' Optional columns are added in a fixed order. The row builders below must
                    ' test the same names in the same order.
                    If listOfGanttColumnsToGet.Contains("GANTT_Description".ToLower) Then
                        ganttDt.Columns.Add("GANTT_Description".ToLower, GetType(String))
                        aCont += 1
                    End If
                    If listOfGanttColumnsToGet.Contains("GANTT_Start_Date".ToLower) Then
                        ganttDt.Columns.Add("GANTT_Start_Date".ToLower, GetType(Date))
                        aCont += 1
                    End If
                    If listOfGanttColumnsToGet.Contains("GANTT_End_Date".ToLower) Then
                        ganttDt.Columns.Add("GANTT_End_Date".ToLower, GetType(Date))
                        aCont += 1
                    End If
                    If listOfGanttColumnsToGet.Contains("GANTT_Duration".ToLower) Then
                        ganttDt.Columns.Add("GANTT_Duration".ToLower, GetType(Double))
                        aCont += 1
                    End If
                    If listOfGanttColumnsToGet.Contains("GANTT_IsGroup".ToLower) Then
                        ganttDt.Columns.Add("GANTT_IsGroup".ToLower, GetType(Boolean))
                        aCont += 1
                    End If

                    Try
                        'read table
                        With aEstimate.Gantt1
                            'read the tasks
                            For Each aTask As KS.Gantt.TaskItem In .Tasks
                                ' The array size equals the number of columns added above. Calling
                                ' ToLower on "gANTT_..." gives the same lowercase names used when
                                ' the columns were added.
                                Dim aRow(aCont - 1) As Object
                                Dim c As Integer = 0
                                aRow(c) = aTask.Key
                                c += 1
                                If listOfGanttColumnsToGet.Contains("gANTT_Description".ToLower) Then
                                    aRow(c) = aTask.Text
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_Start_Date".ToLower) Then
                                    aRow(c) = aTask.StartDate
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_End_Date".ToLower) Then
                                    aRow(c) = aTask.EndDate
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_Duration".ToLower) Then
                                    aRow(c) = aTask.DurationDays
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_IsGroup".ToLower) Then
                                    ' Tasks are marked as non-groups here, and the loop below
                                    ' marks groups as True, so both kinds share one table.
                                    aRow(c) = False
                                    c += 1
                                End If
                                ganttDt.Rows.Add(aRow)
                            Next
                            'read the groups
                            For Each aTask As KS.Gantt.GroupItem In .Groups
                                ' Groups are appended after all tasks, using the same column
                                ' layout.
                                Dim aRow(aCont - 1) As Object
                                Dim c As Integer = 0
                                aRow(c) = aTask.Key
                                c += 1
                                If listOfGanttColumnsToGet.Contains("gANTT_Description".ToLower) Then
                                    aRow(c) = aTask.Text
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_Start_Date".ToLower) Then
                                    aRow(c) = aTask.StartDate
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_End_Date".ToLower) Then
                                    aRow(c) = aTask.EndDate
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_Duration".ToLower) Then
                                    aRow(c) = aTask.DurationDays
                                    c += 1
                                End If
                                If listOfGanttColumnsToGet.Contains("gANTT_IsGroup".ToLower) Then
                                    aRow(c) = True
                                    c += 1
                                End If
                                ganttDt.Rows.Add(aRow)
                            Next
                        End With
                    Catch ex As Exception
                        ' On failure the Gantt table keeps the rows added before the error.
                        MsgBox("INTERNAL MESSAGE: Error getting Gantt values!" & ex.Message, MsgBoxStyle.Exclamation, "", 0)
                    End Try
                End If
            End If

            'Getting Global Variables data
            If estimates.Count = 1 Then
                If forQDVBrowser AndAlso listOfGlobalVarColumnsToGet IsNot Nothing AndAlso listOfGlobalVarColumnsToGet.Count > 0 Then
                    Dim aCont As Integer = 0
                    ' Calling GetGlobalVariables with -1 returns all variables keyed by name. Only
                    ' the requested names that exist there get a column.
                    Dim aGlobalVars As Dictionary(Of String, Estimate.GlobalVarInfo) = aEstimate.GetGlobalVariables(-1)
                    'create the cols
                    For Each aGVar In aGlobalVars
                        If listOfGlobalVarColumnsToGet.Contains(aGVar.Key) Then
                            aCont += 1
                            ' Variables that are neither numeric nor date fall back to a String
                            ' column.
                            Dim colType As System.Type = GetType(String)
                            ' Numeric variables get a Double column.
                            If aGVar.Value.VarType = Estimate.EGlobalVarType.TypeNumeric Then colType = GetType(Double)
                            If aGVar.Value.VarType = Estimate.EGlobalVarType.TypeDate Then colType = GetType(Date)
                            globalVarDt.Columns.Add(aGVar.Key, colType)
                        End If
                    Next

                    Try
                        ' All requested variables go into a single row. Names that the estimate
                        ' lacks are skipped, leaving those cells unset.
                        Dim aRowG As DataRow = globalVarDt.NewRow
                        For Each aColName In listOfGlobalVarColumnsToGet
                            If aGlobalVars.ContainsKey(aColName) Then
                                ' A VarType of 0 stores the value as a string, while numeric and
                                ' date types are converted to match their column types.
                                If aGlobalVars(aColName).VarType = 0 Then aRowG(aColName) = CStr(aGlobalVars(aColName).Value)
                                ' CDbl keeps the fractional part. For example, 2.5 stays 2.5.
                                If aGlobalVars(aColName).VarType = Estimate.EGlobalVarType.TypeNumeric Then aRowG(aColName) = CDbl(aGlobalVars(aColName).Value)
                                If aGlobalVars(aColName).VarType = Estimate.EGlobalVarType.TypeDate Then aRowG(aColName) = CDate(aGlobalVars(aColName).Value)
                            End If
                        Next
                        globalVarDt.Rows.Add(aRowG)
                    Catch ex As Exception
                        MsgBox("INTERNAL MESSAGE: Error getting Global Variables values!" & ex.Message, MsgBoxStyle.Exclamation, "", 0)
                    End Try

                End If
            End If

            ' Only estimates opened by this method are closed, so the caller's estimate stays open
            ' for further use.
            If aEstimate IsNot estimate Then
                aEstimate.CloseEstimate()
            End If
        Next
        ' The result holds the rows of every processed estimate, and each row names its source in
        ' EstimateFile, which is empty for a passed-in estimate.
        Return result
    End Function
#End Region
End Class
End Namespace

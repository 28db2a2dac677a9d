' Synchronises a list table in the estimate's SQLite database with the rows of an overhead
' worksheet whose IV2 cell names the list kind: WBS, list box, material, workforce or timeframe.
' OverheadVerifyListBox builds one parameterised command from the sheet's stored columns and scans
' rows from 11 downward. For each row it validates the KindID, then updates or inserts the
' matching record, and at the end deletes records that no row claimed. Rows it changes, adds or
' deletes are passed to SetDataIsWrongForLists, which sends them to the routine for that sheet
' kind. Recalculation flags are set from the share of changed rows. OverheadVerifySummary
' separately reads the calculation mode and target settings from the summary sheet.
Imports System.Data.SQLite
Imports Qdv
Imports Qdv.CommonApi
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports Dispatcher

Imports LorsaTro.Data

Namespace QDAPI

Partial Public Class Estimate
    Implements IDisposable

    '
    '----------------------------------------------------------------
    'Verifies and rebuild the overhead for ListBox, Material, Workforce and Timeframes
    '----------------------------------------------------------------
    '
    Private Function OverheadVerifyListBox(ByVal worksheet As SpreadsheetGear.IWorksheet,
                                           ByVal Errordata As OverheadErrorData,
                                           ByRef Costchanged As Boolean) As Integer

        ' Only WBS and list-box sheets set these flags; material, workforce and timeframe sheets
        ' leave both False and share the KindID-only handling.
        Dim IsListBox As Boolean = False
        Dim IsWBS As Boolean = False
        Dim ret As Integer = 0
        Dim tablename As String = ""

        ' The KindID column index stays 0 except on WBS sheets, where it is column 245.
        Dim KindIDCol = 0
        ' For list boxes, FullName is the IV4 list name; for material, workforce and timeframe
        ' sheets it has "_KindID" appended. It serves as the owner tag compared against each slave
        ' list's ParentColumnID.
        Dim FullName As String = ""

        ' An unknown sheet type returns 0 before anything is read or written.
        Select Case worksheet.Cells("IV2").Text
            Case "WBS"
                IsWBS = True
                tablename = "LIST_$WBS"
                KindIDCol = 245
            Case "LIST BOX"
                IsListBox = True
                tablename = "LIST_" & worksheet.Cells("IV4").Text
                FullName = worksheet.Cells("IV4").Text
            Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW"
                ' tablename is still empty here, so the result is just "LIST_" plus the IV4 name
                ' plus "_KindID".
                tablename = tablename & "LIST_" & worksheet.Cells("IV4").Text & "_KindID"
                FullName = worksheet.Cells("IV4").Text & "_KindID"
            Case Else
                Return 0
        End Select

        Dim c As IValues = worksheet
        Dim ListColumns As New SortedList(Of Integer, String) 'Name of each column in sorted order w.r.t. column index
        Dim ListColumnsNames As New List(Of String) 'Just list of names
        Dim ListTextColumns As New List(Of Integer) 'Index of Text columns only 
        Dim Expression_Used_in_Cost As Boolean = False
        Dim Expression_Used_in_Selling As Boolean = False
        Dim lastcol As Integer = GetLastColumn(worksheet)

        'create a sorted list of all columns to store in table for each kind
        For col = 2 To lastcol
            ' Row 7 holds the column headers; columns 0 and 1 are skipped because they carry the
            ' KindID (outside WBS) and the FullName.
            Dim colname As String = worksheet.Cells(7, col).Text
            If colname <> "" Then
                Dim sortcol As SortOfColumn = GetColumnKind(worksheet, col)

                Select Case sortcol
                    ' Hard columns are kept only when VarColsMinutes knows them. A column found in
                    ' the cost calculation fields marks the whole list as cost-relevant;
                    ' otherwise, one found in the selling fields marks it selling-relevant.
                    Case SortOfColumn.Hard, SortOfColumn.VariableHard

                        If VarColsMinutes.ContainsKey(colname) Then
                            ListColumns.Add(col, colname)
                            ListColumnsNames.Add(colname)
                            If VarColsMinutes(colname).FieldFormat = CommonApi.FieldFormat.Text Then
                                ListTextColumns.Add(col) 'Make a list of Text columns
                            End If

                            If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(colname) Then
                                Expression_Used_in_Cost = True
                            ElseIf RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(colname) Then
                                Expression_Used_in_Selling = True
                            End If
                        End If

                    ' Slave-list columns are always stored as text and, unlike hard columns, are
                    ' not added to ListColumnsNames. A change in them is therefore later counted
                    ' as a plain "Changed", never as a cost or selling change.
                    Case SortOfColumn.SlaveList
                        If VarColsMinutes.ContainsKey(colname) Then
                            ListColumns.Add(col, colname)
                            ListTextColumns.Add(col) 'Make a list of Text columns
                            ' The first sheet that registers a slave column becomes its owner
                            ' through ParentColumnID. Later validation only runs for the owning
                            ' sheet.
                            If SlaveLists.ContainsKey(colname) = False Then
                                Dim unit As New ParentListInfo
                                unit.ParentColumnID = FullName
                                unit.AllowedChildValues = New Dictionary(Of String, String)
                                SlaveLists.Add(colname, unit)

                                Select Case VarColsMinutes(colname).HardColumnName
                                    ' For material and time kinds, the _FullName, _KindAndName and
                                    ' _NameAndKind variants are registered against the same
                                    ' ParentListInfo object, so they share one set of allowed
                                    ' values.
                                    Case "MaterialKindID", "TimeKindID"
                                        SlaveLists.Add(colname.Replace("_KindID", "_FullName"), unit)
                                        SlaveLists.Add(colname.Replace("_KindID", "_KindAndName"), unit)
                                        SlaveLists.Add(colname.Replace("_KindID", "_NameAndKind"), unit)
                                End Select
                            End If
                        End If
                End Select
            End If
        Next

        ' One command object is reused for every INSERT, UPDATE and DELETE below. Only its
        ' CommandText and parameter values change between executions.
        Using cmd1 As New SQLiteCommand("", EstimateConnection)

        Dim FieldListName As String = If(IsListBox, "KindID, FullName", "KindID")   'fields for insert command
        Dim ValueListName As String = If(IsListBox, "@KindID, @FullName", "@KindID")   'fields for insert command
        ' Non-list-box lists start with an empty SET clause, so the first appended item leaves a
        ' leading comma that is trimmed further down.
        Dim SetClause As String = If(IsListBox, "FullName = @FullName", "")   'fields for update command

        AddParameter2Cmd(cmd1, "@KindID", DbType.String, 0, "")   'Parameter for KindID (current row)
        If IsListBox Then
            AddParameter2Cmd(cmd1, "@FullName", DbType.String, 0, "")   'Parameter for FullName (current row)
        End If

        'Build fields and values list for the cmd command and put the appropriate parameters in it
        Dim firstcol As Boolean = False
        ' firstcol records whether any stored column exists. valuescol records whether tree-level
        ' columns were added.
        Dim valuescol As Boolean = False
        ' ListColumns is keyed by column index, so field names, value placeholders and SET items
        ' are appended in sheet column order.
        For Each index In ListColumns.Keys
            Dim colname As String = ListColumns(index)
            FieldListName &= ", " & colname
            ValueListName &= ", @" & colname
            SetClause &= ", " & colname & "=@" & colname

            'Add parameter
            If ListTextColumns.Contains(index) Then
                AddParameter2Cmd(cmd1, "@" & colname, DbType.String, 4, "")
            Else
                AddParameter2Cmd(cmd1, "@" & colname, DbType.Double, 0, 0)
            End If

            firstcol = True
        Next

        '****** For ListBox only *******
        If IsListBox Then
            If VarColsMinutes.ContainsKey(worksheet.Cells("IV4").Text) = True Then
                ' Tree-structured list boxes store, for every level from 1 to MaxViews-2, the
                ' KindID and description of the enclosing header row. For example, MaxViews = 5
                ' adds three level columns and three description columns.
                If VarColsMinutes(worksheet.Cells("IV4").Text).TreeStructure = 1 Then

                    For i = 1 To MaxViews - 2
                        FieldListName &= ", '" & worksheet.Cells("IV4").Text & "_" & i & "'"
                        ValueListName &= ", @" & worksheet.Cells("IV4").Text & "$_" & i
                        SetClause &= ", '" & worksheet.Cells("IV4").Text & "_" & i & "' =@" & worksheet.Cells("IV4").Text & "$_" & i
                        AddParameter2Cmd(cmd1, "@" & worksheet.Cells("IV4").Text & "$_" & i, DbType.String, 4, "")
                    Next

                    'Put The First Columns Of the Second Axis
                    For i = 1 To MaxViews - 2
                        FieldListName &= ", '" & worksheet.Cells("IV4").Text & "_DESC_" & i & "'"
                        ValueListName &= ", @" & worksheet.Cells("IV4").Text & "$Desc_" & i
                        SetClause &= ", '" & worksheet.Cells("IV4").Text & "_DESC_" & i & "' =@" & worksheet.Cells("IV4").Text & "$Desc_" & i
                        AddParameter2Cmd(cmd1, "@" & worksheet.Cells("IV4").Text & "$Desc_" & i, DbType.String, 4, "")
                    Next
                    valuescol = True
                End If
            End If
        End If

        ' Example: a KindID-only list with one column Price builds ", Price=@Price", which becomes
        ' "Price=@Price".
        SetClause = SetClause.TrimStart(","c)

        ' A non-list-box sheet with no stored columns has nothing beyond KindID to synchronise, so
        ' it returns 0 without touching the table.
        If firstcol = False AndAlso IsListBox = False Then Return 0 'Stores only KindID

        Initialize(False)

        'Fetch existing table from database for this tablename
        Dim tableVals As New DataTable
        ' Every existing record is loaded with Status "Deleted". Any record that no sheet row
        ' matches keeps that status and is removed from the database after the scan.
        Using daTable As New SQLiteDataAdapter("SELECT *, 'Deleted' as Status FROM " & tablename, EstimateConnection)
            daTable.Fill(tableVals)
        End Using
        ' KindID is made the primary key so that Rows.Find can look up each sheet row's record
        ' directly.
        Dim pks(0) As DataColumn    'Build primary key (1 column) for table
        pks(0) = tableVals.Columns("KindID")
        tableVals.PrimaryKey = pks

        ' Holds each KindID accepted so far. A repeat is reported as a double entry, or skipped
        ' when no error data is supplied.
        Dim KindsList As New SortedList(Of String, String)  'List of recreated KindIDs to detect doubles
        Dim linesToScan As Integer = GetNbOfRows(worksheet)
        ' NbOfChangedRows counts selling-only changes; NbOfCostChangedRows counts cost changes. A
        ' row moves from the first count to the second when it is promoted from selling to cost.
        Dim NbOfChangedRows As Integer = 0
        Dim NbOfCostChangedRows As Integer = 0
        ' Raised only when the record with an empty KindID is inserted or updated; a blank KindID
        ' is accepted only on row 11.
        Dim DeletionEncountered As Boolean = False

        ' Per-level KindID and description of the current tree path, indexed by outline level.
        Dim Levelbaselevel(MaxViews - 1) As String
        Dim Leveldesc(MaxViews - 1) As String

        '****** Recreates from top to bottom *********
        For rowIndex As Integer = 11 To 11 + linesToScan - 1

            'check if current row is a header
            If IsWBS = False AndAlso RowIsAHeaderRow(worksheet, rowIndex) = True Then
                'Compute BaseLevel and level Desc of the header level if the table is a ListBox and have a TreeStructure
                If valuescol = True Then
                    ' Header rows are not stored as records. On tree lists they only set the level
                    ' path that the rows below them inherit.
                    Dim level As Integer = worksheet.Cells(rowIndex, 0).EntireRow.OutlineLevel
                    Levelbaselevel(level) = GetTextFromCell2(worksheet, rowIndex, KindIDCol, "").ToUpper.Trim
                    ' Row 11 never contributes a description; its text is forced to empty for both
                    ' the level path and the FullName.
                    Leveldesc(level) = If(rowIndex = 11, "", GetTextFromCell2(worksheet, rowIndex, 1, "").Trim)
                    'Insert value in the command
                    cmd1.Parameters("@" & worksheet.Cells("IV4").Text & "$_" & level).Value = Levelbaselevel(level)
                    cmd1.Parameters("@" & worksheet.Cells("IV4").Text & "$Desc_" & level).Value = Leveldesc(level)
                End If
                Continue For
            End If

            'Compute BaseLevel and level Desc of the current level if the table is a ListBox and have a TreeStructure
            If valuescol = True Then
                ' A detail row also sets its own outline level in the path.
                Dim level As Integer = worksheet.Cells(rowIndex, 0).EntireRow.OutlineLevel
                Levelbaselevel(level) = GetTextFromCell2(worksheet, rowIndex, KindIDCol, "").ToUpper.Trim
                Leveldesc(level) = If(rowIndex = 11, "", GetTextFromCell2(worksheet, rowIndex, 1, "").Trim)
                'Insert value in the command
                cmd1.Parameters("@" & worksheet.Cells("IV4").Text & "$_" & level).Value = Levelbaselevel(level)
                cmd1.Parameters("@" & worksheet.Cells("IV4").Text & "$Desc_" & level).Value = Leveldesc(level)

                ' Levels deeper than the current row are cleared, so a row never inherits the path
                ' of an earlier, deeper branch.
                For level2 = level + 1 To MaxViews - 2
                    Levelbaselevel(level2) = ""
                    Leveldesc(level2) = ""
                    'Insert value in the command
                    cmd1.Parameters("@" & worksheet.Cells("IV4").Text & "$_" & level2).Value = ""
                    cmd1.Parameters("@" & worksheet.Cells("IV4").Text & "$Desc_" & level2).Value = ""
                Next
            End If

            ' KindIDs are compared in upper case with blanks trimmed; the cell itself is corrected
            ' further down when it differs.
            Dim KIdText As String = GetTextFromCell2(worksheet, rowIndex, KindIDCol, "").ToUpper.Trim
            Dim FnText As String = If(rowIndex = 11, "", GetTextFromCell2(worksheet, rowIndex, 1, "").Trim)

            cmd1.Parameters("@KindID").Value = KIdText
            If IsListBox Then cmd1.Parameters("@FullName").Value = FnText

            ' Blank KindIDs are skipped, except on row 11, which can create or update a record
            ' with an empty key.
            If KIdText = "" And rowIndex > 11 Then Continue For

            If IsWBS = False Then
                'Verify KindID for lists other than WBS
                Select Case IsAlphaNumeric(KIdText, False, True, False)
                    ' IsAlphaNumeric results 0 and 2 are accepted and only 1 is an error. Without
                    ' Errordata the row is skipped but OverheadHasErrors still records the
                    ' failure.
                    Case 0, 2
                    Case 1
                        OverheadHasErrors = True
                        If Errordata Is Nothing Then Continue For
                        With Errordata
                            .sheet = worksheet.Name
                            .row = rowIndex
                            .col = KindIDCol
                            .ErrNumber = OverheadErrorNumber.NotAlphaNumeric
                        End With
                        ' A return value of 2 means validation stopped at the first error, and the
                        ' location is left in Errordata. Records already written for earlier rows
                        ' stay in the table.
                        Return 2  'Exits Immediately
                End Select
            End If

            'check if KindID not already existing in the recreated table 
            If KindsList.ContainsKey(KIdText) Then
                OverheadHasErrors = True
                If Errordata Is Nothing Then Continue For
                With Errordata
                    .sheet = worksheet.Name
                    .row = rowIndex
                    .col = KindIDCol
                    .ErrNumber = OverheadErrorNumber.DoubleEntry
                End With

                ' A typed duplicate is rewritten in its normalised form before the error is
                ' returned.
                If worksheet.Cells(rowIndex, KindIDCol).HasFormula = False Then
                    c.SetText(rowIndex, KindIDCol, KIdText)
                End If
                Return 2  'Exits Immediately

            End If

            'Check if Capitals are OK
            If KIdText <> GetTextFromCell2(worksheet, rowIndex, KindIDCol, "") Then
                ' A formula cell cannot be corrected, so it is reported as an error. A typed value
                ' is silently rewritten in upper case without blanks.
                If worksheet.Cells(rowIndex, KindIDCol).HasFormula Then

                    OverheadHasErrors = True
                    If Errordata Is Nothing Then Continue For
                    With Errordata
                        .sheet = worksheet.Name
                        .row = rowIndex
                        .col = KindIDCol
                        ' If the raw text trimmed still differs, the cause is lower-case letters;
                        ' otherwise only leading or trailing blanks were present.
                        If KIdText <> GetTextFromCell2(worksheet, rowIndex, KindIDCol, "").Trim Then
                            .ErrNumber = OverheadErrorNumber.NotCapitals
                        Else
                            .ErrNumber = OverheadErrorNumber.StartsOrEndsWithBlank
                        End If
                    End With
                    Return 2  'Exits Immediately

                Else
                    c.SetText(rowIndex, KindIDCol, KIdText)
                End If
            End If

            'Find KindID in the existing table
            Dim rowid As DataRow = tableVals.Rows.Find(KIdText)

            ' Every matched record leaves the "Deleted" state here, so it survives the deletion
            ' pass.
            If Not (rowid Is Nothing) Then
                'If an existing KindID, check in the table if values of the existing columns have not changed
                rowid.Item("Status") = "Normal"
                If IsListBox Then
                    ' A list box record is "Changed" if its FullName differs or, on tree lists, if
                    ' any stored level KindID or description differs from the current path.
                    If FnText <> rowid.Item("FullName") Then
                        rowid.Item("Status") = "Changed"
                    ElseIf valuescol = True Then
                        For Ij = 1 To MaxViews - 2
                            If Levelbaselevel(Ij) <> rowid.Item(worksheet.Cells("IV4").Text & "_" & Ij) Then
                                rowid.Item("Status") = "Changed"
                                Exit For
                            End If
                            If Leveldesc(Ij) <> rowid.Item(worksheet.Cells("IV4").Text & "_DESC_" & Ij) Then
                                rowid.Item("Status") = "Changed"
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Each column value is loaded into its parameter whether or not it changed, so an
                ' UPDATE writes the full row.
                For Each index In ListColumns.Keys

                    Dim colname As String = ListColumns(index)
                    Dim NewValue As Object = Nothing

                    If ListTextColumns.Contains(index) Then
                        'Text column
                        NewValue = GetTextFromCell(c, rowIndex, index, "")
                        cmd1.Parameters("@" & colname).Value = NewValue
                    Else
                        'Number column
                        NewValue = GetNumberFromCell(c, rowIndex, index, 0.0)
                        cmd1.Parameters("@" & colname).Value = NewValue
                    End If

                    ' Status is escalated by priority: ChangedCost over ChangedSelling over
                    ' Changed. Example: a selling field change sets ChangedSelling and adds 1 to
                    ' NbOfChangedRows; a later cost field change on the same row moves that 1 to
                    ' NbOfCostChangedRows.
                    If NewValue <> rowid.Item(colname) Then
                        If ListColumnsNames.Contains(colname) Then
                            If RowQueriesForCosts.FieldsNeedCalcul.ContainsKey(colname) Then
                                Select Case rowid.Item("Status").ToString
                                    Case "ChangedCost"
                                    Case "ChangedSelling"
                                        rowid.Item("Status") = "ChangedCost"
                                        NbOfChangedRows -= 1
                                        NbOfCostChangedRows += 1
                                    Case Else
                                        rowid.Item("Status") = "ChangedCost"
                                        NbOfCostChangedRows += 1
                                End Select
                            ElseIf RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey(colname) Then
                                Select Case rowid.Item("Status").ToString
                                    Case "ChangedCost"
                                    Case "ChangedSelling"
                                    Case Else
                                        rowid.Item("Status") = "ChangedSelling"
                                        NbOfChangedRows += 1
                                End Select
                            Else
                                ' A plain change never downgrades an existing cost or selling
                                ' status.
                                If Not rowid.Item("Status").startswith("Changed") Then rowid.Item("Status") = "Changed"
                            End If
                        Else
                            ' Columns outside ListColumnsNames, which are the slave-list columns,
                            ' only ever mark the record as "Changed".
                            If Not rowid.Item("Status").startswith("Changed") Then rowid.Item("Status") = "Changed"
                        End If
                    End If

                    'Check slave lists values
                    If SlaveLists.ContainsKey(colname) AndAlso SlaveLists(colname).ParentColumnID = FullName AndAlso
                      SlaveLists(colname).AllowedChildValues.ContainsKey(KIdText) = False Then
                        'Check if current value is OK for the slave list
                        Dim truevalue As String = ""
                        ' Each KindID is validated once per slave column. The accepted value is
                        ' remembered in AllowedChildValues, and a typed cell is rewritten to that
                        ' accepted form when CheckSlaveValues returns a different spelling.
                        If CheckSlaveValues(NewValue.ToString, colname, truevalue) Then
                            SlaveLists(colname).AllowedChildValues.Add(KIdText, truevalue.ToString)
                            'Reset the correct value
                            If truevalue <> NewValue.ToString AndAlso worksheet.Cells(rowIndex, index).HasFormula = False Then c.SetText(rowIndex, index, truevalue)
                        Else
                            OverheadHasErrors = True
                            'Raise an error
                            If Errordata Is Nothing Then Continue For
                            With Errordata
                                .sheet = worksheet.Name
                                .row = rowIndex
                                .col = index
                                .ErrNumber = OverheadErrorNumber.InvalidSlaveListValues
                            End With
                            'Reset the faulty KindID
                            If worksheet.Cells(rowIndex, KindIDCol).HasFormula = False Then
                                c.SetText(rowIndex, KindIDCol, KIdText)
                            End If
                            Return 2  'Exits Immediately
                        End If
                    End If
                Next

                'Update record in table if status modified
                If rowid.Item("Status").ToString.StartsWith("Changed") Then
                    ' The UPDATE runs only when some compared value differed, so unchanged rows
                    ' cost no database write.
                    cmd1.CommandText = "UPDATE " & tablename & " SET " & SetClause & " WHERE KindID = @KindID"
                    cmd1.ExecuteNonQuery()
                    If KIdText = "" Then
                        DeletionEncountered = True
                    End If
                End If

            Else
                'Build an INSERT command
                '------------------------------

                cmd1.CommandText = "INSERT INTO " & tablename & " (" & FieldListName & ") Values(" & ValueListName & ")"
                ' A new KindID is inserted with all its columns. An invalid slave value without
                ' Errordata sets SkipSlaveRow, which drops the whole row: nothing is inserted and
                ' the KindID is not recorded.
                Dim SkipSlaveRow As Boolean = False

                For Each index In ListColumns.Keys
                    Dim colname As String = ListColumns(index)
                    If ListTextColumns.Contains(index) Then
                        'Text column
                        Dim Value As String = GetTextFromCell(c, rowIndex, index, "")
                        cmd1.Parameters("@" & colname).Value = Value

                        'Check slave lists values
                        If SlaveLists.ContainsKey(colname) AndAlso SlaveLists(colname).ParentColumnID = FullName AndAlso
                          SlaveLists(colname).AllowedChildValues.ContainsKey(KIdText) = False Then
                            'Check if current value is OK for the slave list
                            Dim truevalue As String = ""
                            If CheckSlaveValues(Value, colname, truevalue) Then
                                SlaveLists(colname).AllowedChildValues.Add(KIdText, truevalue)
                                'Reset the correct value
                                If truevalue <> Value AndAlso worksheet.Cells(rowIndex, index).HasFormula = False Then c.SetText(rowIndex, index, truevalue)
                            Else
                                OverheadHasErrors = True
                                'Raise an error
                                If Errordata Is Nothing Then
                                    SkipSlaveRow = True
                                    Exit For
                                End If
                                With Errordata
                                    .sheet = worksheet.Name
                                    .row = rowIndex
                                    .col = index
                                    .ErrNumber = OverheadErrorNumber.InvalidSlaveListValues
                                End With
                                'Reset the faulty KindID
                                If worksheet.Cells(rowIndex, KindIDCol).HasFormula = False Then
                                    c.SetText(rowIndex, KindIDCol, KIdText)
                                End If

                                Return 2  'Exits Immediately
                            End If
                        End If
                    Else
                        'Number column
                        Dim Value As Double = GetNumberFromCell(c, rowIndex, index, 0.0)
                        cmd1.Parameters("@" & colname).Value = Value
                    End If
                Next
                If SkipSlaveRow Then Continue For
                ' The parameters for FullName and the tree levels were already set earlier for
                ' this row, so the INSERT stores them too.
                cmd1.ExecuteNonQuery()

                'Add a record in the table table
                rowid = tableVals.NewRow
                rowid.Item("KindID") = KIdText
                If IsListBox Then rowid.Item("FullName") = FnText
                ' An added record is counted according to whether the list feeds cost or selling
                ' calculations, so additions weigh in the recalculation thresholds below.
                rowid.Item("Status") = "Added"
                If Expression_Used_in_Cost Then
                    NbOfCostChangedRows += 1
                ElseIf Expression_Used_in_Selling Then
                    NbOfChangedRows += 1
                End If
                tableVals.Rows.Add(rowid)

                ' Reached only through row 11, the only row allowed an empty KindID.
                If KIdText = "" Then DeletionEncountered = True
            End If

            'Add KindID in the list of KindIDS
            KindsList.Add(KIdText, Nothing)
        Next
        'Set the recalculation flags when too many rows changed
        If NbOfCostChangedRows / linesToScan > 0.2 OrElse (NbOfCostChangedRows > 0 And DeletionEncountered) Then
            ' A full cost and selling recalculation is required when more than 20 percent of the
            ' scanned rows had cost changes, or when any cost change coincides with the blank-key
            ' record. For example, 11 cost-changed rows out of 50 gives 0.22. Selling-only changes
            ' use the same rule below and trigger only the selling recalculation.
            MustRecalcDetailRows = True
            MustRecalcDetailRowsSelling = True
            SetBoQIsWrongFlags(True, "")
            mustrecord = True
        ElseIf NbOfChangedRows / linesToScan > 0.2 OrElse (NbOfChangedRows > 0 And DeletionEncountered) Then
            MustRecalcDetailRowsSelling = True
            SetBoQIsWrongFlags(True, "")
            mustrecord = True
        End If

        'Report erased, added or Changed rows in the table Rhis sub call the call to the fill of all the dependant cells
        For Each row As DataRow In tableVals.Rows
            ' Every inserted, changed or deleted KindID is passed on with flags for cost and
            ' selling impact, and any of them makes the function return 1. Costchanged is only
            ' ever set to True here, so the caller's incoming value is kept when nothing affects
            ' cost.
            Select Case row.Item("Status")
                Case "Normal"
                Case "ChangedCost"
                    SetDataIsWrongForLists(worksheet, worksheet.Cells("IV4").Text, row.Item("KindID"), True, True, ListColumnsNames)
                    ret = 1
                    Costchanged = True
                Case "ChangedSelling"
                    SetDataIsWrongForLists(worksheet, worksheet.Cells("IV4").Text, row.Item("KindID"), False, True, ListColumnsNames)
                    ret = 1
                Case "Changed"
                    SetDataIsWrongForLists(worksheet, worksheet.Cells("IV4").Text, row.Item("KindID"), False, False, ListColumnsNames)
                    ret = 1
                    Costchanged = True
                ' Added and deleted records have no per-field comparison, so their impact follows
                ' the list-wide flags gathered from the column headers.
                Case "Deleted", "Added"
                    If Expression_Used_in_Cost Then
                        SetDataIsWrongForLists(worksheet, worksheet.Cells("IV4").Text, row.Item("KindID"), True, True, ListColumnsNames)
                        Costchanged = True
                    ElseIf Expression_Used_in_Selling Then
                        SetDataIsWrongForLists(worksheet, worksheet.Cells("IV4").Text, row.Item("KindID"), False, True, ListColumnsNames)
                    Else
                        SetDataIsWrongForLists(worksheet, worksheet.Cells("IV4").Text, row.Item("KindID"), False, False, ListColumnsNames)
                        Costchanged = True
                    End If
                    ret = 1
            End Select

            'Erase immediately the record in the table
            If row.Item("Status") = "Deleted" Then
                ' The @KindID parameter is reused for the DELETE, which is safe because the row
                ' scan that last set it has finished.
                cmd1.CommandText = "DELETE FROM " & tablename & " WHERE KindID = @KindID"
                cmd1.Parameters("@KindID").Value = row.Item("KindID")
                cmd1.ExecuteNonQuery()
            End If

        Next
        ' A single change notification is raised after all writes and deletions, not one per
        ' record.
        If ret = 1 Then
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        End If

        End Using

        ' 0 means nothing changed or the sheet is not a list; 1 means records were written or
        ' removed; 2 comes only from the early error exits above.
        Return ret

    End Function

    ''' <summary>
    ''' Sets data is wrong for specific lists
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <param name="ColumnID"></param>
    ''' <param name="KindID"></param>
    ''' <param name="SetWrong"></param>
    ''' <param name="SetSellingWrong"></param>
    Private Sub SetDataIsWrongForLists(ByVal worksheet As SpreadsheetGear.IWorksheet,
                                       ByVal ColumnID As String,
                                       ByVal KindID As String,
                                       ByVal SetWrong As Boolean,
                                       ByVal SetSellingWrong As Boolean,
                                       ByVal ChangedFields As List(Of String))

        ' The sheet type in IV2 selects the routine. Material and workforce also pass the name of
        ' their KindID field, and any other sheet type does nothing.
        Select Case worksheet.Cells("IV2").Text

            Case "LIST BOX"
                SetDataIsWrongOnListBox(ColumnID, KindID, SetWrong, SetSellingWrong, ChangedFields)

            Case "MATERIAL"
                SetDataIsWrongOnMaterial(ColumnID, "MaterialKindID", KindID, SetWrong, SetSellingWrong, ChangedFields)

            Case "WORKFORCE"
                SetDataIsWrongOnWorkforce(ColumnID, "TimeKindID", KindID, SetWrong, SetSellingWrong, ChangedFields)

            Case "TIMEFRAMEM", "TIMEFRAMEW"
                SetDataIsWrongOnPlanner(ColumnID, KindID, SetWrong, SetSellingWrong, ChangedFields)

            Case "WBS"
                SetDataIsWrongOnWBS(KindID, SetWrong, SetSellingWrong, ChangedFields)

            Case Else
                Return

        End Select

    End Sub

    ''' <summary>
    ''' Reads the calculation mode and the target handling from the overhead summary sheet
    ''' </summary>
    ''' <param name="worksheet">Worksheet to read or Nothing to search all worksheets</param>
    ''' <returns>0 = Ok</returns>
    Public Function OverheadVerifySummary(Optional ByVal worksheet As SpreadsheetGear.IWorksheet = Nothing) As Integer

        ' Target handling is reset on every call, so it stays off unless the summary sheet
        ' explicitly enables it.
        TargetHandling = False
        TargetValue = 0

        If worksheet Is Nothing Then
            'Find the summary worksheet
            For Each sheet As SpreadsheetGear.IWorksheet In OverheadWorkbook.Worksheets
                ' The loop does not stop at the first match, so if several sheets are tagged
                ' SUMMARY the last one wins. If none is found, CalculationMode keeps its previous
                ' value.
                If sheet.Cells("IV2").Text = "SUMMARY" Then worksheet = sheet
            Next
        End If
        If worksheet IsNot Nothing Then
            CalculationMode = worksheet.Cells("O3").Value
            ' A value of 2 in Q3 switches target handling on and takes the target amount from F21.
            If worksheet.Cells("Q3").Value = 2 Then
                TargetHandling = True
                TargetValue = worksheet.Cells("F21").Value
            End If
        End If
        ' The result is always 0; the function only loads settings and never reports a validation
        ' error.
        Return 0

    End Function


End Class

End Namespace

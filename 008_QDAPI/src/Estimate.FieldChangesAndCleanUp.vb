' Renames and adds Minutes fields in an estimate's SQLite database, and prunes stored data that no
' column definition still backs. FieldsChange rewrites column ids across the data, definition,
' formatting, profile and formula tables. FieldsAdd first runs CleanUp, then writes the new
' definitions per view and per user. Both reload VarColsMinutes, clear IsInitializedCalc, set
' mustrecord and raise a MinutesFieldsSchema change event. CleanUp builds keep-lists from
' VarColsMinutes, deletes rows outside them, then repairs BoQ-to-Minutes links. A column with
' TreeStructure = 1 brings eight level columns (_1.._8) and eight description columns
' (_DESC_1.._DESC_8) along in both the rename and the add.
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "DefiningColumns"
    ''' <summary>
    ''' Keys of columns are old ColumnIDs and values are the new ones. Example: {"COST" -&gt;
    ''' "PRICE"} on a tree-structure column also renames COST_1..COST_8 to PRICE_1..PRICE_8 and
    ''' COST_DESC_1..COST_DESC_8 to PRICE_DESC_1..PRICE_DESC_8.
    ''' </summary>
    Sub FieldsChange(columns As Dictionary(Of String, String))
        ' A copy is grown here because adding to columns while enumerating its Keys would throw
        ' InvalidOperationException.
        Dim AllColumns As Dictionary(Of String, String) = New Dictionary(Of String, String)(columns)
        For Each col As String In columns.Keys
            ' Only columns already in VarColsMinutes with TreeStructure = 1 are expanded. Add
            ' throws ArgumentException if the caller also passed a derived id such as COST_1
            ' explicitly.
            If VarColsMinutes.ContainsKey(col) AndAlso VarColsMinutes(col).TreeStructure = 1 Then
                For i As Integer = 1 To 8
                    AllColumns.Add(col & "_" & i, columns(col) & "_" & i)
                    AllColumns.Add(col & "_DESC_" & i, columns(col) & "_DESC_" & i)
                Next
            End If
        Next
        ' One command is reused for every statement. Parameters are cleared at the top of each
        ' pass because @OldRef and @NewRef are added partway through, and AddWithValue would
        ' otherwise pile up duplicates.
        Dim myCmd As New SQLite.SQLiteCommand("", EstimateConnection)
        Dim ColString As String = ""
        ' Pairs are applied one at a time. If one pair's new id equals another pair's old id and
        ' that pair runs later, the rows just renamed are renamed again.
        For Each col As String In AllColumns.Keys
            myCmd.Parameters.Clear()
            myCmd.Parameters.AddWithValue("@OldId", col)
            myCmd.Parameters.AddWithValue("@NewId", AllColumns(col))
            myCmd.CommandText = "Update DataMinutesExtended set ColumnID = @NewId Where ColumnID = @OldId"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update DataBoQFreeCols set ColumnID = @NewId Where ColumnID = @OldId"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update MincolsFormatting set ColumnID = @NewId Where ColumnID = @OldId"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update MincolsDefinition set ColumnID = @NewId Where ColumnID = @OldId"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update MincolsDefinition set ProgressField = @NewId Where ProgressField = @OldId"
            myCmd.ExecuteNonQuery()
            ' HardColumnName is rewritten only on definitions with FromWhichTable = 7.
            ' UserProfileCols is touched only for tabs M, N, C and P.
            myCmd.CommandText = "Update MincolsDefinition set HardColumnName = @NewId Where FromWhichTable = 7 AND HardColumnName = @OldId"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update UserProfileCols set ColumnID1 = @NewId Where ColumnID1 = @OldId AND TabID IN('M', 'N', 'C', 'P')"
            myCmd.ExecuteNonQuery()
            ' Formulas refer to columns as [ID], and the brackets bound the match. "[COST]" ->
            ' "[PRICE]" does not touch "[COST_1]", because "]" must follow the id. The REPLACE
            ' statements below have no WHERE clause, so every row's text is scanned.
            Dim OldColumnRefId As String = "[" & col & "]"
            Dim NewColumnRefId As String = "[" & AllColumns(col) & "]"
            myCmd.Parameters.AddWithValue("@OldRef", OldColumnRefId)
            myCmd.Parameters.AddWithValue("@NewRef", NewColumnRefId)
            myCmd.CommandText = "Update MincolsDefinition set ColumnXLFormula = REPLACE(ColumnXLFormula, @OldRef, @NewRef)"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update MincolsDefinition set FormulaOnGroups = REPLACE(FormulaOnGroups, @OldRef, @NewRef)"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update MincolsDefinition set ConditionalFormat = REPLACE(ConditionalFormat, @OldRef, @NewRef)"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update MincolsDefinition set ReplacementColumnId = @NewId Where ReplacementColumnId = @OldId"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Update Minutes set NewFreeTextField = REPLACE(NewFreeTextField, @OldRef, @NewRef)"
            myCmd.ExecuteNonQuery()
            ' The estimate's reference field follows its column through the rename.
            If ReferenceField = col Then
                ReferenceField = AllColumns(col)
            End If
            ' ColString collects both the old and the new id of every pair, quoted with inner
            ' quotes doubled, e.g. 'COST', 'PRICE', 'COST_1', 'PRICE_1'. It is spliced into an IN
            ' list because the count varies.
            If ColString = "" Then
                ColString = "'" & Replace(col, "'", "''") & "'"
            Else
                ColString = ColString & ", '" & Replace(col, "'", "''") & "'"
            End If
            ColString = ColString & ", '" & Replace(AllColumns(col), "'", "''") & "'"
        Next
        myCmd.Parameters.Clear()
        ' Flags for recalculation every Minutes row whose VarsUsage entries of type 1 mention any
        ' old or new id.
        myCmd.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID IN (Select m.RowID from Minutes m Inner Join VarsUsage v ON m.RowID = v.IDInMinutes Where v.type = 1 AND v.ColumnID IN (" & ColString & "))"
        myCmd.ExecuteNonQuery()
        myCmd.Dispose()
        ' The map is reloaded only after all renames so it holds the new ids. IsInitializedCalc =
        ' False makes the calculation state rebuild, and mustrecord marks the estimate for saving.
        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")
        IsInitializedCalc = False
        mustrecord = True
        ' Overhead and WBS mnemonics receive the full map, including the derived tree-structure
        ' ids. The change event is raised last, so listeners see the finished schema.
        ChangeMnemonicsInOverhead(AllColumns)
        ChangeMinutesFieldsMnemonicsInWBS(AllColumns)
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

    ''' <summary>
    ''' Builds the sixteen companion definitions for a tree-structure base column and adds them to
    ''' FieldsDictionary. One ExtraColDef variable is reused throughout: properties set before the
    ''' first loop carry into both loops, and the second loop changes only HAlign, Comment, ColumnId
    ''' and ShownFieldName. Add throws if any derived id already exists in the dictionary.
    ''' </summary>
    Private Sub AddExtraTreeStructureFields(FieldsDictionary As Dictionary(Of String, ColumnDefiner), BaseColdef As ColumnDefiner)
        Dim ExtraColDef As New ColumnDefiner
        ExtraColDef.InitAll(MyAPI)
        Dim basecolxx As String = BaseColdef.ColumnId
        Dim realfieldnamexx As String = BaseColdef.ShownFieldName

        ' Derived columns are marked TreeStructure 2 and stored as ListBox columns. HardColumnName
        ' points back to the base id, and format, parent, sharing and usage settings are copied
        ' from the base.
        ExtraColDef.TreeStructure = 2
        ExtraColDef.DontTakeWhileSortingNoms = 1
        ExtraColDef.FromWhichTable = FromWhichTableEnum.ListBox
        ExtraColDef.HardColumnName = basecolxx
        ExtraColDef.FieldFormat = BaseColdef.FieldFormat
        ExtraColDef.NumberFormat = BaseColdef.NumberFormat
        ExtraColDef.ParentName = BaseColdef.ParentName
        ExtraColDef.SharedField = BaseColdef.SharedField
        ExtraColDef.UseWhat = BaseColdef.UseWhat
        ExtraColDef.AllowedDef = BaseColdef.AllowedDef
        ExtraColDef.Estimate = BaseColdef.Estimate
        ExtraColDef.HAlign = ColumnHalign.Left
        For j As Integer = 1 To 8
            ExtraColDef.ColumnId = basecolxx & "_" & j
            ' The level number is put before each "{" and appended at the end. "Cost{x}" with j =
            ' 1 gives "Cost#1{x}#1", and "Cost" gives "Cost#1". "{x}" gives "#1{x}#1", whose
            ' leading "#1" is then cut, leaving "{x}#1".
            ExtraColDef.ShownFieldName = realfieldnamexx.Replace("{", "#" & j & "{") & "#" & j
            If ExtraColDef.ShownFieldName.StartsWith("#" & j) Then
                ' Substring(2) drops the marker and one digit, which fits because j never exceeds
                ' 8.
                ExtraColDef.ShownFieldName = ExtraColDef.ShownFieldName.Substring(2)
            End If
            FieldsDictionary.Add(ExtraColDef.ColumnId, ExtraColDef)
        Next j
        ExtraColDef.HAlign = ColumnHalign.Center
        ExtraColDef.Comment = "Description"
        For j As Integer = 1 To 8
            ExtraColDef.ColumnId = basecolxx & "_DESC_" & j
            ' Same naming as above with "$" in place of "#". "Cost{x}" with j = 2 gives
            ' "Cost$2{x}$2".
            ExtraColDef.ShownFieldName = realfieldnamexx.Replace("{", "$" & j & "{") & "$" & j
            If ExtraColDef.ShownFieldName.StartsWith("$" & j) Then
                ExtraColDef.ShownFieldName = ExtraColDef.ShownFieldName.Substring(2)
            End If
            FieldsDictionary.Add(ExtraColDef.ColumnId, ExtraColDef)
        Next j

    End Sub

    ''' <summary>
    ''' MinutesFields is keyed by ColumnId. The copy lets tree-structure companions be added while
    ''' the original keys are enumerated.
    ''' </summary>
    Sub FieldsAdd(MinutesFields As Dictionary(Of String, ColumnDefiner))
        Dim AllColumns As Dictionary(Of String, ColumnDefiner) = New Dictionary(Of String, ColumnDefiner)(MinutesFields)
        For Each col As String In MinutesFields.Keys
            Dim TreeStructureColumnDefinition As ColumnDefiner = MinutesFields(col)
            If TreeStructureColumnDefinition.TreeStructure = 1 Then
                AddExtraTreeStructureFields(AllColumns, TreeStructureColumnDefinition)
            End If
        Next
        ' CleanUp runs against VarColsMinutes as it stands before any of the new definitions are
        ' written.
        CleanUp(True)
        ' The General definition is written once with an empty user. Minutes and Nomenclatures
        ' definitions are written for each user returned here, and Gantt and WBS definitions only
        ' when those features are on.
        Dim users As List(Of String) = GetAllUsersWithFieldsInfo()
        Dim myCmd As New SQLite.SQLiteCommand("", EstimateConnection)
        For Each col As String In AllColumns.Keys
            SetColumnDefinition(View.General, AllColumns(col), False, False, "", True)
            For Each user As String In users
                SetColumnDefinition(View.Minutes, AllColumns(col), False, False, user, True)
                SetColumnDefinition(View.Nomenclatures, AllColumns(col), False, False, user, True)
                If GanttFeature1 Then
                    SetColumnDefinition(View.Gantt, AllColumns(col), False, False, user, True)
                End If
                If WBSFeature1 Then
                    SetColumnDefinition(View.WBS, AllColumns(col), False, False, user, True)
                End If
            Next
        Next
        ' Reloaded after all writes so the new columns appear in the Minutes map.
        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")
        IsInitializedCalc = False
        mustrecord = True
        Dim ColString As String = ""
        For Each col As String In AllColumns.Keys
            Dim coldef As ColumnDefiner = AllColumns(col)
            ' A ListBox value of 2 or more gets its own list sheet, and the overhead is flagged
            ' for saving.
            If coldef.ListBox >= 2 Then
                InsertNewListBoxSheet(coldef)
                OverheadMustBeSaved = True
            End If
            ' Unlike FieldsChange, only the added ids go into the list, quoted and with inner
            ' quotes doubled.
            If ColString = "" Then
                ColString = "'" & Replace(col, "'", "''") & "'"
            Else
                ColString = ColString & ", '" & Replace(col, "'", "''") & "'"
            End If
        Next
        ' Flags for recalculation the Minutes rows whose type-1 VarsUsage entries already name one
        ' of the new ids.
        myCmd.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID IN (Select m.RowID from Minutes m Inner Join VarsUsage v ON m.RowID = v.IDInMinutes Where v.type = 1 AND v.ColumnID IN (" & ColString & "))"
        myCmd.ExecuteNonQuery()
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub
#End Region

#Region "ClearColumns"
    ''' <summary>
    ''' Deletes rows in the Minutes subtables whose field set or column no longer has a definition,
    ''' and removes stored values equal to their defaults. It then deletes minutes tied to no
    ''' minute-type BoQ item, gives BoQ and Minutes rows with broken links default rows, and
    ''' normalises a few columns. The pruning block runs only when VarColsMinutes holds more than 60
    ''' definitions.
    ''' </summary>
    Sub CleanUp(Optional AlsoOrphanedLinks As Boolean = True)
        Dim mtList As New List(Of String)
        Dim boqList As New List(Of String)
        Dim plList As New List(Of String)
        Dim wfList As New List(Of String)
        Dim wbsList As New List(Of String)
        Dim depList As New List(Of String)
        '
        Dim ColIdsForExtra As String = ""
        Dim ColIdsForDataMinutesMT As String = ""
        Dim ColIdsForDataMinutesWF As String = ""
        Dim ColIdsForDataMinutesPL As String = ""
        Dim ColIdsForLocalVars As String = ""
        Dim ColIdsForDataBoQFreeCols As String = ""
        '
        Dim myCmd As New SQLite.SQLiteCommand("", EstimateConnection)
        Dim myAdapter As New SQLite.SQLiteDataAdapter(myCmd)
        Dim minutesDataTable As New DataTable
        '
        If VarColsMinutes IsNot Nothing AndAlso VarColsMinutes.Count > 60 Then
            For Each varCol As ColumnDefiner In VarColsMinutes.Values
                ' MT, WF and PL data are kept per SetOfFields, because one set groups several
                ' columns. Extended and BoQ free-column data are kept per ColumnId. Each list only
                ' removes duplicates from its string.
                Select Case varCol.FromWhichTable
                    Case FromWhichTableEnum.DataMinutesMT
                        If Not mtList.Contains(varCol.SetOfFields) Then
                            mtList.Add(varCol.SetOfFields)
                            ColIdsForDataMinutesMT = ColIdsForDataMinutesMT & "'" & Replace(varCol.SetOfFields, "'", "''") & "',"
                        End If
                        Continue For
                    Case FromWhichTableEnum.DataMinutesWF
                        If Not wfList.Contains(varCol.SetOfFields) Then
                            wfList.Add(varCol.SetOfFields)
                            ColIdsForDataMinutesWF = ColIdsForDataMinutesWF & "'" & Replace(varCol.SetOfFields, "'", "''") & "',"
                        End If
                        Continue For
                    Case FromWhichTableEnum.DataMinutesExtended
                        If Not depList.Contains(varCol.ColumnId) Then
                            'I wonder why I insert into depList?
                            depList.Add(varCol.ColumnId)
                            ColIdsForExtra = ColIdsForExtra & "'" & Replace(varCol.ColumnId, "'", "''") & "',"
                        End If
                        ' WBS- or hosting-oriented Extended columns go into the local-vars delete
                        ' list, except the five quantity columns named below.
                        If varCol.IsWBSOrHostingOriented AndAlso Not wbsList.Contains(varCol.ColumnId) Then
                            'I wonder why I insert into wbsList?
                            'It seems to make sure that bad columns will not slip in the wbs code
                            Select Case varCol.ColumnId
                                Case "FORMULA_FOR_QUANTITY", "EVALUATED_QUANTITY", "COMMENT_ABOUT_QUANTITY", "QUANTITY_FACTOR", "LOCAL_THROUGHPUT"
                                Case Else
                                    ColIdsForLocalVars = ColIdsForLocalVars & "'" & Replace(varCol.ColumnId, "'", "''") & "',"
                            End Select
                            wbsList.Add(varCol.ColumnId)
                        End If
                        ' A column is also kept in DataBoQFreeCols if bit value 8 is set in
                        ' AllowEntryDef, or if it is HAS_REFERENCE_IN_BOQ. AllowEntryDef = 12
                        ' gives 12 And 8 = 8, so it is kept. One column can therefore sit in both
                        ' the Extended and the BoQ lists.
                        If ((varCol.AllowEntryDef And 8) <> 0) OrElse varCol.ColumnId = "HAS_REFERENCE_IN_BOQ" Then
                            If Not boqList.Contains(varCol.ColumnId) Then
                                boqList.Add(varCol.ColumnId)
                                ColIdsForDataBoQFreeCols = ColIdsForDataBoQFreeCols & "'" & Replace(varCol.ColumnId, "'", "''") & "',"
                            End If
                        End If

                        Continue For

                    Case FromWhichTableEnum.DataBoQFreeCols
                        If Not boqList.Contains(varCol.ColumnId) Then
                            boqList.Add(varCol.ColumnId)
                            ColIdsForDataBoQFreeCols = ColIdsForDataBoQFreeCols & "'" & Replace(varCol.ColumnId, "'", "''") & "',"
                        End If
                        Continue For

                    ' PL and PLDetail definitions share one list, so both tables are pruned by the
                    ' same set of SetOfFields values.
                    Case FromWhichTableEnum.DataMinutesPLDetail, FromWhichTableEnum.DataMinutesPL
                        If Not plList.Contains(varCol.SetOfFields) Then
                            plList.Add(varCol.SetOfFields)
                            ColIdsForDataMinutesPL = ColIdsForDataMinutesPL & "'" & Replace(varCol.SetOfFields, "'", "''") & "',"
                        End If
                        Continue For
                End Select
            Next

            '
            For Each wbsField As WbsField In WbsFieldsRepository.GetAllFields()
                ' Mnemonics used by WBS fields of these three kinds are added to the BoQ
                ' keep-list, so their DataBoQFreeCols rows survive the delete below.
                Select Case wbsField.Kind
                    Case CommonApi.WbsFieldKind.MnemonicReference, CommonApi.WbsFieldKind.MnemonicReferenceSet, CommonApi.WbsFieldKind.TotalOfAreaMnemonicReferences
                        Dim ColDefMnemonic As String = wbsField.Mnemonic
                        '22/9/2014
                        'ignore linked to boq mnemonics again
                        'But don't forget that we have local vars based  on quantity link to boq
                        If Not boqList.Contains(ColDefMnemonic) Then
                            boqList.Add(ColDefMnemonic)
                            ColIdsForDataBoQFreeCols = ColIdsForDataBoQFreeCols & String.Format("'{0}',", Replace(ColDefMnemonic, "'", "''"))
                        End If
                End Select
            Next

            ' "'A','B'," becomes "'A','B'".
            ColIdsForDataMinutesMT = ColIdsForDataMinutesMT.TrimEnd(CChar(","))
            ColIdsForDataMinutesWF = ColIdsForDataMinutesWF.TrimEnd(CChar(","))
            ColIdsForExtra = ColIdsForExtra.TrimEnd(CChar(","))
            ColIdsForDataBoQFreeCols = ColIdsForDataBoQFreeCols.TrimEnd(CChar(","))
            ColIdsForDataMinutesPL = ColIdsForDataMinutesPL.TrimEnd(CChar(","))
            ColIdsForLocalVars = ColIdsForLocalVars.TrimEnd(CChar(","))


            ' Every row whose set or column is absent from the matching list is deleted, in each
            ' table in turn.
            myCmd.CommandText = "Delete from DataMinutesMT where SetOfFields NOT IN (" & ColIdsForDataMinutesMT & ")"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Delete from DataMinutesWF where SetOfFields NOT IN (" & ColIdsForDataMinutesWF & ")"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "Delete from DataMinutesPL where SetOfFields NOT IN (" & ColIdsForDataMinutesPL & ")"
            myCmd.ExecuteNonQuery()
            myCmd.CommandText = "Delete from DataMinutesPLDetail where SetOfFields NOT IN (" & ColIdsForDataMinutesPL & ")"
            myCmd.ExecuteNonQuery()

            myCmd.CommandText = "Delete from DataMinutesExtended where ColumnID NOT IN (" & ColIdsForExtra & ")"
            myCmd.ExecuteNonQuery()
            '
            '
            If WBSWorkbook IsNot Nothing Then
                ' DataBoQFreeCols is pruned only while a WBS workbook is loaded.
                myCmd.CommandText = "Delete from DataBoQFreeCols where ColumnID NOT IN (" & ColIdsForDataBoQFreeCols & ")"
                myCmd.ExecuteNonQuery()
            End If
            '22/6/2012
            If ColIdsForLocalVars <> "" Then
                ' For Minutes rows whose Taskindex equals this fixed literal, the local-variable
                ' columns are removed from DataMinutesExtended. The statement is skipped when the
                ' list is empty.
                myCmd.CommandText = "Delete from DataMinutesExtended where IDInMinutes IN (Select RowID From Minutes Where Taskindex = 'YYYYYYYYYYYYYYYYYYYYYYYY') AND ColumnID IN (" & ColIdsForLocalVars & ")"
                myCmd.ExecuteNonQuery()
            End If

            ' Runs after the NOT IN deletes, so it only examines rows that survived them.
            CleanupDataMinutesExtendedWithDefaultValues()
        End If
        '25/4/2014
        'When a budget  is deleted we must delete the minutes tied to it
        DeleteFromMinutesTables("", " Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND Taskindex NOT IN (Select BoQLinkedToParent From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQIsAMinute = 1)", myCmd)


        ' The link repair below selects rows first and repairs them afterwards. Each Fill gets a
        ' fresh DataTable because Fill appends to rows already present.
        If AlsoOrphanedLinks Then
            'checks for fake boq entries
            myCmd.CommandText = "Select RowID, BoQHexIndex from BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex <> BoQLinkedToParent AND BoQLinkedToParent NOT IN (Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BOQIsAMinute = 1)"
            ' BoQ items linked to a parent that is not a minute-type BoQ item of this progress
            ' statement get default rows. Only after that does the update unlink them, by pointing
            ' BoQLinkedToParent back at their own index and clearing BoQLinkedGuid. Reversing the
            ' order would leave the select empty.
            myAdapter.Fill(minutesDataTable)
            For Each myrow As DataRow In minutesDataTable.Rows
                Dim IndexOfItem As String = CStr(myrow("BoQHexIndex"))
                CheckAndCreateDefaultRows(IndexOfItem)
            Next

            myCmd.CommandText = "Update BoQ Set BoQLinkedToParent = BoQHexIndex, BoQLinkedGuid = '' Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex <> BoQLinkedToParent AND BoQLinkedToParent NOT IN (Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BOQIsAMinute = 1)"
            myCmd.ExecuteNonQuery()

            'checks for fake minutes entries
            myCmd.CommandText = "Select RowID, BoQLinkedToParent from BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQIsAMinute = 1 AND BoQLinkedToParent NOT IN (Select TaskIndex From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber = 0)"
            ' Minute-type BoQ items with no Minutes row at LineNumber 0 get their default rows
            ' created.
            minutesDataTable = New DataTable
            myAdapter.Fill(minutesDataTable)
            For Each myrow As DataRow In minutesDataTable.Rows
                Dim TaskIndex As String = CStr(myrow("BoQLinkedToParent"))
                CheckAndCreateDefaultRows(TaskIndex)
            Next

            ' Same check for the LineNumber 1 row, so each minute-type BoQ item ends with rows at
            ' both line numbers.
            myCmd.CommandText = "Select RowID, BoQLinkedToParent from BoQ Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQIsAMinute = 1 AND BoQLinkedToParent NOT IN (Select TaskIndex From Minutes Where ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber = 1)"
            minutesDataTable = New DataTable
            myAdapter.Fill(minutesDataTable)
            For Each myrow As DataRow In minutesDataTable.Rows
                Dim TaskIndex As String = CStr(myrow("BoQLinkedToParent"))
                CheckAndCreateDefaultRows(TaskIndex)
            Next
        End If
        ' Applies to every non-minute BoQ row in the table, not only this progress statement.
        myCmd.CommandText = "Update BoQ Set BOQByTotal = 0 where BOQIsAMinute = 0"
        myCmd.ExecuteNonQuery()
        '
        '28/8/2014
        'Eliminate spaces from important columns so that other aspects of LorsaTro
        ' dont have to handle this trivial problem
        myCmd.CommandText = "Update Minutes Set Family = Trim(Family), Manufacturer = Trim(Manufacturer), UserDefinedField = trim(UserDefinedField), Supplier = trim(Supplier)"
        ' Leading and trailing spaces are stripped from these four text columns on every Minutes
        ' row.
        myCmd.ExecuteNonQuery()
        '
        myCmd.Dispose()
        myAdapter.Dispose()
    End Sub

    ''' <summary>
    ''' Deletes DataMinutesExtended rows whose stored value equals the column's default. Progress
    ''' fields are compared through NumericValues as a Double and string fields through TextValue.
    ''' Columns of any other format are left untouched. String.Format has no arguments here, so the
    ''' SQL text passes through unchanged.
    ''' </summary>
    Sub CleanupDataMinutesExtendedWithDefaultValues()
        Dim myCmd As New SQLite.SQLiteCommand(EstimateConnection)
        Dim ColDef As ColumnDefiner
        For Each ColDef In VarColsMinutes.Values
            If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                Select Case ColDef.FieldFormat
                    Case CommonApi.FieldFormat.ProgressField
                        myCmd.CommandText = String.Format("DELETE FROM DataMinutesExtended WHERE ColumnID = @ColumnID AND NumericValues = @Value")
                        myCmd.Parameters.Clear()
                        myCmd.Parameters.AddWithValue("@ColumnID", ColDef.ColumnId)
                        Common.AddParameter2Cmd(myCmd, "@Value", DbType.Double, 4, ColDef.DefaultValue)
                        myCmd.ExecuteNonQuery()

                    Case CommonApi.FieldFormat.String
                        myCmd.CommandText = String.Format("DELETE FROM DataMinutesExtended WHERE ColumnID = @ColumnID AND TextValue = @Value")
                        myCmd.Parameters.Clear()
                        myCmd.Parameters.AddWithValue("@ColumnID", ColDef.ColumnId)
                        Common.AddParameter2Cmd(myCmd, "@Value", DbType.String, 8, ColDef.DefaultValue)
                        myCmd.ExecuteNonQuery()
                End Select
            End If
        Next
        myCmd.Dispose()
    End Sub
    ''' <summary>
    ''' Deletes subtable rows whose parent is gone. The five Minutes subtables are checked against
    ''' Minutes.RowID, while DataBoQFreeCols and LocalVars are checked against BoQ.RowID.
    ''' </summary>
    Sub CleanUpOrphanedSubtableEntries()
        Dim myCmd = New SQLite.SQLiteCommand("", EstimateConnection)
        '
        myCmd.CommandText = "Delete from DataminutesMT Where IdInMinutes NOT IN (select RowID From Minutes)"
        myCmd.ExecuteNonQuery()

        myCmd.CommandText = "Delete from DataminutesWF Where IdInMinutes NOT IN (select RowID From Minutes)"
        myCmd.ExecuteNonQuery()

        myCmd.CommandText = "Delete from DataminutesPL Where IdInMinutes NOT IN (select RowID From Minutes)"
        myCmd.ExecuteNonQuery()

        myCmd.CommandText = "Delete from DataminutesPLDetail Where IdInMinutes NOT IN (select RowID From Minutes)"
        myCmd.ExecuteNonQuery()

        myCmd.CommandText = "Delete from DataMinutesExtended Where IdInMinutes NOT IN (select RowID From Minutes)"
        myCmd.ExecuteNonQuery()

        myCmd.CommandText = "Delete from DataBoQFreeCols Where IdInBoQ NOT IN (select RowID From BoQ)"
        myCmd.ExecuteNonQuery()

        myCmd.CommandText = "Delete from LocalVars Where IdInWBS NOT IN (select RowID From BoQ)"
        myCmd.ExecuteNonQuery()

        For Each ColDef As ColumnDefiner In VarColsMinutes.Values
            ' Positions at or beyond NrOfPositions are dropped. With NrOfPositions = 3, positions
            ' 0, 1 and 2 stay and 3 upward are deleted. A definition with 0 positions is skipped
            ' entirely.
            If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail AndAlso ColDef.NrOfPositions > 0 Then
                myCmd.CommandText = "Delete from DataMinutesPLDetail Where SetOfFields = @SetOfFields AND Position >= " & ColDef.NrOfPositions
                myCmd.Parameters.Clear()
                myCmd.Parameters.AddWithValue("@SetOfFields", ColDef.SetOfFields)
                myCmd.ExecuteNonQuery()
            End If
        Next

        ' Called after the deletes, so WBS variables are not served from a buffer that still holds
        ' removed rows.
        resetBufferForWBSVariables()
        myCmd.Dispose()
    End Sub
    '
    'I don'think i m using this anymore.
    'But i should use it because it modularizes the code
    Sub CleanUpRow0()
        ' Resets data held on Minutes rows at LineNumber 0 for columns that are neither
        ' system-reserved nor allowed in headers and WBS. MT and WF string columns are blanked and
        ' numeric columns set to DefaultValueNumericField, while Extended rows are deleted.
        ' mustrecord is set only when some statement actually changed a row.
        Dim mtList As New List(Of String)
        Dim boqList As New List(Of String)
        Dim plList As New List(Of String)
        Dim wfList As New List(Of String)
        '
        Dim myCmd As New SQLite.SQLiteCommand("", EstimateConnection)
        '
        For Each varCol As ColumnDefiner In VarColsMinutes.Values
            If Not varCol.ReservedForSystem AndAlso Not varCol.AllowedInHeadersAndWBS Then
                Select Case varCol.FromWhichTable
                    Case FromWhichTableEnum.DataMinutesMT
                        ' These kind/name and coefficient columns are never reset.
                        Select Case varCol.HardColumnName
                            Case "KindAndNameMT", "NameAndKindMT", "CoefficientMTPct"
                                Continue For
                        End Select
                        If varCol.FieldFormat = CommonApi.FieldFormat.String Then
                            ' The column name is spliced into the SQL because identifiers cannot
                            ' be parameters. The "<>" condition limits the update, and so the
                            ' mustrecord check, to values that actually differ.
                            myCmd.CommandText = "Update DataMinutesMT Set " & varCol.HardColumnName & " = '' Where " & varCol.HardColumnName & " <> '' AND IDInMinutes IN (Select IDInMinutes from Minutes m Inner Join DataMinutesMT d ON m.Rowid = d.IDInMinutes Where Linenumber = 0)"
                            If myCmd.ExecuteNonQuery > 0 Then
                                mustrecord = True
                            End If
                        Else
                            ' The numeric default is written into the SQL text, both as the new
                            ' value and in the inequality test.
                            myCmd.CommandText = "Update DataMinutesMT Set " & varCol.HardColumnName & " = " & varCol.DefaultValueNumericField & " Where " & varCol.HardColumnName & " <> " & varCol.DefaultValueNumericField & " AND IDInMinutes IN (Select IDInMinutes from Minutes m Inner Join DataMinutesMT d ON m.Rowid = d.IDInMinutes Where Linenumber = 0)"
                            If myCmd.ExecuteNonQuery > 0 Then
                                mustrecord = True
                            End If
                        End If
                        Continue For

                    Case FromWhichTableEnum.DataMinutesWF
                        Select Case varCol.HardColumnName
                            Case "KindAndNameWF", "NameAndKindWF", "CoefficientWFPct"
                                Continue For
                        End Select
                        If varCol.FieldFormat = CommonApi.FieldFormat.String Then
                            myCmd.CommandText = "Update DataMinutesWF Set " & varCol.HardColumnName & " = '' Where " & varCol.HardColumnName & " <> '' AND IDInMinutes IN (Select IDInMinutes from Minutes m Inner Join DataMinutesWF d ON m.Rowid = d.IDInMinutes Where Linenumber = 0)"
                            If myCmd.ExecuteNonQuery > 0 Then
                                mustrecord = True
                            End If
                        Else
                            myCmd.CommandText = "Update DataMinutesWF Set " & varCol.HardColumnName & " = " & varCol.DefaultValueNumericField & " Where " & varCol.HardColumnName & " <> " & varCol.DefaultValueNumericField & " AND IDInMinutes IN (Select IDInMinutes from Minutes m Inner Join DataMinutesWF d ON m.Rowid = d.IDInMinutes Where Linenumber = 0)"
                            If myCmd.ExecuteNonQuery > 0 Then
                                mustrecord = True
                            End If
                        End If
                        Continue For

                    Case FromWhichTableEnum.DataMinutesExtended
                        ' Extended values are deleted outright rather than reset, for the matching
                        ' column on LineNumber 0 rows.
                        myCmd.CommandText = "Delete From DataMinutesExtended Where Columnid = @ColumnID AND IDInMinutes IN (Select IDInMinutes from Minutes m Inner Join DataMinutesExtended d ON m.Rowid = d.IDInMinutes Where Linenumber = 0)"
                        myCmd.Parameters.Clear()
                        myCmd.Parameters.AddWithValue("@ColumnID", varCol.ColumnId)
                        If myCmd.ExecuteNonQuery > 0 Then
                            mustrecord = True
                        End If
                End Select
            End If
        Next
        '
    End Sub
#End Region

End Class
End Namespace

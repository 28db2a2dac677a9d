' Maintains the schema of an estimate's minute columns in its SQLite file. SetColumnDefinition
' writes one column either as a definition row in MinColsDefinition (General view) or as a
' per-view, per-user formatting row in MinColsFormatting. While doing so it clears stored values
' that the change makes stale and raises recalculation flags. SetColumnPositions reorders columns,
' SetColumnDefinitionToDefault wipes definitions or one view's formatting, and FieldsRemove
' deletes columns with their values. All of them share the VarColsMinutes cache, the sorted-list
' caches they set to Nothing, the recalculation flags, mustrecord and the schema-changed event,
' and SetColumnDefinition can call itself and FieldsRemove for tree-structure child columns.
Imports System.IO
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports LorsaTro.Common
Imports LorsaTro.Data

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


    ''' <summary>
    ''' Resolves the effective user first. An empty User means the current profile, unless that
    ''' profile is Admin, and an explicit "Admin" is turned into "". Admin formatting is therefore
    ''' stored under the empty user. Example: User "" with profile "Estimator" gives "Estimator";
    ''' User "Admin" gives "".
    ''' </summary>
    Public Sub SetColumnDefinition(view As Estimate.View, ColumnsDefinition As ColumnDefiner, Optional Init As Boolean = False, Optional SkipUserProfileItems As Boolean = True, Optional User As String = "", Optional MarkAsToBeSaved As Boolean = True)
        ' This user profile is the one of the current user, let's apply it to the current estimate
        If User = "" Then
            If UserProfile IsNot Nothing AndAlso UserProfile.ProfileID <> "Admin" Then User = UserProfile.ProfileID
        ElseIf User = "Admin" Then
            User = ""
        End If

        ' A blank column id is rejected before any transaction is touched, so this error is not
        ' wrapped in the 30166 exception thrown by the Catch below.
        If Trim(ColumnsDefinition.ColumnId) = "" Then Throw New QDAPIException(30131, "")
        ' Pending work is committed and a fresh internal transaction opened, so every change below
        ' is grouped in it; when transactions are manual the caller's transaction is used instead.
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Try
            ' instantiate the adapters if not done yet
            If daMinColsDefinition Is Nothing Then
                ' The adapters and their command builders are created once and then kept in
                ' fields. RowId is selected so the builders have a row key for the UPDATE or
                ' INSERT they generate from the select.
                daMinColsDefinition = New SQLite.SQLiteDataAdapter("Select RowId,* FROM MinColsDefinition", EstimateConnection)
                cmdBuilderMinColsDefinition = New SQLite.SQLiteCommandBuilder(daMinColsDefinition)
                daMinColsFormatting = New SQLite.SQLiteDataAdapter("Select RowId,* FROM MinColsFormatting", EstimateConnection)
                cmdBuilderMinColsFormatting = New SQLite.SQLiteCommandBuilder(daMinColsFormatting)
            End If

            ' The select text is rewritten on every call so the adapter targets only this column.
            ' The match is case-insensitive and quotes are doubled; for example, an id of " ab'c "
            ' becomes WHERE UPPER(ColumnId) = 'AB''C'.
            daMinColsDefinition.SelectCommand.CommandText = "Select RowId,* FROM MinColsDefinition WHERE UPPER(ColumnId) = '" & UCase(Trim(ColumnsDefinition.ColumnId)).Replace("'", "''") & "'"
            ' A formatting row is keyed by column, view and user, so each user can hold separate
            ' formatting per view; the empty user is the Admin row.
            daMinColsFormatting.SelectCommand.CommandText = "SELECT RowId,* FROM MinColsFormatting WHERE UPPER(ColumnId) = '" & UCase(Trim(ColumnsDefinition.ColumnId)).Replace("'", "''") & "' AND ViewedWhere = " & view & " AND User = '" & User.Replace("'", "''") & "'"

            ' NeedToCalc collects every change that alters computed values and is acted on only
            ' after the row is saved.
            Dim NeedToCalc As Boolean = False
            ' if we called from setcolumntodefault then we don't want insert return values in minutes if completely absent
            Dim NeedToInsertReturnValuesInMinutes As Boolean = False
            Dim dt As DataTable = New DataTable
            Dim Row As DataRow
            Dim InsertingANewColumn As Boolean = False
            ' One command object is reused for all the cleanup statements that run while the row
            ' is compared and rewritten.
            Using cmdUpdateBoQ As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("", EstimateConnection)

            ' These flags record old-to-new TreeStructure transitions; the child columns are
            ' added, redefined or deleted only at the end, after this row is stored.
            Dim MustAddChildrenTreeStructureFields As Boolean = False, MustDeleteChildrenTreeStructureFields As Boolean = False, MustAddTreeStructureFields As Boolean = False

            ' The General view edits the definition itself, and any other view edits only that
            ' view's formatting row for the resolved user.
            If view = Estimate.View.General Then
                ' The SortedLists will be re-generated
                _SortBySortedList = Nothing
                _SortBySortedListReport = Nothing
                _GroupbySortedList = Nothing
                daMinColsDefinition.Fill(dt)
                ' When no definition row matched, a blank row is added and InsertingANewColumn is
                ' set. Every "old value differs" test below then short-circuits to true, and the
                ' transition-specific cleanups, which need a previous value, are skipped.
                If dt.Rows.Count <= 0 Then
                    dt.Rows.Add()
                    InsertingANewColumn = True
                End If
                Row = dt.Rows(0)
                Row("HardColumnName") = ColumnsDefinition.HardColumnName
                Row("ColumnId") = ColumnsDefinition.ColumnId
                If Not InsertingANewColumn Then
                    ' Moving an existing column to a different source table forces recalculation
                    ' only when the new source is DataMinutesExtended or DataBoQFreeCols.
                    If Row("FromWhichTable") <> ColumnsDefinition.FromWhichTable Then
                        Select Case ColumnsDefinition.FromWhichTable
                            Case FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.DataBoQFreeCols
                                NeedToCalc = True
                        End Select
                    End If
                End If
                Row("FromWhichTable") = ColumnsDefinition.FromWhichTable
                Row("SetOfFields") = ColumnsDefinition.SetOfFields
                Row("SetOfFieldName") = ColumnsDefinition.SetOfFieldName
                Row("FieldBehavior") = ColumnsDefinition.FieldBehavior
                Row("UseWhat") = ColumnsDefinition.UseWhat
                Row("ForNomsInsteadOfMins") = ColumnsDefinition.ForNomsInsteadOfMins
                Row("DontTakeWhileSortingNoms") = ColumnsDefinition.DontTakeWhileSortingNoms
                ' These optional fields are written only when the table has the column, so the
                ' same code works on files whose MinColsDefinition lacks them.
                If dt.Columns.Contains("SharedField") Then Row("SharedField") = ColumnsDefinition.SharedField
                If dt.Columns.Contains("ShowDefaultValue") Then Row("ShowDefaultValue") = ColumnsDefinition.ShowDefaultValue
                If dt.Columns.Contains("TakeHostingRow") Then
                    ' A change of the TakeHostingRow value marks values for re-insertion,
                    ' recalculation and an overhead cost reload; the re-insertion itself happens
                    ' later, and only for an existing column.
                    If InsertingANewColumn OrElse Row("TakeHostingRow") <> ColumnsDefinition._TakeHostingRow Then
                        Row("TakeHostingRow") = ColumnsDefinition._TakeHostingRow
                        NeedToInsertReturnValuesInMinutes = True
                        NeedToCalc = True
                        ' We have to reload costs because if Return Columns are in a save of overhead sheet then OverheadSheet_MinutesAreLoaded has put the values into those cells
                        MustReloadOverheadCosts = True
                    End If
                End If
                If dt.Columns.Contains("ReplaceWhenUpdating") Then Row("ReplaceWhenUpdating") = ColumnsDefinition._ReplaceWhenUpdating
                If dt.Columns.Contains("UniqueField") Then Row("UniqueField") = ColumnsDefinition.UniqueField
                If dt.Columns.Contains("TreeStructure") Then
                    If Not InsertingANewColumn Then
                        ' For an existing column, a change from 0 to 1 adds the child fields, and
                        ' a change from 1 to 0 deletes them. A column that stays at 1 has its tree
                        ' fields redefined. A new column triggers none of these.
                        If Row("TreeStructure") = 0 AndAlso ColumnsDefinition.TreeStructure = 1 Then
                            MustAddChildrenTreeStructureFields = True
                        ElseIf Row("TreeStructure") = 1 AndAlso ColumnsDefinition.TreeStructure = 0 Then
                            MustDeleteChildrenTreeStructureFields = True
                        ElseIf ColumnsDefinition.TreeStructure = 1 Then
                            MustAddTreeStructureFields = True
                        End If
                    End If
                    Row("TreeStructure") = ColumnsDefinition.TreeStructure
                End If
                If dt.Columns.Contains("ProgressField") Then Row("ProgressField") = ColumnsDefinition.ProgressField
                If dt.Columns.Contains("ProgressLevel") Then Row("ProgressLevel") = ColumnsDefinition.ProgressLevel
                If dt.Columns.Contains("ConditionalFormat") Then Row("ConditionalFormat") = ColumnsDefinition.ConditionalFormat
                If dt.Columns.Contains("MinMaxID") Then
                    ' A MinMaxID change counts as a calculation change; a new column always
                    ' counts.
                    If InsertingANewColumn OrElse Row("MinMaxID") <> ColumnsDefinition.MinMaxID Then
                        Row("MinMaxID") = ColumnsDefinition.MinMaxID
                        NeedToCalc = True
                    End If
                End If
                Row("ShownFieldName") = ColumnsDefinition.ShownFieldName
                Row("ParentName") = ColumnsDefinition.ParentName
                If dt.Columns.Contains("Comment") Then Row("Comment") = ColumnsDefinition.Comment
                If dt.Columns.Contains("ReplacementColumnId") Then Row("ReplacementColumnId") = ColumnsDefinition.ReplacementColumnId

                If InsertingANewColumn OrElse Row("ColumnXLFormula") <> ColumnsDefinition.ColumnXLFormula Then
                    ' When an existing formula (text starting with "=") is replaced by a value
                    ' that is not a formula, error markers the formula left in the current
                    ' progress statement are reset. Numeric cells with magnitude above 1.0E+40 go
                    ' to 0.0, and text cells equal to '#Error' go to ''. Which table is cleaned
                    ' depends on the column's new source table.
                    If Not IsDBNull(Row("ColumnXLFormula")) AndAlso CStr(Row("ColumnXLFormula")).StartsWith("=") AndAlso Not ColumnsDefinition.ColumnXLFormula.StartsWith("=") Then
                        Select Case ColumnsDefinition.FromWhichTable
                            Case FromWhichTableEnum.Minutes
                                Select Case ColumnsDefinition.FieldFormat
                                    Case FieldFormat.Numeric
                                        ' reset errors on the column
                                        cmdUpdateBoQ.CommandText = "Update Minutes Set " & ColumnsDefinition.HardColumnName & " = 0.0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND ABS(" & ColumnsDefinition.HardColumnName & ") > " & 1.0E+40
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                    Case FieldFormat.Text
                                        cmdUpdateBoQ.CommandText = "Update Minutes Set " & ColumnsDefinition.HardColumnName & " = '' Where ProgressStatementItBelongs = " & ProgressStatement & " AND " & ColumnsDefinition.HardColumnName & " = '#Error'"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                End Select
                            ' DataMinutesMT and DataMinutesWF hold physical columns per set of
                            ' fields, so rows are limited by SetOfFields and by IdInMinutes
                            ' pointing at minute rows of the current progress statement.
                            Case FromWhichTableEnum.DataMinutesMT
                                Select Case ColumnsDefinition.FieldFormat
                                    Case FieldFormat.Numeric
                                        ' reset errors on the column
                                        cmdUpdateBoQ.CommandText = "Update DataMinutesMT Set " & ColumnsDefinition.HardColumnName & " = 0.0 Where SetOfFields = '" & Replace(ColumnsDefinition.SetOfFields, "'", "''") & "' AND ABS(" & ColumnsDefinition.HardColumnName & ") > " & 1.0E+40 & " AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                    Case FieldFormat.Text
                                        cmdUpdateBoQ.CommandText = "Update DataMinutesMT Set " & ColumnsDefinition.HardColumnName & " = '' Where SetOfFields = '" & Replace(ColumnsDefinition.SetOfFields, "'", "''") & "' AND " & ColumnsDefinition.HardColumnName & " = '#Error' AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                End Select
                            Case FromWhichTableEnum.DataMinutesWF
                                Select Case ColumnsDefinition.FieldFormat
                                    Case FieldFormat.Numeric
                                        ' reset errors on the column
                                        cmdUpdateBoQ.CommandText = "Update DataMinutesWF Set " & ColumnsDefinition.HardColumnName & " = 0.0 Where SetOfFields = '" & Replace(ColumnsDefinition.SetOfFields, "'", "''") & "' AND ABS(" & ColumnsDefinition.HardColumnName & ") > " & 1.0E+40 & " AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                    Case FieldFormat.Text
                                        cmdUpdateBoQ.CommandText = "Update DataMinutesWF Set " & ColumnsDefinition.HardColumnName & " = '' Where SetOfFields = '" & Replace(ColumnsDefinition.SetOfFields, "'", "''") & "' AND " & ColumnsDefinition.HardColumnName & " = '#Error' AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                End Select
                            ' DataMinutesExtended stores one row per cell, with NumericValues or
                            ' TextValue, keyed by ColumnID; the filter therefore uses the column
                            ' id and not HardColumnName.
                            Case FromWhichTableEnum.DataMinutesExtended
                                Select Case ColumnsDefinition.FieldFormat
                                    Case FieldFormat.Numeric
                                        ' reset errors on the column
                                        cmdUpdateBoQ.CommandText = "Update DataMinutesExtended Set NumericValues = 0.0 Where ColumnID = '" & ColumnsDefinition.ColumnId.Replace("'", "''") & "' AND ABS(NumericValues) > " & 1.0E+40 & " AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                    Case FieldFormat.Text
                                        cmdUpdateBoQ.CommandText = "Update DataMinutesExtended Set TextValue = '' Where ColumnID = '" & ColumnsDefinition.ColumnId.Replace("'", "''") & "' AND TextValue = '#Error' AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                        cmdUpdateBoQ.ExecuteNonQuery()
                                End Select
                        End Select
                    End If

                    ' The formula is stored after the cleanup, because the test above reads the
                    ' previous formula from the row.
                    Row("ColumnXLFormula") = ColumnsDefinition.ColumnXLFormula
                    NeedToCalc = True
                End If

                If InsertingANewColumn OrElse Row("FormulaOnGroups") <> ColumnsDefinition.FormulaOnGroups Then
                    Row("FormulaOnGroups") = ColumnsDefinition.FormulaOnGroups
                    NeedToCalc = True
                End If

                ' For list-box columns (ListBox of 2 or more), a changed default text value also
                ' forces an overhead cost reload.
                If InsertingANewColumn OrElse Row("DefaultValueTextField") <> ColumnsDefinition.DefaultValueTextField Then
                    Row("DefaultValueTextField") = ColumnsDefinition.DefaultValueTextField
                    NeedToCalc = True
                    If ColumnsDefinition.ListBox >= 2 Then
                        MustReloadOverheadCosts = True
                    End If
                End If
                If InsertingANewColumn OrElse Row("DefaultValueNumericField") <> ColumnsDefinition.DefaultValueNumericField Then
                    Row("DefaultValueNumericField") = ColumnsDefinition.DefaultValueNumericField
                    NeedToCalc = True
                End If
                If InsertingANewColumn OrElse Row("IsPartOfCostPerUnit") <> ColumnsDefinition.IsPartOfCostPerUnit Then
                    Row("IsPartOfCostPerUnit") = ColumnsDefinition.IsPartOfCostPerUnit
                    NeedToCalc = True
                End If
                If InsertingANewColumn OrElse Row("IsPartOfSellingPricePerUnit") <> ColumnsDefinition.IsPartOfSellingPricePerUnit Then
                    Row("IsPartOfSellingPricePerUnit") = ColumnsDefinition.IsPartOfSellingPricePerUnit
                    NeedToCalc = True
                End If

                ' These three hide flags are written only when the file version is 267 or higher;
                ' the other two hide flags are always written.
                If LocalFileVersion >= 267 Then
                    Row("HideInCore") = ColumnsDefinition.HideInCore
                    Row("HideInDatabaseOfEstimate") = ColumnsDefinition.HideInDatabaseOfEstimate
                    Row("HideInOverheadMinute") = ColumnsDefinition.HideInOverheadMinute
                End If
                Row("HideInEstimate") = ColumnsDefinition.HideInEstimate
                Row("HideInProgress") = ColumnsDefinition.HideInProgress
                If InsertingANewColumn OrElse Row("ListBox") <> ColumnsDefinition.ListBox Then
                    ' if before it was 2+ and now it isn't, or the other way around, we must add it to all overhead sheets
                    ' (and eventually delete the column from the all overhead sheets if it is going from 2+ to another list condition)
                    If Not InsertingANewColumn AndAlso ColumnsDefinition.ListBox >= 2 AndAlso Row("Listbox") < 2 Then
                        InsertNewListBoxSheet(ColumnsDefinition)
                        OverheadMustBeSaved = True
                        NeedToCalc = True
                    End If
                    If Not InsertingANewColumn AndAlso Row("ListBox") >= 2 AndAlso ColumnsDefinition.ListBox < 2 Then
                        Dim ColsID As List(Of String) = New List(Of String)
                        ColsID.Add(ColumnsDefinition.ColumnId)
                        RemoveLists(ColsID)
                        OverheadMustBeSaved = True
                        NeedToCalc = True
                    End If
                    ' The row is updated only inside this block, so the comparisons above still
                    ' see the previous ListBox value.
                    Row("ListBox") = ColumnsDefinition.ListBox
                End If
                Row("ListBoxData") = ColumnsDefinition.ListBoxData
                If InsertingANewColumn OrElse Row("SumGroupsKind") <> ColumnsDefinition.SumGroupsKind Then
                    Row("SumGroupsKind") = ColumnsDefinition.SumGroupsKind
                    NeedToCalc = True
                End If
                ' When an existing column stored in the free tables changes format, all its stored
                ' values in the current progress statement are deleted from both DataBoQFreeCols
                ' and DataMinutesExtended. The new FromWhichTable decides whether this happens.
                If Not InsertingANewColumn AndAlso Row("FieldFormat") <> ColumnsDefinition.FieldFormat Then
                    Select Case ColumnsDefinition.FromWhichTable
                        Case FromWhichTableEnum.DataBoQFreeCols, FromWhichTableEnum.DataMinutesExtended
                            cmdUpdateBoQ.CommandText = "Delete From DataBoQFreeCols Where ColumnID = '" & ColumnsDefinition.ColumnId.Replace("'", "''") & "' AND IdInBoQ In (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                            cmdUpdateBoQ.ExecuteNonQuery()
                            cmdUpdateBoQ.CommandText = "Delete From DataMinutesExtended Where ColumnID = '" & ColumnsDefinition.ColumnId.Replace("'", "''") & "' AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                            cmdUpdateBoQ.ExecuteNonQuery()
                            NeedToCalc = True
                    End Select
                End If
                Row("FieldFormat") = ColumnsDefinition.FieldFormat
                Row("FieldSize") = ColumnsDefinition.FieldSize
                Row("ForArticles") = ColumnsDefinition.ForArticles
                Row("ReservedForSystem") = ColumnsDefinition._ReservedForSystem
                If dt.Columns.Contains("NrOfPositions") Then
                    If InsertingANewColumn OrElse Row("NrOfPositions") <> ColumnsDefinition.NrOfPositions Then
                        Row("NrOfPositions") = ColumnsDefinition.NrOfPositions
                        NeedToCalc = True
                    End If
                End If

                If LocalFileVersion >= 267 Then
                    Row("Allowed") = ColumnsDefinition.AllowedDef
                    ' Allowed and AllowEntry exist only from version 267. A change of
                    ' AllowEntryDef for a free-table column is decoded bit by bit. If bit 8 is
                    ' clear, BoQ values are deleted (except for HAS_REFERENCE_IN_BOQ); otherwise,
                    ' if bit 4 is clear, propagation fields are cleaned. Example: 12 has bits 8
                    ' and 4 set, so neither branch runs, but 12 And 3 = 0, so with an empty
                    ' formula the minute values are deleted.
                    If InsertingANewColumn OrElse Row("AllowEntry") <> ColumnsDefinition.AllowEntryDef Then
                        Row("AllowEntry") = ColumnsDefinition.AllowEntryDef
                        Select Case ColumnsDefinition.FromWhichTable
                            Case FromWhichTableEnum.DataBoQFreeCols, FromWhichTableEnum.DataMinutesExtended
                                NeedToCalc = True
                                ' AllowEntryDef means that the values are present (and set by formulas if formula) in the file
                                If (ColumnsDefinition.AllowEntryDef And 8) = 0 AndAlso Not ColumnsDefinition.ColumnId = "HAS_REFERENCE_IN_BOQ" Then
                                    ' the value is not contained in dataminutesExtended, but propagated in the boq (for templates) by the formula
                                    cmdUpdateBoQ.CommandText = "Delete From DataBoQFreeCols Where ColumnID = '" & ColumnsDefinition.ColumnId.Replace("'", "''") & "' AND IdInBoQ In (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                    Dim NrOfRecordsDeleted As Integer = cmdUpdateBoQ.ExecuteNonQuery()
                                    ' Deleting BoQ rows sets MustReindex only when at least one
                                    ' record was actually removed.
                                    If NrOfRecordsDeleted > 0 Then MustReindex = True
                                ElseIf (ColumnsDefinition.AllowEntryDef And 4) = 0 Then ' the value is not contained in dataminutesExtended, but propagated in the boq (for templates) by the formula
                                    CleanUpWBSWithPropagationFields(ColumnsDefinition)
                                End If

                                If (ColumnsDefinition.AllowEntryDef And 3) = 0 AndAlso ColumnsDefinition.ColumnXLFormula = "" Then
                                    ' the value is not contained in dataminutes Extended and not used in formulas hence we delete the related cells in DataminutesExtended
                                    cmdUpdateBoQ.CommandText = "Delete From DataMinutesExtended Where ColumnID = '" & ColumnsDefinition.ColumnId.Replace("'", "''") & "' AND IdInMinutes In (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
                                    cmdUpdateBoQ.ExecuteNonQuery()

                                End If
                        End Select
                    End If
                End If
                ' this update the table MinColsDefinition
                daMinColsDefinition.Update(dt)
                ' The calculation setup is marked stale after every General-view save, even when
                ' NeedToCalc stayed false.
                IsInitializedCalc = False
            Else
                ' A missing formatting row is created blank, and SkipUserProfileItems is then
                ' forced to False.
                daMinColsFormatting.Fill(dt)
                If dt.Rows.Count <= 0 Then
                    dt.Rows.Add()
                    SkipUserProfileItems = False
                End If
                Row = dt.Rows(0)
                Row("ViewedWhere") = view
                If LocalFileVersion >= 267 Then Row("User") = User
                Row("ColumnID") = ColumnsDefinition.ColumnId
                Row("PositionOfField") = ColumnsDefinition.PositionOfField
                Row("NumberFormat") = ColumnsDefinition.NumberFormat
                Row("HAlign") = ColumnsDefinition.HAlign
                Row("VAlign") = ColumnsDefinition.VAlign
                Row("Width") = ColumnsDefinition.Width
                ' Colors are stored as Win32 integer values produced by ColorTranslator.
                Row("BackColor") = ColorTranslator.ToWin32(ColumnsDefinition.BackColor)
                Row("ForeColor") = ColorTranslator.ToWin32(ColumnsDefinition.ForeColor)
                Row("DoNotWordWrap") = ColumnsDefinition.DoNotWordWrap
                Row("FontShape") = ColumnsDefinition.FontShape
                Row("FontSize") = ColumnsDefinition.FontSize
                Row("FontName") = ColumnsDefinition.FontName
                ' Saving formatting always marks the column visible, whatever the definer holds;
                ' Collapsed is written only from file version 276.
                Row("Visible") = 1
                If LocalFileVersion >= 276 Then Row("Collapsed") = ColumnsDefinition.Collapsed
                ' this update the table MinColsFormatting
                daMinColsFormatting.Update(dt)
            End If
            ' The in-memory map is kept in step with the database for the General and Minutes
            ' views, either replacing or adding the entry under ColumnId.
            If view = Estimate.View.General Or view = Estimate.View.Minutes Then
                If VarColsMinutes.ContainsKey(ColumnsDefinition.ColumnId) Then
                    VarColsMinutes(ColumnsDefinition.ColumnId) = ColumnsDefinition
                Else
                    VarColsMinutes.Add(ColumnsDefinition.ColumnId, ColumnsDefinition)
                End If
            End If
            ' These flags make the calculation and both detail-row recalculations run again, and
            ' mark the BoQ as wrong.
            If NeedToCalc Then
                IsInitializedCalc = False
                MustRecalcDetailRows = True
                MustRecalcDetailRowsSelling = True
                SetBoQIsWrongFlags(True, "")
            End If
            ' Return values are re-inserted only for an existing column whose TakeHostingRow
            ' changed, because a new column sets the flag without needing this step.
            If NeedToInsertReturnValuesInMinutes AndAlso Not InsertingANewColumn Then CheckReturnColumns(Nothing)
            ' The schema-changed event is raised on every successful call, for either view.
            RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
            If MarkAsToBeSaved Then mustrecord = True
            ' for the commit, see above for the start of a transaction
            ' we do not commit now: if user records progress statement the transaction will be committed
            ' if not, the database will reloaded and the change will be cancelled

            If MustAddChildrenTreeStructureFields OrElse MustAddTreeStructureFields Then
                ' AddExtraTreeStructureFields fills the dictionary with the child definitions for
                ' this column. Newly needed children are created through FieldsAdd; otherwise each
                ' one is saved again by recursion, as a General-view definition marked for saving.
                Dim ColumnsWhichMustBeDefined As Dictionary(Of String, ColumnDefiner) = New Dictionary(Of String, ColumnDefiner)
                AddExtraTreeStructureFields(ColumnsWhichMustBeDefined, ColumnsDefinition)
                If MustAddChildrenTreeStructureFields Then
                    FieldsAdd(ColumnsWhichMustBeDefined)
                Else
                    For Each ColKey As String In ColumnsWhichMustBeDefined.Keys
                        SetColumnDefinition(Estimate.View.General, ColumnsWhichMustBeDefined(ColKey), False, False, "", True)
                    Next
                End If
            ElseIf MustDeleteChildrenTreeStructureFields Then
                Dim ColumnsWhichMustBeDeleted As List(Of String) = New List(Of String)
                ' The loop runs for child numbers 1 to 8. For id WBS it lists WBS_1 through WBS_8
                ' and WBS_DESC_1 through WBS_DESC_8, 16 ids in all, which are then handed to
                ' FieldsRemove.
                Dim ChildNr As Integer = 1
                Do
                    ColumnsWhichMustBeDeleted.Add(ColumnsDefinition.ColumnId & "_" & ChildNr)
                    ColumnsWhichMustBeDeleted.Add(ColumnsDefinition.ColumnId & "_DESC_" & ChildNr)
                    ChildNr += 1
                Loop While ChildNr <= 8
                FieldsRemove(ColumnsWhichMustBeDeleted)
            End If
            End Using
        Catch ex As Exception
            ' Any failure inside the Try, including from the recursive calls and helpers, is
            ' rethrown as a QDAPIException with code 30166 that wraps the original exception.
            Throw New QDAPIException(30166, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Positions are written through CommonFunctions for the current user's formatting rows in the
    ''' given view, using the same Admin-to-empty-user rule as SetColumnDefinition. Unlike
    ''' SetColumnDefinition, it opens no internal transaction itself.
    ''' </summary>
    Public Sub SetColumnPositions(view As Estimate.View, colPositions As Dictionary(Of String, Integer))
        Dim Result As Dictionary(Of String, Integer)
        Dim User As String = ""
        ' This user profile is the one of the current user, let's apply it to the current estimate
        If UserProfile IsNot Nothing AndAlso UserProfile.ProfileID <> "Admin" Then User = UserProfile.ProfileID
        ' The returned dictionary holds the positions as applied, and it is used to update the
        ' cached column map.
        Result = CommonFunctions.SetColumnPositions(colPositions, New ConnectionManager(EProvider.SQLITE, EstimateConnection), "MinColsFormatting", "User = '" & User.Replace("'", "''") & "' AND ViewedWhere = " & view)
        ' The cached map is updated only when the view value is 0; the other views change only the
        ' database rows.
        If view = 0 Then CommonFunctions.UpdateVarColsPositions(VarColsMinutes, Result, False)
        ' Only the Nomenclatures view drops the sorted-list caches here, so they are rebuilt on
        ' next use.
        If view = Estimate.View.Nomenclatures Then
            ' The SortedLists will be re-generated
            _SortBySortedList = Nothing
            _SortBySortedListReport = Nothing
            _GroupbySortedList = Nothing
        End If

        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
        mustrecord = True
    End Sub

    ''' <summary>
    ''' The General view deletes every definition, the formatting of all views and users, and
    ''' SetOfFieldInfo. Any other view deletes only that view's formatting rows, for all users.
    ''' </summary>
    Public Sub SetColumnDefinitionToDefault(view As Estimate.View, Optional DoCleanup As Boolean = True) ' Use DoCleanup = false when using method from MultiMin application to be sure that the calculations are calculated correctly
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
        Dim cmd As SQLite.SQLiteCommand = GetNewCommand()
        Try
            If view = View.General Then
                SQLiteExecNonQuery("DELETE FROM MinColsDefinition", cmd)
                SQLiteExecNonQuery("DELETE FROM MinColsFormatting", cmd)
                SQLiteExecNonQuery("DELETE FROM SetOfFieldInfo", cmd)
                ' The SortedLists will be re-generated
                _SortBySortedList = Nothing
                _SortBySortedListReport = Nothing
                _GroupbySortedList = Nothing
            Else
                SQLiteExecNonQuery("DELETE FROM MinColsFormatting WHERE ViewedWhere = " & view, cmd)
            End If
            ' The cache is rebuilt from the tables after the deletion, so it reflects exactly what
            ' remains. Both the calculation and overhead setups are then marked stale.
            VarColsMinutes = GetColumnDefinitionMap(Estimate.View.Minutes, False, "")
            IsInitializedCalc = False
            IsInitializedOvh = False
            LocalizeEstimate()
            ' With DoCleanup False, the cleanup and the conforming of overhead sheets to the
            ' estimate are both skipped.
            If DoCleanup Then
                CleanUp(True)
                ConformOverheadSheetsToEstimate()
            End If
        Catch ex As Exception
            Throw New QDAPIException(30166, ex)
        Finally
            ' The command is disposed in Finally, so it is released whether or not an exception
            ' was thrown.
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one quoted, comma-separated id list for SQL IN clauses. A column cached with
    ''' TreeStructure 1 also contributes its 16 child ids. Example: ["A", "B'X"] with A a tree gives
    ''' 'A', 'A_1', 'A_DESC_1', … 'A_DESC_8', 'B''X'.
    ''' </summary>
    Public Sub FieldsRemove(columns As List(Of String))
        Dim ColsIds As String = ""
        For Each c In columns
            If ColsIds = "" Then
                ColsIds = "'" & Replace(c, "'", "''") & "'"
            Else
                ColsIds = ColsIds & ", '" & Replace(c, "'", "''") & "'"
            End If
            ' Child ids are found only through VarColsMinutes, so a tree column missing from the
            ' cache has its children left in place.
            If VarColsMinutes.ContainsKey(c) AndAlso VarColsMinutes(c).TreeStructure = 1 Then
                Dim ChildNr As Integer = 1
                Do
                    ColsIds = ColsIds & ", '" & Replace(c, "'", "''") & "_" & ChildNr & "'"
                    ColsIds = ColsIds & ", '" & Replace(c, "'", "''") & "_DESC_" & ChildNr & "'"
                    ChildNr += 1
                Loop While ChildNr <= 8
            End If
        Next
        ' Stored values in both value tables, formatting, definitions and user-profile column
        ' entries for tabs M, N, C and P are deleted for every listed id. No transaction is opened
        ' here; when called from SetColumnDefinition, this runs inside the transaction opened
        ' there.
        Using cmd As SQLite.SQLiteCommand = New SQLite.SQLiteCommand("", EstimateConnection)
        cmd.CommandText = "Delete from DataMinutesExtended where ColumnID IN (" & ColsIds & ")"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Delete from DataBoQFreeCols where ColumnID IN (" & ColsIds & ")"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Delete from MincolsFormatting where ColumnID IN (" & ColsIds & ")"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Delete from MincolsDefinition where ColumnID IN (" & ColsIds & ")"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "Delete from UserProfileCols Where ColumnID1 IN (" & ColsIds & ") AND TabID IN('M', 'N', 'C', 'P')"
        cmd.ExecuteNonQuery()
        End Using

        ' now we clean up all nom lists (costdetails and nomsdetails)
        ' The SortedLists will be re-generated
        _SortBySortedList = Nothing
        _SortBySortedListReport = Nothing
        _GroupbySortedList = Nothing
        ' RemoveLists receives the caller's list only, without the child ids added to the SQL
        ' list.
        RemoveLists(columns)

        ' we refresh VarColsMinutes
        VarColsMinutes = GetColumnDefinitionMap(Estimate.View.Minutes, False, "")
        IsInitializedCalc = False 'we must recalc, because there will be sums by levels on new fields
        MustRecalcDetailRows = True
        MustRecalcDetailRowsSelling = True
        SetBoQIsWrongFlags(True, "")

        mustrecord = True
        ' CleanUp runs before the schema event is raised, so listeners see the state after
        ' cleanup.
        CleanUp(True)
        RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
    End Sub

End Class

End Namespace

' Maintains the links between customer BoQ cells and estimate rows, and answers the lookups that
' BoQ formulas make into the minute rows. RemoveBoQReference resets WBS rows that point at a BoQ
' cell and restores that cell from the original BoQ workbook. The overhead helpers prune "WBS_"
' defined names, and AdaptHasReferenceInBoQFields aligns the HAS_REFERENCE_IN_BOQ flag rows with
' the GUID lists gathered during lookups. GetDataFromMinute1 adds every requested Guid to
' UsedMinuteGuidReferencesFromBoQ and builds each lookup table once, until ClearLookupTables
' resets these caches. After a reset, the pruning and flag methods treat the Nothing lists as
' "nothing referenced" and remove every name or flag.
Imports System.Data.OleDb
Imports LorsaTro.Common
Imports Qdv.UserApi
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary
Imports System.Transactions
Imports QdvCommonApi = Qdv.CommonApi
Imports Qdv.UserApi.ToolsForSL
Imports SpreadsheetGear
Imports LorsaTro.Data
Imports Newtonsoft.Json

Namespace QDAPI
Partial Class Estimate
    Implements IDisposable

#Region "Variables"

    ''^''#Columns_For_MInutes_controlled_by_Variables_VERSIONLIST

#End Region

    ''' <summary>
    ''' WBS rows of the current progress statement whose TextInWBS equals the cell's address are set
    ''' to Origin 4. The BoQ cell itself is restored only when at least one such row was updated.
    ''' </summary>
    Public Sub RemoveBoQReference(CellInBoQ As IRange)
        Dim BoQAddress = GetAddress(CellInBoQ)
        Dim ChangedSomething As Integer
        ' Single quotes in the address are doubled so that the address stays one SQL string
        ' literal.
        Using UpdateCmd As New SQLite.SQLiteCommand("Update WBS Set Origin = 4 Where ProgressStatementItBelongs = " & ProgressStatement & " AND TextInWBS = '" & BoQAddress.Replace("'", "''") & "'", EstimateConnection)
            ChangedSomething = UpdateCmd.ExecuteNonQuery
        End Using

        ' ExecuteNonQuery returns the affected row count, and any nonzero count counts as True.
        ' When no WBS row pointed at this address, the workbook is left untouched.
        If ChangedSomething Then
            Dim OriginalBoQInCuSt As IWorkbook = AddOriginalBoQToWorkbookset()
            ' Row, column and sheet index come from the given cell so that the same position can
            ' be addressed in both the original and the customer workbook. This assumes both
            ' workbooks have the same sheet order.
            Dim BoQRow As Integer = CellInBoQ.Row
            Dim BoQColumn As Integer = CellInBoQ.Column
            Dim BoQSheet As Integer = CellInBoQ.Worksheet.Index

            ' When there is no original workbook, only the contents of the merged area are cleared
            ' and its formatting stays.
            If OriginalBoQInCuSt Is Nothing Then
                CustomerBoQSet.Workbooks(0).Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).MergeArea.ClearContents()
                Return
            End If

            ' If the original cell already held a GetDataFrom formula, pasting everything would
            ' bring the reference back, so only formats are copied and the contents are emptied.
            ' Otherwise PasteType.All restores the original value, formula and formatting.
            ' MergeArea makes a merged block restore as one unit.
            If OriginalBoQInCuSt.Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).Formula.Contains("GetDataFrom") Then
                OriginalBoQInCuSt.Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).MergeArea.Copy(CustomerBoQSet.Workbooks(0).Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).MergeArea, PasteType.Formats, PasteOperation.None, False, False)
                CustomerBoQSet.Workbooks(0).Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).MergeArea.ClearContents()
            Else
                OriginalBoQInCuSt.Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).MergeArea.Copy(CustomerBoQSet.Workbooks(0).Worksheets(BoQSheet).Cells(BoQRow, BoQColumn).MergeArea, PasteType.All, PasteOperation.None, False, False)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes every "WBS_" defined name from the OverheadWorkbook field, used or not. The names
    ''' are collected first and deleted in a second loop, so the Names collection is not changed
    ''' while it is being enumerated.
    ''' </summary>
    Public Sub RemoveAllOverheadToBoQRefs()
        'Overheadbronnen
        Dim ListOfWBSNames As List(Of IName) = New List(Of IName)

        For Each Enam As IName In OverheadWorkbook.Names
            If Enam.Name.StartsWith("WBS_") Then ListOfWBSNames.Add(Enam)
        Next

        For Each Enam As IName In ListOfWBSNames
            Enam.Delete()
        Next

    End Sub
    ''' <summary>
    ''' LookupTables keeps its instance and is only emptied, while the other caches become Nothing.
    ''' GetDataFromMinute1 recreates LookupTables and UsedMinuteGuidReferencesFromBoQ on demand.
    ''' Until the lists are filled again, ClearUnusedNamesInOverhead deletes all WBS_ names and
    ''' AdaptHasReferenceInBoQFields removes all flags.
    ''' </summary>
    Private Sub ClearLookupTables()
        If LookupTables IsNot Nothing Then LookupTables.Clear()

        ColumnRefs = Nothing
        RowsWithInternalQuantity = Nothing
        RowsWithInternalQuantityOptions = Nothing
        UsedOverheadWBSNames = Nothing
        UsedMinuteGuidReferencesFromBoQ = Nothing
        UsedWBSGuidReferencesFromBoQ = Nothing
    End Sub
    Private Sub ClearUnusedNamesInOverhead()
        ' This fetches the workbook through GetOverheadWorkbook into a local variable, while
        ' RemoveAllOverheadToBoQRefs reads the OverheadWorkbook field directly.
        Dim OverheadWorkbook As IWorkbook = GetOverheadWorkbook()

        Dim LijstNamen As List(Of IName) = New List(Of IName)

        ' A "WBS_" name survives only if UsedOverheadWBSNames lists it. When that list is Nothing,
        ' every WBS_ name is collected, and deletion again happens after the enumeration.
        For Each Enam As IName In OverheadWorkbook.Names
            If Enam.Name.StartsWith("WBS_") Then
                If UsedOverheadWBSNames Is Nothing OrElse Not UsedOverheadWBSNames.Contains(Enam.Name) Then LijstNamen.Add(Enam)
            End If
        Next

        For Each Naam As IName In LijstNamen
            Naam.Delete()
        Next

    End Sub

    ''' <summary>
    ''' Synchronises the HAS_REFERENCE_IN_BOQ flag rows, for minutes in DataMinutesExtended and for
    ''' BoQ rows in DataBoQFreeCols, within the current progress statement. It returns True when a
    ''' delete or insert affected a row. When VarColsMinutes has no such column, nothing runs and
    ''' the result is False.
    ''' </summary>
    Private Function AdaptHasReferenceInBoQFields() As Boolean
        Dim ChangedSomething As Boolean = False

        If VarColsMinutes.ContainsKey("HAS_REFERENCE_IN_BOQ") Then
            Dim CmSq As New SQLite.SQLiteCommand("", EstimateConnection)
            Dim LijstVanPergunta As New List(Of String)
            Dim Pergunta As String = ""
            LijstVanPergunta.Add("HAS_REFERENCE_IN_BOQ")

            ' A Nothing list means no minute is referenced, so all of this statement's minute
            ' flags are deleted. Pergunta selects the same rows by minute RowID, and the dirty
            ' marking runs before the delete because the join would find nothing once the flag
            ' rows are gone.
            If UsedMinuteGuidReferencesFromBoQ Is Nothing Then
                Pergunta = "RowID In (Select m.RowID From Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = 'HAS_REFERENCE_IN_BOQ')"

                CmSq.CommandText = "Delete From DataMinutesExtended Where RowID In (Select d.RowID From Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = 'HAS_REFERENCE_IN_BOQ')"

                Dim CosInMinFld As Boolean = RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("HAS_REFERENCE_IN_BOQ")
                Dim SpInMinFld As Boolean = RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("HAS_REFERENCE_IN_BOQ")
                ' Only one dirty-marking path runs. Cost flags are used when the column feeds cost
                ' calculation and a full detail recalculation is not already pending. Otherwise
                ' selling-price flags are used under the same condition, and otherwise embedded
                ' workbooks are marked unless they are already due.
                If CosInMinFld And Not MustRecalcDetailRows Then
                    SetDataIsWrongFlags(Pergunta, CosInMinFld, 1, True, False, LijstVanPergunta)
                ElseIf SpInMinFld And Not MustRecalcDetailRowsSelling Then
                    SetDataIsWrongFlags(Pergunta, CosInMinFld, 1, True, False, LijstVanPergunta)
                ElseIf Not MustRecalcEmbeddedWorkbooks Then
                    SetEmbeddedNeedsCalc(Pergunta, LijstVanPergunta)
                End If

                If CmSq.ExecuteNonQuery > 0 Then
                    ChangedSomething = True
                End If

            Else
                ' Builds the SQL IN list with quotes doubled, for example GUIDs a and b give
                ' ('a','b').
                Dim GuidLijst As String = "("

                For Each Guid As String In UsedMinuteGuidReferencesFromBoQ
                    GuidLijst &= "'" & Guid.Replace("'", "''") & "',"
                Next
                GuidLijst = GuidLijst.TrimEnd(",")
                GuidLijst &= ")"

                ' First removes flags from minutes whose Guid is no longer among the referenced
                ' ones.
                Pergunta = "RowID In (Select m.RowID From Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Guid NOT In " & GuidLijst & " AND ColumnID = 'HAS_REFERENCE_IN_BOQ')"

                CmSq.CommandText = "Delete From DataMinutesExtended Where RowID In (Select d.RowID From Minutes m Inner Join DataMinutesExtended d ON m.RowID = d.IDInMinutes Where ProgressStatementItBelongs = " & ProgressStatement & " AND Guid NOT In " & GuidLijst & " AND ColumnID = 'HAS_REFERENCE_IN_BOQ')"

                Dim CosInMinFld As Boolean = RowQueriesForCosts.FieldsNeedCalcul.ContainsKey("HAS_REFERENCE_IN_BOQ")
                Dim SpInMinFld As Boolean = RowQueriesForSellingPrices.FieldsNeedCalcul.ContainsKey("HAS_REFERENCE_IN_BOQ")
                If CosInMinFld And Not MustRecalcDetailRows Then
                    SetDataIsWrongFlags(Pergunta, CosInMinFld, 1, True, False, LijstVanPergunta)
                ElseIf SpInMinFld And Not MustRecalcDetailRowsSelling Then
                    SetDataIsWrongFlags(Pergunta, CosInMinFld, 1, True, False, LijstVanPergunta)
                ElseIf Not MustRecalcEmbeddedWorkbooks Then
                    SetEmbeddedNeedsCalc(Pergunta, LijstVanPergunta)
                End If

                If CmSq.ExecuteNonQuery > 0 Then
                    ChangedSomething = True
                End If

                ' Then adds a flag with value 1 to referenced minutes that have none. The LEFT
                ' JOIN with d.RowID NULL picks only minutes lacking the row, so no duplicates are
                ' made. Pergunta is built and used before the insert because afterwards those
                ' minutes would no longer match.
                Pergunta = "RowID IN (Select m.RowID From Minutes m LEFT Join DataMinutesExtended d ON m.RowID = d.IDInMinutes AND ColumnID = 'HAS_REFERENCE_IN_BOQ' Where ProgressStatementItBelongs = " & ProgressStatement & " AND Guid In " & GuidLijst & " AND d.RowID is NULL)"
                CmSq.CommandText = "Insert Into DataMinutesExtended (ColumnID, NumericValues, IdInMinutes) Select 'HAS_REFERENCE_IN_BOQ', 1, m.RowID From Minutes m LEFT Join DataMinutesExtended d ON m.RowID = d.IDInMinutes AND ColumnID = 'HAS_REFERENCE_IN_BOQ' Where ProgressStatementItBelongs = " & ProgressStatement & " AND Guid In " & GuidLijst & " AND d.RowID is NULL"

                If CosInMinFld And Not MustRecalcDetailRows Then
                    SetDataIsWrongFlags(Pergunta, CosInMinFld, 1, True, False, LijstVanPergunta)
                ElseIf SpInMinFld And Not MustRecalcDetailRowsSelling Then
                    SetDataIsWrongFlags(Pergunta, CosInMinFld, 1, True, False, LijstVanPergunta)
                ElseIf Not MustRecalcEmbeddedWorkbooks Then
                    SetEmbeddedNeedsCalc(Pergunta, LijstVanPergunta)
                End If

                If CmSq.ExecuteNonQuery > 0 Then
                    ChangedSomething = True
                End If

                ' Resets any existing flag of this statement that is not 1 back to 1. Its row
                ' count does not affect ChangedSomething.
                CmSq.CommandText = "Update DataMinutesExtended Set NumericValues = 1 Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ") AND ColumnID = 'HAS_REFERENCE_IN_BOQ' AND NumericValues <> 1"
                CmSq.ExecuteNonQuery()

            End If

            ' BoQ rows follow the same delete, insert and normalise steps, matched on BOQGuid
            ' against UsedWBSGuidReferencesFromBoQ. No dirty marking is done for them.
            If UsedWBSGuidReferencesFromBoQ Is Nothing Then
                CmSq.CommandText = "Delete From DataBoQFreeCols Where RowID In (Select d.RowID From BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ColumnID = 'HAS_REFERENCE_IN_BOQ')"
                If CmSq.ExecuteNonQuery > 0 Then
                    ChangedSomething = True
                End If

            Else
                Dim WBSGuidLijst As String = "("

                For Each Guid As String In UsedWBSGuidReferencesFromBoQ
                    WBSGuidLijst &= "'" & Guid.Replace("'", "''") & "',"
                Next

                WBSGuidLijst = WBSGuidLijst.TrimEnd(",")
                WBSGuidLijst &= ")"

                CmSq.CommandText = "Delete From DataBoQFreeCols Where RowID In (Select d.RowID From BoQ b Inner Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQGuid NOT In " & WBSGuidLijst & " AND ColumnID = 'HAS_REFERENCE_IN_BOQ')"

                If CmSq.ExecuteNonQuery > 0 Then
                    ChangedSomething = True
                End If

                CmSq.CommandText = "Insert Into DataBoQFreeCols (ColumnID, NumericValues, IdInBoQ) Select 'HAS_REFERENCE_IN_BOQ', 1, b.RowID From BoQ b LEFT Join DataBoQFreeCols d ON b.RowID = d.IDInBoQ AND ColumnID = 'HAS_REFERENCE_IN_BOQ' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQGuid In " & WBSGuidLijst & " AND d.RowID is NULL"

                If CmSq.ExecuteNonQuery > 0 Then
                    ChangedSomething = True
                End If

                CmSq.CommandText = "Update DataBoQFreeCols Set NumericValues = 1 Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & ") AND ColumnID = 'HAS_REFERENCE_IN_BOQ' AND NumericValues <> 1"
                CmSq.ExecuteNonQuery()

            End If

            CmSq.Dispose()
        End If

        Return ChangedSomething

    End Function

    ''' <summary>
    ''' Decides whether a collapsed group's cached value for a column may serve a lookup, and caches
    ''' the answer per ColumnID in AllowedColumnIdsForCollapsedGroupInfo. ColumnID must exist in
    ''' VarColsMinutes, which GetDataFromMinute1 checks before calling.
    ''' </summary>
    Private Function AllowedToTakeFromCollapsedGroupInfo(ColumnID As String) As Boolean
        If AllowedColumnIdsForCollapsedGroupInfo.ContainsKey(ColumnID) Then Return AllowedColumnIdsForCollapsedGroupInfo.Item(ColumnID)
        Dim AllowedToTake As Boolean = False
        Dim ColInfoInPut = VarColsMinutes(ColumnID)
        Dim ColInfo = ColInfoInPut

        ' When the column names a progress field that is itself defined, that field's settings are
        ' judged instead.
        If ColInfo.ProgressField <> "" Then
            If VarColsMinutes.ContainsKey(ColInfo.ProgressField) Then
                ColInfo = VarColsMinutes.Item(ColInfo.ProgressField)
            End If
        End If

        ' Forced-all columns take the empty branch and stay not allowed.
        If IsForcedFieldAll(ColInfo) Then
        Else
            Dim ForcedSumKindCurAsGroup As Integer = ColInfo.SumGroupsKind

            ' Derives the effective group sum kind. Auto on a plain text column without a list
            ' from DataMinutesExtended or DataBoQFreeCols becomes AllText, and so does Auto on a
            ' WBS-oriented column. CurrencyWF and CurrencyRateWF go back to Auto.
            If ForcedSumKindCurAsGroup = QdvCommonApi.ColumnReference.ComputeSumKind.Auto AndAlso ColInfo.FieldFormat = Qdv.CommonApi.FieldFormat.TextField AndAlso ColInfo.ListBox = QdvCommonApi.ColumnReference.ListMode.NoList Then
                If ColInfo.FromWhichTable = FromWhichTableEnum.DataMinutesExtended OrElse ColInfo.FromWhichTable = FromWhichTableEnum.DataBoQFreeCols Then
                    ForcedSumKindCurAsGroup = QdvCommonApi.ColumnReference.ComputeSumKind.AllText
                End If
            End If

            If ForcedSumKindCurAsGroup = QdvCommonApi.ColumnReference.ComputeSumKind.Auto AndAlso ColInfo.IsWBSOriented Then
                ForcedSumKindCurAsGroup = QdvCommonApi.ColumnReference.ComputeSumKind.AllText
            End If

            If ForcedSumKindCurAsGroup = QdvCommonApi.ColumnReference.ComputeSumKind.AllText Then
                Select Case ColInfo.HardColumnName
                    Case "CurrencyWF", "CurrencyRateWF"
                        ForcedSumKindCurAsGroup = QdvCommonApi.ColumnReference.ComputeSumKind.Auto
                End Select
            End If

            ' The listed kinds leave the result False, and any other kind allows it. Example: an
            ' Auto text field from DataBoQFreeCols without a list becomes AllText and yields True,
            ' while the same field with a list stays Auto and yields False.
            Select Case ForcedSumKindCurAsGroup
                Case QdvCommonApi.ColumnReference.ComputeSumKind.Auto, QdvCommonApi.ColumnReference.ComputeSumKind.FirstValue,
                        QdvCommonApi.ColumnReference.ComputeSumKind.FirstValueForProgressItems, QdvCommonApi.ColumnReference.ComputeSumKind.AllSameText,
                        QdvCommonApi.ColumnReference.ComputeSumKind.AllSameTextInProgressItems
                Case Else
                    AllowedToTake = True
            End Select
        End If

        AllowedColumnIdsForCollapsedGroupInfo.Add(ColumnID, AllowedToTake)

        Return AllowedToTake
    End Function


    ''^''#Internal_functions
    Friend Function GetDataFromMinute1(ReferenceColumnID As String, ReferenceValues As String, ColumnIDToSum As String, Optional TakeTreeQuantitities As Boolean = True, Optional TakeOptions As Boolean = False, Optional ShowGrouped As Boolean = True, Optional BoQGuid As String = "", Optional OverheadMinutes As Boolean = True) As Object
        ' Finds minute rows whose ReferenceColumnID value is among the "|"-separated
        ' ReferenceValues and returns ColumnIDToSum from them. Any failure returns Nothing: a
        ' license below ProfessionalPlus, a reference column that is not text, an unknown column,
        ' or an exception.
        Dim DbCom As SQLite.SQLiteCommand = Nothing
        Dim DataAdapt As SQLite.SQLiteDataAdapter = Nothing
        Try
            If LocalFileEdition < LorsaTro.Common.LicenseVersion.QDV7Versions.ProfessionalPlus Then Return Nothing

            ' Every requested Guid is recorded, even if the lookup later fails.
            ' AdaptHasReferenceInBoQFields flags minutes from this list.
            If ReferenceColumnID = "Guid" Then
                If UsedMinuteGuidReferencesFromBoQ Is Nothing Then UsedMinuteGuidReferencesFromBoQ = New List(Of String)
                If Not UsedMinuteGuidReferencesFromBoQ.Contains(ReferenceValues) Then UsedMinuteGuidReferencesFromBoQ.Add(ReferenceValues)
            End If

            DbCom = New SQLite.SQLiteCommand("", EstimateConnection)
            DataAdapt = New SQLite.SQLiteDataAdapter(DbCom)

            Dim AantalWaarden As Integer
            Dim SpenRij As DataTable = New DataTable()

            If VarColsMinutes.ContainsKey(ReferenceColumnID) Then
                Select Case VarColsMinutes(ReferenceColumnID).FieldFormat
                    Case QdvCommonApi.FieldFormat.TextField
                    Case Else
                        GetDataFromMinute1 = Nothing
                        Exit Function
                End Select
            Else
                GetDataFromMinute1 = Nothing
                Exit Function
            End If

            Dim ColInfo As ColumnDefiner
            If VarColsMinutes.ContainsKey(ColumnIDToSum) Then
                ColInfo = VarColsMinutes(ColumnIDToSum)
            Else
                GetDataFromMinute1 = Nothing
                Exit Function
            End If

            Dim SumColumnList As New List(Of String)
            SumColumnList.Add(ColumnIDToSum)
            Dim LookupColumnList As New List(Of String)
            LookupColumnList.Add(ReferenceColumnID)

            ' The table name joins the column ids with "_" and then appends four 0/1 flags: tree
            ' quantities, options, grouped, overhead. For example, sum Qty, reference Guid, flags
            ' 1,0,1,1 gives "Qty_Guid_1011". Each combination calls CreateTableForLookup only once
            ' until ClearLookupTables.
            Dim LookupTableName As String = ""

            For Each ColName As String In SumColumnList
                LookupTableName &= ColName & "_"
            Next

            For Each ColName As String In LookupColumnList
                LookupTableName &= ColName & "_"
            Next

            If TakeTreeQuantitities Then
                LookupTableName &= "1"
            Else
                LookupTableName &= "0"
            End If

            If TakeOptions Then
                LookupTableName &= "1"
            Else
                LookupTableName &= "0"
            End If

            If ShowGrouped Then
                LookupTableName &= "1"
            Else
                LookupTableName &= "0"
            End If

            If OverheadMinutes Then
                LookupTableName &= "1"
            Else
                LookupTableName &= "0"
            End If


            If LookupTables Is Nothing Then LookupTables = New List(Of String)

            If Not LookupTables.Contains(LookupTableName) Then
                Dim SelectClauseVarsAfterSumming As New List(Of String)

                ' Grouped Guid lookups also need the row position, the group-header marker and
                ' both internal quantities, so that one row can be read back below.
                If ShowGrouped = True And ReferenceColumnID = "Guid" Then
                    SelectClauseVarsAfterSumming.Add("TaskIndex")
                    SelectClauseVarsAfterSumming.Add("LineNumber")
                    SelectClauseVarsAfterSumming.Add("IsGroupHeader")
                    SelectClauseVarsAfterSumming.Add("WBS_InternalQuantity")
                    SelectClauseVarsAfterSumming.Add("WBS_InternalQuantityOptions")
                End If

                CreateTableForLookup(SumColumnList, LookupColumnList, SelectClauseVarsAfterSumming, TakeTreeQuantitities, TakeOptions, OverheadMinutes, LookupTableName, ShowGrouped)

                LookupTables.Add(LookupTableName)
            End If

            Dim RangeString As String = ReferenceValues
            ' Quotes are doubled before splitting, so a value containing ' stays inside one
            ' literal. Example: "A|B" becomes ('A','B').
            RangeString = "('" & RangeString.Replace("'", "''").Replace("|", "','") & "')"

            ' The grouped Guid path accepts a single Guid only, and several values return Nothing.
            If ShowGrouped = True AndAlso ReferenceColumnID = "Guid" Then
                If ReferenceValues.Contains("|") Then
                    GetDataFromMinute1 = Nothing
                    Exit Function
                End If

                ' Result columns are read by position: 0 TaskIndex, 1 LineNumber, 2 IsGroupHeader,
                ' 3 Quantity, 4 QuantityInOptions, 5 Cnt, 6 RowID. QuantityInOptions is the
                ' options total minus the plain quantity.
                DbCom.CommandText = "Select TaskIndex, LineNumber, IsGroupHeader, SUM(WBS_InternalQuantity) AS Quantity, SUM(WBS_InternalQuantityOptions-WBS_InternalQuantity) as QuantityInOptions, Count(*) as Cnt, RowID From " & LookupTableName & " Where " & ReferenceColumnID & " IN " & RangeString

                ' The BoQGuid filter applies only when tree quantities are taken.
                If BoQGuid <> "" Then
                    If TakeTreeQuantitities Then
                        DbCom.CommandText &= " AND BoQGuid = '" & BoQGuid.Replace("'", "''") & "'"
                    End If
                End If

                SpenRij = New DataTable()

                DataAdapt.Fill(SpenRij)

                ' An aggregate without GROUP BY returns one row even when nothing matches, so Cnt
                ' = 0 is the no-match signal.
                If SpenRij.Rows.Count > 0 Then
                    AantalWaarden = SpenRij.Rows(0).Item(5)

                    If AantalWaarden = 0 Then
                        GetDataFromMinute1 = Nothing
                        Exit Function
                    End If

                    ' Only group headers are handled here. Other rows fall through to the summing
                    ' query further down.
                    If CInt(SpenRij.Rows(0).Item(2)) = 1 Then
                        Dim TaskIndex As String = SpenRij.Rows(0).Item(0)
                        Dim LineNumber As Integer = SpenRij.Rows(0).Item(1)
                        Dim TotalQ As Double = SpenRij.Rows(0).Item(3)
                        Dim TotalInOptionsQ As Double = SpenRij.Rows(0).Item(4)
                        Dim RowId As Double = SpenRij.Rows(0).Item(6)
                        Dim RowResult As Object = Nothing

                        ' The cached collapsed value is used only when the task's group info was
                        ' read, the row and column have an entry, and
                        ' AllowedToTakeFromCollapsedGroupInfo permits it. Otherwise GetRowInfo is
                        ' asked for just this one field.
                        If GroupInfoForTasksRead.Contains(TaskIndex) AndAlso CollapsedGroupInfo.ContainsKey(RowId) AndAlso CollapsedGroupInfo(RowId).ContainsKey(ColumnIDToSum) AndAlso AllowedToTakeFromCollapsedGroupInfo(ColumnIDToSum) Then
                            RowResult = CollapsedGroupInfo(RowId)(ColumnIDToSum)
                        Else
                            Dim WhatShouldIHave As New Dictionary(Of String, Object)
                            WhatShouldIHave.Add(ColumnIDToSum, Nothing)
                            GetRowInfo(TaskIndex, LineNumber, GetRowInfoMode.Fields, WhatShouldIHave, True, 0, True, True, KindAndNames.KindAndNames, False)

                            RowResult = WhatShouldIHave(ColumnIDToSum)
                        End If

                        ' A numeric per-unit value is multiplied by the summed quantity, for
                        ' example value 12 with quantity 3 gives 36. With TakeOptions the options
                        ' quantity is used instead, and non-numeric results are returned
                        ' unchanged.
                        If TakeTreeQuantitities And IsNumeric(RowResult) Then
                            If TakeOptions Then
                                Return RowResult * TotalInOptionsQ
                            Else
                                Return RowResult * TotalQ
                            End If
                        Else
                            Return RowResult
                        End If
                    End If
                End If
            End If

            Dim DoSumming As String = ""
            Dim ReturnValue As Object = Nothing

            ' For a non-tree-quantity field with a non-Guid reference, the table's "<column>Min"
            ' and "<column>Max" columns are compared. A value is returned only when all matching
            ' rows agree: min "X" and max "X" give "X", while "X" and "Y" give Nothing. Other
            ' formats also return Nothing.
            If ColInfo.FieldFormat <> QdvCommonApi.FieldFormat.TreeQuantity AndAlso ColInfo.FieldFormat <> QdvCommonApi.FieldFormat.TreeQuantityMutation AndAlso ReferenceColumnID <> "Guid" Then
                DoSumming = "select Min(" & ColumnIDToSum & "Min), Max(" & ColumnIDToSum & "Max) From " & LookupTableName & " Where " & ReferenceColumnID & " IN " & RangeString
                DbCom.CommandText = DoSumming
                SpenRij = New DataTable()
                DataAdapt.Fill(SpenRij)

                If SpenRij.Rows.Count <> 1 Then
                    GetDataFromMinute1 = Nothing
                    Exit Function
                End If

                Select Case ColInfo.FieldFormat
                    Case QdvCommonApi.FieldFormat.TextField
                        If SpenRij.Rows(0).Item(0).ToString <> SpenRij.Rows(0).Item(1).ToString Then
                            ReturnValue = Nothing
                        Else
                            ReturnValue = SpenRij.Rows(0).Item(0).ToString
                        End If

                    Case QdvCommonApi.FieldFormat.[Date]
                        If SpenRij.Rows(0).Item(0).ToString <> SpenRij.Rows(0).Item(1).ToString Then
                            ReturnValue = Nothing
                        Else
                            ' The value is treated as a Julian day and converted to an OLE
                            ' Automation date for the spreadsheet.
                            ReturnValue = Common.DateTimeFromJulianDay(CDbl(SpenRij.Rows(0).Item(0)), 0).ToOADate
                        End If

                    Case Else
                        'Dat houdt in niet bedoeld
                End Select

            Else
                ' For tree quantities or Guid references, the query returns the sum, the count and
                ' the bare column. In SQLite the bare column holds the value from one of the
                ' matching rows, which is what text fields return.
                DoSumming = "select sum(" & ColumnIDToSum & "), count(*), " & ColumnIDToSum & " From " & LookupTableName & " Where " & ReferenceColumnID & " IN " & RangeString

                If ReferenceColumnID = "Guid" Then
                    If BoQGuid <> "" Then
                        If TakeTreeQuantitities Then
                            DoSumming &= " AND BoQGuid = '" & BoQGuid.Replace("'", "''") & "'"
                        End If
                    End If
                End If

                DbCom.CommandText = DoSumming
                SpenRij = New DataTable()
                DataAdapt.Fill(SpenRij)

                If SpenRij.Rows.Count <> 1 Then
                    GetDataFromMinute1 = Nothing
                    Exit Function
                End If

                AantalWaarden = SpenRij.Rows(0).Item(1)

                ' A Guid must match exactly one row, otherwise the result is Nothing. Other
                ' references with no match give 0.0, which also avoids converting the NULL sum.
                If AantalWaarden <> 1 AndAlso ReferenceColumnID = "Guid" Then
                    GetDataFromMinute1 = Nothing
                    Exit Function
                End If
                If AantalWaarden = 0 Then
                    GetDataFromMinute1 = 0.0
                    Exit Function
                End If

                ' Formats not listed here leave ReturnValue as Nothing.
                Select Case ColInfo.FieldFormat
                    Case QdvCommonApi.FieldFormat.TreeQuantity, QdvCommonApi.FieldFormat.TreeQuantityMutation
                        ReturnValue = CDbl(SpenRij.Rows(0).Item(0))

                    Case QdvCommonApi.FieldFormat.TextField
                        ReturnValue = SpenRij.Rows(0).Item(2).ToString

                    Case QdvCommonApi.FieldFormat.[Date]
                        ReturnValue = Common.DateTimeFromJulianDay(CDbl(SpenRij.Rows(0).Item(0)), 0).ToOADate
                End Select
            End If

            Return ReturnValue
        Catch ex As Exception
            'GewoonNull
            Return Nothing
        Finally
            ' Runs on every path, including the early Exit Function and Return statements and the
            ' exception path.
            If DbCom IsNot Nothing Then DbCom.Dispose()
            If DataAdapt IsNot Nothing Then DataAdapt.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a global variable's value at a progress level. Levels are read once into
    ''' ProgresslevelsForFormulas. Each level's variables are loaded lazily into
    ''' GlobalVarsForFormulas, keyed by the mapped integer and shared with GetVariableFromVersion1.
    ''' An unknown progress or variable returns Nothing.
    ''' </summary>
    Friend Function GetVariableFromProgress1(GlobalVariable As String, Progress As Integer) As Object
        If ProgresslevelsForFormulas Is Nothing Then
            ProgresslevelsForFormulas = GetProgressLevels()
        End If

        If ProgresslevelsForFormulas.ContainsKey(Progress) Then
            If GlobalVarsForFormulas Is Nothing Then GlobalVarsForFormulas = New Dictionary(Of Integer, Dictionary(Of String, GlobalVarInfo))

            If GlobalVarsForFormulas.ContainsKey(ProgresslevelsForFormulas(Progress)) = False Then
                GlobalVarsForFormulas.Add(ProgresslevelsForFormulas(Progress), GetGlobalVariables(ProgresslevelsForFormulas(Progress)))
            End If

            If GlobalVarsForFormulas(ProgresslevelsForFormulas(Progress)).ContainsKey(GlobalVariable) Then
                Return GlobalVarsForFormulas(ProgresslevelsForFormulas(Progress))(GlobalVariable).Value
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Works like GetVariableFromProgress1 but maps a version name through VersionsForFormulas. A
    ''' version and a progress level that map to the same integer share one cached variable
    ''' dictionary.
    ''' </summary>
    Friend Function GetVariableFromVersion1(GlobalVariable As String, Version As String) As Object
        If VersionsForFormulas Is Nothing Then
            VersionsForFormulas = GetVersionLevels()
        End If

        If VersionsForFormulas.ContainsKey(Version) Then
            If GlobalVarsForFormulas Is Nothing Then GlobalVarsForFormulas = New Dictionary(Of Integer, Dictionary(Of String, GlobalVarInfo))

            If GlobalVarsForFormulas.ContainsKey(VersionsForFormulas(Version)) = False Then
                GlobalVarsForFormulas.Add(VersionsForFormulas(Version), GetGlobalVariables(VersionsForFormulas(Version)))
            End If

            If GlobalVarsForFormulas(VersionsForFormulas(Version)).ContainsKey(GlobalVariable) Then
                Return GlobalVarsForFormulas(VersionsForFormulas(Version))(GlobalVariable).Value
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns " (version)" for a progress level, or "" when none is found. The key is "$" plus the
    ''' level with "-" replaced by "_", so -2 becomes "$_2". Its extension number is matched against
    ''' version levels and the first equal entry wins. Both dictionaries are fetched again on every
    ''' call.
    ''' </summary>
    Friend Function GetVersionID1(ProgressLevel As Integer) As String
        Dim KeyOfProgressString As String = "$" & ProgressLevel.ToString.Replace("-", "_")
        Dim ExtensionsProgress As Dictionary(Of String, Integer) = GetExtensionsProgess()

        If ExtensionsProgress.ContainsKey(KeyOfProgressString) Then
            Dim Extensie As Integer = ExtensionsProgress(KeyOfProgressString)

            Dim Versions As Dictionary(Of String, Integer) = GetVersionLevels()

            For Each KeyOfVersions As String In Versions.Keys
                If Versions(KeyOfVersions) = Extensie Then Return " (" & KeyOfVersions & ")"
            Next
        End If

        Return ""
    End Function
End Class
End Namespace

' Renames field mnemonics across the overhead workbook and its database, and resizes and inspects
' the fixed layout of overhead sheets built with SpreadsheetGear. A sheet's kind and role are read
' from marker text in cells such as IV2, IV3, IV4 and IV5, in column index 255, and in rows placed
' relative to the TOTAL OPTIONAL AREA line. GetNbOfRows reads the current row count from those
' markers, and SetNbOfRows uses it to insert or delete rows in three equally spaced blocks through
' InsertRowsAndAdaptFormulas and DeleteRows. GetLastRow anchors GetColumnKind, SetColumnKind and
' GetLastNonRemovableColumn. Most edits unprotect a sheet and protect it again, and renames set
' OverheadMustBeSaved.
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports System.Drawing.Color
Imports LorsaTro.Data.Common
Imports LorsaTro.Data.Interfaces
Imports Qdv.UserApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Set fields features"

    ''' <summary>
    ''' Maps each old mnemonic (key) to its new one (value). Keys are processed one at a time over
    ''' every sheet, so a cell renamed by an earlier key can be matched again by a later key whose
    ''' old name equals that new value. User sheets and sheets marked TEMPLATE in IV3 are skipped
    ''' and are not unprotected.
    ''' </summary>
    Private Sub ChangeMnemonicsInOverhead(fields As Dictionary(Of String, String))
        For Each Field In fields.Keys
            For Each MySheet As IWorksheet In OverheadWorkbook.Worksheets
                If IsUserSheet(MySheet) Then
                    Continue For
                End If
                If MySheet.Cells("IV3").Text = "TEMPLATE" Then
                    Continue For
                End If
                MySheet.Unprotect("")
                If MySheet.Cells("IV2").Text = "LIST BOX" Then
                    If MySheet.Cells("IV4").Text = Field Then
                        ' An empty IV5 marks the list box that owns the field, so only that sheet
                        ' updates the stored profile columns of tab 'O' and forces overhead
                        ' re-initialization. Sheets with a non-empty IV5 only relabel IV4.
                        If MySheet.Cells("IV5").Text = "" Then
                            Using Cmd As New SQLiteCommand("Update UserProfileCols set SheetID2 = @NewMnemonic Where TabID = 'O' AND SheetID2 = @OldMnemonic", EstimateConnection)
                                Cmd.Parameters.AddWithValue("@NewMnemonic", fields(Field))
                                Cmd.Parameters.AddWithValue("@OldMnemonic", Field)
                                Cmd.ExecuteNonQuery()
                            End Using
                            MySheet.Cells("IV4").Value = fields(Field)
                            IsInitializedOvh = False
                            OverheadMustBeSaved = True
                        Else
                            MySheet.Cells("IV4").Value = fields(Field)
                        End If
                    End If
                End If
                If MySheet.Cells("IV2").Text = "LIST BOX" Then
                    If MySheet.Cells("B9").Text = Field Then
                        MySheet.Cells("B9").Value = fields(Field)
                    End If
                End If

                If MySheet.Cells("IV2").Text = "LIST BOX" Then
                    If MySheet.Cells("IV5").Text = Field Then
                        MySheet.Cells("IV5").Value = fields(Field)
                    End If
                End If

                ' The merged area of IV2 is read here, unlike the plain IV2 checks above. Only the
                ' listed sheet kinds have mnemonic headers in rows 7 and 8 across columns 2 to
                ' GetLastColumn.
                Select Case MySheet.Range("IV2").MergeArea.Text
                    Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW", "LIST BOX", "CURRENCIES", "FAMILIES", "PLANNER", "MANUFACTURERS", "SUPPLIERS", "USER DEFINED FIELDS", "WBS"
                        For ColumnPosition = 2 To GetLastColumn(MySheet)
                            If MySheet.Cells(7, ColumnPosition).Text = Field Then
                                MySheet.Cells(7, ColumnPosition).Value = fields(Field)
                                OverheadMustBeSaved = True
                                ' Renaming a column whose result feeds selling or cost factors, or
                                ' a slave list, clears IsInitializedOvh so the overhead is
                                ' rebuilt. Other column kinds only need saving.
                                Select Case GetColumnKind(MySheet, ColumnPosition)
                                    Case SortOfColumn.FreeColumnWhichReturnsSellingFactor, SortOfColumn.FreeColumnWhichReturnsCostFactor, SortOfColumn.SlaveList
                                        IsInitializedOvh = False
                                End Select
                            End If
                            Dim Value = MySheet.Cells(8, ColumnPosition).Text
                            ' Row 8 may carry trailing '#' marks. TrimEnd drops all of them for
                            ' the match, but only one is written back. With old "PRICE", new
                            ' "COST" and a cell holding "PRICE##", the cell becomes "COST#".
                            If Value.TrimEnd("#"c) = Field Then
                                If Value.EndsWith("#") Then
                                    MySheet.Cells(8, ColumnPosition).Value = fields(Field) & "#"
                                Else
                                    MySheet.Cells(8, ColumnPosition).Value = fields(Field)
                                End If
                                OverheadMustBeSaved = True
                            End If
                        Next ColumnPosition
                End Select
                MySheet.Protect("")
            Next
        Next
    End Sub

    Private Sub ChangeMinutesFieldsMnemonicsInWBS(fields As Dictionary(Of String, String))
        ' Mnemonic renames for the WBS side are handed to the WBS fields repository instead of
        ' being applied to sheets here.
        WbsFieldsRepository.UpdateWithChangedMnemonics(fields, "Admin", True)
    End Sub

#End Region

#Region "Subsets of fields functions"

    ''' <summary>
    ''' Renames a set of fields, identified by IV4, on material, workforce and timeframe sheets. For
    ''' each key, only the first matching non-template sheet is changed.
    ''' </summary>
    Private Sub ChangeSetOfFieldsInOverhead(SetOfFields As Dictionary(Of String, String))
        For Each Field In SetOfFields.Keys
            For Each MySheet As IWorksheet In OverheadWorkbook.Worksheets
                If IsUserSheet(MySheet) Then
                    Continue For
                End If
                MySheet.Unprotect("")
                Select Case MySheet.Cells("IV2").Text
                    Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW"
                        If MySheet.Cells("IV4").Text = Field AndAlso MySheet.Cells("IV3").Text <> "TEMPLATE" Then
                            MySheet.Cells("IV4").Value = SetOfFields(Field)
                            OverheadMustBeSaved = True
                            MySheet.Protect("")
                            ' The jump leaves the sheet loop as a break would, so the remaining
                            ' sheets are not checked for this key. The current sheet is
                            ' re-protected just before.
                            GoTo EndOfSelection
                        End If
                End Select
                MySheet.Protect("")
            Next MySheet
EndOfSelection:
        Next Field
    End Sub

#End Region

#Region "Methods dedicated to manage lines and columns"

    ''' <summary>
    ''' Returns the number of data rows in a sheet's first block, or 0 when the layout markers are
    ''' missing. The first data row is 12, or 14 on PLANNER sheets.
    ''' </summary>
    Public Function GetNbOfRows(MySheet As IWorksheet) As Integer
        Dim Row As Integer = 12
        Dim MyRange As IRange
        Dim LastRowFound As Integer

        If MySheet.Cells("IV2").Text = "PLANNER" Then
            Row = 14
        End If

        MyRange = Nothing
        LastRowFound = 0
        If MySheet.Cells("IV2").Text = "WBS" Then
            ' WBS sheets have a single block, so the count ends at the TOTAL OPTIONAL AREA marker
            ' in column index 255.
            MyRange = MySheet.Range(Row, 255, 65535, 255).Find("TOTAL OPTIONAL AREA", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, True)
            If MyRange IsNot Nothing Then
                LastRowFound = MyRange.Row
            Else
                Common.MyMsgBoxForAPI(My.Resources.Resources.TheLayoutIsWrong, MsgBoxStyle.Exclamation, "", Nothing)
                GoTo [Error]
            End If
        Else
            MyRange = MySheet.Range(Row, 255, 65535, 255).Find("TOTAL CORE ESTIMATE", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, True)
            If MyRange IsNot Nothing Then
                LastRowFound = MyRange.Row
                ' Non-WBS sheets hold three blocks of equal stride. With Row 12 and TOTAL CORE
                ' ESTIMATE at row 22, the stride is 22 - 9 = 13. TOTAL OVERHEAD TASK must then be
                ' at row 35 and TOTAL OPTIONAL AREA at row 48, giving 22 - 12 = 10 rows.
                If MySheet.Range(LastRowFound + (LastRowFound - (Row - 3)), 255).Text <> "TOTAL OVERHEAD TASK" Then
                    Common.MyMsgBoxForAPI(My.Resources.Resources.TheLayoutIsWrong, MsgBoxStyle.Exclamation, "", Nothing)
                    GoTo [Error]
                End If
                If MySheet.Range(LastRowFound + (LastRowFound - (Row - 3)) * 2, 255).Text <> "TOTAL OPTIONAL AREA" Then
                    Common.MyMsgBoxForAPI(My.Resources.Resources.TheLayoutIsWrong, MsgBoxStyle.Exclamation, "", Nothing)
                    GoTo [Error]
                End If
            Else
                Common.MyMsgBoxForAPI(My.Resources.Resources.TheLayoutIsWrong, MsgBoxStyle.Exclamation, "", Nothing)
                GoTo [Error]
            End If
        End If

        GetNbOfRows = LastRowFound - Row
        MySheet = Nothing
' Every layout failure shows a message and jumps here without setting the result, so the function
' returns 0, which callers such as SetNbOfRows treat as invalid.
[Error]:
    End Function

    ''' <summary>
    ''' Inserts rows StartRow to EndRow and fills them with formulas, not values, copied from
    ''' RowToCopyFrom. The copy covers columns 1 or 2 to GetLastColumn and the hidden helper columns
    ''' 238 to 254.
    ''' </summary>
    Public Sub InsertRowsAndAdaptFormulas(Sheet As IWorksheet, StartRow As Integer, EndRow As Integer, RowToCopyFrom As Integer)
        Dim LastColumn As Integer
        Dim FirstColumnToCopy As Integer = 0

        Sheet.Range(StartRow, 1, EndRow, 1).EntireRow.Insert(InsertShiftDirection.Down)
        LastColumn = GetLastColumn(Sheet)
        Select Case Sheet.Cells("IV2").Text
            Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW", "LIST BOX", "CURRENCIES"
                FirstColumnToCopy = 2
            Case Else
                FirstColumnToCopy = 1
        End Select
        ' On TIMEFRAMEW sheets, the source row itself is reset before copying. Column 5 gets the
        ' default row type and columns 2 to 4 are cleared, so the new rows start from that state.
        Select Case Sheet.Cells("IV2").Text
            Case "TIMEFRAMEW"
                Sheet.Cells(RowToCopyFrom, 5).Value = My.Resources.Resources.Overhead_RowType_0
                Sheet.Cells(RowToCopyFrom, 2, RowToCopyFrom, 4).ClearContents()
        End Select
        If LastColumn >= FirstColumnToCopy Then
            Sheet.Range(RowToCopyFrom, FirstColumnToCopy, RowToCopyFrom, LastColumn).Copy(Sheet.Range(StartRow, FirstColumnToCopy, EndRow, LastColumn), PasteType.Formulas, PasteOperation.None, False, False)
        End If
        Sheet.Range(RowToCopyFrom, 238, RowToCopyFrom, 254).Copy(Sheet.Range(StartRow, 238, EndRow, 254), PasteType.Formulas, PasteOperation.None, False, False)
        Sheet.Range(StartRow, 1, EndRow, 1).Rows.AutoFit()

        ' When a LIST BOX sheet has A10 set to True, every sheet sharing its IV4 field and having
        ' a non-empty IV5 gets the same insertion. This keeps those sheets' rows aligned with the
        ' list. The column range comes from the original sheet.
        If Sheet.Cells("IV2").Text = "LIST BOX" AndAlso Sheet.Cells("A10").Value = True Then
            For Each ListBoxSheet As IWorksheet In Sheet.Workbook.Worksheets
                If ListBoxSheet.Cells("IV4").Text = Sheet.Cells("IV4").Text Then
                    If ListBoxSheet.Cells("IV5").Text <> "" Then
                        ListBoxSheet.Unprotect("")
                        ListBoxSheet.Range(StartRow, 1, EndRow, 1).EntireRow.Insert(InsertShiftDirection.Down)
                        If LastColumn >= FirstColumnToCopy Then
                            ListBoxSheet.Range(RowToCopyFrom, FirstColumnToCopy, RowToCopyFrom, LastColumn).Copy(ListBoxSheet.Range(StartRow, FirstColumnToCopy, EndRow, LastColumn), PasteType.Formulas, PasteOperation.None, False, False)
                        End If
                        ListBoxSheet.Range(RowToCopyFrom, 238, RowToCopyFrom, 254).Copy(ListBoxSheet.Range(StartRow, 238, EndRow, 254), PasteType.Formulas, PasteOperation.None, False, False)
                        ListBoxSheet.Range(StartRow, 1, EndRow, 1).Rows.AutoFit()
                        ListBoxSheet.Protect("")
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Deletes the rows and shifts the rest up, then hides the row that moves into StartRow.
    ''' </summary>
    Private Sub DeleteRows(Sheet As IWorksheet, StartRow As Integer, EndRow As Integer)
        Sheet.Range(StartRow, 1, EndRow, 1).EntireRow.Delete(DeleteShiftDirection.Up)
        Sheet.Range(StartRow, 1).EntireRow.Hidden = True
    End Sub

    ''' <summary>
    ''' Resizes each of the three blocks to NbRows. The request is ignored unless NbRows is between
    ''' 2 and 2501 and the current layout is readable (count above 0). The block stride is count +
    ''' 3, matching GetNbOfRows.
    ''' </summary>
    Public Sub SetNbOfRows(Sheet As IWorksheet, NbRows As Integer)
        Dim StartRow As Integer = 0
        Dim EndRow As Integer = 0
        Dim AddedHeight As Integer = 11
        ' Row holding the DUPLICATE markers after resizing. For NbRows 15 it is 15*3 + 19 = 64, or
        ' 66 on PLANNER sheets.
        Dim AddedDuplicateHeight As Integer = NbRows * 3 + 19
        Dim DuplicationStartColumn As Integer = -1
        Dim DuplicationEndColumn As Integer = -1
        Dim ColumnPosition As Integer = 0

        If Sheet.Cells("IV2").Text = "PLANNER" Then
            AddedHeight += 2
            AddedDuplicateHeight += 2
        End If


        Dim CurrentNbOfRows As Integer = GetNbOfRows(Sheet)

        If NbRows >= 2 And NbRows <= 2501 And CurrentNbOfRows > 0 Then
            If NbRows > CurrentNbOfRows Then 'Insertion of rows
                Sheet.Unprotect("")
                ' Blocks are grown from the bottom up so that inserting into a lower block never
                ' shifts the rows used for a higher one. With 10 rows grown to 15, rows 47–51,
                ' 34–38 and 21–25 are inserted, copying from rows 37, 24 and 11.
                StartRow = CurrentNbOfRows + AddedHeight + 2 * (CurrentNbOfRows + 3)
                EndRow = StartRow + (NbRows - CurrentNbOfRows) - 1
                InsertRowsAndAdaptFormulas(Sheet, StartRow, EndRow, StartRow - CurrentNbOfRows)
                StartRow = CurrentNbOfRows + AddedHeight + (CurrentNbOfRows + 3)
                EndRow = StartRow + (NbRows - CurrentNbOfRows) - 1
                InsertRowsAndAdaptFormulas(Sheet, StartRow, EndRow, StartRow - CurrentNbOfRows)
                StartRow = CurrentNbOfRows + AddedHeight
                EndRow = StartRow + (NbRows - CurrentNbOfRows) - 1
                InsertRowsAndAdaptFormulas(Sheet, StartRow, EndRow, StartRow - CurrentNbOfRows)

                'Duplication of some cells
                DuplicationStartColumn = -1
                DuplicationEndColumn = -1
                ColumnPosition = 0
                ' Scans columns 0 to 254 for contiguous runs marked DUPLICATE. When a run ends,
                ' the values of each lower block's first data row are pasted down that block.
                Do
                    If Sheet.Range(AddedDuplicateHeight, ColumnPosition).Text = "DUPLICATE" Then
                        If DuplicationStartColumn = -1 Then
                            DuplicationStartColumn = ColumnPosition
                            DuplicationEndColumn = ColumnPosition
                        Else
                            DuplicationEndColumn = ColumnPosition
                        End If
                    Else
                        If DuplicationStartColumn > -1 And DuplicationEndColumn >= DuplicationStartColumn Then
                            ' For NbRows 15 and AddedHeight 11, row 29 is copied to rows 30–43 and
                            ' row 47 to rows 48–61. These are plain values, not formulas.
                            Sheet.Range(NbRows + AddedHeight + 3, DuplicationStartColumn, NbRows + AddedHeight + 3, DuplicationEndColumn).Copy(Sheet.Range(NbRows + AddedHeight + 4, DuplicationStartColumn, NbRows * 2 + AddedHeight + 2, DuplicationEndColumn), PasteType.Values, PasteOperation.None, False, False)
                            Sheet.Range(NbRows * 2 + AddedHeight + 6, DuplicationStartColumn, NbRows * 2 + AddedHeight + 6, DuplicationEndColumn).Copy(Sheet.Range(NbRows * 2 + AddedHeight + 7, DuplicationStartColumn, NbRows * 3 + AddedHeight + 5, DuplicationEndColumn), PasteType.Values, PasteOperation.None, False, False)
                        End If
                        DuplicationStartColumn = -1
                        DuplicationEndColumn = -1
                    End If
                    ColumnPosition += 1
                Loop Until ColumnPosition = 255
                Sheet.Protect("")
                ShowHideOverheadTaskRows(Sheet)
            ElseIf NbRows < CurrentNbOfRows Then  'Delete rows
                Sheet.Unprotect("")
                ' Deleting also works bottom-up and removes CurrentNbOfRows - NbRows rows per
                ' block. Going from 10 to 4 deletes rows 41–46, then 28–33, then 15–20.
                EndRow = CurrentNbOfRows + AddedHeight - 1 + 2 * (CurrentNbOfRows + 3)
                StartRow = EndRow - (CurrentNbOfRows - NbRows - 2) - 1
                DeleteRows(Sheet, StartRow, EndRow)
                EndRow = CurrentNbOfRows + AddedHeight - 1 + (CurrentNbOfRows + 3)
                StartRow = EndRow - (CurrentNbOfRows - NbRows - 2) - 1
                DeleteRows(Sheet, StartRow, EndRow)
                EndRow = CurrentNbOfRows + AddedHeight - 1
                StartRow = EndRow - (CurrentNbOfRows - NbRows - 2) - 1
                DeleteRows(Sheet, StartRow, EndRow)
                Sheet.Protect("")
                ShowHideOverheadTaskRows(Sheet)
            End If
        End If
    End Sub
    'This function returns the column count of used cells in the row 5 of the sheet
    Public Shared Function GetLastColumn(Sheet As IWorksheet) As Integer
        Dim ColumnPosition As Integer = 0
        Dim MyColumnCount As Integer = -1

        For ColumnPosition = 1 To 255
            ' Returns the index just before the [LAST_COLUMN] marker in row 5. A marker in column
            ' 20 gives 19.
            If Sheet.Range(5, ColumnPosition).Text = "[LAST_COLUMN]" Then
                MyColumnCount = ColumnPosition - 1
                Exit For
            End If
        Next
        ' A missing marker yields 0, and the damage warning is shown only for the workbook named
        ' Overhead.
        If MyColumnCount = -1 Then
            MyColumnCount = 0
            If Sheet.Workbook.Name = "Overhead" Then
                Common.MyMsgBoxForAPI(My.Resources.Resources.OverheadIsDamaged & vbCrLf & vbCrLf & My.Resources.Resources.MissingLastColumn6, MsgBoxStyle.Critical, "", Nothing)
            End If
        End If

        Return MyColumnCount
    End Function

    'This function returns the column at which we stop printing the overhead undeleted area (ex: Minutes field in timeframe sheet).
    Public Shared Function GetLastNonRemovableColumn(Sheet As IWorksheet) As Integer
        Dim MyColumnCount As Integer = -1
        Dim ColumnPosition As Integer = 0
        ' The LAST NON REMOVABLE COLUMN marker sits four rows below TOTAL OPTIONAL AREA. If it is
        ' not found, the result is 0.
        Dim LastRow As Integer = GetLastRow(Sheet) + 4
        Dim LastColumn As Integer = 0

        For ColumnPosition = 0 To 255
            If Sheet.Range(LastRow, ColumnPosition).Text = "LAST NON REMOVABLE COLUMN" Then
                LastColumn = ColumnPosition
                Exit For
            End If
        Next

        MyColumnCount = LastColumn

        Return MyColumnCount
    End Function

    'This function returns the last row of the template
    Public Shared Function GetLastRow(Sheet As IWorksheet) As Integer
        Dim MyRange As IRange
        ' Always searches from row 12, even on PLANNER sheets, for the first TOTAL OPTIONAL AREA
        ' in column index 255. Returns 0 when it is absent.
        MyRange = Sheet.Range(12, 255, 65535, 255).Find("TOTAL OPTIONAL AREA", Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, True)
        If MyRange IsNot Nothing Then
            GetLastRow = MyRange.Row
        Else
            If Sheet.Workbook.Name = "Overhead" Then
                Common.MyMsgBoxForAPI(My.Resources.Resources.OverheadIsDamaged & vbCrLf & vbCrLf & My.Resources.Resources.MissingTotalOptional, MsgBoxStyle.Critical, "", Nothing)
            End If
            GetLastRow = 0
        End If
    End Function

    Public Function GetColumnKind(Sheet As IWorksheet, ColumnPosition As Integer) As SortOfColumn
        Dim LastRow As Integer = GetLastRow(Sheet)
        ' Column kinds are tagged five rows below TOTAL OPTIONAL AREA. Empty or unrecognised tags
        ' count as native columns.
        Dim LastRowColumnKind As Integer = LastRow + 5
        Dim ColumnKind As String
        ColumnKind = Trim(Sheet.Range(LastRowColumnKind, ColumnPosition).Text)

        Select Case ColumnKind
            Case "FREE_SET"
                GetColumnKind = SortOfColumn.BelongsToOfAFreeSetOfField
            Case "FREE COL"
                GetColumnKind = SortOfColumn.FreeColumn
            Case "FREE COL RETURN"
                GetColumnKind = SortOfColumn.FreeColumnWhichReturnsSellingFactor
            Case "COST COL RETURN"
                GetColumnKind = SortOfColumn.FreeColumnWhichReturnsCostFactor
            Case "SLAVE LIST"
                GetColumnKind = SortOfColumn.SlaveList
            Case "USER COL"
                GetColumnKind = SortOfColumn.UserColumn
            Case Else
                GetColumnKind = SortOfColumn.NativeColumn
        End Select
    End Function
    ''' <summary>
    ''' Writes a column's kind tag at LastRow + 5. For cost-factor, selling-factor and slave-list
    ''' columns, it also writes a list box role at LastRow + 9. NativeColumn sets neither string, so
    ''' existing tags stay as they are.
    ''' </summary>
    Public Sub SetColumnKind(Sheet As IWorksheet, ColumnPosition As Integer, ColumnKind As SortOfColumn)
        Dim LastRow As Integer = GetLastRow(Sheet)
        Dim LastRowColumnKind As Integer = LastRow + 5
        Dim LastRowListBox As Integer = LastRow + 9
        Dim CheckSheetProtectionAtExit As Boolean = False
        Dim ColumnKindString As String = ""
        Dim ColumnListBoxString As String = ""

        ' Protection is restored at the end only if the sheet was protected on entry, so callers
        ' that already unprotected the sheet keep it unprotected.
        If Sheet.ProtectContents = True Then
            CheckSheetProtectionAtExit = True
            Sheet.Unprotect("")
        End If
        Select Case ColumnKind
            Case SortOfColumn.FreeColumnWhichReturnsCostFactor
                ColumnKindString = "COST COL RETURN"
                ColumnListBoxString = "CostFactor"
            Case SortOfColumn.FreeColumnWhichReturnsSellingFactor
                ColumnKindString = "FREE COL RETURN"
                ColumnListBoxString = "SellingFactor"
            Case SortOfColumn.FreeColumn
                ColumnKindString = "FREE COL"
            Case SortOfColumn.BelongsToOfAFreeSetOfField
                ColumnKindString = "FREE_SET"
            Case SortOfColumn.SlaveList
                ColumnKindString = "SLAVE LIST"
                ColumnListBoxString = "SlaveList"
            Case SortOfColumn.UserColumn
                ColumnKindString = "USER COL"
        End Select
        If ColumnKindString <> "" Then
            Sheet.Cells(LastRowColumnKind, ColumnPosition).Value = ColumnKindString
        End If
        If ColumnListBoxString <> "" Then
            Sheet.Cells(LastRowListBox, ColumnPosition).Value = ColumnListBoxString
        End If
        If CheckSheetProtectionAtExit = True Then
            Sheet.Protect("")
        End If
    End Sub
#End Region

End Class

End Namespace

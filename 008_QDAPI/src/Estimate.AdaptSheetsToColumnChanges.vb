' Reshapes sheets of the overhead workbook after a column definition changes. Timeframe sheets are
' found by the key in IV4 and their block of per-value columns grows or shrinks to match the
' header texts of the new field info. Each such sheet is then refilled and given duplicated edit
' columns, and a new sheet is inserted when no key matches. List-box sheets are created from a
' template or deleted together with their UserProfileCols rows in SQLite. Every edit runs between
' Unprotect("") and Protect(""), and ExtendTimeFrameSheetsWhenNeeded relies on marker texts in
' column IV (index 255).
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports QDAPI
Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports Qdv.CommonApi
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Microsoft.VisualBasic.PowerPacks
Imports ProjTask = QDAPI.ProjectHelper.ProjTask
Imports QDAPI.Prefs
Imports System.Security.Cryptography

Imports Task = System.Threading.Tasks.Task
Imports System.Threading.Tasks
Imports Qdv
Imports System.Data.Sql
Imports System.Data.SQLite
Imports System.Math

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "ModifySheetsDuetoColumnStructureModification"

    ''' <summary>
    ''' Adapts every overhead sheet whose IV4 holds SetOfField, so sheets keyed to the same field
    ''' set all stay in step; if none matches, a new timeframe sheet is created.
    ''' </summary>
    Public Sub AdaptTimeFrameSheet(ByVal SetOfField As String, Name As String, NewInfo As SetOfFieldInfo)
        Dim found As Boolean = False
        ' Paired with EndUpdate in the Finally block, so batched updating ends even when an edit
        ' throws.
        GetOverheadWorkbook().WorkbookSet.BeginUpdate()
        Try
            For Each sheet As SpreadsheetGear.IWorksheet In CType(GetOverheadWorkbook().Worksheets, IEnumerable)
                ' There is no Exit For, so every sheet carrying this key is adapted, not just the
                ' first.
                If sheet.Cells("IV4").Text = SetOfField Then
                    found = True
                    sheet.Unprotect("")
                    'Check if need to insert or delete some new columns
                    Dim lastnonremovablecolumn As Integer = GetLastNonRemovableColumn(sheet)
                    Dim lastcolumn As Integer = GetLastColumn(sheet)
                    Dim lastrow As Integer = GetLastRow(sheet)
                    ' Number of header texts for the new info: upper bound plus one, e.g. 4 texts
                    ' give 4; an empty array gives 0.
                    Dim cellstogather As Integer = SetPlannerCols.GetTextValuesForRow(NewInfo, EShowInHeader.UseDefault).GetUpperBound(0) + 1
                    If sheet.Cells("IV2").Text = "TIMEFRAMEM" Then
                        sheet.Cells(4, 8, 4, lastnonremovablecolumn).UnMerge()
                        ' The TIMEFRAMEM block starts at column 8 (I), so its width is
                        ' lastnonremovablecolumn - 7; e.g. a block ending at 12 spans 8..12, which
                        ' is 5 columns.
                        Dim lastnonrowcolumnfortimeframe As Integer = lastnonremovablecolumn - 7
                        If lastnonrowcolumnfortimeframe > cellstogather Then
                            'The number of columns has been decreased
                            sheet.Cells(0, 8 + cellstogather, 0, 7 + lastnonrowcolumnfortimeframe).EntireColumn.Delete()
                            ' Inserts as many columns as were deleted, starting two past the
                            ' shifted last column, so the sheet's total column count stays
                            ' unchanged.
                            Dim index As Integer = lastcolumn - (lastnonrowcolumnfortimeframe - cellstogather) + 2
                            sheet.Cells(0, index, 0, index + lastnonrowcolumnfortimeframe - cellstogather - 1).EntireColumn.Insert()
                        ElseIf lastnonrowcolumnfortimeframe < cellstogather Then
                            'The number of columns has been extended
                            sheet.Cells(0, lastcolumn + 2, 0, lastcolumn + 2 + cellstogather - lastnonrowcolumnfortimeframe - 1).EntireColumn.Delete()
                            sheet.Cells(0, lastnonremovablecolumn + 1, 0, lastnonremovablecolumn + 1 + cellstogather - lastnonrowcolumnfortimeframe - 1).EntireColumn.Insert()
                            ' When the block ended exactly at MaxViews, rows 0 to 2 of the new
                            ' columns get a transparent fill.
                            If lastnonremovablecolumn = MaxViews Then
                                sheet.Cells(0, lastnonremovablecolumn + 1, 2, lastnonremovablecolumn + 1 + cellstogather - lastnonrowcolumnfortimeframe - 1).Interior.Color = Colors.Transparent
                            End If
                        End If
                        ' Clears the row four below the last row before the block is rebuilt.
                        sheet.Cells(lastrow + 4, 0).EntireRow.ClearContents()
                        ' Receives the column after the block end as measured before the resize.
                        AdaptTimeFrameSheet(sheet, lastrow, lastnonremovablecolumn + 1, NewInfo)
                        ExtendTimeFrameSheetsWhenNeeded(sheet, True)
                    Else
                        'IF sheets were with MATERIAL CUMULATED are changed at once in code 
                        sheet.Cells(4, 12, 5, lastnonremovablecolumn).UnMerge()
                        ' The block starting at column 12 holds three equal groups, so the group
                        ' width is (last - 11) / 3; e.g. a last column of 26 gives 5.
                        Dim nbviews As Integer = (lastnonremovablecolumn - 11) / 3
                        If nbviews > cellstogather Then
                            'The number of columns has been decreased
                            sheet.Cells(0, 12 + nbviews * 2 + cellstogather, 0, 11 + nbviews * 3).EntireColumn.Delete()
                            sheet.Cells(0, 12 + nbviews * 1 + cellstogather, 0, 11 + nbviews * 2).EntireColumn.Delete()
                            sheet.Cells(0, 12 + nbviews * 0 + cellstogather, 0, 11 + nbviews * 1).EntireColumn.Delete()
                            ' Adds back three columns per removed view, two past the shifted last
                            ' column, to keep the total column count constant.
                            Dim index As Integer = lastcolumn - ((nbviews - cellstogather) * 3) + 2
                            sheet.Cells(0, index, 0, index + (nbviews - cellstogather) * 3 - 1).EntireColumn.Insert()
                        ElseIf nbviews < cellstogather Then
                            'the number of mnemonic has been extended
                            sheet.Cells(0, lastcolumn + 2, 0, lastcolumn + 2 + (cellstogather - nbviews) * 3 - 1).EntireColumn.Delete()
                            sheet.Cells(0, 12 + nbviews * 3, 0, (12 + nbviews * 3) + (cellstogather - nbviews - 1)).EntireColumn.Insert()
                            sheet.Cells(0, 12 + nbviews * 2, 0, (12 + nbviews * 2) + (cellstogather - nbviews - 1)).EntireColumn.Insert()
                            sheet.Cells(0, 12 + nbviews * 1, 0, (12 + nbviews * 1) + (cellstogather - nbviews - 1)).EntireColumn.Insert()
                        End If
                        sheet.Cells(lastrow + 4, 0).EntireRow.ClearContents()
                        AdaptTimeFrameSheet(sheet, lastrow, lastnonremovablecolumn + 1, NewInfo)
                        ExtendTimeFrameSheetsWhenNeeded(sheet, False)

                        'When info data were composed of integers and the datatype was changed into time
                        sheet.Cells(0, 5).EntireColumn.Hidden = (NewInfo.DataType = EDataType.Time)
                        sheet.Cells(0, 11).EntireColumn.Hidden = (NewInfo.DataType = EDataType.Time)
                        If NewInfo.DataType = EDataType.Time Then
                            'When entry was not in format as delivered by feeder set D
                            Dim rowstocopyformula As Integer = GetNbOfRows(sheet)
                            ' The range 11 To 11 + count is inclusive, so count + 1 rows of column
                            ' F receive the text of QDV_Names!D11.
                            For iLoop1 As Integer = 11 To 11 + rowstocopyformula
                                sheet.Cells(iLoop1, 5).Value = sheet.Workbook.Worksheets("QDV_Names").Cells("D11").Text
                            Next iLoop1
                        End If

                        'Reset value H1 of QDV_Names just to initiate the formula build once more
                        GetOverheadWorkbook.Worksheets("QDV_Names").Unprotect("")
                        GetOverheadWorkbook.Worksheets("QDV_Names").Cells("$H$1").Value = ""
                        GetOverheadWorkbook.Worksheets("QDV_Names").Protect("")
                        ' Runs after H1 is cleared, so nested-outline formulas are built against
                        ' the reset names sheet.
                        ImplementFormulasForNestedOutlines(sheet)
                    End If
                    sheet.Protect("")
                End If
            Next
            ' Reached only if no sheet key matched during the whole loop.
            If Not found Then
                InsertNewTimeFrameSheet(SetOfField, Name, NewInfo)
            End If
        Finally
            GetOverheadWorkbook().WorkbookSet.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether the rows after the optional-area total already carry the DUPLICATE and CAN
    ''' EDIT markers in the two or three edit columns. If they don't, it copies column A into those
    ''' columns, sizes them, moves the frozen split, writes the markers and links the subtotal rows
    ''' with formulas.
    ''' </summary>
    Private Sub ExtendTimeFrameSheetsWhenNeeded(ByRef Sheet As SpreadsheetGear.IWorksheet, ForMaterialTimeFrame As Boolean)
        Dim basecol As Integer = 0
        Dim edcol As String = ""
        Dim hourcol As String = ""
        Dim nbofcol As String = ""
        ' True uses D and E from index 3. False uses I, J and K from index 8, and only that layout
        ' has a third column.
        If ForMaterialTimeFrame Then
            basecol = 3
            edcol = "D"
            hourcol = "E"
        Else
            basecol = 8
            edcol = "I"
            hourcol = "J"
            nbofcol = "K"
        End If

        ' edcol is set in both branches, so this block always runs.
        If edcol <> "" Then
            ' Converts the used-range row count to a last row index, which assumes the used range
            ' starts at row 0.
            Dim lastrow As Integer = Sheet.UsedRange.RowCount - 1
            Dim alreadyduplicated As Boolean = False
            ' Scans upward to row 5 for the optional-area marker in column IV and stops at the
            ' first fully marked one.
            For iLoop1 As Integer = lastrow To 5 Step -1
                If Sheet.Cells(iLoop1, 255).Text = "TOTAL OPTIONAL AREA" Then
                    If nbofcol = "" Then
                        ' Both columns need DUPLICATE one row below the marker and CAN EDIT two
                        ' rows below; a partial set counts as not duplicated.
                        If Sheet.Cells(iLoop1 + 1, basecol).Text = "DUPLICATE" And
                           Sheet.Cells(iLoop1 + 2, basecol).Text = "CAN EDIT" And
                           (Sheet.Cells(iLoop1 + 1, basecol + 1).Text = "DUPLICATE" And
                            Sheet.Cells(iLoop1 + 2, basecol + 1).Text = "CAN EDIT") Then

                            alreadyduplicated = True
                            Exit For

                        End If
                    Else
                        'Check that the last line out of total optional area is duplicated 
                        If Sheet.Cells(iLoop1 + 1, basecol).Text = "DUPLICATE" And Sheet.Cells(iLoop1 + 2, basecol).Text = "CAN EDIT" _
                           And (Sheet.Cells(iLoop1 + 1, basecol + 1).Text = "DUPLICATE" And
                                Sheet.Cells(iLoop1 + 2, basecol + 1).Text = "CAN EDIT") _
                           And (Sheet.Cells(iLoop1 + 1, basecol + 2).Text = "DUPLICATE" And
                                Sheet.Cells(iLoop1 + 2, basecol + 2).Text = "CAN EDIT") Then

                            alreadyduplicated = True
                            Exit For

                        End If
                    End If
                End If
            Next iLoop1
            If Not alreadyduplicated Then
                'Copy the last line (formula)
                Sheet.Range("A6:A" & (lastrow + 1).ToString).Copy(Sheet.Range(edcol & "6:" & If(nbofcol = "", hourcol, nbofcol) & (lastrow + 1).ToString))
                Sheet.Range(edcol & "6:" & If(nbofcol = "", hourcol, nbofcol) & (lastrow + 1).ToString).HorizontalAlignment = HAlign.Center

                Sheet.Range(edcol & "1").EntireColumn.ColumnWidth = 10
                Sheet.Range(hourcol & "1").EntireColumn.ColumnWidth = 10
                If nbofcol = "" Then
                Else
                    Sheet.Range(nbofcol & "1").EntireColumn.ColumnWidth = 10
                End If


                ' Moves the split only if it still sits at basecol, placing it after the new
                ' columns: 3 becomes 5 and 8 becomes 11, with rows split at MaxViews.
                If Sheet.WindowInfo.Panes.Count >= 3 Then
                    If Sheet.WindowInfo.SplitColumns = basecol Then
                        Sheet.WindowInfo.SplitColumns = If(nbofcol = "", basecol + 2, basecol + 3)
                        Sheet.WindowInfo.SplitRows = MaxViews
                        Sheet.WindowInfo.FreezePanes = True
                    End If
                End If

                'Adapt the sub total
                Dim CoreRow As Integer = 0
                Dim OverheadRow As Integer = 0
                Dim OptionalRow As Integer = 0


                'I should retrieve each first line of sub-total
                For iLoop1 As Integer = 12 To Sheet.UsedRange.RowCount - 1
                    If Sheet.Cells(iLoop1, 255).Text = "TOTAL CORE ESTIMATE" Then
                        CoreRow = iLoop1
                    ElseIf Sheet.Cells(iLoop1, 255).Text = "TOTAL OVERHEAD TASK" Then
                        OverheadRow = iLoop1
                    ElseIf Sheet.Cells(iLoop1, 255).Text = "TOTAL OPTIONAL AREA" Then
                        OptionalRow = iLoop1
                    End If
                Next iLoop1
                ' The test reads OptionalRow, not iLoop1, so it either writes on the first pass
                ' and exits or runs through without writing anything.
                For iLoop1 As Integer = Sheet.UsedRange.RowCount - 1 To 5 Step -1
                    If Sheet.Cells(OptionalRow, 255).Text = "TOTAL OPTIONAL AREA" Then
                        ' The markers sit one, two and nine rows below the optional total in each
                        ' edit column, matching what the scan above checks.
                        Sheet.Cells(OptionalRow + 1, basecol).Value = "DUPLICATE"
                        Sheet.Cells(OptionalRow + 2, basecol).Value = "CAN EDIT"
                        Sheet.Cells(OptionalRow + 9, basecol).Value = "RatesEdit"
                        Sheet.Cells(OptionalRow + 1, basecol + 1).Value = "DUPLICATE"
                        Sheet.Cells(OptionalRow + 2, basecol + 1).Value = "CAN EDIT"
                        Sheet.Cells(OptionalRow + 9, basecol + 1).Value = "RatesEdit"

                        If nbofcol <> "" Then
                            Sheet.Cells(OptionalRow + 1, basecol + 2).Value = "DUPLICATE"
                            Sheet.Cells(OptionalRow + 2, basecol + 2).Value = "CAN EDIT"
                            Sheet.Cells(OptionalRow + 9, basecol + 2).Value = "RatesEdit"
                        End If

                        Exit For
                    End If
                Next iLoop1
                ' Each row between the core and overhead totals points back to a row offset by
                ' MaxViews; e.g. with CoreRow 20 and MaxViews 6, index 22 gets =D8.
                For iLoop1 As Integer = CoreRow + 2 To OverheadRow - 1
                    Sheet.Cells(iLoop1, basecol).Formula = "=" & edcol & (iLoop1 - CoreRow + MaxViews).ToString
                    Sheet.Cells(iLoop1, basecol + 1).Formula = "=" & hourcol & (iLoop1 - CoreRow + MaxViews).ToString
                    If nbofcol <> "" Then
                        Sheet.Cells(iLoop1, basecol + 2).Formula = "=" & nbofcol & (iLoop1 - CoreRow + MaxViews).ToString
                    End If

                Next iLoop1
                ' The same offset scheme applies between the overhead and optional totals.
                For iLoop1 As Integer = OverheadRow + 2 To OptionalRow - 1
                    Sheet.Cells(iLoop1, basecol).Formula = "=" & edcol & (iLoop1 - OverheadRow + MaxViews).ToString
                    Sheet.Cells(iLoop1, basecol + 1).Formula = "=" & hourcol & (iLoop1 - OverheadRow + MaxViews).ToString
                    If nbofcol <> "" Then
                        Sheet.Cells(iLoop1, basecol + 2).Formula = "=" & nbofcol & (iLoop1 - OverheadRow + MaxViews).ToString
                    End If

                Next iLoop1

                ' Re-merges the header cells over the edit columns; any error from merging is
                ' ignored.
                Try
                    If nbofcol <> "" Then
                        Sheet.Cells("I5:K5").UnMerge()
                        Sheet.Cells("I5:K5").Merge()
                    Else
                        Sheet.Cells("D5:E5").UnMerge()
                        Sheet.Cells("D5:E5").Merge()
                    End If

                Catch
                End Try


            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns Nothing when a sheet with this column id already exists or the template is missing.
    ''' Otherwise it copies ListBox_Template, tags the copy in IV4, renames it, protects it and
    ''' returns it.
    ''' </summary>
    Private Function InsertNewListBoxSheet(coldef As ColumnDefiner) As SpreadsheetGear.IWorksheet
        Dim ShownName As String = coldef.ShownFieldNameL("")
        ' Initialization runs before the busy flag is set, so it is outside the Finally reset.
        Initialize(False)
        Try
            ' The Finally block clears this flag on every exit, including the early Return
            ' Nothing.
            BusyInsertingSheetInOverhead = True
            For Each sheet As SpreadsheetGear.IWorksheet In CType(OverheadWorkbook.Worksheets, IEnumerable)
                If sheet.Cells("IV4").Text = coldef.ColumnId Then
                    'Already defined sheet
                    Return Nothing
                End If
            Next
            Dim sheet2copy As SpreadsheetGear.IWorksheet = OverheadWorkbook.Worksheets("ListBox_Template")
            If sheet2copy Is Nothing Then
            Else
                ' The copy is placed right after the template.
                Dim newsheet As SpreadsheetGear.IWorksheet = sheet2copy.CopyAfter(sheet2copy)
                newsheet.Unprotect("")
                ' A1 takes the copy's name as it stands before ChangeOverheadSheetName runs.
                newsheet.Range("A1").Value = newsheet.Name.ToUpper
                newsheet.Range("IV3").MergeArea.Value = ""
                newsheet.Range("IV4").MergeArea.Value = coldef.ColumnId
                newsheet.Visible = SpreadsheetGear.SheetVisibility.Visible
                ChangeOverheadSheetName(newsheet, ShownName, False, coldef.ColumnId, False)
                ShowHideOverheadTaskRows(newsheet)
                newsheet.Protect("")
                ' Cross-sheet formulas are rebuilt only after the new sheet is protected and fully
                ' tagged.
                BuildFormulasAcrossSheets()
                CheckReturnColumns(newsheet)
                OverheadMustBeSaved = True
                Return newsheet
            End If

        Finally
            BusyInsertingSheetInOverhead = False
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' For each mnemonic, deletes the first non-user LIST BOX sheet whose IV4 matches, together
    ''' with its UserProfileCols rows. Sheets that don't match are reprotected, and return columns
    ''' are checked once at the end.
    ''' </summary>
    Private Sub RemoveLists(Mnemonics As List(Of String))
        For Each mnemonic As String In Mnemonics
            For Each sheet As SpreadsheetGear.IWorksheet In CType(OverheadWorkbook.Worksheets, IEnumerable)
                If Not IsUserSheet(sheet) Then
                    sheet.Unprotect("")
                    If sheet.Cells("IV2").Text = "LIST BOX" AndAlso sheet.Cells("IV4").Text = mnemonic Then
                        Dim textosql As String = "Delete From UserProfileCols Where TabID = 'O' AND SheetID1 = 'LIST BOX' AND SheetID2 = @SheetID2"
                        ' The mnemonic is bound as a parameter, not joined into the SQL text.
                        Using cmdSQL1 As New SQLiteCommand(textosql, Me.EstimateConnection)
                            cmdSQL1.Parameters.AddWithValue("@SheetID2", mnemonic)
                            cmdSQL1.ExecuteNonQuery()
                        End Using
                        ' The sheet is removed only after the delete statement has run. Exit For
                        ' then stops iterating the worksheet collection that was just changed.
                        sheet.Delete()
                        OverheadMustBeSaved = True
                        Exit For
                    Else
                        sheet.Protect("")
                    End If
                End If

            Next
        Next
        CheckReturnColumns(Nothing)
    End Sub

#End Region

End Class


End Namespace

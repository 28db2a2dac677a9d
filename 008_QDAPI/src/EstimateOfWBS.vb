' Rebuilds the WBS sheet of the overhead workbook from the estimate's BoQ table and the WBS
' workbook, and writes summed custom-column totals into a worksheet as three named blocks.
' LoadWBSSheet first gives a random guid to each BoQ line of the current progress statement that
' has none. It then deletes, moves and inserts sheet rows so that column 246 lists the BoQ guids
' in screen order. Only after that does it copy each WBS line's values, outline level and styling
' onto the matching row, and it stops with a warning if a guid and a hex index disagree.
' LoadCustomColumns builds SQL sums over the minutes views returned by CreateMinutesView and fills
' base, overhead (hat) and options blocks; its writes and the named ranges it registers share one
' row layout. Both read shared estimate state such as ProgressStatement, VarColsMinutes and the
' estimate connection.
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports Qdv.CommonApi
Imports System.Data.SQLite
Imports LorsaTro.Common
Imports Stimulsoft.Report

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region "Overhead"
    ''' <summary>
    ''' Keeps the WBS sheet in step with the BoQ. Each sheet row is identified by the guid in column
    ''' 246, and data rows start at row index 12. The work runs inside Try, so every Exit Sub within
    ''' it still passes through Finally, which restores calculation and protection.
    ''' </summary>
    Public Sub LoadWBSSheet()

        If WBSInOverhead = False Then Exit Sub
        ' On an MTA thread the whole method runs again on a new STA thread, and this call blocks
        ' on Join and then returns without doing any work itself.
        If Threading.Thread.CurrentThread.GetApartmentState = Threading.ApartmentState.MTA Then 'The assignment of BOQGuids works only if this in unthreaded (STA)
            Dim MyThread As New Threading.Thread(AddressOf LoadWBSSheet) With {.Name = "LoadWBSSheet"}
            MyThread.SetApartmentState(Threading.ApartmentState.STA)
            MyThread.Start()
            MyThread.Join()
            Exit Sub
        End If


        Dim WBSSheet As IWorksheet = Nothing
        ' The sheet is found by the marker texts in IV3 and IV2, not by its name, and the first
        ' match is used. With no match the method ends before anything is changed.
        For Each sh As IWorksheet In GetOverheadWorkbook().Worksheets
            If sh.Cells("IV3").Text = "NATIVE" AndAlso sh.Cells("IV2").Text = "WBS" Then WBSSheet = sh : Exit For
        Next

        If WBSSheet Is Nothing Then Exit Sub

        ' The protection state is saved so that Finally re-protects the sheet only if it was
        ' protected on entry.
        Dim Prot As Boolean = WBSSheet.ProtectContents
        WBSSheet.Unprotect("")

        Dim Calc = GetOverheadWorkbook().WorkbookSet.Calculation
        Dim MyView As SpreadsheetGear.Windows.Forms.WorkbookView = Nothing


        Try

            GetOverheadWorkbook().WorkbookSet.BeginUpdate()
            ' Calculation is set to manual so that the many cell writes below do not trigger
            ' recalculation; the saved mode is put back in Finally.
            GetOverheadWorkbook().WorkbookSet.Calculation = SpreadsheetGear.Calculation.Manual

            RaiseEvent Progress(ProgressEvents.OverheadLoadSheet, WBSSheet.Name)
            Dim WBSValues As IValues = WBSSheet
            ' Each BoQ line of this progress statement with an empty guid gets 16 random bytes
            ' written as 32 hex characters, so that every line can be looked up by guid below.
            Dim cmd As New SQLite.SQLiteCommand("Update BOQ Set BOQGuid = HEX(RANDOMBLOB(16)) Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQGuid = ''", EstimateConnection)
            cmd.ExecuteNonQuery()

            Dim OldHexesName As New Dictionary(Of String, String)
            Dim OldHexesOrder As New List(Of String)

            ' Up to two passes read guid and hex index in screen order. On a duplicate guid both
            ' maps are cleared, EnsureBoQGuids and EnsureMinuteGuids run, and the second pass
            ' reads again. A pass that fills the maps ends the loop, and an empty BoQ ends it at
            ' once.
            For Index = 1 To 2
                cmd.CommandText = "Select BOQGuid, BOQHexIndex, BOQIsAnOption " & _
                                     "from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " " & _
                                     "AND BOQPosOnScreen >= 0 " & _
                                     "Order by BOQPosOnScreen"
                Dim da As New SQLiteDataAdapter(cmd)
                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count = 0 Then Exit For

                For Each ro As DataRow In dt.Rows
                    ' ContainsKey is checked first because Dictionary.Add throws on a repeated
                    ' key.
                    If OldHexesName.ContainsKey(ro(0)) Then
                        Common.MyMsgBoxForAPI(My.Resources.DuplicateGuids, MsgBoxStyle.Exclamation, My.Resources.General_Warning, Nothing)
                        EnsureBoQGuids()
                        EnsureMinuteGuids()
                        OldHexesName.Clear()
                        OldHexesOrder.Clear()
                        Exit For
                    End If
                    ' OldHexesName maps each guid to its hex index and is later used to check each
                    ' sheet row against the WBS line written into it. OldHexesOrder keeps the
                    ' guids in screen order and drives the row reordering.
                    OldHexesName.Add(ro(0), ro(1))
                    OldHexesOrder.Add(ro(0))
                Next
                If OldHexesName.Count > 0 Then Exit For
            Next

            Dim lastrow As Integer = GetLastRow(WBSSheet)
            Dim lastCol As Integer = GetLastColumn(WBSSheet)

            If lastrow > 13 Then
                ' Delete BOQ lines not anymore in the db
                Dim RowsToDelete As New List(Of Integer)
                ' The scan runs bottom-up from lastrow to 13 and collects, in descending order,
                ' the rows whose non-blank guid is no longer in the BoQ. lastrow drops by one for
                ' each collected row, so it still points at the last data row after the deletions.
                For Ind As Integer = lastrow To 13 Step -1
                    Dim Hex As String = WBSSheet.Cells(Ind, 246).Text
                    If Hex <> "" Then
                        If OldHexesName.ContainsKey(Hex) = False Then
                            RowsToDelete.Add(Ind)
                            lastrow -= 1
                        End If
                    End If
                Next

                ' Consecutive row numbers in the descending list are merged so that each run is
                ' deleted with one call. For rows 20, 19, 18 and 15, the inner loop stops at 15,
                ' rows 18 to 20 are deleted, the outer index skips past 18, and row 15 is deleted
                ' alone. Deleting from the bottom keeps the lower row numbers valid.
                For DeletedCount As Integer = 0 To RowsToDelete.Count - 1
                    Dim StartDel As Integer = RowsToDelete(DeletedCount)
                    Dim DeletedCount1 As Integer
                    For DeletedCount1 = DeletedCount + 1 To RowsToDelete.Count - 1
                        If RowsToDelete(DeletedCount1) <> StartDel - (DeletedCount1 - DeletedCount) Then Exit For
                    Next
                    Dim EndDel As Integer = RowsToDelete(DeletedCount1 - 1)
                    DeletedCount = DeletedCount1 - 1

                    WBSSheet.Cells(EndDel, 0, StartDel, 0).EntireRow.Delete()

                Next
            End If

            Dim ARangeInSheet As IRange = Nothing
            Dim OldRowIndex As Integer

            Dim MyWorksheet As IWorksheet = WBSSheet
            Dim calc1 = MyWorksheet.WorkbookSet.Calculation


            ' MovingPiece marks a pending run of BoQ guids that have no sheet row yet, kept as the
            ' range of their positions in OldHexesOrder. The run is passed to
            ' LoadWBSSheetInsertBlock when the next guid already on the sheet, or the end of the
            ' list, is reached.
            Dim MovingPiece As Boolean = False
            Dim MovingPieceInStart, MovingPieceInEnd As Integer
            For DBIndex = 0 To OldHexesOrder.Count - 1
                Dim Hex = OldHexesOrder(DBIndex)

                ' Database position N is expected at sheet row N + 12, less the length of the
                ' pending run, because those lines have no rows yet. With a pending run for
                ' positions 3 to 4, position 5 is looked for at row 15, not 17.
                OldRowIndex = DBIndex + 12
                If MovingPiece = True Then
                    OldRowIndex -= (MovingPieceInEnd - MovingPieceInStart + 1)
                End If
                'Skip as long as the hexes on screen are the same
                If WBSSheet.Cells(OldRowIndex, 246).Text = Hex Then
                    ' The guid is already in place, so the pending run in front of it is inserted
                    ' now.
                    If MovingPiece = True Then
                        LoadWBSSheetInsertBlock(WBSSheet,
                                        MovingPieceInStart,
                                        MovingPieceInEnd,
                                        lastrow,
                                        lastCol,
                                        OldHexesOrder)
                        MovingPiece = False
                    End If
                Else

                    ARangeInSheet = Nothing
                    Dim TopOfBoQ = OldRowIndex + 1
                    If lastrow >= TopOfBoQ Then

                        ' The guid is searched for below its expected row in column 246, matching
                        ' whole cell values only.
                        ARangeInSheet = WBSSheet.Range(TopOfBoQ, 246, lastrow, 246).Find(Hex, Nothing, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, True)

                    End If

                    If ARangeInSheet IsNot Nothing Then
                        Dim NewPos As Integer = ARangeInSheet.Row
                        ' Inserting the pending run first pushes both the found row and the target
                        ' row down by the run length.
                        If MovingPiece = True Then
                            LoadWBSSheetInsertBlock(WBSSheet,
                                        MovingPieceInStart,
                                        MovingPieceInEnd,
                                        lastrow,
                                        lastCol,
                                        OldHexesOrder)
                            NewPos += (MovingPieceInEnd - MovingPieceInStart + 1)
                            OldRowIndex += (MovingPieceInEnd - MovingPieceInStart + 1)
                            MovingPiece = False
                        End If

                        ' The row moves go through the command manager of a WorkbookView. The view
                        ' is created only the first time a move is needed and is disposed in
                        ' Finally.
                        If MyView Is Nothing Then
                            MyView = New SpreadsheetGear.Windows.Forms.WorkbookView(MyWorksheet.Workbook)
                        End If

                        ' The block grows while the next guids in OldHexesOrder sit on consecutive
                        ' rows after the found row, so lines that moved together are moved with
                        ' one set of commands.
                        Dim EndOfPiece As Integer = DBIndex + 1
                        Do While EndOfPiece < OldHexesOrder.Count
                            If WBSSheet.Range(NewPos + EndOfPiece - DBIndex, 246).Text = OldHexesOrder(EndOfPiece) Then
                                EndOfPiece += 1
                            Else
                                Exit Do
                            End If
                        Loop

                        Dim Len As Integer = EndOfPiece - DBIndex
                        Dim Text1 = WBSSheet.Cells(NewPos, 0).Text
                        Dim Text2 = WBSSheet.Cells(OldRowIndex, 0).Text

                        ' A move takes four commands. First Len empty rows are inserted at the
                        ' target, which pushes the found block to NewPos + Len; that block is then
                        ' cut, pasted into the empty rows, and the rows it left are deleted. For
                        ' Len 2, target 14 and found row 20: rows 14–15 are inserted, 22–23 are
                        ' cut and pasted into 14–15, and then 22–23 are deleted. A failed command
                        ' ends the method.
                        Dim MyCmd As New Commands.CommandRange.Insert(WBSSheet.Range(OldRowIndex, 0, OldRowIndex + Len - 1, 0).EntireRow)

                        If MyView.ActiveCommandManager.Execute(MyCmd) = False Then Exit Sub


                        Dim cmd1 = New Commands.CommandRange.Cut(WBSSheet.Range(NewPos + Len, 0, NewPos + Len + Len - 1, 0).EntireRow)

                        If MyView.ActiveCommandManager.Execute(cmd1) = False Then Exit Sub


                        Dim cmd2 = New Commands.CommandRange.Paste(WBSSheet.Range(OldRowIndex, 0, OldRowIndex + Len - 1, 0).EntireRow)

                        If MyView.ActiveCommandManager.Execute(cmd2) = False Then Exit Sub


                        Dim cmd3 = New Commands.CommandRange.Delete(WBSSheet.Range(NewPos + Len, 0, NewPos + Len + Len - 1, 0).EntireRow)

                        If MyView.ActiveCommandManager.Execute(cmd3) = False Then Exit Sub

                    Else
                        'The Hex has been deleted
                        If OldRowIndex > 12 Then
                            ' Past the first data row, a guid with no sheet row joins the pending
                            ' run when its position directly follows the run's end. Otherwise the
                            ' old run is inserted first and a new run starts at this position.
                            If MovingPiece = True Then
                                If MovingPieceInEnd = DBIndex - 1 Then
                                    MovingPieceInEnd = DBIndex
                                Else
                                    LoadWBSSheetInsertBlock(WBSSheet,
                                                            MovingPieceInStart,
                                                            MovingPieceInEnd,
                                                            lastrow,
                                                            lastCol,
                                                            OldHexesOrder)
                                    MovingPiece = False
                                End If
                            End If

                            If MovingPiece = False Then
                                MovingPiece = True
                                MovingPieceInEnd = DBIndex
                                MovingPieceInStart = DBIndex
                            End If
                        Else
                            ' At the first data row, the guid is written into column 246 of the
                            ' existing row instead of inserting a new row.
                            WBSSheet.Cells(OldRowIndex, 246).Value = Hex
                        End If
                    End If
                End If
            Next
            ' A run still pending at the end of the list is inserted after the last matched row.
            If MovingPiece = True Then
                LoadWBSSheetInsertBlock(WBSSheet,
                                        MovingPieceInStart,
                                        MovingPieceInEnd,
                                        lastrow,
                                        lastCol,
                                        OldHexesOrder)
                MovingPiece = False
            End If


            ' The first WBS sheet holds one line per WBS row from row index 2. The second
            ' describes columns from index 26: the kind in row 0, an overhead-sheet column in row
            ' 1, and the field and two sub names in rows 7 to 9.
            Dim WBSOverhead = GetWBSWorkbook.Worksheets(0)
            Dim WBSTable = GetWBSWorkbook.Worksheets(1)

            Dim WBSOverheadValues As IValues = WBSOverhead
            Dim WBSTableValues As IValues = WBSTable

            Dim FieldNotInWbs As New List(Of Integer)
            Dim FieldsThatAreReadOnly As New List(Of Integer)
            Dim FieldsInWBS As New Dictionary(Of Integer, Integer)
            Dim FieldsInWBSThatHaveSubs As New Dictionary(Of Integer, Integer)
            Dim subChecksToDo As New List(Of Integer)
            Dim IsMinutesIndex As Integer = -1
            Dim IsOptionIndex As Integer = -1

            ' Each WBS sheet column is classified by its header in row 7, with sub names in rows 8
            ' and 9. #Level# and #HexIndex# read the fixed overhead columns 222 and 220; other
            ' fields are matched against the WBS table to find the source of their values.
            For MyFieldId = 0 To lastCol
                If WBSSheet.Cells(7, MyFieldId).Text = "#FreeField#" OrElse WBSSheet.Cells(lastrow + 2, MyFieldId).Text = "CAN EDIT" Then
                    FieldsThatAreReadOnly.Add(MyFieldId)
                ElseIf WBSSheet.Cells(7, MyFieldId).Text = "#IsOption#" Then
                    IsOptionIndex = MyFieldId
                ElseIf WBSSheet.Cells(7, MyFieldId).Text = "#IsMinute#" Then
                    IsMinutesIndex = MyFieldId
                ElseIf WBSSheet.Cells(7, MyFieldId).Text = "#Level#" Then
                    FieldsInWBS.Add(MyFieldId, 222)
                ElseIf WBSSheet.Cells(7, MyFieldId).Text = "#HexIndex#" Then
                    FieldsInWBS.Add(MyFieldId, 220)
                Else
                    Dim MyField As String = WBSSheet.Cells(7, MyFieldId).Text
                    Dim MySub1 As String = WBSSheet.Cells(8, MyFieldId).Text
                    Dim Mysub2 As String = WBSSheet.Cells(9, MyFieldId).Text

                    Dim FieldInWBSTrue As Boolean = False
                    Dim UserIndex As Integer = -1
                    ' The scan stops at the first blank kind in row 0. A Condensed match on the
                    ' field alone reads from the overhead column stored in row 1. A match on the
                    ' field and both sub names reads from this table column. The first User column
                    ' for the field is kept as a fallback. CreateWBSMnemonics runs when a
                    ' Condensed column has no row 7 text, before that column is compared.
                    For VarColsIndex As Integer = 26 To 255
                        If WBSTable.Cells(0, VarColsIndex).Text = "" Then Exit For
                        If WBSTable.Cells(0, VarColsIndex).Text = "Condensed" AndAlso WBSTable.Cells(7, VarColsIndex).Text = "" Then
                            CreateWBSMnemonics(WBSWorkbook)
                        End If
                        If WBSTable.Cells(7, VarColsIndex).Text = MyField And WBSTable.Cells(0, VarColsIndex).Text = "Condensed" Then
                            'The field is in the minimum condensed view in the WBS, alright
                            FieldsInWBS.Add(MyFieldId, WBSTable.Cells(1, VarColsIndex).Value)
                            FieldInWBSTrue = True
                            Exit For
                        ElseIf WBSTable.Cells(7, VarColsIndex).Text = MyField And WBSTable.Cells(8, VarColsIndex).Text = MySub1 And WBSTable.Cells(9, VarColsIndex).Text = Mysub2 Then
                            FieldsInWBSThatHaveSubs.Add(MyFieldId, VarColsIndex)
                            If VarColsMinutes.ContainsKey(MyField) Then
                                ' Fields whose definition has ListBox 5 are marked so that the
                                ' bracketed price is stripped from their text when it is copied.
                                If VarColsMinutes(MyField).ListBox = 5 Then
                                    subChecksToDo.Add(MyFieldId)
                                End If
                            End If
                            FieldInWBSTrue = True
                            Exit For
                        ElseIf WBSTable.Cells(7, VarColsIndex).Text = MyField And WBSTable.Cells(0, VarColsIndex).Text = "User" AndAlso UserIndex = -1 Then
                            UserIndex = VarColsIndex
                        End If

                    Next
                    ' Without a Condensed or a full sub match, the first User column is used. A
                    ' field with neither gets #N/A on every row.
                    If FieldInWBSTrue = False Then
                        If UserIndex <> -1 Then
                            FieldsInWBSThatHaveSubs.Add(MyFieldId, UserIndex)
                            If VarColsMinutes.ContainsKey(MyField) Then
                                If VarColsMinutes(MyField).ListBox = 5 Then
                                    subChecksToDo.Add(MyFieldId)
                                End If
                            End If
                        Else
                            FieldNotInWbs.Add(MyFieldId)
                        End If
                    End If
                End If
            Next

            Dim RowIndex As Integer = 12
            Dim MaxLevel As Integer = 0

            ' WBS lines from row index 2 are written onto sheet rows from 12 onward, one to one.
            ' The loop ends at the first line with no column 220 cell, or when the sheet has no
            ' next row.
            For IndexOfHexes As Integer = 2 To 65535

                If WBSOverheadValues(IndexOfHexes, 220) Is Nothing Then Exit For
                Dim aHexIndex As String = WBSOverheadValues(IndexOfHexes, 220).Text
                If aHexIndex Is Nothing Then Exit Sub

                Dim SubIndex1 As Integer = -1
                Dim SubIndex2 As Integer = -1
                ' Columns 226 and 228 hold 1-based row numbers into the WBS table and are made
                ' 0-based here. They are read only when some field takes its value from the table.
                If FieldsInWBSThatHaveSubs.Count > 0 Then
                    SubIndex1 = WBSOverheadValues(IndexOfHexes, 226).Number - 1
                    SubIndex2 = WBSOverheadValues(IndexOfHexes, 228).Number - 1
                End If

                Dim HexLine As String = WBSOverheadValues(IndexOfHexes, 220).Text
                Dim IsAnOption As Boolean = (WBSOverheadValues(IndexOfHexes, 224).Number > 0)
                Dim IsVisible As Boolean = (WBSOverheadValues(IndexOfHexes, 221).Number = 1)

                Dim HexInScreen = WBSValues(RowIndex, 246).Text

                ' The guid on this sheet row must map to the same hex index as this WBS line; if
                ' not, rows and lines are out of step and the method stops with a warning. The
                ' indexer expects the guid to be one of those loaded above.
                If OldHexesName(HexInScreen) <> HexLine Then
                    Common.MyMsgBoxForAPI(My.Resources.AMismatchOccured, MsgBoxStyle.Exclamation, "", Nothing)
                    Exit Sub
                End If


                For Each cplt In FieldsInWBS
                    Dim Col1 As Integer = cplt.Key
                    Dim Col2 As Integer = cplt.Value

                    ' Text values get a leading apostrophe and other values are copied as they
                    ' are. The number format is copied in both cases.
                    If WBSOverhead.Cells(IndexOfHexes, Col2).ValueType = SpreadsheetGear.ValueType.Text Then
                        WBSSheet.Cells(RowIndex, Col1).Value = "'" & WBSOverhead.Cells(IndexOfHexes, Col2).Value
                    Else
                        WBSSheet.Cells(RowIndex, Col1).Value = WBSOverhead.Cells(IndexOfHexes, Col2).Value
                    End If
                    WBSSheet.Cells(RowIndex, Col1).NumberFormat = WBSOverhead.Cells(IndexOfHexes, Col2).NumberFormat
                Next
                ' The WBS line's outline level is copied so that the sheet groups its rows in the
                ' same way.
                WBSSheet.Cells(RowIndex, 0).EntireRow.OutlineLevel = WBSOverhead.Cells(IndexOfHexes, 0).EntireRow.OutlineLevel
                MaxLevel = System.Math.Max(MaxLevel, WBSOverhead.Cells(IndexOfHexes, 0).EntireRow.OutlineLevel)

                For Each cplt In FieldsInWBSThatHaveSubs
                    Dim Col1 As Integer = cplt.Key
                    Dim Col2 As Integer = cplt.Value

                    'Translation if the Montage field is empty
                    Dim RowNumber As Integer = SubIndex1
                    If SubIndex2 > -1 AndAlso WBSTable.Cells(SubIndex2, Col2).Text <> "" Then
                        RowNumber = SubIndex2
                    End If

                    ' For marked fields, the text from the last " [" onward is dropped along with
                    ' trailing spaces, so "Pump [120.00]" becomes "Pump". Text with no " [" is
                    ' kept whole.
                    If subChecksToDo.Contains(cplt.Key) Then
                        Dim WbsText As String = WBSTable.Cells(RowNumber, Col2).Text
                        Dim indexOfPrice = WbsText.LastIndexOf(" [")
                        If indexOfPrice > -1 Then
                            WbsText = WbsText.Substring(0, indexOfPrice).TrimEnd
                        End If
                        WBSSheet.Cells(RowIndex, cplt.Key).Value = WbsText
                    Else
                        If WBSTable.Cells(RowNumber, Col2).ValueType = SpreadsheetGear.ValueType.Text Then
                            WBSSheet.Cells(RowIndex, cplt.Key).Value = "'" & WBSTable.Cells(RowNumber, Col2).Value
                        Else
                            WBSSheet.Cells(RowIndex, cplt.Key).Value = WBSTable.Cells(RowNumber, Col2).Value
                        End If
                    End If
                    ' Except for the text format @, parentheses are stripped from the number
                    ' format and put back only on option lines, and never for table column 2. For
                    ' an option, both "(#,##0.00)" and "#,##0.00" end as "(#,##0.00)".
                    Dim NF As String = WBSTable.Cells(RowNumber, Col2).NumberFormat
                    If NF <> "@" Then
                        NF = NF.TrimStart("(").TrimEnd(")")
                        If IsAnOption = True And Col2 <> 2 Then
                            NF = "(" & NF & ")"
                        End If
                    End If
                    WBSSheet.Cells(RowIndex, cplt.Key).NumberFormat = NF
                Next

                For Each sub1 In FieldNotInWbs
                    WBSSheet.Cells(RowIndex, sub1).Formula = "=NA()"
                Next

                ' The optional marker columns get 1 or 0 with format "0": the minute column from
                ' the visibility flag in column 221, and the option column from column 224.
                If IsMinutesIndex >= 0 Then
                    WBSSheet.Cells(RowIndex, IsMinutesIndex).Value = If(IsVisible = True, 1, 0)
                    WBSSheet.Cells(RowIndex, IsMinutesIndex).NumberFormat = "0"
                End If

                If IsOptionIndex >= 0 Then
                    WBSSheet.Cells(RowIndex, IsOptionIndex).Value = If(IsAnOption = True, 1, 0)
                    WBSSheet.Cells(RowIndex, IsOptionIndex).NumberFormat = "0"
                End If

                WBSSheet.Cells(RowIndex, 245).Value = HexLine 'Needed to detect if is an option or not.
                ' Lines not flagged as visible in column 221 are shown in bold.
                If IsVisible Then
                    WBSSheet.Cells(RowIndex, 0, RowIndex, lastCol).Font.Bold = False
                Else
                    WBSSheet.Cells(RowIndex, 0, RowIndex, lastCol).Font.Bold = True
                End If

                ' Option lines get a solid light-blue fill with dark-blue italic text. All other
                ' lines are reset to a white fill and black text, so a line that stops being an
                ' option loses this styling.
                WBSSheet.Cells(RowIndex, 0, RowIndex, lastCol).Interior.Color = If(IsAnOption = True, Colors.LightBlue, Colors.White)
                WBSSheet.Cells(RowIndex, 0, RowIndex, lastCol).Interior.Pattern = If(IsAnOption = True, 1, 0)
                WBSSheet.Cells(RowIndex, 0, RowIndex, lastCol).Font.Color = If(IsAnOption = True, Colors.DarkBlue, Colors.Black)
                WBSSheet.Cells(RowIndex, 0, RowIndex, lastCol).Font.Italic = IsAnOption

                RowIndex += 1
                ' A row with no cell in column 246 ends the method, which then runs Finally.
                If WBSValues(RowIndex, 246) Is Nothing Then Exit Sub

            Next

        Finally
            ' Runs after every exit from Try, including the early Exit Sub calls. It ends the
            ' batch update, restores the saved calculation mode, recalculates, re-protects the
            ' sheet if needed and disposes the view if one was created.
            GetOverheadWorkbook().WorkbookSet.EndUpdate()
            GetOverheadWorkbook().WorkbookSet.Calculation = Calc
            GetOverheadWorkbook().WorkbookSet.Calculate()
            If Prot = True Then
                WBSSheet.Protect("")
            End If
            If MyView IsNot Nothing Then
                MyView.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes per-field totals for numeric minutes fields into three blocks of rows: base from row
    ''' 11, then overhead (hat), then options. Each block has MaxIndex rows. Column 0 holds the
    ''' field id, column 1 its shown name, columns 2 and 3 YES or NO for cost and selling price, and
    ''' column 4 the total.
    ''' </summary>
    Private Sub LoadCustomColumns(worksheet As IWorksheet,
                                  Selling As Boolean)

        Dim QuantityForOptions As String = ""
        Dim QuantityForCostAndSellingPrice As String = ""

        ' In database-of-estimate mode, lines with the Y task index use QuantityInBase instead of
        ' the BoQ internal quantity, divided by Quantity in the plain-sum expression. All other
        ' lines use BoQInternalQuantity, multiplied by Quantity for cost and selling-price fields.
        If Me.DatabaseOfEstimate = True Then
            QuantityForOptions = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase/Quantity ELSE BoQInternalQuantity END"
            QuantityForCostAndSellingPrice = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase ELSE BoQInternalQuantity * Quantity END"
        Else
            QuantityForOptions = "BoQInternalQuantity"
            QuantityForCostAndSellingPrice = "BoQInternalQuantity * Quantity"
        End If

        Dim ws As IValues = worksheet

        Dim FieldList As New List(Of String)
        Dim SumLines As New SortedList(Of String, String)

        Dim ColumnsPosition As New Dictionary(Of String, Integer)

        ' Only FixedNumber fields from DataMinutesExtended or ListBox are summed. Cost and
        ' selling-price fields use the cost quantity expression; other fields are summed only when
        ' NeedsSum is set, and they use the options expression. ColumnsPosition starts each field
        ' at 0 and is passed to CreateMinutesView; below, a field is queried only from the view
        ' whose index matches its entry.
        For Each MyField In VarColsMinutes.Values
            If MyField.FromWhichTable = FromWhichTableEnum.DataMinutesExtended _
                            OrElse MyField.FromWhichTable = FromWhichTableEnum.ListBox Then
                If MyField.FieldFormat = FieldFormat.FixedNumber Then

                    If MyField.IsPartOfCostPerUnit <> SpreadOrSum.NoSpread _
                        Or MyField.IsPartOfSellingPricePerUnit <> SpreadOrSum.NoSpread Then
                        SumLines.Add(MyField.ColumnId, "SUM(" & QuantityForCostAndSellingPrice & " * " & MyField.ColumnId & ")")
                        ColumnsPosition.Add(MyField.ColumnId, 0)
                        FieldList.Add(MyField.ColumnId)
                    Else
                        If MyField.NeedsSum = True Then
                            SumLines.Add(MyField.ColumnId, "SUM(" & QuantityForOptions & " * " & MyField.ColumnId & ")")
                            ColumnsPosition.Add(MyField.ColumnId, 0)
                            FieldList.Add(MyField.ColumnId)
                        End If
                    End If
                End If
            End If
        Next

        Dim MaxIndex As Integer = 3

        Dim LinesIndex = 11

        ' Each block keeps at least three rows, even when there are fewer fields.
        If FieldList.Count > 3 Then MaxIndex = FieldList.Count


        SetNbOfRows(worksheet, MaxIndex)

        ' Names are prefixed with the IV2 text, with spaces turned into underscores. Each block
        ' gets an Items range over column 0 and a Global range over columns 0 to 255. With five
        ' fields, base covers rows 11–15, overhead 19–23 and options 27–31, with three rows
        ' between blocks.
        AddToName(worksheet.Cells("IV2").Text.Replace(" ", "_") & "_Items_Range_Base",
                  "='" & worksheet.Name & "'!" & worksheet.Cells(LinesIndex, 0, LinesIndex + MaxIndex - 1, 0).Address,
                  EstimateWorkbook)
        AddToName(worksheet.Cells("IV2").Text.Replace(" ", "_") & "_Global_Range_Base",
                  "='" & worksheet.Name & "'!" & worksheet.Cells(LinesIndex, 0, LinesIndex + MaxIndex - 1, 255).Address,
                  EstimateWorkbook)

        LinesIndex += (MaxIndex + 3)

        AddToName(worksheet.Cells("IV2").Text.Replace(" ", "_") & "_Items_Range_Overhead",
                  "='" & worksheet.Name & "'!" & worksheet.Cells(LinesIndex, 0, LinesIndex + MaxIndex - 1, 0).Address,
                  EstimateWorkbook)
        AddToName(worksheet.Cells("IV2").Text.Replace(" ", "_") & "_Global_Range_Overhead",
                  "='" & worksheet.Name & "'!" & worksheet.Cells(LinesIndex, 0, LinesIndex + MaxIndex - 1, 255).Address,
                  EstimateWorkbook)

        LinesIndex += (MaxIndex + 3)

        AddToName(worksheet.Cells("IV2").Text.Replace(" ", "_") & "_Items_Range_Options",
                  "='" & worksheet.Name & "'!" & worksheet.Cells(LinesIndex, 0, LinesIndex + MaxIndex - 1, 0).Address,
                  EstimateWorkbook)
        AddToName(worksheet.Cells("IV2").Text.Replace(" ", "_") & "_Global_Range_Options",
                  "='" & worksheet.Name & "'!" & worksheet.Cells(LinesIndex, 0, LinesIndex + MaxIndex - 1, 255).Address,
                  EstimateWorkbook)

        ' The first three rows of each block are reset to an empty line with NO flags and a zero
        ' total, which is what remains when no field is summed.
        For LineIndex = 11 To 13
            ws.SetText(LineIndex, 0, "")
            ws.SetText(LineIndex, 1, "")
            ws.SetText(LineIndex, 2, "NO")
            ws.SetText(LineIndex, 3, "NO")
            ws.SetNumber(LineIndex, 4, 0)
            ws.SetNumber(LineIndex + MaxIndex + 3, 4, 0)
            ws.SetNumber(LineIndex + MaxIndex * 2 + 6, 4, 0)
        Next

        If SumLines.Count > 0 Then
            ' These view columns are the ones that the sum expressions, the hat and options
            ' rewrites, and the filters below refer to.
            Dim ExploitingViews As New List(Of String) From {
                "Quantity",
                "QuantityInBase",
                "QuantityInBaseOfOptions",
                "QuantityInBaseFromHat",
                "ReferenceToInternalArticle",
                "BOQInternalQuantity",
                "BOQInternalQuantityWithOptions"
                }

            Dim ViewNames = CreateMinutesView(ViewType.Normal, ColumnsPosition, "CustomColumns", KindAndNames.MnemonicOnly, ProgressiveRenumber(), False, ExploitingViews)

            Dim RowIndex As Integer = 11

            Dim sqlSelectCommand As String = "SELECT "

            ' Rows follow FieldList order, one row per field. The row index advances for every
            ' field, so the totals written for each view land on the same rows in every block.
            For Each MyField In FieldList
                If SumLines.ContainsKey(MyField) = True Then
                    Dim MyDefiner = VarColsMinutes(MyField)
                    ws.SetText(RowIndex, 0, MyDefiner.ColumnId)
                    ws.SetText(RowIndex, 1, MyDefiner.ShownName)
                    ws.SetText(RowIndex, 2, "NO")
                    ws.SetText(RowIndex, 3, "NO")
                    ws.SetNumber(RowIndex, 4, 0)
                    ws.SetNumber(RowIndex + MaxIndex + 3, 4, 0)
                    ws.SetNumber(RowIndex + MaxIndex * 2 + 6, 4, 0)

                    ' The flags are switched to YES, over the NO defaults, for fields that feed
                    ' cost or selling price per unit.
                    If MyDefiner.IsPartOfCostPerUnit <> SpreadOrSum.NoSpread Then ws.SetText(RowIndex, 2, "YES")
                    If MyDefiner.IsPartOfSellingPricePerUnit <> SpreadOrSum.NoSpread Then ws.SetText(RowIndex, 3, "YES")

                    sqlSelectCommand &= SumLines(MyField) & " AS " & MyField & ","
                End If
                RowIndex += 1
            Next
            ' Each view gets its own SELECT of the sums for the fields assigned to it, with the
            ' trailing comma trimmed. The aggregate returns one row, which is read once.
            For ViewIndex = 0 To ViewNames.Count - 1
                Dim ViewName As String = ViewNames(ViewIndex).ViewName

                sqlSelectCommand = "SELECT "
                For Each MySumLine In ColumnsPosition.Keys
                    If ColumnsPosition(MySumLine) = ViewIndex Then
                        sqlSelectCommand &= SumLines(MySumLine) & " AS " & MySumLine & ","
                    End If
                Next
                sqlSelectCommand = sqlSelectCommand.Trim(CChar(","))

                sqlSelectCommand &= " FROM " & ViewName & " m "

                ' The Z task index is left out here, and the Y task index outside database-of-estimate
                ' mode. In that mode the lines referencing its articles are left out instead, as their
                ' quantities are counted on the Y lines. The options query below inherits the filter.
                Dim WhereClause As String = " WHERE linenumber > 0 AND m.ProgressStatementItBelongs = " & ProgressStatement & " AND TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'" & If(Me.DatabaseOfEstimate, " AND ReferenceToInternalArticle = ''", " AND TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY'")
                Dim FinalSqlSelectCommand As String = sqlSelectCommand & WhereClause
                Dim myReader = GetReader(FinalSqlSelectCommand)


                If myReader.HasRows Then
                    myReader.Read()
                    RowIndex = 11

                    For Each MyField In FieldList
                        If ColumnsPosition.ContainsKey(MyField) AndAlso ColumnsPosition(MyField) = ViewIndex Then
                            ' Totals go into column 4 of the base block at the field's row. Fields
                            ' that belong to other views are skipped, but they still advance the
                            ' row.
                            SetNumberInSheet(ws, RowIndex, 4, ReadDouble(myReader, MyField))
                        End If
                        RowIndex += 1
                    Next
                End If
                myReader.Close()

                ' Lines with the Z task index are summed only into the overhead block, and only
                ' when Hat is set, using the quantity from the hat. In database-of-estimate mode the
                ' Y lines add their hat quantity, and the lines referencing them are left out.
                If Hat = True Then
                    WhereClause = " WHERE linenumber > 0 AND m.ProgressStatementItBelongs = " & ProgressStatement & If(Me.DatabaseOfEstimate, " AND ReferenceToInternalArticle = '' AND TaskIndex IN ('ZZZZZZZZZZZZZZZZZZZZZZZZ','YYYYYYYYYYYYYYYYYYYYYYYY')", " AND TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'")
                    ' The hat query reuses the select list with QuantityInBase renamed to
                    ' QuantityInBaseFromHat, so only expressions that mention QuantityInBase
                    ' change. Its results go into the overhead block, which starts at row 11 +
                    ' MaxIndex + 3.
                    Dim hatSelectCommand As String = sqlSelectCommand.Replace("QuantityInBase", "QuantityInBaseFromHat")

                    hatSelectCommand &= WhereClause
                    myReader = GetReader(hatSelectCommand)


                    If myReader.HasRows Then
                        myReader.Read()
                        RowIndex = 11 + MaxIndex + 3

                        For Each MyField In FieldList
                            If ColumnsPosition.ContainsKey(MyField) AndAlso ColumnsPosition(MyField) = ViewIndex Then
                                SetNumberInSheet(ws, RowIndex, 4, ReadDouble(myReader, MyField))
                            End If
                            RowIndex += 1
                        Next
                    End If
                    myReader.Close()
                End If


                ' Every BoQInternalQuantity becomes the difference from
                ' BOQInternalQuantityWithOptions, so only the quantity added by options is summed:
                ' a line with 10 with options and 7 without counts 3. Replace is case-sensitive,
                ' so the inserted BOQInternalQuantityWithOptions is not rewritten.
                Dim OptionSqlSelectCommand = FinalSqlSelectCommand.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)")

                ' QuantityInBase then becomes QuantityInBaseOfOptions, and the results go into the
                ' options block, which starts at row 11 + MaxIndex * 2 + 6.
                OptionSqlSelectCommand = OptionSqlSelectCommand.Replace("QuantityInBase", "QuantityInBaseOfOptions")

                myReader = GetReader(OptionSqlSelectCommand)

                If myReader.HasRows Then
                    myReader.Read()
                    RowIndex = (11 + MaxIndex * 2 + 6)

                    For Each MyField In FieldList
                        If ColumnsPosition.ContainsKey(MyField) AndAlso ColumnsPosition(MyField) = ViewIndex Then
                            SetNumberInSheet(ws, RowIndex, 4, ReadDouble(myReader, MyField))
                        End If
                        RowIndex += 1
                    Next
                End If
                ' Each reader is closed before the next query or the next view opens another one.
                myReader.Close()
            Next
        End If


    End Sub

#End Region

End Class

End Namespace

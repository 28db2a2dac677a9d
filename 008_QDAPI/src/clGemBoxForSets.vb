Imports GemBox.Document
Imports GemBox.Document.Tables

Imports System.IO
Namespace QDAPI
Public Class clGemBoxForSets
    Friend MyAPI As Common
    ''' <summary>
    ''' The settings read from the first section. When passed ByVal, the structure is copied, but
    ''' its arrays are still shared, because arrays are reference types.
    ''' </summary>
    Structure DocumentSettingsForSets
        Dim BmkRemoveArray() As BmkRemove
        Dim WorkbookAreasArray() As WorkbookAreas
        ''' <summary>
        ''' NbOfFields is the new total length. Preserve keeps the earlier entries, and one slot is
        ''' added per entry found.
        ''' </summary>
        Friend Sub RedimShowHideArray(ByVal NbOfFields As Integer)
            ReDim Preserve BmkRemoveArray(0 To NbOfFields - 1)
        End Sub
        Friend Sub RedimWorkbookAreasArray(ByVal NbOfFields As Integer)
            ReDim Preserve WorkbookAreasArray(0 To NbOfFields - 1)
        End Sub
        Friend Sub ResetAll()
            BmkRemoveArray = Nothing
            WorkbookAreasArray = Nothing
        End Sub
    End Structure

    Structure BmkRemove
        Dim BookmarkName As String
        Dim Value As Boolean
    End Structure

    Structure WorkbookAreas
        Dim AreaName As String
        Dim BookmarkName As String
        Dim FitToPageWidth As Boolean
        Dim AdjustRowHeight As Boolean
    End Structure

#Region "Tables from workbook areas"
    ''' <summary>
    ''' Splits the text on CR, LF, CRLF, LFCR and TAB. Each line-end form gives one LineBreak and
    ''' each TAB gives one Tab. For example, "ab" &amp; vbCrLf &amp; "cd" gives Run "ab", LineBreak,
    ''' Run "cd", while vbCr &amp; vbCr gives two LineBreaks. Empty text adds nothing.
    ''' </summary>
    Public Sub PutTextInParagraph(ByRef TheParagraph As Paragraph, ByVal TextToPlaceIn As String, ByRef Document As DocumentModel, Optional ByRef TheRunForFormat As Run = Nothing, Optional ByVal BookmarkName As String = "")
        'This function is used to put text in a paragraph. 
        'This text may contain carriage returns, that are interpreted and replace by special characters
        'A Run is used to transfer format to this text. If none Is provided, the default is chosen for Font name And format

        Dim CurrentChar As String
        Dim NbOfChars As Integer
        Dim Position As Integer, NextPosition As Integer
        Dim Source As String
        Dim StartOfString As Integer

        NextPosition = 1
        Source = ""

        If TextToPlaceIn <> "" Then
            'Insert text that has been read
            NbOfChars = Len(TextToPlaceIn)
            For Position = 1 To NbOfChars
                'Start reading the string on ward and cut blocks between special characters
                CurrentChar = Mid$(TextToPlaceIn, Position, 1)
                If CurrentChar = Chr(10) Or CurrentChar = Chr(13) Then
                    'we detected one of the start of paragraph caracters
                    Dim ManagesCarriageReturnLineFeed As Boolean = False
                    ' Len > Position guarantees that a second character exists before the pair is
                    ' read.
                    If Len(TextToPlaceIn) > Position Then
                        Dim NextTwoCharacters As String = Mid(TextToPlaceIn, Position, 2)
                        If NextTwoCharacters = vbLf & vbCr Or NextTwoCharacters = vbCrLf Then
                            ManagesCarriageReturnLineFeed = True
                        End If
                    End If
                    If Position - NextPosition > 0 Then
                        Source = Mid$(TextToPlaceIn, NextPosition, Position - NextPosition)
                    Else
                        Source = ""
                    End If

                    ' Empty segments between two separators add no Run, only the special
                    ' character.
                    If Source <> "" Then
                        If IsNothing(TheRunForFormat) = True Then
                            TheParagraph.Inlines.Add(New Run(Document, Source))
                        Else 'We use format if sent to the procedure
                            ' The format is cloned so that the new run does not share a
                            ' CharacterFormat with the template run, which the caller may remove
                            ' afterwards.
                            TheParagraph.Inlines.Add(New Run(Document, Source) With {.CharacterFormat = TheRunForFormat.CharacterFormat.Clone})
                        End If
                    End If
                    If Not ManagesCarriageReturnLineFeed Then
                        NextPosition = Position + 1
                    Else
                        NextPosition = Position + 2
                        ' Moving the For variable forward makes the Next skip the second character
                        ' of the pair. Without this, a CRLF would give two line breaks.
                        Position = Position + 1
                    End If
                    TheParagraph.Inlines.Add(New SpecialCharacter(Document, SpecialCharacterType.LineBreak))

                ElseIf CurrentChar = Chr(9) Then
                    If Position - NextPosition > 0 Then
                        Source = Mid$(TextToPlaceIn, NextPosition, Position - NextPosition)
                    Else
                        Source = ""
                    End If

                    If Source <> "" Then
                        If IsNothing(TheRunForFormat) = True Then
                            TheParagraph.Inlines.Add(New Run(Document, Source))
                        Else 'We use format if sent to the procedure
                            TheParagraph.Inlines.Add(New Run(Document, Source) With {.CharacterFormat = TheRunForFormat.CharacterFormat.Clone})
                        End If
                    End If
                    NextPosition = Position + 1
                    TheParagraph.Inlines.Add(New SpecialCharacter(Document, SpecialCharacterType.Tab))

                End If
            Next Position
            'Empty the Buffer
            If Len(TextToPlaceIn) - NextPosition + 1 > 0 Then
                Source = Mid$(TextToPlaceIn, NextPosition, Len(TextToPlaceIn) - NextPosition + 1)
            Else
                Source = ""
            End If
            If Source <> "" Then
                If IsNothing(TheRunForFormat) = True Then
                    TheParagraph.Inlines.Add(New Run(Document, Source))
                Else 'We use format if sent to the procedure
                    TheParagraph.Inlines.Add(New Run(Document, Source) With {.CharacterFormat = TheRunForFormat.CharacterFormat.Clone})
                End If

                ' The bookmark is added only when trailing text follows the last separator. It is
                ' zero-length, with start and end side by side after the last run.
                If BookmarkName <> "" Then
                    'Insert a bookmark here
                    'finally we add a bookmark
                    Dim NewBookmark As New BookmarkStart(Document, BookmarkName)
                    TheParagraph.Inlines.Add(NewBookmark)
                    Dim NewBookmarkEnd As New BookmarkEnd(Document, BookmarkName)
                    TheParagraph.Inlines.Add(NewBookmarkEnd)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds a detached paragraph that carries the first run's character format and that run's
    ''' paragraph format. The caller inserts it into the cell.
    ''' </summary>
    Public Function PlaceTextInCell(ByVal TheCell As TableCell, ByVal TheText As String, ByRef Document As DocumentModel) As Paragraph
        ' This function is used to fill a cell of a table. It foreces the long text contents into a Docx way of storing text
        'pb, docx thinks here is one parapgraph par row, with one run per Font format.

        'We search for the existing Paragraph if there is one
        Dim ExistingRun As Run = Nothing
        Dim ExistingParagraph As Paragraph = Nothing
        Dim NewParagraph As Paragraph

        ' ExistingRun is declared outside the loop, so after Exit For it still holds the first
        ' run. On a cell with no run it stays Nothing, and default formatting is used.
        For Each ExistingRun In TheCell.GetChildElements(True, ElementType.Run)
            ExistingParagraph = CType(ExistingRun.Parent, Paragraph)
            Exit For
        Next ExistingRun


        NewParagraph = Nothing
        If IsNothing(ExistingParagraph) Then
            NewParagraph = New Paragraph(Document)
        Else
            NewParagraph = New Paragraph(Document) With {.ParagraphFormat = ExistingParagraph.ParagraphFormat.Clone}
        End If

        PutTextInParagraph(NewParagraph, TheText, Document, ExistingRun, "")

        Return NewParagraph

    End Function

    ''' <summary>
    ''' The values mark cells during the merge rebuild: covered by a vertical merge, covered by a
    ''' horizontal merge, or due for removal.
    ''' </summary>
    Public Enum StampForCell As Integer
        'This enumeration will define which type of stamp to place in this cell.
        'It will help merge this table properly
        NotStamped = 0
        ToBeMergedVertically = 1
        ToBeMergedHorizontally = 2
        ToBeRemoved = 3
    End Enum

    ''' <summary>
    ''' The stamp is an encoding: a DiagonalUp border with a specific style, colour and width. Each
    ''' triple here must stay identical to the one tested in ReadStamp, or stamped cells are read
    ''' back as NotStamped and are never merged or removed.
    ''' </summary>
    Private Sub StampCell(ByVal Cell As TableCell, ByVal Stamp As StampForCell)
        'This function allows to select what kind of sign we put in the cell to indicate how to merge a table coming from the Workbook
        Select Case Stamp
            Case StampForCell.ToBeMergedVertically
                Cell.CellFormat.ClearFormatting()
                Cell.CellFormat.Borders.SetBorders(MultipleBorderTypes.DiagonalUp, BorderStyle.DotDotDash, Color.DarkGreen, 2.0)

            Case StampForCell.ToBeMergedHorizontally
                Cell.CellFormat.ClearFormatting()
                Cell.CellFormat.Borders.SetBorders(MultipleBorderTypes.DiagonalUp, BorderStyle.DotDash, Color.DarkMagenta, 1.0)

            Case StampForCell.ToBeRemoved
                Cell.CellFormat.ClearFormatting()
                Cell.CellFormat.Borders.SetBorders(MultipleBorderTypes.DiagonalUp, BorderStyle.DashLargeGap, Color.DarkYellow, 3.0)

        End Select

    End Sub

    ''' <summary>
    ''' Any DiagonalUp border that matches none of the three triples exactly, including one copied
    ''' from the workbook, reads as NotStamped.
    ''' </summary>
    Private Function ReadStamp(ByVal Cell As TableCell) As StampForCell
        'this function read the Stamp of a cell (Defined in enumeration StampForCell) 
        Dim Stamp As StampForCell
        Dim BorderStyle As BorderStyle
        Dim BorderColor As Color
        Dim BorderWidth As Double

        BorderStyle = Cell.CellFormat.Borders(SingleBorderType.DiagonalUp).Style
        BorderColor = Cell.CellFormat.Borders(SingleBorderType.DiagonalUp).Color
        BorderWidth = Cell.CellFormat.Borders(SingleBorderType.DiagonalUp).Width

        'Check if ToBeMergedVertically
        If BorderStyle = GemBox.Document.BorderStyle.DotDotDash And BorderColor = Color.DarkGreen And BorderWidth = 2.0 Then
            Stamp = StampForCell.ToBeMergedVertically
        ElseIf BorderStyle = GemBox.Document.BorderStyle.DotDash And BorderColor = Color.DarkMagenta And BorderWidth = 1.0 Then
            Stamp = StampForCell.ToBeMergedHorizontally
        ElseIf BorderStyle = GemBox.Document.BorderStyle.DashLargeGap And BorderColor = Color.DarkYellow And BorderWidth = 3.0 Then
            Stamp = StampForCell.ToBeRemoved
        Else
            Stamp = StampForCell.NotStamped
        End If

        Return Stamp
    End Function

    ''' <summary>
    ''' Inserts a named workbook area as a table at the bookmark. It returns "" on success, an error
    ''' message on failure, and "CONTINUEFOR" when the area is to be skipped without error.
    ''' VWorkbook selects the source: "FORSETS" uses ArticlesWorkbookForSets, "OVERHEAD" uses the
    ''' estimate's overhead workbook, and any other value uses the BoQ workbook.
    ''' </summary>
    Public Function ProceedWithInsertAreas(ByVal VWorkbook As String, ByVal VBookmark As String, ByVal Vname As String, ByVal MustFitToPage As Boolean, ByVal MustAdjustRowHeight As Boolean, ByRef BookmarkTable() As String, ByRef Document As DocumentModel, Optional ByRef estimate As Estimate = Nothing, Optional ByVal ArticlesWorkbookForSets As SpreadsheetGear.IWorkbook = Nothing) As String

        'Copied from DocVariablesDefinition
        'This sub prepares the vartable for insertion.
        'the present procedure has been developped because sections may have changed because of the newly inserted table
        'We replace the paragraph at given bookmark position
        Dim NewParagraph As Paragraph
        Dim ReplacingParagraph As Paragraph 'end of insertion
        Try
            'we read it again to relocate it in the document
            ReplacingParagraph = CType(Document.Bookmarks(VBookmark).Start.Parent, Paragraph)
            NewParagraph = CType(Document.Bookmarks(VBookmark).End.Parent, Paragraph)
        Catch
            Return My.Resources.CantFindBookmark & " " & VBookmark
        End Try

        'We set the area retrieving program used in WriteInWorkbookForSets. 
        'It puts an area of the Setbilan_Original or No-Estimate_Overhead in a table that can then be adapted to the page size
        Dim _PribelioWorkbook As SpreadsheetGear.IWorkbook = Nothing
        Dim PribelioName As SpreadsheetGear.IName
        Dim PribelioRange As SpreadsheetGear.IRange

        ' "FORSETS" with no workbook passed falls through to the branch that returns
        ' "CONTINUEFOR", so that area is skipped.
        If VWorkbook = "FORSETS" And Not IsNothing(ArticlesWorkbookForSets) Then
            _PribelioWorkbook = ArticlesWorkbookForSets
        ElseIf VWorkbook = "OVERHEAD" Then
            _PribelioWorkbook = estimate.GetOverheadWorkbook
        ElseIf VWorkbook = "FORSETS" Then
            Return "CONTINUEFOR"
        Else 'BoQ
            If estimate.WBSFeature Then
                _PribelioWorkbook = estimate.GetOriginalBoQWorkbook(False, False)
            Else
                'We bypass because there is it is a WBS Estimate
                Return "CONTINUEFOR"
            End If
        End If
        'Process is discriminating workbooks and reading them accordingly
        PribelioName = Nothing
        Try
            PribelioName = _PribelioWorkbook.Names(Vname)
        Catch
            Return My.Resources.CantFindArea & " " & Vname & " in " & VWorkbook
        End Try

        Dim NewWorkbookRange As Table
        PribelioRange = Nothing 'this range will rectify the missing rows and columns that are hidden in excel
        Dim ColumnsWithData As Integer 'Number of Columns that have not 0 width. It allows to define a Table than may have been composed of hidden rows and columns ...
        Dim ColumnCount As Integer 'Number of hidden columns, to be retracted from the total
        Dim RowCount As Integer 'Number of hidden rows, to be retracted from the total
        Dim TableWidth As Double 'This variable will contain the reference Table Width to which we will compare the various columns
        Dim RowHeightDictionary As List(Of Double) 'NEW V24 OCT 2017
        Dim TableRowCounter As Integer

        Try
            PribelioRange = PribelioName.RefersToRange
        Catch
            Return My.Resources.CantReferToWorkbookRange & " " & Vname & " / " & VWorkbook
        End Try

        If IsNothing(PribelioRange) Then
            Return My.Resources.CantReferToWorkbookRange & " " & Vname & " / " & VWorkbook

        ElseIf PribelioRange.RowCount * PribelioRange.ColumnCount > 10000 Then
            Return My.Resources.CannotReferToLargeAreas & " " & Vname & " / " & VWorkbook

        Else
            'We count the hidden rows and columns to retract them from the total
            RowCount = 0
            ' The hidden test (Hidden or zero size) appears in four places and must stay the same
            ' in all of them. The table is created with the visible counts, and TableRowCounter
            ' and ColumnCounter only advance on visible rows and columns. A mismatch makes
            ' Rows(...) or Cells(...) go out of range.
            For RowCtr = 0 To PribelioRange.RowCount - 1
                ' A row is tested through its first cell because EntireRow covers the whole sheet
                ' row. The column test below uses the first cell of each column the same way.
                If PribelioRange.Cells(RowCtr, 0).Rows.EntireRow.Hidden Or PribelioRange.Cells(RowCtr, 0).Rows.EntireRow.Height = 0.0 Then
                    'This line is hidden we DO NOT COUNT IT
                    RowCount += 1
                End If
            Next

            ColumnCount = 0
            For ColumnCtr = 0 To PribelioRange.ColumnCount - 1
                If PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Hidden Or PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Width = 0.0 Then
                    'This line is hidden we DO NOT COUNT IT
                    ColumnCount += 1
                End If
            Next

            'Then, The total table with the appropriate number of rows and columns is laid out.
            NewWorkbookRange = New Table(Document, PribelioRange.RowCount - RowCount, PribelioRange.ColumnCount - ColumnCount)

            'Then sum up table width from the visible columns
            NewWorkbookRange.TableFormat.AutomaticallyResizeToFitContents = False 'This line ensures the table will not grow automatically
            TableWidth = 0.0
            For ColumnCtr = 0 To PribelioRange.ColumnCount - 1
                If PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Hidden Or PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Width = 0.0 Then
                    'This column is hidden and we do not want to count it
                Else
                    'Column width within gembox is expressed in inches. One inch = 96 pixels or 2.54 cm = 4.85 units

                    Dim OriginalColumnWidth As Double = PribelioRange.Columns(0, ColumnCtr).ColumnWidth

                    ' The workbook width is divided by 4.85 to give centimetres, then converted to
                    ' inches. For example, a column width of 9.7 gives 2 cm, about 0.787 in.
                    TableWidth += LengthUnitConverter.Convert(OriginalColumnWidth / 4.85, LengthUnit.Centimeter, LengthUnit.Inch)
                End If
            Next

            'First, we adjust the page width and calculate a multiplying coefficient to match the page width

            Dim ColumnWidthCoefficient As Double

            'Determine the section that includes the bookmark
            Dim TheSectionPosition As Integer = -1

            Dim TheSection As Section = GetParentSection(ReplacingParagraph, TheSectionPosition)
            If IsNothing(TheSection) Then
                Return String.Format("Unable to find a valid section for {0} bookmark!", VBookmark)
            End If

            ' The writing width is the page width less both margins. For example, 612 wide with
            ' margins of 72 gives 468. It is taken from the section that holds the bookmark,
            ' because sections may differ in page setup.
            Dim TotalWritingWidthSection As Double = TheSection.PageSetup.PageWidth - TheSection.PageSetup.PageMargins.Left - TheSection.PageSetup.PageMargins.Right

            ColumnWidthCoefficient = 1

            If MustFitToPage Then
                'This condition indicate if the table must fit to the page()
                Try
                    ' Every visible column is scaled by the same factor. For example, if the
                    ' writing width is twice TableWidth, the coefficient is 2 and each column
                    ' doubles. Without fit-to-page the factor stays 1.
                    ColumnWidthCoefficient = TotalWritingWidthSection / TableWidth
                Catch
                    ColumnWidthCoefficient = 1
                End Try
            End If

            'Then the visible columns are added with their width
            For ColumnCtr = 0 To PribelioRange.ColumnCount - 1
                If PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Hidden Or PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Width = 0.0 Then
                    'This column is hidden and we do not want to count it
                Else
                    'This column is not hidden and we count it
                    Dim ColumnWidth As Double
                    ColumnWidth = PribelioRange.Columns(0, ColumnCtr).ColumnWidth * ColumnWidthCoefficient
                    NewWorkbookRange.Columns.Add(New TableColumn(LengthUnitConverter.Convert(ColumnWidth / 4.85, LengthUnit.Centimeter, LengthUnit.Inch)))
                End If
            Next

            'NEW V24 OCT 2017 - ADAPTING THE HEIGHT OF LINES TO RANGES CONTENTS
            'To do that we will create a dictionary containing all the actual heights of lines (this shall be rectified if rows and columns have been merged).
            TableRowCounter = 0
            RowHeightDictionary = New List(Of Double)

            'PB with NRows and dimensions of tables in Docx.
            'We refrain from changing rows and columns of table after it is populated, so we restrict ourselves to use entirecomlumn and row attributes
            'we increase size of columns before populating the table
            For RowCtr = 0 To PribelioRange.RowCount - 1
                If PribelioRange.Cells(RowCtr, 0).Rows.EntireRow.Hidden Or PribelioRange.Cells(RowCtr, 0).Rows.EntireRow.Height = 0.0 Then
                    'This line is hidden and we do not want to count it
                Else
                    RowHeightDictionary.Add(PribelioRange.Cells(RowCtr, 0).EntireRow.Height) 'NEW V24 OCT 2017
                    Dim CurrentRow As Tables.TableRow = NewWorkbookRange.Rows(TableRowCounter)
                    Dim RowHeight As Tables.TableRowHeight = Nothing
                    If MustAdjustRowHeight = False Then
                        ' The height comes from the workbook row. AtLeast lets the row grow with
                        ' its content, and AutoMatch is used when row heights are to be adjusted.
                        RowHeight = New Tables.TableRowHeight(PribelioRange.Item(RowCtr, 0).RowHeight, Tables.TableRowHeightRule.AtLeast)
                    Else
                        RowHeight = New Tables.TableRowHeight(PribelioRange.Item(RowCtr, 0).RowHeight, Tables.TableRowHeightRule.AutoMatch)
                    End If

                    CurrentRow.RowFormat.Height = RowHeight 'There is much mess with units here, but for the time being this corresponds to the dimensions in Excel

                    Dim ColumnCounter = 0
                    Dim previousColumnIsMerged As Integer = 0
                    For ColumnCtr = 0 To PribelioRange.ColumnCount - 1
                        If PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Hidden Or PribelioRange.Cells(0, ColumnCtr).Columns.EntireColumn.Width = 0.0 Or previousColumnIsMerged > 0 Then
                            'This column is hidden and we do not want to count it
                            previousColumnIsMerged -= 1
                        Else
                            'This column is not hidden and we count it
                            Dim CurrentCell As TableCell = CurrentRow.Cells(ColumnCounter)
                            Dim CellWidth As New TableWidth(PribelioRange(RowCtr, ColumnCtr).ColumnWidth, TableWidthUnit.Percentage)  'there is possibly a mess in width coefficient
                            Dim NewParagraph2 As Paragraph = PlaceTextInCell(CurrentCell, PribelioRange(RowCtr, ColumnCtr).Text, Document)
                            'Adding format (Bold, etc. ) in paragraph
                            FormatParagraphAlignment(NewParagraph2, CurrentCell, PribelioRange(RowCtr, ColumnCtr))
                            FormatParagraphButAlignment(NewParagraph2, CurrentCell, PribelioRange(RowCtr, ColumnCtr))
                            ' FormatCell rewrites the DiagonalUp border from the workbook. It is
                            ' skipped on cells already stamped while an earlier row or column was
                            ' processed, because overwriting the border would erase the stamp.
                            If ReadStamp(CurrentCell) = StampForCell.NotStamped Then
                                'For cells that are merged we prefer to use the final format
                                FormatCell(CurrentCell, PribelioRange(RowCtr, ColumnCtr))
                            End If

                            ' The filled paragraph is placed first and every block after it is
                            ' removed, so the cell ends with exactly one block. Any earlier
                            ' content, including the run whose format was cloned, is dropped.
                            CurrentCell.Blocks.Insert(0, NewParagraph2)
                            While CurrentCell.Blocks.Count > 1
                                CurrentCell.Blocks.RemoveAt(1)
                            End While
                            ' These are set after FormatParagraphButAlignment, so these values are
                            ' the ones that stay on the cell.
                            CurrentCell.CellFormat.WrapText = False
                            CurrentCell.CellFormat.FitText = False

                            'Stamp the cell for later merge
                            'check if the cell is merged in Excel (Merged cells should be marked and merged in Docx too)
                            Dim EntireMergeArea As SpreadsheetGear.IRange = PribelioRange(RowCtr, ColumnCtr).EntireMergeArea
                            ' This is the top-left visible cell of a merged workbook block. It
                            ' stamps the cells the block covers below it and to its right, so that
                            ' the loops after this one can rebuild the merge.
                            If Not EntireMergeArea Is PribelioRange.Range AndAlso Not ReadStamp(CurrentRow.Cells(ColumnCounter)) = StampForCell.ToBeMergedVertically Then

                                'We stamp the additional cells that are added below this one by the merge process
                                If EntireMergeArea.RowCount > 1 Then
                                    ' The rows below are stamped before they are filled. This
                                    ' works only because the table was created with every visible
                                    ' row at once.
                                    For CellRow As Integer = TableRowCounter + 1 To TableRowCounter + EntireMergeArea.RowCount - 1
                                        StampCell(NewWorkbookRange.Rows(CellRow).Cells(ColumnCounter), StampForCell.ToBeMergedVertically)
                                    Next
                                End If

                                ' A cell already stamped as covered horizontally does not stamp
                                ' further cells to its right, so one block is stamped once.
                                If ReadStamp(CurrentRow.Cells(ColumnCounter)) <> StampForCell.ToBeMergedHorizontally Then
                                    'We stamp the cells that are added at right of this one on the same row by the merge process
                                    If EntireMergeArea.ColumnCount > 1 Then
                                        For CellColumn As Integer = ColumnCounter + 1 To ColumnCounter + EntireMergeArea.ColumnCount - 1
                                            StampCell(CurrentRow.Cells(CellColumn), StampForCell.ToBeMergedHorizontally)
                                        Next
                                    End If
                                End If
                            End If

                            ColumnCounter += 1
                        End If
                    Next
                    TableRowCounter += 1

                End If

            Next

            'Then we merge the cells that have been merged in original Estimate Workbook.
            'This shall be executed before the rows and or or lines are removed

            For RowCounter As Integer = NewWorkbookRange.Rows.Count - 1 To 0 Step -1
                'We read each cell starting by the Bottom one. Any cell to be merged vertically will be the begining of such a cell
                'When it is found we merge all the cells below until we find a cell with one of the stamps
                Dim ContinueLoop As Boolean = True
                ' A merge changes the stamps in this row, so the row is scanned again until no
                ' ToBeMergedVertically cell is left in it.
                While ContinueLoop
                    ContinueLoop = False
                    For CellCounter As Integer = NewWorkbookRange.Rows(RowCounter).Cells.Count - 1 To 0 Step -1
                        Dim CurrentCell As TableCell = NewWorkbookRange.Rows(RowCounter).Cells(CellCounter)
                        If ReadStamp(CurrentCell) = StampForCell.ToBeMergedVertically Then
                            'We read all the lines above to count the ummber of cells that are merged by in Excel 

                            For AboveRowCounter As Integer = RowCounter To 0 Step -1
                                'We read all the cells of the table vertically
                                'We check if the cell is destined to be merged
                                Dim AboveCell As TableCell = NewWorkbookRange.Rows(AboveRowCounter).Cells(CellCounter)
                                ' The first unstamped cell above a run of stamped cells is the
                                ' anchor. For example, anchor in row 2 with rows 3 and 4 stamped,
                                ' found from row 4, gives RowSpan = 4 - 2 + 1 = 3, and rows 3 and
                                ' 4 are stamped ToBeRemoved.
                                If ReadStamp(AboveCell) <> StampForCell.ToBeMergedVertically Then
                                    'This is the last line to be merged - we have to merge all the cells between here and above
                                    'RowSpan proceeds like this: AboveCell it starting and includes all the rows between here and AboveRowCounter
                                    AboveCell.RowSpan = RowCounter - AboveRowCounter + 1
                                    'Then we loop to find following ones to be merged
                                    ContinueLoop = True
                                    Exit For
                                End If
                                'We stamp the cell to be removed later
                                StampCell(NewWorkbookRange.Rows(AboveRowCounter).Cells(CellCounter), StampForCell.ToBeRemoved)
                            Next

                            If ContinueLoop = True Then
                                Exit For
                            End If
                        End If

                    Next
                End While
            Next

            'Then we remove all cells to be removed
            'First we remove rows then columns to make it more efficient (Less needs to be handled after)
            For RowCounter As Integer = NewWorkbookRange.Rows.Count - 1 To 0 Step -1
                Dim ContinueLoop As Boolean = True
                While ContinueLoop
                    ContinueLoop = False
                    For CellCounter As Integer = NewWorkbookRange.Rows(RowCounter).Cells.Count - 1 To 0 Step -1
                        Dim CurrentCell As TableCell = NewWorkbookRange.Rows(RowCounter).Cells(CellCounter)
                        If ReadStamp(CurrentCell) = StampForCell.ToBeRemoved Then
                            NewWorkbookRange.Rows(RowCounter).Cells.RemoveAt(CellCounter)
                        End If
                    Next

                End While
            Next

            'Then we merge the cells that have been horizontaly merged in original Estimate Workbook.
            For RowCounter As Integer = NewWorkbookRange.Rows.Count - 1 To 0 Step -1

                'We read each cell starting by the last one. Any cell to be merged horizontally will be the begining of such a cell
                'When it is found we merge all the cells at its right until we find a cell with one of the stamps
                Dim ContinueLoop As Boolean = True
                ' Scanning right to left, consecutive ToBeMergedHorizontally cells are counted and
                ' restamped ToBeRemoved. The first other cell to their left gets the span. For
                ' example, cells [A, h, h] give A a ColumnSpan of 3. The restamp keeps the rescan
                ' from counting the same cells twice.
                While ContinueLoop
                    ContinueLoop = False
                    ' The count is reset on each rescan, so separate merged blocks in one row get
                    ' separate spans.
                    Dim NbOfHorizontallyMergedCells As Integer = 0
                    For CellCounter As Integer = NewWorkbookRange.Rows(RowCounter).Cells.Count - 1 To 0 Step -1
                        Dim CurrentCell As TableCell = NewWorkbookRange.Rows(RowCounter).Cells(CellCounter)
                        If ReadStamp(CurrentCell) = StampForCell.ToBeMergedHorizontally Then
                            'We read the last cell to see how veny cell are merged in Excel
                            'this cell is to be Merged horizontally.
                            NbOfHorizontallyMergedCells += 1
                            StampCell(CurrentCell, StampForCell.ToBeRemoved)
                        Else
                            If NbOfHorizontallyMergedCells > 0 Then
                                'This cell is to be merged. We merge it and all the cells that need to be removed
                                CurrentCell.ColumnSpan = NbOfHorizontallyMergedCells + 1
                                ContinueLoop = True
                                Exit For
                            End If
                        End If

                    Next

                End While
            Next

            'Then we remove all cells to be removed
            For RowCounter As Integer = NewWorkbookRange.Rows.Count - 1 To 0 Step -1
                Dim ContinueLoop As Boolean = True
                While ContinueLoop
                    ContinueLoop = False
                    For CellCounter As Integer = NewWorkbookRange.Rows(RowCounter).Cells.Count - 1 To 0 Step -1
                        Dim CurrentCell As TableCell = NewWorkbookRange.Rows(RowCounter).Cells(CellCounter)
                        If ReadStamp(CurrentCell) = StampForCell.ToBeRemoved Then
                            NewWorkbookRange.Rows(RowCounter).Cells.RemoveAt(CellCounter)
                        End If
                    Next

                End While
            Next

            'We correct all the row lengths.
            'Then The table is placed in document at right place.
            'It will remove the paragraph with bookmark VBookmark when finished (This bookmark is removed)
            TableRowCounter = 0
            ' RowHeightDictionary holds one height per visible workbook row, in order. It is
            ' applied again here with the Exact rule after the merges. CInt rounds to the nearest
            ' integer, ties to even: 12.5 gives 12 and 13.5 gives 14.
            For Each RowHeightValue As Double In RowHeightDictionary
                ' The list can be longer than the table's row collection, so extra heights are
                ' ignored.
                If TableRowCounter > NewWorkbookRange.Rows.Count - 1 Then
                    Exit For
                Else
                    Dim TableLine As TableRow = NewWorkbookRange.Rows(TableRowCounter)
                    TableLine.RowFormat.Height = New TableRowHeight(CInt(RowHeightValue), TableRowHeightRule.Exact)
                    'NEW V24 OCT 2017
                    For Each MyCell As TableCell In TableLine.Cells
                        For Each B As Block In MyCell.Blocks
                            'We test if the Block content is a paragraph (block can include tables)
                            If B.ElementType = ElementType.Paragraph Then
                                Dim MyParagraph As Paragraph = CType(B, Paragraph)
                                ' Space before and after every paragraph in the cells is set to
                                ' zero, so the Exact row heights are not filled by paragraph
                                ' spacing.
                                MyParagraph.ParagraphFormat.SpaceAfter = 0.0
                                MyParagraph.ParagraphFormat.SpaceBefore = 0.0
                            End If
                        Next
                    Next
                    TableRowCounter += 1
                End If
            Next

            ' The bookmark paragraph is replaced by the table, so the bookmark no longer exists
            ' after this call.
            Dim MyMergeResult As String = InsertTableRightAfterBookmark(VBookmark, NewWorkbookRange, BookmarkTable, Document)
            If MyMergeResult <> "" Then
                Return MyMergeResult
            Else
                Return ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Replaces each tab, LF and CR with one space, keeping the length. For example, "a" &amp;
    ''' vbCrLf &amp; "b" gives "a  b".
    ''' </summary>
    Public Function RemoveChar13and10and9(ByVal InputString As String) As String
        Dim OutputString As String
        Dim Counter As Integer
        Dim CurrentChar As String

        OutputString = InputString

        For Counter = 1 To Len(OutputString)
            CurrentChar = Mid(OutputString, Counter, 1)
            If CurrentChar = vbTab Or CurrentChar = vbLf Or CurrentChar = vbCr Then
                Mid(OutputString, Counter, 1) = " "
            End If
        Next

        Return OutputString

    End Function

    ''' <summary>
    ''' BookmarkTable is filled from the document only on the first call, when it is Nothing. Later
    ''' calls reuse it through ByRef. Matching ignores case and outer spaces. With no match, the
    ''' cleaned upper-case name is returned, not the original.
    ''' </summary>
    Public Function GetTrueBookmarkName(ByVal MyBookmark As String, ByRef BookmarkTable() As String, ByRef Document As DocumentModel) As String
        'This function is used to 
        'get the name of a bookmark where it is saved by gembox. It may be changed when the document is read by GemBox (because of limitation of bookmark has certain chatacters, GemBox may change the name to a similar but different name)
        'This functions presumes the rules that have been applied by GemBox are homogeneous
        'In case the bookmark name has not been changed, it returns the bookmark.
        Dim Counter = 0

        If IsNothing(BookmarkTable) Then
            'Read entire document Bookmarks to fill BookmarkTable with full list of bookmarks
            ReDim BookmarkTable(0 To Document.Bookmarks.Count - 1)
            For Each ABookmark As Bookmark In Document.Bookmarks
                BookmarkTable(Counter) = ABookmark.Name
                Counter += 1
            Next
        End If

        Dim MyBkmrk As String = UCase(Trim(RemoveChar13and10and9(MyBookmark)))
        For Counter = 0 To BookmarkTable.Length - 1
            If UCase(Trim(BookmarkTable(Counter))) = MyBkmrk Then
                Return BookmarkTable(Counter)
            End If
        Next Counter
        Return MyBkmrk
    End Function


    ''' <summary>
    ''' Returns "" both when the table was inserted and when the bookmark's section could not be
    ''' resolved. Only a missing bookmark gives a message.
    ''' </summary>
    Private Function InsertTableRightAfterBookmark(ByVal BookmarkName As String, ByVal Table As Table, ByRef BookmarkTable() As String, ByRef Document As DocumentModel) As String
        'As the name says it. The table is inserted right after the paragraph holding the bookmark,
        'then the paragraph holding the bookmark is removed.
        'Returns a message if an error is addressed

        Dim MyBookmark As String

        MyBookmark = GetTrueBookmarkName(BookmarkName, BookmarkTable, Document)

        'We replace the paragraph at given bookmark position
        Dim ParagraphBefore As Paragraph
        Dim ParagraphAfter As Paragraph

        Try
            ParagraphBefore = CType(Document.Bookmarks(MyBookmark).Start.Parent, Paragraph)
            ParagraphAfter = ParagraphBefore
        Catch
            Return My.Resources.CantFindBookmark & Chr(32) & Trim(BookmarkName)
        End Try

        Dim SectionIndexMinusOne As Integer = -1
        Dim SectionMinusOne As Section = GetParentSection(ParagraphBefore, SectionIndexMinusOne)
        Dim SectionIndexPlusOne As Integer = -1
        Dim SectionPlusOne As Section = GetParentSection(ParagraphAfter, SectionIndexPlusOne)

        ' Both lookups start from the same paragraph, so the two results always match once the
        ' section is found. The test then reduces to "the section was found".
        If SectionMinusOne Is SectionPlusOne And SectionIndexMinusOne <> -1 And SectionIndexPlusOne <> -1 Then 'we test if the section are the same and both have been found
            ' The table goes right after the bookmark block. The loop below then removes only the
            ' block at that index, and the table moves into its place.
            SectionMinusOne.Blocks.Insert(SectionIndexPlusOne + 1, Table)


            ' The loop runs backwards so that removal does not shift indices that are still to be
            ' tested.
            For ElementIndex = SectionMinusOne.Blocks.Count - 1 To 0 Step -1
                If ElementIndex <= SectionIndexPlusOne And ElementIndex >= SectionIndexMinusOne Then
                    SectionMinusOne.Blocks.RemoveAt(ElementIndex)
                End If
            Next

        End If

        Return ""

    End Function


    ''' <summary>
    ''' Only defined workbook alignments are copied. Horizontal alignments other than Left, Right
    ''' and Center align numbers right and other text left. Vertical alignments other than Bottom,
    ''' Top and Center leave the cell unchanged.
    ''' </summary>
    Public Sub FormatParagraphAlignment(ByRef TheParagraph As Paragraph, ByRef TheCell As TableCell, ByVal TheRange As SpreadsheetGear.IRange)
        ' This procedure is used to adapt the alignment of a field in excel with the alignment in a docx paragraph
        If TheRange.HorizontalAlignmentDefined Then
            If TheRange.HorizontalAlignment = SpreadsheetGear.HAlign.Left Then
                TheParagraph.ParagraphFormat.Alignment = HorizontalAlignment.Left
            ElseIf TheRange.HorizontalAlignment = SpreadsheetGear.HAlign.Right Then
                TheParagraph.ParagraphFormat.Alignment = HorizontalAlignment.Right
            ElseIf TheRange.HorizontalAlignment = SpreadsheetGear.HAlign.Center Then
                TheParagraph.ParagraphFormat.Alignment = HorizontalAlignment.Center
            Else 'Text in excel is not defined, we test if it is a number. If that is the case we align to the right
                If IsNumeric(TheRange.Text) Then
                    TheParagraph.ParagraphFormat.Alignment = HorizontalAlignment.Right
                Else
                    TheParagraph.ParagraphFormat.Alignment = HorizontalAlignment.Left
                End If
            End If
        End If
        'Managing vertival alignment
        If TheRange.VerticalAlignmentDefined Then
            If TheRange.VerticalAlignment = SpreadsheetGear.VAlign.Bottom Then
                TheCell.CellFormat.VerticalAlignment = GemBox.Document.VerticalAlignment.Bottom
            ElseIf TheRange.VerticalAlignment = SpreadsheetGear.VAlign.Top Then
                TheCell.CellFormat.VerticalAlignment = GemBox.Document.VerticalAlignment.Top
            ElseIf TheRange.VerticalAlignment = SpreadsheetGear.VAlign.Center Then
                TheCell.CellFormat.VerticalAlignment = GemBox.Document.VerticalAlignment.Center
            End If
        End If

    End Sub

    ''' <summary>
    ''' This formats only the runs already in the paragraph, so it must be called after the text has
    ''' been placed. Properties the workbook leaves undefined keep the run's existing value, except
    ''' WrapText, which falls back to False.
    ''' </summary>
    Public Sub FormatParagraphButAlignment(ByRef TheParagraph As Paragraph, ByRef TheCell As TableCell, ByVal TheRange As SpreadsheetGear.IRange)
        ' This procedure is used to adapt the formating of a field in excel with the alignment in a docx paragraph. We exlude alignment as its management is different.
        If TheRange.WrapTextDefined Then
            TheCell.CellFormat.WrapText = TheRange.WrapText
        Else
            TheCell.CellFormat.WrapText = False
        End If

        If TheRange.Font.SizeDefined = True Then
            ' CType rounds to the nearest integer, ties to even: 10.5 gives 10 and 11.5 gives 12.
            Dim Fntsz As Integer = CType(TheRange.Font.Size, Integer)
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                ARun.CharacterFormat.Size = Fntsz
            Next
        End If

        If TheRange.Font.NameDefined = True Then
            Dim FntName As String = TheRange.Font.Name
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                ARun.CharacterFormat.FontName = FntName
            Next
        End If

        If TheRange.Font.ColorDefined = True Then
            Dim XColor As System.Drawing.Color = CType(CType(TheRange.Font.Color, SpreadsheetGear.Drawing.Color), System.Drawing.Color)
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                ' ConvertColorToGem keeps only R, G and B, so any alpha in the workbook colour is
                ' dropped.
                ARun.CharacterFormat.FontColor = ConvertColorToGem(XColor)
            Next
        End If

        If TheRange.Font.BoldDefined = True Then
            Dim XBold As Boolean = CType(TheRange.Font.Bold, Boolean)
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                ARun.CharacterFormat.Bold = XBold
            Next
        End If

        If TheRange.Font.ItalicDefined = True Then
            Dim XItalic As Boolean = CType(TheRange.Font.Italic, Boolean)
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                ARun.CharacterFormat.Italic = XItalic
            Next
        End If

        If TheRange.Font.UnderlineDefined = True Then
            Dim XUnderline As Boolean = CType(TheRange.Font.Underline, Boolean)
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                If XUnderline Then
                    ARun.CharacterFormat.UnderlineColor = Color.Black
                    ARun.CharacterFormat.UnderlineStyle = UnderlineType.Single
                Else
                    ARun.CharacterFormat.UnderlineStyle = UnderlineType.None
                End If
            Next
        End If

        If TheRange.Font.StrikethroughDefined = True Then
            Dim XStrikeThrough As Boolean = TheRange.Font.Strikethrough
            For Each ARun As Run In TheParagraph.GetChildElements(True, ElementType.Run)
                If XStrikeThrough Then
                    ARun.CharacterFormat.Strikethrough = True
                Else
                    ARun.CharacterFormat.Strikethrough = False
                End If
            Next
        End If

        Return
    End Sub

    Public Function ConvertColorToGem(ByVal color As System.Drawing.Color) As GemBox.Document.Color
        Return New GemBox.Document.Color(color.R, color.G, color.B)
    End Function

    ''' <summary>
    ''' Each edge falls back to a single black line of width 1 for any part the workbook leaves
    ''' undefined. That means every edge, the diagonals included, gets a border.
    ''' </summary>
    Private Sub FormatCell(ByRef TheCell As TableCell, ByVal TheRange As SpreadsheetGear.IRange)
        'This function is used to format borders of cell in Gembox based on the workbook range items (where table comes form).
        'It first tries to read from range if all borders have the same properties
        TheCell.CellFormat.Borders.SetBorders(MultipleBorderTypes.Right, IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeRight).LineStyleDefined, ConvertLineStyleToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeRight).LineStyle), BorderStyle.Single), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeRight).ColorDefined, ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeRight).Color)), Color.Black), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeRight).WeightDefined, ConvertWeightToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeRight).Weight), 1))
        TheCell.CellFormat.Borders.SetBorders(MultipleBorderTypes.Left, IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeLeft).LineStyleDefined, ConvertLineStyleToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeLeft).LineStyle), BorderStyle.Single), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeLeft).ColorDefined, ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeLeft).Color)), Color.Black), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeLeft).WeightDefined, ConvertWeightToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeLeft).Weight), 1))
        TheCell.CellFormat.Borders.SetBorders(MultipleBorderTypes.Top, IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeTop).LineStyleDefined, ConvertLineStyleToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeTop).LineStyle), BorderStyle.Single), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeTop).ColorDefined, ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeTop).Color)), Color.Black), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeTop).WeightDefined, ConvertWeightToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeTop).Weight), 1))
        TheCell.CellFormat.Borders.SetBorders(MultipleBorderTypes.Bottom, IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeBottom).LineStyleDefined, ConvertLineStyleToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeBottom).LineStyle), BorderStyle.Single), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeBottom).ColorDefined, ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeBottom).Color)), Color.Black), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeBottom).WeightDefined, ConvertWeightToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.EdgeBottom).Weight), 1))

        TheCell.CellFormat.Borders.SetBorders(MultipleBorderTypes.DiagonalDown, IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalDown).LineStyleDefined, ConvertLineStyleToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalDown).LineStyle), BorderStyle.Single), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalDown).ColorDefined, ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalDown).Color)), Color.Black), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalDown).WeightDefined, ConvertWeightToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalDown).Weight), 1))
        TheCell.CellFormat.Borders.SetBorders(MultipleBorderTypes.DiagonalUp, IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalUp).LineStyleDefined, ConvertLineStyleToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalUp).LineStyle), BorderStyle.Single), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalUp).ColorDefined, ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalUp).Color)), Color.Black), IIf(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalUp).WeightDefined, ConvertWeightToWord(TheRange.Borders.Item(SpreadsheetGear.BordersIndex.DiagonalUp).Weight), 1))

        If TheRange.Interior.ColorDefined Then
            TheCell.CellFormat.BackgroundColor = ConvertColorToGem(SpreadsheetGear.Drawing.Color.GetDrawingColor(TheRange.Interior.Color))
        End If

        If TheRange.OrientationDefined Then
            ' Angles above 45 read bottom to top and angles below -45 read top to bottom. For
            ' example, 90 gives BottomToTop, while 30 leaves the direction unchanged.
            If TheRange.Orientation > 45 Then
                TheCell.CellFormat.TextDirection = TableCellTextDirection.BottomToTop
            ElseIf TheRange.Orientation < -45 Then
                TheCell.CellFormat.TextDirection = TableCellTextDirection.TopToBottom
            End If
        End If

    End Sub

    ''' <summary>
    ''' Thin, and any weight not listed, gives 0.25.
    ''' </summary>
    Private Function ConvertWeightToWord(ByVal Weight As SpreadsheetGear.BorderWeight) As Double
        Select Case Weight
            Case SpreadsheetGear.BorderWeight.Hairline
                Return 0.125
            Case SpreadsheetGear.BorderWeight.Medium
                Return 0.5
            Case SpreadsheetGear.BorderWeight.Thick
                Return 0.75
            Case Else
                Return 0.25
        End Select
    End Function

    ''' <summary>
    ''' Any style not listed, including no line, gives BorderStyle.None.
    ''' </summary>
    Private Function ConvertLineStyleToWord(ByVal LineStyle As SpreadsheetGear.LineStyle) As BorderStyle
        Select Case LineStyle
            Case SpreadsheetGear.LineStyle.Continuous
                Return BorderStyle.Single
            Case SpreadsheetGear.LineStyle.Dash
                Return BorderStyle.DashLargeGap
            Case SpreadsheetGear.LineStyle.DashDot
                Return BorderStyle.DotDash
            Case SpreadsheetGear.LineStyle.DashDotDot
                Return BorderStyle.DotDotDash
            Case SpreadsheetGear.LineStyle.Dot
                Return BorderStyle.DashSmallGap
            Case SpreadsheetGear.LineStyle.Double
                Return BorderStyle.Double
            Case SpreadsheetGear.LineStyle.SlantDashDot
                Return BorderStyle.Triple
            Case Else
                Return BorderStyle.None
        End Select
    End Function

#End Region

#Region "Sets documents"

    ''' <summary>
    ''' Returns the path of the document to use, or "" after showing a message. With no merge and no
    ''' settings, the source path is returned even though a copy was saved to TargetDocument.
    ''' </summary>
    Friend Function MergeSetDocument(ByVal SourceDocument As String, ByVal ArticleWorkbook As SpreadsheetGear.IWorkbook) As String
        'This function load the entire document in GemBox Document, look for user settings
        'read the table comands and apply then to create the sets

        Dim TargetDocument As String = MyAPI.GetQdvTempFileName("tmp", "QDVtemp_", True) & ".docx"

        'Delete targetDocument if exists
        If File.Exists(TargetDocument) Then
            Try
                File.Delete(TargetDocument)
            Catch ex As Exception
                Common.MyMsgBoxForAPI(My.Resources.CannotDeleteDocument & " " & TargetDocument & vbCrLf & vbCrLf & ex.Message, vbCritical, "", vbOKOnly)
                Return ""
            End Try
        End If

        'Builds a document in GemBox
        ComponentInfo.SetLicense("YOUR-GEMBOX-DOCUMENT-LICENSE-KEY")
        Dim MyDocument As DocumentModel = Nothing

        If Not File.Exists(SourceDocument) Then
            Common.MyMsgBoxForAPI(My.Resources.CannotFindFile & " " & SourceDocument, vbCritical, "", vbOKOnly)
            Return ""
        End If

        Try
            MyDocument = GemBox.Document.DocumentModel.Load(SourceDocument, LoadOptions.DocxDefault)
        Catch ex As Exception
            Common.MyMsgBoxForAPI(My.Resources.CannotReadDocument & " " & SourceDocument & vbCrLf & vbCrLf & ex.Message, vbCritical, "", vbOKOnly)
            MyDocument = Nothing
            Return ""
        End Try


        'First, we merge the document if it includes a MD merge field
        'for that, we read here the original document to find
        'the field ... MERGEFIELD ... The text could arrive in several fields or in one ...
        'Lets find the MERGEFIELD
        Dim CurrentInlines As DocumentModel
        Dim CurrentFieldType As FieldType
        Dim MergeFieldText As String
        Dim CodePositionInMergedFieldText As Integer
        Dim hasMailMergedField As Boolean = False
        Dim TargetForNextField As String 'This may finaly contain the QTY or NEWQTY value for next parsed field
        Dim FinalTargetForMailMerge As String


        ' The first non-empty merge field is enough to decide that a mail merge is needed.
        For Each CurrentField As GemBox.Document.Field In MyDocument.GetChildElements(True, ElementType.Field)

            CurrentFieldType = CurrentField.FieldType
            If CurrentFieldType = FieldType.MergeField Then
                MergeFieldText = CurrentField.GetInstructionText
                ' Field switches after "\*" are cut off before the name is tested.
                If InStr(MergeFieldText, "\*") > 0 Then
                    MergeFieldText = Left(MergeFieldText, InStr(MergeFieldText, "\*") - 1)
                End If
                MergeFieldText = Trim(MergeFieldText)

                If MergeFieldText <> "" Then
                    hasMailMergedField = True
                    Exit For
                End If
            End If
        Next

        FinalTargetForMailMerge = SourceDocument

        If hasMailMergedField Then
            'we create an historical mergefieldtable form the articleworkbook
            'First we copy the mergefields in the workbook. For that a table is created in article wookbook.
            'The table is populated with the name and value of fields in the sheet. Fields in array are read
            'in order. Mergefields should be in excel sheet and by order of Culumun A then B then C, they sholld be read to start with column A then B then C

            Dim FullDatabase As New Data.DataTable
            Dim QdvMergefields As New Dictionary(Of String, String)

            Dim ValuesTable() As String

            Dim ValCounter As Integer
            For Each NM As SpreadsheetGear.IName In ArticleWorkbook.Names
                Dim NameMF As String = UCase(Trim(NM.Name))
                Dim MFValue As String = ""

                Dim MyNameMustBeCounted As Boolean = False
                Dim NeedToClean As Boolean = False

                'We filter this text to see if it pertains the merge process (not starting by SYSTEM) and rangename is only one cell
                If Not QdvMergefields.ContainsKey(NM.Name) Then
                    ' Names containing "_System_" in any case are not merge values.
                    If InStr(UCase(NameMF), UCase("_System_")) = 0 Then
                        'Step 1: We read cell text content in excel
                        Dim MyRange As SpreadsheetGear.IRange = Nothing
                        Try
                            MyRange = NM.RefersToRange
                        Catch
                        End Try

                        If IsNothing(MyRange) Then
                            ' A name that refers to no range uses its formula text. A leading "="
                            ' and one pair of surrounding quotes are stripped, so ="abc" gives
                            ' abc.
                            MFValue = NM.RefersTo
                            If Left(MFValue & " ", 1) = "=" Then
                                MFValue = Mid(MFValue, 2)
                                If Left(MFValue & " ", 1) = """" Then
                                    MFValue = Mid(MFValue, 2)
                                End If
                                If Right(" " & MFValue, 1) = """" Then
                                    MFValue = Left(MFValue, Len(MFValue) - 1)
                                End If
                            End If

                            'Step 2: We test if it is a text
                            If Left(MFValue & " ", 1) = """" Then
                                MFValue = Mid(MFValue, 2)
                                NeedToClean = True
                            End If

                            'Step 3: We handle the case when double quotes are put instead of one
                            If Right(" " & MFValue, 1) = """" Then
                                'this case is detected when there are Double quotes inside the sring and only single quote around
                                'we just remove the last quotes
                                MFValue = Left(MFValue, Len(MFValue) - 1)
                                NeedToClean = True
                            End If
                            MyNameMustBeCounted = True
                        ElseIf MyRange.RowCount > 1 Or MyRange.ColumnCount > 1 Then
                            'Areas of several cells are not used as merge fields
                        Else
                            MFValue = MyRange.Text
                            MyNameMustBeCounted = True
                        End If
                    End If

                    If MyNameMustBeCounted Then
                        'Step 4: we test if it is not a number also
                        If NeedToClean = False And Not IsNumeric(MFValue) Then
                            NeedToClean = True
                        End If

                        'Step 5: we add the record to the table.
                        QdvMergefields.Add(Trim(NM.Name), MFValue)

                    End If
                End If
            Next

            'End of grab of field values

            ReDim ValuesTable(0 To QdvMergefields.Count - 1)

            'Reserved for table
            ValCounter = -1
            'Table is filled with recorded fileds
            For Each MFKeyValue As KeyValuePair(Of String, String) In QdvMergefields
                ' Columns and ValuesTable are filled in the same dictionary order, so each value
                ' lines up with its column in the single data row.
                FullDatabase.Columns.Add(MFKeyValue.Key, GetType(String))
                ValCounter += 1
                ValuesTable(ValCounter) = MFKeyValue.Value
            Next

            ' With no usable name, no merge is run and the source path is kept as the result.
            If ValCounter > -1 Then
                FullDatabase.Rows.Add(ValuesTable)
            Else
                FullDatabase = Nothing
            End If

            'The document is merged with the values read in the workbook
            If Not IsNothing(FullDatabase) Then
                Try
                    MyDocument.MailMerge.Execute(FullDatabase.Rows(0))
                    FinalTargetForMailMerge = TargetDocument

                Catch ex As Exception
                    Common.MyMsgBoxForAPI(My.Resources.CannotMergeDocument & vbCrLf & vbCrLf & ex.Message, vbExclamation, "", vbOKOnly)
                    Return ""
                End Try

            End If


        End If

        'If document as only one section, we stop here.
        If MyDocument.Sections.Count() = 1 Then
            MyDocument.Save(TargetDocument)
            MyDocument = Nothing
            Return FinalTargetForMailMerge
        End If

        'Then we search if there is at least a single user setting. If none, all the rest is canceled
        'For that we look at the tables of the first section
        Dim MustCreateSetsOnlyWithValidSettings As Boolean = False

        Dim DocumentSettingsListForSets As New DocumentSettingsForSets
        DocumentSettingsListForSets.ResetAll()

        ' Each table in the first section is identified by the text of its first cell. An error
        ' message from any table stops the whole build.
        For Each MyTable As Table In MyDocument.Sections(0).GetChildElements(True, ElementType.Table)
            Dim MyCell As TableCell = MyTable.Rows(0).Cells(0)
            Dim DataWasFound As Boolean = False
            Dim MyMsg As String = ReadDocumentSettingsForSets(GetWholeTextInCell(MyCell), MyTable, DataWasFound, DocumentSettingsListForSets)
            If DataWasFound = True Then MustCreateSetsOnlyWithValidSettings = True

            If MyMsg <> "" Then
                Common.MyMsgBoxForAPI(MyMsg, vbCritical, "", vbOKOnly)
                MyDocument = Nothing
                Return ""
            End If
        Next

        'We stop here if no user setting was recognized
        If MustCreateSetsOnlyWithValidSettings = False Then
            MyDocument.Save(TargetDocument)
            MyDocument = Nothing
            Return FinalTargetForMailMerge
        End If

        'Everything was read, lets show - hide some bookmarks
        Dim MyMessage As String

        ' Show/hide runs before the areas step. An area whose bookmark was removed here is no
        ' longer found, and that stops the build with a message.
        MyMessage = ManageShowHideBookmarksInSets(MyDocument, DocumentSettingsListForSets)
        If MyMessage <> "" Then
            Common.MyMsgBoxForAPI(MyMessage, vbCritical, "", vbOKOnly)
            MyDocument = Nothing
            Return ""
        End If

        MyMessage = ""
        MyMessage = ManageWorkbookAreasInSets(MyDocument, DocumentSettingsListForSets, ArticleWorkbook)
        If MyMessage <> "" Then
            Common.MyMsgBoxForAPI(MyMessage, vbCritical, "", vbOKOnly)
            MyDocument = Nothing
            Return ""
        End If

        'Remove first section
        MyDocument.Sections.RemoveAt(0)

        'set the function result
        FinalTargetForMailMerge = TargetDocument

        'Save the document
        MyDocument.Save(TargetDocument)
        MyDocument = Nothing

        Return FinalTargetForMailMerge

    End Function


    ''' <summary>
    ''' Stops at the first area that returns a message. "CONTINUEFOR" and "" both move on to the
    ''' next area.
    ''' </summary>
    Private Function ManageWorkbookAreasInSets(ByRef Document As DocumentModel, ByVal Ds As DocumentSettingsForSets, ByRef ArticleWorkbookForSets As SpreadsheetGear.IWorkbook) As String
        'Inserts the workbook areas listed in the settings at their bookmarks

        If IsNothing(Ds.WorkbookAreasArray) Then
            Return ""
        End If

        Dim BookmarkTable() As String = Nothing

        For Counter As Integer = 0 To Ds.WorkbookAreasArray.Length - 1
            'Default treatment
            Dim AreaName As String = Trim(Ds.WorkbookAreasArray(Counter).AreaName)
            Dim BookmarkName As String = Trim(Ds.WorkbookAreasArray(Counter).BookmarkName)
            ' BookmarkTable is shared across the loop, so the document's bookmark list is read
            ' only once.
            BookmarkName = GetTrueBookmarkName(BookmarkName, BookmarkTable, Document)
            If BookmarkName = "" Or AreaName = "" Then
                Continue For
            End If

            Dim Ms As String

            Ms = ProceedWithInsertAreas("FORSETS", BookmarkName, AreaName, Ds.WorkbookAreasArray(Counter).FitToPageWidth, Ds.WorkbookAreasArray(Counter).AdjustRowHeight, BookmarkTable, Document, Nothing, ArticleWorkbookForSets)
            If Ms <> "CONTINUEFOR" Then
                If Ms <> "" Then
                    Return Ms
                End If
            End If

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Removes the passage of every bookmark whose entry is "yes". A bookmark that cannot be found
    ''' returns a message, which stops the build. Start and end markers in different sections, or an
    ''' error while removing, show a message and continue with the next entry.
    ''' </summary>
    Private Function ManageShowHideBookmarksInSets(ByRef Document As DocumentModel, ByVal Ds As DocumentSettingsForSets) As String
        'Will manage Bookmarks from the setting sheet that need to be suppressed
        'In this procedure, we work quite differnetly than in classic document
        ' We will delete here any bookmark which text needs to be removed.

        If IsNothing(Ds.BmkRemoveArray) Then
            Return ""
        End If

        Try
            For Counter As Integer = 0 To Ds.BmkRemoveArray.Length - 1
                'Default treatment
                If Trim(Ds.BmkRemoveArray(Counter).BookmarkName) = "" Then
                    Continue For
                End If
                Dim BookmarkName As String = Trim(Ds.BmkRemoveArray(Counter).BookmarkName)
                Dim YesNo As Boolean = Ds.BmkRemoveArray(Counter).Value
                If BookmarkName = "" Or Not YesNo Then
                    Continue For
                End If

                'We suppress bookmark

                Dim BkmkName As String = GetTrueBookmarkNameForSets(BookmarkName, Document)
                Dim BkmkStartParagraph As Paragraph
                Dim BkmkEndParagraph As Paragraph
                Try
                    BkmkStartParagraph = CType(Document.Bookmarks(BkmkName).Start.Parent, Paragraph)
                    BkmkEndParagraph = CType(Document.Bookmarks(BkmkName).End.Parent, Paragraph)
                Catch
                    Return My.Resources.CantFindBMKDuplicated & " " & BkmkName
                End Try

                Dim SectionIndexBookMarkStart As Integer = -1
                Dim SectionBookMarkStart As Section = GetParentSection(BkmkStartParagraph, SectionIndexBookMarkStart)
                Dim SectionIndexBookMarkEnd As Integer = -1
                Dim SectionBookMarkEnd As Section = GetParentSection(BkmkEndParagraph, SectionIndexBookMarkEnd)
                If SectionBookMarkStart Is SectionBookMarkEnd And SectionIndexBookMarkEnd <> -1 And SectionIndexBookMarkStart <> -1 Then 'we test if the section are the same and both have been found

                    'We read the blocks in the section to find each bookmark start and end postion
                    'once found, start to erase from the end, staring by the latest blocks
                    'Find the exact position of the two bookmarks in their respective blocks
                    Dim BkmkStartField As BookmarkStart = Nothing
                    Dim BkmkStartInlinePosition As Integer = -1
                    ' Finds the first start marker with exactly this name directly in the
                    ' paragraph's inlines. Its position stays -1 when the marker is not found
                    ' there.
                    For Each MyInline As Inline In BkmkStartParagraph.Inlines
                        Select Case MyInline.ElementType
                            Case ElementType.BookmarkStart
                                If IsNothing(BkmkStartField) Then
                                    'We can process this one
                                    Dim MyBkmkStart As BookmarkStart = CType(MyInline, BookmarkStart)
                                    'We Continue only of the bookmark is not empty
                                    If MyBkmkStart.Name = BkmkName Then
                                        BkmkStartField = MyBkmkStart
                                        BkmkStartInlinePosition = BkmkStartParagraph.Inlines.IndexOf(MyBkmkStart)
                                    End If
                                End If
                        End Select
                    Next
                    'Then we search the bookmark end value
                    Dim BkmkEndField As BookmarkEnd = Nothing
                    Dim BkmkEndInlinePosition As Integer = -1
                    For Each MyInline As Inline In BkmkEndParagraph.Inlines
                        Select Case MyInline.ElementType
                            Case ElementType.BookmarkEnd
                                If IsNothing(BkmkEndField) Then
                                    'We can process this one
                                    Dim MyBkmkend As BookmarkEnd = CType(MyInline, BookmarkEnd)
                                    'We Continue only of the bookmark is not empty
                                    If MyBkmkend.Name = BkmkName Then
                                        BkmkEndField = MyBkmkend
                                        BkmkEndInlinePosition = BkmkEndParagraph.Inlines.IndexOf(MyBkmkend)
                                    End If
                                End If
                        End Select
                    Next

                    'Then we realize the process itself
                    Try
                        ' Blocks are walked from the last index down, so removing a block never
                        ' shifts the lower indices still to be visited. The end paragraph is
                        ' handled before the start paragraph, and the start index stays valid.
                        For ElementIndex = SectionBookMarkStart.Blocks.Count - 1 To 0 Step -1
                            If ElementIndex <= SectionIndexBookMarkEnd And ElementIndex >= SectionIndexBookMarkStart Then
                                ' This case applies when start and end are in the same block. Only
                                ' that paragraph's inlines between the markers are removed, and
                                ' the paragraph goes only if nothing is left in it.
                                If ElementIndex = SectionIndexBookMarkStart And SectionIndexBookMarkStart = SectionIndexBookMarkEnd Then
                                    'The two bookmarks are in the same paragraph. We have to be carefull is such a case we remove the bookmark text
                                    If SectionBookMarkStart.Blocks.Item(ElementIndex).ElementType = ElementType.Paragraph Then
                                        'Here we take BkmkStartInlinePosition and as long as inlines is lower we erase in both cases
                                        For InlineCounter As Integer = BkmkEndInlinePosition To BkmkStartInlinePosition Step -1
                                            ' Every pass removes at the same index, so the inlines
                                            ' from the start marker through the end marker are
                                            ' removed, both markers included. For example, start
                                            ' at 2 and end at 5 gives four removals at index 2.
                                            CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.RemoveAt(BkmkStartInlinePosition)
                                        Next

                                        If SectionBookMarkStart.Blocks.Item(ElementIndex).ElementType = ElementType.Paragraph AndAlso CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.Count = 0 Then
                                            'The paragraph is now empty. We remove the paragraph where the bookmark was. 
                                            SectionBookMarkStart.Blocks.RemoveAt(ElementIndex)
                                        End If
                                    End If

                                ElseIf ElementIndex = SectionIndexBookMarkStart Then 'This condition covers the start of the process
                                    'We remove the inlines from the bookmark start to the end of the paragraph, then the paragraph if it is empty
                                    If BkmkStartInlinePosition > -1 Then
                                        ' The upper bound is evaluated once, so this removes Count
                                        ' minus start-position inlines from the end. That takes
                                        ' out the start marker and everything after it in the
                                        ' paragraph.
                                        For InlineCounter As Integer = BkmkStartInlinePosition To CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.Count - 1
                                            CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.RemoveAt(CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.Count - 1)
                                        Next
                                    End If
                                    If CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.Count = 0 Then
                                        'The paragraph is now empty. We remove the paragraph where the bookmark was.
                                        SectionBookMarkStart.Blocks.RemoveAt(ElementIndex)
                                    End If
                                ElseIf ElementIndex = SectionIndexBookMarkEnd Then
                                    If BkmkEndInlinePosition > -1 Then
                                        'We remove the inlines from the start of the paragraph to the bookmark end
                                        For InlineCounter As Integer = BkmkEndInlinePosition To 0 Step -1
                                            CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.RemoveAt(0)
                                        Next
                                        If CType(SectionBookMarkStart.Blocks.Item(ElementIndex), Paragraph).Inlines.Count = 0 Then
                                            'The paragraph is now empty. We remove the paragraph where the bookmark was.
                                            SectionBookMarkStart.Blocks.RemoveAt(ElementIndex)
                                        End If
                                    End If

                                Else 'most of the case we just remove the paragraph
                                    ' Blocks strictly between the start and end blocks are removed
                                    ' whole, whatever their type.
                                    SectionBookMarkStart.Blocks.RemoveAt(ElementIndex)
                                End If
                            End If

                        Next
                    Catch ex As Exception
                        Common.MyMsgBoxForAPI(String.Format(My.Resources.CannotAdaptShowHide, BkmkName) & vbCrLf & vbCrLf & ex.Message, vbCritical, "", vbOKOnly)
                    End Try
                Else
                    Common.MyMsgBoxForAPI(My.Resources.BookmarkIsWrong & " " & BookmarkName, vbExclamation, "", vbOKOnly)
                End If
            Next
        Catch ex As Exception
            Common.MyMsgBoxForAPI(My.Resources.CantManageShowHide & vbCrLf & vbCrLf & ex.Message, vbExclamation, My.Resources.CannotRefresh, vbOKOnly)
            Return My.Resources.CantManageShowHide & vbCrLf & vbCrLf & ex.Message
        End Try

        Return ""
    End Function


    ''' <summary>
    ''' Finds the section whose block list holds the paragraph, looking up at most five levels.
    ''' PositionInSection gets the index of the top-level block, not of the paragraph itself. For
    ''' example, a paragraph in a cell of a table placed directly in a section resolves at the
    ''' fourth level (cell, row, table, section), and the index is the table's. When Nothing is
    ''' returned, PositionInSection keeps whatever the caller passed in, which callers set to -1.
    ''' </summary>
    Private Function GetParentSection(ByRef Para As Paragraph, ByRef PositionInSection As Integer) As Section
        'This function is not straigtfornward and may evolve from Table to table depending on what kind of table Bookmark is placed in
        'All element above are exams to find the section the paragraph is placed in.
        'This sub have been tested and is efficient as long as there are no special elements in tables (images, subtables ...) in this case it may not work
        'It returns also the position of the selection

        If Not IsNothing(Para) Then

            If IsNothing(Para.Parent) Then
                Return Nothing
            ElseIf Para.Parent.ElementType = ElementType.Section Then
                PositionInSection = CType(Para.Parent, Section).Blocks.IndexOf(Para)
                Return CType(Para.Parent, Section)
            ElseIf IsNothing(Para.Parent.Parent) Then
                Return Nothing
            ElseIf Para.Parent.Parent.ElementType = ElementType.Section Then
                PositionInSection = CType(Para.Parent.Parent, Section).Blocks.IndexOf(Para.Parent)
                Return CType(Para.Parent.Parent, Section)
            ElseIf IsNothing(Para.Parent.Parent.Parent) Then
                Return Nothing
            ElseIf Para.Parent.Parent.Parent.ElementType = ElementType.Section Then
                PositionInSection = CType(Para.Parent.Parent.Parent, Section).Blocks.IndexOf(Para.Parent.Parent)
                Return CType(Para.Parent.Parent.Parent, Section)
            ElseIf IsNothing(Para.Parent.Parent.Parent.Parent) Then
                Return Nothing
            ElseIf Para.Parent.Parent.Parent.Parent.ElementType = ElementType.Section Then
                PositionInSection = CType(Para.Parent.Parent.Parent.Parent, Section).Blocks.IndexOf(Para.Parent.Parent.Parent)
                Return CType(Para.Parent.Parent.Parent.Parent, Section)
            ElseIf IsNothing(Para.Parent.Parent.Parent.Parent.Parent) Then
                Return Nothing
            ElseIf Para.Parent.Parent.Parent.Parent.Parent.ElementType = ElementType.Section Then
                PositionInSection = CType(Para.Parent.Parent.Parent.Parent.Parent, Section).Blocks.IndexOf(Para.Parent.Parent.Parent.Parent)
                Return CType(Para.Parent.Parent.Parent.Parent.Parent, Section)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the first bookmark whose name matches ignoring case and outer spaces. With no match,
    ''' the input is returned as given.
    ''' </summary>
    Private Function GetTrueBookmarkNameForSets(ByVal MyBookmark As String, ByRef Document As DocumentModel) As String
        'We search for available bookmark that has the same value as the input MyBookmark.
        'If found, we return the bookmark itself
        'If itis not found we return the input bookmark
        For Counter As Integer = 0 To Document.Bookmarks.Count - 1
            Dim CurrentBookmark As String = Document.Bookmarks(Counter).Name
            If CurrentBookmark.ToLower().Trim() = MyBookmark.ToLower().Trim() Then
                Return CurrentBookmark
            End If
        Next
        Return MyBookmark
    End Function

    ''' <summary>
    ''' Recognises "Remove Bookmarks" (2 columns) and "Workbook Areas" (4 columns) tables, matched
    ''' ignoring case. Both the table and its last row must have that many cells. Entries start at
    ''' the third row, rows with an empty key cell are skipped, and "yes" in any case means True.
    ''' </summary>
    Private Function ReadDocumentSettingsForSets(ByVal Text As String, ByVal SourceTable As Table, ByRef DataWasFound As Boolean, ByRef Ds As DocumentSettingsForSets) As String

        DataWasFound = False
        If UCase(Text) = UCase("Remove Bookmarks") Then
            DataWasFound = True

            Dim NbOfShowHideFound As Integer = 0
            'First we check that calling Sortd table is 2 columns
            Ds.BmkRemoveArray = Nothing
            If SourceTable.Columns.Count = 2 Then
                Dim LastRow As TableRow
                If GetColumnCountOfLastRow(SourceTable) = 2 Then
                    'This is the case for now
                    'lets open record set to populate the Indicator array (1 redim per loop)
                    If SourceTable.Rows.Count < 3 Then
                        'Document empty
                    Else
                        For Counter As Integer = 2 To SourceTable.Rows.Count - 1
                            LastRow = SourceTable.Rows(Counter)
                            Dim CellA As String = UCase(Trim(GetWholeTextInCell(LastRow.Cells(0))))
                            Dim CellB As String = UCase(Trim(GetWholeTextInCell(LastRow.Cells(1))))

                            If CellA <> "" And CellB <> "" Then
                                Ds.RedimShowHideArray(NbOfShowHideFound + 1)
                                Ds.BmkRemoveArray(NbOfShowHideFound).BookmarkName = CellA
                                If CellB.ToLower().Trim() = "yes" Then
                                    Ds.BmkRemoveArray(NbOfShowHideFound).Value = True
                                Else
                                    Ds.BmkRemoveArray(NbOfShowHideFound).Value = False
                                End If
                                NbOfShowHideFound += 1
                            End If
                        Next
                    End If
                Else
                    Return My.Resources.WrongRemoveBookmarkPatternSets
                End If
            Else
                Return My.Resources.WrongRemoveBookmarkPatternSets
            End If

        ElseIf UCase(Text) = UCase("Workbook Areas") Then
            DataWasFound = True

            Dim NbTopicDisplaysFound As Integer = 0
            'First we check that calling Sortd table is 4 columns
            If SourceTable.Columns.Count = 4 Then
                Dim LastRow As TableRow
                If GetColumnCountOfLastRow(SourceTable) = 4 Then
                    'This is the case for now
                    'lets open record set to populate the Indicator array (1 redim per loop)
                    If SourceTable.Rows.Count < 3 Then
                        'Document empty

                    Else
                        For Counter As Integer = 2 To SourceTable.Rows.Count - 1
                            LastRow = SourceTable.Rows(Counter)
                            Dim NewAreaName As String = UCase(Trim(GetWholeTextInCell(LastRow.Cells(0))))
                            Dim BkmrkName As String = UCase(Trim(GetWholeTextInCell(LastRow.Cells(1))))
                            Dim YesNoFit2Page As String = UCase(Trim(GetWholeTextInCell(LastRow.Cells(2))))
                            Dim YesNoAdjustRowHeight As String = UCase(Trim(GetWholeTextInCell(LastRow.Cells(3))))

                            If NewAreaName <> "" And BkmrkName <> "" Then
                                Ds.RedimWorkbookAreasArray(NbTopicDisplaysFound + 1)
                                Ds.WorkbookAreasArray(NbTopicDisplaysFound).AreaName = NewAreaName
                                Ds.WorkbookAreasArray(NbTopicDisplaysFound).BookmarkName = BkmrkName
                                If YesNoFit2Page.ToLower().Trim() = "yes" Then
                                    Ds.WorkbookAreasArray(NbTopicDisplaysFound).FitToPageWidth = True
                                Else
                                    Ds.WorkbookAreasArray(NbTopicDisplaysFound).FitToPageWidth = False

                                End If
                                If YesNoAdjustRowHeight.ToLower().Trim() = "yes" Then
                                    Ds.WorkbookAreasArray(NbTopicDisplaysFound).AdjustRowHeight = True
                                Else
                                    Ds.WorkbookAreasArray(NbTopicDisplaysFound).AdjustRowHeight = False

                                End If
                                NbTopicDisplaysFound += 1
                            End If
                        Next
                    End If

                Else
                    Return My.Resources.WrongWorkbokAreasPatternSets
                End If
            Else
                Return My.Resources.WrongWorkbokAreasPatternSets
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Reads the last row because a table's column count can differ from the cells present in its
    ''' rows.
    ''' </summary>
    Private Function GetColumnCountOfLastRow(ByVal MyTable As Table) As Integer
        Return MyTable.Rows.Item(MyTable.Rows.Count - 1).Cells.Count
    End Function

    ''' <summary>
    ''' Joins the text of every run in the cell, at any depth, with no separator.
    ''' </summary>
    Private Function GetWholeTextInCell(ByVal TheCell As TableCell) As String
        Dim ComposedText As String = ""
        For Each Myrun As Run In TheCell.GetChildElements(True, ElementType.Run)
            ComposedText &= Myrun.Text
        Next
        Return ComposedText
    End Function
#End Region


End Class
End Namespace

Imports System.IO

Namespace QDAPI
Partial Public Class clQDVAnalytics

    ''' <summary>
    ''' merge other files to the base one
    ''' </summary>
    ''' <param name="FilesToMerge"></param>
    ''' <param name="ReturnedMergedFile"></param>
    ''' <returns>List(of string) if Error; if suceed, return nothing. Call Refresh to finish</returns>
    Public Shared Function MergeAllFiles(ByVal FilesToMerge As List(Of String), ByRef ReturnedMergedFile As String, ByRef TempFilesToKill As List(Of String), Optional ByRef WaitingForm As frmEditableProgressPanel = Nothing, Optional DisplayWattingForm As Boolean = True) As List(Of String)
        ' Records whether this call owns the progress form. Only a form created here is disposed,
        ' so a form passed in by the caller stays open.
        Dim WaitFormCreated As Boolean = False
        ' With a single file there is no temporary copy: the original path is returned unchanged.
        ' An empty list skips this block and fails on FilesToMerge.Item(0), so callers must pass
        ' at least one file.
        If FilesToMerge.Count > 1 Then

            If IsNothing(WaitingForm) And DisplayWattingForm Then
                WaitingForm = New frmEditableProgressPanel
                WaitingForm.ShowWaitingForm()
                WaitFormCreated = True
            End If
            Try
                If DisplayWattingForm Then WaitingForm.SetDescription = My.Resources.WaitingMessage24

                'Search for the largest file
                Dim CurrentMax As Integer = 0
                Dim FileWithMax As String = ""

                For Each TheFile In FilesToMerge
                    Dim TheFileInfo = My.Computer.FileSystem.GetFileInfo(TheFile)
                    ' Strict ">" keeps the first of several equally large files. If every file is
                    ' empty, FileWithMax stays "" and the copy below fails with the CannotCopy
                    ' message.
                    If TheFileInfo.Length > CurrentMax Then
                        FileWithMax = TheFile
                        CurrentMax = CInt(TheFileInfo.Length)
                    End If
                Next

                If DisplayWattingForm Then WaitingForm.SetDescription = String.Format(My.Resources.WaitingMessage25, Path.GetFileName(FileWithMax))
                'Open a file to open the largest one
                Dim TempLargestFile As String = System.IO.Path.GetTempFileName()
                TempFilesToKill.Add(TempLargestFile)
                TempLargestFile &= ".xlsx"
                ' Registered before the copy, so the caller can delete it even when the copy
                ' fails.
                TempFilesToKill.Add(TempLargestFile)
                Try
                    ' Only this temporary copy is opened as the base and saved, so the largest
                    ' source file itself is never written.
                    File.Copy(FileWithMax, TempLargestFile, True)
                Catch ex As Exception
                    Return New List(Of String) From {String.Format(My.Resources.CannotCopyFilesToTemp, FileWithMax, TempLargestFile), My.Resources.CannotCopy}
                End Try

                If DisplayWattingForm Then WaitingForm.SetDescription = My.Resources.WaitingMessage26

                'Open the workbook
                Dim TheComingBaseWorkbook As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(TempLargestFile)

                'list all workbooks (excepted the base)
                Dim ListOfWorkbooksToAdd As New List(Of SpreadsheetGear.IWorkbook)
                For Each TheFile In FilesToMerge
                    ' Paths are compared as exact strings. A file listed twice under another
                    ' spelling is opened twice, and its IDs then clash as duplicates.
                    If Not TheFile = FileWithMax Then
                        ' Added workbooks are opened from their own paths but never saved, so they
                        ' are only read.
                        ListOfWorkbooksToAdd.Add(SpreadsheetGear.Factory.GetWorkbook(TheFile))
                    End If
                Next

                'Get all columnnames for each main sheet of WBSData
                Dim TheMainWBSDataSheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.Item("WBSData")
                Dim ColumnNamesOfTheMainWBSDataSheet As New List(Of String)
                ' Assumes the used range starts at A1, so ColumnCount - 1 is the last column
                ' index. Blank headers are recorded as "".
                For ColCpt As Integer = 0 To TheMainWBSDataSheet.UsedRange.ColumnCount - 1
                    If Not ColumnNamesOfTheMainWBSDataSheet.Contains(TheMainWBSDataSheet.Cells(0, ColCpt).Text) Then
                        ColumnNamesOfTheMainWBSDataSheet.Add(TheMainWBSDataSheet.Cells(0, ColCpt).Text)
                    End If
                Next

                'Get all columnnames for each Global_Variables sheet
                Dim TheMainGVSheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.Item("Global_Variables")
                Dim ColumnNamesOfTheMainGVSheet As New List(Of String)
                For ColCpt As Integer = 0 To TheMainGVSheet.UsedRange.ColumnCount - 1
                    If Not ColumnNamesOfTheMainGVSheet.Contains(TheMainGVSheet.Cells(0, ColCpt).Text) Then
                        ColumnNamesOfTheMainGVSheet.Add(TheMainGVSheet.Cells(0, ColCpt).Text)
                    End If
                Next

                'Get all columnnames for each Ignored_Items sheet
                Dim TheMainIISheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.Item("Ignored_Items")
                Dim ColumnNamesOfTheMainIISheet As New List(Of String)
                For ColCpt As Integer = 0 To TheMainIISheet.UsedRange.ColumnCount - 1
                    If Not ColumnNamesOfTheMainIISheet.Contains(TheMainIISheet.Cells(0, ColCpt).Text) Then
                        ColumnNamesOfTheMainIISheet.Add(TheMainIISheet.Cells(0, ColCpt).Text)
                    End If
                Next

                'Get all columnnames for each Information sheet
                Dim TheMainISheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.Item("Information")
                Dim ColumnNamesOfTheMainISheet As New List(Of String)
                For ColCpt As Integer = 0 To TheMainISheet.UsedRange.ColumnCount - 1
                    If Not ColumnNamesOfTheMainISheet.Contains(TheMainISheet.Cells(0, ColCpt).Text) Then
                        ColumnNamesOfTheMainISheet.Add(TheMainISheet.Cells(0, ColCpt).Text)
                    End If
                Next

                'Get all columnnames for each Gantt_Transfer sheet
                Dim TheMainGTSheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.Item("Gantt_Transfer")
                Dim ColumnNamesOfTheGTISheet As New List(Of String)
                ' Gantt_Transfer is optional, and Item returns Nothing when it is missing.
                ' WBSData, Global_Variables, Ignored_Items and Information are used without a
                ' check, so a missing one fails into the outer catch.
                If Not IsNothing(TheMainGTSheet) Then
                    For ColCpt As Integer = 0 To TheMainGTSheet.UsedRange.ColumnCount - 1
                        If Not ColumnNamesOfTheGTISheet.Contains(TheMainGTSheet.Cells(0, ColCpt).Text) Then
                            ColumnNamesOfTheGTISheet.Add(TheMainGTSheet.Cells(0, ColCpt).Text)
                        End If
                    Next
                End If

                'List all ids of rows on WBSData of the main workbook to know if data is found in both side - then use overwrite
                Dim ListOfIDsOnTheMainSheet As New Dictionary(Of String, Integer)

                ' Row 0 is the header, and blank IDs are skipped. An ID repeated inside the base
                ' sheet throws here, outside the inner Try, and is reported as a general merge
                ' failure rather than as duplicate IDs.
                For Rowcpt As Integer = 1 To TheMainWBSDataSheet.UsedRange.RowCount - 1
                    If Not TheMainWBSDataSheet.Cells(Rowcpt, 0).Text = "" Then
                        ListOfIDsOnTheMainSheet.Add(TheMainWBSDataSheet.Cells(Rowcpt, 0).Text, 0)
                    End If
                Next

                'Now for each workbook, add data
                For Each TheFileWorkbook In ListOfWorkbooksToAdd

                    'First copy/Paste WBSDatasheet (inspired from the technique used by SpreadsheetGear) / manage the overwriting or adding of the rows

                    'For each sheet, we check the ID reported in the WBSData sheet (to know which items is impacted and if it's an overwrite)
                    'Then for each column on the main/add sheet, check if column exists and if not,
                    '    => add the column
                    'In each Column, add each date
                    If DisplayWattingForm Then WaitingForm.SetDescription = String.Format(My.Resources.WaitingMessage23, TheFileWorkbook.Name)

                    Dim TmpNRsheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.Item("NR_Planner data")
                    If Not IsNothing(TmpNRsheet) Then
                        Dim LastRowInNR As Integer = TmpNRsheet.UsedRange.RowCount - 1

                    End If

                    'First deal with WBSData
                    Dim TheWBSDataSheet As SpreadsheetGear.IWorksheet = TheFileWorkbook.Worksheets.Item("WBSData")

                    'Work on each sheet
                    Dim TheColumnIDsInMain As New List(Of String)
                    ' TheColumnIDsInMain is passed here as the optional last parameter, so it
                    ' comes back holding the non-blank row IDs of the added WBSData sheet, not
                    ' column names. The column-name list is the first argument, and it also grows
                    ' with any columns appended to the base sheet.
                    ManageMergingOfSheets(ColumnNamesOfTheMainWBSDataSheet, TheMainWBSDataSheet, TheWBSDataSheet, TheColumnIDsInMain)
                    'Add to list of IDs found in the main sheets
                    Try
                        For Each TheID In TheColumnIDsInMain
                            ' Dictionary.Add throws when the key is already present. So an ID that
                            ' already exists in the base sheet or in an earlier added file stops
                            ' the whole merge with the duplicate-IDs message. Matching is exact,
                            ' case-sensitive text. By then the rows are already pasted into the
                            ' base WBSData, but this path returns before the workbook is saved.
                            ListOfIDsOnTheMainSheet.Add(TheID, 0)
                        Next
                    Catch ex As Exception
                        Return New List(Of String) From {String.Format(My.Resources.DuplicateIDs, vbCrLf & vbCrLf), My.Resources.DuplicateIDsTitle}
                    End Try

                    'then do the same for Global_Variables
                    Dim TheGVSheet As SpreadsheetGear.IWorksheet = TheFileWorkbook.Worksheets.Item("Global_Variables")
                    ManageMergingOfSheets(ColumnNamesOfTheMainGVSheet, TheMainGVSheet, TheGVSheet)

                    'then do the same for Ignored_Items
                    Dim TheIISheet As SpreadsheetGear.IWorksheet = TheFileWorkbook.Worksheets.Item("Ignored_Items")
                    ManageMergingOfSheets(ColumnNamesOfTheMainIISheet, TheMainIISheet, TheIISheet)

                    'then do the same for Information
                    Dim TheISheet As SpreadsheetGear.IWorksheet = TheFileWorkbook.Worksheets.Item("Information")
                    ManageMergingOfSheets(ColumnNamesOfTheMainISheet, TheMainISheet, TheISheet)

                    Dim TheGTSheet As SpreadsheetGear.IWorksheet = Nothing

                    'Then deal with other sheets (namely Dates of different types)
                    For Each TheDatasheet As SpreadsheetGear.IWorksheet In TheFileWorkbook.Worksheets
                        If Not TheDatasheet.Name.ToLower = "wbsdata" AndAlso
                            Not TheDatasheet.Name.ToLower = "global_variables" AndAlso
                            Not TheDatasheet.Name.ToLower = "ignored_items" AndAlso
                            Not TheDatasheet.Name.ToLower = "information" AndAlso
                            Not TheDatasheet.Name.ToLower = "gantt_transfer" Then

                            Dim SheetType As String = ""

                            'Get the sheet type to know how to manage this sheet
                            For Each NameOnThisSheet As SpreadsheetGear.IName In TheDatasheet.Names
                                ' Sheet-scoped names appear as "Sheet!SHEETTYPE", and the first
                                ' one found wins. A RefersTo of ="TIMEFRAME_DATES" becomes
                                ' TIMEFRAME_DATES once "=" and quotes are removed. A sheet without
                                ' such a name keeps "", matches no branch below and is left out of
                                ' the merge.
                                If NameOnThisSheet.Name.EndsWith("!SHEETTYPE") Then
                                    SheetType = NameOnThisSheet.RefersTo.Replace("=", "").Replace("""", "")
                                    Exit For
                                End If
                            Next

                            'Once we get the sheetType, define how to manage the sheet
                            If SheetType.ToLower.Contains("TIMEFRAME_DATES".ToLower) Then

                                'if the sheet is only 4 cols (ID, Date, Date_AsText and Value, so TimeFrame_Date, then
                                '   check the main sheet and get the last row and add the new date in the same column and the value, then add the value
                                ''ID|Date|Value|Date_as_Text
                                'First check if the headers are corresponding
                                If TheDatasheet.Cells(0, 0).Text = "ID" AndAlso TheDatasheet.Cells(0, 1).Text = "Date" AndAlso TheDatasheet.Cells(0, 2).Text = "Value" AndAlso TheDatasheet.Cells(0, 3).Text = "Date_as_Text" Then

                                    Dim DoesSheetExistInMainWorkbook As Boolean = False
                                    'Check if the sheet exist within the main workbook
                                    For Each MainWorkbookTFDSheet As SpreadsheetGear.IWorksheet In TheComingBaseWorkbook.Worksheets
                                        ' Sheet names match ignoring case.
                                        If MainWorkbookTFDSheet.Name.ToLower = TheDatasheet.Name.ToLower Then

                                            'If the sheet exists, then go at the last row of the date sheet
                                            Dim LastRowOfMainSheet As Integer = MainWorkbookTFDSheet.UsedRange.RowCount
                                            'Copy/paste in this row
                                            Dim LastRowOfAddSheet As Integer = TheDatasheet.UsedRange.RowCount - 1
                                            'Copy/Paste (only one row due to the structure of a time frame date sheet)
                                            If LastRowOfAddSheet >= 1 Then
                                                ' UsedRange.RowCount is the index of the first free
                                                ' row. Example: a main sheet with a header and 5
                                                ' rows has RowCount 6, and an add sheet with
                                                ' RowCount 4 sends rows 1 to 3 into rows 6 to 8.
                                                ' Only values in columns 0 to 3 are pasted.
                                                TheDatasheet.Range(1, 0, LastRowOfAddSheet, 3).Copy(MainWorkbookTFDSheet.Range(LastRowOfMainSheet, 0, LastRowOfMainSheet + LastRowOfAddSheet - 1, 3), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)
                                                'Here clear blank rows
                                                ClearBlankRowInSheet(MainWorkbookTFDSheet, 3)
                                            End If

                                            DoesSheetExistInMainWorkbook = True
                                            Exit For
                                        End If
                                    Next
                                    If Not DoesSheetExistInMainWorkbook Then
                                        'If however the sheet does not exists, then add it at the end of the other sheets
                                        Dim TargetSheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.AddAfter(TheComingBaseWorkbook.Worksheets(TheComingBaseWorkbook.Worksheets.Count - 1))
                                        'Copy/paste all range in the main workbook
                                        TheDatasheet.Range.Cells.Copy(TargetSheet.Range.Cells, SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
                                        TargetSheet.Name = TheDatasheet.Name
                                        TargetSheet.Names.Add("SHEETTYPE", "=""" & SheetType & """")
                                        'Here clear blank rows
                                        ClearBlankRowInSheet(TargetSheet, 3)
                                    End If

                                End If
                            ElseIf SheetType.ToLower.Contains("OVERHEAD_DATES".ToLower) OrElse SheetType.ToLower.Contains("TIME_PLANNER_BASED".ToLower) Then
                                'If the sheet is identified as a DATE sheet, then
                                '   => check the main sheet and get the last row to copy/paste only dates afterwards
                                'Check if the headers are corresponding
                                Dim DoesSheetExistInMainWorkbook As Boolean = False
                                'Check if the sheet exist within the main workbook
                                For Each MainWorkbookDateSheet As SpreadsheetGear.IWorksheet In TheComingBaseWorkbook.Worksheets
                                    If MainWorkbookDateSheet.Name.ToLower = TheDatasheet.Name.ToLower Then

                                        'If the sheet exists, then go at the last row of the date sheet
                                        Dim LastRowOfMainSheet As Integer = MainWorkbookDateSheet.UsedRange.RowCount
                                        'Copy/paste in this row
                                        Dim LastRowOfAddSheet As Integer = TheDatasheet.UsedRange.RowCount - 1
                                        Dim LastColOfAddSheet As Integer = TheDatasheet.UsedRange.ColumnCount - 1

                                        'Check if all values of the ADD and the MAIN sheet correspond
                                        For ColCpt As Integer = 0 To LastColOfAddSheet
                                            ' Only the added sheet's columns are compared,
                                            ' ignoring case. Extra trailing columns in the main
                                            ' sheet pass. Any mismatch aborts the whole merge
                                            ' unsaved.
                                            If Not TheDatasheet.Cells(0, ColCpt).Text.ToLower = MainWorkbookDateSheet.Cells(0, ColCpt).Text.ToLower Then
                                                Return New List(Of String) From {String.Format(My.Resources.SheetDoesntHaveSameColumns, MainWorkbookDateSheet.Name), My.Resources.HeadingColumnsMismatch}
                                            End If
                                        Next

                                        'If checkmark succeed, then merge values
                                        Dim TheDatePosition As Integer = 0
                                        For ColCpt As Integer = 0 To LastColOfAddSheet
                                            ' The first header "Date" sets the blank-row test
                                            ' column. Without one, column 0 is used.
                                            If TheDatasheet.Cells(0, ColCpt).Text.ToLower = "Date".ToLower Then
                                                TheDatePosition = ColCpt
                                                Exit For
                                            End If
                                        Next
                                        If LastRowOfAddSheet >= 1 Then
                                            TheDatasheet.Range(1, 0, LastRowOfAddSheet, LastColOfAddSheet).Copy(MainWorkbookDateSheet.Range(LastRowOfMainSheet, 0, LastRowOfMainSheet + LastRowOfAddSheet - 1, LastColOfAddSheet), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)
                                            'Here clear blank rows
                                            ClearBlankRowInSheet(MainWorkbookDateSheet, TheDatePosition)
                                        End If

                                        DoesSheetExistInMainWorkbook = True
                                        Exit For
                                    End If
                                Next
                                If Not DoesSheetExistInMainWorkbook Then
                                    'If however the sheet does not exists, then add it at the end of the other sheets
                                    Dim TargetSheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.AddAfter(TheComingBaseWorkbook.Worksheets(TheComingBaseWorkbook.Worksheets.Count - 1))
                                    'Copy/paste all range in the main workbook
                                    TheDatasheet.Range.Cells.Copy(TargetSheet.Range.Cells, SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
                                    TargetSheet.Name = TheDatasheet.Name
                                    TargetSheet.Names.Add("SHEETTYPE", "=""" & SheetType & """")

                                    'Get the date position to avoid keept blank rows
                                    Dim TheDatePosition As Integer = 0
                                    For ColCpt As Integer = 0 To TheDatasheet.UsedRange.ColumnCount - 1
                                        If TheDatasheet.Cells(0, ColCpt).Text.ToLower = "Date".ToLower Then
                                            TheDatePosition = ColCpt
                                            Exit For
                                        End If
                                    Next

                                    'Here clear blank rows
                                    ClearBlankRowInSheet(TargetSheet, TheDatePosition)
                                End If

                            ElseIf SheetType.ToLower.Contains("OVERHEAD_REGULAR".ToLower) OrElse SheetType.ToLower.Contains("GANTT_REGULAR".ToLower) Then
                                'If the sheet is identified as a REGULAR (not DATE) sheet, then
                                '   => add a column as - index together and add data in this column only (the whole column)

                                Dim DoesSheetExistInMainWorkbook As Boolean = False
                                'First get the values of the main sheet
                                'to avoid the rels to be compltely broken
                                Dim VarNamesInMain As New Dictionary(Of String, Integer)
                                'Check if the sheet exist within the main workbook
                                For Each MainWorkbookDateSheet As SpreadsheetGear.IWorksheet In TheComingBaseWorkbook.Worksheets
                                    If MainWorkbookDateSheet.Name.ToLower = TheDatasheet.Name.ToLower Then

                                        'If the sheet exists, then go at the last row of the date sheet
                                        Dim LastRowOfMainSheet As Integer = MainWorkbookDateSheet.UsedRange.RowCount
                                        'Copy/paste in this row
                                        Dim LastRowOfAddSheet As Integer = TheDatasheet.UsedRange.RowCount - 1
                                        Dim LastColOfAddSheet As Integer = TheDatasheet.UsedRange.ColumnCount - 1
                                        Dim LastColOfMainSheet As Integer = MainWorkbookDateSheet.UsedRange.ColumnCount - 1

                                        For ColCpt As Integer = 0 To LastColOfMainSheet
                                            ' Keys are lowercase headers, and the first column
                                            ' wins for a repeated name. The added sheet's headers
                                            ' are lowercased too, so matching ignores case here,
                                            ' unlike WBSData.
                                            If Not VarNamesInMain.ContainsKey(MainWorkbookDateSheet.Cells(0, ColCpt).Text.ToLower) Then
                                                VarNamesInMain.Add(MainWorkbookDateSheet.Cells(0, ColCpt).Text.ToLower, ColCpt)
                                            End If
                                        Next

                                        For ColCpt As Integer = 0 To LastColOfAddSheet
                                            Dim CurrentVarname As String = TheDatasheet.Cells(0, ColCpt).Text.ToLower

                                            ' Columns with a blank header in the added sheet are
                                            ' not copied.
                                            If Not CurrentVarname = "" Then
                                                'Search in the main sheet the column and paste the values in it
                                                If VarNamesInMain.ContainsKey(CurrentVarname) Then
                                                    Dim TargetCol As Object = VarNamesInMain.Item(CurrentVarname)
                                                    If LastRowOfAddSheet >= 1 Then
                                                        TheDatasheet.Range(1, ColCpt, LastRowOfAddSheet, ColCpt).Copy(MainWorkbookDateSheet.Range(LastRowOfMainSheet, TargetCol, LastRowOfMainSheet + LastRowOfAddSheet - 1, TargetCol), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)
                                                    End If

                                                Else
                                                    'If it does not exists, then add a whole column in the main sheet and paste the values in it
                                                    If LastRowOfAddSheet >= 1 Then
                                                        ' A new column is created only when there are data
                                                        ' rows. Each new one takes the next index, so
                                                        ' several new columns sit side by side.
                                                        LastColOfMainSheet = LastColOfMainSheet + 1
                                                        MainWorkbookDateSheet.Cells(0, LastColOfMainSheet).Value = TheDatasheet.Cells(0, ColCpt).Text
                                                        TheDatasheet.Range(1, ColCpt, LastRowOfAddSheet, ColCpt).Copy(MainWorkbookDateSheet.Range(LastRowOfMainSheet, LastColOfMainSheet, LastRowOfMainSheet + LastRowOfAddSheet - 1, LastColOfMainSheet), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)
                                                    End If
                                                End If
                                            End If
                                        Next

                                        DoesSheetExistInMainWorkbook = True
                                        Exit For
                                    End If
                                Next
                                If Not DoesSheetExistInMainWorkbook Then
                                    'If however the sheet does not exists, then add it at the end of the other sheets
                                    Dim TargetSheet As SpreadsheetGear.IWorksheet = TheComingBaseWorkbook.Worksheets.AddAfter(TheComingBaseWorkbook.Worksheets(TheComingBaseWorkbook.Worksheets.Count - 1))
                                    'Copy/paste all range in the main workbook
                                    TheDatasheet.Range.Cells.Copy(TargetSheet.Range.Cells, SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
                                    TargetSheet.Name = TheDatasheet.Name
                                    TargetSheet.Names.Add("SHEETTYPE", "=""" & SheetType & """")
                                End If

                            End If

                        End If
                    Next

                    'Once all is done, then manage Gantt_Transfer if exists
                    'this doesn't apply to QuickTender
                    If Not IsNothing(TheMainGTSheet) Then
                        ' Merged only when the base workbook has Gantt_Transfer. Otherwise the
                        ' added files' Gantt_Transfer sheets are never copied.
                        TheGTSheet = TheFileWorkbook.Worksheets.Item("Gantt_Transfer")
                        'Do managemerging only if new worksheet is not nothing
                        'As old projects don't have sheet Gantt_Tranfer (only new one with Qt after 2021)
                        If Not IsNothing(TheGTSheet) Then
                            ManageMergingOfSheets(ColumnNamesOfTheGTISheet, TheMainGTSheet, TheGTSheet)
                        End If
                    End If

                    'Manage variables
                    Dim VariableEstimateSourceInMainWorkbook As String = TheMainWBSDataSheet.Workbook.Names("QDVDS_EstimateSource").RefersTo.Replace("""", "").Replace("=", "")
                    Dim VariableEstimateSourceInAddedWorkbook As String = TheFileWorkbook.Names("QDVDS_EstimateSource").RefersTo.Replace("""", "").Replace("=", "")
                    ' Values are joined in merge order. Base A merged with B and then C ends as
                    ' "A|B|C". Any quote or "=" inside a value is stripped as well. These three
                    ' names must exist in both workbooks, otherwise the outer catch reports a
                    ' general merge failure.
                    TheMainWBSDataSheet.Workbook.Names("QDVDS_EstimateSource").RefersTo = "=""" & VariableEstimateSourceInMainWorkbook & "|" & VariableEstimateSourceInAddedWorkbook & """"

                    Dim VariableHeadItemInMainWorkbook As String = TheMainWBSDataSheet.Workbook.Names("QDVDS_HeadItem").RefersTo.Replace("""", "").Replace("=", "")
                    Dim VariableHeadItemInAddedWorkbook As String = TheFileWorkbook.Names("QDVDS_HeadItem").RefersTo.Replace("""", "").Replace("=", "")
                    TheMainWBSDataSheet.Workbook.Names("QDVDS_HeadItem").RefersTo = "=""" & VariableHeadItemInMainWorkbook & "|" & VariableHeadItemInAddedWorkbook & """"

                    Dim VariableEstimateVersionInMainWorkbook As String = TheMainWBSDataSheet.Workbook.Names("QDVDS_EstimateVersion").RefersTo.Replace("""", "").Replace("=", "")
                    Dim VariableEstimateVersionInAddedWorkbook As String = TheFileWorkbook.Names("QDVDS_EstimateVersion").RefersTo.Replace("""", "").Replace("=", "")
                    TheMainWBSDataSheet.Workbook.Names("QDVDS_EstimateVersion").RefersTo = "=""" & VariableEstimateVersionInMainWorkbook & "|" & VariableEstimateVersionInAddedWorkbook & """"


                    ' These names are optional. If either workbook lacks one, the base value is
                    ' replaced by "NO", dropping any combined value so far, or the name is created
                    ' if the base has none. A later file that has it then extends "NO", for
                    ' example to "NO|YES".
                    Try
                        Dim VariableHasAccurateSellingPricesInMainWorkbook As String = TheMainWBSDataSheet.Workbook.Names("QDVDS_HasAccurateSellingPrices").RefersTo.Replace("""", "").Replace("=", "")
                        Dim VariableHasAccurateSellingPricesInAddedWorkbook As String = TheFileWorkbook.Names("QDVDS_HasAccurateSellingPrices").RefersTo.Replace("""", "").Replace("=", "")
                        TheMainWBSDataSheet.Workbook.Names("QDVDS_HasAccurateSellingPrices").RefersTo = "=""" & VariableHasAccurateSellingPricesInMainWorkbook & "|" & VariableHasAccurateSellingPricesInAddedWorkbook & """"
                    Catch ex As Exception
                        'Was just added without waranty it's working properly on all users' computers as of 9/11/21
                        Try
                            TheMainWBSDataSheet.Workbook.Names("QDVDS_HasAccurateSellingPrices").RefersTo = "=""NO"""
                        Catch ex2 As Exception
                            TheMainWBSDataSheet.Workbook.Names.Add("QDVDS_HasAccurateSellingPrices", "=""NO""")
                        End Try
                    End Try

                    Try
                        Dim VariableGrpCollapsedInMainWorkbook As String = TheMainWBSDataSheet.Workbook.Names("QDVDS_GroupsAreCollapsed").RefersTo.Replace("""", "").Replace("=", "")
                        Dim VariableGrpCollapsedInAddedWorkbook As String = TheFileWorkbook.Names("QDVDS_GroupsAreCollapsed").RefersTo.Replace("""", "").Replace("=", "")
                        TheMainWBSDataSheet.Workbook.Names("QDVDS_GroupsAreCollapsed").RefersTo = "=""" & VariableGrpCollapsedInMainWorkbook & "|" & VariableGrpCollapsedInAddedWorkbook & """"
                    Catch ex As Exception
                        'Was just added without waranty it's working properly on all users' computers as of 9/11/21
                        Try
                            TheMainWBSDataSheet.Workbook.Names("QDVDS_GroupsAreCollapsed").RefersTo = "=""NO"""
                        Catch ex2 As Exception
                            TheMainWBSDataSheet.Workbook.Names.Add("QDVDS_GroupsAreCollapsed", "=""NO""")
                        End Try
                    End Try
                    Try
                        Dim VariableGrpCollapsedInMainWorkbook As String = TheMainWBSDataSheet.Workbook.Names("QDVDS_ContainsGroups").RefersTo.Replace("""", "").Replace("=", "")
                        Dim VariableGrpCollapsedInAddedWorkbook As String = TheFileWorkbook.Names("QDVDS_ContainsGroups").RefersTo.Replace("""", "").Replace("=", "")
                        TheMainWBSDataSheet.Workbook.Names("QDVDS_ContainsGroups").RefersTo = "=""" & VariableGrpCollapsedInMainWorkbook & "|" & VariableGrpCollapsedInAddedWorkbook & """"
                    Catch ex As Exception
                        'Was just added without waranty it's working properly on all users' computers as of 9/11/21
                        Try
                            TheMainWBSDataSheet.Workbook.Names("QDVDS_ContainsGroups").RefersTo = "=""NO"""
                        Catch ex2 As Exception
                            TheMainWBSDataSheet.Workbook.Names.Add("QDVDS_ContainsGroups", "=""NO""")
                        End Try
                    End Try

                Next

                ' ToOADate gives a day number such as 45000.5. Under a culture with a comma
                ' separator that prints as "45000,5", so the separator is replaced with "." to
                ' keep the formula parseable. This is stamped once, after all files are merged.
                TheMainWBSDataSheet.Workbook.Names("QDVDS_DateOfIssue").RefersTo = "=" & Date.Now.ToOADate.ToString.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToString, ".")

                'Save the base workbook
                TheMainWBSDataSheet.Workbook.Save()

                'At the end, returned the merged file
                ReturnedMergedFile = TempLargestFile
                ' Nothing means success. ReturnedMergedFile then points to the saved temporary
                ' copy.
                Return Nothing

            Catch ex As Exception
                ' Every error list has two items, the message first and the title second.
                ' ReturnedMergedFile is left unchanged on all error returns.
                Return New List(Of String) From {My.Resources.CannotMergeDataSource & vbCrLf & vbCrLf & ex.Message, My.Resources.CannotMerge}
            Finally
                ' Finally also runs on every early Return inside the Try, so a form created here
                ' is closed on each error path too.
                If WaitFormCreated AndAlso Not IsNothing(WaitingForm) Then
                    WaitingForm.Dispose()
                End If
            End Try

        End If

        'If only one file, return it
        ReturnedMergedFile = FilesToMerge.Item(0)

        Return Nothing
    End Function

    ''' <summary>
    ''' Header match ignoring case, first match wins, and -1 when no column has that name.
    ''' </summary>
    Private Shared Function GetColumnPosition(ByRef Worksheet As SpreadsheetGear.IWorksheet, ColumnName As String) As Integer
        For ColCpt As Integer = 0 To Worksheet.UsedRange.ColumnCount - 1
            If Worksheet.Cells(0, ColCpt).Text.ToLower = ColumnName.ToLower Then
                Return ColCpt
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Walks from the bottom up so that deleting a row does not shift rows still waiting to be
    ''' checked. A row is deleted whole, across every column, when the cell in PositionOfDateToCheck
    ''' shows empty text.
    ''' </summary>
    Private Shared Sub ClearBlankRowInSheet(ByRef Sheet As SpreadsheetGear.IWorksheet, PositionOfDateToCheck As Integer)
        For ValCpt As Integer = Sheet.UsedRange.RowCount - 1 To 1 Step -1 '(from the last till the 2nd line to not take sum in account)
            If Sheet.Cells(ValCpt, PositionOfDateToCheck).Text = "" Then
                Sheet.Range(ValCpt, 0, ValCpt, 0).EntireRow.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends every data row of TheAddSheet below the used range of TheMainSheet. Columns are
    ''' matched by exact, case-sensitive header text, and any header missing from the main sheet is
    ''' added first. Main columns absent from the add sheet stay empty in the new rows. If the add
    ''' sheet repeats a header, only the first column with that name is copied.
    ''' </summary>
    Private Shared Sub ManageMergingOfSheets(ByRef TheColumnIDsInMain As List(Of String), ByRef TheMainSheet As SpreadsheetGear.IWorksheet, TheAddSheet As SpreadsheetGear.IWorksheet, Optional ByRef ListOfIDs As List(Of String) = Nothing)
        'List column names of the main sheet
        'Store for futur use the column names and positions of the columns
        Dim ColumnNameAndPosition As New Dictionary(Of String, Integer)
        'Same as previous, but for column created as the main ones doesn't have them.
        Dim ColumnNameAndPositionForColumnCreated As New Dictionary(Of String, Integer)

        'Check if the sheet exist within the main workbook
        If Not IsNothing(ListOfIDs) Then
            ListOfIDs.Clear()
            For RowCpt As Integer = 1 To TheAddSheet.UsedRange.RowCount - 1
                If Not TheAddSheet.Cells(RowCpt, 0).Text = "" Then
                    ListOfIDs.Add(TheAddSheet.Cells(RowCpt, 0).Text)
                End If
            Next
        End If

        For ColCpt As Integer = 0 To TheAddSheet.UsedRange.ColumnCount - 1
            If Not ColumnNameAndPosition.ContainsKey(TheAddSheet.Cells(0, ColCpt).Text) Then
                ColumnNameAndPosition.Add(TheAddSheet.Cells(0, ColCpt).Text, ColCpt)

                If Not TheColumnIDsInMain.Contains(TheAddSheet.Cells(0, ColCpt).Text) Then
                    'if the column is not found in the main sheet => Add it
                    Dim LastColumnInTheMainWBSDataSheet As Integer = TheMainSheet.UsedRange.ColumnCount
                    ' Rows 0 and 1 are pasted with PasteType.All so the new column gets both the
                    ' header and the data formatting. Row 1 is then blanked because the added rows
                    ' are appended below later. The base sheet's existing rows therefore stay
                    ' empty in this new column.
                    TheAddSheet.Range(0, ColCpt, 1, ColCpt).Copy(TheMainSheet.Range(0, LastColumnInTheMainWBSDataSheet, 1, LastColumnInTheMainWBSDataSheet), SpreadsheetGear.PasteType.All, SpreadsheetGear.PasteOperation.None, False, False)
                    'clear contents to avoid the number values to be over the limits (1)
                    TheMainSheet.Range(1, LastColumnInTheMainWBSDataSheet, 1, LastColumnInTheMainWBSDataSheet).ClearContents()
                    ' This is the caller's list, kept for the whole run. A column appended while
                    ' merging one workbook is known to the later ones and is never appended twice.
                    TheColumnIDsInMain.Add(TheAddSheet.Cells(0, ColCpt).Text)
                End If
            End If


        Next

        'Here the sheet exists in the main workbook, so copy/paste will be done
        'Go at the last row of the date sheet
        Dim LastRowOfAddSheet As Integer = TheAddSheet.UsedRange.RowCount - 1
        ' The target row is read after new columns were added, and data is appended by position.
        ' Example: main RowCount 10 and add RowCount 4 give LastRowOfAddSheet 3, so add rows 1 to
        ' 3 land in main rows 10 to 12. With a header-only add sheet nothing is pasted.
        If LastRowOfAddSheet >= 1 Then
            'Copy/Paste cause ID are filled
            'Take in the add by column even if it's not in the same order
            Dim LastRowOfMainSheet As Integer = TheMainSheet.UsedRange.RowCount
            'Before copy paste, the dictionnary is being used to get the column name and position in every sheet
            'Then using these properties, the code will get the sheet on both sheets (with the same properties)

            'Go thru each column in the destination sheet
            For ColCpt As Integer = 0 To TheMainSheet.UsedRange.ColumnCount - 1
                'Get the colname of the column position currently under analysis
                Dim ColumnNameForColumnPosition As String = TheMainSheet.Cells(0, ColCpt).Text
                'If it's not empty
                If Not ColumnNameForColumnPosition = "" Then
                    'And if the column exists on the main sheet (which should no longer be an issue anyway)
                    If ColumnNameAndPosition.ContainsKey(ColumnNameForColumnPosition) Then
                        'Get the correct column of the source sheet (in the add sheet) which corresponds to the current column name
                        Dim TheColumnPositionOnAddSheet As String = CStr(ColumnNameAndPosition(ColumnNameForColumnPosition))
                        'Copy and paste values only from the Add Sheet to the Main
                        TheAddSheet.Range(1, CInt(TheColumnPositionOnAddSheet), LastRowOfAddSheet, CInt(TheColumnPositionOnAddSheet)).Copy(TheMainSheet.Range(LastRowOfMainSheet, ColCpt, LastRowOfMainSheet + LastRowOfAddSheet - 1, ColCpt), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)

                    End If
                End If
            Next
        End If

    End Sub


End Class
End Namespace

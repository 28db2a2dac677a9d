' Maintains the overhead workbook of an estimate, where each sheet is tagged by cells in column
' IV: IV2 holds its type, IV3 the TEMPLATE marker and IV4 its key. Each insert routine copies a
' template sheet and blanks IV3 on the copy. It then stores the key in IV4, renames and protects
' the sheet, and calls BuildFormulasAcrossSheets so the summary sheet's sums include the new
' sheet. BuildFormulasAcrossSheets reads each qualifying sheet's total at row GetNbOfRows + 13.
' AdaptTimeFrameSheet lays out dated header columns on a time-frame sheet and returns the last
' fixed column. SaveOverheadWorkbook writes a temporary .xls, passes it to SaveOverheadDatasheet
' and deletes it, then saves the Gantt data if it is flagged.
Imports DocumentFormat.OpenXml.Drawing
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced
Imports System.IO

Namespace QDAPI
Partial Public Class Estimate

#Region "Overhead"

	''' <summary>
	''' Rebuilds all eight summary formulas from scratch on every call, so it can safely be rerun
	''' after any sheet is inserted.
	''' </summary>
	Public Sub BuildFormulasAcrossSheets()
		Dim WorksheetInNewBook As SpreadsheetGear.IWorksheet
		' Each accumulator starts as "="; that value also serves as the "nothing added yet" test,
		' both for the "+" separator and for the "=0" fallback.
		Dim QuantityMaterialCumulFormula As String = "="
		Dim QuantityWorkforceCumulFormula As String = "="
		Dim QuantityMaterialFullFormula As String = "="
		Dim QuantityWorkforceFullFormula As String = "="
		Dim CostMaterialCumulFormula As String = "="
		Dim CostWorkforceCumulFormula As String = "="
		Dim CostMaterialFullFormula As String = "="
		Dim CostWorkforceFullFormula As String = "="
		Dim SummaryWorksheet As SpreadsheetGear.IWorksheet = Nothing

		' If several sheets have SUMMARY in IV2, the last one in workbook order receives the
		' formulas.
		For Each WorksheetInNewBook In GetOverheadWorkbook().Worksheets
			If WorksheetInNewBook.Cells("IV2").Text = "SUMMARY" Then
				SummaryWorksheet = WorksheetInNewBook
			End If
			' Sheets whose IV3 reads TEMPLATE are skipped; the insert routines blank IV3 on every
			' copy, so only inserted sheets qualify.
			If WorksheetInNewBook.Range("IV2").MergeArea.Text = "MATERIAL" And WorksheetInNewBook.Range("IV3").Text <> "TEMPLATE" Then
				' The total row sits 13 rows below the row count, e.g. GetNbOfRows returning 5
				' gives row 18.
				Dim nb As Integer = GetNbOfRows(WorksheetInNewBook) + 13
				' Example: a first sheet Steel with nb 18 gives "='Steel'!G18"; a later sheet
				' Bob's with nb 20 appends "+'Bob''s'!G20". The quote is doubled so the sheet
				' reference stays valid.
				QuantityMaterialCumulFormula &= IIf(QuantityMaterialCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!G" & Format(nb, "0")
				CostMaterialCumulFormula &= IIf(CostMaterialCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!IM" & Format(nb, "0")
				' Only sheets with 2 in IK1 feed the Full totals (columns K and IN); every
				' non-template material sheet feeds the cumulative ones.
				If WorksheetInNewBook.Range("IK1").Value = 2 Then
					QuantityMaterialFullFormula &= IIf(QuantityMaterialFullFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!K" & Format(nb, "0")
					CostMaterialFullFormula &= IIf(CostMaterialFullFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!IN" & Format(nb, "0")
				End If
			ElseIf WorksheetInNewBook.Range("IV2").MergeArea.Text = "WORKFORCE" And WorksheetInNewBook.Range("IV3").Text <> "TEMPLATE" Then
				' Workforce sheets use the same total row, with N and S for quantity and IM and IN
				' for cost.
				Dim nb As Integer = GetNbOfRows(WorksheetInNewBook) + 13
				QuantityWorkforceCumulFormula &= IIf(QuantityWorkforceCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!N" & Format(nb, "0")
				CostWorkforceCumulFormula &= IIf(CostWorkforceCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!IM" & Format(nb, "0")
				If WorksheetInNewBook.Range("IK1").Value = 2 Then
					QuantityWorkforceFullFormula &= IIf(QuantityWorkforceFullFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!S" & Format(nb, "0")
					CostWorkforceFullFormula &= IIf(CostWorkforceFullFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!IN" & Format(nb, "0")
				End If
			ElseIf WorksheetInNewBook.Range("IV2").MergeArea.Text = "TIMEFRAMEM" And WorksheetInNewBook.Range("IV3").Text <> "TEMPLATE" Then
				' A time-frame sheet counts only when VarColsMinutes holds its IV4 text plus
				' "_TotalCostPerUnitEstCur" with IsPartOfCostPerUnit = 1. AndAlso prevents
				' indexing a missing key. Its single column C total goes into both the material
				' quantity and cost cumulative sums, never the Full ones.
				If VarColsMinutes.ContainsKey(WorksheetInNewBook.Range("IV4").Text & "_TotalCostPerUnitEstCur") AndAlso VarColsMinutes(WorksheetInNewBook.Range("IV4").Text & "_TotalCostPerUnitEstCur").IsPartOfCostPerUnit = 1 Then
					Dim nb As Integer = GetNbOfRows(WorksheetInNewBook) + 13
					QuantityMaterialCumulFormula &= IIf(QuantityMaterialCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!C" & Format(nb, "0")
					CostMaterialCumulFormula &= IIf(CostMaterialCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!C" & Format(nb, "0")
				End If
			ElseIf WorksheetInNewBook.Range("IV2").MergeArea.Text = "TIMEFRAMEW" And WorksheetInNewBook.Range("IV3").Text <> "TEMPLATE" Then
				' Same rule as the TIMEFRAMEM case, but column H is added to the workforce
				' cumulative sums.
				If VarColsMinutes.ContainsKey(WorksheetInNewBook.Range("IV4").Text & "_TotalCostPerUnitEstCur") AndAlso VarColsMinutes(WorksheetInNewBook.Range("IV4").Text & "_TotalCostPerUnitEstCur").IsPartOfCostPerUnit = 1 Then
					Dim nb As Integer = GetNbOfRows(WorksheetInNewBook) + 13
					QuantityWorkforceCumulFormula &= IIf(QuantityWorkforceCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!H" & Format(nb, "0")
					CostWorkforceCumulFormula &= IIf(CostWorkforceCumulFormula = "=", "", "+") & "'" & Replace(WorksheetInNewBook.Name, "'", "''") & "'!H" & Format(nb, "0")
				End If
			End If
		Next

		' Without a summary sheet, the built strings are simply discarded.
		If SummaryWorksheet IsNot Nothing Then
			' The summary is unlocked with the empty password and relocked afterwards. Any
			' accumulator still equal to "=" is written as "=0" so the cell always gets a valid
			' formula.
			SummaryWorksheet.Unprotect("")
			SummaryWorksheet.Range("C12").Formula = IIf(QuantityMaterialCumulFormula <> "=", QuantityMaterialCumulFormula, "=0")
			SummaryWorksheet.Range("C13").Formula = IIf(QuantityWorkforceCumulFormula <> "=", QuantityWorkforceCumulFormula, "=0")
			SummaryWorksheet.Range("F12").Formula = IIf(QuantityMaterialFullFormula <> "=", QuantityMaterialFullFormula, "=0")
			SummaryWorksheet.Range("F13").Formula = IIf(QuantityWorkforceFullFormula <> "=", QuantityWorkforceFullFormula, "=0")
			SummaryWorksheet.Range("C28").Formula = IIf(CostMaterialCumulFormula <> "=", CostMaterialCumulFormula, "=0")
			SummaryWorksheet.Range("C29").Formula = IIf(CostWorkforceCumulFormula <> "=", CostWorkforceCumulFormula, "=0")
			SummaryWorksheet.Range("F28").Formula = IIf(CostMaterialFullFormula <> "=", CostMaterialFullFormula, "=0")
			SummaryWorksheet.Range("F29").Formula = IIf(CostWorkforceFullFormula <> "=", CostWorkforceFullFormula, "=0")
			SummaryWorksheet.Protect("")
		End If
	End Sub

	''' <summary>
	''' Saving goes through a temporary file next to the cached estimate path.
	''' </summary>
	Public Sub SaveOverheadWorkbook()
		' String.Replace changes every ".qdx" in the path, e.g. "job.qdx" becomes "jobo.xls".
		Dim OverheadTempPath As String = FullPathInCache.Replace(".qdx", "o.xls")
		' Excel8 is the binary .xls format, which matches the extension chosen above.
		OverheadWorkbook.SaveAs(OverheadTempPath, SpreadsheetGear.FileFormat.Excel8)
		OverheadWorkbook.FullName = "Overhead"
		' The event fires after the file is written but before the datasheet save and the flag
		' reset.
		RaiseEvent OverheadSaved()
		' The temporary file still exists during this call; it is deleted only afterwards.
		SaveOverheadDatasheet(OverheadTempPath)
		OverheadMustBeSaved = False
		' Deletion errors are swallowed, so a leftover temporary file does not stop the Gantt save
		' below.
		Try
			System.IO.File.Delete(OverheadTempPath)
		Catch ex As Exception

		End Try
		' The Gantt data is saved only when flagged, always after the overhead, and the flag is
		' cleared once SaveGantt returns.
		If GanttMustBeSaved Then
			SaveGantt(False)
			GanttMustBeSaved = False
		End If
	End Sub

	Private Sub InsertNewMaterialSheet(Mnemonic As String, Name As String)
		Initialize(False)
		Try
			' BusyInsertingSheetInOverhead stays True for the whole insert and is reset in Finally
			' even when a step throws.
			BusyInsertingSheetInOverhead = True
			' The copy happens only when the lookup yields a sheet; otherwise nothing changes and
			' OverheadMustBeSaved keeps its value.
			Dim TemplatePlaceSheet As SpreadsheetGear.IWorksheet = DirectCast(OverheadWorkbook.Worksheets("Material_Template"), SpreadsheetGear.IWorksheet)
			If TemplatePlaceSheet IsNot Nothing Then
				Dim NewWorksheet As SpreadsheetGear.IWorksheet = CType(TemplatePlaceSheet.CopyAfter(TemplatePlaceSheet), SpreadsheetGear.IWorksheet)
				NewWorksheet.Unprotect("")
				' A1 receives the copy's generated name, upper-cased, before
				' ChangeOverheadSheetName applies the requested name.
				NewWorksheet.Range("A1").Value = NewWorksheet.Name.ToUpper
				' Blanking IV3 removes the TEMPLATE marker so BuildFormulasAcrossSheets counts
				' this sheet; the type text in IV2 is inherited from the template.
				NewWorksheet.Range("IV3").MergeArea.Value = ""
				' IV4 keeps the mnemonic as the sheet's key.
				NewWorksheet.Range("IV4").MergeArea.Value = Mnemonic
				NewWorksheet.Visible = SpreadsheetGear.SheetVisibility.Visible
				ChangeOverheadSheetName(NewWorksheet, Name, False, Mnemonic, True)
				ShowHideOverheadTaskRows(NewWorksheet)
				NewWorksheet.Protect("")
				' The formulas are rebuilt only after the new sheet is in place and protected, so
				' the summary picks up its totals.
				BuildFormulasAcrossSheets()
				OverheadMustBeSaved = True
			End If
		Finally
			BusyInsertingSheetInOverhead = False
		End Try
	End Sub

	''' <summary>
	''' Follows the same steps as the material insert, but copies Workforce_Template.
	''' </summary>
	Private Sub InsertNewWorkforceSheet(Mnemonic As String, Name As String)
		Initialize(False)
		Try
			BusyInsertingSheetInOverhead = True
			Dim TemplatePlaceSheet As SpreadsheetGear.IWorksheet = DirectCast(OverheadWorkbook.Worksheets("Workforce_Template"), SpreadsheetGear.IWorksheet)
			If TemplatePlaceSheet IsNot Nothing Then
				Dim NewWorksheet As SpreadsheetGear.IWorksheet = CType(TemplatePlaceSheet.CopyAfter(TemplatePlaceSheet), SpreadsheetGear.IWorksheet)
				NewWorksheet.Unprotect("")
				NewWorksheet.Range("A1").Value = NewWorksheet.Name.ToUpper
				NewWorksheet.Range("IV3").MergeArea.Value = ""
				NewWorksheet.Range("IV4").MergeArea.Value = Mnemonic
				NewWorksheet.Visible = SpreadsheetGear.SheetVisibility.Visible
				ChangeOverheadSheetName(NewWorksheet, Name, False, Mnemonic, True)
				ShowHideOverheadTaskRows(NewWorksheet)
				NewWorksheet.Protect("")
				BuildFormulasAcrossSheets()
				OverheadMustBeSaved = True
			End If
		Finally
			BusyInsertingSheetInOverhead = False
		End Try
	End Sub

	''' <summary>
	''' Inserts a time-frame sheet, choosing its template by the data type of the set of fields.
	''' </summary>
	Private Sub InsertNewTimeFrameSheet(SetOfField As String, Name As String, SetOfFieldInfo As SetOfFieldInfo)
		Initialize(False)
		Try
			BusyInsertingSheetInOverhead = True
			Dim TemplatePlaceSheet As SpreadsheetGear.IWorksheet
			' Number data uses the TimeFrameM template; every other data type uses TimeFrameW.
			If SetOfFieldInfo.DataType = SpreadsheetGear.Advanced.Cells.DataType.Number Then
				TemplatePlaceSheet = DirectCast(OverheadWorkbook.Worksheets("TimeFrameM_Template"), SpreadsheetGear.IWorksheet)
			Else
				TemplatePlaceSheet = DirectCast(OverheadWorkbook.Worksheets("TimeFrameW_Template"), SpreadsheetGear.IWorksheet)
			End If
			If TemplatePlaceSheet IsNot Nothing Then
				Dim NewWorksheet As SpreadsheetGear.IWorksheet = CType(TemplatePlaceSheet.CopyAfter(TemplatePlaceSheet), SpreadsheetGear.IWorksheet)
				NewWorksheet.Unprotect("")
				NewWorksheet.Range("A1").Value = NewWorksheet.Name.ToUpper
				NewWorksheet.Range("IV3").MergeArea.Value = ""
				NewWorksheet.Range("IV4").MergeArea.Value = SetOfField
				NewWorksheet.Visible = SpreadsheetGear.SheetVisibility.Visible
				' An empty Name keeps the copy's generated sheet name.
				If Name <> "" Then
					ChangeOverheadSheetName(NewWorksheet, Name, False, SetOfField, True)
				End If
				NewWorksheet.Unprotect("")
				' Calls the AdaptTimeFrameSheet overload that takes the set-of-field key and name,
				' not the worksheet-based one below.
				AdaptTimeFrameSheet(SetOfField, Name, SetOfFieldInfo)
				ShowHideOverheadTaskRows(NewWorksheet)
				NewWorksheet.Protect("")
				BuildFormulasAcrossSheets()
				OverheadMustBeSaved = True
			End If
		Finally
			BusyInsertingSheetInOverhead = False
		End Try
	End Sub

	''' <summary>
	''' Writes one header column per ColData row and widens the data area by copying a model column
	''' over rows 4 to lastrow+9. Puts a marker at row lastrow+4 and returns the column index of
	''' that marker.
	''' </summary>
	Private Function AdaptTimeFrameSheet(worksheet As SpreadsheetGear.IWorksheet, lastrow As Integer, StartColumnForCopy As Integer, SetOfFieldInfo As SetOfFieldInfo) As Integer
		' Each ColData row describes one date column: index 0 is the group header, 1 the
		' sub-header and 2 the name suffix. FirstDate needs at least one row.
		Dim ColData As String(,) = SetPlannerCols.GetTextValuesForRow(SetOfFieldInfo, Common.EShowInHeader.UseDefault)
		Dim nbdates As Integer = ColData.GetUpperBound(0) + 1
		Dim FirstDate As String = ColData(0, 0)
		Dim LastColIndex As Integer
		Dim Col2 As Integer = 0
		' The return value is discarded here.
		GetNbOfRows(worksheet)
		' The start date is stored as an OLE Automation date number, followed by the period count:
		' in J1/J2 on TIMEFRAMEM sheets, otherwise in E1/E2.
		If worksheet.Cells("IV2").Text = "TIMEFRAMEM" Then
			worksheet.Cells("J1").Value = SetOfFieldInfo.StartDate.ToOADate()
			worksheet.Cells("J2").Value = SetOfFieldInfo.Periods
		Else
			worksheet.Cells("E1").Value = SetOfFieldInfo.StartDate.ToOADate()
			worksheet.Cells("E2").Value = SetOfFieldInfo.Periods
		End If
		' Number data uses a single block of cost columns starting at column 8.
		If SetOfFieldInfo.DataType = SpreadsheetGear.Advanced.Cells.DataType.Number Then
			' Copying happens only when StartColumnForCopy lies before the last date column, 7 +
			' nbdates. Column 8 is copied whole, then again as formulas and number formats.
			If StartColumnForCopy < 9 + nbdates - 2 Then
				worksheet.Cells(4, 8, lastrow + 9, 8).Copy(worksheet.Cells(4, StartColumnForCopy, lastrow + 9, 9 + nbdates - 2))
				worksheet.Cells(4, 8, lastrow + 9, 8).Copy(worksheet.Cells(4, StartColumnForCopy, lastrow + 9, 9 + nbdates - 2), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
			End If
			' The leading apostrophe makes the header values stay literal text.
			For LastColIndex = 0 To nbdates - 1
				worksheet.Cells(4, 8 + LastColIndex).Value = "'" & ColData(LastColIndex, 0)
				worksheet.Cells(5, 8 + LastColIndex).Value = "'" & ColData(LastColIndex, 1)
				worksheet.Cells(7, 8 + LastColIndex).Value = "Cost_" & ColData(LastColIndex, 2)
				' When the group header changes, the previous run is merged. Example with groups
				' Jan, Jan, Feb, Feb: at index 2, columns 8 to 9 merge and Col2 becomes 2.
				If ColData(LastColIndex, 0) <> FirstDate And LastColIndex <> 0 Then
					worksheet.Cells(4, 8 + Col2, 4, 7 + LastColIndex).Merge()
					Col2 = LastColIndex
					FirstDate = ColData(LastColIndex, 0)
				End If
			Next
			' After the loop LastColIndex equals nbdates, so this closes the final run, e.g.
			' columns 10 to 11 in the example above, and the function returns 11.
			worksheet.Cells(4, 8 + Col2, 4, 7 + LastColIndex).Merge()
			worksheet.Cells(lastrow + 4, 7 + LastColIndex).Value = "LAST NON REMOVABLE COLUMN"
			Return 7 + LastColIndex
		Else '	COL			RATE				HOURS				COST
			' Other data uses three blocks of nbdates columns starting at 12: rate, then time,
			' then cost. Copying happens only while StartColumnForCopy precedes the last cost
			' column.
			If StartColumnForCopy < 11 + nbdates * 3 Then
				' CInt rounds to nearest, with ties to even: StartColumnForCopy 18 gives 2, and 14
				' gives 0.67, which becomes 1.
				Dim x As Integer = CInt((StartColumnForCopy - 12) / 3)
				' Each block's first column is copied from block start + x to block end. Example
				' with nbdates 4 and x 2: column 12 to 14–15, 16 to 18–19, and 20 to 22–23.
				worksheet.Cells(4, 12 + nbdates * 0, lastrow + 9, 12 + nbdates * 0).Copy(worksheet.Cells(4, 12 + nbdates * 0 + x, lastrow + 9, 11 + nbdates * 1))
				worksheet.Cells(4, 12 + nbdates * 0, lastrow + 9, 12 + nbdates * 0).Copy(worksheet.Cells(4, 12 + nbdates * 0 + x, lastrow + 9, 11 + nbdates * 1), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
				worksheet.Cells(4, 12 + nbdates * 1, lastrow + 9, 12 + nbdates * 1).Copy(worksheet.Cells(4, 12 + nbdates * 1 + x, lastrow + 9, 11 + nbdates * 2))
				worksheet.Cells(4, 12 + nbdates * 1, lastrow + 9, 12 + nbdates * 1).Copy(worksheet.Cells(4, 12 + nbdates * 1 + x, lastrow + 9, 11 + nbdates * 2), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
				worksheet.Cells(4, 12 + nbdates * 2, lastrow + 9, 12 + nbdates * 2).Copy(worksheet.Cells(4, 12 + nbdates * 2 + x, lastrow + 9, 11 + nbdates * 3))
				worksheet.Cells(4, 12 + nbdates * 2, lastrow + 9, 12 + nbdates * 2).Copy(worksheet.Cells(4, 12 + nbdates * 2 + x, lastrow + 9, 11 + nbdates * 3), PasteType.FormulasAndNumberFormats, PasteOperation.None, False, False)
			End If
			For LastColIndex = 0 To nbdates - 1
				' Rows 5 and 6 get the group and sub-header texts in all three blocks; row 7 names
				' carry the Rate_, Time_ and Cost_ prefixes.
				worksheet.Cells(5, 12 + nbdates * 0 + LastColIndex).Value = "'" & ColData(LastColIndex, 0)
				worksheet.Cells(5, 12 + nbdates * 1 + LastColIndex).Value = "'" & ColData(LastColIndex, 0)
				worksheet.Cells(5, 12 + nbdates * 2 + LastColIndex).Value = "'" & ColData(LastColIndex, 0)
				worksheet.Cells(6, 12 + nbdates * 0 + LastColIndex).Value = "'" & ColData(LastColIndex, 1)
				worksheet.Cells(6, 12 + nbdates * 1 + LastColIndex).Value = "'" & ColData(LastColIndex, 1)
				worksheet.Cells(6, 12 + nbdates * 2 + LastColIndex).Value = "'" & ColData(LastColIndex, 1)
				worksheet.Cells(7, 12 + nbdates * 0 + LastColIndex).Value = "Rate_" & ColData(LastColIndex, 2)
				worksheet.Cells(7, 12 + nbdates * 1 + LastColIndex).Value = "Time_" & ColData(LastColIndex, 2)
				worksheet.Cells(7, 12 + nbdates * 2 + LastColIndex).Value = "Cost_" & ColData(LastColIndex, 2)
				' A group change merges rows 4 and 5 over the previous run in each block and draws
				' continuous borders on them.
				If ColData(LastColIndex, 0) <> FirstDate And LastColIndex <> 0 Then
					worksheet.Cells(4, 12 + nbdates * 0 + Col2, 4, 11 + nbdates * 0 + LastColIndex).Merge()
					worksheet.Cells(4, 12 + nbdates * 1 + Col2, 4, 11 + nbdates * 1 + LastColIndex).Merge()
					worksheet.Cells(4, 12 + nbdates * 2 + Col2, 4, 11 + nbdates * 2 + LastColIndex).Merge()
					worksheet.Cells(4, 12 + nbdates * 0 + Col2, 4, 11 + nbdates * 0 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
					worksheet.Cells(4, 12 + nbdates * 1 + Col2, 4, 11 + nbdates * 1 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
					worksheet.Cells(4, 12 + nbdates * 2 + Col2, 4, 11 + nbdates * 2 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
					worksheet.Cells(5, 12 + nbdates * 0 + Col2, 5, 11 + nbdates * 0 + LastColIndex).Merge()
					worksheet.Cells(5, 12 + nbdates * 1 + Col2, 5, 11 + nbdates * 1 + LastColIndex).Merge()
					worksheet.Cells(5, 12 + nbdates * 2 + Col2, 5, 11 + nbdates * 2 + LastColIndex).Merge()
					worksheet.Cells(5, 12 + nbdates * 0 + Col2, 5, 11 + nbdates * 0 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
					worksheet.Cells(5, 12 + nbdates * 1 + Col2, 5, 11 + nbdates * 1 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
					worksheet.Cells(5, 12 + nbdates * 2 + Col2, 5, 11 + nbdates * 2 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
					Col2 = LastColIndex
					FirstDate = ColData(LastColIndex, 0)
				End If
			Next
			' Closes the last run in every block, using LastColIndex = nbdates after the loop.
			worksheet.Cells(4, 12 + nbdates * 0 + Col2, 4, 11 + nbdates * 0 + LastColIndex).Merge()
			worksheet.Cells(4, 12 + nbdates * 1 + Col2, 4, 11 + nbdates * 1 + LastColIndex).Merge()
			worksheet.Cells(4, 12 + nbdates * 2 + Col2, 4, 11 + nbdates * 2 + LastColIndex).Merge()
			worksheet.Cells(4, 12 + nbdates * 0 + Col2, 4, 11 + nbdates * 0 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
			worksheet.Cells(4, 12 + nbdates * 1 + Col2, 4, 11 + nbdates * 1 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
			worksheet.Cells(4, 12 + nbdates * 2 + Col2, 4, 11 + nbdates * 2 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
			worksheet.Cells(5, 12 + nbdates * 0 + Col2, 5, 11 + nbdates * 0 + LastColIndex).Merge()
			worksheet.Cells(5, 12 + nbdates * 1 + Col2, 5, 11 + nbdates * 1 + LastColIndex).Merge()
			worksheet.Cells(5, 12 + nbdates * 2 + Col2, 5, 11 + nbdates * 2 + LastColIndex).Merge()
			worksheet.Cells(5, 12 + nbdates * 0 + Col2, 5, 11 + nbdates * 0 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
			worksheet.Cells(5, 12 + nbdates * 1 + Col2, 5, 11 + nbdates * 1 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
			worksheet.Cells(5, 12 + nbdates * 2 + Col2, 5, 11 + nbdates * 2 + LastColIndex).Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
			' The marker and the return value both point at the last cost column, e.g. nbdates 4
			' gives 23.
			worksheet.Cells(lastrow + 4, 11 + LastColIndex * 3).Value = "LAST NON REMOVABLE COLUMN"
			Return 11 + LastColIndex * 3
		End If
	End Function

#End Region

End Class
End Namespace

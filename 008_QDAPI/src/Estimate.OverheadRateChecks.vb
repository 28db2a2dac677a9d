' Checks overhead data from a spreadsheet workbook against the calculation workbooks and the
' SQLite estimate database. One routine copies named ranges from the overhead workbook into two
' calculation workbooks as defined names plus pasted values, and sets recalculation flags when
' values differ. Two functions validate currency rows and time-frame rate rows on a worksheet
' against their tables. They load the existing table rows with a provisional 'Deleted' status,
' mark each row still found on the sheet as kept, changed or added, and then delete whatever is
' still 'Deleted'. Rates are only processed for currencies present in Currencies, which the
' currency check rebuilds.
Imports System.Security.Cryptography
Imports LorsaTro.Data.QdvDataExports
Imports LorsaTro.Data.QdvDataImports
Imports System.Data.SQLite
Imports Dispatcher
Imports LorsaTro.Data

Namespace QDAPI
	Partial Class Estimate
		Implements IDisposable


		''' <summary>
		''' Copies each entry of queries.OverheadFields into both calculation workbooks. An entry is
		''' either 'Sheet!Name' or a bare workbook-level name. For each one it makes sure a sheet
		''' named like the range's sheet exists, defines the same name pointing at that address, and
		''' pastes the range's values there. When CheckDiffs is set and the current mode's recalc
		''' flag is still clear, it first compares the range cell by cell with the previous copy in
		''' CalculationWorkbook1.
		''' </summary>
		Private Sub OverheadVerifyReferencedAreas(ByVal queries As RowQueries, ByVal calculationMode As CalcMode, ByVal CheckDiffs As Boolean)
			'If CheckDiffs then we check to see if we even need to copy the values to calcmode.
			'This makes sense even if copying is relatively quick. If so then this sub will 
			'be called at the beginning of a calculation run only and may significantly reduce
			'the time needed to perform a complete pass thru a screen
			'In addition if we need to recalc then there is no reason to recheck the referenced
			'areas for changes 
			'PROBLEM: If we set for instance MustRecalcDetailRowsSelling = true then
			'all cheking of the price calcmode areas is skipped which is correct because 
			'that is all skipped. BUT when the software gets to 'Reports' then that calcmode
			'will not be followed! This new parameter CheckDiffs handles this
			'8/6/2013

			If OverheadWorkbook Is Nothing Then Exit Sub
			With queries
				.CalculationWorkbook1.Worksheets(0).Select()
				For Each fields As String In .OverheadFields
					Dim sheet1, sheet2 As SpreadsheetGear.IWorksheet
					sheet1 = Nothing
					sheet2 = Nothing
					Dim range1 As SpreadsheetGear.IRange
					range1 = Nothing
					' Splitting on '!' tells a sheet-scoped name such as 'Rates!Total' (two parts)
					' from a workbook-scoped one (one part). Entries with more parts are skipped
					' entirely.
					Dim vals() As String = fields.Split(New Char() {CChar("!")})
					If vals.Length = 2 Then
						Dim sheet0 As SpreadsheetGear.IWorksheet = OverheadWorkbook.Worksheets(vals(0))
						Dim sheet01 As SpreadsheetGear.IWorksheet = .CalculationWorkbook1.Worksheets(vals(0))
						Dim sheet02 As SpreadsheetGear.IWorksheet = .CalculationWorkbook2.Worksheets(vals(0))
						' When the overhead workbook no longer has that sheet, the stale copies in
						' both calculation workbooks are deleted. range1 stays Nothing, so nothing
						' is compared or copied for this entry.
						If sheet0 Is Nothing Then
							If Not sheet01 Is Nothing Then
								sheet01.Delete()
							End If
							If Not sheet02 Is Nothing Then
								sheet02.Delete()
							End If
						Else
							Dim CRef As SpreadsheetGear.IName
							' The name is looked up on the sheet first and falls back to the
							' workbook-level name. A name that does not resolve to a range leaves
							' range1 Nothing.
							CRef = sheet0.Names.Item(vals(1))
							If (Not CRef Is Nothing) AndAlso (Not CRef.RefersToRange Is Nothing) Then
								range1 = CRef.RefersToRange
							Else
								CRef = OverheadWorkbook.Names.Item(vals(1))
								If (Not CRef Is Nothing) AndAlso (Not CRef.RefersToRange Is Nothing) Then
									range1 = CRef.RefersToRange
								End If
							End If
							If Not range1 Is Nothing Then
								'Verify if exists first
								Dim HName As String = range1.Worksheet.Name
								If .CalculationWorkbook1.Worksheets(HName) Is Nothing Then
									sheet1 = .CalculationWorkbook1.Worksheets.Add()
									sheet1.Name = HName
									sheet2 = .CalculationWorkbook2.Worksheets.Add()
									sheet2.Name = HName
								Else
									sheet1 = .CalculationWorkbook1.Worksheets(HName)
									sheet2 = .CalculationWorkbook2.Worksheets(HName)
								End If
								' The external absolute address carries the workbook name in
								' brackets. Removing '[Overhead]' turns it into a local reference,
								' so '[Overhead]Rates!$B$2:$B$5' becomes '=Rates!$B$2:$B$5'.
								Dim sFormula As String = range1.GetAddress(True, True, SpreadsheetGear.ReferenceStyle.A1, True, Nothing)
								sFormula = "=" & sFormula.Replace("[Overhead]", "")
								' If the calculation workbook lacked the sheet named in vals(0),
								' the name is attached to the referenced sheet instead.
								If sheet01 Is Nothing Then sheet01 = sheet1
								If sheet02 Is Nothing Then sheet02 = sheet2
								sheet01.Names.Add(vals(1), sFormula)
								sheet02.Names.Add(vals(1), sFormula)
							End If
						End If
					ElseIf vals.Length = 1 Then
						Dim CRef As SpreadsheetGear.IName
						CRef = OverheadWorkbook.Names.Item(vals(0))
						If (Not CRef Is Nothing) AndAlso (Not CRef.RefersToRange Is Nothing) Then
							range1 = CRef.RefersToRange
						End If
						If Not range1 Is Nothing Then
							'Verify if exists first
							Dim HName As String = range1.Worksheet.Name
							If .CalculationWorkbook1.Worksheets(HName) Is Nothing Then
								sheet1 = .CalculationWorkbook1.Worksheets.Add()
								sheet1.Name = HName
								sheet2 = .CalculationWorkbook2.Worksheets.Add()
								sheet2.Name = HName
							Else
								sheet1 = .CalculationWorkbook1.Worksheets(HName)
								sheet2 = .CalculationWorkbook2.Worksheets(HName)
							End If
							Dim sFormula As String = range1.GetAddress(True, True, SpreadsheetGear.ReferenceStyle.A1, True, Nothing)
							sFormula = "=" & sFormula.Replace("[Overhead]", "")
							' Workbook-level entries become workbook-level names in both
							' calculation workbooks.
							.CalculationWorkbook1.Names.Add(vals(0), sFormula)
							.CalculationWorkbook2.Names.Add(vals(0), sFormula)
						End If
					End If
					' The comparison reads sheet1 before the paste below overwrites it, so these
					' two steps must stay in this order.
					If Not range1 Is Nothing Then
						'Compare the two ranges
						If CheckDiffs Then
							' Cells are compared only while the flag for the current mode is still
							' False, because once recalculation is required a difference changes
							' nothing. And binds tighter than Or, so each line is one mode/flag
							' pair.
							If calculationMode = CalcMode.Costs And Not MustRecalcDetailRows Or _
							calculationMode = CalcMode.SellingPrices And Not MustRecalcDetailRowsSelling Or _
							calculationMode = CalcMode.Reports And Not MustRecalcReport Then
								For Each cell1 As SpreadsheetGear.IRange In range1.Cells
									' The first differing cell sets the flag and ends the scan. In
									' Costs mode both the cost and selling flags are set. A
									' database-changed event is raised for Costs and
									' SellingPrices, but not for Reports.
									If cell1.Value <> sheet1.Cells(cell1.Row, cell1.Column).Value Then
										If calculationMode = CalcMode.Reports Then
											MustRecalcReport = True
											Exit For
										ElseIf calculationMode = CalcMode.SellingPrices Then
											MustRecalcDetailRowsSelling = True
											RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
											Exit For
										Else
											'calculationMode = CalcMode.Costs
											MustRecalcDetailRows = True
											MustRecalcDetailRowsSelling = True 'So that anyway if we start with costing then 
											'the pricing is automatically a question mark and thus is not reset to zero 
											RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
											Exit For
										End If
									End If
								Next
							End If
						End If

						' Only values are pasted, at the same row and column as in the overhead
						' sheet, so the defined names created above point at the copied data in
						' both workbooks.
						range1.Copy(sheet1.Cells(range1.Row, range1.Column), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)
						range1.Copy(sheet2.Cells(range1.Row, range1.Column), SpreadsheetGear.PasteType.Values, SpreadsheetGear.PasteOperation.None, False, False)
					End If
				Next
			End With
		End Sub
		''' <summary>
		''' Compares the outline level of the next row with this one. The bound keeps Row + 1 within
		''' the last zero-based row index 1048575, so the last row is never a header.
		''' </summary>
		Public Function RowIsAHeaderRow(ByVal Worksheet As SpreadsheetGear.IWorksheet, ByVal Row As Integer) As Boolean
			'A rowis a header row if the row below has a high outline level value
			If Row < 1048575 AndAlso Worksheet.Range(Row + 1, 0).EntireRow.OutlineLevel > Worksheet.Range(Row, 0).EntireRow.OutlineLevel Then
				Return True
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Synchronizes the TimeFrameRates table for the set of fields read from IV4 with the
		''' worksheet grid. The grid has one row per time kind from row 11 and one rate per column
		''' from 12. Each rate updates, inserts or confirms a database row, keeping the
		''' TimeframeRates cache in step, and leftover 'Deleted' rows are removed. Returns 1 if
		''' anything changed and 0 otherwise; Errordata is not read.
		''' </summary>
		Private Function OverheadVerifyTimeFrameRates(ByVal worksheet As SpreadsheetGear.IWorksheet, ByVal Errordata As OverheadErrorData) As Integer
			Dim retval As Integer = 0
			Dim setOfFields As String = worksheet.Cells("IV4").Text

			' The IValues view reads raw cell values directly from the worksheet.
			Dim values As SpreadsheetGear.Advanced.Cells.IValues = worksheet

			Dim Command As SQLiteCommand
			' One command is reused for every UPDATE, INSERT and DELETE. The parameters are
			' created once and only their values change, with @SetOfFields fixed for the whole
			' call.
			Command = New SQLiteCommand("", EstimateConnection)
			AddParameter2Cmd(Command, "@TimeRate", DbType.Double, 0, 0)
			AddParameter2Cmd(Command, "@CurrencyFactor", DbType.Double, 0, 0)
			AddParameter2Cmd(Command, "@TimeKindID", DbType.String, 0, "")
			AddParameter2Cmd(Command, "@SetOfFields", DbType.String, 0, setOfFields)
			AddParameter2Cmd(Command, "@Position", DbType.Double, 0, 0)

			Initialize(False)

			' The constant 'Deleted' column gives every stored rate a provisional status. The pass
			' below overwrites it when the sheet still has that rate.
			Dim Adapt As New SQLiteDataAdapter("SELECT *, 'Deleted' as Status FROM TimeFrameRates WHERE SetOfFields = @SetOfFields", EstimateConnection)
			Adapt.SelectCommand.Parameters.AddWithValue("@SetOfFields", setOfFields)
			Dim datat As New DataTable
			Adapt.Fill(datat)
			' The key (TimeKindID, Position) lets Rows.Find locate the stored rate for a sheet row
			' and column.
			Dim PrimaryKeys(1) As DataColumn
			PrimaryKeys(0) = datat.Columns("TimeKindID")
			PrimaryKeys(1) = datat.Columns("Position")
			datat.PrimaryKey = PrimaryKeys

			Dim errflds As New SortedList(Of String, String)

			Dim NbOfRows As Integer = GetNbOfRows(worksheet)
			' For example, a last non-removable column of 41 gives (41 - 11) / 3 = 10 rate
			' columns, 12 through 21.
			Dim Nb As Integer = (GetLastNonRemovableColumn(worksheet) - 11) / 3

			'Pass One: Rates in the estimate which can be false are corrected
			For Row As Integer = 11 To 11 + NbOfRows - 1
				' Header rows are skipped. Row 11 is processed even with an empty type; later rows
				' need a type.
				If Not RowIsAHeaderRow(worksheet, Row) Then
					Dim rowtype As String = GetTextFromCell2(worksheet, Row, 0, "").ToUpper.Trim
					If Not (rowtype = "" And Row > 11) Then
						Dim currencyid As String = GetTextFromCell(values, Row, 4, "")
						Dim timeframeqty As String = GetTextFromCell(values, Row, 5, "")
						Dim currencyfctr As Double = GetNumberFromCell(values, Row, 3, 0)
						' Row 11 always uses factor 1, whatever column 3 holds.
						If Row = 11 Then
							currencyfctr = 1
						End If
						' Rows whose currency is not in Currencies are ignored. Their stored rates
						' therefore keep 'Deleted' and are removed in the second pass.
						If Currencies.ContainsKey(currencyid) Then

							For col As Integer = 12 To 12 + Nb - 1
								Dim Position As Integer = col - 12
								Dim TimerateValue As Double
								' When the quantity text equals D11 on QDV_Names, the rate is
								' multiplied by the currency's factor and divided by the row
								' factor, so 50 with factor 2 and row factor 4 gives 25. Otherwise
								' the rate is stored as entered. A zero row factor skips that
								' column.
								If timeframeqty <> worksheet.Workbook.Worksheets("QDV_Names").Cells("D11").Text Then
									TimerateValue = GetNumberFromCell(values, Row, col, 0) 'Time rate in a currency
								Else
									If currencyfctr = 0 Then
										'Cannot divide by zero
										Continue For
									End If
									TimerateValue = GetNumberFromCell(values, Row, col, 0) * Currencies(currencyid) / currencyfctr '8.2 'Time Rate in QDV currency 

								End If
								Dim currencyfaktor As Double = Currencies(currencyid) 'qdv_currency factor
								Dim TheRow As DataRow
								Dim search(1) As Object
								search(0) = rowtype
								search(1) = Position
								TheRow = datat.Rows.Find(search)
								If Not TheRow Is Nothing Then
									' A differing rate or factor rewrites the database row and the
									' cache and marks the row 'DataChanged'. An identical one is
									' only marked 'Normal', so it survives the delete pass.
									If TimerateValue <> TheRow.Item("TimeRate") OrElse currencyfaktor <> TheRow.Item("CurrencyFactor") Then
										Command.CommandText = "UPDATE TimeFrameRates Set TimeRate = @TimeRate, CurrencyFactor = @CurrencyFactor WHERE TimeKindID = @TimeKindID AND SetOfFields = @SetOfFields AND Position = @Position"
										Command.Parameters("@TimeRate").Value = TimerateValue
										Command.Parameters("@CurrencyFactor").Value = currencyfaktor
										Command.Parameters("@TimeKindID").Value = rowtype
										Command.Parameters("@Position").Value = Position
										Command.ExecuteNonQuery()

										TheRow.Item("Status") = "DataChanged"
										' The cache is nested as set of fields, then time kind,
										' then position. Any missing level is created before the
										' value is set.
										If Not TimeframeRates.ContainsKey(setOfFields) Then
											TimeframeRates.Add(setOfFields, New Dictionary(Of String, Dictionary(Of Integer, Double)))
										End If
										If Not TimeframeRates(setOfFields).ContainsKey(rowtype) Then
											TimeframeRates(setOfFields).Add(rowtype, New Dictionary(Of Integer, Double))
										End If
										If Not TimeframeRates(setOfFields)(rowtype).ContainsKey(Position) Then
											TimeframeRates(setOfFields)(rowtype).Add(Position, 0)
										End If
										TimeframeRates(setOfFields)(rowtype)(Position) = TimerateValue
									Else
										If CStr(TheRow.Item("Status")) = "Deleted" Then TheRow.Item("Status") = "Normal"
									End If
								Else
									Command.CommandText = "INSERT INTO TimeFrameRates (SetOfFields, TimeKindID, TimeRate, CurrencyFactor, Position) Values(@SetOfFields, @TimeKindID, @TimeRate, @CurrencyFactor, @Position)"
									Command.Parameters("@TimeRate").Value = TimerateValue
									Command.Parameters("@CurrencyFactor").Value = currencyfaktor
									Command.Parameters("@TimeKindID").Value = rowtype
									Command.Parameters("@Position").Value = Position
									Command.ExecuteNonQuery()

									' The new row enters datat as 'Added' so the second pass flags
									' planner data for its time kind.
									TheRow = datat.NewRow
									TheRow.Item("TimeKindID") = rowtype
									TheRow.Item("Position") = Position
									TheRow.Item("TimeRate") = TimerateValue
									TheRow.Item("CurrencyFactor") = currencyfaktor
									TheRow.Item("Status") = "Added"
									datat.Rows.Add(TheRow)

									If Not TimeframeRates.ContainsKey(setOfFields) Then
										TimeframeRates.Add(setOfFields, New Dictionary(Of String, Dictionary(Of Integer, Double)))
									End If
									If Not TimeframeRates(setOfFields).ContainsKey(rowtype) Then
										TimeframeRates(setOfFields).Add(rowtype, New Dictionary(Of Integer, Double))
									End If
									If Not TimeframeRates(setOfFields)(rowtype).ContainsKey(Position) Then
										TimeframeRates(setOfFields)(rowtype).Add(Position, 0)
									End If
									TimeframeRates(setOfFields)(rowtype)(Position) = TimerateValue
								End If
							Next
						End If
					End If
				End If
			Next

			' rowtypes makes the planner flags get set once per time kind, however many positions
			' changed.
			Dim rowtypes As New List(Of String)
			For Each row As DataRow In datat.Rows
				Dim res = row.Item("Status")
				If res <> "Normal" Then

					If (res = "Deleted" OrElse res = "Added" OrElse res = "DataChanged") Then

						If Not rowtypes.Contains(CStr(row("TimeKindID"))) Then
							' SetDataIsWrongOnPlanner is skipped when MustRecalcAllDetailRows is
							' already set. The planner-row flags below are set regardless.
							If Not MustRecalcAllDetailRows Then
								SetDataIsWrongOnPlanner(setOfFields, CStr(row.Item("TimeKindID")), True, True, New List(Of String))
							End If

							' The filter picks planner rows of the current progress statement that
							' are linked through DataMinutesPL to this time kind and set of
							' fields. Single quotes are doubled because both values are inserted
							' as text literals.
							Dim expr As String = "ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") _
									& " AND RowID IN (SELECT DISTINCT IDInMinutes FROM DataMinutesPL WHERE UPPER(PlannerKindID) = '{0}' AND SetOfFields = '{1}')"
							Dim AllItemExpression As String = String.Format(expr, UCase(CStr(row.Item("TimeKindID"))).Replace("'", "''"), setOfFields.Replace("'", "''"))
							SetPlannerDataIsWrongFlags(AllItemExpression, False)
							rowtypes.Add(CStr(row.Item("TimeKindID")))
						End If

						retval = 1

					End If
				End If
				' Removed rates are deleted from the database and the cache only after their
				' planner data has been flagged above.
				If row.Item("Status") = "Deleted" Then
					Command.CommandText = "DELETE FROM TimeFrameRates WHERE TimeKindID = @TimeKindID AND Position = @Position AND SetOfFields = @SetOfFields"
					Command.Parameters("@TimeKindID").Value = row.Item("TimeKindID")
					Command.Parameters("@Position").Value = row.Item("Position")
					Command.ExecuteNonQuery()
					If TimeframeRates.ContainsKey(setOfFields) Then
						If TimeframeRates(setOfFields).ContainsKey(CStr(row("TimeKindID"))) Then
							If TimeframeRates(setOfFields)(CStr(row("TimeKindID"))).ContainsKey(CInt(row("Position"))) Then
								TimeframeRates(setOfFields)(CStr(row("TimeKindID"))).Remove(CInt(row("Position")))
							End If
						End If
					End If
				End If
			Next

			' At most one database-changed event is raised per call, and only when something
			' changed.
			If retval = 1 Then
				RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
			End If
			Command.Dispose()
			Return retval
		End Function

		''' <summary>
		''' Any currency row whose column-2 formula no longer starts with the standard VLOOKUP gets
		''' the formula copied back from the template row just below the data (row 11 + NbOfRows).
		''' </summary>
		Private Sub RestoreCurrencyFormulas(ByVal worksheet As SpreadsheetGear.IWorksheet)
			Dim NbOfRows As Integer = GetNbOfRows(worksheet)
			For row As Integer = 11 To 11 + NbOfRows - 1
				If Not worksheet.Cells(row, 2).Formula.StartsWith("=IF(ISNA(VLOOKUP($F$3") Then
					worksheet.Cells(11 + NbOfRows, 2).Copy(worksheet.Cells(row, 2), SpreadsheetGear.PasteType.Formulas, SpreadsheetGear.PasteOperation.None, False, False)
				End If
			Next
		End Sub
		''' <summary>
		''' Validates the currency IDs in column 0 from row 11 and the default currency in F3, then
		''' writes factors to the Currency table and rebuilds Currencies. With an Errordata object,
		''' the first invalid entry records its cell and error number, restores the formulas and
		''' returns 2. Without one, errors only set OverheadHasErrors and the row is skipped.
		''' Otherwise it returns 1 if the table or the default changed, else 0.
		''' </summary>
		Private Function OverheadVerifyCurrency(ByVal worksheet As SpreadsheetGear.IWorksheet, ByVal Errordata As OverheadErrorData) As Integer
			Dim Retval As Integer = 0
			Dim values As SpreadsheetGear.Advanced.Cells.IValues = worksheet

			Initialize(False)

			' Same provisional-status pattern as the rate check, keyed on CurrencyID alone.
			Dim adapt As New SQLiteDataAdapter("SELECT *, 'Deleted' as Status FROM Currency", EstimateConnection)
			Dim datat As New DataTable
			adapt.Fill(datat)
			Dim PrimaryKeys(0) As DataColumn
			PrimaryKeys(0) = datat.Columns("CurrencyID")
			datat.PrimaryKey = PrimaryKeys

			Dim currencyList As New List(Of String)

			Dim Command As SQLiteCommand = New SQLiteCommand("", EstimateConnection)
			AddParameter2Cmd(Command, "@CurrencyID", DbType.String, 0, "")
			AddParameter2Cmd(Command, "@CurrencyRate", DbType.Double, 0, 0)

			Dim CurrcID As String

			Dim NbOfRows As Integer = GetNbOfRows(worksheet)
			For row As Integer = 11 To 11 + NbOfRows - 1
				Dim currencyid As String = GetTextFromCell(values, row, 0, "").ToUpper.Trim
				If currencyid = "" Then
					'Skip emoty lines
					Continue For
				End If
				Command.Parameters("@CurrencyID").Value = currencyid
				'First verify if the entries are alphanumeric
				Select Case IsAlphaNumeric(currencyid, False, False, False)
					Case IsAlpha.NotAlphaNumeric
						'Has to be a alpha numeric
						OverheadHasErrors = True
						If Not Errordata Is Nothing Then
							Errordata.sheet = worksheet.Name
							Errordata.row = row
							Errordata.col = 0
							Errordata.ErrNumber = OverheadErrorNumber.NotAlphaNumeric
							RestoreCurrencyFormulas(worksheet)
							Command.Dispose()
							Return 2
						End If
						Continue For
					Case IsAlpha.StartsWithNumber
						OverheadHasErrors = True
						If Not Errordata Is Nothing Then
							Errordata.sheet = worksheet.Name
							Errordata.row = row
							Errordata.col = 0
							Errordata.ErrNumber = OverheadErrorNumber.StartsWithNumber
							RestoreCurrencyFormulas(worksheet)
							Command.Dispose()
							Return 2
						End If
						Continue For
					Case Else
				End Select

				'2nd the same entry? 
				If currencyList.Contains(currencyid) Then
					OverheadHasErrors = True
					If Not Errordata Is Nothing Then
						Errordata.sheet = worksheet.Name
						Errordata.row = row
						Errordata.col = 0
						Errordata.ErrNumber = OverheadErrorNumber.DoubleEntry
						RestoreCurrencyFormulas(worksheet)
						Command.Dispose()
						Return 2
					End If
					Continue For
				End If

				'3rd the length if maximum 10
				If currencyid.Length > MaxViews Then
					OverheadHasErrors = True
					If Not Errordata Is Nothing Then
						Errordata.sheet = worksheet.Name
						Errordata.row = row
						Errordata.col = 0
						Errordata.ErrNumber = OverheadErrorNumber.CurrencyToLong
						RestoreCurrencyFormulas(worksheet)
						Command.Dispose()
						Return 2
					End If
					Continue For
				End If
				' Only IDs that pass every check enter currencyList, which later decides which
				' rows are written.
				currencyList.Add(currencyid)
			Next

			'The star should be a valid currencyID
			CurrcID = GetTextFromCell(values, 2, 5, "").ToUpper.Trim
			If Not currencyList.Contains(CurrcID) Then
				OverheadHasErrors = True
				If Not Errordata Is Nothing Then
					Errordata.sheet = worksheet.Name
					Errordata.row = 2
					Errordata.col = 5
					Errordata.ErrNumber = OverheadErrorNumber.DefaultCurrency
					RestoreCurrencyFormulas(worksheet)
					Command.Dispose()
					Return 2
				End If
			End If

			'Verify if the currencie column has a one for the default currency
			'Even if the user makes an error!!!
			For row As Integer = 11 To 11 + NbOfRows - 1
				' A zero factor on a row that has an ID is replaced by 1.
				If worksheet.Cells(row, 2).Value = 0 AndAlso worksheet.Cells(row, 0).Text <> "" Then
					worksheet.Cells(row, 2).Value = 1
				End If
				' Where the factor cell holds a typed value instead of the standard formula, the
				' value times IN3 is stored in column 247. Then the template formula from row 11 +
				' NbOfRows replaces column 2.
				If Not worksheet.Cells(row, 2).Formula.StartsWith("=IF(ISNA(VLOOKUP($F$3") Then

					Dim NumNrmlUnuColsToEdit As Double = CDbl(worksheet.Cells("IN3").Value)
					worksheet.Cells(row, 247).Value = worksheet.Cells(row, 2).Value * NumNrmlUnuColsToEdit
					worksheet.Cells(11 + NbOfRows, 2).Copy(worksheet.Cells(row, 2), SpreadsheetGear.PasteType.Formulas, SpreadsheetGear.PasteOperation.None, False, False)
				End If
			Next

			'all errors are caught
			Currencies = New Dictionary(Of String, Double)
			For row As Integer = 11 To 11 + NbOfRows - 1
				Dim currencyid As String = GetTextFromCell(values, row, 0, "").ToUpper.Trim
				If currencyList.Contains(currencyid) AndAlso Not Currencies.ContainsKey(currencyid) Then
					Command.Parameters("@CurrencyID").Value = currencyid
					' IDs are written back uppercased and trimmed when the cell text differs.
					If currencyid <> GetTextFromCell(values, row, 0, "") Then
						values.SetText(row, 0, currencyid)
					End If

					' 1 is the fallback value passed when reading the factor.
					Dim currencyFactor As Double = GetNumberFromCell(values, row, 2, 1)
					Command.Parameters("@CurrencyRate").Value = currencyFactor

					Currencies.Add(currencyid, currencyFactor)

					Dim therow As DataRow = datat.Rows.Find(currencyid)
					If Not therow Is Nothing Then
						' An unchanged rate becomes 'Normal'. A changed one is updated and marked
						' 'Changed'. An unknown ID is inserted and marked 'Added'.
						If currencyFactor = therow.Item("CurrencyRate") Then
							therow.Item("Status") = "Normal"
						Else
							Command.CommandText = "UPDATE Currency SET CurrencyRate = @CurrencyRate WHERE CurrencyID = @CurrencyID"
							Command.ExecuteNonQuery()
							therow.Item("Status") = "Changed"
						End If
					Else
						Command.CommandText = "INSERT INTO Currency (CurrencyID, CurrencyRate) Values(@CurrencyID, @CurrencyRate)"
						Command.ExecuteNonQuery()
						therow = datat.NewRow
						therow.Item("CurrencyID") = currencyid
						therow.Item("Status") = "Added"
						datat.Rows.Add(therow)
					End If
				End If
			Next
			' Each row that is not 'Normal' marks data in that currency as wrong and raises its
			' own change event. Rows still 'Deleted' are then removed from the table.
			For Each row As DataRow In datat.Rows
				If row.Item("Status") <> "Normal" Then
					SetDataIsWrongOnCurrency(CStr(row.Item("CurrencyID")))
					Retval = 1

					RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
				End If
				If row.Item("Status") = "Deleted" Then
					Command.CommandText = "DELETE FROM Currency WHERE CurrencyID = @CurrencyID"
					Command.Parameters("@CurrencyID").Value = row.Item("CurrencyID")
					Command.ExecuteNonQuery()
				End If
			Next

			'At the end because if the QDV_Currency is not correct we still want 
			'to set the default all the go
			If SetDefaultCurrency(CurrcID) Then
				Retval = 1
				RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
			End If

			Command.Dispose()
			Return Retval
		End Function

	End Class
End Namespace

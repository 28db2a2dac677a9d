' Reads single rows of the Minutes table into caller-supplied dictionaries and searches the
' reference items stored under the fixed task index of the current progress statement. GetRowInfo
' widens the requested field set and delegates to a larger GetRowInfo overload that fills one
' position-keyed dictionary per field. It then copies one position back to the caller. The two
' reference lookups share the same prefix query but key their results differently.
' UpdateHostingRowsForReference finds every row that references a changed item and passes each one
' to CheckAndAdaptQuantities. All queries are scoped by TheCurrentProgressStatement.
#Region "Imports"

Imports System.Data.SQLite

#End Region ' Imports

Namespace QDAPI
Partial Public Class Estimate
	Implements IDisposable

	''' <summary>
	''' Returns True only when the current progress statement is 0 and the matching row of statement
	''' 0 has a non-zero DataIsWrong. Any other statement, or no matching row, gives False.
	''' </summary>
	Private Function GetDataIsWrongForHostingRow(taskIndex As String, lineNumber As Integer) As Boolean

		If TheCurrentProgressStatement <> 0 Then
			Return False
		End If

		' we analyse the hosting row actually with ProgressStatement 0 and TaskIndex = taskindex
		Dim qry As String = "Select DataIsWrong " & _
		"From Minutes " & _
		"WHERE ProgressStatementItBelongs = 0 AND TaskIndex = @TaskIndex AND LineNumber = " & lineNumber.ToString
		Dim command As New SQLiteCommand(qry, EstimateConnection)
		command.Parameters.AddWithValue("@TaskIndex", taskIndex)
		' ExecuteScalar yields Nothing when no row matches, which the check below maps to False.
		Dim returnedValue As Object = command.ExecuteScalar
		command.Dispose()

		If Not IsNothing(returnedValue) Then
			If CInt(returnedValue) <> 0 Then
				Return True
			Else
				Return False
			End If
		Else
			Return False
		End If

	End Function

	Public Sub GetRowInfo(taskindex As String, Linenumber As Integer, mode As GetRowInfoMode, Fields As Dictionary(Of String, Object), collapsed As Boolean, Optional Position As Integer = 0, Optional dedicatedRow As Boolean = True, Optional NothingWhenDataIsWrong As Boolean = True, Optional KindAndNames As KindAndNames = KindAndNames.KindAndNames, Optional OnlyDerogations As Boolean = True)

		' check of input
		If Len(taskindex) <> 24 Then Throw New QDAPIException(30017, "")
		' The inclusive 0 to 9999 range matches the LineNumber bounds used by the queries further
		' down.
		If Linenumber < 0 Or Linenumber > 9999 Then Throw New QDAPIException(30034, "")

		Dim OneFieldOnly As Boolean
		Dim RequestedField As String = ""
		' A Fields dictionary with exactly one key is treated as a single-field request, so that
		' its column can take a dedicated reader.
		If mode = GetRowInfoMode.Fields And Fields.Count = 1 Then
			OneFieldOnly = True
			For Each key As String In Fields.Keys
				RequestedField = key
				Exit For
			Next
		End If

		If OneFieldOnly Then
			If VarColsMinutes.ContainsKey(RequestedField) Then
				Dim Definer As ColumnDefiner = VarColsMinutes(RequestedField)
				' Blob and Gantt columns are read by their own functions and return at once,
				' skipping the general overload and the extra fields added below.
				If Definer.FieldFormat = Qdv.CommonApi.FieldFormat.Blob Then
					Fields(RequestedField) = GetRowInfoBlob(taskindex, Linenumber, RequestedField, Common.RowType.Normal)
					Return
				End If
				If Definer.ColumnId = "TaskInGantt" Then
					Fields(RequestedField) = GetRowInfoGantt(GetRowID(taskindex, Linenumber))
					Return
				End If
			End If
		End If

		Select Case mode
			' Adds every non-system column except the two option and minute quantities, leaving
			' any key the caller already supplied untouched.
			Case GetRowInfoMode.All
				For Each key As String In VarColsMinutes.Keys
					Dim definer As ColumnDefiner = VarColsMinutes(key)
					If Not definer.ReservedForSystem AndAlso key <> "QuantityInOptions" AndAlso key <> "QuantityInMinutes" Then
						If Not Fields.ContainsKey(key) Then Fields.Add(key, Nothing)
					End If
				Next

			Case GetRowInfoMode.SumFields
				AddSumFields(Fields, True)

		End Select

		' Each field name maps to a position-keyed dictionary that the overload fills in; it
		' starts as Nothing.
		Dim BaseFields As New Dictionary(Of String, Dictionary(Of Integer, Object))
		For Each key As String In Fields.Keys
			BaseFields.Add(key, Nothing)
		Next

		' DataIsWrong and SellingDataIsWrong are always requested, plus the grouping, depth and
		' quantity fields for the estimate database. They reach the caller only if Fields already
		' holds that key.
		If Not BaseFields.ContainsKey("DataIsWrong") Then BaseFields.Add("DataIsWrong", Nothing)
		If Not BaseFields.ContainsKey("SellingDataIsWrong") Then BaseFields.Add("SellingDataIsWrong", Nothing)
		If DatabaseOfEstimate Then
			If Not BaseFields.ContainsKey("IsGroupHeader") Then BaseFields.Add("IsGroupHeader", Nothing)
			If Not BaseFields.ContainsKey("SetVisibility") Then BaseFields.Add("SetVisibility", Nothing)
			If Not BaseFields.ContainsKey("SetDepth") Then BaseFields.Add("SetDepth", Nothing)
			If Not BaseFields.ContainsKey("Quantity") Then BaseFields.Add("Quantity", Nothing)
			If Not BaseFields.ContainsKey(QuantityRep) Then BaseFields.Add(QuantityRep, Nothing)
		End If

		' Linenumber is passed as both bounds of the range, so exactly one row is read.
		GetRowInfo(taskindex, Linenumber, Linenumber, BaseFields, collapsed, dedicatedRow, False, NothingWhenDataIsWrong, KindAndNames, False, 0, False, OnlyDerogations, False)

		' Copies the entry at Position, 0 by default, into Fields. A field the overload left as
		' Nothing keeps the caller's previous value.
		For Each key As String In BaseFields.Keys
			If Fields.ContainsKey(key) AndAlso BaseFields(key) IsNot Nothing Then
				Fields(key) = BaseFields(key)(Position)
			End If
		Next

	End Sub

	''' <summary>
	''' Wraps a column name in double quotes and doubles any embedded quote, so a"b becomes "a""b",
	''' letting arbitrary names sit in the SQL text.
	''' </summary>
	Private Shared Function QuoteColumnName(name As String) As String
		Return """" & name.Replace("""", """""") & """"
	End Function

	''' <summary>
	''' Runs a prefix search: searchText "AB" becomes the pattern "AB%". The results are keyed by
	''' the trimmed fieldName value, with a value of the form "second {internalName}". Rows come in
	''' fieldName order, so the first duplicate wins. Because LIMIT applies before deduplication,
	''' fewer than limit entries can return.
	''' </summary>
	Public Function GetReferencesFromDbOfEstimate(fieldName As String, searchText As String, secondField As String, limit As Integer) As Dictionary(Of String, String)

		Dim result As New Dictionary(Of String, String)

		Dim sqlcommand As SQLiteCommand = GetNewCommand()
		Dim sqlparam1 As New SQLiteParameter("@SearchText", DbType.String)
		sqlparam1.Value = searchText & "%"
		sqlcommand.Parameters.Add(sqlparam1)
		sqlcommand.CommandText = "SELECT InternalArticleName, " & QuoteColumnName(fieldName) & ", " & QuoteColumnName(secondField) & " FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> '' AND LineNumber > 0 AND LineNumber < 10000 AND " & QuoteColumnName(fieldName) & " LIKE @SearchText ORDER BY " & QuoteColumnName(fieldName) & " LIMIT " & limit.ToString
		Dim reader As SQLiteDataReader = sqlcommand.ExecuteReader
		sqlcommand.Dispose()

		If reader.HasRows Then
			While reader.Read
				Dim intItemName As String = reader.GetString(reader.GetOrdinal("InternalArticleName")).Trim
				' GetOrdinal takes the bare column name, since the quotes added by QuoteColumnName
				' are not part of the result column name.
				Dim fieldContent As String = reader.GetString(reader.GetOrdinal(fieldName)).Trim
				Dim secondFieldContent As String = reader.GetString(reader.GetOrdinal(secondField)).Trim
				Dim fieldContentObj As Object = fieldContent
				If Not result.ContainsKey(CStr(fieldContentObj)) Then
					result.Add(CStr(fieldContentObj), secondFieldContent & " {" & intItemName & "}")
				End If
			End While
			reader.Close()
		Else
			reader.Close()
		End If

		Return result

	End Function

	''' <summary>
	''' Runs the same query as GetReferencesFromDbOfEstimate, but keys the results by the trimmed
	''' internal article name and stores only the second field's value.
	''' </summary>
	Public Function GetReferencesToInternalFromDbOfEstimate(fieldName As String, searchText As String, secondField As String, limit As Integer) As Dictionary(Of String, String)

		Dim result As New Dictionary(Of String, String)

		' we search the line of the article code in the dbOfEstimate 
		Dim sqlcommand As SQLiteCommand = GetNewCommand()
		Dim sqlparam1 As New SQLiteParameter("@SearchText", DbType.String)
		sqlparam1.Value = searchText & "%"
		sqlcommand.Parameters.Add(sqlparam1)
		sqlcommand.CommandText = "SELECT InternalArticleName, " & QuoteColumnName(fieldName) & ", " & QuoteColumnName(secondField) & " FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName <> '' AND LineNumber > 0 AND LineNumber < 10000 AND " & QuoteColumnName(fieldName) & " LIKE @SearchText ORDER BY " & QuoteColumnName(fieldName) & " LIMIT " & limit.ToString
		Dim reader As SQLiteDataReader = sqlcommand.ExecuteReader
		sqlcommand.Dispose()

		If reader.HasRows Then
			While reader.Read
				Dim intItemName As String = reader.GetString(reader.GetOrdinal("InternalArticleName")).Trim
				Dim secondFieldContent As String = reader.GetString(reader.GetOrdinal(secondField)).Trim
				Dim fieldContentObj As Object = intItemName
				If Not result.ContainsKey(CStr(fieldContentObj)) Then
					result.Add(CStr(fieldContentObj), secondFieldContent)
				End If
			End While
			reader.Close()
		Else
			reader.Close()
		End If

		Return result

	End Function

	Private Sub UpdateHostingRowsForReference(changedRowInDbOfEstimate As Integer)

		' Nothing is updated unless throughput handling is on and this is the estimate database.
		If mustHandleThroughPut = False Then Exit Sub

		If DatabaseOfEstimate = False Then Exit Sub

		Dim command As SQLiteCommand = GetNewCommand()
		Dim hostingReader As SQLiteDataReader = Nothing
		Dim commandGetQty As SQLiteCommand = GetNewCommand()
		Dim paramQty As New SQLiteParameter("@CalcQty", DbType.Double)
		commandGetQty.Parameters.Add(paramQty)

		Dim artInternalName As String = ""
		Dim rowId As Int64 = 0

		' internal name of the changed item
		hostingReader = GetReader("SELECT RowID, InternalArticleName FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " And TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber = " & changedRowInDbOfEstimate.ToString)
		If hostingReader.HasRows Then
			hostingReader.Read()
			artInternalName = hostingReader.GetString(hostingReader.GetOrdinal("InternalArticleName")).Trim
			rowId = hostingReader.GetInt64(hostingReader.GetOrdinal("RowID"))
			hostingReader.Close()
		Else
			'the row is not a reference to an internal item
			hostingReader.Close()
		End If

		If artInternalName = "" Then
			command.Dispose()
			commandGetQty.Dispose()
			Exit Sub
		End If

		command.CommandText = "SELECT RowID, TaskIndex, LineNumber, SetDepth, QuantityPerUnit FROM Minutes WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND LineNumber >= 0 AND LineNumber <= 9999 AND ReferenceToInternalArticle = @ArtInternalName"
		command.Parameters.AddWithValue("@ArtInternalName", artInternalName)
		hostingReader = command.ExecuteReader
		If hostingReader.HasRows Then
			Dim TheCalculus As Double = 1
			' The changed item's THROUGHPUT_PACE is read from DataMinutesExtended by its RowID; a
			' missing entry leaves the default of 1.
			Dim dataReader As SQLiteDataReader = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE IDInMinutes = " & rowId.ToString & " AND ColumnID = 'THROUGHPUT_PACE'")
			If dataReader.HasRows Then
				dataReader.Read()
				TheCalculus = dataReader.GetDouble(dataReader.GetOrdinal("NumericValues"))
			End If
			dataReader.Close()

			' A zero or negative pace is replaced by 1.
			If TheCalculus <= 0 Then
				TheCalculus = 1
			End If

			While hostingReader.Read
				Dim TaskIdx As String = hostingReader.GetString(hostingReader.GetOrdinal("TaskIndex"))
				Dim LineN As Integer = hostingReader.GetInt32(hostingReader.GetOrdinal("LineNumber"))
				Dim SetD As Integer = hostingReader.GetInt32(hostingReader.GetOrdinal("setDepth"))

				' Each hosting row is re-checked on its own, with its line number as both bounds.
				CheckAndAdaptQuantities(TaskIdx, LineN, LineN, False)

			End While
			hostingReader.Close()
		End If

		' Closes the reader on the path where the hosting query returned no rows, since only the
		' HasRows branch closes it.
		If Not hostingReader.IsClosed Then
			hostingReader.Close()
		End If

		command.Dispose()
		commandGetQty.Dispose()

	End Sub


End Class

End Namespace

' Opens estimates and article databases, and builds new estimates from a shared master template.
' OpenEstimate rejects a path that is already open and puts a working copy in the cache. That copy
' is either an earlier cache file named by the lock file, an expansion of a zipped estimate, or a
' copy of an expanded one. It then opens the copy as an Estimate, optionally repairs it, registers
' it in Estimates and locks the original. CreateEstimate makes sure a zipped master exists in
' TheCommonDir, then expands or copies it to the target; OpenEstimate also calls it for each
' undo/redo buffer. OpenArticleDatabase validates, opens and registers an ArticleDatabase, closing
' it again if loading fails.
Imports System.Data.SQLite
Imports Dispatcher

Namespace QDAPI
Partial Public Class Common

	''' <summary>
	''' Returns the opened Estimate, already added to Estimates under a fresh five-digit key and
	''' locked. OpenFromCacheOnError only matters for zipped files opened with ProgressStatement 0:
	''' 0 reuses a matching cache file, 1 ignores it and expands again, and any other value throws
	''' 30031 when such a file exists.
	''' </summary>
	Public Function OpenEstimate(ByVal estimatefullpath As String, ByVal OpenFromCacheOnError As Integer, Optional ByVal RepairEstimate As Boolean = False, Optional ByVal ProgressStatement As Integer = 0, Optional ByVal Password As String = "", Optional ByVal OriginalFileName As String = "", Optional ByVal NewCreatedEstimate As Boolean = False) As Estimate
		If OriginalFileName = "" Then OriginalFileName = estimatefullpath

		If Not QDApiWasInitialized Then Throw New QDAPIException(30001, "")
		If estimatefullpath = "" Then Throw New QDAPIException(30002, "")
		' Only the last four characters are compared, so the path must end with a dot plus one of
		' the two extensions; the four leading spaces give even a very short path a four-character
		' tail.
		If Right(Space(4) & CaseTrim(estimatefullpath), 4) <> "." & ZippedExtension And Right(Space(4) & CaseTrim(estimatefullpath), 4) <> "." & ExpandedExtension Then Throw New QDAPIException(30015, "")
		Dim theestimate As Estimate = Nothing
		' Paths are compared without their last three characters, so the zipped and expanded forms
		' of the same estimate count as the same open file and raise 30095.
		For Each theestimate In Estimates
			If Left(CaseTrim(theestimate.RealName), Len(CaseTrim(theestimate.RealName)) - 3) = Left(CaseTrim(estimatefullpath), Len(CaseTrim(estimatefullpath)) - 3) Then
				theestimate = Nothing
				Logger.LogEventToAzure("The file is already opened", Nothing, Nothing)

				Throw New QDAPIException(30095, estimatefullpath)
			End If
		Next

		theestimate = Nothing

		If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Before Get New Name For Cache")

		' This default cache name is replaced only when a matching earlier cache file is reused
		' below.
		Dim nameoffileincache As String = GetNewNameForCache(estimatefullpath)
		Dim cachefileqdxname As String = ""
		If Right(Space(4) & CaseTrim(estimatefullpath), 4) = "." & ZippedExtension Then
			Dim UseFileInCache As Boolean = False
			Dim thestandardpath As String = ""

			Try
				' A lock file, if any, names an earlier cache file and fills thestandardpath; any
				' failure leaves cachefileqdxname empty and the file is simply expanded.
				cachefileqdxname = GetQDXFileFromLckFile(estimatefullpath, thestandardpath)
			Catch ex As Exception
			End Try

			If ProgressStatement = 0 AndAlso cachefileqdxname <> "" Then
				Dim comparewith As String = ""
				Try
					If IO.File.Exists(cachefileqdxname) Then
						comparewith = GetFile(cachefileqdxname)

						Dim comparefirst As String = GetFile(estimatefullpath)
						' The cache file is accepted only if its GetFile name starts with the
						' estimate's GetFile name, less its last four characters, followed by "~".
						comparefirst = comparefirst.Substring(0, comparefirst.Length - 4)
						If Not comparewith.StartsWith(comparefirst & "~") Then comparewith = ""
					End If
				Catch ex As Exception
				End Try

				If comparewith <> "" Then
					If OpenFromCacheOnError = 0 Then
						If Not DontDowngradeOfUpgrade Then
							' Reusing the cache file skips expansion, so unsaved work left in it
							' is opened instead of the zipped original.
							nameoffileincache = cachefileqdxname
							UseFileInCache = True
						End If
					ElseIf OpenFromCacheOnError = 1 Then
					Else
						Throw New QDAPIException(30031, "")
					End If
				End If

			End If

			If Not UseFileInCache Then
				Do
					If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Before ExpandFile to: " & nameoffileincache)
					SendInfoToWebClient("Expanding File")
					' Return codes: 0 ends the loop, 1 throws 30013, 2 and 4 throw 30212, and any
					' other value runs the expansion again.
					Dim exp As Integer = ExpandFile(estimatefullpath, nameoffileincache, "*.*", Password, False, OriginalFileName, "", True, Me)

					Select Case exp
						Case 0
							Exit Do
						Case 1
							Throw New QDAPIException(30013, "")
						Case 2, 4
							Throw New QDAPIException(30212, "")
					End Select
					If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "After ExpandFile to: " & nameoffileincache)
				Loop
			End If
		Else
			Try
				SendInfoToWebClient("Copying File")

				' Expanded files are copied with overwrite, so a stale file under the new cache
				' name is replaced.
				My.Computer.FileSystem.CopyFile(estimatefullpath, nameoffileincache, True)
			Catch ex As Exception
				Throw New QDAPIException(30014, ex)
			End Try
		End If

		' The integrity check runs only when a repair was requested; the open below retries
		' through RepairFile anyway if it fails.
		If RepairEstimate AndAlso Not CheckFileIntegrity(nameoffileincache) Then
			Dim errormess As String = ""
			If Not RepairFile(nameoffileincache, errormess) Then
				Throw New QDAPIException(30159, errormess)
			End If
		End If

		Dim newEstimate As New Estimate(Me) With {
			.ProgressStatement = ProgressStatement
		}
		' DLL and Pivot usage get no undo/redo buffer. Otherwise the counter makes a unique name:
		' from 3 it becomes 4, giving "UndoRedoBuffer 0004.s3db". CreateEstimate with Overwrite
		' True then builds that file in TempDirectory from the master.
		If _usage <> Usage.DLL And _usage <> Usage.Pivot Then
			IndexOfBuffers += 1
			newEstimate.TheUndoRedoBufferFile = "UndoRedoBuffer " & Format(IndexOfBuffers, "0000") & ".s3db"
			Dim undofilename As String = TempDirectory & newEstimate.TheUndoRedoBufferFile
			If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Before creating undo/redo buffer: " & undofilename)
			SendInfoToWebClient("Creating Estimate")
			CreateEstimate(undofilename, True)
			If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "After creating undo/redo buffer: " & undofilename)
		End If

		newEstimate.RealName = estimatefullpath
		newEstimate.NameInCache = nameoffileincache
		newEstimate.TheKeyInCollection = Format(GetUniqueKeyForSession(), "00000")

		Try
			If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Before Open local estimate: " & nameoffileincache)
			SendInfoToWebClient("Opening  Local Estimate")
			newEstimate.OpenLocalEstimate(nameoffileincache)
			If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "After Open local estimate: " & nameoffileincache)
		Catch ex As Exception
			' A missing or wrong-bitness SQLite interop library cannot be repaired, so it is
			' reported as 30043 instead of trying RepairFile.
			If InStr(ex.Message.ToLower, "sqlite.interop.dll") > 0 Or InStr(ex.Message.ToLower, "attempt was made to load a program with an incorrect format") Then
				Throw New QDAPIException(30043, "SQLite.Interop.DLL is missing in application folder. Please add this file! It can be found in \QDV 7 installation folder under \32 bits and \64 bits folder." & vbCrLf & vbCrLf & ex.Message)
			End If
			Dim errormess As String = ""
			' After a successful repair the open is tried once more; a second failure propagates
			' unchanged.
			If Not RepairFile(nameoffileincache, errormess) Then
				Throw New QDAPIException(30159, errormess)
			End If
			newEstimate.OpenLocalEstimate(nameoffileincache)
		End Try

		' A lock file that named a cache file forces a reindex, even when that file was not
		' reused.
		If cachefileqdxname <> "" Then newEstimate.MustReindex = True

		If RepairEstimate Then
			If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Repair estimate needed")
			Dim transaction As SQLiteCommand = newEstimate.GetNewCommand()
			' Repair removes BoQ rows of this progress statement and Minutes rows whose index
			' starts with "000"; the master seeds only "001" indexes.
			Estimate.DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & newEstimate.ProgressStatement & " AND BOQHexIndex LIKE '000%'", transaction)
			Estimate.DeleteFromMinutesTables("", "WHERE TaskIndex LIKE '000%'", transaction)
			transaction.Dispose()
			Dim UpdateCommand As New SQLiteCommand
			UpdateCommand.Connection = newEstimate.EstimateConnection
			Dim foundBOQ As SQLiteDataReader = newEstimate.GetReader("SELECT ROWID, BOQHexIndex, BOQPosOnScreen FROM BoQ " _
																  & "WHERE ProgressStatementItBelongs = " & newEstimate.ProgressStatement & " AND BOQPosOnScreen >= 0 " _
																  & "ORDER BY BOQPosOnScreen, BOQHexIndex")
			Dim NextScreenPos As Integer = 0
			UpdateCommand.Connection = newEstimate.EstimateConnection
			' Visible rows are renumbered 1, 2, 3 in their current order, and only rows that
			' differ are updated. Positions 1, 3, 3, 7 become 1, 2, 3, 4, with updates to the
			' second and fourth rows.
			Do While foundBOQ.Read
				NextScreenPos += 1
				If foundBOQ.GetInt32(foundBOQ.GetOrdinal("BOQPosOnScreen")) <> NextScreenPos Then
					Dim offsetid As Long = foundBOQ.GetInt64(foundBOQ.GetOrdinal("ROWID"))
					UpdateCommand.CommandText = "UPDATE BoQ SET BOQPosOnScreen = " & Format(NextScreenPos, "0") & " WHERE ProgressStatementItBelongs = " & Format(newEstimate.ProgressStatement, "0") & " AND ROWID = " & Format(offsetid, "0")
					UpdateCommand.ExecuteNonQuery()
				End If
			Loop
			foundBOQ.Close()
			UpdateCommand.Dispose()
		End If

		If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Before load estimate settings")
		SendInfoToWebClient("Load Estimate Settings")
		' Settings load after any repair so they read the cleaned tables; NewCreatedEstimate is
		' passed through for a freshly created file.
		newEstimate.LoadEstimateSettings(NewCreatedEstimate)
		If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "After load estimate settings")
		If QDVModuleSettings IsNot Nothing AndAlso TypeOf (QDVModuleSettings) Is QDVSettingsMain Then newEstimate.UserProfile = New UserProfile("Admin", newEstimate, True, "")
		' The Estimate is registered before its flags and lock are set, so a later failure here
		' leaves it in Estimates.
		Estimates.Add(newEstimate, newEstimate.TheKeyInCollection)
		newEstimate.API = Me

		' Recording is switched off before the flag writes below.
		newEstimate.mustrecord = False
		Try
			' Both report flags are read only for the base statement (ProgressStatement 0 or
			' less). A read error leaves the property at its current value.
			newEstimate.MustRepaintReport = ProgressStatement <= 0 AndAlso newEstimate.GetInformationValue("#MustRepaintReport#", False) <> 0
		Catch ex As Exception
		End Try
		Try
			newEstimate.MustRecalcReport = ProgressStatement <= 0 AndAlso newEstimate.GetInformationValue("#MustRecalcReport#", False) <> 0
		Catch ex As Exception
		End Try
		' The two private #...# variables are writable only inside this window, where both are
		' reset to -1.
		newEstimate.AllowWritingPrivateVariables = True
		newEstimate.SetInformation("#MustRepaintReport#", -1, "", False, False)
		newEstimate.SetInformation("#MustRecalcReport#", -1, "", False, False)
		newEstimate.AllowWritingPrivateVariables = False

		OpenEstimate = newEstimate

		If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "Before lock")
		' The lock file receives the original path and the cache name; the next open of this path
		' reads it back through GetQDXFileFromLckFile.
		CreateLckFile(estimatefullpath, nameoffileincache)
		newEstimate.LockTheFile(estimatefullpath)
		If DebugNr = 4 Or DebugNr = 5 Then StoredDebugInfo.Add(Format(StopWatch.ElapsedMilliseconds, "00000") & "  " & "After lock")
		' Progress statements whose CreatedWithVersion is below 243 get a BoQ recalculation when
		' the WBS feature is on. They are then stamped with Math.Floor(289.05), which is 289, so
		' this runs only once per file.
		If ProgressStatement > 0 Then
			Dim command As New SQLiteCommand("Select CreatedWithVersion from Versions Where ProgressStatement = " & newEstimate.ProgressStatement, newEstimate.EstimateConnection)
			Dim result As Object = command.ExecuteScalar
			If result IsNot Nothing AndAlso Not IsDBNull(result) Then
				If CInt(result) < 243 Then
					If newEstimate.WBSFeature Then newEstimate.CalculateBoQ()
					command.CommandText = "Update Versions Set CreatedWithVersion = " & CInt(Math.Floor(289.05D)) & " Where ProgressStatement = " & newEstimate.ProgressStatement
					command.ExecuteNonQuery()
				End If
			End If
		End If
	End Function
	''' <summary>
	''' Resolves the path to a QDVDatabaseInfo first, so GetDatabaseInfo runs before the
	''' initialization check in the overload below.
	''' </summary>
	Public Function OpenArticleDatabase(databasefullpath As String, AllowSeveralInstances As Boolean, Optional PermanentlyOpen As Boolean = False) As ArticleDatabase
		Return OpenArticleDatabase(GetDatabaseInfo(databasefullpath), AllowSeveralInstances, PermanentlyOpen)
	End Function

	Public Function OpenArticleDatabase(databaseInfo As QDVDatabaseInfo, AllowSeveralInstances As Boolean, Optional PermanentlyOpen As Boolean = False) As ArticleDatabase
		Dim databasefullpath As String = databaseInfo.FullName

		If Not QDApiWasInitialized Then Throw New QDAPIException(30001, "")
		If databasefullpath = "" Then Throw New QDAPIException(30002, "")
		' The extension is upper-cased before comparison, so ".abc" and ".ABC" are treated alike.
		If CaseTrim(IO.Path.GetExtension(databasefullpath)).ToUpper <> "." & CaseTrim(ArticleExtension) Then Throw New QDAPIException(30016, "")

		databaseInfo.Load()
		' With AllowSeveralInstances False, a database already in ArticleDatabases under the same
		' CaseTrim path raises 30095.
		If Not AllowSeveralInstances Then
			For Each arti As ArticleDatabase In ArticleDatabases
				If CaseTrim(arti.FullPathToDb) = CaseTrim(databasefullpath) Then Throw New QDAPIException(30095, databasefullpath)
			Next
		End If

		Dim articleDb As ArticleDatabase

		articleDb = New ArticleDatabase(Me, databaseInfo.FullName, databaseInfo, Format(GetUniqueKeyForSession(), "00000"))

		Try
			articleDb.Open()
			articleDb.ReadDataWhenLoading()

			articleDb.PermanentlyOpen = PermanentlyOpen

			' The database is added to ArticleDatabases only after Open and ReadDataWhenLoading
			' succeed; on any failure it is closed and the exception is rethrown.
			ArticleDatabases.Add(articleDb, articleDb.TheKeyInCollection)
			Return articleDb
		Catch ex As Exception
			articleDb.Close()
			Throw ex
		End Try
	End Function
	''' <summary>
	''' Two-stage creation: first make sure the zipped master for this version exists in
	''' TheCommonDir, then check the target folder and place a copy there. A ".S3DB" target gets the
	''' expanded database, a zipped target gets the zipped file, and anything else throws 30010.
	''' </summary>
	Public Sub CreateEstimate(ByVal EstimateFullPath As String, ByVal Overwrite As Boolean)
		Dim TheProgramVersion As String

		If Not QDApiWasInitialized Then Throw New QDAPIException(30001, "")
		If EstimateFullPath = "" Then Throw New QDAPIException(30002, "")
		' The version is formatted, then the culture decimal separator is removed. With "." that
		' gives "0289.05" then "028905", so the master is named "master estimate 028905" plus the
		' extension.
		TheProgramVersion = Format(289.05, "0000.00")
		TheProgramVersion = TheProgramVersion.Replace(DecimalSeparator, "")
		Dim indexForFile As String = TheCommonDir & "master estimate " & TheProgramVersion & "." & LCase(ExpandedExtension)
		Dim indexForFile2 As String = TheCommonDir & "master estimate " & TheProgramVersion & "." & LCase(ZippedExtension)

		Logger.LogEventToAzure("after CreateEstimate indexForFile: " & indexForFile2, Nothing, Nothing)
		' An expanded master left over from an earlier run is removed, so the build below always
		' starts from a new file.
		If IO.File.Exists(indexForFile) Then
			Logger.LogEventToAzure("file exists", Nothing, Nothing)
			Try
				My.Computer.FileSystem.DeleteFile(indexForFile)
			Catch ex As Exception
				Logger.LogExceptionToAzure(ex)

				Throw New QDAPIException(30007, indexForFile)
			End Try
		End If

		' The master is built only once; later calls skip straight to copying the existing zipped
		' master.
		If Not IO.File.Exists(indexForFile2) Then
			Dim connection As New SQLiteConnection
			Dim estimateCommand As New SQLiteCommand
			Try
				Logger.LogEventToAzure("in file not exists ", Nothing, Nothing)
				' New=True lets SQLite create the expanded master file on open.
				connection.ConnectionString = String.Format("Data Source=""{0}"";PRAGMA encoding=""UTF-8"";New=True;Compress=True;Synchronous=Off;DateTimeFormat=JulianDay;PrepareRetries=20", indexForFile)
				connection.Open()
				estimateCommand = connection.CreateCommand()

			Catch ex As Exception
				Logger.LogExceptionToAzure(ex)

				Throw New QDAPIException(30005, ex)
			End Try

			SendInfoToWebClient("Creating Estimate Tables")
			CreateEstimateTable("BoQ", estimateCommand, False)
			CreateEstimateTable("DataBoQFreeCols", estimateCommand, False)
			CreateEstimateTable("Minutes", estimateCommand, False)
			CreateEstimateTable("DataMinutesMT", estimateCommand, False)
			CreateEstimateTable("DataMinutesWF", estimateCommand, False)
			CreateEstimateTable("DataMinutesExtended", estimateCommand, False)
			CreateEstimateTable("DataMinutesGantt", estimateCommand, False)
			CreateEstimateTable("DataMinutesPL", estimateCommand, False)
			CreateEstimateTable("DataMinutesPLDetail", estimateCommand, False)
			CreateEstimateTable("Environ", estimateCommand, False)
			CreateEstimateTable("GlobalOptions", estimateCommand, False)
			CreateEstimateTable("MinColsDefinition", estimateCommand, False)
			CreateEstimateTable("MinColsFormatting", estimateCommand, False)
			CreateEstimateTable("WbsFieldsDefinition", estimateCommand, False)
			CreateEstimateTable("WbsFieldsFormatting", estimateCommand, False)
			CreateEstimateTable("SetOfFieldInfo", estimateCommand, False)
			CreateEstimateTable("UserProfileCols", estimateCommand, False)
			CreateEstimateTable("UserProfileNames", estimateCommand, False)
			CreateEstimateTable("GlobalVars", estimateCommand, False)
			CreateEstimateTable("LocalVars", estimateCommand, False)
			CreateEstimateTable("VarsUsage", estimateCommand, False)
			CreateEstimateTable("UserNames", estimateCommand, False)
			CreateEstimateTable("SharedGuids", estimateCommand, False)
			CreateEstimateTable("Versions", estimateCommand, False)
			CreateEstimateTable("VersionWBSInfo", estimateCommand, False)
			CreateEstimateTable("HiddenColumns", estimateCommand, False)

			' CommonSettings.DefaultQtyIs1 decides whether the seeded minute line starts with
			' quantity 1 or 0.
			Dim qtyis1 As Integer = If(CommonSettings.DefaultQtyIs1, 1, 0)

			' Seed BoQ: a root row at screen position 1 and one child, labelled "A" and marked as
			' a minute, at position 2.
			estimateCommand.CommandText = "INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute) VALUES (HEX(RANDOMBLOB(16)),'001000000000000000000000', 1, '', 1, '', 0)"
			estimateCommand.ExecuteNonQuery()

			estimateCommand.CommandText = "INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 2, '', 1, 'A', 1)"
			estimateCommand.ExecuteNonQuery()

			' Each seeded row is linked to its own hex index.
			estimateCommand.CommandText = "UPDATE BoQ Set BOQLinkedToParent = BOQHexIndex"
			estimateCommand.ExecuteNonQuery()

			estimateCommand.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, Description) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 0, 'First Minute')"
			estimateCommand.ExecuteNonQuery()

			estimateCommand.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong, Quantity) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 1, 1, " & qtyis1 & ")"
			estimateCommand.ExecuteNonQuery()

			estimateCommand.CommandText = "INSERT INTO GlobalOptions (OptionLabel, OptionNumber, OptionText) VALUES ('#DefaultCurrency#', 0, 'EUR')"
			estimateCommand.ExecuteNonQuery()

			' The version decimal is written with "." whatever the culture, so the SQL stays a
			' valid number.
			estimateCommand.CommandText = String.Format("INSERT INTO GlobalOptions (OptionLabel, OptionNumber, OptionText) VALUES ('#FileVersion#', {0}, '')", (289.05D).ToString.Replace(",", "."))
			estimateCommand.ExecuteNonQuery()

			estimateCommand.CommandText = String.Format("INSERT INTO GlobalOptions (OptionLabel, OptionNumber, OptionText) VALUES ('#FileEdition#', {0}, '')", 2)
			estimateCommand.ExecuteNonQuery()
			' The seven numbering rules that every open reads (start^value^end^level^type^upper case^step):
			' numeric labels 1, 1.1, 1.1.1 and so on.
			estimateCommand.CommandText = "INSERT INTO GlobalOptions (OptionLabel, OptionNumber, OptionText) VALUES (@Label, 0, @Rule)"
			For level As Integer = 1 To 7
				estimateCommand.Parameters.Clear()
				estimateCommand.Parameters.AddWithValue("@Label", "NumberingNewRule" & level)
				' Level 1 has no prefix and deeper levels a "." prefix, giving "^1^^1^1^True^1"
				' for level 1 and ".^1^^3^1^True^1" for level 3.
				estimateCommand.Parameters.AddWithValue("@Rule", If(level = 1, "", ".") & "^1^^" & level & "^1^True^1")
				estimateCommand.ExecuteNonQuery()
			Next

			estimateCommand.Dispose()
			' The connection must be closed before the file is compressed and deleted.
			connection.Close()
			connection = Nothing
			Try
				Dim di As New IO.DirectoryInfo(TheCommonDir)
				' Matching files in the common folder are cleared; failures are only logged so
				' compression still runs.
				Dim aryFi As IO.FileInfo() = di.GetFiles("master estimate *.qdv")
				For Each fi As IO.FileInfo In aryFi
					IO.File.Delete(fi.FullName)
				Next fi
			Catch ex As Exception
				Logger.LogEventToAzure("ex Deletion", Nothing, Nothing)
			End Try

			' CompressFiles returning -1 aborts with 30012, and no zipped master is left for the
			' next call.
			If CompressFiles(indexForFile, indexForFile2, "", "", False, False) = -1 Then
				Logger.LogEventToAzure("ex Cannot compress file to its location", Nothing, Nothing)

				Throw New QDAPIException(30012, "")
			End If

			Try
				' If this delete fails it is only logged; the check at the top removes the
				' expanded file on a later call.
				My.Computer.FileSystem.DeleteFile(indexForFile)
			Catch ex As Exception
				Logger.LogEventToAzure("ex cannot delete", Nothing, Nothing)

			End Try
		End If
		Try
			' Writing and deleting a probe file proves the target folder is writable; any failure
			' becomes 30003.
			If IO.File.Exists(GetPath(EstimateFullPath) & "trywrite.tmp") Then My.Computer.FileSystem.DeleteFile(GetPath(EstimateFullPath) & "trywrite.tmp")
			Dim p As New IO.StreamWriter(GetPath(EstimateFullPath) & "trywrite.tmp", False)
			p.WriteLine("test")
			p.Close()
			My.Computer.FileSystem.DeleteFile(GetPath(EstimateFullPath) & "trywrite.tmp")
		Catch ex As Exception
			Logger.LogEventToAzure("ex Cannot write to path", Nothing, Nothing)

			Throw New QDAPIException(30003, ex)
		End Try
		Try
			' Any exception in this block, including the 30004 for an existing file when Overwrite
			' is False, leaves as a 30002 wrapping it.
			If Not Overwrite Then
				If IO.File.Exists(EstimateFullPath) Then
					Throw New QDAPIException(30004, "")
				End If
			Else
				If IO.File.Exists(EstimateFullPath) Then
					Try
						My.Computer.FileSystem.DeleteFile(EstimateFullPath)
					Catch ex As Exception
						Throw New QDAPIException(30007, ex)
					End Try
				End If
			End If
		Catch ex As Exception
			Logger.LogEventToAzure("ex Invalid path1", Nothing, Nothing)

			Throw New QDAPIException(30002, ex)
		End Try

		' An estimate may not be created directly in the cache folder.
		If CaseTrim(GetPath(EstimateFullPath)) = CaseTrim(TheCacheDiskDir) Then
			Logger.LogEventToAzure("ex Invalid path2", Nothing, Nothing)

			Throw New QDAPIException(30011, "")
		End If

		If CaseTrim(EstimateFullPath).EndsWith("S3DB") Then
			SendInfoToWebClient("Try write to s3db file")

			' The expanded master is written to S3DB targets, which is how OpenEstimate's
			' undo/redo buffers get their tables.
			If ExpandFile(indexForFile2, EstimateFullPath, "*.*", "", False, "", "", False, Nothing) <> 0 Then
				Logger.LogEventToAzure("ex ExpandFile", Nothing, Nothing)
				Throw New QDAPIException(30006, "")
			End If
		Else
			If UCase(Right(Space(4) & EstimateFullPath, 4)) <> "." & ZippedExtension Then Throw New QDAPIException(30010, "")
			Try
				' Zipped targets get a byte copy of the master, overwriting nothing else since the
				' target was removed above.
				My.Computer.FileSystem.CopyFile(indexForFile2, EstimateFullPath, True)
			Catch ex As Exception
				Logger.LogEventToAzure("ex Ucase", Nothing, Nothing)

				Throw New QDAPIException(30078, ex)
			End Try
		End If
	End Sub

End Class
End Namespace

Imports Qdv

Imports SpreadsheetGear
Imports System.IO
Imports SpreadsheetGear.Advanced.Cells
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Data.SQLite
Imports System.Linq
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports StimulsoftReports
Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable
#Region "Variables"
#Region "EstimateProperties"

#End Region
#Region "Constants"

#End Region
#End Region


#Region "Transactions etc"

    ''' <summary>
    ''' In outside-managed mode this commits the caller's transaction and, if asked, saves the
    ''' overhead workbook when it is flagged as needing it. In internal mode it commits any open
    ''' internal transaction without starting a new one. Either way the in-memory overhead snapshot
    ''' taken by BeginTransaction is dropped and, unless DoNotSetMustRecord is passed, mustrecord is
    ''' set.
    ''' </summary>
    Public Sub CommitTransaction(Optional ByVal AlsoOverheadWorkbook As Boolean = False, Optional ByVal DoNotSetMustRecord As Boolean = False)
        If TransactionsAreManagedOutside Then
            Try
                StoredOverheadWorkbook = Nothing
                If CurrentTransaction IsNot Nothing Then

                    ' A transaction object whose Connection is Nothing has already been committed
                    ' or rolled back, so it is skipped rather than committed twice.
                    If CurrentTransaction.Connection IsNot Nothing Then
                        CurrentTransaction.Commit()
                        If AlsoOverheadWorkbook Then
                            If OverheadMustBeSaved Then
                                SaveOverheadWorkbook()
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        Else
            CommitAndStartInternalTransaction("")
        End If
        If Not DoNotSetMustRecord Then mustrecord = True

    End Sub

    ''' <summary>
    ''' This only acts when transactions are managed outside; in internal mode it does nothing.
    ''' CalledFrom is stored so that a later nested call can report both callers.
    ''' </summary>
    Public Sub BeginTransaction(Optional ByVal CalledFrom As String = "", Optional ByVal AlsoOverheadWorkbook As Boolean = False)
        If TransactionsAreManagedOutside Then
            Try
                StoredOverheadWorkbook = Nothing
                If CurrentTransaction IsNot Nothing Then

                    ' A transaction that still has a connection is still open, so a second Begin
                    ' is treated as nesting. The message is shown, appended to a text file in the
                    ' temp folder, and the process is ended.
                    If CurrentTransaction.Connection IsNot Nothing Then

                        Dim ErrorText As String = String.Format(My.Resources.NestedTransactions, vbNewLine, CurrentTransactionCalledFrom, CalledFrom)
                        Common.MyMsgBoxForAPI(ErrorText, MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                        Try
                            My.Computer.FileSystem.WriteAllText(Path.GetTempPath() & "QDVNestingErrors.txt", vbNewLine & "Date: " & Now & vbNewLine & ErrorText & vbNewLine, True)
                        Catch
                            'Nothing to do
                        End Try
                        Environment.Exit(0)
                    Else
                        CurrentTransaction = EstimateConnection.BeginTransaction
                        CurrentTransactionCalledFrom = CalledFrom
                    End If

                Else
                    CurrentTransaction = EstimateConnection.BeginTransaction
                    CurrentTransactionCalledFrom = CalledFrom
                End If

                If AlsoOverheadWorkbook Then
                    ' This keeps a copy of the overhead workbook in memory in Excel8 format, taken
                    ' at the start of the transaction. CommitTransaction clears it.
                    StoredOverheadWorkbook = GetOverheadWorkbook().SaveToMemory(FileFormat.Excel8)
                End If
            Catch ex As Exception
                ' Failures are shown to the user and not rethrown, so the caller carries on even
                ' if no transaction was started.
                Common.MyMsgBoxForAPI(ex.Message, MsgBoxStyle.Exclamation, "", Nothing)
            End Try
            RollBackInfo = ""
        End If
    End Sub

    ''' <summary>
    ''' This reuses the caller's command by overwriting its CommandText, and returns the number of
    ''' rows the statement changed.
    ''' </summary>
    Friend Shared Function SQLiteExecNonQuery(SQLstring As String, ByRef Command As SQLite.SQLiteCommand) As Integer
        ' The native SQLite library opens an attached file itself: its path gets this system's separators.
        If SQLstring.StartsWith("ATTACH ") Then SQLstring = SQLstring.Replace("\"c, Path.DirectorySeparatorChar)
        Command.CommandText = SQLstring
        Return Command.ExecuteNonQuery
    End Function

    ''' <summary>
    ''' Table is an optional schema prefix. For example, "Old" turns "Minutes" into "Old.Minutes",
    ''' and an empty value targets the main database. Whereclause must include its own WHERE
    ''' keyword; an empty one deletes every row.
    ''' </summary>
    Friend Shared Sub DeleteFromMinutesTables(Table As String, Whereclause As String, cmd As SQLiteCommand)
        If Table <> "" Then Table += "."
        ' Each child table is cleared through a subquery on Minutes, so all of them must run
        ' before the Minutes rows themselves are deleted. Otherwise the subqueries would match
        ' nothing and the child rows would be left behind.
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataMinutesMT WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataMinutesWF WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataMinutesExtended WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataMinutesPL WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataMinutesPLDetail WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "VarsUsage WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataMinutesGantt WHERE IDInMinutes In (Select RowID FROM " & Table & "Minutes " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "Minutes " & Whereclause, cmd)
    End Sub

    ''' <summary>
    ''' This works the same way as DeleteFromMinutesTables: rows that point to BoQ rows through
    ''' IDInBoQ or IDInWBS are deleted first, then the BoQ rows.
    ''' </summary>
    Friend Shared Sub DeleteFromBoQTables(Table As String, Whereclause As String, cmd As SQLiteCommand)
        If Table <> "" Then Table += "."
        SQLiteExecNonQuery("DELETE FROM " & Table & "DataBoQFreeCols WHERE IDInBoQ In (Select RowID FROM " & Table & "BoQ " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "LocalVars WHERE IDInWBS In (Select RowID FROM " & Table & "BoQ " & Whereclause & ")", cmd)
        SQLiteExecNonQuery("DELETE FROM " & Table & "BoQ " & Whereclause, cmd)
    End Sub


    Friend Function GetNewCommand() As SQLiteCommand
        Dim Command As New SQLite.SQLiteCommand
        Command = EstimateConnection.CreateCommand()
        Return Command
    End Function

    ''' <summary>
    ''' This only applies in internal mode, and it expects CurrentTransaction to have been started
    ''' by CommitAndStartInternalTransaction.
    ''' </summary>
    Private Sub RollbackInternalTransaction()
        If Not TransactionsAreManagedOutside Then
            CurrentTransaction.Rollback()
        End If
    End Sub

    ''' <summary>
    ''' A non-empty RollBackInfo marks an open internal transaction. An empty argument only closes
    ''' it. For example, ("") commits and leaves no transaction open, while ("Edit") commits any
    ''' open one, begins a new one, and records "Edit".
    ''' </summary>
    Private Sub CommitAndStartInternalTransaction(ByVal RollBackInformation As String)
        If Not TransactionsAreManagedOutside Then
            If RollBackInfo <> "" Then
                Try
                    CurrentTransaction.Commit() 'Commits current open transaction
                Catch ex As Exception
                    Throw
                End Try

            End If
            If RollBackInformation = "" Then

                RollBackInfo = ""
                Exit Sub
            End If
            CurrentTransaction = EstimateConnection.BeginTransaction
            RollBackInfo = RollBackInformation
        End If
    End Sub

#End Region


    ''' <summary>
    ''' FillSchema reads only the column definitions, not the rows. For columns RowID, ID and Name
    ''' with ExceptRowID set, the loop builds ", ID, Name", and trimming the comma returns " ID,
    ''' Name" with a leading space.
    ''' </summary>
    Public Function GetAllColumnsFromTable(table As String, Optional ExceptRowID As Boolean = False) As String
        Dim tmpreturn As String = ""
        Dim cmd As New System.Data.SQLite.SQLiteCommand("Select * FROM " & table, EstimateConnection)
        Dim adapter As New System.Data.SQLite.SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        adapter.FillSchema(dt, SchemaType.Source)
        For Each c As DataColumn In dt.Columns
            If Not ExceptRowID OrElse c.ColumnName.ToUpper <> "ROWID" Then
                tmpreturn &= ", " & c.ColumnName
            End If
        Next
        tmpreturn = tmpreturn.TrimStart(","c)
        cmd.Dispose() : adapter.Dispose() : dt.Dispose()
        Return tmpreturn
    End Function

    ''' <summary>
    ''' The record is looked up by progress statement and ID, ignoring case. If it is not found, the
    ''' function returns "". An empty savinglocation falls back to the FileName stored with the
    ''' record. The return value is always that stored FileName, not the path actually written.
    ''' </summary>
    Private Function GetAFileFromEnvironTable(ByVal recordname As String, ByVal savinglocation As String, ByVal replace As Boolean, ByVal ProgressStatement As Integer) As String
        recordname = UCase(String2SQL(recordname, True))
        Dim adapter As New System.Data.SQLite.SQLiteDataAdapter("Select RowID, ID, FileName, BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " And UPPER(ID) = '" & UCase(recordname) & "'", EstimateConnection)
        Dim selectCmd As System.Data.SQLite.SQLiteCommand = adapter.SelectCommand
        Dim cmdbuild As New System.Data.SQLite.SQLiteCommandBuilder(adapter)
        Dim dt As New DataTable
        Try
        adapter.Fill(dt)
        If dt.Rows.Count = 0 Then
            cmdbuild.Dispose() : dt.Dispose() : adapter.Dispose()
            Return ""
        End If
        If savinglocation = "" Then
            If dt.Rows(0).Item("FileName") <> "" Then
                savinglocation = dt.Rows(0).Item("FileName")
            Else 'An error
                Throw New QDAPIException(30036)
            End If
        End If
        Dim savingfileexists As Boolean = False
        'Now e check if it already exists
        Try
            If IO.File.Exists(savinglocation) Then savingfileexists = True
        Catch ex As Exception
            'An error
            Throw New QDAPIException(30036, ex)
        End Try

        ' An existing target file is deleted only when replace is True; otherwise a QDAPIException
        ' is raised and nothing is written.
        If savingfileexists Then
            If replace Then
                Try
                    My.Computer.FileSystem.DeleteFile(savinglocation)
                Catch ex As Exception
                    'error deleting file (it exists)

                    Throw New QDAPIException(30038, ex)
                End Try
            Else 'error file exists and we are not allowed to overwrite it
                Throw New QDAPIException(30004)
            End If
        End If
        Dim tmpbytearray() As Byte
        tmpbytearray = CType(dt.Rows(0).Item("BinaryData"), Byte())
        If Not Directory.Exists(GetPath(savinglocation)) Then
            Directory.CreateDirectory(GetPath(savinglocation))
        End If
        Try
            MyAPI.MyBlobManager.ByteArrayToFile(tmpbytearray, savinglocation)
            ' For the overhead record, a missing or zero-length result only produces a message
            ' box. No exception is raised and the stored name is still returned.
            If recordname = UCase("#OVERHEAD#") Then
                If Not File.Exists(savinglocation) Then
                    Common.MyMsgBoxForAPI("The retrieved overhead workbook file from the estimate does not exist!", MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                Else
                    Dim fInfo As New IO.FileInfo(savinglocation)
                    If fInfo.Length = 0 Then
                        Common.MyMsgBoxForAPI("The retrieved overhead workbook file from the estimate has a size of zero!", MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                    End If
                End If
            End If
        Catch ex As Exception
            'An exception occured retrieving the file...
            cmdbuild.Dispose() : dt.Dispose() : adapter.Dispose()
            Throw New QDAPIException(30159, ex)
        End Try
        Return dt.Rows(0).Item("FileName")
        Finally
            ' The Finally block runs on every path, including the early return and the error paths
            ' that already disposed these objects.
            cmdbuild.Dispose() : selectCmd.Dispose() : adapter.Dispose() : dt.Dispose()
        End Try
    End Function

    'This functions just deletes the given record from the table if it exists
    Private Sub RemoveARecordFromEnvironTableIfExist(ByVal recordname As String, ByVal ProgressStatement As Integer)
        recordname = UCase(String2SQL(recordname, True))
        ' Unless transactions are manual, any open internal transaction is committed first, so the
        ' delete runs outside it.
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("")
        End If
        If GetCount("FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID) = '" & UCase(recordname) & "'") <= 0 Then Exit Sub
        Dim cmd As SQLiteCommand = GetNewCommand()
        SQLiteExecNonQuery("DELETE FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase(recordname) & "'", cmd)
        cmd.Dispose()
        mustrecord = True 'Sets the variable so that the estimate is saved...
    End Sub

    ''' <summary>
    ''' A ProgressStatement of -1 means the estimate's current progress statement. The record works
    ''' as an upsert: if no row matches, an empty one is added and the command builder turns it into
    ''' an INSERT; otherwise the fetched row is updated.
    ''' </summary>
    Private Sub SaveAFileToEnvironTable(ByVal RecordName As String, ByVal SourceLocation As String, Optional DisplayName As String = "", Optional ByVal ProgressStatement As Integer = -1)
        If ProgressStatement = -1 Then ProgressStatement = Me.ProgressStatement
        RecordName = UCase(String2SQL(RecordName, True))
        ' An empty path, a missing file and any error while checking all raise the same
        ' QDAPIException code.
        If SourceLocation = "" Then
            Throw New QDAPIException(30036)
        End If
        'First we check if the file  exists
        Try
            If Not File.Exists(SourceLocation) Then
                Throw New QDAPIException(30036)
            End If
        Catch ex As Exception
            Throw New QDAPIException(30036)
        End Try

        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("")
        End If
        ' RowID is selected so that the command builder has a key and can generate the UPDATE for
        ' an existing row.
        Dim adapter As New SQLiteDataAdapter("SELECT RowID, ProgressStatementItBelongs, ID, FileName, BinaryData FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID) = '" & UCase(RecordName) & "'", EstimateConnection)
        Dim cmdBuilder As New SQLiteCommandBuilder(adapter)
        Dim ds As New DataSet
        adapter.Fill(ds, "Environ")
        If ds.Tables("Environ").Rows.Count = 0 Then 'If there is nothing then we create the record...
            ds.Tables("Environ").Rows.Add()
        End If
        Dim filebytearray() As Byte

        Try
            filebytearray = MyAPI.MyBlobManager.FileToByteArray(SourceLocation)
            If RecordName = UCase("#OVERHEAD#") Then
                If Not File.Exists(SourceLocation) Then
                    Common.MyMsgBoxForAPI(My.Resources.OverheadFileDoesNotExist, MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                Else
                    Dim fInfo As New IO.FileInfo(SourceLocation)
                    If fInfo.Length = 0 Then
                        Common.MyMsgBoxForAPI(My.Resources.OverheadFileHasSize0, MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                    Else
                        ' For the overhead record, a file under 200 bytes only produces a warning.
                        ' It is still stored.
                        If filebytearray.Length < 200 Then
                            Common.MyMsgBoxForAPI(String.Format(My.Resources.SizeOfOverheadTooSmall, filebytearray.Length), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ds.Dispose() : adapter.Dispose()
            Throw New QDAPIException(30160, ex)
        End Try
        ds.Tables("Environ").Rows(0).Item("ProgressStatementItBelongs") = ProgressStatement
        ds.Tables("Environ").Rows(0).Item("BinaryData") = filebytearray
        ds.Tables("Environ").Rows(0).Item("ID") = RecordName
        ' The stored FileName is the display name when one is given, otherwise the source path.
        ' GetAFileFromEnvironTable later uses this value as its default target.
        If DisplayName <> "" Then
            ds.Tables("Environ").Rows(0).Item("FileName") = DisplayName
        Else
            ds.Tables("Environ").Rows(0).Item("FileName") = SourceLocation
        End If

        adapter.Update(ds, "Environ")
        mustrecord = True
        ds.Dispose() : adapter.Dispose()
    End Sub


    ''' <summary>
    ''' This is an exact, case-sensitive match against each entry in CaseTrimNeeded.
    ''' </summary>
    Private Function NeedsCaseTrim(ByVal fieldname As String) As Boolean
        For Each item As String In CaseTrimNeeded
            If fieldname = item Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetGLVContext() As Dictionary(Of String, Object)
        ' The context is built lazily: it is rebuilt when it is Nothing or empty, otherwise the
        ' cached dictionary is returned.
        If IsNothing(EstimateGVContext) OrElse EstimateGVContext.Count = 0 Then UpdateEstimateGVContext()

        Return EstimateGVContext
    End Function


    ''' <summary>
    ''' This returns the size reduction as a percentage of the file size before compaction. For
    ''' example, 1000 bytes before and 750 after gives ((1000 - 750) / 1000) * 100 = 25.
    ''' </summary>
    Public Function CompactEstimate() As Double
        ' Saving first makes sure RealName on disk reflects current data before its size is
        ' measured.
        SaveEstimate("", True, True)
        Dim sngRet As Double = 0
        Dim infoBeforeCompact As New FileInfo(RealName)
        Dim bytesBeforeCompact As Long = infoBeforeCompact.Length
        Dim Command As New SQLiteCommand("VACUUM") With {.Connection = EstimateConnection} : Command.ExecuteNonQuery()
        Command.CommandText = "ANALYZE" : Command.ExecuteNonQuery() : Command.Dispose()
        SaveEstimate("", True, True) 'Make the other connections hosting this file reload it
        Dim infoAfterCompact As New FileInfo(RealName)
        Dim bytesAfterCompact As Long = infoAfterCompact.Length
        sngRet = ((bytesBeforeCompact - bytesAfterCompact) / bytesBeforeCompact) * 100
        Return sngRet
    End Function

    Public Function CheckDatabaseIntegrity() As Boolean
        Using cmd As New SQLiteCommand("PRAGMA integrity_check", EstimateConnection)
            Using adapter As New SQLiteDataAdapter(cmd)
                Dim dt As New DataTable : adapter.Fill(dt)
                If dt.Rows.Count > 1 Then Return False
                If dt.Rows(0)(0).ToString.ToLower <> "ok" Then Return False
            End Using
            cmd.ExecuteNonQuery()
        End Using
        Return True
    End Function
    Public Sub RepairDatabaseIndices()
        Using cmd As New SQLiteCommand("REINDEX", EstimateConnection)
            cmd.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Each flag selects which workbook is saved. Workbooks go through temporary files next to
    ''' FullPathInCache: "x.qdx" becomes "x.xlsx" for the WBS and "xo.xls" for the overhead.
    ''' </summary>
    Public Sub StoreBlobs(Optional Overhead As Boolean = True, Optional WBS As Boolean = True, Optional CustomerBoq As Boolean = True)
        If DoNotStoreBlobs Then Exit Sub
        Dim tmpString As String = FullPathInCache
        Dim xlsxFile As String = tmpString.Replace(".qdx", ".xlsx")
        Dim xlsfile As String = tmpString.Replace(".qdx", "o.xls")
        If WBSWorkbook IsNot Nothing Then
            If WBS Then
                ' Any shape named EmbeddedCover on the first sheet is removed before saving.
                For Each shape As SpreadsheetGear.Shapes.IShape In WBSWorkbook.Worksheets(1).Shapes
                    If shape.Name = "EmbeddedCover" Then shape.Delete() 'Cover image cannot be saved, therefore, to be saved, need to delete embedded cover
                Next
                Dim cl As IValues = CType(WBSWorkbook.Worksheets(1), IValues)
                Dim consistent As Boolean = True
                ' The header check applies only if column index 25 holds something in row 0. Rows
                ' 0 to 11, except row 1, must then hold the numbers 1 to 12 by position, for
                ' example row 0 holds 1 and row 11 holds 12. Otherwise the WBS is not saved and a
                ' message is shown.
                If cl(0, 25) IsNot Nothing Then
                    For tmpindex As Integer = 0 To 11 'Header must have 12 rows
                        If tmpindex <> 1 Then 'Row 1 contains Customer boq names
                            If cl(tmpindex, 25) Is Nothing OrElse cl(tmpindex, 25).Number <> tmpindex + 1 Then
                                consistent = False
                                Exit For
                            End If
                        End If
                    Next
                End If
                If consistent Then
                    WBSWorkbook.SaveAs(xlsxFile, FileFormat.OpenXMLWorkbook)
                    ' After SaveAs the workbook's FullName is set back to "WBS", so it no longer
                    ' refers to the temporary path.
                    WBSWorkbook.FullName = "WBS"
                    SaveWbsWorkbook(xlsxFile) 'Not very nice, but avoids index defragmentation 
                Else
                    Common.MyMsgBoxForAPI(String.Format(My.Resources.HeaderNotConsistent, vbNewLine), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                End If
            End If
            
        End If

        If CustomerBoq Then
           SaveCustomerBoQs(Nothing, -1)
        End If
        
        If OverheadWorkbook IsNot Nothing Then
            If Overhead Then
                OverheadWorkbook.SaveAs(xlsfile, FileFormat.Excel8)
                ' As with the WBS, the name is reset after saving to the temporary .xls file.
                OverheadWorkbook.FullName = "Overhead"
                SaveOverheadDatasheet(xlsfile)
            End If
        End If
        ' Both temporary files are removed whether or not they were written, and any deletion
        ' error is ignored.
        Try : IO.File.Delete(xlsxFile) : Catch ex As Exception : End Try 'Just be sure that no file remained
        Try : IO.File.Delete(xlsfile) : Catch ex As Exception : End Try 'Just be sure that no file remained
    End Sub

    Public Sub AnalyzeEstimate()
        Try
            Dim Command As New SQLiteCommand("ANALYZE", EstimateConnection)
            ' ANALYZE refreshes SQLite's query-planner statistics. Any error is swallowed here.
            Command.ExecuteNonQuery() : Command.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Public Function getQuantityRep() As String
        Return QuantityRep
    End Function

End Class
End Namespace

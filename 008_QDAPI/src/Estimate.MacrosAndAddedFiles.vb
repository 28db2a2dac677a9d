' Copies BoQ rows, with their free-column and local-variable rows, between the main database and
' an attached schema, and stores, reads, lists, renames and removes files kept as records of the
' Environ table. Macros and added files are records under ProgressStatementItBelongs 0 whose ID
' carries the prefix "#MACRO#_" or "#FILETO#_". Owner files live under the current
' ProgressStatement and may not start with "#". Most methods that change Environ set mustrecord.
' AdaptPathWithUserNameInternal extracts added files to a temp folder and caches their paths in
' FilesBeingReferencedByINTERNALKeyword, and RaiseDbaseChangedEvent is the single point through
' which EstimateChanged is raised.
Imports System.Data.SQLite
Imports Qdv.CommonApi.QDAPI
Imports LorsaTro.Common
Imports Qdv.UserApi
Imports SpreadsheetGear
Imports System.IO
Imports Qdv.CommonApi
Imports System.Data.Common
Imports Qdv.ExcelPackage
Imports Qdv.VariableSets
Imports LorsaTro.Data
Imports System.Transactions
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports DocumentFormat.OpenXml
Imports Qdv.Shared
Imports SpreadsheetGear.Windows.Forms

Namespace QDAPI

    Partial Public Class Estimate
        Implements IDisposable

        ''' <summary>
        ''' Copies the BoQ rows selected by Whereclause from FromTable's schema to ToTable's schema,
        ''' where an empty name means the main database. Child rows are staged in temp tables and
        ''' then joined to the newly inserted BoQ rows, so they point at the new RowIDs. With Full
        ''' the rows are copied as they are. Otherwise each row gets a fresh GUID and BOQIsShared 0,
        ''' and the free columns _MergingDate and _SourceFile are left out.
        ''' </summary>
        Private Sub InsertIntoBoQTables(FromTable As String, ToTable As String, Whereclause As String, cmd _
                    As SQLiteCommand, Full As Boolean)
            Dim mustAdapt As Boolean = False
            Dim oldguids As New List(Of String)
            ' Only a paste from SourceBuffer into the main schema, with workbook writing enabled,
            ' records the old GUIDs in screen order. They are paired later with the GUIDs of the
            ' inserted copies.
            If mustHandleWorkbookWrittingToWBSVariables AndAlso FromTable = "SourceBuffer" And ToTable = "" Then
                Dim reader = GetReader("SELECT BOQGuid FROM " & FromTable & ".BoQ " & Whereclause & " ORDER BY BOQPosOnScreen")
                If Not IsNothing(reader) Then
                    Do While reader.read
                        Dim prev = reader.GetString(reader.GetOrdinal("BOQGuid"))
                        oldguids.Add(prev)
                        mustAdapt = True
                    Loop
                    reader.close
                End If
            End If
            ' Turns schema names into qualifiers. For example, "SourceBuffer" becomes
            ' "SourceBuffer." so "SourceBuffer.BoQ" is addressed, while an empty name leaves
            ' tables unqualified.
            If FromTable <> "" Then
                FromTable &= "."
            End If
            If ToTable <> "" Then
                ToTable &= "."
            End If
            Try
                ' Removes temp tables that a previous failed call may have left behind, so the
                ' CREATE statements below do not fail.
                SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQFC", cmd)
                SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQLV", cmd)
                ' The staged child rows carry their parent's ProgressStatementItBelongs and
                ' BOQHexIndex. After the copy that pair is the only link to the new parent,
                ' because the inserted BoQ rows receive new RowIDs.
                SQLiteExecNonQuery("CREATE TEMP TABLE TempBoQFC as select ProgressStatementItBelongs, BOQHexIndex, a.* FROM " & FromTable & "DataBoQFreeCols a INNER JOIN " & FromTable & "BOQ m ON a.IDInBoQ = m.RowID " & Whereclause, cmd)
                SQLiteExecNonQuery("CREATE TEMP TABLE TempBoQLV as select ProgressStatementItBelongs, BOQHexIndex, a.* FROM " & FromTable & "LocalVars a INNER JOIN " & FromTable & "BOQ m ON a.IDInWBS = m.RowID " & Whereclause, cmd)
                ' The column lists are read once and kept in fields for later calls.
                If ALLBoQFields = "" Then
                    ALLBoQFields = GetAllColumnsFromTable("BoQ", True)
                End If
                If ALLDataBoQFreeColsFields = "" Then
                    ALLDataBoQFreeColsFields = GetAllColumnsFromTable("DataBoQFreeCols", True)
                End If
                If AllDataLocalVarsColFields = "" Then
                    AllDataLocalVarsColFields = GetAllColumnsFromTable("LocalVars", True)
                End If
                Dim MyAllBoQFields = ALLBoQFields
                ' The replacements touch only the SELECT list, while the INSERT column list keeps
                ' the real names. BOQIsShared is therefore written as 0, and BOQGuid receives 32
                ' random hex characters.
                If Not Full Then
                    MyAllBoQFields = MyAllBoQFields.Replace("BOQIsShared", "0")
                    MyAllBoQFields = MyAllBoQFields.Replace("BOQGuid", "HEX(RANDOMBLOB(16))")
                End If
                ' With FromTable "SourceBuffer." and ToTable "" this becomes INSERT INTO BoQ
                ' (columns) SELECT ... FROM SourceBuffer.BoQ followed by Whereclause.
                SQLiteExecNonQuery("INSERT INTO " & ToTable & "BoQ " & "(" & ALLBoQFields & ") SELECT " & MyAllBoQFields & " FROM " & FromTable & "BoQ " & Whereclause, cmd)
                Dim MyAllDataBoQFreeColsFields As String
                If Full Then
                    MyAllDataBoQFreeColsFields = ALLDataBoQFreeColsFields
                    ' Replacing IDInBoQ with m.RowID makes each free-column row take the RowID of
                    ' the destination BoQ row that matches on ProgressStatementItBelongs and
                    ' BOQHexIndex.
                    MyAllDataBoQFreeColsFields = MyAllDataBoQFreeColsFields.Replace("IDInBoQ", "m.RowID")
                    SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataBoQFreeCols " & "(" & ALLDataBoQFreeColsFields & ") SELECT " & MyAllDataBoQFreeColsFields & " FROM TempBoQFC a INNER JOIN " & ToTable & "BoQ m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.BOQHexIndex = m.BOQHexIndex", cmd)
                Else
                    ' Same remapping as the Full branch, but the join skips the _MergingDate and
                    ' _SourceFile columns, so a partial copy does not carry them over.
                    MyAllDataBoQFreeColsFields = ALLDataBoQFreeColsFields
                    MyAllDataBoQFreeColsFields = MyAllDataBoQFreeColsFields.Replace("IDInBoQ", "m.RowID")
                    SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataBoQFreeCols " & "(" & ALLDataBoQFreeColsFields & ") SELECT " & MyAllDataBoQFreeColsFields & " FROM TempBoQFC a INNER JOIN " & ToTable & "BoQ m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.BOQHexIndex = m.BOQHexIndex AND a.ColumnID NOT IN('_MergingDate','_SourceFile')", cmd)
                End If

                Dim MyAllDataLocalVarsColFields = AllDataLocalVarsColFields
                ' Local variables are linked through IDInWBS, which is remapped to the new parent
                ' RowID in the same way.
                MyAllDataLocalVarsColFields = MyAllDataLocalVarsColFields.Replace("IDInWBS", "m.RowID")
                SQLiteExecNonQuery("INSERT INTO " & ToTable & "LocalVars " & "(" & AllDataLocalVarsColFields & ") SELECT " & MyAllDataLocalVarsColFields & " FROM TempBoQLV a INNER JOIN " & ToTable & "BoQ m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.BOQHexIndex = m.BOQHexIndex", cmd)
                resetBufferForWBSVariables()
                ' The quantity rules run only when rows came from another schema. They set the
                ' quantity to 1 on rows with ProgressStatementItBelongs 255: BoQIsAMinute 0 for
                ' the branch flag and 1 for the task flag. The user is warned with the number of
                ' rows actually changed, and nothing is shown when that number is zero.
                If FromTable <> "" Then
                    If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForBranches) Then
                        Dim ActuallyUpdatedRows As Integer = SQLiteExecNonQuery("UPDATE BoQ SET BoQQuantity = 1 Where ProgressStatementItBelongs = 255 AND BoQIsAMinute = 0 AND BoQQuantity <> 1", cmd)
                        If ActuallyUpdatedRows > 0 Then
                            MyMsgBoxForAPI(String.Format(My.Resources.QuantitiesOfBranchesSetTo1, ActuallyUpdatedRows), MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                        End If
                    End If
                    If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForTasks) Then
                        Dim ActuallyUpdatedRows As Integer = SQLiteExecNonQuery("UPDATE BoQ SET BoQQuantity = 1 Where ProgressStatementItBelongs = 255 AND BoQIsAMinute = 1 AND BoQQuantity <> 1", cmd)
                        If ActuallyUpdatedRows > 0 Then
                            MyMsgBoxForAPI(String.Format(My.Resources.QuantitiesOfTasksSetTo1, ActuallyUpdatedRows), MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                        End If
                    End If
                End If
                If mustHandleWorkbookWrittingToWBSVariables Then 'keep this before mustAdapt check
                    If mustAdapt Then
                        ' ToTable is empty whenever mustAdapt is set, so this reads the main BoQ
                        ' with the same filter and order as the first read. Old and new GUIDs are
                        ' paired by position. This depends on both reads returning rows in the
                        ' same order and on newguids holding at least as many entries as oldguids.
                        Dim reader2 = GetReader("SELECT BOQGuid FROM " & ToTable & "BoQ " & Whereclause & " ORDER BY BOQPosOnScreen")
                        Dim newguids As New List(Of String)
                        If Not IsNothing(reader2) Then
                            Do While reader2.read
                                Dim newone = reader2.GetString(reader2.GetOrdinal("BOQGuid"))
                                newguids.Add(newone)
                            Loop
                            reader2.close
                        End If
                        Dim dic As New Dictionary(Of String, String)
                        For ii = 0 To oldguids.Count - 1
                            Dim t1 As String = oldguids(ii)
                            Dim t2 As String = newguids(ii)
                            dic.Add(t1, t2)
                        Next
                        If dic.Count > 0 Then
                            AdaptAllWorkbooksForPasteOperation(Whereclause, dic)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure, including a pairing or dictionary error above, is rethrown as code
                ' 30079. The Finally block still drops both temp tables.
                Throw New QDAPIException(30079, ex)
            Finally
                SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQFC", cmd)
                SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQLV", cmd)
            End Try
        End Sub
        ''' <summary>
        ''' Reads an owner file stored under the current ProgressStatement, unlike macros and added
        ''' files, which are read from 0.
        ''' </summary>
        Public Sub GetOwnerFile(ByVal recordname As String, ByVal savinglocation As String, ByVal replace As Boolean)
            GetAFileFromEnvironTable(recordname, savinglocation, replace, ProgressStatement)
        End Sub

        Public Sub RemoveOwnerFile(ByVal recordname As String)
            ' The name is escaped and uppercased before use. A leading "#" is rejected with 30058
            ' because that prefix marks macro and added-file records.
            recordname = UCase(String2SQL(recordname, True))
            If Left(CaseTrim(recordname) & " ", 1) = "#" Then
                Throw New QDAPIException(30058, recordname)
            End If
            ' When the caller does not manage transactions, the pending work is committed and an
            ' internal transaction is opened before the delete.
            If Not TransactionsAreManual Then
                CommitAndStartInternalTransaction("")
            End If
            ' The lookup ignores case through UPPER. A missing record raises 30039 instead of
            ' passing silently.
            If GetCount("FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID) = '" & UCase(recordname) & "'") <= 0 Then Throw New QDAPIException(30039, "")
            Dim cmd = GetNewCommand()
            SQLiteExecNonQuery("DELETE FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase(recordname) & "'", cmd)
            cmd.Dispose()
            mustrecord = True
        End Sub
        Public Sub SaveOwnerFile(ByVal recordname As String, ByVal sourcelocation As String)
            ' Applies the same "#" rule as RemoveOwnerFile. It passes -1 as the last argument,
            ' where the macro and added-file methods pass 0.
            If Left(CaseTrim(recordname) & " ", 1) = "#" Then
                Throw New QDAPIException(30058, recordname)
            End If
            SaveAFileToEnvironTable(recordname, sourcelocation, "", -1)
        End Sub

        Public Sub GetMacroFromEstimate(ByVal MacroID As String, ByVal savinglocation As String,
                                        Optional ByVal replace As Boolean = True)
            ' Macro IDs are stored with the "#MACRO#_" prefix under ProgressStatementItBelongs 0.
            GetAFileFromEnvironTable("#MACRO#_" & MacroID, savinglocation, replace, 0)
        End Sub

        Public Sub SaveMacroToEstimate(ByVal MacroID As String, ByVal sourcelocation As String,
                                       Optional ByVal DisplayName As String = "")
            SaveAFileToEnvironTable("#MACRO#_" & MacroID, sourcelocation, DisplayName, 0)
            mustrecord = True
        End Sub

        Public Sub RemoveMacroFromEstimate(ByVal MacroID As String)
            RemoveARecordFromEnvironTableIfExist("#MACRO#_" & MacroID, 0)
            mustrecord = True
        End Sub
        ''' <summary>
        ''' The ID is escaped and uppercased, and it matches regardless of the stored ID's case.
        ''' </summary>
        Public Function CheckIfMacroExists(ByVal MacroID As String) As Boolean
            Dim Myid As String
            Myid = "#MACRO#_" & UCase(String2SQL(MacroID, True))
            If GetCount("FROM Environ WHERE ProgressStatementItBelongs = 0 AND UPPER(ID) = '" & UCase(Myid) & "'") <= 0 Then
                Return False
            Else
                Return True
            End If
        End Function
        ''' <summary>
        ''' Changes only the FileName column, which is the display name. The ID stays the same. If
        ''' no record matches, nothing happens and no exception is raised.
        ''' </summary>
        Public Sub RenameMacroInEstimate(ByVal MacroID As String, NewMacroName As String)
            Dim Myid As String
            Myid = "#MACRO#_" & UCase(String2SQL(MacroID, True))
            If Not TransactionsAreManual Then CommitAndStartInternalTransaction("")
            If GetCount("FROM Environ WHERE ProgressStatementItBelongs = 0 AND UPPER(ID) = '" & UCase(Myid) & "'") > 0 Then
                Dim command As New SQLiteCommand("Update Environ Set FileName = @MyFileName WHERE ProgressStatementItBelongs = 0 AND ID = '" & Myid & "'", EstimateConnection)
                ' The new name is bound as a parameter, so it needs no String2SQL escaping, unlike
                ' the ID.
                AddParameter2Cmd(command, "@MyFileName", DbType.String, 8, NewMacroName)
                command.ExecuteNonQuery()
                command.Dispose()
                mustrecord = True
            End If
        End Sub
        ''' <summary>
        ''' Returns macro IDs without their prefix, mapped to their FileName values in RowID order.
        ''' Dictionary.Add throws if two records reduce to the same key.
        ''' </summary>
        Public Function GetAllMacrosFromEstimate() As Dictionary(Of String, String)
            Dim sqlCommand As New SQLiteCommand("Select ID, FileName from Environ Where ProgressStatementItBelongs = 0 AND ID Like '#MACRO#_%' ORDER BY RowID", EstimateConnection)
            Dim TheAdapter As SQLiteDataAdapter = New SQLiteDataAdapter(sqlCommand)
            Dim TheDatatable As New DataTable
            TheAdapter.Fill(TheDatatable)
            Dim DictionaryMacros As New Dictionary(Of String, String)
            For Each dr As DataRow In TheDatatable.Rows
                DictionaryMacros.Add(dr("ID").replace("#MACRO#_", ""), dr("FileName"))
            Next
            Return DictionaryMacros
        End Function

        Public Sub GetFileAddedFromEstimate(ByVal FileID As String, ByVal savinglocation As String,
                                            Optional ByVal replace As Boolean = True)
            GetAFileFromEnvironTable("#FILETO#_" & FileID, savinglocation, replace, 0)
        End Sub

        ''' <summary>
        ''' Paths without "&lt;INTERNAL&gt;" go straight to
        ''' CommonUtility.AdaptPathWithUserNameAndOtherStuff. Otherwise the lowercased remainder
        ''' after the keyword is the cache key. PassedPath, without its first MaxViews characters,
        ''' is compared with the first "|"-separated part of each added file's FileName. A match
        ''' returns a temp copy of that file: a cached copy whose checksum equals the stored one is
        ''' reused, and otherwise the file is extracted again under a new random name.
        ''' </summary>
        Public Function AdaptPathWithUserNameInternal(ByVal PassedPath As String) As String
            Dim TempPath As String = PassedPath
            Dim StrippedPath As String

            If PassedPath.Contains("<INTERNAL>") Then
                Dim FileNameInKeyword = PassedPath.ToLower.Replace("<INTERNAL>".ToLower, "").Trim
                Dim Temp As String = ""

                If FilesBeingReferencedByINTERNALKeyword.ContainsKey(FileNameInKeyword) Then
                    Temp = FilesBeingReferencedByINTERNALKeyword(FileNameInKeyword)
                Else
                    ' A cached value is a full path, and Path.Combine returns a rooted second
                    ' argument unchanged. The file check below therefore tests the cached file
                    ' itself.
                    Temp = Path.GetRandomFileName & Path.GetExtension(FileNameInKeyword)
                End If
                Dim Temp2 As String = Path.GetRandomFileName & Path.GetExtension(FileNameInKeyword)
                StrippedPath = PassedPath.Substring(MaxViews)
                Dim RecordsRetrieved As Dictionary(Of String, String) = GetAllFilesAddedFromEstimate()
                Dim TempFolder As String = CommonUtility.AlternateTempPathWithSubDir("QDVTempFilesMain")
                If RecordsRetrieved.Count > 0 Then

                    For Each item In RecordsRetrieved
                        If item.Key.StartsWith("FILES") Then
                            ' For a FileName value of "Sub\a.xlsx | sum", the first part
                            ' "Sub\a.xlsx" is compared with StrippedPath, and "sum" is the
                            ' checksum expected for the extracted copy.
                            Dim bufferSplit = SQLiteConvert.Split(item.Value.Trim, "|")
                            Dim StrippedPathInDataBase As String = bufferSplit(0).Trim
                            Dim IDInDataBase As String = item.Key
                            If StrippedPathInDataBase = StrippedPath Then
                                Dim SheckSumInDataBase As String = bufferSplit(1).Trim
                                TempPath = Path.Combine(TempFolder, Temp)
                                If File.Exists(TempPath) Then
                                    If GetChecksum(TempPath) = SheckSumInDataBase Then
                                        Return CommonUtility.AdaptPathWithUserNameAndOtherStuff(TempPath)
                                    End If
                                End If
                                ' The stale cache entry is removed before the new path is added,
                                ' because Dictionary.Add would throw on an existing key.
                                If FilesBeingReferencedByINTERNALKeyword.ContainsKey(FileNameInKeyword) Then
                                    FilesBeingReferencedByINTERNALKeyword.Remove(FileNameInKeyword)
                                End If
                                Dim MyName = Path.Combine(TempFolder, Temp2)
                                GetFileAddedFromEstimate(IDInDataBase, MyName, True)
                                FilesBeingReferencedByINTERNALKeyword.Add(FileNameInKeyword.ToLower, MyName)
                                Return CommonUtility.AdaptPathWithUserNameAndOtherStuff(MyName)
                            End If
                        End If
                    Next
                    ' No added file matched, so the caller receives a path in the temp folder with
                    ' the right extension, although no file exists there.
                    Dim Temp4 As String = Path.GetRandomFileName & Path.GetExtension(FileNameInKeyword)
                    Return CommonUtility.AdaptPathWithUserNameAndOtherStuff(Path.Combine(TempFolder, Temp4))
                Else
                    Dim Temp3 As String = Path.GetRandomFileName & Path.GetExtension(FileNameInKeyword)
                    Return CommonUtility.AdaptPathWithUserNameAndOtherStuff(Path.Combine(TempFolder, Temp3))
                End If
            Else
                Return CommonUtility.AdaptPathWithUserNameAndOtherStuff(TempPath)
            End If
        End Function
        Public Sub SaveFileAddedToEstimate(ByVal FileID As String, ByVal sourcelocation As String,
                                           Optional ByVal DisplayName As String = "")
            ' Added files are stored with the "#FILETO#_" prefix under ProgressStatementItBelongs
            ' 0, alongside macros.
            SaveAFileToEnvironTable("#FILETO#_" & FileID, sourcelocation, DisplayName, 0)
            mustrecord = True
        End Sub

        Public Sub RemoveFileAddedFromEstimate(ByVal FileID As String)
            RemoveARecordFromEnvironTableIfExist("#FILETO#_" & FileID, 0)
            mustrecord = True
        End Sub

        ''' <summary>
        ''' Returns added-file IDs without their prefix, mapped to FileName in RowID order.
        ''' AdaptPathWithUserNameInternal reads the FileName value as a path and checksum separated
        ''' by "|".
        ''' </summary>
        Public Function GetAllFilesAddedFromEstimate() As Dictionary(Of String, String)
            Dim sqlCommand As New SQLiteCommand("Select ID, FileName from Environ Where ProgressStatementItBelongs = 0 AND ID Like '#FILETO#_%' ORDER BY RowID", EstimateConnection)
            Dim TheAdapter As SQLiteDataAdapter = New SQLiteDataAdapter(sqlCommand)
            Dim TheDatatable As New DataTable
            TheAdapter.Fill(TheDatatable)
            Dim DictionaryFiles As New Dictionary(Of String, String)
            For Each dr As DataRow In TheDatatable.Rows
                DictionaryFiles.Add(dr("ID").replace("#FILETO#_", ""), dr("FileName"))
            Next
            Return DictionaryFiles
        End Function

        ''' <summary>
        ''' Packs the change kind, task index and line number into event arguments and delegates to
        ''' the overload below.
        ''' </summary>
        Public Sub RaiseDbaseChangedEvent(change As WhatIsChanged, Optional taskindex As String = "", Optional linenr As Integer = 0)
            Dim e As New EstimateChangedEventArgs(change, taskindex, linenr)
            RaiseDbaseChangedEvent(e)
        End Sub

        ''' <summary>
        ''' A non-empty TaskHexID marks DbaseRefsAreInvalid before listeners are notified. A Nothing
        ''' argument skips that check, but the event is still raised with Nothing.
        ''' </summary>
        Public Sub RaiseDbaseChangedEvent(e As EstimateChangedEventArgs)
            If e IsNot Nothing Then
                If e.TaskHexID <> "" Then
                    DbaseRefsAreInvalid = True
                End If
            End If
            RaiseEvent EstimateChanged(Me, e)
        End Sub

    End Class

End Namespace

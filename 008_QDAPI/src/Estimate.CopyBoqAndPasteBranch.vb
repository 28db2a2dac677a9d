' Moves a branch of the bill of quantities, meaning its BoQ rows and the Minutes rows keyed by the
' same 24-character index, between the estimate and staging areas. The staging areas are the
' attached SourceBuffer or UndoRedoBuffer schemas, or Temp tables filled from ChildEstimate.
' Copied rows are marked with ProgressStatementItBelongs = 255. Their index prefix is rewritten to
' 'X' plus a two-digit buffer number. Their screen positions are pushed above 100000, so they
' cannot mix with live rows until a paste moves them back and renames them under a new parent.
Imports QDAPI
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports QDAPI.EstimateIntegrats
Imports System.Xml.Serialization
Imports System.Text
Imports System.Security.Cryptography
Imports QDAPI.mscorlib
Imports GemBox.Document
Imports GemBox.Document.Tables
Imports QdvDb.Models
Imports System.Runtime.Serialization.Formatters.Binary
Imports QDAPI.UserApi
Imports Qdv.Comparer
Imports System.Transactions
Imports QDAPI.Common
Imports Stimulsoft.Report
Imports GemBox.Spreadsheet
Imports System.Dynamic
Imports LorsaTro.Common.CommonTreeFunctions
Imports System.Data.SqlClient
Imports System.Xml.Serialization.XmlSerializer
Imports System.IO.MemoryStream
Imports System.Windows.Forms
Imports EidClass
Imports QdvDb
Imports Newtonsoft.Json
Imports Qdv


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Properties"

    'TheCurrentProgressStatement est un champ temporaire utilisé lors des update

    ''' <summary>
    ''' stopwatch pour mesurer la durée de certains process
    ''' </summary>
    ''' <remarks></remarks>

#End Region

    ''' <summary>
    ''' Copies the branch rooted at taskindex into buffer slot bufferid (0 to 99) of the chosen
    ''' buffer schema. Older content of that slot is replaced, and rows of other X slots are kept.
    ''' Optionally it also copies the database rows referenced by the branch's lines. Any SQL
    ''' failure is rethrown as QDAPIException 30079.
    ''' </summary>
    Public Shared Sub CopyToBufferFromBoq(taskindex As String, bufferid As Integer, UseUndoRedoBuffer As Boolean, ByRef TheEstimate As Estimate, Optional alsoCopyDbOfEstimateIfNeeded As Boolean = False)
        Dim BufferName As String = "SourceBuffer"
        If UseUndoRedoBuffer Then
            BufferName = "UndoRedoBuffer"
        End If
        Dim PosOnScreen As Integer = 0
        If bufferid < 0 Or bufferid > 99 Then
            Throw New QDAPIException(30091, "")
        End If
        ' Key for the database rows of this slot: bufferid 3 gives 99996, stored as TaskIndex
        ' 'X99996'.
        Dim BufferTaskId As Integer = 99999 - bufferid
        ' Doubles single quotes because taskindex is spliced into SQL literals below.
        taskindex = Replace(taskindex, "'", "''")
        ' The root row must exist in the current progress statement; otherwise error 30089 is
        ' raised before the buffer is touched.
        Dim Reader As SQLiteDataReader = TheEstimate.GetReader("SELECT BOQHexIndex, BOQPosOnScreen FROM BoQ WHERE ProgressStatementItBelongs = " & CStr(TheEstimate.ProgressStatement) & " AND BOQHexIndex = '" & taskindex & "'")
        If Not Reader.HasRows Then
            Reader.Close()
            Throw New QDAPIException(30089, "")
        End If
        Reader.Read()
        PosOnScreen = Reader.GetInt32(Reader.GetOrdinal("BOQPosOnScreen"))
        Reader.Close()
        ' Zeros pads rebased keys back to 24 characters. A significant part of 9 characters is
        ' replaced by the 3-character 'Xnn', so 6 zeros are appended.
        Dim LenSignificant As Integer = Len(CommonFunctions.GetSignificantPart(taskindex))
        Dim Zeros As String = "000000000000000000000000"
        Zeros = Left(Zeros, LenSignificant - 3)
        Dim Cmd As SQLiteCommand = TheEstimate.GetNewCommand()
        Try
            ' Clears everything in the buffer that is not staged. Staged 'X' rows of other slots
            ' and 'BUFFERID-' rows are kept.
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs <> 255", Cmd)
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex NOT LIKE 'X%' AND TaskIndex NOT LIKE 'BUFFERID-%'", Cmd)
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE '0%'", Cmd)
            ' LENGTH > 6 spares the 6-character database-row keys such as 'X99996', which would
            ' otherwise match the 'X99%' prefix of slot 99.
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE 'X" & Format(bufferid, "00") & "%' AND LENGTH(TaskIndex) > 6", Cmd)
            ' Database rows previously copied for this slot are dropped separately, since the line
            ' above skips them.
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex = 'X" & Format(BufferTaskId, "00000") & "'", Cmd)
            DeleteFromBoQTables(BufferName, "WHERE BOQHexIndex NOT LIKE 'X%'", Cmd)
            DeleteFromBoQTables(BufferName, "WHERE BOQHexIndex LIKE '0%'", Cmd)
            DeleteFromBoQTables(BufferName, "WHERE BOQHexIndex LIKE 'X" & Format(bufferid, "00") & "%'", Cmd)
            ' LIKE on the significant part selects the root and all its descendants, because
            ' children extend the parent's prefix.
            TheEstimate.InsertIntoBoQTables("", BufferName, "WHERE ProgressStatementItBelongs = " & CStr(TheEstimate.ProgressStatement) & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'", Cmd, True)
            TheEstimate.InsertIntoMinutesTables("", BufferName, "WHERE ProgressStatementItBelongs = " & Format(TheEstimate.TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'", Cmd, True, True)
            ' Shifts positions so the root lands on 100000 and descendants keep their offsets. A
            ' root at 40 with a child at 42 become 100000 and 100002.
            SQLiteExecNonQuery("UPDATE " & BufferName & ".BoQ SET ProgressStatementItBelongs = 255, BOQPosOnScreen = BOQPosOnScreen + " & Format(100000 - PosOnScreen, "0") & " WHERE BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'", Cmd)
            SQLiteExecNonQuery("UPDATE " & BufferName & ".Minutes SET ProgressStatementItBelongs = 255 WHERE ProgressStatementItBelongs <> 255", Cmd)
            ' SUBSTR below starts at 25 - Remaining = LenSignificant + 1, keeping the part of each
            ' key after the root's prefix. With a prefix '001002' (6 characters), '001002003' plus
            ' zeros becomes 'X01' + '003' plus zeros, then 3 more zeros, for 24 characters again.
            Dim Remaining As Integer = 24 - LenSignificant
            ' A row whose parent link points to itself gets an empty link, so the next statement
            ' does not rebase it like a real parent.
            SQLiteExecNonQuery("UPDATE " & BufferName & ".BoQ SET BOQLinkedToParent = '' WHERE BOQhexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%' AND BOQHexIndex = BOQLinkedToParent", Cmd)
            ' Parent links inside the branch are rebased with the same formula as the indexes, so
            ' parent-child pairs still match after the rename.
            SQLiteExecNonQuery("UPDATE " & BufferName & ".BoQ SET BOQLinkedToParent = 'X" & Format(bufferid, "00") & "' || SUBSTR(BOQLinkedToParent, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "' WHERE BOQhexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%' AND BOQLinkedToParent LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'", Cmd)
            SQLiteExecNonQuery("UPDATE " & BufferName & ".BoQ SET BOQHexIndex = 'X" & Format(bufferid, "00") & "' || SUBSTR(BOQHexIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "' WHERE BOQhexIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'", Cmd)
            SQLiteExecNonQuery("UPDATE " & BufferName & ".Minutes SET TaskIndex = 'X" & Format(bufferid, "00") & "' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "' WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE '" & CommonFunctions.GetSignificantPart(taskindex) & "%'", Cmd)
            ' Database rows stored under the 24-'Y' TaskIndex are only copied for SourceBuffer
            ' slots, when requested, and when the branch's lines reference articles.
            If TheEstimate.DatabaseOfEstimate Then
                If alsoCopyDbOfEstimateIfNeeded AndAlso Not UseUndoRedoBuffer AndAlso bufferid >= 0 AndAlso bufferid <= 99 Then
                    Dim ArticlesList As List(Of String) = TheEstimate.GetReferenceToArticlesInLines(CommonFunctions.GetSignificantPart(taskindex), -1, -1)
                    If ArticlesList.Count > 0 Then
                        Dim RowsFromBase As Dictionary(Of Integer, Estimate.infoFromBaseInternalName) = TheEstimate.GetAllRowsFromBaseInvolvedInInternalNames(ArticlesList, "", "")
                        If Not IsNothing(RowsFromBase) AndAlso RowsFromBase.Count > 0 Then
                            Dim QueryFilter As String = TheEstimate.buildQueryForCopyPasteWithTheBase(RowsFromBase)
                            ' The query filter from the involved base rows limits the 'YYYY…' rows
                            ' to those the branch needs.
                            TheEstimate.InsertIntoMinutesTables("", BufferName, "WHERE ProgressStatementItBelongs = " & Format(TheEstimate.TheCurrentProgressStatement, "0") & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND " & QueryFilter, Cmd, True, True)
                            SQLiteExecNonQuery("UPDATE " & BufferName & ".Minutes SET ProgressStatementItBelongs = 255 WHERE ProgressStatementItBelongs = " & Format(TheEstimate.TheCurrentProgressStatement, "0") & " AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'", Cmd)
                            ' Renames the copied database rows to this slot's 'X'+5-digit key, the
                            ' same key deleted at the start of the next copy.
                            SQLiteExecNonQuery("UPDATE " & BufferName & ".Minutes SET TaskIndex = 'X" & Format(BufferTaskId, "00000") & "' WHERE ProgressStatementItBelongs = 255 AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'", Cmd)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New QDAPIException(30079, ex)
        Finally
            Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Empties buffer slot bufferid (1 to 99) with the same clean-up as CopyToBufferFromBoq. The
    ''' 'X'+5-digit database rows of the slot are not deleted here.
    ''' </summary>
    Public Sub DeleteFromBoqBuffer(bufferid As Integer, UseUndoRedoBuffer As Boolean)
        Dim BufferName As String = "SourceBuffer"
        If UseUndoRedoBuffer Then
            BufferName = "UndoRedoBuffer"
        End If
        ' Unlike the copy routine, slot 0 is rejected here with error 30091.
        If bufferid < 1 Or bufferid > 99 Then
            Throw New QDAPIException(30091, "")
        End If
        Dim Cmd As SQLiteCommand = GetNewCommand()
        Try
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs <> 255", Cmd)
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex NOT LIKE 'X%' AND TaskIndex NOT LIKE 'BUFFERID-%'", Cmd)
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE '0%'", Cmd)
            DeleteFromMinutesTables(BufferName, "WHERE ProgressStatementItBelongs = 255 AND TaskIndex LIKE 'X" & Format(bufferid, "00") & "%' AND LENGTH(TaskIndex) > 6", Cmd)
            DeleteFromBoQTables(BufferName, "WHERE BOQHexIndex NOT LIKE 'X%'", Cmd)
            DeleteFromBoQTables(BufferName, "WHERE BOQHexIndex LIKE '0%'", Cmd)
            DeleteFromBoQTables(BufferName, "WHERE BOQHexIndex LIKE 'X" & Format(bufferid, "00") & "%'", Cmd)
        Catch ex As Exception
            Throw New QDAPIException(30079, ex)
        Finally
            Cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Pastes the branch TaskToPaste from the attached ChildEstimate after PasteAfter. The rows are
    ''' staged in Temp tables under the 'X00' prefix, inserted, repositioned and renamed as a new
    ''' sibling of PasteAfter. The root's new index is returned in IDofFirstNodePasted. On success
    ''' the function returns an empty string; failures raise QDAPIException.
    ''' </summary>
    Public Function PasteFromShared(TaskToPaste As String, PasteAfter As String, FirstTask As Boolean, MinutesOnly As Boolean, ByRef IDofFirstNodePasted As String, Transparency As Boolean, Description As String) As String
        Dim Result As String
        Dim Cmd As SQLiteCommand = GetNewCommand()
        TaskToPaste = Replace(TaskToPaste, "'", "''")
        ' With MinutesOnly no BoQ row is created. PasteAfter's own minutes are deleted and
        ' replaced by the pasted ones, and IDofFirstNodePasted is PasteAfter itself.
        If MinutesOnly Then
            IDofFirstNodePasted = PasteAfter
            DeleteFromMinutesTables("", "Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND TaskIndex = '" & Replace(PasteAfter, "'", "''") & "'", Cmd)
        End If
        Dim PosOnScreen As Integer = 0
        Dim LenSignificant As Integer
        Dim Zeros As String
        Dim IsShared, NewPos As Integer
        Dim SignificantPart As String
        Dim RemainingLength, NbLines, NbPasted As Integer
        If Not MinutesOnly Then
            ' The source root's position is needed to move the branch to 100000 in the Temp
            ' tables.
            Dim Reader As SQLiteDataReader = GetReader("SELECT BOQHexIndex, BOQPosOnScreen FROM ChildEstimate.BoQ WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQHexIndex = '" & TaskToPaste & "'")
            If Not Reader.HasRows Then
                Reader.Close()
                Cmd.Dispose()
                Throw New QDAPIException(30089, "")
            End If
            Reader.Read()
            PosOnScreen = Reader.GetInt32(Reader.GetOrdinal("BOQPosOnScreen"))
            Reader.Close()
        End If
        LenSignificant = Len(CommonFunctions.GetSignificantPart(TaskToPaste))
        Zeros = "000000000000000000000000"
        Zeros = Left(Zeros, LenSignificant - 3)
        resetBufferForWBSVariables()
        Try
            If Not MinutesOnly Then
                ' Temp tables receive the source root and every descendant, selected by prefix
                ' from ChildEstimate.
                InsertIntoTempBoQTables("ChildEstimate", "WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQHexIndex LIKE '" & CommonFunctions.GetSignificantPart(TaskToPaste) & "%'", Cmd)
            End If
            InsertIntoTempMinutesTables("ChildEstimate", "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE '" & CommonFunctions.GetSignificantPart(TaskToPaste) & "%'", Cmd, True)
            Dim Remaining As Integer = 24 - LenSignificant
            If Not MinutesOnly Then
                ' Same rebase as in CopyToBufferFromBoq, but always to slot 'X00'. Only TempBoQ
                ' gets the position shift; the FC and LV tables carry no position.
                SQLiteExecNonQuery("UPDATE TempBoQ SET ProgressStatementItBelongs = 255, BOQHexIndex = 'X00' || SUBSTR(BOQHexIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "', BOQPosOnScreen = BOQPosOnScreen + " & Format(100000 - PosOnScreen, "0"), Cmd)
                SQLiteExecNonQuery("UPDATE TempBoQFC SET ProgressStatementItBelongs = 255, BOQHexIndex = 'X00' || SUBSTR(BOQHexIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
                SQLiteExecNonQuery("UPDATE TempBoQLV SET ProgressStatementItBelongs = 255, BOQHexIndex = 'X00' || SUBSTR(BOQHexIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            End If
            ' Without Transparency, every pasted Minutes row takes the given Description.
            If Transparency Then
                SQLiteExecNonQuery("UPDATE TempMinutes SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            Else
                SQLiteExecNonQuery("UPDATE TempMinutes SET ProgressStatementItBelongs = 255, Description = '" & Replace(Description, "'", "''") & "', TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            End If
            SQLiteExecNonQuery("UPDATE TempMinutesMT SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            SQLiteExecNonQuery("UPDATE TempMinutesWF SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            SQLiteExecNonQuery("UPDATE TempMinutesXT SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            SQLiteExecNonQuery("UPDATE TempMinutesPL SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            SQLiteExecNonQuery("UPDATE TempMinutesPD SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            SQLiteExecNonQuery("UPDATE TempVarsUsage SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
            SQLiteExecNonQuery("UPDATE TempMinutesGT SET ProgressStatementItBelongs = 255, TaskIndex = 'X00' || SUBSTR(TaskIndex, " & Format(24 - (Remaining - 1), "0") & ", " & Format(Remaining, "0") & ") || '" & Zeros & "'", Cmd)
        Catch ex As Exception
            Cmd.Dispose()
            Throw New QDAPIException(30079, ex)
        End Try
        stopWatch = System.Diagnostics.Stopwatch.StartNew()
        IsShared = 0
        NewPos = 0
        ' In MinutesOnly mode this stays PasteAfter's own significant part, so the pasted minutes
        ' are renamed onto PasteAfter.
        SignificantPart = CommonFunctions.GetSignificantPart(Replace(PasteAfter, "'", "''"))
        RemainingLength = 24 - Len(SignificantPart)
        NbLines = 0
        If Not MinutesOnly Then
            Dim ReaderAfter As SQLiteDataReader = GetReader("SELECT BOQHexIndex, BOQPosOnScreen, BOQIsAnOption, BOQIsShared FROM BoQ WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQHexIndex = '" & Replace(PasteAfter, "'", "''") & "'")
            If Not ReaderAfter.HasRows Then
                ReaderAfter.Close()
                Result = ""
                Cmd.Dispose()
                Throw New QDAPIException(30089, "")
            End If
            ReaderAfter.Read()
            PosOnScreen = ReaderAfter.GetInt32(ReaderAfter.GetOrdinal("BOQPosOnScreen"))
            ReaderAfter.GetByte(ReaderAfter.GetOrdinal("BOQIsAnOption"))
            IsShared = ReaderAfter.GetInt32(ReaderAfter.GetOrdinal("BOQIsShared"))
            ReaderAfter.Close()
            ' Live rows are limited to 32767 per progress statement. It is checked here and again
            ' once the pasted count is known.
            NbLines = GetCount("FROM BoQ WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement))
            If NbLines > 32767 Then
                Result = ""
                Cmd.Dispose()
                Throw New QDAPIException(30027, "")
            End If
            Dim CmdMax As SQLiteCommand = GetNewCommand()
            ' The highest position in PasteAfter's subtree plus one is where the pasted root goes,
            ' so it lands after PasteAfter's last descendant.
            CmdMax.CommandText = "SELECT MAX(BOQPosOnScreen) AS MaxPos FROM BoQ WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQHexIndex LIKE '" & SignificantPart & "%'"
            Dim MaxPos As Integer = CInt(CmdMax.ExecuteScalar())
            CmdMax.Dispose()
            NewPos = MaxPos + 1
            ' Dropping the last 3 characters gives PasteAfter's parent, and a fresh child key of
            ' that parent makes the pasted root a sibling of PasteAfter.
            Dim ParentPart As String = Left(SignificantPart, Len(SignificantPart) - 3)
            SignificantPart = GetNewBoQSignificantPart(ParentPart)
            RemainingLength = 24 - Len(SignificantPart)
            ' A negative remaining length means the new key is already longer than 24 characters
            ' (error 30021).
            If RemainingLength < 0 Then
                Result = ""
                Cmd.Dispose()
                Throw New QDAPIException(30021, "")
            End If
        End If
        ' On the first task of a multi-task paste, leftovers from earlier staging are purged from
        ' the live tables.
        If FirstTask Then
            DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQHexIndex LIKE 'X%'", Cmd)
            DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQPosOnScreen > 100000", Cmd)
            DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE 'X%' OR TaskIndex LIKE 'BUFFERID-%' OR ProgressStatementItBelongs = 255", Cmd)
        End If
        ' Unless the caller manages transactions, pending work is committed and an internal
        ' transaction is opened, so the failure paths below can roll back.
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("PasteFromShared")
        End If
        Try
            If Not MinutesOnly Then
                ' Staged rows enter the live tables with marker 255, then take the current
                ' progress statement.
                InsertFromTempBoQTables("", "", Cmd, True, True)
                SQLiteExecNonQuery("UPDATE BoQ SET ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " WHERE ProgressStatementItBelongs = 255", Cmd)
            End If
            InsertFromTempMinutesTables("", "", Cmd, True, True, True)
            SQLiteExecNonQuery("UPDATE Minutes SET ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " WHERE ProgressStatementItBelongs = 255", Cmd)
            If Not MinutesOnly Then
                Dim FirstIndex As String = "X00".PadRight(24, "0"c)
                ' Brings the pasted rows from 100000 down to NewPos, keeping offsets. With NewPos
                ' 51, a root at 100000 goes to 51 and a child at 100002 goes to 53.
                SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen - " & Format(100000 - NewPos, "0") & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex LIKE 'X00%'", Cmd)
                ' The pasted root inherits the shared flag of PasteAfter.
                SQLiteExecNonQuery("UPDATE BoQ SET BOQIsShared = " & CStr(IsShared) & " WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND BOQHexIndex = '" & FirstIndex & "'", Cmd)
            End If
        Catch ex As Exception
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            Result = ""
            Throw New QDAPIException(30092, ex)
        End Try
        NbPasted = 0
        If Not MinutesOnly Then
            ' Counts the 'X00' rows for the size check.
            Dim CountObj As Object = GetCount("FROM BoQ WHERE BOQHexIndex LIKE 'X00%'")
            ' Reads the same rows in screen order, so the first one read is the pasted root.
            Dim ReaderPasted As SQLiteDataReader = GetReader("SELECT BOQHexIndex, BOQPosOnScreen FROM BoQ WHERE BOQHexIndex LIKE 'X00%' ORDER BY BOQPosOnScreen, BOQHexIndex")
            If Not ReaderPasted.HasRows Then
                ReaderPasted.Close()
                If Not TransactionsAreManual Then
                    RollbackInternalTransaction()
                    RollBackInfo = ""
                End If
                Result = ""
                Cmd.Dispose()
                Throw New QDAPIException(30084, "")
            End If
            ReaderPasted.Read()
            ' Right(…, 21) drops the 'X00' prefix, and the remaining length keeps the result at 24
            ' characters. A 6-character significant part plus 18 characters of tail gives the
            ' root's final index.
            IDofFirstNodePasted = ReaderPasted.GetString(ReaderPasted.GetOrdinal("BOQHexIndex"))
            IDofFirstNodePasted = SignificantPart & Left(Right(IDofFirstNodePasted, 21), RemainingLength)
            While ReaderPasted.Read()
                ' Each pasted row, once its 'X00' is replaced by SignificantPart, must still fit
                ' in 24 characters; otherwise everything is rolled back with error 30021.
                If Len(CommonFunctions.GetSignificantPart(ReaderPasted.GetString(ReaderPasted.GetOrdinal("BOQHexIndex")))) - 3 + Len(SignificantPart) > 24 Then
                    ReaderPasted.Close()
                    If Not TransactionsAreManual Then
                        RollbackInternalTransaction()
                        RollBackInfo = ""
                    End If
                    Result = ""
                    Cmd.Dispose()
                    Throw New QDAPIException(30021, "")
                End If
            End While
            NbPasted = CInt(CountObj)
            ReaderPasted.Close()
            ' Live rows plus pasted rows must stay within 32767.
            If NbLines + NbPasted > 32767 Then
                If Not TransactionsAreManual Then
                    RollbackInternalTransaction()
                    RollBackInfo = ""
                End If
                Result = ""
                Cmd.Dispose()
                Throw New QDAPIException(30027, "")
            End If
        End If
        Try
            Dim ReturnValue As String = ""
            If Not MinutesOnly Then
                ' Live rows at or after NewPos move down by NbPasted, with an extra 100000 that is
                ' removed again below. With NbPasted 3, a row at 51 goes to 100054, then to 54.
                SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen + " & Format(NbPasted + 100000, "") & " WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQPosOnScreen >= " & Format(NewPos, "0") & " AND BOQHexIndex NOT LIKE 'X00%'", Cmd)
                ' Gives the pasted rows their final keys and marks their parent link with 'X'.
                SQLiteExecNonQuery("UPDATE BoQ SET BOQHexIndex = '" & SignificantPart & "' || SUBSTR(BOQHexIndex, 4, " & Format(RemainingLength, "0") & "), BOQLinkedToParent = 'X'  WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQhexIndex LIKE 'X00%'", Cmd)
                ReturnValue = ""
                ' By now only the shifted live rows are at or above 100000, because the pasted
                ' rows were brought down earlier.
                SQLiteExecNonQuery("UPDATE BoQ SET BOQPosOnScreen = BOQPosOnScreen - 100000 WHERE ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BOQPosOnScreen >= 100000", Cmd)
                IdentifyTasks()
                CopyFromParentBranch(IDofFirstNodePasted, PasteAfter, True)
            End If
            ' Pasted minutes take their final keys and are flagged for recalculation; the embedded
            ' workbook is flagged only when one exists.
            SQLiteExecNonQuery("UPDATE Minutes SET SellingDataIsWrong = 1, DataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END, TaskIndex = '" & SignificantPart & "' || SUBSTR(TaskIndex, 4, " & Format(RemainingLength, "0") & ") WHERE ProgressStatementItBelongs = " & Format(TheCurrentProgressStatement, "0") & " AND TaskIndex LIKE 'X00%'", Cmd)
            MustReloadOverheadCosts = True
            If GanttFeature <> Estimate.EGantt.None Then
                MustReFreshGantt = True
            End If
            mustrecord = True
            ' ReturnValue is never set to anything but an empty string, so success returns an
            ' empty string.
            Result = ReturnValue
            RaiseDbaseChangedEvent(Estimate.WhatIsChanged.TaskData, PasteAfter, 0)
            RaiseDbaseChangedEvent(Estimate.WhatIsChanged.WBS_Structure, "", 0)
        Catch ex As Exception
            If Not TransactionsAreManual Then
                RollbackInternalTransaction()
                RollBackInfo = ""
            End If
            Result = ""
            Throw New QDAPIException(30092, ex)
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Pastes buffer 0 after TaskIndexToPasteAfter through PasteFromBufferToBoq and flags the
    ''' estimate for reindexing. This is available only in Application and WebController usage.
    ''' </summary>
    Public Function PasteBranch(TaskIndexToPasteAfter As String, PasteToNextLevel As Boolean) As String
        Dim Result As String = ""
        If Common.UsageOfAPI = Common.Usage.Application OrElse Common.UsageOfAPI = Common.Usage.WebController Then
            Dim FirstNode As Integer = 0
            Dim LastNode As Integer = 0
            PasteFromBufferToBoq(TaskIndexToPasteAfter, PasteToNextLevel, 0, False, Result, False, "", False, False, FirstNode, LastNode)
            MustReindex = True
        ElseIf Common.UsageOfAPI = Common.Usage.DLL Then
            Throw New QDAPIException(30217)
        End If
        Return Result
    End Function

End Class

End Namespace

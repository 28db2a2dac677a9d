' Copies estimate minutes and bill-of-quantities rows, with their dependent detail tables, between
' SQLite tables through temporary staging tables. Each copy inserts the parent rows first. It then
' inserts the staged child rows by joining them to the new parents on a natural key, replacing the
' stored parent RowID with the new one. Column lists come from GetAllColumnsFromTable, are cached
' in the class's ALL*Fields strings and are edited by plain text replacement to put generated or
' fixed values in chosen columns. The BoQ copy takes two calls in order: InsertIntoTempBoQTables
' stages rows into TempBoQ, TempBoQFC and TempBoQLV, and InsertFromTempBoQTables writes them out;
' a non-empty table prefix names a schema and gets a trailing dot.
Imports LorsaTro.Data
Imports System.Data.SqlClient
Imports Dispatcher
Imports System.Windows.Forms
Imports LorsaTro.CommonCode
Imports System.Math
Imports System
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports LorsaTro.Common
Imports Stimulsoft.Report
Imports System.Text.RegularExpressions.Regex
Imports GemBox.Spreadsheet
Imports System.Data.Common
Imports System.Globalization.CultureInfo

Imports System.runtime.compilerservices
Imports LorsaTro.Common.FileResourceManager
Imports GemBox.Document
Imports System.Drawing
Imports System.Security.Cryptography
Imports Newtonsoft
Imports Newtonsoft.Json
Imports QDAPI
Imports Stimulsoft.Report.Engine
Imports Stimulsoft.Base

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Fields/Subs/Functions"

    ''' <summary>
    ''' Copies staged minutes from TempMinutes, TempMinutesMT, WF, XT, PL, PD, GT and TempVarsUsage
    ''' into the target. Those tables must already exist on the connection of cmd. Whereclause
    ''' filters only the Minutes insert, not the child inserts, and an empty ToTable writes to the
    ''' unprefixed tables.
    ''' </summary>
    Public Sub InsertFromTempMinutesTables(ByVal ToTable As String, ByVal Whereclause As String, ByVal cmd As SQLite.SQLiteCommand, ByVal AlsoGantt As Boolean, ByVal AlsoGuid As Boolean, Optional ByVal AlsoWordDocuments As Boolean = True)

        ' This sub inserts the minutes from a temporal table filled with minutes from other estimate
        ' to the desired estimate. The temp table is assumed to be stored in the memory table (db.sqlite)

        If ToTable <> "" Then ToTable = ToTable & "."

        Try

            ' Each column list is fetched once and kept in a shared field. A schema change later
            ' in the same instance is not seen unless the field is reset to an empty string.
            If ALLMinutesFields = "" Then ALLMinutesFields = GetAllColumnsFromTable("Minutes", True)
            If ALLDataMinutesMTFields = "" Then ALLDataMinutesMTFields = GetAllColumnsFromTable("DataMinutesMT", True)
            If ALLDataMinutesWFFields = "" Then ALLDataMinutesWFFields = GetAllColumnsFromTable("DataMinutesWF", True)
            If ALLDataMinutesXTFields = "" Then ALLDataMinutesXTFields = GetAllColumnsFromTable("DataMinutesExtended", True)
            If ALLDataMinutesPLFields = "" Then ALLDataMinutesPLFields = GetAllColumnsFromTable("DataMinutesPL", True)
            If ALLDataMinutesPDFields = "" Then ALLDataMinutesPDFields = GetAllColumnsFromTable("DataMinutesPLDetail", True)
            If ALLVarsUsageFields = "" Then ALLVarsUsageFields = GetAllColumnsFromTable("VarsUsage", True)
            If AlsoGantt Then
                If ALLDataMinutesGTFields = "" Then ALLDataMinutesGTFields = GetAllColumnsFromTable("DataMinutesGantt", True)
            End If

            ' ALLMinutesFields stays the INSERT column list and a copy of it becomes the SELECT
            ' list. Both keep the same order, so each replaced name puts an expression in that
            ' column's place. String.Replace matches substrings, so any column whose name contains
            ' the searched text is rewritten as well.
            Dim ALLMinutesFields2 As String = ALLMinutesFields
            If AlsoGantt = False Then ALLMinutesFields2 = ALLMinutesFields2.Replace("TaskInGantt", "''")
            ' With AlsoGuid false, each copied row gets a fresh 32-character hex value from
            ' SQLite's RANDOMBLOB(16) instead of the source Guid, so copies share no identifier
            ' with their originals.
            If AlsoGuid = False Then ALLMinutesFields2 = ALLMinutesFields2.Replace("Guid", "HEX(RANDOMBLOB(16))")
            ' Excluding the documents stores NULL in that column for every copied row.
            If AlsoWordDocuments = False Then ALLMinutesFields2 = ALLMinutesFields2.Replace("EmbeddedWord", "NULL")

            SQLiteExecNonQuery("INSERT INTO " & ToTable & "Minutes (" & ALLMinutesFields & ") SELECT " & ALLMinutesFields2 & " FROM TempMinutes " & Whereclause, cmd)

            ' IDInMinutes holds the RowID of the parent in the source. Replacing it with m.RowID
            ' takes the RowID the parent got in the target, found by joining on
            ' ProgressStatementItBelongs, TaskIndex and LineNumber. That triple must identify one
            ' Minutes row in the target: a child matching no row is not copied, and one matching
            ' two rows is inserted twice.
            Dim ALLDataMinutesMTFields2 = ALLDataMinutesMTFields
            ALLDataMinutesMTFields2 = ALLDataMinutesMTFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesMT (" & ALLDataMinutesMTFields & ") SELECT " & ALLDataMinutesMTFields2 & " FROM TempMinutesMT a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesWFFields2 = ALLDataMinutesWFFields
            ALLDataMinutesWFFields2 = ALLDataMinutesWFFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesWF (" & ALLDataMinutesWFFields & ") SELECT " & ALLDataMinutesWFFields2 & " FROM TempMinutesWF a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesXTFields2 = ALLDataMinutesXTFields
            ALLDataMinutesXTFields2 = ALLDataMinutesXTFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesExtended (" & ALLDataMinutesXTFields & ") SELECT " & ALLDataMinutesXTFields2 & " FROM TempMinutesXT a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesPLFields2 = ALLDataMinutesPLFields
            ALLDataMinutesPLFields2 = ALLDataMinutesPLFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesPL (" & ALLDataMinutesPLFields & ") SELECT " & ALLDataMinutesPLFields2 & " FROM TempMinutesPL a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesPDFields2 = ALLDataMinutesPDFields
            ALLDataMinutesPDFields2 = ALLDataMinutesPDFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesPLDetail (" & ALLDataMinutesPDFields & ") SELECT " & ALLDataMinutesPDFields2 & " FROM TempMinutesPD a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLVarsUsageFields2 = ALLVarsUsageFields
            ALLVarsUsageFields2 = ALLVarsUsageFields2.Replace("IDInMinutes", "m.RowID")
            ' VarsUsage rows are relinked to their new parent the same way as the data tables
            ' above.
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "VarsUsage (" & ALLVarsUsageFields & ") SELECT " & ALLVarsUsageFields2 & " FROM TempVarsUsage a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            ' The Gantt child table is copied only with AlsoGantt, the same flag that decides
            ' whether TaskInGantt is kept or blanked to ''.
            If AlsoGantt Then
                Dim ALLDataMinutesGTFields2 = ALLDataMinutesGTFields
                ALLDataMinutesGTFields2 = ALLDataMinutesGTFields2.Replace("IDInMinutes", "m.RowID")
                SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesGantt (" & ALLDataMinutesGTFields & ") SELECT " & ALLDataMinutesGTFields2 & " FROM TempMinutesGT a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)
            End If

        Catch ex As Exception
            ' Any failure is rethrown with code 30303 and the original exception. Statements that
            ' already ran are not undone here.
            Throw New QDAPIException(30303, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the minutes chosen by Whereclause from the FromTable schema to the ToTable schema,
    ''' staging the child rows itself. The same Whereclause text follows joins where a is the child
    ''' table and m is Minutes, and also an unaliased select from Minutes. It must therefore be
    ''' valid SQL in both kinds of query.
    ''' </summary>
    Private Sub InsertIntoMinutesTables(ByVal FromTable As String, ByVal ToTable As String, ByVal Whereclause As String, ByVal cmd As SQLite.SQLiteCommand, ByVal AlsoGantt As Boolean, ByVal AlsoGuid As Boolean)

        ' This sub inserts the minutes from a temporal table filled with minutes from other estimate
        ' to the desired estimate. The temp table is assumed to be stored in the memory table (db.sqlite)
        ' The Whereclause must be stated explicitly for table aliased as "a" e.g. where a.iseconomical=1

        If FromTable <> "" Then FromTable = FromTable & "."
        ' An empty prefix leaves the table names unqualified; otherwise "x" becomes "x." in front
        ' of each name.
        If ToTable <> "" Then ToTable = ToTable & "."

        Try

            ' CREATE TEMP TABLE fails if the table already exists, so staging tables left over
            ' from an earlier run are dropped first.
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesMT ", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesWF", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesXT", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesPL", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesPD", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempVarsUsage", cmd)
            If AlsoGantt Then
                SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesGT", cmd)
            End If

            ' Each staged child row carries its parent's ProgressStatementItBelongs, TaskIndex and
            ' LineNumber. After copying, the parent has a new RowID and the child's IDInMinutes no
            ' longer points to it, so this triple is what the later join uses to find the parent.
            SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesMT as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesMT a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesWF as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesWF a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesXT as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesExtended a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesPL as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesPL a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesPD as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesPLDetail a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            SQLiteExecNonQuery("CREATE TEMP TABLE TempVarsUsage as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "VarsUsage a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            If AlsoGantt Then
                SQLiteExecNonQuery("CREATE TEMP TABLE TempMinutesGT as select ProgressStatementItBelongs, TaskIndex, LineNumber, a.* FROM " & FromTable & "DataMinutesGantt a INNER JOIN " & FromTable & "Minutes m ON a.IDInMinutes = m.RowID " & Whereclause, cmd)
            End If

            ' The column-list cache is shared with InsertFromTempMinutesTables, so whichever
            ' method runs first fills it for both.
            If ALLMinutesFields = "" Then ALLMinutesFields = GetAllColumnsFromTable("Minutes", True)
            If ALLDataMinutesMTFields = "" Then ALLDataMinutesMTFields = GetAllColumnsFromTable("DataMinutesMT", True)
            If ALLDataMinutesWFFields = "" Then ALLDataMinutesWFFields = GetAllColumnsFromTable("DataMinutesWF", True)
            If ALLDataMinutesXTFields = "" Then ALLDataMinutesXTFields = GetAllColumnsFromTable("DataMinutesExtended", True)
            If ALLDataMinutesPLFields = "" Then ALLDataMinutesPLFields = GetAllColumnsFromTable("DataMinutesPL", True)
            If ALLDataMinutesPDFields = "" Then ALLDataMinutesPDFields = GetAllColumnsFromTable("DataMinutesPLDetail", True)
            If ALLVarsUsageFields = "" Then ALLVarsUsageFields = GetAllColumnsFromTable("VarsUsage", True)
            If AlsoGantt Then
                If ALLDataMinutesGTFields = "" Then ALLDataMinutesGTFields = GetAllColumnsFromTable("DataMinutesGantt", True)
            End If

            Dim ALLMinutesFields2 As String = ALLMinutesFields
            If AlsoGantt = False Then ALLMinutesFields2 = ALLMinutesFields2.Replace("TaskInGantt", "''")
            ' Without AlsoGuid, copies also get ProgressLineNumber -1 next to a new random Guid.
            ' InsertFromTempMinutesTables keeps ProgressLineNumber.
            If AlsoGuid = False Then
                ALLMinutesFields2 = ALLMinutesFields2.Replace("Guid", "HEX(RANDOMBLOB(16))")
                ALLMinutesFields2 = ALLMinutesFields2.Replace("ProgressLineNumber", "-1")
            End If

            ' The parents copied here are selected by Whereclause without an alias, while the
            ' staged children were selected through the join. Both sets match only when the clause
            ' means the same in both queries.
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "Minutes (" & ALLMinutesFields & ") SELECT " & ALLMinutesFields2 & " FROM " & FromTable & "Minutes " & Whereclause, cmd)

            Dim ALLDataMinutesMTFields2 = ALLDataMinutesMTFields
            ALLDataMinutesMTFields2 = ALLDataMinutesMTFields2.Replace("IDInMinutes", "m.RowID")
            ' Child rows get the RowID of the copied parent found by the key triple, as in
            ' InsertFromTempMinutesTables. This requires the triple to be unique in the target
            ' Minutes table.
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesMT (" & ALLDataMinutesMTFields & ") SELECT " & ALLDataMinutesMTFields2 & " FROM TempMinutesMT a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesWFFields2 = ALLDataMinutesWFFields
            ALLDataMinutesWFFields2 = ALLDataMinutesWFFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesWF (" & ALLDataMinutesWFFields & ") SELECT " & ALLDataMinutesWFFields2 & " FROM TempMinutesWF a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesXTFields2 = ALLDataMinutesXTFields
            ALLDataMinutesXTFields2 = ALLDataMinutesXTFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesExtended (" & ALLDataMinutesXTFields & ") SELECT " & ALLDataMinutesXTFields2 & " FROM TempMinutesXT a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesPLFields2 = ALLDataMinutesPLFields
            ALLDataMinutesPLFields2 = ALLDataMinutesPLFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesPL (" & ALLDataMinutesPLFields & ") SELECT " & ALLDataMinutesPLFields2 & " FROM TempMinutesPL a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLDataMinutesPDFields2 = ALLDataMinutesPDFields
            ALLDataMinutesPDFields2 = ALLDataMinutesPDFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesPLDetail (" & ALLDataMinutesPDFields & ") SELECT " & ALLDataMinutesPDFields2 & " FROM TempMinutesPD a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            Dim ALLVarsUsageFields2 = ALLVarsUsageFields
            ALLVarsUsageFields2 = ALLVarsUsageFields2.Replace("IDInMinutes", "m.RowID")
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "VarsUsage (" & ALLVarsUsageFields & ") SELECT " & ALLVarsUsageFields2 & " FROM TempVarsUsage a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)

            If AlsoGantt Then
                Dim ALLDataMinutesGTFields2 = ALLDataMinutesGTFields
                ALLDataMinutesGTFields2 = ALLDataMinutesGTFields2.Replace("IDInMinutes", "m.RowID")
                SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataMinutesGantt (" & ALLDataMinutesGTFields & ") SELECT " & ALLDataMinutesGTFields2 & " FROM TempMinutesGT a INNER JOIN " & ToTable & "Minutes m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.TaskIndex = m.TaskIndex AND a.LineNumber = m.LineNumber", cmd)
            End If

        Catch ex As Exception
            ' Failures are rethrown with code 30079. The Finally block still runs and drops the
            ' staging tables.
            Throw New QDAPIException(30079, ex)
        Finally
            ' Staging tables are dropped on success and failure alike, so
            ' InsertFromTempMinutesTables cannot reuse them after this call. TempMinutesGT is
            ' dropped only with AlsoGantt, so a copy left from an earlier Gantt run remains
            ' otherwise.
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesMT ", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesWF", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesXT", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesPL", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesPD", cmd)
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempVarsUsage", cmd)
            If AlsoGantt Then
                SQLiteExecNonQuery("DROP TABLE IF EXISTS TempMinutesGT", cmd)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stages the BoQ rows chosen by Whereclause, with their free-column and local-variable rows,
    ''' for a following InsertFromTempBoQTables call. It has no error wrapping and no cleanup, so
    ''' the three temp tables stay on the connection until dropped or created again.
    ''' </summary>
    Public Sub InsertIntoTempBoQTables(FromTable As String, Whereclause As String, cmd As SQLite.SQLiteCommand)

        If FromTable <> "" Then FromTable = FromTable & "."

        ' Each staging table is dropped just before being created, because CREATE TEMP TABLE fails
        ' on an existing name.
        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQ", cmd)
        ' Whereclause follows an unaliased select here and, below, joins where a is the child and
        ' m is BoQ. It must be valid in both queries.
        SQLiteExecNonQuery("CREATE TEMP TABLE TempBoQ as select * FROM " & FromTable & "BoQ " & Whereclause, cmd)

        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQFC", cmd)
        ' Free-column rows carry their parent's ProgressStatementItBelongs and BOQHexIndex.
        ' InsertFromTempBoQTables uses this pair to find the parent's new RowID.
        SQLiteExecNonQuery("CREATE TEMP TABLE TempBoQFC as select ProgressStatementItBelongs, BOQHexIndex, a.* FROM " & FromTable & "DataBoQFreeCols a INNER JOIN " & FromTable & "BOQ m ON a.IDInBoQ = m.RowID " & Whereclause, cmd)

        SQLiteExecNonQuery("DROP TABLE IF EXISTS TempBoQLV", cmd)
        ' Local variables point to their BoQ row through IDInWBS rather than IDInBoQ. They are
        ' staged with the same parent key pair.
        SQLiteExecNonQuery("CREATE TEMP TABLE TempBoQLV as select ProgressStatementItBelongs, BOQHexIndex, a.* FROM " & FromTable & "LocalVars a INNER JOIN " & FromTable & "BOQ m ON a.IDInWBS = m.RowID " & Whereclause, cmd)

    End Sub

    ''' <summary>
    ''' Writes the staged BoQ data into the ToTable schema. Whereclause filters only the TEMPBoQ
    ''' select. Child rows join to every target BoQ row with the same ProgressStatementItBelongs and
    ''' BOQHexIndex, so that pair must be unique there, or children are duplicated or lost.
    ''' </summary>
    Public Sub InsertFromTempBoQTables(ToTable As String, Whereclause As String, cmd As SQLite.SQLiteCommand, ForceToNotShared As Boolean, Optional ShowWarning As Boolean = False)
        ' /!/ Empties the BOQHexIndex Index Buffer if you intend to make modifs
        If ToTable <> "" Then ToTable = ToTable & "."
        Try
            ' The buffer is cleared before and again after the inserts, so neither the copy nor
            ' later lookups use index values cached before the BoQ changed.
            resetBufferForWBSVariables()

            If ALLBoQFields = "" Then ALLBoQFields = GetAllColumnsFromTable("BoQ", True)
            If ALLDataBoQFreeColsFields = "" Then ALLDataBoQFreeColsFields = GetAllColumnsFromTable("DataBoQFreeCols", True)
            If AllDataLocalVarsColFields = "" Then AllDataLocalVarsColFields = GetAllColumnsFromTable("LocalVars", True)

            Dim NbBranchesOutOfTree, NbTasksOutOfTree As Integer

            Dim insert As String = ALLBoQFields
            ' ForceToNotShared puts the constant 0 in BOQIsShared for every copied row; the
            ' substring rule of Replace applies here too.
            If ForceToNotShared Then insert = insert.Replace("BOQIsShared", "0")

            SQLiteExecNonQuery("INSERT INTO " & ToTable & "BoQ (" & ALLBoQFields & ") SELECT " & insert & " FROM TEMPBoQ " & Whereclause, cmd)

            insert = ALLDataBoQFreeColsFields
            insert = insert.Replace("IDInBoQ", "m.RowID")
            ' IDInBoQ is replaced by the RowID the parent got in the target, found through the
            ' staged key pair.
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "DataBoQFreeCols (" & ALLDataBoQFreeColsFields & ") SELECT " & insert & " FROM TempBoQFC a INNER JOIN " & ToTable & "BoQ m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.BOQHexIndex = m.BOQHexIndex", cmd)

            insert = AllDataLocalVarsColFields
            insert = insert.Replace("IDInWBS", "m.RowID")
            ' For local variables the link column is IDInWBS, filled with the new parent RowID the
            ' same way.
            SQLiteExecNonQuery("INSERT INTO " & ToTable & "LocalVars (" & AllDataLocalVarsColFields & ") SELECT " & insert & " FROM TempBoQLV a INNER JOIN " & ToTable & "BoQ m ON a.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND a.BOQHexIndex = m.BOQHexIndex", cmd)

            resetBufferForWBSVariables()

            If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForBranches) Then
                ' The return value of SQLiteExecNonQuery is used as the number of changed rows.
                ' The update covers every branch of statement 255 and of the current
                ' ProgressStatement in the target, not only copied rows. Example: two copied
                ' branches with quantity 3 and an existing one with 0.5 give a count of 3.
                NbBranchesOutOfTree = SQLiteExecNonQuery("UPDATE " & ToTable & "BoQ SET BoQQuantity = 1 Where ProgressStatementItBelongs IN (255, " & ProgressStatement & ") AND BoQIsAMinute = 0 AND BoQQuantity <> 1", cmd)
                ' The warning appears only when ShowWarning is set and at least one row changed,
                ' and it shows the count in the resource text.
                If NbBranchesOutOfTree > 0 And ShowWarning Then MyMsgBoxForAPI(String.Format(My.Resources.QuantitiesOfBranchesSetTo1, NbBranchesOutOfTree), MsgBoxStyle.Exclamation, My.Resources.WarningX, CType(0, MsgBoxResult))
            End If
            ' Same rule for tasks, selected by BoQIsAMinute = 1 instead of 0; the two options work
            ' independently.
            If EditingOptions.GetFlag(clEditingOptions.FL.ForceQtyTo1ForTasks) Then
                NbTasksOutOfTree = SQLiteExecNonQuery("UPDATE " & ToTable & "BoQ SET BoQQuantity = 1 Where ProgressStatementItBelongs IN (255, " & ProgressStatement & ") AND BoQIsAMinute = 1 AND BoQQuantity <> 1", cmd)
                If NbTasksOutOfTree > 0 And ShowWarning Then MyMsgBoxForAPI(String.Format(My.Resources.QuantitiesOfTasksSetTo1, NbTasksOutOfTree), MsgBoxStyle.Exclamation, My.Resources.WarningX, CType(0, MsgBoxResult))
            End If

        Catch ex As Exception
            ' The same code 30079 is used by InsertIntoMinutesTables, so the code alone does not
            ' tell which copy failed; the inner exception does.
            Throw New QDAPIException(30079, ex)
        End Try
    End Sub

#End Region
End Class
End Namespace

' Manages numbered snapshots of an estimate, all kept in one SQLite database. Each table used here
' has a ProgressStatementItBelongs column, where 0 is the working data, and each snapshot has a
' Versions row holding its number, its letter VersionID and its Type (2 marks a frozen version, 1
' a progress statement). CreateNewProgressStatement picks the next number and letter ID, copies
' the working rows through CopyProgressStatement and records the Versions row. Freezing only
' reserves a Type 2 row, which the next version created takes over. The Remove methods delete rows
' by number, and FillVersionWBSInfoTable flattens each snapshot's WBS workbook cells into
' VersionWBSInfo.
Imports QDAPI.Common
Imports SpreadsheetGear
Imports System.Data.SQLite
Imports System.Data.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable



#Region "Create/Delete Progress statements and versions"

    ''' <summary>
    ''' Replaces everything stored under NewProgress with a copy of the OldProgress rows, one table
    ''' family at a time. BoQ and Minutes go through their temp tables; GlobalVars, Environ, Gantt
    ''' and WBS use INSERT…SELECT. Each family deletes the target rows before writing, so leftovers
    ''' never collide with the copy. UpdateFrozenVersion True keeps the Versions row of NewProgress.
    ''' CopyBoQ and CopyTechDoc only matter when NewProgress is not 0.
    ''' </summary>
    Public Sub CopyProgressStatement(OldProgress As Integer, NewProgress As Integer, UpdateFrozenVersion As Boolean, Optional CopyBoQ As Boolean = False, Optional CopyTechDoc As Boolean = False)
        Dim SQLcmd As New SQLiteCommand("", EstimateConnection)


        stopWatch = Stopwatch.StartNew()

        'få (alle) felter hvor OldProgress ligger i BoQ indsat i Progress temp tabel
        InsertIntoTempBoQTables("", "WHERE ProgressStatementItBelongs = " & OldProgress, SQLcmd)

        'skift ProgressStatement i progress temp tabel
        SQLiteExecNonQuery("Update TempBoQ Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        ' The TempBoQFC and TempBoQLV copies need the same relabelling as TempBoQ, or their rows
        ' would be written back under OldProgress.
        SQLiteExecNonQuery("Update TempBoQFC Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempBoQLV Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)

        'Slet (alle) poster i BoQ tabel hvor ProgressStatementItBelongs = NewProgress
        DeleteFromBoQTables("", "WHERE ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        'skriv tilbage til BoQ
        InsertFromTempBoQTables("", "", SQLcmd, False, False)

        'skriv til Minutes tabellerne
        'få (alle) felter hvor OldProgress ligger i Minutes indsat i Progress temp tabel
        InsertIntoTempMinutesTables("", "WHERE ProgressStatementItBelongs = " & OldProgress, SQLcmd, True)
        'skift ProgressStatement i progress temp tabel
        SQLiteExecNonQuery("Update TempMinutes Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        ' Every Minutes temp table, TempVarsUsage included, must get the new number before the
        ' write-back below.
        SQLiteExecNonQuery("Update TempMinutesMT Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempMinutesWF Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempMinutesXT Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempMinutesPL Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempMinutesPD Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempVarsUsage Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        SQLiteExecNonQuery("Update TempMinutesGT Set ProgressStatementItBelongs = " & NewProgress, SQLcmd)


        'Slet (alle) poster i Minutes tabel hvor ProgressStatementItBelongs = NewProgress
        DeleteFromMinutesTables("", "WHERE ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        'skriv tilbage til Minutes
        If NewProgress = 0 Then
            InsertFromTempMinutesTables("", "", SQLcmd, True, True, True)      '04-10-2015
        Else
            InsertFromTempMinutesTables("", "", SQLcmd, True, True, True)
        End If


        ' GlobalVars is copied without a temp table: the target rows are deleted, then the
        ' OldProgress rows are re-selected with the number column swapped for a literal.
        SQLiteExecNonQuery("Delete From GlobalVars WHERE ProgressStatementItBelongs = " & NewProgress, SQLcmd)
        Dim allcol As String = GetAllColumnsFromTable("GlobalVars", True)
        ' The number column's name in the column list is replaced by the literal number, so the
        ' SELECT yields the new value in that position. For example, a list such as "ID, Value,
        ' ProgressStatementItBelongs" with NewProgress 3 becomes "ID, Value, 3".
        Dim allcolsujet As String = allcol.Replace("ProgressStatementItBelongs", NewProgress.ToString)
        SQLiteExecNonQuery("INSERT INTO GlobalVars (" & allcol & ") SELECT " & allcolsujet & " FROM GlobalVars Where ProgressStatementItBelongs = " & OldProgress, SQLcmd)
        ' The loaded variables are read again: their rows were replaced.
        GlobalVarsChanged()

        allcol = GetAllColumnsFromTable("Environ", True)
        allcolsujet = allcol.Replace("ProgressStatementItBelongs", NewProgress.ToString)


        ' Restoring into the working data merges rather than replaces. The OldProgress rows are
        ' relabelled 0 in TempEnviron, then the existing 0 rows are added with INSERT OR IGNORE
        ' against the unique (ProgressStatementItBelongs, ID) index. For an ID present in both,
        ' the snapshot row wins; IDs found only in the working data survive. The merged set then
        ' replaces Environ's 0 rows.
        If NewProgress = 0 Then
            'slet data i TempEnviron
            SQLiteExecNonQuery("DROP TABLE IF EXISTS TempEnviron", SQLcmd)
            'læs 'rigtige' data til TempEnviron
            SQLiteExecNonQuery("CREATE TEMP TABLE TempEnviron as select * FROM Environ Where ProgressStatementItBelongs = " & OldProgress, SQLcmd)
            'Sæt index på temp tabel
            SQLiteExecNonQuery("CREATE UNIQUE INDEX TempEnvironIdx ON TempEnviron (ProgressStatementItBelongs, ID)", SQLcmd)
            'Sæt ProgressStatementItBelongs til nul i 'rigtige' data)
            SQLiteExecNonQuery("Update TempEnviron Set ProgressStatementItBelongs = 0", SQLcmd)
            'indsæt i temp tabellen linier med ProgressStatementItBelongs = 0 som ikke allerede er i, og for
            'hvilke der ikke er konflikt med UNIQUE Index.
            SQLiteExecNonQuery("INSERT OR IGNORE INTO TempEnviron (" & allcol & ") SELECT " & allcol & " FROM Environ Where ProgressStatementItBelongs = 0", SQLcmd)
            'slet de gamle data i Environ hvor ProgressStatementItBelongs = 0
            SQLiteExecNonQuery("Delete From Environ WHERE ProgressStatementItBelongs = 0", SQLcmd)
            'skriv fra temp området til rigtige Environ
            SQLiteExecNonQuery("INSERT INTO Environ (" & allcol & ") SELECT " & allcol & " from TempEnviron", SQLcmd)
        Else


            ' For a numbered target, Environ rows are replaced outright. IDs matching '#MACRO#_%'
            ' ('#MACRO#' plus at least one character) are never copied, and Sqlfilter adds further
            ' exclusions.
            SQLiteExecNonQuery("Delete From Environ WHERE ProgressStatementItBelongs = " & NewProgress, SQLcmd)
            Dim Sqlfilter As String = ""

            ' Example: CopyBoQ False with CopyTechDoc True leaves only the '#ORIGINALBOQ#' /
            ' '#WBSBOQ_Formatted#' exclusion in Sqlfilter.
            If Not CopyBoQ Then
                Sqlfilter &= " AND ID NOT IN('#ORIGINALBOQ#','#WBSBOQ_Formatted#')"
            End If
            If Not CopyTechDoc Then
                Sqlfilter &= " AND ID NOT Like 'TechDoc_%'"
            End If

            SQLiteExecNonQuery("INSERT INTO Environ (" & allcol & ") SELECT " & allcolsujet & " FROM Environ Where ProgressStatementItBelongs = " & OldProgress & " AND ID NOT LIKE '#MACRO#_%'" & Sqlfilter, SQLcmd)
        End If


        ' Gantt and WBS are touched only when their feature flags are on, using the same
        ' delete-then-copy pattern as GlobalVars.
        If GanttFeature Then
            SQLiteExecNonQuery("Delete From Gantt WHERE ProgressStatementItBelongs = " & NewProgress, SQLcmd)
            allcol = GetAllColumnsFromTable("Gantt", True)
            allcolsujet = allcol.Replace("ProgressStatementItBelongs", NewProgress.ToString)
            SQLiteExecNonQuery("INSERT INTO Gantt (" & allcol & ") SELECT " & allcolsujet & " FROM Gantt Where ProgressStatementItBelongs = " & OldProgress, SQLcmd)
        End If

        If WBSFeature Then
            SQLiteExecNonQuery("Delete From WBS WHERE ProgressStatementItBelongs = " & NewProgress, SQLcmd)
            allcol = GetAllColumnsFromTable("WBS", True)
            allcolsujet = allcol.Replace("ProgressStatementItBelongs", NewProgress.ToString)
            SQLiteExecNonQuery("INSERT INTO WBS (" & allcol & ") SELECT " & allcolsujet & " FROM WBS Where ProgressStatementItBelongs = " & OldProgress, SQLcmd)
        End If

        ' Unless the reserved frozen row is being reused, any Versions row already holding
        ' NewProgress is dropped; CreateNewProgressStatement inserts the fresh row after this
        ' returns.
        If UpdateFrozenVersion = False Then
            SQLiteExecNonQuery("Delete From Versions Where ProgressStatement = " & NewProgress, SQLcmd)
            InvalidateVariablesDependingOnVersions()
        End If

        ' Only numbered snapshots get a VersionWBSInfo snapshot; the working data (0) gets none.
        If NewProgress <> 0 Then FillVersionWBSInfoTable(NewProgress)

        ' Any copy ends the frozen state, both in the field and in SYS_Version_Frozen, which is
        ' written with 0 here where FreezeCurrentVersion writes 1.
        _VersionFrozen = False
        WriteGlobalVariable("SYS_Version_Frozen", 1, 0, 1, False, True, False, False)

        CheckIfProgressStatement()

        mustrecord = True

        SQLcmd.Dispose()
        If NewProgress = 0 Then DoNotStoreBlobs = True
    End Sub

    ''' <summary>
    ''' Returns the new snapshot's number, or 0 when none was made: past 250, or on a freeze request
    ''' while already frozen. While frozen, a non-frozen request takes over the frozen row's number
    ''' and VersionID, so the reserved placeholder becomes the real version.
    ''' </summary>
    Public Function CreateNewProgressStatement(Type As Integer, Comment As String, CurrentDate As Date, Optional Comment2 As String = "", Optional ValidationName As String = "", Optional ValidationDate As Date = Nothing, Optional CopyBoQ As Boolean = False, Optional CopyTechDoc As Boolean = False) As Integer
        Dim SQLcmd As New SQLiteCommand("Select Max(ProgressStatement) from Versions", EstimateConnection)
        Dim o = SQLcmd.ExecuteScalar
        ' Example: a highest ProgressStatement of 4 gives 5; an empty Versions table gives DBNull
        ' and so 1.
        Dim newprogressstatement As Object = If(IsDBNull(o), 0, CInt(o)) + 1
        Dim newversionID As String = ""
        Dim updatefrozenversion As Boolean = False
        If newprogressstatement > 250 Then
            SQLcmd.Dispose()
            Return 0
        End If

        If VersionFrozen And Type = 2 Then
            SQLcmd.Dispose()
            Return 0
        ElseIf VersionFrozen Then
            SQLcmd.CommandText = "Select * from Versions where Type = 2"
            Dim da As New SQLiteDataAdapter(SQLcmd)
            Dim dt As New DataTable
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                newprogressstatement = dr.Item("ProgressStatement")
                newversionID = dr.Item("VersionID")
                updatefrozenversion = True
            End If
        End If

        ' The letter ID follows the latest non-frozen version: its VersionID is turned into a
        ' number, incremented and turned back into letters. With no such version the first ID is
        ' "A".
        If newversionID = "" Then
            SQLcmd.CommandText = "Select VersionID From Versions Where ProgressStatement = (Select Max(ProgressStatement) from Versions Where Type <> 2)"
            Dim ov = SQLcmd.ExecuteScalar
            Dim oldversionID As String = If(IsDBNull(ov), "", ov)
            If oldversionID = "" Then
                newversionID = "A"
            Else
                newversionID = GetColumnAsLetters(GetColumnAsNumber(oldversionID) + 1)
            End If
        End If

        If Type = 1 Then FillProgressGuids(False)

        'if it is not a frozen version, copy all BoQ/Minutes to the new progress statement
        If Type <> 2 Then
            ' A freeze (Type 2) copies nothing and only writes its Versions row. The working data
            ' is copied into that number later, when the next version is created while frozen.
            CopyProgressStatement(0, newprogressstatement, updatefrozenversion, CopyBoQ, CopyTechDoc)
        End If

        ' Reusing the frozen row just retypes it. Otherwise a new Versions row is inserted, with
        ' dates stored as Julian day numbers.
        If updatefrozenversion Then
            SQLcmd.CommandText = "Update Versions set Type = " & Type & " Where Type = 2"
            SQLcmd.ExecuteNonQuery()
        Else
            Dim CurrentnumericDate As Double = JulianDayFromDateTime(CurrentDate, 0)
            ' When ValidationDate is left at its default (Nothing, i.e. Date.MinValue), this fixed
            ' number is stored instead of a converted date.
            Dim ValidationnumericDate As Double = 2415020.5

            If ValidationDate <> Date.MinValue Then ValidationnumericDate = JulianDayFromDateTime(ValidationDate, 0)

            SQLcmd.CommandText = "Insert Into Versions (VersionID, ProgressStatement, CreationDate, Type, Comment, CreatedWithVersion, Comment2, ValidationName, ValidationDate) Values(@VersionID, @ProgressStatement, @CreationDate, @Type, @Comment, @CreatedWithVersion, @Comment2, @ValidationName, @ValidationDate)"
            AddParameter2Cmd(SQLcmd, "@VersionID", DbType.String, 8, newversionID)
            AddParameter2Cmd(SQLcmd, "@ProgressStatement", DbType.Int32, 4, newprogressstatement)
            AddParameter2Cmd(SQLcmd, "@CreationDate", DbType.Double, 8, CurrentnumericDate)
            AddParameter2Cmd(SQLcmd, "@Type", DbType.Int32, 4, Type)
            AddParameter2Cmd(SQLcmd, "@Comment", DbType.String, 8, Comment)
            AddParameter2Cmd(SQLcmd, "@Comment2", DbType.String, 8, Comment2)
            AddParameter2Cmd(SQLcmd, "@ValidationName", DbType.String, 8, ValidationName)
            AddParameter2Cmd(SQLcmd, "@ValidationDate", DbType.Double, 8, ValidationnumericDate)
            ' Math.Floor(289.05) gives 289, which is the value stored as CreatedWithVersion.
            AddParameter2Cmd(SQLcmd, "@CreatedWithVersion", DbType.Int32, 4, CInt(Math.Floor(289.05D)))
            SQLcmd.ExecuteNonQuery()
        End If

        ' Only Type 1 raises _IsProgressStatement here; other types leave it as it was.
        If Type = 1 Then _IsProgressStatement = True

        InvalidateVariablesDependingOnVersions()

        mustrecord = True

        SQLcmd.Dispose()
        Return newprogressstatement
    End Function

    ''' <summary>
    ''' The Type 2 row must be created before VersionFrozen is set, because
    ''' CreateNewProgressStatement returns 0 without doing anything for Type 2 while VersionFrozen
    ''' is True.
    ''' </summary>
    Public Sub FreezeCurrentVersion(comment As String, FreezeDate As Date)
        CreateNewProgressStatement(2, comment, FreezeDate)
        WriteGlobalVariable("SYS_Version_Frozen", 1, 1, 1, False, True, False, False)
        VersionFrozen = True
    End Sub

    ''' <summary>
    ''' For the working data (0), returns the number after the latest non-frozen VersionID, or 0
    ''' when there is none. For a snapshot, returns its own VersionID as a number, or 99 when it has
    ''' no non-frozen Versions row, as with the reserved frozen number.
    ''' </summary>
    Public Function GetVersionNr() As Integer
        If ProgressStatement = 0 Then
            Dim SQLcmd As New SQLiteCommand("Select VersionID From Versions Where ProgressStatement = (Select Max(ProgressStatement) from Versions Where Type <> 2)", EstimateConnection)
            Dim o = SQLcmd.ExecuteScalar
            Dim lasVersionID As String = If(IsDBNull(o), "", o)
            If lasVersionID = "" Then
                Return 0
            Else
                Dim lastversionnumber As Integer = GetColumnAsNumber(lasVersionID)
                Return lastversionnumber + 1
            End If
        Else
            Dim SQLcmd As New SQLiteCommand("Select VersionID From Versions Where ProgressStatement = " & ProgressStatement & " AND Type <> 2", EstimateConnection)
            Dim o = SQLcmd.ExecuteScalar
            Dim VersionID As String = If(IsDBNull(o), "", o)
            If VersionID = "" Then
                Return 99
            Else
                Dim versionnumber As Integer = GetColumnAsNumber(VersionID)
                Return versionnumber
            End If

        End If
    End Function

    ''' <summary>
    ''' Counts the Type 1 Versions rows, that is, how many progress statements exist; 0 when the
    ''' query gives nothing.
    ''' </summary>
    Public Function GetProgressNumber() As Integer
        Dim SQLcmd As New SQLiteCommand("Select Count(*) From Versions Where Type = 1", EstimateConnection)
        Dim o = SQLcmd.ExecuteScalar
        If o Is Nothing OrElse IsDBNull(o) Then Return 0
        Return o
    End Function

    ''' <summary>
    ''' Latest CreationDate among Type 0 and Type 2 rows, converted back from a Julian day; with no
    ''' such rows the result is Date.FromOADate(1).
    ''' </summary>
    Public Function GetLastVersionDate() As Date
        Dim SQLcmd2 As New SQLiteCommand("Select Max(CreationDate) as MaxDate From Versions Where Type IN(0,2)", EstimateConnection)
        Dim abc = SQLcmd2.ExecuteScalar
        If abc Is Nothing OrElse IsDBNull(abc) Then Return Date.FromOADate(1)
        Return DateTimeFromJulianDay(abc, 0)
    End Function

    ''' <summary>
    ''' Letters of GetVersionNr, so the working data reports the ID its next version would receive.
    ''' </summary>
    Public Function GetVersionID() As String
        Return GetColumnAsLetters(GetVersionNr)
    End Function

    ''' <summary>
    ''' Converts the version number to letters and looks up its non-frozen row. Returns -1 when
    ''' absent, which keeps it distinct from 0, the working data.
    ''' </summary>
    Public Function GetProgressStatementOfVersion(Version As Integer) As Integer
        Dim VersionID As String = GetColumnAsLetters(Version)
        Dim SQLcmd As New SQLiteCommand("Select ProgressStatement From Versions Where Type <> 2 And VersionID = '" & VersionID & "'", EstimateConnection)
        Dim o = SQLcmd.ExecuteScalar
        If o IsNot Nothing AndAlso Not IsDBNull(o) Then Return o
        Return -1
    End Function

    ''' <summary>
    ''' Only the highest non-frozen number is removed. When none exists the value is 0 and nothing
    ''' is deleted, so the working data is never removed here.
    ''' </summary>
    Public Sub RemoveLatestVersion()
        Dim SQLcmd As New SQLiteCommand("Select Max(ProgressStatement) from Versions Where Type <> 2", EstimateConnection)
        Dim o = SQLcmd.ExecuteScalar
        Dim newprogressstatement As Integer = If(IsDBNull(o), 0, o)
        If newprogressstatement > 0 Then
            RemoveProgressStatements("Where ProgressStatementItBelongs = " & newprogressstatement)
        End If

    End Sub

    ''' <summary>
    ''' Keeps only the current snapshot and makes it the working data: other numbers are deleted,
    ''' the file is compacted, then every remaining row is relabelled 0 and Versions is emptied.
    ''' Deleting must come first; relabelling with other snapshots still present would mix their
    ''' rows under 0.
    ''' </summary>
    Public Sub RemoveAllOtherProgressStatements()

        RemoveProgressStatements("Where ProgressStatementItBelongs <> " & ProgressStatement)
        Dim SQLcmd As New SQLiteCommand("VACUUM", EstimateConnection)
        SQLcmd.ExecuteNonQuery()
        SQLcmd.Dispose()

        SetProgressStatementsToZero()
        ProgressStatement = 0
        GlobalVarsChanged()

    End Sub

    ''' <summary>
    ''' Drops every snapshot and its Versions row, keeping only the working data (0).
    ''' </summary>
    Public Sub RemoveAllProgressStatements()

        RemoveProgressStatements("Where ProgressStatementItBelongs <> 0")

    End Sub
    ''' <summary>
    ''' Applies one WHERE clause, written against ProgressStatementItBelongs, to every table family.
    ''' Versions and VersionWBSInfo call the column ProgressStatement, so for them "Where
    ''' ProgressStatementItBelongs &lt;&gt; 0" becomes "Where ProgressStatement &lt;&gt; 0".
    ''' </summary>
    Private Sub RemoveProgressStatements(WhereClause As String)
        Dim SQLcmd As New SQLiteCommand("", EstimateConnection)
        DeleteFromBoQTables("", WhereClause, SQLcmd)
        DeleteFromMinutesTables("", WhereClause, SQLcmd)
        SQLiteExecNonQuery("Delete From GlobalVars " & WhereClause, SQLcmd)
        SQLiteExecNonQuery("Delete From Versions " & WhereClause.Replace("ProgressStatementItBelongs", "ProgressStatement"), SQLcmd)
        SQLiteExecNonQuery("Delete From VersionWBSInfo " & WhereClause.Replace("ProgressStatementItBelongs", "ProgressStatement"), SQLcmd)
        InvalidateVariablesDependingOnVersions()
        SQLiteExecNonQuery("Delete From Environ " & WhereClause, SQLcmd)
        If GanttFeature Then
            SQLiteExecNonQuery("Delete From Gantt " & WhereClause, SQLcmd)
        End If
        If WBSFeature Then
            SQLiteExecNonQuery("Delete From WBS " & WhereClause, SQLcmd)
        End If
        CheckIfProgressStatement()
        mustrecord = True


    End Sub

    ''' <summary>
    ''' Relabels all remaining rows to 0 and empties Versions and VersionWBSInfo. Callers must first
    ''' remove every other number, or rows of several snapshots would end up together under 0.
    ''' </summary>
    Private Sub SetProgressStatementsToZero()
        Dim SQLcmd As New SQLiteCommand("", EstimateConnection)

        SQLiteExecNonQuery("Update BoQ Set ProgressStatementItBelongs = 0", SQLcmd)
        SQLiteExecNonQuery("Update Minutes Set ProgressStatementItBelongs = 0", SQLcmd)
        SQLiteExecNonQuery("Update GlobalVars Set ProgressStatementItBelongs = 0", SQLcmd)
        SQLiteExecNonQuery("Delete From Versions", SQLcmd)
        SQLiteExecNonQuery("Delete From VersionWBSInfo", SQLcmd)
        InvalidateVariablesDependingOnVersions()
        SQLiteExecNonQuery("Update Environ Set ProgressStatementItBelongs = 0", SQLcmd)
        If GanttFeature Then
            SQLiteExecNonQuery("Update Gantt Set ProgressStatementItBelongs = 0", SQLcmd)
        End If
        If WBSFeature Then
            SQLiteExecNonQuery("Update WBS Set ProgressStatementItBelongs = 0", SQLcmd)
        End If
        mustrecord = True
    End Sub

    ''' <summary>
    ''' Rebuilds VersionWBSInfo for every Versions row, but only when it has no rows for progress
    ''' statement 1, which serves as the sign that it was never filled. The rebuild runs in one
    ''' transaction; if any snapshot fails, all of it is rolled back and the exception is not
    ''' rethrown.
    ''' </summary>
    Public Sub FillVersionWBSInfoTable()
        'check after first setup
        Dim SQLcmd As New SQLiteCommand("", EstimateConnection)
        Dim da As New SQLiteDataAdapter(SQLcmd)
        SQLcmd.CommandText = "Select ProgressStatement, VersionID, Type from Versions order by ProgressStatement"
        Dim dt As New DataTable
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
            SQLcmd.CommandText = "Select Count(*) From VersionWBSInfo Where ProgressStatement = 1"
            If CInt(SQLcmd.ExecuteScalar) = 0 Then
                Try
                    BeginTransaction("Estimate5", False)
                    'doesn't exist => make up table
                    For i = 0 To dt.Rows.Count - 1
                        Dim ProgressStatement As Integer = dt.Rows(i).Item(0)
                        FillVersionWBSInfoTable(ProgressStatement)
                    Next
                    CommitTransaction(False, True)
                Catch ex As Exception
                    RollbackTransaction(False)
                End Try
            End If
        End If
        SQLcmd.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the ColumnDefiner key from the column's header rows. For a "Condensed" column it is
    ''' the integer in row 1, e.g. 12 gives "12". Otherwise it is rows 7, 8 and 9 joined by "_",
    ''' e.g. "A", "B", "C" gives "A_B_C", plus "_W" when row 6 contains "W".
    ''' </summary>
    Public Function GetColumndefiner(Expandedworksheet As SpreadsheetGear.IWorksheet, column As Integer) As String
        Dim variablename As String = GetFieldMnemonic(Expandedworksheet.Cells(7, column).Text)
        Dim columnactivityname As String = ""
        If Expandedworksheet.Cells(0, column).Text = "Condensed" Then
            columnactivityname = CInt(Expandedworksheet.Cells(1, column).Value).ToString
        Else
            columnactivityname = Expandedworksheet.Cells(7, column).Text & "_" & Expandedworksheet.Cells(8, column).Text & "_" & Expandedworksheet.Cells(9, column).Text
            If Expandedworksheet.Cells(6, column).Text.Contains("W") Then
                columnactivityname &= "_W"
            End If
        End If
        Return columnactivityname
    End Function

    ''' <summary>
    ''' Stores, for each visible BoQ row of a snapshot, the WBS cell value of every expanded-sheet
    ''' column under that column's key. Existing rows for the number are deleted first, so calling
    ''' it again replaces rather than duplicates.
    ''' </summary>
    Private Sub FillVersionWBSInfoTable(ProgressStatement As Integer)
        Dim SQLcmd As New SQLiteCommand("Delete from VersionWBSInfo Where ProgressStatement = " & ProgressStatement, EstimateConnection)
        SQLcmd.ExecuteNonQuery()

        ' Rows with a negative BoQPosOnScreen get no WBS info.
        SQLcmd.CommandText = "Select BoQGuid, BoQPosOnScreen From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQPosOnScreen >= 0"
        Dim da As New SQLiteDataAdapter(SQLcmd)
        Dim dt As New DataTable
        da.Fill(dt)

        Dim workbook As SpreadsheetGear.IWorkbook = GetWBSWorkbook(ProgressStatement)
        Dim expandedworksheet As SpreadsheetGear.IWorksheet = workbook.Worksheets(1)
        Dim condensedworksheet As SpreadsheetGear.IWorksheet = workbook.Worksheets(0)


        SQLcmd.CommandText = "Insert Or Ignore Into VersionWBSInfo (ProgressStatement, Guid, ColumnDefiner, WBSValue) Values(@ProgressStatement, @Guid, @ColumnDefiner, @WBSValue)"
        SQLcmd.Parameters.AddWithValue("@ProgressStatement", ProgressStatement)
        SQLcmd.Parameters.Add("@Guid", DbType.String)
        SQLcmd.Parameters.Add("@ColumnDefiner", DbType.String)
        SQLcmd.Parameters.Add("@WBSValue", DbType.Object)

        For Each dr As DataRow In dt.Rows
            Dim guid As String = dr.Item(0)
            ' The condensed sheet row is the screen position plus one, e.g. position 4 reads row
            ' 5.
            Dim IntNewBoQPos As Integer = dr.Item(1) + 1

            Dim activityRow As Integer = condensedworksheet.Cells(IntNewBoQPos, 226).Value - 1               'db-linien = excel-linien -1
            ' Column 228 gives the activity's BoQ row. When it yields -1 after the subtraction (a
            ' 0 there), the activity row from column 226 is used instead.
            Dim ActivityBoQRow As Integer = condensedworksheet.Cells(IntNewBoQPos, 228).Value - 1

            If ActivityBoQRow = -1 Then
                ActivityBoQRow = activityRow
            End If

            SQLcmd.Parameters("@Guid").Value = guid

            ' Scanning stops at the first column whose row-0 header is empty; 1000 is only an
            ' upper bound.
            For column = 26 To 1000     'første kolonne i Excel-filerne begynder altid med den 27'ende

                If expandedworksheet.Cells(0, column).Text = "" Then Exit For   'this also avoids to read private variables

                Dim variablename As String = GetFieldMnemonic(expandedworksheet.Cells(7, column).Text)
                Dim columnactivityrow As Integer = ActivityBoQRow
                ' WBS_Item, WBS_Description and names starting with "DESCRIPTION_" are read from
                ' the activity row rather than the BoQ row.
                If variablename = "WBS_Item" OrElse
                    variablename = "WBS_Description" OrElse variablename.StartsWith("Description".ToUpper & "_") Then
                    'appropriately the expanded value also includes outline elements
                    columnactivityrow = activityRow
                End If

                SQLcmd.Parameters("@ColumnDefiner").Value = GetColumndefiner(expandedworksheet, column)
                ' Cells with empty text produce no row. Numbers are stored as numbers and anything
                ' else as its displayed text. INSERT OR IGNORE skips a row that would break a
                ' uniqueness constraint instead of failing.
                If expandedworksheet.Cells(columnactivityrow, column).Text <> "" Then
                    Select Case expandedworksheet.Cells(columnactivityrow, column).ValueType
                        Case SpreadsheetGear.ValueType.Empty

                        Case SpreadsheetGear.ValueType.Number
                            SQLcmd.Parameters("@WBSValue").Value = expandedworksheet.Cells(columnactivityrow, column).Value
                        Case Else
                            SQLcmd.Parameters("@WBSValue").Value = expandedworksheet.Cells(columnactivityrow, column).Text
                    End Select
                    SQLcmd.ExecuteNonQuery()
                End If
            Next
        Next
        SQLcmd.Dispose()
    End Sub

    ''' <summary>
    ''' Also adds the ID the next version would get, mapped to 0 for the working data; with no
    ''' versions that entry is "A" → 0. Dictionary.Add throws if two rows share a VersionID.
    ''' </summary>
    Public Function GetCollectionOfVersions() As Dictionary(Of String, Integer)     'For each version (up 'til the current version) it returns the corresponding ProgressStatement
        Dim SQLcmd As New SQLiteCommand("Select VersionID, ProgressStatement from Versions Where Type <> 2 order by ProgressStatement", EstimateConnection)
        Dim da As New SQLiteDataAdapter(SQLcmd)
        Dim dt As New DataTable
        da.Fill(dt)
        Dim namerange As New Dictionary(Of String, Integer)
        For Each dr As DataRow In dt.Rows
            namerange.Add(dr.Item("VersionID"), dr.Item("ProgressStatement"))
        Next
        If dt.Rows.Count > 0 Then
            Dim VersionID As String = GetColumnAsLetters(GetColumnAsNumber(dt.Rows(dt.Rows.Count - 1).Item("VersionID")) + 1)
            namerange.Add(VersionID, 0)
        Else
            namerange.Add("A", 0)
        End If
        Return namerange
    End Function

    ''' <summary>
    ''' Maps level keys to Type 1 progress statements: the first gets key 1 and the rest count back
    ''' to -1 for the latest. Example with statements 2, 4, 5: 1→2, -2→4, -1→5. For a snapshot only
    ''' earlier statements are listed and nothing is cached. For the working data the result is kept
    ''' in Progresslevels0, and later calls return that same dictionary.
    ''' </summary>
    Public Function GetProgressLevels() As Dictionary(Of Integer, Integer)
        If Progresslevels0 Is Nothing OrElse ProgressStatement <> 0 Then
            Dim namerange As New Dictionary(Of Integer, Integer)
            Dim SQLcmd As New SQLiteCommand("Select ProgressStatement from Versions Where Type = 1 order by ProgressStatement", EstimateConnection)
            If ProgressStatement > 0 Then SQLcmd.CommandText = "Select ProgressStatement from Versions Where Type = 1 AND ProgressStatement < " & ProgressStatement & " order by ProgressStatement"
            Dim da As New SQLiteDataAdapter(SQLcmd)
            Dim dt As New DataTable
            da.Fill(dt)
            For i = 0 To dt.Rows.Count - 1
                If i = 0 Then
                    namerange.Add(1, dt.Rows(i).Item(0))
                Else
                    namerange.Add(0 - dt.Rows.Count + i, dt.Rows(i).Item(0))
                End If
            Next
            If ProgressStatement = 0 Then Progresslevels0 = namerange
            Return namerange
        Else
            Return Progresslevels0
        End If

    End Function

#End Region
End Class

End Namespace

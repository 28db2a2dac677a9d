' Part of the Estimate class that reads version metadata from the SQLite Versions table, relabels
' BoQ rows from numbering rules, and maps between BoQ hex indexes, GUIDs and labels. Nearly every
' query is limited to the ProgressStatement currently open. When that value is 0, three lookups
' are kept in the fields Versionlevels0, ProgressExtensions0 and ExtensionsProgress0 and returned
' on later calls. GetProgressExtensions and GetExtensionsProgess build mirror-image maps between
' statement numbers and "$" extension codes. RenumberBoq rewrites BOQLabel values in a DataSet and
' writes them back in one adapter Update, then triggers minute recalculation and a change event.
#Region "Imports"

Imports System.Data.SQLite
Imports System.IO
Imports EstimateData
Imports UnitDictionary

#End Region ' Imports

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Variables"
#End Region 'Variables

#Region "Version Management"

    ''' <summary>
    ''' Maps each VersionID to its ProgressStatement, in ascending statement order. A duplicate
    ''' VersionID in the table makes Add throw.
    ''' </summary>
    Public Function GetVersionLevels() As Dictionary(Of String, Integer)
        ' The cached dictionary is reused only while no progress statement is open; for any other
        ' statement the table is queried on every call.
        If Versionlevels0 IsNot Nothing AndAlso ProgressStatement = 0 Then Return Versionlevels0
        Dim RestulDict As New Dictionary(Of String, Integer)
        Dim SQLcommand As New SQLiteCommand("Select ProgressStatement, VersionID from Versions order by ProgressStatement", EstimateConnection)
        Dim Dadapter As New SQLiteDataAdapter(SQLcommand)
        Dim Dtable As New DataTable
        Dadapter.Fill(Dtable)
        For I As Integer = 0 To Dtable.Rows.Count - 1
            ' Column 1 (VersionID) becomes the key and column 0 (ProgressStatement) the value,
            ' matching the SELECT order.
            RestulDict.Add(CStr(Dtable.Rows(I).Item(1)), CInt(Dtable.Rows(I).Item(0)))
        Next
        ' The version returned by GetVersionID is always present in the result; if the table has
        ' no row for it, it is given level 0.
        Dim CurrentVersion As String = GetVersionID()
        If Not RestulDict.ContainsKey(CurrentVersion) Then
            RestulDict.Add(CurrentVersion, 0)
        End If
        If ProgressStatement = 0 Then
            Versionlevels0 = RestulDict
        End If
        Return RestulDict
    End Function

    ''' <summary>
    ''' Assigns an extension code to each Type 1 statement. The first row gets "$1", and later rows
    ''' count back from the newest. With four rows, i = 1 gives 1 - 4 = -3, written as "$_3"; the
    ''' rows that follow get "$_2" and "$_1".
    ''' </summary>
    Public Function GetProgressExtensions() As Dictionary(Of Integer, String)
        If ProgressExtensions0 IsNot Nothing AndAlso ProgressStatement = 0 Then Return ProgressExtensions0
        Dim RestulDict As New Dictionary(Of Integer, String)
        Dim SQLcommand As New SQLiteCommand("Select ProgressStatement from Versions Where Type = 1 order by ProgressStatement", EstimateConnection)
        ' With a statement open, only Type 1 statements strictly earlier than it are numbered, so
        ' the codes are relative to the open statement.
        If ProgressStatement > 0 Then SQLcommand.CommandText = "Select ProgressStatement from Versions Where Type = 1 AND ProgressStatement < " & CStr(ProgressStatement) & " order by ProgressStatement"
        Dim Dadapter As New SQLiteDataAdapter(SQLcommand)
        Dim Dtable As New DataTable
        Dadapter.Fill(Dtable)
        For i As Integer = 0 To Dtable.Rows.Count - 1
            If i = 0 Then
                RestulDict.Add(CInt(Dtable.Rows(i).Item(0)), "$1")
            Else
                ' The minus sign of the negative offset becomes an underscore, so every code after
                ' the first has the form "$_n".
                RestulDict.Add(CInt(Dtable.Rows(i).Item(0)), "$" & (0 - Dtable.Rows.Count + i).ToString.Replace("-", "_"))
            End If
        Next
        If ProgressStatement = 0 Then
            ProgressExtensions0 = RestulDict
        End If
        Return RestulDict
    End Function

    ''' <summary>
    ''' The inverse of GetProgressExtensions. The same query and the same code formula are used, so
    ''' both maps agree for a given ProgressStatement.
    ''' </summary>
    Public Function GetExtensionsProgess() As Dictionary(Of String, Integer)
        If ExtensionsProgress0 IsNot Nothing AndAlso ProgressStatement = 0 Then Return ExtensionsProgress0
        Dim RestulDict As New Dictionary(Of String, Integer)
        Dim SQLcommand As New SQLiteCommand("Select ProgressStatement from Versions Where Type = 1 order by ProgressStatement", EstimateConnection)
        If ProgressStatement > 0 Then SQLcommand.CommandText = "Select ProgressStatement from Versions Where Type = 1 AND ProgressStatement < " & CStr(ProgressStatement) & " order by ProgressStatement"
        Dim Dadapter As New SQLiteDataAdapter(SQLcommand)
        Dim Dtable As New DataTable
        Dadapter.Fill(Dtable)
        For i As Integer = 0 To Dtable.Rows.Count - 1
            If i = 0 Then
                RestulDict.Add("$1", CInt(Dtable.Rows(i).Item(0)))
            Else
                RestulDict.Add("$" & (0 - Dtable.Rows.Count + i).ToString.Replace("-", "_"), CInt(Dtable.Rows(i).Item(0)))
            End If
        Next
        ' The empty extension maps to the current ProgressStatement (0 when none is open). It is
        ' added after the loop, so it never collides with a "$" code.
        RestulDict.Add("", ProgressStatement)
        If ProgressStatement = 0 Then
            ExtensionsProgress0 = RestulDict
        End If
        Return RestulDict
    End Function

    ''' <summary>
    ''' Builds one VersionInfo per Versions row, adds a pending entry when the current version is
    ''' not frozen, and returns them re-keyed with 0 first, then the other IDs from highest to
    ''' lowest.
    ''' </summary>
    Public Function GetFullVersionsInfo() As Dictionary(Of Integer, VersionInfo)
        Dim RestulDict As New Dictionary(Of Integer, VersionInfo)
        GetCollectionOfVersions()
        Dim SQLcommand As New SQLiteCommand("Select * from Versions ORDER BY ProgressStatement", EstimateConnection)
        Dim Dadapter As New SQLiteDataAdapter(SQLcommand)
        Dim Dtable As New DataTable
        Dadapter.Fill(Dtable)
        ' Reuses the adapter by changing the text of its SelectCommand. SQLcommand is that same
        ' object, so the second Fill runs the new query.
        SQLcommand.CommandText = "Select DoubleValue, ProgressStatementItBelongs from GlobalVars Where VarName = 'SYS_Version_Frozen'"
        Dim VersionFrozenTable As New DataTable
        Dadapter.Fill(VersionFrozenTable)
        Dim FrozenVersions As New Dictionary(Of Integer, Integer)
        For Each VerFroz As DataRow In VersionFrozenTable.Rows
            ' Only statements whose SYS_Version_Frozen value equals 1 count as frozen. A statement
            ' listed twice with value 1 makes Add throw.
            If VerFroz.Item("Doublevalue") = 1 Then
                FrozenVersions.Add(CInt(VerFroz.Item("ProgressStatementItBelongs")), 0)
            End If
        Next
        Dim IndexLastVersion As Integer = -1
        Dim ProgressCounter As Integer = 0
        Dim FirstVersion As Boolean = True
        For Each VRow As DataRow In Dtable.Rows
            Dim VI As VersionInfo = Nothing
            ' The first Type 1 row is the Estimate with index "0", and later Type 1 rows are
            ' Progress entries numbered 1, 2 and so on. Other types are plain Versions with an
            ' empty index. For example, types 1, 2, 1, 1 give "0", "", "1", "2".
            If VRow.Item("Type") = 1 Then
                If FirstVersion Then
                    VI.Letter = VRow.Item("VersionID").ToString
                    VI.VersionType = TypeOfVersion.Estimate
                    VI.ProgressIndex = ProgressCounter.ToString
                    FirstVersion = False
                Else
                    VI.Letter = VRow.Item("VersionID").ToString
                    VI.VersionType = TypeOfVersion.Progress
                    ProgressCounter += 1
                    VI.ProgressIndex = ProgressCounter.ToString
                End If
            Else
                VI.Letter = VRow.Item("VersionID").ToString
                VI.VersionType = TypeOfVersion.Version
                VI.ProgressIndex = ""
            End If
            ' A converted date whose year is 1900 or earlier is replaced by 1 January 1900, the
            ' same placeholder used for the pending entry's dates.
            Dim TheDate As DateTime = DateTimeFromJulianDay(CDbl(VRow.Item("CreationDate")), 0)
            If TheDate.Year > 1900 Then
                VI.CreationDate = TheDate
            Else
                VI.CreationDate = New Date(1900, 1, 1)
            End If
            TheDate = DateTimeFromJulianDay(CDbl(VRow.Item("ValidationDate")), 0)
            If TheDate.Year > 1900 Then
                VI.ValidationDate = TheDate
            Else
                VI.ValidationDate = New Date(1900, 1, 1)
            End If
            ' Comment2 holds the opening comment and Comment holds the closing one.
            VI.OpeningComment = VRow.Item("Comment2").ToString
            VI.ClosingComment = VRow.Item("Comment").ToString
            VI.UserWhoValidated = VRow.Item("ValidationName").ToString
            VI.ID = CInt(VRow.Item("ProgressStatement"))
            ' After the loop this holds the number of the last row's VersionID letters, and the
            ' pending entry uses it to take the next letter.
            IndexLastVersion = GetColumnAsNumber(VRow.Item("VersionID").ToString)
            If FrozenVersions.ContainsKey(CInt(VRow.Item("ProgressStatement"))) Then FrozenVersions(CInt(VRow.Item("ProgressStatement"))) = IndexLastVersion
            ' Type 2 rows are always marked frozen and keyed 0. Two Type 2 rows, or a Type 2 row
            ' together with a statement-0 row, make the Add below throw on a duplicate key.
            If FrozenVersions.ContainsKey(CInt(VRow.Item("ProgressStatement"))) Or VRow.Item("Type") = 2 Then
                If VRow.Item("Type") = 2 Then
                    VI.ID = 0
                End If
                VI.WasFrozen = True
            Else
                VI.WasFrozen = False
            End If
            RestulDict.Add(VI.ID, VI)
        Next
        ' The pending entry is added only while VersionFrozen is false. Its ID is never set, so it
        ' keeps its default and uses that key, colliding with any existing key 0.
        If Not VersionFrozen Then
            Dim CreationDate As Date = New Date(1900, 1, 1)
            Dim OpeningComment As String = ""
            Dim ClosingComment As String = ""
            Dim VI As VersionInfo = Nothing
            VI.Letter = GetColumnAsLetters(IndexLastVersion + 1)
            Dim GBkDict As Dictionary(Of String, GlobalVarInfo) = GetGlobalVariables(-1)
            ' The date and comments are filled only when Versions is empty. The date comes from
            ' the SYS_File_Creation_Date global if present, otherwise from the file's creation
            ' time on disk.
            If IndexLastVersion = -1 Then
                If GBkDict.ContainsKey("SYS_File_Creation_Date") Then
                    CreationDate = CDate(GBkDict("SYS_File_Creation_Date").Value)
                Else
                    Dim FILInfo As New FileInfo(FullPathOnDisk)
                    CreationDate = FILInfo.CreationTime
                End If
                OpeningComment = "Open version A"
                ' The current Windows user name is stored here and later written into
                ' UserWhoValidated.
                ClosingComment = Environment.UserName
            End If
            ' The pending entry's progress index comes from SYS_CurrentProgressNumber, or is "0"
            ' when that global is missing.
            If GBkDict.ContainsKey("SYS_CurrentProgressNumber") Then
                ProgressCounter = CInt(GBkDict("SYS_CurrentProgressNumber").Value)
                VI.ProgressIndex = ProgressCounter.ToString
            Else
                VI.ProgressIndex = CStr(0)
            End If
            If CreationDate.Year > 1900 Then
                VI.CreationDate = CreationDate
            Else
                VI.CreationDate = New Date(1900, 1, 1)
            End If
            VI.OpeningComment = OpeningComment
            VI.UserWhoValidated = ClosingComment
            VI.VersionType = TypeOfVersion.UnknownYet
            VI.WasFrozen = False
            VI.ValidationDate = New Date(1900, 1, 1)
            RestulDict.Add(VI.ID, VI)
        End If
        Dadapter.Dispose()
        Dtable.Dispose()
        SQLcommand.Dispose()
        ' Keys are taken from loop counters rather than from ArrayOfIDs, so they must be
        ' contiguous: 0..n with a zero, or 1..n without. For keys {0,1,2,3} the insertion order is
        ' 0, 3, 2, 1. A gap in the keys makes RestulDict(I) throw KeyNotFoundException.
        If RestulDict.Count > 0 Then
            Dim ArrayOfIDs As List(Of Integer) = RestulDict.Keys.ToList
            ArrayOfIDs.Sort()
            Dim Restul2Dict As New Dictionary(Of Integer, VersionInfo)
            If RestulDict.ContainsKey(0) Then
                Restul2Dict.Add(0, RestulDict(0))
                For I = ArrayOfIDs.Count - 1 To 1 Step -1
                    Restul2Dict.Add(I, RestulDict(I))
                Next
            Else
                For I = ArrayOfIDs.Count To 1 Step -1
                    Restul2Dict.Add(I, RestulDict(I))
                Next
            End If
            Return Restul2Dict
        Else
            Return RestulDict
        End If

    End Function

#End Region 'Version Management

#Region "Boq Stuff"

    ''' <summary>
    ''' Returns True only when a progress statement is open, the task has a nonzero
    ''' BoQProgressPosOnScreen in it, and more than one BoQ row has that same position. For example,
    ''' position 12.5 stored in statements 3 and 4 gives a count of 2.
    ''' </summary>
    Public Function TaskHasProgressStatement(TaskIndex As String) As Boolean
        If Not IsProgressStatement Then
            Return False
        End If
        Dim SQLCommand As New SQLiteCommand("", EstimateConnection)
        Try
            SQLCommand.CommandText = "Select BoQProgressPosOnScreen from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @TaskIndex"
            SQLCommand.Parameters.AddWithValue("@TaskIndex", TaskIndex)
            Dim Pos As Object = SQLCommand.ExecuteScalar
            ' ExecuteScalar returns Nothing when no row matches and DBNull when the column is
            ' null; both count as having no progress.
            If Pos Is Nothing OrElse IsDBNull(Pos) Then Return False
            Dim nPos As Double = CDbl(Pos)
            If nPos = 0.0 Then
                Return False
            End If
            ' Clears the parameters before the command is reused, so the earlier @TaskIndex
            ' binding does not stay on it.
            SQLCommand.Parameters.Clear()
            ' This count is not limited to one ProgressStatement, so matches in any statement
            ' count.
            SQLCommand.CommandText = "Select count(*) From BoQ Where BoQProgressPosOnScreen = @BoQProgressPosOnScreen"
            SQLCommand.Parameters.AddWithValue("@BoQProgressPosOnScreen", nPos)
            If CInt(SQLCommand.ExecuteScalar) > 1 Then
                Return True
            Else
                Return False
            End If
        Finally
            ' Finally disposes the command on every return path, including the early returns and
            ' any exception.
            SQLCommand.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Relabels BoQ rows in screen order. Eight-slot arrays, indexed by level, hold each level's
    ''' current text and sibling count. Each label is the NB_start prefix plus the current text of
    ''' every level from the starting level down, with the last part replaced by this row's newly
    ''' computed value.
    ''' </summary>
    Public Sub RenumberBoq(NumberingRulesArray As NumberingRules, Optional StartingText As String = "",
                           Optional StartingTaskIndex As String = "") ' This command will renumber according to NumberingRulesArray
        Dim NumberingRulesStartingLevel As Integer = 1
        Dim SDAdapt As SQLiteDataAdapter
        If StartingTaskIndex <> "" Then
            ' In branch mode, the rows are those whose hex index begins with the significant part
            ' of StartingTaskIndex, and numbering starts at that task's level.
            SDAdapt = New SQLiteDataAdapter("Select RowID, BOQHexIndex, BOQPosOnScreen, BOQLabel FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " And BOQHexIndex Like @StartingIndex ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
            SDAdapt.SelectCommand.Parameters.AddWithValue("@StartingIndex", GetSignificantPart(StartingTaskIndex) & "%")
            NumberingRulesStartingLevel = GetLevel(StartingTaskIndex)
        Else
            SDAdapt = New SQLiteDataAdapter("SELECT RowID, BOQHexIndex, BOQPosOnScreen, BOQLabel FROM BoQ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQPosOnScreen >= 0 ORDER BY BOQPosOnScreen, BOQHexIndex", EstimateConnection)
        End If
        ' The builder generates the UPDATE that SDAdapt.Update uses later. The RowID column in the
        ' SELECT identifies each row for it.
        Dim CmdBuilder As New SQLiteCommandBuilder(SDAdapt)

        Dim ds As New DataSet
        SDAdapt.Fill(ds, "BoQ")
        Dim HasBeenChanged As Boolean = False
        ' An empty selection returns at once, without writing or raising any event.
        If ds.Tables("BoQ").Rows.Count = 0 Then
            ds.Dispose()
            SDAdapt.Dispose()
            Exit Sub
        End If
        ' The slots cover levels 0 to 7, so a row whose GetLevel minus one is above 7 would index
        ' outside these arrays.
        Dim CurrentNumbering(7) As String
        Dim CurrentNumberingOccurences(7) As Integer
        Dim s As Integer = 0
        For s = 0 To 7
            CurrentNumbering(s) = ""
            CurrentNumberingOccurences(s) = 0
        Next
        ' The walk stops at the first row whose hex index does not start with the significant part
        ' of the first row's index.
        Dim TeamIndexPart1 As Object = GetSignificantPart(CStr(ds.Tables("BoQ").Rows(0).Item("BOQHexIndex")))
        Dim l As Integer = 0
        Dim OldLevel As Integer = 0
        Dim CurrentTaskIndex As String = ""
        Dim TheNumbering As String = ""
        CurrentNumbering(NumberingRulesStartingLevel) = StartingText
        CurrentNumberingOccurences(NumberingRulesStartingLevel) = 0
        Dim k As Integer = 0
        For k = 0 To ds.Tables("BoQ").Rows.Count - 1
            CurrentTaskIndex = ds.Tables("BoQ").Rows(k).Item("BOQHexIndex")
            ' The row with this fixed index is never relabelled, and it clears StartingText, so
            ' labels after it get no prefix.
            If CurrentTaskIndex = "001000000000000000000000" Then
                StartingText = ""
                Continue For
            ElseIf CurrentTaskIndex = StartingTaskIndex Then
                Continue For
            End If
            If Microsoft.VisualBasic.Left(CurrentTaskIndex, Len(TeamIndexPart1)) <> TeamIndexPart1 Then
                Exit For
            End If
            TheNumbering = ""
            l = GetLevel(CurrentTaskIndex) - 1
            ' Going deeper resets this level and all deeper ones to their NB_Variable seeds with
            ' zero counts. Going back up keeps the counts, so siblings carry on from where they
            ' left off.
            If l > OldLevel Then
                For s = l To 7
                    CurrentNumbering(s) = NumberingRulesArray.NumberingArray(s - 1).NB_Variable
                    CurrentNumberingOccurences(s) = 0
                Next
            End If
            Dim s2 As Integer = 0
            ' The string built here includes this level's previous text, which the Select Case
            ' below trims off and replaces.
            For s2 = NumberingRulesStartingLevel To l
                TheNumbering &= (NumberingRulesArray.NumberingArray(s2 - 1).NB_start & CurrentNumbering(s2))
            Next
            CurrentNumberingOccurences(l) += 1

            ' The rule for level l is at NumberingArray(l - 1), and ThisOcc is the zero-based
            ' position among siblings.
            Dim ThisLevel As Integer = l - 1
            Dim ThisOcc As Integer = CurrentNumberingOccurences(l) - 1
            Dim TheVal As Integer = 0
            Dim LenFixText2 As Integer = 0
            Dim Step_TL As Integer = NumberingRulesArray.NumberingArray(ThisLevel).NB_Pas
            Dim ResultString As String = ""
            Dim UpperRequired As Boolean = NumberingRulesArray.NumberingArray(ThisLevel).NB_Ucase
            Dim LenFixText As Integer = 0
            Dim LenFixedText2 As Integer = NumberingRulesArray.NumberingArray(ThisLevel).NB_start.Length
            Dim NewNumbering As String = TheNumbering
            Dim StartOfCell As String = NumberingRulesArray.NumberingArray(ThisLevel).NB_Variable
            ' For the first row reached by going deeper with an empty prefix, a step of 0 keeps
            ' the value at the seed.
            If l > OldLevel And TheNumbering = "" Then Step_TL = 0
            ' Value = seed + ThisOcc × step. Then NB_start and the previous text are cut from the
            ' end of the prefix. Numeric example: the prefix is "2.02" with NB_start "." and seed
            ' "01", and the third sibling gets 1 + 2 × 1 = 3. Cutting 1 + 2 characters leaves "2",
            ' so the label becomes "2.03".
            Select Case NumberingRulesArray.NumberingArray(ThisLevel).NB_Type
                Case NumberingRules.Type_NB.NB_Roman
                    LenFixText = CurrentNumbering(l).Trim.Length
                    TheVal = RomanToDecimal(StartOfCell)
                    TheVal += ThisOcc * Step_TL
                    ResultString = DecimalToRoman(TheVal)
                    If TheNumbering <> "" And Len(TheNumbering) - LenFixedText2 - LenFixText >= 0 Then NewNumbering = Microsoft.VisualBasic.Left(TheNumbering, Len(TheNumbering) - LenFixedText2 - LenFixText)
                    NewNumbering &= NumberingRulesArray.NumberingArray(ThisLevel).NB_start & ResultString
                Case NumberingRules.Type_NB.NB_Numeric
                    LenFixText = CurrentNumbering(l).Trim.Length
                    TheVal = Val(StartOfCell)
                    TheVal += ThisOcc * Step_TL
                    If NumberingRulesArray.NumberingArray(ThisLevel).NB_Variable.StartsWith("0") Then
                        LenFixText2 = NumberingRulesArray.NumberingArray(ThisLevel).NB_Variable.Length
                        ' A seed with a leading zero sets a fixed width: "01" formats with "D2",
                        ' so 3 becomes "03". The trim length is widened to match.
                        ResultString = TheVal.ToString("D" & Trim(Str(LenFixText2)))
                        If LenFixText2 > LenFixText Then LenFixText = LenFixText2
                    Else
                        ResultString = Trim(Str(TheVal))
                        ' An unpadded result of 0 is written as an empty string.
                        If ResultString = "0" Then ResultString = ""
                    End If
                    If TheNumbering <> "" And Len(TheNumbering) - LenFixedText2 - LenFixText >= 0 Then NewNumbering = Microsoft.VisualBasic.Left(TheNumbering, Len(TheNumbering) - LenFixedText2 - LenFixText)
                    NewNumbering &= NumberingRulesArray.NumberingArray(ThisLevel).NB_start & ResultString
                Case NumberingRules.Type_NB.NB_Text
                    LenFixText = CurrentNumbering(l).Trim.Length
                    ' Letters go through the column-number conversion. Negative values are clamped
                    ' to 0, and the result is lowercased unless NB_Ucase is set.
                    TheVal = GetColumnAsNumber(Microsoft.VisualBasic.UCase(StartOfCell))
                    If TheVal < 0 Then TheVal = 0
                    TheVal += (ThisOcc * Step_TL)
                    ResultString = GetColumnAsLetters(TheVal)
                    If UpperRequired = False Then ResultString = ResultString.ToLower
                    If TheNumbering <> "" And Len(TheNumbering) - LenFixedText2 - LenFixText >= 0 Then NewNumbering = Microsoft.VisualBasic.Left(TheNumbering, Len(TheNumbering) - LenFixedText2 - LenFixText)
                    NewNumbering &= NumberingRulesArray.NumberingArray(ThisLevel).NB_start & ResultString

            End Select
            Dim FinalString As String
            ' Labels longer than 25 characters, including StartingText, are cut to 25.
            If Len(StartingText & NewNumbering) > 25 Then
                FinalString = (StartingText & NewNumbering).Substring(0, 25)
            Else
                FinalString = StartingText & NewNumbering
            End If
            ' Stores this row's own value, without the prefix, so the next sibling trims exactly
            ' its length.
            CurrentNumbering(l) = ResultString
            OldLevel = l
            ' Only rows whose label actually differs are changed, so an unchanged tree causes no
            ' write and no event.
            If ds.Tables("BoQ").Rows(k).Item("BOQLabel") <> FinalString Then
                ds.Tables("BoQ").Rows(k).Item("BOQLabel") = FinalString
                HasBeenChanged = True
            End If
        Next
        ' All changes go to the database in one Update. Minutes that depend on "WBS_Item" are then
        ' checked, and a general change event is raised.
        If HasBeenChanged Then
            SDAdapt.Update(ds, "BoQ")
            Dim MinutesDependancies As New List(Of String)
            MinutesDependancies.Add("WBS_Item")
            CheckMinutesNeedsCalc("", MinutesDependancies, True)
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        End If
        ds.Dispose()
        SDAdapt.Dispose()
    End Sub

#End Region 'Boq Stuff

#Region "Functions that need only the database"

    ''' <summary>
    ''' Returns the GUID only when exactly one row in the current statement has this hex index; no
    ''' match or several matches both give "".
    ''' </summary>
    Public Function GetGuidFromHexIndex(HexID As String) As String ' Gets GUID From HexIndex
        Dim SQLcommand As New SQLiteCommand("Select BOQGuid From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " And BoQHexIndex = @HexID", EstimateConnection)
        SQLcommand.Parameters.AddWithValue("@HexID", HexID)
        Dim SQLDatAdapt As New SQLiteDataAdapter(SQLcommand)
        Dim DT As New DataTable
        SQLDatAdapt.Fill(DT)
        If DT.Rows.Count = 1 Then
            Dim Result As String = DT.Rows(0).Item("BOQGuid")
            SQLDatAdapt.Dispose()
            DT.Dispose()
            SQLcommand.Dispose()
            Return Result
        Else
            SQLDatAdapt.Dispose()
            DT.Dispose()
            SQLcommand.Dispose()
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Warning - this function takes only the significant part of the hexindex to fetch items
    ''' </summary>
    ''' <param name="HexIDOfParentBranch">Hex Index of an item that could be a parent or not</param>
    ''' <returns>All items under the significant part of the hex index at or below the branch level</returns>
    Public Function GetAllGuidsForBranch(HexIDOfParentBranch As String) As Dictionary(Of String, String)
        'This function gets all GUID of a branch and all its childs
        Dim TheIndex As String = GetSignificantPart(HexIDOfParentBranch)
        ' The LIKE prefix is the significant part followed by "%", so the branch row and
        ' everything below it match. The result is keyed by hex index, and a duplicate index in
        ' the statement makes Add throw.
        Dim SQLcommand As New SQLiteCommand("Select BOQGuid, BOQHexIndex From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " And BoQHexIndex LIKE @TheIndex", EstimateConnection)
        SQLcommand.Parameters.AddWithValue("@TheIndex", TheIndex & "%")
        Dim SQLDatAdapt As New SQLiteDataAdapter(SQLcommand)
        Dim DT As New DataTable
        SQLDatAdapt.Fill(DT)
        Dim Results As New Dictionary(Of String, String)
        If DT.Rows.Count > 0 Then
            For Each DR As DataRow In DT.Rows
                Dim TheGuid As String = CStr(DR.Item("BOQGuid"))
                Dim TheHexIndex As String = CStr(DR.Item("BOQHexIndex"))
                Results.Add(TheHexIndex, TheGuid)
            Next
        End If
        SQLDatAdapt.Dispose()
        DT.Dispose()
        SQLcommand.Dispose()
        Return Results
    End Function

    ''' <summary>
    ''' Warning - this function takes only the significant part of the hexindex to fetch items
    ''' </summary>
    ''' <param name="HexIDOfParentBranch">Hex Index of an item that could be a parent or not</param>
    ''' <returns>All items under the significant part of the hex index at or below the branch level</returns>
    Public Function GetAllItemsForBranchByGUIDs(HexIDOfParentBranch As String) As Dictionary(Of String, String)
        'This function gets all GUID of a branch and all its childs
        Dim TheIndex As String = GetSignificantPart(HexIDOfParentBranch)
        ' Same selection as GetAllGuidsForBranch but keyed by GUID with the label as value; a
        ' repeated GUID in the statement makes Add throw.
        Dim SQLcommand As New SQLiteCommand("Select BOQGuid, BOQLabel From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " And BoQHexIndex LIKE @TheIndex", EstimateConnection)
        SQLcommand.Parameters.AddWithValue("@TheIndex", TheIndex & "%")
        Dim SQLDatAdapt As New SQLiteDataAdapter(SQLcommand)
        Dim DT As New DataTable
        SQLDatAdapt.Fill(DT)
        Dim Results As New Dictionary(Of String, String)
        If DT.Rows.Count > 0 Then
            For Each DR As DataRow In DT.Rows
                Dim TheGuid As String = CStr(DR.Item("BOQGuid"))
                Dim TheLabel As String = CStr(DR.Item("BOQLabel"))
                Results.Add(TheGuid, TheLabel)
            Next
        End If
        SQLDatAdapt.Dispose()
        DT.Dispose()
        SQLcommand.Dispose()
        Return Results
    End Function

    ''' <summary>
    ''' Warning - this function takes only the significant part of the hexindex to fetch items
    ''' </summary>
    ''' <param name="HexIDOfParentBranch">Hex Index of an item that could be a parent or not</param>
    ''' <returns>All items under the significant part of the hex index at or below the branch level</returns>
    Public Function GetAllItemsForBranchByHexIndexes(HexIDOfParentBranch As String) As Dictionary(Of String, String)
        Dim TheIndex As String = GetSignificantPart(HexIDOfParentBranch)
        ' Same selection keyed by hex index with the label as value; a repeated hex index makes
        ' Add throw.
        Dim SQLcommand As New SQLiteCommand("Select BOQHexIndex, BOQLabel From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " And BoQHexIndex LIKE @TheIndex", EstimateConnection)
        SQLcommand.Parameters.AddWithValue("@TheIndex", TheIndex & "%")
        Dim SQLDatAdapt As New SQLiteDataAdapter(SQLcommand)
        Dim DT As New DataTable
        SQLDatAdapt.Fill(DT)
        Dim Results As New Dictionary(Of String, String)
        If DT.Rows.Count > 0 Then
            For Each DR As DataRow In DT.Rows
                Dim TheIndex2 As String = CStr(DR.Item("BOQHexIndex"))
                Dim TheLabel As String = CStr(DR.Item("BOQLabel"))
                Results.Add(TheIndex2, TheLabel)
            Next
        End If
        SQLDatAdapt.Dispose()
        DT.Dispose()
        SQLcommand.Dispose()
        Return Results
    End Function

    ''' <summary>
    '''  Will get the HexIndex corresponding to the given Guid in another version
    ''' </summary>
    ''' <param name="TheGuid">This is the GUID to find</param>
    ''' <param name="VersionNumber">This is the version number in which the GUID has to be found</param>
    ''' <returns>Returns the corresponding HexIndex of the item in version number</returns>
    Public Function GetCorrespondingGuidInVersion(TheGuid As String, VersionNumber As Integer) As String
        ' Returns the hex index, not a GUID, of the row carrying this GUID in the given statement;
        ' it returns "" unless exactly one row matches.
        Dim SQLcommand As New SQLiteCommand("Select BoQHexIndex From BoQ Where ProgressStatementItBelongs = " &
                                         VersionNumber.ToString & " AND BOQGuid = @TheGuid", EstimateConnection)
        SQLcommand.Parameters.AddWithValue("@TheGuid", TheGuid)
        Dim SQLDatAdapt As New SQLiteDataAdapter(SQLcommand)
        Dim DT As New DataTable
        SQLDatAdapt.Fill(DT)
        If DT.Rows.Count = 1 Then
            Dim Result As String = CStr(DT.Rows(0).Item("BoQHexIndex"))
            SQLDatAdapt.Dispose()
            DT.Dispose()
            SQLcommand.Dispose()
            Return Result
        Else
            SQLDatAdapt.Dispose()
            DT.Dispose()
            SQLcommand.Dispose()
            Return ""
        End If
    End Function

#End Region 'Functions that need only the database

End Class
End Namespace

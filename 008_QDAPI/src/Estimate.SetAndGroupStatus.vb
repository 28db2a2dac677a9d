' Marks runs of Minutes rows, filtered by the current progress statement and a task index, as sets
' or groups, and reads that structure back. Set structure lives in SetDepth: a header row gets a
' depth and the rows below it get that depth plus one, and QuantityPerUnit can optionally hold
' each child's quantity divided by the header's quantity. Groups live in IsGroupHeader, where 1
' marks a header, 2 a member and 0 neither. The writers check the row range, start an internal
' transaction unless transactions are manual, set the shared mustrecord flag and raise a
' DbaseChanged event, while the readers walk rows by LineNumber to find headers and set ends. When
' QuantityRep is not "Quantity", a view named after the calling method is built with
' CreateMinutesView and queried in place of Minutes.
Imports System.Data.SQLite

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Doubles every single quote so the value can be embedded between single quotes in the SQL
    ''' built below; Nothing becomes an empty string, and for example a'b becomes a''b.
    ''' </summary>
    Private Shared Function SqlTextLiteral(value As String) As String
        ' Content of a single-quoted SQL string literal
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' The header at StartingRow gets SetDepth HeaderDepth and rows StartingRow+1..EndingRow get
    ''' HeaderDepth+1, while HeaderDepth 0 clears the depth on the whole range instead. With
    ''' SetQuantitiesPerUnits, the header's QuantityPerUnit becomes 1 and each child's becomes its
    ''' quantity divided by the header's quantity. Quantities are then rechecked from the header
    ''' through CheckAndAdaptQuantities.
    ''' </summary>
    Public Sub SetStatusOfSet(TaskIndex As String, StartingRow As Integer, EndingRow As Integer, HeaderDepth As Integer, _
                                 Optional ByVal SetQuantitiesPerUnits As Boolean = False)
        ' Handling as new set: delete old set information, if restructured
        ' Set the header row
        ' Handles the relations and quantities in between,with as first argument the progress statement selected

        If StartingRow < 1 Or StartingRow > 9999 Then Throw New QDAPIException(30045, "")
        If EndingRow < 1 Or EndingRow > 9999 Then Throw New QDAPIException(30107, "")
        If StartingRow > EndingRow Then Throw New QDAPIException(30108, "")
        If HeaderDepth < 0 Or HeaderDepth > MaxDepth Then Throw New QDAPIException(30109, "")

        ' Callers that manage their own transactions keep control; otherwise the pending work is
        ' committed and a new internal transaction is started before any row changes.
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("Grouprowsasset")

        ' Set Datawrong Flags for all existing on the set
        Dim WhereFilter As String = String.Format("ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}",
        SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0"))
        ' First of a paired call on the same inclusive range; the matching call near the end
        ' passes this filter again with the fourth and fifth arguments swapped.
        SetDataIsWrongFlags(WhereFilter, True, 1, False, True, Nothing)

        ' One command is reused for every update in this method, including the parameterised
        ' per-row loop further down.
        Dim cmd As SQLiteCommand = GetNewCommand()
        Dim rdr As SQLiteDataReader
        If HeaderDepth > 0 Then
            Dim HeaderQuantity As Double = 0
            ' The header's quantity is read straight from Minutes when QuantityRep names that
            ' column; for any other representation a view called SetStatusOfSet is built that
            ' exposes the QuantityRep column, and the same row is read from it.
            If QuantityRep = "Quantity" Then
                rdr = GetReader(String.Format("SELECT " + QuantityRep + " FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = {1}",
                   SqlTextLiteral(TaskIndex), Format(StartingRow, "0")))
            Else
                Dim ColsToAdd As New Dictionary(Of String, Integer)
                ColsToAdd.Add(QuantityRep, 0)
                CreateMinutesView(ViewType.Normal, ColsToAdd, "SetStatusOfSet", KindAndNames.MnemonicOnly, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)
                rdr = GetReader(String.Format("SELECT " + QuantityRep + " FROM SetStatusOfSet WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = {1}",
                   SqlTextLiteral(TaskIndex), Format(StartingRow, "0")))
            End If
            ' If the header row does not exist, the method returns here, after the first flag call
            ' and without the later flag call, quantity recheck or change event.
            If rdr.HasRows Then
                rdr.Read()
                ' Set headers'setdepth and quantity
                HeaderQuantity = rdr.GetDouble(rdr.GetOrdinal(QuantityRep))
            Else
                rdr.Close()
                Exit Sub
            End If
            rdr.Close()

            ' Start processing
            If SetQuantitiesPerUnits Then
                ' Set header's depth and quantity per unit and calculate quantity per unit for underlying rows
                SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SetDepth = {0}, QuantityPerUnit = 1 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{1}' AND LineNumber = {2}", Format(HeaderDepth, "0"), SqlTextLiteral(TaskIndex), Format(StartingRow, "0")), cmd)
            Else
                ' Set header's depth 
                SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SetDepth = {0} WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{1}' AND LineNumber = {2}", Format(HeaderDepth, "0"), SqlTextLiteral(TaskIndex), Format(StartingRow, "0")), cmd)
            End If
            ' A zero header quantity is treated as 1, so division cannot fail and each child's
            ' QuantityPerUnit equals its own quantity; with a header of 4, a child of 10 gets 2.5.
            If HeaderQuantity = 0 Then HeaderQuantity = 1

            ' QuantityRep is still global
            If SetQuantitiesPerUnits Then
                If QuantityRep = "Quantity" Then
                    ' The ratio is computed inside SQLite in a single UPDATE, with the header
                    ' quantity passed as a parameter.
                    cmd.CommandText = String.Format("UPDATE Minutes SET SetDepth = {0}, QuantityPerUnit = Quantity / @HeaderQuantity WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{1}' AND LineNumber > {2} AND LineNumber <= {3}",
                                 Format(HeaderDepth + 1, "0"), SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0"))
                    Common.AddParameter2Cmd(cmd, "@HeaderQuantity", DbType.Double, 4, HeaderQuantity)
                    cmd.ExecuteNonQuery()

                Else
                    ' Calculate
                    cmd.CommandText = String.Format("Select m.RowID, v." + QuantityRep + " From Minutes m JOIN SetStatusOfSet v ON v.ProgressStatementItBelongs = m.ProgressStatementItBelongs AND v.TaskIndex = m.TaskIndex AND v.LineNumber = m.LineNumber WHERE m.ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND m.TaskIndex = '{0}' AND m.LineNumber > {1} AND m.LineNumber <= {2}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0"))
                    ' Rows and their view quantities are loaded completely into a DataTable first,
                    ' so the same command can then be switched to a per-row UPDATE without an open
                    ' reader on it.
                    Dim Da As New SQLiteDataAdapter(cmd)
                    Dim DTable As New DataTable
                    Da.Fill(DTable)
                    cmd.CommandText = "UPDATE Minutes SET SetDepth = @SetDepth, QuantityPerUnit = @QuantityPerUnit WHERE RowID = @RowID"
                    ' Parameters are added once with placeholder values and only their values are
                    ' replaced for each row in the loop.
                    cmd.Parameters.AddWithValue("@QuantityPerUnit", 1D)
                    cmd.Parameters.AddWithValue("@SetDepth", HeaderDepth + 1)
                    cmd.Parameters.AddWithValue("@RowID", 0L)

                    For Each DRow As DataRow In DTable.Rows
                        ' The second column holds the QuantityRep value from the view; for
                        ' example, 12 with a header quantity of 3 stores 4.
                        cmd.Parameters("@QuantityPerUnit").Value = CDbl(DRow(1)) / HeaderQuantity
                        cmd.Parameters("@RowID").Value = CLng(DRow(0))
                        cmd.ExecuteNonQuery()
                    Next

                End If

            Else
                ' Set childrenrows' depth
                SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SetDepth = {0} WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{1}' AND LineNumber > {2} AND LineNumber <= {3}", Format(HeaderDepth + 1, "0"), SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0")), cmd)
            End If
        Else
            ' With HeaderDepth 0, the header row is included in the range (>= StartingRow), so the
            ' whole span leaves set structure, and per-unit quantities are zeroed too when
            ' requested.
            If SetQuantitiesPerUnits Then
                SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SetDepth = 0, QuantityPerUnit = 0 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0")), cmd)
            Else
                SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SetDepth = 0 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0")), cmd)
            End If
        End If
        ' reset Datawrong Flags for all existing on the set
        SetDataIsWrongFlags(WhereFilter, True, 1, True, False, Nothing)
        ' Passing the header row as both the first and the last row makes CheckAndAdaptQuantities
        ' widen the range itself to the enclosing main header and set end when structure-dependent
        ' handling is active.
        CheckAndAdaptQuantities(TaskIndex, StartingRow, StartingRow)
        ' Every writer in this file sets this shared flag before raising the change event.
        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.RowData, TaskIndex, 0)
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Gives every row in the range, the first one included, the same Depth and clears
    ''' QuantityPerUnit, so no header or child distinction is written. Unlike SetStatusOfSet, it
    ''' runs no quantity recheck afterwards and builds its command directly on EstimateConnection.
    ''' </summary>
    Friend Sub RemoveSetStructure(TaskIndex As String, StartingRow As Integer, EndingRow As Integer, Depth As Integer)
        ' Herewith overriding of an existing Set Structure or of a Grouped Set
        ' We have 3 representations for quantity: Quantity, Local_Calculated_Quantity and Calculated_Result_quantity
        ' Dataminutes has only field Quantity and QuantityPerUnit. Selling Data handles Total_Result_Quantity and Unit_Result_Quantity


        If StartingRow < 1 Or StartingRow > 9999 Then Throw New QDAPIException(30045, "")
        If EndingRow < 1 Or EndingRow > 9999 Then Throw New QDAPIException(30107, "")
        If StartingRow > EndingRow Then Throw New QDAPIException(30108, "")
        If Depth < 0 Or Depth > MaxDepth Then Throw New QDAPIException(30109, "")

        ' Same transaction handling as SetStatusOfSet, under the same internal transaction name.
        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("Grouprowsasset")

        ' Set Datawrong Flags for all existing on the set
        Dim WhereFilter As String = String.Format("ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}",
        SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0"))
        ' Marks the affected range before the depth change; the call after the UPDATE swaps the
        ' fourth and fifth arguments.
        SetDataIsWrongFlags(WhereFilter, True, 1, False, True, Nothing)

        ' Start processing
        Dim cmd As New SQLiteCommand("", EstimateConnection)
        ' Set status of all included rows (depth and no quantity per unit)
        SQLiteExecNonQuery(String.Format("UPDATE Minutes SET SetDepth = " + CStr(Depth) + ", QuantityPerUnit = 0 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " And TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0")), cmd)
        ' reset Datawrong Flags for all existing on the set
        SetDataIsWrongFlags(WhereFilter, True, 1, True, False, Nothing)

        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.RowData, TaskIndex, 0)
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' With Reset False, StartingRow becomes a group header (1) and the following rows up to
    ''' EndingRow become members (2); with Reset True, the whole range returns to 0. No depth is
    ''' checked or written, and the DataIsWrong and SellingDataIsWrong columns are set directly
    ''' rather than through SetDataIsWrongFlags, and they stay at 1 here.
    ''' </summary>
    Public Sub SetStatusOfGroup(TaskIndex As String, StartingRow As Integer, EndingRow As Integer, Reset As Boolean)
        ' Handling as new set: delete old set information, if restructured


        If StartingRow < 1 Or StartingRow > 9999 Then Throw New QDAPIException(30045, "")
        If EndingRow < 1 Or EndingRow > 9999 Then Throw New QDAPIException(30107, "")
        If StartingRow > EndingRow Then Throw New QDAPIException(30108, "")

        ' The command is created before the transaction call and reused by every update below.
        Dim cmd As SQLiteCommand = GetNewCommand()

        If Not TransactionsAreManual Then CommitAndStartInternalTransaction("Grouprowsasgroup")

        If Not Reset Then
            SQLiteExecNonQuery(String.Format("UPDATE Minutes SET IsGroupHeader = 1, DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = {1}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0")), cmd)
            SQLiteExecNonQuery(String.Format("UPDATE Minutes SET IsGroupHeader = 2, DataIsWrong = 1, SellingDataIsWrong = 1  WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber > {1} AND LineNumber <= {2}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0")), cmd)
        Else
            SQLiteExecNonQuery(String.Format("UPDATE Minutes SET IsGroupHeader = 0, DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber >= {1} AND LineNumber <= {2}", SqlTextLiteral(TaskIndex), Format(StartingRow, "0"), Format(EndingRow, "0")), cmd)
        End If
        ' Also flags the row with LineNumber 0 of the same task, whatever range was changed.
        SQLiteExecNonQuery(String.Format("UPDATE Minutes SET DataIsWrong = 1, SellingDataIsWrong = 1 WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = 0", SqlTextLiteral(TaskIndex)), cmd)

        mustrecord = True
        RaiseDbaseChangedEvent(WhatIsChanged.RowData, TaskIndex, 0)
        cmd.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the row's SetDepth, or ModifiedSetDepth when one is given, and for depths of 2 or
    ''' more fills HeaderRow and HeaderQuantity with the nearest row above that has a smaller depth.
    ''' Depth 0 or 1 leaves HeaderRow at -1 and HeaderQuantity at 0. A missing row raises error
    ''' 30110 instead of returning.
    ''' </summary>
    Public Function GetStatusOfSet(TaskIndex As String, Row As Integer,
                                       ByRef HeaderRow As Integer, ByRef QuantityPerUnit As Double, ByRef HeaderQuantity As Double,
                                       Optional ByVal ModifiedSetDepth As Integer = -1) As Integer
        '    ===========================================================================================
        ' For any given row, this procedure tells us if it's element of a set, where the set header is, 
        ' what it's depth is, and what set depth, it's header has
        '    ===========================================================================================
        ' Retrieves setdepth and determines if a set header is involved
        Dim rdr As SQLiteDataReader
        ' ByRef outputs are reset first so that every exit path leaves defined values.
        Dim depth As Integer = 0
        HeaderRow = -1
        QuantityPerUnit = 0
        HeaderQuantity = 0

        rdr = GetReader(String.Format("SELECT SetDepth, QuantityPerUnit FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = {1}",
                        SqlTextLiteral(TaskIndex), Format(Row, "0")))
        If rdr.HasRows Then
            rdr.Read()

            ' ModifiedSetDepth lets a caller evaluate the row as though it had a different depth;
            ' QuantityPerUnit is still read from the stored row.
            If ModifiedSetDepth <> -1 Then depth = ModifiedSetDepth Else depth = rdr.GetByte(rdr.GetOrdinal("SetDepth"))
            QuantityPerUnit = rdr.GetDouble(rdr.GetOrdinal("QuantityPerUnit"))
            rdr.Close()
        Else
            If Not IsNothing(rdr) Then
                If Not rdr.IsClosed Then rdr.Close()
            End If
            GetStatusOfSet = 0
            ' ERROR: NO data: Probably no Current Progress Statement Selected!!!!!!
            Throw New QDAPIException(30110, "")
        End If
        ' Depth 0 means the row is not in a set and depth 1 means it is a top-level header, so
        ' only deeper rows need the upward search.
        If depth < 1 Then
            HeaderRow = -1
            GetStatusOfSet = 0
            HeaderQuantity = 0
        Else
            If depth = 1 Then
                HeaderRow = -1
                GetStatusOfSet = depth
                HeaderQuantity = 0
            Else
                GetStatusOfSet = depth

                Dim cmd As SQLiteCommand = GetNewCommand()
                ' SetDepth = 0 indicates an error condition!!
                If QuantityRep = "Quantity" Then
                    ' Rows above Row are read nearest first, so the loop below meets the immediate
                    ' neighbours before rows further up.
                    cmd.CommandText = String.Format("SELECT LineNumber, SetDepth, " + QuantityRep + ", ReferenceToInternalArticle FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = @TaskIndex AND LineNumber < {0} ORDER BY LineNumber DESC",
                             Format(Row, "0"))
                Else
                    Dim Cols2Add As New Dictionary(Of String, Integer)
                    Cols2Add.Add(QuantityRep, 0)
                    Cols2Add.Add("SetDepth", 0)
                    Cols2Add.Add("ReferenceToInternalArticle", 0)
                    CreateMinutesView(ViewType.Normal, Cols2Add, "GetStatusOfSet", KindAndNames.MnemonicOnly, 60, False, Nothing, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)
                    cmd.CommandText = String.Format("SELECT LineNumber, SetDepth, " + QuantityRep + ", ReferenceToInternalArticle FROM GetStatusOfSet WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = @TaskIndex AND LineNumber < {0} ORDER BY LineNumber DESC",
                             Format(Row, "0"))
                End If
                ' Here the task index is bound as a parameter rather than embedded as a quoted
                ' literal.
                cmd.Parameters.AddWithValue("@TaskIndex", If(TaskIndex, ""))
                rdr = cmd.ExecuteReader()
                cmd.Dispose()

                Dim lastsetdepth As Integer = depth
                Dim possibleheaderdepth As Integer = depth

                ' Walking upward, the search stops when the depth drops by more than one, reaches
                ' 0, or drops onto a row with a non-empty ReferenceToInternalArticle. The first
                ' row shallower than Row is taken as its header. For Row 5 at depth 3 with rows 4,
                ' 3 and 2 at depths 3, 3 and 2, the header is row 2; had row 4 been at depth 1,
                ' the jump would end the search with no header.
                While rdr.Read
                    Dim setdepth As Integer = rdr.GetInt32(rdr.GetOrdinal("SetDepth"))
                    If setdepth < (lastsetdepth - 1) Or setdepth = 0 Then Exit While
                    If setdepth < lastsetdepth AndAlso rdr("ReferenceToInternalArticle").ToString() <> "" Then Exit While
                    If setdepth < possibleheaderdepth Then
                        HeaderRow = rdr.GetInt32(rdr.GetOrdinal("LineNumber"))
                        HeaderQuantity = rdr.GetDouble(rdr.GetOrdinal(QuantityRep))
                        possibleheaderdepth = setdepth
                        Exit While
                    End If
                    lastsetdepth = setdepth

                End While
                rdr.Close()
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the row's IsGroupHeader code (0, 1 or 2). HeaderRow is the row itself for a header,
    ''' or, for a member, the largest LineNumber below it flagged as a header. Unlike
    ''' GetStatusOfSet, a missing row returns 0 with HeaderRow -1 instead of throwing.
    ''' </summary>
    Friend Function GetStatusOfGroup(TaskIndex As String, Row As Integer, ByRef HeaderRow As Integer) As Integer
        ' ===========================================================================================
        ' For any given row, this procedure tells if it's part of a grouped set and if it is, 
        ' returns the row of it's Group header or -1 if not. 
        ' The Group headerrow is or
        ' - the row itself if Row is a Grouped header or 
        ' - it's (nearest) Group header above it
        ' ===========================================================================================
        Dim rdr As SQLiteDataReader
        Dim Maxrow As Object
        Dim GroupHeaderCode As Integer

        HeaderRow = -1
        rdr = GetReader(String.Format("SELECT IsGroupHeader FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = {1}",
                               SqlTextLiteral(TaskIndex), Format(Row, "0")))
        GroupHeaderCode = 0
        If rdr.HasRows Then
            rdr.Read()

            GroupHeaderCode = rdr.GetByte(rdr.GetOrdinal("IsGroupHeader"))
            rdr.Close()
        Else
            If Not IsNothing(rdr) Then
                If Not rdr.IsClosed Then rdr.Close()
            End If
            GetStatusOfGroup = 0
            Exit Function
        End If

        ' For member row 7 with headers at rows 2 and 5, the MAX query below returns 5.
        If GroupHeaderCode = 1 Then
            HeaderRow = Row
            GetStatusOfGroup = 1
        Else
            If GroupHeaderCode = 2 Then
                Dim CMD As SQLiteCommand = GetNewCommand()
                CMD.CommandText = String.Format("SELECT MAX(LineNumber) FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND IsGroupHeader = 1 AND TaskIndex = @TaskIndex AND LineNumber < {0}", Format(Row, "0"))
                CMD.Parameters.AddWithValue("@TaskIndex", If(TaskIndex, ""))
                Maxrow = CMD.ExecuteScalar
                ' MAX over no matching rows gives DBNull, which maps to -1.
                If Not IsDBNull(Maxrow) Then HeaderRow = CInt(Maxrow) Else HeaderRow = -1
                CMD.Dispose()
                ' Line numbers of 0 or less are not accepted as headers.
                If HeaderRow <= 0 Then HeaderRow = -1
                GetStatusOfGroup = 2
            Else
                HeaderRow = -1
                GetStatusOfGroup = 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Scans the rows after RowToStartFrom in ascending order; the first one whose depth is at or
    ''' below DepthOfHeader ends the set, and the line before it is returned. For a start of 10 with
    ''' a header depth of 1 and rows 11, 12 and 13 at depths 2, 2 and 1, the result is 12. With no
    ''' such row, 9999 means the set runs to the end of the task.
    ''' </summary>
    Private Function GetRealLastRowOfSet(taskIndex As String, RowToStartFrom As Integer, DepthOfHeader As Integer, Optional OldSetDepth As Integer = -1) As Integer
        ' Gets the row where the Set DEPTH of given Startingrow is less or equal than given Depth (of header or  above)
        Dim rdr As SQLiteDataReader = GetReader(String.Format("SELECT LineNumber, SetDepth FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber > {1} ORDER BY LineNumber ASC",
                    SqlTextLiteral(taskIndex), Format(RowToStartFrom, "0")))
        If rdr.HasRows Then
            While rdr.Read
                Dim Ln As Integer = rdr.GetInt32(rdr.GetOrdinal("LineNumber"))
                Dim SetDepth As Integer = rdr.GetInt32(rdr.GetOrdinal("SetDepth"))
                If OldSetDepth > -1 AndAlso Ln = RowToStartFrom Then SetDepth = OldSetDepth
                If SetDepth <= DepthOfHeader Then
                    If Ln < RowToStartFrom + 1 Then Ln = RowToStartFrom + 1
                    rdr.Close()
                    Return Ln - 1
                End If
            End While
            rdr.Close()
            Return 9999
        Else
            rdr.Close()
            Return 9999
        End If

    End Function

    ''' <summary>
    ''' Unlike GetStatusOfSet, the upward walk keeps going past the first parent until it reaches a
    ''' depth-1 header, so the outermost header of a nested set is returned. Depth receives the
    ''' row's own depth and DepthHeader the found header's depth. A depth-0 row returns itself with
    ''' both at 0, and a missing row returns -1 with Depth untouched.
    ''' </summary>
    Public Function GetMainHeaderRowOfSet(TaskIndex As String, Row As Integer,
                                              ByRef Depth As Integer, ByRef DepthHeader As Integer,
                                              Optional OldSetDepth As Integer = -1) As Integer
        '    ======================================================================================
        ' ### ByRef Parameters!!! ###
        ' Returns the depth of setdepth and of the set header of the set given row is part of.
        ' When the given row's setdepth is 0, no header is found and the function returns 0
        '    =====================================================================================
        ' Retrieves setdepth and row and determines if a set header  is involved
        Dim rdr As SQLiteDataReader
        Dim setdepth As Integer = 0
        GetMainHeaderRowOfSet = -1
        DepthHeader = 0

        ' A supplied OldSetDepth replaces the database read entirely, so the row is neither looked
        ' up nor checked for existence.
        If OldSetDepth = -1 Then
            rdr = GetReader(String.Format("SELECT SetDepth, QuantityPerUnit FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = '{0}' AND LineNumber = {1}",
                        SqlTextLiteral(TaskIndex), Format(Row, "0")))
            If rdr.HasRows Then
                rdr.Read()
                setdepth = rdr.GetByte(rdr.GetOrdinal("SetDepth"))
                Depth = setdepth
                DepthHeader = setdepth
                GetMainHeaderRowOfSet = Row
                rdr.Close()
                GoTo ReadyToGo
            Else
                If Not IsNothing(rdr) AndAlso Not rdr.IsClosed Then rdr.Close()
                Exit Function
            End If
        Else
            setdepth = OldSetDepth
            Depth = setdepth
            DepthHeader = setdepth
            GetMainHeaderRowOfSet = Row
        End If

ReadyToGo:
        ' A depth-1 row is its own main header, and depth 0 exits with Row already set as the
        ' result.
        If setdepth < 1 Then
            Exit Function
        Else
            If setdepth = 1 Then
                GetMainHeaderRowOfSet = Row
                DepthHeader = setdepth
            Else
                ' Look for nearest header (setdepth -1)
                Dim cmd As SQLiteCommand = GetNewCommand()
                cmd.CommandText = String.Format("SELECT LineNumber, SetDepth, ReferenceToInternalArticle FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = @TaskIndex AND LineNumber < {0} ORDER BY LineNumber DESC",
                             Format(Row, "0"))
                cmd.Parameters.AddWithValue("@TaskIndex", If(TaskIndex, ""))
                rdr = cmd.ExecuteReader()
                cmd.Dispose()

                Dim lastsetdepth As Integer = setdepth
                Dim possibleheaderdepth As Integer = setdepth
                Dim possibleheaderrow As Integer = 0

                ' For Row 8 at depth 3 and rows 7, 6, 5 and 4 at depths 3, 2, 2 and 1, row 6
                ' becomes a candidate, then row 4 replaces it and ends the walk, giving 4 with
                ' DepthHeader 1. If the chain breaks earlier, the last candidate is kept; with
                ' none, Row itself is the result.
                While rdr.Read
                    Dim LN As Integer = rdr.GetInt32(rdr.GetOrdinal("LineNumber"))
                    Dim currentsetdepth As Integer = rdr.GetByte(rdr.GetOrdinal("SetDepth"))
                    If OldSetDepth > -1 Then
                        If LN = Row Then
                            currentsetdepth = OldSetDepth
                        End If
                    End If

                    ' Same stopping rules as GetStatusOfSet: a jump of more than one level, a
                    ' depth of 0, or a drop onto a row referencing an internal article.
                    If currentsetdepth < lastsetdepth - 1 Or currentsetdepth = 0 Then Exit While
                    If currentsetdepth < lastsetdepth AndAlso rdr("ReferenceToInternalArticle").ToString() <> "" Then Exit While
                    If currentsetdepth < possibleheaderdepth Then
                        possibleheaderrow = LN
                        possibleheaderdepth = currentsetdepth
                        If possibleheaderdepth = 1 Then Exit While
                    End If
                    lastsetdepth = currentsetdepth
                End While
                rdr.Close()
                If possibleheaderrow > 0 Then
                    GetMainHeaderRowOfSet = possibleheaderrow
                    DepthHeader = possibleheaderdepth
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' When any of the structure-dependent handling flags is set, the range is widened to whole
    ''' sets and recalculated by AdaptQuantitiesInSets2. Otherwise each set touching the range is
    ''' adapted individually from the bottom up by AdaptQuantitiesInSet, and the result is True if
    ''' any of those calls returned True.
    ''' </summary>
    Public Function CheckAndAdaptQuantities(taskindex As String, firstrow As Integer, lastrow As Integer, Optional NotOutsideGivenRange As Boolean = False) As Boolean
        ' First row must be headerrow of a set or a header row of a sub set
        Dim mustgoon As Boolean

        If mustHandleThroughPut OrElse mustHandleQuantityFactor OrElse mustHandleLocalThroughput _
           OrElse mustHandleFormulaOnQuantity OrElse mustHandleIsHeaderOfSet Then
            Dim level As Integer = 0
            Dim depth As Integer = 0
            Dim frr As Integer = firstrow
            ' Any range other than the full 1..9999 is widened: the start moves to the main header
            ' and the end to where that header's set closes.
            If firstrow > 1 Or lastrow < 9999 Then
                ' Start from the header of the set, if firstrow involved a subset. Otherwise, take firstrow
                frr = GetMainHeaderRowOfSet(taskindex, firstrow, level, depth)
                ' Look for last row of set 
                Dim lrr As Integer = GetRealLastRowOfSet(taskindex, lastrow, depth)
                ' Here level receives the row's depth and depth receives the main header's depth,
                ' so the set end is measured against the header depth.
                Return AdaptQuantitiesInSets2(taskindex, frr, lrr)
            Else
                Return AdaptQuantitiesInSets2(taskindex, 1, 9999)
            End If

        Else
            ' i.e as long as thet structure of the estimate does not change.
            mustgoon = False
            ' Each pass moves lastrow to just above the header found, so a set is handled once; a
            ' row without a header just steps up by one. For firstrow 3 and lastrow 10, with row
            ' 10 at depth 2 under a main header at 6, rows 6..10 are adapted and the walk
            ' continues at 5.
            While lastrow >= firstrow
                Dim d1, d2, headrr As Integer

                ' Look for the set
                d1 = 0
                d2 = 0
                headrr = GetMainHeaderRowOfSet(taskindex, lastrow, d1, d2)
                ' Look for header of current subset
                If d1 > 0 AndAlso headrr > 0 AndAlso AdaptQuantitiesInSet(d2, taskindex, headrr, lastrow, NotOutsideGivenRange) Then
                    mustgoon = True
                End If
                If headrr > 0 Then lastrow = headrr - 1 Else lastrow -= 1
            End While

            Return mustgoon
        End If
    End Function

    ''' <summary>
    ''' With depth 0, the span ends before the next row after row that is in no group; otherwise it
    ''' ends before the next row at or above CurrentDepth. For row 4 at depth 1 with the next such
    ''' row at 9, the result is 8, and with none, 9999.
    ''' </summary>
    Public Function GetLastLineOfSet(ByVal CurrentDepth As Integer, taskindex As String, ByVal row As Integer) As Integer
        Dim Ln As Integer = 0
        Dim transferobject As Object = Nothing
        Dim cmd As SQLiteCommand = GetNewCommand()

        If CurrentDepth = 0 Then
            cmd.CommandText = "SELECT MIN(LineNumber) AS Ln FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = @TaskIndex" &
                              " AND LineNumber >= " & Format(row + 1, "0") & " AND Isgroupheader = 0"
        Else
            cmd.CommandText = "SELECT MIN(LineNumber) AS Ln FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND TaskIndex = @TaskIndex" &
                              " AND LineNumber >= " & Format(row + 1, "0") & " AND SetDepth <= " & Format(CurrentDepth, "0")
        End If
        cmd.Parameters.AddWithValue("@TaskIndex", If(taskindex, ""))
        transferobject = cmd.ExecuteScalar
        ' MIN with no matching rows still returns one row holding NULL, hence the DBNull check.
        If transferobject Is Nothing OrElse IsDBNull(transferobject) Then GetLastLineOfSet = 9999 Else GetLastLineOfSet = CInt(transferobject) - 1
        cmd.Dispose()
    End Function

    ''' <summary>
    ''' Two lookups: the lowest-numbered Minutes row in the fixed task index literal whose
    ''' InternalArticleName matches, then that row's THROUGHPUT_PACE entry in DataMinutesExtended
    ''' keyed by its RowID. If either lookup finds nothing, 1 is returned.
    ''' </summary>
    Private Function GetThroughPutValueFromBase(ReferenceInternalArticle As String) As Double
        Dim cmd1 As SQLiteCommand = GetNewCommand()
        Dim rdr As SQLiteDataReader
        Dim RowID As ULong = 0UL
        ' Get the minutesRowID of the data of the internalarticle 
        cmd1.CommandText = "SELECT RowID FROM Minutes WHERE ProgressStatementItBelongs = " + Format(TheCurrentProgressStatement, "0") + " AND " &
                 " TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND InternalArticleName = @InternalArticleName" &
                 " ORDER BY LineNumber ASC"
        cmd1.Parameters.AddWithValue("@InternalArticleName", If(ReferenceInternalArticle, ""))
        rdr = cmd1.ExecuteReader()
        If rdr.HasRows Then
            rdr.Read()
            ' The Minutes RowID is the key that DataMinutesExtended uses in IDInMinutes.
            RowID = CULng(rdr("RowID"))
            rdr.Close()
        Else
            rdr.Close()
            cmd1.Dispose()
            Return 1
        End If
        ' retrieve the value 
        rdr = GetReader("SELECT NumericValues FROM DataMinutesExtended WHERE IDInMinutes = " + Format(RowID, "0") + " AND " &
                 " ColumnID = 'THROUGHPUT_PACE'")
        If rdr.HasRows Then
            rdr.Read()
            Dim tht As Double = CDbl(rdr("NumericValues"))
            rdr.Close()
            cmd1.Dispose()
            Return tht
        Else
            rdr.Close()
            cmd1.Dispose()
            Return 1
        End If
    End Function

End Class
End Namespace

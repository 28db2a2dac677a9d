' Builds SQLite temporary views over the BoQ table, with one output column for each requested
' field id that the estimate knows about. CreateBoQView walks the field list and looks each id up
' in VarColsMinutes. Depending on the source table it finds, it appends a select expression to q1
' and, when needed, a LEFT JOIN to fromc. Several lists record which aliases are already joined so
' that each join is added only once. After that it adds fixed and workbook-defined WBS variable
' columns and optional Gantt columns, then drops and recreates the view on EstimateConnection.
' CreateMinutesViewPart does the same drop-and-create step with clauses the caller supplies.
Imports Microsoft.VisualBasic

Imports System.Data.SqlClient
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Drawing
Imports LorsaTro.Data
Imports GemBox

Imports DocumentFormat.OpenXml.Wordprocessing


Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Fields: General use, connection to DB"

#End Region

#Region "Create Minute views"
    ''' <summary>
    ''' Drops and recreates a temporary view from parts the caller has already built. Query,
    ''' FromClause and Whereclause are joined with no separators added, so FromClause must begin
    ''' with its own leading space and " FROM ", and Whereclause must carry its own keyword or be
    ''' empty.
    ''' </summary>
    Private Sub CreateMinutesViewPart(ViewName As String, Type As ViewType, FromClause As String, Query As String, Whereclause As String)
        Dim cmd As New SQLiteCommand("DROP VIEW IF EXISTS " & ViewName, EstimateConnection)
        cmd.ExecuteNonQuery()

        ' The view is created as TEMP, so it exists only on EstimateConnection and goes away when
        ' that connection closes. Dropping it first lets the same name be rebuilt with a different
        ' column set.
        cmd.CommandText = "CREATE TEMP VIEW " & ViewName & " AS SELECT " & Query & FromClause & Whereclause
        cmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Builds the select list in q1 and the join chain in fromc. Every BoQ column comes through
    ''' "b.*", and every requested field adds one extra aliased column. The view is replaced only
    ''' after all fields are processed, so an exception while building leaves any earlier view with
    ''' this name in place.
    ''' </summary>
    Public Sub CreateBoQView(ViewName As String, KindAndNames As KindAndNames, fields As List(Of String))
        Dim q1 As String = "b.*", fromc As String
        Dim joinList As New List(Of String)
        ' Holds the column ids whose LIST_ table is already joined under its own name. The
        ' DataBoQFreeCols, DataMinutesExtended and ListBox branches all use it, so a given LIST_
        ' table is joined only once, by whichever field reaches it first.
        Dim joinListBox As New List(Of String)
        ' Holds the column ids whose fallback copy of the LIST_ table (alias "X" & "LIST_" & id)
        ' is already joined. That copy is separate from the main LIST_ join tracked in
        ' joinListBox.
        Dim JoinListBoQ As New List(Of String)
        ' Holds the column ids already joined under the alias "X" & id. The DataBoQFreeCols and
        ' DataMinutesExtended joins share this list, so the first field to use an id decides which
        ' of the two tables that alias points to.
        Dim abr As New List(Of String)
        Dim alias2BoQIndex As New List(Of String)
        fromc = " FROM BoQ b "
        ' Counts the tables in the FROM clause, starting at 1 for BoQ itself. Each added join
        ' increments it, and the total is checked against 64 before the view is created.
        Dim count As Integer = 1
        ' Only one join to the header row of Minutes (Linenumber = 0) is made per view, and mn is
        ' reused by every later DataMinutesExtended join. The first branch to set this flag
        ' therefore decides which ON condition mn gets.
        Dim MinutesAlreadyJoined As Boolean = False

        ' Records the ids already output as columns, so the WBS workbook loop further down does
        ' not add a second column with the same name.
        Dim colsInThisView As New List(Of String)
        For Each c As String In fields
            ' Field ids that are not in VarColsMinutes are silently skipped here. Some of them,
            ' such as "_SourceFile", are picked up later by the WBS variable section.
            If VarColsMinutes.ContainsKey(c) Then
                Dim Col As ColumnDefiner = VarColsMinutes.Item(c)
                Select Case Col.FromWhichTableWBS
                    Case FromWhichTableEnum.Minutes
                        Select Case Col.ColumnId
                            Case "WBS_Level"
                                Dim expr As String = "" ' 2017-12-14
                                ' Derives the outline depth from fixed three-character slices of
                                ' BoQHexindex, starting at positions 4, 7, 10 and so on up to 22.
                                ' A slice at position 4 equal to 'YYY', 'ZZZ' or '000' gives 0.
                                ' Otherwise the first later slice equal to '000' decides the
                                ' level, and 7 is returned if none is. For example, if positions
                                ' 4–6 hold "001", 7–9 hold "002" and 10–12 hold "000", the result
                                ' is 2.
                                expr = "CASE WHEN substr(b.BoQHexindex,4,3) = 'YYY' THEN 0 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,4,3) = 'ZZZ' THEN 0 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,4,3) = '000' THEN 0 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,7,3) = '000' THEN 1 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,10,3) = '000' THEN 2 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,13,3) = '000' THEN 3 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,16,3) = '000' THEN 4 ELSE "
                                expr &= "CASE WHEN substr(b.BoQHexindex,19,3) = '000' THEN 5 ELSE "
                                ' The nine nested CASE expressions need nine END keywords. The
                                ' column is aliased with the requested id c, which here is the
                                ' same string as Col.ColumnId.
                                expr &= "CASE WHEN substr(b.BoQHexindex,22,3) = '000' THEN 6 ELSE 7 " &
                                    "END END END END END END END END END AS " & c
                                q1 &= ", " & expr
                        End Select
                    Case FromWhichTableEnum.WBS
                        Select Case Col.ColumnId
                            ' These BoQ columns are copied unchanged, renamed from their physical
                            ' name HardColumnName to the field id.
                            Case "WBS_InternalQuantity", "WBS_InternalQuantityOptions", "WBS_IsOption", "WBS_HexIndex"
                                q1 &= ", b." & Col.HardColumnName & " as " & Col.ColumnId
                                colsInThisView.Add(Col.ColumnId)
                            ' Any non-zero value, including negative numbers, is normalised to 1
                            ' so the view shows a plain 0/1 flag. A NULL is not equal to 0, so it
                            ' also becomes 1.
                            Case "WBS_IsAMinute", "WBS_ByTotal"
                                q1 &= ", Case When b." & Col.HardColumnName & " = 0 Then 0 Else 1 END as " &
                                    Col.ColumnId ' 20200228
                                colsInThisView.Add(Col.ColumnId)
                        End Select
                    Case FromWhichTableEnum.DataBoQFreeCols
                        ' The free-column table holds one row per BoQ row and column id, so each
                        ' field gets its own aliased join filtered on ColumnID. Without that
                        ' filter, rows belonging to other columns would multiply the BoQ rows.
                        Dim alias1 As String = "X" & Col.ColumnId
                        If Not abr.Contains(Col.ColumnId) Then
                            fromc &= " LEFT JOIN DataBoQFreeCols " & alias1 &
                                " ON b.RowID = " & alias1 & ".IDInBoQ AND " &
                                alias1 & ".ColumnID = '" & Col.ColumnId & "'"
                            abr.Add(Col.ColumnId)
                            count += 1
                        End If
                        ' From here on alias1 names the value column inside the joined row, not
                        ' the table alias.
                        alias1 &= "." & Col.HardColumnName
                        Dim temp As String
                        Select Case Col.FieldFormat
                            Case 3 '  Free text or List
                                Select Case Col.ListBox
                                    Case 0, 1, 2
                                        ' For plain text fields, a missing row falls back to the
                                        ' column's default text. Single quotes in the default are
                                        ' doubled so it stays one SQL literal; a default of it's
                                        ' becomes 'it''s'.
                                        temp = "CASE WHEN " & alias1 &
                                                " IS NULL THEN '" & Replace(Col.DefaultValueTextField, "'", "''") &
                                                "' ELSE " & alias1 & " END AS " & Col.ColumnId
                                    ' For list-backed fields, the stored TextValue is a key, and
                                    ' the LIST_ table for the column maps that key (KindID) to a
                                    ' FullName. KindAndNames chooses how the key and the name are
                                    ' combined.
                                    Case 3, 4, 5 ' "ListBoxListOfChoices", "KeysInSelectedKind", "KeysInOwnedLists"
                                        Select Case KindAndNames
                                            Case Estimate.KindAndNames.NameOnly, Estimate.KindAndNames.FullText
                                                Dim aliasL As String = "LIST_" & Col.ColumnId
                                                ' The join relies on the "X" & ColumnId alias that
                                                ' was joined just above.
                                                If Not joinListBox.Contains(Col.ColumnId) Then
                                                    joinListBox.Add(Col.ColumnId)
                                                    fromc &= " LEFT JOIN " & aliasL &
                                                    " ON X" & Col.ColumnId & ".TextValue = " & aliasL &
                                                    ".KindID"
                                                    count += 1
                                                End If
                                                ' ListBox 3 shows "key  [FullName]", ListBox 4 shows
                                                ' "FullName  [key]". A NULL or empty key gives '',
                                                ' and a key with no match in the list shows the key
                                                ' alone.
                                                If Col.ListBox = 3 Then
                                                    temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                    " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                    " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                    " THEN " & alias1 &
                                                    " ELSE " & alias1 & " || '  [' || " &
                                                    aliasL & ".FullName || ']' END" &
                                                    " END END AS " & Col.ColumnId
                                                ElseIf Col.ListBox = 4 Then
                                                    temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                    " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                    " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                    " THEN " & alias1 &
                                                    " ELSE " & aliasL & ".FullName || '  [' || " &
                                                    alias1 & " || ']' END" &
                                                    " END END AS " & Col.ColumnId
                                                Else
                                                    ' This covers ListBox 5 and any other value that
                                                    ' reaches this point. NameOnly shows just FullName,
                                                    ' or the key when no name is found.
                                                    If KindAndNames = KindAndNames.NameOnly Then
                                                        temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                        " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                        " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                        " THEN " & alias1 &
                                                        " ELSE " & aliasL & ".FullName" &
                                                        " END END END AS " & Col.ColumnId
                                                    Else
                                                        ' Builds a string of 100 spaces. FullName and the
                                                        ' bracketed key are separated by this padding, which
                                                        ' pushes the key far to the right of the visible
                                                        ' text.
                                                        Dim pad As String = " ".PadRight(100)
                                                        temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                        " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                        " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                        " THEN " & alias1 &
                                                        " ELSE " & aliasL & ".FullName || '" & pad & "[' || " &
                                                        alias1 & " || ']' END" &
                                                        " END END END AS " & Col.ColumnId
                                                    End If

                                                End If
                                            ' MnemonicOnly needs no LIST_ join and outputs the raw
                                            ' key, or '' when no row exists.
                                            Case Estimate.KindAndNames.MnemonicOnly
                                                temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                    " ELSE " & alias1 &
                                                    " END AS " & Col.ColumnId
                                        End Select
                                    Case Else
                                        temp = ""
                                End Select
                            Case 2
                                ' Numeric fields fall back to the column's numeric default,
                                ' converted into SQL literal text by Float2SQLString.
                                temp = "CASE WHEN " & alias1 &
                                        " IS NULL THEN " & Float2SQLString(Col.DefaultValueNumericField) &
                                        " ELSE" & " " & alias1 & " END AS " & Col.ColumnId
                            ' A checkbox is shown as 'x' whenever a row exists for this BoQ line,
                            ' whatever value that row holds, and as '' when there is no row.
                            Case 6 ' cas d'une case à cocher
                                temp = "CASE WHEN " & alias1 &
                                        " IS NULL THEN '' ELSE 'x' END AS " & Col.ColumnId
                            Case 4
                                ' Format 4 falls back to the fixed value 2415020.5 instead of the
                                ' column's own default.
                                temp = "CASE WHEN " & alias1 &
                                        " IS NULL THEN 2415020.5 ELSE " & alias1 &
                                        " END AS " & Col.ColumnId
                            Case Else ' date or numeric
                                temp = "CASE WHEN " & alias1 &
                                        " IS NULL THEN " & Float2SQLString(Col.DefaultValueNumericField) &
                                        " ELSE" & " " & alias1 & " END AS " & Col.ColumnId
                        End Select
                        q1 &= ", " & temp
                        colsInThisView.Add(Col.ColumnId)

                    ' Only the Val, Min, Max and Sum summary types read a real value from the
                    ' minutes data. Any other type gets a constant placeholder column in the Else
                    ' branch below.
                    Case FromWhichTableEnum.DataMinutesExtended 'cette partie doit concerner Début et Fin
                        'Minutes
                        If Col.SumType = ColumnDefiner.ESumType.Val OrElse Col.SumType = ColumnDefiner.ESumType.Min OrElse Col.SumType = ColumnDefiner.ESumType.Max OrElse Col.SumType = ColumnDefiner.ESumType.Sum Then
                            Dim alias1 As String = "X" & Col.ColumnId
                            If Not MinutesAlreadyJoined Then
                                ' This links each BoQ row, through BoQLinkedToParent, to the
                                ' minute header row (Linenumber = 0) with the same Taskindex and
                                ' progress statement.
                                fromc &= " Left Join Minutes mn On b.BoQLinkedToParent = mn.Taskindex AND b.ProgressStatementItBelongs = mn.ProgressStatementItBelongs AND mn.Linenumber = 0"
                                MinutesAlreadyJoined = True
                                count += 1
                            End If

                            ' The extended minutes data is keyed by the minute's RowID, not the
                            ' BoQ's, which is why mn must be joined before this alias.
                            If Not abr.Contains(Col.ColumnId) Then
                                fromc &= " LEFT JOIN DataMinutesExtended " & alias1 &
                                " ON mn.RowID = " & alias1 & ".IDInMinutes AND " &
                                alias1 & ".ColumnID = '" & Col.ColumnId & "'"
                                abr.Add(Col.ColumnId)
                                count += 1
                            End If
                            alias1 &= "." & Col.HardColumnName
                            Dim temp As String
                            Select Case Col.FieldFormat
                                Case 3
                                    Select Case Col.ListBox
                                        Case 0, 1, 2
                                            ' Unlike the free-column branch, plain text here falls
                                            ' back to '' rather than to a column default.
                                            temp = "CASE WHEN " & alias1 &
                                                " IS NULL THEN ''" & " ELSE " & alias1 &
                                                " END AS " & Col.ColumnId
                                        Case 3, 4, 5
                                            Select Case KindAndNames
                                                Case Estimate.KindAndNames.NameOnly, Estimate.KindAndNames.FullText
                                                    Dim aliasL As String = "LIST_" & Col.ColumnId
                                                    If Not joinListBox.Contains(Col.ColumnId) Then
                                                        joinListBox.Add(Col.ColumnId)
                                                        fromc &= " LEFT JOIN " & aliasL &
                                                        " ON X" & Col.ColumnId & ".TextValue = " & aliasL &
                                                        ".KindID"
                                                        count += 1
                                                    End If
                                                    If Col.ListBox = 3 Then
                                                        temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                        " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                        " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                        " THEN " & alias1 &
                                                        " ELSE " & alias1 & " || '  [' || " &
                                                        aliasL & ".FullName || ']' END" &
                                                        " END END AS " & Col.ColumnId
                                                    ElseIf Col.ListBox = 4 Then
                                                        temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                        " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                        " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                        " THEN " & alias1 &
                                                        " ELSE " & aliasL & ".FullName || '  [' || " &
                                                        alias1 & " || ']' END" &
                                                        " END END AS " & Col.ColumnId
                                                    Else
                                                        If KindAndNames = KindAndNames.NameOnly Then
                                                            temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                            " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                            " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                            " THEN " & alias1 &
                                                            " ELSE " & aliasL & ".FullName" &
                                                            " END END END AS " & Col.ColumnId
                                                        Else
                                                            Dim pad As String = " ".PadRight(100)
                                                            temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                            " ELSE CASE WHEN " & alias1 & " = '' THEN ''" &
                                                            " ELSE CASE WHEN " & aliasL & ".FullName IS NULL" &
                                                            " THEN " & alias1 &
                                                            " ELSE " & aliasL & ".FullName || '" & pad & "[' || " &
                                                            alias1 & " || ']' END" &
                                                            " END END END AS " & Col.ColumnId
                                                        End If

                                                    End If
                                                Case Estimate.KindAndNames.MnemonicOnly
                                                    temp = "CASE WHEN " & alias1 & " IS NULL THEN ''" &
                                                        " ELSE " & alias1 &
                                                        " END AS " & Col.ColumnId
                                            End Select
                                        Case Else
                                            temp = ""
                                    End Select
                                Case 2
                                    temp = "CASE WHEN " & alias1 &
                                            " IS NULL THEN " & Float2SQLString(Col.DefaultValueNumericField) &
                                            " ELSE" & " " & alias1 & " END AS " & Col.ColumnId
                                Case 4
                                    temp = "CASE WHEN " & alias1 &
                                        " IS NULL THEN 2415020.5" &
                                        " ELSE " & alias1 & " END AS " & Col.ColumnId
                                Case Else
                                    ' Formats other than 2, 3 and 4 add no column at all and skip
                                    ' to the next field.
                                    Continue For
                            End Select
                            q1 &= ", " & temp
                            colsInThisView.Add(Col.ColumnId)
                        Else
                            ' Placeholders keep the column present with the same kind of value: ''
                            ' for text, 2415020.5 for format 4, and 0 otherwise.
                            Select Case Col.FieldFormat
                                Case 3 : q1 &= ", '' AS " & Col.ColumnId
                                Case 4 : q1 &= ", 2415020.5 AS " & Col.ColumnId
                                Case Else : q1 &= ", 0 AS " & Col.ColumnId
                            End Select
                        End If


                    ' A ListBox field shows the name of a list entry. It looks the entry up
                    ' through the column named by HardColumnName and falls back to a second, fixed
                    ' lookup when no entry is found.
                    Case FromWhichTableEnum.ListBox
                        Dim MnemoName As String = "", Mnemo As String = "", X_Mnemo As String = ""
                        Dim NameName As String = "", X_Name As String = ""
                        ' The "$WBS" list is keyed directly by BoQHexIndex. Its fallback copy
                        ' matches KindID = '', so the fallback row, if there is one, is the list
                        ' entry with an empty key.
                        If Col.HardColumnName = "$WBS" Then
                            Mnemo = "LIST_" & Col.HardColumnName
                            X_Mnemo = "X" & Mnemo
                            NameName = Mnemo & "." & Col.ColumnId
                            X_Name = "X" & NameName
                            If Not joinListBox.Contains(Col.HardColumnName) Then
                                joinListBox.Add(Col.HardColumnName)
                                fromc &= " LEFT JOIN " & Mnemo & " ON b.BoQHexIndex = " & Mnemo & ".KindID"
                                count += 1
                            End If
                            If Not JoinListBoQ.Contains(Col.HardColumnName) Then
                                JoinListBoQ.Add(Col.HardColumnName)
                                fromc &= " LEFT JOIN " & Mnemo & " " & X_Mnemo &
                                " ON " & X_Mnemo & ".KindID = ''"
                                count += 1
                            End If
                        Else
                            ' C2 is the source column that holds the key. The lookup uses Item, so
                            ' a HardColumnName that is missing from VarColsMinutes raises an
                            ' exception instead of being skipped.
                            Dim C2 As ColumnDefiner = MyClass.VarColsMinutes.Item(Col.HardColumnName)
                            Select Case C2.FromWhichTable
                                ' Source columns from DataMinutesMT and DataMinutesWF add nothing
                                ' to the view.
                                Case FromWhichTableEnum.DataMinutesMT
                                    Continue For
                                Case FromWhichTableEnum.DataMinutesWF
                                    Continue For
                                Case FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.ListBox, FromWhichTableEnum.DataBoQFreeCols
                                    ' MnemoName reuses the same "X" & id alias as the free-column
                                    ' and extended branches, so a source column that is already
                                    ' joined there is not joined again.
                                    MnemoName = "X" & Col.HardColumnName ' Variable d'abréviation de la table DataMinutes ou BoQFreeCols
                                    Mnemo = "LIST_" & Col.HardColumnName
                                    X_Mnemo = "X" & Mnemo
                                    NameName = Mnemo & "." & Col.ColumnId
                                    X_Name = "X" & NameName
                                    ' V 0.7.2.12
                                    If C2.FromWhichTableWBS = FromWhichTableEnum.DataMinutesExtended Then
                                        If Not MinutesAlreadyJoined Then
                                            fromc &= " Left Join Minutes mn On b.BoQHexindex = mn.Taskindex AND b.ProgressStatementItBelongs = mn.ProgressStatementItBelongs AND mn.Linenumber = 0"
                                            MinutesAlreadyJoined = True
                                            count += 1
                                        End If

                                        If Not abr.Contains(Col.HardColumnName) Then
                                            fromc &= " LEFT JOIN DataMinutesExtended " & MnemoName &
                                            " ON mn.RowID = " & MnemoName & ".IDInMinutes AND " &
                                            MnemoName & ".ColumnID = '" & Col.HardColumnName & "'"
                                            abr.Add(Col.HardColumnName)
                                            count += 1
                                        End If
                                    Else
                                        If Not abr.Contains(Col.HardColumnName) Then
                                            fromc &= " LEFT JOIN DataBoQFreeCols " & MnemoName &
                                            " ON b.RowID = " & MnemoName & ".IDInBoQ AND " &
                                            MnemoName & ".ColumnID = '" & Col.HardColumnName & "'"
                                            abr.Add(Col.HardColumnName)
                                            count += 1
                                        End If
                                    End If

                                    ' The main LIST_ join resolves the stored key of this row to
                                    ' its entry.
                                    If Not joinListBox.Contains(Col.HardColumnName) Then
                                        joinListBox.Add(Col.HardColumnName)
                                        fromc &= " LEFT JOIN " & Mnemo &
                                            " ON " & MnemoName & ".TextValue = " & Mnemo & ".KindID"

                                        count += 1
                                    End If
                                    ' The second copy of the list is joined on the source column's
                                    ' default text, so every BoQ row sees the entry for that
                                    ' default key.
                                    If Not JoinListBoQ.Contains(Col.HardColumnName) Then
                                        JoinListBoQ.Add(Col.HardColumnName)
                                        fromc &= " LEFT JOIN " & Mnemo & " " & X_Mnemo &
                                        " ON " & X_Mnemo & ".KindID = '" & Replace(C2.DefaultValueTextField, "'", "''") & "'"
                                        count += 1
                                    End If
                            End Select

                        End If
                        ' A missing entry for the row's own key falls back to the name from the
                        ' default-key entry. If both are NULL the column is NULL.
                        q1 &= ", CASE WHEN " & NameName & " IS NULL " &
                        "THEN " & X_Name &
                        " ELSE " & NameName & " END AS " & Col.ColumnId
                        colsInThisView.Add(Col.ColumnId)
                End Select
            End If '  If VarColsMinutes.ContainsKey(c) Then

        Next


        ' Now we append the WBS vars
        Dim varColsToAdd As New List(Of String)
        ' These fixed pseudo-fields are added only when the caller asked for them.
        If fields.Contains("_MergingDate") Then varColsToAdd.Add("_MergingDate")
        If fields.Contains("_SourceFile") Then varColsToAdd.Add("_SourceFile")
        If fields.Contains("_Document") Then varColsToAdd.Add("_Document")
        If fields.Contains("_Workbook") Then varColsToAdd.Add("_Workbook")
        ' The two variable-workbook fields are offered only when WhichVersion returns 40.
        If LorsaTro.Common.LicenseVersion.WhichVersion() = 40 Then
            If fields.Contains("_HasWBSVariables") Then varColsToAdd.Add("_HasWBSVariables")
            If fields.Contains("_VariablesWorkbook") Then varColsToAdd.Add("_VariablesWorkbook")
        End If
        If fields.Contains("_TopDownHours") Then varColsToAdd.Add("_TopDownHours")
        If fields.Contains("_TopDownCostOfLabor") Then varColsToAdd.Add("_TopDownCostOfLabor")
        If fields.Contains("_TopDownCostOfNonLabor") Then varColsToAdd.Add("_TopDownCostOfNonLabor")
        If fields.Contains("_TopDownTotalCost") Then varColsToAdd.Add("_TopDownTotalCost")

        ' The worksheet at index 1 of the WBS workbook describes user-defined variables column by
        ' column, starting at column 26.
        If WBSWorkbook IsNot Nothing Then
            Dim bs As IWorksheet = WBSWorkbook.Worksheets(1)
            ' The scan stops at the first column whose row 1 is not numeric, so the variable
            ' columns must be contiguous.
            For k As Integer = 26 To 255
                Dim val As Object = bs.Cells(1, k).Value : If Not IsNumeric(val) Then Exit For
                ' Only columns marked "User" in row 0 with an empty row 8 are considered. Row 7
                ' holds the variable name, which is also used as the ColumnID in DataBoQFreeCols.
                If bs.Cells(0, k).Text = "User" AndAlso bs.Cells(8, k).Text = "" Then
                    ' Names starting with "_", "DESCRIPTION_" or "UNIT_" are excluded; for example
                    ' "UNIT_PRICE" is skipped. Because the check is case-sensitive, a name in
                    ' lowercase is not excluded.
                    Dim h = CStr(bs.Cells(7, k).Value)
                    ' Not internal variables, descriptions and units 2021-07-07
                    If Not h.StartsWith("_") AndAlso
                        Not h.StartsWith("Description".ToUpper & "_") AndAlso
                        Not h.StartsWith("Unit".ToUpper & "_") Then
                        ' But if the same WBS Var has already been added from the BoQ
                        If Not colsInThisView.Contains(h) Then
                            ' A variable becomes a column only if the caller requested it.
                            If fields.Contains(h) Then
                                varColsToAdd.Add(h)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' Every entry adds its own join, with no duplicate check. Each name is distinct in
        ' practice because the fixed names start with "_" and workbook names starting with "_"
        ' were excluded above.
        For Each vc As String In varColsToAdd
            Dim temp As String = ""
            Dim alias1 As String = "X" & vc
            ' Every variable except "_HasWBSVariables" is stored as a row in DataBoQFreeCols under
            ' its own name.
            If vc <> "_HasWBSVariables" Then
                fromc &= " LEFT JOIN DataBoQFreeCols " & alias1 &
                    " ON b.RowID = " & alias1 & ".IDInBoQ AND " &
                    alias1 & ".ColumnID = '" & vc & "'"
            Else
                ' The subquery returns this BoQ row's id only when LocalVars has an entry for it,
                ' so the join finds a row exactly when local variables exist for the line.
                fromc &= " LEFT JOIN LocalVars " & alias1 &
                    " ON b.RowID = (Select " & alias1 & ".IDInWBS From LocalVars WHERE " & alias1 & ".IDInWBS = b.RowID LIMIT 1)"
            End If

            count += 1
            ' Which value column is read and what fallback is used depend on the variable: numeric
            ' values fall back to 0 or 2415020.5, text to '', and document or presence flags
            ' become 'x' or ''.
            Select Case vc
                Case "_MergingDate"
                    alias1 &= ".NumericValues"
                    ' "_MergingDate" uses the same 2415020.5 fallback as format 4 fields.
                    temp = "CASE When " & alias1 & " Is NULL Then 2415020.5 Else " & alias1 & " End As " & vc
                Case "_SourceFile"
                    alias1 &= ".TextValue"
                    temp = "CASE When " & alias1 & " Is NULL Then '' ELSE " & alias1 & " END AS " & vc
                Case "_Document", "_Workbook"
                    alias1 &= ".Anydocument"
                    ' Like a checkbox, this is 'x' whenever a row exists for this BoQ line,
                    ' whatever value that row holds.
                    temp = "CASE WHEN " & alias1 & " IS NULL THEN '' ELSE 'x' END AS " & vc
                Case "_TopDownHours", "_TopDownCostOfLabor", "_TopDownCostOfNonLabor", "_TopDownTotalCost"
                    alias1 &= ".NumericValues"
                    temp = "CASE WHEN " & alias1 & " IS NULL THEN 0 ELSE " & alias1 & " END AS " & vc
                Case "_HasWBSVariables"
                    alias1 &= ".IDInWBS"
                    temp = "CASE WHEN " & alias1 & " IS NULL THEN '' ELSE 'x' END AS " & vc
                Case "_VariablesWorkbook"
                    alias1 &= ".AnyDocument"
                    temp = "CASE WHEN " & alias1 & " IS NULL THEN '' ELSE 'x' END AS " & vc
                ' Workbook variables store either a number or text. UseWhat = 0 selects
                ' NumericValues and any other value selects TextValue, so one column can mix
                ' numbers and text across rows. No row at all gives ''.
                Case Else 'normal numeric or text value
                    Dim tv As String = alias1 & ".TextValue"
                    Dim nv As String = alias1 & ".NumericValues"
                    Dim uw As String = alias1 & ".UseWhat"
                    temp = "CASE WHEN " & uw & " IS NULL THEN '' ELSE " &
                   "CASE WHEN " & uw & "=0 THEN " & nv &
                   " ELSE " & tv & " END END AS " & vc
            End Select
            q1 &= ", " & temp
        Next
        ' When the WBS has a Gantt, each BoQ row is matched to its task by key and progress
        ' statement, and dates missing from the schedule show as 2415020.5.
        If GanttInWBS Then
            fromc &= " LEFT JOIN Gantt g ON b.BoQKeyInGantt = g.KeyInGantt AND b.ProgressStatementItBelongs = g.ProgressStatementItBelongs"
            count += 1
            q1 &= ", CASE WHEN g.StartDate IS NULL THEN 2415020.5 ELSE g.StartDate END AS Gantt_StartDate"
            q1 &= ", CASE WHEN g.EndDate IS NULL THEN 2415020.5 ELSE g.EndDate END AS Gantt_EndDate"
            ' With the compatibility flag set, the stored Duration column is used as is.
            If DisplayOptions.GetFlag(clDisplayOptions.FL.CompatibleWithVersion7_11) Then
                q1 &= ", CASE WHEN g.Duration IS NULL THEN 0 ELSE g.Duration END AS Gantt_Duration"
            Else
                ' Otherwise the duration is computed as EndDate minus StartDate; for example, a
                ' start of 100 and an end of 103.5 give 3.5. A missing EndDate gives 0.
                q1 &= ", CASE WHEN g.EndDate IS NULL THEN 0 ELSE g.EndDate - g.StartDate END AS Gantt_Duration" ' 2020-03-04
            End If


            q1 &= ", CASE WHEN g.TextInGantt IS NULL THEN '' ELSE g.TextInGantt END AS TaskInGantt"
        End If

        ' The message is only a warning shown through MyMsgBoxForAPI. The view is still created
        ' afterwards, with however many tables count reached.
        If count > 64 Then MyMsgBoxForAPI(My.Resources.NumberOfColumnsInWBS, MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))

        ' The Using block disposes the command once both statements have run, including when one
        ' of them throws.
        Using cmd As New SQLiteCommand("DROP VIEW IF EXISTS " & ViewName, EstimateConnection)
        cmd.ExecuteNonQuery()

        ' Because of the leading " FROM BoQ b " in fromc, the statement needs no separator between
        ' the select list and the joins, and it has no WHERE clause, so every BoQ row appears in
        ' the view.
        cmd.CommandText = "CREATE TEMP VIEW " & ViewName & " AS SELECT " & q1 & fromc
        cmd.ExecuteNonQuery()
        End Using

    End Sub

#End Region

End Class

End Namespace

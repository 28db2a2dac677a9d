' Writes a set of column values into one row of an estimate task, and turns display-style values
' into the stored columns they stand for. WriteRowInfo checks the task index and row, can drop
' fields the column definitions or the user profile do not let the caller edit, and then calls
' AdaptVirtualFields, which changes the caller's dictionary in place. After that it writes through
' WriteRowInfoInternal and raises a data-changed event. If asked, it then copies unique-field
' values to other Minutes rows that share the same Reference. Both methods read and update
' EstimateConnection, ProgressStatement and MustCheckKindsAndCurrencies, which they share with the
' rest of the class.
Imports System.Data.SQLite
Imports Qdv.CommonApi
Imports LorsaTro.Data
Imports DocumentFormat.OpenXml
Imports System.Runtime.InteropServices
Imports System.Threading
Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Rewrites fields in place. Keys with no definition in VarColsMinutes are removed. List-style
    ''' values are cut down to their code, and name, kind and percentage columns become their
    ''' underlying column. When TaskIndex is given, some values are swapped for a blank when the
    ''' rows linked to the task already share that value.
    ''' </summary>
    Public Sub AdaptVirtualFields(ByVal fields As Dictionary(Of String, Object),
                                  Optional ByVal TaskIndex As String = "")
        'Compatibility QDP 6.5 and older
        Dim cloneDict As New Dictionary(Of String, Object)(fields)
        Dim c As ColumnDefiner
        ' Loops over a copy of the keys, because the loop adds and removes entries in fields and
        ' that would break a live enumeration.
        For Each key As String In cloneDict.Keys
            If VarColsMinutes.ContainsKey(key) Then
                c = VarColsMinutes(key)
                Select Case True
                    ' Keeps only the text before the first space, e.g. "M01 Steel" becomes "M01".
                    ' A value with no space, or one that starts with a space (pos = 0), is left as
                    ' it is.
                    Case c.ListBox = 3

                        Dim thevalue As String = cloneDict(key)
                        If thevalue <> "" Then
                            Dim pos As Integer = thevalue.IndexOf(" ")
                            If pos > 0 Then
                                thevalue = thevalue.Substring(0, pos)
                                fields(key) = thevalue
                            End If
                        End If

                    ' Keeps the text between the first "[" and the first "]", e.g. "Steel [M01]"
                    ' gives start 7 and end 10, so "M01". Values with no bracket, with "]" before
                    ' "[", or with "[]" stay as they are.
                    Case c.ListBox = 4 Or c.ListBox = 5

                        Dim thevalue As String = cloneDict(key)
                        If thevalue <> "" Then
                            Dim iPrimaParentesi As Integer = thevalue.IndexOf("[") + 1
                            Dim iUltimaTonda As Integer = thevalue.IndexOf("]")
                            If iPrimaParentesi > 0 And iPrimaParentesi < iUltimaTonda Then
                                thevalue = thevalue.Substring(iPrimaParentesi, iUltimaTonda - iPrimaParentesi)
                                fields(key) = thevalue
                            End If
                        End If

                    Case Else

                        Select Case c.HardColumnName
                            ' Fills SetOfFields_KindID from the part before the first space, but
                            ' only when the caller has not already supplied that column. The
                            ' display column is removed either way, so only the ID is written.
                            Case "KindAndNameMT", "KindAndNameWF"
                                Dim colId As String = c.SetOfFields & "_KindID"
                                Dim v As String
                                If Not fields.ContainsKey(colId) Then
                                    v = cloneDict(key)
                                    If v <> "" Then
                                        Dim pos As Integer = v.IndexOf(" ")
                                        If pos > 0 Then v = v.Substring(0, pos)
                                    End If
                                    fields.Add(colId, v)
                                End If
                                fields.Remove(key)

                            ' Same rule as above, but the kind is read from inside the brackets.
                            ' When there are no brackets, the text is looked up as a full name,
                            ' ignoring case, in Material or Workforce.
                            Case "NameAndKindMT", "NameAndKindWF", "FullNameMT", "FullNameWF"
                                Dim colId As String = c.SetOfFields & "_KindID"
                                Dim v As String
                                If Not fields.ContainsKey(colId) Then
                                    v = cloneDict(key)
                                    If v <> "" Then
                                        Dim iPrimaParentesi As Integer = v.IndexOf("[") + 1
                                        Dim iUltimaTonda As Integer = v.IndexOf("]")
                                        If iPrimaParentesi > 0 And iPrimaParentesi < iUltimaTonda Then
                                            v = v.Substring(iPrimaParentesi, iUltimaTonda - iPrimaParentesi)
                                        Else
                                            'It's a custom kind: trying to guess
                                            Dim SQLcomm As New SQLiteCommand("", EstimateConnection)
                                            Select Case c.HardColumnName
                                                Case "NameAndKindMT", "FullNameMT"
                                                    SQLcomm.CommandText = "Select MaterialKindID From Material Where SetOfFields = '" &
                                                    CommonFunctions.SqlEscapeString(c.SetOfFields) &
                                                    "' AND Upper(FullNameMT) = Upper('" & CommonFunctions.SqlEscapeString(v) & "')"
                                                Case Else
                                                    SQLcomm.CommandText = "Select TimeKindID From Workforce Where SetOfFields = '" &
                                                    CommonFunctions.SqlEscapeString(c.SetOfFields) &
                                                    "' AND Upper(FullNameWF) = Upper('" & CommonFunctions.SqlEscapeString(v) & "')"
                                            End Select
                                            ' Returns Nothing when no row matches. If that
                                            ' happens, or the column is null, v stays as the raw
                                            ' text and is stored as the kind ID.
                                            Dim obid As Object = SQLcomm.ExecuteScalar
                                            SQLcomm.Dispose()
                                            If obid IsNot Nothing AndAlso Not IsDBNull(obid) Then
                                                v = obid.ToString
                                            End If
                                        End If
                                    End If
                                    fields.Add(colId, v)
                                End If
                                fields.Remove(key)
                            ' Stores one minus the percentage under the column id with "Pct"
                            ' removed, e.g. CoefficientMTPct = 0.2 gives CoefficientMT = 0.8. The
                            ' value is converted late-bound, so a non-numeric entry throws.
                            Case "CoefficientMTPct", "CoefficientWFPct"
                                Dim colId As String = c.ColumnId.Replace("Pct", "")
                                If Not fields.ContainsKey(colId) Then
                                    Dim v As Double = 1 - cloneDict(key)
                                    fields.Add(colId, v)
                                End If
                                fields.Remove(key)
                        End Select

                End Select

                'If in embedded exexl cell there is the assignment of a unique value, repaint with blank
                If TaskIndex <> "" AndAlso (c.AllowEntryDef And 16) <> 0 Then
                    ' Runs only for a parent task and only for columns with bit 16 set in
                    ' AllowEntryDef. The query reads the minimum and maximum stored value of this
                    ' column across the BoQ rows linked to the task in the current progress
                    ' statement.
                    Dim SQLcomm As New SQLiteCommand("", EstimateConnection)
                    SQLcomm.Parameters.AddWithValue("@TaskIndex", TaskIndex)
                    SQLcomm.Parameters.AddWithValue("@ColumnID", key)
                    Dim da As New SQLiteDataAdapter(SQLcomm)
                    Dim dt As New DataTable
                    Select Case c.FieldFormat
                        Case FieldFormat.aaaATextField
                            ' When Min equals Max, every non-null child value is the same. If that
                            ' shared value equals the new value, the field is set back to the
                            ' column's default instead.
                            If fields(key) <> c.DefaultValueTextField Then
                                SQLcomm.CommandText = "Select Min(TextValue) as MinValue, Max(TextValue) as MaxValue From BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BoQLinkedToParent = @TaskIndex AND ColumnID = @ColumnID"
                                da.Fill(dt)
                                ' An aggregate over no matching rows still returns one row with
                                ' nulls, so a null Min means there are no child values to compare.
                                If dt.Rows.Count = 1 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then
                                    Dim MinValue As String = dt.Rows(0)(0).ToString
                                    Dim MaxValue As String = dt.Rows(0)(1).ToString
                                    If MinValue = MaxValue Then
                                        If MinValue = fields(key) Then fields(key) = c.DefaultValueTextField
                                    End If
                                End If
                            End If
                        Case FieldFormat.aaaFINumericField, FieldFormat.aaaFIFractionField
                            ' Only numeric input is compared, and the comparisons use Object late
                            ' binding against the default and the stored minimum.
                            If IsNumeric(fields(key)) Then
                                If fields(key) <> c.DefaultValueNumericField Then
                                    SQLcomm.CommandText = "Select Min(NumericValues) as MinValue, Max(NumericValues) as MaxValue From BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BoQLinkedToParent = @TaskIndex AND ColumnID = @ColumnID"
                                    da.Fill(dt)
                                    If dt.Rows.Count = 1 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then
                                        Dim MinValue As Double = CDbl(dt.Rows(0)(0))
                                        Dim MaxValue As Double = CDbl(dt.Rows(0)(1))
                                        If MinValue = MaxValue Then
                                            If MinValue = fields(key) Then fields(key) = c.DefaultValueNumericField
                                        End If
                                    End If
                                End If
                            End If
                        ' Dates are stored as numbers. An empty string counts as 1 Jan 1900, and
                        ' any year-1900 date is treated as blank, so it is not checked.
                        Case FieldFormat.aaaFIDateField 'numeric-type
                            Dim cd As Object = fields(key)
                            If TypeOf cd Is String Then
                                If cd = "" Then
                                    cd = New Date(1900, 1, 1)
                                Else
                                    cd = CDate(cd)
                                End If
                            End If
                            Dim cddate As Date = CDate(cd)
                            If cddate.Year <> 1900 Then
                                SQLcomm.CommandText = "Select Min(NumericValues) as MinValue, Max(NumericValues) as MaxValue From BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IDInBoQ Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BoQLinkedToParent = @TaskIndex AND ColumnID = @ColumnID"
                                da.Fill(dt)
                                If dt.Rows.Count = 1 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then
                                    Dim MinValue As Double = CDbl(dt.Rows(0)(0))
                                    Dim MaxValue As Double = CDbl(dt.Rows(0)(1))
                                    If MinValue = MaxValue Then
                                        ' Turns the stored number back into a date and compares
                                        ' both sides as strings. On a match, the field gets the
                                        ' 1900 blank date.
                                        If Common.DateTimeFromJulianDay(MinValue, 0).ToString = cd.ToString Then fields(key) = New Date(1900, 1, 1)
                                    End If
                                End If
                            End If
                    End Select
                    ' Each command, adapter and table made for one key is disposed before the loop
                    ' moves on, because a new set is made for every key.
                    SQLcomm.Dispose()
                    da.Dispose()
                    dt.Dispose()
                ElseIf TaskIndex <> "" AndAlso c.ColumnId = "TaskInGantt" AndAlso Me.GanttFeature = EGantt.WBSAndMinutes AndAlso TypeOf fields(key) Is GanttImage Then
                    Dim gi As GanttImage = fields(key)
                    If gi.Tasks.Count = 1 AndAlso gi.Tasks(0).Percent = 100 Then
                        Dim SQLcomm As New SQLiteCommand("", EstimateConnection)
                        SQLcomm.Parameters.AddWithValue("@TaskIndex", TaskIndex)
                        Dim da As New SQLiteDataAdapter(SQLcomm)
                        Dim dt As New DataTable
                        SQLcomm.CommandText = "Select Min(BoQKeyInGantt) as MinValue, Max(BoQKeyInGantt) as MaxValue From BoQ Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND BoQLinkedToParent = @TaskIndex"
                        da.Fill(dt)
                        If dt.Rows.Count = 1 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then
                            Dim MinValue As String = dt.Rows(0)(0).ToString
                            Dim MaxValue As String = dt.Rows(0)(1).ToString
                            If MinValue = MaxValue AndAlso MinValue = gi.Tasks(0).Key Then fields(key) = Nothing
                        End If
                        SQLcomm.Dispose()
                        da.Dispose()
                        dt.Dispose()
                    End If
                End If

            Else
                ' Keys with no definition in VarColsMinutes are dropped, so only known columns
                ' reach the write.
                fields.Remove(key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the result of WriteRowInfoInternal, or "" when filtering leaves nothing to write.
    ''' MustRepaint is set to True only when other rows were rewritten during unique-field
    ''' synchronization.
    ''' </summary>
    Public Function WriteRowInfo(ByVal fields As Dictionary(Of String, Object),
                                 ByVal taskindex As String,
                                 ByVal row As Integer,
                                 ByVal immediateupdate As Boolean,
                                 Optional ByVal CheckEmbeddedWorkbook As Boolean = True,
                                 Optional ByVal AdaptQuantitiesInSet As Boolean = True,
                                 Optional ByVal SkipNotAllowedFields As Boolean = False,
                                 Optional ByVal ForUpdate As Boolean = False,
                                 Optional ByRef MustRepaint As Boolean = False,
                                 Optional ByVal AdaptUniqueFields As Boolean = False,
                                 Optional ByVal insertingArticlesOrSets As Boolean = False) As String

        'THIS IS NEITHER AGAINST THE API RULES
        'NEITHER REMOVES FIELS NOT VISIBLE BY THE CURRENT USER

        If Len(taskindex) <> 24 Then
            ' The task index must be exactly 24 characters long, otherwise the call fails with
            ' error 30017.
            Throw New QDAPIException(30017, "")
        End If
        ' A row outside 1 to 9999 is refused with error 30034, with the exceptions handled below.
        If row < 1 Or row > 9999 Then
            ' AndAlso binds tighter than OrElse. So the exception applies to row 0 with
            ' EmbeddedExcel as its only field, or to any out-of-range row when
            ' CheckEmbeddedWorkbook is False. Such writes never update immediately.
            If row = 0 AndAlso fields.Count = 1 AndAlso fields.ContainsKey("EmbeddedExcel") OrElse Not CheckEmbeddedWorkbook Then
                immediateupdate = False
            Else
                Throw New QDAPIException(30034, "")
            End If
        End If

        If SkipNotAllowedFields Then
            Dim notAllowedFields As New List(Of String)
            Dim c As ColumnDefiner
            For Each key As String In fields.Keys
                ' Uses VarColsProxy for the column definitions when it is set, and VarColsMinutes
                ' otherwise.
                Dim vc As Dictionary(Of String, ColumnDefiner) = IIf(VarColsProxy Is Nothing, VarColsMinutes, VarColsProxy)
                If vc.ContainsKey(key) Then
                    c = vc(key)
                    ' Columns that are read-only or reserved for the system are dropped, apart
                    ' from a few exceptions. The listed dates and flags are always kept.
                    ' DatabaseSource and DatabasePath follow the user profile, and IsGroupHeader
                    ' is kept only when Common.MustBeSilent is set.
                    If c.AllowEntry = EAllowEntry.xNo OrElse c.ReservedForSystem Then
                        Select Case key
                            Case "ArticleDate", "AlterDate", "LockedStatus", "IMPORTED_REFERENCE", "FreeField"
                                'escludo dai controlli la data di creazione
                            Case "DatabaseSource", "DatabasePath"
                                If Not Me.UserProfile.GetColumnProfile(ESetOfFields.M.ToString, key, "", "").Editable Then
                                    notAllowedFields.Add(key)
                                End If
                            Case "IsGroupHeader"
                                If Not Common.MustBeSilent Then notAllowedFields.Add(key)
                            Case Else
                                notAllowedFields.Add(key)
                        End Select
                    Else
                        ' Columns that accept entry are still dropped if the user profile for set
                        ' M marks them as not editable.
                        If Not Me.UserProfile.GetColumnProfile(ESetOfFields.M.ToString, key, "", "").Editable Then
                            notAllowedFields.Add(key)
                        End If
                    End If
                Else
                    notAllowedFields.Add(key)
                End If
            Next
            Dim s As String
            ' Removal waits until the loop over fields.Keys has finished, because changing the
            ' dictionary during that loop would throw.
            For Each s In notAllowedFields
                fields.Remove(s)
            Next

            ' Returns before any database write or change event when every field was filtered out.
            If fields.Count = 0 Then
                Return ""
            End If
        End If

        ' Always runs, even without filtering, so unknown keys are still removed. Passing the task
        ' index turns on the check against the task's child rows.
        AdaptVirtualFields(fields, taskindex)

        ' A Gantt image field that cannot be adapted stops the write with error 30213.
        If Not AdaptGanttImageField(fields) Then
            Throw New QDAPIException(30213, "")
        End If

        ' Sets the kind-and-currency check flag when a slave-list column or its parent column is
        ' being written. This method only ever sets the flag and never clears it.
        If SlaveLists.Count > 0 AndAlso Not MustCheckKindsAndCurrencies Then
            Dim kvp As String
            For Each kvp In SlaveLists.Keys
                If fields.ContainsKey(kvp) OrElse fields.ContainsKey(SlaveLists(kvp).ParentColumnID) Then
                    MustCheckKindsAndCurrencies = True
                    Exit For
                End If
            Next
        End If

        ' Read after the write as the RowID of the written Minutes row in the unique-field lookup
        ' below.
        Dim LastNewRowID As Long = -1

        Dim res As String = WriteRowInfoInternal(fields, LastNewRowID, taskindex, row, _
                                                 immediateupdate, CheckEmbeddedWorkbook, AdaptQuantitiesInSet, False, ForUpdate,, insertingArticlesOrSets)
        ' Raised after every write that gets past the checks, before any other rows are
        ' synchronized.
        RaiseDbaseChangedEvent(WhatIsChanged.RowData, taskindex, row)

        ' Skipped for row 0, the EmbeddedExcel-only case, because that has no Minutes row to match
        ' on.
        If row <> 0 AndAlso AdaptUniqueFields Then
            'Adapt other estimate rows if required
            Dim uf As New Dictionary(Of String, Object)
            Dim c As ColumnDefiner
            For Each key As String In fields.Keys
                If VarColsMinutes.ContainsKey(key) Then
                    c = VarColsMinutes(key)
                    ' Only columns marked as unique are copied to the rows that share a reference.
                    If c.IsUniqueField Then
                        uf.Add(key, fields(key))
                    End If
                End If
            Next
            If uf.Count > 0 Then
                'update for all the lines with the same reference
                Dim SQLcomm As New SQLiteCommand("Select SYNCHRONIZEWHENUNIQUE, Reference From Minutes Where RowID = " & CStr(LastNewRowID), EstimateConnection)
                Dim da As New SQLiteDataAdapter(SQLcomm)
                Dim dt As New DataTable
                da.Fill(dt)
                Dim rowsToAdapt As New List(Of SynchronizeInfo)
                ' Synchronizes when the global option is on or the row's own flag is 1, and only
                ' when the Reference is not empty.
                If dt.Rows.Count = 1 AndAlso _
                    (EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) OrElse dt.Rows(0)(0) = 1) AndAlso _
                    dt.Rows(0)(1).ToString <> "" Then
                    Dim ref As String = dt.Rows(0)(1)
                    ' With the global option, every row in the current progress statement with the
                    ' same Reference is updated. Without it, only rows whose own flag is 1 are
                    ' updated. The written row is always excluded.
                    If EditingOptions.GetFlag(clEditingOptions.FL.SynchronizeUniqueFieldsForAllRows) Then
                        SQLcomm.CommandText = "Select RowID, TaskIndex, LineNumber From Minutes Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND Reference = '" & ref.Replace("'", "''") & "' AND RowID <> " & CStr(LastNewRowID)
                    Else
                        SQLcomm.CommandText = "Select RowID, TaskIndex, LineNumber From Minutes Where ProgressStatementItBelongs = " & CStr(ProgressStatement) & " AND Reference = '" & ref.Replace("'", "''") & "' AND SYNCHRONIZEWHENUNIQUE = 1 AND RowID <> " & CStr(LastNewRowID)
                    End If
                    dt.Dispose()
                    dt = New DataTable
                    da.Fill(dt)
                    Dim ai As SynchronizeInfo
                    For Each r As DataRow In dt.Rows
                        ' Resets the structure to its default values before filling in the fields
                        ' of this row.
                        ai = Nothing
                        ai.RowID = CLng(r(0))
                        ai.Taskindex = CStr(r(1))
                        ai.LineNumber = CInt(r(2))
                        rowsToAdapt.Add(ai)
                    Next
                End If
                SQLcomm.Dispose()
                da.Dispose()
                dt.Dispose()
                For Each ai As SynchronizeInfo In rowsToAdapt
                    ' Each target row gets its own copy, so columns removed for one row still
                    ' reach the others.
                    Dim ufc As New Dictionary(Of String, Object)(uf)
                    ' Columns listed for that single line by GetReturnColumnIds are taken out and
                    ' not overwritten on that row.
                    Dim rows As Dictionary(Of Integer, List(Of String)) = GetReturnColumnIds(ai.Taskindex, ai.LineNumber, ai.LineNumber, True)
                    If rows.ContainsKey(ai.LineNumber) Then
                        For Each sm As String In rows(ai.LineNumber)
                            If ufc.ContainsKey(sm) Then ufc.Remove(sm)
                        Next
                    End If
                    If ufc.Count > 0 Then
                        ' Writes to the other row by its own RowID without an immediate update,
                        ' raises its change event, and tells the caller to repaint.
                        WriteRowInfoInternal(ufc, ai.RowID, ai.Taskindex, ai.LineNumber, False, CheckEmbeddedWorkbook, AdaptQuantitiesInSet, False, ForUpdate,, insertingArticlesOrSets)
                        RaiseDbaseChangedEvent(WhatIsChanged.RowData, ai.Taskindex, ai.LineNumber)
                        MustRepaint = True
                    End If
                Next
            End If
            ' Afterwards, this row's unique fields are synchronized in Slave mode when it is
            ' flagged for that, or when its Reference or embedded workbook changed.
            If (fields.ContainsKey("SYNCHRONIZEWHENUNIQUE") AndAlso fields("SYNCHRONIZEWHENUNIQUE") = 1) OrElse _
                (fields.ContainsKey("Reference") OrElse fields.ContainsKey("EmbeddedExcel")) Then
                SynchronizeUniqueFields(taskindex, row, row, ESynchroMode.Slave)
            End If
        End If

        ' Returns the result of the main write only; the writes to other rows do not change it.
        Return res
    End Function

End Class
End Namespace

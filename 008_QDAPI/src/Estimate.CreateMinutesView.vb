' Builds the database views that expose an estimate's minutes fields, split by progress level, and
' formats list default values for display. CreateMinutesView sorts the requested fields into
' groups by the level each one maps to. It reads overhead sheets once per nonzero level and passes
' each group to CreateMinutesView1, which may return several view names. It rewrites the caller's
' fields dictionary so that each value becomes an index into the returned ViewInfo list, and it
' keeps the fields listed in ForceInOneView together in one extra view. GetDefaultListValue reads
' a default kind's full name from the matching LIST_ table over the shared EstimateConnection.
Imports System.Data.SQLite
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Shapes
Imports GemBox.Document
Imports GemBox.Document.Tables
Imports System.Transactions
Imports System.Windows.Forms.ColorDialog
Imports LorsaTro.Common
Imports System.Data.Common
Imports System.Security.Cryptography
Imports Stimulsoft.Report
Imports System.Data.OleDb

Namespace QDAPI

    Partial Public Class Estimate
        Implements IDisposable

        ''' <summary>
        ''' Returns the column's default kind as display text, combined with its full name according
        ''' to the column's ListBox mode. Returns an empty string when the column has no default.
        ''' </summary>
        Private Function GetDefaultListValue(coldef As ColumnDefiner, KindAndNames As KindAndNames, Optional OnlyName As Boolean = False, Optional Progress As Integer = 0) As String
            Dim extension As String = ""
            ' A nonzero progress selects the table for that progress, so progress 3 queries
            ' "LIST_" & ColumnId & "$P3".
            If Progress <> 0 Then
                extension = "$P" & Progress.ToString
            End If

            If coldef.DefaultValueTextField = "" Then
                Return ""
            Else
                Dim defaultValue As String = coldef.DefaultValueTextField
                Dim name As String = ""
                Dim objName As Object
                Using cmd As New SQLiteCommand("Select FullName from LIST_" & coldef.ColumnId & extension & " Where KindID = @KindID", EstimateConnection)
                    cmd.Parameters.AddWithValue("@KindID", coldef.DefaultValueTextField)
                    objName = cmd.ExecuteScalar
                End Using
                ' ExecuteScalar gives Nothing when no row matches and DBNull when FullName is
                ' null. In both cases the name stays empty, so modes 3 to 5 still show the
                ' brackets around an empty name.
                If Not IsDBNull(objName) AndAlso objName IsNot Nothing Then
                    name = CStr(objName)
                End If
                Dim Listbox As Integer = coldef.ListBox

                ' In this mode every ListBox value of 2 or more, including 4 and 5, falls back to
                ' the value-then-name layout of case 3.
                If KindAndNames = KindAndNames.AlwaysKindAndNamesForFreeLists AndAlso Listbox >= 2 Then
                    Listbox = 3
                End If

                Select Case Listbox
                    Case 0, 1, 2
                        Return defaultValue
                    Case 3
                        Return defaultValue & "  [" & name & "]"
                    Case 4
                        Return name & "  [" & defaultValue & "]"
                    Case 5
                        If OnlyName Then
                            Return name
                        Else
                            ' PadRight pads a single space out to 100 characters, which pushes the
                            ' bracketed kind far to the right of the name: the name, then 100
                            ' spaces, then [K1].
                            Dim spaces As String = " ".PadRight(100)
                            Return name & spaces & "[" & defaultValue & "]"
                        End If
                    Case Else
                        Return defaultValue
                End Select
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing when view creation is switched off, or when forced fields do not fit in
        ''' one view. Otherwise it returns one ViewInfo per created view, tagged with the progress
        ''' group it belongs to. The caller's fields dictionary is modified in place.
        ''' </summary>
        Public Function CreateMinutesView(Type As ViewType, fields As Dictionary(Of String, Integer), ViewName As String, KindAndNames As KindAndNames,
                                          Optional MaxJoins As Integer = 60,
                                          Optional noDuplicates As Boolean = False,
                                          Optional fieldsNeededInAllViews As List(Of String) = Nothing,
                                          Optional ForceInOneView As Dictionary(Of String, Integer) = Nothing,
                                          Optional usage As ViewUsage = ViewUsage.Normal,
                                          Optional FromBase As Boolean = False,
                                          Optional WhereClause1 As String = "",
                                          Optional WhereClause2 As String = "",
                                          Optional ShowDeletedProgressStatements As Boolean = False,
                                          Optional Collapsed As Boolean = False,
                                          Optional MnemonicOnlyField As String = "",
                                          Optional OnlyDerogations As Boolean = False
                                          ) As List(Of ViewInfo)

            If DoNotCreateMinutesView Then
                Return Nothing
            End If
            Dim ProgressLevels As Dictionary(Of Integer, Integer) = GetProgressLevels()

            Dim fourPL As New Dictionary(Of Integer, Dictionary(Of String, Integer))
            Dim fourPLForced As New Dictionary(Of Integer, Dictionary(Of String, Integer))

            Dim sFourPL As New SortedList(Of Integer, Dictionary(Of String, Integer))
            ' 99 is a sentinel meaning the key is not a minutes field. Such keys are left out of
            ' every group and keep their value in fields.
            For Each key As String In fields.Keys.ToList 'On parcourt tous les champs
                Dim prog As Integer = 99 'On démarre avec une progression élevée -> on passe à suivante
                If VarColsMinutes.ContainsKey(key) Then 'On teste si le champ existe
                    prog = VarColsMinutes(key).ProgressLevel
                    'On récupère la progression
                ElseIf key.Contains("$") Then 'Si clé composée ("_ML01_RC$P1" par exmple)
                    ' The text after the first $ is the progress, with underscores turned into
                    ' minus signs, so a suffix of _2 reads as -2. A non-numeric suffix leaves the
                    ' sentinel in place.
                    Dim strProgress As String = key.Substring(key.IndexOf("$") + 1).Replace("_", "-")
                    If IsNumeric(strProgress) Then 'on teste si on a un champ avec un $ -> on a la progression
                        prog = CInt(strProgress) 'progression
                        ' For a negative progress, the base field's own negative level, if it has
                        ' one, is added, so -2 on a field at level -1 gives -3.
                        If CDbl(strProgress) < 0 Then 'si on a forçage pour un champ "simple"
                            Dim field As String = GetFieldMnemonic(key)
                            If VarColsMinutes.ContainsKey(field) AndAlso VarColsMinutes(field).ProgressLevel < 0 Then
                                prog += VarColsMinutes(field).ProgressLevel
                            End If
                        End If
                    End If
                End If
                If prog <> 99 Then 'on passe à suivante si on a pas de champ de minutes (ou si prog = 99)
                    ' Progress values absent from GetProgressLevels land in group 0.
                    Dim pl As Integer = 0
                    If ProgressLevels.ContainsKey(prog) Then
                        pl = ProgressLevels(prog)
                    End If

                    If Not sFourPL.ContainsKey(pl) Then
                        sFourPL.Add(pl, New Dictionary(Of String, Integer))
                    End If
                    sFourPL(pl).Add(key, fields(key))

                    ' Forced fields also stay in their regular group. Here they are only recorded,
                    ' with a placeholder value, so that the group can be split later.
                    If ForceInOneView IsNot Nothing AndAlso ForceInOneView.ContainsKey(key) Then
                        If Not fourPLForced.ContainsKey(pl) Then
                            fourPLForced.Add(pl, New Dictionary(Of String, Integer))
                        End If
                        fourPLForced(pl).Add(key, 0)
                    End If
                End If
            Next
            ' Group 0 is stored under ProgressStatement and inserted first. The other groups
            ' follow from highest level to lowest, because the sorted list is walked backwards.
            If sFourPL.ContainsKey(0) Then
                fourPL.Add(ProgressStatement, sFourPL(0))
            End If
            For i As Integer = sFourPL.Count - 1 To 0 Step -1
                If sFourPL.Keys(i) <> 0 Then fourPL.Add(sFourPL.Keys(i), sFourPL.Values(i))
            Next

            Dim viewInfos As New List(Of ViewInfo)
            For Each key As Integer In fourPL.Keys
                ' Overhead sheets are read at most once per nonzero key for as long as
                ' OverheadsLoaded remembers it.
                If key <> 0 AndAlso Not OverheadsLoaded.Contains(key) Then
                    OpenAndReadOverheadSheets(False, key)
                    OverheadsLoaded.Add(key)
                End If
                Dim fourPLCopy As New Dictionary(Of String, Integer)(fourPL(key))
                Dim CurViewName As String
                ' With several groups the key is appended to the name, so V with key 2 gives V2. A
                ' single group uses the name unchanged.
                If fourPL.Count > 1 Then CurViewName = ViewName & key.ToString Else CurViewName = ViewName


                Dim cUsage As ViewUsage = usage
                ' Only the ProgressStatement group keeps the calculation usage. Every other group
                ' is built as a normal view.
                If usage = ViewUsage.ForCalculation AndAlso key <> ProgressStatement Then cUsage = ViewUsage.Normal

                Dim curViewNames As List(Of String) = CreateMinutesView1(Type, fourPL(key), CurViewName, KindAndNames, MaxJoins, noDuplicates, fieldsNeededInAllViews, cUsage, FromBase, WhereClause1, WhereClause2, key,
                                                                         ShowDeletedProgressStatements, Collapsed, MnemonicOnlyField, OnlyDerogations)
                Dim oldFieldIndex As Integer
                Dim fieldInView As String
                Dim createdViewName As String

                ' Values read back from the group dictionary are offset by the number of ViewInfo
                ' entries already added, so fields maps each field into the final list. A value of
                ' 1 after two earlier views becomes 3.
                If curViewNames.Count = 1 OrElse Not fourPLForced.ContainsKey(key) Then
                    oldFieldIndex = viewInfos.Count
                    For Each fieldInView In fourPL(key).Keys
                        If fields.ContainsKey(fieldInView) Then fields(fieldInView) = fourPL(key)(fieldInView) + oldFieldIndex
                    Next
                    For Each createdViewName In curViewNames
                        Dim info As New ViewInfo
                        info.ViewName = createdViewName
                        info.Progress = key
                        viewInfos.Add(info)
                    Next
                Else
                    ' Forced fields are built first, under the name with an F suffix. They must
                    ' fit in one view; otherwise the user is alerted and nothing is returned, even
                    ' for groups already processed.
                    Dim curViewNamesForced As List(Of String) = CreateMinutesView1(Type, fourPLForced(key), CurViewName & "F", KindAndNames, MaxJoins, noDuplicates, fieldsNeededInAllViews, cUsage, FromBase, WhereClause1, WhereClause2, key,
                                                                                   ShowDeletedProgressStatements, Collapsed, MnemonicOnlyField, OnlyDerogations)
                    If curViewNamesForced.Count > 1 Then
                        MyMsgBoxForAPI(My.Resources.NumberOfBreakdownFieldsTooHigh, MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
                        Return Nothing
                    End If

                    ' The remaining fields are then built without the forced ones, and the forced
                    ' view name is appended last.
                    For Each fieldForced As String In fourPLForced(key).Keys
                        If fourPLCopy.ContainsKey(fieldForced) Then fourPLCopy.Remove(fieldForced)
                    Next
                    curViewNames = CreateMinutesView1(Type, fourPLCopy, CurViewName, KindAndNames, MaxJoins, noDuplicates, fieldsNeededInAllViews, cUsage, FromBase, WhereClause1, WhereClause2, key,
                                                      ShowDeletedProgressStatements, Collapsed, MnemonicOnlyField, OnlyDerogations)
                    curViewNames.Add(curViewNamesForced(0))

                    oldFieldIndex = viewInfos.Count
                    ' Forced fields point to that last view. With two earlier entries and three
                    ' names here, they get index 4.
                    For Each fieldForced As String In fourPLForced(key).Keys
                        If fields.ContainsKey(fieldForced) Then fields(fieldForced) = oldFieldIndex + curViewNames.Count - 1
                    Next
                    For Each fieldCopy As String In fourPLCopy.Keys
                        fields(fieldCopy) = oldFieldIndex + fourPLCopy(fieldCopy)
                    Next
                    For Each createdViewName In curViewNames
                        Dim info As New ViewInfo
                        info.ViewName = createdViewName
                        info.Progress = key
                        viewInfos.Add(info)
                    Next
                End If

            Next key

            Return viewInfos
        End Function


    End Class

End Namespace

Imports GemBox.Spreadsheet
Imports Helper = Qdv.CommonApi.Helper

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Returns one SELECT over the current progress statement. SumFields are aggregated, Reffields
    ''' become the GROUP BY, and Extrafields, which may be Nothing, are only selected. NeedsFromBase
    ''' is written on every call.
    ''' </summary>
    Private Function CreateQueryForLookup(SumFields As List(Of String), Reffields As List(Of String),
                                          Extrafields As List(Of String),
                                          TakeTreeQuantities As Boolean,
                                          TakeOptions As Boolean,
                                          OverheadMinutes As Boolean,
                                          FromBase As Boolean,
                                          ByRef NeedsFromBase As Boolean) As String
        ' These lists hold aliases and column IDs that are already joined. They keep one join per
        ' data set or list table however many fields use it, since a repeated alias makes the SQL
        ' fail.
        Dim Alreadyadded As New List(Of String)
        ' Each of these arrays holds one list per extension slot. ColJoinList records the column
        ' IDs already joined under their "X" alias. ColJoinLookUp records list tables joined on
        ' their key, ColJoinLookUpPK records list tables joined again on the default key, and
        ' ColJoinLookUpPK1 records list tables joined through the BoQ free column. The first pass
        ' writes ColJoinList and the second pass reads it, which keeps one alias from being joined
        ' twice.
        Dim ColJoinList(MaxViews - 1) As List(Of String)
        Dim ColJoinLookUp(MaxViews - 1) As List(Of String)
        Dim ColJoinLookUpPK(MaxViews - 1) As List(Of String)
        Dim ColJoinLookUpPK1(MaxViews - 1) As List(Of String)
        ' Lets the Gantt LEFT JOIN go in once even when several TaskInGantt expressions are built.
        Dim GanttJoined As Boolean = False
        Dim wff As ColumnDefiner
        ' Set when any expression reads the host line hm. After both passes, this flag adds the hm
        ' join and its WHERE filters.
        Dim fillasIsSpecial As Boolean = False
        ' The four Join lists hold join clauses for the Minutes, material, workforce and
        ' price-list groups. Each is paired with the ToStringListExtra list of the same group, and
        ' the final loop emits the pair together.
        Dim JoinMinutes As New List(Of String)
        Dim JoinMT As New List(Of String)
        Dim JoinWF As New List(Of String)
        Dim JoinPL As New List(Of String)
        ' ColJoinExt and ToStringListExtra1 are the extension-slot counterparts of the Join and
        ' ToStringListExtra lists, holding joins and select items for extended and free columns.
        Dim ColJoinExt(MaxViews - 1) As List(Of String)
        Dim ToStringListExtra As New List(Of String)
        Dim ToStringListExtraMT As New List(Of String)
        Dim ToStringListExtraWF As New List(Of String)
        Dim ToStringListExtraPL As New List(Of String)
        Dim ToStringListExtra1(MaxViews - 1) As List(Of String)
        ' Nothing in this method assigns DiscoveredWBSExtended after this line. Every extended
        ' join and item therefore lands in slot 0, and the final loop runs jp from 0 to 4.
        Dim DiscoveredWBSExtended As Integer = 0
        ' Without these instances, the first Add into slot 0 of any array would fail on Nothing.
        ColJoinExt(0) = New List(Of String)
        ToStringListExtra1(0) = New List(Of String)
        ColJoinList(0) = New List(Of String)
        ColJoinLookUp(0) = New List(Of String)
        ColJoinLookUpPK(0) = New List(Of String)
        ColJoinLookUpPK1(0) = New List(Of String)
        ' NeedsFromBase is set only when DatabaseOfEstimate holds and either a ref field is
        ' Gantt-, WBS- or hosting-oriented or a summed field comes from DataMinutesPL or
        ' DataMinutesWF. It changes the WHERE clause and the coefficient below.
        NeedsFromBase = False


        ' Only an estimate database can set NeedsFromBase from the reference fields, so this loop
        ' is skipped otherwise.
        If DatabaseOfEstimate Then
            For Each Str As String In Reffields
                ' TaskInGantt is tested by name before the VarColsMinutes lookup. It sets
                ' NeedsFromBase only when the Gantt is hosting-oriented.
                If Str = "TaskInGantt" Then
                    If GanttIsHostingOriented Then
                        NeedsFromBase = True
                    End If
                Else

                    ' A reference field missing from VarColsMinutes is ignored here and adds no
                    ' column in the passes below.
                    If VarColsMinutes.ContainsKey(Str) Then
                        wff = VarColsMinutes(Str)
                        If wff.IsWBSOrHostingOriented Then

                            NeedsFromBase = True
                        End If
                    End If
                End If
            Next

        End If

        ' Becomes true as soon as one summed field is neither integer nor numeric. It then
        ' switches every Minutes sum to a Min/Max pair and leaves the weighting coefficient empty.
        Dim NeedsMinMax = False

        ' Summed fields not found in VarColsMinutes are skipped here and in both passes.
        For Each st In SumFields
            If VarColsMinutes.ContainsKey(st) Then
                wff = VarColsMinutes(st)
                ' Text, boolean and every other non-integer, non-numeric format cannot be summed.
                If wff.FieldFormat <> Qdv.CommonApi.FieldFormat.IsInteger AndAlso wff.FieldFormat <> Qdv.CommonApi.FieldFormat.IsNumeric Then
                    NeedsMinMax = True
                End If
                ' Only material-free sets of the price-list and workforce tables force base
                ' reading. Material, extended and Minutes sources leave NeedsFromBase as it is.
                Select Case wff.FromWhichTable
                    Case FromWhichTableEnum.DataMinutesPL, FromWhichTableEnum.DataMinutesWF
                        If DatabaseOfEstimate Then
                            NeedsFromBase = True
                        End If
                    Case Else
                End Select
            End If
        Next

        ' FromBasepart collects the WHERE clause. Each branch below gives a complete clause, and
        ' later steps only append " AND ..." terms to it.
        Dim FromBasepart = ""
        If FromBase Then
            ' Every variant of the WHERE clause limits both tables to the current progress
            ' statement and keeps only lines with LineNumber > 0. FromBase keeps only the all-Y
            ' task index, NeedsFromBase drops it, and only the Guid case keeps lines that
            ' reference an internal article.
            FromBasepart = " WHERE mn.ProgressStatementItBelongs = " & ProgressStatement &
                                      " AND bq.ProgressStatementItBelongs = " & ProgressStatement &
                                    " AND mn.ReferenceToInternalArticle = '' AND mn.LineNumber > 0 AND mn.TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
        Else
            ' Without FromBase but with NeedsFromBase, rows on the all-Y task index are dropped,
            ' the reverse of the FromBase branch above.
            If NeedsFromBase Then
                FromBasepart = " WHERE mn.ProgressStatementItBelongs = " & ProgressStatement &
                                              " AND bq.ProgressStatementItBelongs = " & ProgressStatement &
                                            " AND mn.ReferenceToInternalArticle = '' AND mn.LineNumber > 0 AND mn.TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY'"
            Else
                ' With Guid, lines that reference an internal article are kept, since the clause
                ' omits the ReferenceToInternalArticle test.
                If Reffields.Contains("Guid") Then
                    FromBasepart = " WHERE mn.ProgressStatementItBelongs = " & ProgressStatement &
                                                      " AND bq.ProgressStatementItBelongs = " & ProgressStatement &
                                                      " AND mn.LineNumber > 0 "
                Else
                    ' Default filter: current progress statement, no internal article reference,
                    ' positive line numbers.
                    FromBasepart = " WHERE mn.ProgressStatementItBelongs = " & ProgressStatement &
                                                      " AND bq.ProgressStatementItBelongs = " & ProgressStatement &
                                                    " AND mn.ReferenceToInternalArticle = '' AND mn.LineNumber > 0 "
                End If
            End If
        End If

        ' With Hat but not OverheadMinutes, lines on the all-Z task index are left out. The same
        ' filter is repeated for hm when that join is added.
        If Hat AndAlso Not OverheadMinutes Then
            ' Appended after the branch choice, so it combines with any of the four WHERE
            ' variants.
            FromBasepart = FromBasepart & " AND mn.TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
        End If
        ' The coefficient ends in "*" and sits right before a value expression.
        ' "BoQInternalQuantity * mn.X" therefore multiplies each line by its tree quantity: a line
        ' value of 12.5 under a quantity of 4 adds 50 to the SUM. An empty string means
        ' unweighted.
        Dim CoeffDeclaration0 As String = ""

        ' If any summed field is non-numeric, no weighting coefficient is built. Every summed
        ' value in the query, numeric ones included, then comes out unweighted, and summed Minutes
        ' fields become MIN/MAX pairs as well.
        If Not NeedsMinMax Then

            ' The coefficient is picked from NeedsFromBase, FromBase, TakeTreeQuantities and
            ' TakeOptions in that order of nesting.
            If NeedsFromBase Then
                ' FromBase joins the BASE table as ba, so only this branch can use ba.Quantity.
                If FromBase Then
                    ' With TakeTreeQuantities off, the weight below is the BASE share alone.
                    If TakeTreeQuantities Then

                        If TakeOptions Then
                            ' Weights each line by its share in BASE times the quantity added by
                            ' options. With ba.Quantity 2, mn.Quantity 8, and 10 with options
                            ' against 6 without, the weight is 2/8*4 = 1. A zero mn.Quantity gives
                            ' 0 instead of a division.
                            CoeffDeclaration0 = "(CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity*(BOQInternalQuantityWithOptions-BoQInternalQuantity) END) *"
                        Else
                            ' Weights each line by its BASE share times the tree quantity. With
                            ' ba.Quantity 4, mn.Quantity 2 and BoQInternalQuantity 3, the weight
                            ' is 4/2*3 = 6.
                            CoeffDeclaration0 = "(CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity*BoQInternalQuantity END) *"
                        End If
                    Else
                        ' The BASE share alone, e.g. ba.Quantity 6 over mn.Quantity 3 gives 2. A
                        ' zero mn.Quantity still yields 0.
                        CoeffDeclaration0 = "(CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity END) *"
                    End If
                Else
                    ' Without FromBase there is no ba alias, so only tree quantities can weight
                    ' the values.
                    If TakeTreeQuantities Then

                        If TakeOptions Then
                            ' Without FromBase the tree weight applies directly. If NeedsFromBase
                            ' is set and TakeTreeQuantities is off, the coefficient stays empty.
                            CoeffDeclaration0 = "(BOQInternalQuantityWithOptions-BoQInternalQuantity) *"
                        Else
                            ' Plain tree quantity: a line value of 5 under quantity 3 adds 15.
                            CoeffDeclaration0 = "BoQInternalQuantity *"
                        End If
                    End If
                End If

            Else
                ' Without any base need, values are weighted only when TakeTreeQuantities is set.
                ' Otherwise the coefficient stays empty and values are summed as stored.
                If TakeTreeQuantities Then

                    If TakeOptions Then
                        ' Counts only the quantity added by options, e.g. 10 with options minus 6
                        ' without gives 4. A line value of 5 then adds 20.
                        CoeffDeclaration0 = "(BOQInternalQuantityWithOptions-BoQInternalQuantity) *"
                        ' For an estimate database the weight becomes a CASE on TaskIndex. The
                        ' expression still ends in "*" so it can sit before a value.
                        If DatabaseOfEstimate Then
                            ' Rows on the all-Y task index take their quantity ratio from their
                            ' own columns. Other rows keep the difference between the quantities
                            ' with and without options.
                            CoeffDeclaration0 = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBaseOfOptions/Quantity ELSE (BOQInternalQuantityWithOptions-BoQInternalQuantity) END *"
                        End If
                    Else
                        ' Default tree weight, replaced below for an estimate database.
                        CoeffDeclaration0 = "BoQInternalQuantity *"
                        If DatabaseOfEstimate Then
                            ' The Hat and OverheadMinutes pair decides whether hat quantities join
                            ' the base quantity in the all-Y ratio.
                            If Hat AndAlso OverheadMinutes Then
                                ' With Hat and OverheadMinutes, rows on the all-Y task index add
                                ' QuantityInBaseFromHat to QuantityInBase before dividing, e.g. (4
                                ' + 2) / 3 = 2.
                                CoeffDeclaration0 = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN (QuantityInBase + QuantityInBaseFromHat)/Quantity ELSE BoQInternalQuantity END *"
                            Else
                                ' All-Y rows use their own ratio, e.g. QuantityInBase 6 over
                                ' Quantity 3 gives 2. Other rows keep the tree quantity.
                                CoeffDeclaration0 = "CASE WHEN TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase/Quantity ELSE BoQInternalQuantity END *"
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Fields are visited in the order SumFields, Reffields, Extrafields. A name listed in more
        ' than one of them is visited once per listing.
        Dim AllField = New List(Of String)(SumFields)
        AllField.AddRange(Reffields)
        If Extrafields IsNot Nothing Then
            AllField.AddRange(Extrafields)
        End If


        ' First pass: every field that is not a list lookup adds its select item, plus any join
        ' its source table needs.
        For Each st In AllField


            ' A name with no definition in VarColsMinutes adds nothing to the query.
            If VarColsMinutes.ContainsKey(st) Then
                wff = VarColsMinutes(st)

                ' The source table of the field decides which join group and which select list its
                ' expression goes into.
                Select Case wff.FromWhichTable
                    ' Gantt and tree-table sources add no column here.
                    Case FromWhichTableEnum.Gantt

                    ' Tree-table fields, like Gantt ones, contribute no select item in this query.
                    Case FromWhichTableEnum.TreeTable

                    ' Minutes fields are read from mn, or from the host line hm where FromBase
                    ' requires it. Their items go into the group-0 list.
                    Case FromWhichTableEnum.Minutes
                        ' RowID and the two quantity columns are never selected through this
                        ' branch.
                        If wff.HardColumnName <> "RowID" And wff.ColumnId <> "QuantityInOptions" And wff.ColumnId <> "QuantityInMinutes" Then
                            ' A boolean is 'x' whenever the column holds any non-NULL value, and
                            ' '' for NULL.
                            If wff.FieldFormat = Qdv.CommonApi.FieldFormat.IsBoolean Then
                                ToStringListExtra.Add(", CASE WHEN mn." & wff.HardColumnName & " IS NULL THEN '' ELSE 'x' END AS " & wff.HardColumnName)
                            ElseIf wff.ColumnId = "LineColor" Then
                                ' Maps the letter at position 9 of Freefield to a color code, e.g.
                                ' 'G' gives 2. Any other letter, an empty field or NULL gives 0.
                                Dim ColorDeclaration As String = "CASE WHEN substr(mn.Freefield,9,1) = 'R' THEN 7 ELSE "
                                ColorDeclaration += "CASE WHEN substr(mn.Freefield,9,1) = 'V' THEN 6 ELSE "
                                ColorDeclaration += "CASE WHEN substr(mn.Freefield,9,1) = 'Y' THEN 1 ELSE "
                                ColorDeclaration += "CASE WHEN substr(mn.Freefield,9,1) = 'G' THEN 2 ELSE "
                                ColorDeclaration += "CASE WHEN substr(mn.Freefield,9,1) = 'O' THEN 5 ELSE "
                                ColorDeclaration += "CASE WHEN substr(mn.Freefield,9,1) = 'B' THEN 3 ELSE "
                                ' Seven nested CASE expressions are opened above, so seven ENDs
                                ' close them before the alias.
                                ColorDeclaration = ColorDeclaration & "CASE WHEN substr(mn.Freefield,9,1) = 'P' THEN 4 ELSE 0 END END END END END END END AS " & wff.ColumnId
                                ToStringListExtra.Add(", " & ColorDeclaration)
                            ElseIf wff.ColumnId = "LineTargetValue" Then
                                ' Yields 1 only when position 12 of Freefield is 'X'.
                                ToStringListExtra.Add(", CASE WHEN substr(mn.Freefield,12,1) = 'X' THEN 1 ELSE 0 END AS " & wff.ColumnId)
                            ElseIf wff.ColumnId = "WBS_Level" Then
                                ' The level counts the three-character groups of BoQHexindex from
                                ' position 4 up to the first '000', to a maximum of 7. With '01A'
                                ' at 4-6 and '000' at 7-9 the level is 1. 'YYY' or 'ZZZ' at
                                ' position 4 gives 0.
                                Dim LevelDeclaration As String = "CASE WHEN mn.LineNumber = 0 THEN 0 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,4,3) = 'YYY' THEN 0 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,4,3) = 'ZZZ' THEN 0 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,4,3) = '000' THEN 0 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,7,3) = '000' THEN 1 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,10,3) = '000' THEN 2 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,13,3) = '000' THEN 3 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,16,3) = '000' THEN 4 ELSE "
                                LevelDeclaration += "CASE WHEN substr(bq.BoQHexindex,19,3) = '000' THEN 5 ELSE "
                                ' Ten nested CASE expressions are opened in total, matched by the
                                ' ten ENDs here.
                                LevelDeclaration = LevelDeclaration & "CASE WHEN substr(bq.BoQHexindex,22,3) = '000' THEN 6 ELSE 7 END END END END END END END END END END AS " & wff.ColumnId
                                ToStringListExtra.Add(", " & LevelDeclaration)
                            ElseIf st = "TaskInGantt" Then
                                ' The Gantt join is added once, however many fields need it.
                                Select Case GanttFeature
                                    ' In WBS mode the text always comes from the Gantt task row.
                                    ' It is NULL when no row matches.
                                    Case EGantt.WBS
                                        If Not GanttJoined Then
                                            JoinMinutes.Add(" LEFT JOIN Gantt ON Gantt.KeyInGantt = bq.BoQKeyInGantt AND Gantt.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                                            GanttJoined = True
                                        End If
                                        ToStringListExtra.Add(", Gantt.TextInGantt AS TaskInGantt")
                                    ' In WBS-and-minutes mode the line's own text is preferred,
                                    ' with the Gantt text as fallback.
                                    Case EGantt.WBSAndMinutes
                                        If Not GanttJoined Then
                                            JoinMinutes.Add(" LEFT JOIN Gantt ON Gantt.KeyInGantt = bq.BoQKeyInGantt AND Gantt.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                                            GanttJoined = True
                                        End If
                                        ' With FromBase the text is read from the host line, and
                                        ' fillasIsSpecial makes sure hm is joined.
                                        If FromBase Then
                                            fillasIsSpecial = True
                                            ' The line's own text wins. An empty text falls back
                                            ' to the Gantt task text, and a missing Gantt row
                                            ' gives ''. With FromBase the text comes from the host
                                            ' line hm.
                                            ToStringListExtra.Add(", CASE WHEN hm." & wff.HardColumnName & " = '' THEN CASE WHEN Gantt.TextInGantt IS NULL THEN '' ELSE Gantt.TextInGantt END ELSE hm." & wff.HardColumnName & " END AS " & st)
                                        Else
                                            ToStringListExtra.Add(", CASE WHEN mn." & wff.HardColumnName & " = '' THEN CASE WHEN Gantt.TextInGantt IS NULL THEN '' ELSE Gantt.TextInGantt END ELSE mn." & wff.HardColumnName & " END AS " & st)
                                        End If
                                    ' In any other Gantt mode the Gantt table is not joined, and
                                    ' the line column is returned as stored.
                                    Case Else
                                        ' Only the Minutes mode reads the host line under
                                        ' FromBase. Any other mode reads mn.
                                        If FromBase And GanttFeature = EGantt.Minutes Then
                                            fillasIsSpecial = True
                                            ToStringListExtra.Add(", hm." & wff.HardColumnName & " AS " & wff.HardColumnName)
                                        Else
                                            ToStringListExtra.Add(", mn." & wff.HardColumnName & " AS " & wff.HardColumnName)
                                        End If
                                End Select
                            ElseIf st = "Guid" Then
                                ' Guid returns one row per line with no GROUP BY, so the BoQ row's
                                ' guid is returned alongside.
                                ToStringListExtra.Add(", mn." & wff.HardColumnName & " AS " & wff.HardColumnName)
                                ' Because Guid drops the GROUP BY, bq.BoQGuid can be selected
                                ' without an aggregate.
                                ToStringListExtra.Add(", bq.BoQGuid AS BoQGuid")
                            ElseIf SumFields.Contains(wff.ColumnId) Then
                                ' Under Guid, summed fields are weighted per row but not
                                ' aggregated. Otherwise they become a SUM, or a <name>Min /
                                ' <name>Max pair when NeedsMinMax.
                                If Reffields.Contains("Guid") Then
                                    ' Under Guid each line keeps its own weighted value. A weight
                                    ' of 4 and a value of 12.5 return 50 on that row.
                                    ToStringListExtra.Add(", " & CoeffDeclaration0 & " mn." & wff.HardColumnName & " AS " & wff.HardColumnName)
                                ElseIf NeedsMinMax Then
                                    ' When NeedsMinMax is set, CoeffDeclaration0 is empty, so MIN
                                    ' and MAX compare raw values. The result columns are named
                                    ' with Min and Max suffixes.
                                    ToStringListExtra.Add(", MIN(" & CoeffDeclaration0 & " mn." & wff.HardColumnName & ") AS " & wff.HardColumnName & "Min")
                                    ToStringListExtra.Add(", MAX(" & CoeffDeclaration0 & " mn." & wff.HardColumnName & ") AS " & wff.HardColumnName & "Max")
                                Else
                                    ' Normal case: one weighted SUM per group under the hard
                                    ' column name.
                                    ToStringListExtra.Add(", SUM(" & CoeffDeclaration0 & " mn." & wff.HardColumnName & ") AS " & wff.HardColumnName)
                                End If
                            ElseIf FromBase AndAlso wff.IsWBSOrHostingOriented Then
                                fillasIsSpecial = True
                                ToStringListExtra.Add(", hm." & wff.HardColumnName & " AS " & wff.HardColumnName)
                            Else
                                ' Every other Minutes field is selected as stored. Under a GROUP
                                ' BY, a field that is not in Reffields is not aggregated.
                                ToStringListExtra.Add(", mn." & wff.HardColumnName & " AS " & wff.HardColumnName)
                            End If
                        End If

                    ' WBS fields come from the joined BoQ row bq, which the FROM clause always
                    ' provides.
                    Case FromWhichTableEnum.WBS
                        ' Uses mn.LineNumber, so the flag tells apart rows with line number 0 from
                        ' all other rows.
                        If wff.ColumnId = "WBS_IsAMinute" Then
                            ' Gives 1 for LineNumber 0 and 2 otherwise.
                            ToStringListExtra.Add(", CASE WHEN mn.LineNumber = 0 THEN 1 ELSE 2 END AS " & st)
                        Else
                            ' Any non-zero BoQ value gives 1, e.g. 250 gives 1 and 0 gives 0.
                            If wff.ColumnId = "WBS_ByTotal" Then
                                ' Turns the BoQ column into a 0/1 flag.
                                ToStringListExtra.Add(", CASE WHEN bq." & wff.HardColumnName & " = 0 THEN 0 ELSE 1 END AS " & st)
                            Else
                                ' These columns are aliased by ColumnId, unlike the Minutes
                                ' columns above, which keep their hard name.
                                ToStringListExtra.Add(", bq." & wff.HardColumnName & " AS " & wff.ColumnId)
                            End If
                        End If

                    ' Material fields add their join to JoinMT and their item to
                    ' ToStringListExtraMT, keeping the group's joins and selects together.
                    Case FromWhichTableEnum.DataMinutesMT
                        ' One DataMinutesMT join per SetOfFields, aliased "M" plus the set.
                        ' Several columns of the same set share it.
                        Dim suffix As String = "M" & wff.SetOfFields
                        ' coeff holds the value expression placed in the numeric ELSE branch. It
                        ' is the column itself or its complement, not a weighting factor.
                        Dim coeff As String = ""
                        Dim suffix1 As String = "M" & suffix
                        ' Alreadyadded is shared with the lookup pass, so a lookup on the same set
                        ' reuses this alias.
                        If Not Alreadyadded.Contains(suffix) Then
                            JoinMT.Add(" LEFT JOIN DataMinutesMT " & suffix & " ON mn.RowID = " & suffix & ".IDInMinutes AND " & suffix & ".SetOfFields = '" & wff.SetOfFields & "'")
                            Alreadyadded.Add(suffix)
                        End If

                        If wff.FromWhichTable = FromWhichTableEnum.DataMinutesMT Then
                            Dim HardName As String = wff.HardColumnName

                            Select Case HardName
                                ' The percentage column is the complement of CoefficientMT: a
                                ' stored 0.2 gives 0.8.
                                Case "CoefficientMTPct"
                                    suffix = suffix & ".CoefficientMT"
                                    ' A stored 0.25 thus yields 0.75 wherever coeff is used.
                                    coeff = "(1 - " & suffix & ")"
                                Case Else
                                    suffix = suffix & "." & wff.HardColumnName
                                    coeff = suffix
                            End Select
                        Else

                            suffix = suffix1 & "." & wff.HardColumnName
                            coeff = suffix

                        End If

                        ' The LEFT JOIN leaves NULL when a line has no row for the set. Each
                        ' expression then substitutes the column default: '' for text,
                        ' DefaultValueNumericField otherwise. Summed text fields become a Min/Max
                        ' pair unless Guid is present.
                        Dim SaveFields As String
                        ' Every expression maps NULL from the LEFT JOIN to a default before any
                        ' aggregate, so lines without a row still count with that default.
                        Select Case wff.FieldFormat
                            Case Qdv.CommonApi.FieldFormat.IsText
                                ' Under Guid no GROUP BY is emitted, so text stays a plain per-row
                                ' value.
                                If SumFields.Contains(wff.ColumnId) And Not Reffields.Contains("Guid") Then
                                    SaveFields = "MIN(CASE WHEN " & suffix & " IS NULL THEN '' ELSE " & suffix & " END) AS " & wff.ColumnId & "Min"
                                    SaveFields += ", MAX(CASE WHEN " & suffix & " IS NULL THEN '' ELSE " & suffix & " END) AS " & wff.ColumnId & "Max"
                                Else
                                    SaveFields = "CASE WHEN " & suffix & " IS NULL THEN '' ELSE " & suffix & " END AS " & wff.ColumnId
                                End If
                            Case Qdv.CommonApi.FieldFormat.IsNumeric
                                ' Numeric values are the only ones where coeff, and so the
                                ' percentage complement, is used.
                                If SumFields.Contains(wff.ColumnId) Then

                                    If Reffields.Contains("Guid") Then
                                        If (wff.FromWhichTable = FromWhichTableEnum.VirtualMT) And CompensationFactorMinutes <> 1.0# Then
                                            SaveFields = " " & CoeffDeclaration0 & " CASE WHEN " & suffix & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & coeff & " END * " & Common.Float2SQLString(CompensationFactorMinutes) & " AS " & wff.ColumnId
                                        Else
                                            SaveFields = " " & CoeffDeclaration0 & " CASE WHEN " & suffix & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & coeff & " END AS " & wff.ColumnId
                                        End If
                                    Else
                                        ' E.g. weight 2 with coefficient 0.2 stored as a
                                        ' percentage adds 2 * 0.8 = 1.6 to the SUM.
                                        SaveFields = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & suffix & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & coeff & " END) AS " & wff.ColumnId
                                    End If
                                Else
                                    ' Non-summed numeric values are returned per row with their
                                    ' default, without weight.
                                    SaveFields = "CASE WHEN " & suffix & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & coeff & " END AS " & wff.ColumnId
                                End If
                            ' Other formats concatenate DefaultValueNumericField directly and use
                            ' the raw column rather than coeff, so the complement form is not
                            ' applied here.
                            Case Else
                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        SaveFields = " " & CoeffDeclaration0 & " CASE WHEN " & suffix & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffix & " END AS " & wff.ColumnId
                                    Else
                                        SaveFields = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & suffix & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffix & " END) AS " & wff.ColumnId
                                    End If
                                Else
                                    SaveFields = "CASE WHEN " & suffix & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffix & " END AS " & wff.ColumnId
                                End If
                        End Select


                        ' Each material item is stored with a leading ", " like every other select
                        ' item.
                        ToStringListExtraMT.Add(", " & SaveFields)

                    ' Workforce fields add joins to JoinWF and items to ToStringListExtraWF.
                    Case FromWhichTableEnum.DataMinutesWF
                        ' Same scheme as material, with alias "W" plus the set. CoefficientWFPct
                        ' is likewise 1 - CoefficientWF.
                        Dim suffixW As String = "W" & wff.SetOfFields
                        ' Here CoeffDeclaration1 plays the role of coeff in the material branch:
                        ' it is the value expression, distinct from the weighting
                        ' CoeffDeclaration0.
                        Dim CoeffDeclaration1 = ""
                        If Not Alreadyadded.Contains(suffixW) Then
                            JoinWF.Add(" LEFT JOIN DataMinutesWF " & suffixW & " ON mn.RowID = " & suffixW & ".IDInMinutes AND " & suffixW & ".SetOfFields = '" & wff.SetOfFields & "'")
                            Alreadyadded.Add(suffixW)
                        End If
                        ' The alias switches from the bare join alias to the column reference, so
                        ' later expressions use "Wn.Column".
                        Select Case wff.HardColumnName
                            Case "CoefficientWFPct"
                                suffixW = suffixW & ".CoefficientWF"
                                CoeffDeclaration1 = "(1 - " & suffixW & ")"

                            Case Else
                                suffixW = suffixW & "." & wff.HardColumnName
                                CoeffDeclaration1 = suffixW

                        End Select

                        Dim SaveFieldDeclarationWF As String
                        ' Workforce formats follow the material pattern: text gets '' or a Min/Max
                        ' pair, numeric gets a default and an optional weight.
                        Select Case wff.FieldFormat
                            Case Qdv.CommonApi.FieldFormat.IsText
                                If SumFields.Contains(wff.ColumnId) And Not Reffields.Contains("Guid") Then
                                    SaveFieldDeclarationWF = "MIN(CASE WHEN " & suffixW & " IS NULL THEN '' ELSE " & suffixW & " END) AS " & wff.ColumnId & "Min"
                                    SaveFieldDeclarationWF += ", MAX(CASE WHEN " & suffixW & " IS NULL THEN '' ELSE " & suffixW & " END) AS " & wff.ColumnId & "Max"
                                Else
                                    SaveFieldDeclarationWF = "CASE WHEN " & suffixW & " IS NULL THEN '' ELSE " & suffixW & " END AS " & wff.ColumnId
                                End If
                            Case Qdv.CommonApi.FieldFormat.IsNumeric

                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        SaveFieldDeclarationWF = " " & CoeffDeclaration0 & " CASE WHEN " & suffixW & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & CoeffDeclaration1 & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclarationWF = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & suffixW & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & CoeffDeclaration1 & " END) AS " & wff.ColumnId
                                    End If
                                Else
                                    SaveFieldDeclarationWF = "CASE WHEN " & suffixW & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & CoeffDeclaration1 & " END AS " & wff.ColumnId
                                End If
                            Case Else
                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        SaveFieldDeclarationWF = " " & CoeffDeclaration0 & " CASE WHEN " & suffixW & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffixW & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclarationWF = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & suffixW & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffixW & " END) AS " & wff.ColumnId
                                    End If
                                Else
                                    SaveFieldDeclarationWF = "CASE WHEN " & suffixW & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffixW & " END AS " & wff.ColumnId
                                End If
                        End Select
                        ' Workforce items are emitted after the material group in the final loop.
                        ToStringListExtraWF.Add(", " & SaveFieldDeclarationWF)
                    ' Price-list fields add their join to JoinPL and their item to
                    ' ToStringListExtraPL.
                    Case FromWhichTableEnum.DataMinutesPL
                        ' Alias "P" plus the set. Price-list values get no complement transform.
                        Dim suffixPL As String = "P" & wff.SetOfFields
                        Dim suffixP = "P" & suffixPL
                        If Not Alreadyadded.Contains(suffixPL) Then

                            ' The join matches the line's RowID and the set name, giving at most
                            ' one price-list row per line when the set is unique.
                            JoinPL.Add(" LEFT JOIN DataMinutesPL " & suffixPL & " ON mn.RowID = " & suffixPL & ".IDInMinutes AND " & suffixPL & ".SetOfFields = '" & wff.SetOfFields & "'")
                            Alreadyadded.Add(suffixPL)
                        End If
                        If wff.FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
                            suffixPL = suffixPL & "." & wff.HardColumnName
                        Else
                            suffixPL = suffixP & "." & wff.HardColumnName
                        End If
                        ' Price-list values use the stored column directly, so no percentage
                        ' column is mapped here.
                        Dim SaveFieldDeclarationPL As String
                        Select Case wff.FieldFormat
                            Case Qdv.CommonApi.FieldFormat.IsText
                                If SumFields.Contains(wff.ColumnId) And Not Reffields.Contains("Guid") Then
                                    SaveFieldDeclarationPL = "MIN(CASE WHEN " & suffixPL & " IS NULL THEN '' ELSE " & suffixPL & " END) AS " & wff.ColumnId & "Min"
                                    SaveFieldDeclarationPL += ", MAX(CASE WHEN " & suffixPL & " IS NULL THEN '' ELSE " & suffixPL & " END) AS " & wff.ColumnId & "Max"
                                Else
                                    SaveFieldDeclarationPL = "CASE WHEN " & suffixPL & " IS NULL THEN '' ELSE " & suffixPL & " END AS " & wff.ColumnId
                                End If
                            Case Qdv.CommonApi.FieldFormat.IsNumeric

                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        SaveFieldDeclarationPL = " " & CoeffDeclaration0 & " CASE WHEN " & suffixPL & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & suffixPL & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclarationPL = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & suffixPL & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & suffixPL & " END) AS " & wff.ColumnId
                                    End If
                                Else
                                    SaveFieldDeclarationPL = "CASE WHEN " & suffixPL & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & suffixPL & " END AS " & wff.ColumnId
                                End If
                            Case Qdv.CommonApi.FieldFormat.IsRDV
                                ' Dates with no row default to 2415020.5 instead of NULL.
                                SaveFieldDeclarationPL = "CASE WHEN " & suffixPL & " IS NULL THEN 2415020.5 ELSE " & suffixPL & " END AS " & wff.ColumnId
                            Case Else
                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        SaveFieldDeclarationPL = " " & CoeffDeclaration0 & " CASE WHEN " & suffixPL & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffixPL & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclarationPL = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & suffixPL & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffixPL & " END) AS " & wff.ColumnId
                                    End If
                                Else
                                    SaveFieldDeclarationPL = "CASE WHEN " & suffixPL & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & suffixPL & " END AS " & wff.ColumnId
                                End If
                        End Select
                        ToStringListExtraPL.Add(", " & SaveFieldDeclarationPL)
                    ' Extended and free columns go into the extension slot rather than the four
                    ' fixed groups.
                    Case FromWhichTableEnum.DataBoQFreeCols, FromWhichTableEnum.DataMinutesExtended

                        Dim SaveFieldDeclaration As String
                        ' Each extended or free column gets its own join, aliased "X" plus
                        ' ColumnId. Its ID goes into ColJoinList so the lookup pass does not join
                        ' it again.
                        Dim AliasOfSource As String = "X" & wff.ColumnId
                        ' The "PX" alias names the BoQ free column joined as fallback when bit 16
                        ' is set.
                        Dim AliasOfExtendedSource As String = "P" & AliasOfSource
                        ' Recording the ColumnId here lets the lookup pass skip re-joining "X"
                        ' plus this name when a list field uses it as source.
                        ColJoinList(DiscoveredWBSExtended).Add(wff.ColumnId)

                        ' Extended columns are keyed per Minutes line, and free columns per BoQ
                        ' row.
                        If wff.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                            ' With FromBase, WBS- or hosting-oriented extended values are read
                            ' from hm instead of mn.
                            If wff.IsWBSOrHostingOriented And FromBase Then
                                fillasIsSpecial = True

                                ' Reads the host line's extended value, which requires the hm join
                                ' added after both passes.
                                ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataMinutesExtended " & AliasOfSource & " ON hm.RowID = " & AliasOfSource & ".IDInMinutes AND " & AliasOfSource & ".ColumnID = '" & wff.ColumnId & "'")
                            Else
                                ' Keyed by mn.RowID and the ColumnID, so each column gets its own
                                ' join even when several come from one table.
                                ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataMinutesExtended " & AliasOfSource & " ON mn.RowID = " & AliasOfSource & ".IDInMinutes AND " & AliasOfSource & ".ColumnID = '" & wff.ColumnId & "'")
                            End If
                            ' With bit 16 of AllowEntryDef set, the BoQ row's free column is
                            ' joined too, under "PX" plus ColumnId. Values then fall back from the
                            ' line entry, to the BoQ entry, to the default.
                            If (wff.AllowEntryDef And 16) <> 0 Then
                                ' The BoQ fallback join uses bq.RowID, so it applies to the BoQ
                                ' row each line is joined to.
                                ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataBoQFreeCols " & AliasOfExtendedSource & " ON bq.RowID = " & AliasOfExtendedSource & ".IDInBoQ AND " & AliasOfExtendedSource & ".ColumnID = '" & wff.ColumnId & "'")
                            End If
                        Else
                            ' Free columns are keyed by bq.RowID, so every line under one BoQ row
                            ' sees the same value.
                            Dim localWFF As String = wff.ColumnId
                            If localWFF.StartsWith("WBS_") Then
                                ' DataBoQFreeCols is keyed without the "WBS" prefix, so "WBS_Cost"
                                ' is looked up as "_Cost".
                                localWFF = localWFF.Substring(3)
                            End If
                            ' The alias keeps the full ColumnId even when the stored key is
                            ' shortened.
                            ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataBoQFreeCols " & AliasOfSource & " ON bq.RowID = " & AliasOfSource & ".IDInBoQ AND " & AliasOfSource & ".ColumnID = '" & localWFF & "'")
                        End If

                        ' From here the two alias variables name columns, e.g. "XCol.TextValue",
                        ' rather than tables.
                        AliasOfSource = AliasOfSource & "." & wff.HardColumnName
                        AliasOfExtendedSource = AliasOfExtendedSource & "." & wff.HardColumnName


                        ' Each format turns a missing row into a default: the text default, the
                        ' numeric default, '' for booleans, or the fixed date value.
                        Select Case wff.FieldFormat
                            Case Qdv.CommonApi.FieldFormat.IsText
                                If SumFields.Contains(wff.ColumnId) And Not Reffields.Contains("Guid") Then
                                    ' With bit 16, text falls back from the line value to the BoQ
                                    ' value and then to the default literal.
                                    If (wff.AllowEntryDef And 16) <> 0 Then
                                        ' Single quotes in the text default are doubled so it
                                        ' stays one SQL literal: it's becomes 'it''s'.
                                        SaveFieldDeclaration = "MIN(CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN '" & Replace(wff.DefaultValueTextField, "'", "''") & "' ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END) AS " & wff.ColumnId & "Min"
                                        SaveFieldDeclaration += ", MAX(CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN '" & Replace(wff.DefaultValueTextField, "'", "''") & "' ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END) AS " & wff.ColumnId & "Max"
                                    Else
                                        ' Without bit 16, the default literal replaces a missing
                                        ' line value directly.
                                        SaveFieldDeclaration = "MIN(CASE WHEN " & AliasOfSource & " IS NULL THEN '" & Replace(wff.DefaultValueTextField, "'", "''") & "' ELSE " & AliasOfSource & " END) AS " & wff.ColumnId & "Min"
                                        SaveFieldDeclaration += ", MAX(CASE WHEN " & AliasOfSource & " IS NULL THEN '" & Replace(wff.DefaultValueTextField, "'", "''") & "' ELSE " & AliasOfSource & " END) AS " & wff.ColumnId & "Max"
                                    End If
                                Else
                                    ' Non-summed text skips the Min/Max pair and returns a single
                                    ' column.
                                    If (wff.AllowEntryDef And 16) <> 0 Then
                                        SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & "'" & Replace(wff.DefaultValueTextField, "'", "''") & "'" & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN " & "'" & Replace(wff.DefaultValueTextField, "'", "''") & "'" & " ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                    End If
                                End If
                            ' Numeric defaults go through Float2SQLString so the literal is valid
                            ' SQL.
                            Case Qdv.CommonApi.FieldFormat.IsNumeric

                                ' Summed numbers follow the same Guid and SUM split as the other
                                ' groups, weighted by CoeffDeclaration0.
                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        If (wff.AllowEntryDef And 16) <> 0 Then
                                            SaveFieldDeclaration = " " & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                        Else
                                            SaveFieldDeclaration = " " & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                        End If
                                    Else
                                        If (wff.AllowEntryDef And 16) <> 0 Then
                                            SaveFieldDeclaration = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END) AS " & wff.ColumnId
                                        Else
                                            SaveFieldDeclaration = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & AliasOfSource & " END) AS " & wff.ColumnId
                                        End If
                                    End If
                                Else
                                    If (wff.AllowEntryDef And 16) <> 0 Then
                                        SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN " & Common.Float2SQLString(wff.DefaultValueNumericField) & " ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                    End If
                                End If

                            ' A boolean is 'x' when a stored row exists and '' otherwise. The
                            ' stored value itself is not read.
                            Case Qdv.CommonApi.FieldFormat.IsBoolean
                                If (wff.AllowEntryDef And 16) <> 0 Then
                                    ' With bit 16, a row in either the line table or the BoQ table
                                    ' gives 'x'.
                                    SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN '' ELSE 'x' END ELSE 'x' END AS " & wff.ColumnId
                                Else
                                    SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN '' ELSE 'x' END AS " & wff.ColumnId
                                End If

                            ' Dates take the fixed fallback only when neither joined row exists.
                            Case Qdv.CommonApi.FieldFormat.IsRDV
                                If (wff.AllowEntryDef And 16) <> 0 Then
                                    SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN 2415020.5 ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                Else
                                    SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN 2415020.5 ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                End If

                            ' Other formats insert DefaultValueNumericField by plain
                            ' concatenation.
                            Case Else
                                If SumFields.Contains(wff.ColumnId) Then
                                    If Reffields.Contains("Guid") Then
                                        If (wff.AllowEntryDef And 16) <> 0 Then
                                            SaveFieldDeclaration = " " & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                        Else
                                            SaveFieldDeclaration = " " & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                        End If
                                    Else
                                        If (wff.AllowEntryDef And 16) <> 0 Then
                                            SaveFieldDeclaration = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END) AS " & wff.ColumnId
                                        Else
                                            SaveFieldDeclaration = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & AliasOfSource & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & AliasOfSource & " END) AS " & wff.ColumnId
                                        End If
                                    End If
                                Else
                                    If (wff.AllowEntryDef And 16) <> 0 Then
                                        SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN CASE WHEN " & AliasOfExtendedSource & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & AliasOfExtendedSource & " END ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                    Else
                                        SaveFieldDeclaration = "CASE WHEN " & AliasOfSource & " IS NULL THEN " & wff.DefaultValueNumericField & " ELSE " & AliasOfSource & " END AS " & wff.ColumnId
                                    End If
                                End If
                        End Select
                        ' The item joins the current slot's list, so it is emitted right after
                        ' that slot's joins.
                        ToStringListExtra1(DiscoveredWBSExtended).Add(", " & SaveFieldDeclaration)
                    ' List-box fields add nothing in this pass and are handled in the second pass.
                    Case Else
                End Select
            End If
        Next


        ' List lookups run in a second pass. By then the first pass has recorded its joins in
        ' Alreadyadded and ColJoinList, so a lookup whose source column is also selected reuses
        ' that join instead of adding the same alias twice.
        For Each st In AllField
            ' The second pass ignores names missing from VarColsMinutes, just as the first pass
            ' does.
            If VarColsMinutes.ContainsKey(st) Then
                wff = VarColsMinutes(st)
                ' Only list fields are processed. Every other field was fully built in the first
                ' pass.
                If wff.FromWhichTable = FromWhichTableEnum.ListBox Then
                    Dim SaveFields As String
                    Dim suffix As String = ""
                    Dim AliasOfSource As String = ""
                    Dim AliasOfExtendedSource As String = ""
                    Dim LookUpField As String = ""
                    Dim AliasOfExtendedSourcePK As String = ""
                    Dim AliasOfWBSSource As String = ""
                    Dim AliasOfWBSLookUp As String = ""
                    Dim LookUpFieldWBS As String = ""

                    ' list receives the lookup item. It is set to the select list of the group
                    ' whose joins the lookup needs, so items stay next to their joins.
                    Dim list As List(Of String) = Nothing
                    Dim wff1 As ColumnDefiner
                    ' The $WBS list is keyed by the BoQ hex index.
                    If wff.HardColumnName = "$WBS" Then
                        ' The list table alias is "LIST_" plus the hard name, which makes it
                        ' "LIST_$WBS" here.
                        AliasOfSource = "LIST_" & wff.HardColumnName
                        AliasOfExtendedSource = "X" & AliasOfSource
                        ' LookUpField reads the list column named by the list field's ColumnId.
                        ' The "X" form reads the same column from the default row.
                        LookUpField = AliasOfSource & "." & wff.ColumnId
                        AliasOfExtendedSourcePK = "X" & LookUpField

                        ' The $WBS joins go in group 0 and read bq, which is always joined.
                        If Not ColJoinLookUp(0).Contains(wff.HardColumnName) Then
                            ColJoinLookUp(0).Add(wff.HardColumnName)
                            JoinMinutes.Add(" LEFT JOIN " & AliasOfSource & " ON bq.BoQHexIndex = " & AliasOfSource & ".KindID")
                        End If
                        If Not ColJoinLookUpPK(0).Contains(wff.HardColumnName) Then
                            ColJoinLookUpPK(0).Add(wff.HardColumnName)
                            ' The list table is joined a second time under "X" plus its alias, on
                            ' the default key, to supply the fallback entry. Because it is an
                            ' INNER JOIN, the query returns no rows at all unless the list holds a
                            ' row with that KindID. For $WBS the key is ''.
                            JoinMinutes.Add(" INNER JOIN " & AliasOfSource & " " & AliasOfExtendedSource & " ON " & AliasOfExtendedSource & ".KindID = ''")
                        End If
                        ' $WBS items go into the Minutes group's select list.
                        list = ToStringListExtra
                    Else
                        ' A list column's HardColumnName names its source column, which must be a
                        ' key of VarColsMinutes.
                        wff1 = VarColsMinutes(wff.HardColumnName)
                        ' The source column's table decides which join and key column the lookup
                        ' uses.
                        Select Case wff1.FromWhichTable
                            Case FromWhichTableEnum.DataMinutesMT
                                ' Reuses the "M" alias of the first pass when the set is already
                                ' joined.
                                suffix = "M" & wff1.SetOfFields

                                If Not Alreadyadded.Contains(suffix) Then
                                    JoinMT.Add(" LEFT JOIN DataMinutesMT " & suffix & " ON mn.RowID = " & suffix & ".IDInMinutes AND " & suffix & ".SetOfFields = '" & wff1.SetOfFields & "'")
                                    Alreadyadded.Add(suffix)
                                End If

                                ' The same naming is used in every branch: "LIST_" plus the source
                                ' name, and "X" before it for the default-row copy.
                                AliasOfSource = "LIST_" & wff.HardColumnName
                                AliasOfExtendedSource = "X" & AliasOfSource
                                LookUpField = AliasOfSource & "." & wff.ColumnId
                                AliasOfExtendedSourcePK = "X" & LookUpField

                                If Not ColJoinLookUp(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUp(0).Add(wff.HardColumnName)
                                    ' Material lists match on the set's MaterialKindID. Workforce
                                    ' lists match on TimeKindID, and extended and free columns on
                                    ' TextValue.
                                    JoinMT.Add(" LEFT JOIN " & AliasOfSource & " ON " & suffix & ".MaterialKindID = " & AliasOfSource & ".KindID")
                                End If

                                ' The second join on the default key supplies the value used when
                                ' the line's key finds no list row.
                                If Not ColJoinLookUpPK(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUpPK(0).Add(wff.HardColumnName)
                                    ' The default key is the source column's
                                    ' DefaultValueTextField, with single quotes doubled.
                                    JoinMT.Add(" INNER JOIN " & AliasOfSource & " " & AliasOfExtendedSource & " ON " & AliasOfExtendedSource & ".KindID = '" & Replace(wff1.DefaultValueTextField, "'", "''") & "'")
                                End If
                                ' Material lookups are emitted with the material group.
                                list = ToStringListExtraMT
                            ' Also covers a list whose source is itself a list column, which is
                            ' joined like a free column.
                            Case FromWhichTableEnum.DataBoQFreeCols, FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.ListBox
                                ' This "X" alias equals the first-pass alias "X" plus ColumnId
                                ' when the source column is also selected, which is why
                                ' ColJoinList is checked.
                                suffix = "X" & wff.HardColumnName
                                AliasOfSource = "LIST_" & wff.HardColumnName
                                AliasOfExtendedSource = "X" & AliasOfSource
                                LookUpField = AliasOfSource & "." & wff.ColumnId
                                AliasOfExtendedSourcePK = "X" & LookUpField
                                ' "PX" plus the source matches the first pass's BoQ fallback
                                ' alias. "PXLIST_" names the list looked up through that fallback.
                                AliasOfWBSSource = "P" & suffix
                                AliasOfWBSLookUp = "P" & AliasOfExtendedSource

                                ' Skips the join when the first pass already joined the source
                                ' column under the same "X" alias.
                                If Not ColJoinList(DiscoveredWBSExtended).Contains(wff.HardColumnName) Then
                                    ' Recording the name keeps a later list field on the same
                                    ' source from joining it again.
                                    ColJoinList(DiscoveredWBSExtended).Add(wff.HardColumnName)
                                    ' Extended sources are keyed per line, with hm in place of mn
                                    ' under FromBase for hosting-oriented columns. Free sources
                                    ' are keyed per BoQ row.
                                    If wff1.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                                        If FromBase AndAlso wff1.IsWBSOrHostingOriented Then
                                            fillasIsSpecial = True
                                            ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataMinutesExtended " & suffix & " ON hm.RowID = " & suffix & ".IDInMinutes AND " & suffix & ".ColumnID = '" & wff.HardColumnName & "'")
                                        Else
                                            ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataMinutesExtended " & suffix & " ON mn.RowID = " & suffix & ".IDInMinutes AND " & suffix & ".ColumnID = '" & wff.HardColumnName & "'")
                                        End If
                                        ' Adds the BoQ fallback table only when the source allows
                                        ' BoQ entry through bit 16.
                                        If (wff1.AllowEntryDef And 16) <> 0 Then
                                            ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataBoQFreeCols " & AliasOfWBSSource & " ON bq.RowID = " & AliasOfWBSSource & ".IDInBoQ AND " & AliasOfWBSSource & ".ColumnID = '" & wff.HardColumnName & "'")
                                        End If
                                    Else
                                        ' Free-column sources join by bq.RowID under the "X"
                                        ' alias.
                                        ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN DataBoQFreeCols " & suffix & " ON bq.RowID = " & suffix & ".IDInBoQ AND " & suffix & ".ColumnID = '" & wff.HardColumnName & "'")
                                    End If
                                End If

                                ' With bit 16 of AllowEntryDef set, the BoQ free column's
                                ' TextValue is looked up too. The value then falls back from the
                                ' line's list entry, to the BoQ entry, to the default row.
                                If (wff1.AllowEntryDef And 16) <> 0 Then
                                    ' A non-empty LookUpFieldWBS switches the text and non-summed
                                    ' expressions below to the three-step fallback.
                                    LookUpFieldWBS = AliasOfWBSLookUp & "." & wff.ColumnId
                                    ' ColJoinLookUpPK1 keeps the BoQ-side list join to one per
                                    ' source.
                                    If Not ColJoinLookUpPK1(DiscoveredWBSExtended).Contains(wff.HardColumnName) Then
                                        ColJoinLookUpPK1(DiscoveredWBSExtended).Add(wff.HardColumnName)
                                        ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN " & AliasOfSource & " " & AliasOfWBSLookUp & " ON " & AliasOfWBSSource & ".TextValue = " & AliasOfWBSLookUp & ".KindID")
                                    End If
                                End If

                                If Not ColJoinLookUp(DiscoveredWBSExtended).Contains(wff.HardColumnName) Then
                                    ColJoinLookUp(DiscoveredWBSExtended).Add(wff.HardColumnName)
                                    ' Extended and free values store the list key in TextValue.
                                    ColJoinExt(DiscoveredWBSExtended).Add(" LEFT JOIN " & AliasOfSource & " ON " & suffix & ".TextValue = " & AliasOfSource & ".KindID")
                                End If

                                If Not ColJoinLookUpPK(DiscoveredWBSExtended).Contains(wff.HardColumnName) Then
                                    ColJoinLookUpPK(DiscoveredWBSExtended).Add(wff.HardColumnName)
                                    ' The default row's key comes from the source column wff1, not
                                    ' from the list field.
                                    ColJoinExt(DiscoveredWBSExtended).Add(" INNER JOIN " & AliasOfSource & " " & AliasOfExtendedSource & " ON " & AliasOfExtendedSource & ".KindID = '" & Replace(wff1.DefaultValueTextField, "'", "''") & "'")
                                End If
                                ' Extension lookups go into the slot list, after the joins of that
                                ' slot.
                                list = ToStringListExtra1(DiscoveredWBSExtended)
                            Case FromWhichTableEnum.DataMinutesWF
                                ' Reuses the "W" alias from the first pass when the set is already
                                ' joined.
                                suffix = "W" & wff1.SetOfFields

                                If Not Alreadyadded.Contains(suffix) Then
                                    JoinWF.Add(" LEFT JOIN DataMinutesWF " & suffix & " ON mn.RowID = " & suffix & ".IDInMinutes AND " & suffix & ".SetOfFields = '" & wff1.SetOfFields & "'")
                                    Alreadyadded.Add(suffix)
                                End If

                                AliasOfSource = "LIST_" & wff.HardColumnName
                                AliasOfExtendedSource = "X" & AliasOfSource
                                LookUpField = AliasOfSource & "." & wff.ColumnId
                                AliasOfExtendedSourcePK = "X" & LookUpField

                                If Not ColJoinLookUp(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUp(0).Add(wff.HardColumnName)
                                    ' The workforce key column is TimeKindID.
                                    JoinWF.Add(" LEFT JOIN " & AliasOfSource & " ON " & suffix & ".TimeKindID = " & AliasOfSource & ".KindID")
                                End If

                                If Not ColJoinLookUpPK(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUpPK(0).Add(wff.HardColumnName)
                                    JoinWF.Add(" INNER JOIN " & AliasOfSource & " " & AliasOfExtendedSource & " ON " & AliasOfExtendedSource & ".KindID = '" & Replace(wff1.DefaultValueTextField, "'", "''") & "'")
                                End If

                                ' Workforce lookups are emitted with the workforce group.
                                list = ToStringListExtraWF
                            Case FromWhichTableEnum.DataMinutesPL
                                ' Reuses the "P" alias from the first pass when the set is already
                                ' joined.
                                suffix = "P" & wff1.SetOfFields

                                If Not Alreadyadded.Contains(suffix) Then
                                    JoinPL.Add(" LEFT JOIN DataMinutesPL " & suffix & " ON mn.RowID = " & suffix & ".IDInMinutes AND " & suffix & ".SetOfFields = '" & wff1.SetOfFields & "'")
                                    Alreadyadded.Add(suffix)
                                End If

                                AliasOfSource = "LIST_" & wff.HardColumnName
                                AliasOfExtendedSource = "X" & AliasOfSource
                                LookUpField = AliasOfSource & "." & wff.ColumnId
                                AliasOfExtendedSourcePK = "X" & LookUpField

                                If Not ColJoinLookUp(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUp(0).Add(wff.HardColumnName)
                                    ' Price-list lookups match on the source column named by its
                                    ' hard name rather than on a fixed key column.
                                    JoinPL.Add(" LEFT JOIN " & AliasOfSource & " ON " & suffix & "." & wff1.HardColumnName & " = " & AliasOfSource & ".KindID")
                                End If

                                If Not ColJoinLookUpPK(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUpPK(0).Add(wff.HardColumnName)
                                    JoinPL.Add(" INNER JOIN " & AliasOfSource & " " & AliasOfExtendedSource & " ON " & AliasOfExtendedSource & ".KindID = '" & Replace(wff1.DefaultValueTextField, "'", "''") & "'")
                                End If

                                ' Price-list lookups are emitted with the price-list group.
                                list = ToStringListExtraPL
                            ' Minutes lookups read the key from mn, or from hm for
                            ' hosting-oriented sources under FromBase.
                            Case FromWhichTableEnum.Minutes
                                suffix = "mn"
                                If FromBase AndAlso wff1.IsWBSOrHostingOriented Then
                                    fillasIsSpecial = True
                                    suffix = "hm"
                                End If

                                AliasOfSource = "LIST_" & wff.HardColumnName
                                AliasOfExtendedSource = "X" & AliasOfSource
                                LookUpField = AliasOfSource & "." & wff.ColumnId
                                AliasOfExtendedSourcePK = "X" & LookUpField

                                If Not ColJoinLookUp(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUp(0).Add(wff.HardColumnName)
                                    ' The key is the source's hard column on the line table chosen
                                    ' above.
                                    JoinMinutes.Add(" LEFT JOIN " & AliasOfSource & " ON " & suffix & "." & wff1.HardColumnName & " = " & AliasOfSource & ".KindID")
                                End If

                                If Not ColJoinLookUpPK(0).Contains(wff.HardColumnName) Then
                                    ColJoinLookUpPK(0).Add(wff.HardColumnName)
                                    JoinMinutes.Add(" INNER JOIN " & AliasOfSource & " " & AliasOfExtendedSource & " ON " & AliasOfExtendedSource & ".KindID = '" & Replace(wff1.DefaultValueTextField, "'", "''") & "'")
                                End If

                                ' Minutes lookups are emitted in group 0 with the other Minutes
                                ' items.
                                list = ToStringListExtra
                            Case Else

                        End Select
                    End If

                    ' The format of the list field, not of its source, decides the expression.
                    Select Case wff.FieldFormat
                        Case Qdv.CommonApi.FieldFormat.IsText
                            ' Summed text lookups become a Min/Max pair unless Guid keeps one row
                            ' per line.
                            If SumFields.Contains(wff.ColumnId) And Not Reffields.Contains("Guid") Then
                                ' The "X" column of the default row stands in when the key finds
                                ' no match in the list.
                                SaveFields = "MIN(CASE WHEN " & LookUpField & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpField & " END) AS " & wff.ColumnId & "Min"
                                SaveFields += ", MAX(CASE WHEN " & LookUpField & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpField & " END) AS " & wff.ColumnId & "Max"
                            Else
                                ' LookUpFieldWBS is set only for extended or free sources with bit
                                ' 16.
                                If LookUpFieldWBS <> "" Then
                                    SaveFields = "CASE WHEN " & LookUpField & " IS NULL THEN CASE WHEN " & LookUpFieldWBS & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpFieldWBS & " END ELSE " & LookUpField & " END AS " & wff.ColumnId
                                Else
                                    SaveFields = "CASE WHEN " & LookUpField & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpField & " END AS " & wff.ColumnId
                                End If
                            End If

                        ' Non-text lookups share the weighting rules of the other groups: weighted
                        ' per row under Guid, weighted SUM otherwise.
                        Case Else
                            If SumFields.Contains(wff.ColumnId) Then

                                If Reffields.Contains("Guid") Then
                                    ' The default-row value stands in for a missing match before
                                    ' weighting, e.g. a default of 3 under weight 2 gives 6.
                                    SaveFields = " " & CoeffDeclaration0 & " CASE WHEN " & LookUpField & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpField & " END AS " & wff.ColumnId
                                Else
                                    SaveFields = " SUM(" & CoeffDeclaration0 & " CASE WHEN " & LookUpField & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpField & " END) AS " & wff.ColumnId
                                End If
                            Else
                                If LookUpFieldWBS <> "" Then
                                    SaveFields = "CASE WHEN " & LookUpField & " IS NULL THEN CASE WHEN " & LookUpFieldWBS & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpFieldWBS & " END ELSE " & LookUpField & " END AS " & wff.ColumnId
                                Else
                                    SaveFields = "CASE WHEN " & LookUpField & " IS NULL THEN " & AliasOfExtendedSourcePK & " ELSE " & LookUpField & " END AS " & wff.ColumnId
                                End If
                            End If
                    End Select

                    ' Added with the same leading ", " as every other item.
                    list.Add(", " & SaveFields)
                End If

            End If
        Next

        ' FieldsPart is built from the group lists in the final loop and holds every select item.
        Dim tempquery = ""
        Dim FieldsPart = ""
        ' Joins each line to every BoQ row whose BOQLinkedToParent equals its TaskIndex, giving
        ' one result row per match. With Guid and no tree quantities, the line joins the row whose
        ' hex index equals its TaskIndex.
        Dim FromBaseAndBoQ = " FROM Minutes mn INNER JOIN BoQ bq ON mn.TaskIndex = bq.BOQLinkedToParent "
        If Reffields.Contains("Guid") AndAlso Not TakeTreeQuantities Then
            FromBaseAndBoQ = " FROM Minutes mn INNER JOIN BoQ bq ON mn.TaskIndex = bq.BoQHexIndex "
        End If

        ' FromBase reaches BoQ through BASE, whose Quantity the coefficient divides by
        ' mn.Quantity.
        If FromBase Then
            ' BASE links each line to its BoQ row by hex index. The ba alias this adds is what the
            ' FromBase coefficients refer to.
            FromBaseAndBoQ = " FROM Minutes mn INNER JOIN BASE ba ON mn.RowID = ba.IDInMinutes INNER JOIN BoQ bq ON ba.BoQHexIndex = bq.BoQHexIndex "
        End If

        ' fillasIsSpecial is only ever set together with FromBase, so ba is always joined here. hm
        ' is the Minutes line with the same TaskIndex and LineNumber as the BASE row. This join
        ' must come before the extra joins appended below, which refer to hm.
        If fillasIsSpecial Then
            FromBaseAndBoQ = FromBaseAndBoQ & " INNER JOIN Minutes hm ON hm.Taskindex = ba.Taskindex AND hm.Linenumber = ba.Linenumber "
            ' Limits hm to the current progress statement, like mn and bq.
            FromBasepart = FromBasepart & " AND hm.ProgressStatementItBelongs = " & ProgressStatement
            If Hat AndAlso Not OverheadMinutes Then
                FromBasepart = FromBasepart & " AND hm.TaskIndex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
            End If
        End If


        ' The loop index jp picks the group, and the extension slots are reached by counting down
        ' from DiscoveredWBSExtended.
        Dim jp As Integer
        ' Groups 0 to 3 are Minutes (with the Gantt and $WBS joins), material, workforce and price
        ' list. Slots from 4 on hold the extended groups. Only slot 0 of the per-view arrays is
        ' created above, so code that raises DiscoveredWBSExtended must first create the lists at
        ' the new index.
        For jp = 0 To 4 + DiscoveredWBSExtended
            ' Both lists are set in every case, so each group contributes joins and items
            ' together.
            Dim CurrentFromList As List(Of String) = Nothing
            Dim currentList As List(Of String) = Nothing
            Select Case jp
                Case 0
                    CurrentFromList = JoinMinutes
                    currentList = ToStringListExtra
                Case 1
                    CurrentFromList = JoinMT
                    currentList = ToStringListExtraMT
                Case 2
                    CurrentFromList = JoinWF
                    currentList = ToStringListExtraWF
                Case 3
                    CurrentFromList = JoinPL
                    currentList = ToStringListExtraPL
                Case Else
                    ' Extension groups are appended after the four fixed groups, from the highest
                    ' index down to 0. Each group adds its joins and its select items together, so
                    ' the select list follows group order, not the order of SumFields and
                    ' Reffields. Callers must read the columns by name.
                    CurrentFromList = ColJoinExt(DiscoveredWBSExtended - (jp - 4))
                    currentList = ToStringListExtra1(DiscoveredWBSExtended - (jp - 4))
            End Select
            ' Each join text starts with a space and is appended as is, so the order of additions
            ' is the order in the SQL.
            For Each st In CurrentFromList
                FromBaseAndBoQ = FromBaseAndBoQ & st
            Next
            ' Each item starts with ", ". Concatenating them gives a list that begins with one
            ' stray comma.
            For Each st In currentList
                FieldsPart = FieldsPart & st
            Next

        Next

        ' Stays empty under Guid, so the query ends with the WHERE clause.
        Dim GroupByPart = ""
        ' Without Guid, rows are grouped by every entry of Reffields as written. With Guid, each
        ' line stays its own row.
        If Not Reffields.Contains("Guid") Then
            GroupByPart = " Group By "
            ' The names are used as written in Reffields. E.g. A and B give " Group By A,B" once
            ' the trailing comma is trimmed.
            For Each st In Reffields
                GroupByPart = GroupByPart & st & ","
            Next
            GroupByPart = GroupByPart.TrimEnd(","c)
        End If

        ' TrimStart drops the comma in front of the first select item, since every item is stored
        ' as ", expr".
        tempquery = "Select " & FieldsPart.TrimStart(","c) & FromBaseAndBoQ & FromBasepart & GroupByPart
        ' The result is one SQL string with the progress statement number inlined, ready to run as
        ' is.
        Return tempquery
    End Function

End Class
End Namespace

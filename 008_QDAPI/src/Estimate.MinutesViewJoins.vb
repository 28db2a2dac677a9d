' Builds SQLite views over the Minutes table, joining BoQ, material, workforce, planner,
' extended-column, list, currency and Gantt data for the requested fields. CreateMinutesView1
' makes two passes over the field names, filing join clauses and SELECT expressions into per-group
' lists; the second pass, for currency and list fields, reuses aliases recorded by the first.
' Shared alias lists and flags keep each join from being added twice. The groups are then packed
' into view parts under a join limit, each created through CreateMinutesViewPart, and the fields
' dictionary is rewritten to show which part holds each field.
Option Strict Off
Option Explicit On

Imports System.Data.SQLite
Imports GemBox.Document
Imports GemBox.Spreadsheet
Imports Newtonsoft.Json
Imports LorsaTro.Data
Imports Qdv.CommonApi
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Returns the names of the views created, or Nothing when view creation is switched off or the
    ''' joins cannot fit. For each known field name, fields receives a group code that is
    ''' overwritten as the method runs: 0 for Minutes and BoQ columns, 1 MT, 2 WF, 3 PL, MaxViews
    ''' plus k for extended bucket k, and finally the zero-based index of the view part that carries
    ''' the field. Progress selects the table suffix. WhereClause1 is used for a single view and
    ''' WhereClause2 for every part of a split view.
    ''' </summary>
    Private Function CreateMinutesView1(ByVal Type As ViewType, ByVal fields As Dictionary(Of String, Integer), ByVal ViewName As String, ByVal KindAndNames As KindAndNames, ByVal MaxJoins As Integer, ByVal noDuplicates As Boolean,
                                ByVal fieldsNeededInAllViews As List(Of String), ByVal usage As ViewUsage, ByVal FromBase As Boolean, ByVal WhereClause1 As String, ByVal WhereClause2 As String, ByVal Progress As Integer, ByVal ShowDeletedProgressStatements As Boolean,
                                ByVal Collapsed As Boolean, ByVal MnemonicOnlyField As String, ByVal OnlyDerogations As Boolean) As List(Of String)

        ' Create a view with the desired set of fields
        ' Fields are either fry fields, which are in table Minutes,
        ' Or fields contained in tables DataMinutesMT, DataMinutesWF, DataMinutesPL
        ' Example for MT field : MaterialKindID$1

        If DoNotCreateMinutesView Then
            ' Callers get Nothing rather than an empty list when creation is switched off, so they
            ' must test for Nothing.
            Return Nothing
        End If

        Dim pfx As String = " "
        ' pfx is appended to the Material, Workforce, Currency and LIST_ table names. Example:
        ' Progress 3 gives "$P3", so the MT kind join reads Material$P3. Progress 0 leaves a
        ' single space, so the same text becomes Material followed by spaces and the alias, which
        ' is the base table.
        If Progress <> 0 Then pfx = "$P" & Progress.ToString

        ' Aliases already joined (M2, MM2, W1, P1 and so on). Both passes share this list, so a
        ' set of fields used by several requested fields is joined only once.
        Dim NotYetJoinedTables As New List(Of String)
        ' These hold, per extended bucket, the column IDs already joined. JoinedTables1 is for the
        ' value table, JoinedTables11 for the list matched on the value, JoinedTables22 for the
        ' list row of the default kind, and JoinedTables222 for the list matched on the BoQ
        ' fallback value. Only index 0 exists until a bucket overflows.
        Dim JoinedTables1(MaxViews - 1) As List(Of String)
        Dim JoinedTables11(MaxViews - 1) As List(Of String)
        Dim JoinedTables22(MaxViews - 1) As List(Of String)
        Dim JoinedTables222(MaxViews - 1) As List(Of String)
        Dim GanttWithMinutesJoined As Boolean = False
        Dim GanttJoined As Boolean = False
        Dim BoQJoined As Boolean = False
        Dim cd As ColumnDefiner
        ' Both flags request the hm self-join of Minutes. The first part adds it for either flag,
        ' while later parts add it again only for CouldNeedJoinHM.
        Dim CouldNeedJoinHM As Boolean = False
        Dim NeedJoinHM As Boolean = False

        ' Each group keeps its join clauses and its SELECT expressions in parallel lists. The
        ' packing loop moves a whole group at once into a view part, so a selector always travels
        ' with the joins it references.
        Dim GanttLeftJoins As New List(Of String)
        Dim MinutesLeftJoins As New List(Of String)
        Dim MtInnerJoins As New List(Of String)
        Dim WfInnerJoins As New List(Of String)
        Dim PlInnerJoins As New List(Of String)
        ' Extended free columns can need many joins, so they are spread over up to MaxViews
        ' buckets. The bucket arrays, including FreeColsSelectors, are filled only as buckets are
        ' opened.
        Dim ExtendedLeftJoins(MaxViews - 1) As List(Of String)
        Dim JoinOnHmString As New List(Of String)
        Dim MinutesSelectors As New List(Of String)
        Dim MtSelectors As New List(Of String)
        Dim WfSelectors As New List(Of String)
        Dim PlSelectors As New List(Of String)
        Dim FreeColsSelectors(MaxViews - 1) As List(Of String)

        ' Index of the extended bucket now being filled. It only grows.
        Dim NbExtendedTables As Integer = 0
        ExtendedLeftJoins(0) = New List(Of String)
        FreeColsSelectors(0) = New List(Of String)
        JoinedTables1(0) = New List(Of String)
        JoinedTables11(0) = New List(Of String)
        JoinedTables22(0) = New List(Of String)
        JoinedTables222(0) = New List(Of String)

        ' With no field list, every column known to VarColsMinutes is requested with group code 0.
        If fields Is Nothing Then
            fields = New Dictionary(Of String, Integer)
            For Each f As String In VarColsMinutes.Keys
                fields.Add(f, 0)
            Next
        End If
        ' The loops iterate over a copy of the keys, so assigning fields(Var) inside them never
        ' touches the collection being enumerated.
        Dim keys As New List(Of String)(fields.Keys)
        ' This SQL multiplier is appended to the summary quantities when a minute-level Gantt
        ' split is joined. It stays empty otherwise, which leaves the quantities unchanged.
        Dim MultipJoinOnHmString As String = ""

        ' Special Joins for Gantt view
        Select Case Type
            Case ViewType.Gantt
                ' Gantt views get task text, key, position and start date columns through
                ' JoinOnHmString. These are built according to GanttFeature1 before any requested
                ' field is processed.
                Select Case GanttFeature1
                    Case EGantt.WBS
                        ' In WBS mode the task comes from the BoQ line's own Gantt key in the same
                        ' progress statement. The CASE expressions turn a missing task into '' or
                        ' 0.
                        GanttLeftJoins.Add(" LEFT JOIN Gantt Gnt On Gnt.KeyInGantt = bq.BoQKeyInGantt And Gnt.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                        JoinOnHmString.Add(", Case When Gnt.TextInGantt Is NULL Then '' ELSE Gnt.TextInGantt END AS TaskInGantt")
                        JoinOnHmString.Add(", CASE WHEN bq.BoQKeyInGantt IS NULL THEN '' ELSE bq.BoQKeyInGantt END AS KeyInGantt")
                        JoinOnHmString.Add(", CASE WHEN Gnt.Position IS NULL THEN 0 ELSE Gnt.Position END AS GanttPosition")
                        JoinOnHmString.Add(", CASE WHEN Gnt.StartDate IS NULL THEN 0 ELSE Gnt.StartDate END AS GanttStartDate")
                        GanttJoined = True
                    Case EGantt.WBSAndMinutes
                        ' if in view, Progress statement Wbs in error (?), get the old one
                        If Not BoQJoined Then
                            ' Gnt1 is the WBS-level task, kept as the fallback when the minute has
                            ' no task of its own. BoQJoined stops the field loops from adding it
                            ' again.
                            GanttLeftJoins.Add(" LEFT JOIN Gantt Gnt1 ON Gnt1.KeyInGantt = bq.BoQKeyInGantt AND Gnt1.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                            BoQJoined = True
                        End If
                        ' With FromBase the Gantt split is looked up for the host minute hm rather
                        ' than for mn, so the hm join is requested.
                        If FromBase Then
                            CouldNeedJoinHM = True
                            GanttLeftJoins.Add(" LEFT JOIN DataMinutesGantt Gantt1 ON hm.RowID = Gantt1.IDInMinutes")
                            GanttWithMinutesJoined = True
                        Else
                            GanttLeftJoins.Add(" LEFT JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes")
                            GanttWithMinutesJoined = True
                        End If
                        ' The minute-level value wins, the WBS-level value is the fallback, and ''
                        ' or 0 comes last. Example: Gantt1.TextInGantt NULL with Gnt1.TextInGantt
                        ' 'Foundations' gives 'Foundations'.
                        JoinOnHmString.Add(", CASE WHEN Gantt1.TextInGantt IS NULL THEN CASE WHEN Gnt1.TextInGantt IS NULL THEN '' ELSE Gnt1.TextInGantt END ELSE Gantt1.TextInGantt END AS TaskInGantt")
                        JoinOnHmString.Add(", CASE WHEN Gantt1.KeyInGantt IS NULL THEN CASE WHEN Gnt1.KeyInGantt IS NULL THEN '' ELSE Gnt1.KeyInGantt END ELSE Gantt1.KeyInGantt END AS KeyInGantt")
                        ' Example: Percent 40 multiplies the quantities by 0.4. With no split row
                        ' (NULL Percent) they are multiplied by 1.
                        MultipJoinOnHmString = "* CASE WHEN Gantt1.Percent IS NULL THEN 1 ELSE Gantt1.Percent/100 END"
                        If Not GanttJoined Then
                            ' Gnt is the task reached through the minute's own Gantt key. It is
                            ' joined once across all paths that set GanttJoined.
                            GanttLeftJoins.Add(" LEFT JOIN Gantt Gnt ON Gnt.KeyInGantt = Gantt1.KeyInGantt AND Gnt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs")
                            GanttJoined = True
                        End If
                        JoinOnHmString.Add(", CASE WHEN Gnt.Position IS NULL THEN CASE WHEN Gnt1.Position IS NULL THEN 0 ELSE Gnt1.Position END ELSE Gnt.Position END AS GanttPosition")
                        JoinOnHmString.Add(", CASE WHEN Gnt.StartDate IS NULL THEN CASE WHEN Gnt1.StartDate IS NULL THEN 0 ELSE Gnt1.StartDate END ELSE Gnt.StartDate END AS GanttStartDate")
                    ' Minutes mode has no WBS fallback. Text and key come only from the minute's
                    ' split row, and the multiplier is Gantt1.Percent/100.
                    Case EGantt.Minutes
                        If FromBase Then
                            CouldNeedJoinHM = True
                            GanttLeftJoins.Add(" LEFT JOIN DataMinutesGantt Gantt1 ON hm.RowID = Gantt1.IDInMinutes")
                            GanttWithMinutesJoined = True
                        Else
                            GanttLeftJoins.Add(" LEFT JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes")
                            GanttWithMinutesJoined = True
                        End If
                        JoinOnHmString.Add(", CASE WHEN Gantt1.TextInGantt IS NULL THEN '' ELSE Gantt1.TextInGantt END AS TaskInGantt")
                        JoinOnHmString.Add(", CASE WHEN Gantt1.KeyInGantt IS NULL THEN '' ELSE Gantt1.KeyInGantt END AS KeyInGantt")
                        MultipJoinOnHmString = "*Gantt1.Percent/100"
                        If Not GanttJoined Then
                            GanttLeftJoins.Add(" LEFT JOIN Gantt Gnt ON Gnt.KeyInGantt = Gantt1.KeyInGantt AND Gnt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs")
                            GanttJoined = True
                        End If
                        JoinOnHmString.Add(", CASE WHEN Gnt.Position IS NULL THEN 0 ELSE Gnt.Position END AS GanttPosition")
                        JoinOnHmString.Add(", CASE WHEN Gnt.StartDate IS NULL THEN 0 ELSE Gnt.StartDate END AS GanttStartDate")
                    ' Like Minutes mode, but always keyed on mn, so no hm join is requested even
                    ' with FromBase.
                    Case EGantt.MinutesNoHost
                        GanttLeftJoins.Add(" LEFT JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes")
                        GanttWithMinutesJoined = True
                        JoinOnHmString.Add(", CASE WHEN Gantt1.TextInGantt IS NULL THEN '' ELSE Gantt1.TextInGantt END AS TaskInGantt")
                        JoinOnHmString.Add(", CASE WHEN Gantt1.KeyInGantt IS NULL THEN '' ELSE Gantt1.KeyInGantt END AS KeyInGantt")
                        MultipJoinOnHmString = "*Gantt1.Percent/100"
                        If Not GanttJoined Then
                            GanttLeftJoins.Add(" LEFT JOIN Gantt Gnt ON Gnt.KeyInGantt = Gantt1.KeyInGantt AND Gnt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs")
                            GanttJoined = True
                        End If
                        JoinOnHmString.Add(", CASE WHEN Gnt.Position IS NULL THEN 0 ELSE Gnt.Position END AS GanttPosition")
                        JoinOnHmString.Add(", CASE WHEN Gnt.StartDate IS NULL THEN 0 ELSE Gnt.StartDate END AS GanttStartDate")
                End Select
            ' Normal and WBS view types add no Gantt columns here.
            Case ViewType.Normal
            Case ViewType.WBS
        End Select

        ' Add some params for Prices View
        If usage <> ViewUsage.ForCalculation Then ' This is for summary views
            ' Every view that is not for calculation exposes the BoQ screen position and two
            ' quantity factors. Summary usages name them QTYPart1s and QTYPart2s. Other usages
            ' produce QTYPart1, QTYPart1o and QTYPart2.
            JoinOnHmString.Add(", bq.BOQPosOnScreen as PosOnScreen")

            ' FromBase rows are BASE entries, so each factor is scaled by the share
            ' ba.Quantity/mn.Quantity. A zero minute quantity yields 0.0 rather than a division by
            ' zero.
            If FromBase Then
                Select Case usage
                    Case ViewUsage.ForSummaryMinutes
                        ' Example: ba.Quantity 5 and mn.Quantity 20 give QTYPart1s 0.25 and
                        ' QTYPart2s 5.
                        JoinOnHmString.Add(", CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity END AS QTYPart1s")
                        JoinOnHmString.Add(", ba.Quantity AS QTYPart2s")
                    Case ViewUsage.ForSummaryOther
                        ' Example: a share of 0.25, BoQInternalQuantity 8 and a Gantt multiplier
                        ' of 0.5 give QTYPart1s 1.0.
                        JoinOnHmString.Add(", CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity*BoQInternalQuantity" + MultipJoinOnHmString + " END AS QTYPart1s")
                        JoinOnHmString.Add(", ba.Quantity*BoQInternalQuantity" + MultipJoinOnHmString + " AS QTYPart2s")
                    Case Else
                        ' QTYPart1 covers the base quantity. QTYPart1o covers only the option
                        ' part, BOQInternalQuantityWithOptions minus BoQInternalQuantity. Example:
                        ' 10 with options and 8 without give an option factor of 2 times the
                        ' share.
                        JoinOnHmString.Add(", CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity*BoQInternalQuantity" + MultipJoinOnHmString + " END AS QTYPart1")
                        JoinOnHmString.Add(", CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity*(BOQInternalQuantityWithOptions-BoQInternalQuantity)" + MultipJoinOnHmString + " END AS QTYPart1o")
                        ' For BoQ lines priced by total (BOQByTotal = 1) the factor is divided by
                        ' BOQQuantity. Example: a share of 0.25 and BOQQuantity 50 give 0.005.
                        ' Other lines divide by 1.0.
                        JoinOnHmString.Add(", CASE WHEN mn.Quantity = 0 Then 0.0 Else ba.Quantity/mn.Quantity" + MultipJoinOnHmString + " / CASE WHEN bq.BOQByTotal = 1 THEN bq.BOQQuantity ELSE 1.0 END END AS QTYPart2")
                End Select
            Else
                ' Without BASE the minute is the row itself. The share is therefore 1, and only
                ' the BoQ quantities and the Gantt multiplier remain.
                Select Case usage
                    Case ViewUsage.ForSummaryMinutes
                        ' Example: mn.Quantity 20 gives QTYPart1s 1 and QTYPart2s 20.
                        JoinOnHmString.Add(", 1 AS QTYPart1s")
                        JoinOnHmString.Add(", mn.Quantity AS QTYPart2s")
                    Case ViewUsage.ForSummaryOther
                        JoinOnHmString.Add(", BoQInternalQuantity" + MultipJoinOnHmString + " AS QTYPart1s")
                        JoinOnHmString.Add(", mn.Quantity*BoQInternalQuantity" + MultipJoinOnHmString + " AS QTYPart2s")
                    Case Else
                        JoinOnHmString.Add(", BoQInternalQuantity" + MultipJoinOnHmString + " AS QTYPart1")
                        JoinOnHmString.Add(", (BOQInternalQuantityWithOptions-BoQInternalQuantity)" + MultipJoinOnHmString + " AS QTYPart1o")
                        JoinOnHmString.Add(", 1" + MultipJoinOnHmString + " / CASE WHEN bq.BOQByTotal = 1 THEN bq.BOQQuantity ELSE 1.0 END AS QTYPart2")
                End Select
            End If

            ' Nomenclature views also carry the base line number and the BoQ index of each row.
            If usage = ViewUsage.ForNomenclatures Then
                MinutesSelectors.Add(", mn.LineNumber as BaseLineNumber")
                MinutesSelectors.Add(", bq.BoQHexIndex as BoQHexIndex")
            End If
        End If

        ' The first pass covers fields stored in Minutes, BoQ, MT, WF, PL, extended columns and
        ' Gantt. Currency and list fields fall to Case Else here and are handled by the second
        ' pass.
        For Each Var As String In keys

            Dim DefaultValue As String = Var
            ' A name containing $ is looked up in VarColsMinutes under GetFieldMnemonic(Var). It
            ' is still selected under its full name as the SQL alias.
            If Var.Contains("$") Then DefaultValue = GetFieldMnemonic(Var)

            ' Handle separately additionnal fields for Gantt view as they are not acutally "fields" yet
            If Type = ViewType.Gantt AndAlso (DefaultValue = "TaskInGantt" OrElse DefaultValue = "KeyInGantt") Then Continue For

            ' Names unknown to VarColsMinutes add nothing and keep whatever code the caller put in
            ' fields.
            If VarColsMinutes.ContainsKey(DefaultValue) Then
                ' The default group is Minutes. The branches for other tables overwrite it.
                fields(Var) = 0
                cd = VarColsMinutes(DefaultValue)
                Dim ProgField As String = Var
                ' Progress fields are either a $-qualified name or a column whose ProgressLevel is
                ' set and whose ProgressField exists. When ProgressLevel is non-zero, the definer
                ' is swapped for the ProgressField's, so the select reads the progress column.
                If Var.Contains("$") OrElse (cd.ProgressLevel <> 0 AndAlso VarColsMinutes.ContainsKey(cd.ProgressField)) Then
                    If cd.ProgressLevel <> 0 Then
                        ProgField = cd.ProgressField
                        ' Collapsed views read the group price columns in place of the line price
                        ' columns.
                        If Collapsed Then
                            If ProgField = "LineSellingPricePerUnit" Then
                                ProgField = "GroupSellingPricePerUnit"
                            End If
                            If ProgField = "LineSellingTotalPrice" Then
                                ProgField = "GroupSellingTotalPrice"
                            End If
                        End If
                        cd = VarColsMinutes(ProgField)
                    End If
                    ' When Progress equals ProgressStatement, the field gets a typed constant
                    ' instead of a join. Dates get 2415020.5, text and pictures get '', numbers
                    ' get 0.0, and everything else gets 0.
                    If Progress = ProgressStatement Then
                        Select Case cd.FieldFormat
                            Case FieldFormat.DateType
                                MinutesSelectors.Add(", 2415020.5 AS " & Var)
                            Case FieldFormat.FreeField, FieldFormat.PictureField
                                MinutesSelectors.Add(", '' AS " & Var)
                            Case FieldFormat.NumericField
                                MinutesSelectors.Add(", 0.0 AS " & Var)
                            Case Else
                                MinutesSelectors.Add(", 0 AS " & Var)
                        End Select
                        Continue For
                    End If
                End If
                ' Dispatch on the table that holds the column. Each branch adds its selector to
                ' that table's group list and moves to the next field. Gantt is the exception: it
                ' falls through to the code after this Select.
                Select Case cd.FromWhichTable
                    Case FromWhichTableEnum.Minutes
                        ' RowID, QuantityInOptions and QuantityInMinutes produce no selector here.
                        If Not (cd.HardColumnName <> "RowID" And cd.ColumnId <> "QuantityInOptions" And cd.ColumnId <> "QuantityInMinutes") Then Continue For ' Nothing to do
                        ' Picture columns expose only whether something is stored: 'x' when it is,
                        ' '' when the column is NULL.
                        If cd.FieldFormat = FieldFormat.PictureField Then
                            MinutesSelectors.Add(", CASE WHEN mn." & cd.HardColumnName & " IS NULL THEN '' ELSE 'x' END AS " & Var)
                            Continue For
                        End If
                        ' The colour code comes from the 9th character of mn.Freefield. Example:
                        ' 'V' gives 6 and 'B' gives 3. Any other character, or a shorter string,
                        ' gives 0.
                        If cd.ColumnId = "LineColor" Then
                            Dim lc As String = "CASE WHEN substr(mn.Freefield,9,1) = 'R' THEN 7 ELSE "
                            lc += "CASE WHEN substr(mn.Freefield,9,1) = 'V' THEN 6 ELSE "
                            lc += "CASE WHEN substr(mn.Freefield,9,1) = 'Y' THEN 1 ELSE "
                            lc += "CASE WHEN substr(mn.Freefield,9,1) = 'G' THEN 2 ELSE "
                            lc += "CASE WHEN substr(mn.Freefield,9,1) = 'O' THEN 5 ELSE "
                            lc += "CASE WHEN substr(mn.Freefield,9,1) = 'B' THEN 3 ELSE "
                            lc += "CASE WHEN substr(mn.Freefield,9,1) = 'P' THEN 4 ELSE 0 END END END END END END END AS " & Var
                            MinutesSelectors.Add(", " & lc)
                            Continue For
                        End If

                        ' The result is 1 when the 12th character of mn.Freefield is 'X', else 0.
                        If cd.ColumnId = "LineTargetValue" Then
                            MinutesSelectors.Add(", CASE WHEN substr(mn.Freefield,12,1) = 'X' THEN 1 ELSE 0 END AS " & Var)
                            Continue For
                        End If

                        ' The depth of the BoQ line is read from its hex index in three-character
                        ' groups, starting at position 4. Example: groups '001', '002', '000' give
                        ' 2. A first group of 'YYY', 'ZZZ' or '000' gives 0, and seven non-zero
                        ' groups give 7.
                        If cd.ColumnId = "WBS_Level" Then
                            Dim tl As String = ""
                            tl = "CASE WHEN substr(bq.BoQHexindex,4,3) = 'YYY' THEN 0 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,4,3) = 'ZZZ' THEN 0 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,4,3) = '000' THEN 0 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,7,3) = '000' THEN 1 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,10,3) = '000' THEN 2 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,13,3) = '000' THEN 3 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,16,3) = '000' THEN 4 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,19,3) = '000' THEN 5 ELSE "
                            tl += "CASE WHEN substr(bq.BoQHexindex,22,3) = '000' THEN 6 ELSE 7 END END END END END END END END END AS " & Var
                            MinutesSelectors.Add(", " & tl)
                            Continue For
                        End If

                        ' TaskIndex and LineNumber already come from the base field list built
                        ' later, so they are not selected again.
                        If Var = "TaskIndex" OrElse Var = "LineNumber" Then Continue For

                        ' A requested TaskInGantt follows GanttFeature. WBS mode reads the
                        ' BoQ-level task. WBSAndMinutes prefers the stored text and falls back to
                        ' the WBS task. Other modes read the stored column.
                        If cd.ColumnId = "TaskInGantt" Then
                            Select Case GanttFeature
                                Case EGantt.WBS
                                    If Not GanttJoined Then
                                        MinutesLeftJoins.Add(" LEFT JOIN Gantt Gnt ON Gnt.KeyInGantt = bq.BoQKeyInGantt AND Gnt.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                                        GanttJoined = True
                                    End If

                                    MinutesSelectors.Add(", CASE WHEN Gnt.TextInGantt IS NULL THEN '' ELSE Gnt.TextInGantt END AS " & Var)

                                Case EGantt.WBSAndMinutes
                                    If Not BoQJoined Then      ' BoQ and Min should already be joinad
                                        MinutesLeftJoins.Add(" LEFT JOIN Gantt Gnt1 ON Gnt1.KeyInGantt = bq.BoQKeyInGantt AND Gnt1.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                                        BoQJoined = True
                                    End If
                                    ' With FromBase the stored text is read from the host minute
                                    ' hm.
                                    If FromBase Then
                                        CouldNeedJoinHM = True
                                        MinutesSelectors.Add(", CASE WHEN hm." & cd.HardColumnName & " = '' THEN CASE WHEN Gnt1.TextInGantt IS NULL THEN '' ELSE Gnt1.TextInGantt END ELSE hm." & cd.HardColumnName & " END AS " & Var)
                                    Else
                                        ' With OnlyDerogations the WBS fallback applies only to
                                        ' rows with LineNumber 0. Other rows keep '' when their
                                        ' own text is empty.
                                        If OnlyDerogations Then
                                            MinutesSelectors.Add(", CASE WHEN mn." & cd.HardColumnName & " = '' THEN CASE WHEN Gnt1.TextInGantt IS NULL OR mn.LineNumber <> 0 THEN '' ELSE Gnt1.TextInGantt END ELSE mn." & cd.HardColumnName & " END AS " & Var)
                                        Else
                                            MinutesSelectors.Add(", CASE WHEN mn." & cd.HardColumnName & " = '' THEN CASE WHEN Gnt1.TextInGantt IS NULL THEN '' ELSE Gnt1.TextInGantt END ELSE mn." & cd.HardColumnName & " END AS " & Var)
                                        End If
                                    End If
                                Case Else
                                    ' Only Minutes mode with FromBase reads from hm. MinutesNoHost
                                    ' and the other modes read mn.
                                    If FromBase And GanttFeature = EGantt.Minutes Then
                                        NeedJoinHM = True
                                        MinutesSelectors.Add(", hm." & cd.HardColumnName & " AS " & Var)
                                    Else
                                        MinutesSelectors.Add(", mn." & cd.HardColumnName & " AS " & Var)
                                    End If
                            End Select
                            Continue For
                        End If

                        ' With FromBase, WBS- or hosting-oriented columns are read from the host
                        ' minute hm, which forces the hm join. Everything else is read from mn.
                        If FromBase AndAlso cd.IsWBSOrHostingOriented Then
                            NeedJoinHM = True
                            MinutesSelectors.Add(", hm." & cd.HardColumnName & " AS " & Var)
                            Continue For
                        Else
                            MinutesSelectors.Add(", mn." & cd.HardColumnName & " AS " & Var)
                            Continue For
                        End If
                    ' BoQ columns come from bq, which every view part already joins, so no join is
                    ' added.
                    Case FromWhichTableEnum.WBS
                        ' The result is 1 for WBS-level rows (LineNumber 0) and 2 for minute rows.
                        If cd.ColumnId = "WBS_IsAMinute" Then
                            MinutesSelectors.Add(", CASE WHEN mn.LineNumber = 0 THEN 1 ELSE 2 END AS " & Var)
                            Continue For
                        End If
                        ' Any non-zero by-total value is reported as 1.
                        If cd.ColumnId = "WBS_ByTotal" Then
                            MinutesSelectors.Add(", CASE WHEN bq." + cd.HardColumnName & " = 0 THEN 0 ELSE 1 END AS " & Var)
                            Continue For
                        End If
                        MinutesSelectors.Add(", bq." + cd.HardColumnName & " AS " & Var)
                        Continue For

                    ' MT fields use two aliases per set of fields. M<set> on DataMinutesMT holds
                    ' the minute's values, and MM<set> on Material holds the kind's catalogue
                    ' values. Example: SetOfFields 2 gives M2 and MM2.
                    Case FromWhichTableEnum.VirtualMT, FromWhichTableEnum.DataMinutesMT, FromWhichTableEnum.MaterialKind
                        Dim ShortName As String = "M" & cd.SetOfFields
                        Dim ShortName1 As String = "M" & ShortName
                        ' The alias list makes the DataMinutesMT join run once per set of fields,
                        ' however many of its fields are requested.
                        If Not NotYetJoinedTables.Contains(ShortName) Then
                            MtInnerJoins.Add(" LEFT JOIN DataMinutesMT " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cd.SetOfFields & "'")
                            NotYetJoinedTables.Add(ShortName)
                        End If
                        If Not NotYetJoinedTables.Contains(ShortName1) Then
                            ' The catalogue join matches the minute's MaterialKindID within the
                            ' same set of fields, on the Material table for the current Progress
                            ' suffix.
                            MtInnerJoins.Add(" LEFT JOIN Material" + pfx + " " & ShortName1 & " ON " & ShortName & ".MaterialKindID = " & ShortName1 & ".MaterialKindID AND " & ShortName1 & ".SetOfFields = '" & cd.SetOfFields & "'")
                            NotYetJoinedTables.Add(ShortName1)
                        End If
                        ' DataMinutesMT columns read the minute alias, while VirtualMT and
                        ' MaterialKind columns read the catalogue alias. CoefficientMTPct has no
                        ' column of its own and reads CoefficientMT.
                        If cd.FromWhichTable = FromWhichTableEnum.DataMinutesMT Then
                            Select Case cd.HardColumnName
                                Case "CoefficientMTPct"
                                    ShortName = ShortName & ".CoefficientMT"
                                Case Else
                                    ShortName = ShortName & "." & cd.HardColumnName
                            End Select
                        Else
                            ShortName = ShortName1 & "." & cd.HardColumnName
                        End If

                        Dim d As String
                        ' Combined kind and name text. Example: kind 'B25' with name 'Beam' gives
                        ' 'B25  [Beam]', and NameAndKindMT gives 'Beam  [B25]'. A kind with no
                        ' catalogue name gives 'B25'. A NULL or empty kind gives ''.
                        If cd.HardColumnName = "KindAndNameMT" Then
                            d = "CASE WHEN M" & cd.SetOfFields & ".MaterialKindID IS NULL THEN '' ELSE CASE WHEN M" & cd.SetOfFields & ".MaterialKindID = '' THEN '' ELSE CASE WHEN MM" & cd.SetOfFields & ".FullNameMT IS NULL THEN M" & cd.SetOfFields & ".MaterialKindID ELSE M" & cd.SetOfFields & ".MaterialKindID || '  [' || MM" & cd.SetOfFields & ".FullNameMT || ']' END END END AS " & Var
                        ElseIf cd.HardColumnName = "NameAndKindMT" Then
                            d = "CASE WHEN M" & cd.SetOfFields & ".MaterialKindID IS NULL THEN '' ELSE CASE WHEN M" & cd.SetOfFields & ".MaterialKindID = '' THEN '' ELSE CASE WHEN MM" & cd.SetOfFields & ".FullNameMT IS NULL THEN M" & cd.SetOfFields & ".MaterialKindID ELSE MM" & cd.SetOfFields & ".FullNameMT || '  [' || M" & cd.SetOfFields & ".MaterialKindID || ']' END END END AS " & Var
                        ElseIf cd.HardColumnName = "FullNameMT" Then
                            ' NameOnly shows the catalogue name, or the kind when the name is
                            ' missing.
                            If KindAndNames = KindAndNames.NameOnly Then
                                d = "CASE WHEN M" & cd.SetOfFields & ".MaterialKindID IS NULL THEN '' ELSE CASE WHEN M" & cd.SetOfFields & ".MaterialKindID = '' THEN '' ELSE CASE WHEN MM" & cd.SetOfFields & ".FullNameMT IS NULL THEN M" & cd.SetOfFields & ".MaterialKindID ELSE MM" & cd.SetOfFields & ".FullNameMT END END END AS " & Var
                            Else
                                ' In other modes the name is followed by 100 spaces and then the
                                ' kind in brackets, e.g. 'Beam', 100 spaces, '[B25]'.
                                Dim sp1 As String = " ".PadRight(100) ' space + text_length of Mnemo
                                d = "CASE WHEN M" & cd.SetOfFields & ".MaterialKindID IS NULL THEN '' ELSE CASE WHEN M" & cd.SetOfFields & ".MaterialKindID = '' THEN '' ELSE CASE WHEN MM" & cd.SetOfFields & ".FullNameMT IS NULL THEN M" & cd.SetOfFields & ".MaterialKindID ELSE MM" & cd.SetOfFields & ".FullNameMT || '" & sp1 & "[' || M" & cd.SetOfFields & ".MaterialKindID || ']' END END END AS " & Var
                            End If
                        Else
                            Select Case cd.FieldFormat
                                Case FieldFormat.NumericField
                                    ' VirtualMT numbers are scaled by CompensationFactorMinutes
                                    ' when it differs from 1. WBS rows (LineNumber 0) and missing
                                    ' values use the default before scaling. Example: value 10
                                    ' with factor 1.2 gives 12.
                                    If cd.FromWhichTable = FromWhichTableEnum.VirtualMT And Not CompensationFactorMinutes = 1 Then
                                        ' Field from virtual entity MT with compensation factor
                                        d = "CASE WHEN " & ShortName & " IS NULL OR mn.LineNumber = 0 THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END * " & Float2SQLString(CompensationFactorMinutes) & " AS " & Var
                                    ElseIf cd.HardColumnName = "CoefficientMTPct" Then
                                        ' The coefficient is shown in percent form: a stored 0.15
                                        ' shows as 0.85. A missing row shows the default
                                        ' unchanged.
                                        d = "CASE WHEN " & ShortName & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE (1 -" & ShortName & ") END AS " & Var
                                    ElseIf cd.HardColumnName = "SellingCoefficientMT" Then
                                        ' WBS rows get the default rather than any stored
                                        ' coefficient.
                                        d = "CASE WHEN " & ShortName & " IS NULL OR mn.LineNumber = 0 THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                                    Else
                                        d = "CASE WHEN " & ShortName & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                                    End If
                                Case FieldFormat.FreeField
                                    d = "CASE WHEN " & ShortName & " IS NULL THEN '' ELSE " & ShortName & " END AS " & Var
                                Case Else
                                    ' Other formats insert DefaultValueNumericField in its plain
                                    ' string form rather than through Float2SQLString.
                                    d = "CASE WHEN " & ShortName & " IS NULL THEN " & cd.DefaultValueNumericField & " ELSE " & ShortName & " END AS " & Var
                            End Select
                        End If
                        MtSelectors.Add(", " & d)
                        ' Code 1 marks the field as part of the MT group for the packing loop.
                        fields(Var) = 1
                        Continue For

                    ' Same scheme as MT. W<set> is on DataMinutesWF and WW<set> on Workforce,
                    ' matched on TimeKindID, and CoefficientWFPct reads CoefficientWF.
                    Case FromWhichTableEnum.VirtualWF, FromWhichTableEnum.DataMinutesWF, FromWhichTableEnum.Workforce
                        Dim ShortName As String = "W" & cd.SetOfFields
                        Dim ShortName1 As String = "W" & ShortName
                        If Not NotYetJoinedTables.Contains(ShortName) Then
                            WfInnerJoins.Add(" LEFT JOIN DataMinutesWF " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cd.SetOfFields & "'")
                            NotYetJoinedTables.Add(ShortName)
                        End If
                        If Not NotYetJoinedTables.Contains(ShortName1) Then
                            WfInnerJoins.Add(" LEFT JOIN Workforce" + pfx + " " & ShortName1 & " ON " & ShortName & ".TimeKindID = " & ShortName1 & ".TimeKindID AND " & ShortName1 & ".SetOfFields = '" & cd.SetOfFields & "'")
                            NotYetJoinedTables.Add(ShortName1)
                        End If
                        If cd.FromWhichTable = FromWhichTableEnum.DataMinutesWF Then
                            If cd.HardColumnName = "CoefficientWFPct" Then
                                ShortName = ShortName & ".CoefficientWF"
                            Else
                                ShortName = ShortName & "." & cd.HardColumnName
                            End If
                        Else
                            ShortName = ShortName1 & "." & cd.HardColumnName
                        End If

                        Dim e As String
                        ' The kind and name formats mirror the MT ones, using TimeKindID and
                        ' FullNameWF.
                        If cd.HardColumnName = "KindAndNameWF" Then
                            e = "CASE WHEN W" & cd.SetOfFields & ".TimeKindID IS NULL THEN '' ELSE CASE WHEN W" & cd.SetOfFields & ".TimeKindID = '' THEN '' ELSE CASE WHEN WW" & cd.SetOfFields & ".FullNameWF IS NULL THEN W" & cd.SetOfFields & ".TimeKindID ELSE W" & cd.SetOfFields & ".TimeKindID || '  [' || WW" & cd.SetOfFields & ".FullNameWF || ']' END END END AS " & Var
                        ElseIf cd.HardColumnName = "NameAndKindWF" Then
                            e = "CASE WHEN W" & cd.SetOfFields & ".TimeKindID IS NULL THEN '' ELSE CASE WHEN W" & cd.SetOfFields & ".TimeKindID = '' THEN '' ELSE CASE WHEN WW" & cd.SetOfFields & ".FullNameWF IS NULL THEN W" & cd.SetOfFields & ".TimeKindID ELSE WW" & cd.SetOfFields & ".FullNameWF || '  [' || W" & cd.SetOfFields & ".TimeKindID || ']' END END END AS " & Var
                        ElseIf cd.HardColumnName = "FullNameWF" Then
                            If KindAndNames = KindAndNames.NameOnly Then
                                e = "CASE WHEN W" & cd.SetOfFields & ".TimeKindID IS NULL THEN '' ELSE CASE WHEN W" & cd.SetOfFields & ".TimeKindID = '' THEN '' ELSE CASE WHEN WW" & cd.SetOfFields & ".FullNameWF IS NULL THEN W" & cd.SetOfFields & ".TimeKindID ELSE WW" & cd.SetOfFields & ".FullNameWF END END END AS " & Var
                            Else
                                Dim sp1 As String = " ".PadRight(100) ' space + text_length of Mnemo
                                e = "CASE WHEN W" & cd.SetOfFields & ".TimeKindID IS NULL THEN '' ELSE CASE WHEN W" & cd.SetOfFields & ".TimeKindID = '' THEN '' ELSE CASE WHEN WW" & cd.SetOfFields & ".FullNameWF IS NULL THEN W" & cd.SetOfFields & ".TimeKindID ELSE WW" & cd.SetOfFields & ".FullNameWF || '" & sp1 & "[' || W" & cd.SetOfFields & ".TimeKindID || ']' END END END AS " & Var
                            End If
                        Else
                            Select Case cd.FieldFormat
                                Case FieldFormat.NumericField
                                    If cd.FromWhichTable = FromWhichTableEnum.VirtualWF And Not CompensationFactorMinutes = 1 Then
                                        ' Field from virtual entity WF with compensation factor
                                        e = "CASE WHEN " & ShortName & " IS NULL OR mn.LineNumber = 0 THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END * " & Float2SQLString(CompensationFactorMinutes) & " AS " & Var
                                    ElseIf cd.HardColumnName = "CoefficientWFPct" Then
                                        e = "CASE WHEN " & ShortName & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE (1 -" & ShortName & ") END AS " & Var
                                    ElseIf cd.HardColumnName = "SellingCoefficientWF" OrElse cd.HardColumnName = "TimePerBasicUnit" Then
                                        ' TimePerBasicUnit, like the selling coefficient, shows
                                        ' the default on WBS rows.
                                        e = "CASE WHEN " & ShortName & " IS NULL OR mn.LineNumber = 0 THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                                    Else
                                        e = "CASE WHEN " & ShortName & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                                    End If
                                Case FieldFormat.FreeField
                                    e = "CASE WHEN " & ShortName & " IS NULL THEN '' ELSE " & ShortName & " END AS " & Var
                                Case Else
                                    e = "CASE WHEN " & ShortName & " IS NULL THEN " & cd.DefaultValueNumericField & " ELSE " & ShortName & " END AS " & Var
                            End Select
                        End If
                        WfSelectors.Add(", " & e)
                        ' Code 2 places the field in the WF group.
                        fields(Var) = 2
                        Continue For

                    ' Planner fields use P<set> on DataMinutesPL and PP<set> on Workforce, matched
                    ' on PlannerKindID. DataMinutesPL columns read the minute alias, and
                    ' WorkForcePL columns read the catalogue alias.
                    Case FromWhichTableEnum.DataMinutesPL, FromWhichTableEnum.WorkForcePL
                        Dim ShortName As String = "P" & cd.SetOfFields
                        Dim ShortName1 As String = "P" & ShortName
                        If Not NotYetJoinedTables.Contains(ShortName) Then
                            PlInnerJoins.Add(" LEFT JOIN DataMinutesPL " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cd.SetOfFields & "'")
                            NotYetJoinedTables.Add(ShortName)
                        End If
                        If Not NotYetJoinedTables.Contains(ShortName1) Then
                            PlInnerJoins.Add(" LEFT JOIN Workforce" + pfx + " " & ShortName1 & " ON " & ShortName & ".PlannerKindID = " & ShortName1 & ".TimeKindID AND " & ShortName1 & ".SetOfFields = '" & cd.SetOfFields & "'")
                            NotYetJoinedTables.Add(ShortName1)
                        End If
                        ' ShortName2 is set only for WorkForcePL fields, where it names the
                        ' CostOnly flag of the planner kind.
                        Dim ShortName2 As String = ""
                        If cd.FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
                            ShortName = ShortName & "." & cd.HardColumnName
                        Else
                            ShortName = ShortName1 & "." & cd.HardColumnName
                            ShortName2 = ShortName1 & ".CostOnly"
                        End If
                        Dim g As String
                        ' The time unit is blanked for cost-only planner kinds (CostOnly
                        ' non-zero).
                        If cd.HardColumnName = "TimeUnit" Then
                            g = "CASE WHEN " & ShortName & " IS NULL OR " & ShortName2 & " <> 0 THEN '' ELSE " & ShortName & " END AS " & Var
                        ElseIf cd.HardColumnName = "TimePerBasicUnit" Then
                            ' Time per unit falls back to the default for missing values,
                            ' cost-only kinds and WBS rows.
                            g = "CASE WHEN " & ShortName & " IS NULL OR " & ShortName2 & " <> 0 OR mn.LineNumber = 0 THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                        Else
                            Select Case cd.FieldFormat
                                Case FieldFormat.FreeField
                                    g = "CASE WHEN " & ShortName & " IS NULL THEN '' ELSE " & ShortName & " END AS " & Var
                                Case FieldFormat.NumericField
                                    g = "CASE WHEN " & ShortName & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                                Case FieldFormat.DateType
                                    ' Missing dates become 2415020.5, the same date default used
                                    ' throughout this method.
                                    g = "CASE WHEN " & ShortName & " IS NULL THEN 2415020.5 ELSE " & ShortName & " END AS " & Var
                                Case Else
                                    g = "CASE WHEN " & ShortName & " IS NULL THEN " & cd.DefaultValueNumericField & " ELSE " & ShortName & " END AS " & Var
                            End Select
                        End If
                        PlSelectors.Add(", " & g)
                        ' Code 3 places the field in the PL group.
                        fields(Var) = 3
                        Continue For

                    ' For extended and BoQ free columns, X<ColumnId> reads the stored value and
                    ' PX<ColumnId> reads the BoQ-level value used as a fallback. Their joins go
                    ' into the current extended bucket.
                    Case FromWhichTableEnum.DataBoQFreeCols, FromWhichTableEnum.DataMinutesExtended
                        Dim ShortName As String = "X" & cd.ColumnId
                        Dim ShortName1 As String = "P" & ShortName

                        ' Join DataMinutesExtended or DataBoQFreeCols if it has not already been done
                        If Not JoinedTables1(NbExtendedTables).Contains(cd.ColumnId) Then
                            ' The column is recorded before its joins are added, so later fields
                            ' of the same column in this bucket reuse them.
                            JoinedTables1(NbExtendedTables).Add(cd.ColumnId)

                            ' Minute-level extended values are joined on the host minute when the
                            ' column is WBS- or hosting-oriented and FromBase is set. Otherwise
                            ' they are joined on mn.
                            If cd.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                                If FromBase AndAlso cd.IsWBSOrHostingOriented Then
                                    CouldNeedJoinHM = True
                                    ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataMinutesExtended " & ShortName & " ON hm.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".ColumnID = '" & cd.ColumnId & "'")
                                Else
                                    ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataMinutesExtended " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".ColumnID = '" & cd.ColumnId & "'")
                                End If
                                ' When bit 16 of AllowEntryDef is set, the BoQ line's value for
                                ' the same column is joined as PX<ColumnId>. It can then stand in
                                ' for a missing minute value.
                                If (cd.AllowEntryDef And 16) <> 0 Then
                                    ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataBoQFreeCols " & ShortName1 & " ON bq.RowID = " & ShortName1 & ".IDInBoQ AND " & ShortName1 & ".ColumnID = '" & cd.ColumnId & "'")
                                End If
                            Else
                                ' BoQ free columns named with a WBS_ prefix are matched without
                                ' their first three characters. Example: 'WBS_Zone' is matched as
                                ' ColumnID '_Zone'.
                                Dim ci As String = cd.ColumnId
                                If ci.StartsWith("WBS_") Then
                                    ci = ci.Substring(3)
                                End If
                                ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataBoQFreeCols " & ShortName & " ON bq.RowID = " & ShortName & ".IDInBoQ AND " & ShortName & ".ColumnID = '" & ci & "'")
                            End If
                        End If
                        ' Both aliases now point at the value column. ShortName1 is used only when
                        ' the PX join exists.
                        ShortName = ShortName & "." & cd.HardColumnName
                        ShortName1 = ShortName1 & "." & cd.HardColumnName
                        Dim h As String
                        Select Case cd.FieldFormat
                            Case FieldFormat.FreeField
                                ' The field named in MnemonicOnlyField always shows the raw stored
                                ' value, never list names.
                                If Var = MnemonicOnlyField Then
                                    If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                        ' The fallback chain is the minute value, then the BoQ
                                        ' value, then DefaultValueTextField with quotes doubled
                                        ' for SQL. OnlyDerogations drops the BoQ step.
                                        h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & Replace(cd.DefaultValueTextField, "'", "''") & "' ELSE " & ShortName1 & " END ELSE " & ShortName & " END AS " & Var
                                    Else
                                        h = "CASE WHEN " & ShortName & " IS NULL THEN '" & Replace(cd.DefaultValueTextField, "'", "''") & "' ELSE " & ShortName & " END AS " & Var
                                    End If
                                Else
                                    ' cd.ListBox picks the display: 0 to 2 give raw text, 3 to 5
                                    ' are backed by a list. AlwaysKindAndNamesForFreeLists turns
                                    ' every value of 2 or more into 3.
                                    Dim lb As Integer = cd.ListBox
                                    If KindAndNames = KindAndNames.AlwaysKindAndNamesForFreeLists And lb >= 2 Then
                                        lb = 3
                                    End If
                                    Select Case lb

                                        Case 0, 1, 2

                                            If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                                h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & Replace(cd.DefaultValueTextField, "'", "''") & "' ELSE " & ShortName1 & " END ELSE " & ShortName & " END AS " & Var
                                            Else
                                                h = "CASE WHEN " & ShortName & " IS NULL THEN '" & Replace(cd.DefaultValueTextField, "'", "''") & "' ELSE " & ShortName & " END AS " & Var
                                            End If

                                        ' For list-backed columns, MnemonicOnly keeps the raw
                                        ' value, and the other modes join the column's list to
                                        ' show names.
                                        Case 3, 4, 5

                                            Select Case KindAndNames
                                                Case KindAndNames.KindAndNames, KindAndNames.NameOnly, KindAndNames.AlwaysKindAndNamesForFreeLists

                                                    ' The free field references one kind in the list of the column
                                                    ' In this case, we are interested by both the reference and the kind/name corresponding to the reference
                                                    ' So we join twice whit the list

                                                    Dim ShortListName As String = "LIST_" & cd.ColumnId & pfx
                                                    ' The list table is LIST_<ColumnId> with the
                                                    ' Progress suffix. Its P-prefixed alias serves the
                                                    ' BoQ fallback value.
                                                    Dim ShortListName1 As String = "P" & ShortListName
                                                    If Not JoinedTables11(NbExtendedTables).Contains(cd.ColumnId) Then
                                                        JoinedTables11(NbExtendedTables).Add(cd.ColumnId)
                                                        ' The list is joined once per column and bucket,
                                                        ' tracked in JoinedTables11. The second list join
                                                        ' exists only when the BoQ fallback is allowed.
                                                        ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN " & ShortListName & " ON X" & cd.ColumnId & ".TextValue = " & ShortListName & ".KindID")
                                                        If (cd.AllowEntryDef And 16) <> 0 Then
                                                            ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN " & ShortListName & " " & ShortListName1 & " ON PX" & cd.ColumnId & ".TextValue = " & ShortListName1 & ".KindID")
                                                        End If
                                                    End If
                                                    ' lb 3 shows 'value  [FullName]' and lb 4 shows
                                                    ' 'FullName  [value]', and both take precedence over
                                                    ' NameOnly. Example: value 'Z1' with name 'Zone one'
                                                    ' under lb 3 gives 'Z1  [Zone one]'. An empty value
                                                    ' stays '', a missing name shows the value, and NULL
                                                    ' uses GetDefaultListValue.
                                                    If lb = 3 Then
                                                        If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, False, 0) & "' ELSE CASE WHEN " & ShortName1 & " = '' THEN '' ELSE CASE WHEN " & ShortListName1 & ".FullName IS NULL THEN " & ShortName1 & " ELSE " & ShortName1 & " || '  [' || " & ShortListName1 & ".FullName || ']' END END END ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortName & " || '  [' || " & ShortListName & ".FullName || ']' END END END AS  " & Var
                                                        Else
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, False, 0) & "' ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortName & " || '  [' || " & ShortListName & ".FullName || ']' END END END AS " & Var
                                                        End If
                                                    ElseIf lb = 4 Then
                                                        If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, False, 0) & "' ELSE CASE WHEN " & ShortName1 & " = '' THEN '' ELSE CASE WHEN " & ShortListName1 & ".FullName IS NULL THEN " & ShortName1 & " ELSE " & ShortListName1 & ".FullName || '  [' || " & ShortName1 & " || ']' END END END ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortListName & ".FullName || '  [' || " & ShortName & " || ']' END END END AS  " & Var
                                                        Else
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, False, 0) & "' ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortListName & ".FullName || '  [' || " & ShortName & " || ']' END END END AS " & Var
                                                        End If
                                                    ElseIf KindAndNames = KindAndNames.NameOnly Then
                                                        ' For lb 5, NameOnly shows the list name alone, or
                                                        ' the value when no name is found.
                                                        ' GetDefaultListValue receives True here.
                                                        If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, True, 0) & "' ELSE CASE WHEN " & ShortName1 & " = '' THEN '' ELSE CASE WHEN " & ShortListName1 & ".FullName IS NULL THEN " & ShortName1 & " ELSE " & ShortListName1 & ".FullName END END END ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortListName & ".FullName END END END AS  " & Var
                                                        Else
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, True, 0) & "' ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortListName & ".FullName END END END AS " & Var
                                                        End If
                                                    Else
                                                        ' The remaining lb 5 case shows the name, then 100
                                                        ' spaces, then the value in brackets.
                                                        Dim sp1 As String = " ".PadRight(100) ' space + text_length of Mnemo
                                                        If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, False, 0) & "' ELSE CASE WHEN " & ShortName1 & " = '' THEN '' ELSE CASE WHEN " & ShortListName1 & ".FullName IS NULL THEN " & ShortName1 & " ELSE " & ShortListName1 & ".FullName || '" & sp1 & "[' || " & ShortName1 & " || ']' END END END ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortListName & ".FullName || '" & sp1 & "[' || " & ShortName & " || ']' END END END AS  " & Var
                                                        Else
                                                            h = "CASE WHEN " & ShortName & " IS NULL THEN '" & GetDefaultListValue(cd, KindAndNames, False, 0) & "' ELSE CASE WHEN " & ShortName & " = '' THEN '' ELSE CASE WHEN " & ShortListName & ".FullName IS NULL THEN " & ShortName & " ELSE " & ShortListName & ".FullName || '" & sp1 & "[' || " & ShortName & " || ']' END END END AS " & Var
                                                        End If
                                                    End If
                                                ' MnemonicOnly skips the list join and shows the raw
                                                ' value, with the same fallback chain as plain text.
                                                Case KindAndNames.MnemonicOnly
                                                    If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                                        h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '" & Replace(cd.DefaultValueTextField, "'", "''") & "' ELSE " & ShortName1 & " END ELSE " & ShortName & " END AS " & Var
                                                    Else
                                                        h = "CASE WHEN " & ShortName & " IS NULL THEN '" & Replace(cd.DefaultValueTextField, "'", "''") & "' ELSE " & ShortName & " END AS " & Var
                                                    End If
                                            End Select
                                        Case Else
                                            h = ""
                                    End Select
                                End If
                            ' Numbers use the minute value, then the BoQ value if allowed, then
                            ' the default formatted by Float2SQLString.
                            Case FieldFormat.NumericField
                                If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName1 & " END ELSE " & ShortName & " END AS " & Var
                                Else
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & ShortName & " END AS " & Var
                                End If
                            ' Pictures report 'x' when either the minute or, if allowed, the BoQ
                            ' has content.
                            Case FieldFormat.PictureField
                                If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN '' ELSE 'x' END ELSE 'x' END AS " & Var
                                Else
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN '' ELSE 'x' END AS " & Var
                                End If
                            ' Dates fall back to the BoQ value if allowed, then to 2415020.5.
                            Case FieldFormat.DateType
                                If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN 2415020.5 ELSE " & ShortName1 & " END ELSE " & ShortName & " END AS " & Var
                                Else
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN 2415020.5 ELSE " & ShortName & " END AS " & Var
                                End If
                            Case Else
                                If (cd.AllowEntryDef And 16) <> 0 And Not OnlyDerogations Then
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN CASE WHEN " & ShortName1 & " IS NULL THEN " & cd.DefaultValueNumericField & " ELSE " & ShortName1 & " END ELSE " & ShortName & " END AS " & Var
                                Else
                                    h = "CASE WHEN " & ShortName & " IS NULL THEN " & cd.DefaultValueNumericField & " ELSE " & ShortName & " END AS " & Var
                                End If
                        End Select
                        ' The selector goes into the same bucket as its joins, so both end up in
                        ' the same view part.
                        FreeColsSelectors(NbExtendedTables).Add(", " & h)
                        ' Example: if MaxViews were 10, a field in bucket 2 would get code 12. The
                        ' packing loop matches that code when it places the bucket.
                        fields(Var) = NbExtendedTables + MaxViews
                        ' Once a bucket holds more than MaxJoins - 11 joins, later extended fields
                        ' open the next bucket. Example: MaxJoins 30 moves on once a bucket passes
                        ' 19 joins. The check runs after a field's joins are added, so one field's
                        ' joins are never split across buckets.
                        If ExtendedLeftJoins(NbExtendedTables).Count > MaxJoins - 11 Then
                            NbExtendedTables += 1
                            If NbExtendedTables >= MaxViews Then
                                ' Running out of buckets aborts with an error message, whose
                                ' figure is (MaxJoins - MaxViews) * MaxViews. Nothing is returned,
                                ' and no view has been created yet at this point.
                                MyMsgBoxForAPI(String.Format(My.Resources.ToManyJoins, (MaxJoins - MaxViews) * MaxViews), MsgBoxStyle.Critical, My.Resources.ErrorSimple, 0)
                                Return Nothing
                            End If
                            ' The new bucket starts with empty join, selector and joined-column
                            ' lists.
                            ExtendedLeftJoins(NbExtendedTables) = New List(Of String)
                            FreeColsSelectors(NbExtendedTables) = New List(Of String)
                            JoinedTables1(NbExtendedTables) = New List(Of String)
                            JoinedTables11(NbExtendedTables) = New List(Of String)
                            JoinedTables22(NbExtendedTables) = New List(Of String)
                            JoinedTables222(NbExtendedTables) = New List(Of String)
                        End If
                        Continue For
                    ' Gantt fields select nothing here and fall through to the Gantt code after
                    ' this Select.
                    Case FromWhichTableEnum.Gantt ' So gantt variables are Gantt_Duration, Gantt_StartDate, Gantt_EndDate
                    ' Currency, ListBox and any other table are skipped in this pass.
                    Case Else
                        Continue For
                End Select

                ' Code below only for Gantt view
                Dim g1 As String = ""
                ' Gantt_Duration, Gantt_StartDate and Gantt_EndDate are resolved according to
                ' GanttFeature. Missing values become 0.0 for the duration and 2415020.5 for the
                ' dates.
                Select Case GanttFeature
                    Case EGantt.Minutes, EGantt.MinutesNoHost
                        If Not GanttWithMinutesJoined Then    ' Avoid multiple joins on Gantt
                            If FromBase AndAlso GanttFeature = EGantt.Minutes Then
                                NeedJoinHM = True
                                ' The subquery, aliased Gnt, gathers the earliest start and latest
                                ' end over all Gantt tasks that a minute row is split into, per
                                ' progress statement. With FromBase in Minutes mode it is matched
                                ' on the host minute.
                                MinutesLeftJoins.Add(" LEFT JOIN (Select Min(StartDate) as StartDate, Max(EndDate) as EndDate, mn.RowID as RowID FROM Minutes mn INNER JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes INNER JOIN Gantt ON Gantt.KeyInGantt = Gantt1.KeyInGantt AND Gantt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs Group By mn.ProgressStatementItBelongs, mn.RowID) Gnt ON hm.RowID = Gnt.RowID")
                            Else
                                MinutesLeftJoins.Add(" LEFT JOIN (Select Min(StartDate) as StartDate, Max(EndDate) as EndDate, mn.RowID as RowID FROM Minutes mn INNER JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes INNER JOIN Gantt ON Gantt.KeyInGantt = Gantt1.KeyInGantt AND Gantt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs Group By mn.ProgressStatementItBelongs, mn.RowID) Gnt ON mn.RowID = Gnt.RowID")
                            End If
                            GanttWithMinutesJoined = True
                            GanttJoined = True
                        End If
                        Select Case cd.ColumnId
                            Case "Gantt_Duration"
                                ' Example: tasks running 100-110 and 105-120 give StartDate 100,
                                ' EndDate 120 and a duration of 20.
                                g1 = "CASE WHEN Gnt.EndDate is NULL then 0.0 ELSE Gnt.EndDate - Gnt.StartDate END AS " & Var
                            Case "Gantt_StartDate"
                                g1 = "CASE WHEN Gnt.StartDate is NULL then 2415020.5 ELSE Gnt.StartDate END AS " & Var
                            Case "Gantt_EndDate"
                                g1 = "CASE WHEN Gnt.EndDate is NULL then 2415020.5 ELSE Gnt.EndDate END AS " & Var
                        End Select

                    ' WBS mode reads the BoQ line's own task, joined once.
                    Case EGantt.WBS
                        If Not GanttJoined Then
                            MinutesLeftJoins.Add(" LEFT JOIN Gantt Gnt ON Gnt.KeyInGantt = bq.BoQKeyInGantt AND Gnt.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                            GanttJoined = True
                        End If
                        Select Case cd.ColumnId
                            Case "Gantt_Duration"
                                ' With the display-option compatibility flag set, the stored
                                ' Duration column is used. Otherwise the duration is end minus
                                ' start.
                                If DisplayOptions.GetFlag(clDisplayOptions.FL.CompatibleWithVersion7_11) Then
                                    g1 = "CASE WHEN Gnt.Duration is NULL then 0.0 ELSE Gnt.Duration END AS " & Var
                                Else
                                    g1 = "CASE WHEN Gnt.EndDate is NULL then 0.0 ELSE Gnt.EndDate - Gnt.StartDate END AS " & Var
                                End If

                            Case "Gantt_StartDate"
                                g1 = "CASE WHEN Gnt.StartDate is NULL then 2415020.5 ELSE Gnt.StartDate END AS " & Var
                            Case "Gantt_EndDate"
                                g1 = "CASE WHEN Gnt.EndDate is NULL then 2415020.5 ELSE Gnt.EndDate END AS " & Var
                        End Select

                    ' WBSAndMinutes joins both the WBS-level task (Gnt1) and the minute-level
                    ' aggregate (Gnt), and prefers the minute-level value.
                    Case EGantt.WBSAndMinutes
                        If Not BoQJoined Then
                            MinutesLeftJoins.Add(" LEFT JOIN Gantt Gnt1 ON Gnt1.KeyInGantt = bq.BoQKeyInGantt AND Gnt1.ProgressStatementItBelongs = bq.ProgressStatementItBelongs")
                            BoQJoined = True
                        End If
                        ' GanttWithMinutesJoined is set either by the Gantt view's own joins at
                        ' the top or by an earlier Gantt field. Either way, the aggregate is not
                        ' added twice.
                        If Not GanttWithMinutesJoined Then
                            ' The gantt is joined with minutes and boq otherwise
                            If FromBase Then
                                NeedJoinHM = True
                                MinutesLeftJoins.Add(" LEFT JOIN (Select Min(StartDate) as StartDate, Max(EndDate) as EndDate, mn.RowID as RowID FROM Minutes mn INNER JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes INNER JOIN Gantt ON Gantt.KeyInGantt = Gantt1.KeyInGantt AND Gantt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs Group By mn.ProgressStatementItBelongs, mn.RowID) Gnt ON hm.RowID = Gnt.RowID")
                            Else
                                MinutesLeftJoins.Add(" LEFT JOIN (Select Min(StartDate) as StartDate, Max(EndDate) as EndDate, mn.RowID as RowID FROM Minutes mn INNER JOIN DataMinutesGantt Gantt1 ON mn.RowID = Gantt1.IDInMinutes INNER JOIN Gantt ON Gantt.KeyInGantt = Gantt1.KeyInGantt AND Gantt.ProgressStatementItBelongs = mn.ProgressStatementItBelongs Group By mn.ProgressStatementItBelongs, mn.RowID) Gnt ON mn.RowID = Gnt.RowID")
                            End If
                            GanttWithMinutesJoined = True
                            GanttJoined = True
                        End If
                        Select Case cd.ColumnId
                            Case "Gantt_Duration"
                                ' Example: with no minute-level dates and a WBS task from 200 to
                                ' 230, the duration is 30.
                                g1 = "CASE WHEN Gnt.EndDate IS NULL THEN CASE WHEN Gnt1.EndDate IS NULL THEN 0.0 ELSE Gnt1.EndDate - Gnt1.StartDate END ELSE Gnt.EndDate - Gnt.StartDate END AS " & Var
                            Case "Gantt_StartDate"
                                g1 = "CASE WHEN Gnt.StartDate IS NULL THEN CASE WHEN Gnt1.StartDate IS NULL THEN 2415020.5 ELSE Gnt1.StartDate END ELSE Gnt.StartDate END AS " & Var
                            Case "Gantt_EndDate"
                                g1 = "CASE WHEN Gnt.EndDate IS NULL THEN CASE WHEN Gnt1.EndDate IS NULL THEN 2415020.5 ELSE Gnt1.EndDate END ELSE Gnt.EndDate END AS " & Var
                        End Select

                    ' Other modes have no Gantt source, so constants are selected.
                    Case Else
                        ' if in view, Progress statement Wbs in error, put default values
                        Select Case cd.ColumnId
                            Case "Gantt_Duration"
                                g1 = "0.0 AS " & Var
                            Case "Gantt_StartDate"
                                g1 = "2415020.5 AS " & Var
                            Case "Gantt_EndDate"
                                g1 = "2415020.5 AS " & Var
                        End Select
                End Select

                ' g1 stays empty for Gantt columns other than the three handled, and then nothing
                ' is selected.
                If g1 <> "" Then MinutesSelectors.Add(", " & g1)
            End If
        Next

        ' The second pass handles currency rates and list lookups. It runs after the first so it
        ' can reuse the aliases and bucket state recorded there. Its progress checks mirror those
        ' of the first pass.
        For Each Var As String In keys
            Dim DefaultValue As String = Var
            If Var.Contains("$") Then DefaultValue = GetFieldMnemonic(Var)
            If VarColsMinutes.ContainsKey(DefaultValue) Then
                cd = VarColsMinutes(DefaultValue)
                Dim ProgField As String = Var
                If Var.Contains("$") OrElse (cd.ProgressLevel <> 0 AndAlso VarColsMinutes.ContainsKey(cd.ProgressField)) Then
                    If cd.ProgressLevel <> 0 Then
                        ProgField = cd.ProgressField
                        If Collapsed Then
                            If ProgField = "LineSellingPricePerUnit" Then
                                ProgField = "GroupSellingPricePerUnit"
                            End If
                            If ProgField = "LineSellingTotalPrice" Then
                                ProgField = "GroupSellingTotalPrice"
                            End If
                        End If
                        cd = VarColsMinutes(ProgField)
                    End If
                    If Progress = ProgressStatement Then
                        Select Case cd.FieldFormat
                            Case FieldFormat.DateType
                                MinutesSelectors.Add(", 2415020.5 AS " & Var)
                            Case FieldFormat.FreeField, FieldFormat.PictureField
                                MinutesSelectors.Add(", '' AS " & Var)
                            Case FieldFormat.NumericField
                                MinutesSelectors.Add(", 0.0 AS " & Var)
                            Case Else
                                MinutesSelectors.Add(", 0 AS " & Var)
                        End Select
                        Continue For
                    End If
                End If
                Select Case cd.FromWhichTable
                    ' For currency rate fields, the rate column's ColumnId with 'Rate' removed
                    ' names the currency column. Example: 'PriceCurrencyRate' reads the currency
                    ' code from 'PriceCurrency' and joins Currency under the alias
                    ' TPriceCurrencyRate.
                    Case FromWhichTableEnum.Currency
                        Dim Var1 As String = Replace(cd.ColumnId, "Rate", "")
                        Dim CurrencyTable As String = "T" & cd.ColumnId
                        Dim CurrencyRate As String = CurrencyTable & ".CurrencyRate"
                        Dim WhichTable As String = ""
                        Dim WhichJoin As List(Of String) = Nothing
                        Dim WhichSelector As List(Of String) = Nothing
                        ' The currency column's table decides which group gets the join and
                        ' selector, so the rate lands in the same view part as that currency
                        ' column.
                        Dim CurrencyCd As ColumnDefiner = VarColsMinutes(Var1)
                        Dim HardColumnName As String = CurrencyCd.HardColumnName
                        Select Case CurrencyCd.FromWhichTable
                            Case FromWhichTableEnum.Minutes
                                WhichTable = "mn"
                                WhichJoin = MinutesLeftJoins
                                WhichSelector = MinutesSelectors
                            ' The minute alias is built from the rate field's own SetOfFields. Its
                            ' joins are added here when the first pass has not already added them.
                            Case FromWhichTableEnum.DataMinutesMT
                                Dim ShortName As String = "M" & cd.SetOfFields
                                Dim ShortName1 As String = "M" & ShortName
                                If Not NotYetJoinedTables.Contains(ShortName) Then
                                    MtInnerJoins.Add(" LEFT JOIN DataMinutesMT " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cd.SetOfFields & "'")
                                    NotYetJoinedTables.Add(ShortName)
                                End If
                                If Not NotYetJoinedTables.Contains(ShortName1) Then
                                    MtInnerJoins.Add(" LEFT JOIN Material" + pfx + " " & ShortName1 & " ON " & ShortName & ".MaterialKindID = " & ShortName1 & ".MaterialKindID AND " & ShortName1 & ".SetOfFields = '" & cd.SetOfFields & "'")
                                    NotYetJoinedTables.Add(ShortName1)
                                End If
                                WhichTable = ShortName
                                WhichJoin = MtInnerJoins
                                WhichSelector = MtSelectors
                                fields(Var) = 1
                            Case FromWhichTableEnum.DataMinutesWF
                                Dim ShortName As String = "W" & cd.SetOfFields
                                Dim ShortName1 As String = "W" & ShortName
                                If Not NotYetJoinedTables.Contains(ShortName) Then
                                    WfInnerJoins.Add(" LEFT JOIN DataMinutesWF " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cd.SetOfFields & "'")
                                    NotYetJoinedTables.Add(ShortName)
                                End If
                                If Not NotYetJoinedTables.Contains(ShortName1) Then
                                    WfInnerJoins.Add(" LEFT JOIN Workforce" + pfx + " " & ShortName1 & " ON " & ShortName & ".TimeKindID = " & ShortName1 & ".TimeKindID AND " & ShortName1 & ".SetOfFields = '" & cd.SetOfFields & "'")
                                    NotYetJoinedTables.Add(ShortName1)
                                End If
                                WhichTable = ShortName
                                WhichJoin = WfInnerJoins
                                WhichSelector = WfSelectors
                                fields(Var) = 2
                            Case FromWhichTableEnum.DataMinutesPL
                                Dim ShortName As String = "P" & cd.SetOfFields
                                Dim ShortName1 As String = "P" & ShortName
                                If Not NotYetJoinedTables.Contains(ShortName) Then
                                    PlInnerJoins.Add(" LEFT JOIN DataMinutesPL " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cd.SetOfFields & "'")
                                    NotYetJoinedTables.Add(ShortName)
                                End If
                                If Not NotYetJoinedTables.Contains(ShortName1) Then
                                    PlInnerJoins.Add(" LEFT JOIN Workforce" + pfx + " " & ShortName1 & " ON " & ShortName & ".PlannerKindID = " & ShortName1 & ".TimeKindID AND " & ShortName1 & ".SetOfFields = '" & cd.SetOfFields & "'")
                                    NotYetJoinedTables.Add(ShortName1)
                                End If
                                WhichTable = ShortName
                                WhichJoin = PlInnerJoins
                                WhichSelector = PlSelectors
                                fields(Var) = 3
                        End Select
                        ' Currency<pfx> is matched on CurrencyID against the currency column of
                        ' the chosen alias.
                        WhichJoin.Add(" LEFT JOIN Currency" & pfx & " " & CurrencyTable & " ON " & CurrencyTable & ".CurrencyID = " & WhichTable & "." & HardColumnName)
                        ' A currency with no rate row shows DefaultValueNumericField.
                        WhichSelector.Add(", CASE WHEN " & CurrencyRate & " IS NULL THEN " & Float2SQLString(cd.DefaultValueNumericField) & " ELSE " & CurrencyRate & " END AS " & Var)
                        Continue For
                    ' List lookup fields show a column of a list row. The row matching the stored
                    ' kind comes first, then the row for the BoQ value when that fallback exists,
                    ' then the row for the column's default kind.
                    Case FromWhichTableEnum.ListBox
                        Dim NextGenerationName As String
                        Dim ShortName As String = ""
                        Dim ListName As String = ""
                        Dim KindName As String = ""
                        Dim XBoQName As String = ""
                        Dim XBoQKindName As String = ""
                        Dim ShortName1 As String = ""
                        Dim ListName1 As String = ""
                        Dim ColumnIDWithBrackets As String = ""
                        Dim CurrentList As List(Of String) = Nothing
                        ' $WBS lists are keyed by the BoQ hex index, and their joins go into the
                        ' Minutes group.
                        If cd.HardColumnName = "$WBS" Then
                            ListName = "LIST_" & cd.HardColumnName & pfx
                            KindName = "X" & ListName
                            XBoQName = ListName & "." & cd.ColumnId
                            XBoQKindName = "X" & XBoQName
                            ' Join with list on field
                            If Not JoinedTables11(0).Contains(cd.HardColumnName) Then
                                JoinedTables11(0).Add(cd.HardColumnName)
                                MinutesLeftJoins.Add(" LEFT JOIN " & ListName & " ON bq.BoQHexIndex = " & ListName & ".KindID")
                            End If
                            If Not JoinedTables22(0).Contains(cd.HardColumnName) Then
                                JoinedTables22(0).Add(cd.HardColumnName)
                                MinutesLeftJoins.Add(" LEFT JOIN " & ListName & " " & KindName & " ON " & KindName & ".KindID = ''")
                            End If
                            CurrentList = MinutesSelectors
                        Else
                            ' cdA is the definition of the column that holds the kind. Its table
                            ' decides where the list is joined and which group gets the field.
                            Dim cdA As ColumnDefiner = VarColsMinutes(cd.HardColumnName)
                            Select Case cdA.FromWhichTable
                                Case FromWhichTableEnum.DataMinutesMT
                                    ShortName = "M" & cdA.SetOfFields
                                    If Not NotYetJoinedTables.Contains(ShortName) Then
                                        MtInnerJoins.Add(" LEFT JOIN DataMinutesMT " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cdA.SetOfFields & "'")
                                        NotYetJoinedTables.Add(ShortName)
                                    End If
                                    ListName = "LIST_" & cd.HardColumnName & pfx
                                    KindName = "X" & ListName
                                    XBoQName = ListName & "." & cd.ColumnId
                                    XBoQKindName = "X" & XBoQName
                                    ' Join with list on field
                                    If Not JoinedTables11(0).Contains(cd.HardColumnName) Then
                                        JoinedTables11(0).Add(cd.HardColumnName)
                                        ' The list is joined on the minute's MaterialKindID, once
                                        ' per list across the method, tracked at index 0 of the
                                        ' joined lists.
                                        MtInnerJoins.Add(" LEFT JOIN " & ListName & " ON " & ShortName & ".MaterialKindID = " & ListName & ".KindID")
                                    End If
                                    ' Join with list for default value
                                    If Not JoinedTables22(0).Contains(cd.HardColumnName) Then
                                        JoinedTables22(0).Add(cd.HardColumnName)
                                        ' A second copy of the list, aliased X<list>, holds the
                                        ' row for the kind in cdA's DefaultValueTextField.
                                        MtInnerJoins.Add(" LEFT JOIN " & ListName & " " & KindName & " ON " & KindName & ".KindID = '" & Replace(cdA.DefaultValueTextField, "'", "''") & "'")
                                    End If
                                    fields(Var) = 1
                                    CurrentList = MtSelectors
                                Case FromWhichTableEnum.DataMinutesWF
                                    ShortName = "W" & cdA.SetOfFields
                                    If Not NotYetJoinedTables.Contains(ShortName) Then
                                        WfInnerJoins.Add(" LEFT JOIN DataMinutesWF " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".SetOfFields = '" & cdA.SetOfFields & "'")
                                        NotYetJoinedTables.Add(ShortName)
                                    End If
                                    ListName = "LIST_" & cd.HardColumnName & pfx
                                    KindName = "X" & ListName
                                    XBoQName = ListName & "." & cd.ColumnId
                                    XBoQKindName = "X" & XBoQName
                                    If Not JoinedTables11(0).Contains(cd.HardColumnName) Then
                                        JoinedTables11(0).Add(cd.HardColumnName)
                                        WfInnerJoins.Add(" LEFT JOIN " & ListName & " ON " & ShortName & ".TimeKindID = " & ListName & ".KindID")
                                    End If
                                    ' Join with list for default value
                                    If Not JoinedTables22(0).Contains(cd.HardColumnName) Then
                                        JoinedTables22(0).Add(cd.HardColumnName)
                                        WfInnerJoins.Add(" LEFT JOIN " & ListName & " " & KindName & " ON " & KindName & ".KindID = '" & Replace(cdA.DefaultValueTextField, "'", "''") & "'")
                                    End If
                                    fields(Var) = 2
                                    CurrentList = WfSelectors
                                ' For extended, free and list columns, the kind is the stored
                                ' TextValue, joined in the current bucket like the first pass's
                                ' extended fields.
                                Case FromWhichTableEnum.DataBoQFreeCols, FromWhichTableEnum.DataMinutesExtended, FromWhichTableEnum.ListBox
                                    ShortName = "X" & cd.HardColumnName
                                    ListName = "LIST_" & cd.HardColumnName & pfx
                                    KindName = "X" & ListName
                                    ' Here the list column is named by ColumnIDWithBrackets rather
                                    ' than ColumnId.
                                    XBoQName = ListName & "." & cd.ColumnIDWithBrackets
                                    XBoQKindName = "X" & XBoQName

                                    ShortName1 = "P" & ShortName
                                    ListName1 = "P" & KindName
                                    ' The value joins reuse JoinedTables1, so a column the first
                                    ' pass already joined in this bucket is not joined again.
                                    If Not JoinedTables1(NbExtendedTables).Contains(cd.HardColumnName) Then
                                        JoinedTables1(NbExtendedTables).Add(cd.HardColumnName)
                                        If cdA.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                                            If FromBase AndAlso cdA.IsWBSOrHostingOriented Then
                                                CouldNeedJoinHM = True
                                                ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataMinutesExtended " & ShortName & " ON hm.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".ColumnID = '" & cd.HardColumnName & "'")
                                            Else
                                                ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataMinutesExtended " & ShortName & " ON mn.RowID = " & ShortName & ".IDInMinutes AND " & ShortName & ".ColumnID = '" & cd.HardColumnName & "'")
                                            End If

                                            If (cdA.AllowEntryDef And 16) <> 0 Then
                                                ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataBoQFreeCols " & ShortName1 & " ON bq.RowID = " & ShortName1 & ".IDInBoQ AND " & ShortName1 & ".ColumnID = '" & cd.HardColumnName & "'")
                                            End If
                                        Else
                                            ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN DataBoQFreeCols " & ShortName & " ON bq.RowID = " & ShortName & ".IDInBoQ AND " & ShortName & ".ColumnID = '" & cd.HardColumnName & "'")
                                        End If
                                    End If
                                    If Not JoinedTables11(NbExtendedTables).Contains(cd.HardColumnName) Then
                                        JoinedTables11(NbExtendedTables).Add(cd.HardColumnName)
                                        ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN " & ListName & " ON " & ShortName & ".TextValue = " & ListName & ".KindID")
                                    End If
                                    If Not JoinedTables22(NbExtendedTables).Contains(cd.HardColumnName) Then
                                        JoinedTables22(NbExtendedTables).Add(cd.HardColumnName)
                                        ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN " & ListName & " " & KindName & " ON " & KindName & ".KindID = '" & Replace(cdA.DefaultValueTextField, "'", "''") & "'")
                                    End If
                                    ' When the BoQ fallback is allowed, a third list alias
                                    ' PX<list> resolves the BoQ value. ColumnIDWithBrackets then
                                    ' becomes non-empty, which selects the three-step CASE below.
                                    If (cdA.AllowEntryDef And 16) <> 0 Then
                                        ColumnIDWithBrackets = ListName1 & "." & cd.ColumnId
                                        If Not JoinedTables222(NbExtendedTables).Contains(cd.HardColumnName) Then
                                            JoinedTables222(NbExtendedTables).Add(cd.HardColumnName)
                                            ExtendedLeftJoins(NbExtendedTables).Add(" LEFT JOIN " & ListName & " " & ListName1 & " ON " & ShortName1 & ".TextValue = " & ListName1 & ".KindID")
                                        End If
                                    End If
                                    CurrentList = FreeColsSelectors(NbExtendedTables)
                                    fields(Var) = NbExtendedTables + MaxViews
                                    ' Same bucket overflow rule as in the first pass.
                                    If ExtendedLeftJoins(NbExtendedTables).Count > MaxJoins - 11 Then
                                        NbExtendedTables += 1
                                        If NbExtendedTables >= MaxViews Then
                                            MyMsgBoxForAPI(String.Format(My.Resources.ToManyJoins, (MaxJoins - MaxViews) * MaxViews), MsgBoxStyle.Critical, My.Resources.ErrorSimple, 0)
                                            Return Nothing
                                        End If
                                        ExtendedLeftJoins(NbExtendedTables) = New List(Of String)
                                        FreeColsSelectors(NbExtendedTables) = New List(Of String)
                                        JoinedTables1(NbExtendedTables) = New List(Of String)
                                        JoinedTables11(NbExtendedTables) = New List(Of String)
                                        JoinedTables22(NbExtendedTables) = New List(Of String)
                                        JoinedTables222(NbExtendedTables) = New List(Of String)
                                    End If
                            End Select
                        End If

                        ' Example: with the stored kind missing and the default kind found, the
                        ' default kind's column value is shown.
                        If ColumnIDWithBrackets <> "" Then
                            NextGenerationName = "CASE WHEN " & XBoQName & " IS NULL THEN CASE WHEN " & ColumnIDWithBrackets & " IS NULL THEN " & XBoQKindName & " ELSE " & ColumnIDWithBrackets & " END ELSE " & XBoQName & " END AS " & Var
                        Else
                            NextGenerationName = "CASE WHEN " & XBoQName & " IS NULL THEN " & XBoQKindName & " ELSE " & XBoQName & " END AS " & Var
                        End If
                        CurrentList.Add(", " & NextGenerationName)
                End Select
            End If
        Next

        ' Intialize view
        Dim NbType As Integer = 0
        Dim NbMinutesTypes As Integer = 0
        ' ifields is the base column list that the first part starts with. Its shape depends on
        ' usage, FromBase and the file version.
        Dim ifields As String = ""
        Dim InnerJoins As String

        If usage = ViewUsage.ForNomenclatures Then
            If FromBase Then
                ' Nomenclature from BASE keys its rows by the BASE row id. noDuplicates adds a
                ' constant placeholder column.
                ifields = "ba.RowId as KeyForJoin, mn.RowID as IDInMinutes, mn.ProgressStatementItBelongs, ba.TaskIndex, ba.LineNumber"
                If noDuplicates Then ifields += ", 'dummy' as KeyForJoin1"
            Else
                ifields = " mn.RowID, mn.RowID as IDInMinutes, mn.ProgressStatementItBelongs, mn.taskindex as TaskIndex, mn.LineNumber"
                ' noDuplicates adds a KeyForJoin built from both row ids. Example: minute 12 on
                ' BoQ row 7 gives '12_7'.
                If noDuplicates Then ifields += ", mn.RowId || '_' || bq.RowID as KeyForJoin"
            End If
        Else
            ' Files at version 273 or later also carry the progress line number and the progress
            ' screen position.
            If LocalFileVersion >= 273 Then
                ifields = " mn.RowID, mn.ProgressLineNumber, bq.BoQProgressPosOnScreen, mn.RowID as IDInMinutes, bq.ProgressStatementItBelongs, bq.BoQHexIndex as TaskIndex, mn.LineNumber"
                If noDuplicates Then ifields += ", mn.RowId || '_' || bq.RowID as KeyForJoin"
            Else
                ifields = " mn.RowID, mn.RowID as IDInMinutes, bq.ProgressStatementItBelongs, bq.BoQHexIndex as TaskIndex, mn.LineNumber"
                If noDuplicates Then ifields += ", mn.RowId || '_' || bq.RowID as KeyForJoin"
            End If

        End If
        Dim ProgressFieldJoined As Boolean = False
        ' Extra columns requested for every part: names starting with BOQ come from bq, and all
        ' others from mn.
        If fieldsNeededInAllViews IsNot Nothing Then
            For Each fm As String In fieldsNeededInAllViews
                If fm.StartsWith("BOQ") Then
                    ifields += ", bq." & fm
                Else
                    ifields += ", mn." & fm
                End If
            Next
        End If

        ' Intialize join
        InnerJoins = " FROM Minutes mn "
        ' NbType counts joins against MaxJoins. The first part starts at 7 and later parts at 6,
        ' and NbMinutesTypes keeps the current part's starting value to tell whether a part holds
        ' anything beyond its base.
        NbType = 7
        If ProgressFieldJoined Then
            If ShowDeletedProgressStatements Then
                InnerJoins += " LEFT JOIN Minutes ap ON mn.Guid = ap.Guid AND ap.ProgressStatementItBelongs = 0"
            Else
                InnerJoins += " INNER JOIN Minutes ap ON mn.Guid = ap.Guid AND ap.ProgressStatementItBelongs = 0"
            End If
        End If
        ' Base joins: FromBase views that are not for calculation reach BoQ through BASE.
        ' Calculation views join each minute to its own BoQ line. Other views join on
        ' BOQLinkedToParent.
        If usage <> ViewUsage.ForCalculation And FromBase Then
            InnerJoins += " INNER JOIN BASE ba ON mn.RowID = ba.IDInMinutes INNER JOIN BoQ bq ON ba.BoQHexIndex = bq.BoQHexIndex AND mn.ProgressStatementItBelongs = bq.ProgressStatementItBelongs"
        Else
            If usage = ViewUsage.ForCalculation Then
                ' No aggregation so we get the BoQ of the Minutes only. This allows INTENSIVE INDEXATION
                InnerJoins += " INNER JOIN BoQ bq ON mn.TaskIndex = bq.BoQHexIndex AND mn.ProgressStatementItBelongs = bq.ProgressStatementItBelongs"
            Else
                InnerJoins += " INNER JOIN BoQ bq ON mn.TaskIndex = bq.BOQLinkedToParent AND mn.ProgressStatementItBelongs = bq.ProgressStatementItBelongs"
            End If
        End If

        ' Join tables containing Gantt variables and put variables in output fields
        If NeedJoinHM Or CouldNeedJoinHM Then
            ' The host minute hm is the Minutes row with the BASE entry's TaskIndex and
            ' LineNumber, in the same progress statement.
            InnerJoins += " LEFT JOIN Minutes hm ON hm.Taskindex = ba.Taskindex AND hm.Linenumber = ba.Linenumber AND hm.ProgressStatementItBelongs = mn.ProgressStatementItBelongs"
        End If

        ' The Gantt joins and extra columns built at the top of the method go into the first part.
        For Each s As String In GanttLeftJoins
            InnerJoins += s
        Next
        For Each s As String In JoinOnHmString
            ifields += s
        Next

        ' This is the first part's baseline. A part holds content once NbType exceeds it.
        NbMinutesTypes = NbType
        ' NextField is the one-based number of the part being filled.
        Dim NextField As Integer = 1
        Dim ViewNames As New List(Of String)
        ' Groups are packed in order: Minutes, MT, WF, PL, then the extended buckets from the last
        ' opened down to bucket 0. Example: with two buckets (NbExtendedTables 1), i = 4 takes
        ' bucket 1 and i = 5 takes bucket 0.
        For i As Integer = 0 To 4 + NbExtendedTables

            Dim j As List(Of String) = Nothing
            Dim f As List(Of String) = Nothing
            Dim m As Integer = 0

            Select Case i
                Case 0
                    j = MinutesLeftJoins
                    f = MinutesSelectors
                    m = 0
                Case 1
                    j = MtInnerJoins
                    f = MtSelectors
                    m = 1
                Case 2
                    j = WfInnerJoins
                    f = WfSelectors
                    m = 2
                Case 3
                    j = PlInnerJoins
                    f = PlSelectors
                    m = 3
                Case Else
                    j = ExtendedLeftJoins(NbExtendedTables - (i - 4))
                    f = FreeColsSelectors(NbExtendedTables - (i - 4))
                    ' m is the group code the passes above wrote into fields. It is used to find
                    ' this group's fields.
                    m = MaxViews + (NbExtendedTables - (i - 4))
            End Select

            ' If the current part already holds a group and this group would push it past
            ' MaxJoins, the part is created and a new part started. Example: MaxJoins 30, a part
            ' at 12, and an MT group of 20 joins make 32, which exceeds 30. Part $1 is created,
            ' and MT goes into part 2, which starts at 6.
            If NbType > NbMinutesTypes And NbType + j.Count > MaxJoins Then 'No more joins

                ' Every part of a split view, including the last, uses WhereClause2.
                CreateMinutesViewPart(ViewName & "$" & NextField, Type, InnerJoins, ifields, WhereClause2)
                ViewNames.Add(ViewName & "$" & NextField)

                ' Later parts start with the key columns only: KeyForJoin with noDuplicates,
                ' otherwise RowId plus the progress and task columns.
                If noDuplicates Then
                    If FromBase Then
                        ifields = "ba.RowId as KeyForJoin, mn.ProgressStatementItBelongs, ba.TaskIndex, ba.LineNumber"
                    Else
                        ifields = "mn.RowId || '_' || bq.RowID as KeyForJoin, mn.ProgressStatementItBelongs, mn.taskindex as TaskIndex, mn.LineNumber"
                    End If
                Else
                    If LocalFileVersion >= 273 Then
                        ifields = "mn.RowId, mn.ProgressLinenumber, bq.BoQProgressPosOnScreen, mn.ProgressStatementItBelongs, bq.BoQHexIndex as TaskIndex, mn.LineNumber"
                    Else
                        ifields = "mn.RowId, mn.ProgressStatementItBelongs, bq.BoQHexIndex as TaskIndex, mn.LineNumber"
                    End If
                End If

                If fieldsNeededInAllViews IsNot Nothing Then
                    For Each fm As String In fieldsNeededInAllViews
                        If fm.StartsWith("BOQ") Then
                            ifields += ", bq." & fm
                        Else
                            ifields += ", mn." & fm
                        End If
                    Next
                End If

                ' A new part repeats the base joins from scratch and starts its count at 6.
                InnerJoins = " FROM Minutes mn "
                NbType = 6
                NbMinutesTypes = NbType
                ' Join three main tables again
                If usage <> ViewUsage.ForCalculation And FromBase Then
                    InnerJoins += " INNER JOIN BASE ba ON mn.RowID = ba.IDInMinutes INNER JOIN BoQ bq ON ba.BoQHexIndex = bq.BoQHexIndex AND mn.ProgressStatementItBelongs = bq.ProgressStatementItBelongs"
                Else
                    If usage = ViewUsage.ForCalculation Then
                        ' No aggregation so we get the BoQ of the Minutes only. This allows INTENSIVE INDEXATION
                        InnerJoins += " INNER JOIN BoQ bq ON mn.TaskIndex = bq.BoQHexIndex AND mn.ProgressStatementItBelongs = bq.ProgressStatementItBelongs"
                    Else
                        InnerJoins += " INNER JOIN BoQ bq ON mn.TaskIndex = bq.BOQLinkedToParent AND mn.ProgressStatementItBelongs = bq.ProgressStatementItBelongs"
                    End If
                End If
                ' Later parts add the hm join only when CouldNeedJoinHM is set.
                If CouldNeedJoinHM Then
                    InnerJoins += " LEFT JOIN Minutes hm ON hm.Taskindex = ba.Taskindex AND hm.Linenumber = ba.Linenumber AND hm.ProgressStatementItBelongs = mn.ProgressStatementItBelongs"
                End If

                For Each s As String In GanttLeftJoins
                    InnerJoins += s
                Next

                ' The Gantt and quantity columns are repeated in later parts only when
                ' noDuplicates is off.
                If Not noDuplicates Then
                    For Each s As String In JoinOnHmString
                        ifields += s
                    Next
                End If

                ' Needing more parts than MaxViews aborts with an error message and returns
                ' Nothing.
                NextField += 1
                If NextField > MaxViews Then
                    MyMsgBoxForAPI(My.Resources.CannotCreateMinutesView, MsgBoxStyle.Critical, My.Resources.ErrorSimple, 0)
                    Return Nothing
                End If
            End If

            ' A group that fits is appended to the part, and its fields are relabelled with the
            ' part's zero-based index (NextField - 1).
            If NbType + j.Count <= MaxJoins Then
                NbType += j.Count
                For Each s As String In j
                    InnerJoins += s
                Next
                For Each s As String In f
                    ifields += s
                Next
                ' Group 0 fields already carry 0, the index of the first part, so they need no
                ' relabelling.
                If i > 0 Then
                    For Each v As String In keys
                        If fields(v) = m Then fields(v) = NextField - 1
                    Next
                End If
            Else
                ' A group too large even for an empty part cannot be placed anywhere, so creation
                ' fails with an error.
                If NbType <= NbMinutesTypes Then
                    MyMsgBoxForAPI(My.Resources.CannotCreateMinutesView, MsgBoxStyle.Critical, My.Resources.ErrorSimple, 0)
                    Return Nothing
                End If
            End If
        Next

        ' Build views if any field has been selected
        If NextField = 1 Then
            ' An unsplit view keeps the plain ViewName and uses WhereClause1.
            CreateMinutesViewPart(ViewName, Type, InnerJoins, ifields, WhereClause1)
            ViewNames.Add(ViewName)
        Else
            ' The last part of a split view is created here, after the loop, under
            ' ViewName$NextField.
            CreateMinutesViewPart(ViewName & "$" & NextField, Type, InnerJoins, ifields, WhereClause2)
            ViewNames.Add(ViewName & "$" & NextField)
        End If

        ' Names are in creation order, so the last entry is the final part.
        Return ViewNames
    End Function


End Class
End Namespace

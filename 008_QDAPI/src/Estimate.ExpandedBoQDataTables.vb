' Builds SQLite queries that total estimate minute data for the worksheet columns that ask for it,
' either per bill-of-quantities position or per breakdown value, and runs them on
' EstimateConnection. The user-column method reads field names and options from fixed worksheet
' rows and turns each qualifying column into a SUM expression keyed by column index. It also
' collects the source fields those expressions need and asks CreateMinutesView for views that hold
' them. It then fills one DataTable per view or, in breakdown mode, stores the query as temporary
' views for later reads. When DatabaseOfEstimate is set, a second view set is joined to the first
' by UNION ALL and summed again. The WBS-column method follows the same path of reading columns,
' building a view and querying it, but selects plain values through CreateBoQView.
Imports System.Data.SQLite
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    'Adaptation et accelération du calcul
    'pour chaque article, une astuce est de ne pas refaire le warning si c'est identique
    'Une autre astuce à la fin est de faire charger les articles 1 par 1 avant de faire apparaitre le tableau

    'le dictionnaire de liste chainée Dependency Tree est constitué au moment du Create Item avec la valeur=colonne et clef=numéro

#Region "Database multiple"

#Region "Get Data Table to Load User Cols of expanded BoQ"
    ''' <summary>
    ''' Returns one DataTable per minutes view, keyed on PosOnScreen, with a ColN column for each
    ''' chosen worksheet column N. It recreates fields and ColToView for the caller, and ColToView
    ''' maps each column to the table that carries it. With a non-empty BreakDown it returns Nothing
    ''' and leaves its result in temporary views named after ViewName. It also returns Nothing when
    ''' no column qualifies or when a breakdown would need more than one view.
    ''' </summary>
    Public Function GetDataTableToLoadUserColsOfExpandedBoQ(Worksheet As SpreadsheetGear.IWorksheet, SellingToo As Boolean, ByRef fields As SortedList(Of Integer, String), ByRef ColToView As Dictionary(Of Integer, Integer), Optional ByVal BreakDown As String = "", Optional ByVal ViewName As String = "", Optional ByVal Selling As Boolean = False, Optional ByVal MultiplesheetBreakdown As String = "", Optional ByVal MultiplesheetFieldItem As String = "", Optional ByVal SetOfField As String = "", Optional ByVal TimeKindIds As Dictionary(Of Integer, String) = Nothing) As DataTable()
        'si ce n'est pas une base de données, il faut créer une table à partir de laquelle on pourra créer la table qui est directement envoyée
        If DatabaseOfEstimate Then
            ' CreateBaseTable runs only when DatabaseOfEstimate is True, before any view below is
            ' built.
            CreateBaseTable()
        End If

        ' Both ByRef outputs are replaced, so whatever the caller passed in is discarded.
        fields = New SortedList(Of Integer, String)
        ColToView = New Dictionary(Of Integer, Integer)

        'une seule colonne par champs
        Dim RequestString, View2, View3 As String
        ' Keys are the source field names the views must expose. The values, zero here, are later
        ' compared with the view index to decide in which view's query a field is summed.
        Dim ColCosts As New Dictionary(Of String, Integer)
        Dim ColHours As New Dictionary(Of String, Integer)
        ' Maps each fields key to the source field that decides its view, for the ColCosts lookup
        ' in the query loop.
        Dim FieldToColIndex As New Dictionary(Of Integer, String)

        Initialize(False)

        'on fait un tri d'élimination : le ne met pas dans la colonne
        Dim c1 As Integer = 26                  'on traite les champs à partir de la colonne 27
        ' Without a breakdown, worksheet columns 26 to 255 are scanned; 255 is column IV.
        Dim c2 As Integer = 255
        Dim ForGantt As Boolean = (BreakDown = "KeyInGantt")
        ' Every SUM is multiplied by QTYPart2 for position totals and by QTYPart1 in breakdown
        ' mode. The _Options view later swaps QTYPart1 for QTYPart1o.
        Dim mult As String = If(BreakDown = "", "*QTYPart2", "*QTYPart1")

        If BreakDown <> "" Then
            c1 = 1
            c2 = GetLastColumn(Worksheet)
            ' Cell IV2 names the sheet kind, and MATERIAL or WORKFORCE add fixed result slots
            ' beside the scanned columns. Those slot numbers share one SortedList with column
            ' indexes, and SortedList.Add throws on a duplicate key.
            Select Case Worksheet.Cells("IV2").Text
                Case "MATERIAL"
                    'si il faut un champ totalcost

                    Dim ColName As String = Worksheet.Cells("IV4").Text
                    If Selling = False Then
                        ' Slot 2 removes both coefficient and rebate: with TotalCost 120,
                        ' Coefficient 1.2 and Rebate 20, 120/1.2 = 100 and 100/(1-0.2) = 125, then
                        ' times QTYPart1. Slot 4 gives 100 and slot 6 gives 120.
                        fields.Add(2, String.Format("SUM({0}_TotalCost/{0}_Coefficient/(1-{0}_Rebate/100){1})", ColName, mult))
                        fields.Add(4, String.Format("SUM({0}_TotalCost/{0}_Coefficient{1})", ColName, mult))
                        fields.Add(6, String.Format("SUM({0}_TotalCost{1})", ColName, mult))

                        ' Coefficient and Rebate are listed so the view exposes them for the slot
                        ' 2 and slot 4 formulas, even though only TotalCost decides the view.
                        ColCosts.Add(ColName & "_TotalCost", 0)
                        ColCosts.Add(ColName & "_Coefficient", 0)
                        ColCosts.Add(ColName & "_Rebate", 0)
                        FieldToColIndex.Add(2, ColName & "_TotalCost")
                        FieldToColIndex.Add(4, ColName & "_TotalCost")
                        FieldToColIndex.Add(6, ColName & "_TotalCost")
                    End If

                Case "WORKFORCE"
                    'si il faut un champ timecost

                    Dim ColName As String = Worksheet.Cells("IV4").Text
                    If Selling = False Then
                        ' Slot 8 is the time without its coefficient and slot 11 the raw time,
                        ' both multiplied by QTYPart1.
                        fields.Add(8, String.Format("SUM({0}_TotalTime/{0}_Coefficient{1})", ColName, mult))
                        fields.Add(11, String.Format("SUM({0}_TotalTime{1})", ColName, mult))

                        ColCosts.Add(ColName & "_TotalTime", 0)
                        ColCosts.Add(ColName & "_Coefficient", 0)
                        FieldToColIndex.Add(8, ColName & "_TotalTime")
                        FieldToColIndex.Add(11, ColName & "_TotalTime")
                    End If
            End Select
        End If

        ' With TimeKindIds, worksheet columns are ignored and one time total per kind is built
        ' instead. Column names take their prefix from SetOfField, so "LABOR" gives
        ' LABOR_TotalTime, LABOR_KindID and LABOR_TimeRate.
        If TimeKindIds IsNot Nothing Then
            Dim ColName As String = "WORKFORCE_TotalTime".Replace("WORKFORCE_", SetOfField & "_")
            Dim ColNameKindId As String = "WORKFORCE_KindID".Replace("WORKFORCE_", SetOfField & "_")
            Dim ColNameTimeRate As String = "WORKFORCE_TimeRate".Replace("WORKFORCE_", SetOfField & "_")

            ' If the time field is not a known minute column, nothing is added, fields stays empty
            ' and the method returns Nothing.
            If VarColsMinutes.ContainsKey(ColName) Then
                If Not ColCosts.ContainsKey(ColName) Then ColCosts.Add(ColName, 0)
                If Not ColHours.ContainsKey(ColName) Then ColHours.Add(ColName, 0)

                If Not ColCosts.ContainsKey(ColNameTimeRate) Then ColCosts.Add(ColNameTimeRate, 0)
                If Not ColHours.ContainsKey(ColNameTimeRate) Then ColHours.Add(ColNameTimeRate, 0)

                'On fait un pour chaque kindID (attention aux doublons)
                For Each KindId As Integer In TimeKindIds.Keys
                    ' Single quotes are doubled to make a valid SQL literal, so Night's becomes
                    ' 'Night''s'.
                    Dim StrTime As String = "'" & TimeKindIds(KindId).Replace("'", "''") & "'"
                    ' Rows of other kinds contribute 0.0, so each kind's column sums only its own
                    ' time. The multiplier follows END and scales the CASE result.
                    Dim FieldString As String = "SUM(CASE WHEN " & ColNameKindId & " IN (" & StrTime & ") THEN " & ColName & " ELSE 0.0 END " & mult & ")"
                    ' The kind id itself is the fields key and the ColN suffix, so ids must differ
                    ' from each other.
                    fields.Add(KindId, FieldString)
                    FieldToColIndex.Add(KindId, ColNameKindId)
                    If Not ColCosts.ContainsKey(ColNameKindId) Then
                        ColCosts.Add(ColNameKindId, 0)
                        ColHours.Add(ColNameKindId, 0)
                    End If
                Next
            End If

        Else
            For Col As Integer = c1 To c2   'boucle sur les champs
                ' Row 7 holds the field name and row 0 must read Field or User. In breakdown mode
                ' that row 0 test is skipped and any named column from 1 to the last column is
                ' considered.
                If Worksheet.Cells(7, Col).Text <> "" Then          'la ligne 7 (index 6) contient le nom du champ (ColName)
                    If BreakDown <> "" OrElse Worksheet.Cells(0, Col).Text = "Field" OrElse Worksheet.Cells(0, Col).Text = "User" Then      'pour la line 0 (Index 0) 5=Field ou User, 6=None
                        'si c'est un champ qui a besoin d'un total ou rien n'est sélectionné
                        Dim ColName As String = Worksheet.Cells(7, Col).Text
                        ' Row 8 holds an optional lookup field. A trailing # asks for currency
                        ' conversion and is trimmed off to get the field name.
                        Dim LookUp As String = Worksheet.Cells(8, Col).Text   'colonne 9 surchargeable
                        Dim LookUp2 As String = LookUp.TrimEnd("#"c)
                        If VarColsMinutes.ContainsKey(ColName) Then 'à partir chaque champ non coché, on n'ajoute pas dans DependencyTree
                            'si dès le départ, doit avoir un total obligatoire
                            Dim VarCol As ColumnDefiner = VarColsMinutes(ColName)
                            ' When the column's definition has a ProgressField, the format and sum
                            ' checks use that field's definition, while the summed field stays
                            ' ColName. An unknown ProgressField skips the column.
                            If VarCol.ProgressField <> "" Then
                                If VarColsMinutes.ContainsKey(VarCol.ProgressField) Then
                                    VarCol = VarColsMinutes(VarCol.ProgressField)
                                Else
                                    Continue For
                                End If
                            End If
                            ' Only numeric fields flagged NeedsSum are summed, and only if they
                            ' are in DependencyTree and their lookup is empty or a known minute
                            ' field. Fields whose calculation is not Costs also need SellingToo.
                            If VarCol.FieldFormat = FieldFormat.Number AndAlso VarCol.NeedsSum = True Then
                                If DependencyTree.ContainsKey(ColName) And (LookUp2 = "" OrElse VarColsMinutes.ContainsKey(LookUp2)) Then
                                    If DependencyTree(ColName).calc = DependencyInfo.calculation.Costs OrElse SellingToo Then
                                        If Not ColCosts.ContainsKey(ColName) Then ColCosts.Add(ColName, 0)
                                        If LookUp2 <> "" Then
                                            If Not ColHours.ContainsKey(ColName) Then ColHours.Add(ColName, 0)
                                            ' Row 9 holds comma-separated lookup values; after
                                            ' quoting, A,B becomes 'A','B' for the IN list.
                                            Dim ids As String = Worksheet.Cells(9, Col).Text    'pourrait être arrangé directement quand on le met dans le champ
                                            ids = "'" & ids.Replace("'", "''").Replace(",", "','") & "'"
                                            Dim FieldString As String = ""
                                            If LookUp.EndsWith("#") Then
                                                'dans ce cas il se passe une choose and devide pour avoir un champ qui sera converti dans la monnaie d'affichage
                                                Dim CurrencyName As String = LookUp2.Replace("Currency", "CurrencyRate")
                                                FieldString = "SUM(CASE WHEN " & LookUp2 & " IN (" & ids & ") THEN " & ColName & "/" & CurrencyName & " ELSE 0.0 END " & mult & ")"
                                                If Not ColCosts.ContainsKey(CurrencyName) Then
                                                    ColCosts.Add(CurrencyName, 0)
                                                    ColHours.Add(CurrencyName, 0)
                                                End If
                                            Else
                                                FieldString = "SUM(CASE WHEN " & LookUp2 & " IN (" & ids & ") THEN " & ColName & " ELSE 0.0 END " & mult & ")"
                                            End If
                                            ' With a lookup, the view is chosen by the lookup
                                            ' field, not by ColName.
                                            fields.Add(Col, FieldString)
                                            FieldToColIndex.Add(Col, LookUp2)
                                            If Not ColCosts.ContainsKey(LookUp2) Then
                                                ColCosts.Add(LookUp2, 0)
                                                ColHours.Add(LookUp2, 0)
                                            End If
                                        Else
                                            'pas de lookup et donc pas de breakdown et pas de condition sur un champ
                                            fields.Add(Col, "SUM(" & ColName & " " & mult & ")")
                                            FieldToColIndex.Add(Col, ColName)
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        'on fait un premier calcul pour avoir toutes les valeurs de colonne
        Dim mandatoryfields As New List(Of String)
        ' These two fields are always requested from the view. BOQQuantity and BOQByTotal are
        ' added only for position totals, where they are selected and grouped on.
        mandatoryfields.Add("ReferenceToInternalArticle")
        mandatoryfields.Add("Quantity")

        If BreakDown = "" Then
            mandatoryfields.Add("BOQQuantity")
            mandatoryfields.Add("BOQByTotal")
        End If

        'ColCosts et ColHours sont les listes ou les clefs sont des champs minutes ou des champs de breakdown
        'et où item est l'index de colonne

        If fields.Count > 0 Then
            ' The breakdown field, the multi-sheet filter field and, for the Gantt breakdown,
            ' TaskInGantt are added so the view exposes columns used in SELECT, WHERE and GROUP
            ' BY.
            If BreakDown <> "" AndAlso Not ColCosts.ContainsKey(BreakDown) Then
                ColCosts.Add(BreakDown, 0)
            End If

            If MultiplesheetBreakdown <> "" AndAlso Not ColCosts.ContainsKey(MultiplesheetBreakdown) Then
                ColCosts.Add(MultiplesheetBreakdown, 0)
            End If

            If BreakDown = "KeyInGantt" AndAlso Not ColCosts.ContainsKey("TaskInGantt") Then
                ColCosts.Add("TaskInGantt", 0)
            End If

            ' Views receives ColCosts and ColHours. The loop below reads ColCosts values as view
            ' indexes, so a field whose entry holds k is summed only in the query on Views(k).
            Dim Views As List(Of ViewInfo) = CreateMinutesView(If(ForGantt, ViewType.ForOneGantt, ViewType.ForTwoScreens), ColCosts, "MyBoQView", KindAndNames.MnemonicOnly, 60, False, mandatoryfields, ColHours, If(ForGantt, ViewUsage.Gantt, ViewUsage.BookKeeping), False, "", "", False, False, "", False)
            Dim ViewsB As List(Of ViewInfo) = Nothing
            If DatabaseOfEstimate Then
                ' The second set differs by the True argument and its name. ViewsB is read with
                ' the same index as Views.
                ViewsB = CreateMinutesView(If(ForGantt, ViewType.ForOneGantt, ViewType.ForTwoScreens), ColCosts, "MyBoQViewB", KindAndNames.MnemonicOnly, 60, False, mandatoryfields, ColHours, If(ForGantt, ViewUsage.Gantt, ViewUsage.BookKeeping), True, "", "", False, False, "", False)
            End If

            ' Breakdown results are stored as a single temporary view, so a split across several
            ' views stops with an error message.
            If Views.Count > 1 And BreakDown <> "" Then
                Common.MyMsgBoxForAPI(String.Format(My.Resources.CannotLoadOverheadSheet, Worksheet.Name), MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
                Return Nothing
            End If

            ' One table per view, each holding only the columns whose field maps to that view.
            Dim dt(Views.Count - 1) As DataTable
            For MainViewIndex As Integer = 0 To Views.Count - 1
                Dim ViewNameToUse As String
                If BreakDown <> "" Then
                    ViewNameToUse = BreakDown
                    Select Case ViewNameToUse
                        ' For these text breakdowns the key is grouped case-insensitively, so abc
                        ' and ABC land in one row, and UpperKind carries the uppercased key.
                        Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                            View2 = "SELECT " & BreakDown & ", UPPER(" & BreakDown & ") AS UpperKind"
                        Case Else
                            View2 = "SELECT " & BreakDown
                    End Select
                    If BreakDown = "KeyInGantt" Then View2 &= ", GanttPosition, GanttStartDate, TaskInGantt"

                Else
                    View2 = "SELECT PosOnScreen, BOQQuantity, BOQByTotal"
                End If

                For Each Col As Integer In fields.Keys
                    ' ColToView records which table in dt holds ColN.
                    If ColCosts(FieldToColIndex(Col)) = MainViewIndex Then
                        View2 &= ", " & fields(Col) & " AS Col" & Col
                        ColToView.Add(Col, MainViewIndex)
                    End If
                Next
                View2 &= " FROM " & Views(MainViewIndex).ViewName

                If TimeKindIds Is Nothing Then
                    ' Only rows are totalled that have linenumber above zero, the view's own
                    ' progress statement, a TaskIndex starting with 001 and an empty
                    ' ReferenceToInternalArticle. The TimeKindIds form replaces the 001 prefix
                    ' test with an inequality against a fixed value.
                    View2 &= " WHERE linenumber > 0 AND ProgressStatementItBelongs = " & Views(MainViewIndex).Progress & " AND TaskIndex Like '001%' AND ReferenceToInternalArticle = ''"
                Else
                    View2 &= " WHERE linenumber > 0 AND ProgressStatementItBelongs = " & Views(MainViewIndex).Progress & " AND TaskIndex <> 'YYYYYYYYYYYYYYYYYYYYYYYY' AND ReferenceToInternalArticle = ''"
                End If

                If MultiplesheetBreakdown <> "" Then
                    ' MultiplesheetFieldItem is inserted as is, so it must already be a quoted,
                    ' comma-separated SQL list.
                    View2 = View2 & " AND " & MultiplesheetBreakdown & " IN (" & MultiplesheetFieldItem & ")"
                End If

                If BreakDown <> "" Then
                    Select Case BreakDown
                        Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                            'pour éviter les doublons : If Upper(BreakDown) <> BreakDown Then ...
                            View2 &= " GROUP BY UPPER(" & BreakDown & ")"
                        Case Else
                            View2 &= " GROUP BY " & BreakDown
                    End Select
                Else
                    View2 &= " GROUP BY PosOnScreen, BOQQuantity, BOQByTotal "
                End If
                RequestString = View2

                ' The second view set is queried with the estimate's current progress statement
                ' and without the linenumber and article filters. RequestString then wraps both
                ' queries in a UNION ALL and sums each ColN again per key.
                If DatabaseOfEstimate Then
                    If BreakDown <> "" Then
                        View3 = "SELECT " & BreakDown & If(BreakDown = "Manufacturer" OrElse BreakDown = "Family" OrElse BreakDown = "Supplier" OrElse BreakDown = "UserDefinedField", ", UPPER(" & BreakDown & ") AS UpperKind", "")
                        RequestString = View3
                        If BreakDown = "KeyInGantt" Then RequestString &= ", GanttPosition, GanttStartDate, TaskInGantt"
                        If BreakDown = "KeyInGantt" Then View3 &= ", GanttPosition, GanttStartDate, TaskInGantt"
                    Else
                        ' Example: if position 10 totals 5 in Col30 of the first query and 3 in
                        ' the second, the outer query returns 8.
                        RequestString = "SELECT PosOnScreen, BOQQuantity, BOQByTotal"
                        View3 = "SELECT PosOnScreen, BOQQuantity, BOQByTotal"
                    End If
                    For Each Col As Integer In fields.Keys
                        If ColCosts(FieldToColIndex(Col)) = MainViewIndex Then
                            View3 &= ", " & fields(Col) & " AS Col" & Col
                            RequestString &= ", SUM(Col" & Col & ") AS Col" & Col
                        End If
                    Next
                    View3 &= " FROM " & ViewsB(MainViewIndex).ViewName

                    If TimeKindIds Is Nothing Then
                        View3 &= " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND TaskIndex Like '001%'"
                    Else
                        View3 &= " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement
                    End If

                    If MultiplesheetBreakdown <> "" Then
                        View3 = View3 & " AND " & MultiplesheetBreakdown & " IN (" & MultiplesheetFieldItem & ")"
                    End If

                    If BreakDown <> "" Then
                        Select Case BreakDown
                            Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                                View3 &= " GROUP BY UPPER(" & BreakDown & ")"
                                RequestString &= " FROM (" & View2 & " UNION ALL " & View3 & ") GROUP BY UPPER(" & BreakDown & ")"
                            Case Else
                                View3 &= " GROUP BY " & BreakDown
                                RequestString &= " FROM (" & View2 & " UNION ALL " & View3 & ") GROUP BY " & BreakDown
                        End Select
                    Else
                        View3 &= " GROUP BY PosOnScreen, BOQQuantity, BOQByTotal "
                        RequestString &= " FROM (" & View2 & " UNION ALL " & View3 & ") GROUP BY PosOnScreen, BOQQuantity, BOQByTotal"
                    End If
                End If

                If BreakDown <> "" Then

                    ' Views of the same names are dropped first so repeated calls can recreate
                    ' them. TEMP views live only on this connection.
                    Dim com As New SQLiteCommand("Drop View If Exists " & ViewName, EstimateConnection)   'on efface une première view (qui re servira tel quelle)
                    com.ExecuteNonQuery()
                    com.CommandText = "Create TEMP View " & ViewName & " AS " & RequestString
                    com.ExecuteNonQuery()

                    'on crée aussi quelques views  de plus
                    com.CommandText = "Drop View If Exists " & ViewName & "_Options"
                    com.ExecuteNonQuery()
                    ' The _Options view is the same query with every QTYPart1 changed to
                    ' QTYPart1o.
                    Dim temp As String = RequestString.Replace("QTYPart1", "QTYPart1o")
                    com.CommandText = "Create TEMP View " & ViewName & "_Options AS " & temp
                    com.ExecuteNonQuery()

                    com.CommandText = "Drop View If Exists " & ViewName & "_Hat"
                    com.ExecuteNonQuery()
                    ' The _Hat view replaces the 001 TaskIndex prefix test with an equality on a
                    ' fixed key. In the TimeKindIds form there is no such test and the text stays
                    ' unchanged.
                    temp = RequestString.Replace("Like '001%'", "= 'ZZZZZZZZZZZZZZZZZZZZZZZZ'")
                    com.CommandText = "Create TEMP View " & ViewName & "_Hat AS " & temp
                    com.ExecuteNonQuery()
                    ' Returns after the first view, which is the only one allowed in breakdown
                    ' mode.
                    Return Nothing
                End If

                'Make DataAdapter and DataTable and fill DataTable
                Dim ad As New SQLiteDataAdapter(RequestString, EstimateConnection)
                dt(MainViewIndex) = New DataTable
                ad.Fill(dt(MainViewIndex))

                ' The primary key on PosOnScreen lets callers find a position's row with
                ' Rows.Find. It requires one row per position.
                Dim pk(0) As DataColumn
                pk(0) = dt(MainViewIndex).Columns("PosOnScreen")
                dt(MainViewIndex).PrimaryKey = pk
            Next
            Return dt
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns one DataTable of plain WBS and user-column values per BoQ position, keyed on
    ''' PosOnScreen, with ColN for worksheet column N, or Nothing when no column qualifies. fields
    ''' maps each column to the view column it reads.
    ''' </summary>
    Public Function GetDataTableToLoadWBSColsOfExpandedBoQ(Worksheet As SpreadsheetGear.IWorksheet, ByRef fields As SortedList(Of Integer, String)) As DataTable

        fields = New SortedList(Of Integer, String)

        Dim RequestString As String

        Dim mandatoryfields As New List(Of String)
        Dim Col As Integer

        Initialize(False)

        'on fait un tri d'élimination : le ne met pas dans la colonne
        Dim c1 As Integer = 26                  'on traite les champs à partir de la colonne 27
        Dim WhichColName As String

        Do
            WhichColName = Worksheet.Cells(7, c1).Text                  'la ligne 7 (index 6) contient le nom du champ
            ' GroupSellingTotalPrice is read from BOQSellingDataFromMinute instead.
            If WhichColName = "GroupSellingTotalPrice" Then
                'In TransferEstimateToClient, we transfer data from DataFromMinutes table of estimates to DataFromMInutes Table in Client Estimates
                'In case of BOQ, we got those value.....and ad them to the BOQ
                'When loading a BOQ, in QDV 7 and every QDV where you need those items : they are copied in tTable DataFromMinutes and so you need the SUM of them
                'to increase the value of the field "GroupSellingTotalPrice" in the BOQ.
                WhichColName = "BOQSellingDataFromMinute"
                fields.Add(c1, WhichColName)
                If mandatoryfields.Contains(WhichColName) = False Then mandatoryfields.Add(WhichColName)
            ElseIf WhichColName = "" Then
            ElseIf Worksheet.Cells(0, c1).Text = "User" Then
                ' In VB, AndAlso binds tighter than OrElse, so the version 40 check applies only
                ' to _HasWBSVariables and _VariablesWorkbook; the other listed names are always
                ' taken.
                If WhichColName = "_MergingDate" OrElse WhichColName = "_SourceFile" _
                    OrElse WhichColName = "_Document" OrElse WhichColName = "_Workbook" OrElse WhichColName = "_TopDownHours" _
                            OrElse WhichColName = "_TopDownCostOfLabor" OrElse WhichColName = "_TopDownCostOfNonLabor" OrElse WhichColName = "_TopDownTotalCost" _
                                OrElse WhichColName = "_HasWBSVariables" AndAlso LorsaTro.Common.LicenseVersion.WhichVersion = 40 _
                                OrElse WhichColName = "_VariablesWorkbook" AndAlso LorsaTro.Common.LicenseVersion.WhichVersion = 40 Then
                    fields.Add(c1, WhichColName)
                    If mandatoryfields.Contains(WhichColName) = False Then mandatoryfields.Add(WhichColName)
                ElseIf Worksheet.Cells(8, c1).Text.Contains("C") Then
                    If Me.VarColsMinutes.ContainsKey(WhichColName) Then
                        Dim vc As ColumnDefiner = VarColsMinutes(WhichColName)
                        If vc.FromWhichTableWBS = FromWhichTableEnum.DataBoQFreeCols Then
                            fields.Add(c1, WhichColName)
                            If mandatoryfields.Contains(WhichColName) = False Then mandatoryfields.Add(WhichColName)
                        ElseIf vc.FromWhichTableWBS = FromWhichTableEnum.WBS OrElse WhichColName = "WBS_Level" Then
                            fields.Add(c1, WhichColName)
                            If mandatoryfields.Contains(WhichColName) = False Then mandatoryfields.Add(WhichColName)
                        ElseIf vc.FromWhichTableWBS = FromWhichTableEnum.DataMinutesExtended AndAlso Worksheet.Cells(8, c1).Text.Contains("E") Then
                            fields.Add(c1, WhichColName)
                            If mandatoryfields.Contains(WhichColName) = False Then mandatoryfields.Add(WhichColName)
                        ElseIf vc.FromWhichTableWBS = FromWhichTableEnum.ListBox AndAlso Worksheet.Cells(8, c1).Text.Contains("E") Then
                            ' mis uniquement pour une question de test
                            fields.Add(c1, WhichColName)
                            If mandatoryfields.Contains(WhichColName) = False Then mandatoryfields.Add(WhichColName)
                        End If
                    End If
                End If
            End If
            c1 = c1 + 1
        Loop Until c1 > 255                                  'column IV

        ' The view is rebuilt with the collected names even when none were found.
        Me.CreateBoQView("BoQViewReports", KindAndNames.NameOnly, mandatoryfields)

        If fields.Count > 0 Then

            RequestString = "SELECT BOQPosOnScreen as PosOnScreen, BOQQuantity, BOQByTotal"

            For Each Col In fields.Keys
                ' Columns are not aggregated, so for each BOQPosOnScreen group SQLite returns the
                ' values of one of the group's rows.
                RequestString &= "," & fields(Col) & " AS Col" & Col
            Next

            RequestString &= " FROM BoQViewReports "

            ' Only BoQ rows of the current progress statement whose BoQHexIndex starts with 001
            ' are read.
            RequestString &= " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND BoQHexIndex Like '001%' "

            RequestString &= " GROUP BY BOQPosOnScreen "

            Dim ad As New SQLiteDataAdapter(RequestString, EstimateConnection)

            Dim dt = New DataTable
            ad.Fill(dt)

            Dim pk(0) As DataColumn
            pk(0) = dt.Columns("PosOnScreen")
            dt.PrimaryKey = pk

            Return dt

        Else : Return Nothing
        End If

    End Function
#End Region

#End Region

End Class
End Namespace

Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports LorsaTro.Common
Imports System.Transactions
Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing.Printing

Imports DevExpress.XtraEditors

Imports Dispatcher.Dispatcher
Imports System.Windows.Forms
Imports System.Linq
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports Qdv.UserApi
Imports Newtonsoft
Imports Newtonsoft.Json
Imports LorsaTro.Common.Forms
Imports System.Web

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "overhead"

    ''' <summary>
    ''' Fills an overhead sheet from estimate data. The kind of sheet, read from IV2, sets the
    ''' grouping field and the item block size. SortedListe maps each zero-based target column to a
    ''' SQL SUM expression, and the target cells are zeroed before loading. A grouped query is then
    ''' run through LoadOverheadSheetPart up to three times: part 0 for base quantities, part 1 for
    ''' the hat when Me.Hat is set, and part 2 for options. Group values that LoadOverheadSheetPart
    ''' reports as unknown end up in MissingList.
    ''' </summary>
    Public Sub LoadOverheadSheet(ByVal worksheet As IWorksheet, ByVal Selling As Boolean, ByVal MissingList As Dictionary(Of String, List(Of String)))
        ' The quantity each sum is weighted by. The hat and options passes below rewrite this text
        ' with string Replace, so they depend on the exact spelling of BoQInternalQuantity and
        ' QuantityInBase here.
        Dim _BaseRange As String = "BoQInternalQuantity"
        If Me.DatabaseOfEstimate Then
            ' In an estimate database, rows whose TaskIndex equals this marker are weighted by
            ' QuantityInBase/Quantity instead of the BoQ quantity.
            _BaseRange = "CASE When TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' THEN QuantityInBase/Quantity ELSE BoQInternalQuantity END"
        End If
        Dim response As String
        ' The raw cell interface is used for the bulk SetNumber, SetFormula and SetText writes
        ' below.
        Dim values As Advanced.Cells.IValues = worksheet
        Dim _GroupBy As String = ""
        Dim WithProgressStatement As Boolean = False
        Dim MainView As String = ""
        Dim FiltersMainView As String = ""
        Dim SortedListe As New SortedList(Of Integer, String)
        Dim FieldsandPositionsGroupBy As New Dictionary(Of String, Integer)
        Dim GroupByKindColumn As Boolean = False
        ' These are defaults for sheets that do not set their own size. First_Item_Row is
        ' zero-based, so 11 is sheet row 12.
        Dim Nb_Item_Lines As Integer = 3
        Dim First_Item_Row As Integer = 11
        Dim UnknownList As New List(Of String)
        Dim LoadByWBS As Boolean = False

        Initialize(False)
        ' Template sheets are never loaded.
        If worksheet.Cells("IV3").Text = "TEMPLATE" Then
            Exit Sub
        End If
        ' Each kind sets _GroupBy, the column the query groups on. In the cost pass (Selling
        ' False), the kind sheets also get fixed formulas for set columns, built on the field
        ' prefix held in IV4.
        Select Case worksheet.Cells("IV2").Text
            Case "MATERIAL"
                _GroupBy = worksheet.Cells("IV4").Text & "_KindID"
                GroupByKindColumn = True
                Nb_Item_Lines = GetNbOfRows(worksheet)
                If Not Selling Then
                    ' Column 2 backs the coefficient and the rebate out of the total cost. With
                    ' TotalCost 110, Coefficient 1.1 and Rebate 20, one unit gives 110 / 1.1 / 0.8
                    ' = 125.
                    SortedListe.Add(2, String.Format("SUM(" + _BaseRange + "*{0}_TotalCost/{0}_Coefficient/(1-{0}_Rebate/100))", worksheet.Cells("IV4").Text))
                    SortedListe.Add(4, String.Format("SUM(" + _BaseRange + "*{0}_TotalCost/{0}_Coefficient)", worksheet.Cells("IV4").Text))
                    SortedListe.Add(6, String.Format("SUM(" + _BaseRange + "*{0}_TotalCost)", worksheet.Cells("IV4").Text))
                    ' These are the fields the minutes view must expose. Only the keys are used
                    ' here; the 0 values are placeholders.
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_TotalCost", 0)
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_Coefficient", 0)
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_Rebate", 0)
                End If
            Case "TIMEFRAMEM"
                Me.LoadTimeFrameFields(worksheet, False)
                _GroupBy = worksheet.Cells("IV4").Text & "_KindID"
                GroupByKindColumn = True
                Nb_Item_Lines = GetNbOfRows(worksheet)
                If Not Selling Then
                    SortedListe.Add(2, String.Format("SUM(" + _BaseRange + "*{0}_TotalCost)", worksheet.Cells("IV4").Text))
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_TotalCost", 0)
                End If
            Case "WORKFORCE"
                _GroupBy = worksheet.Cells("IV4").Text & "_KindID"
                GroupByKindColumn = True
                Nb_Item_Lines = GetNbOfRows(worksheet)
                If Not Selling Then
                    SortedListe.Add(8, String.Format("SUM(" + _BaseRange + "*{0}_TotalTime/{0}_Coefficient)", worksheet.Cells("IV4").Text))
                    SortedListe.Add(11, String.Format("SUM(" + _BaseRange + "*{0}_TotalTime)", worksheet.Cells("IV4").Text))
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_TotalTime", 0)
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_Coefficient", 0)
                End If
            Case "TIMEFRAMEW"
                Me.LoadTimeFrameFields(worksheet, False)
                _GroupBy = worksheet.Cells("IV4").Text & "_KindID"
                GroupByKindColumn = True
                Nb_Item_Lines = GetNbOfRows(worksheet)
                If Not Selling Then
                    ' Column 6 adds the time sum and the quantity sum into one figure.
                    SortedListe.Add(6, String.Format("SUM(" + _BaseRange + "*{0}_TotalTime) + SUM(" + _BaseRange + "*{0}_TotalQuantity)", worksheet.Cells("IV4").Text))
                    SortedListe.Add(7, String.Format("SUM(" + _BaseRange + "*{0}_TotalCost)", worksheet.Cells("IV4").Text))
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_TotalCost", 0)
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_TotalTime", 0)
                    FieldsandPositionsGroupBy.Add(worksheet.Cells("IV4").Text & "_TotalQuantity", 0)
                End If
            Case "LIST BOX"
                ' For a list box, IV4 names the field itself, with no _KindID suffix.
                _GroupBy = worksheet.Cells("IV4").Text
                ' We check if the object we want to use is a relevant object
                If VarColsMinutes.ContainsKey(_GroupBy) Then
                    ' IV5 set means a progress-statement sheet, whose main view field and filter
                    ' list come from IV5 and IV6. Otherwise they come from B9 and B10, but only
                    ' while A10 is False.
                    If worksheet.Cells("IV5").Text <> "" Then
                        WithProgressStatement = True
                        MainView = worksheet.Cells("IV5").Text
                        FiltersMainView = worksheet.Cells("IV6").Text
                    Else
                        If worksheet.Cells("A10").Value = False Then
                            MainView = worksheet.Cells("B9").Text
                            FiltersMainView = worksheet.Cells("B10").Text
                        End If
                    End If
                    ' The comma list becomes a quoted SQL list, e.g. A,O'B gives 'A','O''B'. An
                    ' empty filter gives ''.
                    FiltersMainView = "'" & FiltersMainView.Replace("'", "''").Replace(",", "','") & "'"
                    GroupByKindColumn = True
                    Nb_Item_Lines = GetNbOfRows(worksheet)
                    Dim dest As ColumnDefiner = VarColsMinutes(_GroupBy)
                    ' A grouping field oriented to WBS or hosting switches loading to the view
                    ' built by CreateViewToLoadColumnsInOverhead.
                    If dest.IsWBSOrHostingOriented Then LoadByWBS = True
                Else
                    Exit Sub
                End If
            Case "FAMILIES"
                _GroupBy = "Family"
                Nb_Item_Lines = GetNbOfRows(worksheet)
            Case "MANUFACTURERS"
                _GroupBy = "Manufacturer"
                Nb_Item_Lines = GetNbOfRows(worksheet)
            Case "SUPPLIERS"
                _GroupBy = "Supplier"
                Nb_Item_Lines = GetNbOfRows(worksheet)
            Case "PLANNER"
                ' Planner sheets load only when a Gantt feature is on. Their items start two rows
                ' lower, and they always load by WBS.
                If Me.GanttFeature = EGantt.NoGantt Then
                    Exit Sub
                Else
                    _GroupBy = "TaskInGantt"
                    Nb_Item_Lines = GetNbOfRows(worksheet)
                    First_Item_Row = 13
                    LoadByWBS = True
                End If
            Case "USER DEFINED FIELDS"
                _GroupBy = "UserDefinedField"
                Nb_Item_Lines = GetNbOfRows(worksheet)
            ' Currency sheets are fully handled by LoadCurrencies: once with False and once with
            ' True as the third argument. The six range names are taken from the IV2 text.
            Case "CURRENCIES"
                Nb_Item_Lines = GetNbOfRows(worksheet)
                If Not Selling Then CorrectFormulasInOverhead(worksheet, Nb_Item_Lines, First_Item_Row, False)
                Me.LoadCurrencies(worksheet, Selling, False, MissingList)
                Me.LoadCurrencies(worksheet, Selling, True, MissingList)
                FillRangeNames("IV2", worksheet, Nb_Item_Lines, First_Item_Row)
                Exit Sub
            Case "CUSTOM COLUMNS"
                Me.LoadCustomColumns(worksheet, Selling)
                FillRangeNames("IV2", worksheet, GetNbOfRows(worksheet), First_Item_Row)
                Exit Sub
            ' WBS sheets and unknown kinds are left untouched.
            Case "WBS"
                Exit Sub
            Case Else
                Exit Sub
        End Select
        Dim _Last_CostBreakDown_Column As Integer = GetLastColumn(worksheet)
        ' Formulas are corrected only in the cost pass, before any column is zeroed or loaded.
        If Not Selling Then CorrectFormulasInOverhead(worksheet, Nb_Item_Lines, First_Item_Row, False)

        ' Hide empty columns
        If worksheet.Cells("IV2").Text <> "TIMEFRAMEM" AndAlso worksheet.Cells("IV2").Text <> "TIMEFRAMEW" Then
            ' Scans every column up to the last one. Zero-based row 7 holds a field name, row 8
            ' its unit, and row 9 a comma list of unit values to filter on. Free factor, slave
            ' list and user columns are skipped.
            For S_Column As Integer = 1 To _Last_CostBreakDown_Column
                Dim ColKind As SortOfColumn = GetColumnKind(worksheet, S_Column)
                If worksheet.Cells(7, S_Column).Text <> "" Then
                    If ColKind <> SortOfColumn.FreeColumnWhichReturnsCostFactor AndAlso ColKind <> SortOfColumn.FreeColumnWhichReturnsSellingFactor AndAlso ColKind <> SortOfColumn.SlaveList AndAlso ColKind <> SortOfColumn.UserColumn Then
                        Dim varName As String = worksheet.Cells(7, S_Column).Text
                        Dim unit As String = worksheet.Cells(8, S_Column).Text
                        ' A trailing # on the unit means the amount is divided by that unit's rate
                        ' field, and minunit is the unit field name without the #.
                        Dim minunit As String = unit.TrimEnd("#"c)
                        Dim dest As ColumnDefiner
                        Dim unknownItem As Boolean = False

                        ' We check if the object we want to use is a relevant object
                        If VarColsMinutes.ContainsKey(varName) Then
                            dest = VarColsMinutes(varName)

                            ' We look for values of all headers entered by the users => we check if they are registered in the list of the fields 
                            ' id the field is registered, we'll add the header to fill the list and the formula in the overhead sheet
                            If DependencyTree.ContainsKey(varName) _
                                AndAlso dest.FieldFormat = Qdv.CommonApi.FieldFormat.Currency _
                                AndAlso dest.NeedsSum _
                                AndAlso (minunit = "" OrElse VarColsMinutes.ContainsKey(minunit)) Then
                                ' A column is loaded only in its own pass: Costs fields when
                                ' Selling is False, Selling fields when it is True, and NoCalc
                                ' fields shared with SharedField = 1 in the cost pass.
                                If (DependencyTree(varName).calc = Estimate.DependencyInfo.calculation.Costs And Not Selling) _
                                    OrElse (DependencyTree(varName).calc = Estimate.DependencyInfo.calculation.Selling And Selling) _
                                    OrElse (DependencyTree(varName).calc = Estimate.DependencyInfo.calculation.NoCalc And dest.SharedField = 1 And Not Selling) Then

                                    If Not FieldsandPositionsGroupBy.ContainsKey(varName) Then FieldsandPositionsGroupBy.Add(varName, 0)
                                    If dest.IsWBSOrHostingOriented Then LoadByWBS = True
                                    If minunit <> "" Then
                                        Dim field As String = worksheet.Cells(9, S_Column).Text
                                        field = "'" & field.Replace("'", "''").Replace(",", "','") & "'"
                                        Dim Overheadformula As String = ""
                                        Dim MinutesField As String
                                        If unit.EndsWith("#") Then
                                            ' The rate field name comes from replacing Currency
                                            ' with CurrencyRate in the unit. For example, a unit
                                            ' of MT_Currency# with filter USD gives SUM(qty * CASE
                                            ' WHEN MT_Currency IN ('USD') THEN
                                            ' field/MT_CurrencyRate ELSE 0.0 END).
                                            MinutesField = minunit.Replace("Currency", "CurrencyRate")
                                            Overheadformula = "SUM(" & _BaseRange & " * CASE WHEN " & minunit & " IN (" & field & ") THEN " & varName & "/" & MinutesField & " ELSE 0.0 END)"
                                            If Not FieldsandPositionsGroupBy.ContainsKey(MinutesField) Then FieldsandPositionsGroupBy.Add(MinutesField, 0)
                                        Else
                                            Overheadformula = "SUM(" & _BaseRange & " * CASE WHEN " & minunit & " IN (" & field & ") THEN " & varName & " ELSE 0.0 END)"
                                        End If
                                        SortedListe.Add(S_Column, Overheadformula)
                                        ' The unit field must also be in the view, since the CASE
                                        ' tests it.
                                        If Not FieldsandPositionsGroupBy.ContainsKey(minunit) Then FieldsandPositionsGroupBy.Add(minunit, 0)
                                        If VarColsMinutes.ContainsKey(minunit) Then
                                            dest = VarColsMinutes(minunit)
                                            If dest.IsWBSOrHostingOriented Then LoadByWBS = True
                                        Else
                                            Continue For
                                        End If
                                    Else
                                        ' Without a unit, the column is a plain weighted sum of
                                        ' the field.
                                        SortedListe.Add(S_Column, "SUM(" + _BaseRange + " * " & varName & ")")
                                        Continue For
                                    End If
                                End If
                            Else
                                ' If the field is not registered, we test if it's one of the 5 specific ones.
                                Select Case dest.HardColumnName
                                    ' Unregistered fields with these five hard column names are
                                    ' left as they are on the sheet. Any other unregistered field
                                    ' is marked unknown.
                                    Case "CoefficientMT", "CoefficientMTPct", "CoefficientWF", "CoefficientWFPct", "Rebate"
                                    Case Else
                                        unknownItem = True
                                End Select
                            End If
                        Else
                            unknownItem = True
                        End If
                        ' Unknown columns get =NA() in all three item blocks, which lie
                        ' Nb_Item_Lines + 3 rows apart. With First_Item_Row 11 and 5 lines, the
                        ' blocks are rows 11–15, 19–23 and 27–31. Header rows keep their content.
                        If unknownItem Then
                            For unLine As Integer = First_Item_Row To First_Item_Row + Nb_Item_Lines - 1
                                If Not RowIsAHeaderRow(worksheet, unLine) Then
                                    values.SetFormula(unLine, S_Column, "=NA()")
                                End If
                            Next
                            For unLine As Integer = First_Item_Row + Nb_Item_Lines + 3 To First_Item_Row + Nb_Item_Lines + 3 + Nb_Item_Lines - 1
                                If Not RowIsAHeaderRow(worksheet, unLine) Then
                                    values.SetFormula(unLine, S_Column, "=NA()")
                                End If
                            Next
                            For unLine As Integer = First_Item_Row + 2 * (Nb_Item_Lines + 3) To First_Item_Row + 2 * (Nb_Item_Lines + 3) + Nb_Item_Lines - 1
                                If Not RowIsAHeaderRow(worksheet, unLine) Then
                                    values.SetFormula(unLine, S_Column, "=NA()")
                                End If
                            Next
                        End If

                    End If
                End If
            Next
        End If
        Dim myField As Integer

        ' Each formula column is zeroed in the three blocks before loading, so cells left without
        ' a matching group read 0. These bounds include First_Item_Row + Nb_Item_Lines, e.g. rows
        ' 11 to 16 for 5 lines. Planner sheets zero header rows too.
        For Each myField In SortedListe.Keys
            For ICounter As Integer = First_Item_Row To First_Item_Row + Nb_Item_Lines
                If _GroupBy = "TaskInGantt" OrElse Not RowIsAHeaderRow(worksheet, ICounter) Then
                    values.SetNumber(ICounter, myField, 0.0)
                End If
            Next
            For ICounter As Integer = First_Item_Row + Nb_Item_Lines + 3 To First_Item_Row + Nb_Item_Lines + Nb_Item_Lines + 3
                If _GroupBy = "TaskInGantt" OrElse Not RowIsAHeaderRow(worksheet, ICounter) Then
                    values.SetNumber(ICounter, myField, 0.0)
                End If
            Next
            For ICounter As Integer = First_Item_Row + 2 * (Nb_Item_Lines + 3) _
                To First_Item_Row + 2 * (Nb_Item_Lines + 3) + Nb_Item_Lines
                If _GroupBy = "TaskInGantt" OrElse Not RowIsAHeaderRow(worksheet, ICounter) Then
                    values.SetNumber(ICounter, myField, 0.0)
                End If
            Next
        Next
        ' Planner sheets group on TaskInGantt, but the rows are matched on KeyInGantt, so that key
        ' is added to the view fields.
        Dim _GroupByKind As String = _GroupBy
        If Not FieldsandPositionsGroupBy.ContainsKey(_GroupBy) Then FieldsandPositionsGroupBy.Add(_GroupBy, 0)
        If _GroupBy = "TaskInGantt" Then
            If Not FieldsandPositionsGroupBy.ContainsKey("KeyInGantt") Then FieldsandPositionsGroupBy.Add("KeyInGantt", 0)
            _GroupByKind = "KeyInGantt"
        End If
        If MainView <> "" AndAlso Not FieldsandPositionsGroupBy.ContainsKey(MainView) Then FieldsandPositionsGroupBy.Add(MainView, 0)

        ' Nothing is queried when no column got a formula; see the Else branch.
        If SortedListe.Count > 0 Then
            ' if one or more formula may be added to the overhead sheet
            If LoadByWBS Then
                ' if we are in case of PPU or Hosted Overhead, we'll load the overhead sheet grouping by MainView

                Me.CreateViewToLoadColumnsInOverhead(worksheet, "OverheadView", _GroupByKind, Selling,
                                                     MainView, FiltersMainView, "", Nothing)

                ' Rows come back in sheet order: Gantt position for the planner, and upper-cased
                ' text for the text kinds.
                If _GroupByKind = "KeyInGantt" Then
                    response = "SELECT * from OverheadView ORDER BY GanttPosition"
                Else
                    If _GroupByKind = "Manufacturer" OrElse _GroupByKind = "Family" OrElse _GroupByKind = "Supplier" OrElse _GroupByKind = "UserDefinedField" Then
                        response = "SELECT * from OverheadView ORDER BY UpperKind"
                    Else
                        response = "SELECT * from OverheadView ORDER BY " + _GroupByKind
                    End If
                End If

            Else
                ' other cases, we'll load the overhead sheet by GroupByKind columns
                Dim CalculableFields As New List(Of String)
                ' The quantity fields passed on to CreateMinutesView along with the fields in
                ' FieldsandPositionsGroupBy.
                CalculableFields.Add("Quantity")
                CalculableFields.Add("QuantityInBase")
                CalculableFields.Add("QuantityInBaseOfOptions")
                CalculableFields.Add("QuantityInBaseFromHat")
                CalculableFields.Add("ReferenceToInternalArticle")
                CalculableFields.Add("BOQInternalQuantity")
                CalculableFields.Add("BOQInternalQuantityWithOptions")
                ' StGantt is 1 only for the planner.
                Dim StGantt As Integer
                If _GroupBy <> "TaskInGantt" Then
                    StGantt = 0
                Else
                    StGantt = 1
                End If
                Dim MinView As List(Of ViewInfo) = CreateMinutesView(StGantt, FieldsandPositionsGroupBy, "OverheadView", KindAndNames.MnemonicOnly, 60, False, CalculableFields, Nothing, ViewUsage.Normal, False, "", "", False, False, "", False)
                ' A missing view, or more than one view, shows an error naming the sheet. Zero
                ' views ends the load without a message.
                If MinView Is Nothing OrElse MinView.Count > 1 Then
                    Common.MyMsgBoxForAPI(String.Format(My.Resources.CannotLoadOverheadSheet, worksheet.Name), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                    Exit Sub
                ElseIf MinView.Count = 0 Then
                    Exit Sub
                Else
                    ' Family, manufacturer, supplier and user-defined groups are grouped without
                    ' regard to case, and UpperKind is returned alongside the value.
                    If _GroupBy = "Manufacturer" OrElse _GroupBy = "Family" OrElse _GroupBy = "Supplier" OrElse _GroupBy = "UserDefinedField" Then
                        response = "SELECT " + _GroupBy + ", UPPER(" & _GroupBy & ") As UpperKind"
                    Else
                        response = "SELECT " + _GroupBy
                    End If
                    For Each newField In SortedListe.Keys
                        ' Each sum is aliased by its column index, e.g. Col2 or Col6.
                        response += "," + SortedListe(newField) + " AS Col" + CStr(newField)
                    Next
                    response += " FROM OverheadView m "
                    ' The hat pass replaces the Taskindex clause by exact text, so this wording
                    ' must stay in step with the Replace call further down.
                    response += " WHERE linenumber > 0 AND m.ProgressStatementItBelongs = " & Me.ProgressStatement & " AND ReferenceToInternalArticle = '' AND Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
                    If MainView <> "" Then
                        response += " AND " & MainView & " IN (" & FiltersMainView & ")"
                    End If
                    If _GroupBy = "Manufacturer" OrElse _GroupBy = "Family" OrElse _GroupBy = "Supplier" OrElse _GroupBy = "UserDefinedField" Then
                        response += " GROUP BY UPPER(" + _GroupBy + ") ORDER BY UPPER(" + _GroupBy + ")"
                    Else
                        response += " GROUP BY " + _GroupBy + " ORDER BY " + _GroupBy
                    End If
                End If
            End If
        Else
            ' With no formulas, kind sheets still get their range names in the cost pass. Kind
            ' sheets and the selling pass stop here, while any other sheet goes on with an empty
            ' query.
            If GroupByKindColumn And Not Selling Then
                FillRangeNames("IV4", worksheet, Nb_Item_Lines, First_Item_Row)
            End If
            If GroupByKindColumn OrElse Selling Then
                Exit Sub
            Else
                response = ""
            End If
        End If
        Dim LoadSucceed As Boolean = False
        ' Part 0 loads base quantities. LoadSucceed becomes True if any part reports success.
        Dim resultfromgroupby As Boolean = LoadOverheadSheetPart(response, 0, _GroupByKind, GroupByKindColumn, Nb_Item_Lines, values, worksheet, _
            SortedListe, UnknownList, LoadByWBS)
        If resultfromgroupby Then LoadSucceed = True
        If Me.Hat Then
            ' The hat pass is skipped for planner sheets when the Gantt works by WBS.
            If Not (_GroupBy = "TaskInGantt" AndAlso GanttFeature1 = EGantt.WBS) Then
                If LoadByWBS Then
                    ' PPU ou Hosted Overhead
                    Dim RespPPU As String = response.Replace("OverheadView", "OverheadView_Hat")
                    Dim resultfromppu As Boolean = LoadOverheadSheetPart(RespPPU, 1, _GroupByKind, GroupByKindColumn, Nb_Item_Lines, values, worksheet, _
                        SortedListe, UnknownList, LoadByWBS)
                    If resultfromppu Then LoadSucceed = True
                Else
                    ' Outside WBS loading, the hat pass swaps the TaskIndex exclusion for a filter
                    ' on both marker values. It also swaps QuantityInBase for
                    ' QuantityInBaseFromHat, which also rewrites the CASE in _BaseRange.
                    Dim RespPPU As String = response.Replace("AND Taskindex <> 'ZZZZZZZZZZZZZZZZZZZZZZZZ'", "AND Taskindex IN('ZZZZZZZZZZZZZZZZZZZZZZZZ','YYYYYYYYYYYYYYYYYYYYYYYY')")
                    RespPPU = RespPPU.Replace("QuantityInBase", "QuantityInBaseFromHat")
                    Dim resultfromhat As Boolean = LoadOverheadSheetPart(RespPPU, 1, _GroupByKind, GroupByKindColumn, Nb_Item_Lines, values, worksheet, _
                        SortedListe, UnknownList, LoadByWBS)
                    If resultfromhat Then LoadSucceed = True
                End If
            End If
        End If
        ' The options pass sums only the extra quantity. With 12 units including options and 10
        ' without, each row is weighted by 2.
        Dim ResponseOptions As String = response.Replace("BoQInternalQuantity", "(BOQInternalQuantityWithOptions-BoQInternalQuantity)")
        ResponseOptions = ResponseOptions.Replace("QuantityInBase", "QuantityInBaseOfOptions")
        If LoadByWBS Then
            ResponseOptions = ResponseOptions.Replace("OverheadView", "OverheadView_Options")
        End If
        Dim result3 As Boolean = LoadOverheadSheetPart(ResponseOptions, 2, _GroupByKind, GroupByKindColumn, Nb_Item_Lines, values, worksheet, _
            SortedListe, UnknownList, LoadByWBS)
        If result3 Then LoadSucceed = True

        ' Unknown group values are filed under the display name of the grouping field. Only the
        ' first list for a given name is kept.
        If UnknownList.Count > 0 Then
            Dim Dest As ColumnDefiner = VarColsMinutes(_GroupBy)
            If Not MissingList.ContainsKey(Dest.ShownName("")) Then MissingList.Add(Dest.ShownName(""), UnknownList)
        End If

        ' Progress-statement list-box sheets are shown when any part loaded and hidden otherwise,
        ' with A2 set to a marker. Very hidden sheets are not touched.
        If WithProgressStatement AndAlso worksheet.Visible <> SheetVisibility.VeryHidden Then
            If LoadSucceed Then
                values.SetText(1, 0, " ")
                worksheet.Visible = SheetVisibility.Visible
            Else
                values.SetText(1, 0, "{HIDESHEET}")
                worksheet.Visible = SheetVisibility.Hidden
            End If
        End If

    End Sub


    ''' <summary>
    ''' Defines six workbook names from the text in CellWithName, with spaces turned to underscores.
    ''' An Items name covers column A and a Global name covers columns A to IV, for each of the
    ''' Base, Overhead and Options blocks, spaced nbrows + 3 apart. With startrow 11 and nbrows 5,
    ''' the Items names cover A12:A16, A20:A24 and A28:A32.
    ''' </summary>
    Private Sub FillRangeNames(ByVal CellWithName As String, ByVal worksheet As IWorksheet, ByVal nbrows As Integer, ByVal startrow As Integer)
        Dim CurRow = startrow
        ' The sheet name is quoted, with embedded apostrophes doubled, so names with spaces still
        ' resolve.
        worksheet.Workbook.Names.Add(worksheet.Cells(CellWithName).Text.Replace(" ", "_") + "_Items_Range_Base", "='" + worksheet.Name.Replace("'", "''") + "'!" + worksheet.Cells(CurRow, 0, CurRow + nbrows - 1, 0).Address)
        worksheet.Workbook.Names.Add(worksheet.Cells(CellWithName).Text.Replace(" ", "_") + "_Global_Range_Base", "='" + worksheet.Name.Replace("'", "''") + "'!" + worksheet.Cells(CurRow, 0, CurRow + nbrows - 1, 255).Address)
        CurRow += nbrows + 3
        worksheet.Workbook.Names.Add(worksheet.Cells(CellWithName).Text.Replace(" ", "_") + "_Items_Range_Overhead", "='" + worksheet.Name.Replace("'", "''") + "'!" + worksheet.Cells(CurRow, 0, CurRow + nbrows - 1, 0).Address)
        worksheet.Workbook.Names.Add(worksheet.Cells(CellWithName).Text.Replace(" ", "_") + "_Global_Range_Overhead", "='" + worksheet.Name.Replace("'", "''") + "'!" + worksheet.Cells(CurRow, 0, CurRow + nbrows - 1, 255).Address)
        CurRow += nbrows + 3
        worksheet.Workbook.Names.Add(worksheet.Cells(CellWithName).Text.Replace(" ", "_") + "_Items_Range_Options", "='" + worksheet.Name.Replace("'", "''") + "'!" + worksheet.Cells(CurRow, 0, CurRow + nbrows - 1, 0).Address)
        worksheet.Workbook.Names.Add(worksheet.Cells(CellWithName).Text.Replace(" ", "_") + "_Global_Range_Options", "='" + worksheet.Name.Replace("'", "''") + "'!" + worksheet.Cells(CurRow, 0, CurRow + nbrows - 1, 255).Address)
    End Sub

#End Region

#Region "dependency and a few properties to keep the code clean"

    ''' <summary>
    ''' Datas to store if a field has a dependency on another one
    ''' </summary>
    ''' <remarks>
    ''' The goal is : if the field has to be calculated in the progressstatement then it will be the dependency from the original we have to calculate
    ''' If there is a dependency (two levels of dependency are allowed)
    ''' </remarks>

#End Region



End Class

End Namespace

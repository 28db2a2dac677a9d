Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Forms
Imports QDAPI.Functions
Imports QDAPI.CommonFunctions
Imports System.Drawing
Imports SpreadsheetGear
Imports LorsaTro.Data
Imports Stimulsoft.Report.Components
Imports System.Reflection
Imports System.Data.Common
Imports SpreadsheetGear.Windows.Forms
Imports ChilkatDotNet4
Imports System.Transactions
Imports System.Runtime.CompilerServices
Imports QDAPI
Imports DevExpress.Utils
Imports QDAPI.WordToolBox
Imports Stimulsoft.Report.Dictionary
Imports QDAPI.Dispatcher
Imports QDAPI.ProgressStatement1
Imports Newtonsoft.Json
Imports Qdv.CommonApi
Imports System.Data
Imports System.CodeDom
Imports System.Reflection.Emit


Namespace QDAPI
Partial Public Class Estimate : Implements IDisposable

    ''' <summary>
    ''' Deletes all links and, optionnally, recopies minutes from parent to child.
    ''' </summary>
    ''' <param name="CopyFromParent">If true, minutes from links parent are copied to linked children</param>
    ''' <remarks></remarks>
    Public Sub DeleteAllLinks(ByVal CopyFromParent As Boolean)

        ' Only linked rows of the current progress statement are selected; a row is linked when
        ' BoQLinkedToParent differs from its own BoQHexIndex. Column 0 is the child and column 1
        ' its parent.
        Dim CommandOnBOQ As New SQLiteCommand("Select BoQHexIndex, BoQLinkedToParent From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex <> BoQLinkedToParent", EstimateConnection)

        Dim AdapOnBOQ As New SQLiteDataAdapter(CommandOnBOQ)
        Dim BOQCorrespondanceTable As New DataTable

        ' The rows are read into memory first because the unlinking below would empty the result
        ' of this query.
        AdapOnBOQ.Fill(BOQCorrespondanceTable)


        If CopyFromParent Then
            For Each MyRow As DataRow In BOQCorrespondanceTable.Rows
                ' Minutes are copied child by child. Each child is unlinked inside
                ' CopyMinutesFromParentToChild once its copy has been written back.
                If CopyFromParent Then CopyMinutesFromParentToChild(MyRow(1).ToString, MyRow(0).ToString)
            Next
        Else
            ' Unlinking points each row at itself and clears its linked GUID, for all rows of the
            ' progress statement in one statement.
            CommandOnBOQ.CommandText = "Update BOQ Set BoQLinkedToParent = BoQHexIndex, BoQLinkedGuid = '' Where ProgressStatementItBelongs = " & ProgressStatement
            CommandOnBOQ.ExecuteNonQuery()
            For Each MyRow As DataRow In BOQCorrespondanceTable.Rows
                ' This runs after the update, on the list captured before it, so every former
                ' child is already unlinked when checked.
                CheckAndCreateDefaultRows(MyRow(0).ToString)
            Next

        End If


        ' One event covers the whole operation, whichever branch ran.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData)

    End Sub

    Private Sub CopyMinutesFromParentToChild(ParentTask As String, ChildTask As String)

        Dim MyCommand As New SQLiteCommand("", EstimateConnection)


        ' The parent's minutes are always read from progress statement 0, whatever
        ' ProgressStatement is. Quotes are doubled because the task index is inlined into the
        ' WHERE clause.
        InsertIntoTempMinutesTables("", "WHERE ProgressStatementItBelongs = 0 AND TaskIndex = '" & ParentTask.Replace("'", "''") & "'", MyCommand, True)
        ' Leftover parameters are removed from the shared command before @ChildTask is bound for
        ' the updates below.
        MyCommand.Parameters.Clear()
        MyCommand.Parameters.AddWithValue("@ChildTask", ChildTask)
        ' The copied rows are moved onto the child and flagged wrong for cost and selling.
        ' EmbeddedExcelNeedsCalc is set to 1 only on rows that carry a workbook.
        SQLiteExecNonQuery("Update TempMinutes Set TaskIndex = @ChildTask, DataIsWrong = 1, SellingDataIsWrong = 1, EmbeddedExcelNeedsCalc = CASE WHEN EmbeddedExcel is Null THEN 0 ELSE 1 END", MyCommand)
        ' Each companion temp table carries its own TaskIndex and is moved to the child the same
        ' way as TempMinutes.
        SQLiteExecNonQuery("Update TempMinutesMT Set TaskIndex = @ChildTask", MyCommand)
        SQLiteExecNonQuery("Update TempMinutesWF Set TaskIndex = @ChildTask", MyCommand)
        SQLiteExecNonQuery("Update TempMinutesXT Set TaskIndex = @ChildTask", MyCommand)
        SQLiteExecNonQuery("Update TempMinutesPL Set TaskIndex = @ChildTask", MyCommand)
        SQLiteExecNonQuery("Update TempMinutesPD Set TaskIndex = @ChildTask", MyCommand)
        SQLiteExecNonQuery("Update TempVarsUsage Set TaskIndex = @ChildTask", MyCommand)
        SQLiteExecNonQuery("Update TempMinutesGT Set TaskIndex = @ChildTask", MyCommand)
        MyCommand.Parameters.Clear()

        InsertFromTempMinutesTables("", "", MyCommand, True, False, True)

        ' Parameters are bound again because InsertFromTempMinutesTables ran on the same command.
        MyCommand.Parameters.Clear()
        MyCommand.Parameters.AddWithValue("@ChildTask", ChildTask)
        ' Only this child is unlinked, and only after its copied minutes have been inserted.
        MyCommand.CommandText = "Update BOQ Set BoQLinkedToParent = BoQHexIndex, BoQLinkedGuid = '' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = @ChildTask"
        MyCommand.ExecuteNonQuery()

    End Sub


    ''' <summary>
    ''' Changes the link of all children of a given parent.
    ''' </summary>
    ''' <param name="OldParentTaskIndex">The parent task index in the old code</param>
    ''' <param name="NewParentTaskIndex">The parent task index in the new code</param>
    ''' <remarks>It can change the length of the link</remarks>
    Public Sub ChangeLinks(ByVal OldParentTaskIndex As String, ByVal NewParentTaskIndex As String)

        Dim NewComponent As String = GetSignificantPart(NewParentTaskIndex)
        Dim LenNewComponent As Integer = Len(NewComponent)

        Dim OldComponent As String = GetSignificantPart(OldParentTaskIndex)
        Dim LenOldComponent As Integer = Len(OldComponent)

        ' Link codes are taken as 24 characters long. oldlen and newlen are the lengths of the
        ' tail kept after each component. With a 4-character old component and a 6-character new
        ' one, oldlen = 20 and newlen = 18.
        Dim oldlen As Integer = 24 - LenOldComponent
        Dim newlen As Integer = 24 - LenNewComponent


        ' All three updates touch only rows of the current progress statement that are still
        ' linked, meaning their link differs from their own index. A row that is its own parent is
        ' left alone even when its code matches the prefix.
        Dim MyCommand As New SQLiteCommand("", EstimateConnection)
        MyCommand.Parameters.AddWithValue("@NewComponent", NewComponent)
        ' The prefix pattern matches every link under the old parent. SQLite LIKE ignores ASCII
        ' case, and a % or _ inside the component acts as a wildcard.
        MyCommand.Parameters.AddWithValue("@OldComponentPattern", OldComponent & "%")

#Region "Length of the string has not changed"

        ' When both components have the same length, the new prefix replaces the old one and the
        ' tail from position LenOldComponent + 1 is kept whole, so the link length does not
        ' change.
        If oldlen = newlen Then
            SQLiteExecNonQuery("UPDATE BoQ SET BoQLinkedToParent = @NewComponent || SUBSTR(BoQLinkedToParent, " & Format((LenOldComponent + 1), "0") & ") " &
                               "WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQLinkedToParent Like @OldComponentPattern AND BOQLinkedToParent <> BOQHexIndex", MyCommand)
#End Region

#Region "Length of the string has been reduced"
        ElseIf oldlen > newlen Then
            ' The new component is longer, so the tail is cut to newlen characters. For old "0102"
            ' (4) and new "010203" (6), SUBSTR(link, 5, 18) is kept, which gives 6 + 18 = 24
            ' characters.
            SQLiteExecNonQuery("UPDATE BoQ SET BoQLinkedToParent = @NewComponent || SUBSTR(BoQLinkedToParent, " & Format(LenOldComponent + 1, "0") & ", " &
                               Format(newlen, "0") & ") WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQLinkedToParent Like @OldComponentPattern" &
                               " AND BOQLinkedToParent <> BOQHexIndex", MyCommand)
#End Region

#Region "Length of the string has been increased"

        ElseIf oldlen < newlen Then
            ' The new component is shorter, so zeros are added at the end of the tail. For a
            ' 6-character old component and a 4-character new one, oldlen = 18 and newlen = 20, so
            ' "00" is appended: 4 + 18 + 2 = 24. The difference cannot exceed 24, the length of
            ' this string.
            Dim MoreZZZ As String = "000000000000000000000000"
            MoreZZZ = Left(MoreZZZ, newlen - oldlen)

            SQLiteExecNonQuery("UPDATE BoQ SET BoQLinkedToParent = @NewComponent || SUBSTR(BoQLinkedToParent, " & Format((LenOldComponent + 1), "0") & ") || '" & MoreZZZ &
                               "' WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND BOQLinkedToParent Like @OldComponentPattern AND BOQLinkedToParent <> BOQHexIndex", MyCommand)
#End Region

        End If


        ' This runs after the update and matches on the new component, so it reaches the rewritten
        ' links. Quotes are doubled because the value is inlined into the SQL.
        FillLinkedGuidFromLinkedToParent("AND BOQLinkedToParent Like '" & NewComponent.Replace("'", "''") & "%'")

        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData)

    End Sub


    ''' <summary>Holds the associations between label and Background Color index</summary>
    Public ReadOnly Property ColorSortedList As SortedList(Of String, Integer)
        Get
            ' Keys are localized labels, so the list is ordered by label text. Values are color
            ' indices, with "All" as 0.
            If _ColorSortedList IsNot Nothing Then Return _ColorSortedList
            _ColorSortedList = New SortedList(Of String, Integer)
            _ColorSortedList.Add(My.Resources.FiltersAll, 0)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Blue, 3)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Green, 2)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Orange, 5)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Pink, 4)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Purple, 6)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Red, 7)
            _ColorSortedList.Add(My.Resources.Minutes_Color_Yellow, 1)
            Return _ColorSortedList
        End Get
    End Property

    ''' <summary>
    ''' Holds all possible values for Group
    ''' </summary>
    ''' <value>Description ColumnID for GroupBy SortedListin which
    ''' key is the description of the column and value is the columnID.</value>
    Public ReadOnly Property GroupbySortedList As SortedList(Of String, String)
        Get
            ' The list is built once per instance and cached. GanttFeature and the column
            ' definitions are read only on this first build.
            If _GroupbySortedList IsNot Nothing Then Return _GroupbySortedList
            _GroupbySortedList = New SortedList(Of String, String)
            Dim ColList As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View.Nomenclatures)
            ' SortedList.Add throws on a duplicate key. Shown names added without a ContainsKey
            ' check must be distinct from each other and from earlier entries.
            _GroupbySortedList.Add(ColList("UserDefinedField").ShownName, "UserDefinedField")
            _GroupbySortedList.Add(ColList("Description").ShownName, "Description")
            _GroupbySortedList.Add(ColList("Family").ShownName, "Family")
            _GroupbySortedList.Add(ColList("Manufacturer").ShownName, "Manufacturer")
            _GroupbySortedList.Add(ColList("Reference").ShownName, "Reference")
            If GanttFeature <> EGantt.None Then _GroupbySortedList.Add(ColList("TaskInGantt").ShownName, "TaskInGantt")

            'Specific Columns
            For Each Col As ColumnDefiner In ColList.Values

                If (Col.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Or Col.FromWhichTable = FromWhichTableEnum.DataBoQFreeCols) And Col.ListBox >= 2 Then

                    _GroupbySortedList.Add(Col.ShownName, Col.ColumnId)

                ElseIf Col.ColumnId.StartsWith("Description".ToUpper & "_") Then
                    _GroupbySortedList.Add(Col.ShownName, Col.ColumnId)
                ElseIf Col.DifferentiatorForArticles AndAlso Col.PositionOfField > 0 AndAlso
                    Col.FieldFormat = FieldFormat.TextFormat Then
                    If Not _GroupbySortedList.ContainsKey(Col.ShownName) Then _GroupbySortedList.Add(Col.ShownName, Col.ColumnId)

                ElseIf Col.ColumnId = "WBS_Owner" Then
                    If Not _GroupbySortedList.ContainsKey(Col.ShownName) Then _GroupbySortedList.Add(Col.ShownName, Col.ColumnId)
                Else

                    Select Case Col.HardColumnName
                        Case "NameAndKindMT", "NameAndKindWF",
                          "MaterialKindID", "TimeKindID",
                          "KindAndNameMT", "kindAndNameWF"
                            _GroupbySortedList.Add(Col.ShownName, Col.ColumnId)
                    End Select

                End If
            Next

            ' "None" maps to an empty column ID. Entries come out in key order, alphabetically by
            ' label, not in the order added.
            _GroupbySortedList.Add(My.Resources.General_None, "")
            Return _GroupbySortedList
        End Get
    End Property


    ''' <summary>
    ''' Holds all possible values for SORT BY
    ''' sans WBS
    ''' </summary>
    ''' <value>Description ColumnID for SortBy SortedListin which
    ''' key is the description of the column and value is the columnID.</value>
    Public ReadOnly Property SortBySortedList As SortedList(Of String, String)
        Get
            If _SortBySortedList IsNot Nothing Then Return _SortBySortedList
            ' The list starts from a copy of the Group By entries, read through the property, so
            ' the Group By list is built here if needed.
            _SortBySortedList = New SortedList(Of String, String)(GroupbySortedList)
            Dim ColList As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View.Nomenclatures)

            'Specific Columns
            For Each Col As ColumnDefiner In ColList.Values

                ' Only differentiator columns placed in the article (PositionOfField > 0) with
                ' text or number format are added. ContainsKey skips labels already taken from
                ' Group By.
                If Col.DifferentiatorForArticles AndAlso Col.PositionOfField > 0 Then

                    If Col.FieldFormat = FieldFormat.TextFormat OrElse Col.FieldFormat = FieldFormat.NumberFormat Then
                        If Not _SortBySortedList.ContainsKey(Col.ShownName) Then _SortBySortedList.Add(Col.ShownName, Col.ColumnId)
                    End If

                End If

            Next

            Return _SortBySortedList
        End Get
    End Property

    ''' <summary>
    ''' Holds all possible values for SORT BY
    ''' sans WBS
    ''' </summary>
    ''' <value>Description ColumnID for SortBy SortedListin which
    ''' key is the description of the column and value is the columnID.</value>
    Public ReadOnly Property SortBySortedListReport As SortedList(Of String, String)
        Get
            If _SortBySortedListReport IsNot Nothing Then Return _SortBySortedListReport
            ' As in SortBySortedList, the Group By list is read through the property.
            _SortBySortedListReport = New SortedList(Of String, String)(GroupbySortedList)
            Dim ColList As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View.Nomenclatures)

            'Specific Columns
            For Each Col As ColumnDefiner In ColList.Values

                If Col.DifferentiatorForArticles OrElse Col.NeedsSum AndAlso Col.PositionOfField > 0 Then

                    If Col.FieldFormat = FieldFormat.TextFormat OrElse Col.FieldFormat = FieldFormat.NumberFormat Then
                        If Not _SortBySortedListReport.ContainsKey(Col.ShownName) Then _SortBySortedListReport.Add(Col.ShownName, Col.ColumnId)
                    End If

                End If

            Next

            Return _SortBySortedListReport
        End Get
    End Property


    ''' <summary>Holds the associations between label and Filter1 index</summary>
    Public ReadOnly Property Filter1SortedList As SortedList(Of String, Integer)
        Get
            If _Filter1SortedList IsNot Nothing Then Return _Filter1SortedList
            _Filter1SortedList = New SortedList(Of String, Integer)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_ArticlesWithCostAndQuantity, 1)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_ArticlesFromDatabasesWithQuantity, 2)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_AllRowsWithValuesAndQuantities, 3)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_AllRowsWithQuantity, 4)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_ArticlesWithCost, 5)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_ArticlesFromDatabases, 6)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_AllRowsWithValues, 7)
            _Filter1SortedList.Add(My.Resources.Nomen_Filter1_AllRows, 8)
            Return _Filter1SortedList
        End Get
    End Property


    ''' <summary>Holds the associations between label and Group Mode</summary>
    Public ReadOnly Property ModeList As SortedList(Of String, Integer)
        Get
            If _ModeList IsNot Nothing Then Return _ModeList
            _ModeList = New SortedList(Of String, Integer)
            _ModeList.Add(My.Resources.Nomen_Mode_TotalsOnly, 1)
            _ModeList.Add(My.Resources.Nomen_Mode_GroupedRows, 3)
            _ModeList.Add(My.Resources.Nomen_Mode_UngroupedRows, 2)
            ' Each overhead-order variant is its plain mode plus 3: totals only 1 becomes 4,
            ' ungrouped 2 becomes 5, grouped 3 becomes 6.
            _ModeList.Add(My.Resources.Nomen_Mode_TotalsOnly & " (" & My.Resources.Overhead_Order & ")", 4)
            _ModeList.Add(My.Resources.Nomen_Mode_GroupedRows & " (" & My.Resources.Overhead_Order & ")", 6)
            _ModeList.Add(My.Resources.Nomen_Mode_UngroupedRows & " (" & My.Resources.Overhead_Order & ")", 5)
            Return _ModeList
        End Get
    End Property

    ''' <summary>Holds the associations between label and Hide totals(CellSetting) values</summary>
    Public ReadOnly Property HideTotalsList As SortedList(Of String, Integer)
        Get
            If _HideTotalsList IsNot Nothing Then Return _HideTotalsList
            _HideTotalsList = New SortedList(Of String, Integer)
            ' -1 means all totals are displayed; 0 to 6 come from the loop.
            _HideTotalsList.Add(My.Resources.HideTotalsDisplayAll, -1)
            ' HideTotalsXXX must contain {0}. Without it the seven labels are equal and Add throws
            ' on the second one.
            For i As Integer = 0 To 6
                _HideTotalsList.Add(String.Format(My.Resources.HideTotalsXXX, i), i)
            Next
            Return _HideTotalsList
        End Get
    End Property

    ''' <summary>
    ''' Tells if a Transaction has been started on this instance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property IsTransactionPending As Boolean
        Get
            ' A completed transaction no longer reports a connection. So a committed or
            ' rolled-back transaction still held in CurrentTransaction counts as not pending.
            Return CurrentTransaction IsNot Nothing AndAlso CurrentTransaction.Connection IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Tell the class not to execute the checking of not up-to-date data. To be used with caution.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property doNotCheckForMismatch As Boolean
        Get
            Return avoidCheckForMismatch
        End Get
        Set(value As Boolean)
            avoidCheckForMismatch = value
        End Set
    End Property

    ''' <summary>
    ''' When set to true, will allow any change to data of this estimate.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>It is not a lock for viewing data</remarks>
    Public Property EditEnabled As Boolean
        Get
            Return _EditEnabled
        End Get
        Set(value As Boolean)
            _EditEnabled = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates if Overhead costs must be recalculated.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>If set to true, automatically sets MustReFreshCustomerBoQ to True</remarks>
    Public Property MustReloadOverheadCosts As Boolean
        Get
            Return MustReloadOverheadCosts1
        End Get
        Set(value As Boolean)
            ' Clearing always applies. Raising only applies on an unfrozen version at progress
            ' statement 0 or below; otherwise the call is ignored.
            If Not value OrElse (Not VersionFrozen AndAlso ProgressStatement <= 0) Then
                ' Only an actual change raises mustrecord, which in turn marks report repaint,
                ' report recalc and tree refresh.
                If MustReloadOverheadCosts1 <> value Then mustrecord = True
                MustReloadOverheadCosts1 = value
                ' Raising this flag cascades: detail selling rows (unless CalculationMode is
                ' TotalOnly), cash data sheets, customer BoQ and overhead selling are all marked.
                ' Clearing it cascades nothing.
                If CalculationMode <> ECalculationMode.TotalOnly And value Then MustRecalcDetailRowsSelling = True
                If value Then
                    MustReFreshCashDataSheets = True
                    MustReFreshCustomerBoQ = True
                    MustReloadOverheadSelling = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates if Overhead selling conditions must be recalculated.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MustReloadOverheadSelling As Boolean
        Get
            Return MustReloadOverheadSelling1
        End Get
        Set(value As Boolean)
            ' This uses the same gate as MustReloadOverheadCosts. Clearing always applies, and
            ' raising is ignored on a frozen version or a progress statement above 0.
            If Not value OrElse (Not VersionFrozen AndAlso ProgressStatement <= 0) Then
                If MustReloadOverheadSelling1 <> value Then mustrecord = True
                MustReloadOverheadSelling1 = value
                If value Then MustReFreshCustomerBoQ = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates if data sheets for financing, cash and reserve plan must be updated
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>MustReloadOverheadCosts must be True</remarks>
    Public Property MustReFreshCashDataSheets As Boolean
        Get
            Return MustReFreshCashDataSheets1
        End Get
        Set(value As Boolean)
            If MustReFreshCashDataSheets1 <> value Then mustrecord = True
            MustReFreshCashDataSheets1 = value
        End Set
    End Property


    ''' <summary>
    ''' Indicates if the planner sheet, must be updated from PSU selling,
    ''' and also that the Planning Timeframes entries might be re-calculated from the PU selling data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>MustReloadOverheadCosts must be True</remarks>
    Public Property MustReFreshPlannerSheet As Boolean
        Get
            Return MustReFreshPlannerSheet1
        End Get
        Set(value As Boolean)
            If MustReFreshPlannerSheet1 <> value Then mustrecord = True
            MustReFreshPlannerSheet1 = value
        End Set
    End Property

    Public Property MustRefreshTimeFrameDetails As Boolean
        Get
            ' The order of these checks matters. When the calculation flag is set, the result is
            ' False even if MustRefreshTimeFrameDetails1 or MustRecalcPLDetails is True.
            If CalculationFlags.GetFlag(clCalculationFlags.FL.CostAndTimeDetailsForTimeframes) Then Return False 'No particular details between timeframes
            If MustRefreshTimeFrameDetails1 Then Return True
            If MustRecalcPLDetails Then Return True 'May foresee timeframes data
            ' This is the last resort, reached on every read the earlier checks do not settle. It
            ' counts planner rows flagged wrong for the current progress statement, so each such
            ' read costs a query.
            Dim testCommand As New SQLiteCommand("Select Count(*) From Minutes m Inner Join DataMinutesPL d ON m.RowID = d.IdInMinutes " &
                                                 "Where ProgressStatementItBelongs = " & ProgressStatement & " AND d.PlannerDataIsWrong = 1", EstimateConnection)
            Dim Tempo = testCommand.ExecuteScalar
            testCommand.Dispose()
            If Tempo IsNot Nothing AndAlso Not IsDBNull(Tempo) AndAlso CInt(Tempo) > 0 Then Return True
            Return False
        End Get
        Set(value As Boolean)
            If MustRefreshTimeFrameDetails1 <> value Then mustrecord = True
            MustRefreshTimeFrameDetails1 = value
        End Set
    End Property


    ''' <summary>
    ''' Indicates if anything must be prompted to refresh.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>MustReloadOverhead and MustReFreshPlannerSheet must be False</remarks>
    Public ReadOnly Property MustRefreshCash As Boolean
        Get
            ' Reading this may run the query inside MustRefreshTimeFrameDetails.
            Return MustReFreshCashDataSheets OrElse MustReFreshPlannerSheet OrElse MustRefreshTimeFrameDetails

        End Get
    End Property

    ''' <summary>
    ''' Indicates if the Work Breakdown structure detailed price must be refreshed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MustReFreshCustomerBoQ As Boolean
        Get
            Return MustReFreshCustomerBoQ1
        End Get
        Set(value As Boolean)

            ' The frozen and progress-statement gate applies only to a False-to-True change while
            ' WBSFeature is on. In that case a frozen version or a progress statement above 0
            ' leaves the flag untouched. Every other change, including clearing the flag, falls
            ' through to the plain assignment below.
            If value AndAlso Not MustReFreshCustomerBoQ1 AndAlso WBSFeature Then
                If Not value OrElse (Not VersionFrozen AndAlso ProgressStatement <= 0) Then
                    mustrecord = True
                    MustReFreshCustomerBoQ1 = value
                    Dim MyBoq As SpreadsheetGear.IWorkbookSet = GetCustomerBoQs()
                    If MyBoq IsNot Nothing Then
                        ' EndUpdate sits in Finally so the workbook set lock taken by BeginUpdate
                        ' is released even if Calculate throws.
                        MyBoq.BeginUpdate()
                        Try
                            'Re-calculate formulas
                            MyBoq.Calculate()
                        Finally
                            MyBoq.EndUpdate()
                        End Try
                    End If
                Else
                    Exit Property
                End If
            End If

            If MustReFreshCustomerBoQ1 <> value Then mustrecord = True
            MustReFreshCustomerBoQ1 = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates if the GANTT Chart must be recompute.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MustReFreshGantt As Boolean
        Get
            Return MustReFreshGantt1
        End Get
        Set(value As Boolean)
            If MustReFreshGantt1 <> value Then mustrecord = True
            MustReFreshGantt1 = value
        End Set
    End Property


    ''' <summary>
    ''' Indicates if at least one workbook has Global Variables
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EmbeddedWorkbooksWithGlobalVariables As Boolean
        Get
            Dim HasAGlobalVariable As Object
            ' This counts VarsUsage rows across all progress statements and runs a query on every
            ' read.
            Using CountCommand As New SQLiteCommand("Select count(*) from VarsUsage", EstimateConnection)
                HasAGlobalVariable = CountCommand.ExecuteScalar()
            End Using
            ' A Nothing or DBNull count is treated as no global variable.
            If HasAGlobalVariable Is Nothing OrElse IsDBNull(HasAGlobalVariable) Then Return False
            Return CInt(HasAGlobalVariable) > 0
        End Get
    End Property


    ''' <summary>Indicates that any change must be recorded</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property mustrecord As Boolean
        Get
            Return mustrecord1
        End Get
        Set(value As Boolean)
            mustrecord1 = value

            ' Only True cascades. Setting False leaves the report and tree flags as they are, so
            ' each must be cleared on its own.
            If value Then MustRepaintReport = True
            If value Then MustRecalcReport = True
            If value Then MustAdaptDbaseTree = True

        End Set
    End Property

    ''' <summary>Indicates if the Objet Explorer tree (Left hand side) must be recomputed.</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MustAdaptDbaseTree As Boolean
        Get
            Return MustAdaptDbaseTree1
        End Get
        Set(value As Boolean)
            MustAdaptDbaseTree1 = value
        End Set
    End Property

    ''' <summary>Indicates if the report tab must be refreshed from database (rebuilt).</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MustRepaintReport As Boolean
        Get
            Return MustRepaintReport1
        End Get
        Set(value As Boolean)
            MustRepaintReport1 = value
        End Set
    End Property

    ''' <summary>Indicates if the report tab must be recalculated.</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MustRecalcReport As Boolean
        Get
            Return MustRecalcReport1
        End Get
        Set(value As Boolean)
            MustRecalcReport1 = value
        End Set
    End Property


    ''' <summary>
    ''' Store and retrieve the path of the Child to which the parent is sharing the estimate
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UserPath As String
        Get
            Return UserPath1
        End Get
        Set(value As String)
            UserPath1 = value
            'Store in local variable
            AllowWritingPrivateVariables = True
            SetInformation("#UserPath#", 0, UserPath1, False, False)
            AllowWritingPrivateVariables = False

            'Store in SYS_VARS
            Dim NbEscapeChar As Integer = 0
            Dim temppath As String = UserPath
            ' Counting backslashes gives the sharing level: "A\B\C" gives 2, and a path without
            ' any gives 0. The value must not be Nothing, because Contains is called on it.
            While temppath.Contains("\")
                NbEscapeChar += 1
                temppath = temppath.Substring(temppath.IndexOf("\") + 1)
            End While

            WriteGlobalVariable("SYS_Current_Sharing_Level", EGlobalVarType.FloatVariable, NbEscapeChar, EGlobalVarAccess.ReadOnly)

        End Set
    End Property

    ''' <summary>
    ''' When activated, the child can see the database of the parent
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Transparency As Boolean
        Get
            Return Transparency1
        End Get
        Set(value As Boolean)
            Transparency1 = value
            'Store in local variable
            AllowWritingPrivateVariables = True
            ' CInt(True) is -1 in Visual Basic, so these flags are stored as -1 or 0.
            SetInformation("#Transparency#", CInt(Transparency1))
            AllowWritingPrivateVariables = False

            ' The mode follows UserPath1 at the time of this call and is not rewritten when
            ' UserPath changes later, so set UserPath first.
            If UserPath1.Contains("\") Then
                Select Case Transparency1
                    Case False
                        WriteGlobalVariable("SYS_Sharing_Transparency_Mode", EGlobalVarType.StringVariable, "PARTIAL", EGlobalVarAccess.ReadOnly)
                    Case True
                        WriteGlobalVariable("SYS_Sharing_Transparency_Mode", EGlobalVarType.StringVariable, "FULL", EGlobalVarAccess.ReadOnly)
                End Select
            Else
                WriteGlobalVariable("SYS_Sharing_Transparency_Mode", EGlobalVarType.StringVariable, "NOT_APPLICABLE", EGlobalVarAccess.ReadOnly)
            End If

        End Set
    End Property


    ''' <summary>
    ''' The currency unit used by the child to create this file (parent).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The child currency unit used always (versions stored) in kEuro (KIF_KCHF_etc..) : 1.125 = 1.125 kEuro = 1125 Euro</remarks>
    Public Property CurrencyUsedByTheChildToCreateThisFile As String
        Get
            ' "EUR" is returned when the key was never stored and GetInformationText throws.
            Dim ReturnValue As String = "EUR"
            Try
                ReturnValue = GetInformationText("#CurrencyUsedByTheChildToCreateThisFile#")
            Catch ex As Exception

                ReturnValue = "EUR"   'Was not stored
            End Try

            Return ReturnValue
        End Get
        Set(value As String)

            AllowWritingPrivateVariables = True

            Try
                ' Any exception from SetInformation is discarded, and the Finally still lowers
                ' AllowWritingPrivateVariables.
                SetInformation("#CurrencyUsedByTheChildToCreateThisFile#", 0, value)
            Catch ex As Exception

            Finally
                AllowWritingPrivateVariables = False
            End Try

        End Set
    End Property

    ''' <summary>
    ''' A flag set if dbase is controled by workflow
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property WorkFlowControlled As Boolean
        Get
            Return WorkFlowControlled1
        End Get
        Set(value As Boolean)
            WorkFlowControlled1 = value

            AllowWritingPrivateVariables = True
            SetInformation("#WorkFlowControlled#", CInt(WorkFlowControlled1))
            AllowWritingPrivateVariables = False

        End Set
    End Property

    ''' <summary>
    ''' A flag set in order to remember that a child has been registered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ChildIsRegistered As Boolean
        Get
            Return ChildIsRegistered1
        End Get
        Set(value As Boolean)
            ChildIsRegistered1 = value

            AllowWritingPrivateVariables = True
            SetInformation("#ChildIsRegistered#", CInt(ChildIsRegistered1))
            AllowWritingPrivateVariables = False

        End Set
    End Property


    ''' <summary>
    ''' A flag set is articles titles will follow WBS codes
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DoNotBoldFaceTitlesOfSets As Boolean
        Get
            Return DoNotBoldFaceTitlesOfSets1
        End Get
        Set(value As Boolean)
            DoNotBoldFaceTitlesOfSets1 = value

            AllowWritingPrivateVariables = True
            SetInformation("#DoNotBoldFaceTitlesOfSets#", CInt(DoNotBoldFaceTitlesOfSets1))
            AllowWritingPrivateVariables = False

        End Set
    End Property

    ''' <summary>
    ''' A flag set if keyin is allowed to set full 9's for missing parmeters
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Insert999999999WhenMissing As Boolean
        Get
            Return Insert999999999WhenMissing1
        End Get
        Set(value As Boolean)
            Insert999999999WhenMissing1 = value

            AllowWritingPrivateVariables = True
            SetInformation("#Insert999999999WhenMissing#", CInt(Insert999999999WhenMissing1))
            AllowWritingPrivateVariables = False

        End Set
    End Property

    ''' <summary>
    ''' A flag set if keyin is allowed to set full 9's for missing articles
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Set999InMissingArticles As Boolean
        Get
            Return Set999InMissingArticles1
        End Get
        Set(value As Boolean)
            Set999InMissingArticles1 = value

            AllowWritingPrivateVariables = True
            SetInformation("#Set999InMissingArticles#", CInt(Set999InMissingArticles1))
            AllowWritingPrivateVariables = False

        End Set
    End Property

    ''' <summary>
    ''' Indicates if the files is a Hat (parent)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Hat As Boolean
        Get
            Return _Hat
        End Get
    End Property

    ''' <summary>
    ''' Indicates if the files talks in usual Lorsatro database (estimate context) OR an IDIQ database, or may be None.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DatabaseOfEstimate As Boolean
        Get
            Return _DatabaseOfEstimate
        End Get
    End Property

    Public ReadOnly Property IdiqMode As IdiqModeKind
        Get
            Return _IdiqMode
        End Get
    End Property


    ''' <summary>
    ''' Indicates if which key is contained in the Reference field
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReferenceField As String
        Get
            Return _ReferenceField
        End Get
        Set(value As String)
            ' The value is written only on change, so assigning the current value leaves the
            ' stored information untouched.
            If value <> _ReferenceField Then
                AllowWritingPrivateVariables = True
                _ReferenceField = value
                SetInformation("#ReferenceField#", 0, _ReferenceField)
                AllowWritingPrivateVariables = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' A flag indicating that reports must be generated only on user request (Print Preview).
    ''' If unset, the report is generated  under the holder
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PrintPreviewOnDemand As Boolean
        Get
            Return _PrintPreviewOnDemand
        End Get
        Set(value As Boolean)
            If value <> _PrintPreviewOnDemand Then
                AllowWritingPrivateVariables = True
                _PrintPreviewOnDemand = value
                SetInformation("#PrintPreviewOnDemand#", CInt(_PrintPreviewOnDemand))
                AllowWritingPrivateVariables = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates if GANTT feature is allowed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>None is for old files</remarks>
    Public ReadOnly Property GanttFeature As EGantt
        Get
            Return GanttFeature1
        End Get
    End Property

    ''' <summary>
    ''' Indicates if WBS (Customer / Work breakdown) structure is allowed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>None is for old files</remarks>
    Public ReadOnly Property WBSFeature As Boolean
        Get
            Return WBSFeature1
        End Get
    End Property


    ''' <summary>
    ''' Indicates if a WBS (Customer / Work breakdown) structure look for behaviors
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>WBS in overhead</remarks>
    Public ReadOnly Property WBSInOverhead As Boolean
        Get
            Return WBSInOverhead1
        End Get
    End Property

    ''' <summary>
    ''' Is the dbase thrown to its parents (synchro history) then forgotten by child.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AllVersionsMustBePushed As Boolean
        Get
            Return AllVersionsMustBePushed1
        End Get
        Set(value As Boolean)
            ' Assigning the current value returns at once, and nothing is written.
            If value = AllVersionsMustBePushed1 Then Exit Property
            AllowWritingPrivateVariables = True
            AllVersionsMustBePushed1 = value
            SetInformation("#AllVersionsMustBePushed#", CInt(AllVersionsMustBePushed1))
            AllowWritingPrivateVariables = False
        End Set
    End Property


    ''' <summary>
    ''' Is the autonumbering active (frmAutoNumbering is open).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoNumbering As Boolean
        Get
            Return AutoNumbering1
        End Get
        Set(value As Boolean)
            If value = AutoNumbering1 Then Exit Property
            AllowWritingPrivateVariables = True
            AutoNumbering1 = value
            SetInformation("frmAutoNumbering", CInt(value))
            AllowWritingPrivateVariables = False
        End Set
    End Property


End Class

End Namespace

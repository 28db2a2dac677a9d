' Partial members of Estimate that check an overhead workbook sheet by sheet, load its sheets into
' the estimate, and write negotiation and efficiency coefficients to material and workforce rows
' in SQLite. They also set whether a set of fields counts toward cost and selling prices, and
' repoint column definitions to list-box sources. CheckReturnColumns rebuilds the list tables,
' rewrites the general-view column definitions, and then calls OverheadVerifyAndStore with
' time-frame rates skipped. Both workbook methods run inside BeginUpdate/EndUpdate with
' calculation set to manual, and restore the caller's calculation mode in a Finally block. The
' Adapt methods update the database, flag the affected rows, synchronize the coefficient field,
' raise a change event and set mustrecord.
Option Explicit On

Imports LorsaTro.Data
Imports LorsaTro.Common
Imports SpreadsheetGear
Imports SpreadsheetGear.Utility
Imports SpreadsheetGear.Advanced.Cells
Imports KS.Gantt
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports System.Data.Common
Imports System.Transactions

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


    ''' <summary>
    ''' Returns the highest error level reported by the per-sheet checks; for example, levels 0, 1
    ''' and 0 give 1. A level of 2 returns at once, after the sheet that produced it. The sheet type
    ''' comes from cell IV2. Workforce and TIMEFRAMEW sheets are checked in a second loop, so they
    ''' run only after every sheet of the first loop has been checked. Costchanged is passed ByRef
    ''' to every list-box check, so any of them can set it for the caller.
    ''' </summary>
    Public Function OverheadVerifyAndStore(ByVal workbook As IWorkbook, ByVal Errordata As OverheadErrorData, Optional ByRef Costchanged As Boolean = False, Optional ByRef SkipTimeFrameRates As Boolean = False) As Integer
        Dim currentCalculation As Calculation
        Dim iErrorLevel As Integer = 0
        ' Reset before any sheet is checked, so the flag describes this run only.
        Me.OverheadHasErrors = False
        ' Saved so the Finally block can put back the caller's calculation mode, whatever path the
        ' method exits by.
        currentCalculation = workbook.WorkbookSet.Calculation
        Try
            workbook.WorkbookSet.BeginUpdate()

            ' Manual mode keeps edits during the checks from recalculating the workbook. The
            ' single Calculate after it brings formula values up to date before any cell is read.
            workbook.WorkbookSet.Calculation = Calculation.Manual
            workbook.WorkbookSet.Calculate()

            ' Shared collections are emptied here so entries from an earlier run do not carry over
            ' into this one.
            SlaveLists.Clear()
            ValidFieldsForSlaveLists.Clear()

            For Each OverheadSheet As IWorksheet In workbook.Worksheets
                ' Sheets marked TEMPLATE in IV3 are skipped in both loops, whatever their IV2
                ' type.
                If OverheadSheet.Cells("IV3").Text <> "TEMPLATE" Then
                    Select Case OverheadSheet.Cells("IV2").Text
                        Case "CURRENCIES"
                            ' Each sheet is unprotected with an empty password while its checks
                            ' write to it, then protected again afterwards.
                            OverheadSheet.Unprotect("")
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyCurrency(OverheadSheet, Errordata))
                            OverheadSheet.Protect("")
                        ' Material and TIMEFRAMEM sheets get the material check and then the
                        ' list-box check. Each result is merged with Math.Max, so a later zero
                        ' never lowers an earlier error.
                        Case "MATERIAL", "TIMEFRAMEM"
                            OverheadSheet.Unprotect("")
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyMaterial(OverheadSheet, Errordata))
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyListBox(OverheadSheet, Errordata, Costchanged))
                            OverheadSheet.Protect("")
                        Case "LIST BOX"
                            ' A LIST BOX sheet is checked only when its IV5 cell is empty;
                            ' otherwise it is passed over.
                            If OverheadSheet.Cells("IV5").Text = "" Then
                                OverheadSheet.Unprotect("")
                                iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyListBox(OverheadSheet, Errordata, Costchanged))
                                OverheadSheet.Protect("")
                            End If
                        Case "WBS"
                            OverheadSheet.Unprotect("")
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyListBox(OverheadSheet, Errordata, Costchanged))
                            OverheadSheet.Protect("")
                        Case "SUMMARY"
                            OverheadSheet.Unprotect("")
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifySummary(OverheadSheet))
                            OverheadSheet.Protect("")
                    End Select
                    ' Checked after each sheet, so a level of 2 stops the loop before the
                    ' remaining sheets are visited.
                    If iErrorLevel = 2 Then
                        Return 2
                    End If
                End If
            Next
            ' Second loop over the same worksheets. It handles only the workforce sheet types, and
            ' iErrorLevel carries over from the first loop.
            For Each OverheadSheet As IWorksheet In workbook.Worksheets
                If OverheadSheet.Cells("IV3").Text <> "TEMPLATE" Then
                    Select Case OverheadSheet.Cells("IV2").Text
                        Case "WORKFORCE"
                            OverheadSheet.Unprotect("")
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyWorkforce(OverheadSheet, Errordata))
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyListBox(OverheadSheet, Errordata, Costchanged))
                            OverheadSheet.Protect("")
                        Case "TIMEFRAMEW"
                            OverheadSheet.Unprotect("")
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyWorkforce(OverheadSheet, Errordata))
                            iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyListBox(OverheadSheet, Errordata, Costchanged))
                            ' CheckReturnColumns passes True here, so the time-frame rate check is
                            ' left out on that path.
                            If Not SkipTimeFrameRates Then
                                iErrorLevel = Math.Max(iErrorLevel, Me.OverheadVerifyTimeFrameRates(OverheadSheet, Errordata))
                            End If
                            OverheadSheet.Protect("")
                    End Select
                    If iErrorLevel = 2 Then
                        Return 2
                    End If
                End If
            Next

        Finally
            ' Runs on early returns as well. EndUpdate comes before the mode is restored, and a
            ' final Calculate picks up any edits made while calculation was manual.
            workbook.WorkbookSet.EndUpdate()
            workbook.WorkbookSet.Calculation = currentCalculation
            workbook.WorkbookSet.Calculate()
        End Try
        ' Reached only when no sheet returned 2, so an aborted check leaves the previously stored
        ' workbook in place.
        Me.OverheadWorkbook = workbook
        Return iErrorLevel
    End Function

    ''' <summary>
    ''' When Selling is False, quantities are adapted first, even if no reload follows. The reload
    ''' happens when forced, or when the dirty flag for the requested mode is set. For example,
    ''' Selling = True, forcedLoad = False and MustReloadOverheadSelling = False skip the reload and
    ''' return an empty dictionary. LoadOverheadSheet fills the returned dictionary.
    ''' </summary>
    Public Function OverheadLoad(ByVal Selling As Boolean, ByVal forcedLoad As Boolean, Optional ByVal worksheet As IWorksheet = Nothing) As Dictionary(Of String, List(Of String))
        Dim fieldsDestinationListBoxes As New Dictionary(Of String, List(Of String))
        If Selling = False Then
            Me.AdaptQuantitiesInBase()
        End If
        ' The cost flag counts only when Selling is False, and the selling flag only when Selling
        ' is True.
        If forcedLoad Or (Me.MustReloadOverheadCosts And Selling = False) Or (Me.MustReloadOverheadSelling And Selling = True) Then
            Dim currentCalculation As Calculation
            currentCalculation = GetOverheadWorkbook().WorkbookSet.Calculation
            Try
                GetOverheadWorkbook().WorkbookSet.BeginUpdate()

                GetOverheadWorkbook().WorkbookSet.Calculation = Calculation.Manual
                ' With no worksheet argument, every sheet is loaded and the mode's reload flag is
                ' cleared. Loading a single sheet leaves the flag set, so a later call still
                ' reloads the whole workbook.
                If worksheet Is Nothing Then
                    For Each OverheadSheet As IWorksheet In Me.OverheadWorkbook.Worksheets
                        ' One progress event is raised per sheet, before it is loaded, carrying
                        ' the sheet name.
                        RaiseEvent Progress(ProgressEvents.OverheadLoadSheet, OverheadSheet.Name)
                        Me.LoadOverheadSheet(OverheadSheet, Selling, fieldsDestinationListBoxes)
                    Next
                    If Selling Then
                        MustReloadOverheadSelling = False
                    Else
                        MustReloadOverheadCosts = False
                    End If
                Else
                    RaiseEvent Progress(ProgressEvents.OverheadLoadSheet, worksheet.Name)
                    Me.LoadOverheadSheet(worksheet, Selling, fieldsDestinationListBoxes)
                End If
            Finally
                GetOverheadWorkbook().WorkbookSet.EndUpdate()
                GetOverheadWorkbook().WorkbookSet.Calculation = currentCalculation
                ' Lookup tables are cleared after the calculation mode is restored and before the
                ' final Calculate.
                Me.ClearLookupTables()
                GetOverheadWorkbook().WorkbookSet.Calculate()
            End Try
        End If
        Return fieldsDestinationListBoxes
    End Function

    ''' <summary>
    ''' Writes Negotiation into CoefficientMT for the material rows of one set of fields in the
    ''' current progress statement whose ByColumnID column matches ColumnIDValue. Only rows with
    ''' LineNumber &lt;&gt; 0 are changed. The two text values are embedded in the SQL with single
    ''' quotes doubled; for example, o'clock becomes o''clock. ByColumnID itself is inserted as is.
    ''' </summary>
    Public Sub AdaptNegotiation(ByVal SetOfField As String, ByVal ByColumnID As String, ByVal ColumnIDValue As String, ByVal Negotiation As Double)
        Dim sqlSetOfField As String = Replace(SetOfField, "'", "''")
        Dim sqlColumnIDValue As String = Replace(ColumnIDValue, "'", "''")
        ' The command is created with empty text and only carries the parameter. It is disposed in
        ' Finally whether or not the update succeeds.
        Dim eCommand As New SQLite.SQLiteCommand("", EstimateConnection)
        Try
        AddParameter2Cmd(eCommand, "@CoefficientMT", DbType.Double, 0, Negotiation)

        ' Manufacturer, Family, Supplier and UserDefinedField are matched without regard to case
        ' through UPPER on both sides; any other column needs an exact match.
        Select Case ByColumnID
            Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                SQLiteExecNonQuery("Update DataMinutesMT SET CoefficientMT = @CoefficientMT" & _
                               " WHERE SetOfFields = '" & sqlSetOfField & "'" & _
                               " AND IDInMinutes IN (Select m.RowID from Minutes m" & _
                               " INNER JOIN DataMinutesMT d ON m.RowID = d.IDInMinutes" & _
                               " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                               " AND UPPER(" & ByColumnID & ") = UPPER('" & sqlColumnIDValue & "'))", eCommand)
            Case Else
                SQLiteExecNonQuery("Update DataMinutesMT SET CoefficientMT = @CoefficientMT" & _
                                " WHERE SetOfFields = '" & sqlSetOfField & "'" & _
                                " AND IDInMinutes IN (Select m.RowID from Minutes m" & _
                                " INNER JOIN DataMinutesMT d ON m.RowID = d.IDInMinutes" & _
                                " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                                " AND " & ByColumnID & " = '" & sqlColumnIDValue & "')", eCommand)
        End Select

        Finally
            eCommand.Dispose()
        End Try

        ' The changed rows are flagged with the _Coefficient and _CoefficientPct fields of the set
        ' as replication targets.
        Dim replicateTo As New List(Of String)
        replicateTo.Add(SetOfField & "_Coefficient")
        replicateTo.Add(SetOfField & "_CoefficientPct")
        SetDataIsWrongOnMaterial(SetOfField, ByColumnID, ColumnIDValue, True, True, replicateTo)

        ' The row filter repeats the one used in the update, so synchronization of the
        ' _Coefficient field in Master mode reaches the same rows.
        Select Case ByColumnID
            Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                Me.SynchronizeUniqueFields("RowID IN (Select m.RowID from Minutes m" & _
                                   " INNER JOIN DataMinutesMT d ON m.RowID = d.IDInMinutes" & _
                                   " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                                   " AND UPPER(" & ByColumnID & ") = UPPER('" & sqlColumnIDValue & "'))", SetOfField & "_Coefficient", ESynchroMode.Master, Nothing)
            Case Else
                Me.SynchronizeUniqueFields("RowID IN (Select m.RowID from Minutes m" & _
                               " INNER JOIN DataMinutesMT d ON m.RowID = d.IDInMinutes" & _
                               " WHERE ProgressStatementItBelongs = " & Me.ProgressStatement & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                               " AND " & ByColumnID & " = '" & sqlColumnIDValue & "')", SetOfField & "_Coefficient", ESynchroMode.Master, Nothing)
        End Select


        ' The change event and the mustrecord flag come last, after the database and the
        ' synchronized fields are both updated.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        Me.mustrecord = True
    End Sub

    ''' <summary>
    ''' Same sequence as AdaptNegotiation, applied to DataMinutesWF and CoefficientWF. The progress
    ''' statement comes from TheCurrentProgressStatement, formatted with "0" so that only whole
    ''' digits reach the SQL text.
    ''' </summary>
    Public Sub AdaptEfficiency(ByVal SetOfField As String, ByVal ByColumnID As String, ByVal ColumnIDValue As String, ByVal Efficiency As Double)
        Dim sqlSetOfField As String = Replace(SetOfField, "'", "''")
        Dim sqlColumnIDValue As String = Replace(ColumnIDValue, "'", "''")
        Dim eCommand As New SQLite.SQLiteCommand("", EstimateConnection)
        Try
        ' The efficiency value is bound as a parameter and is not concatenated into the statement.
        AddParameter2Cmd(eCommand, "@CoefficientWF", DbType.Double, 0, Efficiency)

        ' Same case rule as for material: the four named columns are compared through UPPER, and
        ' all other columns must match exactly.
        Select Case ByColumnID
            Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                SQLiteExecNonQuery("Update DataMinutesWF SET CoefficientWF = @CoefficientWF" & _
                               " WHERE SetOfFields = '" & sqlSetOfField & "'" & _
                               " AND IDInMinutes IN (Select m.RowID from Minutes m" & _
                               " INNER JOIN DataMinutesWF d ON m.RowID = d.IDInMinutes" & _
                               " WHERE ProgressStatementItBelongs = " & Format(Me.TheCurrentProgressStatement, "0") & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                               " AND UPPER(" & ByColumnID & ") = UPPER('" & sqlColumnIDValue & "'))", eCommand)
            Case Else
                SQLiteExecNonQuery("Update DataMinutesWF SET CoefficientWF = @CoefficientWF" & _
                                " WHERE SetOfFields = '" & sqlSetOfField & "'" & _
                                " AND IDInMinutes IN (Select m.RowID from Minutes m" & _
                                " INNER JOIN DataMinutesWF d ON m.RowID = d.IDInMinutes" & _
                                " WHERE ProgressStatementItBelongs = " & Format(Me.TheCurrentProgressStatement, "0") & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                                " AND " & ByColumnID & " = '" & sqlColumnIDValue & "')", eCommand)
        End Select

        Finally
            eCommand.Dispose()
        End Try

        ' The changed workforce rows are flagged with the _Coefficient and _CoefficientPct fields
        ' of the set as replication targets.
        Dim replicateTo As New List(Of String)
        replicateTo.Add(SetOfField & "_Coefficient")
        replicateTo.Add(SetOfField & "_CoefficientPct")
        SetDataIsWrongOnWorkforce(SetOfField, ByColumnID, ColumnIDValue, True, True, replicateTo)

        ' The row filter repeats the one used in the update. The subquery is written on one line,
        ' but the filter is the same.
        Select Case ByColumnID
            Case "Manufacturer", "Family", "Supplier", "UserDefinedField"
                Me.SynchronizeUniqueFields("RowID IN (Select m.RowID from Minutes m INNER JOIN DataMinutesWF d ON m.RowID = d.IDInMinutes" & _
                                   " WHERE ProgressStatementItBelongs = " & Format(Me.TheCurrentProgressStatement, "0") & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                                   " AND UPPER(" & ByColumnID & ") = UPPER('" & sqlColumnIDValue & "'))", SetOfField & "_Coefficient", ESynchroMode.Master, Nothing)
            Case Else
                Me.SynchronizeUniqueFields("RowID IN (Select m.RowID from Minutes m INNER JOIN DataMinutesWF d ON m.RowID = d.IDInMinutes" & _
                                   " WHERE ProgressStatementItBelongs = " & Format(Me.TheCurrentProgressStatement, "0") & " AND LineNumber <> 0 AND SetOfFields = '" & sqlSetOfField & "'" & _
                                   " AND " & ByColumnID & " = '" & sqlColumnIDValue & "')", SetOfField & "_Coefficient", ESynchroMode.Master, Nothing)

        End Select

        ' The event is raised and mustrecord is set only after both the update and the
        ' synchronization have finished.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        Me.mustrecord = True
    End Sub

    ''' <summary>
    ''' The cost flag is only ever set, to 1, and only when IsPartOfPrices is True; passing False
    ''' never clears it. The selling flags follow the argument: 1 or 0 for the real selling price
    ''' column, 2 or 0 for the calculated one. SetColumnDefinition is called only when the stored
    ''' value differs from the target.
    ''' </summary>
    Public Sub SetMaterialIsPartOfPrices(ByVal SetOfField As String, ByVal IsPartOfPrices As Boolean)
        If IsPartOfPrices Then
            If Me.VarColsMinutes.ContainsKey(SetOfField & "_RealCostPerUnit") Then
                Dim curColumn As ColumnDefiner
                curColumn = Me.VarColsMinutes(SetOfField & "_RealCostPerUnit")
                ' Columns taken from DataMinutesPL or DataMinutesPLDetail keep their cost flag
                ' unchanged.
                If curColumn.FromWhichTable <> FromWhichTableEnum.DataMinutesPL AndAlso curColumn.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail AndAlso curColumn.IsPartOfCostPerUnit <> IIf(IsPartOfPrices, 1, 0) Then
                    curColumn.IsPartOfCostPerUnit = IIf(IsPartOfPrices, 1, 0)
                    SetColumnDefinition(View.General, curColumn, False, True, "", True)
                End If
            End If
        End If
        If Me.VarColsMinutes.ContainsKey(SetOfField & "_RealSellingPricePerUnit") Then
            Dim curColumn As ColumnDefiner
            curColumn = Me.VarColsMinutes(SetOfField & "_RealSellingPricePerUnit")
            If curColumn.IsPartOfSellingPricePerUnit <> IIf(IsPartOfPrices, 1, 0) Then
                curColumn.IsPartOfSellingPricePerUnit = IIf(IsPartOfPrices, 1, 0)
                SetColumnDefinition(View.General, curColumn, False, True, "", True)
            End If
        End If
        If Me.VarColsMinutes.ContainsKey(SetOfField & "_CalculatedSellingPricePerUnit") Then
            Dim curColumn As ColumnDefiner
            curColumn = Me.VarColsMinutes(SetOfField & "_CalculatedSellingPricePerUnit")
            ' The calculated selling price column uses 2 instead of 1 for the included state.
            If curColumn.IsPartOfSellingPricePerUnit <> IIf(IsPartOfPrices, 2, 0) Then
                curColumn.IsPartOfSellingPricePerUnit = IIf(IsPartOfPrices, 2, 0)
                SetColumnDefinition(View.General, curColumn, False, True, "", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same rules as SetMaterialIsPartOfPrices, except that the cost flag is read from the set's
    ''' _CostPerUnit column and not from _RealCostPerUnit.
    ''' </summary>
    Public Sub SetWorkforceIsPartOfPrices(ByVal SetOfField As String, ByVal IsPartOfPrices As Boolean)
        If IsPartOfPrices Then
            If Me.VarColsMinutes.ContainsKey(SetOfField & "_CostPerUnit") Then
                Dim curColumn As ColumnDefiner
                curColumn = Me.VarColsMinutes(SetOfField & "_CostPerUnit")
                ' As for material, DataMinutesPL and DataMinutesPLDetail columns are left out of
                ' the cost-flag change.
                If curColumn.FromWhichTable <> FromWhichTableEnum.DataMinutesPL AndAlso curColumn.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail AndAlso curColumn.IsPartOfCostPerUnit <> IIf(IsPartOfPrices, 1, 0) Then
                    curColumn.IsPartOfCostPerUnit = IIf(IsPartOfPrices, 1, 0)
                    SetColumnDefinition(View.General, curColumn, False, True, "", True)
                End If
            End If
        End If
        If Me.VarColsMinutes.ContainsKey(SetOfField & "_RealSellingPricePerUnit") Then
            Dim curColumn As ColumnDefiner
            curColumn = Me.VarColsMinutes(SetOfField & "_RealSellingPricePerUnit")
            If curColumn.IsPartOfSellingPricePerUnit <> IIf(IsPartOfPrices, 1, 0) Then
                curColumn.IsPartOfSellingPricePerUnit = IIf(IsPartOfPrices, 1, 0)
                SetColumnDefinition(View.General, curColumn, False, True, "", True)
            End If
        End If
        If Me.VarColsMinutes.ContainsKey(SetOfField & "_CalculatedSellingPricePerUnit") Then
            Dim curColumn As ColumnDefiner
            curColumn = Me.VarColsMinutes(SetOfField & "_CalculatedSellingPricePerUnit")
            ' The calculated selling price column is set to 2 when included and 0 otherwise,
            ' matching the material rule.
            If curColumn.IsPartOfSellingPricePerUnit <> IIf(IsPartOfPrices, 2, 0) Then
                curColumn.IsPartOfSellingPricePerUnit = IIf(IsPartOfPrices, 2, 0)
                SetColumnDefinition(View.General, curColumn, False, True, "", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list tables, where FieldListBoxes maps a column id to its list-box source. It
    ''' then rewrites each general-view column definition to match those sources and reruns the
    ''' workbook checks.
    ''' </summary>
    Public Sub CheckReturnColumns(Optional ByVal sheet As IWorksheet = Nothing)
        'check what Cost Factors are present
        Static Inside As Boolean = False
        ' The Static flag in an instance method is kept per Estimate instance. A call that arrives
        ' while a run is in progress, including a nested one, returns without doing anything.
        If Inside Then
            Exit Sub
        End If
        Inside = True
        Try
            Dim FieldListBoxes As SortedList(Of String, String) = Me.CreateListTables(Me.OverheadWorkbook, sheet, 0)
            If Not Me.CostFields Is Nothing Then
                ' HasCostFactors only moves from False to True here: the first selling return
                ' field found in CostFields sets it.
                If Not Me.HasCostFactors Then
                    For Each fieldId As String In Me.SellingReturnFields
                        If Me.CostFields.Contains(fieldId) Then
                            Me.HasCostFactors = True
                            Exit For
                        End If
                    Next
                End If
            End If
            'check standard fixedcolumns whether the source should be changed from Lookup
            Dim fixedColumns As Dictionary(Of String, ColumnDefiner) = Me.GetColumnDefinitionMap(View.General, False, "")
            For Each curColumn As ColumnDefiner In fixedColumns.Values
                ' Only columns outside the Family tree are changed. A ListBox column whose id has
                ' no list box any more is pointed back to the NumericValues column of
                ' DataMinutesExtended, taken from the current hosting row.
                If curColumn.TreeStructure <> TreeStructureType.Family AndAlso curColumn.FromWhichTable = FromWhichTableEnum.ListBox And Not FieldListBoxes.ContainsKey(curColumn.ColumnId) Then
                    curColumn.FromWhichTable = FromWhichTableEnum.DataMinutesExtended
                    curColumn.HardColumnName = "NumericValues"
                    curColumn._TakeHostingRow = GetSourceColumnEnum.Listbox_Current_Hosting
                    Me.SetColumnDefinition(View.General, curColumn, True, True, "", True)
                ElseIf FieldListBoxes.ContainsKey(curColumn.ColumnId) Then
                    Dim cbsource As String = FieldListBoxes(curColumn.ColumnId)
                    curColumn.FromWhichTable = FromWhichTableEnum.ListBox
                    curColumn.HardColumnName = cbsource
                    If cbsource = "$WBS" Then
                        curColumn._TakeHostingRow = GetSourceColumnEnum.Listbox_Last_Hosting
                    ElseIf Me.VarColsMinutes.ContainsKey(cbsource) Then
                        Dim curdefinition As ColumnDefiner = Me.VarColsMinutes(cbsource)
                        If Not curdefinition.IsWBSOriented(False) Then
                            Dim actionCode As Integer = If(Me.VarColsMinutes(cbsource).IsHostingOriented, GetSourceColumnEnum.Listbox_Current_Hosting, GetSourceColumnEnum.Listbox_Current_Current)
                            curColumn._TakeHostingRow = actionCode
                        Else
                            curColumn._TakeHostingRow = GetSourceColumnEnum.Listbox_Last_Hosting
                        End If
                    End If
                    ' Area, length and volume columns fed by a list box get zero defaults, as text
                    ' "0" and numeric 0. Text columns get an empty text default. Other formats
                    ' keep their defaults.
                    Select Case curColumn.FieldFormat
                        Case FieldFormat.Area, FieldFormat.Length, FieldFormat.Volume
                            curColumn.DefaultValueNumericField = 0
                            curColumn.DefaultValueTextField = "0"
                        Case FieldFormat.Text
                            curColumn.DefaultValueNumericField = 0
                            curColumn.DefaultValueTextField = ""
                    End Select

                    Me.SetColumnDefinition(View.General, curColumn, True, True, "", True)

                End If

            Next

            Dim CostChanged As Boolean = False
            ' Errordata is Nothing and time-frame rates are skipped. The returned error level and
            ' CostChanged are not used here.
            Me.OverheadVerifyAndStore(Me.OverheadWorkbook, Nothing, CostChanged, True)
            ' Cleared after the checks so the calculation setup is treated as not yet initialized.
            Me.IsInitializedCalc = False
        Finally
            ' Reset in Finally so an exception does not leave the guard set and block every later
            ' call.
            Inside = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 for a database NULL; any other value goes through CDbl, so a non-numeric value
    ''' raises a conversion error.
    ''' </summary>
    Private Function ReadDouble(ByVal reader As SQLite.SQLiteDataReader, ByVal [field] As String) As Double
        Dim value As Object = reader.GetValue(reader.GetOrdinal([field]))
        If IsDBNull(value) Then
            ReadDouble = 0
        Else
            ReadDouble = CDbl(value)
        End If
    End Function

End Class
End Namespace

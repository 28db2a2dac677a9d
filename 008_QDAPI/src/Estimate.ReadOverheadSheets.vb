' Loads an estimate's overhead workbook, or a separate copy fetched for one progress number, and
' copies its rate tables into temporary SQLite tables and in-memory dictionaries. The method first
' picks the workbook: the shared OverheadWorkbook, rebuilt from the cache file when it is absent
' or a reload is forced, or a local workbook for a progress number whose tables get a "$P<n>"
' suffix. It then adds custom functions to the workbook set and recreates the Currency, Material,
' Workforce and TimeFrameRates tables. Sheets are scanned twice, because the workforce and
' time-frame sheets in the second pass need the currency rates gathered in the first. A row that
' fails to insert only sets OverheadHasErrors, and any such failure makes the result False.
Imports System.IO
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Linq
Imports Qdv.CommonApi
Imports SpreadsheetGear
Imports System.Security.Cryptography
Imports System.Transactions
Imports QDAPI
Imports System.Drawing
Imports LorsaTro.Common
Imports SpreadsheetGear.Advanced.Cells

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region "Initializers"
    ''' <summary>
    ''' Returns True when every row was stored. With forced True, the cached state is marked stale
    ''' and the shared workbook is rebuilt. A nonzero Progress reads a separate workbook into
    ''' suffixed tables and closes it afterwards. Any error flagged here also marks the detail rows
    ''' for recalculation.
    ''' </summary>
    Public Function OpenAndReadOverheadSheets(Optional forced As Boolean = False, Optional Progress As Integer = 0) As Boolean
        ' Reset first, because the reads below only ever set this flag to True. The final result
        ' and the recalculation flags depend on it.
        OverheadHasErrors = False
        stopWatch.Start()
        Dim mustcommit As Boolean = False
        ' These three flags are saved so they can be put back after the commit in Finally. That
        ' only happens when this call opened the transaction itself.
        Dim savmustrecord As Boolean, savrepaint As Boolean, savrecalc As Boolean
        savmustrecord = Me.mustrecord
        savrepaint = Me.MustRepaintReport
        savrecalc = Me.MustRecalcReport
        ' Reuses a transaction that is already open. mustcommit records that this call owns the
        ' transaction it starts, so only such a transaction is committed here.
        If CurrentTransaction Is Nothing OrElse CurrentTransaction.Connection Is Nothing Then
            Me.BeginTransaction("Estimate3", False)
            mustcommit = True
        End If

        Dim SqlC As SQLiteCommand = Nothing
        Try
            ' Defaults to ProgressStatement unless a progress number is given. The value is only
            ' passed to GetOverheadDatasheet in the progress branch.
            Dim Prgs As Integer = ProgressStatement
            If Progress <> 0 Then
                Prgs = Progress
            End If

            Dim Lwb As IWorkbook = Nothing
            ' Forcing marks the overhead costs, the detail rows and both initialisation flags as
            ' out of date before anything is read.
            If forced Then
                MustReloadOverheadCosts = True
                MustRecalcDetailRows = True
                MustRecalcDetailRowsSelling = True
                IsInitializedCalc = False
                IsInitializedOvh = False
            End If
            ' This culture is passed to both workbook opens, so cell text is read in the
            ' application culture.
            Dim cult As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(My.Application.Culture.Name)

            Dim progressSql As String = ""
            Dim currencies2 As Dictionary(Of String, Double)
            ' Only the main estimate (Progress = 0) reloads the shared workbook, and only when
            ' none is loaded yet or a reload is forced.
            If (OverheadWorkbook Is Nothing Or forced) And Progress = 0 Then

                ' The cache file name comes from the estimate path with ".qdx" replaced, so
                ' "Job.qdx" becomes "Jobo.xls". Replace changes every occurrence of ".qdx".
                Dim oFullPath As String = FullPathInCache.Replace(".qdx", "o.xls")
                ' The old file is deleted first, so a file that exists after GetOverheadDatasheet
                ' must have been written by that call and not left over.
                If System.IO.File.Exists(oFullPath) Then
                    System.IO.File.Delete(oFullPath)
                End If
                ' The main read passes -1 here, while the progress branch passes Prgs.
                GetOverheadDatasheet(oFullPath, True, -1)
                Dim mustSetTableName As Boolean = False
                ' When no datasheet was produced, the blank template from the startup folder is
                ' copied in. mustSetTableName marks this fresh template so it gets the setup steps
                ' below.
                If Not System.IO.File.Exists(oFullPath) Then
                    System.IO.File.Copy(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\overhead.xls", oFullPath)
                    mustSetTableName = True
                End If
                ' An open failure is rethrown with recovery advice, and the library's own message
                ' is appended.
                Try
                    OverheadWorkbook = Factory.GetWorkbook(oFullPath, cult)
                Catch ex As Exception
                    Throw New Exception("Overhead workbook appears to be corrupted! Either try recovering an old version from the cache or consider importing the content of this estimate into an estimate having a clean overhead workbook using 'load settings' function." & vbCrLf & ex.Message)
                End Try
                ' Iterative calculation is enabled, background calculation is off and calculation
                ' is manual, so formulas recompute only when explicitly asked.
                OverheadWorkbook.WorkbookSet.Iteration = True
                OverheadWorkbook.FullName = "Overhead"
                OverheadWorkbook.WorkbookSet.BackgroundCalculation = False
                OverheadWorkbook.WorkbookSet.Calculation = Calculation.Manual
                ' Applies only to a freshly copied template: its "Cash data" sheet is deleted
                ' before anything else reads the workbook.
                If mustSetTableName Then
                    CType(OverheadWorkbook.Worksheets("Cash data"), ISheet).Delete()
                End If
                ' Every sheet is protected with an empty password.
                For Each sh As IWorksheet In OverheadWorkbook.Worksheets
                    sh.Protect("")
                Next
                ' The name is added only when absent, so a value already stored in the workbook is
                ' kept. For a language code EN, the name holds the formula ="EN".
                If OverheadWorkbook.Names("SYS_Lang_UI") Is Nothing Then
                    OverheadWorkbook.Names.Add("SYS_Lang_UI", "=""" & MyAPI.CommonSettings.UserInterfaceLanguageCode & """")
                End If
                If mustSetTableName Then
                    Me.InitHeadersInOverheadWorkbook()
                End If
                ' The sharing list is checked for a new template and on every forced reload.
                If mustSetTableName Or forced Then
                    Me.CheckAndCreateSharingList()
                End If
                Lwb = OverheadWorkbook

            ElseIf Progress <> 0 Then

                ' The suffix keeps progress tables apart from the main ones. For example, Progress
                ' 3 gives "$P3", so the tables become Currency$P3, Material$P3 and so on.
                progressSql = "$P" & Progress.ToString
                Dim oFullPath As String = FullPathInCache.Replace(".qdx", "o.xls")
                If System.IO.File.Exists(oFullPath) Then
                    System.IO.File.Delete(oFullPath)
                End If
                GetOverheadDatasheet(oFullPath, True, Prgs)
                If Not System.IO.File.Exists(oFullPath) Then
                    System.IO.File.Copy(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\overhead.xls", oFullPath)
                End If
                ' This workbook stays local and is closed at the end. None of the calculation,
                ' protection or name settings applied to the shared workbook are applied to it.
                Lwb = Factory.GetWorkbook(oFullPath, cult)

            Else
                ' Otherwise the shared workbook that is already loaded is reused as it is.
                Lwb = OverheadWorkbook
            End If

            ' Each of the four additions has its own Try with an empty Catch. One that throws is
            ' ignored and does not stop the others or the load.
            Try
                Lwb.WorkbookSet.Add(New GetDataFromMinute(Me, True))
            Catch ex As Exception

            End Try
            Try
                Lwb.WorkbookSet.Add(New GetVariableFromProgress(Me))
            Catch ex As Exception

            End Try
            Try
                Lwb.WorkbookSet.Add(New GetVariableFromVersion(Me))
            Catch ex As Exception

            End Try
            Try
                Lwb.WorkbookSet.Add(New GetVersionID(Me))
            Catch ex As Exception

            End Try
            AddSheetOfSalesForFreeEdition(Lwb)
            ' All four tables are dropped and recreated as TEMP tables on each call, so they hold
            ' only what this read inserts. Their unique indexes make a duplicate key throw on
            ' insert, and that throw sets OverheadHasErrors.
            SqlC = New SQLiteCommand("DROP TABLE IF EXISTS Currency" & progressSql, EstimateConnection)
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "CREATE TEMP TABLE Currency" & progressSql & " (CurrencyID Nchar(3) DEFAULT '' NOT NULL , CurrencyRate float DEFAULT 1 NOT NULL)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "CREATE UNIQUE INDEX CurrencyKey" & progressSql & " ON Currency" & progressSql & " (CurrencyID)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "DROP TABLE IF EXISTS Material" & progressSql
            SqlC.ExecuteNonQuery()
            ' The Material key is (MaterialKindID, SetOfFields), so the same kind may appear on
            ' several sheets as long as their set of fields differs.
            SqlC.CommandText = "CREATE TEMP TABLE Material" & progressSql & " (SetOfFields Nchar(80) DEFAULT '' NOT NULL , MaterialKindID Nchar(15) DEFAULT '' NOT NULL , FullNameMT Nchar(50) DEFAULT '' NOT NULL , SellingCoefficientMT float DEFAULT 1 NOT NULL)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "CREATE UNIQUE INDEX MaterialKey" & progressSql & " ON Material" & progressSql & " (MaterialKindID, SetOfFields)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "DROP TABLE IF EXISTS WorkForce" & progressSql
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "CREATE TEMP TABLE Workforce" & progressSql & " (SetOfFields Nchar(80) DEFAULT '' NOT NULL , TimeKindID Nchar(15) DEFAULT '' NOT NULL , FullNameWF Nchar(50) DEFAULT '' NOT NULL , CurrencyWF Nchar(3) DEFAULT '' NOT NULL , SellingCoefficientWF float DEFAULT 1 NOT NULL , TimePerBasicUnit float DEFAULT 0 NOT NULL , TimeRate float DEFAULT 0 NOT NULL , WorkforceRate float DEFAULT 0 NOT NULL , CurrencyRateWF float DEFAULT 1 NOT NULL , CostOnly integer DEFAULT 0 NOT NULL , TimeUnit nvarchar(25) DEFAULT '' NOT NULL , FixedRateOrFactor float default 0 Not NULL)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "CREATE UNIQUE INDEX WorkforceKey" & progressSql & " ON Workforce" & progressSql & " (TimeKindID, SetOfFields)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "DROP TABLE IF EXISTS TimeFrameRates" & progressSql
            SqlC.ExecuteNonQuery()
            ' The key includes Position, so one row is stored per time-frame column for each kind
            ' and set of fields.
            SqlC.CommandText = "CREATE TEMP TABLE TimeFrameRates" & progressSql & " (SetOfFields Nchar(80) DEFAULT '' NOT NULL , TimeKindID Nchar(15) DEFAULT '' NOT NULL , TimeRate float DEFAULT 0 NOT NULL , CurrencyFactor float DEFAULT 0 NOT NULL , Position integer DEFAULT 0 NOT NULL)"
            SqlC.ExecuteNonQuery()
            SqlC.CommandText = "CREATE UNIQUE INDEX TimeFrameRatesKey" & progressSql & " ON TimeFrameRates" & progressSql & " (TimeKindID, Position, SetOfFields)"
            SqlC.ExecuteNonQuery()
            ' Both dictionaries are rebuilt from empty on each call and are filled only in the
            ' second pass. They are keyed by set of fields, then time kind, and then, for time
            ' frames, by column position.
            TimeframeRates = New Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, Double)))
            FixedTimeFrameRates = New Dictionary(Of String, Dictionary(Of String, Double))
            Me.CreateListTables(Lwb, Nothing, Progress)
            ' Collects currency code to rate. It is published to Currencies only for the main
            ' estimate, and it supplies the currency factors used in the second pass.
            currencies2 = New Dictionary(Of String, Double)
            Dim currencyCode As String
            Dim currencyRate As Double
            ' First pass. Each sheet's role is read from the text in IV2, and sheets marked
            ' "TEMPLATE" in IV3 are skipped.
            For Each Wsh As IWorksheet In Lwb.Worksheets
                With CType(Wsh, IValues)
                    If Wsh.Cells("IV3").Text = "TEMPLATE" Then Continue For
                    Select Case Wsh.Cells("IV2").Text
                        Case "CURRENCIES"
                            ' Each case disposes the previous command and builds an insert for its
                            ' table. Parameters are added once per sheet and only their values
                            ' change per row.
                            SqlC.Dispose()
                            SqlC = New SQLiteCommand("INSERT INTO Currency" & _
                                progressSql & _
                                " (CurrencyID, CurrencyRate) Values(@CurrencyID, @CurrencyRate)", EstimateConnection)
                            Common.AddParameter2Cmd(SqlC, "@CurrencyID", DbType.String, 0, "")
                            Common.AddParameter2Cmd(SqlC, "@CurrencyRate", DbType.Double, 0, 0)
                            ' Data rows start at row 11. With 3 items the loop reads rows 11, 12
                            ' and 13.
                            Dim nbItems = GetNbOfRows(Wsh)
                            ' A later CURRENCIES sheet replaces this dictionary, while the SQL
                            ' table keeps the rows from every such sheet.
                            currencies2 = New Dictionary(Of String, Double)
                            For x As Integer = 11 To 11 + nbItems - 1
                                'Get the currency ID  'Get its rate
                                currencyCode = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 0, "").ToUpper.Trim
                                ' Blank codes are skipped. Codes are upper-cased and trimmed, so "
                                ' eur" and "EUR" count as the same key, and the rate defaults to 1
                                ' when the cell gives no number.
                                If currencyCode <> "" Then
                                    currencyRate = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 2, 1)
                                    SqlC.Parameters("@CurrencyID").Value = currencyCode
                                    SqlC.Parameters("@CurrencyRate").Value = currencyRate
                                    ' A duplicate code breaks the unique index, so the insert
                                    ' throws before the dictionary Add. The code is then left out
                                    ' of currencies2 and the error flag is set.
                                    Try
                                        SqlC.ExecuteNonQuery()
                                        currencies2.Add(currencyCode, currencyRate)
                                    Catch ex As Exception
                                        OverheadHasErrors = True
                                    End Try
                                End If
                            Next

                            ' The default currency comes from row 2, column 5 and is upper-cased
                            ' but not trimmed.
                            Dim defCurr As String = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), 2, 5, "").ToUpper
                            SetDefaultCurrency(defCurr)
                        Case "MATERIAL", "TIMEFRAMEM"
                            ' The set of fields is read once from IV4 and bound to every row
                            ' inserted from this sheet.
                            Dim setOfFields As String = Wsh.Cells("IV4").Text
                            SqlC.Dispose()
                            SqlC = New SQLiteCommand("INSERT INTO Material" & _
                                        progressSql & _
                                        " (SetOfFields, MaterialKindID, SellingCoefficientMT, FullNameMT) Values(@SetOfFields, @MaterialKindID, @SellingCoefficientMT, @FullNameMT)", EstimateConnection)
                            Common.AddParameter2Cmd(SqlC, "@SellingCoefficientMT", DbType.Double, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@MaterialKindID", DbType.String, 0, "")
                            Common.AddParameter2Cmd(SqlC, "@SetOfFields", DbType.String, 0, setOfFields)
                            Common.AddParameter2Cmd(SqlC, "@FullNameMT", DbType.String, 0, "")

                            Dim nbItems = GetNbOfRows(Wsh)

                            For x As Integer = 11 To 11 + nbItems - 1
                                ' Header rows are skipped. Row 11 is stored even when its ID is
                                ' blank, with an empty name, but later rows with a blank ID are
                                ' dropped.
                                If RowIsAHeaderRow(Wsh, x) Then Continue For
                                Dim MaterialKindID As String = GetTextFromCell2(Wsh, x, 0, "").ToUpper.Trim
                                If MaterialKindID = "" And x > 11 Then Continue For
                                ' Only MATERIAL sheets read a selling coefficient, from column 9
                                ' with a default of 0. TIMEFRAMEM rows keep 1.
                                Dim SellCoeff As Double = 1.0#
                                If Wsh.Cells("IV2").Text = "MATERIAL" Then
                                    SellCoeff = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 9, 0.0#)
                                End If
                                Dim matName As String
                                If x = 11 Then
                                    matName = ""
                                Else
                                    matName = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 1, "").Trim
                                End If

                                SqlC.Parameters("@SellingCoefficientMT").Value = SellCoeff
                                SqlC.Parameters("@MaterialKindID").Value = MaterialKindID
                                SqlC.Parameters("@FullNameMT").Value = matName
                                Try
                                    SqlC.ExecuteNonQuery()
                                Catch ex As Exception
                                    OverheadHasErrors = True
                                End Try
                            Next
                            ' The price flag for this set of fields is True only when IK1 holds 2.
                            SetMaterialIsPartOfPrices(setOfFields, IIf(Wsh.Range("IK1").Value = 2, True, False))
                            ReadReturnFields(Wsh, Progress)
                        Case "LIST BOX"
                            ' A list box sheet is read only when IV5 is empty.
                            If Wsh.Cells("IV5").Text = "" Then
                                ReadReturnFields(Wsh, Progress)
                            End If
                        Case "WBS"
                            ReadReturnFields(Wsh, Progress)
                        Case "SUMMARY"
                            ' The summary sheet is checked only for the main estimate.
                            If Progress = 0 Then OverheadVerifySummary(Wsh)
                    End Select
                End With
            Next
            If Progress = 0 Then
                Me.Currencies = currencies2
            End If
            ' Second pass. It runs after every currency sheet has been read, so workforce rows
            ' find their currency rates whatever the sheet order.
            For Each Wsh As IWorksheet In Lwb.Worksheets
                With CType(Wsh, IValues)
                    If Wsh.Cells("IV3").Text = "TEMPLATE" Then Continue For
                    Select Case Wsh.Cells("IV2").Text
                        Case "WORKFORCE", "TIMEFRAMEW"
                            Dim setofFields As String = Wsh.Cells("IV4").Text
                            SqlC.Dispose()
                            SqlC = New SQLiteCommand("INSERT INTO Workforce" & _
                            progressSql & _
                            " (SetOfFields, TimeKindID, CurrencyWF, TimeUnit, SellingCoefficientWF, TimeRate, TimePerBasicUnit, WorkforceRate, FullNameWF, CurrencyRateWF, CostOnly, FixedRateOrFactor) Values(@SetOfFields,@TimeKindID,@CurrencyWF,@TimeUnit,@SellingCoefficientWF,@TimeRate,@TimePerBasicUnit,@WorkforceRate,@FullNameWF,@CurrencyRateWF,@CostOnly,@FixedRateOrFactor)", EstimateConnection)
                            Common.AddParameter2Cmd(SqlC, "@CurrencyWF", DbType.String, 0, "")
                            Common.AddParameter2Cmd(SqlC, "@TimeUnit", DbType.String, 0, "")
                            Common.AddParameter2Cmd(SqlC, "@SellingCoefficientWF", DbType.Double, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@TimeRate", DbType.Double, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@TimePerBasicUnit", DbType.Double, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@WorkforceRate", DbType.Double, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@TimeKindID", DbType.String, 0, "")
                            Common.AddParameter2Cmd(SqlC, "@SetOfFields", DbType.String, 0, setofFields)
                            Common.AddParameter2Cmd(SqlC, "@FullNameWF", DbType.String, 0, "")

                            Common.AddParameter2Cmd(SqlC, "@CurrencyRateWF", DbType.Double, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@CostOnly", DbType.Int32, 0, 0)
                            Common.AddParameter2Cmd(SqlC, "@FixedRateOrFactor", DbType.Double, 0, 0)
                            Dim nbItems = GetNbOfRows(Wsh)
                            For x As Integer = 11 To 11 + nbItems - 1
                                If RowIsAHeaderRow(Wsh, x) Then Continue For
                                ' Rows follow the same rules as the material sheets: header rows
                                ' are skipped, and row 11 is kept even with a blank ID.
                                Dim TimeKindID As String = GetTextFromCell2(Wsh, x, 0, "").ToUpper.Trim
                                Dim WfName As String
                                If TimeKindID = "" And x > 11 Then Continue For
                                If x = 11 Then
                                    WfName = ""
                                Else
                                    WfName = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 1, "").Trim
                                End If
                                Dim timeunit As String = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 2, "")
                                Dim timeBU As Double = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 3, 0)
                                ' The currency is read from column 5 on WORKFORCE sheets and from
                                ' column 4 on TIMEFRAMEW sheets. The code is used as read, without
                                ' upper-casing or trimming.
                                Dim CurrencyWF As String = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, If(Wsh.Cells("IV2").Text = "WORKFORCE", 5, 4), "")
                                Dim SellCoef As Double = 1
                                Dim tRate As Double = 0.0#
                                Dim wfRate As Double = 0.0#
                                ' The currency lookup is exact against the upper-cased keys. A
                                ' code that is not found, or is written differently, gets a factor
                                ' of 1.
                                Dim currFactor As Double = If(currencies2.ContainsKey(CurrencyWF), currencies2(CurrencyWF), 1)
                                Dim costOnly As Integer = 0
                                Dim fixedRateOrCoeff As Double = 0
                                ' WORKFORCE rows read the selling coefficient from column 16, the
                                ' workforce rate from column 4 and the time rate from column 6.
                                ' TIMEFRAMEW rows keep 1, 0 and 0.
                                If Wsh.Cells("IV2").Text = "WORKFORCE" Then

                                    SellCoef = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 16, 0.0#)
                                    wfRate = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 4, 0.0#)
                                    tRate = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 6, 0.0#)
                                Else
                                    ' Column 5 is matched against the labels in QDV_Names D11, D12
                                    ' and D13. D11 or blank gives 0, D12 or "x" gives 1, and D13
                                    ' gives 2. Any other text leaves 0.
                                    Dim CostOrPrice As String = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 5, "")
                                    If CostOrPrice = CType(Wsh, SpreadsheetGear.IWorksheet).Workbook.Worksheets("QDV_Names").Cells("D11").Text OrElse CostOrPrice = "" Then
                                        costOnly = 0
                                    ElseIf CostOrPrice = CType(Wsh, SpreadsheetGear.IWorksheet).Workbook.Worksheets("QDV_Names").Cells("D12").Text OrElse CostOrPrice = "x" Then
                                        costOnly = 1
                                    ElseIf CostOrPrice = CType(Wsh, SpreadsheetGear.IWorksheet).Workbook.Worksheets("QDV_Names").Cells("D13").Text Then
                                        costOnly = 2
                                    End If
                                    ' Column 11 holds either a fixed rate or a factor, depending
                                    ' on the cost-or-price choice above.
                                    fixedRateOrCoeff = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 11, 0.0#)
                                    If costOnly = 0 AndAlso x > 11 Then
                                        ' For cost rows after the first one, the fixed rate is
                                        ' turned into a rate per basic unit in the reference
                                        ' currency. For example, 120 × factor 1.1 ÷ 8 units per
                                        ' basic unit gives 16.5.
                                        ' A zero time per basic unit gives 0.
                                        fixedRateOrCoeff = If(timeBU = 0, 0.0#, fixedRateOrCoeff * currFactor / timeBU)
                                    End If
                                End If
                                ' The first row's time per basic unit is forced to 1 before it is
                                ' stored. The conversion above already skips that row.
                                If x = 11 Then timeBU = 1

                                SqlC.Parameters("@CurrencyWF").Value = CurrencyWF
                                SqlC.Parameters("@TimeUnit").Value = timeunit
                                SqlC.Parameters("@SellingCoefficientWF").Value = SellCoef
                                SqlC.Parameters("@TimeRate").Value = tRate
                                SqlC.Parameters("@TimePerBasicUnit").Value = timeBU
                                SqlC.Parameters("@WorkforceRate").Value = wfRate
                                SqlC.Parameters("@TimeKindID").Value = TimeKindID
                                SqlC.Parameters("@FullNameWF").Value = WfName
                                SqlC.Parameters("@CurrencyRateWF").Value = currFactor
                                SqlC.Parameters("@CostOnly").Value = costOnly
                                SqlC.Parameters("@FixedRateOrFactor").Value = fixedRateOrCoeff

                                Try
                                    SqlC.ExecuteNonQuery()

                                    ' The dictionary is updated only after a successful insert. A
                                    ' repeated kind under the same set of fields would overwrite
                                    ' the earlier value, but the unique index makes that insert
                                    ' fail first.
                                    If Not Me.FixedTimeFrameRates.ContainsKey(setofFields) Then Me.FixedTimeFrameRates.Add(setofFields, New Dictionary(Of String, Double))
                                    If Not Me.FixedTimeFrameRates(setofFields).ContainsKey(TimeKindID) Then Me.FixedTimeFrameRates(setofFields).Add(TimeKindID, 0.0)
                                    Me.FixedTimeFrameRates(setofFields)(TimeKindID) = fixedRateOrCoeff
                                Catch ex As Exception
                                    OverheadHasErrors = True
                                End Try
                            Next

                            ' As for materials, the price flag is True only when IK1 holds 2.
                            SetWorkforceIsPartOfPrices(setofFields, IIf(Wsh.Range("IK1").Value = 2, True, False))
                            ReadReturnFields(Wsh, Progress)
                            ' Time-frame rates are read only on TIMEFRAMEW sheets, after their
                            ' workforce rows. The loop reuses nbItems from the same sheet.
                            If Wsh.Cells("IV2").Text = "TIMEFRAMEW" Then
                                SqlC.Dispose()
                                SqlC = New SQLiteCommand("INSERT INTO TimeFrameRates" & _
                                                         progressSql & _
                                                         " (SetOfFields, TimeKindID, TimeRate, CurrencyFactor, Position) Values(@SetOfFields, @TimeKindID, @TimeRate, @CurrencyFactor, @Position)", EstimateConnection)
                                Common.AddParameter2Cmd(SqlC, "@TimeRate", DbType.Double, 0, 0)
                                Common.AddParameter2Cmd(SqlC, "@CurrencyFactor", DbType.Double, 0, 0)
                                Common.AddParameter2Cmd(SqlC, "@TimeKindID", DbType.String, 0, "")
                                Common.AddParameter2Cmd(SqlC, "@SetOfFields", DbType.String, 0, setofFields)
                                Common.AddParameter2Cmd(SqlC, "@Position", DbType.Double, 0, 0)
                                ' The column count is (last non-removable column − 11) / 3,
                                ' rounded by CInt. A last column of 41 gives 10 positions, 0 to 9,
                                ' read from columns 12 to 21.
                                Dim maxcol As Integer = CInt((GetLastNonRemovableColumn(Wsh) - 11) / 3)
                                For x As Integer = 11 To 11 + nbItems - 1
                                    If RowIsAHeaderRow(Wsh, x) Then Continue For
                                    Dim TimeKindID As String = GetTextFromCell2(Wsh, x, 0, "").ToUpper.Trim
                                    If TimeKindID = "" And x > 11 Then Continue For
                                    Dim CurrencyWF As String = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 4, "")
                                    Dim CostOrPrice As String = GetTextFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 5, "")
                                    Dim timeBU As Double = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, 3, 0)
                                    If x = 11 Then timeBU = 1
                                    ' Rows whose currency is not in currencies2 store no
                                    ' time-frame rates at all.
                                    If currencies2.ContainsKey(CurrencyWF) Then
                                        For z As Integer = 12 To 12 + maxcol - 1
                                            Dim Pos As Integer = z - 12
                                            Dim CurrF As Double = 0.0#
                                            ' When the cost-or-price text is neither blank nor the
                                            ' D11 label (this includes "x"), the cell value is
                                            ' stored as it is. Otherwise it becomes value ×
                                            ' currency rate ÷ time per basic unit, so 80 × 1.25 ÷
                                            ' 8 gives 12.5, and a position is skipped when the
                                            ' time per basic unit is 0.
                                            If CostOrPrice <> CType(Wsh, SpreadsheetGear.IWorksheet).Workbook.Worksheets("QDV_Names").Cells("D11").Text And CostOrPrice <> "" Then
                                                CurrF = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, z, 0)
                                            Else
                                                If timeBU = 0 Then Continue For
                                                CurrF = GetNumberFromCell(CType(Wsh, SpreadsheetGear.Advanced.Cells.IValues), x, z, 0) * currencies2(CurrencyWF) / timeBU
                                            End If
                                            ' The currency rate itself is stored as the factor,
                                            ' whichever branch computed the rate.
                                            Dim CurrFact As Double = currencies2(CurrencyWF)
                                            SqlC.Parameters("@TimeRate").Value = CurrF
                                            SqlC.Parameters("@CurrencyFactor").Value = CurrFact
                                            SqlC.Parameters("@TimeKindID").Value = TimeKindID
                                            SqlC.Parameters("@Position").Value = Pos
                                            Try
                                                SqlC.ExecuteNonQuery()
                                                ' As with the fixed rates, the nested entry is
                                                ' written only after the insert succeeds.
                                                If Not Me.TimeframeRates.ContainsKey(setofFields) Then Me.TimeframeRates.Add(setofFields, New Dictionary(Of String, Dictionary(Of Integer, Double)))
                                                If Not Me.TimeframeRates(setofFields).ContainsKey(TimeKindID) Then Me.TimeframeRates(setofFields).Add(TimeKindID, New Dictionary(Of Integer, Double))
                                                If Not Me.TimeframeRates(setofFields)(TimeKindID).ContainsKey(Pos) Then Me.TimeframeRates(setofFields)(TimeKindID).Add(Pos, 0.0)
                                                Me.TimeframeRates(setofFields)(TimeKindID)(Pos) = CurrF
                                            Catch ex As Exception
                                                OverheadHasErrors = True
                                            End Try
                                        Next
                                    End If
                                Next
                            End If
                    End Select
                End With
            Next
            ' Only the local progress workbook is closed. The shared workbook stays open in
            ' OverheadWorkbook.
            If Progress <> 0 Then
                Lwb.Close()
            End If
            SqlC.Dispose()
        Finally
            ' Runs even when a read throws. The command is disposed, and a transaction opened by
            ' this call is committed before the saved flags are put back.
            If SqlC IsNot Nothing Then SqlC.Dispose()
            If mustcommit Then
                Me.CommitTransaction(False, True)
                Me.mustrecord = savmustrecord
                Me.MustRepaintReport = savrepaint
                Me.MustRecalcReport = savrecalc
            End If
        End Try
        ' The change event is raised only for forced reloads, after the commit.
        If forced Then
            Me.RaiseDbaseChangedEvent(WhatIsChanged.OverheadWorkbook, "", 0)
        End If
        ' Any rejected row marks the detail rows for recalculation and sets the BoQ wrong flags,
        ' so the method returns False.
        If OverheadHasErrors Then
            MustRecalcDetailRows = True
            MustRecalcDetailRowsSelling = True
            SetBoQIsWrongFlags(True, "")
        End If
        Return Not OverheadHasErrors
    End Function


#End Region

End Class
End Namespace

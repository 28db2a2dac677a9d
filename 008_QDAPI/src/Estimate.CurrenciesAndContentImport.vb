' Refreshes the exchange rates on the overhead workbook's currencies sheet, propagates
' group-header values down to their member rows, replaces the current progress statement's content
' with that of another estimate file, and supports BoQ coefficients and sheet-type checks.
' Everything works on the SQLite connection EstimateConnection and is scoped by ProgressStatement.
' Routines that change data set flags such as MustRecalcDetailRows, mustrecord or MustReFreshGantt
' rather than recalculating themselves, so the effects appear once those flags are handled
' elsewhere. The import routine depends on a strict order: attach the source, open a transaction,
' delete child rows before their parents, copy, commit, then detach and clean up.
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.IO
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Drawing
Imports System.Windows.Forms
Imports SpreadsheetGear
Imports UserApi
Imports ComDomain
Imports System.Net.Mail
Imports LorsaTro.Data
Imports System.Transactions
Imports LorsaTro.Common
Imports DocumentFormat.OpenXml
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports QDV.CommonApi
Imports QDV.UserApi
Imports DAL
Imports KS

Namespace QDAPI
Partial Public Class Estimate
  Implements IDisposable

#Region "Models Management"

  ''' <summary>
  ''' Finds the worksheet whose IV2 cell reads CURRENCIES and reads currency codes from column A
  ''' starting at row index 11. Each code must be three letters, or four letters with a K or M
  ''' prefix (thousands or millions). It fetches rates for the distinct base codes against the
  ''' master currency in F3 and writes the scaled rates into column C. Every validation failure
  ''' shows a message box (style 48 is the exclamation icon) and returns without writing anything.
  ''' </summary>
  Public Sub AdaptCurrenciesInOverhead()
    Dim OverheadBook As SpreadsheetGear.IWorkbook = GetOverheadWorkbook()
    Dim CurrenciesSheet As SpreadsheetGear.IWorksheet = Nothing
    Dim NbRows As Integer
    Dim CurrencyList As New List(Of String)
    Dim MinimvmListOfCurrencies As New List(Of String)

    For Each _Sheet As SpreadsheetGear.IWorksheet In OverheadBook.Worksheets
      If _Sheet.Cells("IV2").Text = "CURRENCIES" Then
        CurrenciesSheet = _Sheet
        ' The master code is read raw here, prefix included, because it is checked against the raw
        ' codes gathered in CurrencyList.
        Dim MasterCurrency As String = CurrenciesSheet.Cells("F3").Text.Trim.ToUpper
        NbRows = GetNbOfRows(CurrenciesSheet)
        ' Only rows from 11 up to 11 + NbRows - 1 are scanned. Blank cells in column A are
        ' skipped.
        For RowInSheet As Integer = 11 To 11 + NbRows - 1
          If CurrenciesSheet.Cells(RowInSheet, 0).Text <> "" Then
            ' CurrencyList keeps the raw upper-cased codes, such as "KUSD", so a duplicated row is
            ' processed only once.
            If Not CurrencyList.Contains(CurrenciesSheet.Cells(RowInSheet, 0).Text.ToUpper.Trim) Then
              Dim SliceText As String = CurrenciesSheet.Cells(RowInSheet, 0).Text.Trim.ToUpper
              ' A three-letter code is accepted as it is. A four-letter code loses its K or M
              ' prefix. Any other length, or a four-letter code with another first letter, aborts
              ' the whole update.
              If SliceText.Length = 3 Then
              ElseIf SliceText.Length = 4 Then
                If SliceText.StartsWith("K") Then
                  SliceText = SliceText.Substring(1).Trim
                ElseIf SliceText.StartsWith("M") Then
                  SliceText = SliceText.Substring(1).Trim
                Else
                  Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.CurrenciesMustBe3Letters, SliceText), 48, My.Resources.Resources.ErrorSimple, Nothing)
                  Return
                End If
              Else
                Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.CurrenciesMustBe3Letters, SliceText), 48, My.Resources.Resources.ErrorSimple, Nothing)
                Return
              End If
              ' MinimvmListOfCurrencies holds base codes with no duplicates, so "USD" and "KUSD"
              ' produce one lookup entry, "USD".
              If Not MinimvmListOfCurrencies.Contains(SliceText) Then
                MinimvmListOfCurrencies.Add(SliceText)
              End If
              CurrencyList.Add(CurrenciesSheet.Cells(RowInSheet, 0).Text.ToUpper.Trim)
            End If
          End If
        Next
        ' The master code, prefix included, must appear among the listed codes, or nothing is
        ' updated.
        If Not CurrencyList.Contains(MasterCurrency) Then
          Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.MasterCurrencyNotInList, MasterCurrency, ControlChars.NewLine), 48, My.Resources.Resources.ErrorSimple, Nothing)
          Return
        End If
        ' Only the first sheet marked CURRENCIES is processed.
        Exit For
      End If
    Next
    ' If there is no currencies sheet, or fewer than two distinct base currencies, there is
    ' nothing to convert and the routine ends silently.
    If CurrenciesSheet Is Nothing OrElse MinimvmListOfCurrencies.Count <= 1 Then
    Else
      Dim MasterCurrency As String = CurrenciesSheet.Cells("F3").Text.Trim.ToUpper
      Dim Factor As Double = 1
      ' The master's prefix becomes the divisor applied to every written rate. For example, "KEUR"
      ' is looked up as "EUR" with Factor 1000.
      If MasterCurrency.Length = 3 Then
      ElseIf MasterCurrency.Length = 4 Then
        If MasterCurrency.StartsWith("K") Then
          MasterCurrency = MasterCurrency.Substring(1).Trim
          Factor = 1000
        ElseIf MasterCurrency.StartsWith("M") Then
          MasterCurrency = MasterCurrency.Substring(1).Trim
          Factor = 1000000
        Else
          Common.MyMsgBoxForAPI(My.Resources.Resources.MasterCurrencyMustBe3Letters, 48, My.Resources.Resources.ErrorSimple, Nothing)
          Return
        End If
      Else
        Common.MyMsgBoxForAPI(My.Resources.Resources.MasterCurrencyMustBe3Letters, 48, My.Resources.Resources.ErrorSimple, Nothing)
        Return
      End If
      'First look if every currency is an ISO-currency
      Dim CurrencyRates As Dictionary(Of String, Double) = clCurrencyRates.GetYahooCurrencyRates(MasterCurrency, MinimvmListOfCurrencies)
      ' When the lookup returns fewer entries than requested, the codes it did not return are
      ' joined as "A, B" and reported, and the update stops. A Nothing result skips to the final
      ' error branch instead.
      If CurrencyRates IsNot Nothing AndAlso CurrencyRates.Count < MinimvmListOfCurrencies.Count Then
        Dim NotISOList As String = ""
        For Each Cur As String In MinimvmListOfCurrencies
          If Not CurrencyRates.ContainsKey(Cur) Then
            If NotISOList = "" Then
              NotISOList &= Cur
            Else
              NotISOList &= ", " & Cur
            End If
          End If
        Next
        Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.CurrenciesNotISO, NotISOList), 48, My.Resources.Resources.ErrorSimple, Nothing)
        Return
      End If
      If IsNothing(CurrencyRates) = False Then
        Dim FullCurrencyRates As New Dictionary(Of String, Double)
        ' Builds rates keyed by the raw code. A K or M prefix multiplies the base rate by 1000 or
        ' 1,000,000, so "MUSD" with a USD rate of 0.9 maps to 900,000.
        For Each Cur As String In CurrencyList
          Dim SliceText As String = Cur
          Dim Rate As Double
          Dim FactorCurrency As Double = 1
          Dim FactorRate As Double = 1
          If Cur.Trim.Length = 4 Then
            If Cur.Trim.ToUpper.StartsWith("K") Then
              SliceText = Cur.Trim.ToUpper.Substring(1)
              FactorCurrency = 1000
            ElseIf Cur.Trim.ToUpper.StartsWith("M") Then
              SliceText = Cur.Trim.ToUpper.Substring(1)
              FactorCurrency = 1000000
            End If
          End If
          Rate = CurrencyRates(SliceText) * FactorCurrency
          FullCurrencyRates.Add(Cur.ToUpper.Trim, Rate)
        Next
        ' The value -99999999.99 is treated as the marker for an unknown rate. If the master
        ' currency carries it, the update is refused.
        If CurrencyRates.ContainsKey(MasterCurrency) Then
          If CurrencyRates(MasterCurrency) = -99999999.99 Then
            Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.MasterCurrencyNotKnown, MasterCurrency), 48, My.Resources.Resources.ErrorSimple, Nothing)
            Return
          End If
        End If
        Dim RatesWithMissingCurrencies As String = ""
        ' The sheet's protection state is recorded so that the Finally block restores protection
        ' only when the sheet was protected at the start.
        Dim WasProtected As Boolean = CurrenciesSheet.ProtectContents
        CurrenciesSheet.Unprotect("")
        Try
          ' Rows are walked again so that each cell in column C gets its rate divided by the
          ' master factor. With master "KEUR" and "MUSD" mapped to 900,000, the cell receives 900.
          For RowInSheet As Integer = 11 To 11 + NbRows - 1
            Dim SliceText As String = CurrenciesSheet.Cells(RowInSheet, 0).Text.Trim.ToUpper
            ' Codes with no usable rate keep their old cell value and are collected for the
            ' warning shown afterwards.
            If FullCurrencyRates.ContainsKey(SliceText) AndAlso FullCurrencyRates(SliceText) <> -99999999.99 Then
              CurrenciesSheet.Cells(RowInSheet, 2).Value = FullCurrencyRates(SliceText) / Factor
            Else
              If RatesWithMissingCurrencies = "" Then
                RatesWithMissingCurrencies = RatesWithMissingCurrencies & SliceText
              Else
                RatesWithMissingCurrencies = RatesWithMissingCurrencies & ", " & SliceText
              End If
            End If
          Next
        Finally
          If WasProtected Then CurrenciesSheet.Protect("")
        End Try
        ' Detail rows and selling rows depend on these rates, so both are flagged for
        ' recalculation.
        MustRecalcDetailRows = True
        MustRecalcDetailRowsSelling = True
        If RatesWithMissingCurrencies <> "" Then
          Common.MyMsgBoxForAPI(My.Resources.Resources.CurrencyRatesUpdatedButSomeMissing & ControlChars.NewLine & ControlChars.NewLine _
                                & RatesWithMissingCurrencies & "!" & ControlChars.NewLine & ControlChars.NewLine & My.Resources.Resources.OldRatesKept,
                                48, My.Resources.Resources.CurrenciesUpdatedSomeMissing, Nothing)
        Else
          ' Style 64 shows the information icon for the full-success message.
          Common.MyMsgBoxForAPI(My.Resources.Resources.CurrencyRatesUpdated, 64, My.Resources.Resources.CurrenciesUpdated, Nothing)
        End If
      Else
        ' A Nothing result from the rate lookup means no rates could be fetched, and the sheet is
        ' left untouched.
        Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotGetDataFromYahoo, ControlChars.NewLine), 48, My.Resources.Resources.ErrorSimple, Nothing)
        Return
      End If
    End If
  End Sub
#End Region
#Region "Minutes"

  ''' <summary>
  ''' For every group header in the current progress statement, copies the values of protected
  ''' columns (those whose FieldBehavior contains "C") from the header line onto each member line
  ''' that differs. Returns True when at least one line was rewritten.
  ''' </summary>
  Public Function HandleCopyAcrossGroup() As Boolean
    Dim InformationWasChanged As Boolean = False
    Dim AllColumnsToProtect As New List(Of String)
    Dim AllColumnsToProtectFromWriteDown As New List(Of String)
    For Each ColumnDefiner As ColumnDefiner In VarColsMinutes.Values
      If ColumnDefiner.FieldBehavior.Contains("C") Then
        AllColumnsToProtect.Add(ColumnDefiner.ColumnId)
        ' Columns that are also IsHostingOrientedAll form the narrower list used for headers that
        ' carry an article reference when DatabaseOfEstimate is on.
        If ColumnDefiner.IsHostingOrientedAll Then
          AllColumnsToProtectFromWriteDown.Add(ColumnDefiner.ColumnId)
        End If
      End If
    Next
    ' With no protected columns there is nothing to propagate, so the database is not queried and
    ' False is returned.
    If AllColumnsToProtect.Count > 0 Then
      Dim cmd As New SQLiteCommand("Select TaskIndex, LineNumber, ReferenceToInternalArticle From Minutes Where " &
                                   "ProgressStatementItBelongs = " & ProgressStatement &
                                   " AND IsGroupHeader = 1 Order by TaskIndex", EstimateConnection)
      Dim Adapter As New SQLiteDataAdapter(cmd)
      Dim dt As New DataTable
      Adapter.Fill(dt)
      Dim GroupHeaderstoProtectMainColumns As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of String, Object))) = Nothing
      Dim GroupHeaderstoProtectMainColumnsFromWriteDown As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of String, Object))) = Nothing
      Dim CurrentTaskIndex As String = ""
      Dim CurrentTaskIndex2 As String = ""
      Dim rowinf As Dictionary(Of Integer, Dictionary(Of String, Object)) = Nothing
      Dim ColList As List(Of String) = Nothing
      ' Rows arrive ordered by TaskIndex, which lets GetRowInfo results be cached per task and
      ' reloaded only when the task changes.
      For Each r As DataRow In dt.Rows
        Dim TaskIndex As String = r(0).ToString
        ' Rows whose TaskIndex equals this sentinel string are ignored.
        If TaskIndex <> "YYYYYYYYYYYYYYYYYYYYYYYY" Then
          Dim FirstLine As Integer = r(1)
          Dim ArticleRef As String = r(2).ToString
          Dim SecondLine As Integer = 0
          cmd.CommandText = "Select LineNumber From Minutes Where " &
                        "ProgressStatementItBelongs = " & ProgressStatement &
                        " AND TaskIndex = @TaskIndex AND LineNumber > " & FirstLine &
                        " AND IsGroupHeader <> 2 Order by LineNumber"
          cmd.Parameters.Clear()
          cmd.Parameters.AddWithValue("@TaskIndex", TaskIndex)
          Dim oNextSib = cmd.ExecuteScalar
          If Not oNextSib Is Nothing AndAlso IsDBNull(oNextSib) = False Then
            SecondLine = CInt(oNextSib) - 1
          Else
            ' If no such line follows, the group runs to the task's last line. The @TaskIndex
            ' parameter set above is reused by this query.
            cmd.CommandText = "Select max(linenumber) from Minutes Where " &
                        "ProgressStatementItBelongs = " & ProgressStatement &
                        " AND TaskIndex = @TaskIndex"
            SecondLine = cmd.ExecuteScalar
          End If
          ' When SecondLine is not past the header, the header has no members and nothing is
          ' copied.
          If SecondLine > FirstLine Then
            If DatabaseOfEstimate AndAlso ArticleRef <> "" Then
              ' A referenced header with no write-down columns has nothing to propagate and is
              ' skipped.
              If AllColumnsToProtectFromWriteDown.Count = 0 Then
                Continue For
              End If
              ' Two caches are kept because the two column lists differ. Reusing one cache across
              ' both branches would compare columns that were never loaded.
              If CurrentTaskIndex2 <> TaskIndex Then
                GroupHeaderstoProtectMainColumnsFromWriteDown = GetRowInfo(TaskIndex, AllColumnsToProtectFromWriteDown, True, KindAndNames.MnemonicOnly)
                CurrentTaskIndex2 = TaskIndex
              End If
              rowinf = GroupHeaderstoProtectMainColumnsFromWriteDown(TaskIndex)
              ColList = AllColumnsToProtectFromWriteDown
            Else
              If CurrentTaskIndex <> TaskIndex Then
                GroupHeaderstoProtectMainColumns = GetRowInfo(TaskIndex, AllColumnsToProtect, True, KindAndNames.MnemonicOnly)
                CurrentTaskIndex = TaskIndex
              End If
              rowinf = GroupHeaderstoProtectMainColumns(TaskIndex)
              ColList = AllColumnsToProtect
            End If
            ' Comparison stops at the first differing column. WriteRowInfo then writes the
            ' header's whole row info onto that line.
            For iLine As Integer = FirstLine + 1 To SecondLine
              Dim Different As Boolean = False
              For Each ColumnId As String In ColList
                If rowinf(FirstLine)(ColumnId) <> rowinf(iLine)(ColumnId) Then
                  Different = True
                  Exit For
                End If
              Next
              If Different Then
                WriteRowInfo(rowinf(FirstLine), TaskIndex, iLine, False, True, True, False, False, False, False, False)
                InformationWasChanged = True
              End If
            Next
          End If
        End If
      Next
      Adapter.Dispose()
      cmd.Dispose()

    End If
    Return InformationWasChanged
  End Function
#End Region
#Region "General"
  ''' <summary>
  ''' Replaces the target's BoQ, minutes and, when both estimates have it, Gantt content for the
  ''' current progress statement with the matching rows of the source file, inside one transaction.
  ''' A missing file does nothing. Any exception rolls back the transaction and is not rethrown.
  ''' CleanUp and the Gantt consistency pass run after either outcome.
  ''' </summary>
  Public Sub ImportContentFromEstimate(ByVal SourceEstimateFile As String)
    If File.Exists(SourceEstimateFile) Then
      Dim Tgt As Estimate = Me
      Dim Src As Estimate = Nothing
      Dim cmd As New SQLiteCommand("", EstimateConnection)
      Try
        ' ImportContentBusy stays set for the whole operation. The Finally block clears it even on
        ' failure.
        ImportContentBusy = True
        Src = MyAPI.OpenEstimate(SourceEstimateFile, 1, False, 0, "", "", False)
        Src.UserProfile = UserProfile
        ' Attaching the source's cached database as schema "SourceEstimate" lets the copy queries
        ' read it in the same SQL statements as the target.
        AttachEstimate(Src.FullPathInCache, "SourceEstimate", True)
        Tgt.BeginTransaction("Estimate9", False)
        ' The target's optional features are aligned with the source before copying, so the copied
        ' rows find matching structures.
        If Src.DatabaseOfEstimate <> Tgt.DatabaseOfEstimate Then
          If Src.DatabaseOfEstimate Then
            Tgt.CreateDataBaseOfEstimate()
          Else
            Tgt.RemoveDataBaseOfEstimate()
          End If
        End If
        If Src.Hat <> Tgt.Hat Then
          If Src.Hat Then
            Tgt.CreateHat()
          Else
            Tgt.RemoveHat()
          End If
        End If

        ' Child tables are deleted first, because they are selected through the RowIDs of Minutes.
        ' Deleting Minutes earlier would leave their rows orphaned.
        SQLiteExecNonQuery("Delete From DataMinutesMT Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From DataMinutesWF Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From DataMinutesPL Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From DataMinutesPLDetail Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From DataMinutesExtended Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From DataMinutesGantt Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From VarsUsage Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From Minutes Where ProgressStatementItBelongs = " & Tgt.ProgressStatement, cmd)

        ' The same child-before-parent order applies to BoQ. The WBS variable buffer is reset once
        ' LocalVars rows are gone so that stale values are not reused.
        SQLiteExecNonQuery("Delete From DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        SQLiteExecNonQuery("Delete From LocalVars Where IDInWBS IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & Tgt.ProgressStatement & ")", cmd)
        resetBufferForWBSVariables()
        SQLiteExecNonQuery("Delete From BoQ Where ProgressStatementItBelongs = " & Tgt.ProgressStatement, cmd)

        ' Source rows are selected with the target's progress statement number. BoQ is copied
        ' before minutes.
        Tgt.InsertIntoTempBoQTables("SourceEstimate", "Where ProgressStatementItBelongs = " & Tgt.ProgressStatement, cmd)
        Tgt.InsertFromTempBoQTables("", "", cmd, True, True)

        Tgt.mustrecord = True
        Tgt.MustReindex = True
        If Tgt.GanttFeature Then
          Tgt.MustReFreshGantt = True
        End If
        Tgt.InsertIntoTempMinutesTables("SourceEstimate", "Where ProgressStatementItBelongs = " & Tgt.ProgressStatement, cmd, True)
        Tgt.InsertFromTempMinutesTables("", "", cmd, True, True, True)
        If Tgt.GanttFeature Then
          Tgt.MustReFreshGantt = True
        End If
        Tgt.SynchronizeUniqueFields(Nothing)
        Tgt.MustRecalcDetailRows = True
        Tgt.MustRecalcDetailRowsSelling = True
        ' Gantt data is copied only when both estimates have the Gantt feature. In that case the
        ' Environ row '#GANTT#' is read from the source's progress statement and stored under the
        ' target's.
        If Tgt.GanttFeature = Src.GanttFeature Then
          If Tgt.GanttFeature Then
            Dim ColumnsInGantt As String = Tgt.GetAllColumnsFromTable("Gantt", True)
            SQLiteExecNonQuery("Insert Or Replace Into Environ (ProgressStatementItBelongs, ID, BinaryData) " _
                            & "Select " & Tgt.ProgressStatement & ",ID, BinaryData From SourceEstimate.Environ Where ID = '#GANTT#' AND ProgressStatementItBelongs = " & Src.ProgressStatement, cmd)
            SQLiteExecNonQuery("Delete From GANTT Where ProgressStatementItBelongs = " & Tgt.ProgressStatement, cmd)

            SQLiteExecNonQuery("INSERT INTO Gantt (" & ColumnsInGantt & ") " _
                            & "Select " & ColumnsInGantt & " " _
                            & "From SourceEstimate.Gantt " _
                            & "Where ProgressStatementItBelongs = " & Tgt.ProgressStatement, cmd)

            Tgt.mustrecord = True
            Tgt.MustReloadOverheadCosts = True
            ' The in-memory Gantt object is disposed and rebuilt through Initialize so that it
            ' reflects the copied rows.
            If Not Tgt.Gantt1 Is Nothing Then
              Tgt.Gantt1.Dispose()
            End If
            Tgt.Gantt1 = Nothing
            Tgt.Initialize(False)
            Tgt.MustReFreshGantt = True
          End If
        End If

        Tgt.CommitTransaction(False, False)
      Catch ex As Exception
        Tgt.RollbackTransaction(False)
      Finally
        ImportContentBusy = False
        ' The source is detached before it is closed, and only when it was actually opened.
        If Not Src Is Nothing Then
          AttachEstimate(Src.FullPathInCache, "SourceEstimate", False)
          Src.CloseEstimate()
          Src = Nothing
        End If
        cmd?.Dispose()
      End Try
      Tgt.CleanUp(True)
      Tgt.AdaptGanttConsistencyWithDelete(False, "", 0, 0)
    End If
  End Sub

  Public Function UsedInBoQReferences(ByVal taskindex As String, ByVal firstLine As Integer, ByVal NrLines As Integer) As Boolean
    If VarColsMinutes.ContainsKey("HAS_REFERENCE_IN_BOQ") Then
      Dim cmd2 As New SQLiteCommand("Select count(*) from Minutes m Inner Join DataMinutesExtended d On m.RowID = d.IdInMinutes " &
                                   "Where m.ProgressStatementItBelongs = " & ProgressStatement &
                                   " AND m.TaskIndex = @TaskIndex" &
                                   " AND m.LineNumber >= " & firstLine &
                                   " AND m.LineNumber < " & firstLine + NrLines &
                                   " AND d.Columnid = 'HAS_REFERENCE_IN_BOQ' AND d.NumericValues = 1", EstimateConnection)
      cmd2.Parameters.AddWithValue("@TaskIndex", If(taskindex, ""))
      Dim NrProjects = cmd2.ExecuteScalar
      cmd2.Dispose()
      If Not NrProjects Is Nothing AndAlso IsDBNull(NrProjects) = False AndAlso CInt(NrProjects) > 0 Then
        Return True
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Checks BoQ rows instead of minutes. It requires WBSFeature, and it matches every BoQHexIndex
  ''' that begins with the significant part of taskindex through a LIKE prefix pattern.
  ''' </summary>
  Public Function UsedInBoQReferences(ByVal taskindex As String) As Boolean
    If WBSFeature AndAlso VarColsMinutes.ContainsKey("HAS_REFERENCE_IN_BOQ") Then
      Dim SignifPart As String = CommonFunctions.GetSignificantPart(taskindex)
      Dim cmd2 As New SQLiteCommand("Select count(*) from BoQ b Inner Join DataBoQFreeCols d On b.RowID = d.IdInBoQ " &
                                   "Where b.ProgressStatementItBelongs = " & ProgressStatement &
                                   " AND b.BoQHexIndex Like @SignifPart" &
                                   " AND d.Columnid = 'HAS_REFERENCE_IN_BOQ' AND d.NumericValues = 1", EstimateConnection)
      cmd2.Parameters.AddWithValue("@SignifPart", SignifPart & "%")
      Dim NrProjects = cmd2.ExecuteScalar
      cmd2.Dispose()
      If Not NrProjects Is Nothing AndAlso IsDBNull(NrProjects) = False AndAlso CInt(NrProjects) > 0 Then
        Return True
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Sets one of the five market coefficients, chosen by CC.MarketCoeff1 to MarketCoeff5 and mapped
  ''' to BOQCoCValue00 to 04, to the same factor on every BoQ row of the current progress statement.
  ''' Any other CC value changes nothing and does not set mustrecord.
  ''' </summary>
  Public Sub AdaptFactorsForWholeEstimate(ByVal ColumninCondensed As CC, ByVal factor As Double)
    Dim ColumnName As String = ""
    Select Case ColumninCondensed
      Case CC.MarketCoeff1
        ColumnName = "BOQCoCValue00"
      Case CC.MarketCoeff2
        ColumnName = "BOQCoCValue01"
      Case CC.MarketCoeff3
        ColumnName = "BOQCoCValue02"
      Case CC.MarketCoeff4
        ColumnName = "BOQCoCValue03"
      Case CC.MarketCoeff5
        ColumnName = "BOQCoCValue04"
      Case Else
        Return
    End Select
    Dim cmd2 As New SQLiteCommand("Update BoQ Set " & ColumnName & " = @Factor" &
                                 " Where ProgressStatementItBelongs = " & ProgressStatement, EstimateConnection)
    Common.AddParameter2Cmd(cmd2, "@Factor", DbType.Double, 4, factor)
    cmd2.ExecuteNonQuery()
    cmd2.Dispose()
    mustrecord = True
  End Sub

  ''' <summary>
  ''' Reads the five coefficients from the single BoQ row with the fixed index
  ''' '001000000000000000000000' and copies each onto every row of the progress statement that holds
  ''' a different value. If that row is absent or duplicated, nothing changes.
  ''' </summary>
  Private Sub AdaptFactorsForWholeEstimate()
    Dim cmd2 As New SQLiteCommand("Select BOQCoCValue00, BOQCoCValue01, BOQCoCValue02, BOQCoCValue03, BOQCoCValue04 From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQHexIndex = '001000000000000000000000'", EstimateConnection)
    Dim Adapter2 As New SQLiteDataAdapter(cmd2)
    Dim dt2 As New DataTable
    Adapter2.Fill(dt2)
    If dt2.Rows.Count = 1 Then
      Dim ct As Integer = 0
      Dim r As DataRow = dt2.Rows(0)
      ' The parameter is created once with a value of 0 and overwritten before each UPDATE. The
      ' "<> @Factor" condition limits writes to rows that actually change, and ct sums those
      ' counts.
      Common.AddParameter2Cmd(cmd2, "@Factor", DbType.Double, 4, 0)
      cmd2.CommandText = "Update BoQ Set BOQCoCValue00 = @Factor" &
      " Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQCoCValue00 <> @Factor"
      cmd2.Parameters("@Factor").Value = CDbl(r(0))
      ct = ct + cmd2.ExecuteNonQuery()
      cmd2.CommandText = "Update BoQ Set BOQCoCValue01 = @Factor" &
      " Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQCoCValue01 <> @Factor"
      cmd2.Parameters("@Factor").Value = CDbl(r(1))
      ct = ct + cmd2.ExecuteNonQuery()
      cmd2.CommandText = "Update BoQ Set BOQCoCValue02 = @Factor" &
      " Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQCoCValue02 <> @Factor"
      cmd2.Parameters("@Factor").Value = CDbl(r(2))
      ct = ct + cmd2.ExecuteNonQuery()
      cmd2.CommandText = "Update BoQ Set BOQCoCValue03 = @Factor" &
      " Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQCoCValue03 <> @Factor"
      cmd2.Parameters("@Factor").Value = CDbl(r(3))
      ct = ct + cmd2.ExecuteNonQuery()
      cmd2.CommandText = "Update BoQ Set BOQCoCValue04 = @Factor" &
      " Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQCoCValue04 <> @Factor"
      cmd2.Parameters("@Factor").Value = CDbl(r(4))
      ct = ct + cmd2.ExecuteNonQuery()

    End If
    Adapter2.Dispose()
    cmd2.Dispose()
  End Sub


  ''' <summary>
  ''' Decides from the merged IV2 marker whether a sheet type allows extra columns. TIMEFRAMEM,
  ''' TIMEFRAMEW, CASHDATA and any unlisted marker give False. LIST BOX gives True only when IV5 is
  ''' blank.
  ''' </summary>
  Public Shared Function CanAddColumns(Sheet As SpreadsheetGear.IWorksheet) As Boolean
    Dim ans As Boolean = False
    If Sheet.Range("IV2").MergeArea.Text = "MATERIAL" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "WORKFORCE" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "TIMEFRAMEM" Then
      ans = False
    ElseIf Sheet.Range("IV2").MergeArea.Text = "TIMEFRAMEW" Then
      ans = False

    ElseIf Sheet.Range("IV2").MergeArea.Text = "LIST BOX" AndAlso Sheet.Cells("IV5").Text = "" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "CURRENCIES" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "FAMILIES" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "PLANNER" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "CASHDATA" Then
      ans = False
    ElseIf Sheet.Range("IV2").MergeArea.Text = "MANUFACTURERS" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "SUPPLIERS" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "USER DEFINED FIELDS" Then
      ans = True
    ElseIf Sheet.Range("IV2").MergeArea.Text = "WBS" Then
      ans = True
    End If
    Return ans
  End Function


#End Region

End Class

End Namespace

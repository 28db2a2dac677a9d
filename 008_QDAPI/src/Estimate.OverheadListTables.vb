' Builds one temporary SQLite table per list sheet of the overhead workbook, then manages the WBS
' workbook, the shared list-box sheets and the overhead page headers. CreateListTables reads the
' sheet markers in column IV and the field names in row index 7, then writes a CREATE TEMP TABLE
' statement to EstimateConnection for each list sheet. It also refills the shared state
' HasCostFactors, SellingReturnFields, SlaveLists and the returned column-to-list map, so that
' state always reflects the most recent call. The other routines fill sheets from the SharingList
' table or from the cached WBS file, and set OverheadMustBeSaved after they change the overhead
' workbook.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports LorsaTro.Common
Imports LorsaTro.Dispatcher
Imports System.Data.SQLite
Imports System.Transactions
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Shapes
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable
    ''' <summary>
    ''' Returns a map from each cost-factor or selling-price field name to the list it belongs to.
    ''' When sheet is given, only that sheet's table is dropped and recreated, but every
    ''' non-template sheet is still scanned, so the map and the shared collections always cover the
    ''' whole workbook. SortedList.Add throws on a duplicate key, so the same field name declared on
    ''' two sheets raises an ArgumentException.
    ''' </summary>
    Private Function CreateListTables(OverheadWorkbook As IWorkbook, Optional sheet As IWorksheet = Nothing, Optional Progress As Integer = 0) As SortedList(Of String, String)
        Dim listsuffix As String = ""
        ' An Integer used as a condition is True when nonzero. For example, Progress 3 gives the
        ' suffix "$P3" and the table LIST_X$P3, while Progress 0 gives LIST_X with no suffix.
        If Progress Then listsuffix = "$P" & Progress.ToString
        Dim SQLcmd As New SQLiteCommand("", EstimateConnection)
        Dim AllColumnsInListBoxes As New SortedList(Of String, String) 'The key is the ColumnName and the string, theListTable
        ' These four members are rebuilt from scratch on each call, because the loop below only
        ' ever adds to them.
        HasCostFactors = False
        SellingReturnFields.Clear()
        SlaveLists.Clear()
        ValidFieldsForSlaveLists.Clear()
        For Each sh As IWorksheet In OverheadWorkbook.Worksheets
            ' Template sheets describe no real list and are never turned into tables.
            If sh.Cells("IV3").Text = "TEMPLATE" Then Continue For
            ' Cell IV2 holds the sheet kind. Sheets with any other value, or with an empty value,
            ' are ignored here.
            Select Case sh.Cells("IV2").Text
                Case "LIST BOX"
                    If sh.Cells("IV5").Text <> "" Then Continue For 'This sheet is a list attache to a column and it is counted along with that column
                    Dim MyWorksheet As IValues = sh 'Caution!!!   (You have to alter the sheet to speed up!)
                    Dim LB_ColumnID As String = sh.Cells("IV4").Text
                    Dim prefix As String = "LIST_" & LB_ColumnID & listsuffix
                    SQLcmd.CommandText = "DROP TABLE IF EXISTS " + prefix
                    ' The DROP runs only for the target sheet, so the tables of the other sheets
                    ' keep their rows when a single sheet is rebuilt.
                    If sheet Is Nothing OrElse sheet Is sh Then SQLcmd.ExecuteNonQuery()
                    ' The statement is left open, and each field found below appends ", name type"
                    ' before the closing parenthesis is added.
                    SQLcmd.CommandText = "CREATE TEMP TABLE " + prefix + " (KindID Nchar(15) DEFAULT '' NOT NULL, FullName Nchar(50) DEFAULT '' NOT NULL "
                    ' Columns are scanned from index 2, and GetColumnKind decides whether each one
                    ' returns a value, is a slave list, or is skipped.
                    For c As Integer = 2 To GetLastColumn(sh)   '#WFException
                        Dim ColKind = GetColumnKind(sh, c)
                        Select Case ColKind
                            Case SortOfColumn.FreeColumnWhichReturnsSellingPrice, SortOfColumn.FreeColumnWhichReturnsCostFactor
                                ' The field name sits in row index 7 of the column. A name that is
                                ' empty or unknown to VarColsMinutes adds no table column.
                                Dim ColName As String = sh.Cells(7, c).Text
                                If ColName <> "" And VarColsMinutes.ContainsKey(ColName) Then
                                    ' Text-list fields are stored as 15-character text. Every
                                    ' other field is stored as a float with default 1.
                                    If VarColsMinutes(ColName).FieldFormat = FieldFormat.TextList Then
                                        SQLcmd.CommandText += ", " & ColName & " Nchar(15) DEFAULT '' NOT NULL"
                                    Else
                                        SQLcmd.CommandText += ", " & ColName & " float DEFAULT 1 NOT NULL"
                                    End If
                                    ' The list box's own ColumnID is recorded as the owner of the
                                    ' field.
                                    AllColumnsInListBoxes.Add(ColName, LB_ColumnID)    'It returns a cost Factors
                                    If ColKind = SortOfColumn.FreeColumnWhichReturnsCostFactor Then
                                        HasCostFactors = True
                                    Else
                                        SellingReturnFields.Add(ColName) 'It returns a selling price
                                    End If
                                End If
                            Case SortOfColumn.SlaveList
                                Dim SlaveList As String = sh.Cells(7, c).Text
                                If SlaveList <> "" And VarColsMinutes.ContainsKey(SlaveList) Then
                                    SQLcmd.CommandText += ", " & SlaveList & " Nchar(15) DEFAULT '' NOT NULL"
                                    ' A slave list is registered only on the base pass (Progress
                                    ' 0), and only the first time it is met, so the first parent
                                    ' sheet found in workbook order wins.
                                    If Progress = 0 AndAlso (Not SlaveLists.ContainsKey(SlaveList)) Then
                                        Dim ParentListInfo As New ParentListInfo
                                        ParentListInfo.ParentColumnID = LB_ColumnID
                                        ParentListInfo.AllowedChildValues = New Dictionary(Of String, String)
                                        SlaveLists.Add(SlaveList, ParentListInfo)
                                        ' For material and time kind columns, three sibling names
                                        ' share the same ParentListInfo object. For example,
                                        ' "M1_KindID" also registers "M1_FullName",
                                        ' "M1_KindAndName" and "M1_NameAndKind".
                                        Select Case VarColsMinutes(SlaveList).HardColumnName
                                            Case "MaterialKindID", "TimeKindID"
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_FullName"), ParentListInfo)
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_KindAndName"), ParentListInfo)
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_NameAndKind"), ParentListInfo)
                                        End Select
                                    End If
                                End If
                        End Select
                    Next
                    ' Tree-structured lists get 16 extra text columns, named "ID_1" to "ID_8" and
                    ' "ID_DESC_1" to "ID_DESC_8".
                    If VarColsMinutes.ContainsKey(LB_ColumnID) AndAlso VarColsMinutes(LB_ColumnID).TreeStructure = 1 Then
                        For n As Integer = 1 To 8
                            SQLcmd.CommandText += ", '" + LB_ColumnID + "_" + CStr(n) + "' Nchar(15) DEFAULT '' NOT NULL"
                            SQLcmd.CommandText += ", '" + LB_ColumnID + "_DESC_" + CStr(n) + "' Nchar(15) DEFAULT '' NOT NULL"
                        Next
                    End If
                    ' For non-target sheets the half-built statement is dropped here and
                    ' overwritten by the next sheet's DROP. Their fields have already been
                    ' recorded in the collections above.
                    If sheet IsNot Nothing AndAlso sheet IsNot sh Then Continue For 'Otherwise SQLcmd.CommandText, would lead too big String and the cmd fails!!!
                    SQLcmd.CommandText += ")"
                    SQLcmd.ExecuteNonQuery()
                    ' The unique index on KindID makes any later insert of a duplicate KindID
                    ' fail.
                    SQLcmd.CommandText = "CREATE UNIQUE INDEX " & prefix & "Index ON " & prefix & " (KindID)"
                    SQLcmd.ExecuteNonQuery()
                ' The WBS list uses the fixed ID "$WBS" and has no FullName column.
                Case "WBS"
                    Dim MyWorksheet As IValues = sh 'Caution!!!   (You have to alter the sheet to speed up!)
                    Dim LB_ColumnID As String = "$WBS"
                    Dim prefix As String = "LIST_" & LB_ColumnID & listsuffix
                    SQLcmd.CommandText = "DROP TABLE IF EXISTS " + prefix
                    If sheet Is Nothing OrElse sheet Is sh Then SQLcmd.ExecuteNonQuery()
                    SQLcmd.CommandText = "CREATE TEMP TABLE " + prefix + " (KindID Nchar(15) DEFAULT '' NOT NULL"
                    Dim LastCol As Integer = GetLastColumn(sh)
                    Dim aColumnHasBeenAdded As Boolean = False
                    For c As Integer = 2 To LastCol   '#WFException
                        Dim ColKind = GetColumnKind(sh, c)
                        Select Case ColKind
                            Case SortOfColumn.FreeColumnWhichReturnsSellingPrice, SortOfColumn.FreeColumnWhichReturnsCostFactor
                                Dim ColName As String = sh.Cells(7, c).Text
                                If ColName <> "" And VarColsMinutes.ContainsKey(ColName) Then
                                    If VarColsMinutes(ColName).FieldFormat = FieldFormat.TextList Then
                                        SQLcmd.CommandText += ", " & ColName & " Nchar(15) DEFAULT '' NOT NULL"
                                    Else
                                        SQLcmd.CommandText += ", " & ColName & " float DEFAULT 1 NOT NULL"
                                    End If
                                    AllColumnsInListBoxes.Add(ColName, LB_ColumnID)    'It returns a cost Factors
                                    aColumnHasBeenAdded = True
                                    If ColKind = SortOfColumn.FreeColumnWhichReturnsCostFactor Then
                                        HasCostFactors = True
                                    Else
                                        SellingReturnFields.Add(ColName) 'It returns a selling price 
                                    End If
                                End If
                            Case SortOfColumn.SlaveList
                                Dim SlaveList As String = sh.Cells(7, c).Text
                                If SlaveList <> "" And VarColsMinutes.ContainsKey(SlaveList) Then
                                    SQLcmd.CommandText += ", " & SlaveList & " Nchar(15) DEFAULT '' NOT NULL"
                                    aColumnHasBeenAdded = True
                                    If Progress = 0 AndAlso (Not SlaveLists.ContainsKey(SlaveList)) Then
                                        Dim ParentListInfo As New ParentListInfo
                                        ParentListInfo.ParentColumnID = LB_ColumnID
                                        ParentListInfo.AllowedChildValues = New Dictionary(Of String, String)
                                        SlaveLists.Add(SlaveList, ParentListInfo)
                                        Select Case VarColsMinutes(SlaveList).HardColumnName
                                            Case "MaterialKindID", "TimeKindID"
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_FullName"), ParentListInfo)
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_KindAndName"), ParentListInfo)
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_NameAndKind"), ParentListInfo)
                                        End Select
                                    End If
                                End If
                        End Select
                    Next
                    ' AndAlso binds tighter than OrElse, so the table is skipped when no field
                    ' column was found, or when another sheet is the target.
                    If Not aColumnHasBeenAdded OrElse sheet IsNot Nothing AndAlso sheet IsNot sh Then Continue For 'Otherwise SQLcmd.CommandText, would lead too big String and the cmd fails!!!
                    SQLcmd.CommandText += ")"
                    SQLcmd.ExecuteNonQuery()
                    SQLcmd.CommandText = "CREATE UNIQUE INDEX " & prefix & "Index ON " & prefix & " (KindID)"
                    SQLcmd.ExecuteNonQuery()
                ' For these four sheet kinds "_KindID" is placed before the suffix. For example,
                ' IV4 "MAT" with Progress 2 gives LIST_MAT_KindID$P2, and the map and parent IDs
                ' use "MAT_KindID".
                Case "MATERIAL", "WORKFORCE", "TIMEFRAMEM", "TIMEFRAMEW"
                    Dim MyWorksheet As IValues = sh 'Caution!!!   (You have to alter the sheet to speed up!)
                    Dim LB_ColumnID As String = sh.Cells("IV4").Text
                    Dim prefix As String = "LIST_" & LB_ColumnID & "_KindID" & listsuffix
                    SQLcmd.CommandText = "DROP TABLE IF EXISTS " + prefix
                    If sheet Is Nothing OrElse sheet Is sh Then SQLcmd.ExecuteNonQuery()
                    SQLcmd.CommandText = "CREATE TEMP TABLE " + prefix + " (KindID Nchar(15) DEFAULT '' NOT NULL"
                    Dim LastCol As Integer = GetLastColumn(sh)
                    Dim aColumnHasBeenAdded As Boolean = False
                    For c As Integer = 2 To LastCol   '#WFException
                        Dim ColKind = GetColumnKind(sh, c)
                        Select Case ColKind
                            Case SortOfColumn.FreeColumnWhichReturnsSellingPrice, SortOfColumn.FreeColumnWhichReturnsCostFactor
                                Dim ColName As String = sh.Cells(7, c).Text
                                If ColName <> "" And VarColsMinutes.ContainsKey(ColName) Then
                                    If VarColsMinutes(ColName).FieldFormat = FieldFormat.TextList Then
                                        SQLcmd.CommandText += ", " & ColName & " Nchar(15) DEFAULT '' NOT NULL"
                                    Else
                                        SQLcmd.CommandText += ", " & ColName & " float DEFAULT 1 NOT NULL"
                                    End If
                                    AllColumnsInListBoxes.Add(ColName, LB_ColumnID & "_KindID")
                                    aColumnHasBeenAdded = True
                                    If ColKind = SortOfColumn.FreeColumnWhichReturnsCostFactor Then
                                        HasCostFactors = True
                                    Else
                                        SellingReturnFields.Add(ColName) 'It returns a selling price 
                                    End If
                                End If
                            Case SortOfColumn.SlaveList
                                Dim SlaveList As String = sh.Cells(7, c).Text
                                If SlaveList <> "" And VarColsMinutes.ContainsKey(SlaveList) Then
                                    SQLcmd.CommandText += ", " & SlaveList & " Nchar(15) DEFAULT '' NOT NULL"
                                    aColumnHasBeenAdded = True
                                    If Progress = 0 AndAlso (Not SlaveLists.ContainsKey(SlaveList)) Then
                                        Dim ParentListInfo As New ParentListInfo
                                        ParentListInfo.ParentColumnID = LB_ColumnID & "_KindID"
                                        ParentListInfo.AllowedChildValues = New Dictionary(Of String, String)
                                        SlaveLists.Add(SlaveList, ParentListInfo)
                                        Select Case VarColsMinutes(SlaveList).HardColumnName
                                            Case "MaterialKindID", "TimeKindID"
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_FullName"), ParentListInfo)
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_KindAndName"), ParentListInfo)
                                                SlaveLists.Add(SlaveList.Replace("_KindID", "_NameAndKind"), ParentListInfo)
                                        End Select
                                    End If
                                End If
                        End Select
                    Next
                    ' This is the same rule as for WBS written as a positive test: create only if
                    ' a field column exists and this sheet is in scope.
                    If aColumnHasBeenAdded AndAlso (sheet Is Nothing OrElse sheet Is sh) Then 'Otherwise SQLcmd.CommandText, would lead too big String and the cmd fails!!!
                        SQLcmd.CommandText += ")"
                        SQLcmd.ExecuteNonQuery()
                        SQLcmd.CommandText = "CREATE UNIQUE INDEX " & prefix & "Index ON " & prefix & " (KindID)"
                        SQLcmd.ExecuteNonQuery()
                    End If
            End Select
        Next
        ' The single command object is reused for every statement above and released only once all
        ' sheets are done.
        SQLcmd.Dispose()
        Return AllColumnsInListBoxes
    End Function
    ''' <summary>
    ''' Does nothing when WBSWorkbook is already loaded, so repeated calls keep the workbook in
    ''' memory and do not reload it.
    ''' </summary>
    Private Sub OpenAndReadWBSWorkbook()
        If WBSWorkbook Is Nothing Then      'Cannot use WBSWorkbook.FileName because proxy objet retuns "Untitled"
            ' The WBS copy lives beside the cached estimate, with the ".qdx" extension replaced by
            ' ".xlsx".
            Dim WbsWorkbookFileName = FullPathInCache.Replace(".qdx", ".xlsx")
            ' Any leftover file is deleted first, so the workbook is always read from what
            ' GetWbsWorkbookFile writes now, or else from the default.
            If File.Exists(WbsWorkbookFileName) Then File.Delete(WbsWorkbookFileName)
            GetWbsWorkbookFile(WbsWorkbookFileName, True)
            ' An estimate that holds no WBS workbook yet starts from the default one, as the overhead does.
            If Not File.Exists(WbsWorkbookFileName) Then File.Copy(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\defaultboq.xlsx", WbsWorkbookFileName)

            ' Numbers and formulas are parsed with the application's current culture.
            Dim cult = New CultureInfo(My.Application.Culture.Name)
            If File.Exists(WbsWorkbookFileName) Then
                WBSWorkbook = Factory.GetWorkbook(WbsWorkbookFileName, cult)
                ' Iterative calculation stays on and background calculation stays off, so
                ' calculations run synchronously within each call.
                WBSWorkbook.WorkbookSet.Iteration = True        '#This line MUSt be there
                WBSWorkbook.WorkbookSet.BackgroundCalculation = False '#AsyncCalc
                WBSWorkbook.WorkbookSet.Calculation = Calculation.Automatic '#This line MUSt be there
                ' Giving the workbook the name "WBS" lets formulas and lookups refer to it by that
                ' name.
                WBSWorkbook.FullName = "WBS"
                ' The custom worksheet functions are registered before the full rebuild so that
                ' formulas using them can resolve. Any failure here is swallowed, and the
                ' mnemonics are still created.
                Try
                    WBSWorkbook.WorkbookSet.Add(New MultiLang(MyAPI))
                    WBSWorkbook.WorkbookSet.Add(New Num2Words(MyAPI))
                    WBSWorkbook.WorkbookSet.Add(New GetVariableFromProgress(Me))
                    WBSWorkbook.WorkbookSet.Add(New GetVariableFromVersion(Me))
                    WBSWorkbook.WorkbookSet.Add(New GetVersionID(Me))
                    WBSWorkbook.WorkbookSet.CalculateFullRebuild()      '#AsyncCalc
                Catch ex As Exception

                End Try
                CreateWBSMnemonics(WBSWorkbook)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs only with a user path and when Transparency is off. Each shared list-box column has its
    ''' sheets replaced by a fresh sheet filled from the SharingList table.
    ''' </summary>
    Public Sub CheckAndCreateSharingList()
        '#Now for the starting of a new project from QDASS. I have no templates for the Sharing list. There won't be any for the new user ever,
        '#I handle the creation here in QDASS. 
        If UserPath <> "" And Not Transparency Then 'It is important
            Dim Ovhcols = GetColumnDefinitionMap(View.Minutes, False, "")      '#Handle
            'Make every instance that may exist empty. Their count must not be taken into account to determine if it's a new Estimate. (But you'll have to do it later, when installing OV)
            For Each col In Ovhcols.Values
                ' Only shared columns whose ListBox value is 2 or more are rebuilt.
                If col.SharedField = 1 AndAlso col.ListBox >= 2 Then
                    'Here we are cooking for a listbox column
                    Dim CorrespondingSheets As New List(Of IWorksheet)
                    ' Matching sheets are collected first and deleted afterwards, so the worksheet
                    ' collection is not changed while it is being enumerated.
                    For Each wsh As IWorksheet In GetOverheadWorkbook().Worksheets
                        If wsh.Cells("IV4").Text = col.ColumnId Then CorrespondingSheets.Add(wsh)
                    Next
                    For Each wsh As IWorksheet In CorrespondingSheets
                        wsh.Delete()
                    Next
                    ' When no sheet can be inserted, the column is left without a list sheet.
                    Dim SharedColSheet As IWorksheet = InsertNewListBoxSheet(col) '(The parameters will be used later)
                    If SharedColSheet IsNot Nothing Then
                        'Copy now the sharing list sheet into SharingListSheet
                        Dim AllSharingColumns As String = GetAllColumnsFromTable("SharingList", True)
                        Dim SlCmd As New SQLiteCommand("Select KindID, Description, OutLineLevel From SharingList Order by OvhRow", EstimateConnection)
                        If AllSharingColumns.Contains("ColumnID") Then
                            SlCmd.CommandText = "Select KindID, Description, OutLineLevel From SharingList Where ColumnID = @ColumnID Order by OvhRow"
                            ' A null ColumnId is sent as an empty string, so the filter matches
                            ' only rows whose ColumnID is empty.
                            SlCmd.Parameters.AddWithValue("@ColumnID", If(col.ColumnId, ""))
                        End If
                        Dim sdap As New SQLiteDataAdapter(SlCmd)
                        Dim dt As New DataTable
                        sdap.Fill(dt)
                        sdap.Dispose()
                        SlCmd.Dispose()
                        ' The sheet is resized only for two or more rows, to row count plus one.
                        ' For example, 5 rows set 6 rows.
                        If dt.Rows.Count >= 2 Then SetNbOfRows(SharedColSheet, dt.Rows.Count + 1)
                        ' Data starts at row index 12. Column 0 takes KindID, column 1 takes
                        ' Description, and OutLineLevel sets the row's grouping.
                        Dim datarowindex As Integer = 12
                        SharedColSheet.Unprotect("")
                        ' Summary rows above their detail rows make each parent entry head its
                        ' outline group.
                        SharedColSheet.Outline.SummaryRow = SummaryRow.Above
                        For Each r As DataRow In dt.Rows
                            SharedColSheet.Cells(datarowindex, 0).Value = r(0)
                            SharedColSheet.Cells(datarowindex, 1).Value = r(1)
                            SharedColSheet.Cells(datarowindex, 0).EntireRow.OutlineLevel = r(2)
                            datarowindex += 1
                        Next
                        ' Two cells two rows past the last used row are written with empty values.
                        Dim LastRow As Integer = GetLastRow(SharedColSheet) + 2
                        SharedColSheet.Cells(LastRow, 0).Value = ""
                        SharedColSheet.Cells(LastRow, 1).Value = ""
                        ' The sheet is protected again with the same empty password used to
                        ' unprotect it.
                        SharedColSheet.Protect("")
                        OverheadMustBeSaved = True
                    End If

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when no overhead workbook is loaded. Otherwise every sheet gets the same
    ''' headers and footers, and the workbook is flagged for saving.
    ''' </summary>
    Friend Sub InitHeadersInOverheadWorkbook()
        If OverheadWorkbook IsNot Nothing Then
            For Each wsh As IWorksheet In OverheadWorkbook.Worksheets
                Dim pH As IPageSetup = wsh.PageSetup
                pH.LeftHeader = ""
                pH.CenterHeader = My.Resources.QDVVersion7
                ' "&D &T" are header codes that print the current date and time.
                pH.RightHeader = "&D &T"
                pH.LeftFooter = ""
                pH.CenterFooter = My.Resources.PagesInOverhead
                pH.RightFooter = ""
                ' A title range of rows 1 to 6 is widened to rows 1 to 7. Any other setting is
                ' left as it is.
                If pH.PrintTitleRows = "$1:$6" Then pH.PrintTitleRows = "$1:$7" 'Verry important!
                pH = Nothing
                Select Case wsh.Cells("IV2").Text
                    Case "SUMMARY"
                        wsh.Unprotect("")
                        ' The list separator is taken from Common so the formula parses under the
                        ' current locale. For example, O3 = 2 shows O5 with three leading spaces.
                        wsh.Cells("C4").Formula = "=""   "" & INDEX(O4:O8" & Common.ListSeparator & "O3)"
                        wsh.Cells("C6").Formula = "=""   "" & INDEX(Q4:Q5" & Common.ListSeparator & "Q3)"
                        wsh.Protect("")
                End Select
            Next
            OverheadMustBeSaved = True
        End If
    End Sub
    ''' <summary>
    ''' Shows a critical message and stops when the free overhead file is missing beside the
    ''' application.
    ''' </summary>
    Private Sub CheckAndImportFreeOverhead()
        If Not IO.File.Exists(CommonUtility.ApplicationStartupPath() + "\overhead_for_free.xls") Then
            Common.MyMsgBoxForAPI("Missing file: \overhead_for_free.xls. Please reinstall QDV FREE EDITION!", MsgBoxStyle.Critical, "", 0)
            Exit Sub
        End If
        ' Both values stay 0 unless a FREESHEETOFSALES sheet is found. A value of 0 skips opening
        ' the free workbook.
        Dim OldFreeSheetOfSalesSheet As Integer = 0
        Dim NewFreeSheetOfSalesSheet As Integer = 0
        If OverheadWorkbook IsNot Nothing Then
            For Each wsh As IWorksheet In OverheadWorkbook.Worksheets
                ' The search looks for a sheet with an empty IV2 marker and "FREESHEETOFSALES" in
                ' IV3.
                Dim sh As IValues = wsh
                If wsh.Cells("IV3").Text = "TEMPLATE" Then Continue For
                Select Case wsh.Cells("IV2").Text
                    Case ""
                        Select Case wsh.Cells("IV3").Text
                            Case "FREESHEETOFSALES"
                                Try
                                    ' Converting AA1 to an Integer throws on text content. The
                                    ' exception is swallowed, leaving 0.
                                    OldFreeSheetOfSalesSheet = wsh.Cells("AA1").Value    'It triggers an exception if the (OvhSheetOfSale)Contains rubbish like '0,009 
                                Catch
                                End Try
                                ' Only the first matching sheet is read.
                                Exit For
                        End Select
                End Select
            Next
        End If
        If OldFreeSheetOfSalesSheet > 0 Then
            Dim cult = New CultureInfo(My.Application.Culture.Name)
            ' The free workbook is opened with the current culture and closed again once its AA1
            ' value has been read.
            Dim wb = Factory.GetWorkbook(CommonUtility.ApplicationStartupPath() + "\overhead_for_free.xls", cult)
            For Each wsh As IWorksheet In wb.Worksheets   '#Very sensible #All sheets of the workbook!
                Dim sh As IValues = wsh
                If wsh.Cells("IV3").Text = "TEMPLATE" Then Continue For
                Select Case wsh.Cells("IV2").Text
                    Case ""
                        Select Case wsh.Cells("IV3").Text
                            Case "FREESHEETOFSALES"
                                NewFreeSheetOfSalesSheet = wsh.Cells("AA1").Value
                                Exit For
                        End Select
                End Select
            Next
            wb.Close()
        End If
    End Sub
End Class
End Namespace

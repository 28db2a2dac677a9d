' Fills estimate worksheets from the estimate's SQLite data and manages worksheet names. The
' build-up loader reads header rows 0, 1 and 6 to 9 to pick which columns are summed. It builds
' one grouped SQL query per minutes view and writes the totals onto rows found through column 226
' of the first worksheet. Workbook calculation stays manual until it ends. The rename routine
' settles a clash between a requested name and an existing sheet by adding a sheet-index suffix to
' one of them, then updates general column definitions that point at the sheet. The block routine
' inserts rows and copies a template row's formulas into them.
Option Explicit On

Imports DevExpress.XtraEditors.Filtering.Templates

Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports SpreadsheetGear.Data

Imports Qdv
Imports Qdv.AdminTPWrite
Imports Qdv.AdminTPRead
Imports Qdv.Deflater
Imports CC = Qdv.ConstCols.Common
Imports CCO = Qdv.ConstCols.Common.Column
Imports CCM = Qdv.ConstCols.CostMain
Imports CGS = Qdv.ConstGlblSheetName
Imports Qdv.CommonFunctions
Imports Qdv.LocaliseUserSettingsAPI
Imports My.Resources

Imports System.Data.SQLite

Imports SpreadSheetVSTO4
Imports LorsaTro.Common
Imports LorsaTro.Data

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "Money part sheet"
    ''' <summary>
    ''' Writes per-row sums of the chosen fields into the build-up columns of rows
    ''' FirstRowInExpanded to LastRowInExpanded; SellingToo admits fields whose calculation is not
    ''' Costs.
    ''' </summary>
    Public Sub LoadUserColsOfExpandedBoQ(ByVal worksheet As IWorksheet, ByVal SellingToo As Boolean, ByVal FirstRowInExpanded As Integer, LastRowInExpanded As Integer)
        ' Manual calculation stops each SetNumber/SetFormula from setting off a recalculation; the
        ' Finally block sets Automatic again even when an exception escapes.
        worksheet.WorkbookSet.Calculation = Calculation.Manual
        Try
            If DatabaseOfEstimate Then CreateBaseTable()
            Dim SAddCurr As String, sSelectAll As String, sSelectBlocRowId As String, sSelectAllB As String
            Dim values As IValues = worksheet
            ' ExpressionByBuildUpColumn maps a sheet column to its SUM expression, in column
            ' order. FieldByBuildupColumnIndex maps that column to the field used to choose its
            ' view. Both ByField dictionaries start each field at 0 and go to CreateMinutesView;
            ' later BuildupColumnIndexByField is compared with the view index, so it is read as
            ' the view holding each field.
            Dim ExpressionByBuildUpColumn As New SortedList(Of Integer, String)
            Dim BuildupColumnIndexByField As New Dictionary(Of String, Integer)
            Dim BuildupColumnIndexByCurrencyRateField As New Dictionary(Of String, Integer)
            Dim FieldByBuildupColumnIndex As New Dictionary(Of Integer, String)
            Dim QuantityColumn As Integer = 0
            Initialize(False)

            ' A column counts as a build-up column only when row 0 reads "Field" and row 7 names a
            ' field. Row 8 may give a currency field, with an optional trailing '#', and row 9 the
            ' currencies. All other columns are only checked for the quantity marker in row 1.
            For colidx As Integer = 26 To 255
                If worksheet.Cells(7, colidx).Text <> "" AndAlso worksheet.Cells(0, colidx).Text = "Field" Then
                    Dim sField2 As String = worksheet.Cells(7, colidx).Text
                    If sField2 <> "GroupSellingTotalPrice" Then
                        Dim sField3 As String = worksheet.Cells(8, colidx).Text
                        Dim sField As String = sField3.TrimEnd("#"c)
                        ' The field must be in DependencyTree, and any currency field must be in
                        ' VarColsMinutes; otherwise the Else branch blanks the column instead of
                        ' summing it.
                        If DependencyTree.ContainsKey(sField2) And (sField = "" OrElse VarColsMinutes.ContainsKey(sField)) Then
                            ' Columns that fail this test are neither summed nor blanked, so their
                            ' cells keep whatever they held.
                            If CBool(DependencyTree(sField2).calc = DependencyInfo.calculation.Costs) Or SellingToo Then
                                If Not BuildupColumnIndexByField.ContainsKey(sField2) Then BuildupColumnIndexByField.Add(sField2, 0)
                                If sField <> "" Then
                                    If Not BuildupColumnIndexByCurrencyRateField.ContainsKey(sField2) Then BuildupColumnIndexByCurrencyRateField.Add(sField2, 0)
                                    Dim SelctdCurr As String = worksheet.Cells(9, colidx).Text
                                    ' The currency list becomes a quoted SQL IN list, with
                                    ' embedded quotes doubled: "EUR,USD" gives 'EUR','USD'.
                                    SelctdCurr = "'" & SelctdCurr.Replace("'", "''").Replace(",", "','") & "'"
                                    SAddCurr = ""
                                    Dim FieldRate As String
                                    ' A trailing '#' divides each amount by its rate before
                                    ' summing. For example, row 8 "Currency2#" filters on
                                    ' Currency2 and divides by CurrencyRate2. The rate field is
                                    ' also registered so the views carry it.
                                    If sField3.EndsWith("#") Then
                                        FieldRate = sField.Replace("Currency", "CurrencyRate")
                                        SAddCurr = "SUM(CASE WHEN " & sField & " IN (" & SelctdCurr & ") THEN " & sField2 & "/" & FieldRate & " ELSE 0.0 END * QTYPart2)"
                                        If Not BuildupColumnIndexByField.ContainsKey(FieldRate) Then
                                            BuildupColumnIndexByField.Add(FieldRate, 0)
                                            BuildupColumnIndexByCurrencyRateField.Add(FieldRate, 0)
                                        End If
                                    Else
                                        SAddCurr = "SUM(CASE WHEN " & sField & " IN (" & SelctdCurr & ") THEN " & sField2 & " ELSE 0.0 END * QTYPart2)"
                                    End If
                                    ' For currency columns the stored lookup field is the currency
                                    ' field, not the amount field, so the view index comes from
                                    ' the currency field.
                                    ExpressionByBuildUpColumn.Add(colidx, SAddCurr)
                                    FieldByBuildupColumnIndex.Add(colidx, sField)
                                    If Not BuildupColumnIndexByField.ContainsKey(sField) Then
                                        BuildupColumnIndexByField.Add(sField, 0)
                                        BuildupColumnIndexByCurrencyRateField.Add(sField, 0)
                                    End If
                                Else
                                    ExpressionByBuildUpColumn.Add(colidx, "SUM(" & sField2 & " * QTYPart2)")
                                    FieldByBuildupColumnIndex.Add(colidx, sField2)
                                End If

                            End If
                        Else
                            ' Unusable field: each row with a 24-character key in column 0 gets
                            ' #N/A where column 1 holds 1, and 0 otherwise.
                            For MinutesRowindex As Integer = FirstRowInExpanded To LastRowInExpanded
                                If worksheet.Cells(MinutesRowindex, 0) IsNot Nothing _
                                    AndAlso worksheet.Cells(MinutesRowindex, 0).Text.Length = 24 Then
                                    If worksheet.Cells(MinutesRowindex, 1) IsNot Nothing _
                                        AndAlso worksheet.Cells(MinutesRowindex, 1).Value = 1 Then
                                        values.SetFormula(MinutesRowindex, colidx, "=NA()")
                                    Else
                                        values.SetNumber(MinutesRowindex, colidx, 0)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    ' If several columns carry the quantity marker, the last one scanned wins; 0
                    ' means none, which turns off the quantity scaling below.
                    If worksheet.Cells(1, colidx).Value = CC.Quantity Then QuantityColumn = colidx
                End If
            Next colidx
            ' Keyed rows get 0 in each build-up cell without a formula, so rows missing from the
            ' query results show 0 and not an old total.
            For MinutesRowindex As Integer = FirstRowInExpanded To LastRowInExpanded
                If worksheet.Cells(MinutesRowindex, 0) IsNot Nothing _
                    AndAlso worksheet.Cells(MinutesRowindex, 0).Text.Length = 24 Then
                    For Each bc As Integer In ExpressionByBuildUpColumn.Keys
                        If Not worksheet.Cells(MinutesRowindex, bc).HasFormula Then
                            values.SetNumber(MinutesRowindex, bc, 0)
                        End If
                    Next
                End If
            Next

            ' These grouping fields go to both CreateMinutesView calls.
            Dim GoupsByOtherSheet As New List(Of String) From {"ReferenceToInternalArticle", "Quantity"}
            If ExpressionByBuildUpColumn.Count > 0 Then

                Dim aLViC As List(Of ViewInfo) = CreateMinutesView(ViewType.Normal, BuildupColumnIndexByField, "MyBoQView", KindAndNames.MnemonicOnly, 60, False, GoupsByOtherSheet, BuildupColumnIndexByCurrencyRateField, ViewUsage.ForOtherSheets, False, "", "", False, False, "", False)
                ' The second set of views is built only for a database estimate; its call differs
                ' from the first only in the tenth argument, True.
                Dim aLViCB As List(Of ViewInfo) = If(DatabaseOfEstimate, CreateMinutesView(ViewType.Normal, BuildupColumnIndexByField, "MyBoQViewB", KindAndNames.MnemonicOnly, 60, False, GoupsByOtherSheet, BuildupColumnIndexByCurrencyRateField, ViewUsage.ForOtherSheets, True, "", "", False, False, "", False), Nothing)
                ' One query per view: it selects only the columns whose lookup field maps to this
                ' view index, so a view with none of them yields just PosOnScreen.
                For idxView As Integer = 0 To aLViC.Count - 1
                    sSelectAll = "SELECT PosOnScreen"
                    For Each colidx As Integer In ExpressionByBuildUpColumn.Keys
                        If BuildupColumnIndexByField(FieldByBuildupColumnIndex(colidx)) = idxView Then sSelectAll &= "," & ExpressionByBuildUpColumn(colidx) & " AS Col" & colidx
                    Next
                    sSelectAll &= " FROM " & aLViC(idxView).ViewName
                    ' Only lines with a positive linenumber, the view's progress statement, a
                    ' TaskIndex starting with 001 and an empty ReferenceToInternalArticle are
                    ' summed.
                    sSelectAll &= " WHERE linenumber > 0 AND ProgressStatementItBelongs = " & aLViC(idxView).Progress & " AND TaskIndex Like '001%' AND ReferenceToInternalArticle = ''"
                    sSelectAll &= " GROUP BY PosOnScreen "
                    sSelectBlocRowId = sSelectAll
                    If DatabaseOfEstimate Then
                        sSelectBlocRowId = "SELECT  PosOnScreen"
                        sSelectAllB = "SELECT PosOnScreen"
                        For Each colidx As Integer In ExpressionByBuildUpColumn.Keys
                            If BuildupColumnIndexByField(FieldByBuildupColumnIndex(colidx)) = idxView Then
                                sSelectAllB &= "," & ExpressionByBuildUpColumn(colidx) & " AS Col" & colidx
                                sSelectBlocRowId &= ", SUM(Col" & colidx & ") AS Col" & colidx
                            End If
                        Next
                        sSelectAllB &= " FROM " & aLViCB(idxView).ViewName
                        sSelectAllB &= " WHERE ProgressStatementItBelongs = " & aLViC(idxView).Progress & " AND TaskIndex Like '001%'"
                        sSelectAllB &= " GROUP BY PosOnScreen "
                        ' The B query drops the linenumber and ReferenceToInternalArticle filters.
                        ' Both results are joined with UNION ALL and summed again per PosOnScreen,
                        ' so a position found in both gets, for Col30, 120 + 30 = 150.
                        sSelectBlocRowId = sSelectBlocRowId & " FROM (" & sSelectAll & " UNION ALL " & sSelectAllB & ") GROUP BY PosOnScreen"
                    End If
                    ' Result columns are named "Col" plus the sheet column, such as Col30, which
                    ' is how the write loop finds them.
                    Dim myAdapter As New SQLiteDataAdapter(sSelectBlocRowId, EstimateConnection)
                    Dim myDAC As New DataTable
                    myAdapter.Fill(myDAC)
                    For Each aRowC As DataRow In myDAC.Rows
                        '-- FOR EACH BUILDUP COLUMN
                        Dim PosOnScreen As Integer = CInt(aRowC("PosOnScreen"))
                        Dim RowIdOnTop As Integer
                        ' The target row is read from column 226 of the first worksheet, one row
                        ' below PosOnScreen, minus 1. For example, PosOnScreen 5 reads row 6; a
                        ' value of 40 gives row 39.
                        If worksheet.Index = 1 Then RowIdOnTop = worksheet.Workbook.Worksheets(0).Cells(PosOnScreen + 1, 226).Value - 1
                        ' RowIdOnTop is set only when this worksheet has index 1, and row 0 is
                        ' never written.
                        If RowIdOnTop > 0 Then
                            For Each CToInsert As Integer In ExpressionByBuildUpColumn.Keys
                                If BuildupColumnIndexByField(FieldByBuildupColumnIndex(CToInsert)) = idxView Then
                                    ' A "W" in header row 6 scales the sum by the quantity on the
                                    ' target row; a non-numeric quantity counts as 0.
                                    If worksheet.Cells(6, CToInsert).Text.Contains("W") AndAlso QuantityColumn > 0 Then
                                        Dim QuantityInWBS As Double = 0
                                        If IsNumeric(worksheet.Cells(RowIdOnTop, QuantityColumn).Value) Then QuantityInWBS = worksheet.Cells(RowIdOnTop, QuantityColumn).Value
                                        ' A NULL sum (no matching lines) is written as 0.
                                        values.SetNumber(RowIdOnTop, CToInsert, If(IsDBNull(aRowC("Col" & CToInsert)), 0, aRowC("Col" & CToInsert) * QuantityInWBS))
                                    Else
                                        values.SetNumber(RowIdOnTop, CToInsert, If(IsDBNull(aRowC("Col" & CToInsert)), 0, aRowC("Col" & CToInsert)))
                                    End If
                                End If
                            Next
                        End If
                    Next

                Next
            End If

        Finally
            worksheet.WorkbookSet.Calculation = Calculation.Automatic
        End Try
    End Sub
#End Region
#Region "Cash/Params sheets"
    Public Sub ChangeOverheadSheetName(worksheet As IWorksheet, name As String, NativeName As Boolean, Optional Mnemonic As String = "", Optional SetOfFields As Boolean = False)
        ' Names are cut to 31 characters, the worksheet name limit.
        If name.Length > 31 Then name = name.Substring(0, 31)
        Try
            Initialize(False)
            ' The sheet is unprotected with an empty password; Finally protects it again with an
            ' empty password whatever its earlier state, even on error.
            worksheet.Unprotect("")
            Dim Workbook As IWorkbook = worksheet.Workbook
            ' The name is free, or already belongs to this sheet, so it is applied directly.
            If Workbook.Worksheets(name) Is Nothing OrElse Workbook.Worksheets(name) Is worksheet Then
                worksheet.Name = name
                If Not NativeName Then worksheet.Cells(0, 0).Value = name.ToUpper
            Else
                ' A clash with a user sheet, or with a sheet whose IV2 reads CASHDATA, makes that
                ' other sheet give up the name.
                If (IsUserSheet(Workbook.Worksheets(name)) OrElse Workbook.Worksheets(name).Cells("IV2").Text = "CASHDATA") Then
                    Dim aNewName As String
                    ' The new name adds the other sheet's index as two digits, cutting the base to
                    ' 29 characters when needed. For example, "Costs" at index 3 becomes
                    ' "Costs03", so with indexes below 100 it stays within 31 characters.
                    If name.Length < 30 Then
                        aNewName = name & Format(Workbook.Worksheets(name).Index, "00")
                    Else
                        aNewName = name.Substring(0, 29) & Format(Workbook.Worksheets(name).Index, "00")
                    End If
                    Common.MyMsgBoxForAPI(UserSheetWithReservedName & name & NameWillBeAdaptedTo & aNewName & "'.", MsgBoxStyle.Exclamation, WarningX, Nothing)
                    Workbook.Worksheets(name).Unprotect("")
                    Workbook.Worksheets(name).Name = aNewName
                    Workbook.Worksheets(aNewName).Protect("")
                    ' In this branch cell A1 is not updated with the new name.
                    worksheet.Name = name
                Else
                    ' A clash on a native name only shows an error; the sheet keeps its current
                    ' name.
                    If NativeName Then
                        Common.MyMsgBoxForAPI(DevelopementInfoSheet & name & IsAReservedNAmeAdapt, MsgBoxStyle.Critical, ErrorSimple, Nothing)
                    Else
                        ' Here this sheet takes a suffix from its own index, using the same
                        ' 29-character cut.
                        Dim nameOtherSheet As String
                        If name.Length < 30 Then
                            nameOtherSheet = name & Format(worksheet.Index, "00")
                        Else
                            nameOtherSheet = name.Substring(0, 29) & Format(worksheet.Index, "00")
                        End If
                        worksheet.Name = nameOtherSheet
                        worksheet.Cells(0, 0).Value = nameOtherSheet.ToUpper
                        ' Column definitions are changed only when a Mnemonic is given.
                        If Mnemonic <> "" Then
                            Common.MyMsgBoxForAPI(TheSheetNAme & name & IsAReservedNAmeTherefore & nameOtherSheet & YoumightChangeIt, MsgBoxStyle.Exclamation, WarningX, Nothing)
                            '-- Update General Estimate ColumnDefiner with renamed sheet
                            Dim ColumnDefinitions As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View.General, False, "")
                            If Not SetOfFields Then
                                If ColumnDefinitions.ContainsKey(Mnemonic) Then
                                    Dim AColumn As ColumnDefiner = ColumnDefinitions(Mnemonic)
                                    ' Only the entry for the user interface language of the
                                    ' multi-language shown name is replaced, and the column is
                                    ' written back to the general view.
                                    AColumn.ShownFieldName = LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(nameOtherSheet, AColumn.ShownFieldName, MyAPI.CommonSettings.UserInterfaceLanguageCode, True)
                                    SetColumnDefinition(View.General, AColumn, False, True, "", True)
                                End If
                            Else
                                ' For a set of fields, each member column gets the new set name.
                                ' The main column, found by SetOfFieldName equal to ParentName,
                                ' also gets the new parent name.
                                For Each AColumn As ColumnDefiner In ColumnDefinitions.Values
                                    If AColumn.SetOfFields = Mnemonic Then
                                        If AColumn.SetOfFieldName = AColumn.ParentName Then
                                            '-- This is the main column
                                            AColumn.ParentName = nameOtherSheet
                                        End If
                                        AColumn.SetOfFieldName = nameOtherSheet
                                        SetColumnDefinition(View.General, AColumn, False, True, "", True)
                                    End If
                                Next

                            End If
                        End If
                    End If
                End If
            End If
        Finally
            worksheet.Protect("")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts spreadsheet rows for block items FirstIdx to LastIdx, 12 rows below the item index,
    ''' fills them with row 12's formulas and writes each item's entry from GuidsPosition into
    ''' column 246.
    ''' </summary>
    Private Sub LoadWBSSheetInsertBlock(ByVal worksheet As IWorksheet, ByVal FirstIdx As Integer, ByVal LastIdx As Integer, ByRef lastrow As Integer, ByVal lastcol As Integer, ByVal GuidsPosition As List(Of String))
        '-- 1 SPREADSHEET ENTIRE ROW INSERT

        worksheet.Range(FirstIdx + 12, 0, LastIdx + 12, 0).EntireRow.Insert()
        ' lastrow is ByRef, so the caller's count grows by the rows added: FirstIdx 3 and LastIdx
        ' 5 insert rows 15 to 17 and add 3.
        lastrow += (LastIdx - FirstIdx + 1)
        '---- COPY SPECIFIC FORMULA (TOTAL,ETC...) -----------------------------------------
        worksheet.Range(12, 0, 12, lastcol).Copy(worksheet.Range(FirstIdx + 12, 0, LastIdx + 12, lastcol), PasteType.Formulas, PasteOperation.None, False, False)
        ' Column 246 is copied on its own so it gets row 12's formula even when lastcol is below
        ' 246.
        worksheet.Range(12, 246).Copy(worksheet.Range(FirstIdx + 12, 246, LastIdx + 12, 246), PasteType.Formulas, PasteOperation.None, False, False)
        For ii As Integer = FirstIdx To LastIdx
            ' GuidsPosition is indexed by item, so it needs at least LastIdx + 1 entries; the
            ' value written here replaces the formula just copied into that cell.
            worksheet.Cells(ii + 12, 246).Value = GuidsPosition(ii)
        Next

    End Sub
#End Region
End Class
End Namespace

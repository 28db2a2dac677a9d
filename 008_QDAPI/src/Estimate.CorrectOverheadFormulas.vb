' Rewrites the per-row formulas, percentage formats and total rows of an estimate's overhead
' worksheets, choosing the work by the sheet kind stored as text in cell IV2, and hides zero
' values on non-user sheets. CorrectFormulasInOverhead unprotects the sheet, branches on that
' marker and passes formula templates to CorrectFormula or FillCoefficientFormulas. Each template
' is written for row 12; that row is turned into a "{0}" placeholder and commas into the locale's
' ListSeparator. Workforce and time-frame sheets first find the workbook's CURRENCIES sheet to
' size their VLOOKUP ranges, and protection is restored in a Finally block.
Imports SpreadsheetGear
Imports SpreadsheetGear.Drawing.Printing
Imports System.Math
Imports QDAPI.clDisplayOptions

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' In the CURRENCIES case firstrow is recomputed for each view, so the passed value is not used
    ''' there; AlsoSumfields adds the product columns on MATERIAL and WORKFORCE sheets.
    ''' </summary>
    Friend Sub CorrectFormulasInOverhead(worksheet As IWorksheet, nbrows As Integer, firstrow As Integer, AlsoSumfields As Boolean)
        Dim locked As Boolean = worksheet.ProtectContents
        ' Only sheets that were protected on entry are unprotected with the empty password, so the
        ' Finally block re-protects just those.
        If locked Then worksheet.Unprotect("")

        Try
            ' A marker text that matches no case leaves the sheet unchanged.
            Select Case worksheet.Cells("IV2").Text
                Case "MATERIAL"
                    ' "12" is replaced before the comma, so with ";" as separator the template
                    ' becomes "=IF(C{0}<>0;(C{0}-E{0})/C{0};0)"; the IF returns 0 instead of
                    ' dividing by zero.
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(C12<>0,(C12-E12)/C12,0)".Replace("12", "{0}").Replace(",", ListSeparator), 3, True, False)
                    ' The flag chooses between 1-G/E (the share saved) and the plain ratio G/E,
                    ' and the column's % format is added or removed to match.
                    If DisplayOptions.GetFlag(FL.NegotiationAsPercent) Then
                        CorrectFormula(worksheet, nbrows, firstrow, "= IF(E12<>0,IF(G12<>E12,1-G12/E12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator), 5, True, False)
                        If Not worksheet.Cells(firstrow, 5).NumberFormat.EndsWith("%") Then
                            ' Adds % before each section separator and at the end, applied to the
                            ' whole column using the first data row's format. With ";" as
                            ' separator, "0.00;-0.00" becomes "0.00%;-0.00%".
                            worksheet.Cells(0, 5).EntireColumn.NumberFormat = worksheet.Cells(firstrow, 5).NumberFormat.Replace(";", "%;") & "%"
                        End If
                    Else
                        CorrectFormula(worksheet, nbrows, firstrow, "=IF(E12<>0,IF(G12<>E12,G12/E12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator), 5, True, False)
                        If worksheet.Cells(firstrow, 5).NumberFormat.EndsWith("%") Then
                            ' Undoes the % suffix: "0.00%;-0.00%" becomes "0.00;-0.00%" after
                            ' Replace and "0.00;-0.00" after TrimEnd.
                            worksheet.Cells(0, 5).EntireColumn.NumberFormat = worksheet.Cells(firstrow, 5).NumberFormat.Replace("%;", ";").TrimEnd("%"c)
                        End If
                    End If
                    ' The "{1}" placeholder is left for CorrectFormula, and the $ before it
                    ' anchors that row, so every row divides by the same cell.
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(G${1}<>0,G12/G${1},0)".Replace("12", "{0}").Replace(",", ListSeparator), 7, True, False)
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(K${1}<>0,K12/K${1},0)".Replace("12", "{0}").Replace(",", ListSeparator), 11, True, False)
                    If AlsoSumfields Then
                        ' MaxViews is used here as a column index.
                        CorrectFormula(worksheet, nbrows, firstrow, "=J12*G12".Replace("12", "{0}").Replace(",", ListSeparator), MaxViews, False, False)
                    End If
                Case "WORKFORCE"
                    Dim curRows As Integer = 0
                    Dim curName As String = ""
                    ' Takes the first sheet whose IV2 marker is CURRENCIES; its name and row count
                    ' set the lookup range.
                    For Each ws As IWorksheet In CType(worksheet, ISheet).Workbook.Worksheets
                        If ws.Cells("IV2").Text = "CURRENCIES" Then
                            curName = CType(ws, ISheet).Name
                            curRows = GetNbOfRows(ws)
                            Exit For
                        End If
                    Next ws
                    ' Without a CURRENCIES sheet, column 6 is left as it is while the other
                    ' columns are still corrected.
                    If curName <> "" Then
                        ' Passing "{0}" as the first format argument keeps the row placeholder for
                        ' CorrectFormula; for a sheet named Cur with 5 rows the range becomes
                        ' Cur!$A$12:$C$17, and an empty F cell yields 0.
                        Dim s = String.Format("=IF(D12<>0,IF(F12<>"""",VLOOKUP(F12,{1}!$A${2}:$C${3},3,FALSE)*E12/D12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator), "{0}", curName, 12, 12 + curRows)
                        CorrectFormula(worksheet, nbrows, firstrow, s, 6, False, True)
                    End If
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(D12<>0,I12/D12,0)".Replace("12", "{0}").Replace(",", ListSeparator), 7, False, False)
                    ' Same percent-or-ratio toggle as on MATERIAL sheets, applied to column 9.
                    If DisplayOptions.GetFlag(FL.EfficiencyAsPercent) Then
                        CorrectFormula(worksheet, nbrows, firstrow, "=IF(I12<>0,IF(L12<>I12,1-L12/I12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator), 9, True, False)
                        If Not worksheet.Cells(firstrow, 9).NumberFormat.EndsWith("%") Then
                            worksheet.Cells(0, 9).EntireColumn.NumberFormat = worksheet.Cells(firstrow, 9).NumberFormat.Replace(";", "%;") & "%"
                        End If
                    Else
                        CorrectFormula(worksheet, nbrows, firstrow, "=IF(I12<>0,IF(L12<>I12,L12/I12,0),0)".Replace("12", "{0}").Replace(",", ListSeparator), 9, True, False)
                        If worksheet.Cells(firstrow, 9).NumberFormat.EndsWith("%") Then
                            worksheet.Cells(0, 9).EntireColumn.NumberFormat = worksheet.Cells(firstrow, 9).NumberFormat.Replace("%;", ";").TrimEnd("%"c)
                        End If
                    End If
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(D12<>0,L12/D12,0)".Replace("12", "{0}").Replace(",", ListSeparator), MaxViews, False, False)
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF($L${1}<>0,L12/$L${1},0)".Replace("12", "{0}").Replace(",", ListSeparator), 12, True, False)
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(N${1}<>0,N12/N${1},0)".Replace("12", "{0}").Replace(",", ListSeparator), 14, True, False)
                    CorrectFormula(worksheet, nbrows, firstrow, "=G12*Q12".Replace("12", "{0}").Replace(",", ListSeparator), 17, False, False)
                    CorrectFormula(worksheet, nbrows, firstrow, "=IF(S${1}<>0,S12/S${1},0)".Replace("12", "{0}").Replace(",", ListSeparator), 19, True, False)
                    If AlsoSumfields Then
                        CorrectFormula(worksheet, nbrows, firstrow, "=L12*G12".Replace("12", "{0}").Replace(",", ListSeparator), 13, False, False)
                        CorrectFormula(worksheet, nbrows, firstrow, "=Q12*N12".Replace("12", "{0}").Replace(",", ListSeparator), 18, False, False)
                    End If
                Case "TIMEFRAMEW"
                    Dim curRows As Integer = 0
                    Dim curName As String = ""
                    For Each ws As IWorksheet In CType(worksheet, ISheet).Workbook.Worksheets
                        If ws.Cells("IV2").Text = "CURRENCIES" Then
                            curName = CType(ws, ISheet).Name
                            curRows = GetNbOfRows(ws)
                            Exit For
                        End If
                    Next ws
                    ' Exit Select leaves the case early; the Finally block still restores
                    ' protection.
                    If curName = "" Then Exit Select
                    ' CInt rounds to the nearest integer; for a last non-removable column of 20,
                    ' nbfixedviews = CInt(9/3) = 3, colid = 18 and lastTEVcol = 15, so the
                    ' multiplier column is the one after 15, named by Num2Column.
                    Dim nbfixedviews As Integer = CInt((GetLastNonRemovableColumn(worksheet) - 11) / 3)
                    Dim colid As Integer = 12 + nbfixedviews * 2
                    Dim lastTEVcol As Integer = 12 + nbfixedviews
                    ' This template uses ";" and converts it after formatting, so the lookup range
                    ' ends at row 12 + curRows.
                    Dim imptext = CStr(String.Format("=IF($D12<>0;IF(ISTEXT($E12);" &
                                                     "VLOOKUP($E12;{0}!$A$12:$C${2};3;FALSE)*M12/$D12;0);0)*{1}12",
                                                     curName, Num2Column(lastTEVcol + 1), 12 + curRows)).Replace(";", ListSeparator)
                    ' Zero-based row 11 is sheet row 12, the row the template refers to; copying
                    ' it across shifts the relative M and multiplier references by column, while
                    ' the $-anchored D and E columns stay fixed.
                    worksheet.Cells(11, colid).Formula = imptext
                    worksheet.Cells(11, colid).Copy(worksheet.Cells(11, colid + 1, 11, colid + nbfixedviews - 1), PasteType.All, PasteOperation.None, False, False)
                Case "FAMILIES", "MANUFACTURERS", "SUPPLIERS", "USER DEFINED FIELDS"
                    ' done in two steps
                    Dim setOfFields As New Dictionary(Of String, ColInfoStruct)
                    Dim nboflastcol As Integer = GetLastColumn(worksheet)
                    For col As Integer = 0 To nboflastcol
                        ' Only columns with an empty cell in zero-based row 8 are considered, and
                        ' their header text in row 7 is the key into VarColsMinutes.
                        If worksheet.Cells(8, col).Text = "" Then
                            Dim FieldHeader As String = worksheet.Cells(7, col).Text
                            If VarColsMinutes.ContainsKey(FieldHeader) Then
                                Dim colInfo As ColumnDefiner = VarColsMinutes(FieldHeader)
                                If colInfo.SetOfFields <> "" Then
                                    If Not setOfFields.ContainsKey(colInfo.SetOfFields) Then
                                        Dim ca As New ColInfoStruct
                                        ca.SetOfField = colInfo.SetOfFields
                                        setOfFields.Add(colInfo.SetOfFields, ca)
                                    End If
                                    Dim cs = setOfFields(colInfo.SetOfFields)
                                    ' Every entry gets a non-null CoefficientCols here, which the
                                    ' second pass relies on when it enumerates the keys.
                                    If cs.CoefficientCols Is Nothing Then
                                        cs.CoefficientCols = New Dictionary(Of Integer, String)
                                    End If
                                    Select Case colInfo.HardColumnName
                                        Case "CoefficientMT", "CoefficientMTPct", "CoefficientWF", "CoefficientWFPct", "Rebate"
                                            cs.CoefficientCols.Add(col, colInfo.HardColumnName)
                                        Case "PublicCost"
                                            ' Zero means not found yet, so the leftmost column of
                                            ' each role wins; a role in column 0 cannot be told
                                            ' apart from an unset one.
                                            If cs.ColPublicCost = 0 Then
                                                cs.ColPublicCost = col
                                            End If
                                        Case "CostAfterRebate"
                                            If cs.ColCostAfterRebate = 0 Then
                                                cs.ColCostAfterRebate = col
                                            End If
                                        Case "TotalMaterial"
                                            If cs.ColTotalCost = 0 Then
                                                cs.ColTotalCost = col
                                            End If
                                        Case "GrossTime"
                                            If cs.ColGrossTime = 0 Then
                                                cs.ColGrossTime = col
                                            End If
                                        Case "TotalTime"
                                            If cs.ColTotalTime = 0 Then
                                                cs.ColTotalTime = col
                                            End If
                                    End Select
                                    ' Stores the updated cs back under its set name, so the next
                                    ' column of the same set starts from the filled values.
                                    setOfFields(colInfo.SetOfFields) = cs
                                End If
                            End If
                        End If
                    Next col
                    ' Second step: runs only after every role column is known, because a
                    ' coefficient column may come before its source columns; a role never found is
                    ' passed as column 0.
                    For Each csInfo In setOfFields.Values
                        For Each col As Integer In csInfo.CoefficientCols.Keys
                            Select Case csInfo.CoefficientCols(col)
                                Case "CoefficientMT"
                                    FillCoefficientFormulas(worksheet, nbrows, firstrow, col, csInfo.ColCostAfterRebate, csInfo.ColTotalCost, False)
                                Case "CoefficientMTPct"
                                    FillCoefficientFormulas(worksheet, nbrows, firstrow, col, csInfo.ColCostAfterRebate, csInfo.ColTotalCost, True)
                                Case "CoefficientWF"
                                    FillCoefficientFormulas(worksheet, nbrows, firstrow, col, csInfo.ColGrossTime, csInfo.ColTotalTime, False)
                                Case "CoefficientWFPct"
                                    FillCoefficientFormulas(worksheet, nbrows, firstrow, col, csInfo.ColGrossTime, csInfo.ColTotalTime, True)
                                Case "Rebate"
                                    ' Rebate is expressed as a percentage derived from the public
                                    ' cost and the cost after rebate of the same set.
                                    FillCoefficientFormulas(worksheet, nbrows, firstrow, col, csInfo.ColPublicCost, csInfo.ColCostAfterRebate, True)
                            End Select
                        Next col
                    Next
                Case "CURRENCIES"
                    Dim nboflastcol As Integer = GetLastColumn(worksheet)
                    For curView As Integer = 0 To 2
                        ' The three views are stacked with nbrows + 3 rows each; for nbrows = 5
                        ' they start at zero-based rows 11, 19 and 27.
                        firstrow = 11 + curView * (nbrows + 3)
                        Dim lastrow As Integer = firstrow + nbrows  'first min (TEV) then Rate (TVQ) then sub (TVM)
                        Dim endSumRow As Integer = lastrow + 1
                        For col As Integer = 0 To nboflastcol
                            ' Only cells that already hold a SUM formula are rewritten, so other
                            ' total cells keep their formulas.
                            If worksheet.Cells(endSumRow, col).Formula.StartsWith("=SUM") Then
                                ' The +1 turns zero-based indexes into A1 row numbers, and + binds
                                ' tighter than &; for firstrow 11 and nbrows 5 the result is
                                ' =SUM(X12:X17) in row 18.
                                worksheet.Cells(endSumRow, col).Formula = "=SUM(" & GetColumnAsLetters(col) & firstrow + 1 & ":" & GetColumnAsLetters(col) & lastrow + 1 & ")"
                            End If
                        Next col
                    Next
            End Select
        Finally
            ' Runs after every case, after an Exit Select and after an exception, so a sheet
            ' protected on entry is never left unprotected.
            If locked Then
                worksheet.Protect("")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns off zero display on every sheet that IsUserSheet rejects; user sheets keep their own
    ''' setting.
    ''' </summary>
    Public Sub ensureNotZeroValuesDisplayedInNative(ByRef workbook As SpreadsheetGear.IWorkbook)
        For Each worksheet As IWorksheet In workbook.Sheets
            If Not IsUserSheet(worksheet) Then
                ' The property is written only when zeros are currently shown.
                If worksheet.WindowInfo.DisplayZeros Then
                    worksheet.WindowInfo.DisplayZeros = False
                End If
            End If
        Next
    End Sub

End Class
End Namespace

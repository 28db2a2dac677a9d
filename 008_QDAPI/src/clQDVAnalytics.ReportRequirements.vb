' Answers what a report needs before it runs: which estimate fields depend on selling prices,
' whether a report uses report-only columns, and which flags a report declares. Two report forms
' are read: report files loaded as StiReport, where flags are dictionary variables and columns
' belong to the "WBSdata" data source, and Excel workbooks, where flags are defined names and
' columns are the header row of the "{WBSData}" sheet. GetFlagsFromReport loads a file and
' delegates to the two variable checks. The Excel helpers report failure through an error string
' rather than by throwing.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports GemBox.Spreadsheet
Imports Newtonsoft.Json
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports LorsaTro.Common
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary

Namespace QDAPI
Partial Public Class clQDVAnalytics

    ''' <summary>
    ''' Picks the estimate fields whose values move with selling prices. The prefix tests compare
    ''' raw keys against lowercased prefixes, so a key only matches if its prefix is already
    ''' lowercase. Each key is added at most once, because the branches are exclusive and the
    ''' wildcard loop exits on its first hit.
    ''' </summary>
    Public Shared Function ListToPredictTheUseOfSellingPrices(ListOfAvailableFieldsInEstimate As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo), MinuteFieldsSellingPriceDependent As List(Of String)) As List(Of String)
        ' Fragments matched anywhere inside a lowercased global-variable key, despite the "prefix"
        ' name; a repeated entry changes nothing because of the early exit.
        Dim WildCardPrefixes As New List(Of String)
        WildCardPrefixes.Add("_CompensatedInMinutes".ToLower)
        WildCardPrefixes.Add("_CompensatedInWBS".ToLower)
        WildCardPrefixes.Add("_CompensationFactorInMinutes".ToLower)
        WildCardPrefixes.Add("_Diff_Target_Value".ToLower)
        WildCardPrefixes.Add("_DiffInducedByForcedMinutes".ToLower)
        WildCardPrefixes.Add("_DiffInducedByForcedWBS".ToLower)
        WildCardPrefixes.Add("_CompensatedInMinutes".ToLower)
        WildCardPrefixes.Add("_CompensatedInMinutes".ToLower)
        WildCardPrefixes.Add("_CompensatedInMinutes".ToLower)

        Dim FieldsToUse As New List(Of String)
        For Each CurFIeldKVP In ListOfAvailableFieldsInEstimate
            If CurFIeldKVP.Key.StartsWith("{Minutes}".ToLower) Then
                ' Strips the 9-character "{minutes}" prefix, e.g. "{minutes}cost_x" gives
                ' "cost_x". This remainder is lowercased before lookup, so
                ' MinuteFieldsSellingPriceDependent must hold lowercase names to match.
                Dim RMNNOPP = CurFIeldKVP.Key.Substring("{Minutes}".Length)
                If MinuteFieldsSellingPriceDependent.Contains(RMNNOPP.ToLower) Then
                    FieldsToUse.Add(CurFIeldKVP.Key)
                End If
            ElseIf CurFIeldKVP.Key.StartsWith("{Wbs}".ToLower) Then
                ' Any WBS key containing "selling", "wbs_incidence", "wbs_marketcoeff" or
                ' "wbs_resultingfactor" in any case is kept; other WBS keys are ignored.
                If CurFIeldKVP.Key.ToLower.Contains("Selling".ToLower) Then
                    FieldsToUse.Add(CurFIeldKVP.Key)
                ElseIf CurFIeldKVP.Key.ToLower.Contains("WBS_Incidence".ToLower) Then
                    FieldsToUse.Add(CurFIeldKVP.Key)
                ElseIf CurFIeldKVP.Key.ToLower.Contains("WBS_MarketCoeff".ToLower) Then
                    FieldsToUse.Add(CurFIeldKVP.Key)
                ElseIf CurFIeldKVP.Key.ToLower.Contains("WBS_ResultingFactor".ToLower) Then
                    FieldsToUse.Add(CurFIeldKVP.Key)
                End If
            ElseIf CurFIeldKVP.Key.StartsWith("{GlobalVariables}".ToLower) Then
                ' A global variable qualifies either by containing "selling" or by containing one
                ' of the wildcard fragments.
                If CurFIeldKVP.Key.ToLower.Contains("selling") Then
                    FieldsToUse.Add(CurFIeldKVP.Key)
                Else
                    Dim CurFieldKey = CurFIeldKVP.Key.ToLower
                    For Each CurElmt In WildCardPrefixes
                        If CurFieldKey.Contains(CurElmt) Then
                            FieldsToUse.Add(CurFIeldKVP.Key)
                            Exit For
                        End If
                    Next
                End If
            End If

        Next
        Return FieldsToUse
    End Function


    ''' <summary>
    ''' True as soon as any user column of the first "WBSdata" source, matched in any case, is in
    ''' the report-only list. The list must hold lowercase names.
    ''' </summary>
    Public Shared Function DoesReportContainReportOnlyColumns(Report As StiReport, ColumnsWhichAreReportOnly As List(Of String)) As Boolean
        ' An empty list cannot match, so the data sources are not scanned at all.
        If ColumnsWhichAreReportOnly.Count > 0 Then
            For Each CurDataSource As StiDataSource In Report.Dictionary.DataSources
                If CurDataSource.Name.ToLower = "WBSdata".ToLower Then
                    For Each CurDtaCol As StiDataColumn In CurDataSource.Columns
                        ' Bookkeeping columns and underscore-prefixed columns are never treated as
                        ' report-only, even if listed.
                        If Not (CurDtaCol.Name.ToLower = "Source estimate name".ToLower Or CurDtaCol.Name.ToLower = "Source estimate version".ToLower Or CurDtaCol.Name.ToLower = "TaskIndex".ToLower Or CurDtaCol.Name.ToLower = "ID".ToLower) Then
                            If Not CurDtaCol.Name.StartsWith("_") Then
                                If ColumnsWhichAreReportOnly.Contains(CurDtaCol.Name.ToLower) Then
                                    Return True
                                End If
                            End If
                        End If
                    Next
                    ' Only the first matching data source is examined.
                    Exit For
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Loads a report file and returns its two flags under fixed keys. The Finally block disposes
    ''' the report even after the Return, so callers get plain values and no live report.
    ''' </summary>
    Public Shared Function GetFlagsFromReport(FullPathToReport As String) As Dictionary(Of String, Object)
        Dim Report As New StiReport
        Try
            ' The script language is set before Load.
            Report.ScriptLanguage = StiReportLanguageType.VB
            Report.Load(FullPathToReport)
            Dim FlagsToReturn As New Dictionary(Of String, Object)
            FlagsToReturn.Add("RequiresAccurateSellingPrices", DoesReportRequiresAccurateSellingPrices(Report))
            FlagsToReturn.Add("GroupsMustBeCollapsed", DoesReportRequiresCollapsedGroups(Report))
            Return FlagsToReturn
        Finally
            Report.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Defaults to True; only a "_NeedsAccurateSellingPrices" variable whose value reads "no" in
    ''' any case turns it off. Any other value stops the search and keeps True, and so does a
    ''' missing or null variables collection.
    ''' </summary>
    Public Shared Function DoesReportRequiresAccurateSellingPrices(Report As StiReport) As Boolean
        If Not IsNothing(Report.Dictionary.Variables) Then
            For Each CurVariable As StiVariable In Report.Dictionary.Variables
                If CurVariable.Name.ToLower = "_NeedsAccurateSellingPrices".ToLower Then
                    If CurVariable.Value.ToString.ToLower = "no" Then
                        Return False
                    Else
                        Exit For
                    End If
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Mirror of the selling-price check with the opposite default. It returns True only when
    ''' "_NeedsCollapsedGroups" reads "yes", so a missing variable or any other value gives False.
    ''' </summary>
    Public Shared Function DoesReportRequiresCollapsedGroups(Report As StiReport) As Boolean
        If Not IsNothing(Report.Dictionary.Variables) Then
            For Each CurVariable As StiVariable In Report.Dictionary.Variables
                If CurVariable.Name.ToLower = "_NeedsCollapsedGroups".ToLower Then
                    If CurVariable.Value.ToString.ToLower = "yes" Then
                        Return True
                    Else
                        Exit For
                    End If
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Excel counterpart of DoesReportContainReportOnlyColumns. A False result is ambiguous:
    ''' callers must check ErrorMessage, which is non-empty only when loading or scanning threw.
    ''' </summary>
    Public Shared Function DoesExcelReportContainReportOnlyColumns(TheReportFileName As String, ColumnsWhichAreReportOnly As List(Of String), ByRef ErrorMessage As String) As Boolean
        ErrorMessage = ""
        Try
            SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
            Dim ef As ExcelFile = ExcelFile.Load(TheReportFileName)
            For Each CurWs In ef.Worksheets
                ' Every sheet named "{wbsdata}" in any case is scanned, not just the first.
                If CurWs.Name.ToLower = "{WBSData}".ToLower Then
                    Dim TheRange As CellRange = CurWs.GetUsedCellRange(False)
                    If Not IsNothing(TheRange) Then
                        For CurColIndex As Integer = 0 To TheRange.LastColumnIndex
                            ' Column headers are read from row 0 only, across the used range, so a
                            ' header beyond the used range is not seen.
                            Dim CurCell As ExcelCell = CurWs.Cells(0, CurColIndex)
                            If Not IsNothing(CurCell.Value) Then
                                Dim CellText As String = CurCell.StringValue.ToString
                                ' The same exclusions as the report check: bookkeeping headers and
                                ' underscore-prefixed headers never count.
                                If Not (CellText.ToLower = "Source estimate name".ToLower Or CellText.ToLower = "Source estimate version".ToLower Or CellText.ToLower = "TaskIndex".ToLower Or CellText.ToLower = "ID".ToLower) Then
                                    If Not CellText.StartsWith("_") Then
                                        If ColumnsWhichAreReportOnly.Contains(CellText.ToLower) Then
                                            Return True
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

            Next
            Return False
        Catch ex As Exception
            ErrorMessage = "Cannot check it some ReportOnly columns exist!" + vbCrLf + vbCrLf + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the three control names from an Excel workbook into the ByRef arguments. Returns "" on
    ''' success or an error message on failure.
    ''' </summary>
    Public Shared Function GetFieldsReservedNamesInExcelReport(TheReportFileName As String, ByRef MustUseCollapsedGroups As Boolean, ByRef NeedsAccurateSellingPrices As Boolean, ByRef InitialMacroInvokedByQDV As String) As String
        Try
            SpreadsheetInfo.SetLicense("YOUR-GEMBOX-SPREADSHEET-LICENSE-KEY")
            Dim ef As ExcelFile = ExcelFile.Load(TheReportFileName)

            ' The defaults are set only after a successful load, so if loading fails the ByRef
            ' values keep whatever the caller passed in.
            MustUseCollapsedGroups = False
            NeedsAccurateSellingPrices = True
            For Each CurName As DefinedName In ef.DefinedNames
                If CurName.Name.ToLower = "_NeedsCollapsedGroups".ToLower Then
                    Try
                        ' A defined name's value is formula text and keeps its quotes, so the
                        ' comparison is against the quoted string; a value of "Yes" in quotes
                        ' matches, a bare Yes does not.
                        If CurName.Value.ToString.ToLower = """YES""".ToLower Then
                            MustUseCollapsedGroups = True
                        End If
                        ' Continue For skips the remaining name checks once a name has been
                        ' handled; a failed read leaves the flag at its default.
                        Continue For
                    Catch
                        Continue For
                    End Try
                End If
                If CurName.Name.ToLower = "_NeedsAccurateSellingPrices".ToLower Then
                    Try
                        If CurName.Value.ToString.ToLower = """NO""".ToLower Then
                            NeedsAccurateSellingPrices = False
                        End If
                        Continue For
                    Catch
                        Continue For
                    End Try
                End If
                If CurName.Name.ToLower = "_InitialMacroInvokedByQDV".ToLower Then
                    Try
                        ' An empty quoted string clears the macro name; anything else is stored
                        ' with every quote removed and trimmed. If the name is absent,
                        ' InitialMacroInvokedByQDV is left untouched.
                        If CurName.Value.ToString.ToLower <> """""".ToLower Then
                            InitialMacroInvokedByQDV = CurName.Value.ToString.Replace("""", "").Trim
                        Else
                            InitialMacroInvokedByQDV = ""
                        End If

                    Catch : End Try
                End If
            Next
        Catch ex As Exception
            Return "Cannot read names in Excel report!" + vbCrLf + vbCrLf + ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Turns the field dictionary from GetFieldsRequestedByExcelReport into API field descriptors.
    ''' </summary>
    Public Shared Function GetFieldsRequestedByExcelReportForAPI(FullPathToReport As String) As List(Of Qdv.CommonApi.FieldForQdvFldConfigFile)
        Dim Dic = GetFieldsRequestedByExcelReport(FullPathToReport, False, True, "", Nothing, Nothing, Nothing)
        Dim ListOfFieldsToCalculate As New List(Of Qdv.CommonApi.FieldForQdvFldConfigFile)

        For Each CurElmtKVP In Dic
            Dim OneFldToCalculate As New Qdv.CommonApi.FieldForQdvFldConfigFile
            'Determining Side
            Dim AmbiguousSide As String = Split(CurElmtKVP.Key, "}")(0).ToLower
            If AmbiguousSide = "{wbs".ToLower Then
                OneFldToCalculate.FieldMnemonicOrSheetName = CurElmtKVP.Value.Mnemonic
                OneFldToCalculate.SourceOfField = Qdv.CommonApi.TypeOfFldConfig.WBS
                OneFldToCalculate.UseEightLevels = CurElmtKVP.Value.MustSplitInto8Levels
                ListOfFieldsToCalculate.Add(OneFldToCalculate)
            ElseIf AmbiguousSide = "{minutes".ToLower Then
                OneFldToCalculate.FieldMnemonicOrSheetName = CurElmtKVP.Value.Mnemonic
                OneFldToCalculate.SourceOfField = Qdv.CommonApi.TypeOfFldConfig.Minutes
                OneFldToCalculate.UseEightLevels = CurElmtKVP.Value.MustSplitInto8Levels
                ListOfFieldsToCalculate.Add(OneFldToCalculate)

            ElseIf AmbiguousSide = "{RangesFromOverhead".ToLower Then
                OneFldToCalculate.FieldMnemonicOrSheetName = CurElmtKVP.Value.Mnemonic
                ' Only WBS and Minutes fields carry the eight-level split flag; overhead ranges
                ' and global variables always get False.
                OneFldToCalculate.SourceOfField = Qdv.CommonApi.TypeOfFldConfig.DefinedInDevOverhead
                OneFldToCalculate.UseEightLevels = False
                ListOfFieldsToCalculate.Add(OneFldToCalculate)

            ElseIf AmbiguousSide = "{globalvariables".ToLower Then
                OneFldToCalculate.FieldMnemonicOrSheetName = CurElmtKVP.Value.Mnemonic
                OneFldToCalculate.SourceOfField = Qdv.CommonApi.TypeOfFldConfig.OverheadGlobalVariable
                OneFldToCalculate.UseEightLevels = False
                ListOfFieldsToCalculate.Add(OneFldToCalculate)


            End If
        Next
        Return ListOfFieldsToCalculate
    End Function

End Class
End Namespace

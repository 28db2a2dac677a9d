' Resolves English display names for overhead named ranges and builds the list of fields that a
' Stimulsoft report needs, for use through the API. The two shared functions are independent of
' each other. The field lookup loads the report file, takes the requested columns from
' GetFieldsRequestedByReport, and keeps only keys whose prefix matches one of four sources. Each
' kept key becomes one FieldForQdvFldConfigFile.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Vml.Office
Imports DocumentFormat.OpenXml.Wordprocessing
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports QdvReportEng
Imports Qdv.CommonApi
Imports QdvXLAddIn
Imports Stimulsoft.Base.Drawing
Imports SpreadsheetGear
Imports QdvSpreadSheetInterop
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.ComTypes
Imports LorsaTro.Common.Commandes
Imports Gantt
Imports System.Windows.Forms
Imports SpreadsheetGear.Charts
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Shapes
Imports System.Xml.Serialization

Namespace QDAPI
Partial Public Class clQDVAnalytics
    ''' <summary>
    ''' Built-in kinds get fixed English labels. User kinds and any kind not listed get the range's
    ''' own sheet name. List box, material, time frame and workforce kinds take the trimmed text of
    ''' cell IV4 on the worksheet that RefersToRange points to.
    ''' </summary>
    Public Shared Function GetEnglishNativeNames(TheRange As OverheadNamedRange) As String
        Dim SheetName As String = ""
        Select Case TheRange.KindOfSheet
            Case clQDVAnalytics.KindOfOverheadSheet.User
                SheetName = TheRange.SheetName 'Case of a user sheet.
            Case clQDVAnalytics.KindOfOverheadSheet.CashData
                SheetName = "Cash data"
            Case clQDVAnalytics.KindOfOverheadSheet.Currencies
                SheetName = "Currencies"
            ' Families, suppliers, manufacturers and user defined fields share this outer branch,
            ' and the inner Select gives each of them its own label.
            Case clQDVAnalytics.KindOfOverheadSheet.Families, clQDVAnalytics.KindOfOverheadSheet.Suppliers, clQDVAnalytics.KindOfOverheadSheet.Manufacturers, clQDVAnalytics.KindOfOverheadSheet.UserDefinedFields
                Select Case TheRange.KindOfSheet
                    Case KindOfOverheadSheet.Families
                        SheetName = "Families"
                    Case KindOfOverheadSheet.Suppliers
                        SheetName = "Suppliers"
                    Case KindOfOverheadSheet.Manufacturers
                        SheetName = "Manufacturers"
                    Case KindOfOverheadSheet.UserDefinedFields
                        SheetName = "User Defined Fields"
                End Select
            Case clQDVAnalytics.KindOfOverheadSheet.ListBox
                ' Unlike the fixed labels, this branch and the ones that read IV4 below need
                ' RefersToRange and its worksheet to be available.
                SheetName = TheRange.RefersToRange.Worksheet.Cells("IV4").Text.Trim ''Listbox' data
            Case clQDVAnalytics.KindOfOverheadSheet.Material
                SheetName = TheRange.RefersToRange.Worksheet.Cells("IV4").Text.Trim ''Materials' data
            Case clQDVAnalytics.KindOfOverheadSheet.Planner
                SheetName = "Planner data"
            Case clQDVAnalytics.KindOfOverheadSheet.TimeFrameM
                SheetName = TheRange.RefersToRange.Worksheet.Cells("IV4").Text.Trim
            Case clQDVAnalytics.KindOfOverheadSheet.TimeFrameW
                SheetName = TheRange.RefersToRange.Worksheet.Cells("IV4").Text.Trim
            Case clQDVAnalytics.KindOfOverheadSheet.Workforce
                SheetName = TheRange.RefersToRange.Worksheet.Cells("IV4").Text.Trim  ''Manpowers' data
            Case clQDVAnalytics.KindOfOverheadSheet.CustomColumns
                SheetName = "Custom Columns"
            ' A kind with no case of its own falls back to the range's sheet name, the same result
            ' as the User case.
            Case Else
                SheetName = TheRange.SheetName ''User' data
        End Select
        Return SheetName
    End Function
    ''' <summary>
    ''' Keys with any prefix other than wbs, minutes, RangesFromOverhead or globalvariables are
    ''' dropped and add nothing to the result.
    ''' </summary>
    Public Shared Function GetFieldsRequestedByStimulsoftReportForAPI(FullPathToReport As String) As List(Of qdv.commonapi.FieldForQdvFldConfigFile)
        Dim Icol As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo)
        Dim LastMnemonic As String = Nothing

        ' The script language is set to VB on the report object before the file is loaded into it.
        Dim prjReport As New Stimulsoft.Report.StiReport
        prjReport.ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.Vb
        prjReport.Load(FullPathToReport)

        '5.6.37 on NOV 03, 2020
        Icol = clQDVAnalytics.GetFieldsRequestedByReport(prjReport, LastMnemonic, Nothing, Nothing)
        'End of 5.6.37 on NOV 03, 2020

        Dim rtnList As New List(Of qdv.commonapi.FieldForQdvFldConfigFile)

        For Each IE As KeyValuePair(Of String, clQDVAnalytics.ReturnedColumnInfo) In Icol

            Dim TheField As New qdv.commonapi.FieldForQdvFldConfigFile
            ' The prefix is the key text before the first "}". For example, key "{WBS}Code" gives
            ' "{WBS", and after lowercasing that matches "{wbs", so matching ignores case. A key
            ' with no "}" uses its whole text as the prefix.
            LastMnemonic = Split(IE.Key, "}")(0)

            Select Case LastMnemonic.ToLower
                Case "{wbs".ToLower
                    ' SourceOfField tells the API where to read the mnemonic. Both the wbs and
                    ' minutes cases copy the report's MustSplitInto8Levels flag.
                    TheField.FieldMnemonicOrSheetName = IE.Value.Mnemonic 'Removed brackets on 5.0.359
                    TheField.SourceOfField = qdv.commonapi.TypeOfFldConfig.enmQDVMccProperty
                    TheField.UseEightLevels = IE.Value.MustSplitInto8Levels
                    rtnList.Add(TheField)

                Case "{minutes".ToLower
                    TheField.FieldMnemonicOrSheetName = IE.Value.Mnemonic  'Removed brackets on 5.0.359
                    TheField.SourceOfField = qdv.commonapi.TypeOfFldConfig.enmBOQDetailCellName
                    TheField.UseEightLevels = IE.Value.MustSplitInto8Levels
                    rtnList.Add(TheField)

                Case "{RangesFromOverhead".ToLower
                    TheField.FieldMnemonicOrSheetName = IE.Value.Mnemonic  'Removed brackets on 5.0.359
                    TheField.SourceOfField = qdv.commonapi.TypeOfFldConfig.enmOverheadRange
                    ' Overhead ranges and global variables always set UseEightLevels to False,
                    ' whatever the report's column info says.
                    TheField.UseEightLevels = False
                    rtnList.Add(TheField)


                Case "{globalvariables".ToLower
                    TheField.FieldMnemonicOrSheetName = IE.Value.Mnemonic 'No brackets
                    TheField.SourceOfField = qdv.commonapi.TypeOfFldConfig.enmGlobalVariable
                    TheField.UseEightLevels = False
                    rtnList.Add(TheField)
            End Select

        Next

        ' Items come out in the dictionary's enumeration order, and the list is empty when no key
        ' matches.
        Return rtnList


    End Function

End Class
End Namespace

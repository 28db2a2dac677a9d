Imports Stimulsoft.Report
Imports Stimulsoft.Base
Imports Stimulsoft.Report.Design
Imports Stimulsoft.Report.Styles
Imports Stimulsoft.Report.Dictionary
Imports DocumentFormat.OpenXml
Imports System.Data.OleDb
Imports System.Math
Imports SpreadsheetGear
Imports EidClass
Imports System.Data.SQLite
Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.XtraEditors

Namespace QDAPI
Partial Public Class clQDVAnalytics

    Private Shared Function AtLeastOneFieldFromSheet(ByRef ReallyUsedFields As System.Collections.Generic.List(Of String), ByVal SheetName As String) As Boolean
        ' Returns True as soon as one entry starts with the sheet name and a "|". Only the sheet
        ' name is lowercased here, so entries must already be lowercase to match. The "|" keeps
        ' "sheet1" from matching "sheet10|x". An empty list gives False.
        SheetName = SheetName.ToLower()
        For Each S As String In ReallyUsedFields
            If S.StartsWith(SheetName & "|") = True Then Return True
        Next
        Return False
    End Function

    Public Shared Sub SetLanguageForStimulsoftUserInterface(Optional ByVal LanguageCode As String = "")
		'It is useless to do that when we launch a debugging session of Lorsatro. 
		'Anyway, at least allowing this sub to run when debugging would delay each launch of the Stimulsoft report designer.
		If Diagnostics.Debugger.IsAttached = True Then
			Exit Sub
		End If

		' Any code that is not exactly two characters, including the empty default, falls back to
		' "EN".
		If LanguageCode.Length <> 2 Then
			LanguageCode = "EN"
		End If
		' If no localization file exists for the code, nothing is loaded and the designer keeps
		' its current language.
		If System.IO.File.Exists(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\DesignerLocalization\" & LanguageCode & ".xml") Then
			StiOptions.Localization.Load(LorsaTro.Common.CommonUtility.ApplicationStartupPath() & "\DesignerLocalization\" & LanguageCode & ".xml")
		End If
    End Sub

	Private Structure ColInfoForExport
        Dim WbsId As Integer
        Dim Mnemonic As String
        Dim Name As String
        Dim Type As FieldFormat
        Dim Position As Integer
        'MustSplitInto8Levels : indiquers whether the column must be split into 8 levels, depending on the WBS codes (like 01.02.00.03.04...)
        Dim NumberOfPeriods As Integer
        Dim MustSplitInto8Levels As Boolean
		Dim IsSellingPriceDependent As Boolean
		Dim IsASumField As Boolean
		Dim IsAFreeListFromOverhead As Boolean
        Dim IsASetOfFieldsListFromOverhead As Boolean
        Dim IsATimeFrameSetOfField As Boolean
    End Structure

    Public Structure ColumnInfo
        Dim ColumnMnemonic As String
        Dim ColumnName As String
        Dim ParentName As String
        Dim FieldFormatMinutes As Qdv.CommonApi.FieldFormat
        Dim FieldFormatWBS As Common.TypeOfBoQColumn
        Dim KeyForWBS As Integer
        Dim HasPotentiallyAStructure As Boolean
        Dim ReportOnlyField As Boolean
        Dim IsASumField As Boolean
        Dim IsASetOfFieldsListFromOverhead As Boolean
        Dim IsAFreeListFromOverhead As Boolean
        Dim IsATimeFrameSetOfField As Boolean
	End Structure

    ''' <summary>
    ''' NotDefined is -1, so the others run ANumeric = 0, AText = 1, ADate = 2, ABoolean = 3.
    ''' </summary>
    Public Enum FieldFormat
        NotDefined = -1
        ANumeric
        AText
        ADate
        ABoolean
    End Enum

    Public Structure ItemDataSourceInfo
        Dim FullFileName As String
        Dim SourceEstimate As String
        Dim Version As String
        Dim HeadItem As String
        Dim DateOfIssue As DateTime
    End Structure

    ''' <summary>
    ''' Values follow declaration order from None = 0 to User = 16, so inserting a member shifts
    ''' every later value.
    ''' </summary>
    Public Enum KindOfOverheadSheet
        None = 0
        Currencies
        Material
        Workforce
        TimeFrameM
        TimeFrameW
        Families
        Planner
        CashData
        Manufacturers
        Suppliers
        UserDefinedFields
        CustomColumns
        ListBox
        Names
        WBS
        User
        Unknown = None
    End Enum

    Public Structure OverheadNamedRange
        Dim Name As String
        Dim RefersToRange As IRange
        Dim SheetName As String
        Dim KindOfSheet As KindOfOverheadSheet
        Dim LocalizedSheetName As String
    End Structure

    Private Structure PlannerDataTaskSplit
        Dim RowInPlannerDataSheet As Integer
        Dim FractionInFirstMonth As Double
        Dim FractionInLastMonth As Double
        Dim NumberOfMonths As Integer
        Dim Curve As String
		Dim StartingDate As DateTime
		Dim Description As String
    End Structure

    Public Structure ReturnedColumnInfo
        Dim Mnemonic As String
        Dim DisplayedName As String
		Dim Format As clQDVAnalytics.FieldFormat
		Dim MustSplitInto8Levels As Boolean
		Dim IsSellingPriceDependent As Boolean
		Dim IsASumField As Boolean
	End Structure

	Private Structure TaskInGanttSheet
		Dim RowInGanttSheet As Integer
		Dim UniqueIDinGanttSheet As String
		Dim DescriptionInGanttSheet As String
	End Structure

	Private Structure TheTreeDicoData
		Dim Mnemonic As String
		Dim FullName As String
	End Structure

	Public Structure SelectedFieldsStatus
		Dim ID As String
		Dim UseEightLevels As Boolean
	End Structure



End Class


'*********************************************************************************************************************************************************************************************************************************************
'StimulsoftReportDesigner : a class just used as a common point to launch (create an instance of) the Stimulsoft designer, in such a way that we can just share the license key given by Stimulsoft.

Public Class StimulsoftReportDesigner

	Public Sub New()
		StiLicense.Key = "YOUR_STIMULSOFT_LICENSE_KEY"

	End Sub

	Public Sub LaunchBlankReportDesigner(ByVal MyAPI As Common, Optional ByVal DataFileToConnect As String = "")
		'We use this sub to open the Designer without any predefined report ; the user should create his report from scratch, including his own data source(s).

		Try
			' The code is uppercased so it matches file names such as "EN.xml". A Nothing code
			' would throw here and end in the message box below.
			clQDVAnalytics.SetLanguageForStimulsoftUserInterface(MyAPI.CommonSettings.UserInterfaceLanguageCode.ToUpper)

			Dim MyReport As New StiReport
			MyReport.ScriptLanguage = StiReportLanguageType.VB
			' With no file given, the report starts without a data source and the user adds his
			' own.
			If DataFileToConnect <> "" Then
				' connect this file to the report.
				Dim MyDatabase As New StiExcelDatabase
				MyDatabase.PathData = DataFileToConnect
				MyDatabase.Name = "QDV"
				MyDatabase.Alias = "QDV"
				MyReport.Dictionary.Databases.Add(MyDatabase)
				' Fills the report dictionary from the workbook so its data is listed when the
				' designer opens.
				MyReport.Dictionary.Synchronize()
			End If

			MyReport.Design(False)

		Catch e As Exception
			MsgBox(My.Resources.CannotOpenBlankDesigner & vbNewLine & vbNewLine & e.Message, MsgBoxStyle.Exclamation, My.Resources.CannotOpenDesigner)
		End Try
	End Sub


End Class


End Namespace

' Builds one catalogue of every field a caller can pick from an estimate by merging three sources
' in turn: minutes columns, WBS columns and the global variables of the given version. Each source
' entry becomes a ReturnedColumnInfo holding a mnemonic, a display name, one of four simplified
' formats (boolean, date, numeric, text) and a sum flag. Each entry is stored under a lowercase
' key prefixed by its source. The minutes dictionary is fetched first and kept, because WBS
' columns of the Field kind take their format from the matching minutes column, while WBS user
' columns are typed by reading the workbook.
Imports SpreadsheetGear
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports System.Transactions
Imports EidClass

Namespace QDAPI
Partial Public Class clQDVAnalytics

    ''' <summary>
    ''' Keys are lowercased with the prefixes "{minutes}", "{wbs}" and "{globalvariables}", so
    ''' sources cannot collide with each other. Dictionary.Add throws ArgumentException if two
    ''' entries of one source end up with the same lowercased key, for example mnemonics differing
    ''' only in case.
    ''' </summary>
    Public Function GetAllAvailableFieldsInEstimate(ByRef WBSWorkbook As IWorkbook, TheVersion As Integer) As Dictionary(Of String, ReturnedColumnInfo)

        Dim RetValue As New Dictionary(Of String, ReturnedColumnInfo)
        '------------------------------------------------------------------------------------------------
        Dim DicOfColsInMinutes As Dictionary(Of String, ColumnInfo) = GetAvailableFieldsInMinutes()
        For Each _ColInfo As ColumnInfo In DicOfColsInMinutes.Values

            Dim TheInfo As New ReturnedColumnInfo
            TheInfo.Mnemonic = _ColInfo.ColumnMnemonic
            ' Parent and column names are joined with " / " and trimmed, then the character U+2462
            ' is appended when the column may hold a structure; parent "Costs" and column "Labor"
            ' give "Costs / Labor".
            TheInfo.DisplayedName = (_ColInfo.ParentName & " / " & _ColInfo.ColumnName).Trim & If(_ColInfo.HasPotentiallyAStructure, " " & ChrW(&H2462), "")

            ' All list kinds collapse to text and the GUID kind to numeric; a minutes format not
            ' named here leaves Format at its default value.
            Select Case _ColInfo.FieldFormatMinutes
                Case Qdv.CommonApi.FieldFormat.FFBool
                    TheInfo.Format = FieldFormat.ABoolean
                Case Qdv.CommonApi.FieldFormat.FFDate
                    TheInfo.Format = FieldFormat.ADate
                Case Qdv.CommonApi.FieldFormat.FFNum
                    TheInfo.Format = FieldFormat.ANumeric
                Case Qdv.CommonApi.FieldFormat.FFTexte
                    TheInfo.Format = FieldFormat.AText
                Case Qdv.CommonApi.FieldFormat.FFNumGUID
                    TheInfo.Format = FieldFormat.ANumeric
                Case Qdv.CommonApi.FieldFormat.FFListeTextePartage
                    TheInfo.Format = FieldFormat.AText
                Case Qdv.CommonApi.FieldFormat.FFListeExclusive
                    TheInfo.Format = FieldFormat.AText
                Case Qdv.CommonApi.FieldFormat.FFListeInclusive
                    TheInfo.Format = FieldFormat.AText
                Case Qdv.CommonApi.FieldFormat.FFListeNumPartage
                    TheInfo.Format = FieldFormat.AText
            End Select
            TheInfo.IsASumField = _ColInfo.IsASumField
            ' No branch of this method ever sets this flag to True.
            TheInfo.MustSplitInto8Levels = False

            ' A minutes mnemonic "Qty" is stored under the key "{minutes}qty".
            RetValue.Add(("{Minutes}" & _ColInfo.ColumnMnemonic).ToLower, TheInfo)
        Next
        '================================================================================================
        '------------------------------------------------------------------------------------------------
        Dim DicOfColsInWBS As Dictionary(Of String, ColumnInfo) = GetAvailableFieldsInWBS()
        For Each _ColInfo As ColumnInfo In DicOfColsInWBS.Values

            Dim TheInfo As New ReturnedColumnInfo
            ' The WBS column key is embedded so the same mnemonic in different WBS columns stays
            ' distinct: key 5 with "WBS_Item" gives "_5_WBS_Item", later stored as
            ' "{wbs}_5_wbs_item".
            TheInfo.Mnemonic = "_" & _ColInfo.KeyForWBS.ToString & "_" & _ColInfo.ColumnMnemonic
            TheInfo.DisplayedName = _ColInfo.ColumnName

            Select Case _ColInfo.FieldFormatWBS
                Case Common.TypeOfBoQColumn.Condensed
                    ' Condensed columns are typed from fixed mnemonic lists; a condensed mnemonic
                    ' in neither list keeps the default format.
                    Select Case _ColInfo.ColumnMnemonic

                        Case "WBS_Item", "WBS_Description", "WBS_Unit"
                            TheInfo.Format = FieldFormat.AText                          'format Text

                        Case "WBS_Quantity", "WBS_CostPerUnit", "WBS_CostTotal", "WBS_Incidence",
                             "WBS_SellingPriceBeforeCoeffPerUnit", "WBS_SellingPriceBeforeCoeffTotal",
                             "WBS_MarketCoeff1", "WBS_MarketCoeff2", "WBS_MarketCoeff3", "WBS_MarketCoeff4", "WBS_MarketCoeff5",
                             "WBS_ResultingFactor",
                             "WBS_SellingPricePerunit", "WBS_SellingPriceTotal", "WBS_Incidence2",
                             "WBS_CalculatedSellingPricePerUnit", "WBS_CalculatedSellingPriceTotal"
                            TheInfo.Format = FieldFormat.ANumeric

                    End Select
                Case Common.TypeOfBoQColumn.Field
                    ' The lookup uses the raw, unprefixed mnemonic against the minutes dictionary
                    ' fetched above; a missing key or a Nothing entry falls back to text.
                    If DicOfColsInMinutes.ContainsKey(_ColInfo.ColumnMnemonic) Then
                        Dim TheColInfo As ColumnInfo = DicOfColsInMinutes.Item(_ColInfo.ColumnMnemonic)
                        If Not IsNothing(TheColInfo) Then
                            Select Case TheColInfo.FieldFormatMinutes
                                Case Qdv.CommonApi.FieldFormat.FFBool
                                    TheInfo.Format = FieldFormat.ABoolean
                                Case Qdv.CommonApi.FieldFormat.FFDate
                                    TheInfo.Format = FieldFormat.ADate
                                Case Qdv.CommonApi.FieldFormat.FFNum
                                    TheInfo.Format = FieldFormat.ANumeric
                                Case Qdv.CommonApi.FieldFormat.FFTexte
                                    TheInfo.Format = FieldFormat.AText
                                Case Qdv.CommonApi.FieldFormat.FFNumGUID
                                    TheInfo.Format = FieldFormat.ANumeric
                                Case Qdv.CommonApi.FieldFormat.FFListeTextePartage
                                    TheInfo.Format = FieldFormat.AText
                                Case Qdv.CommonApi.FieldFormat.FFListeExclusive
                                    TheInfo.Format = FieldFormat.AText
                                Case Qdv.CommonApi.FieldFormat.FFListeInclusive
                                    TheInfo.Format = FieldFormat.AText
                                Case Qdv.CommonApi.FieldFormat.FFListeNumPartage
                                    TheInfo.Format = FieldFormat.AText
                            End Select
                        Else
                            TheInfo.Format = FieldFormat.AText
                        End If
                    Else
                        TheInfo.Format = FieldFormat.AText
                    End If
                Case Common.TypeOfBoQColumn.User
                    ' User columns carry no declared type, so the workbook column at KeyForWBS is
                    ' examined and the column is numeric only when IsNumericInColumn reports it
                    ' so.
                    If IsNumericInColumn(WBSWorkbook, _ColInfo.KeyForWBS) Then
                        TheInfo.Format = FieldFormat.ANumeric
                    Else
                        TheInfo.Format = FieldFormat.AText
                    End If
            End Select
            ' The sum flag is copied from the source column for both minutes and WBS entries.
            TheInfo.IsASumField = _ColInfo.IsASumField
            TheInfo.MustSplitInto8Levels = False

            RetValue.Add(("{Wbs}" & TheInfo.Mnemonic).ToLower, TheInfo)
        Next
        '================================================================================================
        '------------------------------------------------------------------------------------------------
        Dim Dic_GlobVar As Dictionary(Of String, Estimate.GlobalVarInfo) = GetGlobalVariables(TheVersion)
        ' Global variables keep their dictionary key as the mnemonic and their variable name as
        ' the display name.
        For Each fi As KeyValuePair(Of String, Estimate.GlobalVarInfo) In Dic_GlobVar
            Dim TheInfo As New ReturnedColumnInfo
            TheInfo.Mnemonic = fi.Key
            TheInfo.DisplayedName = fi.Value.VarName
            Select Case fi.Value.VarType
                Case Estimate.EGlobalVarType.TypeNumeric
                    TheInfo.Format = FieldFormat.ANumeric
                Case Estimate.EGlobalVarType.TypeDate
                    TheInfo.Format = FieldFormat.ADate
                Case Estimate.EGlobalVarType.TypeString
                    TheInfo.Format = FieldFormat.AText
                ' Any variable type other than numeric, date or string is treated as text.
                Case Else
                    TheInfo.Format = FieldFormat.AText
            End Select
            ' Global variables are always single values, so they are never marked as sum fields
            ' here.
            TheInfo.IsASumField = False
            TheInfo.MustSplitInto8Levels = False

            ' A variable key "Rate" would be stored as "{globalvariables}rate".
            RetValue.Add(("{GlobalVariables}" & fi.Key).ToLower, TheInfo)
        Next
        '================================================================================================
        Return RetValue
    End Function


End Class

End Namespace

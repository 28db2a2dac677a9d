' Works out which estimate columns a Stimulsoft report actually reads, and returns them keyed by
' lowercased paths such as "{wbs}...", "{minutes}...", "{globalvariables}..." or
' "{rangesfromoverhead}...". GetFieldsRequestedByReport first collects every "datasource|field"
' pair the report uses, leaving out virtual sources. It then walks the report's data sources and
' maps each requested column to a path and a ReturnedColumnInfo. When a catalog of fields
' available in the estimate is passed, a requested WBSData, Global_Variables or Ignored_Items
' column that the catalog lacks is reported through MissingColumn, and the whole call returns
' Nothing. Without a catalog, entries are built from the column names alone. Level-style columns
' are noted along the way and flagged for splitting into 8 levels in a last pass.
Imports System.IO
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Components
Imports LorsaTro.Common

Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports System.Security.Cryptography
Imports ChilkatDotNet4
Imports System.Transactions
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices

Namespace QDAPI
Partial Public Class clQDVAnalytics
#Region "Manage reports"
    ''' <summary>
    ''' Returns a dictionary keyed by lowercased paths, or Nothing when a required column is
    ''' missing, in which case MissingColumn names it. MissingColumn must come in empty: any
    ''' non-empty value stops the data source loop after its first pass, and the function returns
    ''' Nothing. Passing Nothing for ListOfAvailableFieldsInEstimate skips every availability check
    ''' and builds entries from column names. NamedRangesInOverhead plays the same role for NR_
    ''' sources.
    ''' </summary>
    Public Shared Function GetFieldsRequestedByReport(Report As StiReport, Optional ByRef MissingColumn As String = "", Optional ListOfAvailableFieldsInEstimate As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo) = Nothing, Optional NamedRangesInOverhead As List(Of OverheadNamedRange) = Nothing) As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo)
        Dim lHashtable As Hashtable


        ' Keys of the returned table are the names of data sources the report uses. Each value is
        ' enumerated below as DictionaryEntry items whose keys are the field names.
        lHashtable = Stimulsoft.Report.Dictionary.StiDataSourceHelper.GetUsedDataSourcesNames(Report)


        ' Holds lowercased "datasource|field" strings, e.g. "wbsdata|_zone_level_1_". Every later
        ' branch tests membership here, so columns the report never reads are skipped.
        Dim lListOfDataRequestedInReport As List(Of String) = New List(Of String)

        For Each UsedDatasource As System.Collections.DictionaryEntry In lHashtable


            'Test if datasource is datasource or variable
            Dim b As Boolean = False
            ' The first data source whose name matches, ignoring case, decides the outcome. A
            ' StiVirtualSource sets b, and its fields are ignored. Any other kind stops the search
            ' with b still False. A used name with no matching data source also leaves b False, so
            ' its fields are recorded too.
            For Each DS As Stimulsoft.Report.Dictionary.StiDataSource In Report.Dictionary.DataSources
                If DS.Name.ToLower = UsedDatasource.Key.ToString.ToLower Then
                    If TypeOf DS Is Stimulsoft.Report.Dictionary.StiVirtualSource Then
                        b = True
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next
            If b = False Then
                For Each Field As System.Collections.DictionaryEntry In UsedDatasource.Value
                    Dim lTst As String
                    lTst = UsedDatasource.Key.ToString.ToLower & "|" & Field.Key.ToString.ToLower
                    ' Duplicate pairs are dropped, so the list holds each field once.
                    If lListOfDataRequestedInReport.Contains(lTst) = False Then
                        lListOfDataRequestedInReport.Add(UsedDatasource.Key.ToString.ToLower & "|" & Field.Key.ToString.ToLower)

                    End If
                Next

            End If
        Next


        'Set exact datasource table and column

        Dim lDicoColumnsFound As New Dictionary(Of String, ReturnedColumnInfo)
        ' Collects lowercased level paths (e.g. "{wbs}_zone", "{minutes}cost"). Their entries get
        ' MustSplitInto8Levels = True after the loop; all other entries end with False.
        Dim lListOfLevelsAdded As New List(Of String)
        ' Only data sources named WBSData, Global_Variables or Ignored_Items, or starting with TF_
        ' or NR_, add entries. Information and any other name are passed over.
        For Each DS As Stimulsoft.Report.Dictionary.StiDataSource In Report.Dictionary.DataSources
            Dim lDsName As String = DS.Name.ToLower

            If lDsName = "WBSData".ToLower Then
                ' Within WBSData, a leading underscore sends a column to the {wbs} family and any
                ' other name to {minutes}. Every requested-list test still uses the "wbsdata|"
                ' prefix, because all of these columns live in this one data source.
                For Each Col As Stimulsoft.Report.Dictionary.StiDataColumn In DS.Columns
                    'loop all wbs datasources

                    If Col.Name.ToLower <> "Source estimate name".ToLower _
                            AndAlso Col.Name.ToLower <> "Source estimate version".ToLower _
                            AndAlso Col.Name.ToLower <> "TaskIndex".ToLower _
                           AndAlso Col.Name.ToLower <> "ID".ToLower _
                            AndAlso Col.Name.ToLower <> "Shape_Of_Minute_Row".ToLower Then

                        ' lPath and lRci are filled by one branch below. A branch that meets a
                        ' requested column missing from the catalog sets MissingColumn and leaves
                        ' the column loop instead.
                        Dim lRci As ReturnedColumnInfo = New ReturnedColumnInfo
                        Dim lPath As String = ""
                        If Col.Name.StartsWith("_") Then
                            'first character contains _ : indicates a column from WBS information to pick

                            'Test if _lxxx_ exists in field name. If only this column added to estimate, appear in datasource
                            'Then reference to column lxxx
                            If ListOfAvailableFieldsInEstimate Is Nothing OrElse ListOfAvailableFieldsInEstimate.ContainsKey(("{Wbs}" & Col.Name).ToLower) = False Then

                                ' Suffix patterns are tried only when no catalog was passed or the
                                ' catalog lacks the full "{wbs}" name. The "_Level_", "_BRANCH_"
                                ' and "_GLOBAL_" tests ignore case, require a trailing "_", and
                                ' run in that order, so a name containing two markers takes the
                                ' first.
                                If Col.Name.ToLower.Contains("_Level_".ToLower) AndAlso Col.Name.EndsWith("_") Then

                                    ' Unused columns move on to the next column without touching
                                    ' MissingColumn. A report may therefore hold unavailable
                                    ' columns as long as it does not read them.
                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If

                                    ' InStr is 1-based, so Left(name, lPos - 1) keeps the text
                                    ' before the marker. For "_Zone_Level_3_", lPos is 6, the
                                    ' prefix is "_Zone" and the path is "{wbs}_zone". All level
                                    ' columns with one prefix share this path.
                                    Dim lPos As Integer = InStr(Col.Name.ToLower, "_Level_".ToLower)
                                    Dim lLevel As String = ("{Wbs}" & Strings.Left(Col.Name, lPos - 1)).ToLower
                                    Dim lLevelOriginal As String = Strings.Left(Col.Name, lPos - 1)
                                    ' The path is listed before the catalog check. If that check
                                    ' fails the function returns Nothing, so the list only matters
                                    ' on success.
                                    If lListOfLevelsAdded.Contains(lLevel.ToLower) = False Then
                                        lListOfLevelsAdded.Add(lLevel.ToLower)
                                    End If

                                    lPath = lLevel

                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                            lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                        Else
                                            ' MissingColumn gets the prefix without the path
                                            ' marker, e.g. "_Zone". Exit For leaves the column
                                            ' loop, and the MissingColumn test after the data
                                            ' source branches then leaves the data source loop.
                                            MissingColumn = lLevelOriginal

                                            Exit For
                                        End If
                                    Else
                                        ' Without a catalog the entry is built from the prefix.
                                        ' The True set here is cleared when the entry is stored
                                        ' below and restored by the level pass at the end.
                                        lRci.Mnemonic = lLevelOriginal
                                        lRci.MustSplitInto8Levels = True
                                        lRci.DisplayedName = lLevelOriginal
                                    End If


                                ElseIf Col.Name.ToLower.Contains("_BRANCH_".ToLower) AndAlso Col.Name.EndsWith("_") Then

                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If

                                    ' Same prefix extraction as for levels, e.g. "_Area_BRANCH_"
                                    ' gives "{wbs}_area". Branch paths are not put in the level
                                    ' list, so their flag stays False.
                                    Dim lPos As Integer = InStr(Col.Name.ToLower, "_BRANCH_".ToLower)
                                    Dim lPRj As String = ("{Wbs}" & Strings.Left(Col.Name, lPos - 1)).ToLower
                                    Dim lPRjOriginal As String = Strings.Left(Col.Name, lPos - 1)
                                    lPath = lPRj
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                            lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                        Else
                                            MissingColumn = lPRjOriginal
                                            Exit For
                                        End If
                                    Else
                                        lRci.Mnemonic = lPRjOriginal
                                        lRci.MustSplitInto8Levels = False
                                        lRci.DisplayedName = lPRjOriginal
                                    End If


                                ElseIf Col.Name.ToLower.Contains("_GLOBAL_".ToLower) AndAlso Col.Name.EndsWith("_") Then

                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If
                                    ' Global columns map to "{wbs}" plus the text before
                                    ' "_GLOBAL_". They are also kept out of the level list.
                                    Dim lPos As Integer = InStr(Col.Name.ToLower, "_GLOBAL_".ToLower)
                                    Dim lFi As String = ("{Wbs}" & Strings.Left(Col.Name, lPos - 1)).ToLower
                                    Dim lFiOriginal As String = Strings.Left(Col.Name, lPos - 1)

                                    lPath = lFi
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                            lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                        Else
                                            MissingColumn = lFiOriginal
                                            Exit For
                                        End If
                                    Else
                                        lRci.Mnemonic = lFiOriginal
                                        lRci.MustSplitInto8Levels = False
                                        lRci.DisplayedName = lFiOriginal
                                    End If
                                Else
                                    ' An underscore column that matches no pattern is accepted
                                    ' only without a catalog, as "{wbs}" plus the full name. With
                                    ' a catalog it is reported with the InWBS resource text
                                    ' appended.
                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        MissingColumn = Col.Name & " " & My.Resources.InWBS
                                        Exit For
                                    Else
                                        lPath = ("{Wbs}" & Col.Name).ToLower
                                        lRci.Mnemonic = Col.Name
                                        lRci.MustSplitInto8Levels = False
                                        lRci.DisplayedName = Col.Name
                                    End If

                                End If


                            Else
                                ' Reached only when a catalog was passed and holds "{wbs}" plus
                                ' the full column name, so the column maps directly.
                                If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                    Continue For
                                End If
                                lPath = ("{Wbs}" & Col.Name).ToLower
                                If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                    If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                        lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                    Else
                                        MissingColumn = Col.Name
                                        Exit For
                                    End If
                                Else
                                    lRci.Mnemonic = Col.Name
                                    lRci.MustSplitInto8Levels = False
                                    lRci.DisplayedName = Col.Name
                                End If
                            End If

                        Else
                            'second character not found: standard Minutes/Task/Section datasource

                            'Test if _lxxx_ exists in field name. If only this column added to estimate, appear in datasource
                            'Then reference to column lxxx
                            If ListOfAvailableFieldsInEstimate Is Nothing OrElse ListOfAvailableFieldsInEstimate.ContainsKey(("{Minutes}" & Col.Name).ToLower) = False Then

                                ' Same pattern routing for {minutes} columns, with an extra
                                ' "_Descr_" suffix case tried after "_GLOBAL_".
                                If Col.Name.ToLower.Contains("_Level_".ToLower) AndAlso Col.Name.EndsWith("_") Then

                                    ' A level description column maps to the same path as its
                                    ' level column. "Cost_Descr_Level_2_" gives lPos 5 and prefix
                                    ' "Cost", just as "Cost_Level_2_" does, so both land on
                                    ' "{minutes}cost".
                                    If Col.Name.ToLower.Contains("_Descr_Level_".ToLower) Then
                                        If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                            Continue For
                                        End If
                                        Dim lPos As Integer = InStr(Col.Name.ToLower, "_Descr_Level_".ToLower)
                                        Dim lLevel As String = ("{Minutes}" & Col.Name.Substring(0, lPos - 1)).ToLower
                                        Dim lLevelOriginal As String = Col.Name.Substring(0, lPos - 1)
                                        If lListOfLevelsAdded.Contains(lLevel.ToLower) = False Then
                                            lListOfLevelsAdded.Add(lLevel.ToLower)
                                        End If

                                        lPath = lLevel


                                        If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                            If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                                lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                            Else
                                                MissingColumn = lLevelOriginal
                                                Exit For
                                            End If
                                        Else
                                            lRci.Mnemonic = lLevelOriginal
                                            lRci.MustSplitInto8Levels = True
                                            lRci.DisplayedName = lLevelOriginal
                                        End If

                                    Else
                                        If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                            Continue For
                                        End If
                                        ' For "Cost_Level_2_", lPos is 5 and the path is
                                        ' "{minutes}cost". The level list is shared with the {wbs}
                                        ' branch, but the two families never collide because their
                                        ' prefixes differ.
                                        Dim lPos As Integer = InStr(Col.Name.ToLower, "_Level_".ToLower)
                                        Dim lLevel As String = ("{Minutes}" & Strings.Left(Col.Name, lPos - 1)).ToLower
                                        Dim lLevelOriginal As String = Strings.Left(Col.Name, lPos - 1)

                                        If lListOfLevelsAdded.Contains(lLevel.ToLower) = False Then
                                            lListOfLevelsAdded.Add(lLevel.ToLower)
                                        End If

                                        lPath = lLevel
                                        If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                            If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) Then
                                                lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                            Else
                                                MissingColumn = lLevelOriginal
                                                Exit For
                                            End If
                                        Else
                                            lRci.Mnemonic = lLevelOriginal
                                            lRci.MustSplitInto8Levels = True
                                            lRci.DisplayedName = lLevelOriginal
                                        End If
                                    End If

                                ElseIf Col.Name.ToLower.Contains("_BRANCH_".ToLower) AndAlso Col.Name.EndsWith("_") Then

                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If

                                    ' Branch columns use the text before "_BRANCH_" as mnemonic
                                    ' and path suffix, and stay out of the level list.
                                    Dim lPos As Integer = InStr(Col.Name.ToLower, "_BRANCH_".ToLower)
                                    Dim lBRj As String = ("{Minutes}" & Strings.Left(Col.Name, lPos - 1)).ToLower
                                    Dim lBRjOriginal As String = Strings.Left(Col.Name, lPos - 1)
                                    lPath = lBRj
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                            lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                        Else
                                            MissingColumn = lBRjOriginal
                                            Exit For
                                        End If
                                    Else
                                        lRci.Mnemonic = lBRjOriginal
                                        lRci.MustSplitInto8Levels = False
                                        lRci.DisplayedName = lBRjOriginal
                                    End If


                                ElseIf Col.Name.ToLower.Contains("_GLOBAL_".ToLower) AndAlso Col.Name.EndsWith("_") Then

                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If

                                    Dim lPos As Integer = InStr(Col.Name.ToLower, "_GLOBAL_".ToLower)
                                    Dim lGlob As String = ("{Minutes}" & Strings.Left(Col.Name, lPos - 1)).ToLower
                                    Dim lGlobOriginal As String = Strings.Left(Col.Name, lPos - 1)
                                    lPath = lGlob
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                            lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                        Else
                                            MissingColumn = lGlobOriginal
                                            Exit For
                                        End If
                                    Else
                                        ' The True set here does not survive. This path is not put
                                        ' in the level list, so the flag is cleared when the entry
                                        ' is stored below.
                                        lRci.Mnemonic = lGlobOriginal
                                        lRci.MustSplitInto8Levels = True
                                        lRci.DisplayedName = lGlobOriginal
                                    End If

                                ElseIf Col.Name.ToLower.EndsWith("_Descr_".ToLower) Then

                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If

                                    ' 7 is the length of "_Descr_", so "Cost_Descr_" becomes
                                    ' "Cost" with path "{minutes}cost". The "_Level_" test runs
                                    ' first, so "Cost_Descr_Level_1_" never reaches this branch.
                                    Dim lDesc As String = ("{Minutes}" & Col.Name.Substring(0, Col.Name.Length - 7)).ToLower
                                    Dim lDescOriginal As String = Col.Name.Substring(0, Col.Name.Length - 7)
                                    lPath = lDesc
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                            lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                        Else
                                            MissingColumn = lDescOriginal
                                            Exit For
                                        End If
                                    Else
                                        lRci.Mnemonic = lDescOriginal
                                        lRci.MustSplitInto8Levels = False
                                        lRci.DisplayedName = lDescOriginal
                                    End If


                                Else
                                    ' Unmatched non-underscore columns follow the same rule as
                                    ' unmatched {wbs} ones. They are kept by full name without a
                                    ' catalog, and reported with the InWBS text when a catalog is
                                    ' passed.
                                    If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                        Continue For
                                    End If
                                    If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                        MissingColumn = Col.Name & " " & My.Resources.InWBS
                                        Exit For
                                    Else
                                        lPath = ("{Minutes}" & Col.Name).ToLower
                                        lRci.Mnemonic = Col.Name
                                        lRci.MustSplitInto8Levels = False
                                        lRci.DisplayedName = Col.Name
                                    End If
                                End If

                            Else
                                If lListOfDataRequestedInReport.Contains("WBSData".ToLower & "|" & Col.Name.ToLower) = False Then
                                    Continue For
                                End If
                                ' Direct match: the catalog already holds "{minutes}" plus the
                                ' full column name.
                                lPath = ("{Minutes}" & Col.Name).ToLower
                                If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                    If ListOfAvailableFieldsInEstimate.ContainsKey(lPath) = True Then
                                        lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                                    Else
                                        MissingColumn = Col.Name
                                        Exit For
                                    End If
                                Else
                                    lRci.Mnemonic = Col.Name
                                    lRci.MustSplitInto8Levels = False
                                    lRci.DisplayedName = Col.Name
                                End If
                            End If
                        End If


                        ' Only the first column mapped to a path is stored. The level columns of
                        ' one prefix, or a level column and its description column, therefore
                        ' yield one entry. The flag is cleared here and set again only for paths
                        ' in the level list.
                        If lDicoColumnsFound.ContainsKey(lPath) = False Then
                            lRci.MustSplitInto8Levels = False
                            lDicoColumnsFound.Add(lPath, lRci)
                        End If

                    End If
                Next

            ElseIf lDsName = "Global_Variables".ToLower Then
                ' Global variables map one to one to "{globalvariables}" plus the column name, and
                ' only for requested columns.
                For Each Col As Stimulsoft.Report.Dictionary.StiDataColumn In DS.Columns
                    'loop all Global_Variables datasources

                    If Col.Name.ToLower <> "Source estimate name".ToLower _
                            AndAlso Col.Name.ToLower <> "Source estimate version".ToLower _
                            AndAlso lListOfDataRequestedInReport.Contains("Global_Variables".ToLower & "|" & Col.Name.ToLower) = True Then

                        ' With a catalog, a requested variable the catalog lacks is reported with
                        ' the InGlobalVariables text, which ends the search.
                        If ListOfAvailableFieldsInEstimate Is Nothing = False AndAlso ListOfAvailableFieldsInEstimate.ContainsKey(("{GlobalVariables}" & Col.Name).ToLower) = False Then
                            MissingColumn = Col.Name & " " & My.Resources.InGlobalVariables
                            Exit For
                        End If

                        Dim lRci As ReturnedColumnInfo = New ReturnedColumnInfo
                        If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                            ' The catalog entry is taken as is, except that its flag is forced to
                            ' False below.
                            lRci = ListOfAvailableFieldsInEstimate.Item(("{GlobalVariables}" & Col.Name).ToLower)
                        Else
                            lRci.Mnemonic = Col.Name
                            lRci.DisplayedName = Col.Name
                        End If

                        lRci.MustSplitInto8Levels = False
                        lDicoColumnsFound.Add(("{GlobalVariables}" & Col.Name).ToLower, lRci)
                    End If

                Next


            ElseIf lDsName = "Ignored_Items".ToLower Then
                ' Ignored_Items uses the WBSData underscore rule ({wbs} versus {minutes}) but has
                ' no suffix patterns. With a catalog, each requested column must be present under
                ' its full name.
                For Each Col As Stimulsoft.Report.Dictionary.StiDataColumn In DS.Columns
                    'loop all Ignored_Items datasources
                    If Col.Name.ToLower <> "Source estimate name".ToLower _
                            AndAlso Col.Name.ToLower <> "Source estimate version".ToLower _
                            AndAlso Col.Name.ToLower <> "TaskIndex".ToLower _
                            AndAlso Col.Name.ToLower <> "ID".ToLower _
                            AndAlso lListOfDataRequestedInReport.Contains("Ignored_Items".ToLower & "|" & Col.Name.ToLower) Then

                        Dim lRci As ReturnedColumnInfo = New ReturnedColumnInfo
                        Dim lPath As String = ""
                        If Col.Name.StartsWith("_") Then
                            'first character contains _ : indicates a column from WBS information to pick

                            If ListOfAvailableFieldsInEstimate Is Nothing = False AndAlso ListOfAvailableFieldsInEstimate.ContainsKey(("{Wbs}" & Col.Name).ToLower) = False Then
                                ' Missing underscore columns carry the InWBS text; others carry
                                ' the InMinutes text.
                                MissingColumn = Col.Name & " " & My.Resources.InWBS
                                Exit For
                            End If


                            lPath = ("{Wbs}" & Col.Name).ToLower
                            If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                            Else
                                ' Without a catalog, mnemonic and displayed name are the whole
                                ' lowercased path, braces included, e.g. "{wbs}_zone". This
                                ' differs from the WBSData branch, which uses the bare column
                                ' name.
                                lRci.Mnemonic = lPath
                                lRci.MustSplitInto8Levels = False
                                lRci.DisplayedName = lPath
                            End If
                        Else
                            'second character not found: standard Minutes/Task/Section datasource
                            If ListOfAvailableFieldsInEstimate Is Nothing = False AndAlso ListOfAvailableFieldsInEstimate.ContainsKey(("{Minutes}" & Col.Name).ToLower) = False Then
                                MissingColumn = Col.Name & " " & My.Resources.InMinutes
                                Exit For
                            End If

                            lPath = ("{Minutes}" & Col.Name).ToLower
                            If ListOfAvailableFieldsInEstimate Is Nothing = False Then
                                lRci = ListOfAvailableFieldsInEstimate.Item(lPath)
                            Else
                                lRci.Mnemonic = lPath
                                lRci.MustSplitInto8Levels = False
                                lRci.DisplayedName = lPath
                            End If
                        End If

                        ' Same first-wins rule as for WBSData. Because lDicoColumnsFound is
                        ' shared, a path already stored from WBSData is not replaced.
                        If lDicoColumnsFound.ContainsKey(lPath) = False Then
                            lRci.MustSplitInto8Levels = False
                            lDicoColumnsFound.Add(lPath, lRci)
                        End If

                    End If
                Next


            ElseIf lDsName = "Information".ToLower Then
                'information datasource
            ElseIf DS.Name.ToLower.StartsWith("TF_".ToLower) Then

                'timing data source

                Dim lTfName As String = Mid(DS.Name, 4).ToString

                ' Timing sources are skipped when AtLeastOneFieldFromSheet returns False for the
                ' requested list and this data source name. lTfName is the data source name after
                ' its "TF_" prefix; Mid is 1-based and starts at the fourth character.
                If AtLeastOneFieldFromSheet(lListOfDataRequestedInReport, DS.Name) = False Then
                    Continue For
                End If

                Dim b As Boolean = False
                Dim lFound As Boolean = False
                Dim lMnemo As String = ""
                ' With a catalog, the timing source is matched against {minutes} entries by
                ' mnemonic, and the first match ends the search.
                If Not IsNothing(ListOfAvailableFieldsInEstimate) Then
                    For Each kvp As KeyValuePair(Of String, clQDVAnalytics.ReturnedColumnInfo) In ListOfAvailableFieldsInEstimate
                        If kvp.Key.ToLower.StartsWith("{Minutes}".ToLower) Then

                            ' Builds "TF_" plus the mnemonic, cut to 31 characters by padding with
                            ' spaces and trimming. A 40-character mnemonic keeps only its first 28
                            ' characters, so a data source named with that shortened form still
                            ' matches. The comparison below ignores case.
                            Dim lTfAlias2 As Object = ("TF_" & kvp.Value.Mnemonic & Space(31)).Substring(0, 31).Trim
                            lMnemo = kvp.Value.Mnemonic

                            'TF_ may be added, or not (Bug Journal 07-2023 n°48)
                            If ("TF_" & lTfName).ToLower = lTfAlias2.ToLower Then

                                'need to split original name to be able to show it in the menu
                                'will be used to display a more explicit name

                                'test if Timings Sheet fields are in DataSet list 
                                For Each str1 As String In lListOfDataRequestedInReport
                                    ' Requested entries look like "tf_<name>|<field>", so this
                                    ' prefix test shows whether the report reads any field of this
                                    ' timing source.
                                    If str1.StartsWith(("TF_" & lTfName).ToLower & "|") Then
                                        lFound = True
                                        Exit For
                                    End If
                                Next

                                If lFound Then
                                    ' A fresh entry copies four properties from the catalog entry.
                                    ' It is keyed by "{minutes}" plus the full mnemonic, not by
                                    ' the shortened data source name.
                                    Dim lRci2 As ReturnedColumnInfo = New ReturnedColumnInfo
                                    lRci2.Mnemonic = kvp.Value.Mnemonic
                                    lRci2.DisplayedName = kvp.Value.DisplayedName
                                    lRci2.Format = kvp.Value.Format
                                    lRci2.IsSellingPriceDependent = kvp.Value.IsSellingPriceDependent

                                    lRci2.MustSplitInto8Levels = False
                                    If lDicoColumnsFound.ContainsKey(("{Minutes}" & lMnemo).ToLower) = False Then
                                        lDicoColumnsFound.Add(("{Minutes}" & lMnemo).ToLower, lRci2)
                                    End If
                                End If

                                ' b records that a catalog entry matched, whether or not anything
                                ' was added.
                                b = True
                                Exit For

                            End If
                        End If
                    Next

                    If b = False AndAlso lFound = True Then
                        MissingColumn = lTfName & " " & My.Resources.InMinutes
                        Exit For
                    End If


                Else
                    'loaded QDI file, estimates are not loaded in Analytics so columns must not be checked

                    'need to split original name to be able to show it in the menu
                    'will be used to display a more explicit name
                    Dim lRci2 As ReturnedColumnInfo = New ReturnedColumnInfo
                    ' Without a catalog, an entry is added only when the name contains "_TotalC",
                    ' "_TotalT", "_RateO" or "_Input", tested in that order. Any other timing
                    ' source adds nothing.
                    lRci2.Mnemonic = lTfName
                    lRci2.DisplayedName = lTfName
                    lRci2.MustSplitInto8Levels = False

                    'changed 01.12.2023: reports with sub-timing sheets could not be opened
                    If lRci2.Mnemonic.ToLower.Contains("_TotalC".ToLower) Then

                        ' Substring(0, lPos) with the 1-based InStr position keeps the prefix plus
                        ' its underscore. "Sheet1_TotalCost" gives lPos 7, "Sheet1_", and mnemonic
                        ' "Sheet1_TotalCostPeriods" under key "{minutes}sheet1_totalcostperiods".
                        ' DisplayedName keeps the data source name.
                        Dim lPos As Integer = InStr(lRci2.Mnemonic.ToLower, "_TotalC".ToLower)
                        lRci2.Mnemonic = lRci2.Mnemonic.Substring(0, lPos) & "TotalCostPeriods"
                        lDicoColumnsFound.Add(("{Minutes}" & lRci2.Mnemonic).ToLower, lRci2)

                    ElseIf lRci2.Mnemonic.ToLower.Contains("_TotalT".ToLower) Then

                        Dim lPos As Integer = InStr(lRci2.Mnemonic.ToLower, "_TotalT".ToLower)
                        lRci2.Mnemonic = lRci2.Mnemonic.Substring(0, lPos) & "TotalTimePeriods"
                        lDicoColumnsFound.Add(("{Minutes}" & lRci2.Mnemonic).ToLower, lRci2)

                    ElseIf lRci2.Mnemonic.ToLower.Contains("_RateO".ToLower) Then

                        Dim lPos As Integer = InStr(lRci2.Mnemonic.ToLower, "_RateO".ToLower)
                        lRci2.Mnemonic = lRci2.Mnemonic.Substring(0, lPos) & "RateOrFactorPeriods"
                        lDicoColumnsFound.Add(("{Minutes}" & lRci2.Mnemonic).ToLower, lRci2)

                    ElseIf lRci2.Mnemonic.ToLower.Contains("_Input".ToLower) Then

                        Dim lPos As Integer = InStr(lRci2.Mnemonic.ToLower, "_Input".ToLower)
                        ' Same rebuild, e.g. "Sheet1_InputPerUnit" becomes
                        ' "Sheet1_InputPerUnitPeriods".
                        lRci2.Mnemonic = lRci2.Mnemonic.Substring(0, lPos) & "InputPerUnitPeriods"
                        lDicoColumnsFound.Add(("{Minutes}" & lRci2.Mnemonic).ToLower, lRci2)

                    End If
                End If

            ElseIf DS.Name.ToLower.StartsWith("NR_".ToLower) Then
                'named ranges from Overhead, we must keep the alias

                Dim lNrName As String = Mid(DS.Name, 4).ToString

                ' Named range sources are skipped unless the helper finds one of their fields in
                ' the requested list. lNrName is the data source name after "NR_".
                If AtLeastOneFieldFromSheet(lListOfDataRequestedInReport, DS.Name) = False Then
                    Continue For
                End If

                Dim b As Boolean = False
                Dim lFound As Boolean = False
                If Not IsNothing(NamedRangesInOverhead) Then

                    For Each Nr As OverheadNamedRange In NamedRangesInOverhead
                        ' As for timing sources, the candidate name is "NR_" plus the English
                        ' native name cut to 31 characters. lNrAlias keeps the full name for the
                        ' result key.
                        Dim lNamedRange = ("NR_" & GetEnglishNativeNames(Nr) & Space(31)).Substring(0, 31).Trim
                        Dim lNrAlias As String = GetEnglishNativeNames(Nr)
                        ' The comparison ignores case. A range already stored under its full alias
                        ' is not matched again.
                        If lNamedRange.ToLower = ("NR_" & lNrName).ToLower _
                                AndAlso lDicoColumnsFound.ContainsKey(("{RangesFromOverhead}" & lNrAlias).ToLower) = False Then

                            'test if Timings Sheet fields are in DataSet list 
                            For Each str1 As String In lListOfDataRequestedInReport
                                If str1.StartsWith(("NR_" & lNrName).ToLower & "|") Then
                                    lFound = True
                                    Exit For
                                End If
                            Next


                            If lFound Then
                                Dim lRci2 As ReturnedColumnInfo = New ReturnedColumnInfo
                                ' Mnemonic and displayed name come from the data source name,
                                ' which may be shortened, in lowercase. The key uses the full
                                ' alias.
                                lRci2.Mnemonic = lNrName.ToLower
                                lRci2.DisplayedName = lNrName.ToLower
                                lRci2.MustSplitInto8Levels = False
                                lDicoColumnsFound.Add(("{RangesFromOverhead}" & lNrAlias).ToLower, lRci2)
                            End If

                            ' The first matching range ends the search, whether or not it was
                            ' added.
                            b = True
                            Exit For

                        End If
                    Next

                    If b = False AndAlso lFound = True Then

                        MissingColumn = lNrName & " " & My.Resources.InOverhead
                        Exit For
                    End If
                Else
                    ' Without a range list, the entry comes from the data source name alone.
                    ' Substring(3) drops "NR_", so "NR_Margin" gives mnemonic "margin" and key
                    ' "{rangesfromoverhead}margin".
                    Dim lRci2 As ReturnedColumnInfo = New ReturnedColumnInfo
                    lRci2.Mnemonic = DS.Name.ToLower.Substring(3)
                    lRci2.DisplayedName = DS.Name.ToLower.Substring(3)
                    lRci2.MustSplitInto8Levels = False
                    lDicoColumnsFound.Add(("{RangesFromOverhead}" & DS.Name.Substring(3)).ToLower, lRci2)
                End If
            End If

            ' Stops scanning data sources as soon as any branch has set MissingColumn, or at once
            ' if it came in non-empty.
            If MissingColumn <> "" Then
                Exit For
            End If

        Next 'Loop datasource

        ' A missing column discards everything found so far.
        If MissingColumn <> "" Then
            Return Nothing
        End If

        'Level columns must be split into 8 levels
        Dim lDicoColumnsDesired As New Dictionary(Of String, ReturnedColumnInfo)
        ' Each listed level path present in the result gets MustSplitInto8Levels = True. The value
        ' is moved through lDicoColumnsDesired, removed and then added back, so the updated value
        ' is stored whether ReturnedColumnInfo is a class or a structure. Paths come from the list
        ' rather than the dictionary being changed, so removing entries inside this loop is
        ' allowed.
        For Each sStr2 As String In lListOfLevelsAdded
            If lDicoColumnsFound.ContainsKey(sStr2) Then
                Dim lRci2 As ReturnedColumnInfo = lDicoColumnsFound.Item(sStr2)
                lRci2.MustSplitInto8Levels = True
                lDicoColumnsDesired.Add(sStr2, lRci2)
                lDicoColumnsFound.Remove(sStr2)
            End If
        Next

        'Add level columns again
        For Each kvp1 As KeyValuePair(Of String, ReturnedColumnInfo) In lDicoColumnsDesired
            ' Re-adding cannot collide: each key was removed above, and the level list holds each
            ' path once.
            lDicoColumnsFound.Add(kvp1.Key, kvp1.Value)
        Next

        ' The result is empty, not Nothing, when the report reads no column that maps to a path.
        Return lDicoColumnsFound

    End Function

#End Region

End Class
End Namespace

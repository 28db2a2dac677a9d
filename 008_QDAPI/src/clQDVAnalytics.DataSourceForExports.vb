' Builds a flat export of one estimate branch into a SpreadsheetGear workbook. The given blank
' worksheet receives one row per minute row: fixed ID, source name and version columns come first,
' followed by WBS and minute field columns. Further sheets for timeframes, Gantt tasks, Gantt
' assignments, global variables, ignored items and summary information are added to the same
' workbook. CreateDataSource first lays out every column in DicoOfInfoForExport, then fetches and
' writes minute row values per HexID, then fills WBS data, tree levels and derived quantities into
' the rows already written. When a nonzero version is requested, the estimate's ProgressStatement
' is switched for the whole run and restored in the Finally block. The result is an empty string
' on success or an exception message, and sheets written before a failure stay in the workbook.
Imports System.IO
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells

Namespace QDAPI
Partial Public Class clQDVAnalytics

#Region "Create data source for direct exports"
    ''' <summary>
    ''' Called with a blank worksheet whose workbook receives all output. DicoMinutes and DicoWBS
    ''' are modified in place: columns that later steps look up by key are added to them when the
    ''' caller left them out. ReturnedHeadItem and CreationDate are outputs. TheVersion 0 means the
    ''' version currently loaded in _Estimate; any other value is looked up in the estimate's
    ''' collection of versions. InternalQuantityOfCallingBranch divides the global quantities into
    ''' the _BRANCH_ columns. SubstituteFileName, when not empty, replaces _TheFileName in every
    ''' source-name cell.
    ''' </summary>
    Public Function [CreateDataSource](ByRef ReturnedHeadItem As String, ByRef CreationDate As Date, ByRef SourceSheet As IWorksheet, HexIDs As List(Of Estimate.WBSInfoForAnalytics), IgnoredHexIDs As List(Of Estimate.WBSInfoForAnalytics), ByRef BlankWorksheetToPopulate As IWorksheet,
                                       DicoWBS As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo), DicoMinutes As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo), DicoGLV As Dictionary(Of String, clQDVAnalytics.ReturnedColumnInfo), PushGrouped As Boolean, DataSourceWasBuiltWithAccurateSellingPrices As Boolean, ListOfRanges As List(Of clQDVAnalytics.OverheadNamedRange), TheVersion As Integer, InternalQuantityOfCallingBranch As Double, MainBranchIsAnOption As Boolean,
                                Optional ByRef WaitingForm As frmEditableProgressPanel = Nothing, Optional ShowWaitingForm As Boolean = False, Optional SubstituteFileName As String = "") As String

        ' Receives the exception message in the Catch block; it is also what the caller gets back.
        Dim msg As String = ""
        ' Set only when the form is built here, so the Finally block disposes only a form this
        ' call owns and leaves a caller's form open.
        Dim WaitingFormWasCreatedHere As Boolean = False
        ' Saves the estimate's ProgressStatement before it is switched to another version, so the
        ' Finally block can put it back.
        Dim LocalProgressStatement As Integer = 0

        ' Row 2, column 0 of the source sheet holds the ID of the head branch row. The same text
        ' decides whether the branch contains groups and, through Common.SignificantPart, which
        ' Gantt usage is read.
        Dim HeadItemOfSelectedWorksheet As String = SourceSheet.Cells(2, 0).Text
        ' Row IDs are expected to be exactly 24 characters, the same length test used later to
        ' recognise minute IDs in the export and in the source sheet. A different length only
        ' raises a message box, and processing carries on.
        If HeadItemOfSelectedWorksheet.Length <> 24 Then
            MsgBox("Info for development: length of HeadBranchItem is not 24 characters long!")
        End If

        Dim TheVersionID As String = ""
        ' For another version, ProgressStatement is set to that version and CalcInit is rerun
        ' before anything is read, so every later call on _Estimate sees that version's data.
        ' Selling prices are then treated as accurate, so no selling-price-dependent value is
        ' masked.
        If TheVersion <> 0 Then
            LocalProgressStatement = _Estimate.ProgressStatement
            _Estimate.ProgressStatement = TheVersion
            _Estimate.CalcInit(False, False)
            DataSourceWasBuiltWithAccurateSellingPrices = True
            ' The version number is mapped back to its ID by scanning the dictionary values. If no
            ' entry holds TheVersion, TheVersionID stays empty, and every version cell and
            ' workbook name written later carries an empty string.
            Dim DicoOfVersions As Dictionary(Of String, Integer) = _Estimate.GetCollectionOfVersions()
            For Each kvp As KeyValuePair(Of String, Integer) In DicoOfVersions
                If kvp.Value = TheVersion Then
                    TheVersionID = kvp.Key.ToString
                    Exit For
                End If
            Next
        Else
            ' With version 0 the ID of the currently loaded version is used directly.
            TheVersionID = _Estimate.GetVersionID()
        End If

        ' Everything after this point runs under Try. Any exception not caught locally, including
        ' key lookups that fail further down, ends the export with its message as the return
        ' value, while Finally still restores the version and disposes a locally created form.
        Try

            If ShowWaitingForm = True Then
                ' A form is created only when one is asked for and the caller passed none. Because
                ' the parameter is ByRef, the caller also receives the new reference, even though
                ' Finally disposes it.
                If IsNothing(WaitingForm) = True Then
                    WaitingForm = New frmEditableProgressPanel
                    WaitingForm.ShowWaitingForm()
                    WaitingFormWasCreatedHere = True
                End If

            End If

            ' Progress text is updated at each stage only when some form exists, whether passed in
            ' or created above.
            If Not IsNothing(WaitingForm) Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage1
            End If

            ' The result steers two later choices: which fetch path is used for row values, and
            ' whether the Gantt_Transfer sheet is built. It is also reported as "Contains Groups"
            ' on the Information sheet and in a workbook name.
            Dim TheSelectedEstimateHasGroups = _Estimate.BranchContainsGroups(SourceSheet.Cells(2, 0).Text)

            ' Stays empty unless the _0_WBS_Item column is found on the WBS sheet; it then becomes
            ' both the ReturnedHeadItem output and the QDVDS_HeadItem name.
            Dim ReturnedHeadWBSItemCode As String = ""

            'Deal with our minimum needed Core Estimate minutes and WBS!

            If Not DicoMinutes.ContainsKey("TaskIndex") Then
                ' TaskIndex is required. Its column is read by key after the rows are written, to
                ' tie each export row to its minute for both Gantt assignments and WBS data, and
                ' that lookup has no fallback.
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "TaskIndex"
                InfoForExport.DisplayedName = "TaskIndex"
                InfoForExport.Format = FieldFormat.AText
                DicoMinutes.Add("TaskIndex", InfoForExport)
            End If

            ' LineNumber is read on the Gantt transfer pass as the row number inside the minute,
            ' which is the key of the Gantt assignation dictionary.
            If Not DicoMinutes.ContainsKey("LineNumber") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "LineNumber"
                InfoForExport.DisplayedName = "LineNumber"
                InfoForExport.Format = FieldFormat.ANumeric
                DicoMinutes.Add("LineNumber", InfoForExport)
            End If

            ' FreeField is written under the heading Shape_Of_Minute_Row because its raw text is
            ' converted into a short letter code while the rows are filled.
            If Not DicoMinutes.ContainsKey("FreeField") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "FreeField"
                InfoForExport.DisplayedName = "Shape_Of_Minute_Row"
                InfoForExport.Format = FieldFormat.AText
                DicoMinutes.Add("FreeField", InfoForExport)
            End If

            ' The internal quantity columns and the option flag below are looked up by key in the
            ' quantity step near the end. There the quantity columns multiply sum-field values and
            ' the option flag picks between them, so adding them here keeps those lookups from
            ' failing.
            If Not DicoMinutes.ContainsKey("WBS_InternalQuantity") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "WBS_InternalQuantity"
                InfoForExport.DisplayedName = "WBS_InternalQuantity"
                InfoForExport.Format = FieldFormat.ANumeric
                DicoMinutes.Add("WBS_InternalQuantity", InfoForExport)
            End If
            If Not DicoMinutes.ContainsKey("WBS_InternalQuantityOptions") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "WBS_InternalQuantityOptions"
                InfoForExport.DisplayedName = "WBS_InternalQuantityOptions"
                InfoForExport.Format = FieldFormat.ANumeric
                DicoMinutes.Add("WBS_InternalQuantityOptions", InfoForExport)
            End If
            If Not DicoMinutes.ContainsKey("WBS_IsOption") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "WBS_IsOption"
                InfoForExport.DisplayedName = "WBS_IsOption"
                InfoForExport.Format = FieldFormat.ANumeric
                DicoMinutes.Add("WBS_IsOption", InfoForExport)
            End If
            ' Quantity must also exist because its position is looked up by key in the quantity
            ' step.
            If Not DicoMinutes.ContainsKey("Quantity") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "Quantity"
                InfoForExport.DisplayedName = "Quantity"
                InfoForExport.Format = FieldFormat.ANumeric
                DicoMinutes.Add("Quantity", InfoForExport)
            End If

            ' The WBS quantity is the divisor applied to the quantities of sum columns whose
            ' heading starts with an underscore. Its mnemonic carries WBS id 3 in its prefix.
            If Not DicoWBS.ContainsKey("_3_WBS_Quantity") Then
                Dim InfoForExport As New clQDVAnalytics.ReturnedColumnInfo
                InfoForExport.Mnemonic = "_3_WBS_Quantity"
                InfoForExport.DisplayedName = "_3_WBS_Quantity"
                InfoForExport.Format = FieldFormat.ANumeric
                DicoWBS.Add("_3_WBS_Quantity", InfoForExport)
            End If

            ' Periodical values arrive as Dictionary(Of Integer, Object). A value is treated as
            ' periodical only when its runtime type is exactly this type.
            Dim TimeFrameType As Type = GetType(Dictionary(Of Integer, Object))
            ' Columns 0 to 2 are reserved for the row ID, the source estimate name and the
            ' version, so the first field column is 3. CurrentPosition then advances by the width
            ' each field takes.
            Dim CurrentPosition As Integer = 3 '0 = Hexid, 1 = Name of Estimate, 2 = Name of Version, only after that come the rest of the columns! 

            '==>List of sheets where all data is going to be separated...
            Dim DicoOfInfoForExport As New Dictionary(Of String, ColInfoForExport)

            'First, we create the ColumInfo structure for the minutes and the Wbs (because wed don't need to transform them, we know in advance their final nature to pick the values : They're "scalar")
            For Each kvpWBS As KeyValuePair(Of String, clQDVAnalytics.ReturnedColumnInfo) In DicoWBS
                ' WBS mnemonics have the form _<id>_<name>, and the first underscore found from
                ' the second character on splits them. For "_3_WBS_Quantity", u reaches 3,
                ' Mnemonic becomes "WBS_Quantity" and WbsId becomes CInt("3") = 3. A mnemonic
                ' without a second underscore leaves both at their defaults, and a non-numeric
                ' prefix makes CInt throw into the Catch.
                Dim InfoForExport As New ColInfoForExport
                For u = 2 To Len(kvpWBS.Value.Mnemonic)
                    If Mid(kvpWBS.Value.Mnemonic, u, 1) = "_" Then
                        InfoForExport.Mnemonic = Mid(kvpWBS.Value.Mnemonic, u + 1).Trim
                        InfoForExport.WbsId = CInt(Left(kvpWBS.Value.Mnemonic, u).Replace("_", "").Trim)
                        Exit For
                    End If
                Next
                InfoForExport.Name = kvpWBS.Value.DisplayedName
                InfoForExport.Type = kvpWBS.Value.Format
                InfoForExport.Position = CurrentPosition
                ' WBS fields are never periodical, so they never get a timeframe sheet.
                InfoForExport.NumberOfPeriods = -1 'necessarily
                InfoForExport.MustSplitInto8Levels = kvpWBS.Value.MustSplitInto8Levels
                'All these parameters have been created for the XML import only! We don't need them here... but for building the XML we need to copy them accurately.
                InfoForExport.IsSellingPriceDependent = kvpWBS.Value.IsSellingPriceDependent 'could be very useful for pivot table tags under Excel!!! So we do not copy the value required in the excel view.
                InfoForExport.IsASumField = kvpWBS.Value.IsASumField
                InfoForExport.IsAFreeListFromOverhead = False 'as it's the value used in the excel, we'll keep this value false! As else we would link "incorrect free lists" to the XML workforce tree.
                InfoForExport.IsASetOfFieldsListFromOverhead = False 'As it's the value used in the excel, we'll keep this value false!
                InfoForExport.IsATimeFrameSetOfField = False
                ' Keys carry a "{Wbs}" or "{Minutes}" prefix, so a WBS field and a minute field
                ' with the same mnemonic do not collide. Add throws on a duplicate key, which ends
                ' the export through the Catch.
                DicoOfInfoForExport.Add("{Wbs}" & kvpWBS.Value.Mnemonic, InfoForExport)

                ' Width reserved per WBS field: a sum field takes 3 columns (value, _GLOBAL_,
                ' _BRANCH_), a split field takes 9 (value plus 8 levels), anything else takes 1.
                ' Starting at column 3, a sum field fills 3 to 5 and the next field starts at 6.
                If kvpWBS.Value.IsASumField Then
                    'Three columns here
                    CurrentPosition += 3
                Else
                    If kvpWBS.Value.MustSplitInto8Levels = True Then 'The WBS treatment is identical.
                        CurrentPosition += 9
                    Else
                        CurrentPosition += 1
                    End If
                End If

            Next

            ' Minute fields are laid out after all WBS fields. Their overhead flags come from
            ' _AvailableFieldsInMinute: a free list wins over a set of fields, and the timeframe
            ' flag is only considered for a set of fields. Fields unknown there get none of the
            ' flags.
            For Each kvpMinute As KeyValuePair(Of String, clQDVAnalytics.ReturnedColumnInfo) In DicoMinutes
                Dim HasFreeListFromOverhead As Boolean = False
                Dim HasASetOfFieldsFromOverhead As Boolean = False
                Dim HasASetOfFieldsFromOverheadWhichCorrespondsToATimeFrame As Boolean = False
                If _AvailableFieldsInMinute.ContainsKey(kvpMinute.Value.Mnemonic) Then
                    If _AvailableFieldsInMinute(kvpMinute.Value.Mnemonic).IsAFreeListFromOverhead = True Then
                        HasFreeListFromOverhead = True
                    ElseIf _AvailableFieldsInMinute(kvpMinute.Value.Mnemonic).IsASetOfFieldsListFromOverhead = True Then
                        HasASetOfFieldsFromOverhead = True
                        If _AvailableFieldsInMinute(kvpMinute.Value.Mnemonic).IsATimeFrameSetOfField = True Then
                            HasASetOfFieldsFromOverheadWhichCorrespondsToATimeFrame = True
                        End If
                    End If
                End If

                Dim InfoForExport As New ColInfoForExport
                InfoForExport.Mnemonic = kvpMinute.Value.Mnemonic
                InfoForExport.Name = kvpMinute.Value.DisplayedName
                InfoForExport.Type = kvpMinute.Value.Format
                ' A field known in _TimeFrameFields is written to its own sheet, not to the main
                ' sheet, so it gets Position -1. CurrentPosition is stepped back by one to cancel
                ' the width added below: for a plain timeframe field at column 10, the counter
                ' goes 10, 9 and back to 10.
                If _TimeFrameFields.ContainsKey(kvpMinute.Value.Mnemonic) Then
                    InfoForExport.NumberOfPeriods = _TimeFrameFields(kvpMinute.Value.Mnemonic).NumberOfPeriods
                    InfoForExport.Position = -1 'is to be calculated within the call of the SQL statement!
                    CurrentPosition -= 1 'This is because we break the final statement order here, and it will broke the synchro of our columns!
                Else
                    InfoForExport.NumberOfPeriods = -1
                    InfoForExport.Position = CurrentPosition
                End If
                InfoForExport.MustSplitInto8Levels = kvpMinute.Value.MustSplitInto8Levels
                'All these parameters have been created for the XML import only! We don't need them here... but for building the XML we need to copy them accurately.
                InfoForExport.IsSellingPriceDependent = kvpMinute.Value.IsSellingPriceDependent 'could be very useful for pivot table tags under Excel!!! So we do not copy it!
                InfoForExport.IsASumField = kvpMinute.Value.IsASumField
                InfoForExport.IsAFreeListFromOverhead = HasFreeListFromOverhead 'we'll copy the parameter
                InfoForExport.IsASetOfFieldsListFromOverhead = HasASetOfFieldsFromOverhead 'we'll copy the parameter
                InfoForExport.IsATimeFrameSetOfField = HasASetOfFieldsFromOverheadWhichCorrespondsToATimeFrame
                DicoOfInfoForExport.Add("{Minutes}" & kvpMinute.Value.Mnemonic, InfoForExport)

                'we need also to add the _FullName field for set of fields (in excel view)
                If InfoForExport.IsASetOfFieldsListFromOverhead AndAlso kvpMinute.Value.Mnemonic.EndsWith("_KindID") AndAlso DicoMinutes.ContainsKey(kvpMinute.Value.Mnemonic.Replace("_KindID", "_FullName")) = False AndAlso InfoForExport.IsATimeFrameSetOfField = False Then 'OK, we do NOT add _FullName field if timeframe, as it will not exist as such in SQL results of GetInfoRow, as well as it will not exist in dictionnary of GetInfoRow
                    ' A set-of-fields _KindID field also gets a _FullName entry, unless the caller
                    ' already asked for that field or the field is periodical. Its position is the
                    ' description slot of the _KindID field (one column after it, or nine after
                    ' when split), so both entries point at the same column. The heading written
                    ' there is renamed after the rows are filled.
                    Dim InfoForExport2 As New ColInfoForExport
                    InfoForExport2.Mnemonic = kvpMinute.Value.Mnemonic.Replace("_KindID", "_FullName")
                    InfoForExport2.Name = InfoForExport2.Mnemonic
                    InfoForExport2.Type = kvpMinute.Value.Format
                    InfoForExport2.NumberOfPeriods = -1
                    InfoForExport2.MustSplitInto8Levels = kvpMinute.Value.MustSplitInto8Levels
                    If InfoForExport2.MustSplitInto8Levels = False Then
                        InfoForExport2.Position = CurrentPosition + 1
                    Else
                        InfoForExport2.Position = CurrentPosition + 9
                    End If
                    'All these parameters have been created for the XML import only! We don't need them here... but for building the XML we need to copy them accurately.
                    InfoForExport2.IsSellingPriceDependent = kvpMinute.Value.IsSellingPriceDependent 'could be very useful for pivot table tags under Excel!!! So we do not copy it!
                    InfoForExport2.IsASumField = kvpMinute.Value.IsASumField
                    InfoForExport2.IsAFreeListFromOverhead = HasFreeListFromOverhead 'we'll copy the parameter
                    InfoForExport2.IsASetOfFieldsListFromOverhead = HasASetOfFieldsFromOverhead 'we'll copy the parameter
                    InfoForExport2.IsATimeFrameSetOfField = HasASetOfFieldsFromOverheadWhichCorrespondsToATimeFrame
                    DicoOfInfoForExport.Add("{Minutes}" & kvpMinute.Value.Mnemonic.Replace("_KindID", "_FullName"), InfoForExport2)
                End If

                ' Width reserved per minute field: a sum field takes 3 columns, and a split field
                ' without an overhead list takes 9. A split free list or set of fields takes 18
                ' (value, 8 levels, description, 8 description levels) and skips the rest of the
                ' loop. An unsplit free list or set of fields takes 2, and any other field takes
                ' 1. For example, an unsplit set of fields at 20 uses 20 and 21, and the next
                ' field starts at 22.
                If kvpMinute.Value.IsASumField Then
                    'Three columns here
                    CurrentPosition += 3
                Else
                    If HasFreeListFromOverhead = False AndAlso HasASetOfFieldsFromOverhead = False AndAlso kvpMinute.Value.MustSplitInto8Levels Then
                        CurrentPosition += 9
                    Else
                        If HasFreeListFromOverhead OrElse HasASetOfFieldsFromOverhead Then
                            If kvpMinute.Value.MustSplitInto8Levels Then
                                CurrentPosition += 18
                                Continue For
                            End If
                        End If
                        If HasFreeListFromOverhead OrElse HasASetOfFieldsFromOverhead Then
                            CurrentPosition += 2
                        Else
                            CurrentPosition += 1
                        End If

                    End If
                End If

            Next

            ' The IValues view gives direct cell access on the main sheet. Reading dt(row, col)
            ' returns Nothing for an empty cell, which many later checks rely on.
            Dim dt As IValues = CType(BlankWorksheetToPopulate, IValues)
            Dim TheSmallerIndexOfRowsWithContent As Integer = 0
            Dim ListOfTimeFrameSheets As New List(Of IWorksheet)
            ' Keyed by timeframe sheet name. The first dictionary holds the period keys met in any
            ' row, used to add missing periods. The second holds the timeframe's headings array,
            ' used to turn a period into its date text.
            Dim DicoOfAlreadyExistingRowsInTimeFrameSheet As New Dictionary(Of String, List(Of Integer))
            Dim DicoOfAlreadyExistingDescriptionInTimeFrameSheet As New Dictionary(Of String, String(,))
            ' Collects the position of every sum field; the quantity step only works on these
            ' columns and fills the two columns that follow each of them.
            Dim LstOfValuesWhereToPopulateTimeFrameDescriptions As New List(Of Integer)

            For Each kvp As KeyValuePair(Of String, ColInfoForExport) In DicoOfInfoForExport
                If kvp.Value.NumberOfPeriods > -1 Then 'add a sheet for the Timeframe!

                    ' Each periodical field gets a sheet inserted right after the main sheet,
                    ' marked by a sheet-scoped SHEETTYPE name. Because every insertion is made
                    ' after that same sheet, the timeframe sheets end up in reverse order of the
                    ' fields.
                    Dim TimeFrameSheet As IWorksheet = BlankWorksheetToPopulate.Workbook.Worksheets.AddAfter(BlankWorksheetToPopulate)
                    ' The name is "TF_" plus the mnemonic, padded with spaces, cut to 31
                    ' characters and trimmed. The same expression is rebuilt later to find the
                    ' sheet again and to key the two dictionaries.
                    TimeFrameSheet.Name = ("TF_" & kvp.Value.Mnemonic & Space(31)).Substring(0, 31).Trim
                    'We add the property!
                    TimeFrameSheet.Names.Add("SHEETTYPE", "=""TIMEFRAME_DATES""")

                    ListOfTimeFrameSheets.Add(TimeFrameSheet)
                    DicoOfAlreadyExistingRowsInTimeFrameSheet.Add(TimeFrameSheet.Name, New List(Of Integer))

                    ' The headings array starts as Nothing and is assigned from _TimeFrameFields
                    ' when the first value of the field is written; a periodical field with no
                    ' values keeps Nothing here.
                    Dim arTimeFramePosition(,) As String = Nothing
                    DicoOfAlreadyExistingDescriptionInTimeFrameSheet.Add(TimeFrameSheet.Name, arTimeFramePosition)

                Else

                    ' Sum field headings are the bare name, then name_GLOBAL_ and name_BRANCH_ in
                    ' the next two columns, which the quantity step fills later. The key prefix is
                    ' stripped, so "{Wbs}_3_WBS_Quantity" would show as "_3_WBS_Quantity".
                    If kvp.Value.IsASumField Then

                        'Three columns here
                        dt.SetText(0, kvp.Value.Position, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", ""))
                        TheSmallerIndexOfRowsWithContent += 1
                        dt.SetText(0, kvp.Value.Position + 1, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_GLOBAL_")
                        TheSmallerIndexOfRowsWithContent += 1
                        dt.SetText(0, kvp.Value.Position + 2, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_BRANCH_")
                        TheSmallerIndexOfRowsWithContent += 1

                        LstOfValuesWhereToPopulateTimeFrameDescriptions.Add(kvp.Value.Position)

                    ElseIf kvp.Value.MustSplitInto8Levels AndAlso kvp.Value.IsAFreeListFromOverhead = False AndAlso kvp.Value.IsASetOfFieldsListFromOverhead = False Then
                        ' A split field without an overhead list gets its name followed by
                        ' name_Level_1_ to name_Level_8_ in the next eight columns.
                        dt.SetText(0, kvp.Value.Position, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", ""))
                        TheSmallerIndexOfRowsWithContent += 1
                        For u = 1 To 8
                            dt.SetText(0, kvp.Value.Position + u, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_Level_" & u.ToString & "_")
                            TheSmallerIndexOfRowsWithContent += 1
                        Next

                    Else
                        'One column
                        If kvp.Value.MustSplitInto8Levels Then
                            ' A split free list or set of fields fills all 18 reserved columns.
                            ' Offset 0 holds the name, offsets 1 to 8 the _Level_ headings and
                            ' offset 9 name_Descr_. Offsets 10 to 17 are named _Descr_Level_1_ to
                            ' _Descr_Level_8_, since u - 9 turns 10 into 1 and 17 into 8.
                            If kvp.Value.IsAFreeListFromOverhead OrElse kvp.Value.IsASetOfFieldsListFromOverhead Then
                                'all cases are covered...
                                dt.SetText(0, kvp.Value.Position, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", ""))
                                TheSmallerIndexOfRowsWithContent += 1
                                For u = 1 To 8
                                    dt.SetText(0, kvp.Value.Position + u, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_Level_" & u.ToString & "_")
                                    TheSmallerIndexOfRowsWithContent += 1
                                Next
                                dt.SetText(0, kvp.Value.Position + 9, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_Descr_")
                                TheSmallerIndexOfRowsWithContent += 1
                                For u = 10 To 17
                                    dt.SetText(0, kvp.Value.Position + u, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_Descr_Level_" & (u - 9).ToString & "_")
                                    TheSmallerIndexOfRowsWithContent += 1
                                Next

                                Continue For
                            End If
                        End If

                        ' An unsplit free list or set of fields gets its name, with name_Descr_ in
                        ' the next column. Free-list text is later split into an ID for the first
                        ' column and a description for the second.
                        If kvp.Value.IsAFreeListFromOverhead OrElse kvp.Value.IsASetOfFieldsListFromOverhead Then
                            'add descr !
                            dt.SetText(0, kvp.Value.Position, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", ""))
                            TheSmallerIndexOfRowsWithContent += 1
                            dt.SetText(0, kvp.Value.Position + 1, kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "") & "_Descr_")
                            TheSmallerIndexOfRowsWithContent += 1
                        Else
                            Dim NameOfTheOriginalColumn As String = ""
                            ' FreeField keeps the heading chosen when it was forced in; every
                            ' other single column takes its key without prefix. Date columns are
                            ' formatted as date and time because dates are stored as OLE
                            ' automation numbers.
                            If kvp.Key.ToLower = "{Minutes}Freefield".ToLower Then
                                NameOfTheOriginalColumn = "Shape_Of_Minute_Row"
                            Else
                                NameOfTheOriginalColumn = kvp.Key.Replace("{Wbs}", "").Replace("{Minutes}", "")
                            End If
                            dt.SetText(0, kvp.Value.Position, NameOfTheOriginalColumn)
                            Select Case kvp.Value.Type
                                Case FieldFormat.ADate
                                    BlankWorksheetToPopulate.Range(0, kvp.Value.Position, 0, kvp.Value.Position).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
                            End Select
                            TheSmallerIndexOfRowsWithContent += 1
                        End If
                    End If

                End If
            Next

            ' The three fixed headings are written last. Columns 0 to 2 were never given to a
            ' field, since positions start at 3.
            dt.SetText(0, 1, "Source estimate name")
            dt.SetText(0, 2, "Source estimate version")
            dt.SetText(0, 0, "ID") 'this is the Hexid code of the Row (each row in the estimate has a unique ID, to recover it in a subsequent import phase)

            'We write now the "rows" data.
            Dim IndexOfTFRow(16383) As Integer
            ' Next free row on the main sheet. Each minute's rows form one block starting here,
            ' and the counter moves past the block once all its fields are written.
            Dim CounterOfRowsInserted As Integer = 1

            ' The timeframe sheet currently being written and its IValues view. They stay set from
            ' one field to the next until another periodical field selects a different sheet.
            ' IndexOfTFRow, declared just above, keeps the next free row of each timeframe sheet,
            ' indexed by the sheet's position in the workbook.
            Dim SelectedTimeFrameSheet As IWorksheet = Nothing
            Dim SourceSheetAsIValues As IValues = Nothing


            Dim IndexOfTimeFrameSheet As Integer = -1
            Dim DicoOfColumnPositionForAllVarColsField As New Dictionary(Of String, Integer)
            Dim LstOfAllVarColsFields As New List(Of String)

            ' Gathers every minute mnemonic, added _FullName fields included, for the bulk fetch.
            ' It also maps each set-of-fields _KindID mnemonic to its description column (one
            ' after it, or nine after when split), where the matching _FullName text is copied
            ' too.
            For Each kvp2 As KeyValuePair(Of String, ColInfoForExport) In DicoOfInfoForExport
                If kvp2.Key.StartsWith("{Minutes}") = True Then
                    LstOfAllVarColsFields.Add(kvp2.Value.Mnemonic)
                    If kvp2.Value.IsASetOfFieldsListFromOverhead = True AndAlso kvp2.Value.Mnemonic.EndsWith("_KindID") = True Then
                        If kvp2.Value.MustSplitInto8Levels = False Then
                            DicoOfColumnPositionForAllVarColsField.Add(kvp2.Value.Mnemonic, kvp2.Value.Position + 1)
                        Else
                            DicoOfColumnPositionForAllVarColsField.Add(kvp2.Value.Mnemonic, kvp2.Value.Position + 9) 'we always have 8 levels for varcols
                        End If
                    End If
                End If
            Next

            'We collect the values of each minute, field by field
            Dim DicoOfRowsInfoByHexID As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of Integer, Object)))

            ' Row values are read in one bulk call unless grouped rows are requested for an
            ' estimate that has groups or is DatabaseOfEstimate; in that case each minute is read
            ' separately, with PushGrouped passed through. Or and And here do not short-circuit,
            ' so every operand is evaluated.
            If Not PushGrouped Or (Not TheSelectedEstimateHasGroups And Not _Estimate.DatabaseOfEstimate) Then
                If Not IsNothing(WaitingForm) Then
                    WaitingForm.SetDescription = My.Resources.WaitingMessage2
                End If
                ' The bulk result is keyed by HexID, then by row, then by field name, with free
                ' lists always returned with kind and names.
                Dim DicoOfRowInfo As Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of String, Object))) = _Estimate.GetRowInfo("", LstOfAllVarColsFields, False, Estimate.KindAndNames.AlwaysKindAndNamesForFreeLists)
                If Not IsNothing(WaitingForm) Then
                    WaitingForm.SetDescription = My.Resources.WaitingMessage3
                End If
                For Each InfoAboutHexID As Estimate.WBSInfoForAnalytics In HexIDs
                    If InfoAboutHexID.IsAMinute Then
                        ' Indexing by HexID throws when a minute is absent from the bulk result,
                        ' which ends the export through the Catch.
                        Dim DicoOfRowsOfTheMinute As Dictionary(Of Integer, Dictionary(Of String, Object)) = DicoOfRowInfo(InfoAboutHexID.HexID)
                        If DicoOfRowsOfTheMinute.Count > 0 Then
                            ' The rows are turned around into one value dictionary per field.
                            ' IndexOfValue grows with every value, not every row, so with two rows
                            ' of three fields the first field gets keys 0 and 3. Only the order
                            ' and count of the values are used afterwards, so these keys just need
                            ' to be distinct.
                            Dim IndexOfValue As Integer = 0
                            Dim DicoOfValuesByField As New Dictionary(Of String, Dictionary(Of Integer, Object))
                            For Each kvpRow As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In DicoOfRowsOfTheMinute
                                For Each kvpField As KeyValuePair(Of String, Object) In kvpRow.Value
                                    Dim DicoOfValues As Dictionary(Of Integer, Object) = Nothing
                                    If DicoOfValuesByField.ContainsKey(kvpField.Key) Then
                                        DicoOfValues = DicoOfValuesByField(kvpField.Key)
                                    Else
                                        DicoOfValues = New Dictionary(Of Integer, Object)
                                        DicoOfValuesByField.Add(kvpField.Key, DicoOfValues)
                                    End If
                                    DicoOfValues.Add(IndexOfValue, kvpField.Value)
                                    IndexOfValue += 1
                                Next
                            Next
                            ' A minute with no rows adds nothing and so yields no line on the main
                            ' sheet.
                            DicoOfRowsInfoByHexID.Add(InfoAboutHexID.HexID, DicoOfValuesByField)
                        End If
                    End If
                Next
            Else
                ' The minutes are counted first only so the progress text can show a position out
                ' of the total.
                Dim NumberOfMinutes As Integer = 0
                Dim IndexOfMinute As Integer = 1
                For Each InfoAboutHexID As Estimate.WBSInfoForAnalytics In HexIDs
                    If InfoAboutHexID.IsAMinute Then
                        NumberOfMinutes += 1
                    End If
                Next
                For Each InfoAboutHexID As Estimate.WBSInfoForAnalytics In HexIDs
                    If InfoAboutHexID.IsAMinute Then
                        If Not IsNothing(WaitingForm) Then
                            WaitingForm.SetDescription = String.Format(My.Resources.WaitingMessage4, IndexOfMinute.ToString, NumberOfMinutes.ToString)
                        End If
                        IndexOfMinute += 1
                        ' Each minute fetch starts from a dictionary holding every minute field
                        ' name with a Nothing value, and GetRowInfo is given rows 1 to 9999 of
                        ' that minute. Whatever the dictionary holds after the call is what gets
                        ' written.
                        Dim DicoOfValuesByField As New Dictionary(Of String, Dictionary(Of Integer, Object))
                        For Each kvpInfo As KeyValuePair(Of String, ColInfoForExport) In DicoOfInfoForExport
                            If kvpInfo.Key.StartsWith("{Minutes}") Then
                                DicoOfValuesByField.Add(kvpInfo.Value.Mnemonic, Nothing)
                            End If
                        Next
                        _Estimate.GetRowInfo(InfoAboutHexID.HexID, 1, 9999, DicoOfValuesByField, PushGrouped, False, True, True, Estimate.KindAndNames.KindAndNames, False, 0, False, False, False)
                        ' A minute is kept only when its dictionary is not empty after the call.
                        If DicoOfValuesByField.Count > 0 Then
                            DicoOfRowsInfoByHexID.Add(InfoAboutHexID.HexID, DicoOfValuesByField)
                        End If
                    End If
                Next
            End If

            ' Second pass: the per-field values of each minute are written into the main sheet
            ' and, for periodical fields, into their timeframe sheets.
            Dim NumberOfHexIDs As Integer = DicoOfRowsInfoByHexID.Count
            Dim IndexOfHexID As Integer = 1
            Dim LstOfColumnsWithKindIDDescr As New List(Of Integer)

            For Each kvpHexID As KeyValuePair(Of String, Dictionary(Of String, Dictionary(Of Integer, Object))) In DicoOfRowsInfoByHexID
                If Not IsNothing(WaitingForm) Then
                    WaitingForm.SetDescription = String.Format(My.Resources.WaitingMessage5, IndexOfHexID.ToString, NumberOfHexIDs.ToString)
                End If
                IndexOfHexID += 1
                Dim DicoOfValuesByField As Dictionary(Of String, Dictionary(Of Integer, Object)) = kvpHexID.Value
                ' The row count of a minute is taken from the first field's number of values and
                ' assumed for all its fields. The next minute starts that many rows lower: with 4
                ' rows starting at row 1, the next starts at row 5.
                Dim NumberOfRowsOfTheMinute As Integer = -1
                For Each kvpField As KeyValuePair(Of String, Dictionary(Of Integer, Object)) In DicoOfValuesByField
                    If NumberOfRowsOfTheMinute = -1 Then
                        NumberOfRowsOfTheMinute = kvpField.Value.Count
                    End If
                    ' A field keeps the NotDefined format unless it is registered under
                    ' "{Minutes}" with one of the four handled formats; otherwise its values are
                    ' skipped entirely.
                    Dim TheFormat As FieldFormat = FieldFormat.NotDefined
                    Dim TheFieldName As Object = kvpField.Key
                    Dim ColumnPosition As Integer = -1
                    Dim ColumnPositionOfKindIDDescr As Integer = -1
                    Dim ColumnPositionOfDescr As Integer = -1
                    Dim NumberOfPeriods As Integer = -1
                    Dim ValueMustBeHidden As Boolean = False
                    If DicoOfInfoForExport.ContainsKey("{Minutes}" & TheFieldName) Then
                        ' A _FullName field paired with a set-of-fields _KindID gets that field's
                        ' description column. The column is remembered so its heading can be
                        ' renamed once all rows are written.
                        If TheFieldName.EndsWith("_FullName") AndAlso DicoOfColumnPositionForAllVarColsField.ContainsKey(TheFieldName.Replace("_FullName", "_KindID")) Then
                            ColumnPositionOfKindIDDescr = DicoOfColumnPositionForAllVarColsField(TheFieldName.Replace("_FullName", "_KindID"))
                            If Not LstOfColumnsWithKindIDDescr.Contains(ColumnPositionOfKindIDDescr) Then
                                LstOfColumnsWithKindIDDescr.Add(ColumnPositionOfKindIDDescr)
                            End If
                        End If
                        ColumnPosition = DicoOfInfoForExport("{Minutes}" & TheFieldName).Position
                        NumberOfPeriods = DicoOfInfoForExport("{Minutes}" & TheFieldName).NumberOfPeriods
                        ' Only free lists get a separate description column here, and their text
                        ' is later split into ID and description. Sets of fields go through the
                        ' _FullName pairing instead.
                        If DicoOfInfoForExport("{Minutes}" & TheFieldName).IsAFreeListFromOverhead Then
                            If Not DicoOfInfoForExport("{Minutes}" & TheFieldName).MustSplitInto8Levels Then
                                ColumnPositionOfDescr = ColumnPosition + 1
                            Else
                                ColumnPositionOfDescr = ColumnPosition + 9
                            End If
                        End If
                        ' Values that depend on selling prices are replaced by fixed markers when
                        ' the prices are not accurate: False for booleans, 1 for dates,
                        ' -9999999999.9999 for numbers and "N/A" for text.
                        If DicoOfInfoForExport("{Minutes}" & TheFieldName).IsSellingPriceDependent AndAlso Not DataSourceWasBuiltWithAccurateSellingPrices Then
                            ValueMustBeHidden = True
                        End If
                        Select Case DicoOfInfoForExport("{Minutes}" & TheFieldName).Type
                            Case FieldFormat.ABoolean
                                TheFormat = FieldFormat.ABoolean
                            Case FieldFormat.ADate
                                TheFormat = FieldFormat.ADate
                            Case FieldFormat.ANumeric
                                TheFormat = FieldFormat.ANumeric
                            Case FieldFormat.AText
                                TheFormat = FieldFormat.AText
                        End Select
                    End If

                    ' The timeframe sheet is found by rebuilding its name and comparing
                    ' case-insensitively. Its row counter starts at 1, below the headings, and its
                    ' headings array is taken from _TimeFrameFields. The four column headings are
                    ' rewritten each time the field is met.
                    If NumberOfPeriods > 0 Then
                        'We look for the timeframe sheet of this field
                        For u As Integer = 0 To BlankWorksheetToPopulate.Workbook.Worksheets.Count - 1
                            Dim TheNameOfTheTimeFrameSheet As Object = ("TF_" & TheFieldName & Space(31)).Substring(0, 31).Trim
                            If BlankWorksheetToPopulate.Workbook.Worksheets(u).Name.ToLower = TheNameOfTheTimeFrameSheet.ToLower Then
                                IndexOfTimeFrameSheet = u
                                SelectedTimeFrameSheet = BlankWorksheetToPopulate.Workbook.Worksheets(u)
                                SourceSheetAsIValues = CType(SelectedTimeFrameSheet, IValues)
                                If IndexOfTFRow(IndexOfTimeFrameSheet) < 1 Then
                                    IndexOfTFRow(IndexOfTimeFrameSheet) = 1
                                End If
                                DicoOfAlreadyExistingDescriptionInTimeFrameSheet(SelectedTimeFrameSheet.Name) = _TimeFrameFields(TheFieldName).HeadingInfo
                                SourceSheetAsIValues.SetText(0, 0, "ID")
                                SourceSheetAsIValues.SetText(0, 1, "Date")
                                SourceSheetAsIValues.SetText(0, 2, "Value")
                                SourceSheetAsIValues.SetText(0, 3, "Date_as_Text")
                                Exit For
                            End If
                        Next
                    End If

                    ' Each value is one row of the minute's block. Columns 1 and 2 get the source
                    ' name and version for every field, which only rewrites the same text.
                    If TheFormat <> FieldFormat.NotDefined Then
                        Dim IndexOfValue As Integer = 0
                        For Each TheValue As Object In kvpField.Value.Values
                            If SubstituteFileName = "" Then
                                dt.SetText(CounterOfRowsInserted + IndexOfValue, 1, _TheFileName)
                            Else
                                dt.SetText(CounterOfRowsInserted + IndexOfValue, 1, SubstituteFileName)
                            End If
                            dt.SetText(CounterOfRowsInserted + IndexOfValue, 2, TheVersionID)
                            Dim TheRowID As String = ""
                            ' The first field written for a row gives it a new GUID in column 0,
                            ' and later fields reuse it. One ID thus ties together a main row, its
                            ' timeframe rows and its Gantt assignments.
                            If Not IsNothing(dt(CounterOfRowsInserted + IndexOfValue, 0)) Then
                                TheRowID = dt(CounterOfRowsInserted + IndexOfValue, 0).Text
                            Else
                                TheRowID = Guid.NewGuid.ToString
                                dt.SetText(CounterOfRowsInserted + IndexOfValue, 0, TheRowID)
                            End If

                            If Not IsNothing(TheValue) Then
                                ' A periodical value is a dictionary from period index to value.
                                ' Every key is recorded for the gap filling done later, but only
                                ' keys below NumberOfPeriods produce a row. That row holds the ID,
                                ' the date as a number, the value, and the date text from column 2
                                ' of the headings array at that period.
                                If NumberOfPeriods > 0 Then
                                    If TheValue.GetType Is TimeFrameType Then
                                        Dim DicoOfPeriods As Dictionary(Of Integer, Object) = CType(TheValue, Dictionary(Of Integer, Object))
                                        Dim TheTimeFrameSheetName As String = ("TF_" & TheFieldName & Space(31)).Substring(0, 31).Trim
                                        For Each kvpPeriod As KeyValuePair(Of Integer, Object) In DicoOfPeriods
                                            If Not DicoOfAlreadyExistingRowsInTimeFrameSheet(TheTimeFrameSheetName).Contains(kvpPeriod.Key) Then
                                                DicoOfAlreadyExistingRowsInTimeFrameSheet(TheTimeFrameSheetName).Add(kvpPeriod.Key)
                                            End If
                                            ' The ID is written before the range test. An
                                            ' out-of-range period therefore leaves a row holding
                                            ' only an ID, which the next period overwrites or the
                                            ' cleanup pass removes because its date text is empty.
                                            SourceSheetAsIValues.SetText(IndexOfTFRow(IndexOfTimeFrameSheet), 0, TheRowID)
                                            Dim ThePeriod As Integer = 0
                                            If kvpPeriod.Key < NumberOfPeriods Then
                                                ThePeriod = kvpPeriod.Key
                                                Dim TheDateAsText As String = ""
                                                TheDateAsText = DicoOfAlreadyExistingDescriptionInTimeFrameSheet(TheTimeFrameSheetName)(ThePeriod, 2)
                                                SourceSheetAsIValues.SetText(IndexOfTFRow(IndexOfTimeFrameSheet), 3, TheDateAsText)
                                                ' The period's date text is converted to a Date and
                                                ' stored as an OLE automation number, which the
                                                ' finishing pass formats as date and time.
                                                Dim TheRealDate As Date = GetRealDateFromDateString(TheDateAsText)
                                                SourceSheetAsIValues.SetNumber(IndexOfTFRow(IndexOfTimeFrameSheet), 1, TheRealDate.ToOADate)
                                                Select Case TheFormat
                                                    Case FieldFormat.ABoolean
                                                        ' The same conversion rules as on the main sheet
                                                        ' apply: a boolean is False for zero or when masked,
                                                        ' and empty text is not written.
                                                        If CDbl(kvpPeriod.Value) = 0 OrElse ValueMustBeHidden Then
                                                            SourceSheetAsIValues.SetLogical(IndexOfTFRow(IndexOfTimeFrameSheet), 2, False)
                                                        Else
                                                            SourceSheetAsIValues.SetLogical(IndexOfTFRow(IndexOfTimeFrameSheet), 2, True)
                                                        End If
                                                    Case FieldFormat.ADate
                                                        If Not ValueMustBeHidden Then
                                                            SourceSheetAsIValues.SetNumber(IndexOfTFRow(IndexOfTimeFrameSheet), 2, CDate(kvpPeriod.Value).ToOADate)
                                                        Else
                                                            SourceSheetAsIValues.SetNumber(IndexOfTFRow(IndexOfTimeFrameSheet), 2, 1)
                                                        End If
                                                    Case FieldFormat.ANumeric
                                                        If Not ValueMustBeHidden Then
                                                            SourceSheetAsIValues.SetNumber(IndexOfTFRow(IndexOfTimeFrameSheet), 2, CDbl(kvpPeriod.Value))
                                                        Else
                                                            SourceSheetAsIValues.SetNumber(IndexOfTFRow(IndexOfTimeFrameSheet), 2, -9999999999.9999)
                                                        End If
                                                    Case FieldFormat.AText
                                                        If Not ValueMustBeHidden Then
                                                            Dim TheText As String = CStr(kvpPeriod.Value)
                                                            If TheText <> "" Then
                                                                SourceSheetAsIValues.SetText(IndexOfTFRow(IndexOfTimeFrameSheet), 2, TheText)
                                                            End If
                                                        Else
                                                            SourceSheetAsIValues.SetText(IndexOfTFRow(IndexOfTimeFrameSheet), 2, "N/A")
                                                        End If
                                                End Select
                                                ' The row counter moves only for periods that were
                                                ' written, so skipped periods leave no gaps.
                                                IndexOfTFRow(IndexOfTimeFrameSheet) += 1
                                            End If
                                        Next
                                    End If
                                ElseIf TheFieldName = "FreeField" Then
                                    ' FreeField text of at least 10 characters becomes a shape
                                    ' code. Zero-based positions 4 to 7 add S, I, B or U when they
                                    ' hold "X", and position 8 adds a lowercase letter when it is
                                    ' one of Y, G, O, B, P, V or R. For example, X at 4 and 5 with
                                    ' G at 8 gives "SIg". Shorter or empty text, or a result with
                                    ' no letter, leaves the cell empty.
                                    Dim TheShape As String = ""
                                    Dim TheFreeFieldValue As String = CStr(TheValue)
                                    If TheFreeFieldValue <> "" Then
                                        Dim TheChars() As Char = TheFreeFieldValue.ToCharArray
                                        If TheChars.Length >= 10 Then
                                            If TheChars(4) = "X" Then
                                                TheShape &= "S"
                                            End If
                                            If TheChars(5) = "X" Then
                                                TheShape &= "I"
                                            End If
                                            If TheChars(6) = "X" Then
                                                TheShape &= "B"
                                            End If
                                            If TheChars(7) = "X" Then
                                                TheShape &= "U"
                                            End If
                                            Select Case TheChars(8)
                                                Case "Y"c
                                                    TheShape &= "y"
                                                Case "G"c
                                                    TheShape &= "g"
                                                Case "O"c
                                                    TheShape &= "o"
                                                Case "B"c
                                                    TheShape &= "b"
                                                Case "P"c
                                                    TheShape &= "p"
                                                Case "V"c
                                                    TheShape &= "v"
                                                Case "R"c
                                                    TheShape &= "r"
                                            End Select
                                            If TheShape.Trim <> "" Then
                                                dt.SetText(CounterOfRowsInserted + IndexOfValue, ColumnPosition, TheShape)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Scalar values go to the field's column. CDbl and CDate are
                                    ' applied directly, so a value that cannot be converted throws
                                    ' into the Catch.
                                    Select Case TheFormat
                                        Case FieldFormat.ABoolean
                                            If CDbl(TheValue) = 0 OrElse ValueMustBeHidden Then
                                                dt.SetLogical(CounterOfRowsInserted + IndexOfValue, ColumnPosition, False)
                                            Else
                                                dt.SetLogical(CounterOfRowsInserted + IndexOfValue, ColumnPosition, True)
                                            End If
                                        Case FieldFormat.ADate
                                            If Not ValueMustBeHidden Then
                                                dt.SetNumber(CounterOfRowsInserted + IndexOfValue, ColumnPosition, CDate(TheValue).ToOADate)
                                            Else
                                                dt.SetNumber(CounterOfRowsInserted + IndexOfValue, ColumnPosition, 1)
                                            End If
                                        Case FieldFormat.ANumeric
                                            If Not ValueMustBeHidden Then
                                                dt.SetNumber(CounterOfRowsInserted + IndexOfValue, ColumnPosition, CDbl(TheValue))
                                            Else
                                                dt.SetNumber(CounterOfRowsInserted + IndexOfValue, ColumnPosition, -9999999999.9999)
                                            End If
                                        Case FieldFormat.AText
                                            If Not ValueMustBeHidden Then
                                                Dim TheText As String = CStr(TheValue)
                                                If TheText <> "" Then
                                                    ' Without a free-list description column the text is
                                                    ' written as it is. For a _FullName paired with a
                                                    ' _KindID, the part before the first "[" is also
                                                    ' copied into the description column, so "Steel
                                                    ' [ST]" puts "Steel" there.
                                                    If ColumnPositionOfDescr <= -1 Then
                                                        dt.SetText(CounterOfRowsInserted + IndexOfValue, ColumnPosition, TheText)
                                                        If ColumnPositionOfKindIDDescr > -1 Then
                                                            Dim PositionOfBracket As Integer = InStr(TheText, "[")
                                                            If PositionOfBracket > 0 Then
                                                                TheText = TheText.Substring(0, PositionOfBracket - 1).Trim
                                                            End If
                                                            dt.SetText(CounterOfRowsInserted + IndexOfValue, ColumnPositionOfKindIDDescr, TheText)
                                                        End If
                                                    Else
                                                        ' Free-list text is split at the first "[". For "A12
                                                        ' [Concrete works]", InStr gives 5, the ID becomes
                                                        ' "A12", and the description, read from just after
                                                        ' the bracket with "]" removed, becomes "Concrete
                                                        ' works". Text without a bracket goes unchanged into
                                                        ' both columns.
                                                        Dim TheID As String = TheText
                                                        Dim TheDescr As String = TheText
                                                        Dim PositionOfBracket As Integer = InStr(TheText, "[")
                                                        If PositionOfBracket > 0 Then
                                                            TheID = TheText.Substring(0, PositionOfBracket - 1).Trim
                                                            TheDescr = TheText.Substring(PositionOfBracket).Trim
                                                            TheDescr = TheDescr.Replace("]", "").Trim
                                                        End If
                                                        dt.SetText(CounterOfRowsInserted + IndexOfValue, ColumnPosition, TheID)
                                                        dt.SetText(CounterOfRowsInserted + IndexOfValue, ColumnPositionOfDescr, TheDescr)
                                                    End If
                                                End If
                                            Else
                                                dt.SetText(CounterOfRowsInserted + IndexOfValue, ColumnPosition, "N/A")
                                            End If
                                    End Select
                                End If
                            End If
                            ' The index also advances for Nothing values, so every field of a
                            ' minute lands on the same rows.
                            IndexOfValue += 1
                        Next
                    End If
                Next
                ' A minute with no fields keeps -1 and does not move the counter.
                If NumberOfRowsOfTheMinute > -1 Then
                    CounterOfRowsInserted += NumberOfRowsOfTheMinute
                End If
            Next

            'The _FullName columns of the set of fields become the descriptions of the _KindID columns
            If LstOfColumnsWithKindIDDescr.Count > 0 Then
                ' Renames the _FullName description headings: a heading ending in "_FullName"
                ' becomes "..._KindID_Descr_". Up to nine following headings containing
                ' "_FullName_Level_" are renamed to "_KindID_Descr_Level_". The first non-empty
                ' heading without that text stops the scan; empty heading cells are passed over.
                For Each TheColumn As Integer In LstOfColumnsWithKindIDDescr
                    Dim TheHeadingCell As IValue = dt(0, TheColumn)
                    If Not IsNothing(TheHeadingCell) Then
                        Dim TheHeading As String = TheHeadingCell.Text
                        If TheHeading.EndsWith("_FullName") Then
                            dt.SetText(0, TheColumn, TheHeading.Replace("_FullName", "_KindID_Descr_"))
                            For u As Integer = TheColumn + 1 To TheColumn + 9
                                Dim TheLevelCell As IValue = dt(0, u)
                                If Not IsNothing(TheLevelCell) Then
                                    Dim TheLevelHeading As String = TheLevelCell.Text
                                    If Not TheLevelHeading.Contains("_FullName_Level_") Then
                                        Exit For
                                    End If
                                    dt.SetText(0, u, TheLevelHeading.Replace("_FullName_Level_", "_KindID_Descr_Level_"))
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            'We finalize the timeframe sheets
            For Each TimeFrameSheet As IWorksheet In ListOfTimeFrameSheets
                ' Timeframe sheets are finished only after all rows are written: column 1 is
                ' formatted as date and time, and the heading row is turned vertical.
                TimeFrameSheet.Range(0, 1, 0, 1).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
                TimeFrameSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 100
                TimeFrameSheet.Range(0, 0, 0, TimeFrameSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90
                TimeFrameSheet.Range(0, 0, 0, 0).EntireColumn.ColumnWidth = 40
                TimeFrameSheet.Range(0, 1, 0, 1).EntireColumn.ColumnWidth = 18
                TimeFrameSheet.Range(0, 2, 0, 2).EntireColumn.ColumnWidth = 12
                TimeFrameSheet.Range(0, 3, 0, 3).EntireColumn.ColumnWidth = 12
                ' Rows without date text are deleted from the bottom up, so deleting a row does
                ' not shift rows still to be visited. This removes the ID-only rows left by
                ' out-of-range periods.
                For u As Integer = TimeFrameSheet.UsedRange.RowCount - 1 To 1 Step -1
                    If TimeFrameSheet.Cells(u, 3).Text = "" Then
                        TimeFrameSheet.Range(u, 0, u, 0).EntireRow.Delete()
                    End If
                Next
                ' The highest period met gives the range 0 to MaxPeriod, and every period in it
                ' that no row used is appended with value 0. For periods {0, 1, 3}, one row is
                ' added for period 2. With no period met, MaxPeriod stays -1 and nothing is added.
                Dim LstOfExistingPeriods As List(Of Integer) = DicoOfAlreadyExistingRowsInTimeFrameSheet(TimeFrameSheet.Name)
                Dim MaxPeriod As Integer = -1
                For Each ThePeriod As Integer In LstOfExistingPeriods
                    If ThePeriod > MaxPeriod Then
                        MaxPeriod = ThePeriod
                    End If
                Next
                ' New rows go right after the used range, which is taken to start at row 0.
                Dim RowToAdd As Integer = TimeFrameSheet.UsedRange.RowCount
                Dim NumberOfDescriptions As Integer = -1
                If Not IsNothing(DicoOfAlreadyExistingDescriptionInTimeFrameSheet(TimeFrameSheet.Name)) Then
                    NumberOfDescriptions = CInt(DicoOfAlreadyExistingDescriptionInTimeFrameSheet(TimeFrameSheet.Name).Length / DicoOfAlreadyExistingDescriptionInTimeFrameSheet.Count - 1)
                End If
                'The missing periods are added with a zero value
                For u As Integer = 0 To MaxPeriod
                    If Not LstOfExistingPeriods.Contains(u) Then
                        Dim TheDateAsText As String = ""
                        Dim TheRealDate As Date
                        ' A period that the headings array cannot supply stops the whole export
                        ' with the CannotReadHeadingsOfTimeFrame message; Finally still runs on
                        ' this return.
                        Try
                            TheDateAsText = DicoOfAlreadyExistingDescriptionInTimeFrameSheet(TimeFrameSheet.Name)(u, 2)
                        Catch ex As Exception
                            Return My.Resources.CannotReadHeadingsOfTimeFrame
                        End Try
                        TheRealDate = GetRealDateFromDateString(TheDateAsText)
                        ' Added rows take the ID of the sheet's first data row, so they are
                        ' attached to that row.
                        TimeFrameSheet.Cells(RowToAdd, 0).Value = TimeFrameSheet.Cells(1, 0).Text
                        TimeFrameSheet.Cells(RowToAdd, 1).Value = TheRealDate
                        TimeFrameSheet.Cells(RowToAdd, 2).Value = 0
                        TimeFrameSheet.Cells(RowToAdd, 3).Value = TheDateAsText
                        RowToAdd += 1
                    End If
                Next
            Next

            ' These lookups throw if the keys are absent, which is why TaskIndex and LineNumber
            ' were forced into DicoMinutes at the start.
            Dim ColumnOfTaskIndex As Integer = DicoOfInfoForExport("{Minutes}TaskIndex").Position
            Dim ColumnOfLineNumber As Object = DicoOfInfoForExport("{Minutes}LineNumber").Position

            ' Gantt sheets are built only when the estimate has a Gantt feature and at least one
            ' range in ListOfRanges is of the Planner kind.
            If _Estimate.GanttFeature <> KindOfGanttAvailable.NoGanttFeature Then
                Dim AreThereDefinedPlannerRangeSheets As Boolean = False
                If Not IsNothing(ListOfRanges) AndAlso ListOfRanges.Count > 0 Then
                    For Each InfoAboutarange As clQDVAnalytics.OverheadNamedRange In ListOfRanges
                        If InfoAboutarange.KindOfSheet = clQDVAnalytics.KindOfOverheadSheet.Planner Then
                            AreThereDefinedPlannerRangeSheets = True
                            Exit For
                        End If
                    Next
                End If

                If AreThereDefinedPlannerRangeSheets = True Then
                    ' Unlike timeframe sheets, the Gantt sheet and every later sheet are appended
                    ' after the current last sheet, so they appear in creation order.
                    Dim GanttSheet As IWorksheet = BlankWorksheetToPopulate.Workbook.Worksheets.AddAfter(BlankWorksheetToPopulate.Workbook.Worksheets(BlankWorksheetToPopulate.Workbook.Worksheets.Count - 1))
                    GanttSheet.Name = "Gantt"
                    'We add the property!
                    GanttSheet.Names.Add("SHEETTYPE", "=""GANTT_REGULAR""")

                    'Add the headings
                    GanttSheet.Cells(0, 0).Value = "ID_of_Gantt_Task"
                    GanttSheet.Cells(0, 1).Value = "Gantt_Task_Description"
                    GanttSheet.Cells(0, 2).Value = "Starting_Date"
                    GanttSheet.Cells(0, 2).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
                    GanttSheet.Cells(0, 3).Value = "Ending_Date"
                    GanttSheet.Cells(0, 3).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
                    GanttSheet.Cells(0, 4).Value = "Duration"
                    GanttSheet.Cells(0, 5).Value = "Row_Index"
                    GanttSheet.Cells(0, 6).Value = "Is_A_Group"
                    GanttSheet.Cells(0, 7).Value = "ID_of_Parent_Group"

                    GanttSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                    GanttSheet.Range(0, 0, 0, GanttSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90

                    ' Each Gantt task gets a new GUID as its export ID. DicoOfKeyTranslated maps
                    ' the task's key in the Gantt to that GUID, and Add throws if two tasks share
                    ' a key.
                    Dim DicoOfTasksFromGantt = _Estimate.GetAllGanttTaskInfo(True, False, True)

                    Dim GanttRowToPopulate As Integer = 1
                    Dim DicoOfKeyTranslated As New Dictionary(Of String, String)

                    For Each KeyId As String In DicoOfTasksFromGantt.Keys
                        Dim InfoAboutGanttTask As Estimate.GanttInfo = DicoOfTasksFromGantt(KeyId)

                        Dim IdOfGuid = Guid.NewGuid
                        Dim SIdOfGuid As String = IdOfGuid.ToString
                        DicoOfKeyTranslated.Add(InfoAboutGanttTask.KeyInGantt, SIdOfGuid)

                        GanttSheet.Cells(GanttRowToPopulate, 0).Value = SIdOfGuid
                        GanttSheet.Cells(GanttRowToPopulate, 1).Value = InfoAboutGanttTask.TextInGantt
                        ' Start and end dates are written as OLE automation numbers in columns
                        ' formatted as date and time.
                        GanttSheet.Cells(GanttRowToPopulate, 2).Value = CDbl(InfoAboutGanttTask.StartDate.ToOADate) 'DIRECTEMENT LE NOMBRE jAPPELE A PASSER PAR UNE FONCTION WINDEV USO!!!
                        GanttSheet.Cells(GanttRowToPopulate, 3).Value = CDbl(InfoAboutGanttTask.EndDate.ToOADate)
                        GanttSheet.Cells(GanttRowToPopulate, 4).Value = InfoAboutGanttTask.Duration
                        GanttSheet.Cells(GanttRowToPopulate, 5).Value = InfoAboutGanttTask.RowIndex

                        If InfoAboutGanttTask.IsGroup = True Then
                            GanttSheet.Cells(GanttRowToPopulate, 6).Value = 1
                        Else
                            GanttSheet.Cells(GanttRowToPopulate, 6).Value = 0
                        End If

                        ' The parent key is first written in its Gantt form and translated in a
                        ' second pass, because a parent may come after its child in the
                        ' dictionary.
                        GanttSheet.Cells(GanttRowToPopulate, 7).Value = InfoAboutGanttTask.ParentKey

                        GanttRowToPopulate = GanttRowToPopulate + 1
                    Next

                    'Now, we need to align the parent group references
                    For u = 1 To GanttRowToPopulate - 1
                        ' Parent keys with no translation, an empty key included, keep their
                        ' original text.
                        Dim TheParentKeyOfTheRow As String = GanttSheet.Cells(u, 7).Text.Trim
                        If TheParentKeyOfTheRow <> "" AndAlso DicoOfKeyTranslated.ContainsKey(TheParentKeyOfTheRow) Then
                            GanttSheet.Cells(u, 7).Value = DicoOfKeyTranslated(TheParentKeyOfTheRow)
                        End If
                    Next

                    ' Assignments of rows to Gantt tasks are exported only when groups are not
                    ' collapsed or the estimate has none.
                    If PushGrouped = False Or TheSelectedEstimateHasGroups = False Then
                        'Now, the real ganttransfer sheet.
                        If IsNothing(WaitingForm) = False Then
                            WaitingForm.SetDescription = "Building Gantt sheets..."
                        End If

                        ' The usage is keyed by minute HexID, then by the row number inside the
                        ' minute, and gives the list of task assignments for that row.
                        Dim GanttUsedInTheEstimate As Dictionary(Of String, Dictionary(Of Integer, List(Of Estimate.GanttAssignationInfo))) = _Estimate.GetFullGanttUsage(Common.SignificantPart(HeadItemOfSelectedWorksheet), True)
                        If IsNothing(GanttUsedInTheEstimate) = False Then

                            Dim RowToPopulate As Integer = 1
                            Dim GanttAssignationSheet As IWorksheet = BlankWorksheetToPopulate.Workbook.Worksheets.AddAfter(BlankWorksheetToPopulate.Workbook.Worksheets(BlankWorksheetToPopulate.Workbook.Worksheets.Count - 1))
                            GanttAssignationSheet.Name = "Gantt_Transfer"
                            'We add the property!
                            GanttAssignationSheet.Names.Add("SHEETTYPE", "=""GANTTTRANSFER_REGULAR""")

                            'Add the headings
                            GanttAssignationSheet.Cells(0, 0).Value = "ID"
                            GanttAssignationSheet.Cells(0, 1).Value = "ID_of_Gantt_Task"
                            GanttAssignationSheet.Cells(0, 2).Value = "Percent_Of_Assigned_Row"

                            GanttAssignationSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                            GanttAssignationSheet.Range(0, 0, 0, GanttAssignationSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90

                            Dim TheLastHexID As String = ""
                            Dim StockedDicoWithAssignations As Dictionary(Of Integer, List(Of Estimate.GanttAssignationInfo)) = Nothing
                            ' Every main row is walked, and the assignation dictionary is looked
                            ' up only when the TaskIndex changes, since a minute's rows are
                            ' contiguous. Rows whose TaskIndex is not 24 characters long are
                            ' skipped.
                            For u = 1 To BlankWorksheetToPopulate.UsedRange.RowCount - 1
                                Dim TheHexID As String = BlankWorksheetToPopulate.Cells(u, ColumnOfTaskIndex).Text

                                ' LineNumber gives the row number inside the minute, which is the
                                ' key of the assignation dictionary.
                                Dim TheOriginalRowInTheEstimate As Integer = CInt(BlankWorksheetToPopulate.Cells(u, ColumnOfLineNumber).Value)

                                If TheHexID.Length = 24 Then
                                    If TheHexID <> TheLastHexID Then
                                        If IsNothing(GanttUsedInTheEstimate) = False Then
                                            If GanttUsedInTheEstimate.ContainsKey(TheHexID) Then
                                                StockedDicoWithAssignations = GanttUsedInTheEstimate(TheHexID)
                                            Else
                                                StockedDicoWithAssignations = Nothing
                                            End If
                                        End If
                                        TheLastHexID = TheHexID
                                    End If

                                    'Check if line can be exported, deals with Gantt, and with excluded columns, too...
                                    If IsNothing(StockedDicoWithAssignations) = False AndAlso StockedDicoWithAssignations.ContainsKey(TheOriginalRowInTheEstimate) Then
                                        ' One transfer row per assignation: the export row's GUID,
                                        ' the GUID of the task found through DicoOfKeyTranslated,
                                        ' and the percentage as a fraction (50 becomes 0.5). A
                                        ' task GUID missing from the translation throws into the
                                        ' Catch.
                                        Dim TheListOfGanttTasks As List(Of Estimate.GanttAssignationInfo) = StockedDicoWithAssignations(TheOriginalRowInTheEstimate)
                                        For Each infoAboutGanttTask As Estimate.GanttAssignationInfo In TheListOfGanttTasks
                                            Dim IdOfTheGanttTask As String = infoAboutGanttTask.GUIDofGanttTask
                                            If IdOfTheGanttTask <> "" Then
                                                GanttAssignationSheet.Cells(RowToPopulate, 0).Value = BlankWorksheetToPopulate.Cells(u, 0).Text.Trim 'The ID of Hexid code of the Row (each row in the estimate has an ID, and each export to universe too, to recover it in a subsequent import phase)
                                                GanttAssignationSheet.Cells(RowToPopulate, 1).Value = DicoOfKeyTranslated(IdOfTheGanttTask)
                                                GanttAssignationSheet.Cells(RowToPopulate, 2).Value = CDbl(infoAboutGanttTask.PercentAssigned / 100)
                                            End If
                                            RowToPopulate = RowToPopulate + 1
                                        Next
                                    End If
                                End If
                            Next
                        End If

                    End If

                End If
            End If


            If IsNothing(WaitingForm) = False Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage6
            End If

            'Now, we deal with the second part of the sheet, explaining the
            Dim WbsWorksheet As IWorksheet = _Estimate.GetWBSWorkbook(TheVersion).Worksheets(1)

            ' Each WBS field is matched to the column of the WBS worksheet whose row 1 holds its
            ' WbsId, scanning from column 26; a field with no match stays out of this dictionary.
            ' The WBS workbook is taken for the same version as the export.
            Dim DicoOfPositionOfWBSColumns As New Dictionary(Of String, Integer)


            For Each kvp As KeyValuePair(Of String, ColInfoForExport) In DicoOfInfoForExport

                'A WBS field potentially
                If kvp.Key.StartsWith("{Wbs}") Then

                    'We need the Wbsid of the related item, nothing more for the moment.
                    Dim WbsId As Integer = kvp.Value.WbsId

                    'We search the column where this item is displayed on the wbs sheet
                    For u As Integer = 26 To WbsWorksheet.UsedRange.ColumnCount - 1
                        If WbsWorksheet.Cells(1, u).Value = WbsId Then
                            DicoOfPositionOfWBSColumns.Add(kvp.Key, u)
                            Exit For
                        End If
                    Next

                End If

            Next

            ' The head item code is read from row 2 of the source sheet only when _0_WBS_Item was
            ' located; otherwise it stays empty.
            If DicoOfPositionOfWBSColumns.ContainsKey("{Wbs}_0_WBS_Item") Then
                ReturnedHeadWBSItemCode = SourceSheet.Cells(2, DicoOfPositionOfWBSColumns("{Wbs}_0_WBS_Item")).Text
            End If


            'We rebuild a dictionnary which allows us to find the position of each row in the actual Estimate
            Dim DicoOfLineNumbers As New Dictionary(Of String, Integer)
            ' Background calculation of the source workbook set is switched off before the source
            ' rows are scanned.
            SelectedWorksheet.WorkbookSet.BackgroundCalculation = False
            ' Maps each 24-character row ID of the source sheet, from row 2 down, to its row
            ' index; a duplicate ID makes Add throw.
            For u As Integer = 2 To SelectedWorksheet.UsedRange.RowCount - 1 'avoid the head
                Dim stUniqueId As String = SelectedWorksheet.Cells(u, 0).Text
                If stUniqueId.Length = 24 Then
                    DicoOfLineNumbers.Add(stUniqueId, u)
                End If
            Next

            ' TheLastHexIdCode and ParentArray carry over from row to row, so parent rows are
            ' computed once per minute.
            Dim TheLastHexIdCode As Object = ""
            Dim TheLastIndexWhereTheRowIsDisplayed As Integer = -1
            Dim ParentArray As Dictionary(Of Integer, Integer) = Nothing

            'We populate it for the rows in the wbs!
            For u As Integer = 1 To BlankWorksheetToPopulate.UsedRange.RowCount - 1 'avoid the head

                ' The walk stops at the first row whose TaskIndex is empty or not text. Minute
                ' blocks start at row 1 without gaps, so that row marks the end of the data.
                If IsNothing(dt(u, ColumnOfTaskIndex)) OrElse dt(u, ColumnOfTaskIndex).Type <> SpreadsheetGear.Advanced.Cells.ValueType.Text Then
                    Exit For
                End If

                ' When the minute changes, its source row is looked up, which throws if the ID is
                ' not on the source sheet, and GetParentRows computes its parents.
                ' PopulateRowWithWBSData then gets the export row, source row, column layout, WBS
                ' column positions and selling-price flag. Later rows of the same minute reuse
                ' that source row and those parents.
                Dim thecurrentTaskIndex As String = dt(u, ColumnOfTaskIndex).Text
                If thecurrentTaskIndex <> TheLastHexIdCode Then
                    TheLastIndexWhereTheRowIsDisplayed = DicoOfLineNumbers(thecurrentTaskIndex)
                    ParentArray = GetParentRows(TheLastIndexWhereTheRowIsDisplayed, DicoOfLineNumbers)

                    PopulateRowWithWBSData(u, TheLastIndexWhereTheRowIsDisplayed, dt,
                                           DicoOfInfoForExport, DicoOfPositionOfWBSColumns, ParentArray, DataSourceWasBuiltWithAccurateSellingPrices)
                ElseIf TheLastIndexWhereTheRowIsDisplayed > -1 Then
                    PopulateRowWithWBSData(u, TheLastIndexWhereTheRowIsDisplayed, dt,
                                           DicoOfInfoForExport, DicoOfPositionOfWBSColumns, ParentArray, DataSourceWasBuiltWithAccurateSellingPrices)
                End If
                TheLastHexIdCode = thecurrentTaskIndex

            Next

            If IsNothing(WaitingForm) = False Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage7
            End If

            'Now, I deal with varcols
            Dim WbSformThereDefinitionsOfVarCols As IWorkbook = Nothing

            '==>We had tree tables (varcols items), we need to add them to avoid querying everything each time once we meet a varcol setoffield or list below.
            Dim DicOVarColsAndTreesData As New Dictionary(Of String, Dictionary(Of String, clQDVAnalytics.TheTreeDicoData))

            ' Tree data for variable columns. For each minute field that is split or is a
            ' timeframe set of fields, the matching entry of _VarColsMinutes (entries reserved for
            ' the system are skipped) tells which overhead sheet lists its items. That sheet is
            ' then read into a dictionary from item ID to item path.
            For Each kvp As KeyValuePair(Of String, ColInfoForExport) In DicoOfInfoForExport

                'A WBS field potentially
                If kvp.Key.StartsWith("{Minutes}") Then

                    If kvp.Value.MustSplitInto8Levels = True Or kvp.Value.IsATimeFrameSetOfField = True Then 'OK, we reach that point here only with varcols

                        For Each rowBuild As KeyValuePair(Of String, ColumnDefiner) In _VarColsMinutes
                            Dim TheColumnParameters As ColumnDefiner = rowBuild.Value
                            If TheColumnParameters.ReservedForSystem = True Then
                                Continue For
                            End If
                            If rowBuild.Key = kvp.Value.Mnemonic Then 'OK, we detect a varcol field!

                                Dim TheCorrespondingTabName As String = ""
                                Dim ColumnWeNeedToAutomaticallyStop As Integer = 0
                                ' A list box field is looked up on a "LIST BOX" sheet whose IV4
                                ' cell equals the field mnemonic; otherwise its SetOfFields name
                                ' is looked up on a MATERIAL, WORKFORCE, WBS, TIMEFRAMEM or
                                ' TIMEFRAMEW sheet. IV2 holds the sheet type, and sheets whose
                                ' name ends in "_template" are skipped.
                                If rowBuild.Value.ListBox > 0 Then
                                    'OK, now, we have numerous cases!
                                    TheCorrespondingTabName = rowBuild.Key

                                    'We add it to the list
                                    If IsNothing(WbSformThereDefinitionsOfVarCols) = True Then
                                        ' The overhead workbook is loaded once, for the export's
                                        ' version, and shared by every field.
                                        WbSformThereDefinitionsOfVarCols = _Estimate.GetOverheadWorkbook(TheVersion) 'because, as we work in the excel view, we do not want the protections...
                                    End If

                                    For Each Worksheet As IWorksheet In WbSformThereDefinitionsOfVarCols.Worksheets
                                        If Worksheet.Name.ToLower.EndsWith("_template") Then
                                            Continue For
                                        End If

                                        Dim TheTypeOfWorksheet As String = Worksheet.Range("IV2").Text
                                        If TheTypeOfWorksheet = "LIST BOX" Then 'We assume that these worksheet necessarily do exist
                                            Dim TheNameOfCurrentEstimate As String = Worksheet.Range("IV4").Text

                                            If TheNameOfCurrentEstimate = TheCorrespondingTabName Then

                                                'We search the value of the next showing total core estimate
                                                For u = 12 To Worksheet.UsedRange.RowCount - 1
                                                    ' Item rows start at row 12 and end just above the
                                                    ' row whose column 255 reads "TOTAL CORE ESTIMATE".
                                                    ' If that text is missing, or is found at row 12,
                                                    ' the stop stays below 12 and the search leaves the
                                                    ' worksheet loop with no tree for this field.
                                                    If Worksheet.Cells(u, 255).Text = "TOTAL CORE ESTIMATE" Then
                                                        ColumnWeNeedToAutomaticallyStop = u - 1
                                                        Exit For
                                                    End If
                                                Next

                                                If ColumnWeNeedToAutomaticallyStop < 12 Then 'et oui!
                                                    Exit For
                                                End If

                                                Dim TheDicoTreeData As New Dictionary(Of String, clQDVAnalytics.TheTreeDicoData)

                                                'Now, we read the row from 12 to the final row
                                                For u As Integer = 12 To ColumnWeNeedToAutomaticallyStop
                                                    ' For each item ID, a path up the outline is built.
                                                    ' Walking upward, each row whose outline level is
                                                    ' one less than the current one is appended after
                                                    ' "|" and becomes the new current level. For item C
                                                    ' at level 3 under B at level 2 under A at level 1,
                                                    ' Mnemonic becomes "C|B|A" and FullName holds the
                                                    ' matching descriptions. The first row with a given
                                                    ' ID wins.
                                                    If Worksheet.Cells(u, 0).Text.Trim <> "" AndAlso TheDicoTreeData.ContainsKey(Worksheet.Cells(u, 0).Text.Trim) = False Then
                                                        Dim StringOfRowIDs As String = Worksheet.Cells(u, 0).Text.Trim
                                                        Dim StringOfRowDescr As String = Worksheet.Cells(u, 1).Text.Trim
                                                        If Worksheet.Cells(u, 0).EntireRow.OutlineLevel > 1 Then
                                                            Dim TheCurrentOutlinelevel As Integer = Worksheet.Cells(u, 0).EntireRow.OutlineLevel
                                                            'we go up!
                                                            For upRows As Integer = u - 1 To 12 Step -1
                                                                If Worksheet.Cells(upRows, 0).EntireRow.OutlineLevel = TheCurrentOutlinelevel - 1 Then
                                                                    StringOfRowIDs &= "|" & Worksheet.Cells(upRows, 0).Text.Trim
                                                                    StringOfRowDescr &= "|" & Worksheet.Cells(upRows, 1).Text.Trim
                                                                    TheCurrentOutlinelevel -= 1
                                                                    If TheCurrentOutlinelevel < 1 Then
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Next
                                                        End If
                                                        Dim infoAboutThelevelUp As New clQDVAnalytics.TheTreeDicoData
                                                        infoAboutThelevelUp.Mnemonic = StringOfRowIDs
                                                        infoAboutThelevelUp.FullName = StringOfRowDescr
                                                        TheDicoTreeData.Add(Worksheet.Cells(u, 0).Text.Trim, infoAboutThelevelUp)
                                                    End If
                                                Next

                                                ' Stored under the export key, with its "{Minutes}"
                                                ' prefix, which is how the step below finds the
                                                ' column layout.
                                                DicOVarColsAndTreesData.Add(kvp.Key, TheDicoTreeData)

                                                Exit For 'Useless to scroll into other sheets.

                                            End If

                                        End If

                                    Next


                                Else

                                    ' Set-of-fields fields follow the same row range and path
                                    ' building as list boxes; only the accepted sheet types
                                    ' differ.
                                    If rowBuild.Value.SetOfFields <> "" Then
                                        TheCorrespondingTabName = rowBuild.Value.SetOfFields
                                        'We add it to the list
                                        If IsNothing(WbSformThereDefinitionsOfVarCols) = True Then
                                            WbSformThereDefinitionsOfVarCols = _Estimate.GetOverheadWorkbook(TheVersion) 'because, as we work in the excel view, we do not want the protections...
                                        End If

                                        For Each Worksheet As IWorksheet In WbSformThereDefinitionsOfVarCols.Worksheets
                                            If Worksheet.Name.ToLower.EndsWith("_template") Then
                                                Continue For
                                            End If
                                            Dim TheTypeOfWorksheet As String = Worksheet.Range("IV2").Text
                                            If TheTypeOfWorksheet = "MATERIAL" OrElse TheTypeOfWorksheet = "WORKFORCE" OrElse TheTypeOfWorksheet = "WBS" OrElse TheTypeOfWorksheet = "TIMEFRAMEM" OrElse TheTypeOfWorksheet = "TIMEFRAMEW" Then 'We assume that these worksheet necessarily do exist
                                                Dim TheNameOfCurrentEstimate As String = Worksheet.Range("IV4").Text

                                                If TheNameOfCurrentEstimate = TheCorrespondingTabName Then
                                                    'We search the value of the next showing total core estimate
                                                    For u = 12 To Worksheet.UsedRange.RowCount - 1
                                                        If Worksheet.Cells(u, 255).Text = "TOTAL CORE ESTIMATE" Then
                                                            ColumnWeNeedToAutomaticallyStop = u - 1
                                                            Exit For
                                                        End If
                                                    Next

                                                    If ColumnWeNeedToAutomaticallyStop < 12 Then 'et oui!
                                                        Exit For
                                                    End If

                                                    Dim TheDicoTreeData As New Dictionary(Of String, clQDVAnalytics.TheTreeDicoData)

                                                    'Now, we read the row from 12 to the final row
                                                    For u As Integer = 12 To ColumnWeNeedToAutomaticallyStop
                                                        If Worksheet.Cells(u, 0).Text.Trim <> "" AndAlso TheDicoTreeData.ContainsKey(Worksheet.Cells(u, 0).Text.Trim) = False Then
                                                            Dim StringOfRowIDs As String = Worksheet.Cells(u, 0).Text.Trim
                                                            Dim StringOfRowDescr As String = Worksheet.Cells(u, 1).Text.Trim
                                                            If Worksheet.Cells(u, 0).EntireRow.OutlineLevel > 1 Then
                                                                Dim TheCurrentOutlinelevel As Integer = Worksheet.Cells(u, 0).EntireRow.OutlineLevel
                                                                'we go up!
                                                                For upRows As Integer = u - 1 To 12 Step -1
                                                                    If Worksheet.Cells(upRows, 0).EntireRow.OutlineLevel = TheCurrentOutlinelevel - 1 Then
                                                                        StringOfRowIDs &= "|" & Worksheet.Cells(upRows, 0).Text.Trim
                                                                        StringOfRowDescr &= "|" & Worksheet.Cells(upRows, 1).Text.Trim
                                                                        TheCurrentOutlinelevel -= 1
                                                                        If TheCurrentOutlinelevel < 1 Then
                                                                            Exit For
                                                                        End If
                                                                    End If
                                                                Next
                                                            End If
                                                            Dim infoAboutThelevelUp As New clQDVAnalytics.TheTreeDicoData
                                                            infoAboutThelevelUp.Mnemonic = StringOfRowIDs
                                                            infoAboutThelevelUp.FullName = StringOfRowDescr
                                                            TheDicoTreeData.Add(Worksheet.Cells(u, 0).Text.Trim, infoAboutThelevelUp)
                                                        End If
                                                    Next

                                                    DicOVarColsAndTreesData.Add(kvp.Key, TheDicoTreeData)

                                                    Exit For 'Useless to scroll into other sheets.

                                                End If
                                            End If
                                        Next

                                    End If

                                End If

                            End If

                        Next

                    End If

                End If

            Next

            ' Applies the trees to the main sheet: the raw ID in each row of a tree column is
            ' looked up and its path is spread into the level columns. IDs with no entry in the
            ' tree are left alone.
            If DicOVarColsAndTreesData.Count > 0 Then
                'Here, for each column with multiple levels, we retrieve the minute!
                For Each kvp As KeyValuePair(Of String, Dictionary(Of String, clQDVAnalytics.TheTreeDicoData)) In DicOVarColsAndTreesData

                    'On the entire column, we'll translate the ID into the fullname, using recursivity.
                    If DicoOfInfoForExport.ContainsKey(kvp.Key) = True Then

                        'We must iterate a priori
                        Dim MustSplitInto8Levels As Boolean = DicoOfInfoForExport(kvp.Key).MustSplitInto8Levels
                        Dim IsATimeFrameSetOfField As Boolean = DicoOfInfoForExport(kvp.Key).IsATimeFrameSetOfField
                        Dim ColumnPosition As Integer = DicoOfInfoForExport(kvp.Key).Position

                        Dim TheDicoColumn As Dictionary(Of String, clQDVAnalytics.TheTreeDicoData) = kvp.Value

                        'OK, we read through the Range
                        For u As Integer = 1 To BlankWorksheetToPopulate.UsedRange.RowCount - 1 'avoid the head

                            ' Empty cells, read as Nothing, and empty text are both skipped.
                            If Not IsNothing(dt(u, ColumnPosition)) Then
                                Dim StUniqueID As String = dt(u, ColumnPosition).Text

                                If StUniqueID <> "" Then
                                    'Up to here, we read the raw text.
                                    Dim InfoAboutThelevelUp As clQDVAnalytics.TheTreeDicoData = Nothing

                                    If TheDicoColumn.ContainsKey(StUniqueID) Then
                                        InfoAboutThelevelUp = TheDicoColumn(StUniqueID)
                                        ' Element 0 of each path is the item itself and the last
                                        ' element is the topmost ancestor.
                                        Dim ArrayOfHexIds() As String = Split(InfoAboutThelevelUp.Mnemonic, "|")

                                        Dim ArrayOfFullDescr() As String = Split(InfoAboutThelevelUp.FullName, "|")

                                        Dim PositionWhereToPutTheData As Integer = 1

                                        ' Unsplit columns are touched only for timeframe sets of
                                        ' fields, where the item's own description goes into the
                                        ' next column.
                                        If MustSplitInto8Levels = False Then
                                            If IsATimeFrameSetOfField = True Then 'Dirty patch (sorry) but it's because now we export also numerical value for _KindID, and for GetFreeList, that's a way to respect the GetFreeList standard
                                                dt.SetText(u, ColumnPosition + 1, ArrayOfFullDescr(0))
                                            End If
                                        Else
                                            If IsATimeFrameSetOfField = True Then
                                                dt.SetText(u, ColumnPosition + 9, ArrayOfFullDescr(0))
                                            End If

                                            ' The path is written from the top down, so the
                                            ' topmost ancestor lands in level 1: for "C|B|A",
                                            ' levels 1 to 3 get A, B and C. The description
                                            ' levels, nine columns further along, get the matching
                                            ' descriptions. Paths deeper than eight keep only
                                            ' their top eight levels.
                                            For u2 As Integer = ArrayOfHexIds.Count - 1 To 0 Step -1
                                                dt.SetText(u, ColumnPosition + PositionWhereToPutTheData, ArrayOfHexIds(u2))
                                                dt.SetText(u, ColumnPosition + PositionWhereToPutTheData + 9, ArrayOfFullDescr(u2))
                                                PositionWhereToPutTheData += 1
                                                If PositionWhereToPutTheData > 8 Then
                                                    Exit For
                                                End If
                                            Next

                                        End If
                                    End If

                                End If

                            End If
                        Next

                    End If


                Next

            End If

            If IsNothing(WaitingForm) = False Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage27
            End If

            'Possibly internal quantity...
            Dim PositionOfWBSInternalQuantity As Integer = -1
            Dim PositionOfWBSInternalQuantityOptions As Integer = -1


            ' These lookups rely on the columns forced into the dictionaries at the start.
            PositionOfWBSInternalQuantity = DicoOfInfoForExport("{Minutes}WBS_InternalQuantity").Position
            PositionOfWBSInternalQuantityOptions = DicoOfInfoForExport("{Minutes}WBS_InternalQuantityOptions").Position
            Dim PositionOfMinuteQuantity As Integer = DicoOfInfoForExport("{Minutes}Quantity").Position
            Dim PositionOfWBSInternalWBSQuantity As Integer = DicoOfInfoForExport("{Wbs}_3_WBS_Quantity").Position
            Dim PositionOfWBSInternalIsOptionFlag As Integer = DicoOfInfoForExport("{Minutes}WBS_IsOption").Position

            '==>TreatQuantities!!!<==
            For u As Integer = 0 To BlankWorksheetToPopulate.UsedRange.ColumnCount - 1
                ' Quantity step, limited to sum-field columns. For each row with a value, the
                ' option flag picks the options internal quantity column or the plain one, and the
                ' value times that quantity gives the global quantity. Under a heading starting
                ' with "_" it is then divided by the WBS quantity, or set to 0 when that is 0.
                ' Value 5 with internal quantity 4 gives 20; under "_X" with WBS quantity 2 it
                ' becomes 10.
                If LstOfValuesWhereToPopulateTimeFrameDescriptions.Contains(u) Then
                    Dim firstRowValue = dt(0, u)
                    If IsNothing(firstRowValue) = False Then
                        Dim TheColumnWithTimeFramePeriod As Boolean = False
                        If firstRowValue.Text.StartsWith("_") Then
                            'That means I have a timeframe column.
                            TheColumnWithTimeFramePeriod = True
                        End If
                        For u2 As Integer = 1 To BlankWorksheetToPopulate.UsedRange.RowCount - 1
                            Dim CurrentValue = dt(u2, u)
                            'OK, we did check all and did confirm that the task index has a value (to obtain the minute quantity).
                            If IsNothing(CurrentValue) = False Then
                                Dim TheTaskIsAnOptionTask As Boolean = False
                                ' A flag of 1 or more marks an option task; an empty flag cell
                                ' means a regular task.
                                Dim theIsOptionCellValue As IValue = dt(u2, PositionOfWBSInternalIsOptionFlag)
                                If IsNothing(theIsOptionCellValue) = False Then
                                    If theIsOptionCellValue.Number >= 1 Then
                                        TheTaskIsAnOptionTask = True
                                    End If
                                End If
                                Dim ColumnPositionWhereWeDoGetQuantities = PositionOfWBSInternalQuantity
                                If TheTaskIsAnOptionTask = True Then
                                    ColumnPositionWhereWeDoGetQuantities = PositionOfWBSInternalQuantityOptions
                                End If
                                Dim ThePeriodicalCellWhichGivesTheQuantity = dt(u2, ColumnPositionWhereWeDoGetQuantities)
                                If IsNothing(ThePeriodicalCellWhichGivesTheQuantity) = False Then
                                    'OK, we'll need the wbs quantity
                                    Dim ThePeriodicalCellWhichGivesTheWBSQuantity = dt(u2, PositionOfWBSInternalWBSQuantity)
                                    ' An empty WBS quantity cell counts as 0, which sends the
                                    ' quantity of an underscore-headed column to 0.
                                    Dim ValueOfWBSQuantity As Double = 0
                                    If IsNothing(ThePeriodicalCellWhichGivesTheWBSQuantity) = False Then
                                        ValueOfWBSQuantity = ThePeriodicalCellWhichGivesTheWBSQuantity.Number
                                    End If
                                    'Now, we have the two we need to make the calculation, we do not even test if they are numeric, IT IS!!! ;-)
                                    Dim ThePeriodicalValueOfQuantity As Double = CurrentValue.Number * ThePeriodicalCellWhichGivesTheQuantity.Number
                                    'Now, if at this point if the column is a timeframe column, we divide the periodical quantity by the selling quantity
                                    If TheColumnWithTimeFramePeriod Then
                                        If ValueOfWBSQuantity <> 0 Then
                                            ThePeriodicalValueOfQuantity = ThePeriodicalValueOfQuantity / ValueOfWBSQuantity
                                        Else
                                            ThePeriodicalValueOfQuantity = 0
                                        End If
                                    End If
                                    'OK, now, we need to copy the value into the export. Two cases, for timeframe numeric values, we do not need it again. For scalar values, it is necessary.
                                    If TheTaskIsAnOptionTask = False Then
                                        ' The _GLOBAL_ column is filled only for tasks that are
                                        ' not options. _BRANCH_ is filled for both whenever the
                                        ' calling branch quantity is not zero: 20 with a branch
                                        ' quantity of 4 gives 5.
                                        dt.SetNumber(u2, u + 1, ThePeriodicalValueOfQuantity)
                                    End If
                                    If InternalQuantityOfCallingBranch <> 0 Then
                                        dt.SetNumber(u2, u + 2, ThePeriodicalValueOfQuantity / InternalQuantityOfCallingBranch)
                                    End If

                                End If

                            End If

                        Next

                    End If

                End If

            Next

            If IsNothing(WaitingForm) = False Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage8
            End If

            'Add the global variables sheet if any
            Dim GLVSheet As IWorksheet = BlankWorksheetToPopulate.Workbook.Worksheets.AddAfter(BlankWorksheetToPopulate.Workbook.Worksheets(BlankWorksheetToPopulate.Workbook.Worksheets.Count - 1))
            ' The Global_Variables sheet is always added but only filled when DicoGLV has entries.
            GLVSheet.Name = "Global_Variables"
            'We add the property!
            GLVSheet.Names.Add("SHEETTYPE", "=""GLOBALVARIABLES_REGULAR""")

            'We fil it if necessary with the headings
            If DicoGLV.Count > 0 Then
                'We add two additional column at start
                Dim DicoValuesInActualVersion As Dictionary(Of String, Estimate.GlobalVarInfo) = _Estimate.GetGlobalVariables(TheVersion)

                ' Variables present both in the version's globals and in DicoGLV get one column
                ' each from column 2 on, in the order of the version's dictionary. Row 1 holds the
                ' value, masked with the same markers as minute values when it depends on selling
                ' prices that are not accurate. Conversion failures are swallowed and leave the
                ' cell empty.
                Dim ActualPositionGLV As Integer = 2 'because we add the source and the version
                For Each kvpValue As Estimate.GlobalVarInfo In DicoValuesInActualVersion.Values
                    If DicoGLV.ContainsKey(kvpValue.VarName) Then
                        GLVSheet.Cells(0, ActualPositionGLV).Value = kvpValue.VarName
                        If DicoGLV(kvpValue.VarName).IsSellingPriceDependent = True AndAlso DataSourceWasBuiltWithAccurateSellingPrices = False Then 'The GLV value might be dependent upon a selling price.
                            Select Case kvpValue.VarType
                                Case Estimate.EGlobalVarType.TypeNumeric
                                    GLVSheet.Cells(1, ActualPositionGLV).Value = CDbl(-9999999999.9999)
                                Case Estimate.EGlobalVarType.TypeString
                                    GLVSheet.Cells(1, ActualPositionGLV).Value = "N/A"
                                Case Estimate.EGlobalVarType.TypeDate
                                    Try
                                        GLVSheet.Cells(1, ActualPositionGLV).Value = 1
                                        GLVSheet.Cells(1, ActualPositionGLV).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
                                    Catch
                                    End Try
                            End Select
                        Else 'The GLV value is NOT selling prise dependant, we export it ALL THE TIME.
                            Select Case kvpValue.VarType
                                Case Estimate.EGlobalVarType.TypeNumeric
                                    Try
                                        GLVSheet.Cells(1, ActualPositionGLV).Value = CDbl(kvpValue.Value)
                                    Catch
                                    End Try
                                Case Estimate.EGlobalVarType.TypeString
                                    GLVSheet.Cells(1, ActualPositionGLV).Value = CStr(kvpValue.Value)
                                Case Estimate.EGlobalVarType.TypeDate
                                    Try
                                        GLVSheet.Cells(1, ActualPositionGLV).Value = CDate(kvpValue.Value).ToOADate
                                        GLVSheet.Cells(1, ActualPositionGLV).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
                                    Catch
                                    End Try
                            End Select
                        End If
                        ActualPositionGLV += 1
                    End If
                Next
                GLVSheet.Cells(0, 0).Value = "Source estimate name"
                GLVSheet.Cells(0, 1).Value = "Source estimate version"
                If SubstituteFileName = "" Then
                    GLVSheet.Cells(1, 0).Value = _TheFileName
                Else
                    GLVSheet.Cells(1, 0).Value = SubstituteFileName
                End If
                ' Columns 0 and 1 repeat the source name and version, the same way as on the main
                ' sheet.
                GLVSheet.Cells(1, 1).Value = TheVersionID

                GLVSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
                GLVSheet.Range(0, 0, 0, GLVSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90
            End If


            If IsNothing(WaitingForm) = False Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage9
            End If

            'Finally, we close the process with the ignored items
            Dim IgnoredItemsSheet As IWorksheet = BlankWorksheetToPopulate.Workbook.Worksheets.AddAfter(BlankWorksheetToPopulate.Workbook.Worksheets(BlankWorksheetToPopulate.Workbook.Worksheets.Count - 1))
            'We add the property!
            IgnoredItemsSheet.Names.Add("SHEETTYPE", "=""IGNOREDITEMS_REGULAR""")

            ' The Ignored_Items sheet lists every entry of IgnoredHexIDs with the source name,
            ' version and HexID. It adds the level from column 2 of the entry's source row, plus
            ' the WBS item and description when those WBS columns were located.
            Dim IgnoredItemsSheetAsIValues As IValues = CType(IgnoredItemsSheet, IValues)
            IgnoredItemsSheet.Name = "Ignored_Items"
            'We add the necessary headings for the Ignored Items sheet.
            IgnoredItemsSheetAsIValues.SetText(0, 0, "Source estimate name")
            IgnoredItemsSheetAsIValues.SetText(0, 1, "Source estimate version")
            IgnoredItemsSheetAsIValues.SetText(0, 2, "TaskIndex")
            IgnoredItemsSheetAsIValues.SetText(0, 3, "WBS_Level")
            IgnoredItemsSheetAsIValues.SetText(0, 4, "_0_WBS_Item")
            IgnoredItemsSheetAsIValues.SetText(0, 5, "_1_WBS_Description")

            IgnoredItemsSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
            IgnoredItemsSheet.Range(0, 0, 0, IgnoredItemsSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90

            Dim PushWBSItem As Boolean = False
            Dim PushWBSDescription As Boolean = False
            If DicoOfPositionOfWBSColumns.ContainsKey("{Wbs}_0_WBS_Item") Then
                PushWBSItem = True
            End If
            If DicoOfPositionOfWBSColumns.ContainsKey("{Wbs}_1_WBS_Description") Then
                PushWBSDescription = True
            End If

            Dim IgnoredItemsCounter As Integer = 1

            '(we are doing the first copy of the items which are ignored.)
            For Each infoAboutIgnoredItem As Estimate.WBSInfoForAnalytics In IgnoredHexIDs

                If SubstituteFileName = "" Then
                    IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 0, _TheFileName) '"source estimate name")
                Else
                    IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 0, SubstituteFileName) '"source estimate name")
                End If

                IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 1, TheVersionID) '"source estimate version")
                ' Columns 4 and 5 stay empty when the matching WBS column was not found, because
                ' the flags computed above are false.
                IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 2, infoAboutIgnoredItem.HexID)
                'OK, the level of the item is here
                IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 3, SourceSheet.Cells(infoAboutIgnoredItem.RowInWBSSource, 2).Text)


                If PushWBSItem = True Then
                    IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 4, SourceSheet.Cells(infoAboutIgnoredItem.RowInWBSSource, DicoOfPositionOfWBSColumns("{Wbs}_0_WBS_Item")).Text)
                End If
                If PushWBSDescription = True Then
                    IgnoredItemsSheetAsIValues.SetText(IgnoredItemsCounter, 5, SourceSheet.Cells(infoAboutIgnoredItem.RowInWBSSource, DicoOfPositionOfWBSColumns("{Wbs}_1_WBS_Description")).Text)
                End If

                IgnoredItemsCounter += 1

            Next

            ' Any column beyond the six expected ones is deleted.
            If IgnoredItemsSheet.UsedRange.ColumnCount > 6 Then
                IgnoredItemsSheet.Range(0, 6, 0, IgnoredItemsSheet.UsedRange.ColumnCount).EntireColumn.Delete()
            End If

            ' The Information sheet repeats the export's metadata in row 1; the same values are
            ' also written as workbook names further down.
            Dim InformationSheet As IWorksheet = BlankWorksheetToPopulate.Workbook.Worksheets.AddAfter(BlankWorksheetToPopulate.Workbook.Worksheets(BlankWorksheetToPopulate.Workbook.Worksheets.Count - 1))
            'We add the property!
            InformationSheet.Names.Add("SHEETTYPE", "=""INFORMATION_REGULAR""")

            'As a conclusion, I create an ultimate Information sheet which contains all the information about the item I have decided to build there
            InformationSheet.Name = "Information"

            Dim DateOfIssue As Double

            ' The output parameters are assigned only here, so an exception raised before this
            ' point leaves the caller's values unchanged.
            CreationDate = Date.Now
            DateOfIssue = CreationDate.ToOADate
            ReturnedHeadItem = ReturnedHeadWBSItemCode

            'We add the necessary headings for the information sheet
            InformationSheet.Cells(0, 0).Value = "Source estimate name"
            InformationSheet.Cells(0, 1).Value = "Source estimate version"
            InformationSheet.Cells(0, 2).Value = "Head Branch Item"
            InformationSheet.Cells(0, 3).Value = "Date of Issue"
            InformationSheet.Cells(0, 4).Value = "full path to Source estimate"
            InformationSheet.Cells(0, 5).Value = "Has accurate selling prices"
            InformationSheet.Cells(0, 6).Value = "Groups are collapsed"
            InformationSheet.Cells(0, 7).Value = "Contains Groups"

            InformationSheet.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
            InformationSheet.Range(0, 0, 0, InformationSheet.UsedRange.ColumnCount - 1).Cells.Orientation = 90


            If SubstituteFileName = "" Then
                InformationSheet.Cells(1, 0).Value = _TheFileName
            Else
                InformationSheet.Cells(1, 0).Value = SubstituteFileName
            End If
            InformationSheet.Cells(1, 1).Value = TheVersionID
            InformationSheet.Cells(1, 2).Value = ReturnedHeadWBSItemCode
            InformationSheet.Cells(1, 3).Value = DateOfIssue
            InformationSheet.Cells(1, 3).EntireColumn.NumberFormat = "m/d/yyyy hh:mm:ss"
            InformationSheet.Cells(1, 4).Value = _Estimate.FullPathOnDisk
            ' The accuracy, collapsed-groups and contains-groups flags are written as the texts
            ' YES and NO, the same texts used in the workbook names.
            If DataSourceWasBuiltWithAccurateSellingPrices Then
                InformationSheet.Cells(1, 5).Value = "YES"
            Else
                InformationSheet.Cells(1, 5).Value = "NO"
            End If

            If PushGrouped Then
                InformationSheet.Cells(1, 6).Value = "YES"
            Else
                InformationSheet.Cells(1, 6).Value = "NO"
            End If

            If TheSelectedEstimateHasGroups Then
                InformationSheet.Cells(1, 7).Value = "YES"
            Else
                InformationSheet.Cells(1, 7).Value = "NO"
            End If

            BlankWorksheetToPopulate.Range(0, 0, 0, 0).EntireRow.RowHeight = 250
            BlankWorksheetToPopulate.Range(0, 0, 0, BlankWorksheetToPopulate.UsedRange.ColumnCount - 1).Cells.Orientation = 90

            BlankWorksheetToPopulate.Range(0, 0, 0, 0).EntireColumn.ColumnWidth = 40

            'Now, I'm going to test if I can add names to the workbook and possibly the named ranges of the head tabs (after the end of the closure
            BlankWorksheetToPopulate.Select()
            ' Workbook names hold the metadata as formula constants, with texts wrapped in double
            ' quotes; the source name is the estimate's file name without extension.
            BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_EstimateSource", "=""" & IO.Path.GetFileNameWithoutExtension(_Estimate.FullPathOnDisk) & """")
            BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_HeadItem", "=""" & ReturnedHeadWBSItemCode & """")
            BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_EstimateVersion", "=""" & TheVersionID & """")
            ' The date is written as its serial number with the current culture's decimal
            ' separator replaced by ".", so a number formatted as "1234,5" becomes the formula
            ' "=1234.5".
            BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_DateOfIssue", "=" & DateOfIssue.ToString.Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.ToString, "."))

            If DataSourceWasBuiltWithAccurateSellingPrices = True Then
                BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_HasAccurateSellingPrices", "=""YES""")
            Else
                BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_HasAccurateSellingPrices", "=""NO""")
            End If

            If PushGrouped = True Then
                BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_GroupsAreCollapsed", "=""YES""")
            Else
                BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_GroupsAreCollapsed", "=""NO""")
            End If
            If TheSelectedEstimateHasGroups = True Then
                BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_ContainsGroups", "=""YES""")
            Else
                BlankWorksheetToPopulate.Workbook.Names.Add("QDVDS_ContainsGroups", "=""NO""")
            End If

            'We add the property!
            BlankWorksheetToPopulate.Names.Add("SHEETTYPE", "=""WBSMINUTES_REGULAR""")

            ' RemoveBlankColumns is called on the main sheet only after every heading and value is
            ' in place.
            RemoveBlankColumns(BlankWorksheetToPopulate)

            'Add ranges???!!!
            If Not IsNothing(ListOfRanges) AndAlso ListOfRanges.Count > 0 Then
                ' Named ranges are handled last, on the populated workbook, together with the
                ' version ID.
                Dim ThePopulatedWorkbook = BlankWorksheetToPopulate.Workbook
                DealWithNamedRanged(ThePopulatedWorkbook, ListOfRanges, TheVersionID)
            End If

            If IsNothing(WaitingForm) = False Then
                WaitingForm.SetDescription = My.Resources.WaitingMessage10
            End If

            ' An empty string is the success signal for the caller.
            Return "" 'If it's OK

        Catch ex As Exception
            ' Sheets added before the failure are not removed; the workbook keeps whatever was
            ' written.
            msg = ex.Message
            Return msg
        Finally
            ' The saved ProgressStatement is restored and CalcInit rerun whenever a version was
            ' switched, including after the early return on unreadable timeframe headings.
            If TheVersion <> 0 Then
                _Estimate.ProgressStatement = LocalProgressStatement
                _Estimate.CalcInit(False, False)
            End If
            ' Only a form created by this call is disposed.
            If WaitingFormWasCreatedHere = True Then
                If Not (IsNothing(WaitingForm)) Then
                    WaitingForm.Dispose()
                End If
            End If

        End Try

    End Function


#End Region

End Class

End Namespace

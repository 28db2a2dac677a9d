Imports System.Windows.Forms

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ' Forced selling price reports of native fields  
    ' Take-forced-selling-price reports of native fields  
    ' Currency of forced selling price reports  

    <Obsolete("Use WbsFieldsRepository.GetAllFields method instead.")>
    Public Function GetColumnDefinitionWBS() As Dictionary(Of Integer, Common.ColumnsWBS)
        ' Builds descriptions keyed by the column key in row 1, scanning right from column 26
        ' (zero-based, as are all Cells indices here). The scan stops at the first non-numeric
        ' key, at an unknown column type in row 0, or after column 255.
        Dim ColsOut As New Dictionary(Of Integer, Common.ColumnsWBS)
        If WBSWorkbook IsNot Nothing Then
            With WBSWorkbook.Worksheets(1)
                Dim col As Integer = 26

                Do While True
                    If Not IsNumeric(.Cells(1, col).Value) Then
                        Exit Do
                    End If
                    Dim columnKey = Convert.ToInt32(.Cells(1, col).Value)
                    Dim cwbs As New Common.ColumnsWBS.ColumnsWbsBuilder
                    cwbs.ColumnKey = columnKey
                    cwbs.Column = col
                    cwbs.ColumnID = Convert.ToString(.Cells(7, col).Value)
                    cwbs.Visible = Not .Cells(0, col).EntireColumn.Hidden
                    cwbs.IsASumField = False
                    Select Case Convert.ToString(.Cells(0, col).Value)
                        Case "Condensed"
                            'Going to adapt current workbook condensed columns to the new ID system
                            If cwbs.ColumnID = "" Then
                                'Renaming all the condensed column IDs
                                CreateWBSMnemonics(WBSWorkbook)
                                ' CreateWBSMnemonics rewrites row 7, so the ID is read again
                                ' afterwards.
                                cwbs.ColumnID = Convert.ToString(.Cells(7, col).Value)
                            End If
                            cwbs.TypeOfColumn = Common.TypeOfBoQColumn.Condensed
                            ' Keys outside 0 to 19 leave Importable and IsASumField at their
                            ' builder defaults.
                            Select Case columnKey
                                Case 0
                                    cwbs.Importable = True
                                Case 1
                                    cwbs.Importable = True
                                Case 2
                                    cwbs.Importable = True
                                Case 3
                                    cwbs.Importable = True
                                Case 4
                                    cwbs.Importable = False
                                Case 5
                                    cwbs.Importable = False
                                    cwbs.IsASumField = True
                                Case 6
                                    cwbs.Importable = True
                                Case 7
                                    cwbs.Importable = True
                                Case 8
                                    cwbs.Importable = False
                                    cwbs.IsASumField = True
                                Case 9
                                    cwbs.Importable = False
                                Case 10
                                    cwbs.Importable = False
                                Case 11
                                    cwbs.Importable = False
                                Case 12
                                    cwbs.Importable = False
                                Case 13
                                    cwbs.Importable = False
                                Case 14
                                    cwbs.Importable = False
                                Case 15
                                    cwbs.Importable = False
                                Case 16
                                    cwbs.Importable = False
                                    cwbs.IsASumField = True
                                Case 17
                                    cwbs.Importable = False
                                Case 18
                                    cwbs.Importable = False
                                Case 19
                                    cwbs.Importable = False
                                    cwbs.IsASumField = True
                            End Select
                        Case "Field"
                            cwbs.TypeOfColumn = Common.TypeOfBoQColumn.Field
                            cwbs.Importable = False
                            ' A "W" anywhere in the row-6 text marks a summed field.
                            If .Cells(6, col).Text.Contains("W") Then
                                cwbs.IsASumField = True
                            End If
                        Case "User"
                            cwbs.TypeOfColumn = Common.TypeOfBoQColumn.User
                            ' A non-empty row-2 text means a formula column, and formula columns
                            ' are never importable.
                            cwbs.HasFormula = (.Cells(2, col).Text <> "")
                            cwbs.Importable = Not cwbs.HasFormula
                            If .Cells(3, col).Text = "Sum" Then
                                cwbs.IsASumField = True
                            End If
                        Case "Expanded", "ExpandedField"
                            cwbs.TypeOfColumn = Common.TypeOfBoQColumn.ExpandedRef
                            cwbs.Importable = False
                        Case Else
                            Exit Do
                    End Select

                    ' A header may be merged across several columns, so the text is taken from the
                    ' top-left cell of the merge area.
                    Dim shownName As String = .Cells(10, col).MergeArea.Cells(0, 0).Text
                    cwbs.ShownName = shownName
                    If .Cells(11, col).Text <> "" Then
                        'it's an alternate header column and is appended to the name
                        cwbs.ShownName += " " + .Cells(11, col).Text
                    End If

                    Dim cwbsout = cwbs.ToColumnsWBS

                    ' A repeated column key makes Add throw, which aborts the whole read.
                    ColsOut.Add(columnKey, cwbsout)
                    col += 1
                    If col > 255 Then Exit Do
                Loop
            End With
        End If
        Return ColsOut
    End Function

    Public Function IsEditableOnCollapsedGroup(ColumnID As String, OnlyEditable As Boolean) As Boolean
        If VarColsMinutes.ContainsKey(ColumnID) Then
            ' A final-measure column that allows entry counts as editable even when it is not a
            ' forced field.
            If VarColsMinutes(ColumnID).SumGroupsKind = Common.WBEnum.finalmeasure Then
                If VarColsMinutes(ColumnID).AllowEntry = 1 Then
                    Return True
                End If
            End If
            Return IsForcedFieldAll(VarColsMinutes.Item(ColumnID), OnlyEditable)
        Else
            Return False
        End If
    End Function

    Public Function IsForcedFieldAll(coldef As ColumnDefiner, Optional OnlyEditable As Boolean = False) As Boolean
        ' Check if the given column is a forced field
        If OnlyEditable AndAlso (coldef.AllowEntry = 0 Or coldef.Formula <> "") Then
            Return False
        End If
        Select Case coldef.HardColumnName

            ' Native forced fields
            Case "ForcedSellingPricePerUnit", "ForcedSellingPricePerUnitMT", "ForcedSellingPricePerUnitWF", "TakeForcedSellingPrice", "TakeForcedSellingPriceMT", "TakeForcedSellingPriceWF", "CurrencyOfForcedPrice", "CurrencyOfForcedPriceMT", "CurrencyOfForcedPriceWF"
                Return True

            ' Reports are checked here regardless of the HandleRepFieldsOfForcedPricesAsNative
            ' flag, unlike the single-purpose checks below.
            Case Else
                ' Check if the field is a report of a native forced field  
                If ForcedSellingRep.ContainsKey(coldef.ColumnId) Then
                    Return True
                ElseIf ForcedTakeForcedRep.ContainsKey(coldef.ColumnId) Then
                    Return True
                ElseIf ForcedCurrencyRep.ContainsKey(coldef.ColumnId) Then
                    Return True
                Else
                    Return False
                End If

        End Select
    End Function

    Public Function IsTakeForcedField(ColumnID As String) As Boolean
        If VarColsMinutes.ContainsKey(ColumnID) Then
            Return IsTakeForcedField(VarColsMinutes.Item(ColumnID))
        Else
            Return False
        End If
    End Function

    Public Function IsTakeForcedField(coldef As ColumnDefiner) As Boolean
        ' Check if the given column is a take-forced-selling-price field

        If coldef.Formula <> "" Then Return False

        Select Case coldef.HardColumnName

            ' Native take-forced fields
            Case "TakeForcedSellingPrice", "TakeForcedSellingPriceMT", "TakeForcedSellingPriceWF"
                Return True

            ' Reports count only when the editing options treat reports of forced prices as
            ' native.
            Case Else
                ' Check if the field is a report of a native forced field  
                If EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso ForcedTakeForcedRep.ContainsKey(coldef.ColumnId) Then
                    Return True
                Else
                    Return False
                End If

        End Select
    End Function

    Public Function IsForcedSellingField(ColumnID As String) As Boolean
        If VarColsMinutes.ContainsKey(ColumnID) Then
            Return IsForcedSellingField(VarColsMinutes.Item(ColumnID))
        Else
            Return False
        End If
    End Function

    Public Function IsForcedSellingField(coldef As ColumnDefiner) As Boolean
        ' Check if the given column is a forced-selling-price field

        If coldef.Formula <> "" Then Return False

        Select Case coldef.HardColumnName

            ' Native forced selling price fields
            Case "ForcedSellingPricePerUnit", "ForcedSellingPricePerUnitMT", "ForcedSellingPricePerUnitWF"
                Return True

            ' Reports count only when the editing options treat reports of forced prices as
            ' native.
            Case Else
                ' Check if the field is a report of a native forced field  
                If EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso ForcedSellingRep.ContainsKey(coldef.ColumnId) Then
                    Return True
                Else
                    Return False
                End If

        End Select
    End Function

    Public Function GetTakeForcedField(coldef As ColumnDefiner) As String
        ' Return the take-forced-sell-price columnid of the given column (if accessible)  
        ' Input can be either a native take-forced field, or a report

        ' Get the ColumnDefiner of the column holding the progress bar (if any)
        ' to fetch the progress level if possible and remove the effect of having synced edition
        Dim level As Integer = 0
        ' A column bound to a progress field is resolved through that field, and its level is kept
        ' so it can be re-applied to the result. A progress field that is not a key of
        ' VarColsMinutes is ignored.
        If coldef.ProgressField <> "" AndAlso VarColsMinutes.ContainsKey(coldef.ProgressField) Then
            level = coldef.ProgressLevel
            coldef = VarColsMinutes(coldef.ProgressField)
        End If

        Dim takeforcedfield As String = ""

        ' Get the ID of the forced field (root or rep field) 
        Dim forcedsellingfield As String = ""
        ' The StartsWith test also matches the MT and WF variants.
        If coldef.HardColumnName.StartsWith("ForcedSellingPricePerUnit") Then
            forcedsellingfield = coldef.ColumnId
        ElseIf EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso ForcedSellingRep.ContainsKey(coldef.ColumnId) AndAlso ForcedSellingRep(coldef.ColumnId) = "ForcedSellingPricePerUnit" Then
            ' A report of a non-specific forced field bound to a composite ID column (the selling price of last parent)
            forcedsellingfield = ForcedSellingRep(coldef.ColumnId)
        ElseIf EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso ForcedSellingRep.ContainsKey(coldef.ColumnId) AndAlso ForcedSellingRep(coldef.ColumnId).EndsWith("_ForcedSellingPricePerUnit") Then
            ' A report of a specific composite ID parent field
            forcedsellingfield = ForcedSellingRep(coldef.ColumnId)
        End If

        ' The result stays empty when the input is neither a native forced-price column nor a
        ' report the options allow.
        If forcedsellingfield <> "" Then
            ' Check if the take-forced field is accessible
            Dim takeforcedfieldNAM As String = forcedsellingfield.Replace("ForcedSellingPricePerUnit", "TakeForcedSellingPrice")
            ' The derived ID must be a key of VarColsMinutes, or the indexer throws. A formula on
            ' the native take-forced column makes it inaccessible, so a report of it is used
            ' instead.
            If VarColsMinutes(takeforcedfieldNAM).Formula = "" Then
                ' Get the root field or report 
                takeforcedfield = takeforcedfieldNAM
            ElseIf EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) Then
                ' There is no early exit, so when several reports point at the same take-forced
                ' field, the last one enumerated wins.
                For Each reportID In ForcedTakeForcedRep.Keys
                    If ForcedTakeForcedRep(reportID) = takeforcedfieldNAM Then
                        takeforcedfield = reportID
                    End If
                Next
            End If
        End If

        ' Fix the level of the result field
        If takeforcedfield <> "" AndAlso level <> 0 Then
            ' Appends the progress level as a "$" suffix with minus signs turned into underscores,
            ' so level 3 gives "TakeForcedSellingPrice$3" and level -2 gives
            ' "TakeForcedSellingPrice$_2". Level 0, or no field found, leaves the ID unsuffixed.
            takeforcedfield = takeforcedfield & "$" & level.ToString.Replace("-", "_")
        End If

        Return takeforcedfield
    End Function

    Public Function GetForcedField(coldef As ColumnDefiner) As String
        ' Return the forced-sell-price columnid of the given column (if accessible)  
        ' Input can be either the take-forced field, or a report of it

        Dim forcedselfield As String = ""

        ' Get the take-forced-sell-price field (root or report)
        Dim takeforcedfield As String = ""
        ' The StartsWith test also matches the MT and WF variants.
        If coldef.HardColumnName.StartsWith("TakeForcedSellingPrice") Then
            takeforcedfield = coldef.ColumnId
        ElseIf EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso ForcedTakeForcedRep.ContainsKey(coldef.ColumnId) AndAlso ForcedTakeForcedRep(coldef.ColumnId) = "TakeForcedSellingPrice" Then
            ' A report of a non-specific take-forced field bound to the composite ID column (the selling price of last parent)
            takeforcedfield = ForcedTakeForcedRep(coldef.ColumnId)
        ElseIf EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso ForcedTakeForcedRep.ContainsKey(coldef.ColumnId) AndAlso ForcedTakeForcedRep(coldef.ColumnId).EndsWith("_TakeForcedSellingPrice") Then
            ' A report of a specific composite ID parent field
            takeforcedfield = ForcedTakeForcedRep(coldef.ColumnId)
        End If

        ' The result stays empty when the input is neither a native take-forced column nor a
        ' report the options allow.
        If takeforcedfield <> "" Then
            Dim forcedselfieldNAM As String = takeforcedfield.Replace("TakeForcedSellingPrice", "ForcedSellingPricePerUnit")
            ' The derived ID must be a key of VarColsMinutes, or the indexer throws.
            If VarColsMinutes(forcedselfieldNAM).Formula = "" Then
                ' Get the root field
                forcedselfield = forcedselfieldNAM
            ElseIf EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) Then
                ' If column is not accessible then search for column report
                For Each reportID In ForcedSellingRep.Keys
                    ' Exits on the first match, so the first report enumerated wins.
                    If ForcedSellingRep(reportID) = forcedselfieldNAM Then
                        forcedselfield = reportID
                        Exit For
                    End If
                Next
            End If
        End If

        Return forcedselfield
    End Function

    ''' <summary>
    ''' Adapt the input StoredNumberFormat to the current culture
    ''' </summary>
    ''' <param name="StoredNumberFormat">In the list "Date", "Time", "DateTime"</param>
    ''' <returns>As in function name</returns>
    Public Function AdaptDateTimeFormats(StoredNumberFormat As String) As String
        Dim OutputNumFormat As String = StoredNumberFormat
        Select Case OutputNumFormat
            Case "Date"
                ' The patterns come from the current culture of the Windows Forms Application
                ' class, so the result varies with the user's regional settings.
                OutputNumFormat = Application.CurrentCulture.DateTimeFormat.ShortDatePattern
            Case "Time"
                OutputNumFormat = Application.CurrentCulture.DateTimeFormat.LongTimePattern
            Case "DateTime"
                OutputNumFormat = Application.CurrentCulture.DateTimeFormat.FullDateTimePattern
            Case Else
                ' Any unrecognised input, including an empty string, falls back to the short date
                ' pattern.
                OutputNumFormat = Application.CurrentCulture.DateTimeFormat.ShortDatePattern
        End Select
        Return OutputNumFormat
    End Function


End Class
End Namespace

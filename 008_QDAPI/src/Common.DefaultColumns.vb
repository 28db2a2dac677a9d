' Builds the default column definitions for one kind of sheet from a tab-separated table embedded
' in the assembly. SetDefaultColumnsArray reads the header row once. For each data row it resets a
' ColumnDefiner slot to fixed defaults, then overwrites fields by matching each header name with
' the cell at the same index. Rows rejected by the ForEstimate, ForArticles or ForSets tests reuse
' the same slot, so only kept rows advance the count. The trimmed array is then stored in the
' Estimate, Articles or Sets settings field chosen by the ForWhat argument.
Imports System.Drawing
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Common

    ''' <summary>
    ''' A ForWhat other than Estimate, Articles or Sets still parses the whole resource but stores
    ''' nothing.
    ''' </summary>
    Private Sub SetDefaultColumnsArray(ForWhat As ForWhat)
        Dim I As Integer = 0
        Dim J As Integer = 0
        Dim TR As IO.TextReader
        Dim S As String
        Dim ST() As String
        Dim SH() As String
        ' Fixed capacity of 181 slots (indexes 0 to 180), so the resource can yield at most 181
        ' kept rows; each kept row advances I, and a 182nd would index past the end.
        Dim DefinedColumns(180) As ColumnDefiner
        ' The first line read is the header, whose names drive every field assignment below.
        TR = New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QDAPI.default_fields.txt"))
        S = TR.ReadLine
        ' Header names in file order; cells are applied left to right, so a later column sees
        ' fields already set by earlier ones in the same row.
        SH = S.Split(ControlChars.Tab)
        I = 0
        Do
            ' Defaults are rewritten at the top of every pass because a rejected row leaves
            ' through Continue Do without advancing I, and the next row reuses that slot.
            With DefinedColumns(I)
                .DontTakeWhileSortingNoms = 0
                .SharedField = 0
                .DefaultValueTextField = ""
                .DefaultValueNumericField = 0
                .ShowDefaultValue = 0
                ._TakeHostingRow = 0
                ._ReplaceWhenUpdating = 1
                .UniqueField = 0
                .TreeStructure = 0
                .ProgressField = ""
                .ConditionalFormat = ""
                .ProgressLevel = 0
                .FieldBehavior = ""
                .Allowed = 1
                .AllowedInBottom = 1
                ._AllowEntry = 0
                .AllowedDef = 3
                .AllowEntryDef = 0
                .BackColor = Color.White
                .ForeColor = Color.Black
                .FormulaOnGroups = ""
                .HAlign = ColumnHalign.X
                .VAlign = ColumnValign.X
                .ColumnId = ""
                .HardColumnName = ""
                .HideInEstimate = 0
                .HideInProgress = 0
                .HideInCore = 0
                .HideInDatabaseOfEstimate = 0
                .HideInOverheadMinute = 0
                .ListBox = 0
                .ListBoxData = ""
                .ColumnXLFormula = ""
                .MinMaxID = ""
                .ReplacementColumnId = ""
                .NumberFormat = "#,##0.00"
                .PositionOfField = 0
                .ShownFieldName = ""
                .ParentName = ""
                .Comment = ""
                .Width = 15
                .DoNotWordWrap = 0
                .Visible = 1
                .VisibleInBottom = 1
                .Collapsed = 0
                ._ReservedForSystem = False
                .AccessibleInFreeEdition = True
                .AccessibleInSmallBusinessEdition = True
                .AccessibleInEnterpriseEdition = True
                .FieldFormat = FieldFormat.Numeric
                .FieldSize = 0
                .ForArticles = 0
                .ForSets = 0
                .FontName = "Calibri"
                .FontSize = 11
                .SystemPositionOfField = 0
                .SetOfFields = ""
                .SetOfFieldName = ""
                .IsPartOfCostPerUnit = 0
                .IsPartOfSellingPricePerUnit = 0
                .SystemPositionOfField = 0
                .NrOfPositions = 1
                .Period = EPeriod.None
                .UnitOfTheList = TimeUnits.Unknown
                .FromWhichTable = Nothing
                S = TR.ReadLine
                If S Is Nothing Then Exit Do
                ST = S.Split(ControlChars.Tab)
                ' A row whose cell count differs from the header's is not parsed, but this jump
                ' still reaches I += 1, so its slot is kept holding only the defaults.
                If UBound(ST) <> UBound(SH) Then GoTo endofloop
                For J = 0 To UBound(SH)
                    ' Header names not listed below are ignored. An unrecognised cell value in
                    ' HAlign, FieldFormat or FromWhichTable leaves that field's default in place.
                    Select Case SH(J)
                        Case "ForEstimate"
                            ' In Estimate mode only rows marked x are kept; other modes ignore
                            ' this column.
                            If ForWhat = ForWhat.Estimate AndAlso Not (ST(J) = "x") Then Continue Do
                        Case "ForArticles"
                            ' In Articles mode the row must be marked x, and it is dropped for the
                            ' five listed ColumnIds and for any ColumnId starting with PLANNER.
                            ' These tests read .ColumnId, so the ColumnId column must come before
                            ' ForArticles in the header, or it is still empty here. In Estimate
                            ' mode the cell instead becomes the ForArticles flag, 1 for x and 0
                            ' otherwise.
                            If ForWhat = ForWhat.Articles Then
                                If Not (ST(J) = "x") Then Continue Do
                                Select Case .ColumnId
                                    Case "SYNCHRONIZEWHENUNIQUE", "TaskInGantt", "Gantt_SetDuration", "Gantt_SetStartDate", "WorkbookID"
                                        Continue Do
                                End Select
                                If .ColumnId.StartsWith("PLANNER") Then Continue Do
                            ElseIf ForWhat = ForWhat.Estimate Then
                                .ForArticles = If(ST(J) = "x", 1, 0)
                            End If
                        Case "ForSets"
                            ' Sets mode applies the same x test and the same five excluded
                            ' ColumnIds as Articles, but not the PLANNER prefix test.
                            If ForWhat = ForWhat.Sets Then
                                If Not (ST(J) = "x") Then Continue Do
                                Select Case .ColumnId
                                    Case "SYNCHRONIZEWHENUNIQUE", "TaskInGantt", "Gantt_SetDuration", "Gantt_SetStartDate", "WorkbookID"
                                        Continue Do
                                End Select
                            End If

                        Case "ColumnId"
                            .ColumnId = ST(J)
                        Case "HardColumnName"
                            .HardColumnName = ST(J)
                        Case "FromWhichTable"
                            Select Case ST(J)
                                Case "Minutes"
                                    .FromWhichTable = FromWhichTableEnum.Minutes
                                Case "DataMinutesMT"
                                    .FromWhichTable = FromWhichTableEnum.DataMinutesMT
                                Case "DataMinutesWF"
                                    .FromWhichTable = FromWhichTableEnum.DataMinutesWF
                                Case "DataMinutesExtended"
                                    .FromWhichTable = FromWhichTableEnum.DataMinutesExtended
                                Case "DataMinutesGantt"
                                    .FromWhichTable = FromWhichTableEnum.DataMinutesGantt
                                Case "DataMinutesPL"
                                    .FromWhichTable = FromWhichTableEnum.DataMinutesPL
                                Case "DataMinutesPLDetail"
                                    .FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail
                                Case "Currency"
                                    .FromWhichTable = FromWhichTableEnum.Currency
                                Case "MaterialKind"
                                    .FromWhichTable = FromWhichTableEnum.MaterialKind
                                Case "Workforce"
                                    .FromWhichTable = FromWhichTableEnum.Workforce
                                Case "WorkforcePL"
                                    .FromWhichTable = FromWhichTableEnum.WorkForcePL
                                Case "VirtualMT"
                                    .FromWhichTable = FromWhichTableEnum.VirtualMT
                                Case "VirtualWF"
                                    .FromWhichTable = FromWhichTableEnum.VirtualWF
                                Case "WBS"
                                    .FromWhichTable = FromWhichTableEnum.WBS
                                Case "DataBoQFreeCols"
                                    .FromWhichTable = FromWhichTableEnum.DataBoQFreeCols
                                Case "Gantt"
                                    .FromWhichTable = FromWhichTableEnum.Gantt
                            End Select
                        Case "SetOfFields"
                            .SetOfFields = ST(J)
                            .SetOfFieldName = ST(J)
                        Case "ShownFieldName"
                            .ShownFieldName = ST(J)
                            ' ParentName is set only when an earlier header column has already
                            ' filled SetOfFields; otherwise it stays empty.
                            If .SetOfFields = "" Then Exit Select
                            .ParentName = .SetOfFields
                        Case "HAlign"
                            Select Case ST(J)
                                Case "Center"
                                    .HAlign = ColumnHalign.Centre
                                Case "Left"
                                    .HAlign = ColumnHalign.Left
                                Case "Right"
                                    .HAlign = ColumnHalign.Right
                            End Select
                        Case "ReservedForSystem"
                            ' Any non-empty cell counts as true, not only x; the three edition
                            ' flags below follow the same rule.
                            ._ReservedForSystem = Not ST(J) = ""
                        Case "Allowed"
                            ' Example: x gives Allowed 1, AllowedInBottom 1 and AllowedDef 3; a
                            ' blank cell gives 0 for all three.
                            .Allowed = If(ST(J) = "x", 1, 0)
                            .AllowedInBottom = .Allowed
                            .AllowedDef = If(ST(J) = "x", 3, 0)
                        Case "AllowEntry"
                            ' Numeric text is converted with CInt, which rounds, so 7.6 becomes 8.
                            ' For example, 2 gives _AllowEntry 2 and AllowEntryDef 3, while a
                            ' blank cell gives 0 and 0.
                            ._AllowEntry = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                            .AllowEntryDef = If(._AllowEntry > 0, 3, 0)
                        ' The Visible column is matched but does nothing, so Visible stays at its
                        ' default of 1 for every row.
                        Case "Visible"
                        Case "NumberFormat"
                            ' Strips double-quote characters from both ends of the cell, so a
                            ' quoted #,##0 becomes #,##0. The two formula columns below are
                            ' trimmed the same way.
                            .NumberFormat = ST(J).Trim(""""c)
                        Case "FieldFormat"
                            Select Case ST(J)
                                Case "String"
                                    .FieldFormat = FieldFormat.Text
                                Case "Double"
                                    .FieldFormat = FieldFormat.Numeric
                                Case "Integer"
                                    .FieldFormat = FieldFormat.Integer
                                Case "Date"
                                    .FieldFormat = FieldFormat.Date
                                Case "blob"
                                    .FieldFormat = FieldFormat.File
                            End Select
                        Case "FieldSize"
                            .FieldSize = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "AccessibleInFreeEdition"
                            .AccessibleInFreeEdition = Not ST(J) = ""
                        Case "AccessibleInSmallBusinessEdition"
                            .AccessibleInSmallBusinessEdition = Not ST(J) = ""
                        Case "AccessibleInEnterpriseEdition"
                            .AccessibleInEnterpriseEdition = Not ST(J) = ""
                        Case "PositionOfField"
                            .PositionOfField = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "PositionInArticles"
                            ' Overrides PositionOfField only in Articles mode, using -1 for a
                            ' non-numeric cell. Whichever of PositionOfField and this column comes
                            ' later in the header wins.
                            If ForWhat = ForWhat.Articles Then .PositionOfField = If(IsNumeric(ST(J)), CInt(ST(J)), -1)
                        Case "PositionInSets"
                            ' Same override as above, applied only in Sets mode.
                            If ForWhat = ForWhat.Sets Then .PositionOfField = If(IsNumeric(ST(J)), CInt(ST(J)), -1)
                        Case "SystemPositionOfField"
                            .SystemPositionOfField = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "DefaultValueNumericField"
                            .DefaultValueNumericField = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "IsPartOfCostPerUnit"
                            .IsPartOfCostPerUnit = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "IsPartOfSellingPricePerUnit"
                            .IsPartOfSellingPricePerUnit = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "ColumnXLFormula"
                            .ColumnXLFormula = ST(J).Trim(""""c)
                        Case "SumGroupsKind"
                            ._SumGroupsKind = If(IsNumeric(ST(J)), CInt(ST(J)), 0)
                        Case "FormulaOnGroups"
                            .FormulaOnGroups = ST(J).Trim(""""c)
                        Case "DifferentiatorForArticles"
                            ' Inverted flag: x gives 0 and anything else gives 1.
                            .DontTakeWhileSortingNoms = If(ST(J) = "x" = True, 0, 1)
                        Case "Width"
                            ' A non-numeric width falls back to the default of 15.
                            .Width = If(IsNumeric(ST(J)), CInt(ST(J)), 15)
                        Case "ReplaceWhenUpdating"
                            ' x gives 1 and any other cell gives 2. A resource without this column
                            ' keeps the default of 1.
                            ._ReplaceWhenUpdating = If(ST(J) = "x", 1, 2)
                    End Select
                Next
endofloop:
            End With
normalEndOfLoop:
            I += 1
        Loop
        TR.Close()
        ReDim Preserve DefinedColumns(I - 1)
        Select Case ForWhat
            Case ForWhat.Estimate
                _DefaultColumnsSettings = DefinedColumns
            Case ForWhat.Articles
                _DefaultColumnsArticlesSettings = DefinedColumns
            Case ForWhat.Sets
                _DefaultColumnsSetsSettings = DefinedColumns
        End Select
    End Sub

End Class
End Namespace

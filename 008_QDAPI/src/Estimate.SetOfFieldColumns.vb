' Manages "sets of fields", which are prefixed groups of column definitions kept in the estimate's
' SQLite tables, and the per-user, per-view column layout built from them. SetOfFieldAdd copies
' the default column definitions under a new prefix and writes them into every view for every
' user. It then records a SetOfFieldInfo row, marks affected Minutes rows for recalculation, adds
' a sheet where the type has one, and raises a schema-changed event. The remaining methods
' renumber column positions, push default formulas back into MincolsDefinition, localize shown
' names, and read SetOfFieldInfo through the SetOfFieldInfos cache. After any write to
' MincolsDefinition, VarColsMinutes is reloaded, so code reading that map sees the stored state.
Imports System.Text
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports LorsaTro.Common
Imports SpreadsheetGear
Imports LorsaTro.Data
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Xml.Serialization
Imports System.Math
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Wordprocessing
Imports LorsaTro.Common.Dispatcher
Imports Qdv.QdvAccounts

Namespace QDAPI

    Partial Public Class Estimate : Implements IDisposable



        Public Sub SetOfFieldAdd(ByVal SetOfField As String, ByVal Name As String, ByVal FullName As String, ByVal type As String, Optional ByVal Info As SetOfFieldInfo = Nothing)
            'assumption : Setoffield is a four letter string
            'Name= display name(le nom affiché) ex:"PLANNERM", "PAINT", "br¿ç milarë dhe s'di mire se se ç'do tjatr' ph... hä hä hä", FullName: le nom non modifiable pour la traduction

            CleanUp(True)

            ' Every user who has stored field settings gets the new columns in each of their
            ' views, not just the current user.
            Dim AllUsers As List(Of String) = GetAllUsersWithFieldsInfo()
            ' Maps a default ColumnId to its localized shown name. Add raises an exception if
            ' DefaultColumnsSettings holds the same ColumnId twice.
            Dim DicFieldsNamesNeeded As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim shownName As String

            For Each item As ColumnDefiner In DefaultColumnsSettings
                ' Names are collected for MATERIAL, WORKFORCE and any PLANNER-prefixed set. The
                ' second loop only reads this dictionary for columns whose ColumnId is a key.
                If item.SetOfFields = "MATERIAL" Or item.SetOfFields = "WORKFORCE" Or item.SetOfFields.StartsWith("PLANNER") Then 'If items is neither in MPL nor Planners dont read the dico it could cause exeptions
                    shownName = My.Resources.ResourceManager.GetString("Field_" & item.ColumnId, My.Resources.Culture)
                    ' When the planner data type is CostAndTime, the two PLANNERW period columns
                    ' take the "Mixed" labels instead of the plain resource text.
                    If item.ColumnId = "PLANNERW_InputPerUnitPeriods" AndAlso Not Info Is Nothing AndAlso Info.DataType = EDataType.CostAndTime Then
                        DicFieldsNamesNeeded.Add(item.ColumnId, My.Resources.Field_PLANNERW_InputPerUnitPeriodsMixed)
                    ElseIf item.ColumnId = "PLANNERW_RateOrFactorPeriods" AndAlso Not Info Is Nothing AndAlso Info.DataType = EDataType.CostAndTime Then
                        DicFieldsNamesNeeded.Add(item.ColumnId, My.Resources.Field_PLANNERW_RateOrFactorPeriodsMixed)
                    Else
                        DicFieldsNamesNeeded.Add(item.ColumnId, shownName)
                    End If
                End If
            Next item

            ' Only these four type values do any work. Any other type leaves the estimate
            ' unchanged apart from CleanUp and the name lookup above.
            Select Case type
                Case "MATERIAL", "WORKFORCE", "PLANNERM", "PLANNERW"
                    For Each item As ColumnDefiner In DefaultColumnsSettings
                        ' A PLANNERM or PLANNERW type also picks up columns whose set is the
                        ' shared "PLANNER" group, so both planner kinds share those definitions.
                        If (item.SetOfFields = type) Or (type.StartsWith("PLANNER") = True AndAlso item.SetOfFields = "PLANNER") Then
                            If Not DicFieldsNamesNeeded Is Nothing AndAlso DicFieldsNamesNeeded.ContainsKey(item.ColumnId) Then 'Only happen if we are planners(item is neither in MPL nor in planners)
                                item.ShownFieldName = DicFieldsNamesNeeded(item.ColumnId)
                            End If
                            ' The prefix is swapped before SetOfFields is overwritten on the next
                            ' lines, because Replace needs the old set name. For example, with
                            ' SetOfFields "MATERIAL" and SetOfField "MAT2", "MATERIAL_X" becomes
                            ' "MAT2_X", and formulas that reference it are rewritten the same way.
                            item.ColumnId = item.ColumnId.Replace(item.SetOfFields & "_", SetOfField & "_")
                            item.ColumnXLFormula = item.ColumnXLFormula.Replace(item.SetOfFields & "_", SetOfField & "_")
                            item.FormulaOnGroups = item.FormulaOnGroups.Replace(item.SetOfFields & "_", SetOfField & "_")
                            item.SetOfFields = SetOfField
                            item.SetOfFieldName = FullName
                            ' Planner columns from tables other than DataMinutesPLDetail are
                            ' grouped under a parent called "<FullName>" plus a line break plus
                            ' the localized Summary word. Detail columns sit directly under
                            ' FullName.
                            If type.StartsWith("PLANNER") = True Then
                                If item.FromWhichTable <> FromWhichTableEnum.DataMinutesPLDetail Then
                                    item.ParentName = FullName & " " & vbCrLf & My.Resources.Summary
                                Else
                                    item.ParentName = FullName
                                End If
                            Else
                                item.ParentName = FullName
                            End If
                            ' Position 0 means the new column is not placed in any view's layout
                            ' until a user positions it.
                            item.PositionOfField = 0
                            ' Allowed is saved because the user loop sets it to 0 for detail
                            ' columns. It is restored before each user's Minutes write, so only
                            ' Nomenclatures, Gantt and WBS see the column hidden.
                            Dim OldAllowed As Integer = item.Allowed
                            SetColumnDefinition(View.General, item, False, False, "", True)
                            For Each User As String In AllUsers
                                item.Allowed = OldAllowed
                                SetColumnDefinition(View.Minutes, item, False, False, User, True)
                                If item.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then
                                    item.Allowed = 0
                                    item.AllowedInBottom = 0
                                End If
                                SetColumnDefinition(View.Nomenclatures, item, False, False, User, True)
                                ' The Gantt and WBS definitions are written only when those
                                ' features are enabled, which matches the guards used in
                                ' AdaptPositionOfFields.
                                If GanttFeature1 <> EGantt.NoGantt Then _
                                        SetColumnDefinition(View.Gantt, item, False, False, User, True)
                                If WBSFeature1 Then SetColumnDefinition(View.WBS, item, False, False, User, True)

                            Next

                        End If
                    Next

                    ' One command object is reused for every statement below. Its Parameters are
                    ' cleared before each new statement so that old bindings do not carry over.
                    Using CmdAdd As SQLiteCommand = New SQLiteCommand("", EstimateConnection)

                    ' Only MATERIAL and WORKFORCE get this minimal SetOfFieldInfo row here.
                    ' Planner types get a fuller row further down.
                    Select Case type
                        Case "MATERIAL", "WORKFORCE"
                            CmdAdd.CommandText = "Insert Into SetOfFieldInfo (SetOfFields, SetOfFieldName) Values (@SetOfFields, @SetOfFieldName)"
                            CmdAdd.Parameters.AddWithValue("@SetOfFields", SetOfField)
                            CmdAdd.Parameters.AddWithValue("@SetOfFieldName", Name)
                            CmdAdd.ExecuteNonQuery()
                    End Select
                    ' The Minutes column map is reloaded after the definitions are written, so
                    ' later lookups in this class find the new prefixed columns.
                    VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")
                    ' Both initialization flags are cleared after the column map changes, so
                    ' whatever checks them treats the calc and overhead state as not initialized.
                    IsInitializedCalc = False
                    IsInitializedOvh = False
                    CmdAdd.Parameters.Clear()
                    ' Flags for Excel recalculation every Minutes row that has a type 1 VarsUsage
                    ' entry naming a column in this set. In LIKE, the underscore is itself a
                    ' one-character wildcard, so "ABCD_%" matches "ABCD" followed by at least one
                    ' more character.
                    CmdAdd.CommandText = "Update Minutes Set EmbeddedExcelNeedsCalc = 1 Where RowID IN (Select m.RowID from Minutes m Inner Join VarsUsage v ON m.RowID = v.IDInMinutes Where v.Type = 1 AND v.ColumnID Like @ColumnIDPattern)"
                    CmdAdd.Parameters.AddWithValue("@ColumnIDPattern", SetOfField & "_%")
                    CmdAdd.ExecuteNonQuery()

                    Select Case type
                        Case "PLANNERM", "PLANNERW"

                            ' A planner added without Info gets a default SetOfFieldInfo whose
                            ' time-frame name is the display Name.
                            If Info Is Nothing Then
                                Info = New SetOfFieldInfo : Info.NameOfTimeFrameFields = Name
                            End If
                            CmdAdd.Parameters.Clear()
                            ' Non-text values are written straight into the SQL text. StartDate is
                            ' stored as a Julian day formatted with a dot decimal separator, enums
                            ' as integers and booleans as 1/0. GetSetOfFieldInfo reads them back,
                            ' and the Show column holds UseWhat.
                            CmdAdd.CommandText = "Insert Into SetOfFieldInfo (SetOfFields, SetOfFieldName, StartDate, " & _
                                                 "DataType, Mainperiod, SubPeriod, Curves, Periods, Show, StartDateFollowsPlanner, TimeFrameFollowsPlanner)" & _
                                                 " Values(@SetOfFields, @SetOfFieldName," & _
                                                 FormatWithDot(JulianDayFromDateTime(Info.StartDate, 0)) & "," & _
                                                 CInt(Info.DataType) & "," & _
                                                 CInt(Info.MainPeriod) & "," & _
                                                 CInt(Info.SubPeriod) & "," & _
                                                 If(Info.Curves, 1, 0) & "," & _
                                                 Info.Periods & "," & _
                                                 CInt(Info.UseWhat) & "," & _
                                                 If(Info.StartDateFollowsPlanner, 1, 0) & "," & _
                                                 If(Info.TimeFrameFollowsPlanner, 1, 0) & ")"
                            CmdAdd.Parameters.AddWithValue("@SetOfFields", SetOfField)
                            CmdAdd.Parameters.AddWithValue("@SetOfFieldName", Name)
                            CmdAdd.ExecuteNonQuery()

                            ' The cache entry is set to Info.Clone rather than the caller's
                            ' object. An existing key is overwritten instead of added, which
                            ' avoids the duplicate-key exception from Add.
                            If SetOfFieldInfos.ContainsKey(SetOfField) Then
                                SetOfFieldInfos(SetOfField) = Info.Clone
                            Else
                                SetOfFieldInfos.Add(SetOfField, Info.Clone)
                            End If

                            ' Called after both the database row and the cache entry exist.
                            SetSetOfFieldInfo(SetOfField, Info, False)

                    End Select
                    ' Set once all schema and SetOfFieldInfo writes have been issued.
                    mustrecord = True

                    ' MATERIAL and WORKFORCE each get a new sheet named after the set. Planner
                    ' types add no sheet.
                    Select Case type
                        Case "MATERIAL"
                            InsertNewMaterialSheet(SetOfField, Name)
                        Case "WORKFORCE"
                            InsertNewWorkforceSheet(SetOfField, Name)
                        Case "PLANNERM", "PLANNERW"
                    End Select

                    ' Raised last, so listeners see the full set of new column definitions and
                    ' info rows.
                    RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
                    End Using

            End Select

        End Sub

        ''' <summary>
        ''' Removes extended data stored on line number 0 of the current progress statement. Only
        ''' columns with no MinMaxID are affected, and only those whose formula is empty or starts
        ''' with "=".
        ''' </summary>
        Public Sub FieldCleanRow0()

            Dim cmd As New SQLiteCommand("", EstimateConnection)
            Dim headers As List(Of String)

            ' The table's column list comes back comma-separated. It is split and trimmed so that
            ' Contains compares exact column names.
            headers = GetAllColumnsFromTable("MincolsDefinition", False).Split(","c).Select(Function(c) c.Trim()).ToList()
            ' The delete filters on MinMaxID, so it runs only when MincolsDefinition has that
            ' column. Otherwise nothing is deleted.
            If headers.Contains("MinMaxID") = True Then
                SQLiteExecNonQuery("Delete from DataMinutesExtended where ColumnID IN (SELECT ColumnID from MincolsDefinition Where (ColumnXLFormula = '' or ColumnXLFormula like '=%') AND MinMaxID = '') AND IDInMinutes IN (SELECT RowID From Minutes where ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber = 0)", cmd)
            End If
            cmd.Dispose()

        End Sub
        ''' <summary>
        ''' Normalizes column positions per user and per view in two steps. Hidden columns (Allowed
        ''' 0) lose any position. Visible positioned columns are then packed from 1 upward, with
        ''' each one taking NrOfPositions slots.
        ''' </summary>
        Public Sub AdaptPositionOfFields()

            Dim AllUsers As List(Of String) = GetAllUsersWithFieldsInfo()
            Dim Modif As Boolean = False

            For Each User As String In AllUsers

                Dim ColDefsMin As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View.Minutes, False, User)
                Dim ColDefsNum As Dictionary(Of String, ColumnDefiner) = GetColumnDefinitionMap(View.Nomenclatures, False, User)
                ' Stay Nothing when the feature is off. Every later use of these two maps sits
                ' behind the same feature test.
                Dim ColDefsGantt As Dictionary(Of String, ColumnDefiner) = Nothing
                Dim ColDefsWBS As Dictionary(Of String, ColumnDefiner) = Nothing

                If GanttFeature1 <> EGantt.NoGantt Then ColDefsGantt = GetColumnDefinitionMap(View.Gantt, False, User)
                If WBSFeature1 Then ColDefsWBS = GetColumnDefinitionMap(View.WBS, False, User)

                ' Created fresh for each user and cleared between views, so each view is
                ' renumbered from its own columns only. Keys must be distinct, so two visible
                ' columns sharing a position make Add raise an exception.
                Dim SortByPositionGroups As New SortedList(Of Integer, String)
                For Each item As ColumnDefiner In ColDefsMin.Values
                    ' A column with Allowed 0 keeps no slot. Setting its position to 0 keeps it
                    ' out of the renumbering pass below.
                    If item.PositionOfField > 0 And item.Allowed = 0 Then
                        item.PositionOfField = 0
                        SetColumnDefinition(View.Minutes, item, False, False, User, True)
                        Modif = True
                    End If
                Next
                For Each item As ColumnDefiner In ColDefsNum.Values
                    If item.PositionOfField > 0 And item.Allowed = 0 Then
                        item.PositionOfField = 0
                        SetColumnDefinition(View.Nomenclatures, item, False, False, User, True)
                        Modif = True
                    End If
                Next
                If GanttFeature1 <> EGantt.NoGantt Then
                    For Each item As ColumnDefiner In ColDefsGantt.Values
                        If item.PositionOfField > 0 And item.Allowed = 0 Then
                            item.PositionOfField = 0
                            SetColumnDefinition(View.Gantt, item, False, False, User, True)
                            Modif = True
                        End If
                    Next
                End If
                If WBSFeature1 Then
                    For Each item As ColumnDefiner In ColDefsWBS.Values
                        If item.PositionOfField > 0 And item.Allowed = 0 Then
                            item.PositionOfField = 0
                            SetColumnDefinition(View.WBS, item, False, False, User, True)
                            Modif = True
                        End If
                    Next
                End If

                ' Only columns with Allowed exactly 1 and a positive position take part. Columns
                ' with other Allowed values keep their stored position.
                For Each item As ColumnDefiner In ColDefsMin.Values
                    If item.PositionOfField > 0 And item.Allowed = 1 Then
                        SortByPositionGroups.Add(item.PositionOfField, item.ColumnId)
                    End If
                Next

                ' Packing example: visible columns at positions 3 (NrOfPositions 2) and 7
                ' (NrOfPositions 1) become 1 and 3. A definition is written back only when its
                ' position actually changes.
                Dim NrPose As Integer = 1
                Dim item1 As ColumnDefiner
                For Each key As Integer In SortByPositionGroups.Keys
                    item1 = ColDefsMin(SortByPositionGroups(key))
                    If item1.PositionOfField <> NrPose Then
                        item1.PositionOfField = NrPose
                        SetColumnDefinition(View.Minutes, item1, False, False, User, True)
                        Modif = True
                    End If
                    NrPose += item1.NrOfPositions
                Next
                SortByPositionGroups.Clear()

                ' Same packing as for Minutes, applied to the Nomenclatures map.
                For Each item As ColumnDefiner In ColDefsNum.Values
                    If item.PositionOfField > 0 And item.Allowed = 1 Then
                        SortByPositionGroups.Add(item.PositionOfField, item.ColumnId)
                    End If
                Next
                NrPose = 1
                For Each key As Integer In SortByPositionGroups.Keys
                    Dim item2 As ColumnDefiner
                    item2 = ColDefsNum(SortByPositionGroups(key))
                    If item2.PositionOfField <> NrPose Then
                        item2.PositionOfField = NrPose
                        SetColumnDefinition(View.Nomenclatures, item2, False, False, User, True)
                        Modif = True
                    End If
                    NrPose += item2.NrOfPositions
                Next

                ' Same packing for Gantt, run only when the feature is on, because ColDefsGantt is
                ' Nothing otherwise.
                If GanttFeature1 <> EGantt.NoGantt Then
                    SortByPositionGroups.Clear()

                    For Each item As ColumnDefiner In ColDefsGantt.Values
                        If item.PositionOfField > 0 And item.Allowed = 1 Then
                            SortByPositionGroups.Add(item.PositionOfField, item.ColumnId)
                        End If
                    Next
                    NrPose = 1
                    For Each key As Integer In SortByPositionGroups.Keys
                        Dim item3 As ColumnDefiner
                        item3 = ColDefsGantt(SortByPositionGroups(key))
                        If item3.PositionOfField <> NrPose Then
                            item3.PositionOfField = NrPose
                            SetColumnDefinition(View.Gantt, item3, False, False, User, True)
                            Modif = True
                        End If
                        NrPose += item3.NrOfPositions
                    Next
                End If

                ' Same packing for WBS, guarded by the same feature test as ColDefsWBS.
                If WBSFeature1 Then
                    SortByPositionGroups.Clear()
                    For Each item As ColumnDefiner In ColDefsWBS.Values
                        If item.PositionOfField > 0 And item.Allowed = 1 Then
                            SortByPositionGroups.Add(item.PositionOfField, item.ColumnId)
                        End If
                    Next
                    NrPose = 1
                    For Each key As Integer In SortByPositionGroups.Keys
                        Dim item4 As ColumnDefiner
                        item4 = ColDefsWBS(SortByPositionGroups(key))
                        If item4.PositionOfField <> NrPose Then
                            item4.PositionOfField = NrPose
                            SetColumnDefinition(View.WBS, item4, False, False, User, True)
                            Modif = True
                        End If
                        NrPose += item4.NrOfPositions
                    Next
                End If
            Next

            ' Saving and notification happen once after all users and views are processed, and
            ' only if at least one definition was rewritten.
            If Modif Then
                mustrecord = True
                RaiseDbaseChangedEvent(WhatIsChanged.MinutesFieldsSchema, "", 0)
            End If

        End Sub

        ''' <summary>
        ''' Copies the default ColumnXLFormula, FormulaOnGroups and SumGroupsKind into
        ''' MincolsDefinition for each default column already present in the Minutes map whose
        ''' stored values differ from the default.
        ''' </summary>
        Friend Sub AdaptDefaultValuesInMinColsDefinition()

            For Each item As ColumnDefiner In DefaultColumnsSettings
                If VarColsMinutes.ContainsKey(item.ColumnId) Then
                    Dim CD As ColumnDefiner = VarColsMinutes(item.ColumnId)
                    If CD.ColumnXLFormula <> item.ColumnXLFormula Or _
                        CD.FormulaOnGroups <> item.FormulaOnGroups Or _
                        CD.SumGroupsKind <> item.SumGroupsKind Then

                        ' The WHERE clause filters on ColumnID alone, so every stored row with
                        ' that ID is updated, whatever its user or view.
                        Dim Cmd As SQLiteCommand = New SQLiteCommand("Update MincolsDefinition Set ColumnXLFormula = @ColumnXLFormula, FormulaOnGroups = @FormulaOnGroups, SumGroupsKind = " & _
                                                                     item.SumGroupsKind & " Where ColumnID = @ColumnID", EstimateConnection)
                        Cmd.Parameters.AddWithValue("@ColumnXLFormula", item.ColumnXLFormula)
                        Cmd.Parameters.AddWithValue("@FormulaOnGroups", item.FormulaOnGroups)
                        Cmd.Parameters.AddWithValue("@ColumnID", item.ColumnId)
                        Cmd.ExecuteNonQuery()
                    End If
                End If
            Next
            ' The map objects compared above are not updated in memory, so the map is reloaded
            ' from the table.
            VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

        End Sub
        ''' <summary>
        ''' Propagates the current default formula of the "_TotalQuantityPerUnit" planner column to
        ''' every existing planner set's copy of that column.
        ''' </summary>
        Friend Sub AdaptFormulaInTimeFrameForQuantityPerUnitColumn()

            '1- Check if new formula is needed
            Dim newFormula As String = ""
            ' Takes the first matching DataMinutesPL default. If none exists, newFormula stays
            ' empty and nothing is changed.
            For Each item As ColumnDefiner In DefaultColumnsSettings
                If item.FromWhichTable = FromWhichTableEnum.DataMinutesPL AndAlso item.ColumnId.EndsWith("_TotalQuantityPerUnit") Then
                    newFormula = item.ColumnXLFormula
                    Exit For
                End If
            Next item

            '2- Change existing formula and update Minutes to create function in those minutes
            Dim bModif As Boolean = False
            If newFormula <> "" Then
                For Each CD As ColumnDefiner In VarColsMinutes.Values
                    ' Each planner set has its own copy of this column. Every copy is rewritten,
                    ' even when its stored formula already matches.
                    If CD.FromWhichTable = FromWhichTableEnum.DataMinutesPL AndAlso CD.ColumnId.EndsWith("_TotalQuantityPerUnit") Then
                        Dim colid As String = CD.ColumnId
                        Dim setoffields As String = CD.SetOfFields
                        ' The default formula refers to "PLANNERW". For example, for set "ABCD",
                        ' each "PLANNERW" becomes "ABCD", so the formula points at that set's own
                        ' columns.
                        Dim setFormula As String = newFormula.Replace("PLANNERW", setoffields)
                        Dim Cmd As SQLiteCommand = New SQLiteCommand("Update MincolsDefinition Set ColumnXLFormula = @ColumnXLFormula Where ColumnID = @ColumnID", EstimateConnection)
                        Cmd.Parameters.AddWithValue("@ColumnXLFormula", setFormula)
                        Cmd.Parameters.AddWithValue("@ColumnID", colid)
                        Cmd.ExecuteNonQuery()
                        ' Called with the set's name after its formula changes, so that set's
                        ' time-frame data is marked through SetDataIsWrongOnTimeFrame.
                        SetDataIsWrongOnTimeFrame(setoffields, True, True)
                        bModif = True
                    End If
                Next
            End If

            ' The map is reloaded only when a formula was written.
            If bModif Then VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

        End Sub

        ''' <summary>
        ''' Follows the same steps as AdaptDefaultValuesInMinColsDefinition: defaults are written
        ''' where formula, group formula or SumGroupsKind differ, then the Minutes map is reloaded.
        ''' </summary>
        Friend Sub AdaptDefaultValuesInMinColsDefinition1()

            For Each item As ColumnDefiner In DefaultColumnsSettings
                If VarColsMinutes.ContainsKey(item.ColumnId) Then
                    Dim CD As ColumnDefiner = VarColsMinutes(item.ColumnId)
                    If CD.ColumnXLFormula <> item.ColumnXLFormula Or _
                        CD.FormulaOnGroups <> item.FormulaOnGroups Or _
                        CD.SumGroupsKind <> item.SumGroupsKind Then

                        Dim Cmd As SQLiteCommand = New SQLiteCommand("Update MincolsDefinition Set ColumnXLFormula = @ColumnXLFormula, FormulaOnGroups = @FormulaOnGroups, SumGroupsKind = " & _
                                                                     item.SumGroupsKind & " Where ColumnID = @ColumnID", EstimateConnection)
                        Cmd.Parameters.AddWithValue("@ColumnXLFormula", item.ColumnXLFormula)
                        Cmd.Parameters.AddWithValue("@FormulaOnGroups", item.FormulaOnGroups)
                        Cmd.Parameters.AddWithValue("@ColumnID", item.ColumnId)
                        Cmd.ExecuteNonQuery()
                    End If
                End If
            Next
            VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

        End Sub

        ''' <summary>
        ''' Rewrites the shown names of all non-planner default columns in the current resource
        ''' language and stores them in every view for every user.
        ''' </summary>
        Public Sub LocalizeEstimate()
            Dim AllUsers As List(Of String) = GetAllUsersWithFieldsInfo()

            For Each User As String In AllUsers

                For Each coldef As ColumnDefiner In DefaultColumnsSettings
                    ' Planner columns are skipped entirely, so this method neither renames them
                    ' nor writes their definitions.
                    If coldef.SetOfFields.StartsWith("PLANNER") Then Continue For

                    ' Only visible columns that are not reserved for the system are renamed.
                    ' Others keep their current names but are still written below.
                    If coldef.Allowed = 1 And coldef._ReservedForSystem = False Then
                        ' A Nothing culture makes ResourceManager use the current UI culture.
                        Dim ResInd As String = My.Resources.ResourceManager.GetString("Field_" & _
                                                                                      coldef.ColumnId, Nothing)
                        ' A missing "Field_<ColumnId>" resource shows a critical message and
                        ' leaves the name unchanged. This check sits inside the user loop, so the
                        ' message appears once per user.
                        If ResInd Is Nothing Then
                            MyMsgBoxForAPI(String.Format(My.Resources.ResourceNFieldMissing, coldef.ColumnId), _
                                           MsgBoxStyle.Critical, My.Resources.ErrorSimple, 0)
                        Else
                            coldef.ShownFieldName = ResInd
                            Select Case coldef.SetOfFields
                                Case "MATERIAL"
                                    coldef.ParentName = My.Resources.MATERIAL
                                    coldef.SetOfFieldName = My.Resources.MATERIAL
                                Case "WORKFORCE"
                                    coldef.ParentName = My.Resources.WORKFORCE
                                    coldef.SetOfFieldName = My.Resources.WORKFORCE
                            End Select
                        End If
                    End If
                    ' These two hard columns always get fixed defaults: ReferenceToInternalArticle
                    ' is shown and editable, and IsGroupHeader is shown but not editable.
                    Select Case coldef.HardColumnName
                        Case "ReferenceToInternalArticle"
                            coldef.AllowedDef = 1
                            coldef.AllowEntryDef = 1
                        Case "IsGroupHeader"
                            coldef.AllowedDef = 1
                            coldef.AllowEntryDef = 0
                    End Select
                    ' Estimate and MyAPI are assigned to the definition before it is written to
                    ' any view.
                    coldef.Estimate = Me
                    coldef.MyAPI = MyAPI
                    SetColumnDefinition(View.General, coldef, True, False, User, True)
                    SetColumnDefinition(View.Minutes, coldef, True, False, User, True)
                    SetColumnDefinition(View.Nomenclatures, coldef, True, False, User, True)
                    If GanttFeature <> EGantt.NoGantt Then SetColumnDefinition(View.Gantt, coldef, True, False, User, True)
                    If WBSFeature Then SetColumnDefinition(View.WBS, coldef, True, False, User, True)
                Next
            Next

        End Sub

        ''' <summary>
        ''' Returns a SetOfFieldInfo copy for a set, using the SetOfFieldInfos cache first and the
        ''' SetOfFieldInfo table second. Returns Nothing when the set has no row.
        ''' </summary>
        Public Function GetSetOfFieldInfo(ByVal SetOfField As String) As SetOfFieldInfo

            Dim Result As SetOfFieldInfo

            If SetOfFieldInfos.ContainsKey(SetOfField) Then
                ' Callers receive the result of Clone, not the cached instance itself.
                Result = SetOfFieldInfos(SetOfField).Clone
            Else
                Result = New SetOfFieldInfo
                Dim Cmd As New SQLiteCommand("Select * from SetOfFieldInfo Where SetOfFields = @SetOfFields", EstimateConnection)
                Cmd.Parameters.AddWithValue("@SetOfFields", SetOfField)
                Dim Adapter As New SQLiteDataAdapter(Cmd)
                Dim dt As New DataTable
                Adapter.Fill(dt)

                ' Only the first row is read if more than one matches.
                If dt.Rows.Count >= 1 Then
                    Dim dr As DataRow = dt.Rows(0)
                    Result.NameOfTimeFrameFields = CStr(dr("SetOfFieldName"))
                    ' StartDate is converted back from the Julian day value written by
                    ' SetOfFieldAdd, and the integer flag columns are compared to 1 to produce
                    ' booleans.
                    Result.StartDate = DateTimeFromJulianDay(CDbl(dr("StartDate")), 0)
                    Result.DataType = CInt(dr("DataType"))
                    Result.Curves = dr("Curves") = 1
                    Result.UseWhat = CInt(dr("Show"))
                    Result.MainPeriod = CInt(dr("MainPeriod"))
                    Result.SubPeriod = CInt(dr("SubPeriod"))
                    Result.Periods = CInt(dr("Periods"))
                    Result.StartDateFollowsPlanner = dr("StartDateFollowsPlanner") = 1
                    ' These two columns may be absent from the table, in which case the properties
                    ' keep their SetOfFieldInfo defaults.
                    If dt.Columns.Contains("TimeFrameFollowsPlanner") = True Then Result.TimeFrameFollowsPlanner = dr("TimeFrameFollowsPlanner") = 1
                    If dt.Columns.Contains("DefaultCurve") = True Then Result.DefaultCurve = CStr(dr("DefaultCurve"))

                    ' Caching happens only once VarColsMinutes is loaded, so no entry is stored
                    ' without the chance to set IsPartOfCost. The ContainsKey check above
                    ' guarantees this Add has no duplicate key.
                    If Not VarColsMinutes Is Nothing Then
                        If VarColsMinutes.ContainsKey(SetOfField & "_TotalCostPerUnitEstCur") Then
                            ' IsPartOfCost comes from the set's "_TotalCostPerUnitEstCur" column,
                            ' and is true when its IsPartOfCostPerUnit equals 1.
                            Result.IsPartOfCost = VarColsMinutes(SetOfField & "_TotalCostPerUnitEstCur").IsPartOfCostPerUnit = 1
                        End If
                        SetOfFieldInfos.Add(SetOfField, Result)
                    End If
                    ' The instance just cached stays in SetOfFieldInfos, and the caller receives
                    ' its Clone.
                    Result = Result.Clone()
                Else
                    Result = Nothing
                End If

            End If

            Return Result

        End Function
    End Class

End Namespace

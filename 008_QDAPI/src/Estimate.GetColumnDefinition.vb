' Builds column definitions for an estimate from two SQLite tables: MinColsDefinition gives each
' column's structural settings, and MinColsFormatting gives display settings per view and per
' user, applied on top. GetColumnDefinitionMap loads every column into a dictionary keyed by
' ColumnID. As a side effect it rebuilds shared state on the Estimate: the forced-price
' replacement maps, the time-frame curve sets and flags, and QuantityRep. It may call itself with
' "Admin" to compare against the administrator layout. GetColumnDefinition reads one column
' without touching that shared state. Both skip formatting for the General view, and both swallow
' exceptions and return whatever was built before the failure.
Imports System.Data.SQLite
Imports Qdv.CommonApi
Imports System.Runtime.InteropServices
Imports GemBox.Document
Imports My.Resources
Imports LorsaTro.Data
Imports System.Collections.Concurrent
Imports GemBox.Spreadsheet
Imports System.Text
Imports ChilkatDotNet4

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


    Public Function GetColumnDefinitionMap(View As View, Optional TakeUserProfileIntoAccount As Boolean = False, Optional User As String = "") As Dictionary(Of String, ColumnDefiner)
        Dim LocalUserName As String = ""
        ' Resolves whose formatting rows to read. An empty User with a non-Admin profile becomes
        ' "ProfileID_WindowsUser" (profile "Estimator", Windows user "u1" gives User
        ' "Estimator_u1"), and LocalUserName becomes "Estimator". "Admin" maps to an empty User,
        ' because admin rows are stored with User = ''. Any other value is used as LocalUserName
        ' and kept as User.
        If User = "" Then
            If UserProfile IsNot Nothing AndAlso UserProfile.ProfileID <> "Admin" Then
                User = $"{UserProfile.ProfileID}_{Environment.UserName}"
                LocalUserName = UserProfile.ProfileID
            End If
        ElseIf User = "Admin" Then
            User = ""
        Else
            LocalUserName = User
        End If
        ' Keyed by ColumnID. A duplicate ColumnID makes Add throw, and the outer Catch then
        ' returns the map filled so far.
        Dim MapColumnDefiners = New Dictionary(Of String, ColumnDefiner)
        Dim reader As SQLiteDataReader = Nothing

        Try
            ' These collections and flags are rebuilt from scratch out of the definition rows
            ' below, so entries from an earlier call must not survive. The recursive "Admin" call
            ' clears and refills them again from the same rows.
            ForcedSellingRep.Clear()
            ForcedTakeForcedRep.Clear()
            ForcedCurrencyRep.Clear()
            SetsWithTimeFrameCurves.Clear()
            SetsWithTimeFrameCurvesFollowingPlanner.Clear()
            SetsWithTimeFrames.Clear()
            _TimeFrameUsed = False
            _TimeFrameCurvesUsed = False
            _SomeTimeFrameFollowingPlannerUsed = False
            ' The file version is read only once and cached. If the read fails, it stays 0 and the
            ' pre-229 query below is used.
            If LocalFileVersion = 0 Then
                Try
                    LocalFileVersion = GetInformationValue("#FileVersion#", False)
                    LocalFileVersion = Math.Round(LocalFileVersion, 2)
                Catch ex As Exception
                End Try
            End If
            ' From version 229 the SetOfFieldInfo join supplies period and unit data. Older files
            ' get NULL columns with the same names, so reader("MainPeriod") and
            ' reader("UnitOfTheList") later still resolve and fall to their NULL branches.
            If LocalFileVersion >= 229 Then
                reader = GetReader($"SELECT m.*, s.MainPeriod, s.SubPeriod, s.UnitOfTheList FROM MinColsDefinition m Left Join SetOfFieldInfo s On m.SetOfFields = s.SetOfFields")
            Else
                reader = GetReader($"SELECT m.*, NULL as MainPeriod, NULL as SubPeriod, NULL as UnitOfTheList FROM MinColsDefinition m")
            End If
            ' With no definition rows the map stays empty, but the formatting part below still
            ' runs unless the view is General.
            If Not reader.HasRows Then
                reader.Close()
            Else
                While reader.Read
                    Dim colID As String = reader.GetString(reader.GetOrdinal("ColumnID"))
                    Dim ColDef As New ColumnDefiner
                    ' Init must run before any property is set on the definer.
                    ColDef.Init(MyAPI)

                    ColDef.ColumnId = colID
                    ColDef.Estimate = Me
                    ColDef.HardColumnName = reader.GetString(reader.GetOrdinal("HardColumnName"))
                    ColDef.FromWhichTable = reader.GetInt32(reader.GetOrdinal("FromWhichTable"))
                    ColDef.SetOfFields = reader.GetString(reader.GetOrdinal("SetOfFields"))
                    ColDef.SetOfFieldName = reader.GetString(reader.GetOrdinal("SetOfFieldName"))
                    ColDef.FieldBehavior = reader.GetString(reader.GetOrdinal("FieldBehavior"))
                    ColDef.UseWhat = reader.GetInt32(reader.GetOrdinal("UseWhat"))
                    ColDef.ForNomsInsteadOfMins = reader.GetInt32(reader.GetOrdinal("ForNomsInsteadOfMins"))
                    ColDef.DontTakeWhileSortingNoms = reader.GetInt32(reader.GetOrdinal("DontTakeWhileSortingNoms"))
                    ' For optional columns, the ordinal is checked before reading; when it is
                    ' negative the property keeps the value it had after Init.
                    Dim p As Integer
                    p = reader.GetOrdinal("SharedField")
                    If p > -1 Then
                        ColDef.SharedField = reader.GetInt32(p)
                    End If
                    ColDef.ShownFieldName = reader.GetString(reader.GetOrdinal("ShownFieldName"))
                    ColDef.ParentName = reader.GetString(reader.GetOrdinal("ParentName"))
                    p = reader.GetOrdinal("Comment")
                    If p > -1 Then
                        ColDef.Comment = reader.GetString(p)
                    End If
                    ColDef.ColumnXLFormula = reader.GetString(reader.GetOrdinal("ColumnXLFormula"))
                    p = reader.GetOrdinal("MinMaxID")
                    If p > -1 Then
                        ColDef.MinMaxID = reader.GetString(p)
                    End If
                    p = reader.GetOrdinal("ReplacementColumnId")
                    If p > -1 Then
                        ColDef.ReplacementColumnId = reader.GetString(p)
                    End If
                    ColDef.FormulaOnGroups = reader.GetString(reader.GetOrdinal("FormulaOnGroups"))
                    ColDef.DefaultValueTextField = reader.GetString(reader.GetOrdinal("DefaultValueTextField"))
                    ColDef.DefaultValueNumericField = reader.GetDouble(reader.GetOrdinal("DefaultValueNumericField"))
                    p = reader.GetOrdinal("ShowDefaultValue")
                    If p > -1 Then
                        ColDef.ShowDefaultValue = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("TakeHostingRow")
                    If p > -1 Then
                        ColDef._TakeHostingRow = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("ReplaceWhenUpdating")
                    If p > -1 Then
                        ColDef._ReplaceWhenUpdating = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("UniqueField")
                    If p > -1 Then
                        ColDef.UniqueField = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("TreeStructure")
                    If p > -1 Then
                        ColDef.TreeStructure = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("AllowEntry")
                    If p > -1 Then
                        ColDef.AllowEntryDef = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("Allowed")
                    If p > -1 Then
                        ColDef.AllowedDef = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("ProgressField")
                    If p > -1 Then
                        ColDef.ProgressField = reader.GetString(p)
                    End If
                    p = reader.GetOrdinal("ProgressLevel")
                    If p > -1 Then
                        ColDef.ProgressLevel = reader.GetInt32(p)
                    End If
                    p = reader.GetOrdinal("ConditionalFormat")
                    If p > -1 Then
                        ColDef.ConditionalFormat = reader.GetString(p)
                    End If
                    ColDef.IsPartOfCostPerUnit = reader.GetInt32(reader.GetOrdinal("IsPartOfCostPerUnit"))
                    ColDef.IsPartOfSellingPricePerUnit = reader.GetInt32(reader.GetOrdinal("IsPartOfSellingPricePerUnit"))
                    ColDef.HideInEstimate = reader.GetInt32(reader.GetOrdinal("HideInEstimate"))
                    ColDef.HideInProgress = reader.GetInt32(reader.GetOrdinal("HideInProgress"))
                    ' If either hide column cannot be read, both fall back to 0, even if the first
                    ' one succeeded.
                    Try
                        ColDef.HideInDatabaseOfEstimate = reader.GetInt32(reader.GetOrdinal("HideInDatabaseOfEstimate"))
                        ColDef.HideInOverheadMinute = reader.GetInt32(reader.GetOrdinal("HideInOverheadMinute"))
                    Catch ex As Exception
                        ColDef.HideInDatabaseOfEstimate = 0
                        ColDef.HideInOverheadMinute = 0
                    End Try
                    Try
                        ColDef.HideInCore = reader.GetInt32(reader.GetOrdinal("HideInCore"))
                    Catch ex As Exception
                        ColDef.HideInCore = 0
                    End Try
                    ColDef.ListBox = reader.GetInt32(reader.GetOrdinal("ListBox"))
                    ColDef.ListBoxData = reader.GetString(reader.GetOrdinal("ListBoxData"))
                    ColDef._SumGroupsKind = reader.GetInt32(reader.GetOrdinal("SumGroupsKind"))

                    ColDef.FieldFormat = reader.GetInt32(reader.GetOrdinal("FieldFormat"))
                    ColDef.FieldSize = reader.GetInt32(reader.GetOrdinal("FieldSize"))
                    ColDef.ForArticles = reader.GetInt32(reader.GetOrdinal("ForArticles"))
                    ' Any nonzero stored value counts as reserved.
                    ColDef._ReservedForSystem = reader.GetInt32(reader.GetOrdinal("ReservedForSystem")) <> 0
                    p = reader.GetOrdinal("NrOfPositions")
                    If p > -1 Then
                        ColDef.NrOfPositions = reader.GetInt32(p)
                    End If

                    ' The period of a planner Duration column comes from its set of fields. Both
                    ' values NULL gives None. SubPeriod 6 means the MainPeriod is used (MainPeriod
                    ' 3 with SubPeriod 6 gives 3). Otherwise SubPeriod wins (SubPeriod 2 gives 2).
                    If ColDef.HardColumnName = "Duration" AndAlso ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
                        Dim MainPeriod = reader("MainPeriod")
                        Dim SubPeriod = reader("SubPeriod")
                        If IsDBNull(SubPeriod) AndAlso IsDBNull(MainPeriod) Then
                            ColDef.Period = EPeriod.None
                        ElseIf CInt(SubPeriod) = 6 Then
                            ColDef.Period = MainPeriod
                        Else
                            ColDef.Period = SubPeriod
                        End If
                    ElseIf Common.UnitOfTheListFieldsContains(ColDef.HardColumnName) OrElse ColDef.HardColumnName = "TimeUnit" Then
                        Dim UnitOfTheList = reader("UnitOfTheList")
                        If IsDBNull(UnitOfTheList) Then
                            ColDef.UnitOfTheList = TimeUnits.Unknown
                        Else
                            ColDef.UnitOfTheList = UnitOfTheList
                        End If
                    End If


                    ' A single detail-table column is enough to mark time frames as used.
                    If ColDef.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail Then _TimeFrameUsed = True
                    ' Every Curve column records its set here, reserved ones included. Only
                    ' non-reserved curves below set the curve flags and sets.
                    If ColDef.HardColumnName = "Curve" Then SetsWithTimeFrames.Add(ColDef.SetOfFields)

                    If ColDef.HardColumnName = "Curve" AndAlso Not ColDef.ReservedForSystem Then
                        _TimeFrameCurvesUsed = True
                        SetsWithTimeFrameCurves.Add(ColDef.SetOfFields)
                        ' A curve set whose info says its time frame follows the planner is
                        ' tracked separately. A missing info record simply skips this.
                        Dim SOFInfo = GetSetOfFieldInfo(ColDef.SetOfFields)
                        If SOFInfo IsNot Nothing AndAlso SOFInfo.TimeFrameFollowsPlanner Then
                            SetsWithTimeFrameCurvesFollowingPlanner.Add(ColDef.SetOfFields)
                            _SomeTimeFrameFollowingPlannerUsed = True
                        End If
                    ElseIf ColDef.HardColumnName = "BOQLabel" Then
                        ' BOQLabel always gets size 100, whatever the stored FieldSize is.
                        ColDef.FieldSize = 100
                    End If
                    MapColumnDefiners.Add(colID, ColDef)
                    ' Each map links a replacement column to the forced-price column that names
                    ' it, chosen by the HardColumnName prefix. A replacement id repeated within
                    ' one map makes Add throw and ends the load through the outer Catch.
                    If ColDef.ReplacementColumnId <> "" AndAlso ColDef.HardColumnName.StartsWith("ForcedSellingPricePerUnit") Then
                        ForcedSellingRep.Add(ColDef.ReplacementColumnId, ColDef.ColumnId)
                    End If
                    If ColDef.ReplacementColumnId <> "" AndAlso ColDef.HardColumnName.StartsWith("TakeForcedSellingPrice") Then
                        ForcedTakeForcedRep.Add(ColDef.ReplacementColumnId, ColDef.ColumnId)
                    End If
                    If ColDef.ReplacementColumnId <> "" AndAlso ColDef.HardColumnName.StartsWith("CurrencyOfForcedPrice") Then
                        ForcedCurrencyRep.Add(ColDef.ReplacementColumnId, ColDef.ColumnId)
                    End If
                End While
                reader.Close()
            End If
            ' The General view uses definitions only. Exit Try still reaches the QuantityRep step
            ' after the Try.
            If View = Estimate.View.General Then Exit Try

            Dim AdminColDefinMap As Dictionary(Of String, ColumnDefiner) = Nothing
            ' The admin layout is needed only for the position check further down. That check runs
            ' under the same two conditions, so AdminColDefinMap is never Nothing when it is used.
            ' The recursive call passes False, so it cannot recurse again.
            If TakeUserProfileIntoAccount AndAlso User <> "" Then
                AdminColDefinMap = GetColumnDefinitionMap(View, False, "Admin")
            End If
            ' LocalUserName is empty for the admin, which selects the admin rows. Single quotes
            ' are doubled for the SQL literal.
            reader = GetReader($"SELECT * FROM MinColsFormatting WHERE ViewedWhere = {Format(CInt(View), "0")} AND User = '{LocalUserName.Replace("'", "''")}'")
            ' A named user with no rows for this view gets seeded by copying rows. The source is
            ' rows stored under User (for example "Estimator_u1"), or, if none exist, the admin
            ' rows. The User column is swapped for a literal: a field list "ColumnID, User, Width"
            ' becomes "ColumnID, 'Estimator', Width", so the copies are stored under
            ' LocalUserName.
            If Not reader.HasRows AndAlso LocalUserName <> "" Then
                reader.Close()
                Dim FieldsForUser As String = GetAllColumnsFromTable("MincolsFormatting", True)
                Dim FieldsForAdmin As String = FieldsForUser.Replace("User", $"'{LocalUserName.Replace("'", "''")}'")
                Using CmdIns As New SQLiteCommand("", EstimateConnection)
                reader = GetReader($"SELECT * FROM MinColsFormatting WHERE ViewedWhere = {Format(CInt(View), "0")} AND User = '{User.Replace("'", "''")}'")
                If reader.HasRows Then
                    CmdIns.CommandText = $"Insert Into MincolsFormatting ({FieldsForUser}) Select {FieldsForAdmin} From MincolsFormatting WHERE ViewedWhere = {Format(CInt(View), "0")} AND User = '{User.Replace("'", "''")}'"
                Else
                    CmdIns.CommandText = $"Insert Into MincolsFormatting ({FieldsForUser}) Select {FieldsForAdmin} From MincolsFormatting WHERE ViewedWhere = {Format(CInt(View), "0")} AND User = ''"
                End If
                ' The reader is closed before the insert runs on the same connection.
                reader.Close()
                CmdIns.ExecuteNonQuery()
                End Using
                ' Reloads the rows just copied, so the loop below sees the new user layout.
                reader = GetReader($"SELECT * FROM MinColsFormatting WHERE ViewedWhere = {Format(CInt(View), "0")} AND User = '{LocalUserName.Replace("'", "''")}'")
            End If
            ' Without formatting rows, columns keep only their definition settings.
            If Not reader.HasRows Then
                reader.Close()
                Exit Try
            End If
            While reader.Read
                Dim colID As String = reader.GetString(reader.GetOrdinal("ColumnID"))
                Dim ColDef As ColumnDefiner
                ' Formatting rows for columns with no definition are ignored.
                If MapColumnDefiners.ContainsKey(colID) Then
                    ColDef = MapColumnDefiners.Item(colID)
                Else
                    Continue While
                End If
                ColDef.PositionOfField = reader.GetInt32(reader.GetOrdinal("PositionOfField"))
                ColDef.NumberFormat = reader.GetString(reader.GetOrdinal("NumberFormat"))
                ColDef.HAlign = CByte(reader.GetInt32(reader.GetOrdinal("HAlign")))
                ColDef.VAlign = CByte(reader.GetInt32(reader.GetOrdinal("VAlign")))
                ColDef.Width = reader.GetInt32(reader.GetOrdinal("Width"))
                ColDef.BackColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("BackColor")))
                ColDef.ForeColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("ForeColor")))

                ' AllowEntryDef is a bit set: 1 allows entry in Minutes, 2 allows it in the other
                ' views. AllowEntryDef 3 is editable everywhere; AllowEntryDef 2 gives 0 in
                ' Minutes and 1 in Nomenclatures.
                ColDef._AllowEntry = If(((View = View.Minutes AndAlso (ColDef.AllowEntryDef And 1) <> 0) OrElse
                                (View <> View.Minutes AndAlso (ColDef.AllowEntryDef And 2) <> 0)), 1, 0)
                ColDef.DoNotWordWrap = reader.GetInt32(reader.GetOrdinal("DoNotWordWrap"))
                ColDef.FontShape = reader.GetInt32(reader.GetOrdinal("FontShape"))
                ColDef.FontSize = reader.GetInt32(reader.GetOrdinal("FontSize"))
                ColDef.FontName = reader.GetString(reader.GetOrdinal("FontName"))
                ' AllowedDef 3 allows the column in every view, 1 only in Minutes, and 2 only in
                ' the other views. Any other value, such as 4, gives 0. For example, AllowedDef 1
                ' in Gantt gives 0.
                ColDef.Allowed = If((ColDef.AllowedDef = 3) OrElse
                                    ((View = View.Minutes AndAlso ColDef.AllowedDef = 1) OrElse
                                    (View <> View.Minutes AndAlso ColDef.AllowedDef = 2)), 1, 0)
                ' The bottom copies start equal to the main values and are set again after any
                ' profile restriction.
                ColDef.AllowedInBottom = ColDef.Allowed
                ColDef.Visible = reader.GetInt32(reader.GetOrdinal("Visible"))
                ColDef.VisibleInBottom = ColDef.Visible
                Dim p As Integer
                p = reader.GetOrdinal("Collapsed")
                If p > -1 Then
                    ColDef.Collapsed = reader.GetInt32(p)
                End If
                ' The profile can only hide or lock a column, never grant access. The table letter
                ' follows the view; Minutes columns with AllowedDef 4 use "R". Views not listed
                ' pass an empty table name.
                If TakeUserProfileIntoAccount AndAlso UserProfile IsNot Nothing Then
                    Dim tableName As String = ""
                    Select Case View
                        Case View.Minutes
                            If ColDef.AllowedDef = 4 Then
                                tableName = "R"
                            Else
                                tableName = "M"
                            End If
                        Case View.Nomenclatures
                            tableName = "N"
                        Case View.Gantt
                            tableName = "P"
                        Case View.WBS
                            tableName = "C"
                    End Select
                    Dim CurrentProfile As UserProfile.Profile = UserProfile.GetColumnProfile(tableName, ColDef.ColumnId, "", "")
                    If Not CurrentProfile.Visible Then
                        ColDef.Visible = False
                        ColDef.Allowed = False
                    End If
                    If Not CurrentProfile.Editable Then
                        ColDef._AllowEntry = False
                    End If
                    ' The bottom copies are synced again so they reflect the profile restrictions.
                    ColDef.VisibleInBottom = ColDef.Visible
                    ColDef.AllowedInBottom = ColDef.Allowed
                    ' For a named user, a column the admin layout places at position 0 or below is
                    ' hidden and disallowed too. Columns with AllowedDef 4 are exempt.
                    If User <> "" AndAlso ColDef.AllowedDef <> 4 AndAlso AdminColDefinMap.ContainsKey(colID) AndAlso
                        AdminColDefinMap(colID).PositionOfField <= 0 Then
                        ColDef.Visible = False
                        ColDef.Allowed = False
                    End If
                End If

                ' TaskInGantt is always read-only in the Gantt view, whatever the profile or
                ' definition says.
                If View = Estimate.View.Gantt AndAlso colID = "TaskInGantt" Then
                    ColDef._AllowEntry = 0
                End If
                MapColumnDefiners(colID) = ColDef
            End While
            reader.Close()
        Catch ex As Exception
            ' On any failure the open reader is closed, and the partly filled map is still
            ' returned.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()

        End Try
        ' QuantityRep becomes the Quantity column's replacement id, or "Quantity" when that id is
        ' empty. This runs even after a failure or for the General view. With no Quantity column,
        ' QuantityRep keeps its previous value.
        If MapColumnDefiners.ContainsKey("Quantity") Then
            QuantityRep = If(MapColumnDefiners.Item("Quantity").ReplacementColumnId IsNot Nothing AndAlso
                                MapColumnDefiners.Item("Quantity").ReplacementColumnId <> "",
                                MapColumnDefiners.Item("Quantity").ReplacementColumnId, "Quantity")
        End If

        Return MapColumnDefiners
    End Function

    ''' <summary>
    ''' Reads one column with its definition and, outside General, its formatting for the current
    ''' profile. It returns Nothing when the ColumnID has no definition row. Unlike the map builder,
    ''' it reads every field without ordinal guards, so a missing column throws and the partly
    ''' filled definer is returned. It also neither seeds user formatting, nor checks the admin
    ''' layout, nor uses table "R", nor fills the period or unit of the list.
    ''' </summary>
    Public Function GetColumnDefinition(ColumnID As String, view As View, Optional TakeUserProfileIntoAccount As Boolean = False) As ColumnDefiner
        ' A Nothing ColumnID is queried as an empty string.
        Dim reader As SQLiteDataReader = GetReader($"SELECT * FROM MinColsDefinition m left join Workforce w ON m.SetOfFields = w.SetOfFields Where ColumnID = '{If(ColumnID, "").Replace("'", "''")}'")
        ' Preset so the Catch path never returns Nothing once a row was found. It is replaced by a
        ' fresh definer after the read.
        Dim ColDef As New ColumnDefiner
        Try
            If Not reader.HasRows Then
                reader.Close()
                Return Nothing
            End If
            ' Only the first row returned is used.
            reader.Read()
            ColDef = New ColumnDefiner
            ColDef.Init(MyAPI)
            ColDef.ColumnId = ColumnID
            ColDef.Estimate = Me
            ColDef.HardColumnName = reader.GetString(reader.GetOrdinal("HardColumnName"))
            ColDef.FromWhichTable = reader.GetInt32(reader.GetOrdinal("FromWhichTable"))
            ColDef.SetOfFields = reader.GetString(reader.GetOrdinal("SetOfFields"))
            ColDef.SetOfFieldName = reader.GetString(reader.GetOrdinal("SetOfFieldName"))
            ColDef.FieldBehavior = reader.GetString(reader.GetOrdinal("FieldBehavior"))
            ColDef.UseWhat = reader.GetInt32(reader.GetOrdinal("UseWhat"))
            ColDef.ForNomsInsteadOfMins = reader.GetInt32(reader.GetOrdinal("ForNomsInsteadOfMins"))
            ColDef.DontTakeWhileSortingNoms = reader.GetInt32(reader.GetOrdinal("DontTakeWhileSortingNoms"))
            ColDef.SharedField = reader.GetInt32(reader.GetOrdinal("SharedField"))
            ColDef.ShownFieldName = reader.GetString(reader.GetOrdinal("ShownFieldName"))
            ColDef.ParentName = reader.GetString(reader.GetOrdinal("ParentName"))
            ColDef.Comment = reader.GetString(reader.GetOrdinal("Comment"))
            ColDef.ColumnXLFormula = reader.GetString(reader.GetOrdinal("ColumnXLFormula"))
            ColDef.MinMaxID = reader.GetString(reader.GetOrdinal("MinMaxID"))
            ColDef.ReplacementColumnId = reader.GetString(reader.GetOrdinal("ReplacementColumnId"))
            ColDef.FormulaOnGroups = reader.GetString(reader.GetOrdinal("FormulaOnGroups"))
            ColDef.DefaultValueTextField = reader.GetString(reader.GetOrdinal("DefaultValueTextField"))
            ColDef.DefaultValueNumericField = reader.GetDouble(reader.GetOrdinal("DefaultValueNumericField"))
            ColDef.ShowDefaultValue = reader.GetInt32(reader.GetOrdinal("ShowDefaultValue"))
            ColDef._TakeHostingRow = reader.GetInt32(reader.GetOrdinal("TakeHostingRow"))
            ColDef._ReplaceWhenUpdating = reader.GetInt32(reader.GetOrdinal("ReplaceWhenUpdating"))
            ColDef.UniqueField = reader.GetInt32(reader.GetOrdinal("UniqueField"))
            ColDef.TreeStructure = reader.GetInt32(reader.GetOrdinal("TreeStructure"))
            ColDef.AllowEntryDef = reader.GetInt32(reader.GetOrdinal("AllowEntry"))
            ColDef.AllowedDef = reader.GetInt32(reader.GetOrdinal("Allowed"))
            ColDef.ProgressField = reader.GetString(reader.GetOrdinal("ProgressField"))
            ColDef.ProgressLevel = reader.GetInt32(reader.GetOrdinal("ProgressLevel"))
            ColDef.ConditionalFormat = reader.GetString(reader.GetOrdinal("ConditionalFormat"))
            ColDef.IsPartOfCostPerUnit = reader.GetInt32(reader.GetOrdinal("IsPartOfCostPerUnit"))
            ColDef.IsPartOfSellingPricePerUnit = reader.GetInt32(reader.GetOrdinal("IsPartOfSellingPricePerUnit"))
            ColDef.HideInEstimate = reader.GetInt32(reader.GetOrdinal("HideInEstimate"))
            ColDef.HideInProgress = reader.GetInt32(reader.GetOrdinal("HideInProgress"))
            ColDef.HideInCore = reader.GetInt32(reader.GetOrdinal("HideInCore"))
            ColDef.HideInDatabaseOfEstimate = reader.GetInt32(reader.GetOrdinal("HideInDatabaseOfEstimate"))
            ColDef.HideInOverheadMinute = reader.GetInt32(reader.GetOrdinal("HideInOverheadMinute"))
            ColDef.ListBox = reader.GetInt32(reader.GetOrdinal("ListBox"))
            ColDef.ListBoxData = reader.GetString(reader.GetOrdinal("ListBoxData"))
            ColDef._SumGroupsKind = reader.GetInt32(reader.GetOrdinal("SumGroupsKind"))

            ColDef.FieldFormat = CType(reader.GetInt32(reader.GetOrdinal("FieldFormat")), Qdv.CommonApi.FieldFormat)
            ColDef.FieldSize = reader.GetInt32(reader.GetOrdinal("FieldSize"))
            ColDef.ForArticles = reader.GetInt32(reader.GetOrdinal("ForArticles"))
            ColDef._ReservedForSystem = reader.GetInt32(reader.GetOrdinal("ReservedForSystem")) <> 0
            ColDef.NrOfPositions = reader.GetInt32(reader.GetOrdinal("NrOfPositions"))

            reader.Close()
            ' The General view needs only the definition part.
            If view = Estimate.View.General Then Return ColDef

            ' The admin, or no profile at all, reads the rows stored with User = ''. Other
            ' profiles read rows under their ProfileID.
            Dim UserName As String = ""
            If UserProfile IsNot Nothing AndAlso UserProfile.ProfileID <> "Admin" Then
                UserName = UserProfile.ProfileID
            End If
            reader = GetReader($"SELECT * FROM MinColsFormatting WHERE ViewedWhere = {Format(CInt(view), "0")} AND ColumnID = '{If(ColumnID, "").Replace("'", "''")}' AND User = '{UserName.Replace("'", "''")}'")
            ' Without a formatting row, the definition-only definer is returned; no rows are
            ' seeded here.
            If Not reader.HasRows Then
                reader.Close()
                Return ColDef
            End If
            reader.Read()
            ColDef.PositionOfField = reader.GetInt32(reader.GetOrdinal("PositionOfField"))
            ColDef.NumberFormat = reader.GetString(reader.GetOrdinal("NumberFormat"))
            ColDef.HAlign = CByte(reader.GetInt32(reader.GetOrdinal("HAlign")))
            ColDef.VAlign = CByte(reader.GetInt32(reader.GetOrdinal("VAlign")))
            ColDef.Width = reader.GetInt32(reader.GetOrdinal("Width"))
            ColDef.BackColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("BackColor")))
            ColDef.ForeColor = ColorTranslator.FromWin32(reader.GetInt32(reader.GetOrdinal("ForeColor")))

            ' Same bit rule as in the map: bit 1 for Minutes, bit 2 for the other views.
            ColDef._AllowEntry = If(((view = View.Minutes AndAlso (ColDef.AllowEntryDef And 1) <> 0) OrElse
                                (view <> View.Minutes AndAlso (ColDef.AllowEntryDef And 2) <> 0)), 1, 0)
            ColDef.DoNotWordWrap = reader.GetInt32(reader.GetOrdinal("DoNotWordWrap"))
            ColDef.FontShape = reader.GetInt32(reader.GetOrdinal("FontShape"))
            ColDef.FontSize = reader.GetInt32(reader.GetOrdinal("FontSize"))
            ColDef.FontName = reader.GetString(reader.GetOrdinal("FontName"))
            ' AllowedDef 3 allows every view, 1 only Minutes, and 2 only the other views; any
            ' other value gives 0.
            ColDef.Allowed = If((ColDef.AllowedDef = 3) OrElse
                                ((view = View.Minutes AndAlso ColDef.AllowedDef = 1) OrElse
                                (view <> View.Minutes AndAlso ColDef.AllowedDef = 2)), 1, 0)
            ColDef.AllowedInBottom = ColDef.Allowed
            ColDef.Visible = reader.GetInt32(reader.GetOrdinal("Visible"))
            ColDef.VisibleInBottom = ColDef.Visible
            ColDef.Collapsed = reader.GetInt32(reader.GetOrdinal("Collapsed"))

            ' As in the map, the profile can only hide or lock. Minutes always uses table "M"
            ' here.
            If TakeUserProfileIntoAccount AndAlso UserProfile IsNot Nothing Then
                Dim tableName As String = ""
                Select Case view
                    Case View.Minutes
                        tableName = "M"
                    Case View.Nomenclatures
                        tableName = "N"
                    Case View.Gantt
                        tableName = "P"
                    Case View.WBS
                        tableName = "C"
                End Select
                Dim CurrentProfile As UserProfile.Profile = UserProfile.GetColumnProfile(tableName, ColDef.ColumnId, "", "")
                If Not CurrentProfile.Visible Then
                    ColDef.Visible = False
                    ColDef.Allowed = False
                End If
                If Not CurrentProfile.Editable Then
                    ColDef._AllowEntry = False
                End If
                ' The bottom copies follow the profile-adjusted values.
                ColDef.VisibleInBottom = ColDef.Visible
                ColDef.AllowedInBottom = ColDef.Allowed
            End If

            If view = Estimate.View.Gantt AndAlso ColumnID = "TaskInGantt" Then
                ColDef._AllowEntry = 0
            End If

            reader.Close()
        Catch ex As Exception
            ' The reader was opened before the Try, so it exists here and is closed only if still
            ' open.
            If Not reader.IsClosed Then reader.Close()
        End Try
        ' Returns the definer as filled so far, including after a caught failure.
        Return ColDef
    End Function


End Class
End Namespace

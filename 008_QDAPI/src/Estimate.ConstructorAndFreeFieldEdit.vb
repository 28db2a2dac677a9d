' Edits free-field and owner values on the rows of a bill of quantities (the BoQ table) for the
' current progress statement. The constructor sets the default rounding settings.
' PerformEditFreeField first resolves a column definition and cleans and checks the value. It then
' writes to BoQ or DataBoQFreeCols for the row, or the subtree, chosen by ChildOptions, and clears
' the same field on each ancestor row. PerformEditOwner changes BOQTheTaskOwner for the same kinds
' of scope and moves ancestor owners back to UserPath. Both methods use EstimateConnection,
' ProgressStatement and UserPath, set MustRecord, call CheckMinutesNeedsCalc and end by raising
' the database-changed event.
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Security.Permissions
Imports System.Linq
Imports SpreadsheetGear
Imports SpreadsheetGear.Charts
Imports SpreadsheetGear.Drawing
Imports SpreadsheetGear.Shapes
Imports SpreadsheetGear.Windows.Forms
Imports FileOperations = LorsaTro.Common.FileOperations
Imports Stimulsoft.Report
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Globalization.CultureInfo
Imports System.Drawing
Imports EncryptionHelper = LorsaTro.Common.EncryptionHelper
Imports System.Media
Imports LorsaTro.Common
Imports System.Reflection.Emit
Imports SpreadsheetGear.Advanced.Cells
Imports VarDictionary = System.Collections.Generic.Dictionary(Of String, Double)
Imports DevExpress.XtraEditors
Imports System.Threading.Thread
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

    ''' <summary>
    ''' Only sets defaults and creates the curve reader; it opens no database state, so the edit
    ''' methods below depend on EstimateConnection and ProgressStatement being set elsewhere.
    ''' </summary>
    Friend Sub New(ByVal MyAPI As Common)
        Me.MyAPI = MyAPI
        With Roundings
            .RoundingDecimalsInBoQ = 2
            .RoundingDecimalsInDetail = 2
            .ShownDecimalsInBoQ = 2
            .ShownDecimalsInDetail = 2
            .NoRoundInMinutes = False
            .ProportionalRounding = False
            .ProportionalRoundingsNew = False
            ' The array has MaxViews slots, but indices 0 to 9 are filled explicitly, so MaxViews
            ' must be at least 10 or the assignments throw IndexOutOfRangeException. Any slots
            ' past 9 keep the Integer default of 0.
            .ProportionalRoundings = New Integer(MaxViews - 1) {}
            .ProportionalRoundings(0) = 2
            .ProportionalRoundings(1) = 2
            .ProportionalRoundings(2) = 2
            .ProportionalRoundings(3) = 1
            .ProportionalRoundings(4) = 0
            .ProportionalRoundings(5) = -1
            .ProportionalRoundings(6) = -2
            .ProportionalRoundings(7) = -3
            .ProportionalRoundings(8) = -3
            .ProportionalRoundings(9) = -3
        End With
        ' Created once per estimate and held for the lifetime of the instance.
        EsClReadCurves = New clReadCurves()
    End Sub

#Region "Access to Contractual rates and indices"

#End Region

#Region "Changes"
#Region "Calculable BoQ View"
    ''' <summary>
    ''' Returns True only after a write and the follow-up flags and event. It returns False when the
    ''' column is unknown or not editable, when the value is invalid, or when an ancestor clear in
    ''' transparency mode stops the walk. In that last case the rows already written are not undone.
    ''' </summary>
    Public Function PerformEditFreeField(ByVal Value As String, ByVal ColumnID As String, ByVal StartingTaskIndex As String, ByVal ChildMode As ChildOptions, ByVal AdaptParentTasks As Boolean, Optional ByVal coldef As ColumnDefiner = Nothing) As Boolean
        Dim ParentTaskIndex As String
        ' Every ancestor index computed in the parent walk below is derived from this value.
        ParentTaskIndex = Common.SignificantPart(StartingTaskIndex)
        Dim inDefault As Boolean = False
        ' An empty definition is resolved here from the column ID, so callers may pass only the
        ' ID.
        If coldef.ColumnId = "" Then
            Dim FieldToFind As String = ColumnID
            ' Only the lookup key is renamed; ColumnID itself keeps the leading underscore and is
            ' still used in every SQL parameter.
            If ColumnID = "_MergingDate" Then
                FieldToFind = "WBS_MergingDate"
            End If
            ' These two columns have no entry in VarColsMinutes, so a text definition is built for
            ' them with only bit 8 set, which makes them editable.
            If ColumnID = "_SourceFile" Then
                coldef.ColumnId = ColumnID
                coldef.UseWhat = UseWhatEnum.Text
                coldef.AllowEntryDef = 8
            ElseIf ColumnID = "_MergingVersion" Then
                coldef.ColumnId = ColumnID
                coldef.UseWhat = UseWhatEnum.Text
                coldef.AllowEntryDef = 8
            ElseIf VarColsMinutes.ContainsKey(FieldToFind) Then
                coldef = VarColsMinutes(FieldToFind)
            End If
        End If
        If coldef.ColumnId <> "" Then
            ' Bit 8 of AllowEntryDef marks a column as editable. KeyInGantt and WBS_MergingDate
            ' pass this check even without the bit.
            If (coldef.AllowEntryDef And 8) = 0 AndAlso ColumnID <> "KeyInGantt" AndAlso coldef.ColumnId <> "WBS_MergingDate" Then
                PerformEditFreeField = False
            Else
                ' Only raises a flag for later processing; the check itself happens elsewhere.
                If SlaveLists.ContainsKey(ColumnID) Then
                    MustCheckKindsAndCurrencies = True
                End If
                ' The command and its parameters are reused across several statements. The Finally
                ' block disposes whichever instance the variable holds at the end, including after
                ' Exit Function.
                Dim command As New SQLite.SQLiteCommand("", EstimateConnection)
                Try
                command.Parameters.AddWithValue("@StartIdx", StartingTaskIndex)
                ' The prefix pattern selects the starting row and every row whose hex index begins
                ' with its significant part, so it matches the whole subtree.
                command.Parameters.AddWithValue("@ParentPattern", ParentTaskIndex & "%")
                command.Parameters.AddWithValue("@ColumnID", ColumnID)
                Dim numwritten As Integer
                ' KeyInGantt is stored directly on BoQ rows, not in DataBoQFreeCols, so it skips
                ' the value checks and the default handling.
                If ColumnID = "KeyInGantt" Then
                    ' An empty key resets BoQGanttMode to 0. The concatenated value is the empty
                    ' string, so no quoting is needed.
                    If Value = "" Then
                        Select Case ChildMode
                            Case ChildOptions.BranchOnly
                                command.CommandText = "Update BoQ Set BoQKeyInGantt = '" & Value & "', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx"
                            Case ChildOptions.BranchAndSubBranches
                                command.CommandText = "Update BoQ Set BoQKeyInGantt = '" & Value & "', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern AND BoQIsAMinute = 0"
                            Case ChildOptions.BranchAndSubBranchesAndMinutes
                                command.CommandText = "Update BoQ Set BoQKeyInGantt = '" & Value & "', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern"
                        End Select
                    Else
                        ' A non-empty key is passed as a parameter. Gantt mode 2 marks the row
                        ' where the key was set directly, and mode 1 marks the rows that got it
                        ' through the subtree.
                        command.Parameters.AddWithValue("@KeyInGantt", Value)
                        Select Case ChildMode
                            Case ChildOptions.BranchOnly
                                command.CommandText = "Update BoQ Set BoQKeyInGantt = @KeyInGantt, BoQGanttMode = 2 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx"
                            Case ChildOptions.BranchAndSubBranches, ChildOptions.BranchAndSubBranchesAndMinutes
                                ' Both subtree modes use the same statement, so minute rows are
                                ' included here even for BranchAndSubBranches.
                                command.CommandText = "Update BoQ Set BoQKeyInGantt = @KeyInGantt, BoQGanttMode = 1 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern"
                        End Select
                    End If
                    numwritten = command.ExecuteNonQuery
                    ' The parameters are cleared so that the ancestor walk can bind its own set.
                    command.Parameters.Clear()
                Else
                    Dim storedValue As Double = 0
                    Dim startpos As Integer
                    Dim endpos As Integer
                    ' For list box 3 only the text before the first space is kept, so "12
                    ' Concrete" is stored as "12". A value with no space, or one that starts with
                    ' a space, is left unchanged.
                    If coldef.ListBox = 3 Then 'Standard list box case
                        If Value <> "" Then
                            startpos = Value.IndexOf(" ")
                            If startpos > 0 Then Value = Value.Substring(0, startpos)
                        End If
                    ElseIf coldef.ListBox = 4 Or coldef.ListBox = 5 Then  'List connected to combo fields case
                        If Value <> "" Then
                            startpos = Value.IndexOf("[") + 1
                            endpos = Value.IndexOf("]")
                            If startpos > 0 And endpos > startpos Then
                                Value = Value.Substring(startpos, endpos - startpos)
                            End If
                        End If
                    End If

                    'Value verification should not be necessary, but JIC
                    Select Case coldef.UseWhat
                        Case UseWhatEnum.Numeric
                            ' Dates are stored as Julian day numbers. A value that is not a
                            ' recognised date but is numeric is read as an OLE Automation serial,
                            ' so "45000" goes through Date.FromOADate(45000) and then ToJulianDay.
                            If coldef.FieldFormat = Date_ Then
                                If IsDate(Value) Then
                                    storedValue = SQLite.SQLiteConvert.ToJulianDay(CDate(Value))
                                Else
                                    If Value = "" Then
                                        ' An empty date is stored as this fixed number and marked
                                        ' as default, which leads to deletion of the rows below.
                                        ' It is never compared with DefaultValueNumericField.
                                        storedValue = 2415020.5
                                        inDefault = True
                                    Else
                                        If IsNumeric(Value) Then
                                            storedValue = SQLite.SQLiteConvert.ToJulianDay(Date.FromOADate(CDbl(Value)))
                                        Else

                                            Common.MyMsgBoxForAPI(My.Resources.InvalidDate, MsgBoxStyle.Exclamation, My.Resources.WarningX, CType(0, MsgBoxResult))
                                            PerformEditFreeField = False
                                            Exit Function
                                        End If
                                    End If
                                End If
                            Else
                                ' An empty entry counts as 0. Any other non-numeric text stops the
                                ' edit before anything is written.
                                If Not IsNumeric(Value) Then
                                    If Value = "" Then
                                        storedValue = 0
                                    Else
                                        Common.MyMsgBoxForAPI(My.Resources.CannotEnterTextInNumericField, MsgBoxStyle.Exclamation, My.Resources.WarningX, CType(0, MsgBoxResult))
                                        PerformEditFreeField = False
                                        Exit Function
                                    End If
                                Else
                                    storedValue = CDbl(Value)
                                End If
                                ' If the field's default is 0 and the user clears the cell,
                                ' storedValue is 0 and the row is deleted instead of being stored.
                                If storedValue = coldef.DefaultValueNumericField Then inDefault = True
                            End If

                        Case UseWhatEnum.Text
                            ' Text is compared as entered, after the list box trimming, with no
                            ' case or whitespace normalisation.
                            If Value = coldef.DefaultValueTextField Then inDefault = True
                        ' Any other UseWhat value returns False before any free-column write.
                        Case Else
                            PerformEditFreeField = False
                            Exit Function
                    End Select


                    ' A value equal to the column default is kept as the absence of a
                    ' DataBoQFreeCols row, so matching rows are deleted rather than updated.
                    If inDefault Then

                        ' Bit 4 of AllowEntryDef limits the change to the starting row whatever
                        ' ChildMode says. The same bit later turns off the ancestor walk and is
                        ' passed negated to CheckMinutesNeedsCalc.
                        If (coldef.AllowEntryDef And 4) <> 0 Then
                            command.CommandText = "Delete From DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx) AND ColumnID = @ColumnID"
                        Else
                            Select Case ChildMode
                                Case ChildOptions.BranchOnly
                                    command.CommandText = "Delete From DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx) AND ColumnID = @ColumnID"
                                Case ChildOptions.BranchAndSubBranches
                                    command.CommandText = "Delete From DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern AND BoQIsAMinute = 0) AND ColumnID = @ColumnID"
                                Case ChildOptions.BranchAndSubBranchesAndMinutes
                                    command.CommandText = "Delete From DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern) AND ColumnID = @ColumnID"
                            End Select
                        End If
                        numwritten = command.ExecuteNonQuery
                    Else

                        ' Writing is done in two steps: insert any missing (row, column) pairs,
                        ' then update the value on every row in scope.
                        If (coldef.AllowEntryDef And 4) <> 0 Then
                            ' The LEFT JOIN with "d.IDInBoq IS NULL" inserts only rows that have
                            ' no entry for this column yet, so running it again creates no
                            ' duplicates.
                            command.CommandText = "Insert Into DataBoQFreeCols (IdInBoQ, ColumnID) Select b.RowID, @ColumnID From BoQ b Left Join DataBoQFreeCols d ON b.RowID = d.IdInBoQ AND d.ColumnID = @ColumnID Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx AND d.IDInBoq IS NULL"
                            numwritten = command.ExecuteNonQuery
                            Select Case coldef.UseWhat
                                Case UseWhatEnum.Numeric
                                    ' The numeric value is put into the SQL text through
                                    ' FormatWithDot, and the text value has its single quotes
                                    ' doubled, because neither is bound as a parameter.
                                    command.CommandText = "Update DataBoQFreeCols Set NumericValues = " & CommonFunctions.FormatWithDot(storedValue) & " Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx) AND ColumnID = @ColumnID"
                                Case UseWhatEnum.Text
                                    command.CommandText = "Update DataBoQFreeCols Set TextValue = '" & Value.Replace("'", "''") & "' Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx) AND ColumnID = @ColumnID"
                            End Select
                            numwritten = command.ExecuteNonQuery
                        Else
                            ' This insert and its update use the prefix pattern with no
                            ' BoQIsAMinute filter, so for any ChildMode they reach minute rows in
                            ' the subtree. They also set the UseWhat column, which the single-row
                            ' branch does not.
                            command.CommandText = "Insert Into DataBoQFreeCols (IdInBoQ, ColumnID) Select b.RowID, @ColumnID From BoQ b Left Join DataBoQFreeCols d ON b.RowID = d.IdInBoQ AND d.ColumnID = @ColumnID Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern AND d.IDInBoq IS NULL"
                            numwritten = command.ExecuteNonQuery
                            Select Case coldef.UseWhat
                                Case UseWhatEnum.Numeric
                                    command.CommandText = "Update DataBoQFreeCols Set NumericValues = " & CommonFunctions.FormatWithDot(storedValue) & ", UseWhat = 0 Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern) AND ColumnID = @ColumnID"
                                Case UseWhatEnum.Text
                                    command.CommandText = "Update DataBoQFreeCols Set TextValue = '" & Value.Replace("'", "''") & "', UseWhat = 1 Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern) AND ColumnID = @ColumnID"
                            End Select
                            numwritten = command.ExecuteNonQuery
                        End If

                    End If
                End If

                'The treatment below is also performed for my private variables. As a result, the variables of my child estimates will also be deleted. This should not be the case in my opinion
                If AdaptParentTasks AndAlso (coldef.AllowEntryDef And 4) = 0 Then
                    ' IsFirstLevel becomes True once a shared row is seen on the path.
                    ' ISFirstOrSecond takes the earlier IsFirstLevel value, so it turns True when
                    ' a second shared row is found higher up.
                    Dim IsFirstLevel As Boolean = False
                    Dim ISFirstOrSecond As Boolean = False
                    ' The shared checks and owner-filtered clears run only when a user path is set
                    ' and Transparency is on.
                    If UserPath <> "" AndAlso Transparency Then
                        command.CommandText = "Select BoQIsShared From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx"
                        command.Parameters.Clear()
                        command.Parameters.AddWithValue("@StartIdx", StartingTaskIndex)
                        Dim oRet As Object = command.ExecuteScalar
                        If Not oRet Is Nothing AndAlso Not IsDBNull(oRet) AndAlso CInt(oRet) = 1 Then
                            IsFirstLevel = True
                        End If
                    End If
                    ' Ancestors are reached by dropping three characters per level and padding
                    ' back to 24 with zeros. For the significant part "001002003" the loop visits
                    ' "001002" and then "001", each padded to 24 characters, and stops when three
                    ' characters remain.
                    While ParentTaskIndex.Length >= 6
                        ParentTaskIndex = ParentTaskIndex.Substring(0, ParentTaskIndex.Length - 3)
                        Dim ancestor As String = ParentTaskIndex.PadRight(24, "0"c)
                        ' In transparency mode an ancestor owned by someone outside UserPath is
                        ' cleared first. If that clear changes any row, the method returns False
                        ' at once, without setting MustRecord or raising the event.
                        If UserPath <> "" AndAlso Transparency Then
                            command.CommandText = "Select BoQIsShared From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @Ancestor"
                            command.Parameters.Clear()
                            command.Parameters.AddWithValue("@Ancestor", ancestor)
                            Dim oRet2 As Object = command.ExecuteScalar
                            ' The order matters: the old IsFirstLevel is copied before it is set,
                            ' so a single shared row on the path never sets ISFirstOrSecond.
                            If Not oRet2 Is Nothing AndAlso Not IsDBNull(oRet2) AndAlso CInt(oRet2) = 1 Then
                                ISFirstOrSecond = IsFirstLevel
                                IsFirstLevel = True
                            End If
                            If ColumnID = "KeyInGantt" Then
                                command.Dispose()
                                ' Ancestors in Gantt mode 2 keep their key, because that key was
                                ' set on them directly and not inherited from this edit.
                                command = New SQLite.SQLiteCommand("Update BoQ Set BoQKeyInGantt = '', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @Ancestor AND BoQKeyInGantt <> '' AND BOQGanttMode <> 2 AND BoQTheTaskOwner NOT Like '" & UserPath.Replace("'", "''") & "%'", EstimateConnection)
                                command.Parameters.AddWithValue("@Ancestor", ancestor)
                                numwritten = command.ExecuteNonQuery
                            Else
                                command.Dispose()
                                command = New SQLite.SQLiteCommand("Delete from DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @Ancestor AND BoQTheTaskOwner NOT Like '" & UserPath.Replace("'", "''") & "%') AND ColumnID = @ColumnID", EstimateConnection)
                                command.Parameters.AddWithValue("@Ancestor", ancestor)
                                command.Parameters.AddWithValue("@ColumnID", ColumnID)
                                numwritten = command.ExecuteNonQuery
                            End If
                            ' Here numwritten is the count from this owner-filtered statement
                            ' only.
                            If numwritten > 0 Then
                                PerformEditFreeField = False
                                Exit Function
                            End If
                        End If
                        ' This clear runs for every ancestor whatever its owner, so an inherited
                        ' value no longer applies once a descendant has been edited.
                        If ColumnID = "KeyInGantt" Then
                            command.Dispose()
                            ' As above, rows in mode 2 and rows with an empty key are not touched,
                            ' so numwritten counts only rows that actually changed.
                            command = New SQLite.SQLiteCommand("Update BoQ Set BoQKeyInGantt = '', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @Ancestor AND BoQKeyInGantt <> '' AND BOQGanttMode <> 2", EstimateConnection)
                            command.Parameters.AddWithValue("@Ancestor", ancestor)
                            numwritten = command.ExecuteNonQuery
                        Else
                            command.Dispose()
                            command = New SQLite.SQLiteCommand("Delete from DataBoQFreeCols Where IDInBoQ IN (Select RowID From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @Ancestor) AND ColumnID = @ColumnID", EstimateConnection)
                            command.Parameters.AddWithValue("@Ancestor", ancestor)
                            command.Parameters.AddWithValue("@ColumnID", ColumnID)
                            numwritten = command.ExecuteNonQuery
                        End If
                        ' In transparency mode the walk stops once the edit has passed a second
                        ' shared level and this clear changed a row.
                        If UserPath <> "" AndAlso Transparency AndAlso numwritten > 0 Then
                            If ISFirstOrSecond Then
                                PerformEditFreeField = False
                                Exit Function
                            End If
                        End If
                        MustRecord = True
                    End While
                End If

                ' Reached on every successful path, including edits where the ancestor walk was
                ' skipped.
                MustRecord = True
                Dim ColumnList As New List(Of String)
                ColumnList.Add(ColumnID)
                ' The last argument is True only when the change could have spread to a subtree,
                ' which is when bit 4 is clear.
                CheckMinutesNeedsCalc(StartingTaskIndex, ColumnList, (coldef.AllowEntryDef And 4) = 0)
                ' A list-backed column (ListBox 2 or more) or a Gantt key change can affect
                ' overhead costs, so a reload is flagged.
                If coldef.ListBox >= 2 OrElse ColumnID = "KeyInGantt" Then MustReloadOverheadCosts = True
                If ColumnID = "KeyInGantt" Then MustReFreshGantt = True
                ' The event is raised with UndefinedData and no index, so listeners are told only
                ' that something changed.
                RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
                PerformEditFreeField = True
                Finally
                    ' This disposes the last command instance; earlier instances were disposed
                    ' before the variable was reassigned.
                    command.Dispose()
                End Try
            End If
        Else
            PerformEditFreeField = False
        End If
    End Function

    ''' <summary>
    ''' Returns nothing and raises no error when no row matches. Each update is limited to rows
    ''' whose current owner starts with UserPath, so rows owned outside that path are never
    ''' reassigned.
    ''' </summary>
    Public Sub PerformEditOwner(ByVal Owner As String, ByVal StartingTaskIndex As String, ByVal ChildMode As ChildOptions)
        Dim ParentTaskIndex As String
        ParentTaskIndex = Common.SignificantPart(StartingTaskIndex)
        Dim command As SQLite.SQLiteCommand = Nothing
        Select Case ChildMode
            Case ChildOptions.BranchOnly
                ' The new owner is trimmed and its single quotes are doubled, because it is
                ' concatenated into the SQL. UserPath is used as a LIKE prefix, so "%" or "_"
                ' inside it act as wildcards.
                command = New SQLite.SQLiteCommand("Update BOQ Set BOQTheTaskOwner = '" & Trim(Owner).Replace("'", "''") & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @StartIdx AND BOQTheTaskOwner Like '" & UserPath.Replace("'", "''") & "%'", EstimateConnection)
                command.Parameters.AddWithValue("@StartIdx", StartingTaskIndex)
            Case ChildOptions.BranchAndSubBranches
                command = New SQLite.SQLiteCommand("Update BOQ Set BOQTheTaskOwner = '" & Trim(Owner).Replace("'", "''") & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern AND BoQIsAminute = 0 AND BOQTheTaskOwner Like '" & UserPath.Replace("'", "''") & "%'", EstimateConnection)
                command.Parameters.AddWithValue("@ParentPattern", ParentTaskIndex & "%")
            Case ChildOptions.BranchAndSubBranchesAndMinutes
                command = New SQLite.SQLiteCommand("Update BOQ Set BOQTheTaskOwner = '" & Trim(Owner).Replace("'", "''") & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex Like @ParentPattern AND BOQTheTaskOwner Like '" & UserPath.Replace("'", "''") & "%'", EstimateConnection)
                command.Parameters.AddWithValue("@ParentPattern", ParentTaskIndex & "%")
        End Select
        ' If ChildMode matches none of the three cases, command is still Nothing at this point.
        command.ExecuteNonQuery()
        command.Dispose()
        MustRecord = True
        Dim ColumnList As New List(Of String)
        ColumnList.Add("WBS_Owner")
        ' This runs before the ancestor walk, so the minutes check sees only the direct owner
        ' change.
        CheckMinutesNeedsCalc(StartingTaskIndex, ColumnList, True)
        While (ParentTaskIndex.Length >= 6) 'This section is also performed for my private variables.
            ParentTaskIndex = ParentTaskIndex.Substring(0, ParentTaskIndex.Length - 3)
            Dim ancestor As String = ParentTaskIndex.PadRight(24, "0"c)
            ' Each ancestor whose owner lies under UserPath is set back to UserPath itself. For
            ' example, an ancestor owned by UserPath followed by "\Team" becomes owned by
            ' UserPath, so the owner is narrowed only on the edited branch.
            command = New SQLite.SQLiteCommand("Update BOQ Set BOQTheTaskOwner = '" & UserPath.Replace("'", "''") & "' Where ProgressStatementItBelongs = " & ProgressStatement & " AND BOQHexIndex = @Ancestor AND BOQTheTaskOwner Like '" & UserPath.Replace("'", "''") & "%'", EstimateConnection)
            command.Parameters.AddWithValue("@Ancestor", ancestor)
            command.ExecuteNonQuery()
            command.Dispose()
            MustRecord = True
        End While
        ' The event is raised after both the subtree update and the ancestor walk have finished.
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
    End Sub


#End Region


#End Region
End Class
End Namespace

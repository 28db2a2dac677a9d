' Keeps an estimate's global variables consistent across three places: the GlobalVars DataTable
' bound to an SQLite table through GlobalsDataAdapter, the cached GlobalVariables dictionary for
' the current progress statement, and the calculation workbooks held by the row-query objects.
' GlobalVarsChanged builds the adapter, command builder and VarName-keyed table.
' DeleteGlobalVariable and WriteGlobalVariable depend on these through Rows.Find and Update, so it
' has to run before them. A write pushes the change to the database, patches the cache in place,
' refreshes workbooks whose formulas mention the name, and raises recalculation and dirty-row
' flags. GetGlobalVariables can read any progress statement, but it rebuilds the cache and the
' dotted-name lookup only for the current one. WriteGlobalVariableNoTypeChange converts an
' incoming value to the stored type of an existing variable, then hands off to
' WriteGlobalVariable.
Imports System.Runtime.Serialization.Formatters.Binary
Imports ChilkatDotNet4
Imports DevExpress.XtraEditors
Imports GemBox
Imports KS.Gantt
Imports Newtonsoft.Json.Linq
Imports QDAPI.Constants
Imports LorsaTro.Common.CommonUtility
Imports LorsaTro.Common.SpreadsheetUtilities
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports Stimulsoft.Base.Json.Linq
Imports Stimulsoft.Report.Messages
Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports Dispatcher
Imports DocumentFormat.OpenXml.Office2010.PowerPoint
Imports Dw = DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Office2010.Excel

Imports QDAPI

Imports LorsaTro.Common.Utility
Imports LorsaTro.Common.Calculations
Imports LorsaTro.Common.Devis
Imports LorsaTro.Common.Printing
Imports LorsaTro.Common.MyButtons

Namespace QDAPI

    Partial Public Class Estimate
        Implements IDisposable

        ''' <summary>
        ''' The table and the cache are handled separately. A name found only in the cache is still
        ''' removed from it, and a name found only in the table still gets its row deleted.
        ''' </summary>
        Public Sub DeleteGlobalVariable(VarName As String)
            Dim FoundRow = GlobalVars.Rows.Find(VarName)
            If FoundRow IsNot Nothing Then
                FoundRow.Delete()
                ' Update sends the pending Delete to SQLite through the command builder made in
                ' GlobalVarsChanged; until then the row is only marked deleted in memory.
                GlobalsDataAdapter.Update(GlobalVars)
                ' The Boolean result is ignored. The call is made because it sets both detail-row
                ' recalculation flags when any column formula mentions the deleted name.
                CheckIfGlobalVarUsedInFormulas(VarName)
                mustrecord = True
            End If
            If GlobalVariables IsNot Nothing Then
                If GlobalVariables.ContainsKey(VarName) Then
                    GlobalVariables.Remove(VarName)

                    ' The prefix test ignores case, so "glv_.x" qualifies as well; only such names
                    ' lead to dirty-flagging of rows with quantity formulas.
                    If VarName.ToUpper.StartsWith("GLV_.") Then
                        ' Drops the four-character prefix and keeps the dot. For example,
                        ' "GLV_.Area" becomes ".Area" after padding, Substring(4) and Trim.
                        Dim NameWithoutDot = (VarName & "    ").Substring(4).Trim
                        FlagRowsHavingFormulasInQuantityAsDirty("001000000000000000000000", NameWithoutDot)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Passing -1, the default, selects the estimate's current progress statement. Any other
        ''' value reads that statement's rows straight from the database.
        ''' </summary>
        Public Function GetGlobalVariables(Optional ProgressStatement As Integer = -1) As Dictionary(Of String, GlobalVarInfo)
            If ProgressStatement = -1 Then
                ProgressStatement = Me.ProgressStatement
            End If
            ' For the current statement, a loaded cache is returned as a new dictionary, so
            ' callers can add or remove keys without altering the cache itself.
            If GlobalVariables IsNot Nothing AndAlso ProgressStatement = Me.ProgressStatement Then
                Return New Dictionary(Of String, GlobalVarInfo)(GlobalVariables)
            End If
            ' The overhead workbook of the requested statement provides the GLVOUT_ names that can
            ' make variables read-only further down.
            Dim WbOverhead = GetOverheadWorkbook(ProgressStatement)
            Dim ReturnValue As New Dictionary(Of String, GlobalVarInfo)
            Dim TableGlobalVars = New DataTable
            ' Uses its own command rather than the shared adapter, so reading another statement
            ' leaves the GlobalVars table untouched. Rows come back sorted by VarName.
            Using CommandGlobalVars As New SQLiteCommand("Select * from Globalvars Where ProgressStatementItBelongs = @ProgressStatement Order by VarName", EstimateConnection)
                CommandGlobalVars.Parameters.AddWithValue("@ProgressStatement", ProgressStatement)
                Using DataAdapterGlobalVars As New SQLiteDataAdapter(CommandGlobalVars)
                    DataAdapterGlobalVars.Fill(TableGlobalVars)
                End Using
            End Using

            For Each VarsRow As DataRow In TableGlobalVars.Rows
                Dim VarInfo As New GlobalVarInfo
                VarInfo.VarName = VarsRow("VarName")
                VarInfo.VarType = VarsRow("Type")
                ' Numeric and date values both live in DoubleValue. Dates are stored as OLE
                ' Automation numbers and come back marked as UTC; for example, 1.0 becomes 31 Dec
                ' 1899. A type outside these three cases leaves Value unset.
                Select Case VarInfo.VarType
                    Case EGlobalVarType.TypeNumeric
                        VarInfo.Value = VarsRow("DoubleValue")

                    Case EGlobalVarType.TypeString
                        VarInfo.Value = VarsRow("StringValue")

                    Case EGlobalVarType.TypeDate
                        VarInfo.Value = DateTime.SpecifyKind(DateTime.FromOADate(VarsRow("DoubleValue")), System.DateTimeKind.Utc)
                End Select
                ' For names starting with the case-sensitive prefix SYS_, access is decided here
                ' and any stored Access value is ignored. Only the two listed names are writable.
                If VarInfo.VarName.StartsWith("SYS_") Then
                    Select Case VarInfo.VarName
                        Case "SYS_Prevent_From_Merging", "SYS_Status_Bar_Custom_Label"
                            VarInfo.Access = EGlobalVarAccess.Access_ReadWrite
                        Case Else
                            VarInfo.Access = EGlobalVarAccess.Access_ReadOnly
                    End Select
                Else
                    ' When the Access column is missing or its value cannot be converted, the
                    ' exception is swallowed and the structure keeps its default access.
                    Try
                        VarInfo.Access = VarsRow.Item("Access")
                    Catch ex As Exception

                    End Try

                End If
                ReturnValue.Add(VarsRow("VarName"), VarInfo)
            Next
            Dim AllNames As IName
            ' A workbook name GLVOUT_X marks the matching variable GLV_X as read-only; for
            ' example, GLVOUT_Total affects GLV_Total. If no such variable exists, the name is
            ' skipped.
            For Each AllNames In WbOverhead.Names
                Dim NameToCheck As String = AllNames.Name
                If AllNames.Name.StartsWith("GLVOUT_") Then
                    NameToCheck = NameToCheck.Replace("GLVOUT_", "GLV_")
                    If ReturnValue.ContainsKey(NameToCheck) Then
                        ' The entry is read, changed and stored back under the same key, so the
                        ' dictionary holds the new access value.
                        Dim GlobalVar = ReturnValue(NameToCheck)
                        GlobalVar.Access = EGlobalVarAccess.Access_ReadOnly
                        ReturnValue(NameToCheck) = GlobalVar
                    End If
                End If
            Next
            ' Results for other statements are returned but never cached, so each such call
            ' queries the database again.
            If ProgressStatement = Me.ProgressStatement Then
                GlobalVariables = New Dictionary(Of String, GlobalVarInfo)(ReturnValue)
                GlobalVariablesWithDots = New Dictionary(Of String, String)
                For Each VarKey In GlobalVariables.Keys
                    If VarKey.ToUpper.StartsWith("GLV_.") Then
                        ' The key is the upper-cased name minus "GLV_" and the value is the real
                        ' name. For example, "GLV_.Area" gives key ".AREA" → "GLV_.Area". Two
                        ' names that differ only in case would give the same key, and Add would
                        ' throw.
                        GlobalVariablesWithDots.Add(VarKey.Substring(4).ToUpper, VarKey)
                    End If
                Next
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Returns the shared dictionary itself, not a copy. If it does not exist yet, it is built
        ''' by loading the current statement's variables.
        ''' </summary>
        Public Function GetGlobalVariablesWithDot() As Dictionary(Of String, String)
            If IsNothing(GlobalVariablesWithDots) Then
                GetGlobalVariables()
            End If
            Return GlobalVariablesWithDots
        End Function

        ''' <summary>
        ''' Compares each VarColsMinutes formula against the name, ignoring case, as a plain
        ''' substring. That means "GLV_A" also matches a formula that contains "GLV_AB". The first
        ''' hit sets both recalculation flags and returns True.
        ''' </summary>
        Private Function CheckIfGlobalVarUsedInFormulas(VarName As String) As Boolean
            For Each CurrentColumnDefiners In VarColsMinutes.Values
                If CurrentColumnDefiners.Formula.ToUpper.Contains(VarName.ToUpper) Then
                    Me.MustRecalcDetailRows = True
                    Me.MustRecalcDetailRowsSelling = True
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Creates or updates one variable. Returns True only when a row was added or actually
        ''' changed. An unchanged write still reaches the SYS_Lang_UI check at the end, but nothing
        ''' is persisted.
        ''' </summary>
        Public Function WriteGlobalVariable(VarName As String, Type As EGlobalVarType, Value As Object, Optional Access As EGlobalVarAccess = EGlobalVarAccess.Access_NoChange, Optional NoMessages As Boolean = False, Optional SettingOfCalculationFlags As Boolean = True, Optional ByRef ChangedAndUsedInFormula As Boolean = False, Optional ByRef InvalidName As Boolean = False) As Boolean
            ' A missing value turns into "" for text or 0 for numbers. Dates get no default, so a
            ' Nothing date is passed on to CDate below.
            If Value Is Nothing Then
                Select Case Type
                    Case EGlobalVarType.TypeString
                        Value = ""
                    Case EGlobalVarType.TypeNumeric
                        Value = 0
                End Select
            End If
            Dim FoundRow = GlobalVars.Rows.Find(VarName)
            Dim GlobalVarsChanged As Boolean = False
            Dim GlobalVarAdded As Boolean = False

            ' Declared Static, so the list lasts as long as this instance and collects, without
            ' duplicates, the names of existing variables whose rows were rewritten.
            Static Columns As New List(Of String)

            If FoundRow IsNot Nothing Then
                ' The row is rewritten only if the type differs, a requested access differs from
                ' the stored one (when the column exists), or the stored value differs for the new
                ' type. Dates are compared as OLE Automation doubles.
                If CInt(FoundRow("Type")) <> Type OrElse ((Access <> EGlobalVarAccess.Access_NoChange AndAlso GlobalVars.Columns.Contains("Access") AndAlso CInt(FoundRow("Access")) <> Access) OrElse
             ((Type = EGlobalVarType.TypeString AndAlso FoundRow("StringValue") <> Value) OrElse
              (Type = EGlobalVarType.TypeNumeric AndAlso FoundRow("DoubleValue") <> Value) OrElse
              (Type = EGlobalVarType.TypeDate AndAlso FoundRow("DoubleValue") <> CDate(Value).ToOADate))) Then
                    FoundRow("Type") = Type
                    If Access <> EGlobalVarAccess.Access_NoChange AndAlso GlobalVars.Columns.Contains("Access") Then
                        FoundRow("Access") = Access
                    End If
                    ' The column the new type does not use is reset to "" or 0. That keeps one
                    ' meaningful value column per row, which is how GetGlobalVariables reads rows
                    ' back.
                    Select Case Type
                        Case EGlobalVarType.TypeNumeric
                            FoundRow("StringValue") = ""
                            FoundRow("DoubleValue") = Value
                        Case EGlobalVarType.TypeString
                            FoundRow("StringValue") = Value
                            FoundRow("DoubleValue") = 0
                        Case EGlobalVarType.TypeDate
                            FoundRow("StringValue") = ""
                            FoundRow("DoubleValue") = CDate(Value).ToOADate
                    End Select

                    GlobalVarsChanged = True
                    If Not GlobalVarsChanged Then
                        Columns.Clear()
                    End If
                    If Not Columns.Contains(VarName) Then
                        Columns.Add(VarName)
                    End If

                End If
            Else
                ' New variables default to read-write access when the caller did not choose one.
                If Access = EGlobalVarAccess.Access_NoChange Then
                    Access = EGlobalVarAccess.Access_ReadWrite
                End If
                ' Validation messages are shown only when the caller allowed messages.
                If IsValidName(VarName, Not NoMessages) Then
                    FoundRow = _GlobalVars.NewRow
                    FoundRow("VarName") = VarName
                    ' Stamped with the current statement so that the filtered queries in
                    ' GlobalVarsChanged and GetGlobalVariables find the row again.
                    FoundRow("ProgressStatementItBelongs") = ProgressStatement
                    FoundRow("Type") = Type
                    If GlobalVars.Columns.Contains("Access") Then
                        FoundRow("Access") = Access
                    End If
                    Select Case Type
                        Case EGlobalVarType.TypeNumeric
                            FoundRow("StringValue") = ""
                            FoundRow("DoubleValue") = Value
                        Case EGlobalVarType.TypeString
                            FoundRow("StringValue") = Value
                            FoundRow("DoubleValue") = 0
                        Case EGlobalVarType.TypeDate
                            FoundRow("StringValue") = ""
                            FoundRow("DoubleValue") = CDate(Value).ToOADate
                    End Select
                    _GlobalVars.Rows.Add(FoundRow)
                    GlobalVarAdded = True
                Else
                    ' In silent mode an invalid name raises QDAPIException 30198. Otherwise the
                    ' ByRef InvalidName flag is set, nothing is written, and the result is False.
                    If NoMessages Then
                        Throw New QDAPIException(30198)
                    End If
                    InvalidName = True
                End If

            End If
            If GlobalVarsChanged Or GlobalVarAdded Then
                ' Persists the change. After an insert, the table is cleared and refilled from the
                ' database; Clear keeps the columns and the VarName primary key, so Rows.Find
                ' still works.
                GlobalsDataAdapter.Update(_GlobalVars)
                If GlobalVarAdded Then
                    _GlobalVars.Clear()
                    GlobalsDataAdapter.Fill(_GlobalVars)
                End If
                ' SYS_ variables are saved but do not set mustrecord.
                If Not VarName.StartsWith("SYS_") Then
                    mustrecord = True
                End If
                ' Workbooks are refreshed only when a column formula mentions the name. Each of
                ' the eight query sets has two workbooks, and each is refilled only if that set
                ' exists and reports IsUsingGlobalVars.
                If CheckIfGlobalVarUsedInFormulas(VarName) Then
                    ChangedAndUsedInFormula = True
                    If RowQueriesForCosts IsNot Nothing Then
                        If RowQueriesForCosts.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCosts.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForCosts IsNot Nothing Then
                        If RowQueriesForCosts.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCosts.CalculationWorkbook2)
                        End If
                    End If
                    If RowQueriesForSellingPrices IsNot Nothing Then
                        If RowQueriesForSellingPrices.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForSellingPrices.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForSellingPrices IsNot Nothing Then
                        If RowQueriesForSellingPrices.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForSellingPrices.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForReports IsNot Nothing Then
                        If RowQueriesForReports.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForReports.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForReports IsNot Nothing Then
                        If RowQueriesForReports.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForReports.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForAll IsNot Nothing Then
                        If RowQueriesForAll.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForAll.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForAll IsNot Nothing Then
                        If RowQueriesForAll.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForAll.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForAllReports IsNot Nothing Then
                        If RowQueriesForAllReports.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForAllReports.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForAllReports IsNot Nothing Then
                        If RowQueriesForAllReports.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForAllReports.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForCollapsedGroups IsNot Nothing Then
                        If RowQueriesForCollapsedGroups.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCollapsedGroups.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForCollapsedGroups IsNot Nothing Then
                        If RowQueriesForCollapsedGroups.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCollapsedGroups.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForCollapsedGroupsReport IsNot Nothing Then
                        If RowQueriesForCollapsedGroupsReport.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCollapsedGroupsReport.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForCollapsedGroupsReport IsNot Nothing Then
                        If RowQueriesForCollapsedGroupsReport.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCollapsedGroupsReport.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForCollapsedSets IsNot Nothing Then
                        If RowQueriesForCollapsedSets.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCollapsedSets.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForCollapsedSets IsNot Nothing Then
                        If RowQueriesForCollapsedSets.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForCollapsedSets.CalculationWorkbook2)
                        End If
                    End If

                    If RowQueriesForRow0 IsNot Nothing Then
                        If RowQueriesForRow0.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForRow0.CalculationWorkbook1)
                        End If
                    End If
                    If RowQueriesForRow0 IsNot Nothing Then
                        If RowQueriesForRow0.IsUsingGlobalVars Then
                            FillWorkBookWithGlobalVariables(RowQueriesForRow0.CalculationWorkbook2)
                        End If
                    End If

                End If
                ' Callers can turn off these "might need recalc" flags, and SYS_ variables never
                ' raise them.
                If SettingOfCalculationFlags Then
                    If Not VarName.StartsWith("SYS_") Then
                        MightNeedRecalcAllDetailRows = True
                        MightNeedRecalcAllDetailRowsSelling = True
                        SetMightNeedRecalcVariableInOverhead(True)
                    End If
                End If
                ' The cache is patched only if it is already loaded. If it is not, the next
                ' GetGlobalVariables call rebuilds it from the refreshed table data, so nothing is
                ' lost.
                If GlobalVariables IsNot Nothing Then
                    If GlobalVariables.ContainsKey(VarName) Then
                        Dim VarStruct As GlobalVarInfo = GlobalVariables.Item(VarName)
                        VarStruct.VarName = VarName
                        If Access <> EGlobalVarAccess.Access_NoChange Then
                            VarStruct.Access = Access
                        End If
                        VarStruct.VarType = Type
                        VarStruct.Value = Value
                        GlobalVariables.Item(VarName) = VarStruct
                    Else
                        Dim VarStruct As New GlobalVarInfo
                        ' Same default as for a new row, so the cache and the table agree on
                        ' access for a variable created by this call.
                        If Access = EGlobalVarAccess.Access_NoChange Then
                            Access = EGlobalVarAccess.Access_ReadWrite
                        End If
                        VarStruct.VarName = VarName
                        VarStruct.Access = Access
                        VarStruct.VarType = Type
                        VarStruct.Value = Value
                        GlobalVariables.Add(VarName, VarStruct)
                    End If
                End If

                ' Reads the field, which an earlier call may have set even when this call skipped
                ' setting flags.
                If MightNeedRecalcAllDetailRows Then
                    If VarName.ToUpper.StartsWith("GLV_.") Then
                        Dim NameWithoutDot = (VarName & "    ").Substring(4).Trim
                        FlagRowsHavingFormulasInQuantityAsDirty("001000000000000000000000", NameWithoutDot)
                    End If
                End If

                ' Value = 1 is compared late-bound. A value of 1 locks the linked cells in the
                ' overhead workbook; any other value unlocks them.
                If VarName = "SYS_Version_Frozen" Then
                    LockOrUnlockLinkedCellsInOverhead(Value = 1)
                End If

            End If
            ' Also runs when nothing changed. If the Description column's shown name lacks the
            ' value in braces (for example "{xx}" for value "xx"), the shown names are rebuilt for
            ' that language.
            If VarName = "SYS_Lang_UI" Then
                If GlobalVarsChanged OrElse GlobalVarAdded OrElse Not VarColsMinutes("Description").ShownFieldName.Contains("{" & Value.ToString & "}") Then
                    Dim list As New List(Of String)
                    list.Add(Value.ToString)
                    UpdateShownNames(list, False, "")
                End If
            End If

            Return GlobalVarsChanged Or GlobalVarAdded
        End Function

        ''' <summary>
        ''' Returns the cell linked to a form control, skipping group boxes and the shape named
        ''' "#InternalControl#". Any failure, or a control with no link, gives Nothing.
        ''' </summary>
        Public Function GetLinkedCell(shape As IShape) As IRange
            Try
                If shape.Type = SpreadsheetGear.Shapes.ShapeType.FormControl AndAlso shape.Name <> "#InternalControl#" AndAlso shape.FormControlType <> FormControlType.GroupBox Then
                    Dim value As String = ""
                    Try
                        value = shape.ControlFormat.LinkedCell
                    Catch ex As Exception

                    End Try
                    If value <> "" Then
                        Try
                            Dim RangeLinked As IRange = Nothing
                            ' A sheet-qualified link such as 'My Sheet'!B2 is split at "!" and the
                            ' quotes are trimmed from the sheet name. It resolves to cell B2 on
                            ' worksheet My Sheet of the same workbook.
                            If value.Contains("!") Then
                                Dim splitted = value.Split("!")
                                RangeLinked = shape.Sheet.Workbook.Worksheets(splitted(0).Trim("'")).Cells(splitted(1))
                            Else
                                ' A link without a sheet part is resolved on the control's own
                                ' sheet.
                                RangeLinked = CType(shape.Sheet, IWorksheet).Cells(value)
                            End If
                            Return RangeLinked
                        Catch ex As Exception
                            Return Nothing
                        End Try

                    End If
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' For an existing variable the stored type wins: the value is converted to it before
        ''' writing. A failed conversion shows a warning once per name (tracked in
        ''' GlobalVarsAlreadyReported) and returns False without writing. Unknown names pass through
        ''' unchanged.
        ''' </summary>
        Public Function WriteGlobalVariableNoTypeChange(VarName As String, Type As EGlobalVarType, Value As Object, Optional Access As EGlobalVarAccess = EGlobalVarAccess.Access_NoChange, Optional NoMessages As Boolean = False, Optional SettingOfCalculationFlags As Boolean = True, Optional ByRef ChangedAndUsedInFormula As Boolean = False) As Boolean
            Dim FoundRow = GlobalVars.Rows.Find(VarName)
            If FoundRow IsNot Nothing Then
                Dim OldVarType As EGlobalVarType = FoundRow("Type")
                Select Case Type
                    Case EGlobalVarType.TypeNumeric
                        ' A number written to a text variable becomes its string form. A number
                        ' written to a date variable is read as an OLE Automation date, so
                        ' out-of-range numbers are rejected.
                        If OldVarType = EGlobalVarType.TypeString Then
                            Type = OldVarType
                            Value = Value.ToString
                        ElseIf OldVarType = EGlobalVarType.TypeDate Then
                            Type = OldVarType
                            Try
                                Value = DateTime.FromOADate(Value)
                            Catch ex As Exception
                                If Not GlobalVarsAlreadyReported.Contains(VarName) Then
                                    GlobalVarsAlreadyReported.Add(VarName)
                                    MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotConvertToDate, VarName), MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX, 0)
                                End If
                                Return False
                            End Try
                        End If
                    Case EGlobalVarType.TypeString
                        Select Case OldVarType
                            Case EGlobalVarType.TypeNumeric
                                ' Empty text becomes 0. Numeric text such as "12.5" is converted
                                ' with CDbl, which follows the current culture. Any other text is
                                ' refused.
                                If Value = "" Then
                                    Type = OldVarType
                                    Value = 0
                                ElseIf IsNumeric(Value) Then
                                    Type = OldVarType
                                    Value = CDbl(Value)
                                Else
                                    If Not GlobalVarsAlreadyReported.Contains(VarName) Then
                                        GlobalVarsAlreadyReported.Add(VarName)
                                        MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotOverwriteNumericWithText, VarName), MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX, 0)
                                    End If
                                    Return False
                                End If
                            Case EGlobalVarType.TypeDate
                                ' Empty text becomes OLE Automation date 1.0 (31 Dec 1899).
                                ' Numeric text is read as an OLE Automation date, and non-numeric
                                ' or out-of-range input is refused.
                                If Value = "" Then
                                    Type = OldVarType
                                    Value = DateTime.FromOADate(1.0)
                                ElseIf IsNumeric(Value) Then
                                    Type = OldVarType
                                    Try
                                        Value = DateTime.FromOADate(Value)
                                    Catch ex As Exception
                                        If Not GlobalVarsAlreadyReported.Contains(VarName) Then
                                            GlobalVarsAlreadyReported.Add(VarName)
                                            MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotOverwriteDateWithText, VarName), MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX, 0)
                                        End If
                                        Return False
                                    End Try
                                Else
                                    If Not GlobalVarsAlreadyReported.Contains(VarName) Then
                                        GlobalVarsAlreadyReported.Add(VarName)
                                        MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotOverwriteDateWithText, VarName), MsgBoxStyle.Exclamation, My.Resources.Resources.WarningX, 0)
                                    End If
                                    Return False
                                End If
                        End Select
                    Case EGlobalVarType.TypeDate
                        ' A date written to a date variable is unchanged. Written to a numeric
                        ' variable it becomes its OLE Automation double, and written to a text
                        ' variable it becomes its culture-formatted string.
                        Select Case OldVarType
                            Case EGlobalVarType.TypeDate
                            Case EGlobalVarType.TypeNumeric
                                Type = OldVarType
                                Value = CDate(Value).ToOADate
                            Case EGlobalVarType.TypeString
                                Type = OldVarType
                                Value = Value.ToString
                        End Select
                End Select
            End If
            ' Passes on the possibly converted type and value. InvalidName is not forwarded, so an
            ' invalid new name cannot be reported back to this caller.
            Return WriteGlobalVariable(VarName, Type, Value, Access, NoMessages, SettingOfCalculationFlags, ChangedAndUsedInFormula)
        End Function

        ''' <summary>
        ''' Rebuilds the adapter and table for the current ProgressStatement only, so it needs to
        ''' run again whenever that statement changes. The command builder supplies the insert,
        ''' update and delete commands that the Update calls above depend on.
        ''' </summary>
        Public Sub GlobalVarsChanged()
            Dim OldCommandGlobals As SQLiteCommand = New SQLiteCommand("Select * from GlobalVars Where ProgressStatementItBelongs = @ProgressStatement ORDER BY VarName", EstimateConnection)
            OldCommandGlobals.Parameters.AddWithValue("@ProgressStatement", ProgressStatement)
            GlobalsDataAdapter = New SQLiteDataAdapter(OldCommandGlobals)
            GlobalsCommandbuilder = New SQLiteCommandBuilder(GlobalsDataAdapter)
            _GlobalVars = New DataTable
            GlobalsDataAdapter.Fill(_GlobalVars)

            ' Setting VarName as the primary key enables Rows.Find(VarName) and makes the table
            ' reject a second row with the same name.
            Dim GlobalKeys As DataColumn() = New DataColumn(0) {}
            GlobalKeys(0) = _GlobalVars.Columns.Item("VarName")
            _GlobalVars.PrimaryKey = GlobalKeys

        End Sub

    End Class

End Namespace

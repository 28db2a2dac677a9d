' Keeps an estimate's SQLite database, overhead workbook and planner in line with the licensed
' edition and the schema level. Stepwise upgrade helpers add tables and columns and swallow their
' errors, so each step can run again on a file that already has it. The edition routines compare
' the running licence edition with the #FileEdition# value stored in the estimate. The downgrade
' path lists the features the lower edition cannot keep, asks the user, then deletes them; the
' upgrade path mainly asks for confirmation and shows planner rows again. Both open their own
' transaction on the given connection, roll it back on cancel or error, and restamp #FileEdition#
' before committing. A separate routine brings a management tools database up to DBVersion 7, and
' a helper picks an unused file name in the cache folder.
Option Explicit On
Imports System.Data.SQLite
Imports System.Data.OleDb
Imports LorsaTro.Common
Imports System.IO
Imports System.Windows.Forms
Imports LorsaTro.Data
Imports Qdv.CommonApi

Namespace QDAPI
Partial Public Class Common

    'Task 15230 : changes in DB to standard upgrade script
    Private Shared Sub UpgradeEstimateByStepTo289_00(ByVal estimate As Estimate, ByVal cmd As SQLiteCommand)
        ' LocalVars is created whether or not an estimate object is supplied. Any failure, such as
        ' the table already existing, is swallowed so the step can be repeated.
        Try
            CreateEstimateTable("LocalVars", cmd, False)
        Catch
        End Try
        ' The WBS field tables are only created when an estimate is present. Each creation has its
        ' own Try, so one failure does not skip the other.
        If estimate Is Nothing = False Then
            Try
                CreateEstimateTable("WbsFieldsDefinition", cmd, False)
            Catch
            End Try
            Try
                CreateEstimateTable("WbsFieldsFormatting", cmd, False)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds the DataType column to WbsFieldsDefinition with default 0, so existing rows satisfy NOT
    ''' NULL. An error, for instance when the column is already there, is ignored.
    ''' </summary>
    Private Shared Sub UpgradeEstimateByStepTo289_03(ByVal estimate As Estimate, ByVal cmd As SQLiteCommand)
        If estimate Is Nothing = False Then
            cmd.CommandText = "Alter Table WbsFieldsDefinition Add Column DataType integer DEFAULT 0 NOT NULL"
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds EditAnalyticalReportsAndDataSources to UserProfileNames with default 1, so existing
    ''' profiles hold that right after the upgrade. Errors are ignored as in the other steps.
    ''' </summary>
    Private Shared Sub UpgradeEstimateByStepTo289_04(ByVal estimate As Estimate, ByVal cmd As SQLiteCommand)
        If estimate Is Nothing = False Then
            cmd.CommandText = "Alter Table UserProfileNames Add Column EditAnalyticalReportsAndDataSources integer DEFAULT 1 NOT NULL "
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try
        End If
    End Sub
    'Task 15627: Restrict description in the database to 100 characters.
    Private Shared Sub FillDescriptionField(cmd As SQLiteCommand)
        ' Rebuilds the plain BOQDescription column of every BoQ row from the description stored
        ' inside its BOQDataMemo blob. Rows whose blob is NULL are left untouched.
        cmd.CommandText = "Select RowID, BOQDataMemo, BOQDescription From BoQ"
        Dim adp As New SQLiteDataAdapter(cmd)
        Dim dt As New DataTable
        ' The whole table is loaded before any update, so the same command object can be reused
        ' for the Update statements inside the loop.
        adp.Fill(dt)
        For Each r As DataRow In dt.Rows
            If Not IsDBNull(r(1)) Then
                Dim bytes() As Byte = DirectCast(r(1), Byte())
                Dim ActivityItem As BlobManagement.BoQTaskImage = BlobManager.GetBoqTaskImage(bytes)
                ' Stays empty when the decoded blob has no task buffer or its first task has no
                ' description. Such rows end up with an empty stored description.
                Dim NewBoQDescription As String = ""
                If Not ActivityItem.BoQTaskBuffer Is Nothing AndAlso Not ActivityItem.BoQTaskBuffer(0).Description Is Nothing Then
                    ' Only the first task in the buffer supplies the text, and its multi-language
                    ' value is reduced to a single string here.
                    NewBoQDescription = LocaliseUserSettingsAPI.GetExactStringFromMultiLanguage(ActivityItem.BoQTaskBuffer(0).Description, "")
                    ' Cuts the text to at most NumberOfDatabasePaths characters. Shorter text
                    ' passes unchanged because Math.Min picks its own length: a 30-character text
                    ' under a larger limit keeps all 30.
                    NewBoQDescription = NewBoQDescription.Substring(0, Math.Min(NumberOfDatabasePaths, NewBoQDescription.Length))
                End If
                ' Writes only when the stored value differs, so rows that already match cost no
                ' update.
                If r(2).ToString <> NewBoQDescription Then
                    cmd.CommandText = "Update BoQ Set BOQDescription = " & DataUtility.SQLString(NewBoQDescription) & " Where RowID = " & r(0)
                    cmd.ExecuteNonQuery()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps an edition to the display name used in the messages below. Professional shows as Small
    ''' Business and Business as Enterprise; Personal and any other unlisted value give 'Edition
    ''' Unknown'.
    ''' </summary>
    Private Shared Function GetEditionText(ByVal Edition As LicenseVersion.QDV7Versions) As String
        Select Case Edition
            Case LicenseVersion.QDV7Versions.Free
                Return "Free Edition"
            Case LicenseVersion.QDV7Versions.Professional
                Return "Small Business Edition"
            Case LicenseVersion.QDV7Versions.Business
                Return "Enterprise Edition"
            Case LicenseVersion.QDV7Versions.Ultimate
                Return "Ultimate Edition"
            Case Else
                Return "Edition Unknown"
        End Select
    End Function
    ''' <summary>
    ''' Returns False when the running edition cannot open the file or the user cancels, and True
    ''' otherwise. It throws QDAPIException 30177 on any error after rolling back. The comparisons
    ''' rely on the edition enum being ordered from lower to higher editions.
    ''' </summary>
    Friend Shared Function DownGradeToCurrentEdition(ByVal connection As SQLiteConnection, ByVal estimate As Estimate) As Boolean
        Dim trans As SQLiteTransaction = connection.BeginTransaction
        Dim cmd As New SQLiteCommand("", connection)
        Try
            Dim CurrentQDVVersion As LicenseVersion.QDV7Versions = LicenseVersion.WhichVersion
            ' This is the edition that last saved the estimate, read from its private information
            ' variable.
            Dim EstimateVersion As LicenseVersion.QDV7Versions = CType(estimate.GetInformationValue("#FileEdition#", False), LicenseVersion.QDV7Versions)
            ' Nothing happens unless the file was saved by a higher edition than the one now
            ' running. Equal or lower editions just commit an empty transaction.
            If CurrentQDVVersion < EstimateVersion Then
                ' A Personal file skips all stripping and only gets its edition restamped at
                ' SetFileEdition.
                If EstimateVersion <> LicenseVersion.QDV7Versions.Personal Then
                    'Manage Downgrade.
                    Dim CurrentEdition As String = GetEditionText(CurrentQDVVersion)
                    Dim EstimateEdition As String = GetEditionText(EstimateVersion)
                    ' Free and Small Business cannot open a higher-edition file at all. Business
                    ' runs the downgrade below, and any other running edition jumps straight to
                    ' restamping.
                    Select Case CurrentQDVVersion
                        Case LicenseVersion.QDV7Versions.Free, LicenseVersion.QDV7Versions.Professional
                            MyMsgBoxForAPI(String.Format(My.Resources.EstimateCreatedWithHigherEdition, EstimateEdition, CurrentEdition), MsgBoxStyle.Exclamation, My.Resources.WarningX, 0)
                            trans.Rollback()
                            Return False

                        Case LicenseVersion.QDV7Versions.Business

                        Case Else
                            GoTo SetFileEdition
                    End Select
                    ' The first list collects everything that will be lost. The second holds
                    ' CASHDATA sheets, which are reported only when some other cash feature is
                    ' found.
                    Dim vPotentialDataLoss As String = ""
                    Dim vPotentialDataLoss2 As String = ""
                    'Timeframes
                    Dim MapWithSetOfFieldDefinitions As Dictionary(Of String, ColumnDefiner) = estimate.GetColumnDefinitionMap(Estimate.View.General, False, "")
                    ' Every field whose hard column is PlannerKindID is a timeframe, reported by
                    ' its set-of-fields name and number.
                    For Each ColDef As ColumnDefiner In MapWithSetOfFieldDefinitions.Values

                        If ColDef.HardColumnName = "PlannerKindID" Then
                            vPotentialDataLoss = vPotentialDataLoss & My.Resources.Timeframe & " '" & ColDef.SetOfFieldNameL("") & "' [" & ColDef.SetOfFields & "]" & vbNewLine
                        End If
                    Next

                    'Minutes
                    cmd.CommandText = "Select count(*) from Minutes Where LineNumber = 0 AND EmbeddedExcel IS NOT NULL"
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        vPotentialDataLoss = vPotentialDataLoss & My.Resources.MinutesWorkbooks & vbNewLine
                    End If

                    'Localvariables
                    cmd.CommandText = "Select count(*) from LocalVars"
                    ' LocalVars may be absent in files that never ran the 289_00 step, so a
                    ' failing count is ignored.
                    Try
                        If CInt(cmd.ExecuteScalar) > 0 Then
                            vPotentialDataLoss = vPotentialDataLoss & My.Resources.WBSVariables & vbNewLine
                        End If
                    Catch
                    End Try
                    'Formulas for Quantity
                    cmd.CommandText = "Select count(*) from MincolsDefinition Where ColumnID = 'FORMULA_FOR_QUANTITY'"
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        vPotentialDataLoss = vPotentialDataLoss & My.Resources.FormulasForQuantityColumn & vbNewLine
                    End If
                    'Variables For Sets
                    cmd.CommandText = "Select count(*) from MincolsDefinition Where ColumnID = 'VARIABLES_FOR_SETS'"
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        vPotentialDataLoss = vPotentialDataLoss & My.Resources.Field_VARIABLES_FOR_SETS & vbNewLine
                    End If
                    'Evaluated Quantity
                    cmd.CommandText = "Select count(*) from MincolsDefinition Where ColumnID = 'EVALUATED_QUANTITY'"
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        vPotentialDataLoss = vPotentialDataLoss & My.Resources.Field_EVALUATED_QUANTITY & vbNewLine
                    End If
                    '_HasWBSVariables
                    cmd.CommandText = "Select count(*) from WbsFieldsDefinition Where Mnemonic = '_HasWBSVariables'"
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        vPotentialDataLoss = vPotentialDataLoss & My.Resources.Field_HAS_LOCAL_VARIABLES & vbNewLine
                    End If
                    cmd.CommandText = "Select count(*) from WbsFieldsDefinition Where Mnemonic = '_VariablesWorkbook'"
                    If CInt(cmd.ExecuteScalar) > 0 Then
                        vPotentialDataLoss = vPotentialDataLoss & My.Resources.Field_VARIABLES_WORKBOOK & vbNewLine
                    End If
                    'Cash Curve in Overhead file.
                    Dim HasCash As Boolean = False
                    ' Each sheet of the overhead workbook is classified by the marker text in its
                    ' cell IV2.
                    Dim OvhWkb As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                    For Each sh As SpreadsheetGear.IWorksheet In OvhWkb.Worksheets
                        ' A CASHDATA sheet goes into the secondary list and skips the shape and
                        ' planner checks.
                        If sh.Cells("IV2").Text = "CASHDATA" Then
                            vPotentialDataLoss2 = vPotentialDataLoss2 & String.Format(My.Resources.OverheadSheet, sh.Name) & vbNewLine
                            Continue For
                        End If
                        For Each shpe As SpreadsheetGear.Shapes.IShape In sh.Shapes
                            If shpe.Name.StartsWith("CashCurve") Then
                                vPotentialDataLoss = vPotentialDataLoss & String.Format(My.Resources.CashCurveInOverheadSheet, sh.Name) & vbNewLine
                                HasCash = True
                            End If
                        Next
                        'With Planner, check if Repartition Keys are used
                        If sh.Cells("IV2").Text = "PLANNER" Then
                            ' In a planner sheet, a cell in row 11 reading Cash or List marks cash
                            ' use but adds no line by itself.
                            For Each rg As SpreadsheetGear.IRange In sh.UsedRange.Intersect(sh.Cells("11:11").EntireRow)
                                If rg.Text = "Cash" OrElse rg.Text = "List" Then
                                    HasCash = True
                                End If
                            Next
                            ' Check if some repartition curves are used
                            For Each rg As SpreadsheetGear.IRange In sh.UsedRange.Cells
                                ' Any cell comment in a planner sheet counts as a repartition
                                ' curve. One line per sheet is enough, hence Exit For.
                                If rg.Comment IsNot Nothing Then
                                    vPotentialDataLoss = vPotentialDataLoss & String.Format(My.Resources.RepartitionCurvesInOverheadSheet, sh.Name) & vbNewLine
                                    HasCash = True
                                    Exit For
                                End If
                            Next
                        End If

                    Next
                    ' For example, a workbook with a CASHDATA sheet but no cash curve, no Cash or
                    ' List key and no comments reports nothing about that sheet.
                    If HasCash Then
                        vPotentialDataLoss = vPotentialDataLoss & vPotentialDataLoss2
                    End If
                    'Resources in Gantt and Calendars
                    If estimate.Gantt1 IsNot Nothing Then
                        If estimate.Gantt1.Resources.Count > 0 OrElse estimate.Gantt1.Skills.Count > 0 Then
                            vPotentialDataLoss = vPotentialDataLoss & "Resources and Skills in the planner" & vbNewLine
                        End If
                    End If
                    'Gantt's tasktypes
                    If estimate.Gantt1 IsNot Nothing Then
                        ' One matching task is enough to add the warning once.
                        For Each ts In estimate.Gantt1.Tasks
                            If ts.TaskType = KS.Gantt.TaskItem.TaskTypes.FixedUnits OrElse _
                                ts.TaskType = KS.Gantt.TaskItem.TaskTypes.FixedWork Then
                                vPotentialDataLoss = vPotentialDataLoss & "Gantt tasks of type 'Fixed work' or 'Fixed units' are changed to 'Fixed Duration'" & vbNewLine
                                Exit For
                            End If
                        Next
                    End If

                    ' When nothing would be lost, the downgrade proceeds without asking.
                    If vPotentialDataLoss <> "" Then
                        Dim answer As MsgBoxResult = MyMsgBoxForAPI(String.Format(My.Resources.EstimateCreatedWithHigherEditionNeedsDowngrade, EstimateEdition, CurrentEdition, vbNewLine, vPotentialDataLoss), MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, My.Resources.Question, MsgBoxResult.Ok)
                        If answer = MsgBoxResult.Cancel Then
                            trans.Rollback()
                            Return False
                        End If
                    End If

                    'MincolsFormatting, MincoldDefinition and SofInfo
                    'Timeframes
                    cmd.CommandText = "Delete from MincolsFormatting Where ColumnID IN (Select ColumnID From MincolsDefinition Where FromWhichTable IN (" & CInt(SetOfFieldTable.TimeFramesDetailTable) & "," & CInt(SetOfFieldTable.TimeFrameTable) & "," & CInt(SetOfFieldTable.TimeFrameTableWithRates) & "))"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from SetOfFieldInfo Where SetOfFields IN (Select SetOfFields From MincolsDefinition Where FromWhichTable IN (" & CInt(SetOfFieldTable.TimeFramesDetailTable) & "," & CInt(SetOfFieldTable.TimeFrameTable) & "," & CInt(SetOfFieldTable.TimeFrameTableWithRates) & "))"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from MincolsDefinition Where FromWhichTable IN (" & CInt(SetOfFieldTable.TimeFramesDetailTable) & "," & CInt(SetOfFieldTable.TimeFrameTable) & "," & CInt(SetOfFieldTable.TimeFrameTableWithRates) & ")"
                    cmd.ExecuteNonQuery()

                    'DataMinutesPL and DataMinutesPLDetail
                    cmd.CommandText = "Delete from DataMinutesPL"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from DataMinutesPLDetail"
                    cmd.ExecuteNonQuery()

                    'Minutes
                    cmd.CommandText = "Update Minutes Set EmbeddedExcel = NULL Where LineNumber = 0"
                    ' Only the line-0 workbook of the minutes is dropped, matching the count used
                    ' for the warning.
                    cmd.ExecuteNonQuery()

                    'LocalVariables.
                    cmd.CommandText = "Delete from LocalVars"
                    ' Tolerates a missing LocalVars table, as the earlier count did.
                    Try
                        cmd.ExecuteNonQuery()
                    Catch

                    End Try
                    'Formula for Quantity
                    cmd.CommandText = "Delete from MincolsFormatting Where ColumnID = 'FORMULA_FOR_QUANTITY'"
                    ' For each removed column, the formatting goes first, then the definition.
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from MincolsDefinition Where ColumnID = 'FORMULA_FOR_QUANTITY'"
                    cmd.ExecuteNonQuery()
                    'Variables For Sets
                    cmd.CommandText = "Delete from MincolsFormatting Where ColumnID = 'VARIABLES_FOR_SETS'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from MincolsDefinition Where ColumnID = 'VARIABLES_FOR_SETS'"
                    cmd.ExecuteNonQuery()
                    'Evaluated Quantity
                    cmd.CommandText = "Delete from MincolsFormatting Where ColumnID = 'EVALUATED_QUANTITY'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "Delete from MincolsDefinition Where ColumnID = 'EVALUATED_QUANTITY'"
                    cmd.ExecuteNonQuery()
                    '_HasWBSVariables
                    cmd.CommandText = "Delete from WbsFieldsDefinition Where Mnemonic = '_HasWBSVariables'"
                    cmd.ExecuteNonQuery()

                    '_VariablesWorkbook
                    cmd.CommandText = "Delete from WbsFieldsDefinition Where Mnemonic = '_VariablesWorkbook'"
                    cmd.ExecuteNonQuery()
                    ' Mirrors the scan above, now removing CASHDATA sheets, CashCurve shapes and
                    ' planner comments.
                    For Each sh As SpreadsheetGear.IWorksheet In OvhWkb.Worksheets
                        If sh.Cells("IV2").Text = "CASHDATA" Then
                            sh.Delete()
                            Continue For
                        End If
                        For Each shpe As SpreadsheetGear.Shapes.IShape In sh.Shapes
                            If shpe.Name.StartsWith("CashCurve") Then
                                shpe.Delete()
                            End If
                        Next
                        'Unprotect and hide the rows 11 and 12 in the planner section.
                        If sh.Cells("IV2").Text = "PLANNER" Then
                            ' The planner sheet is unprotected for the edits and protected again
                            ' afterwards with the same empty password.
                            sh.Unprotect("")
                            ' Rows 11 and 12 are hidden, not deleted, and the upgrade path shows
                            ' them again for Ultimate.
                            sh.Cells("11:12").EntireRow.Hidden = True
                            'No need to delete the repcurve formula. It is not saved in DB anyway.
                            'Actually, there is a big problem to delete the RepCurve formula as there is absolutely no way to know if
                            'Cash has been mapped in the project to an extended tablecolumn.
                            For Each rg As SpreadsheetGear.IRange In sh.UsedRange.Cells
                                If rg.Comment IsNot Nothing Then
                                    rg.ClearComments()
                                End If
                            Next
                            sh.Protect("")
                        End If
                    Next
                    'Resources and skills in the gantt.
                    If estimate.Gantt1 IsNot Nothing Then
                        ' Resources and skills are cleared. Fixed-work and fixed-units tasks, and
                        ' the default type, become fixed duration before the planner is saved.
                        estimate.Gantt1.Resources.Clear()
                        estimate.Gantt1.Skills.Clear()
                        For Each ts In estimate.Gantt1.Tasks
                            Select Case ts.TaskType
                                Case KS.Gantt.TaskItem.TaskTypes.FixedUnits, KS.Gantt.TaskItem.TaskTypes.FixedWork
                                    ts.TaskType = KS.Gantt.TaskItem.TaskTypes.FixedDuration
                            End Select
                        Next
                        Select Case estimate.Gantt1.DefaultTaskType
                            Case KS.Gantt.TaskItem.TaskTypes.FixedUnits, KS.Gantt.TaskItem.TaskTypes.FixedWork
                                estimate.Gantt1.DefaultTaskType = KS.Gantt.TaskItem.TaskTypes.FixedDuration
                        End Select
                        estimate.SaveGantt(True)
                    End If
                    ' After the deletions, the estimate refreshes its field positions, column
                    ' definitions and overhead sheets, and its calculation is flagged as not
                    ' initialized.
                    estimate.AdaptPositionOfFields()
                    estimate.ColumnDefinitionAdapted()
                    estimate.ConformOverheadSheetsToEstimate()
                    estimate.IsInitializedCalc = False
                End If
SetFileEdition:
                ' #FileEdition# is a private variable, so writing is enabled only around this one
                ' SetInformation call.
                estimate.AllowWritingPrivateVariables = True
                estimate.SetInformation("#FileEdition#", CInt(CurrentQDVVersion), "", False, True)
                estimate.AllowWritingPrivateVariables = False
            End If
        Catch ex As Exception
            ' Any failure rolls back the database work and is wrapped with code 30177. The early
            ' Return False paths have already rolled back, and Finally disposes the command on
            ' every path.
            trans.Rollback()
            Throw New QDAPIException(30177, ex)
        Finally
            cmd.Dispose()
        End Try
        ' Reached only when no return or exception occurred, so the commit never follows a
        ' rollback.
        trans.Commit()
        Return True
    End Function
    ''' <summary>
    ''' Mirrors the downgrade for a file saved by a lower edition. It returns False only when the
    ''' user cancels and throws QDAPIException 30177 on error.
    ''' </summary>
    Friend Shared Function UpGradeToCurrentEdition(ByVal connection As SQLiteConnection, ByVal estimate As Estimate) As Boolean
        Dim trans As SQLiteTransaction = connection.BeginTransaction
        Dim cmd As New SQLiteCommand("", connection)
        Try
            Dim CurrentQDVVersion As LicenseVersion.QDV7Versions = LicenseVersion.WhichVersion
            Dim EstimateVersion As LicenseVersion.QDV7Versions = CType(estimate.GetInformationValue("#FileEdition#", False), LicenseVersion.QDV7Versions)
            If CurrentQDVVersion > EstimateVersion Then
                If EstimateVersion <> LicenseVersion.QDV7Versions.Personal Then
                    Dim CurrentEdition As String = GetEditionText(CurrentQDVVersion)
                    Dim EstimateEdition As String = GetEditionText(EstimateVersion)
                    ' Files from editions below Business need confirmation; Business files upgrade
                    ' without asking.
                    If EstimateVersion < LicenseVersion.QDV7Versions.Business Then
                        If MyMsgBoxForAPI(String.Format(My.Resources.NotRightEdition, EstimateEdition, CurrentEdition), MsgBoxStyle.Question Or MsgBoxStyle.OkCancel, My.Resources.Question, MsgBoxResult.Ok) = MsgBoxResult.Cancel Then
                            trans.Rollback()
                            Return False
                        End If
                    End If
                    ' Only Ultimate needs work here: the planner rows hidden by a downgrade are
                    ' shown again and the overhead is flagged for saving. Professional and
                    ' Business just restamp the edition.
                    Select Case CurrentQDVVersion
                        Case LicenseVersion.QDV7Versions.Professional

                        Case LicenseVersion.QDV7Versions.Business

                        Case LicenseVersion.QDV7Versions.Ultimate
                            Dim ovhWbk As SpreadsheetGear.IWorkbook = estimate.GetOverheadWorkbook
                            For Each ovhSht As SpreadsheetGear.IWorksheet In ovhWbk.Worksheets
                                'With Planner, Unprotecthe sheet, Show the rowws 11:12
                                If ovhSht.Cells("IV2").Text = "PLANNER" Then
                                    ovhSht.Unprotect("")
                                    ovhSht.Cells("11:12").EntireRow.Hidden = False
                                    ovhSht.Protect("")
                                End If
                            Next
                            estimate.OverheadMustBeSaved = True
                            Exit Select
                        Case Else
                            Exit Select
                    End Select
                End If
                ' The new edition is stamped even for a Personal file, where the edition-specific
                ' handling above is skipped.
                estimate.AllowWritingPrivateVariables = True
                estimate.SetInformation("#FileEdition#", CInt(CurrentQDVVersion), "", False, True)
                estimate.AllowWritingPrivateVariables = False
            End If
        Catch ex As Exception
            trans.Rollback()
            Throw New QDAPIException(30177, ex)
        Finally
            cmd.Dispose()
        End Try
        trans.Commit()
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the database is already at version 7 or after a successful upgrade, and
    ''' False if the user declines. Errors reach the caller after rollback.
    ''' </summary>
    Public Shared Function UpgradeManagementToolsToLatestVersion(ByVal con As SQLiteConnection, ByVal CurrentVersion As Integer, ByVal notifyProgress As INotifyProgress) As Boolean
        Try
            ' Version 7 is the latest level handled here, so such databases are not prompted.
            If CurrentVersion >= 7 Then
                Return True
            End If
            If MessageBox.Show("This database will be upgraded. Do you want to continue?", "Upgrade", MessageBoxButtons.YesNo) <> DialogResult.Yes Then
                Return False
            End If
            ' The connection is opened only if it is closed, and it is left open afterwards.
            If con.State = ConnectionState.Closed Then
                con.Open()
            End If
            Using trans As SQLiteTransaction = con.BeginTransaction
                Using com As New SQLiteCommand(con)
                    Try
                        ' A five-minute timeout leaves time to alter large tables.
                        com.CommandTimeout = 300

                        Dim I As Integer
                        ' Runs each missing step in order; starting from version 4, steps 5, 6 and
                        ' 7 run. Values of 1 or below reach Case Else and do nothing.
                        For I = CurrentVersion + 1 To 7

                            Select Case I
                                Case 2
                                    ' Step 2 creates the DBVersion row that the final UPDATE
                                    ' relies on. Databases already past version 1 are expected to
                                    ' have it.
                                    com.CommandText = "INSERT into Settings(Title, Value) VALUES('DBVersion', '" & CStr(I) & "')"
                                    com.ExecuteNonQuery()
                                    ' Fields with BelongsToID '0' move one position further in
                                    ' order.
                                    com.CommandText = "UPDATE XTendedFieldNames SET PositionOfField = PositionOfField + 1 WHERE BelongsToID = '0'"
                                    com.ExecuteNonQuery()
                                Case 3
                                    com.CommandText = "ALTER TABLE XtendedTableValues ADD FreezeColumn integer NOT NULL DEFAULT 0"
                                    com.ExecuteNonQuery()
                                    com.CommandText = "ALTER TABLE XtendedTableValues ADD FreezeRow integer NOT NULL DEFAULT 0"
                                    com.ExecuteNonQuery()
                                Case 4
                                    com.CommandText = "ALTER TABLE XtendedTableValues ADD SortColumn integer NOT NULL DEFAULT 0"
                                    com.ExecuteNonQuery()
                                    com.CommandText = "ALTER TABLE XtendedTableValues ADD SortOrder integer NOT NULL DEFAULT 0"
                                    com.ExecuteNonQuery()
                                Case 5
                                    com.CommandText = "ALTER TABLE XTendedFieldNames ADD ParentColumn  text NOT NULL DEFAULT ''"
                                    com.ExecuteNonQuery()
                                Case 6
                                    com.CommandText = "ALTER TABLE Numbering ADD Seperator  text NOT NULL DEFAULT '-'"
                                    com.ExecuteNonQuery()
                                Case 7
                                    com.CommandText = "ALTER TABLE Numbering ADD NumberPosition integer NOT NULL DEFAULT '4'"
                                    com.ExecuteNonQuery()
                                Case Else

                            End Select
                        Next
                        ' Sets the version straight to 7 once every step has run. It is inside the
                        ' same transaction, so a failed step leaves the old version.
                        com.CommandText = "UPDATE Settings SET Value = '" & 7 & "' WHERE Title = 'DBVersion' "
                        com.ExecuteNonQuery()
                        trans.Commit()
                    Catch ex As Exception
                        ' The error is rethrown after rollback and passed on to the caller.
                        DataUtility.SafeTranRollback(trans)
                        Throw ex
                    End Try
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a cache path from the file name plus a numeric suffix based on the seconds since
    ''' midnight, moving to the next number until the name is unused.
    ''' </summary>
    Friend Function GetNewNameForCache(FullFileName As String) As String
        'Create a new name in the cache folder.
        FullFileName = Trim(FullFileName)
        Dim BaseName As String = CommonFunctions.GetFile(FullFileName)
        ' TheCacheDiskDir is prepended as is, so it must already end with a path separator.
        BaseName = TheCacheDiskDir & BaseName
        Dim CacheFileName As String = ""
        ' Timer is seconds since midnight, rounded by CInt: 3725.6 gives 3726 and the suffix
        ' ~03726. Its maximum, 86400, still fits in five digits.
        Dim ItemIndex As Integer = CInt(DateAndTime.Timer)
        ' The name drops the last four characters of the base name, expecting a dot plus a
        ' three-character extension, and adds the suffix and the lower-cased expanded extension.
        Dim CurrentSuffix As String = "~" & Format(ItemIndex, "00000")
        'Continue to increase itemIndex until there is a free place in the cache
        CacheFileName = Left(BaseName, Len(BaseName) - 4) & CurrentSuffix & "." & LCase(CommonFunctions.ExpandedExtension)
        Dim Found As Boolean = File.Exists(CacheFileName)
        ' Counts upward until no file with that name exists. The name is only checked, not
        ' reserved.
        Do While Found
            ItemIndex = ItemIndex + 1
            CurrentSuffix = "~" & Format(ItemIndex, "00000")
            CacheFileName = Left(BaseName, Len(BaseName) - 4) & CurrentSuffix & "." & LCase(CommonFunctions.ExpandedExtension)
            Found = File.Exists(CacheFileName)
        Loop
        Return CacheFileName
    End Function

End Class
End Namespace

Imports SpreadsheetGear
Imports SpreadsheetGear.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SQLite
Imports System.Transactions
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports Stimulsoft.Report
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports DevExpress.Utils.Menu
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports DocumentFormat.OpenXml

Namespace QDAPI

    Partial Public Class Estimate : Implements IDisposable


#Region "Gantt routines"

        Public Sub AdaptGanttConsistencyWithDelete(UpdateIdsFromText As Boolean, Optional SignificantPartTaskIndex As String = "", Optional FirstLineNr As Integer = 0, Optional LastLineNr As Integer = 0)
            Dim ToExecuteDBCommand As New SQLiteCommand("", EstimateConnection)
            Dim SqlStripper As String = ""
            Dim SqlStripper2 As String = ""

            ' A 24-character index is matched exactly. Anything shorter is a prefix matched with
            ' LIKE, so it also covers every index that starts with it. Single quotes are doubled
            ' to keep the SQL literal intact.
            If SignificantPartTaskIndex <> "" Then
                If SignificantPartTaskIndex.Length = 24 Then
                    SqlStripper = " AND TaskIndex = '" & SignificantPartTaskIndex.Replace("'", "''") & "'"
                    SqlStripper2 = " AND BoQHexIndex = '" & SignificantPartTaskIndex.Replace("'", "''") & "'"
                Else
                    SqlStripper = " AND TaskIndex Like '" & SignificantPartTaskIndex.Replace("'", "''") & "%'"
                    SqlStripper2 = " AND BoQHexIndex Like '" & SignificantPartTaskIndex.Replace("'", "''") & "%'"
                End If
                ' The line range narrows only the Minutes filter. BoQ lines are filtered by index
                ' alone, which is why the BoQ cleanup at the end is skipped for pastes.
                If FirstLineNr > 0 Then ' specific case of paste
                    SqlStripper &= " AND LineNumber >= " & FirstLineNr & " AND LineNumber <= " & LastLineNr
                End If
            End If


            Select Case GanttFeature1
                Case Estimate.EGantt.WBS, Estimate.EGantt.NoGantt
                    'all scheduled tasks must be cancelled
                    ToExecuteDBCommand.CommandText = "Delete from DataMinutesGantt"
                    ToExecuteDBCommand.ExecuteNonQuery()
                    ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '' Where ProgressStatementItBelongs = " & ProgressStatement & SqlStripper
                    ToExecuteDBCommand.ExecuteNonQuery()

                Case Estimate.EGantt.Minutes, Estimate.EGantt.MinutesNoHost, Estimate.EGantt.WBSAndMinutes

                    Dim FillDataAdapterSelect As New SQLiteDataAdapter(ToExecuteDBCommand)
                    Dim TmpMinTable As DataTable

                    If UpdateIdsFromText Then ' true only when paste, otherwise false, for cut text elements from gantt are NOT transfered to the internal pointers to datagrid minutes 
                        ' Runs before the orphan delete below. Pasted link rows carry a task text
                        ' but a key from another schedule, and here they get the local key for
                        ' that text. Otherwise they would be deleted as orphans before they could
                        ' be re-keyed. Rows whose text has no known key stay orphans and are
                        ' removed next.
                        ToExecuteDBCommand.CommandText = "Select RowID, TextInGantt from DataMinutesGantt Where KeyInGantt NOT IN (Select KeyInGantt From Gantt Where ProgressStatementItBelongs = " & ProgressStatement & ") AND IDInMinutes IN (SELECT RowID from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & SqlStripper & ")" ' we must inherit the info set in Gantt form by cut/paste function
                        TmpMinTable = New DataTable
                        FillDataAdapterSelect.Fill(TmpMinTable)
                        For Each row As DataRow In TmpMinTable.Rows 'update the pointer line Nr. Note that many lines can have the same BoQLineNr
                            ' Loaded lazily on the first row that needs it and kept in the field
                            ' for later calls.
                            If GanttTaskIds Is Nothing Then GanttTaskIds = GetAllGanttTaskIDs(True)
                            'convert task name to key in gantt
                            If GanttTaskIds IsNot Nothing AndAlso GanttTaskIds.ContainsKey(row(1)) AndAlso GanttTaskIds(row(1)) <> "" Then
                                Dim KeyTransf As String = GanttTaskIds(row(1))
                                ToExecuteDBCommand.CommandText = "Update DataMinutesGantt Set KeyInGantt = '" & KeyTransf.Replace("'", "''") & "' Where RowID = " & row(0)
                                ToExecuteDBCommand.ExecuteNonQuery()
                                MustReFreshPlannerSheet = True
                            End If
                        Next
                    End If

                    ' Drops links whose Gantt key no longer exists for this progress statement,
                    ' limited to the Minutes rows selected by the filter.
                    ToExecuteDBCommand.CommandText = "Delete from DataMinutesGantt Where KeyInGantt NOT IN (Select KeyInGantt From Gantt Where ProgressStatementItBelongs = " & ProgressStatement & ") AND IDInMinutes IN (SELECT RowID from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & SqlStripper & ")"
                    ToExecuteDBCommand.ExecuteNonQuery()

                    ToExecuteDBCommand.CommandText = "Select d.RowID, d.IDInMinutes, d.KeyInGantt From DataMinutesGantt d Inner Join Minutes m ON d.IDInMinutes = m.RowID Inner Join Gantt g ON g.KeyInGantt = d.KeyInGantt Where m.ProgressStatementItBelongs = " & ProgressStatement & " AND g.ProgressStatementItBelongs = " & ProgressStatement & " AND g.TextInGantt <> d.TextInGantt" & SqlStripper ' we must inherit the info set in Gantt form by cut/paste function
                    TmpMinTable = New DataTable
                    FillDataAdapterSelect.Fill(TmpMinTable)
                    For Each row As DataRow In TmpMinTable.Rows 'update the pointer line Nr. Note that many lines can have the same BoQLineNr
                        Dim GanttRowToUpdate = CLng(row(0))
                        Dim MinutesRowToUpdate = CLng(row(1))
                        Dim GanttKeyTransf As String = row(2).ToString
                        ' we can even fix the inconsistency that the CashDataId becomes wrong by cut/paste in BoQ quantity but we choose not as it is not consistent from the BoQ point of view
                        ToExecuteDBCommand.CommandText = "Update DataMinutesGantt Set TextInGantt = (Select TextInGantt From Gantt Where KeyInGantt = '" & GanttKeyTransf.Replace("'", "''") & "' AND ProgressStatementItBelongs = " & ProgressStatement & ") Where RowID = " & GanttRowToUpdate
                        ToExecuteDBCommand.ExecuteNonQuery()
                        ' Rows showing '<Multi>' keep that marker. Only single task rows take the
                        ' new text.
                        ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = (Select TextInGantt From Gantt Where KeyInGantt = '" & GanttKeyTransf.Replace("'", "''") & "' AND ProgressStatementItBelongs = " & ProgressStatement & ") Where RowID = " & MinutesRowToUpdate & " AND TaskInGantt <> '<Multi>'"
                        ToExecuteDBCommand.ExecuteNonQuery()
                    Next

                    'remove pointer that have no more Gantt task
                    ToExecuteDBCommand.CommandText = "Select m.RowID From Minutes m Left Join DataMinutesGantt d ON d.IDInMinutes = m.RowID Where d.TextInGantt IS NULL AND m.TaskInGantt <> ''" & SqlStripper ' someone deleted a Gantt task in WBS
                    TmpMinTable = New DataTable
                    FillDataAdapterSelect.Fill(TmpMinTable)
                    For Each row As DataRow In TmpMinTable.Rows 'update the pointer line Nr. Note that many lines can have the same BoQLineNr
                        Dim MinutesRowToUpdate = CLng(row(0))
                        ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '' Where RowID = " & MinutesRowToUpdate
                        ToExecuteDBCommand.ExecuteNonQuery()
                    Next

                    'convert pointer from to multi pointing to a single pointing and backwards
                    ToExecuteDBCommand.CommandText = "Select d.IdInMinutes, Min(d.TextInGantt), Count(*) as cnt, Sum(Percent) as Pct From Minutes m Inner Join DataMinutesGantt d ON d.IDInMinutes = m.RowID Where TaskInGantt = '<Multi>' AND ProgressStatementItBelongs = " & ProgressStatement & SqlStripper & " Group By d.IDInMinutes Having cnt=1 AND Pct=100" 'only one pointer to a particular Gantt task to be considered finished.
                    TmpMinTable = New DataTable
                    FillDataAdapterSelect.Fill(TmpMinTable)
                    For Each row As DataRow In TmpMinTable.Rows 'update the pointer line Nr. Note that many lines can have the same BoQLineNr
                        Dim MinutesRowToUpdate = CLng(row(0))
                        Dim MinutesTask As String = row(1).ToString
                        ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '" & MinutesTask.Replace("'", "''") & "' Where RowID = " & MinutesRowToUpdate
                        ToExecuteDBCommand.ExecuteNonQuery()
                    Next

                    'convert pointer from to a single pointer from a given Minutes record to multiple pointing from same Minut in Gantt
                    ToExecuteDBCommand.CommandText = "Select d.IdInMinutes, Count(*) as cnt, Sum(Percent) as Pct From Minutes m Inner Join DataMinutesGantt d ON d.IDInMinutes = m.RowID Where TaskInGantt <> '<Multi>' AND ProgressStatementItBelongs = " & ProgressStatement & SqlStripper & " Group By d.IDInMinutes Having cnt > 1 OR (Cnt = 1 And Pct <> 100)"
                    TmpMinTable = New DataTable
                    FillDataAdapterSelect.Fill(TmpMinTable)
                    For Each row As DataRow In TmpMinTable.Rows 'update the pointer line Nr. Note that many lines can have the same BoQLineNr
                        Dim MinutesRowToUpdate = CLng(row(0))
                        ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '<Multi>' Where RowID = " & MinutesRowToUpdate
                        ToExecuteDBCommand.ExecuteNonQuery()
                    Next

            End Select

            ' Runs only outside pastes (FirstLineNr = 0).
            If FirstLineNr = 0 Then
                Select Case GanttFeature
                    Case Estimate.EGantt.Minutes, Estimate.EGantt.NoGantt, Estimate.EGantt.MinutesNoHost
                        ' In these modes BoQ lines keep no Gantt keys, so every matching key is
                        ' cleared without checking the Gantt table.
                        ToExecuteDBCommand.CommandText = "Update BoQ Set BoQKeyInGantt = '', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & SqlStripper2 & " AND BoQKeyInGantt <> '' " ' BoQ GanttKeyId rows in this situation are too may and it is not worth to manage removal
                        ToExecuteDBCommand.ExecuteNonQuery()
                    Case Estimate.EGantt.WBS, Estimate.EGantt.WBSAndMinutes
                        ' In WBS modes BoQ keys are valid Gantt tasks. Only keys no longer present
                        ' in Gantt are cleared.
                        ToExecuteDBCommand.CommandText = "Update BoQ Set BoQKeyInGantt = '', BoQGanttMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement & SqlStripper2 & " AND BoQKeyInGantt <> '' AND BoQKeyInGantt NOT IN (Select KeyInGantt From Gantt Where ProgressStatementItBelongs = " & ProgressStatement & ")" 'has no sense STRIP ON FIRST LINE OF BoQ
                        ToExecuteDBCommand.ExecuteNonQuery()
                End Select
            End If


        End Sub

        Public Sub CreateGanttFeature(TypeOfGantt As Estimate.EGantt)
            Dim OldFeature = GanttFeature

            GanttFeature1 = TypeOfGantt
            ' The flag is raised only around this single call.
            AllowWritingPrivateVariables = True
            SetInformation("#GanttFeature#", GanttFeature1, "", False, True)
            AllowWritingPrivateVariables = False

            Dim ToExecuteDBCommand As New SQLiteCommand("", EstimateConnection)

            'remove any scheduling assigned to Minute lines assigned to Notes to the Estimate or TECHNOSPACE
            If TypeOfGantt = Estimate.EGantt.MinutesNoHost Then
                ToExecuteDBCommand.CommandText = "Delete From DataMinutesGantt Where IdInMinutes IN (Select RowID From Minutes Where ReferenceToInternalArticle <> '')"
                ToExecuteDBCommand.ExecuteNonQuery()
                ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '' Where ReferenceToInternalArticle <> ''"
                ToExecuteDBCommand.ExecuteNonQuery()
            Else
                ToExecuteDBCommand.CommandText = "Delete From DataMinutesGantt Where IdInMinutes IN (Select RowID From Minutes Where TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY')"
                ToExecuteDBCommand.ExecuteNonQuery()
                ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '' Where TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
                ToExecuteDBCommand.ExecuteNonQuery()

                ' The TaskInGantt column formula is cleared so the column holds plain task text
                ' written by the scheduling code.
                Dim MinutesOrGanttColDefvar = VarColsMinutes("TaskInGantt")
                If MinutesOrGanttColDefvar.Formula <> "" Then
                    MinutesOrGanttColDefvar.Formula = ""
                    SetColumnDefinition(Estimate.View.General, MinutesOrGanttColDefvar, False, True, "", True)
                End If
            End If

            Select Case TypeOfGantt
                Case Estimate.EGantt.MinutesNoHost, Estimate.EGantt.Minutes
                    ToExecuteDBCommand.CommandText = "Update BoQ Set BoQKeyInGantt = '', BoQGanttMode = 0"
                    ToExecuteDBCommand.ExecuteNonQuery()
                    ' Leaving a WBS mode drops every BoQ Gantt key, so a reindex is requested.
                    If OldFeature = Estimate.EGantt.WBS OrElse OldFeature = Estimate.EGantt.WBSAndMinutes Then MustReindex = True
                Case Estimate.EGantt.WBS
                    'switching from Minutes Feature' to WBS has sense also only to remove Pointers to Gantt BUT CONSERVE the Gantt text so we do not delete it from Gantt 
                    ToExecuteDBCommand.CommandText = "Delete from DataMinutesGantt" ' Note: for WBS Minutes can get one great task assigned only at a time - MULTI is not admitted
                    ToExecuteDBCommand.ExecuteNonQuery()
                    ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '' Where TaskInGantt <> ''"
                    ToExecuteDBCommand.ExecuteNonQuery()
            End Select

            ' TaskInGantt gets a different entry setting in WBS mode than in the Minutes modes.
            If TypeOfGantt = Estimate.EGantt.WBS Then
                SQLiteExecNonQuery("Update MinColsDefinition Set Allowentry = 0 Where ColumnId = 'TaskInGantt'", ToExecuteDBCommand)
            Else
                SQLiteExecNonQuery("Update MinColsDefinition Set Allowentry = 3 Where ColumnId = 'TaskInGantt'", ToExecuteDBCommand)
            End If

            ' Runs only when scheduling is turned on from NoGantt. It seeds the comparative view
            ' formatting and creates the Gantt table and planner sheets.
            If OldFeature = EGantt.NoGantt Then
                'update formating table to consider new FLDCOMMENTS - groupment of cols from some users may be differently formatted
                Dim AllCols As String = GetAllColumnsFromTable("MinColsFormatting", True)
                SQLiteExecNonQuery("Drop Table if exists Formatting", ToExecuteDBCommand)
                ' The shared rows (User = '') of the general view are copied to a temp table
                ' first. That way the comparative rows can be deleted and re-inserted without
                ' reading and writing MinColsFormatting in one statement.
                SQLiteExecNonQuery("Create Temp Table Formatting as Select * from MinColsFormatting Where User = '' AND ViewedWhere = " & View.General, ToExecuteDBCommand)
                SQLiteExecNonQuery("Update Formatting Set ViewedWhere = " & View.Comparative, ToExecuteDBCommand)
                ' Clears old comparative rows so repeated runs do not duplicate them.
                SQLiteExecNonQuery("Delete From MinColsFormatting Where ViewedWhere = " & View.Comparative, ToExecuteDBCommand)
                SQLiteExecNonQuery("Insert Into MinColsFormatting (" & AllCols & ") Select " & AllCols & " From Formatting", ToExecuteDBCommand)

                ToExecuteDBCommand.CommandText = "DROP TABLE IF EXISTS Gantt"
                ToExecuteDBCommand.ExecuteNonQuery()
                'TaskDuration is calculated automatically as EndDate-StartDate - MS Project Standard
                'FinishDate is actual start if CurrentDuration = full / For a new Task finish Date = = start date + 1 Day. Note that Finish is a calculated field
                ToExecuteDBCommand.CommandText = "CREATE TABLE Gantt (RowID INTEGER PRIMARY KEY, ProgressStatementItBelongs tinyint DEFAULT 0 NOT NULL , KeyInGantt Nvarchar(100) DEFAULT '' NOT NULL, TextInGantt Nvarchar(1000) DEFAULT '' NOT NULL, StartDate float DEFAULT 2415020.5 NOT NULL, EndDate float DEFAULT 2415020.5 NOT NULL, Position Integer DEFAULT 0 NOT NULL, Duration float DEFAULT 0 NOT NULL, IsGroup Integer Default 0 Not NULL, OutlineLevel Integer Default 1 Not NULL)"
                ToExecuteDBCommand.ExecuteNonQuery() ' OutlineLevel is not actually used yet, but it will be
                'KeyInGantt has no sense to be unique as you could have two BoQ lines with the same name in the same estimate 
                ToExecuteDBCommand.CommandText = "CREATE UNIQUE INDEX Ganttidx ON Gantt (ProgressStatementItBelongs, KeyInGantt, TextInGantt)"
                ToExecuteDBCommand.ExecuteNonQuery()

                ' The sheet scan below runs after Initialize.
                Initialize(False)
                Dim CashDataSheet As SpreadsheetGear.IWorksheet = Nothing, PlannerSheet As SpreadsheetGear.IWorksheet = Nothing
                For Each ws As SpreadsheetGear.IWorksheet In Me.OverheadWorkbook.Worksheets
                    ' The planner sheet is found by the marker text in IV2, not by its name.
                    If ws.Cells("IV2").Text = "PLANNER" Then
                        ws.Visible = SpreadsheetGear.SheetVisibility.Visible
                        PlannerSheet = ws
                    End If
                    If ws.Cells("IV2").Text = "CASHDATA" Then CashDataSheet = ws
                Next

                ' A CASHDATA sheet is added only when none exists, a planner sheet was found, and
                ' the edition is at least Unlimited.
                If CashDataSheet Is Nothing AndAlso PlannerSheet IsNot Nothing AndAlso LocalFileEdition >= CInt(LicenseVersion.QDV7Versions.Unlimited) Then
                    InsertCashDataSheet(PlannerSheet)
                End If
            End If

            ' The refresh flags and the event below let dependent views reload the changed schema.
            CalcInit(False, False)
            MustReloadOverheadCosts = True
            MustReFreshGantt = True
            MustReFreshPlannerSheet = True
            MustReFreshCashDataSheets = True
            mustrecord = True

            RaiseDbaseChangedEvent(Estimate.WhatIsChanged.MinutesFieldsSchema, "", 0)

        End Sub

        ''' <summary>
        ''' Removes all scheduling links, BoQ keys, the Gantt table and the comparative formatting,
        ''' and sets the mode to NoGantt.
        ''' </summary>
        Public Sub RemoveGanttFeature()
            Dim ToExecuteDBCommand As New SQLiteCommand("Delete from DataMinutesGantt", EstimateConnection)
            ToExecuteDBCommand.ExecuteNonQuery()

            ToExecuteDBCommand.CommandText = "Update Minutes Set TaskInGantt = '' Where TaskInGantt <> ''"
            ToExecuteDBCommand.ExecuteNonQuery()
            ToExecuteDBCommand.CommandText = "Update BoQ Set BoQKeyInGantt = '', BoQGanttMode = 0"
            ToExecuteDBCommand.ExecuteNonQuery()
            Dim colDefvar = VarColsMinutes("TaskInGantt")
            If colDefvar.Formula <> "" Then
                colDefvar.Formula = ""
                SetColumnDefinition(Estimate.View.General, colDefvar, False, True, "", True)
            End If
            ToExecuteDBCommand.CommandText = "Delete from Environ Where ProgressStatementItBelongs = " & ProgressStatement & " AND ID = '#GANTT#'"
            ToExecuteDBCommand.ExecuteNonQuery()
            ' Checked before the mode is set to NoGantt below.
            If GanttInWBS Then MustReindex = True

            GanttFeature1 = Estimate.EGantt.NoGantt
            AllowWritingPrivateVariables = True
            SetInformation("#GanttFeature#", GanttFeature1, "", False, True)
            AllowWritingPrivateVariables = False

            'clear formatting from Gantt mode
            SQLiteExecNonQuery("Delete From MinColsFormatting Where ViewedWhere = " & View.Comparative, ToExecuteDBCommand)
            ' CreateGanttFeature creates this table again only when starting from NoGantt.
            ToExecuteDBCommand.CommandText = "DROP TABLE IF EXISTS Gantt"
            ToExecuteDBCommand.ExecuteNonQuery()

            Initialize(False)
            ' The planner sheet is hidden, not deleted, so turning scheduling back on only makes
            ' it visible again.
            For Each ws As SpreadsheetGear.IWorksheet In Me.OverheadWorkbook.Worksheets
                If ws.Cells("IV2").Text = "PLANNER" Then ws.Visible = SpreadsheetGear.SheetVisibility.Hidden
            Next
            mustrecord = True

            RaiseDbaseChangedEvent(Estimate.WhatIsChanged.MinutesFieldsSchema, "", 0)

        End Sub


#End Region


    End Class


End Namespace

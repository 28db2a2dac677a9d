' Keeps an estimate's project link, project settings and related tables in its SQLite store and
' its overhead workbook, and resets them. Project link and settings are written as private
' information entries between AllowWritingPrivateVariables = True and False, and read back with
' fallbacks that rewrite defaults when a read fails. The reset routines delete BoQ and Minutes
' rows first and then purge dependent tables by orphan checks, so that order must hold. Most
' writers set mustrecord; the getters save and restore mustrecord, MustRepaintReport and
' MustRecalcReport around their repair writes.
Imports Stimulsoft.Report
Imports LorsaTro.Common
Imports SpreadsheetGear
Imports Newtonsoft.Json

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable

#Region "General utils"


    ''' <summary>
    ''' Saves the project link; ProjectSource = -1 means no linked project and also sets
    ''' AllVersionsMustBePushed to False, any other value sets it to True. When unlinking, PMP_ and
    ''' MGT_ variables are deleted, with their workbook output names, if RemoveAlsoProjectVariables
    ''' is set; otherwise they are kept and blanked. mustrecord is set in every case.
    ''' </summary>
    Public Sub StoreProjectInfo(ProjectSource As Integer, MgmtDatabase As String, ProjectID As String, RemoveAlsoProjectVariables As Boolean)

        ' The three #...# entries can only be written while this flag is True, so the writes sit
        ' between these two assignments.
        AllowWritingPrivateVariables = True
        SetInformation("#ProjectSource#", ProjectSource, "", False, True)
        SetInformation("#MgmtDatabase#", 0, MgmtDatabase, False, True)
        SetInformation("#ProjectID#", 0, ProjectID, False, True)
        AllowWritingPrivateVariables = False
        AllVersionsMustBePushed = If(ProjectSource = -1, False, True)
        If ProjectSource = -1 Then
            If RemoveAlsoProjectVariables Then
                ' Names are gathered first and deleted only after the loop over GlobalVars.Rows
                ' has finished. The prefix test here is case-sensitive.
                Dim VarsToDelete As New List(Of String)
                For Each row As DataRow In GlobalVars.Rows
                    Dim VarName As String = row("VarName")
                    If VarName.StartsWith("PMP_") OrElse VarName.StartsWith("MGT_") Then VarsToDelete.Add(VarName)
                Next
                For Each VarToDelete In VarsToDelete
                    DeleteGlobalVariable(VarToDelete)
                Next
                ' Workbook names are compared in upper case, so "pmpout_x" and "PMPOUT_x" are both
                ' removed.
                Dim SW As IWorkbook = GetOverheadWorkbook()
                Dim NamesRemoved As Boolean = False
                For Each Nm As IName In SW.Names
                    If Nm.Name.ToUpper.StartsWith("PMPOUT_") OrElse Nm.Name.ToUpper.StartsWith("MGTOUT_") Then
                        Nm.Delete()
                        NamesRemoved = True
                    End If
                Next
                ' The workbook is only saved when at least one name was deleted.
                If NamesRemoved Then SaveOverheadWorkbook()
            Else
                ' Each variable is rewritten with a blank value of its own type instead of being
                ' deleted. Dictionary.Add throws if GlobalVars holds the same VarName twice.
                Dim VarsAndTypes As New Dictionary(Of String, EGlobalVarType)
                For Each row As DataRow In GlobalVars.Rows
                    Dim VarName As String = row("VarName")
                    If VarName.StartsWith("PMP_") OrElse VarName.StartsWith("MGT_") Then VarsAndTypes.Add(VarName, CInt(row("Type")))
                Next
                For Each VarToDelete In VarsAndTypes.Keys
                    ' Only numeric, string and date variables are blanked: numeric to 0, string to
                    ' "", date to the OADate value 1. A variable of any other type keeps its
                    ' value.
                    Select Case VarsAndTypes(VarToDelete)
                        Case EGlobalVarType.TypeNumeric
                            WriteGlobalVariable(VarToDelete, VarsAndTypes(VarToDelete), 0, EGlobalVarAccess.PlainAccess, False, True, False, False)
                        Case EGlobalVarType.TypeString
                            WriteGlobalVariable(VarToDelete, VarsAndTypes(VarToDelete), "", EGlobalVarAccess.PlainAccess, False, True, False, False)
                        Case EGlobalVarType.TypeDate
                            WriteGlobalVariable(VarToDelete, VarsAndTypes(VarToDelete), Date.FromOADate(1), EGlobalVarAccess.PlainAccess, False, True, False, False)
                    End Select
                Next
            End If
        End If
        mustrecord = True


    End Sub

    ''' <summary>
    ''' Returns the stored project link through the ByRef arguments, defaulting to -1, "" and "". If
    ''' a read throws, or the ID begins with eight zeros, the link is treated as invalid. It is then
    ''' rewritten as unlinked and the defaults are returned.
    ''' </summary>
    Public Sub GetProjectInfo(ByRef ProjectSource As Integer, ByRef MgmtDatabase As String, ByRef ProjectID As String)

        ProjectSource = -1
        MgmtDatabase = ""
        ProjectID = ""
        Dim RestoringNeeded As Boolean = False
        Try
            ProjectSource = CInt(GetInformationValue("#ProjectSource#", False))
            MgmtDatabase = GetInformationText("#MgmtDatabase#", False)
            ProjectID = GetInformationText("#ProjectID#", False)
        Catch ex As Exception
            RestoringNeeded = True
        End Try
        ' ProjectID is never Nothing here, because the defaults set above stay in place when the
        ' Try fails early.
        If RestoringNeeded OrElse ProjectID.StartsWith("00000000") Then
            ' StoreProjectInfo sets mustrecord. The three flags are captured here and put back
            ' afterwards, so a repair made while reading leaves them as they were before the call.
            Dim SaverecordRestore As Boolean = mustrecord
            Dim SaverepaintReportRestore As Boolean = MustRepaintReport
            Dim SaverecalcReportRestore As Boolean = MustRecalcReport
            ' RemoveAlsoProjectVariables is False, so PMP_/MGT_ variables are blanked rather than
            ' deleted during this repair.
            StoreProjectInfo(-1, "", "", False)
            mustrecord = SaverecordRestore
            MustRepaintReport = SaverepaintReportRestore
            MustRecalcReport = SaverecalcReportRestore
            ProjectSource = -1
            MgmtDatabase = ""
            ProjectID = ""
        End If

    End Sub


    ''' <summary>
    ''' Saves the four project flags as private information entries. CInt(True) is -1 in Visual
    ''' Basic, so each flag is stored as -1 or 0.
    ''' </summary>
    Public Sub StoreProjectSettings(ProjectAutorecord As Boolean, ProjectWithButton As Boolean, ProjectWhenCalculate As Boolean, ProjectWhenRecord As Boolean)

        AllowWritingPrivateVariables = True
        SetInformation("#ProjectAutorecord#", CInt(ProjectAutorecord), "", False, True)
        SetInformation("#ProjectWithButton#", CInt(ProjectWithButton), "", False, True)
        SetInformation("#ProjectWhenCalculate#", CInt(ProjectWhenCalculate), "", False, True)
        SetInformation("#ProjectWhenRecord#", CInt(ProjectWhenRecord), "", False, True)
        AllowWritingPrivateVariables = False
        mustrecord = True
        ' The menu button is allowed only when both autorecord and button are on.
        ' GetProjectSettings applies the same rule.
        MenuButtonAllowed = ProjectAutorecord And ProjectWithButton


    End Sub

    ''' <summary>
    ''' Reads the four flags back; CBool turns any nonzero stored value into True. The defaults are
    ''' autorecord on, button off, on-calculate on, on-record off.
    ''' </summary>
    Public Sub GetProjectSettings(ByRef ProjectAutorecord As Boolean, ByRef ProjectWithButton As Boolean, ByRef ProjectWhenCalculate As Boolean, ByRef ProjectWhenRecord As Boolean)

        ProjectAutorecord = True
        ProjectWhenCalculate = True
        ProjectWhenRecord = False
        ProjectWithButton = False

        Try
            ProjectAutorecord = CBool(GetInformationValue("#ProjectAutorecord#", False))
            ProjectWithButton = CBool(GetInformationValue("#ProjectWithButton#", False))
            ProjectWhenCalculate = CBool(GetInformationValue("#ProjectWhenCalculate#", False))
            ProjectWhenRecord = CBool(GetInformationValue("#ProjectWhenRecord#", False))
        Catch ex As Exception
            Dim SaverecordRestore As Boolean = mustrecord
            Dim SaverepaintReportRestore As Boolean = MustRepaintReport
            Dim SaverecalcReportRestore As Boolean = MustRecalcReport
            ProjectAutorecord = True
            ProjectWithButton = False
            ProjectWhenCalculate = True
            ProjectWhenRecord = False
            ' StoreProjectSettings sets mustrecord, so the flags are restored after the call, as
            ' in GetProjectInfo.
            StoreProjectSettings(True, False, True, False)
            mustrecord = SaverecordRestore
            MustRepaintReport = SaverepaintReportRestore
            MustRecalcReport = SaverecalcReportRestore
        End Try

        MenuButtonAllowed = ProjectAutorecord And ProjectWithButton

    End Sub


    ''' <summary>
    ''' Finds the lowest free two-digit slot for an 'X' BoQ index in the attached SourceBuffer or
    ''' UndoRedoBuffer schema. With no 'X' rows the result is 2. For example, if X02 and X03 exist,
    ''' the result is 4.
    ''' </summary>
    Public Function GetFirstAvailableBOQBufferID(UseUndoRedoBuffer As Boolean) As Integer

        Dim Index As Integer = 0, SearchIndex As String = "SourceBuffer"
        If UseUndoRedoBuffer Then SearchIndex = "UndoRedoBuffer"
        Dim Result As Integer = 0
        Dim bufferReader As SQLite.SQLiteDataReader
        ' SearchIndex names an attached schema, the kind AttachEstimate sets up, so that schema
        ' must be attached before this call.
        bufferReader = GetReader("SELECT DISTINCT BOQHexIndex FROM " & SearchIndex & ".BoQ WHERE BOQHexIndex LIKE 'X%'")

        If Not bufferReader.HasRows Then
            bufferReader.Close()
            Result = 2
        Else
            Dim BufferIDstring As String = ""
            ' Slots 0 to 100 are tracked, so the two characters after 'X' must parse as an integer
            ' in that range; otherwise CInt or the array index throws.
            Dim BufferIDinteger(100) As Boolean
            Dim i As Integer = 0
            For i = 0 To 100
                BufferIDinteger(i) = False
            Next
            While bufferReader.Read
                BufferIDstring = bufferReader.GetString(bufferReader.GetOrdinal("BOQHexIndex"))
                ' Mid is 1-based, so for "X05..." this reads "05" and marks slot 5.
                BufferIDinteger(CInt(Mid(BufferIDstring, 2, 2))) = True
            End While
            Index = -1
            For i = 2 To 99
                If Not BufferIDinteger(i) Then
                    Index = i
                    Exit For
                End If
            Next
            ' Slots 2 to 98 are accepted; if none of them is free, QDAPIException 30091 is raised
            ' after closing the reader.
            If Index < 0 Or Index > 98 Then
                bufferReader.Close()
                Throw New QDAPIException(30091, "")
            Else
                Result = Index
            End If
            bufferReader.Close()
        End If
        Return Result

    End Function


#End Region

#Region "Overheads"



    ''' <summary>
    ''' Copies the #Customer# entry of the current progress statement from the Environ table to
    ''' savinglocation; replace is passed straight through.
    ''' </summary>
    Public Sub GetCustomerOverhead(savinglocation As String, replace As Boolean)

        GetAFileFromEnvironTable("#Customer#", savinglocation, replace, ProgressStatement)

    End Sub

    Public Sub SaveCustomerOverhead(sourcelocation As String)

        ' Stores the file at sourcelocation as the #Customer# entry in the Environ table.
        SaveAFileToEnvironTable("#Customer#", sourcelocation, "", -1)

    End Sub

    Public Sub RemoveCustomerOverhead()

        ' Deletes the #Customer# row for the current progress statement only. The ID is compared
        ' in upper case on both sides, so the match ignores case.
        Dim MyCmd As SQLite.SQLiteCommand = GetNewCommand()
        SQLiteExecNonQuery("DELETE FROM Environ WHERE ProgressStatementItBelongs = " & ProgressStatement & " AND UPPER(ID)= '" & UCase("#Customer#") & "'", MyCmd)
        MyCmd.Dispose()
        mustrecord = True

    End Sub

#End Region

#Region "InternalVariables"

    ''' <summary>
    ''' Sets the cached version and progress-level data to Nothing. ClearEstimate calls it right
    ''' after emptying Versions and VersionWBSInfo, so these fields stop holding data for rows that
    ''' are gone.
    ''' </summary>
    Private Sub InvalidateVariablesDependingOnVersions()

        ProgresslevelsForFormulas = Nothing
        VersionsForFormulas = Nothing
        GlobalVarsForFormulas = Nothing
        Progresslevels0 = Nothing
        ProgressExtensions0 = Nothing
        Versionlevels0 = Nothing
        ExtensionsProgress0 = Nothing

    End Sub

#End Region

#Region "internal Utils"

    ''' <summary>
    ''' Empties the estimate across all progress statements and rebuilds a minimal WBS: a root row
    ''' and, if addDefaultTask, one task 'A' with a header line and one detail line. With
    ''' keepDatabaseOfEstimate, BoQ and Minutes rows whose index starts with YYYY or ZZZZ are kept,
    ''' together with their dependent rows. mustrecord is not set here.
    ''' </summary>
    Public Sub ClearEstimate(Optional addDefaultTask As Boolean = True, Optional keepDatabaseOfEstimate As Boolean = False)

        Dim MyCmd As New SQLite.SQLiteCommand("", EstimateConnection)

        SQLiteExecNonQuery("Delete from BoQ" & If(keepDatabaseOfEstimate, " WHERE NOT (BOQHexIndex LIKE 'YYYY%' OR BOQHexIndex LIKE 'ZZZZ%')", ""), MyCmd)
        ' Dependent tables are purged by orphan checks against BoQ and Minutes, so each must run
        ' after its parent delete. Without keepDatabaseOfEstimate they are emptied outright.
        SQLiteExecNonQuery("Delete from DataBoQFreeCols" & If(keepDatabaseOfEstimate, " WHERE IDInBoQ NOT IN (SELECT RowID FROM BoQ)", ""), MyCmd)
        ' LocalVars is always purged by orphan check, which empties it completely when BoQ is
        ' empty.
        SQLiteExecNonQuery("Delete from LocalVars WHERE IDInWBS NOT IN (SELECT RowID FROM BoQ)", MyCmd)
        resetBufferForWBSVariables()
        SQLiteExecNonQuery("Delete from Minutes" & If(keepDatabaseOfEstimate, " WHERE NOT (TaskIndex LIKE 'YYYY%' OR TaskIndex LIKE 'ZZZZ%')", ""), MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesMT" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesWF" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesExtended" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesPL" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesPLDetail" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesGantt" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        SQLiteExecNonQuery("Delete from VarsUsage" & If(keepDatabaseOfEstimate, " WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", ""), MyCmd)
        ' Versions and VersionWBSInfo are wiped whatever the options, and the version caches are
        ' then dropped.
        SQLiteExecNonQuery("Delete from Versions", MyCmd)
        SQLiteExecNonQuery("Delete from VersionWBSInfo", MyCmd)
        InvalidateVariablesDependingOnVersions()
        RemoveWBSFeature()
        ' Root row at screen position 1. The task inserted below extends its '001' prefix with one
        ' more '001' group.
        MyCmd.CommandText = "INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute) VALUES (HEX(RANDOMBLOB(16)),'001000000000000000000000', 1, '', 1, '', 0)"
        MyCmd.ExecuteNonQuery()
        If addDefaultTask Then
            Dim totmod As Integer = If(EditingOptions.GetFlag(clEditingOptions.FL.UseTotalModeByDefaultInWBS), 1, 0)
            ' BoQByTotal for the new task is 1 or 0, taken from the UseTotalModeByDefaultInWBS
            ' editing flag.
            MyCmd.CommandText = "INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute, BoQByTotal) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 2, '', 1, 'A', 1," & totmod & ")"
            MyCmd.ExecuteNonQuery()
        End If
        ' Every remaining BoQ row, kept ones included, is relinked to its own index and loses any
        ' linked GUID.
        MyCmd.CommandText = "UPDATE BoQ Set BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = ''"
        MyCmd.ExecuteNonQuery()
        If addDefaultTask Then
            MyCmd.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, Description) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 0, 'First Minute')"
            MyCmd.ExecuteNonQuery()
            Dim DefaultQtyis1 As Integer = If(MyAPI.CommonSettings.DefaultQtyIs1, 1, 0)
            MyCmd.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong,Quantity) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 1, 1, " & DefaultQtyis1 & ")"
            MyCmd.ExecuteNonQuery()
            ' These objects are removed and recreated only when a default task is added; with
            ' addDefaultTask False they are not touched here.
            If DatabaseOfEstimate Then
                Me.RemoveDataBaseOfEstimate()
                Me.CreateDataBaseOfEstimate()
            End If
            If Hat Then
                Me.RemoveHat()
                Me.CreateHat()
            End If
        End If

        MyCmd.Dispose()

    End Sub

    ''' <summary>
    ''' Empties the WBS of the current progress statement only, then inserts the same root, task 'A'
    ''' and two Minutes lines as ClearEstimate. The database-of-estimate and hat rows are kept
    ''' unless their flags ask for them to be removed too. It sets mustrecord and MustReindex.
    ''' </summary>
    Public Sub EmptyCompleteWBS(AlsoDataBaseOfTheEstimate As Boolean, AlsoOverheadCostsTask As Boolean)

        Dim MyCmd As New SQLite.SQLiteCommand("", EstimateConnection)
        Dim DataBaseOfTheEstimateidentifier1 As String = ""
        Dim DataBaseOfTheEstimateidentifier2 As String = ""
        ' These exclusions compare the full 24-character index exactly, unlike the prefix LIKE
        ' used in ClearEstimate.
        If DatabaseOfEstimate AndAlso Not AlsoDataBaseOfTheEstimate Then
            DataBaseOfTheEstimateidentifier1 = " AND NOT BOQHexIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
            DataBaseOfTheEstimateidentifier2 = " AND NOT TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'"
        End If
        If Hat AndAlso Not AlsoOverheadCostsTask Then
            DataBaseOfTheEstimateidentifier1 &= " AND NOT BOQHexIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
            DataBaseOfTheEstimateidentifier2 &= " AND NOT TaskIndex = 'ZZZZZZZZZZZZZZZZZZZZZZZZ'"
        End If

        SQLiteExecNonQuery("Delete from BoQ Where ProgressStatementItBelongs = " & ProgressStatement & DataBaseOfTheEstimateidentifier1, MyCmd)
        ' The orphan purges run across the whole file, so dependent rows of any progress statement
        ' whose parent is gone are removed as well.
        SQLiteExecNonQuery("Delete from DataBoQFreeCols WHERE IDInBoQ NOT IN (SELECT RowID FROM BoQ)", MyCmd)
        SQLiteExecNonQuery("Delete from LocalVars WHERE IDInWBS NOT IN (SELECT RowID FROM BoQ)", MyCmd)
        resetBufferForWBSVariables()
        SQLiteExecNonQuery("Delete from Minutes Where ProgressStatementItBelongs = " & ProgressStatement & DataBaseOfTheEstimateidentifier2, MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesMT WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesWF WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesExtended WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesPL WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesPLDetail WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        SQLiteExecNonQuery("Delete from DataMinutesGantt WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        SQLiteExecNonQuery("Delete from VarsUsage WHERE IDInMinutes NOT IN (SELECT RowID FROM Minutes)", MyCmd)
        Dim totmod As Integer = If(EditingOptions.GetFlag(clEditingOptions.FL.UseTotalModeByDefaultInWBS), 1, 0)
        MyCmd.CommandText = "INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute) VALUES (HEX(RANDOMBLOB(16)),'001000000000000000000000', 1, '', 1, '', 0)"
        MyCmd.ExecuteNonQuery()
        MyCmd.CommandText = "INSERT INTO BoQ (BOQGuid, BOQHexIndex, BOQPosOnScreen, BOQUnit, BOQQuantity, BOQLabel, BOQIsAMinute, BoQByTotal) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 2, '', 1, 'A', 1, " & totmod & ")"
        MyCmd.ExecuteNonQuery()
        ' Only rows of the current progress statement are relinked to their own index.
        MyCmd.CommandText = "UPDATE BoQ Set BOQLinkedToParent = BOQHexIndex, BoQLinkedGuid = '' Where ProgressStatementItBelongs = " & ProgressStatement
        MyCmd.ExecuteNonQuery()
        MyCmd.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, Description) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 0, 'First Minute')"
        MyCmd.ExecuteNonQuery()
        Dim DefaultQtyis1 As Integer = If(MyAPI.CommonSettings.DefaultQtyIs1, 1, 0)
        MyCmd.CommandText = "INSERT INTO Minutes (Guid, TaskIndex, LineNumber, DataIsWrong,Quantity) VALUES (HEX(RANDOMBLOB(16)),'001001000000000000000000', 1, 1, " & DefaultQtyis1 & ")"
        MyCmd.ExecuteNonQuery()
        ' The database of estimate and the hat are recreated only when they were deleted above,
        ' that is, when the matching Also flag is set.
        If DatabaseOfEstimate Then
            If AlsoDataBaseOfTheEstimate Then Me.CreateDataBaseOfEstimate()
        End If
        If Hat Then
            If AlsoOverheadCostsTask Then Me.CreateHat()
        End If
        mustrecord = True
        MustReindex = True

        MyCmd.Dispose()

    End Sub

    ''' <summary>
    ''' Detaches Name, then attaches FileEstimateToAttach under that schema name with an in-memory
    ''' journal when Attach is set and the path is not blank. Calling it with Attach False just
    ''' detaches.
    ''' </summary>
    Public Sub AttachEstimate(FileEstimateToAttach As String, Name As String, Attach As Boolean)
        Dim MyCmd As SQLite.SQLiteCommand = GetNewCommand()

        ' Errors are ignored here, because the schema may not be attached yet.
        Try
            SQLiteExecNonQuery("DETACH " & Name, MyCmd)
        Catch
        End Try
        Try
            SQLiteExecNonQuery("PRAGMA " & Name & ".journal_mode=delete;", MyCmd)
        Catch
        End Try

        If Attach AndAlso Trim(FileEstimateToAttach) <> "" Then

            SQLiteExecNonQuery("ATTACH """ & FileEstimateToAttach & """ AS " & Name & ";PRAGMA " & Name & ".journal_mode=memory;", MyCmd)

        End If
        MyCmd.Dispose()

    End Sub

    Public Sub RemoveForcedInBoq()

        ' Sets BoQForcedMode to 0 on every BoQ row of the current progress statement.
        Dim Cmd As New SQLite.SQLiteCommand("Update BoQ Set BoQForcedMode = 0 Where ProgressStatementItBelongs = " & ProgressStatement, EstimateConnection)
        Cmd.ExecuteNonQuery()
        mustrecord = True

    End Sub

    ''' <summary>
    ''' Clears forced selling prices in Minutes, DataMinutesMT and DataMinutesWF for the current
    ''' progress statement. It then deletes their DataMinutesExtended values in the columns keyed by
    ''' the three Forced...Rep maps. The result is False when a minutes column starting with
    ''' TakeForcedSellingPrice has a formula; the data is reset either way.
    ''' </summary>
    Public Function RemoveForcedInDetails() As Boolean

        Dim Cmd As New SQLite.SQLiteCommand("Update Minutes Set ForcedSellingPricePerUnit = 0, TakeForcedSellingPrice = 0, CurrencyOfForcedPrice = '' Where ProgressStatementItBelongs = " & ProgressStatement, Me.EstimateConnection)
        Cmd.ExecuteNonQuery()
        Cmd.CommandText = "Update DataMinutesMT Set ForcedSellingPricePerUnitMT = 0, TakeForcedSellingPriceMT = 0, CurrencyOfForcedPriceMT = '' Where IdInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
        Cmd.ExecuteNonQuery()
        Cmd.CommandText = "Update DataMinutesWF Set ForcedSellingPricePerUnitWF = 0, TakeForcedSellingPriceWF = 0, CurrencyOfForcedPriceWF = '' Where IdInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ")"
        Cmd.ExecuteNonQuery()
        Dim Restring As String = ""
        Dim ParamIndex As Integer = 0
        ' Each key gets its own parameter, numbered on across all three maps. For example, two
        ' selling keys and one take key give "@col0,@col1,@col2".
        For Each str As String In ForcedSellingRep.Keys
            Restring = Restring & "@col" & ParamIndex & ","
            Cmd.Parameters.AddWithValue("@col" & ParamIndex, str)
            ParamIndex += 1
        Next
        For Each str As String In ForcedTakeForcedRep.Keys
            Restring = Restring & "@col" & ParamIndex & ","
            Cmd.Parameters.AddWithValue("@col" & ParamIndex, str)
            ParamIndex += 1
        Next
        For Each str As String In ForcedCurrencyRep.Keys
            Restring = Restring & "@col" & ParamIndex & ","
            Cmd.Parameters.AddWithValue("@col" & ParamIndex, str)
            ParamIndex += 1
        Next
        Restring = Restring.TrimEnd(","c)
        ' With no keys the list is empty, and the extended-column delete is skipped.
        If Restring <> "" Then
            Cmd.CommandText = "Delete from DataMinutesExtended Where IDInMinutes IN (Select RowID From Minutes Where ProgressStatementItBelongs = " & ProgressStatement & ") AND ColumnId IN (" & Restring & ")"
            Cmd.ExecuteNonQuery()
        End If
        MustRecalcDetailRows = True
        MustRecalcDetailRowsSelling = True
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        mustrecord = True
        For Each colv As ColumnDefiner In VarColsMinutes.Values
            If colv.HardColumnName.StartsWith("TakeForcedSellingPrice") AndAlso colv.Formula <> "" Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clears the option flag and BoQProgressPosOnScreen on every optional BoQ row of the current
    ''' progress statement. It returns True only if a row changed, and only then flags and
    ''' recalculates.
    ''' </summary>
    Public Function RemoveAllOptions() As Boolean

        Dim Cmd As New SQLite.SQLiteCommand("", Me.EstimateConnection)
        If IsProgressStatement Then
            ' This must run before the BoQ update, because its subquery selects tasks by
            ' BoQIsAnOption <> 0, which the next statement clears.
            Cmd.CommandText = "Update Minutes Set DataIsWrong = 1, SellingDataIsWrong = 1 Where ProgressStatementItBelongs = " & ProgressStatement & "  AND TaskIndex In (Select Distinct BoqLinkedToParent From BoQ Where ProgressStatementItBelongs = " & ProgressStatement & "  AND BoQIsAnOption <> 0)"
            Cmd.ExecuteNonQuery()
        End If
        Cmd.CommandText = "Update BoQ Set BoQIsAnOption = 0, BoQProgressPosOnScreen = 0 Where ProgressStatementItBelongs = " & ProgressStatement & "  AND BoQIsAnOption <> 0"
        If Cmd.ExecuteNonQuery > 0 Then
            SetBoQIsWrongFlags(True, "")
            Me.RecalcInternalQuantities(False, "", False)
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
            mustrecord = True
            Return True
        End If
        Return False

    End Function


    ''' <summary>
    ''' Fixes the current selling prices as forced values, either on WBS minute rows or on detail
    ''' lines, as chosen by ForceWhat. It then clears the CompensateInMinutes flag and sets
    ''' mustrecord.
    ''' </summary>
    Public Sub ForceAllSellingPrices(ForceWhat As ForceWhat)


        Dim Cmd As New SQLite.SQLiteCommand("", Me.EstimateConnection)
        ' Replaces an 'X' at character 12 of FreeField with a space and keeps the rest. For
        ' example, "ABCDEFGHIJKX9" becomes "ABCDEFGHIJK 9".
        Cmd.CommandText = "Update Minutes Set FreeField = substr(freefield,1,11) || ' ' || substr(freefield,13) Where ProgressStatementItBelongs = " & ProgressStatement & " AND substr(Freefield,12,1) = 'X'"
        Cmd.ExecuteNonQuery()
        Select Case ForceWhat
            Case ForceWhat.WBSPrices
                ' Mode 2 stores a price: the per-unit selling price for rows not by total, and the
                ' total selling price for rows with BoQByTotal = 1. Only minute rows with a
                ' positive screen position are changed.
                Cmd.CommandText = "Update BoQ Set BoQForcedMode = 2, BoQForcedPrice = BoQForcedSellingPricePerUnit Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQIsAMinute = 1 and BoQByTotal = 0 AND BoQPosOnScreen > 0"
                Cmd.ExecuteNonQuery()
                Cmd.CommandText = "Update BoQ Set BoQForcedMode = 2, BoQForcedPrice = BoQForcedSellingTotalPrice Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQIsAMinute = 1 and BoQByTotal = 1  AND BoQPosOnScreen > 0"
                Cmd.ExecuteNonQuery()
            Case ForceWhat.WBSIncidence
                ' Mode 1 stores a coefficient, selling price over price per unit. For example, 120
                ' / 100 gives 1.2. Where BoQPricePerUnit is 0, SQLite returns NULL for the
                ' division.
                Cmd.CommandText = "Update BoQ Set BoQForcedMode = 1, BoQForcedCoeff = BoQForcedSellingPricePerUnit/BoQPricePerUnit Where ProgressStatementItBelongs = " & ProgressStatement & " AND BoQIsAMinute = 1  AND BoQPosOnScreen > 0"
                Cmd.ExecuteNonQuery()
            Case ForceWhat.MinutesPrices
                ' Only detail lines (LineNumber > 0) with some nonzero material cost, time,
                ' production cost or time, selling price or cost are forced. They take their line
                ' selling price in the master currency.
                Cmd.CommandText = "Update Minutes Set ForcedSellingPricePerUnit = LineSellingPricePerUnit, TakeForcedSellingPrice = 1, CurrencyOfForcedPrice = @MasterCurrency " & _
                 " Where ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND RowID IN (" & _
                 "Select Distinct IDInMinutes From DataMinutesMT Where CostPerUnitMT <> 0 " & _
                 "UNION " & _
                 "Select Distinct IDInMinutes From DataMinutesWF Where TimePerUnit <> 0 " & _
                 "UNION " & _
                 "Select Distinct IDInMinutes From DataMinutesPL Where TotalCostPerUnit <> 0 " & _
                 "UNION " & _
                 "Select Distinct IDInMinutes From DataMinutesPL Where TotalTimePerUnit <> 0 " & _
                 "UNION " & _
                 "Select Distinct RowId as IDInMinutes From Minutes Where LineSellingPricePerUnit <> 0 OR CostPerUnit <> 0)"
                Cmd.Parameters.AddWithValue("@MasterCurrency", MasterCurrency)

                Cmd.ExecuteNonQuery()
                Me.MustRecalcDetailRows = True
                Me.MustRecalcDetailRowsSelling = True
            Case ForceWhat.MinutePricesWithGroups
                ' Same selection as MinutesPrices, with group headers added, using the group
                ' selling price per unit as the forced value.
                Cmd.CommandText = "Update Minutes Set ForcedSellingPricePerUnit = GroupsellingPricePerUnit, TakeForcedSellingPrice = 1, CurrencyOfForcedPrice = @MasterCurrency " & _
                 " Where ProgressStatementItBelongs = " & ProgressStatement & " AND LineNumber > 0 AND RowID IN (" & _
                 "Select Distinct IDInMinutes From DataMinutesMT Where CostPerUnitMT <> 0 " & _
                 "UNION " & _
                 "Select Distinct IDInMinutes From DataMinutesWF Where TimePerUnit <> 0 " & _
                 "UNION " & _
                 "Select Distinct IDInMinutes From DataMinutesPL Where TotalCostPerUnit <> 0 " & _
                 "UNION " & _
                 "Select Distinct IDInMinutes From DataMinutesPL Where TotalTimePerUnit <> 0 " & _
                 "UNION " & _
                 "Select Distinct RowId as IDInMinutes From Minutes Where LineSellingPricePerUnit <> 0 OR CostPerUnit <> 0 OR IsGroupHeader <> 0)"
                Cmd.Parameters.AddWithValue("@MasterCurrency", MasterCurrency)
                Cmd.ExecuteNonQuery()
                Me.MustRecalcDetailRows = True
                Me.MustRecalcDetailRowsSelling = True
        End Select
        RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        CalculationFlags.SetFlag(clCalculationFlags.FL.CompensateInMinutes, False, False)
        mustrecord = True

    End Sub

#End Region

End Class
End Namespace

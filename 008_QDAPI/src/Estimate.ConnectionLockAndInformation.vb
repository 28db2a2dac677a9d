' Manages the estimate's working SQLite connection, the operating-system locks on the estimate
' file and its companion .lck file, a structural check of an expanded estimate, and the
' GlobalOptions table, which holds named number and text variables, optionally per user profile.
' OpenTheEstimateConnection sets EstimateConnection and, for DirectQDV and WebController usage,
' attaches an undo/redo buffer database as UndoRedoBuffer. CloseConnection commits, detaches that
' buffer, closes the connection and resets the calculation state. LockTheFile and UnLockTheFile
' share Locker, Locker1, FileLocked and FileLocked1; CopyEstimate closes those locks around the
' copy and then restores them. SetRoundingLevels keeps its rounding settings as '#'-prefixed
' private variables and can only write them through SetInformation because it raises
' AllowWritingPrivateVariables for those calls.
Imports LorsaTro.Data
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports SpreadsheetGear
Imports SpreadsheetGear.Advanced.Cells
Imports System.Data.SQLite
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Runtime.Serialization

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable


#Region "Public Properties"

#Region "API Properties"

#End Region

#Region "Internal Phases/Subphases properties"
#End Region

#End Region

#Region "Public API functions"

#Region "Voir Spreadsheet"

#End Region

#Region "Functions not in Voir Spreadsheet"

    ''' <summary>
    ''' Check which quantity formula columns are present and must be handled
    ''' </summary>
    ''' <param name="ColsMinutes">Columns of the minutes</param>
    ''' <returns>An error message if a required column is missing, an empty string otherwise</returns>
    ''' <remarks></remarks>
    Public Function CheckMustHandleFormulaOnQuantity(ByVal ColsMinutes As Dictionary(Of String, ColumnDefiner)) As String
        ' All six flags are reset at the start of each call, so a column set that has lost a
        ' column cannot leave a flag still True from an earlier call.
        mustHandleFormulaOnQuantity = False
        mustHandleVariablesForSets = False
        mustHandleEvaluatedQuantity = False
        mustHandleCommentForQuantityFormula = False
        mustHandleIsHeaderOfSet = False
        mustHandleWorkbookWrittingToWBSVariables = False

        ' This flag is set before the version test below, so it reflects the columns whatever the
        ' main form's version is.
        If ColsMinutes.ContainsKey("IS_HEADER_OF_SET") Then
            mustHandleIsHeaderOfSet = True
        End If

        ' When a main form exists and its Version is not this one value, the method returns here
        ' with every formula flag still False and without reporting missing columns. Without a
        ' main form, the checks go on.
        If Not IsNothing(MyAPI.Mainform) AndAlso MyAPI.Mainform.Version <> CType(40, LorsaTro.Common.LicenseVersion.QDV7Versions) Then
            Return ""
        End If

        ' The flags are nested: VARIABLES_FOR_SETS counts only when FORMULA_FOR_QUANTITY is
        ' present, and evaluated quantity also needs VARIABLES_FOR_SETS.
        If ColsMinutes.ContainsKey("FORMULA_FOR_QUANTITY") Then
            mustHandleFormulaOnQuantity = True
            If ColsMinutes.ContainsKey("VARIABLES_FOR_SETS") Then
                mustHandleVariablesForSets = True
                ' Both EVALUATED_QUANTITY and QUANTITY_FOR_EVALUATION_WBS are required. For
                ' example, with FORMULA_FOR_QUANTITY, VARIABLES_FOR_SETS and EVALUATED_QUANTITY
                ' but no QUANTITY_FOR_EVALUATION_WBS, the first two flags become True, this one
                ' stays False, and the third test below returns MissingColumnVariablesForSets.
                If ColsMinutes.ContainsKey("EVALUATED_QUANTITY") AndAlso ColsMinutes.ContainsKey("QUANTITY_FOR_EVALUATION_WBS") Then
                    mustHandleEvaluatedQuantity = True
                End If
            End If
            If ColsMinutes.ContainsKey("COMMENT_ABOUT_QUANTITY") Then
                mustHandleCommentForQuantityFormula = True
            End If
        End If

        ' The checks run in order and only the first matching message is returned. With both
        ' COMMENT_ABOUT_QUANTITY and VARIABLES_FOR_SETS present but no FORMULA_FOR_QUANTITY, the
        ' caller gets MissingColumnFormulaForQuantity2.
        If ColsMinutes.ContainsKey("COMMENT_ABOUT_QUANTITY") And Not ColsMinutes.ContainsKey("FORMULA_FOR_QUANTITY") Then
            Return My.Resources.MissingColumnFormulaForQuantity2
        ElseIf ColsMinutes.ContainsKey("VARIABLES_FOR_SETS") And Not ColsMinutes.ContainsKey("FORMULA_FOR_QUANTITY") Then
            Return My.Resources.MissingColumnFormulaForQuantity
        ElseIf ColsMinutes.ContainsKey("EVALUATED_QUANTITY") And (Not ColsMinutes.ContainsKey("VARIABLES_FOR_SETS") OrElse Not ColsMinutes.ContainsKey("FORMULA_FOR_QUANTITY") OrElse Not ColsMinutes.ContainsKey("QUANTITY_FOR_EVALUATION_WBS")) Then
            Return My.Resources.MissingColumnVariablesForSets
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Pending work is committed first, either through the externally managed transaction or the
    ''' internal one, so nothing is still open when the connection closes.
    ''' </summary>
    Public Sub CloseConnection()
        If TransactionsAreManagedOutside Then
            CommitTransaction(False, False)
        Else
            CommitAndStartInternalTransaction("")
        End If

        'Dereference the buffer
        AssignBuffer("")

        ' The buffer is attached only when estimates are saved, so the detach is skipped in the
        ' same case. Each step swallows its own error, so a buffer that was never attached does
        ' not stop the close.
        If Not Common.DontSaveEstimates Then
            Dim tmpCmd As SQLiteCommand = GetNewCommand()
            'DETACH THE DB
            Try
                SQLiteExecNonQuery("DETACH UndoRedoBuffer", tmpCmd)
            Catch ex As Exception
                'File Was never attached
            End Try

            'Try to delete the buffer db
            Try
                ' This runs after the DETACH and reuses the same command. Any failure here is
                ' ignored.
                SQLiteExecNonQuery("PRAGMA UndoRedoBuffer.journal_mode=delete;", tmpCmd)
            Catch ex As Exception
            End Try

            tmpCmd.Dispose()
        End If

        ' EstimateConnection is set to Nothing, so later calls that need it require
        ' OpenTheEstimateConnection to be called again.
        EstimateConnection.Close()
        EstimateConnection = Nothing

        ' These resets make calculation and overhead data load again on the next connection,
        ' instead of reusing state from the closed file.
        IsInitializedCalc = False
        IsInitializedOvh = False
        daMinColsDefinition = Nothing

        OverheadsLoaded.Clear()
    End Sub


    ''' <summary>
    ''' Purpose: Copy the estimate
    ''' </summary>
    ''' <param name="Destination">Save As filename</param>
    ''' <remarks></remarks>
    Public Sub CopyEstimate(ByVal Destination As String)
        ' The lock state is recorded so that only an estimate that was locked before the copy is
        ' locked again.
        Dim wasLocked As Boolean = FileLocked
        'Unlock the file to copy it
        UnLockTheFile()
        ' The source is opened with a read-write handle by LockTheFile, and File.Copy may be
        ' refused while another process or handle holds write access. The lock is therefore
        ' released first, and the Finally block restores it even if the copy throws. An existing
        ' Destination is overwritten.
        Try
            File.Copy(FullPathOnDisk, Destination, True)
            ' Any .lck file at the destination is removed, so the new copy does not appear locked.
            CommonFunctions.RemoveLckFile(Destination)
        Finally
            'Relock the original file if it was locked previously
            If wasLocked Then
                LockTheFile(FullPathOnDisk)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lock the file
    ''' </summary>
    ''' <param name="FullPathToFile"></param>
    ''' <remarks></remarks>
    Friend Sub LockTheFile(ByVal FullPathToFile As String)
        If Common.DontSaveEstimates Then Exit Sub

        ' FreeFile returns an unused VB file number. The estimate is kept open in binary
        ' read-write mode with LockWrite sharing, so other processes cannot write to it while the
        ' handle stays open.
        Locker = FreeFile()
        'Open the qdv so that the file is locked
        FileOpen(Locker, FullPathToFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
        FileLocked = True
        'Check if there is an lck file
        If FullPathToFile.ToLower.EndsWith(".qdv") Then
            'Find the complete path
            Dim ftmp1 As String = FullPathToFile.Substring(0, FullPathToFile.Length - 3) + "lck"
            ' The .lck path is made by replacing the last three characters. For example,
            ' C:\Jobs\Site.QDV passes the case-insensitive test and becomes C:\Jobs\Site.lck. The
            ' .lck file is locked only if it already exists; it is never created here.
            If File.Exists(ftmp1) Then
                'Lock this file
                Locker1 = FreeFile()
                FileOpen(Locker1, ftmp1, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockWrite)
                FileLocked1 = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlock the file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UnLockTheFile()
        If Common.DontSaveEstimates Then Exit Sub

        ' Locker is closed without checking FileLocked, while Locker1 is closed only when
        ' FileLocked1 records that the .lck file was opened.
        FileClose(Locker)
        FileLocked = False
        If FileLocked1 Then
            FileClose(Locker1)
            FileLocked1 = False
        End If
    End Sub

    ''' <summary>
    ''' Open a physical connection to a file and assign it to handle EstimateConnection
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <remarks></remarks>
    Private Sub OpenTheEstimateConnection(ByVal FileName As String)
        ' The connection string has New=True, so opening a path that does not exist creates an
        ' empty database file.
        EstimateConnection = New SQLiteConnection()
        EstimateConnection.ConnectionString = String.Format("Data Source=""{0}"";PRAGMA encoding=""UTF-8"";New=True;Compress=True;Synchronous=Off;DateTimeFormat=JulianDay;PrepareRetries=20;temp_store=MEMORY", FileName)
        EstimateConnection.Open()
        ' LookupTables is emptied each time a connection is opened.
        If LookupTables IsNot Nothing Then
            LookupTables.Clear()
        End If

        ' When estimates are not saved, no undo/redo buffer is attached, which matches the skipped
        ' DETACH in CloseConnection.
        If Common.DontSaveEstimates Then Exit Sub

        ' Only these two usage modes get an undo/redo buffer. Other modes just get the plain
        ' connection.
        If Common.UsageOfAPI = Common.Usage.DirectQDV OrElse Common.UsageOfAPI = Global.QDAPI.Common.Usage.WebController Then
            'reset the file in the cache used to hold the undo/redo data
            Dim TheCommand As SQLiteCommand = GetNewCommand()
            Try
                'Get the name of a free buffer and assign it
                Dim TheBufferFile As String = MyAPI.GetBufferFileName
                ' The buffer is attached only when TheUndoRedoBufferFile is non-empty after
                ' AssignBuffer.
                AssignBuffer(TheBufferFile)

                If TheUndoRedoBufferFile <> "" Then
                    ' The directory and file name are joined with no separator, so TempDirectory
                    ' is expected to end with one. The attached file uses an in-memory journal.
                    ' The Finally block disposes the command but lets any attach error propagate.
                    Dim BufferFullPath = MyAPI.TempDirectory & TheUndoRedoBufferFile

                    'Attach The file
                    SQLiteExecNonQuery("ATTACH """ & BufferFullPath & """ AS UndoRedoBuffer;PRAGMA UndoRedoBuffer.journal_mode=memory;", TheCommand)
                End If
            Finally
                'Dispose of the command
                TheCommand.Dispose()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Check the structure of the file
    ''' </summary>
    ''' <param name="FileName">Name of the file to check</param>
    ''' <param name="LocalTest">If TRUE, get file from local cache, else get file from Metabase</param>
    ''' <returns>TRUE If the file is fine, FALSE otherwise</returns>
    ''' <remarks></remarks>
    Private Function CheckQDVFile(ByVal FileName As String, ByVal LocalTest As Boolean) As Boolean
        Dim TheNewName As String = MyAPI.GetNewNameForCache(FileName)
        ' The result starts as True and is set to False at each failing stage: expansion failed,
        ' quick_check not clean, or no connection possible. Each failure shows its own message,
        ' and LocalTest chooses between the cache wording and the Metabase wording.
        CheckQDVFile = True

        'Open The File
        If MyAPI.ExpandFile(FileName, TheNewName, "*.*", PassWord, False, "", "", Not LocalTest, Nothing) <> 0 Then
            If LocalTest Then
                Common.MyMsgBoxForAPI(String.Format(My.Resources.EstimateInCacheCannotBeExpanded, FileName), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
            Else
                Common.MyMsgBoxForAPI(String.Format(My.Resources.EstimateCannotBeExpanded, FileName), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
            End If
            CheckQDVFile = False
        Else

            'Check if a database connection is possible
            Dim MyConnection As New SQLiteConnection()
            Try
                ' The expanded copy is opened at TheNewName, not at FileName, so the check never
                ' touches the original file.
                MyConnection.ConnectionString = String.Format("Data Source=""{0}"";PRAGMA encoding=""UTF-8"";New=True;Compress=True;Synchronous=Off;DateTimeFormat=JulianDay;PrepareRetries=20;temp_store=MEMORY", TheNewName)
                MyConnection.Open()

                'Check the file correctness
                Dim datCmd As SQLiteCommand = New SQLiteCommand("Pragma Quick_check", MyConnection)
                Dim datAdap As SQLiteDataAdapter = New SQLiteDataAdapter(datCmd)
                Dim Res As New DataTable()
                datAdap.Fill(Res)
                If Res.Rows.Count <> 1 OrElse Res.Rows(0)(0).ToString.ToLower <> "ok" Then
                    If LocalTest Then
                        Common.MyMsgBoxForAPI(String.Format(My.Resources.EstimateInCacheIsCorrupted, FileName), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                    Else
                        Common.MyMsgBoxForAPI(String.Format(My.Resources.EstimateIsCorrupted1, FileName), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                    End If
                    CheckQDVFile = False
                End If
                datCmd.Dispose()
                datAdap.Dispose()

                'close the expanded file
                MyConnection.Close()
            Catch ex As Exception
                'check a connection is possible
                If LocalTest Then
                    Common.MyMsgBoxForAPI(String.Format(My.Resources.DbaseConnToEstimateInCacheNotPossible, FileName), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                Else
                    Common.MyMsgBoxForAPI(String.Format(My.Resources.DbaseConnToEstimateNotPossible, FileName), MsgBoxStyle.Critical, My.Resources.ErrorSimple, Nothing)
                End If
                CheckQDVFile = False
            Finally
                MyConnection.Dispose()
            End Try
        End If

        ' The expanded cache copy is deleted whatever the outcome. A failed delete is ignored and
        ' does not change the result.
        If System.IO.File.Exists(TheNewName) Then
            'Erase the file
            Try
                System.IO.File.Delete(TheNewName)
            Catch ex As Exception

            End Try
        End If
    End Function
#Region "Getvalue/Set GlobalVariables"
    Public Function GetInformationValue(ByVal variablename As String, ByVal UseProfile As Boolean) As Double
        ' ProfileName stays empty, meaning the shared admin rows, unless UseProfile is True and
        ' the profile is not Admin.
        Dim ProfileName As String = ""
        If UseProfile AndAlso Me.UserProfile IsNot Nothing Then
            If Me.UserProfile.ProfileID <> "Admin" Then
                ProfileName = Me.UserProfile.ProfileID
            End If
        End If
        'Check the format of the variable name
        variablename = UCase(CommonFunctions.String2SQL(variablename, True))
        ' The name is escaped and upper-cased first. A name that is empty after trimming raises
        ' error 30058.
        If Trim(variablename) = "" Then
            GetInformationValue = 0
            Throw New QDAPIException(30058, variablename)
        End If
        If Trim(variablename) = "" Then
            GetInformationValue = 0
            Throw New QDAPIException(30058, variablename)
        End If
        '************************************************
        '* Retrieve the value from the options in SQLITE*
        '************************************************
        Dim TheReader As SQLiteDataReader
        ' Files below version 275 are queried without the Profile column. From 275 on, the lookup
        ' is restricted to ProfileName.
        If LocalFileVersion < 275 Then
            'Added Profile for Var V7
            TheReader = GetReader("SELECT OptionNumber FROM GlobalOptions WHERE UPPER(OptionLabel) = '" & Trim(UCase(variablename)) & "'")
        Else
            TheReader = GetReader("SELECT OptionNumber FROM GlobalOptions WHERE Profile = '" + ProfileName.Replace("'", "''") + "' AND UPPER(OptionLabel) = '" & Trim(UCase(variablename)) & "'")
        End If
        ' With profile Sales and variable rate, the first query asks for Profile 'Sales' and label
        ' RATE. If that returns no rows, it falls back to the shared row with an empty Profile. An
        ' empty ProfileName never needs the fallback.
        If Not TheReader.HasRows And ProfileName <> "" And LocalFileVersion >= 275 Then
            'Try if the admin profile has the setting defined
            TheReader.Close()
            TheReader = GetReader("SELECT OptionNumber FROM GlobalOptions WHERE Profile = '' AND UPPER(OptionLabel) = '" & Trim(UCase(variablename)) & "'")
        End If
        ' Only the first matching row is read. When no row matches, the reader is closed and error
        ' 30059 is raised rather than returning a default.
        If TheReader.HasRows Then
            'Get value
            TheReader.Read()
            GetInformationValue = TheReader.GetDouble(TheReader.GetOrdinal("OptionNumber"))
            TheReader.Close()
        Else
            TheReader.Close()
            GetInformationValue = 0
            Throw New QDAPIException(30059, variablename)
        End If
    End Function
    ''' <summary>
    ''' Get the text of the information parameter
    ''' </summary>
    ''' <param name="variablename"></param>
    ''' <param name="UseProfile">Take into account the profile defined</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInformationText(ByVal variablename As String, Optional ByVal UseProfile As Boolean = False) As String
        ' Profile selection matches GetInformationValue: Admin, no profile, or UseProfile False
        ' all read the shared rows with an empty Profile.
        Dim ProfileName As String = ""
        If UseProfile AndAlso Me.UserProfile IsNot Nothing Then
            If Me.UserProfile.ProfileID <> "Admin" Then
                ProfileName = Me.UserProfile.ProfileID
            End If
        End If
        'Check the format of the variable name
        variablename = UCase(CommonFunctions.String2SQL(variablename, True))
        If Trim(variablename) = "" Then
            GetInformationText = ""
            Throw New QDAPIException(30058, variablename)
        End If
        '************************************************
        '* Retrieve the value from the options in SQLITE*
        '************************************************
        Dim TheReader As SQLiteDataReader
        ' The same version split and empty-profile fallback as GetInformationValue apply, but
        ' OptionText is read as a string.
        If LocalFileVersion < 275 Then
            'Added Profile for Var V7
            TheReader = GetReader("SELECT OptionText FROM GlobalOptions WHERE UPPER(OptionLabel) = '" & Trim(UCase(variablename)) & "'")
        Else
            TheReader = GetReader("SELECT OptionText FROM GlobalOptions WHERE Profile = '" + ProfileName.Replace("'", "''") + "' AND UPPER(OptionLabel) = '" & Trim(UCase(variablename)) & "'")
        End If
        If Not TheReader.HasRows And ProfileName <> "" And LocalFileVersion >= 275 Then
            'Try if the admin profile has the setting defined
            TheReader.Close()
            TheReader = GetReader("SELECT OptionText FROM GlobalOptions WHERE Profile = '' AND UPPER(OptionLabel) = '" & Trim(UCase(variablename)) & "'")
        End If
        If TheReader.HasRows Then
            'Get value
            TheReader.Read()
            GetInformationText = TheReader.GetString(TheReader.GetOrdinal("OptionText"))
            TheReader.Close()
        Else
            TheReader.Close()
            GetInformationText = ""
            Throw New QDAPIException(30059, variablename)
        End If
    End Function

    ''' <summary>
    ''' Write the value of a GlobalVariable
    ''' </summary>
    ''' <param name="variablename"></param>
    ''' <param name="valuetowrite"></param>
    ''' <param name="UseProfile"></param>
    ''' <param name="MarkAsToBeSaved"></param>
    ''' <remarks></remarks>
    Public Sub SetInformation(ByVal variablename As String, ByVal valuetowrite As Double, Optional ByVal texttowrite As String = "", Optional ByVal UseProfile As Boolean = False, Optional ByVal MarkAsToBeSaved As Boolean = True)
        ' ProfileName decides which row is updated or created. Without a user profile the write
        ' goes to the shared row with an empty Profile.
        Dim ProfileName As String = ""
        If UseProfile AndAlso Me.UserProfile IsNot Nothing Then
            If Me.UserProfile.ProfileID <> "Admin" Then
                ProfileName = Me.UserProfile.ProfileID
            End If
        End If

        ' While ProgressStatement is non-zero the call does nothing and raises no error, so the
        ' value is not written.
        If ProgressStatement <> 0 Then Exit Sub
        variablename = CommonFunctions.CaseTrim(variablename)

        ' Names beginning with # are private and can be written only while
        ' AllowWritingPrivateVariables is True. Empty names are rejected in the same test.
        ' Appending a space makes Left return a space rather than # for an empty name.
        If Not AllowWritingPrivateVariables AndAlso (Trim(variablename) = "" Or Microsoft.VisualBasic.Left(Trim(variablename) & " ", 1) = "#") Then
            Throw New QDAPIException(30058, variablename)
        End If

        ' Unless transactions are handled manually, CommitAndStartInternalTransaction is called
        ' before the write.
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("")
        End If

        ' This is an upsert: a count of matching labels chooses UPDATE or INSERT. Files below
        ' version 275 ignore Profile, and later files match on both Profile and label. The
        ' parameters are declared with sizes of 40 for label and profile and 4000 for text.
        If LocalFileVersion < 275 Then
            '**********************************************************
            ' If the variable exist, it is updated otherwise it is created
            '**********************************************************
            If GetCount("FROM GlobalOptions WHERE UPPER(OptionLabel) = '" & CommonFunctions.String2SQL(variablename, True) & "'") > 0 Then
                Dim myCmd As SQLiteCommand = New SQLiteCommand("UPDATE GlobalOptions SET OptionNumber=@OptNum, OptionText=@OptTxt WHERE UPPER(OptionLabel)=@OptLbl", EstimateConnection)
                Common.AddParameter2Cmd(myCmd, "@OptNum", DbType.Double, 8, valuetowrite)
                Common.AddParameter2Cmd(myCmd, "@OptTxt", DbType.String, 4000, texttowrite)
                Common.AddParameter2Cmd(myCmd, "@OptLbl", DbType.String, 40, CommonFunctions.CaseTrim(variablename))
                myCmd.ExecuteNonQuery()
                myCmd.Dispose()
            Else
                Dim myCmd As SQLiteCommand = New SQLiteCommand("INSERT INTO GlobalOptions (OptionNumber, OptionText, OptionLabel) VALUES (@OptNum, @OptTxt, @OptLbl)", EstimateConnection)
                Common.AddParameter2Cmd(myCmd, "@OptNum", DbType.Double, 8, valuetowrite)
                Common.AddParameter2Cmd(myCmd, "@OptTxt", DbType.String, 4000, texttowrite)
                Common.AddParameter2Cmd(myCmd, "@OptLbl", DbType.String, 40, CommonFunctions.CaseTrim(variablename))
                myCmd.ExecuteNonQuery()
                myCmd.Dispose()
            End If
        Else
            '**********************************************************
            ' If the variable exist, it is updated otherwise it is created
            '**********************************************************
            If GetCount("FROM GlobalOptions WHERE Profile = '" + ProfileName.Replace("'", "''") + "' AND UPPER(OptionLabel) = '" & CommonFunctions.String2SQL(variablename, True) & "'") > 0 Then
                Dim myCmd As SQLiteCommand = New SQLiteCommand("UPDATE GlobalOptions SET OptionNumber=@OptNum, OptionText=@OptTxt WHERE Profile = @Profile AND UPPER(OptionLabel)=@OptLbl", EstimateConnection)
                Common.AddParameter2Cmd(myCmd, "@OptNum", DbType.Double, 8, valuetowrite)
                Common.AddParameter2Cmd(myCmd, "@OptTxt", DbType.String, 4000, texttowrite)
                Common.AddParameter2Cmd(myCmd, "@OptLbl", DbType.String, 40, CommonFunctions.CaseTrim(variablename))
                Common.AddParameter2Cmd(myCmd, "@Profile", DbType.String, 40, ProfileName)
                myCmd.ExecuteNonQuery()
                myCmd.Dispose()
            Else
                Dim myCmd As SQLiteCommand = New SQLiteCommand("INSERT INTO GlobalOptions (OptionNumber, OptionText, OptionLabel, Profile) VALUES (@OptNum, @OptTxt, @OptLbl, @Profile)", EstimateConnection)
                Common.AddParameter2Cmd(myCmd, "@OptNum", DbType.Double, 8, valuetowrite)
                Common.AddParameter2Cmd(myCmd, "@OptTxt", DbType.String, 4000, texttowrite)
                Common.AddParameter2Cmd(myCmd, "@OptLbl", DbType.String, 40, CommonFunctions.CaseTrim(variablename))
                Common.AddParameter2Cmd(myCmd, "@Profile", DbType.String, 40, ProfileName)
                myCmd.ExecuteNonQuery()
                myCmd.Dispose()
            End If
        End If
        ' mustrecord is only ever set to True here, never cleared, so passing False leaves any
        ' earlier pending-save state as it is.
        If MarkAsToBeSaved Then
            mustrecord = True
        End If
    End Sub

#End Region

#Region "Roundings"
    ''' <summary>
    ''' Returns the Roundings member that SetRoundingLevels replaces.
    ''' </summary>
    Public Function GetRoundingLevels() As RoundingsStruc
        Return Roundings
    End Function
    Public Sub SetRoundingLevels(ByVal Roundings As RoundingsStruc)
        ' Both ProportionalRoundings arrays are indexed 0 to 9, so each must have at least ten
        ' entries. The Or operators evaluate every comparison. Nothing is written and no event is
        ' raised unless at least one field differs.
        If Not TransactionsAreManual Then
            CommitAndStartInternalTransaction("")
        End If
        'check if any value has changed
        If Me.Roundings.RoundingDecimalsInDetail <> Roundings.RoundingDecimalsInDetail Or _
            Me.Roundings.RoundingDecimalsInBoQ <> Roundings.RoundingDecimalsInBoQ Or _
            Me.Roundings.ShownDecimalsInDetail <> Roundings.ShownDecimalsInDetail Or _
            Me.Roundings.ShownDecimalsInBoQ <> Roundings.ShownDecimalsInBoQ Or _
            Me.Roundings.NoRoundInMinutes <> Roundings.NoRoundInMinutes Or _
            Me.Roundings.ProportionalRoundings(0) <> Roundings.ProportionalRoundings(0) Or _
            Me.Roundings.ProportionalRoundings(1) <> Roundings.ProportionalRoundings(1) Or _
            Me.Roundings.ProportionalRoundings(2) <> Roundings.ProportionalRoundings(2) Or _
            Me.Roundings.ProportionalRoundings(3) <> Roundings.ProportionalRoundings(3) Or _
            Me.Roundings.ProportionalRoundings(4) <> Roundings.ProportionalRoundings(4) Or _
            Me.Roundings.ProportionalRoundings(5) <> Roundings.ProportionalRoundings(5) Or _
            Me.Roundings.ProportionalRoundings(6) <> Roundings.ProportionalRoundings(6) Or _
            Me.Roundings.ProportionalRoundings(7) <> Roundings.ProportionalRoundings(7) Or _
            Me.Roundings.ProportionalRoundings(8) <> Roundings.ProportionalRoundings(8) Or _
            Me.Roundings.ProportionalRoundings(9) <> Roundings.ProportionalRoundings(9) Or _
            Me.Roundings.ProportionalRounding <> Roundings.ProportionalRounding Then


            'Mark as Recalc Needed
            MustRecalcDetailRows = True
            ' Changing any rounding marks the detail cost, selling values and BoQ as needing
            ' recalculation, and makes the calculation initialise again.
            MustRecalcDetailRowsSelling = True
            IsInitializedCalc = False
            SetBoQIsWrongFlags(True, "")

            'Modify Roundings
            Me.Roundings = Roundings
            'Write values to Variables
            AllowWritingPrivateVariables = True
            ' Each setting is stored as a # private variable, which is why
            ' AllowWritingPrivateVariables is raised around these calls. If ProgressStatement is
            ' non-zero, SetInformation skips the writes while Me.Roundings has already been
            ' replaced above.
            SetInformation("#RoundingDecInDetail#", Roundings.RoundingDecimalsInDetail, "", False, True)
            SetInformation("#RoundingDecInBoQ#", Roundings.RoundingDecimalsInBoQ, "", False, True)
            SetInformation("#NoRoundInMinutes#", Roundings.NoRoundInMinutes, "", False, True)
            SetInformation("#ShownDecimalsInDetail#", Roundings.ShownDecimalsInDetail, "", False, True)
            SetInformation("#ShownDecimalsInBoQ#", Roundings.ShownDecimalsInBoQ, "", False, True)
            SetInformation("#ProportionalRounding#", Roundings.ProportionalRounding, "", False, True)
            Dim tmpProp As String = ""
            ' The array is written as text joined with commas. For example, 1, 2 and 0.5 build
            ' 1,2,0.5, and Trim removes the trailing comma to give 1,2,0.5, which is stored with a
            ' number of 0.
            For I As Integer = 0 To UBound(Roundings.ProportionalRoundings)
                tmpProp &= Roundings.ProportionalRoundings(I).ToString & ","
            Next
            tmpProp = tmpProp.Trim(","c)
            SetInformation("#ProportionalRoundings#", 0, tmpProp, False, True)
            SetInformation("#ProportionalRoundingsNew#", -1, "", False, True)
            ' The flag is lowered again so that ordinary SetInformation callers still cannot write
            ' # variables.
            AllowWritingPrivateVariables = False

            mustrecord = True
            'Raising an event so that the BOQ is repainted
            RaiseDbaseChangedEvent(WhatIsChanged.UndefinedData, "", 0)
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Copy an item to memory so that it can be pasted later with PasteBranch
    ''' </summary>
    ''' <param name="TaskIndex">Task to be paste to root</param>
    ''' <remarks></remarks>
    Public Sub CopyBranch(ByVal TaskIndex As String)

        ' Copying to the buffer is supported only in these two usage modes. DLL usage raises error
        ' 30217, and any other mode returns without doing anything.
        If Common.UsageOfAPI = Global.QDAPI.Common.Usage.DirectQDV OrElse Common.UsageOfAPI = Global.QDAPI.Common.Usage.WebController Then
            CopyToBufferFromBoq(TaskIndex, 0, False, Me, False)
        ElseIf Common.UsageOfAPI = Global.QDAPI.Common.Usage.DLL Then

            Throw New QDAPIException(30217)
        End If


    End Sub

#End Region

#End Region
End Class
End Namespace

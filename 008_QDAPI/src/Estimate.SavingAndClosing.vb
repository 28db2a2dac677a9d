Imports System.Linq
Imports System.IO
Imports LorsaTro.Data
Imports Microsoft.VisualBasic.FileIO
Imports KS.FileSystem.Files
Imports System.Xml.Serialization
Imports System.Threading
Imports System.Data.SQLite
Imports GemBox.Document
Imports LorsaTro.Common
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports sws = SpreadsheetGear.Windows.Forms
Imports sw = SpreadsheetGear
Imports ChilkatDotNet4
Imports System.Data.Common
Imports System.Transactions
Imports Qdv.UserApi.User
Imports LorsaTro.Common.CommonFunctions
Imports GembBoxWorkbook = GemBox.Spreadsheet.ExcelFile
Imports GembBoxWorkbooks = GemBox.Spreadsheet.ExcelFileCollection
Imports GembBoxcells = GemBox.Spreadsheet.ExcelCell
Imports Qdv.UserApi
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports General2
Imports Qdv.CommonApi.General2Api
Imports System.Net.Mail

Namespace QDAPI
Partial Public Class Estimate
    Implements IDisposable
    ''' <summary>
    ''' Has no Set in this file; SaveEstimate stores it under
    ''' "#MustComputeAllWBSVariablesWorkbooks#" whatever its value.
    ''' </summary>
    Private _MustComputeAllWBSVariablesWorkbooks As Boolean

    ''' <summary>
    ''' Returns True only when the full save succeeds. Failures after the integrity check either
    ''' throw QDAPIException or show a message and return False. In every case the cache connection
    ''' is reopened before returning.
    ''' </summary>
    Public Function SaveEstimate(ByVal estimatefullpath As String, ByVal overwrite As Boolean, Optional ByVal StoreAlsoblobs As Boolean = True)

        ' These copies are taken before StoreBlobs, AnalyzeEstimate and Initialize run, and the
        ' Finally block puts them back. The report flags therefore keep their pre-save values
        ' whatever those calls do.
        Dim MustRepaintReportold As Boolean = MustRepaintReport
        Dim MustRecalcReportold As Boolean = MustRecalcReport

        Try
            SaveEstimate = False

            ' With StoreAlsoblobs False the blob store step is skipped and only the database is
            ' saved.
            If StoreAlsoblobs Then
                StoreBlobs(True, True, True)
            End If

            ' Enabled just for the block of "#...#" SetInformation calls and switched off again
            ' before AnalyzeEstimate.
            AllowWritingPrivateVariables = True

            ' Each flag that is False is written as 0; a flag that is still True is not written
            ' here, so the value already stored for it stays as it is.
            If Not Me.MustRecalcAllBoQRows Then
                SetInformation("#MustRecalcAllBoQRows#", 0, "", False, False)
            End If

            If Not Me.MustRecalcAllDetailRows Then
                SetInformation("#MustRecalcAllDetailRows#", 0, "", False, False)
            End If

            If Not Me.MustRecalcPLDetails1 Then
                SetInformation("#MustRecalcPLDetails1#", 0, "", False, False)
            End If

            If Not Me.MustRecalcAllDetailRowsSelling Then
                SetInformation("#MustRecalcAllDetailRowsSelling#", 0, "", False, False)
            End If

            If Not Me.MustRecalcEmbeddedWorkbooks Then
                SetInformation("#MustRecalcEmbeddedWorkbooks#", 0, "", False, False)
            End If

            If Not Me.MightNeedRecalcAllDetailRows Then
                SetInformation("#MightNeedRecalcAllDetailRows#", 0, "", False, False)
            End If

            If Not Me.MightNeedRecalcAllDetailRowsSelling Then
                SetInformation("#MightNeedRecalcAllDetailRowsSelling#", 0, "", False, False)
            End If

            If Not Me.MustReloadOverheadCosts Then
                SetInformation("#MustReloadOverheadCosts#", 0, "", False, False)
            End If

            If Not Me.MustReloadOverheadSelling Then
                SetInformation("#MustReloadOverheadSelling#", 0, "", False, False)
            End If

            ' This property is stored under the key "#MustReFreshCashCurve#", not a key matching
            ' its own name.
            If Not Me.MustReFreshCashDataSheets Then

                SetInformation("#MustReFreshCashCurve#", 0, "", False, False)
            End If

            If Not Me.MustReFreshPlannerSheet Then
                SetInformation("#MustReFreshPlannerSheet#", 0, "", False, False)
            End If

            If Not Me.MustRefreshTimeFrameDetails Then
                SetInformation("#MustRefreshTimeFrameDetails#", 0, "", False, False)
            End If

            If Not Me.MustReFreshCustomerBoQ Then
                SetInformation("#MustReFreshCustomerBoQ#", 0, "", False, False)
            End If

            If Not Me.MustReFreshGantt Then
                SetInformation("#MustReFreshGantt#", 0, "", False, False)
            End If

            If Not Me.MustCheckKindsAndCurrencies Then
                SetInformation("#MustCheckKindsAndCurrencies#", 0, "", False, False)
            End If

            ' Uses the values captured on entry, not the current properties.
            If Not MustRepaintReportold Then
                SetInformation("#MustRepaintReport#", 0, "", False, False)
            End If

            If Not MustRecalcReportold Then
                SetInformation("#MustRecalcReport#", 0, "", False, False)
            End If

            ' Unlike the flags above, these two are written whether True or False.
            SetInformation("#MustReindex#", Me._MustReindex, "", False, False)
            SetInformation("#MustComputeAllWBSVariablesWorkbooks#", Me._MustComputeAllWBSVariablesWorkbooks, "", False, False)

            AllowWritingPrivateVariables = False

            AnalyzeEstimate()

            Dim RealnameChanged As Boolean = False


            Dim TheSavedEstimateName As String = ""


            ' When saving is disabled the target is RealName, so a save-as path passed in is
            ' ignored.
            If Common.DontSaveEstimates Then
                TheSavedEstimateName = RealName
            Else

                ' A non-empty path that differs from RealName after CaseTrim counts as a save-as.
                If estimatefullpath <> "" And CaseTrim(estimatefullpath) <> CaseTrim(RealName) Then
                    ' a saveas, make true the corresponding dependencies

                    TheSavedEstimateName = estimatefullpath

                    RealnameChanged = True

                Else
                    TheSavedEstimateName = RealName
                End If

            End If

            ' A target with the expanded extension is redirected to the zipped one in the same
            ' folder, e.g. "D:\Est\Job." & ExpandedExtension becomes "D:\Est\Job." &
            ' ZippedExtension, and mustrecord is set.
            If CaseTrim(Path.GetExtension(TheSavedEstimateName)) = "." & CaseTrim(ExpandedExtension) Then
                TheSavedEstimateName = Path.GetDirectoryName(TheSavedEstimateName) & "\" & Path.GetFileNameWithoutExtension(TheSavedEstimateName) & "." & ZippedExtension
                mustrecord = True
            End If

            ' After the redirect above, any target without the zipped extension is rejected before
            ' any file is touched.
            If CaseTrim(Path.GetExtension(TheSavedEstimateName)) <> "." & CaseTrim(ZippedExtension) Then

                Throw New QDAPIException(30010, "")

            End If

            ' Reopening on NameInCache makes the integrity check below run against the cache file
            ' itself.
            CloseConnection()

            OpenTheEstimateConnection(Me.NameInCache)

            'operate a quick check before saving estimate:
            '============================================

            Dim myCommand10 As SQLiteCommand = New SQLiteCommand("Pragma Quick_check", Me.EstimateConnection)

            Dim da As SQLiteDataAdapter = New SQLiteDataAdapter(myCommand10)

            Dim mydatatable As DataTable = New DataTable

            da.Fill(mydatatable)

            myCommand10.Dispose()
            da.Dispose()

            ' A healthy SQLite database answers quick_check with exactly one row reading "ok";
            ' anything else is treated as corruption, and the function returns False without
            ' writing any file.
            If mydatatable.Rows.Count <> 1 OrElse mydatatable.Rows(0).Item(0).ToString.ToLower <> "ok" Then

                Common.MyMsgBoxForAPI(My.Resources.Resources.EstimateIsCorrupted, MsgBoxStyle.Critical, My.Resources.Resources.ErrorSimple, Nothing)
                Initialize(False)

                Exit Function
            End If

            ' Closed so the cache file can be copied and compressed with no open connection.
            CloseConnection()

            Dim newfullname As String = ""

            ' For a save-as the cache is duplicated under a new cache name. That copy is what gets
            ' compressed, and it becomes NameInCache once the save succeeds.
            If RealnameChanged Then

                newfullname = API.GetNewNameForCache(TheSavedEstimateName)

                If File.Exists(newfullname) Then
                    Try
                        My.Computer.FileSystem.DeleteFile(newfullname)
                    Catch ex As Exception
                        OpenTheEstimateConnection(Me.NameInCache)
                        Initialize(False)
                        Throw New QDAPIException(30170, ex)
                    End Try
                End If

                Try
                    My.Computer.FileSystem.CopyFile(Me.NameInCache, newfullname, True)
                Catch ex As Exception
                    OpenTheEstimateConnection(Me.NameInCache)
                    Initialize(False)
                    Throw New QDAPIException(30169, ex)
                End Try

            End If

            ' Left(..., Len - 4) drops a dot plus a three-character extension. For example,
            ' "Job.abc" becomes "Job [Saved 05-03-2024 14.20.00].qdv" in TheLastSavedDir, so
            ' each save leaves a time-stamped backup.
            Dim zipFullname As String = MyAPI.TheLastSavedDir & CommonFunctions.GetFile(Left(TheSavedEstimateName, Len(TheSavedEstimateName) - 4) & " [" & My.Resources.Resources.Saved & " " & Format(Now, "dd-MM-yyyy HH.mm.ss") & "].qdv")
            ' The backup's copy placed in the target's own folder, so the final step is a rename
            ' within that folder.
            Dim ZipShortName As String

            ' A backup already present under the same time-stamped name is removed first; if that
            ' fails, the save throws.
            If File.Exists(zipFullname) Then

                Try
                    My.Computer.FileSystem.DeleteFile(zipFullname)
                Catch ex As Exception
                    OpenTheEstimateConnection(Me.NameInCache)
                    Initialize(False)
                    Throw New QDAPIException(30029, ex)
                End Try

            End If

            ' CompressFiles signals failure with -1. The source is the cache for a plain save and
            ' the new cache copy for a save-as.
            If MyAPI.CompressFiles(IIf(RealnameChanged = False, Me.NameInCache, newfullname), zipFullname, "", Me.PassWord, True, True) = -1 Then
                OpenTheEstimateConnection(Me.NameInCache)
                Initialize(False)
                Throw New QDAPIException(30028)
            End If

            If Not File.Exists(zipFullname) Then
                OpenTheEstimateConnection(Me.NameInCache)
                Initialize(False)
                Throw New QDAPIException(30028)
            End If

            ' A backup that fails CheckQDVFile is deleted (errors ignored) and the save throws
            ' 30028.
            If Not CheckQDVFile(zipFullname, True) Then
                Try
                    File.Delete(zipFullname)
                Catch exd As Exception

                End Try
                OpenTheEstimateConnection(Me.NameInCache)
                Initialize(False)
                Throw New QDAPIException(30028)
            End If

            ' Combines the target folder with the backup's time-stamped file name.
            ZipShortName = CommonFunctions.GetPath(TheSavedEstimateName) & CommonFunctions.GetFile(zipFullname)

            If ZipShortName.Length >= 260 Then 'server path is not normally more than 260 characters
                Dim maxPath As Integer = 255 - CommonFunctions.GetPath(TheSavedEstimateName).Length
                Dim GuidString As String = System.Guid.NewGuid.ToString.Replace("-", "")

                ' Example: with a 240-character folder, maxPath is 15, so the name is the first 15
                ' of the 32 GUID hex digits plus ".qdv"; with a 200-character folder, maxPath is
                ' 55 and the whole GUID is used.
                If GuidString.Length < maxPath Then
                    ZipShortName = CommonFunctions.GetPath(TheSavedEstimateName) & GuidString
                Else
                    ZipShortName = CommonFunctions.GetPath(TheSavedEstimateName) & GuidString.Substring(0, maxPath)
                End If

                ZipShortName += ".qdv"

            End If

            ' When TheLastSavedDir is the target folder and the name was not shortened, the backup
            ' already sits at ZipShortName and no copy is made.
            If zipFullname <> ZipShortName Then
                Try
                    My.Computer.FileSystem.CopyFile(zipFullname, ZipShortName, True)
                Catch ex As Exception
                    OpenTheEstimateConnection(Me.NameInCache)
                    Initialize(False)
                    Throw New QDAPIException(30030, ex)
                End Try
            End If

            Dim Ix As Integer

            ' Waits up to five times, 100 ms apart, for the staged copy to appear. The first pass
            ' that finds it does the swap and then leaves the loop, leaves the function or throws,
            ' so only a missing file causes another pass.
            For Ix = 1 To 5
                If File.Exists(ZipShortName) Then


                    Try
                        ' The staged copy is verified again. On failure it is deleted and the
                        ' function returns False with no message.
                        If Not CheckQDVFile(ZipShortName, False) Then
                            Try
                                File.Delete(ZipShortName)
                            Catch exd As Exception

                            End Try

                            OpenTheEstimateConnection(Me.NameInCache)
                            Initialize(False)
                            Exit Function
                        End If

                        ' The staged length is kept to check, after the rename, that the file now
                        ' at the target is this one.
                        Dim fi As New IO.FileInfo(ZipShortName)
                        Dim ZipLength As Integer = fi.Length

                        ' The lock is dropped so the old target can be deleted, and restored on
                        ' the new file below if it was held.
                        Dim wasFileLocked As Boolean = FileLocked
                        UnLockTheFile()
                        LorsaTro.Common.CommonUtility.SafeDeleteFile(TheSavedEstimateName, False)

                        Dim n As Integer

                        ' Polls up to five times, 100 ms apart, for the old target to disappear.
                        ' If it is still there on every pass, the loop ends with n = 6, which the
                        ' next test catches.
                        For n = 1 To 5

                            If File.Exists(TheSavedEstimateName) = False Then
                                Exit For
                            End If

                            System.Threading.Thread.Sleep(100)

                        Next

                        If n > 5 Then

                            OpenTheEstimateConnection(Me.NameInCache)
                            Initialize(False)

                            Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotDeleteEstimate, ZipShortName, TheSavedEstimateName), MsgBoxStyle.Exclamation, "", Nothing)
                            Exit Function

                        End If

                        Try
                            ' RenameFile takes only a file name, so the staged copy becomes the
                            ' target in the same folder.
                            My.Computer.FileSystem.RenameFile(ZipShortName, CommonFunctions.GetFile(TheSavedEstimateName))
                        Catch ex As Exception

                            OpenTheEstimateConnection(Me.NameInCache)
                            Initialize(False)

                            Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.YourEstimateCannotBeRenamed, ZipShortName), MsgBoxStyle.Exclamation, "", Nothing)
                            Exit Function


                        End Try

                        ' Gives the renamed file up to five 100 ms polls to show up before its
                        ' existence and length are checked.
                        For n = 1 To 5

                            If File.Exists(TheSavedEstimateName) Then
                                Exit For
                            End If

                            System.Threading.Thread.Sleep(100)

                        Next

                        If Not File.Exists(TheSavedEstimateName) Then
                            Common.MyMsgBoxForAPI(My.Resources.Resources.AfterRenameFileNotExist, MsgBoxStyle.Critical, My.Resources.Resources.ErrorSimple, Nothing)
                            OpenTheEstimateConnection(Me.NameInCache)
                            Initialize(False)
                            Exit Function
                        End If

                        Dim fi2 As New IO.FileInfo(TheSavedEstimateName)

                        ' A length that differs from the checked zip means the file at the target
                        ' path is not the backup that passed CheckQDVFile.
                        If fi2.Length <> ZipLength Then
                            Common.MyMsgBoxForAPI(My.Resources.Resources.AfterRenameFileLength, MsgBoxStyle.Critical, My.Resources.Resources.ErrorSimple, Nothing)
                            OpenTheEstimateConnection(Me.NameInCache)
                            Initialize(False)
                            Exit Function
                        End If

                        If wasFileLocked Then

                            LockTheFile(TheSavedEstimateName)

                        End If

                        ' After a save-as, the lock and the lck file move from the old RealName to
                        ' the new one. NameInCache switches to the cache copy that was compressed.
                        If RealnameChanged Then

                            UnLockTheFile()
                            CommonFunctions.RemoveLckFile(RealName)

                            RealName = TheSavedEstimateName
                            Me.NameInCache = newfullname

                            CommonFunctions.CreateLckFile(RealName, Me.NameInCache)
                            LockTheFile(RealName)

                        End If

                        Exit For

                    Catch ex As Exception
                        ' Any unexpected error during the swap reopens the old cache and is
                        ' rethrown as 30030.
                        OpenTheEstimateConnection(Me.NameInCache)
                        Initialize(False)
                        Throw New QDAPIException(30030, ex)
                    End Try

                End If

                ' Reached only when ZipShortName did not exist yet on this pass.
                System.Threading.Thread.Sleep(100)

            Next

            ' Ix is 6 only when all five passes found no staged copy.
            If Ix > 5 Then

                OpenTheEstimateConnection(Me.NameInCache)
                Initialize(False)

                Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.CannotCopyEstimate, zipFullname, ZipShortName), MsgBoxStyle.Exclamation, "", Nothing)
                Exit Function

            End If

            ' On success the (possibly new) cache is reopened and reloaded, and mustrecord is
            ' cleared.
            OpenTheEstimateConnection(Me.NameInCache)

            Initialize(False)

            mustrecord = False

            ' Cleanup runs on its own thread so trimming the folders does not delay the return.
            Dim cleanupth As New Thread(AddressOf CleanupThread)
            cleanupth.Name = "CleanupThread"
            cleanupth.Start()

            SaveEstimate = True

        Finally
            ' On any exit that left EstimateConnection Nothing, the cache is reopened; the report
            ' flags are restored on every exit.
            If Me.EstimateConnection Is Nothing Then
                OpenTheEstimateConnection(Me.NameInCache)
                Initialize(False)
            End If
            MustRepaintReport = MustRepaintReportold
            MustRecalcReport = MustRecalcReportold
        End Try

    End Function

    ''' <summary>
    ''' Trims TheLastSavedDir and TheCacheDiskDir to at most GetMaxNumberOfFileInCache files each,
    ''' deleting temp files first and then the oldest by last write time.
    ''' </summary>
    Private Sub CleanupThread()
        ' A Static local in an instance method is kept per Estimate instance, so this only skips a
        ' run that overlaps another run on the same estimate.
        Static working As Boolean

        If working Then 'function is not reentrant
            Exit Sub
        End If

        working = True

        Try
            GC.Collect()

            Dim directorylist() As String = {MyAPI.TheLastSavedDir, MyAPI.TheCacheDiskDir}

            Dim maxfilesincache As Integer = Common.GetMaxNumberOfFileInCache

            Dim unlimited As Boolean = False

            ' 9999 marks unlimited. Even then, the comparison below still trims anything over 9999
            ' files.
            If maxfilesincache = 9999 Then
                unlimited = True
            End If

            For Each onedir In directorylist
                Dim di As DirectoryInfo = New DirectoryInfo(onedir)
                Dim filesincache() As FileInfo = di.GetFiles()

                ' In unlimited mode under Main usage, more than 1000 files triggers a warning and
                ' ends the whole run, so the remaining folder is not processed.
                If unlimited And filesincache.Length > 1000 And Common.UsageOfAPI = Common.Usage.Main Then
                    Common.MsgBox(String.Format(My.Resources.Resources.TooManyFilesInCache, vbCrLf), MsgBoxStyle.Exclamation, My.Resources.Resources.TooManyFilesInCacheTitle, Nothing)
                    Exit Sub
                End If

                If filesincache.Length > maxfilesincache Then
                    ' Keys sort ascending, and the entries with the lowest keys are deleted.
                    Dim mysortedlist As New SortedList(Of Double, String)
                    Dim ix As Integer = 0

                    For Each fileincache As FileInfo In filesincache
                        ' Files named "QDVtemp_" get their index (0, 1, 2…) as key. That is far
                        ' below the OADate of any recent write time (tens of thousands), so they
                        ' are deleted first.
                        If fileincache.Name.StartsWith("QDVtemp_") Then
                            mysortedlist.Add(ix, fileincache.FullName)
                        Else
                            Dim key As Double = fileincache.LastWriteTime.ToOADate
                            If mysortedlist.ContainsKey(key) = False Then
                                mysortedlist.Add(key, fileincache.FullName)
                            Else
                                ' Same write time as another file: the key is nudged by 1e-6 times
                                ' the index. If that key is also taken, the file is left out of
                                ' the list and is not deleted this run.
                                key = key + 1.0E-06 * ix
                                If mysortedlist.ContainsKey(key) = False Then
                                    mysortedlist.Add(key, fileincache.FullName)
                                End If
                            End If
                        End If
                        ix += 1
                    Next

                    ' Deletes indices 0 through Count minus the limit. For example, 12 entries
                    ' with a limit of 10 delete indices 0 to 2, three files, leaving nine; delete
                    ' errors are ignored.
                    For ix = 0 To mysortedlist.Count - maxfilesincache
                        Try
                            File.Delete(mysortedlist.Values(ix))
                        Catch ex2 As Exception

                        End Try
                    Next

                End If
            Next

        Finally
            working = False
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the database attached as SourceBuffer with NewBufferFile. An empty name only
    ''' detaches, which is how CloseEstimate uses it.
    ''' </summary>
    Public Sub AssignBuffer(ByVal NewBufferFile As String)

        ' Outside Main usage, or when saving is disabled, nothing is attached or detached.
        If Common.DontSaveEstimates = False AndAlso Common.UsageOfAPI = Common.Usage.Main Then

            Dim myCommand As SQLiteCommand = Me.GetNewCommand

            Try
                Me.SQLiteExecNonQuery("DETACH SourceBuffer", myCommand)
            Catch

            End Try

            Try
                Me.SQLiteExecNonQuery("PRAGMA SourceBuffer.journal_mode=delete;", myCommand)
            Catch


            End Try

            Try

                If Trim(NewBufferFile) <> "" Then
                    ' Embedded double quotes are doubled so the path stays one quoted token. The
                    ' attached file uses an in-memory journal.
                    Me.SQLiteExecNonQuery("ATTACH " & """" & NewBufferFile.Replace("""", """""") & """" & " AS SourceBuffer;" & "PRAGMA SourceBuffer.journal_mode=memory;", myCommand)
                End If

            Catch ex2 As Exception
                ' If the file cannot be attached, the user is asked. Yes deletes the file and then
                ' exits the application; No (the default) exits directly.
                If Common.MyMsgBoxForAPI(String.Format(My.Resources.Resources.DammagedGlossaryFile, NewBufferFile, vbCrLf), MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, My.Resources.Resources.DammagedGlossaryTitle, MsgBoxResult.No) = MsgBoxResult.Yes Then
                    Try
                        File.Delete(NewBufferFile)
                        Application.Exit()
                    Catch
                    End Try
                Else
                    Application.Exit()
                End If

            End Try

            myCommand.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' The order matters: custom DLL objects are released, attached buffers are detached and the
    ''' connection is closed before the cache file is compressed or deleted. The lock, the lck file
    ''' and the collection entry are removed last.
    ''' </summary>
    Public Sub CloseEstimate()
        ' try to release the custom articles dll:
        If (Common.CustomArticlesImageObject Is Nothing) = False Then
            Try
                Common.CustomArticlesImageObject.CloseConnection()
            Catch ex As Exception
                Common.MyMsgBoxForAPI("Unhandled error in 'CloseConnection' in Custom_Articles.dll!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "", Nothing)
            End Try
        End If
        ' try to release the custom functions dll:
        If (Common.CustomFunctionsImageObject Is Nothing) = False Then
            Try
                Common.CustomFunctionsImageObject.CalledOnClose()
            Catch ex As Exception
                Common.MyMsgBoxForAPI("Unhandled error in 'CalledOnClose' in Custom_Functions.dll!" & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "", Nothing)
            End Try
        End If

        ' Detaches SourceBuffer when AssignBuffer's conditions hold.
        Me.AssignBuffer("")

        Dim myCommand As SQLiteCommand = Me.GetNewCommand

        Try
            Me.SQLiteExecNonQuery("DETACH UndoRedoBuffer", myCommand)
        Catch ex2 As Exception

        End Try

        Try
            Me.SQLiteExecNonQuery("PRAGMA UndoRedoBuffer.journal_mode=delete;", myCommand)
        Catch ex2 As Exception

        End Try

        myCommand.Dispose()

        CloseConnection()

        ' A closing copy is made only on the first close without a save. SaveAndClose is set
        ' before compressing, so a repeated call skips this block.
        If SaveAndClose = False Then

            ' Left(..., Len - 4) drops a dot and a three-character extension. For example,
            ' "Job.abc" becomes "Job [Closed 05-03-2024 14.20.00].qdv" in the cache folder.
            Dim finalCopy As String = MyAPI.TheCacheDiskDir & Left(CommonFunctions.GetFile(RealName), Len(CommonFunctions.GetFile(RealName)) - 4) & " [" & My.Resources.Resources.Closed & " " & Format(Now, "dd-MM-yyyy HH.mm.ss") & "].qdv"

            SaveAndClose = True

            Dim TempPath As String = System.IO.Path.GetTempPath.ToLower()

            ' No closing copy is kept for an estimate whose RealName lies under the system temp
            ' folder (case-insensitive match).
            If RealName.ToLower().Contains(TempPath) = False Then
                ' On compression failure the partial copy is deleted and the sub returns early.
                ' The cache file, lock, lck file and collection entry then stay in place.
                If MyAPI.CompressFiles(Me.NameInCache, finalCopy, "", Me.PassWord, False, False) = -1 Then
                    Try
                        My.Computer.FileSystem.DeleteFile(finalCopy)
                    Catch ex2 As Exception

                    End Try

                    Exit Sub
                End If
            End If

        End If

        Try
            ' Errors deleting the cache file are ignored, and closing continues.
            My.Computer.FileSystem.DeleteFile(Me.NameInCache)
        Catch

        End Try

        ' Releases the lock and removes the lck file created for RealName.
        UnLockTheFile()
        CommonFunctions.RemoveLckFile(Me.RealName)

        ' Removes this estimate from the API's collection only if its key is still present.
        If (Me.API IsNot Nothing) Then
            If (Me.API.Estimates Is Nothing) = False AndAlso Me.API.Estimates.Contains(Me.TheKeyInCollection) Then
                Me.API.Estimates.Remove(Me.TheKeyInCollection)
            End If
        End If

        Dim cleanupth As New Thread(AddressOf CleanupThread)
        cleanupth.Name = "CleanupThread"
        cleanupth.Start()

    End Sub

    ''' <summary>
    ''' Opens a cache file and derives from its Minutes column map the mustHandle flags that later
    ''' processing reads.
    ''' </summary>
    Friend Sub OpenLocalEstimate(ByVal DotDevFullpath As String)

        OpenTheEstimateConnection(DotDevFullpath)

        ' Each Check method below reads this map, sets its flags and returns an error text or "".
        VarColsMinutes = GetColumnDefinitionMap(View.Minutes, False, "")

        Dim AllocationColError As String = CheckMustHandleAllocateOverheadAmount(VarColsMinutes)
        Dim mustHandleFormulaOnQuantityError As String = CheckMustHandleFormulaOnQuantity(VarColsMinutes)
        Dim mustHandleThroughPutError As String = CheckMustHandleThroughPut(VarColsMinutes)

        ' Non-empty messages are joined with a blank line between them. For example, an allocation
        ' error and a throughput error give "A" + two line breaks + "T".
        Dim errmess As String = AllocationColError

        If mustHandleFormulaOnQuantityError <> "" Then
            If errmess = "" Then
                errmess = mustHandleFormulaOnQuantityError
            Else
                errmess = errmess & vbCrLf & vbCrLf & mustHandleFormulaOnQuantityError

            End If

        End If

        If mustHandleThroughPutError <> "" Then
            If errmess = "" Then
                errmess = mustHandleThroughPutError
            Else
                errmess = errmess & vbCrLf & vbCrLf & mustHandleThroughPutError
            End If
        End If

        ' One message box shows all column errors; opening continues after it.
        If AllocationColError <> "" OrElse mustHandleFormulaOnQuantityError <> "" OrElse mustHandleThroughPutError <> "" Then
            Common.MsgBox(errmess, MsgBoxStyle.Exclamation, "", Nothing)
        End If

        ' CheckmustHandleWorkbookWrittingToWBSVariables reads mustHandleFormulaOnQuantity, so it
        ' has to run after CheckMustHandleFormulaOnQuantity above.
        OpenAndReadWBSWorkbook()
        CheckmustHandleWorkbookWrittingToWBSVariables()
        CheckIfProgressStatement()
        TransactionsAreManual = False
        RollBackInfo = ""

    End Sub

    ''' <summary>
    ''' Sets mustHandleWorkbookWrittingToWBSVariables only when formula-on-quantity is handled and a
    ''' WBS column has the ID "_VariablesWorkbook", compared case-insensitively.
    ''' </summary>
    Public Sub CheckmustHandleWorkbookWrittingToWBSVariables()

        mustHandleWorkbookWrittingToWBSVariables = False

        ' When the flag is False, the WBS column definitions are not loaded.
        If mustHandleFormulaOnQuantity AndAlso mustHandleFormulaOnQuantity Then
            Dim columnswbsdico As Dictionary(Of Integer, Common.ColumnsWBS) = Me.GetColumnDefinitionWBS()
            For Each WBScol As Common.ColumnsWBS In columnswbsdico.Values
                If WBScol.ColumnID.ToUpper = "_VariablesWorkbook".ToUpper Then
                    mustHandleWorkbookWrittingToWBSVariables = True
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Sets the throughput flags from which Minutes columns exist and returns "" or a message
    ''' describing an invalid combination.
    ''' </summary>
    Public Function CheckMustHandleThroughPut(ByVal ColsMinutes As Dictionary(Of String, ColumnDefiner)) As String

        ' All four flags are reset so the result depends only on the given map.
        mustHandleThroughPut = False
        mustHandleUnitsOfThroughPut = False
        mustHandleQuantityFactor = False
        mustHandleLocalThroughput = False

        If ColsMinutes.ContainsKey("THROUGHPUT_PACE") Then
            mustHandleThroughPut = True
            If ColsMinutes.ContainsKey("UNITSOFTHROUGHPUT") Then
                mustHandleUnitsOfThroughPut = True
            End If
        End If

        If ColsMinutes.ContainsKey("QUANTITY_FACTOR") Then
            mustHandleQuantityFactor = True
            If ColsMinutes.ContainsKey("QUANTITY_FACTOR") Then
                mustHandleQuantityFactor = True
            End If
        End If


        If ColsMinutes.ContainsKey("LOCAL_THROUGHPUT") Then
            mustHandleLocalThroughput = True
            If ColsMinutes.ContainsKey("UNITSOFTHROUGHPUT") Then
                mustHandleUnitsOfThroughPut = True
            End If
        End If

        ' LOCAL_THROUGHPUT needs THROUGHPUT_PACE. Without it, the local flag is cleared and a
        ' message is returned. mustHandleUnitsOfThroughPut can still be True here when
        ' UNITSOFTHROUGHPUT is present.
        If mustHandleLocalThroughput AndAlso mustHandleThroughPut = False Then
            mustHandleLocalThroughput = False
            Return My.Resources.Resources.LocalThroughputAloneHasNoMeaning
        End If

        ' UNITSOFTHROUGHPUT with neither throughput column is reported. QUANTITY_FACTOR is handled
        ' on its own and never causes a message.
        If mustHandleLocalThroughput = False AndAlso mustHandleThroughPut = False AndAlso ColsMinutes.ContainsKey("UNITSOFTHROUGHPUT") Then
            Return My.Resources.Resources.CannotHaveUnitsOfThroughput
        End If

        Return ""

    End Function

    ''' <summary>
    ''' PERCENT_TO_ALLOCATE_TO_WBS and EXTRA_COSTS_TO_ALLOCATE_TO_WBS must both be present. Only
    ''' then is the allocation flag set; either one alone returns its own message and leaves the
    ''' flag False.
    ''' </summary>
    Public Function CheckMustHandleAllocateOverheadAmount(ByVal ColsMinutes As Dictionary(Of String, ColumnDefiner)) As String

        mustAllocateWBSColumnToWBSSellingPrices = False

        ' With both columns present, the flag is set and "" is returned.
        If ColsMinutes.ContainsKey("PERCENT_TO_ALLOCATE_TO_WBS") Then
            If ColsMinutes.ContainsKey("EXTRA_COSTS_TO_ALLOCATE_TO_WBS") = False Then
                Return My.Resources.Resources.ColumnPERCENTRequiresMore
            End If
            mustAllocateWBSColumnToWBSSellingPrices = True
        Else
            If ColsMinutes.ContainsKey("EXTRA_COSTS_TO_ALLOCATE_TO_WBS") AndAlso ColsMinutes.ContainsKey("PERCENT_TO_ALLOCATE_TO_WBS") = False Then
                Return My.Resources.Resources.ColumEXTRACOSTSRequiresMore
            End If
        End If

        Return ""

    End Function

End Class
End Namespace

' Wraps the Chilkat Zip component to compress files, expand archives, check their integrity and
' tell whether they are encrypted, and declares the enums, structures and settings classes used
' across the Common class. Each zip routine follows the same steps: create a Chilkat.Zip, point
' TempDir at a temporary folder, unlock the component, open or create the archive, work on its
' entries, then close and dispose it. CompressFiles2 checks every archive it writes by calling
' CheckZipIntegrityInternal. The instance methods ExpandFile and CheckZipIntegrity forward to
' shared variants and pass the instance's TempDirectory. When a caller asks for a local copy, the
' archive is staged in a temporary file that a Finally block deletes, and EntryStaysInFolder skips
' entries whose names would resolve outside the destination folder.
Option Explicit On
Imports System.Drawing.Printing
Imports System.IO


Namespace QDAPI
Partial Public Class Common

#Region "Definitions with Constant Meaning over all Versions"

#Region "Define some values for Debuganalyse"


#End Region
#End Region

#Region "Files Handling"

    ''' <summary>
    ''' Compress files to a ZIP file
    ''' </summary>
    ''' <param name="filesToCompress">
    ''' Should be a full qualified path.
    ''' In case of a simple path, simply add '\' before the filename. Ex : "\MyDoc\" will add all files
    ''' in that directory (no directory recursion).
    ''' </param>
    ''' <param name="destZipFile">
    ''' Destination of the zip file.
    ''' </param>
    ''' <param name="renameInsideZip">
    ''' Rename the matching file from "FilesToCompress" in case that compression is done of one file only.
    ''' Keep the original filename if "renameInsideZip" is empty
    ''' </param>
    ''' <returns>0 if there is no error</returns>
    Public Shared Function CompressFiles2(filesToCompress As String, destZipFile As String, tmpDirectory As String,
                                          Optional renameInsideZip As String = "",
                                          Optional password As String = "",
                                          Optional writeComment As Boolean = False,
                                          Optional compressLocally As Boolean = False) As Integer

        ' Set only when the path holds a backslash and a wildcard. For example, "C:\Docs\*.xml" is
        ' a pattern, but "*.xml" has no backslash, so it stays False and is passed to
        ' AppendOneFileOrDir as a single name.
        Dim myFileIsAPattern As Boolean = False

        ' Holds the text after the last backslash, so "C:\Docs\a.xml" gives "a.xml". It stays
        ' unassigned when there is no backslash.
        Dim filename As String
        If InStrRev(filesToCompress, "\") > 0 Then
            filename = Mid(filesToCompress, InStrRev(filesToCompress, "\") + 1)
            If filesToCompress.Contains("*") Or filesToCompress.Contains("?") Then myFileIsAPattern = True
        End If

        ' The rename below targets one entry by index, while a pattern may add many entries, so
        ' the combination is refused with -1 before any archive work starts.
        If myFileIsAPattern And renameInsideZip <> "" Then
            MyMsgBoxForAPI("Development Info: 'Rename inside zip' is not compatible with 'This is a pattern'!", MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
            CompressFiles2 = -1
            Exit Function
        End If

        ' Preset to -1 so that every early Exit Function up to the successful write reports
        ' failure without setting the value again.
        CompressFiles2 = -1

        Dim zip As New Chilkat.Zip()
        ' The component puts its working files in the given temporary folder, not in the default
        ' location.
        zip.TempDir = tmpDirectory

        ' The following is a typical code snipped to 
        ' Create a new zip, add one or more files, and then write it out to the filesystem.

        ' Any string argument automatically begins the 30-day trial.
        Dim autorisation As Boolean = zip.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")
        ' Unlock failure leaves the preset -1 as the result.
        If autorisation <> True Then
            ' "Component unlock failed"
            zip.Dispose()
            Exit Function
        End If

        ' Encryption is applied only for a non-empty password. An empty password produces an
        ' unencrypted archive.
        If password <> "" Then
            zip.Encryption = 4
            zip.EncryptKeyLength = 128    ' Specify Encryption Key Length (128-bit)
            zip.SetPassword(password)
        End If

        Dim localZip As String = ""
        Try

            ' With compressLocally, the archive is built in a temporary file and copied to
            ' destZipFile after it is written. Otherwise the component writes straight to the
            ' destination path.
            If compressLocally Then
                localZip = LorsaTro.Common.CommonUtility.GetQdvTempFileName(".tmp", "QDVTempFiles", "QDVtemp_", False)
                zip.NewZip(localZip)
            Else
                zip.NewZip(destZipFile)
            End If

            Dim zippedFile As Boolean
            ' The entry count taken before appending is the index of the first entry added next.
            ' The renaming step below relies on it.
            Dim newIndex As Integer = zip.NumEntries

            If Not myFileIsAPattern Then
                zippedFile = zip.AppendOneFileOrDir(filesToCompress, False)
            Else
                ' A wildcard path is appended as the set of matching files. Per the summary,
                ' subdirectories are not walked.
                zippedFile = zip.AppendFilesEx(filesToCompress, False, False, True, False, False)
            End If

            ' An equivalent alternative to calling AppendOneFileOrDir
            ' for each file to be added is to first call the SetDirectoryContext
            ' method, and then call AppendFiles (I haven't done this because
            ' you have one file only then you can rename it ... 

            If Not zippedFile Then
                zip.Dispose()
                Exit Function
            End If


            ' The archive comment has the form "full source path|Windows user name", for example
            ' "C:\Docs\a.xml|user1". When writeComment is off, it is cleared explicitly.
            If writeComment Then
                ' We create a comment with the complete path and the name of the user who saves it  
                zip.Comment = filesToCompress & "|" & Environment.UserName
            Else
                zip.Comment = ""
            End If

            If renameInsideZip <> "" Then
                ' Renames only the entry at newIndex. Patterns are rejected together with
                ' renaming, so this is the single file that was appended.
                zip.GetEntryByIndex(newIndex).FileName = renameInsideZip
            End If

            ' Writes to the path given to NewZip, which is the temporary file when compressLocally
            ' is set.
            zippedFile = zip.WriteZipAndClose()

            If Not zippedFile Then
                zip.Dispose()
                Exit Function
            End If

            ' Success is recorded before the copy and the verification, and both later steps can
            ' turn it back to -1. File.Copy without overwrite throws if destZipFile already
            ' exists; the exception leaves the method after the Finally block cleans up.
            CompressFiles2 = 0
            zip.Dispose()

            If localZip <> "" Then
                System.IO.File.Copy(localZip, destZipFile)
            End If

            ' The written archive is reopened and read back with the same password.
            ' compressLocally is passed on so the check also works on a local copy.
            If File.Exists(destZipFile) Then
                If Not CheckZipIntegrityInternal(destZipFile, tmpDirectory, password, compressLocally) Then
                    CompressFiles2 = -1
                    Exit Function
                End If
            Else
                CompressFiles2 = -1
            End If
        Finally
            ' Runs on every exit path, including exceptions, so the temporary archive never
            ' outlives the call.
            If localZip <> "" AndAlso File.Exists(localZip) Then
                File.Delete(localZip)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Checks if a file is protected by password by testing the zip header
    ''' </summary>
    ''' <returns>True if file is protected by password</returns>
    ''' <remarks></remarks>
    Public Function IsFileProtected(ByVal FileToCheck As String) As Boolean


        ' Uses the instance's TempDirectory, so unlike the shared routines this method needs a
        ' Common instance.
        Dim zip As New Chilkat.Zip()
        zip.TempDir = TempDirectory

        Dim success As Boolean = zip.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")
        ' On unlock failure the function exits without assigning a result, so it returns the
        ' Boolean default, False.
        If success <> True Then
            zip.Dispose()
            Exit Function
        End If

        Dim success2 As Boolean = zip.OpenZip(FileToCheck)
        If success2 <> True Then
            zip.Dispose()
            Return False
        End If

        ' Any non-zero Encryption value of the opened archive counts as protected. The archive is
        ' only opened, and no entry is read.
        IsFileProtected = zip.Encryption <> 0
        zip.CloseZip()
        zip.Dispose()
    End Function

    ''' <summary>
    ''' Expand a compressed file (ZIP) and put the content into the destination file
    ''' </summary>
    ''' <param name="FileToExpand">Name with path of the file that should extracted</param>
    ''' <param name="Destination">Name with path of the destination</param>
    ''' <param name="SpecialPattern">Some pattern to be matched as the name of the file to be extracted</param>
    ''' <param name="Password">Password to be used ZIP file matching the password of the file, if not empty, never asks</param>
    ''' <param name="ExtractMultipleFiles">If true, multiple files are extracted to destination</param>
    ''' <param name="OriginalFileName">Name with path of the original file, not a possible deviating temporary one</param>
    ''' <param name="PasswordOut">Out parameter, returns possible changed password, can have the value of input parameter, changed password is stored in Database array</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Returns 0: No Error
    ''' Returns -1: Error extracting
    ''' Returns 4: Opening of files denied, use CopyLocally = TRUE
    ''' </remarks>
    Public Function ExpandFile(ByVal FileToExpand As String, ByVal Destination As String,
                               Optional ByVal SpecialPattern As String = "*.*", Optional ByVal Password As String = "",
                               Optional ByVal ExtractMultipleFiles As Boolean = False,
                               Optional ByVal OriginalFileName As String = "", Optional ByRef PasswordOut As String = "", Optional ByVal CopyLocally As Boolean = False, Optional ByVal MyAPI As Common = Nothing) As Integer

        ' Instance entry point that supplies this object's TempDirectory to ExpandFile2. The
        ' return codes and PasswordOut come back unchanged.
        ExpandFile = ExpandFile2(FileToExpand, Destination, TempDirectory, SpecialPattern, Password, ExtractMultipleFiles,
                                 OriginalFileName, PasswordOut, CopyLocally, MyAPI)
    End Function

    ''' <summary>
    ''' Extracts one matching entry to the exact Destination path, or every entry into the
    ''' Destination folder. Results: 0 means success; 1 means general failure; 2 means an extraction
    ''' error caused by an invalid password when no prompt was shown; 3 means an invalid password
    ''' typed in the prompt; 4 means the password prompt was cancelled.
    ''' </summary>
    Public Shared Function ExpandFile2(ByVal FileToExpand As String, ByVal Destination As String, tmpDirectory As String,
                               Optional ByVal SpecialPattern As String = "*.*", Optional ByVal Password As String = "",
                               Optional ByVal ExtractMultipleFiles As Boolean = False,
                               Optional ByVal OriginalFileName As String = "", Optional ByRef PasswordOut As String = "", Optional ByVal CopyLocally As Boolean = False, Optional ByVal MyAPI As Common = Nothing) As Integer

        ' Preset to 1 so the early exits all return 1. These cover a pattern conflict, unlock or
        ' open failure, no matching entry, silent mode on an encrypted archive, and any exception
        ' during extraction.
        ExpandFile2 = 1


        ' OriginalFileName is used only as the file name shown in the password dialog, so by
        ' default it falls back to the file actually opened.
        If OriginalFileName = "" Then OriginalFileName = FileToExpand

        ' The multiple-file branch extracts all entries and ignores the pattern, so any pattern
        ' other than the default "*.*" is refused and the result is 1.
        If ExtractMultipleFiles Then
            If SpecialPattern <> "*.*" Then
                MyMsgBoxForAPI("Development Info: 'Special Pattern' is not compatible with 'ExtractMultipleFiles'!", MsgBoxStyle.Exclamation, "", CType(0, MsgBoxResult))
                Exit Function
            End If
        End If

        Dim zip As New Chilkat.Zip()
        zip.TempDir = tmpDirectory

        Dim success As Boolean = zip.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")
        If success <> True Then
            zip.Dispose()
            Exit Function
        End If

        Dim success2 As Boolean
        Dim LocalFile As String = ""
        Try
            If CopyLocally Then
                ' A DebugNr of 5 skips the local copy and opens the file in place. DebugNr 4 or 5
                ' adds timestamped lines to StoredDebugInfo.
                If MyAPI Is Nothing OrElse MyAPI.DebugNr <> 5 Then
                    If System.IO.File.Exists(FileToExpand) Then
                        LocalFile = LorsaTro.Common.CommonUtility.GetQdvTempFileName(".tmp", "QDVTempFiles", "QDVtemp_", False)
                        ' The copy overwrites any existing temporary file. Its ReadOnly attribute
                        ' is then cleared, because File.Delete in the Finally block throws on
                        ' read-only files.
                        System.IO.File.Copy(FileToExpand, LocalFile, True)
                        Dim LocalFileInfo As FileAttributes = File.GetAttributes(LocalFile)
                        LocalFileInfo = LocalFileInfo And (Not (FileAttributes.ReadOnly))
                        File.SetAttributes(LocalFile, LocalFileInfo)
                        If MyAPI IsNot Nothing AndAlso (MyAPI.DebugNr = 4 Or MyAPI.DebugNr = 5) Then
                            MyAPI.StoredDebugInfo.Add(Format(MyAPI.StopWatch.ElapsedMilliseconds, "00000") & "  After copy file to temporary: " & LocalFile)
                        End If
                        success2 = zip.OpenZip(LocalFile)
                    Else
                        ' A missing source file under CopyLocally is treated as an open failure
                        ' and returns 1.
                        success2 = False
                    End If
                Else
                    success2 = zip.OpenZip(FileToExpand)

                End If
            Else
                success2 = zip.OpenZip(FileToExpand)

            End If

            If success2 <> True Then
                zip.Dispose()
                Exit Function
            End If

            Dim Entry As Chilkat.ZipEntry

            Dim PasswordOK As Boolean = False
            ' PasswordOut echoes the input password and changes only when the user types one into
            ' the dialog.
            PasswordOut = Password
            If Password <> "" Then
                zip.SetPassword(Password)
            Else
                ' Encryption is an integer that is tested as a Boolean, so any non-zero mode
                ' prompts for a password. In silent mode no dialog is shown and the call returns
                ' 1.
                If zip.Encryption Then
                    If MustBeSilent Then
                        zip.CloseZip()
                        zip.Dispose()
                        Exit Function
                    End If
                    Dim EnterPassword As New frmEnterPassword(System.IO.Path.GetFileName(OriginalFileName))
                    If EnterPassword.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ' PasswordOK records that the password came from the dialog. Only then is
                        ' the wrong-password message shown and code 3 used instead of 2.
                        PasswordOK = True
                        PasswordOut = EnterPassword.Password
                        zip.SetPassword(PasswordOut)
                        EnterPassword.Dispose()
                    Else
                        EnterPassword.Dispose()
                        zip.CloseZip()
                        zip.Dispose()
                        ExpandFile2 = 4
                        Exit Function
                    End If
                End If
            End If

            Dim WrongPassword As Boolean = False
            Dim GeneralError As Boolean = False

            Try
                If Not ExtractMultipleFiles Then

                    ' The first entry matching SpecialPattern is renamed with
                    ' CommonFunctions.GetFile(Destination) and extracted into
                    ' CommonFunctions.GetPath(Destination), so the output name comes from
                    ' Destination, not from the archive. For example, Destination
                    ' "C:\Out\data.xml" gives an entry named "data.xml" extracted into "C:\Out".
                    Entry = zip.FirstMatchingEntry(SpecialPattern)
                    If Not (Entry Is Nothing) Then
                        Entry.FileName = CommonFunctions.GetFile(Destination)
                    Else
                        zip.CloseZip()
                        zip.Dispose()
                        Exit Function
                    End If
                    Entry.Extract(CommonFunctions.GetPath(Destination))

                    ' The result of Extract is not tested. Errors are found by searching
                    ' LastErrorText for "invalid password" and "failed.", with case ignored
                    ' through ToLower. These flags drive the codes after the Try block.
                    WrongPassword = (zip.LastErrorText.ToLower.Contains("invalid password"))
                    GeneralError = (zip.LastErrorText.ToLower.Contains("failed."))

                    zip.CloseZip()
                    zip.Dispose()

                    If WrongPassword And PasswordOK Then
                        MyMsgBoxForAPI(My.Resources.PasswordIsNotCorrect, MsgBoxStyle.Critical, My.Resources.ErrorSimple, CType(0, MsgBoxResult))
                    End If

                Else
                    ' Directory and file entries are extracted one by one into Destination, and
                    ' entries whose names would leave that folder are skipped. Extract results are
                    ' not inspected and the error flags stay False, so this branch ends with 0.
                    For zz As Integer = 0 To zip.NumEntries - 1
                        Entry = zip.GetEntryByIndex(zz)
                        If EntryStaysInFolder(Destination, Entry.FileName) Then
                            Entry.Extract(Destination)
                        End If
                    Next
                    zip.CloseZip()
                    zip.Dispose()
                End If
            Catch myex As Exception
                ' Cleanup after an exception is wrapped in its own Try so that a second failure
                ' cannot replace the result. The function returns the preset 1.
                If Not IsNothing(zip) Then
                    Try
                        zip.CloseZip()
                        zip.Dispose()
                    Catch
                    End Try
                End If
                Exit Function
            End Try

            ' GeneralError must be set for any failure code. With no "failed." in LastErrorText
            ' the result is 0, even if an invalid password was reported.
            If GeneralError Then
                If WrongPassword Then
                    If PasswordOK Then
                        ExpandFile2 = 3 '"Wrong password entered twice"
                        Exit Function
                    Else
                        ExpandFile2 = 2 ' "No password entered"
                        Exit Function
                    End If
                Else
                    ExpandFile2 = 1 ' "Acess denied ?"
                    Exit Function
                End If
            Else
                ExpandFile2 = 0 ' "All was fine"
            End If

        Finally
            ' The temporary copy is removed on every exit path, including the early exits and
            ' exceptions above. It is logged first when DebugNr is 4 or 5.
            If LocalFile <> "" AndAlso File.Exists(LocalFile) Then
                If MyAPI IsNot Nothing AndAlso (MyAPI.DebugNr = 4 Or MyAPI.DebugNr = 5) Then
                    MyAPI.StoredDebugInfo.Add(Format(MyAPI.StopWatch.ElapsedMilliseconds, "00000") & "  Before deleting temporary: " & LocalFile)
                End If
                File.Delete(LocalFile)
            End If
        End Try
    End Function

    Public Function CheckZipIntegrity(ByVal zipFile As String, Optional ByVal password As String = "",
                                      Optional copyLocally As Boolean = False) As Boolean

        ' Instance entry point that supplies this object's TempDirectory to the shared check.
        Return CheckZipIntegrityInternal(zipFile, TempDirectory, password, copyLocally)
    End Function
    ''' <summary>
    ''' Checks the integrity of a zip file by extracting it to a memory stream
    ''' </summary>
    ''' <param name="zipFile">zip file fo check</param>
    ''' <param name="password">password protecting the file (can be empty)</param>
    ''' <returns>True if zip file is correct false otherwise</returns>
    ''' <remarks></remarks>
    Private Shared Function CheckZipIntegrityInternal(ByVal zipFile As String, tmpDirectory As String,
                                                      Optional ByVal password As String = "",
                                                      Optional copyLocally As Boolean = False) As Boolean


        ' The shared check gets its temporary folder as a parameter, so CompressFiles2 can use it
        ' without a Common instance.
        Dim zip As New Chilkat.Zip()
        zip.TempDir = tmpDirectory

        Dim success As Boolean = zip.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")
        If success <> True Then
            zip.Dispose()
            Return False
        End If

        Dim success2 As Boolean
        Dim tempZip As String = ""
        Try

            ' Same local-copy staging as ExpandFile2: copy with overwrite, clear ReadOnly so the
            ' Finally block can delete the copy, then open the copy. A missing source returns
            ' False.
            If copyLocally Then

                If System.IO.File.Exists(zipFile) Then
                    tempZip = LorsaTro.Common.CommonUtility.GetQdvTempFileName(".tmp", "QDVTempFiles", "QDVtemp_", False)
                    System.IO.File.Copy(zipFile, tempZip, True)
                    Dim LocalFileInfo As FileAttributes = File.GetAttributes(tempZip)
                    LocalFileInfo = LocalFileInfo And (Not (FileAttributes.ReadOnly))
                    File.SetAttributes(tempZip, LocalFileInfo)
                    success2 = zip.OpenZip(tempZip)
                Else
                    success2 = False
                End If
            Else
                success2 = zip.OpenZip(zipFile)
            End If

            If success2 <> True Then
                zip.Dispose()
                Return False
            End If

            ' Without a password, an encrypted archive is expected to fail when it is read back
            ' below, which makes the check return False.
            If password <> "" Then
                zip.SetPassword(password)
            End If

            Dim out() As Byte = Nothing
            Try
                ' WriteToMemory must read back the whole archive to rebuild it in memory. A
                ' Nothing result, an exception, or an array shorter than NumberOfDatabasePaths
                ' bytes all return False. Each failure path closes and disposes the component
                ' before returning.
                out = zip.WriteToMemory()
                If IsNothing(out) OrElse out.Length < NumberOfDatabasePaths Then
                    out = Nothing
                    zip.CloseZip()
                    zip.Dispose()
                    Return False
                End If

            Catch
                out = Nothing
                zip.CloseZip()
                zip.Dispose()
                Return False
            End Try

            ' The buffer is released before the component is closed, so only the outcome of the
            ' check is kept.
            out = Nothing
            zip.CloseZip()
            zip.Dispose()

            Return True

        Finally
            ' Deletes the local copy on success and failure alike.
            If tempZip <> "" AndAlso System.IO.File.Exists(tempZip) Then
                System.IO.File.Delete(tempZip)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Extracts into FolderToGetDataIn every file entry whose name contains NameOfFileToExtract,
    ''' with case ignored. It returns 0 when all of them extract and 1 on unlock, open or extraction
    ''' failure. Files extracted before a failure stay on disk.
    ''' </summary>
    Public Function ExtractFileFromArchive(ByVal FileToGetDataFrom As String,
                                           ByVal FolderToGetDataIn As String,
                                           ByVal NameOfFileToExtract As String) As Integer


        ' In this function we want to test if extract the file is working
        ' We change all lines with true or false in integer?
        ' The Integer should be:
        ' True = 0
        ' False = 1+

        ' Any string argument automatically begins the 30-day trial.
        Dim zip As New Chilkat.Zip()
        ' Uses the instance's TempDirectory, so this method needs a Common instance.
        zip.TempDir = TempDirectory

        Dim Done As Integer = 0


        Dim success As Boolean = zip.UnlockComponent("YOUR-CHILKAT-UNLOCK-CODE")
        If success <> True Then
            zip.Dispose()
            ExtractFileFromArchive = 1
            Exit Function
        End If

        ' CInt of a Boolean gives -1 for True and 0 for False. With OpenZip succeeding, Done is
        ' -1.
        Done = CInt(zip.OpenZip(FileToGetDataFrom))

        ' The Integer is compared with True, which converts to -1, so -1 passes and 0 fails. For
        ' example, a failed OpenZip gives Done = 0 and the result 1.
        If Not Done = True Then
            zip.Dispose()
            ExtractFileFromArchive = 1
            Exit Function
        End If

        ' Enumerate all the files and directories in the .zip:
        Dim numEntries As Integer = zip.NumEntries
        ' Writes the entry count to the console as a trace only. The count also bounds the loop
        ' below.
        Console.WriteLine(numEntries)
        ' Each entry is visited, so every match is extracted, not only the first one found.
        For i As Integer = 0 To numEntries - 1
            Dim e As Chilkat.ZipEntry = zip.GetEntryByIndex(i)

            If Not e.IsDirectory Then
                ' The name test is a substring match: "data" matches both "Project/Data.xml" and
                ' "olddata.bak". Directory entries are skipped, and so are names that would
                ' resolve outside the target folder.
                If e.FileName.ToLower.Contains(NameOfFileToExtract.ToLower) AndAlso EntryStaysInFolder(FolderToGetDataIn, e.FileName) Then
                    Done = CInt(e.Extract(FolderToGetDataIn))
                    ' The first failed extraction closes the archive and returns 1 without trying
                    ' the remaining entries.
                    If Not Done = True Then
                        zip.CloseZip()
                        zip.Dispose()
                        ExtractFileFromArchive = 1
                        Exit Function
                    End If
                End If
            End If
        Next

        zip.CloseZip()
        zip.Dispose()
        ExtractFileFromArchive = 0

    End Function

    ''' <summary>
    ''' Resolves the entry name against the folder and accepts it only if the result stays inside
    ''' the folder, with case ignored. For example, folder "C:\Out" with entry "sub/a.txt" gives
    ''' "C:\Out\sub\a.txt", which is True, while "..\x.txt" gives "C:\x.txt", which is False.
    ''' Leading slashes are trimmed so "/a.txt" resolves under the folder, not the drive root. An
    ''' empty folder means the current directory, and a null entry name means the folder itself. Any
    ''' exception from path resolution returns False.
    ''' </summary>
    Private Shared Function EntryStaysInFolder(ByVal folder As String, ByVal entryName As String) As Boolean
        Try
            Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(folder), ".", folder))
            ' The trailing separator stops a sibling such as "C:\Output\x" from matching the base
            ' "C:\Out".
            If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then baseFull &= Path.DirectorySeparatorChar
            Dim target As String = Path.GetFullPath(Path.Combine(baseFull, If(entryName, "").TrimStart("/"c, "\"c)))
            Return target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Public ReadOnly Property GeneralTempDirectory As String
        Get
            ' Exposes the instance's TempDirectory read-only, the same folder that the instance
            ' wrappers pass to the shared zip routines.
            Return TempDirectory
        End Get
    End Property

#End Region


#Region "Definitions for File Conversion"
    Public Enum EDataType
        Cost
        Time
        CostAndTime
    End Enum
    Private Enum ForWhat
        Estimate
        Articles
        Sets
    End Enum

    ''' <summary>
    ''' Immutable after construction: every property is read-only and is filled only through
    ''' ColumnsWbsBuilder.
    ''' </summary>
    Public Structure ColumnsWBS
        Public ReadOnly Property ColumnKey As Integer
        Public ReadOnly Property TypeOfColumn As TypeOfBoQColumn
        Public ReadOnly Property ColumnID As String
        Public ReadOnly Property Column As Integer
        Public ReadOnly Property HasFormula As Boolean
        Public ReadOnly Property ShownName As String
        Public ReadOnly Property Importable As Boolean
        Public ReadOnly Property Visible As Boolean
        Public ReadOnly Property IsASumField As Boolean


        ''' <summary>
        ''' For example, ColumnID "C12" with ShownName "Unit price" gives "C12 (Unit price)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ColumnID & " (" & ShownName & ")"
        End Function
        ''' <summary>
        ''' Mutable counterpart used to gather the values before creating the immutable structure.
        ''' It is Friend, so only this assembly can build ColumnsWBS values this way.
        ''' </summary>
        Friend Class ColumnsWbsBuilder
            Public Property ColumnKey As Integer
            Public Property TypeOfColumn As TypeOfBoQColumn
            Public Property ColumnID As String
            Public Property Column As Integer
            Public Property HasFormula As Boolean
            Public Property ShownName As String
            Public Property Importable As Boolean
            Public Property Visible As Boolean
            Public Property IsASumField As Boolean

            Public Function ToColumnsWBS() As ColumnsWBS

                ' Read-only auto-properties can only be written through their generated backing
                ' fields such as _Column. The nested builder can reach them because it is declared
                ' inside the structure.
                Return New ColumnsWBS With {
                    ._Column = Column,
                    ._ColumnID = ColumnID,
                    ._ColumnKey = ColumnKey,
                    ._HasFormula = HasFormula,
                    ._Importable = Importable,
                    ._IsASumField = IsASumField,
                    ._ShownName = ShownName,
                    ._TypeOfColumn = TypeOfColumn,
                    ._Visible = Visible}

            End Function
        End Class
    End Structure
#End Region


    ''' <summary>
    ''' Allow Entry anlyse
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum AllowEntryE
        ''' <summary>
        ''' The values are explicit, with None set below zero so that it is separate from the real
        ''' access modes starting at 0.
        ''' </summary>
        None = -1
        Read_Only = 0
        Read_Write = 1
        Delete_Only = 2
        Write_Only = 3
    End Enum

    Public Enum DatabaseType
        ''' <summary>
        ''' Only None is explicit. The rest continue from it, so Estimate is 0, ArticleDatabase is
        ''' 1, and so on up to PersoDatabase, which is 5.
        ''' </summary>
        None = -1
        Estimate
        ArticleDatabase
        VirtualArticleDatabase
        SetDatabase
        Descriptor
        PersoDatabase
    End Enum


#Region "Definitions for ControlAccess"

    ''' <summary>
    ''' Members are numbered from 0 in declaration order, so inserting a member in the middle shifts
    ''' the value of every member after it.
    ''' </summary>
    Public Enum Context
        Sheet
        Column
        Columnd
        HeaderRow
        HeaderRowOtherUser
        TotalRow
        TotalRowOtherUser
        EndOfSheetRow
        Row
        RowOtherUser
        Cell
        CellOtherUser
        CellsForCopyDown
        CellsForCopyDownOtherUser
        Other
        NativeSheet
        UserSheet
        ListSheet
        DuplicateListSheet
        SummarySheet
        CustomColumnSheet
        CashDataSheet
        WBSSheet
        NativeSheetd
        UserSheetd
        ListSheetd
        SummarySheetd
        CustomColumnSheetd
        CashDataSheetd
        WBSSheetd
        DescriptionColumn
        CondensedRefColumn
        ExpandedRefColumn
        ExpandedFieldColumn
        FieldColumn
        UserColumns
        OtherColumn
        FreeArea
        PricedCell
        DescriptionColumnd
        CondensedRefColumnd
        FieldColumnd
        UserColumnsd
        OtherColumnd
        FreeAread
        PricedCelld
        Header
        Branch
        BranchShared
        BranchPropagated
        Minute
        MinuteSharedm
        MinuteSharedf
        MinuteShareds
        MinuteShareda
        Total
        TotalShared
        TotalPropagated
        Enabled
        ArticleSheet_Column
        DataSheet_Column
        UserSheet_Column
        ArticleSheet_Row
        DataSheet_Row
        UserSheet_Row
        WBSReport
        MinutesReport
        NomenclaturesReport
        OverheadReport
        PivotReport
        CoCReport
        ConverterArticlesSheet
        ConverterEstimateSheet
        ConverterSetSheet
        HeaderColumn
        ConverterImportToMinutes
        ConverterMatchBothBOQs
        NoContext
        ''' <summary>
        ''' NotOwned is an alias with the same value as NoContext. ManagementEstimateView continues
        ''' from that value, one above NoContext.
        ''' </summary>
        NotOwned = NoContext
        ManagementEstimateView
        NoManagementEstimateView
    End Enum

    ''' <summary>
    ''' Accumulates the information needed by the functions UpdateToolbar, UpdateMenu and UpdateContextMenuBar
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ContextInfo
        ''' <summary>
        ''' Copying this structure copies only references for its List and CurrentSettings fields,
        ''' so copies share those objects.
        ''' </summary>
        Public View As Common.QDVView
        Public Context As Common.Context
        Public Context2 As Common.Context
        Public CurrentRange As Common.Range
        Public CellToCheck As Common.Range
        Public CurrentSettings As CurrentSettings
        Public DisableControls As List(Of String)
        Public User As String
        Public Transparency As Boolean
        Public ProgressStatement As Object
        Public ProfileInfo As List(Of String)
        Public Spreading As String
    End Structure

    Public Structure ControlInfo
        Public Name As String
        Public Terminating As String
        Public BoQCondensed As String
        Public BoQExpanded As String
        Public Database As String
        Public OVH_Minutes As String
        Public Minutes As String
        Public Nomenclatures As String
        Public Overhead As String
        Public NoEstimate As String
        Public PlannerG As String
        Public PlannerM As String
        Public PlannerRC As String
        Public PlannerR As String
        Public PlannerS As String
        Public Boq1 As String
        Public Boq2 As String
        Public GroupLeft As String
        Public GroupRight As String
        Public GroupShapes As String
        Public NativeWorkbook As String
        Public EmbeddedWorkbook As String
        Public BottomWorkbook As String
        Public Hidden As String
        Public HideByDerogation As String
        Public Converter As String
        Public ArticleManager As String
        Public ReportWBS As String
        Public ReportWBSDetail As String
        Public ReportMinutes As String
        Public ReportNomen As String
        Public ReportOverhead As String
        Public ReportPivot As String
        Public ReportCallOffContract As String
        Public FirstHeader As String
        Public NextHeader As String
        Public Bottom As String
        Public OptionsHeader As String
        Public Management As String
        Public ProfileWBS As String
        Public ProfileMinutes As String
        Public ProfileNomen As String
        Public ProfileOverhead As String
        Public ProfilePlanner As String
        Public ProfileBoQ As String
        Public ProfileReport As String
        Public ProfileEmbed As String
        Public AllowedInEdition As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionWBS As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionMinutes As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionNomen As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionOverheadUser As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionOverheadNative As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionPlanner As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionBoQ As LorsaTro.Common.LicenseVersion.QDV7Versions
        Public EditionReport As LorsaTro.Common.LicenseVersion.QDV7Versions

    End Structure

    ''' <summary>
    ''' Collects all the detailed settings so that they can be changed in one procedure (ButtonClick)
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CurrentSettings
        ''' <summary>
        ''' As a class, one settings object passed through several ContextInfo copies is shared, and
        ''' a change made through one copy is seen by all of them.
        ''' </summary>
        Public FreezePanes As Boolean
        Public Gridlines As Boolean 'B369

        Public GroupDetails As Boolean  'B33

        Public SetDetails As Boolean
        Public NullQuantityRows As Boolean

        Public OverheadRows As Boolean

        Public ShowAllRows As Boolean

        Public ShowFirstRow As Boolean
        Public ShowTotalRow As Boolean

        Public SetResetOption As Boolean
        Public SetUnitTotal As Boolean
        Public SetResetForced As Boolean

        Public EditMode As Boolean ' only for the text row

        Public FontName As String
        Public FontSize As Integer
        Public BackColor As Color
        Public ForeColor As Color
        Public Bold As Boolean
        Public Italic As Boolean
        Public Underline As Boolean
        Public Strike As Boolean
        ''' <summary>
        ''' Starts at 100, while most other numeric fields start at 0.
        ''' </summary>
        Public ZoomValue As Integer = 100

        Public Editing As Boolean

        Public ExcelDocumentWBS As Boolean
        Public ExcelDocumentInRow As Boolean
        Public ExcelDocumentMinutes As Boolean

        Public WordDocument As Boolean

        Public FromBase As Boolean = False

        Public ShowSharing As Boolean

        Public StandardLinkOn As Boolean
        Public AssignParentLinkOn As Boolean

        Public VatEnabled As Boolean
        Public IncludeHat As Boolean


        Public ShowBottomView As Boolean
        Public ShowColorMarks As Boolean
        Public ShowDescription As Boolean

        ' The following is not part of the layout rules and will not be saved
        Public FileLockedForParent As Boolean
        Public Encrypted As Boolean
        Public FormatPainter As Boolean
        Public ManageDatabase As Boolean
        Public ManageDatabaseEnabled As Boolean

        Public MapNegotiationOnMaterial As Boolean
        Public MapEfficiencyOnWorkforce As Boolean

        Public ShowHeader As Boolean = False
        Public ShowFormulaBar As Boolean = False
        Public ZoomToGranularity As Boolean

        Public Validate As Boolean
        Public Build As Boolean
        Public LoadMapping As Boolean
        Public SaveMapping As Boolean
        Public ClearMapping As Boolean
        Public SetHeaderRow As Boolean
        Public ExcludeRows As Boolean
        Public IncludeRows As Boolean
        Public UseExternalRebates As Boolean

        Public QueryForeignChecked As Boolean

        Public CentralizedStorage As Boolean

        Public IdentificationReferenceChecked As Boolean
        Public TreeFieldIdentification As QDVDatabase.IndexFields  'does not work if already in sheet 

        Public AutoLeveling As Boolean
        Public MatchBothBOQs As Boolean

        Public MapColumn As Boolean
        Public SaveSettings As Boolean

        Public ConverterContext As Common.Context
        Public ReportDetailedRows As Boolean
        Public ReportDatabaseOfEstimate As Boolean
        Public ReportOverheadCostsMinute As Boolean
        Public ReportPricesOnDetailedRows As Boolean
        Public ReportDetailsOfOptions As Boolean
        Public ReportGroupsContents As Boolean
        Public ReportExpandAllSets As Boolean
        Public ReportHideGroupDetailPrices As Boolean
        Public ReportContractingFactors As Boolean

        Public ReportGrandTotalRow As Boolean

        Public ReportTotalIncludingVAT As Boolean
        Public ReportTotalExcludingVAT As Boolean
        Public ReportCoreEstimate As Boolean
        Public ReportBottomAreaOfWBS As Boolean
        Public ReportOptionalArea As Boolean

        Public ReportCurrenciesOnTotals As Boolean
        Public ReportPricesPerUnit As Boolean
        Public ReportReferencesInColumnItem As Boolean
        Public TakeAllRowsRegardlessTheirQuantities As Boolean

        Public ReportNonSignificantZerosInReferences As Boolean
        Public ReportGridLines As Boolean
        Public ReportColorMakers As Boolean
        Public ReportColorGroups As Boolean
        Public ReportColorBase As Boolean

        Public ReportShowAllRows As Boolean
        Public ReportNoHeadersInExport As Boolean

        Public ReportGlobalTotalRows As Boolean
        Public ReportShowTotalsInBranch As Boolean
        Public ReportSubTotalsTitleColor As Boolean
        Public ReportDescriptionsOnSubTotals As Boolean
        Public ReportItemsOnSubTotals As Boolean

        Public ReportIgnoreBOQStructure As Boolean
        Public ReportAccurateSellingPrices As Boolean

        Public ReportPageBreakBeforeOptions As Boolean
        Public ReportSortAndGroupRows As Boolean
        Public ReportCoCWithDatabase As Boolean
        Public ReportCoCWithTable As Boolean
        Public ReportLocked As Boolean

        Public ListFilters As List(Of String)
        Public SelectedFilter As String

        Public ManFeature As String
        Public ManDo As String

        Public EstimateSelected As Boolean
        ''' <summary>
        ''' LayerSelected and RowEdited start at -1, not 0, since 0 can be a valid layer or row.
        ''' </summary>
        Public LayerSelected As Integer = -1
        Public RowEdited As Integer = -1
        Public Alignment As String

        Public TabEstimate As Boolean

        'To store the last dbc/qdv saved path whatever the source (RAM, Estimate, Database)
        Public LastQDVPath As String

    End Class

    ''' <summary>
    ''' Each value is a separate bit, so options combine with Or. For example, IgnoreReference Or
    ''' IgnoreFamily gives 5.
    ''' </summary>
    <Flags()>
    Public Enum IdentifyArticles
        IgnoreReference = 1
        IgnoreDescription = 2
        IgnoreFamily = 4
        IgnoreManufacturer = 8
        IgnoreUserDefinedField = 16
    End Enum

    Public Enum MessageIndex
        NotAValidString
        StringToLongTruncated
        NotAValidNumber
        NotInRange
        MustBeFixedLength
        NotAValidFileName
    End Enum

    Public Class MessageInfo
        Public MessageIdx As MessageIndex
        Public param1 As Double
        Public param2 As Double
    End Class

    Public Structure FieldsDef
        Public FieldName As String
        Public FieldFormat As Qdv.CommonApi.FieldFormat
        Public FieldLength As Integer

    End Structure


#End Region

    Public Enum EShowInHeader
        FullName
        ShortName
        Numbers
        UseDefault
    End Enum

#Region "Delegates"
    ''' <summary>
    ''' Define the Fixed Duration Used Event
    ''' </summary>
    ''' <param name="UseNewMode">New mode or not</param>
    Public Delegate Sub FixedDurationUsedEventHandler(ByRef UseNewMode As Boolean)
    ''' <summary>
    ''' Handlers receive an Estimate.ProgressEvents value together with a text string for each
    ''' progress report.
    ''' </summary>
    Public Delegate Sub ProgressEventHandler(ProgressId As Estimate.ProgressEvents, Text As String)

#End Region


End Class
End Namespace

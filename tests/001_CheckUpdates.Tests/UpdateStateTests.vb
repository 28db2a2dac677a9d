Imports System.Reflection
Imports System.Security.Cryptography
Imports CheckUpdates

''' <summary>
''' The steps of UpdateState that don't go through the browser, on folders the tests make. They share
''' UpdateState's state, so they stay in this one class and run one after the other.
''' </summary>
Public Class UpdateStateTests

    ''' <summary>
    ''' Every member the tests reach on UpdateState is shared and non-public, so one set of flags
    ''' serves the field, property and method lookups below; an instance or public member would not
    ''' be found with them.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static

    ''' <summary>
    ''' Tries a field of that name first and falls back to a property, so callers need not know
    ''' which it is; a name that is neither makes GetProperty return Nothing and the call throw,
    ''' which fails the test at once.
    ''' </summary>
    Private Shared Sub SetState(name As String, value As Object)
        Dim f = GetType(UpdateState).GetField(name, Flags)
        If f IsNot Nothing Then f.SetValue(Nothing, value) Else GetType(UpdateState).GetProperty(name, Flags).SetValue(Nothing, value)
    End Sub

    Private Shared Function GetState(name As String) As Object
        Dim f = GetType(UpdateState).GetField(name, Flags)
        Return If(f IsNot Nothing, f.GetValue(Nothing), GetType(UpdateState).GetProperty(name, Flags).GetValue(Nothing))
    End Function

    ''' <summary>
    ''' Invokes a shared private method by name with the arguments in order; a wrong count or type
    ''' makes reflection throw, and a Sub gives back Nothing.
    ''' </summary>
    Private Shared Function CallStep(name As String, ParamArray args() As Object) As Object
        Return GetType(UpdateState).GetMethod(name, Flags).Invoke(Nothing, args)
    End Function

    ''' <summary>
    ''' Each call makes its own GUID-named parent, so Install and Temp made in one test lie under
    ''' different parents and never meet files of another test; only the last part of the path is
    ''' the given name.
    ''' </summary>
    Private Shared Function NewFolder(name As String) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "CheckUpdatesState_" & Guid.NewGuid().ToString("N"), name)
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>
    ''' Uppercase hex without dashes, 40 characters, built the same way for a file on disk and for
    ''' the hash field of a list line, so the two can be compared as text.
    ''' </summary>
    Private Shared Function Sha1Of(file As String) As String
        Using s = IO.File.OpenRead(file)
            Return BitConverter.ToString(SHA1.Create().ComputeHash(s)).Replace("-", "")
        End Using
    End Function

    <Fact>
    Public Sub LocalFilesAreComparedWithTheRemoteListBySizeAndSha1()
        Dim install = NewFolder("Install")
        Dim temp = NewFolder("Temp")
        File.WriteAllText(Path.Combine(install, "same.dll"), "abcd")
        File.WriteAllText(Path.Combine(install, "size.dll"), "abcd")
        File.WriteAllText(Path.Combine(install, "hash.dll"), "abcd")
        File.WriteAllText(Path.Combine(install, "checkintegrity.dat"), "x")
        Dim sameHash = Sha1Of(Path.Combine(install, "same.dll"))
        ' Fields are split by '|', with folder, name, size and SHA-1 in the second to sixth
        ' places. "abcd" is 4 bytes on disk, so same.dll matches fully, size.dll differs only by
        ' its size of 5, hash.dll only by its hash, and missing.dll has no file; together with the
        ' empty last line the list has 6 entries.
        Dim remote = {"1|\|same.dll|4|0|" & sameHash & "|0|0|",
                      "2|\|size.dll|5|0|" & sameHash & "|0|0|",
                      "3|\|hash.dll|4|0|" & New String("0"c, 40) & "|0|0|",
                      "4|\sub\|missing.dll|4|0|" & sameHash & "|0|0|",
                      "5|\|checkintegrity.dat|9|0|" & sameHash & "|0|0|",
                      ""}
        SetState("ApplicationInstallPath", install)
        SetState("TempPath", temp & "\")
        SetState("RootAddress", "http://127.0.0.1:9/Official_V4/")
        SetState("VersionOfPublisher", 4)
        SetState("RemoteFileList", remote)
        ' The state is shared by the whole class, so a list left by an earlier test is cleared
        ' before this step fills it.
        SetState("FilesToBeDownloaded", Nothing)
        SetState("webcontrol", New Windows.Forms.WebBrowser())
        Try
            CallStep("CheckFilesToBeDownloaded")
        Finally
            ' Stopped whatever the step did, so the timer is not left running for the tests that
            ' follow.
            CType(GetState("UpgradeTimer"), Windows.Forms.Timer).Enabled = False
        End Try
        ' Same size and hash: skipped; checkintegrity.dat in the root folder is never fetched.
        Assert.Equal({remote(1), remote(2), remote(3)}, CType(GetState("FilesToBeDownloaded"), String()))
        ' Every remote line is kept, encrypted, for checkintegrity.dat.
        Assert.Equal(remote.Length, File.ReadAllLines(Path.Combine(temp, "file9999.tmp")).Length)
    End Sub

    <Fact>
    Public Sub DownloadedZipIsExpandedToItsTmpFile()
        Dim temp = NewFolder("Temp")
        Dim source = Path.Combine(NewFolder("Source"), "Program.dll")
        File.WriteAllText(source, "content of the program")
        Using z = IO.Compression.ZipFile.Open(Path.Combine(temp, "7.zip"), IO.Compression.ZipArchiveMode.Create)
            IO.Compression.ZipFileExtensions.CreateEntryFromFile(z, source, "Program.dll")
        End Using
        ' A text file with a .zip name, for the failing case.
        File.WriteAllText(Path.Combine(temp, "8.zip"), "not a zip")

        ' On a real zip the step returns 0 and writes the single entry's content to the given .tmp
        ' path; on 8.zip it returns -1 and writes no output at all.
        Assert.Equal(0, CallStep("ExpandFile", temp & "\7.zip", temp & "\7.tmp"))
        Assert.Equal("content of the program", File.ReadAllText(Path.Combine(temp, "7.tmp")))
        Assert.Equal(-1, CallStep("ExpandFile", temp & "\8.zip", temp & "\8.tmp"))
        Assert.False(File.Exists(Path.Combine(temp, "8.tmp")))
    End Sub

    <Fact>
    Public Sub CanUpdateInfListsTheDownloadsAndTheInstallerSet()
        Dim install = NewFolder("Install")
        Dim temp = NewFolder("Temp")
        ' Each file holds its own name, so the copy found in Temp afterwards shows which folder it
        ' came from.
        For Each name In {"QDV7_Updater_NonAdmin.exe", "QDV7_Updater.dll", "ChilkatDotNet4.dll", "Interop.IWshRuntimeLibrary.dll", "Interop.Shell32.dll"}
            File.WriteAllText(Path.Combine(install, name), name)
        Next
        File.WriteAllText(Path.Combine(temp, "1.tmp"), "new admin installer")
        File.WriteAllText(Path.Combine(temp, "file9999.tmp"), "remote list")
        ' The size 19 is the length of "new admin installer", and the hash is that of 1.tmp, so
        ' the download agrees with its line; the tenth field marks the line as already downloaded.
        Dim downloaded = "1|\|QDV7_Updater_Admin.exe|19|0|" & Sha1Of(Path.Combine(temp, "1.tmp")) & "|0|0||DOWNLOADED"
        SetState("ApplicationInstallPath", install)
        SetState("TempPath", temp & "\")
        SetState("GlobalEditionPassed", "PROMOPLUS")
        SetState("FilesToBeDownloaded", New String() {downloaded})
        Try
            CallStep("CheckEveryNeededFileIsAvailable")
        Finally
            ' Stopped in Finally, as UpgradeTimer is in the test above.
            CType(GetState("CloseTimer"), Windows.Forms.Timer).Enabled = False
        End Try

        ' The downloaded line is expected unchanged, followed by a line for file9999.tmp under the
        ' name checkintegrity.dat; its 11 is the length of "remote list", the text written to that
        ' file.
        Assert.Equal({"[SECTION_1]", install, downloaded,
                      "file9999|\|checkintegrity.dat|11|40830.593461|" & Sha1Of(Path.Combine(temp, "file9999.tmp")) & "|0|",
                      "[SECTION_2]"}, File.ReadAllLines(Path.Combine(temp, "Can_Update.inf")))
        ' The installer set stands beside it: the downloaded one, and the rest from the install folder.
        Assert.Equal("new admin installer", File.ReadAllText(Path.Combine(temp, "QDV7_Updater_Admin.exe")))
        ' Not downloaded, so it comes from the install folder, as its content shows.
        Assert.Equal("QDV7_Updater_NonAdmin.exe", File.ReadAllText(Path.Combine(temp, "QDV7_Updater_NonAdmin.exe")))
    End Sub

    ' CloseApp ends the process: the test runs itself again in a child runner, which calls it.
    Private Const CloseAppFolder As String = "CHECKUPDATES_CLOSEAPP_FOLDER"

    <Fact>
    Public Sub RestartFromTheBeginningDeletesTheDownloadedFiles()
        ' Set only in the child started by RunInChildRunner; in the parent it is Nothing, so the
        ' parent prepares the folder and checks it after the child has gone.
        Dim childFolder = Environment.GetEnvironmentVariable(CloseAppFolder)
        If childFolder IsNot Nothing Then
            ' What the link "Restart from the beginning" asks for, at the end of the run.
            SetState("TempPath", childFolder & "\")
            SetState("MustDeleteAllTempFiles", True)
            CallStep("CloseApp")
        End If
        Dim temp = NewFolder("Temp")
        For Each name In {"1.zip", "2.zip", "file9999.tmp"}
            File.WriteAllText(Path.Combine(temp, name), name)
        Next
        ' The child sees the folder through the variable and runs CloseApp on it; the three files
        ' must all be gone once it has finished.
        RunInChildRunner(NameOf(RestartFromTheBeginningDeletesTheDownloadedFiles), temp)
        Assert.Empty(Directory.GetFiles(temp))
    End Sub

    ' Runs the test method again in a child runner, with the folder in CloseAppFolder; the child ends with the step.
    Private Shared Sub RunInChildRunner(method As String, folder As String)
        ' The child is the same runner, the first command-line argument, run under mono on this
        ' test assembly and restricted by -method to the one named test, so it reaches the child
        ' branch of that test only.
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" -noshadow -method {2}.{3}", Environment.GetCommandLineArgs()(0),
            GetType(UpdateStateTests).Assembly.Location, GetType(UpdateStateTests).FullName, method))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables(CloseAppFolder) = folder
        Using p = Process.Start(psi)
            ' The output is read to its end before waiting, since a child that fills the
            ' redirected pipe while nobody reads it could otherwise never exit.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' The child's output serves as the failure message, so a failing child run shows its
            ' own report.
            Assert.True(p.ExitCode = 0, output)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadThatDoesNotMatchTheV4ListIsDeletedAndNotHandedOn()
        Dim childFolder = Environment.GetEnvironmentVariable(CloseAppFolder)
        If childFolder IsNot Nothing Then
            ' The last check before Can_Update.inf, on a V4 line (9 fields) whose download came out wrong.
            Dim install = Path.Combine(childFolder, "Install")
            For Each name In {"QDV7_Updater_Admin.exe", "QDV7_Updater_NonAdmin.exe", "QDV7_Updater.dll", "ChilkatDotNet4.dll", "Interop.IWshRuntimeLibrary.dll", "Interop.Shell32.dll"}
                File.WriteAllText(Path.Combine(install, name), name)
            Next
            SetState("ApplicationInstallPath", install)
            SetState("TempPath", Path.Combine(childFolder, "Temp") & "\")
            SetState("GlobalEditionPassed", "PROMOPLUS")
            SetState("VersionOfPublisher", 4)
            ' The size 22 and the hash come from the install folder's Program.dll, "content of the
            ' program"; the parent's 1.tmp, "content of the PROGRAM", has the same 22 characters
            ' but another SHA-1.
            SetState("FilesToBeDownloaded", New String() {"1|\|Program.dll|22|0|" & Sha1Of(Path.Combine(install, "Program.dll")) & "|0|0|"})
            CallStep("CheckEveryNeededFileIsAvailable")
            ' Keeps the child from running the parent's setup and starting yet another child.
            Return
        End If
        Dim folder = NewFolder("Run")
        Directory.CreateDirectory(Path.Combine(folder, "Install"))
        Directory.CreateDirectory(Path.Combine(folder, "Temp"))
        File.WriteAllText(Path.Combine(folder, "Install", "Program.dll"), "content of the program")
        File.WriteAllText(Path.Combine(folder, "Temp", "1.tmp"), "content of the PROGRAM")
        File.WriteAllText(Path.Combine(folder, "Temp", "file9999.tmp"), "remote list")
        RunInChildRunner(NameOf(DownloadThatDoesNotMatchTheV4ListIsDeletedAndNotHandedOn), folder)
        ' Same size, other SHA-1: the file is dropped and no Can_Update.inf hands it to the installer.
        Assert.False(File.Exists(Path.Combine(folder, "Temp", "1.tmp")))
        Assert.False(File.Exists(Path.Combine(folder, "Temp", "Can_Update.inf")))
    End Sub

    <Fact>
    Public Sub ChunksThatDoNotExpandAreDeletedToBeFetchedAgain()
        Dim childFolder = Environment.GetEnvironmentVariable(CloseAppFolder)
        If childFolder IsNot Nothing Then
            ' All chunks of a V4 line are there, but what they make is no zip.
            SetState("TempPath", childFolder & "\")
            SetState("VersionOfPublisher", 4)
            ' The line is passed already split, nine fields with an empty last one as a V4 line
            ' has; the parent names its chunk after the first field, 5, as 5_1.chunk.
            CallStep("ProceedWithSplitFile", New String() {"5", "\", "Program.dll", "22", "0", New String("0"c, 40), "1", "9", ""}, 0, 1)
            Return
        End If
        Dim temp = NewFolder("Temp")
        File.WriteAllText(Path.Combine(temp, "5_1.chunk"), "not a zip")
        RunInChildRunner(NameOf(ChunksThatDoNotExpandAreDeletedToBeFetchedAgain), temp)
        Assert.False(File.Exists(Path.Combine(temp, "5_1.chunk")))
        ' Neither the bad chunk nor a 5.zip built from it may remain.
        Assert.False(File.Exists(Path.Combine(temp, "5.zip")))
    End Sub

    <Fact>
    Public Sub CancelButtonAsksTheRunToStop()
        Dim window As New UI()
        ' Found by its name in the form's top-level controls; the window is never shown.
        Dim button = window.Controls("Button1")
        Try
            ' The Click handler is private, so it is invoked directly through reflection with the
            ' button as its sender.
            GetType(UI).GetMethod("Button1_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, {button, EventArgs.Empty})
            Assert.True(CBool(GetState("MustCancel")))
            Assert.Equal("Cancelling...", button.Text)
            Assert.False(button.Enabled)
        Finally
            ' Left set, it would end the process at the next step.
            SetState("MustCancel", False)
            window.Dispose()
        End Try
    End Sub

End Class

''' <summary>
''' Starts CheckUpdatesPM.exe as 004 and the web installer do, and reads what its start hands on: the
''' first call of UpdateState.CheckAndDownload, or the message box, as a mono trace prints them.
''' </summary>
Public Class StartTests

    ' A copy of the program in a folder of its own (its libraries stay here, on MONO_PATH); HOME and
    ' TMPDIR point there, so the temporary folders of the run land inside.
    Private Shared Function NewProgramFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "CheckUpdatesStart_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Temp"))
        For Each name In {"CheckUpdatesPM.exe", "CheckUpdatesPM.exe.config"}
            ' Mono's File.Copy at times spins here; a plain read and write does not.
            File.WriteAllBytes(Path.Combine(dir, name), File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)))
        Next
        Return dir
    End Function

    ' Runs the program until its first traced call, then ends it. String addresses are left out.
    Private Shared Function FirstCall(dir As String, args As String, Optional waitForFile As String = Nothing, Optional messageOnly As Boolean = False, Optional home As String = Nothing) As String
        Dim trace = If(messageOnly, "", "M:CheckUpdates.UpdateState:CheckAndDownload,") & "T:System.Windows.Forms.MessageBox"
        Dim psi As New ProcessStartInfo("mono", "--trace=" & trace & " """ & Path.Combine(dir, "CheckUpdatesPM.exe") & """ " & args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.EnvironmentVariables("HOME") = If(home, dir)
        psi.EnvironmentVariables("TMPDIR") = Path.Combine(dir, "Temp")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
        Dim found As String = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        Using p As New Process()
            p.StartInfo = psi
            AddHandler p.OutputDataReceived, Sub(s, e)
                                                 If found Is Nothing AndAlso e.Data IsNot Nothing AndAlso e.Data.Contains("ENTER:") Then
                                                     found = e.Data
                                                     done.Set()
                                                 End If
                                             End Sub
            p.Start()
            p.BeginOutputReadLine()
            ' Until the traced call, or the end of a start that failed.
            Dim waited = Stopwatch.StartNew()
            While Not done.WaitOne(200) AndAlso Not p.HasExited AndAlso waited.ElapsedMilliseconds < 60000
            End While
            waited.Restart()
            While waitForFile IsNot Nothing AndAlso Not File.Exists(waitForFile) AndAlso waited.ElapsedMilliseconds < 20000
                Threading.Thread.Sleep(200)
            End While
            If Not p.HasExited Then p.Kill()
        End Using
        Assert.NotNull(found)
        Return Text.RegularExpressions.Regex.Replace(found.Substring(found.IndexOf(")(") + 1), "\[STRING:0x[0-9a-f]+:", "[")
    End Function

    <Theory>
    <InlineData("/9 /EN /UI", "(1, 0, [PROMOPLUS], [], [], 0)")>
    <InlineData("/2 /FR-FR /TRAY", "(0, 0, [SMALLBUSINESS], [], [], 0)")>
    <InlineData("""/7"" /EN /UI", "(1, 0, [ENTERPRISE], [], [], 0)")>
    <InlineData("", "([The updater has to be called from QDV!], [], 0, 16, 0, 0)")>
    <InlineData("/9 /EN /FORINSTALL", "([The downloader has to be called from the web installer!], [], 0, 16, 0, 0)")>
    Public Sub SwitchesChooseEditionAndMode(args As String, expected As String)
        Assert.Equal(expected, FirstCall(NewProgramFolder(), args))
    End Sub

    <Fact>
    Public Sub FirstInstallReadsWebDownloaderSettings()
        Dim dir = NewProgramFolder()
        File.WriteAllLines(Path.Combine(dir, "WebDownloaderSettings.inf"), {"ROOT ADDRESS=http://127.0.0.1:9/Beta_V4/", "INSTALL PATH=" & dir & "\Inst\", "AVOID ELEVATING RIGHTS=TRUE"})
        Dim settings = Path.Combine(dir, "Temp", "ProMoPlusWebInstallerTemp", "ClickOnceDownloadSettings.inf")
        Assert.Equal("(1, 1, [PROMOPLUS], [http://127.0.0.1:9/Beta_V4/], [" & dir & "\Inst\], 1)", FirstCall(dir, "/9 /EN /FORINSTALL", settings))
        ' The address without its Beta_V4/ part and the channel, for the installer.
        Assert.Equal({"http://127.0.0.1:9/", "BETA"}, File.ReadAllLines(settings))
    End Sub

    <Fact>
    Public Sub FirstInstallWritesInTheSystemTempFolderWhereTheProfileHasAnother()
        Dim dir = NewProgramFolder()
        File.WriteAllLines(Path.Combine(dir, "WebDownloaderSettings.inf"), {"ROOT ADDRESS=http://127.0.0.1:9/Official_V4/"})
        Dim settings = Path.Combine(dir, "Temp", "QDVWebInstallerTemp", "ClickOnceDownloadSettings.inf")
        FirstCall(dir, "/1 /EN /FORINSTALL", settings, home:=Path.Combine(dir, "Profile"))
        Assert.Equal({"http://127.0.0.1:9/", "OFFICIAL"}, File.ReadAllLines(settings))
    End Sub

    <Fact>
    Public Sub FirstInstallWithoutRootAddressShowsTheMessage()
        Dim dir = NewProgramFolder()
        File.WriteAllLines(Path.Combine(dir, "WebDownloaderSettings.inf"), {"INSTALL PATH=C:\Inst"})
        Assert.Equal("([The downloader has to be called from the web installer!], [], 0, 16, 0, 0)", FirstCall(dir, "/1 /EN /FORINSTALL"))
    End Sub

    <Fact>
    Public Sub UpdatePolicyNoUpdateAllowedStopsTheRun()
        Dim dir = NewProgramFolder()
        File.WriteAllText(Path.Combine(dir, "updatesettings.dat"), "UpdateStatus=NO_UPDATE_ALLOWED")
        Assert.Equal("([Updates are not allowed on this computer.], [CheckUpdatesPM], 0, 48, 0, 0)", FirstCall(dir, "/9 /EN /UI", messageOnly:=True))
    End Sub

End Class

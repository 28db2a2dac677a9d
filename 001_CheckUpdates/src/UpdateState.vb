Imports LorsaTro.Common.CommonUtility
Imports LorsaTro.Common
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Checks a web update site for newer program files, downloads the ones that differ from the
''' installed copy, and hands them to an external updater process. A hidden WebBrowser performs
''' every transfer. CheckAndDownload picks the staging folder, channel address and publisher format,
''' and each navigation then ends in the DocumentCompleted handler. That handler either parses the
''' remote list and calls CheckFilesToBeDownloaded, or stores one downloaded file or chunk and calls
''' DownloadAFileIfAny for the next. Once nothing is pending, the list is fetched again so
''' CheckEveryNeededFileIsAvailable can verify the staged files, write the Can_Update.inf manifest
''' and launch or offer the updater. All state lives in shared fields, and CloseApp ends the process
''' with End, which is how every failure path stops the chain.
''' </summary>
Public Class UpdateState
    ''' <summary>
    ''' Severity passed to ShowNotifyIcon. With a window, Warning also opens a critical message box;
    ''' without a window, it picks the warning balloon icon.
    ''' </summary>
    Friend Enum NotificationIcons
        Warning
        Information
    End Enum
    ''' <summary>
    ''' Timeout for each page load. DownloadDocument enables it, a completed page disables it, and
    ''' its tick reports a timeout and closes. Its interval is 120000 ms, set in CheckAndDownload.
    ''' </summary>
    Private Shared WithEvents UpgradeTimer As New Timer
    ''' <summary>
    ''' One-second ticker used after the update is staged without a window. It counts seconds in
    ''' SecondElapsed and closes the process once the balloon has had its time.
    ''' </summary>
    Private Shared WithEvents CloseTimer As New Timer
    ''' <summary>
    ''' Hidden browser that performs every download. Its DocumentCompleted event drives the whole
    ''' chain, and it is disposed and recreated before each retry.
    ''' </summary>
    Private Shared WithEvents webcontrol As WebBrowser = Nothing

    ''' <summary>
    ''' Edition string given to CheckAndDownload. Comparing it with the alternate edition's fixed
    ''' value switches balloon titles, registry readers, staging folders and which updater
    ''' executables are required.
    ''' </summary>
    Private Shared GlobalEditionPassed As String = ""
    ''' <summary>
    ''' Base URL of the chosen channel, always ending with a slash, to which page names such as
    ''' update.htm are appended.
    ''' </summary>
    Private Shared RootAddress As String = ""
    ''' <summary>
    ''' Title the remote list page must carry; a page with any other title is handled as a file
    ''' page.
    ''' </summary>
    Private Shared TitleShouldBe As String = ""
    ''' <summary>
    ''' Lines of the remote list, split on line feeds. Each line is a pipe-separated record: field 0
    ''' is the base name used for the remote page and the temp files, 1 the relative folder, 2 the
    ''' file name, 3 the size in bytes and 5 the SHA-1 in hex. With publisher format 3 or above,
    ''' field 6 is the chunk count and field 7 the size of the last chunk.
    ''' </summary>
    Private Shared RemoteFileList() As String = Nothing
    ''' <summary>
    ''' Records copied from RemoteFileList that need downloading. A record is pending while it has 7
    ''' fields (format below 3) or 9 fields (format 3 or above). Once its .tmp is ready it gets a
    ''' trailing |DOWNLOADED field, making 8 or 10.
    ''' </summary>
    Private Shared FilesToBeDownloaded() As String = Nothing

    ''' <summary>
    ''' Staging folder for downloads and updater files, ending with a backslash. CheckAndDownload
    ''' replaces this default according to the edition and first-install mode.
    ''' </summary>
    Private Shared TempPath As String = GetAlternateTempPath() & "UpgradeQD\"
    ''' <summary>
    ''' Index in FilesToBeDownloaded of the record whose page is being fetched; the
    ''' DocumentCompleted handler reads it back to know what arrived.
    ''' </summary>
    Private Shared DownloadingIndex As Integer = 0
    ''' <summary>
    ''' Chunk being fetched (1-based, 0 for an unsplit file) and, below, the chunk count of that
    ''' record. The handler copies both and resets them to 0 before processing a page.
    ''' </summary>
    Private Shared ChunkNumberIndex As Integer = 0
    Private Shared MaxNumberOfChunks As Integer = 0
    ''' <summary>
    ''' Set once every pending record has been fetched. The next list page then leads to final
    ''' verification instead of more downloads.
    ''' </summary>
    Private Shared ProcessingEnd As Boolean = False

    ''' <summary>
    ''' Tray icon used for balloon messages when no window is shown. Clicking the balloon launches
    ''' the updater.
    ''' </summary>
    Private Shared WithEvents ControlsSampleNotifyIcon As New Elegant.Ui.NotifyIcon

    Private Shared MyForm As New Form()
    ''' <summary>
    ''' Seconds counted by CloseTimer_Tick since the countdown started.
    ''' </summary>
    Private Shared SecondElapsed As Integer = 0

    ''' <summary>
    ''' True when installing from scratch. Local version checks, name exclusions and update-policy
    ''' checks are skipped, and the updater receives a first-install argument.
    ''' </summary>
    Private Shared ThisIsForFirstInstall As Boolean = False
    ''' <summary>
    ''' True when the channel folder is the beta one. It is compared with the local beta flag before
    ''' an older remote version stops the run.
    ''' </summary>
    Private Shared ImDownloadingABeta As Boolean = False

    ''' <summary>
    ''' Trimmed list lines found up to date, blank or excluded in an earlier pass. The second list
    ''' pass skips them without hashing and never queues them again.
    ''' </summary>
    Private Shared IgnoreList As New List(Of String)
    ''' <summary>
    ''' Copied from the CheckAndDownload argument in first-install mode. When set, LaunchTheUpdater
    ''' treats admin rights as unavailable.
    ''' </summary>
    Private Shared _AvoidElevatingRights As Boolean = False
    ''' <summary>
    ''' Folder under roaming application data that receives the files of profile-image folders from
    ''' the list.
    ''' </summary>
    Private Shared appdatapromoplus As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ProMoPlus"
    ''' <summary>
    ''' Makes sure the encrypted list copy file9999.tmp is written on the first list pass only.
    ''' </summary>
    Private Shared RemoveFileListWasWritten As Boolean = False
    ''' <summary>
    ''' Install folder without a trailing backslash. List folder fields, which start with a
    ''' backslash, are appended to it to locate local copies.
    ''' </summary>
    Private Shared ApplicationInstallPath As String = ApplicationStartupPath()

    ''' <summary>
    ''' Progress window. It is Nothing when running silently, which sends messages to balloons
    ''' instead of the list box.
    ''' </summary>
    Private Shared MyUI As UI = Nothing
    ''' <summary>
    ''' Checked at the start of most steps. When set, the next step calls CloseApp and the process
    ''' ends.
    ''' </summary>
    Friend Shared MustCancel As Boolean = False
    ''' <summary>
    ''' When set, CloseApp deletes the top-level files of TempPath before ending.
    ''' </summary>
    Friend Shared MustDeleteAllTempFiles As Boolean = False
    ''' <summary>
    ''' Publisher format number parsed from the _V suffix of the root address. Below 3, files arrive
    ''' whole; from 3, they may be split into chunks and the decoded data carries one extra trailing
    ''' byte; from 4, the Base64 text is wrapped in paragraph tags.
    ''' </summary>
    Private Shared VersionOfPublisher As Integer = 0
    ''' <summary>
    ''' Retry counter shared by all download failures. A failure retries while it is 5 or less, so
    ''' at most six retries occur, and it is reset to 0 after each stored file.
    ''' </summary>
    Private Shared CounterFailure As Integer = 0
    ''' <summary>
    ''' Suffix added to the Beta or Official channel folder. It also carries the number
    ''' VersionOfPublisher is parsed from, e.g. Official_V4/ gives 4.
    ''' </summary>
    Private Shared VersionExtension As String = "_V4"

    ''' <summary>
    ''' When set, list records inside a profile-image folder are never queued.
    ''' </summary>
    Private Shared AvoidDownloadingProfiles As Boolean = False
    ''' <summary>
    ''' Lets the user start the updater from the balloon shown after staging. The close countdown is
    ''' stopped first so it does not end the process in between.
    ''' </summary>
    Private Shared Sub ControlsSampleNotifyIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As EventArgs) Handles ControlsSampleNotifyIcon.BalloonTipClicked
        CloseTimer.Enabled = False
        LaunchTheUpdater()
    End Sub
    ''' <summary>
    ''' Reports a message in the window when one exists, otherwise as a tray balloon. With a window,
    ''' only the first line of the text is kept and logged, and a warning also opens a blocking
    ''' critical message box. Without one, a five-second balloon appears with a title chosen by
    ''' edition.
    ''' </summary>
    Private Shared Sub ShowNotifyIcon(ByVal Text As String, ByVal Icon As NotificationIcons)
        If Not IsNothing(MyUI) Then
            If InStr(Text, vbCrLf) > 0 Then
                Text = Left(Text, InStr(Text, vbCrLf) - 1)
            End If
            Text = Text.Replace(vbCrLf, "")
            AddToUI(Text & vbCrLf)
            If Icon = NotificationIcons.Warning Then
                MsgBox(Text, MsgBoxStyle.Critical)
            End If
        Else
            ControlsSampleNotifyIcon.Visible = True
            If GlobalEditionPassed <> "PROMOPLUS" Then
                ControlsSampleNotifyIcon.BalloonTipTitle = "QDV 7 - Updates"
            Else
                ControlsSampleNotifyIcon.BalloonTipTitle = "ProMo+ - Updates"
            End If

            ControlsSampleNotifyIcon.BalloonTipText = Text
            If Icon = NotificationIcons.Warning Then
                ControlsSampleNotifyIcon.BalloonTipIcon = ToolTipIcon.Warning
            Else
                ControlsSampleNotifyIcon.BalloonTipIcon = ToolTipIcon.Info
            End If

            ControlsSampleNotifyIcon.Icon = My.Resources.logo_lorsatro_devis_256
            ControlsSampleNotifyIcon.ShowBalloonTip(5000)
        End If
    End Sub
    ''' <summary>
    ''' Disables itself while working and re-enables at the end, so ticks never overlap. While the
    ''' balloon is shown, the process stays alive for up to 30 ticks (about 30 s) to allow a click;
    ''' otherwise it closes after 3. Example: a balloon still showing at tick 30 hides the icon and
    ''' calls CloseApp.
    ''' </summary>
    Private Shared Sub CloseTimer_Tick(sender As Object, e As EventArgs) Handles CloseTimer.Tick
        CloseTimer.Enabled = False
        SecondElapsed += 1
        If ControlsSampleNotifyIcon.IsBalloonTipShown Then
            If SecondElapsed >= 30 Then
                ControlsSampleNotifyIcon.Visible = False
                CloseApp()
            End If
        Else
            If SecondElapsed >= 3 Then
                CloseApp()
            End If

        End If
        CloseTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Fires when a page has not completed within the timeout. The browser is stopped and released
    ''' before the timeout warning, then the process ends.
    ''' </summary>
    Private Shared Sub UpgradeTimer_Tick(sender As Object, e As EventArgs) Handles UpgradeTimer.Tick
        UpgradeTimer.Enabled = False
        If MustCancel Then
            CloseApp()
        End If
        If Not IsNothing(webcontrol) Then
            webcontrol.Stop()
            webcontrol.Dispose()
        End If
        webcontrol = Nothing
        ShowNotifyIcon(My.Resources.CannotCheckUpdatesTimeOut, NotificationIcons.Warning)
        CloseApp()
    End Sub

    ''' <summary>
    ''' Central step of the download chain, entered after each navigation. A page whose title
    ''' matches the list title is parsed for the remote version and the file records. Any other page
    ''' must be the expected file page: its body is stored, decoded and expanded, then
    ''' DownloadAFileIfAny is called for the next file. Each failure either retries after two
    ''' seconds by recreating the browser and re-entering DownloadAFileIfAny, or warns and closes
    ''' once CounterFailure passes 5.
    ''' </summary>
    Private Shared Sub WebControl_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles webcontrol.DocumentCompleted
        If MustCancel Then
            CloseApp()
        End If
        ' Ignores intermediate completion events raised while the browser is still loading. Only
        ' the final one is processed, and it stops the timeout timer.
        If webcontrol.IsBusy = False And webcontrol.ReadyState <> WebBrowserReadyState.Loading Then

            UpgradeTimer.Enabled = False
            Dim SplitTable() As String = Nothing
            ' SplitTable is the record being fetched. While the list page is fetched,
            ' FilesToBeDownloaded is Nothing, so SplitTable stays Nothing.
            If Not IsNothing(FilesToBeDownloaded) Then
                SplitTable = Split(FilesToBeDownloaded(DownloadingIndex), "|")
            End If
            ' List page. The local version comes from the LicenseVersion helpers of the current
            ' edition. On first install it stays 0.0.0, so no remote version counts as older.
            If webcontrol.Document.Title = TitleShouldBe Then
                Dim Elements = webcontrol.Document.GetElementsByTagName("meta")
                Dim RemoteMajorVersion As Integer = 0
                Dim RemoteMinorVersion As Integer = 0
                Dim RemoteMinorSubVersion As Integer = 0
                Dim ForBeta As Boolean = ImDownloadingABeta
                Dim LocalMajorVersion As Integer = 0
                Dim LocalMinorVersion As Integer = 0
                Dim LocalMinorSubVersion As Integer = 0
                Dim LocalBeta As Boolean = False
                If ThisIsForFirstInstall = False Then
                    If GlobalEditionPassed <> "PROMOPLUS" Then
                        LocalMajorVersion = LicenseVersion.GetMajorVersion
                        LocalMinorVersion = LicenseVersion.GetMinorVersion
                        LocalMinorSubVersion = LicenseVersion.GetMinorSubVersion
                        LocalBeta = LicenseVersion.IsBeta
                    Else
                        LocalMajorVersion = ProMoPlus.Apps.LicenseVersion.GetMajorVersion()
                        LocalMinorVersion = ProMoPlus.Apps.LicenseVersion.GetMinorVersion()
                        LocalMinorSubVersion = ProMoPlus.Apps.LicenseVersion.GetMinorSubVersion()
                        LocalBeta = ProMoPlus.Apps.LicenseVersion.IsBeta()
                    End If
                End If
                Dim FoundFlag As Boolean = False
                ' Uses the first meta tag containing the fixed marker followed by a pipe. The
                ' version is the text after that marker up to the next double quote. Example:
                ' 7.2.15 gets a dot appended, so the split yields 7, 2, 15 and an empty tail.
                For Each item As HtmlElement In Elements
                    Dim S As String = item.OuterHtml

                    Dim Temp As Integer = InStr(S, "Alex Sample|")
                    If Temp > 0 Then
                        Dim TempStr As String = Mid(S, Temp + Len("Alex Sample|"))
                        Dim TempStr2 As String = Left(TempStr, InStr(TempStr, Chr(34)) - 1) & "."
                        Dim TempStrSplit() As String = Split(TempStr2, ".")
                        RemoteMajorVersion = CInt(TempStrSplit(0))
                        RemoteMinorVersion = CInt(TempStrSplit(1))
                        RemoteMinorSubVersion = CInt(TempStrSplit(2))
                        FoundFlag = True
                        Exit For
                    End If
                Next
                If FoundFlag = True Then
                    ' Each part is weighted by 1000, which assumes minor parts stay below 1000.
                    ' Example: local 7.2.15 gives 7002015 and remote 7.1.900 gives 7001900, so the
                    ' remote is older.
                    Dim MyL As Long = LocalMajorVersion * 1000L * 1000L + LocalMinorVersion * 1000L + LocalMinorSubVersion
                    Dim MyR As Long = RemoteMajorVersion * 1000L * 1000L + RemoteMinorVersion * 1000L + RemoteMinorSubVersion
                    ' An older remote version ends the run only when both sides are on the same
                    ' channel. A beta user is warned; an official user is closed silently. When no
                    ' version tag is found, the list is processed anyway.
                    If MyR < MyL AndAlso LocalBeta = ForBeta Then
                        'Show Notify and dont update
                        If LocalBeta Then
                            ShowNotifyIcon(String.Format(My.Resources.CurrentReleaseIsGreater, vbCrLf), NotificationIcons.Warning)
                        End If
                        If Not IsNothing(webcontrol) Then
                            webcontrol.Dispose()
                        End If
                        CloseApp()
                    End If
                End If
                ' The body text holds one record per line. CheckFilesToBeDownloaded compares them
                ' with the install folder.
                RemoteFileList = Split(webcontrol.Document.Body.InnerText, vbLf)
                CheckFilesToBeDownloaded()
            Else
                ' File-page branch. Reading field 2 throws when there is no current record, which
                ' is the case when the list page came back with another title; the catch then ends
                ' the run. When a record exists but has fewer than three fields, the catch retries
                ' instead.
                Dim TheIndex As String = ""
                Try
                    TheIndex = SplitTable(2)
                Catch ex As Exception
                    AddToUI(My.Resources.FailureWhileCloseFunction & vbCrLf)
                    If CounterFailure <= 5 Then
                        AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                        CounterFailure += 1
                        waitms(2000)

                        If Not IsNothing(SplitTable) Then
                            If Not IsNothing(webcontrol) Then
                                webcontrol.Dispose()
                            End If
                            webcontrol = New Windows.Forms.WebBrowser
                            DownloadAFileIfAny()
                            Exit Sub
                        Else
                            If Not IsNothing(webcontrol) Then
                                webcontrol.Dispose()
                            End If
                            CloseApp()
                        End If
                    End If
                    ShowNotifyIcon(My.Resources.CannotCheckUpdatesTimeOut, NotificationIcons.Warning)
                    If Not IsNothing(webcontrol) Then
                        webcontrol.Dispose()
                    End If
                    CloseApp()
                End Try

                ' Chunk pages carry an _N suffix in their title and temp names, e.g. chunk 3 gives
                ' _3. Whole files and format below 3 get no suffix.
                Dim ExtensionString As String = ""
                If ChunkNumberIndex <= 0 Or VersionOfPublisher < 3 Then
                    ExtensionString = ""
                Else
                    ExtensionString = "_" & Format(ChunkNumberIndex, "0")
                End If
                ' The title must equal the fixed file-page prefix, then field 2, then that suffix.
                ' A mismatch means the server returned another page, which is retried below.
                If webcontrol.Document.Title = "Update_QDV7_File:" & SplitTable(2) & ExtensionString Then
                    ' Chunk state is copied and reset before any retry path can reach
                    ' DownloadAFileIfAny, which sets it again for the next request.
                    Dim TempChunk As Integer = ChunkNumberIndex
                    ChunkNumberIndex = 0
                    Dim TempMax As Integer = MaxNumberOfChunks
                    MaxNumberOfChunks = 0
                    Dim TempString As String = ""
                    ' The raw page bytes are read as ASCII and the payload is cut out. Everything
                    ' before the body tag, plus 8 characters counted from the tag's start, is
                    ' dropped, and the last 33 characters are removed, leaving the Base64 text.
                    Dim M As MemoryStream = webcontrol.DocumentStream
                    Dim B(M.Length - 1) As Byte
                    M.Read(B, 0, M.Length)
                    TempString = System.Text.Encoding.ASCII.GetString(B)
                    TempString = Mid(TempString, InStr(TempString, "<body>") + 8)
                    TempString = Left(TempString, Len(TempString) - 33)

                    ' TempPath is recreated when missing before writing. A failure follows the
                    ' usual retry rule.
                    Try
                        If Not Directory.Exists(TempPath) Then
                            Directory.CreateDirectory(TempPath)
                        End If
                    Catch ex As Exception
                        AddToUI(My.Resources.FailureWhileCreatingDirectory & vbCrLf)
                        If CounterFailure <= 5 Then
                            AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                            CounterFailure += 1
                            If Not IsNothing(webcontrol) Then
                                webcontrol.Dispose()
                            End If
                            waitms(2000)
                            webcontrol = New Windows.Forms.WebBrowser
                            DownloadAFileIfAny()
                            Exit Sub
                        Else
                            ShowNotifyIcon(String.Format(My.Resources.CannotUpdateTemporaryDir, TempPath), NotificationIcons.Warning)
                            If Not IsNothing(webcontrol) Then
                                webcontrol.Dispose()
                            End If
                            CloseApp()
                        End If

                    End Try


                    ' The Base64 payload is kept as field 0 plus suffix plus .e64, e.g. F12_3.e64.
                    ' Below, it is decoded into a .chunk for a chunk page or into a .zip for a
                    ' whole file.
                    Dim sw As New StreamWriter(TempPath & SplitTable(0) & ExtensionString & ".e64", False)
                    sw.Write(TempString)
                    sw.Close()

                    ' Chunk path. Only the final chunk, whose index equals the chunk count,
                    ' triggers reassembly; earlier chunks stay on disk for ProceedWithSplitFile to
                    ' find.
                    If ExtensionString <> "" And VersionOfPublisher >= 3 Then
                        Try
                            CreateFileFromHTML(TempPath & SplitTable(0) & ExtensionString & ".e64", TempPath & SplitTable(0) & ExtensionString & ".chunk")
                        Catch ex As Exception
                            AddToUI(My.Resources.FailureWhileCreatingFromHTML & vbCrLf)
                            If CounterFailure <= 5 Then
                                AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                                CounterFailure += 1
                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                waitms(2000)
                                webcontrol = New Windows.Forms.WebBrowser
                                DownloadAFileIfAny()
                                Exit Sub
                            Else
                                ShowNotifyIcon(My.Resources.CannotUpdateCompressionFile & SplitTable(0) & ExtensionString & ".e64" & " to: " & TempPath & " " & My.Resources.isimpossible, NotificationIcons.Warning)
                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                CloseApp()

                            End If
                        End Try

                        If TempMax = TempChunk Then

                            ' Joins chunks _1 to _N into field 0 plus .zip, then extracts its
                            ' entry as field 0 plus .tmp. A failed expansion deletes all chunks,
                            ' the zip and the .tmp, so the retry fetches every chunk again.
                            ReassembleFiles(TempPath & SplitTable(0) & ".zip", TempPath & SplitTable(0), TempChunk)
                            Try
                                If ExpandFile(TempPath & SplitTable(0) & ".zip", TempPath & SplitTable(0) & ".tmp") <> 0 Then Throw New InvalidDataException(SplitTable(0) & ".zip")
                            Catch ex As Exception
                                AddToUI(My.Resources.FailureWhileExpandingFile & vbCrLf & ex.Message & "1" & vbCrLf)

                                If CounterFailure <= 5 Then
                                    Try
                                        For i = 1 To TempChunk
                                            File.Delete(TempPath & SplitTable(0) & "_" & i.ToString & ".chunk")
                                        Next
                                        File.Delete(TempPath & SplitTable(0) & ".tmp")
                                        File.Delete(TempPath & SplitTable(0) & ".zip")
                                    Catch exx As Exception

                                    End Try
                                    AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                                    CounterFailure += 1
                                    If Not IsNothing(webcontrol) Then
                                        webcontrol.Dispose()
                                    End If
                                    waitms(2000)
                                    webcontrol = New Windows.Forms.WebBrowser
                                    DownloadAFileIfAny()
                                    Exit Sub
                                Else
                                    ShowNotifyIcon(My.Resources.CannotUpdateExpandingFile & SplitTable(0) & ".zip" & " to: " & TempPath & SplitTable(0) & ".tmp " & My.Resources.isimpossible, NotificationIcons.Warning)
                                    If Not IsNothing(webcontrol) Then
                                        webcontrol.Dispose()
                                    End If
                                    CloseApp()
                                End If

                            End Try
                            ' Marks the record done only while it still has the pending field
                            ' count, so the mark is never appended twice.
                            If (SplitTable.Length < 8 And VersionOfPublisher < 3) Or (SplitTable.Length < 10 And VersionOfPublisher >= 3) Then 'Means not downloaded
                                FilesToBeDownloaded(DownloadingIndex) = FilesToBeDownloaded(DownloadingIndex) & "|" & "DOWNLOADED"
                            End If
                        End If
                    Else
                        ' Whole-file path. The .e64 is decoded into field 0 plus .zip and
                        ' extracted to field 0 plus .tmp, with the same retry rules as chunks.
                        Try
                            CreateFileFromHTML(TempPath & SplitTable(0) & ".e64", TempPath & SplitTable(0) & ".zip")
                        Catch ex As Exception
                            AddToUI(My.Resources.FailureWhileCreatingFromHTML & vbCrLf)
                            If CounterFailure <= 5 Then
                                AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                                CounterFailure += 1
                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                waitms(2000)
                                webcontrol = New Windows.Forms.WebBrowser
                                DownloadAFileIfAny()
                                Exit Sub
                            Else
                                ShowNotifyIcon(My.Resources.CannotUpdateCompressionFile & SplitTable(0) & ".e64" & " to: " & TempPath & " " & My.Resources.isimpossible, NotificationIcons.Warning)
                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                CloseApp()

                            End If
                        End Try

                        Try
                            If ExpandFile(TempPath & SplitTable(0) & ".zip", TempPath & SplitTable(0) & ".tmp") <> 0 Then Throw New InvalidDataException(SplitTable(0) & ".zip")
                        Catch ex As Exception
                            AddToUI(My.Resources.FailureWhileExpandingFile & vbCrLf & ex.Message & "2" & vbCrLf)
                            AddToUI(TempPath & SplitTable(0) & ".zip" & vbCrLf)
                            AddToUI(TempPath & SplitTable(0) & ".tmp" & vbCrLf)
                            AddToUI(ApplicationStartupPath() & vbCrLf)
                            If CounterFailure <= 5 Then
                                AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                                CounterFailure += 1
                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                waitms(2000)
                                webcontrol = New Windows.Forms.WebBrowser
                                DownloadAFileIfAny()
                                Exit Sub
                            Else
                                ShowNotifyIcon(My.Resources.CannotUpdateExpandingFile & SplitTable(0) & ".zip" & " to: " & TempPath & SplitTable(0) & ".tmp " & My.Resources.isimpossible, NotificationIcons.Warning)
                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                CloseApp()
                            End If

                        End Try

                        If (SplitTable.Length < 8 And VersionOfPublisher < 3) Or (SplitTable.Length < 10 And VersionOfPublisher >= 3) Then 'Means not downloaded
                            FilesToBeDownloaded(DownloadingIndex) = FilesToBeDownloaded(DownloadingIndex) & "|" & "DOWNLOADED"
                        End If
                    End If
                    ' A stored file clears the failure counter. DownloadAFileIfAny then requests
                    ' the next pending record, or refetches the list when none is left.
                    CounterFailure = 0
                    DownloadAFileIfAny()
                Else
                    ' Title mismatch. The page is retried with a fresh browser; after the last
                    ' retry, the requested URL is reported as not found.
                    AddToUI(My.Resources.FailureWhileCheckingTitle & vbCrLf)
                    If CounterFailure <= 5 Then
                        AddToUI(My.Resources.Retrying & " " & CounterFailure.ToString() & vbCrLf)
                        CounterFailure += 1
                        If Not IsNothing(webcontrol) Then
                            webcontrol.Dispose()
                        End If
                        waitms(2000)
                        webcontrol = New Windows.Forms.WebBrowser
                        DownloadAFileIfAny()
                        Exit Sub
                    Else
                        ShowNotifyIcon(String.Format(My.Resources.RemoteFileNotFound, webcontrol.Url.ToString), NotificationIcons.Warning)
                        If Not IsNothing(webcontrol) Then
                            webcontrol.Dispose()
                        End If
                        CloseApp()
                    End If

                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads a whole file into a byte array. The length is read first so that ReadBytes asks for
    ''' the whole file in one call.
    ''' </summary>
    Public Shared Function FileToByteArray(ByVal TheFile As String) As Byte()
        Dim fInfo As System.IO.FileInfo
        Dim FileSize As Long
        fInfo = New System.IO.FileInfo(TheFile)
        FileSize = fInfo.Length
        Dim rawData() As Byte
        Dim fs As System.IO.FileStream = New System.IO.FileStream(TheFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(fs)
        rawData = br.ReadBytes(CInt(FileSize))
        br.Close()
        fs.Close()
        Return rawData
    End Function
    ''' <summary>
    ''' Writes the array to a new or truncated file through a copy of its bytes. The ByRef array
    ''' itself is not modified.
    ''' </summary>
    Public Shared Sub ByteArrayToFile(ByRef SourceArray() As Byte, ByVal FullPathToFile As String)

        Dim fs As New System.IO.FileStream(FullPathToFile, System.IO.FileMode.Create)
        Dim bw As New System.IO.BinaryWriter(fs)
        Dim TempArray(SourceArray.Length - 1) As Byte

        ' Loop through each byte and add it to our object 
        For i = 0 To SourceArray.Length - 1
            TempArray(i) = SourceArray(i)
        Next
        bw.Write(TempArray)
        bw.Close()
        fs.Close()
    End Sub
    ''' <summary>
    ''' Joins RootSourceFiles_1.chunk through RootSourceFiles_pieces.chunk, in that order, into
    ''' outputFile. Any old output is deleted first so that CreateNew succeeds. A missing chunk
    ''' throws from the FileStream constructor. The result is False in every case, and callers
    ''' ignore it.
    ''' </summary>
    Friend Shared Function ReassembleFiles(ByVal outputFile As String, ByVal RootSourceFiles As String, ByVal pieces As Integer) As Boolean
        ' This is to check that file do not exists already

        If File.Exists(outputFile) Then
            File.Delete(outputFile)
        End If

        ' declare some usefull variable
        Dim i As Integer = 0
        Dim SourceStream As FileStream
        Dim DestinationStream As New FileStream(outputFile, FileMode.CreateNew)

        ' We gonna readbytes of this stream (source file).
        Dim ReadBytes As Int32
        ' Each Read call asks for one byte; the loop for a piece stops when Read returns 0 at its
        ' end.
        Dim SizeOfChunk As Integer = 1

        ' an array of the same size of ReadBytes ( Can change to a bigger buffer if
        ' needed) 
        Dim ReadBuffer(SizeOfChunk) As Byte

        ' Loop the number of pieces available.
        For i = 1 To pieces

            ' Open the source stream (file) based on the current index of the loop
            SourceStream = New FileStream(RootSourceFiles & "_" & i.ToString & ".chunk", FileMode.Open)

            ' Start Reading bytes from the Ssource , 
            ' leaving the size of chunk because of the final part which is less in size
            ' and should stop before getting an error.
            Do
                ReadBytes = SourceStream.Read(ReadBuffer, 0, SizeOfChunk)
                DestinationStream.Write(ReadBuffer, 0, ReadBytes)
            Loop While ReadBytes > 0

            ' Close this routine's stream
            SourceStream.Close()

            ' Resume the loop based on the number of pieces.
        Next


        DestinationStream.Close()

        Return False
    End Function
    ''' <summary>
    ''' Decides which list records to download by comparing them with the install folder. On the
    ''' first pass it queues records through AppendToDownload and starts DownloadAFileIfAny. Once
    ''' ProcessingEnd is set, the same comparison rebuilds FilesToBeDownloaded from the fresh list
    ''' and hands over to CheckEveryNeededFileIsAvailable.
    ''' </summary>
    Private Shared Sub CheckFilesToBeDownloaded()

        Dim MyPath As String = ApplicationStartupPath()
        ' Under a debugger, a fixed program folder is used when looking for the keep markers and
        ' the updater service.
        If System.Diagnostics.Debugger.IsAttached = True Then
            MyPath = "C:\Program Files\QDV 7"
        End If
        If MustCancel Then
            CloseApp()
        End If
        AddToUI(My.Resources.CheckingFileToDownload & vbCrLf)

        ' A custom DLL is kept, not overwritten, only when its Keep*.inf marker and the DLL itself
        ' both exist in the program folder.
        Dim KeepCustomA As Boolean = False
        Dim KeepCustomF As Boolean = False
        Dim KeepCustomC As Boolean = False
        If File.Exists(MyPath & "\KeepCustomArticles.inf") AndAlso File.Exists(MyPath & "\Custom_Articles.dll") Then
            KeepCustomA = True
        End If
        If File.Exists(MyPath & "\KeepCustomFunctions.inf") AndAlso File.Exists(MyPath & "\Custom_Functions.dll") Then
            KeepCustomF = True
        End If
        If File.Exists(MyPath & "\KeepCustomConnection.inf") AndAlso File.Exists(MyPath & "\Custom_Connection.dll") Then
            KeepCustomC = True
        End If

        ' An installed updater service is left out of updates, but it is downloaded on a first
        ' install.
        Dim KeepUpdater As Boolean = False
        If ThisIsForFirstInstall = False AndAlso File.Exists(MyPath & "\QDVUpdateUpdaterService.exe") Then
            KeepUpdater = True
        End If

        ' Names of root-folder files that must not be downloaded, filled only on updates. The
        ' array has 1001 slots.
        Dim myList(1000) As String
        Dim myList_Count As Integer = 0
        If ThisIsForFirstInstall = False Then
            For i = 0 To RemoteFileList.Length - 1

                If RemoteFileList(i).Trim <> "" Then
                    Dim TempSplit() As String = Split(RemoteFileList(i), "|") 'TempSplit(1) should be \ and TempSplit(2) is the file name

                    Dim MustNotDownload As Boolean = False

                    ' Field 1 is the relative folder and field 2 the file name. Any folder
                    ' containing UNINSTALL\ and any name containing UNINSTALL. is excluded,
                    ' ignoring case.
                    If InStr(TempSplit(1).ToUpper, "UNINSTALL\") > 0 Then
                        MustNotDownload = True
                    End If

                    If InStr(TempSplit(2).ToUpper, "UNINSTALL.") > 0 Then
                        MustNotDownload = True
                    End If

                    ' Excluded names include the integrity and settings files, the language
                    ' marker, the kept updater service, any *.RUNONCE file, the version marker,
                    ' names listed under the \32 bits\ folder, and the kept custom DLLs. Padding
                    ' with spaces before Right keeps the suffix test valid for names shorter than
                    ' 8 characters.
                    If MustNotDownload = True OrElse UCase(Trim(TempSplit(2))) = UCase("checkintegrity.dat") OrElse UCase(Trim(TempSplit(2))) = UCase("WebDownloaderSettings.inf") OrElse UCase(Trim(TempSplit(2))) = UCase("InstalLang.inf") OrElse (UCase(Trim(TempSplit(2))) = UCase("QDVUpdateUpdaterService.exe") And KeepUpdater = True) OrElse Right(Space(10) & UCase(Trim(TempSplit(2))), 8) = ".RUNONCE" OrElse UCase(Trim(TempSplit(2))) = UCase("QDVVersionNew.inf") OrElse UCase(Trim(TempSplit(1))) = UCase(Trim("\32 bits\")) OrElse (KeepCustomA = True And UCase(Trim(TempSplit(2))) = UCase("Custom_Articles.dll")) OrElse (KeepCustomF = True And UCase(Trim(TempSplit(2))) = UCase("Custom_Functions.dll")) OrElse (KeepCustomC = True And UCase(Trim(TempSplit(2))) = UCase("Custom_Connection.dll")) Then
                        'We shall not download them
                        If myList_Count <= 1000 Then
                            myList(myList_Count) = TempSplit(2)
                            myList_Count += 1
                        End If
                    End If
                    ' ENFORCE*.DAT files are excluded unless the install folder holds
                    ' clickoncetargets.dat. Padding with seven spaces keeps the prefix test valid
                    ' for short names.
                    If File.Exists(ApplicationInstallPath & "\clickoncetargets.dat") = False AndAlso Left(UCase(Trim(TempSplit(2))) & Space(7), 7) = "ENFORCE" AndAlso Right(Space(4) & UCase(Trim(TempSplit(2))), 4) = ".DAT" Then
                        myList(myList_Count) = TempSplit(2)
                        myList_Count += 1
                    End If

                End If

            Next
        End If


        ' On the first pass only, each list line is encrypted with Crypto.EncryptData and saved as
        ' file9999.tmp. Its size and SHA-1 later go into Can_Update.inf as an extra record.
        If RemoveFileListWasWritten = False AndAlso Not IsNothing(RemoteFileList) Then
            Dim sw As New StreamWriter(TempPath & "file9999.tmp", False)
            For i = 0 To UBound(RemoteFileList)
                sw.WriteLine(Crypto.EncryptData(RemoteFileList(i)))
            Next
            sw.Close()
            RemoveFileListWasWritten = True
        End If

        ' A record is queued when its local copy is missing, differs in size from field 3, or has
        ' a SHA-1 other than field 5 (compared in upper case). Everything not queued, including
        ' blank and excluded lines, goes into IgnoreList.
        For i = 0 To RemoteFileList.Length - 1
            Dim Passed As Boolean = False
            If RemoteFileList(i).Trim <> "" Then
                If IgnoreList.Contains(RemoteFileList(i).Trim) Then
                    Continue For
                End If
                Dim TempSplit() As String = Split(RemoteFileList(i), "|") 'TempSplit(1) should be \ and TempSplit(2) is the file name
                Dim NoToDownload As Boolean = False
                ' Exclusion by name applies only to records whose folder field is exactly a single
                ' backslash, the install root.
                If ThisIsForFirstInstall = False AndAlso TempSplit(1) = "\" Then
                    For k = 0 To myList_Count - 1
                        If Trim(UCase(myList(k))) = Trim(UCase(TempSplit(2))) Then
                            NoToDownload = True
                            Exit For
                        End If
                    Next
                End If
                ' Profile-image records are skipped when AvoidDownloadingProfiles is set; the
                ' folder test ignores case.
                If AvoidDownloadingProfiles AndAlso InStr(TempSplit(1).ToLower, "\_Reserved_ImageOfProfiles\".ToLower) > 0 Then
                    NoToDownload = True
                End If
                If NoToDownload = False Then
                    ' The local path is the install folder plus the folder and name fields,
                    ' redirected to application data for profile-image folders.
                    If File.Exists(AdaptApplicationInstallPathWhenUsedWithProMoPlus(ApplicationInstallPath & TempSplit(1)) & TempSplit(2)) Then
                        Dim FileLocalInfos As FileInfo = New FileInfo(AdaptApplicationInstallPathWhenUsedWithProMoPlus(ApplicationInstallPath & TempSplit(1)) & TempSplit(2))
                        ' The size field is converted with CInt, so it must hold a whole number.
                        If FileLocalInfos.Length = CInt(TempSplit(3)) Then
                            Dim KK As String = TempSplit(5).Trim.ToUpper
                            Dim R1 As String = GetChecksum(AdaptApplicationInstallPathWhenUsedWithProMoPlus(ApplicationInstallPath & TempSplit(1)) & TempSplit(2))
                            If R1.Trim.ToUpper <> KK Or R1 = "" Then
                                AppendToDownload(i)
                                Passed = True
                            End If
                        Else
                            AppendToDownload(i)
                            Passed = True
                        End If
                    Else
                        AppendToDownload(i)
                        Passed = True
                    End If
                End If
            End If
            If Passed = False Then
                IgnoreList.Add(RemoteFileList(i).Trim)
            End If
        Next


        ' The first pass starts downloading. The second pass, reached after DownloadAFileIfAny ran
        ' out of records, goes to verification.
        If ProcessingEnd = False Then
            DownloadAFileIfAny()
        Else
            CheckEveryNeededFileIsAvailable()
        End If

    End Sub

    ''' <summary>
    ''' Maps a path containing \_Reserved_ImageOfProfiles\ (any case) into the application-data
    ''' subfolder. The backslash that ends the marker, and everything after it, is kept. Example:
    ''' C:\App\_Reserved_ImageOfProfiles\A\ becomes the application-data subfolder followed by \A\.
    ''' Other paths come back unchanged.
    ''' </summary>
    Private Shared Function AdaptApplicationInstallPathWhenUsedWithProMoPlus(ByVal ApplicationPath As String) As String

        Dim Temp As Integer = InStr(ApplicationPath.ToLower, "\_Reserved_ImageOfProfiles\".ToLower)
        If Temp > 0 Then
            Return appdatapromoplus & Mid(ApplicationPath, Temp + Len("\_Reserved_ImageOfProfiles\") - 1).Trim
        Else
            Return ApplicationPath
        End If
    End Function
    ''' <summary>
    ''' Cleanup used when verification finds a bad staged file. Each pending record's .tmp with the
    ''' wrong size or SHA-1 is deleted, so a later run downloads it again. A warning appears if any
    ''' delete failed, and the process then ends.
    ''' </summary>
    Private Shared Sub DeleteWrongFiles()
        If MustCancel Then
            CloseApp()
        End If
        AddToUI(My.Resources.DeletingWrongFile & vbCrLf)

        Dim UnableFlag As Boolean = False
        Dim i As Integer = 0
        For i = 0 To FilesToBeDownloaded.Length - 1
            Dim SplitTable() As String = Split(FilesToBeDownloaded(i), "|")
            ' Only records still carrying the pending field count (7 or 9) are examined.
            If ((SplitTable.Length = 7 And VersionOfPublisher < 3) Or (SplitTable.Length = 9 And VersionOfPublisher >= 3)) AndAlso File.Exists(TempPath & SplitTable(0) & ".tmp") Then
                Dim FileLocalInfos As FileInfo = New FileInfo(TempPath & SplitTable(0) & ".tmp")
                If FileLocalInfos.Length = CInt(SplitTable(3)) Then
                    Dim KK As String = SplitTable(5).Trim.ToUpper
                    Dim R1 As String = GetChecksum(TempPath & SplitTable(0) & ".tmp")
                    If R1.Trim.ToUpper <> KK Or R1 = "" Then
                        Try
                            File.Delete(TempPath & SplitTable(0) & ".tmp")
                        Catch ex As System.Exception
                            UnableFlag = True
                        End Try
                    End If
                Else
                    Try
                        File.Delete(TempPath & SplitTable(0) & ".tmp")
                    Catch ex As System.Exception
                        UnableFlag = True
                    End Try
                End If
            End If
        Next
        If UnableFlag = True Then
            ShowNotifyIcon(String.Format(My.Resources.CannotUpdateDirectory, TempPath), NotificationIcons.Warning)
        End If

        CloseApp()
    End Sub
    ''' <summary>
    ''' Final stage after the second list pass. It checks that each pending record has a correct
    ''' .tmp; a bad one ends the run through DeleteWrongFiles. It then clears leftover archives,
    ''' stages the updater executables and helper DLLs in TempPath, and writes the Can_Update.inf
    ''' manifest. Finally it applies the update policy to launch, offer or drop the update.
    ''' </summary>
    Private Shared Sub CheckEveryNeededFileIsAvailable()
        If MustCancel Then
            CloseApp()
        End If
        AddToUI(My.Resources.CheckAllFileAccess & vbCrLf)
        Dim UnableFlag As Boolean = False
        Dim i As Integer
        ' A missing .tmp, a wrong size or a wrong SHA-1 all lead to DeleteWrongFiles, which ends
        ' the process and does not return here.
        For i = 0 To FilesToBeDownloaded.Length - 1
            Dim SplitTable() As String = Split(FilesToBeDownloaded(i), "|")
            If (SplitTable.Length = 7 And VersionOfPublisher < 3) Or (SplitTable.Length = 9 And VersionOfPublisher >= 3) Then
                If File.Exists(TempPath & SplitTable(0) & ".tmp") Then
                    Dim FileLocalInfos As FileInfo = New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    If FileLocalInfos.Length = CInt(SplitTable(3)) Then
                        Dim KK As String = SplitTable(5).Trim.ToUpper
                        Dim R1 As String = GetChecksum(TempPath & SplitTable(0) & ".tmp")
                        If R1.Trim.ToUpper <> KK Or R1 = "" Then
                            If Not IsNothing(webcontrol) Then
                                webcontrol.Dispose()
                            End If
                            DeleteWrongFiles()
                        End If
                    Else
                        If Not IsNothing(webcontrol) Then
                            webcontrol.Dispose()
                        End If
                        DeleteWrongFiles()
                    End If
                Else
                    If Not IsNothing(webcontrol) Then
                        webcontrol.Dispose()
                    End If
                    DeleteWrongFiles()
                End If
            End If
        Next
        ' Decoded .zip archives and *.x64 files are removed before staging. A file that cannot be
        ' deleted ends the run.
        Dim myFiles() As String = Directory.GetFiles(TempPath, "*.zip")
        For Each myfile In myFiles
            Try
                File.Delete(myfile)
            Catch ex As Exception
                ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, myfile), NotificationIcons.Warning)
                CloseApp()
            End Try
        Next
        myFiles = Directory.GetFiles(TempPath, "*.x64")
        For Each myfile In myFiles
            Try
                File.Delete(myfile)
            Catch ex As Exception
                ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, myfile), NotificationIcons.Warning)
                CloseApp()
            End Try
        Next

        Dim CanCopyAdmin As Boolean = False
        Dim CanCopyNonAdmin As Boolean = False
        Dim CanCopyUpdaterDLL As Boolean = False
        Dim CanCopyCLI4 As Boolean = False
        Dim CanCopyIWshRuntimeLibrary As Boolean = False
        Dim CanCopyShell32 As Boolean = False
        Dim CanCopyUpdaterService As Boolean = False
        ' The pointer size picks which ChilkatDotNet4.dll record is staged: the one from the 32
        ' bits\ folder in a 32-bit process, the one from 64 bits\ in a 64-bit process.
        Dim myRunningMode As Integer = getWindowsRunningMode() '32 or 64 bits

        ' Helper files downloaded in this run are copied from their field-0 .tmp to their real
        ' names in TempPath, overwriting older copies.
        For i = 0 To FilesToBeDownloaded.Length - 1
            Dim SplitTable() As String = Split(FilesToBeDownloaded(i), "|")

            If UCase(SplitTable(2)) = UCase("QDV7_Updater_Admin.exe") Then
                Try
                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "QDV7_Updater_Admin.exe", True)
                    CanCopyAdmin = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater_Admin.exe") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try
            ElseIf UCase(SplitTable(2)) = UCase("QDV7_Updater_Service.exe") AndAlso GlobalEditionPassed <> "PROMOPLUS" Then
                Try

                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "QDV7_Updater_Service.exe", True)
                    CanCopyUpdaterService = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater_Service.exe") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try

            ElseIf UCase(SplitTable(2)) = UCase("QDV7_Updater_NonAdmin.exe") Then
                Try

                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "QDV7_Updater_NonAdmin.exe", True)
                    CanCopyNonAdmin = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater_NonAdmin.exe") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try
            ElseIf UCase(SplitTable(2)) = UCase("QDV7_Updater.dll") Then
                Try

                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "QDV7_Updater.dll", True)
                    CanCopyUpdaterDLL = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try
            ElseIf (myRunningMode = 32 AndAlso UCase(SplitTable(2)) = UCase("ChilkatDotNet4.dll") AndAlso UCase(SplitTable(1)) = "32 bits\") OrElse (myRunningMode = 64 AndAlso UCase(SplitTable(2)) = UCase("ChilkatDotNet4.dll") AndAlso UCase(SplitTable(1)) = "64 bits\") Then
                Try

                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "ChilkatDotNet4.dll", True)
                    CanCopyCLI4 = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "ChilkatDotNet4.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try
            ElseIf UCase(SplitTable(2)) = UCase("Interop.IWshRuntimeLibrary.dll") Then
                Try

                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "Interop.IWshRuntimeLibrary.dll", True)
                    CanCopyIWshRuntimeLibrary = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "Interop.IWshRuntimeLibrary.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try
            ElseIf UCase(SplitTable(2)) = UCase("Interop.Shell32.dll") Then
                Try

                    Dim fi2 As New FileInfo(TempPath & SplitTable(0) & ".tmp")
                    fi2.CopyTo(TempPath & "Interop.Shell32.dll", True)
                    CanCopyShell32 = True
                Catch ex As System.Exception
                    ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "Interop.Shell32.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                    CloseApp()
                End Try
            End If


        Next
        ' Each helper not downloaded now must still be staged. On first install, a copy already in
        ' TempPath is accepted; otherwise the installed copy is copied over. With neither
        ' available, the run ends with a not-found warning. The updater service is required only
        ' outside the alternate edition.
        If CanCopyAdmin = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "QDV7_Updater_Admin.exe") Then
                CanCopyAdmin = True
            Else
                If File.Exists(ApplicationInstallPath & "\QDV7_Updater_Admin.exe") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\QDV7_Updater_Admin.exe")
                        fi2.CopyTo(TempPath & "QDV7_Updater_Admin.exe", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater_Admin.exe") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else

                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " -QDV7_Updater_Admin.exe", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If
        End If
        If CanCopyNonAdmin = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "QDV7_Updater_NonAdmin.exe") Then
                CanCopyNonAdmin = True
            Else
                If File.Exists(ApplicationInstallPath & "\QDV7_Updater_NonAdmin.exe") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\QDV7_Updater_NonAdmin.exe")
                        fi2.CopyTo(TempPath & "QDV7_Updater_NonAdmin.exe", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater_NonAdmin.exe") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else

                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " -QDV7_Updater_NonAdmin.exe", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If
        End If
        If GlobalEditionPassed <> "PROMOPLUS" AndAlso CanCopyUpdaterService = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "QDV7_Updater_Service.exe") Then
                CanCopyUpdaterService = True
            Else
                If File.Exists(ApplicationInstallPath & "\QDV7_Updater_Service.exe") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\QDV7_Updater_Service.exe")
                        fi2.CopyTo(TempPath & "QDV7_Updater_Service.exe", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater_Service.exe") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else
                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " -QDV7_Updater_Service.exe", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If

        End If
        If CanCopyUpdaterDLL = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "QDV7_Updater.dll") Then
                CanCopyUpdaterDLL = True
            Else
                If File.Exists(ApplicationInstallPath & "\QDV7_Updater.dll") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\QDV7_Updater.dll")
                        fi2.CopyTo(TempPath & "QDV7_Updater.dll", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "QDV7_Updater.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else
                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " QDV7_Updater.dll", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If

        End If
        If CanCopyCLI4 = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "ChilkatDotNet4.dll") Then
                CanCopyCLI4 = True
            Else
                If File.Exists(ApplicationInstallPath & "\ChilkatDotNet4.dll") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\ChilkatDotNet4.dll")
                        fi2.CopyTo(TempPath & "ChilkatDotNet4.dll", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "ChilkatDotNet4.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else
                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " ChilkatDotNet4.dll", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If

        End If

        If CanCopyIWshRuntimeLibrary = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "Interop.IWshRuntimeLibrary.dll") Then
                CanCopyIWshRuntimeLibrary = True
            Else
                If File.Exists(ApplicationInstallPath & "\Interop.IWshRuntimeLibrary.dll") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\Interop.IWshRuntimeLibrary.dll")
                        fi2.CopyTo(TempPath & "Interop.IWshRuntimeLibrary.dll", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "Interop.IWshRuntimeLibrary.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else
                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " -Interop.IWshRuntimeLibrary.dll", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If

        End If

        If CanCopyShell32 = False Then
            If ThisIsForFirstInstall AndAlso File.Exists(TempPath & "Interop.Shell32.dll") Then
                CanCopyShell32 = True
            Else
                If File.Exists(ApplicationInstallPath & "\Interop.Shell32.dll") Then
                    Try
                        Dim fi2 As New FileInfo(ApplicationInstallPath & "\Interop.Shell32.dll")
                        fi2.CopyTo(TempPath & "Interop.Shell32.dll", True)
                    Catch ex As System.Exception
                        ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "Interop.Shell32.dll") & " " & My.Resources.TempInstallerNoCopy, NotificationIcons.Warning)
                        CloseApp()
                    End Try
                Else
                    ShowNotifyIcon(My.Resources.TempInstallerNotfound & " -Interop.Shell32.dll", NotificationIcons.Warning)
                    CloseApp()
                End If
            End If
        End If

        ' Can_Update.inf holds the install folder under [SECTION_1], then one line per pending
        ' record with its DOWNLOADED mark, then the integrity record, and ends with [SECTION_2].
        Dim sw As New StreamWriter(TempPath & "Can_Update.inf", False)
        sw.WriteLine("[SECTION_1]")
        sw.WriteLine(ApplicationInstallPath)
        'Here we copy all file list
        Dim WriteFlag As Boolean = False
        For i = 0 To FilesToBeDownloaded.Length - 1
            sw.WriteLine(FilesToBeDownloaded(i))
            WriteFlag = True
        Next
        If WriteFlag = True Then
            Dim FileLocalInfos As FileInfo = New FileInfo(TempPath & "file9999.tmp")
            Dim MyHash As String = GetChecksum(TempPath & "file9999.tmp")
            ' Integrity record in the same pipe format: base name file9999 in the root folder
            ' under the name checkintegrity.dat, with the real size and SHA-1, a fixed field 4 and
            ' a chunk count of 0.
            Dim RNDA As String = "file9999|\|checkintegrity.dat|" & FileLocalInfos.Length.ToString.Trim & "|40830.593461|" & MyHash & "|0|"
            sw.WriteLine(RNDA)
        End If
        sw.WriteLine("[SECTION_2]")
        sw.Close()
        If Not IsNothing(webcontrol) Then
            webcontrol.Dispose()
        End If
        ' NO_UPDATE_ALLOWED, from the status file or else from the registry, blocks the launch. A
        ' first install skips both checks.
        Dim MayNotUpdate As Boolean = False

        Dim Temp As String = AccessRegistry.ReadUpdateStatusFromFile()

        If ThisIsForFirstInstall = False Then
            If UCase(Trim(Temp)) = "NO_UPDATE_ALLOWED" Then
                MayNotUpdate = True
            Else

                Dim o As Object = Nothing
                Dim WasOK As Boolean = False
                If GlobalEditionPassed <> "PROMOPLUS" Then
                    o = AccessRegistry.ReadAKeyCUandLM("UpdateStatus", WasOK)
                Else
                    o = AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateStatus", WasOK)
                End If

                If Not IsNothing(o) Then
                    If CStr(o) = "NO_UPDATE_ALLOWED" Then
                        MayNotUpdate = True
                    End If
                End If
            End If
        End If

        ' Allowed case. With a window, a mandatory update (from the must-update file or the
        ' UserMustUpgrade registry value) is announced and launched. An optional one is offered in
        ' a Yes/No box, and a first install launches directly. Without a window, the balloon stays
        ' clickable while CloseTimer counts down.
        If MayNotUpdate = False Then
            If ThisIsForFirstInstall = False Then
                ShowNotifyIcon(My.Resources.UpdateIsAvailaible & vbCrLf & My.Resources.InstallItNow & vbCrLf & My.Resources.OperationTakesAFew, NotificationIcons.Information)
            End If

            If Not IsNothing(MyUI) Then
                MyUI.Button1.Enabled = False
                If ThisIsForFirstInstall = False Then
                    Dim UserMustUpdate As Boolean = AccessRegistry.ReadUserMustUpdateFromFile()
                    If UserMustUpdate = False Then
                        UserMustUpdate = ReadUserMustUpgradeFromRegistry()
                    End If

                    If UserMustUpdate = False Then
                        If MsgBox(My.Resources.UpdateIsAvailaible & vbCrLf & My.Resources.ClickToInstallNow & vbCrLf & My.Resources.OperationTakesAFew, MsgBoxStyle.SystemModal Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Resources.InstallRightNow) = MsgBoxResult.Yes Then
                            LaunchTheUpdater()
                        End If
                    Else
                        MsgBox(My.Resources.AnUpdateIsAboutToBeInstalled & vbCrLf & vbCrLf & My.Resources.OperationTakesAFew, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, My.Resources.Updating)
                        LaunchTheUpdater()
                        End
                    End If
                Else
                    LaunchTheUpdater()
                End If
                CloseApp()
            Else
                CloseTimer.Enabled = True
            End If
        Else
            ' Blocked case. The manifest just written is removed and the process ends.
            Try
                File.Delete(TempPath & "Can_Update.inf")
            Catch ex As System.Exception

            End Try
            End
        End If

    End Sub
    ''' <summary>
    ''' Single exit point of the run: optional temp cleanup, window disposal, then End. End stops
    ''' the process, so no caller continues after this call.
    ''' </summary>
    Friend Shared Sub CloseApp()
        If MustDeleteAllTempFiles Then
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(TempPath, FileIO.SearchOption.SearchTopLevelOnly, "*.*")
                FileIO.FileSystem.DeleteFile(foundFile, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            Next
        End If
        If Not IsNothing(MyUI) Then
            MyUI.Dispose()
        End If
        End
    End Sub
    ''' <summary>
    ''' Walks FilesToBeDownloaded and requests the first missing file or chunk, returning as soon as
    ''' one navigation starts; the DocumentCompleted handler calls it again after each page. With
    ''' nothing queued, it reports that the program is current and ends. When every record is done,
    ''' it sets ProcessingEnd and fetches the list again for the verification pass.
    ''' </summary>
    Private Shared Sub DownloadAFileIfAny()
        If MustCancel Then
            CloseApp()
        End If
        If IsNothing(FilesToBeDownloaded) Then
            AddToUI(My.Resources.NoMoreFile & vbCrLf)
            Application.DoEvents()
            If Not IsNothing(MyUI) Then
                MyUI.Button1.Enabled = False
                If GlobalEditionPassed <> "PROMOPLUS" Then
                    clTopMostMessageBox.Show(My.Resources.RunningLatestVersion, My.Resources.IsUpToDate, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Else
                    clTopMostMessageBox.Show(My.Resources.RunningLatestVersion, My.Resources.PMIsUpToDate, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            End If
            CloseApp()

        End If
        Dim Temp As Integer = 0
        For Temp = 0 To FilesToBeDownloaded.Length - 1
            Dim SplitTable() As String = Split(FilesToBeDownloaded(Temp), "|")
            ' Format below 3: records with 7 fields are pending and are always handled as whole
            ' files.
            If VersionOfPublisher < 3 Then
                If SplitTable.Length = 7 Then
                    DownloadingIndex = Temp
                    ChunkNumberIndex = 0
                    MaxNumberOfChunks = 0
                    SetProgressBars()
                    If Not IsNothing(MyUI) AndAlso Temp <= MyUI.ProgressBar1.Maximum Then
                        MyUI.ProgressBar1.Value = Temp
                    End If
                    If ProceedWithNormalFile(SplitTable, Temp) = True Then
                        Exit Sub
                    End If
                End If
            Else
                ' Format 3 or above: a pending record (9 fields) is skipped when its .tmp already
                ' has the SHA-1 in field 5. Unlike the other checks, this comparison is
                ' case-sensitive and untrimmed. Field 6 is the chunk count, where 0 means a whole
                ' file.
                If SplitTable.Length = 9 Then

                    Dim CanSkip As Boolean = False
                    If File.Exists(TempPath & SplitTable(0) & ".tmp") Then
                        Dim myChecksum As String = GetChecksum(TempPath & SplitTable(0) & ".tmp")
                        Dim remoteChecksum As String = SplitTable(5)
                        If myChecksum = remoteChecksum Then
                            CanSkip = True
                        End If
                    End If
                    If CanSkip = False Then

                        If CInt(SplitTable(6)) <> 0 Then
                            DownloadingIndex = Temp
                            SetProgressBars()
                            If Not IsNothing(MyUI) AndAlso Temp <= MyUI.ProgressBar1.Maximum Then
                                MyUI.ProgressBar1.Value = Temp
                            End If

                            If ProceedWithSplitFile(SplitTable, Temp, CInt(SplitTable(6))) = True Then
                                Exit Sub
                            End If
                        Else
                            DownloadingIndex = Temp
                            ChunkNumberIndex = 0
                            MaxNumberOfChunks = 0
                            SetProgressBars()
                            If Not IsNothing(MyUI) AndAlso Temp <= MyUI.ProgressBar1.Maximum Then
                                MyUI.ProgressBar1.Value = Temp
                            End If
                            If ProceedWithNormalFile(SplitTable, Temp) = True Then
                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Clearing both lists makes the second list pass rebuild them from scratch. ProcessingEnd
        ' routes that pass to CheckEveryNeededFileIsAvailable.
        ProcessingEnd = True
        RemoteFileList = Nothing
        FilesToBeDownloaded = Nothing
        DownloadDocument(RootAddress, "update.htm", My.Resources.ListOfRemoteFiles)
    End Sub
    ''' <summary>
    ''' Scales the file progress bar to the number of queued records, setting values only when they
    ''' differ.
    ''' </summary>
    Private Shared Sub SetProgressBars()
        If Not IsNothing(MyUI) Then
            If MyUI.ProgressBar1.Minimum <> 0 Then
                MyUI.ProgressBar1.Minimum = 0
            End If
            If MyUI.ProgressBar1.Maximum <> FilesToBeDownloaded.Length Then
                MyUI.ProgressBar1.Maximum = FilesToBeDownloaded.Length
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds the first chunk of a split record that is missing or the wrong size, requests it and
    ''' returns True. Complete chunks are skipped. When the last chunk is complete, the archive is
    ''' rebuilt and expanded if the .tmp or .zip is missing, older than that chunk, or the wrong
    ''' size. Returns False once every chunk is present and the .tmp is in place.
    ''' </summary>
    Private Shared Function ProceedWithSplitFile(ByVal SplitTable() As String, ByVal Position As Integer, ByVal NumberOfChunks As Integer) As Boolean
        For j = 1 To NumberOfChunks
            MaxNumberOfChunks = NumberOfChunks
            If Not IsNothing(MyUI) Then
                If MyUI.ProgressBar2.Minimum <> 0 Then
                    MyUI.ProgressBar2.Minimum = 0
                End If
                If MyUI.ProgressBar2.Maximum <> NumberOfChunks Then
                    MyUI.ProgressBar2.Maximum = NumberOfChunks
                End If
                If j <= MyUI.ProgressBar2.Maximum Then
                    MyUI.ProgressBar2.Value = j
                End If
            End If
            ChunkNumberIndex = j
            If File.Exists(TempPath & SplitTable(0) & "_" & j.ToString & ".chunk") Then
                Dim ChunkTime As DateTime = Nothing
                Dim FileLocalInfos As FileInfo = New FileInfo(TempPath & SplitTable(0) & "_" & j.ToString & ".chunk")
                Dim ChunkIsComplete As Boolean = False
                If j < NumberOfChunks Then
                    ' Every chunk except the last must be exactly 512000 bytes (51200 * 10); the
                    ' last must match field 7.
                    If FileLocalInfos.Length = 51200 * 10 Then 'Means already downloaded
                        ChunkIsComplete = True
                    End If
                Else
                    If FileLocalInfos.Length = CLng(SplitTable(7)) Then
                        ChunkIsComplete = True
                        ChunkTime = FileLocalInfos.LastWriteTime

                    End If
                End If
                If ChunkIsComplete = True Then
                    If j = NumberOfChunks Then
                        Dim ForceProceed As Boolean = False
                        If Not File.Exists(TempPath & SplitTable(0) & ".tmp") Then
                            ForceProceed = True
                        Else
                            If IsNothing(ChunkTime) Then
                                ForceProceed = True
                            Else
                                If Not File.Exists(TempPath & SplitTable(0) & ".zip") Then
                                    ForceProceed = True
                                Else
                                    Dim ZipFileInfo As FileInfo = New FileInfo(TempPath & SplitTable(0) & ".zip")
                                    If ZipFileInfo.LastWriteTime >= ChunkTime Then
                                        ' The expected archive size is (count - 1) * 512000 plus
                                        ' the last chunk's size. Example: 3 chunks with a
                                        ' 100000-byte last chunk give 1124000 bytes; any other
                                        ' size forces a rebuild.
                                        If ZipFileInfo.Length <> CLng(((NumberOfChunks - 1) * 512000 + CLng(SplitTable(7)))) Then
                                            ForceProceed = True
                                        End If
                                    Else
                                        ForceProceed = True
                                    End If
                                End If
                            End If
                        End If


                        If ForceProceed Then

                            ReassembleFiles(TempPath & SplitTable(0) & ".zip", TempPath & SplitTable(0), NumberOfChunks)
                            Try
                                If ExpandFile(TempPath & SplitTable(0) & ".zip", TempPath & SplitTable(0) & ".tmp") <> 0 Then Throw New InvalidDataException(SplitTable(0) & ".zip")
                            Catch ex As Exception
                                ' A failed expansion deletes every chunk, the .zip and the .tmp,
                                ' so the file is fetched again next time; then it warns and ends.
                                Try
                                    For i = 1 To NumberOfChunks
                                        File.Delete(TempPath & SplitTable(0) & "_" & i.ToString & ".chunk")
                                    Next
                                    File.Delete(TempPath & SplitTable(0) & ".tmp")
                                    File.Delete(TempPath & SplitTable(0) & ".zip")
                                Catch exx As Exception

                                End Try
                                AddToUI(My.Resources.FailureWhileExpandingFile & vbCrLf & ex.Message & "3" & vbCrLf)
                                ShowNotifyIcon(My.Resources.CannotUpdateExpandingFile & SplitTable(0) & ".zip" & " to: " & TempPath & SplitTable(0) & ".tmp " & My.Resources.isimpossible, NotificationIcons.Warning)

                                If Not IsNothing(webcontrol) Then
                                    webcontrol.Dispose()
                                End If
                                CloseApp()
                            End Try
                        End If
                    Else
                        Continue For
                    End If
                Else
                    ' A chunk file of the wrong size is requested again. CreateFileFromHTML
                    ' deletes and rewrites it when the page arrives.
                    DownloadDocument(RootAddress, SplitTable(0) & "_" & j.ToString & ".htm", SplitTable(1) & SplitTable(2))
                    Return True
                End If
            Else
                ' Missing chunk: its page is requested as field 0 plus _j.htm, and the chain waits
                ' for DocumentCompleted to resume.
                DownloadDocument(RootAddress, SplitTable(0) & "_" & j.ToString & ".htm", SplitTable(1) & SplitTable(2))
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Whole file: a missing .tmp, wrong size or wrong SHA-1 requests the field-0 .htm page and
    ''' returns True. A correct .tmp marks the record DOWNLOADED (if not yet marked) and returns
    ''' False, so the caller moves on.
    ''' </summary>
    Private Shared Function ProceedWithNormalFile(ByVal SplitTable() As String, ByVal Position As Integer) As Boolean
        If File.Exists(TempPath & SplitTable(0) & ".tmp") Then
            Dim FileLocalInfos As FileInfo = New FileInfo(TempPath & SplitTable(0) & ".tmp")
            If FileLocalInfos.Length = CInt(SplitTable(3)) Then
                Dim KK As String = SplitTable(5).Trim.ToUpper
                Dim R1 As String = GetChecksum(TempPath & SplitTable(0) & ".tmp")
                If R1.Trim.ToUpper <> KK Or R1 = "" Then
                    DownloadDocument(RootAddress, SplitTable(0) & ".htm", SplitTable(1) & SplitTable(2))
                    Return True 'Must Quit
                Else
                    ' 8 or 10 is one more than the pending field count for the format, so a record
                    ' with fewer fields has not been marked yet.
                    Dim TryIndex As Integer = 8
                    If VersionOfPublisher < 3 Then
                        TryIndex = 8
                    Else
                        TryIndex = 10
                    End If
                    If SplitTable.Length < TryIndex Then
                        FilesToBeDownloaded(Position) = FilesToBeDownloaded(Position) & "|" & "DOWNLOADED"
                    End If
                    Return False
                End If
            Else
                DownloadDocument(RootAddress, SplitTable(0) & ".htm", SplitTable(1) & SplitTable(2))
                Return True
            End If
        Else
            DownloadDocument(RootAddress, SplitTable(0) & ".htm", SplitTable(1) & SplitTable(2))
            Return True
        End If
    End Function
    ''' <summary>
    ''' Appends the list line at IndexInRemote to FilesToBeDownloaded, growing the array by one
    ''' element per call. The first call creates a one-element array.
    ''' </summary>
    Private Shared Sub AppendToDownload(ByVal IndexInRemote As Integer)
        If MustCancel Then
            CloseApp()
        End If
        If IsNothing(FilesToBeDownloaded) Then
            ReDim FilesToBeDownloaded(0)
            FilesToBeDownloaded(0) = RemoteFileList(IndexInRemote)
        Else
            ReDim Preserve FilesToBeDownloaded(FilesToBeDownloaded.Length)
            FilesToBeDownloaded(FilesToBeDownloaded.Length - 1) = RemoteFileList(IndexInRemote)
        End If
    End Sub
    ''' <summary>
    ''' Prepares TempPath and starts one updater. The service updater is used when the copy service
    ''' is running, except on first install, on a ClickOnce install, or for the alternate edition.
    ''' Otherwise the admin or non-admin updater is used. Exceptions while launching are swallowed,
    ''' and the process then ends.
    ''' </summary>
    Public Shared Sub LaunchTheUpdater()
        Dim MyPath As String = ApplicationStartupPath()
        If System.Diagnostics.Debugger.IsAttached = True Then
            MyPath = "C:\Program Files\QDV 7"
        End If
        ' Support DLLs are copied from the program folder only when TempPath lacks them, so copies
        ' staged earlier are kept.
        If Not File.Exists(TempPath & "Interop.IWshRuntimeLibrary.dll") AndAlso File.Exists(MyPath & "\Interop.IWshRuntimeLibrary.dll") Then
            File.Copy(MyPath & "\Interop.IWshRuntimeLibrary.dll", TempPath & "Interop.IWshRuntimeLibrary.dll", True)
        End If

        If Not File.Exists(TempPath & "Interop.Shell32.dll") AndAlso File.Exists(MyPath & "\Interop.Shell32.dll") Then
            File.Copy(MyPath & "\Interop.Shell32.dll", TempPath & "Interop.Shell32.dll", True)
        End If

        If Not File.Exists(TempPath & "ChilkatDotNet4.dll") AndAlso File.Exists(MyPath & "\ChilkatDotNet4.dll") Then
            File.Copy(MyPath & "\ChilkatDotNet4.dll", TempPath & "ChilkatDotNet4.dll", True)
        End If

        If Not File.Exists(TempPath & "msvcr100.dll") AndAlso File.Exists(MyPath & "\msvcr100.dll") Then
            File.Copy(MyPath & "\msvcr100.dll", TempPath & "msvcr100.dll", True)
        End If

        Dim fileEntries As String() = Directory.GetDirectories(MyPath & "\", "*")
        Dim eFile As String = ""
        For Each eFile In fileEntries
            Dim TailName As String = ""
            ' Scans backwards for the last backslash to get the subfolder's own name, e.g.
            ' C:\App\fr gives fr. A folder of that name is created in TempPath to receive the
            ' updater resources.
            For i1 = Len(eFile) To 1 Step -1
                If Mid(eFile, i1, 1) = "\" Then
                    TailName = Trim(Mid(eFile, i1 + 1))
                    Exit For
                End If
            Next
            If Directory.Exists(TempPath & TailName) = False Then
                Directory.CreateDirectory(TempPath & TailName)
            End If
            If Directory.Exists(TempPath & TailName) AndAlso File.Exists(eFile & "\QDV7_Updater.resources.dll") Then
                Try
                    File.Copy(eFile & "\QDV7_Updater.resources.dll", TempPath & TailName & "\QDV7_Updater.resources.dll", True)
                Catch ex As System.Exception

                End Try

            End If
        Next

        Try
            ' The first argument is a slash followed by the language code from Main.TheLang.
            Dim MyParam As String = "/" & Main.TheLang
            Dim alreadyrunning As Boolean = False
            Dim UsingClickOnce As Boolean = False
            If File.Exists(ApplicationInstallPath & "\clickoncetargets.dat") Then
                UsingClickOnce = True
            End If
            Dim AdminPerm As Boolean = False
            ' Admin rights count as available when running elevated or able to elevate, unless the
            ' caller disabled elevation.
            If _AvoidElevatingRights = False Then

                If clCheckAdminPermissions.IsRunningAsAdmin Then
                    AdminPerm = True
                Else
                    If clCheckAdminPermissions.CanElevateToAdmin Then
                        AdminPerm = True
                    End If

                End If
            Else
                AdminPerm = False
            End If
            Dim IsinUserProfile As Boolean = False
            Dim Userprofiledir As String = Environment.ExpandEnvironmentVariables("%USERPROFILE%")

            ' An install folder under the user profile (a case-insensitive substring test) never
            ' gets the admin updater.
            If ApplicationInstallPath.ToLower.Contains(Userprofiledir.ToLower) Then IsinUserProfile = True

            If (ThisIsForFirstInstall = False AndAlso IsCopyServiceRunning(alreadyrunning) AndAlso UsingClickOnce = False AndAlso GlobalEditionPassed <> "PROMOPLUS") Then
                LaunchUpdate(MyPath, TempPath & "QDV7_Updater_Service.exe", MyParam, "")
            Else
                ' On first install, the extra argument is CREATEUNIQUEIFFROMCLICKONCE followed by
                ' the edition string. On updates it is empty, or the edition string for the
                ' alternate edition.
                If ThisIsForFirstInstall = True Then
                    Dim AdditionnalParam As String = "CREATEUNIQUEIFFROMCLICKONCE" & GlobalEditionPassed
                    If AdminPerm = True AndAlso IsinUserProfile = False Then
                        LaunchUpdate(MyPath, TempPath & "QDV7_Updater_Admin.exe", MyParam, AdditionnalParam)
                    Else
                        LaunchUpdate(MyPath, TempPath & "QDV7_Updater_NonAdmin.exe", MyParam, AdditionnalParam)
                    End If
                Else
                    If AdminPerm = True AndAlso IsinUserProfile = False Then
                        LaunchUpdate(MyPath, TempPath & "QDV7_Updater_Admin.exe", MyParam, If(GlobalEditionPassed <> "PROMOPLUS", "", "PROMOPLUS"))
                    Else
                        LaunchUpdate(MyPath, TempPath & "QDV7_Updater_NonAdmin.exe", MyParam, If(GlobalEditionPassed <> "PROMOPLUS", "", "PROMOPLUS"))
                    End If
                End If
            End If
        Catch ex As System.Exception

        End Try
        CloseApp()
    End Sub
    ''' <summary>
    ''' Appends a line to the window log and keeps the newest 14 lines in view; e.g. with 20 lines,
    ''' TopIndex becomes 6. Without a window nothing is shown, and when MustCancel is set the run
    ''' ends first.
    ''' </summary>
    Friend Shared Sub AddToUI(ByVal TextToAdd As String)
        If MustCancel Then
            CloseApp()
        End If
        If Not IsNothing(MyUI) Then
            MyUI.ListBox1.SelectedItem = MyUI.ListBox1.Items.Add(TextToAdd) 'As that, it will be automatically scrolled to the end
            If MyUI.ListBox1.Items.Count > 14 Then
                MyUI.ListBox1.TopIndex = MyUI.ListBox1.Items.Count - 14
            Else
                MyUI.ListBox1.TopIndex = 0
            End If
            MyUI.ListBox1.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Entry point of a run. It sets the install path and picks the staging folder and window look
    ''' by edition and mode. It then resets timers and lists, removes the previous manifest, chooses
    ''' the root address and channel, derives VersionOfPublisher, and starts the chain by fetching
    ''' update.htm. Updates read the address and channel from the status file and the registry; a
    ''' first install uses WebRootAddress and records its base and channel in
    ''' ClickOnceDownloadSettings.inf.
    ''' </summary>
    Friend Shared Sub CheckAndDownload(ByVal DisplayUI As Boolean, ByVal ForFirstInstall As Boolean, ByVal VersionPassed As String, ByVal WebRootAddress As String, Optional ByVal ForcedInstallPath As String = "", Optional ByVal AvoidElevatingRights As Boolean = False)

        Dim MyPath As String = ApplicationStartupPath()
        If System.Diagnostics.Debugger.IsAttached = True Then
            MyPath = "C:\Program Files\PROMOPLUS"
        End If
        ' A forced path loses its trailing backslash because list folder fields start with one.
        If ForcedInstallPath <> "" Then
            ApplicationInstallPath = ForcedInstallPath
            If ApplicationInstallPath.EndsWith("\") Then
                ApplicationInstallPath = Left(ApplicationInstallPath, Len(ApplicationInstallPath) - 1)
            End If
        End If
        ' Default staging folder under the profile's Temp, one per edition. First-install mode
        ' below switches to the system temp folder.
        If VersionPassed = "PROMOPLUS" Then
            TempPath = GetAlternateTempPath() & "UpgradeProMoPlus\"
            If Directory.Exists(GetAlternateTempPath() & "UpgradeProMoPlus") = False Then
                Directory.CreateDirectory(GetAlternateTempPath() & "UpgradeProMoPlus")
            End If

        Else
            TempPath = GetAlternateTempPath() & "UpgradeQD\"
            If Directory.Exists(GetAlternateTempPath() & "UpgradeQD") = False Then
                Directory.CreateDirectory(GetAlternateTempPath() & "UpgradeQD")
            End If
        End If
        GlobalEditionPassed = VersionPassed

        If DisplayUI = True Then
            MyUI = New UI()
            MyUI.ListBox1.BackColor = System.Drawing.SystemColors.Info
            MyUI.Button1.Visible = True
            MyUI.ProgressBar1.Visible = False
            MyUI.ProgressBar2.Visible = False

            ThisIsForFirstInstall = False
            If VersionPassed <> "PROMOPLUS" Then
                MyUI.Text = My.Resources.UpdatingQDV7
            Else
                MyUI.Text = My.Resources.UpdatingProMoPlus
            End If
            ' First install: window title and colours are set by edition, both progress bars are
            ' widened, the button is hidden, and staging moves to the system temp folder, which
            ' has a separate subfolder for the alternate edition.
            If ForFirstInstall = True Then

                MyUI.Text = My.Resources.InstallingQDV7

                ThisIsForFirstInstall = True
                Dim TitleOfVersion As String = "Enterprise Edition"
                Select Case VersionPassed
                    Case "FREE"
                        TitleOfVersion = "Free Edition"
                        TempPath = System.IO.Path.GetTempPath() & "QDVWebInstallerTemp\"
                        If Directory.Exists(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp") = False Then
                            Directory.CreateDirectory(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp")
                        End If
                        MyUI.ListBox1.BackColor = Color.FromArgb(236, 247, 251)
                        MyUI.ListBox1.ForeColor = Color.Blue
                    Case "SMALLBUSINESS"
                        TitleOfVersion = "Small Business Edition"
                        TempPath = System.IO.Path.GetTempPath() & "QDVWebInstallerTemp\"
                        If Directory.Exists(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp") = False Then
                            Directory.CreateDirectory(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp")
                        End If
                        MyUI.ListBox1.BackColor = Color.FromArgb(236, 247, 251)
                        MyUI.ListBox1.ForeColor = Color.Blue
                    Case "ULTIMATE"
                        TitleOfVersion = "Ultimate Edition"
                        TempPath = System.IO.Path.GetTempPath() & "QDVWebInstallerTemp\"
                        If Directory.Exists(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp") = False Then
                            Directory.CreateDirectory(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp")
                        End If
                        MyUI.ListBox1.BackColor = Color.FromArgb(236, 247, 251)
                        MyUI.ListBox1.ForeColor = Color.Blue
                    Case "PROMOPLUS"
                        TitleOfVersion = "ProMo+"
                        TempPath = System.IO.Path.GetTempPath() & "ProMoPlusWebInstallerTemp\"
                        If Directory.Exists(System.IO.Path.GetTempPath() & "ProMoPlusWebInstallerTemp") = False Then
                            Directory.CreateDirectory(System.IO.Path.GetTempPath() & "ProMoPlusWebInstallerTemp")
                        End If
                        MyUI.ListBox1.BackColor = Color.FromArgb(235, 220, 230)
                        MyUI.ListBox1.ForeColor = Color.Red
                    Case Else
                        TitleOfVersion = "Enterprise Edition"
                        TempPath = System.IO.Path.GetTempPath() & "QDVWebInstallerTemp\"
                        If Directory.Exists(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp") = False Then
                            Directory.CreateDirectory(System.IO.Path.GetTempPath() & "QDVWebInstallerTemp")
                        End If
                        MyUI.ListBox1.BackColor = Color.FromArgb(236, 247, 251)
                        MyUI.ListBox1.ForeColor = Color.Blue
                End Select

                MyUI.ProgressBar1.Width = 601
                MyUI.ProgressBar1.Visible = True
                MyUI.ProgressBar2.Width = 601
                MyUI.ProgressBar2.Visible = True
                MyUI.Button1.Visible = False
                If TitleOfVersion = "ProMo+" Then
                    MyUI.Text = My.Resources.DownloadingProMoPlus
                Else
                    MyUI.Text = String.Concat(My.Resources.Downloading, " " & TitleOfVersion)
                End If


                MyUI.MakeNormal(MyUI.Handle.ToInt32)

                _AvoidElevatingRights = AvoidElevatingRights

            Else
                MyUI.ProgressBar1.Width = 460
                MyUI.ProgressBar1.Visible = True
                MyUI.ProgressBar2.Width = 460
                MyUI.ProgressBar2.Visible = True
                MyUI.Button1.Visible = True
            End If

            MyUI.Show()
            MyUI.Refresh()
        End If

        ' Two-minute timeout per page and one-second close ticks; both stay off until needed.
        UpgradeTimer.Enabled = False
        UpgradeTimer.Interval = 120000
        CloseTimer.Enabled = False
        CloseTimer.Interval = 1000
        RemoteFileList = Nothing
        FilesToBeDownloaded = Nothing

        webcontrol = New Windows.Forms.WebBrowser
        ' A manifest left by an earlier run is deleted first, so only the one written at the end
        ' of this run can exist. If it cannot be removed, the run ends.
        If File.Exists(TempPath & "Can_Update.inf") Then
            AddToUI(My.Resources.RemovingFile & TempPath & "Can_Update.inf" & vbCrLf)
            Try
                File.Delete(TempPath & "Can_Update.inf")
            Catch ex As Exception
                If Not IsNothing(webcontrol) Then
                    webcontrol.Dispose()
                End If
                ShowNotifyIcon(String.Format(My.Resources.CannofUpdateFile, TempPath & "Can_Update.inf") & " " & My.Resources.CanCannotBeRemoved, NotificationIcons.Warning)
                CloseApp()
            End Try

        End If

        If File.Exists(TempPath & "\ClickOnceDownloadSettings.inf") Then
            File.Delete(TempPath & "\ClickOnceDownloadSettings.inf")
        End If

        ' Update address order: the status file first, then the registry value, then the built-in
        ' default root. The test default is used when UseTestAddressForUpgrade.inf exists in the
        ' program folder.
        If ForFirstInstall = False Then
            Dim WebSourceAddress As String = Trim(AccessRegistry.ReadUpdateAddressFromFile())
            If WebSourceAddress = "" Then
                WebSourceAddress = Trim(ReadUpdateAddressFromRegistry())
            End If

            If WebSourceAddress = "" Then
                If GlobalEditionPassed = "PROMOPLUS" Then
                    If System.IO.File.Exists(MyPath & "\UseTestAddressForUpgrade.inf") Then
                        RootAddress = "http://www.updates.example/ProMoPlus_test_upgrade/"
                    Else
                        RootAddress = "http://www.updates.example/ProMoPlus_upgrade/"
                    End If
                Else
                    If System.IO.File.Exists(MyPath & "\UseTestAddressForUpgrade.inf") Then

                        RootAddress = "http://www.updates.example/QDV7_test_upgrade/"
                    Else
                        RootAddress = "http://www.updates.example/QDV7_upgrade/"
                    End If
                End If

            Else
                RootAddress = WebSourceAddress
                If Right(RootAddress, 1) <> "/" Then
                    RootAddress = RootAddress & "/"
                End If

            End If

            ' Channel choice: a status-file value picks Beta or Official directly, and
            ' NO_UPDATE_ALLOWED stops with a message. Any other value falls back to the registry
            ' UpdateStatus, where anything but the beta value, or no value, means Official.
            ' Example: Official with _V4 appends Official_V4/.
            Dim ModifyRootAddressWithOfficialOrBeta As Boolean = True

            Dim Temp As String = Trim(UCase(AccessRegistry.ReadUpdateStatusFromFile()))
            Select Case Temp
                Case "AUTOMATIC_OFFICIAL_AND_BETA"
                    RootAddress = RootAddress & "Beta" & VersionExtension & "/"
                    ImDownloadingABeta = True
                    ModifyRootAddressWithOfficialOrBeta = False
                Case "NO_UPDATE_ALLOWED"
                    MsgBox(My.Resources.NotAllowedForUpdate, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                    End
                Case "AUTOMATIC_OFFICIAL_ONLY", "MANUAL_OFFICIAL_ONLY"
                    RootAddress = RootAddress & "Official" & VersionExtension & "/"
                    ImDownloadingABeta = False
                    ModifyRootAddressWithOfficialOrBeta = False
                Case Else
            End Select
            If ModifyRootAddressWithOfficialOrBeta = True Then
                Dim O As Object = Nothing
                Dim WasOK As Boolean = False
                If GlobalEditionPassed = "PROMOPLUS" Then
                    O = AccessRegistry.ReadAKeyCUandLMProMoPlus("UpdateStatus", WasOK)
                Else
                    O = AccessRegistry.ReadAKeyCUandLM("UpdateStatus", WasOK)
                End If

                If Not IsNothing(O) Then
                    Select Case CStr(O)
                        Case "AUTOMATIC_OFFICIAL_AND_BETA"
                            RootAddress = RootAddress & "Beta" & VersionExtension & "/"
                            ImDownloadingABeta = True
                        Case "NO_UPDATE_ALLOWED"
                            MsgBox(My.Resources.NotAllowedForUpdate, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
                            End
                        Case Else
                            RootAddress = RootAddress & "Official" & VersionExtension & "/"
                            ImDownloadingABeta = False

                    End Select
                Else
                    RootAddress = RootAddress & "Official" & VersionExtension & "/"
                    ImDownloadingABeta = False
                End If
            End If
        Else
            'We need to analyze according to the file
            RootAddress = WebRootAddress
            If RootAddress.EndsWith("/") = False Then
                RootAddress = RootAddress & "/"
            End If
            ' First install: a root ending in the Beta or Official channel folder (any case) is
            ' split into its base address and a BETA or OFFICIAL line in
            ' ClickOnceDownloadSettings.inf. Other roots leave the file empty, and write failures
            ' are ignored.
            Try
                Dim swClickOnce As New StreamWriter(TempPath & "\ClickOnceDownloadSettings.inf", False)
                Dim TempAddress As String = RootAddress
                If RootAddress.ToLower.EndsWith("Beta".ToLower & VersionExtension.ToLower & "/") Then
                    TempAddress = Left(RootAddress, InStr(RootAddress.ToLower, "Beta".ToLower & VersionExtension.ToLower & "/") - 1)
                    swClickOnce.WriteLine(TempAddress)
                    swClickOnce.WriteLine("BETA")
                    ImDownloadingABeta = True
                Else
                    If RootAddress.ToLower.EndsWith("Official".ToLower & VersionExtension.ToLower & "/") Then
                        TempAddress = Left(RootAddress, InStr(RootAddress.ToLower, "Official".ToLower & VersionExtension.ToLower & "/") - 1)
                        swClickOnce.WriteLine(TempAddress)
                        swClickOnce.WriteLine("OFFICIAL")
                        ImDownloadingABeta = False

                    End If
                End If
                swClickOnce.Close()


            Catch ex As System.Exception

            End Try

        End If


        ' VersionOfPublisher is the text after _V up to the final slash. The scan runs from the
        ' end to the start, and every match that parses overwrites the value, so the leftmost
        ' parsable one wins. Example: Official_V4/ gives 4. The padded copy lets Mid read two
        ' characters even at the last position.
        TitleShouldBe = "Update_QDV7"
        For i = Len(RootAddress) To 1 Step -1
            If Mid(UCase(RootAddress) & Space(10), i, 2) = UCase("_V") Then
                Dim TempStr As String = Mid(RootAddress, i + 2)
                TempStr = Left(TempStr, Len(TempStr) - 1)
                Try
                    VersionOfPublisher = Trim(TempStr)
                Catch ex As System.Exception

                End Try
            End If
        Next
        ' Profile-image records are skipped on every update, and also on a first install from the
        ' built-in alternate-edition default root when the address lacks _ClickOnce.
        If RootAddress.ToLower.Contains("http://www.updates.example/ProMoPlus_".ToLower) And Not RootAddress.ToLower.Contains("_ClickOnce".ToLower) Then AvoidDownloadingProfiles = True

        If Not ThisIsForFirstInstall Then AvoidDownloadingProfiles = True

        DownloadDocument(RootAddress, "update.htm", My.Resources.ListOfRemoteFiles)
    End Sub
    ''' <summary>
    ''' Starts one asynchronous page load. The result arrives in the DocumentCompleted handler, or
    ''' in UpgradeTimer_Tick if it takes longer than the timeout.
    ''' </summary>
    Friend Shared Sub DownloadDocument(ByVal Root As String, ByVal Address As String, ByVal FileForInformation As String)
        If MustCancel Then
            CloseApp()
        End If
        AddToUI(My.Resources.Retrieving & Address & " " & FileForInformation & vbCrLf)
        UpgradeTimer.Enabled = True
        webcontrol.Navigate(Root & Address)
    End Sub
    ''' <summary>
    ''' Extracts the first entry of a zip archive with the Chilkat Zip component, under
    ''' Destination's file name and into Destination's folder. Returns 0 on success and -1 when
    ''' unlocking, opening, finding an entry or extracting fails. Callers turn a non-zero result
    ''' into InvalidDataException so their retry paths run.
    ''' </summary>
    Private Shared Function ExpandFile(ByVal FileToExpand As String, ByVal Destination As String) As Integer
        If MustCancel Then
            CloseApp()
        End If
        Dim returnValue As Integer = -1


        Dim InstallerZip As New Chilkat.Zip
        Dim success As Boolean = InstallerZip.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        If (success = False) Then
            InstallerZip.Dispose()
        Else

            success = InstallerZip.OpenZip(FileToExpand)
            If (success = False) Then
                InstallerZip.Dispose()

            Else

                Try
                    ' Only the first entry matching *.* is extracted; any other entries are
                    ' ignored.
                    Dim ZipEntry As Chilkat.ZipEntry = InstallerZip.FirstMatchingEntry("*.*")
                    'Define the new file path
                    If Not ZipEntry Is Nothing Then
                        ' Renaming the entry makes Extract write it under the destination name
                        ' instead of its stored name.
                        ZipEntry.FileName = GetFile(Destination)
                    Else
                        InstallerZip.Dispose()
                        GoTo FailZip
                    End If
                    ZipEntry.Extract(GetPath(Destination))
                    InstallerZip.CloseZip()

                Catch ex As Exception

                    GoTo FailZip
                End Try

                returnValue = 0
            End If

        End If
FailZip:

        Return returnValue
    End Function
    ''' <summary>
    ''' Folder part of a path including the trailing backslash, e.g. C:\T\a.tmp gives C:\T\. Returns
    ''' XXX when there is no backslash after the first character.
    ''' </summary>
    Private Shared Function GetPath(ByVal FullPathPassed As String) As String
        Dim returnValue As String = "XXX"
        Dim i As Integer = InStrRev(FullPathPassed, "\")
        If i > 1 Then
            returnValue = Left(FullPathPassed, i)
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' File-name part after the last backslash, trimmed and capped at 255 characters. Returns XXX
    ''' when there is no usable backslash.
    ''' </summary>
    Private Shared Function GetFile(ByVal FullPathPassed As String) As String
        Dim returnValue As String = "XXX"
        Dim i As Integer = InStrRev(FullPathPassed, "\")
        If i > 1 Then
            returnValue = Trim(Mid(FullPathPassed, i + 1, 255))
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Decodes a stored page payload (.e64) into binary. Format 4 or above strips paragraph tags
    ''' first, and format 3 or above drops the last decoded byte. Invalid Base64 makes
    ''' Convert.FromBase64String throw, which callers catch to retry. The destination is deleted and
    ''' recreated, so a refetched chunk replaces the old one.
    ''' </summary>
    Private Shared Sub CreateFileFromHTML(ByVal srcFile As String, ByVal destFile As String)
        If MustCancel Then
            CloseApp()
        End If
        Dim AllText As String

        Dim sr As New StreamReader(srcFile)
        AllText = sr.ReadToEnd()
        sr.Close()

        If VersionOfPublisher >= 4 Then
            AllText = AllText.Replace("<p>", "")
            AllText = AllText.Replace("</p>", "")
        End If

        Dim array() As Byte = Convert.FromBase64String(AllText)
        If File.Exists(destFile) Then
            File.Delete(destFile)
        End If
        ' Write the byte array to the other FileStream.
        Dim writeStream As New FileStream(destFile, FileMode.Create)
        If VersionOfPublisher < 3 Then
            writeStream.Write(array, 0, array.Length)
        Else
            writeStream.Write(array, 0, array.Length - 1)
        End If

        writeStream.Close()
    End Sub

    ''' <summary>
    ''' Returns the user profile's Temp folder with a trailing backslash, creating it when missing.
    ''' Every default staging folder sits below it.
    ''' </summary>
    Private Shared Function GetAlternateTempPath() As String
        Dim returnValue As String = System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)

        If Directory.Exists(returnValue & "\Temp") = False Then
            Directory.CreateDirectory(returnValue & "\Temp")
        End If

        returnValue = returnValue & "\Temp\"

        Return returnValue
    End Function
    ''' <summary>
    ''' Waits by spinning on Application.DoEvents. The window and browser keep processing events
    ''' during the pause, so other handlers can run before it returns.
    ''' </summary>
    Private Shared Sub waitms(ByVal interval As Integer)
        Dim timer As New Stopwatch()
        timer.Start()

        While timer.ElapsedMilliseconds < interval
            Application.DoEvents()
        End While

        timer.[Stop]()
    End Sub
    ''' <summary>
    ''' Reads the update address from HKLM under the edition's MAIN key. Returns an empty string
    ''' when the value is absent.
    ''' </summary>
    Private Shared Function ReadUpdateAddressFromRegistry() As String
        Dim ob As Object = Nothing
        Dim returnValue As String = ""
        If GlobalEditionPassed <> "PROMOPLUS" Then
            ob = AccessRegistry.ReadAKeyLMQDV("SOFTWARE\QDV\MAIN", "UpdateAddress")
        Else
            ob = AccessRegistry.ReadAKeyLMQDV("SOFTWARE\PROMOPLUS\MAIN", "UpdateAddress")
        End If

        If Not IsNothing(ob) Then
            Try
                returnValue = CStr(ob)
            Catch ex As System.Exception

            End Try
            Return returnValue
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' True only when the UserMustUpgrade value under the edition's MAIN key is YES, ignoring case
    ''' and surrounding spaces.
    ''' </summary>
    Private Shared Function ReadUserMustUpgradeFromRegistry() As Boolean
        Dim ob As Object = Nothing
        Dim returnValue As String = ""
        If GlobalEditionPassed <> "PROMOPLUS" Then
            ob = AccessRegistry.ReadAKeyLMQDV("SOFTWARE\QDV\MAIN", "UserMustUpgrade")
        Else
            ob = AccessRegistry.ReadAKeyLMQDV("SOFTWARE\PROMOPLUS\MAIN", "UserMustUpgrade")
        End If

        If Not IsNothing(ob) Then
            Try
                returnValue = CStr(ob)
            Catch ex As System.Exception

            End Try
            If returnValue.Trim.ToUpper = "YES" Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the SHA-1 of the file as 40 upper-case hex digits without dashes. Most callers
    ''' upper-case field 5 before comparing; DownloadAFileIfAny compares as is.
    ''' </summary>
    Private Shared Function GetChecksum(ByVal FileName As String) As String
        Using stream As FileStream = File.OpenRead(FileName)
            Dim SHA1 As New SHA1Managed()
            Return BitConverter.ToString(SHA1.ComputeHash(stream)).Replace("-", [String].Empty)
        End Using
    End Function

    ''' <summary>
    ''' Reports the bitness of the current process, from the pointer size, not that of the operating
    ''' system.
    ''' </summary>
    Public Shared Function getWindowsRunningMode() As Integer
        If (IntPtr.Size = 8) Then
            Return 64
        Else
            Return 32
        End If

    End Function


End Class

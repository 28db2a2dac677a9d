' Entry point for an updater that turns exactly three command-line arguments into an edition name,
' a UI language and a mode, then hands them to UpdateState.CheckAndDownload. In the "/FORINSTALL"
' mode it also reads a root address, an install path and an elevation flag from a settings file
' next to the executable, and exits if no address was found. After starting the work it waits,
' pumping messages, until the fifteen-minute timer sets TimeToLeave, then calls
' UpdateState.CloseApp. The install mode switches that timer off, so its wait does not time out.
Imports System.Threading
Imports LorsaTro.Common

Module Main

    Private WithEvents TimeOutTimer As New System.Windows.Forms.Timer


    Private WithEvents instance As Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Private _ForcedInstallPath As String = ""

    Private _AvoidElevatingRights As Boolean = False

    Private TimeToLeave As Boolean = False


    Private LaunchWithUI As Boolean = False

    ' This value determines if the call of the updater has been done from the installer itself.
    Private ForFirstInstall As Boolean = False

    Friend TheLang As String = "EN-US"

    '/1 switch used for LorsaTro Free
    '/2 switch used for LorsaTro Small Business
    '/3 switch used for LorsaTro Enterprise
    '/4 switch used for LorsaTro Ultimate

    '/9 switch used for ProMo+

    '/UI for interface with process bar
    <STAThread>
    Sub Main()
        RunUpdater()
    End Sub

    <STAThread>
    Friend Sub RunUpdater()
        ' 900000 ms is fifteen minutes; the timer starts before argument parsing so every mode
        ' except the install mode is bounded.
        TimeOutTimer.Interval = 900000
        TimeOutTimer.Enabled = True
        ' Another running process with the same executable name makes this run call
        ' UpdateState.CloseApp.
        If CheckInstanceOfApp() Then
            UpdateState.CloseApp()
        End If

        Dim splitCommand As String = ""
        Dim CurrentCommand() As String = Environment.GetCommandLineArgs
        Dim TheFlavor As String = "ENTERPRISE"
        '=========
        'Command line consideration
        '========
        ' The Address is only used in first install
        If CurrentCommand.Length = 4 Then
            ' Quotes are turned into spaces and trimmed, so a quoted "/2" still matches; unknown
            ' switches fall back to ENTERPRISE.
            Select Case Trim(CurrentCommand(1).Replace(Chr(34), Chr(32)))
                Case "/1"
                    TheFlavor = "FREE"
                Case "/2"
                    TheFlavor = "SMALLBUSINESS"
                Case "/3"
                    TheFlavor = "ENTERPRISE"
                Case "/4"
                    TheFlavor = "ULTIMATE"
                Case "/9"
                    TheFlavor = "PROMOPLUS"
                Case Else
                    TheFlavor = "ENTERPRISE"
            End Select

            ' Mid from position 2 drops the leading switch character, so "/FR-FR" gives "FR-FR";
            ' the two padding spaces keep Mid valid for a one-character argument.
            TheLang = Trim(Mid(Trim(CurrentCommand(2).Replace(Chr(34), Chr(32))) & Space(2), 2))


            Select Case Trim(CurrentCommand(3).Replace(Chr(34), Chr(32)))
                Case "/UI"
                    LaunchWithUI = True
                Case "/FORINSTALL"

                    LaunchWithUI = True
                    ForFirstInstall = True
                    TimeOutTimer.Enabled = False
                    ' Provides the installation address from a file source
                    If System.IO.File.Exists(CommonUtility.ApplicationStartupPath() & "\WebDownloaderSettings.inf") Then
                        Try

                            Dim DataFile As New System.IO.StreamReader(CommonUtility.ApplicationStartupPath() & "\WebDownloaderSettings.inf")
                            Dim CountLines As Integer = 0
                            Dim aLine As String
                            While DataFile.EndOfStream = False
                                aLine = DataFile.ReadLine
                                If aLine.StartsWith("ROOT ADDRESS") Then
                                    ' "ROOT ADDRESS" and "INSTALL PATH" are twelve characters, so
                                    ' Mid from 14 skips the key plus one separator character and
                                    ' keeps the rest.
                                    splitCommand = Mid(aLine & Space(2), 14).Trim
                                ElseIf aLine.StartsWith("INSTALL PATH") Then
                                    _ForcedInstallPath = Mid(aLine & Space(2), 14).Trim
                                ElseIf aLine.Trim = "AVOID ELEVATING RIGHTS=FALSE" Then
                                    _AvoidElevatingRights = False
                                ElseIf aLine.Trim = "AVOID ELEVATING RIGHTS=TRUE" Then
                                    _AvoidElevatingRights = True
                                End If
                                CountLines += 1
                                ' At most 101 lines are read; any read error is swallowed and the
                                ' values parsed so far are kept.
                                If CountLines > 100 Then Exit While
                            End While
                            DataFile.Close()
                        Catch
                        End Try
                    Else
                        MsgBox("The downloader has to be called from the web installer!", MsgBoxStyle.Critical, "")
                        Application.Exit()

                        End

                    End If
                    ' A settings file without a ROOT ADDRESS line is treated like a missing file.
                    If splitCommand = "" Then

                        MsgBox("The downloader has to be called from the web installer!", MsgBoxStyle.Critical, "")
                        Application.Exit()

                        End
                    End If
                Case Else
            End Select
        Else
            MsgBox("The updater has to be called from QDV!", MsgBoxStyle.Critical, "")

            Application.Exit()

            End
        End If

        ' An unrecognised culture name throws, and the UI falls back to EN-US.
        Try
            Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(TheLang)

        Catch ex As Exception
            Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("EN-US")
        End Try
        UpdateState.CheckAndDownload(LaunchWithUI, ForFirstInstall, TheFlavor, splitCommand, _ForcedInstallPath, _AvoidElevatingRights)

        ' The Windows Forms timer only ticks while messages are pumped, so DoEvents is what lets
        ' the Tick handler end this loop.
        While TimeToLeave = False
            Thread.Sleep(1000)
            Application.DoEvents()

        End While
        UpdateState.CloseApp()
    End Sub

    ''' <summary>
    ''' Disabling the timer first makes the tick fire once.
    ''' </summary>
    Private Sub TimeOutTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimeOutTimer.Tick
        TimeOutTimer.Enabled = False
        TimeToLeave = True

    End Sub

    Friend Sub CloseProperly()
        End
    End Sub

    Private Function CheckInstanceOfApp() As Boolean

        ' here instances
        Dim p = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(Process.GetCurrentProcess().MainModule.ModuleName))
        ' The list includes the current process, so more than one entry means another copy is
        ' running.
        If p.Length > 1 Then
            Return True
        Else
            Return False
        End If

    End Function

End Module

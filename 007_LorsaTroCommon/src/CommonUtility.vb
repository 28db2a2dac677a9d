Imports System.IO
Imports System.ServiceProcess
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports NLog

''' <summary>
''' Caches each printer's paper sizes and default paper kind by printer name for the life of the
''' process. Printers that are not installed are never cached.
''' </summary>
Public Class PrinterCache

    Private Shared AllPaperSizes As New Dictionary(Of String, Dictionary(Of PaperKind, PaperSize))
    Private Shared DefaultPaperSizes As New Dictionary(Of String, PaperKind)

    Private Shared Function Clone(ValueIn As Dictionary(Of PaperKind, PaperSize)) As Dictionary(Of PaperKind, PaperSize)
        Dim Work As New Dictionary(Of PaperKind, PaperSize)
        For Each Key In ValueIn.Keys
            Work.Add(Key, ValueIn(Key))
        Next
        Return Work
    End Function

    Public Shared Function GetPaperSizes(Optional Printername As String = "") As Dictionary(Of PaperKind, PaperSize)
        Dim OriginalVisualStyleState As VisualStyleState = Application.VisualStyleState
        Try
            Dim Work As PrintDocument = Nothing
            ' An empty name means the default printer, and the resolved name becomes the cache
            ' key.
            If Printername = "" Then
                Work = New PrintDocument
                Printername = Work.PrinterSettings.PrinterName
            End If
            If AllPaperSizes.ContainsKey(Printername) Then
                ' Callers get a copy of the dictionary, so adding or removing entries does not
                ' alter the cache. The PaperSize objects themselves are shared.
                Return Clone(AllPaperSizes(Printername))
            Else
                For Each PointerPrinterName In PrinterSettings.InstalledPrinters()
                    If CStr(PointerPrinterName) = Printername Then
                        If Work Is Nothing Then
                            Work = New PrintDocument
                            Work.PrinterSettings.PrinterName = Printername
                        End If
                        Dim Sizes As New Dictionary(Of PaperKind, PaperSize)
                        For Each Size As PaperSize In Work.PrinterSettings.PaperSizes
                            ' Custom sizes are dropped, and only the first size reported for
                            ' each kind is kept.
                            If Not Size.Kind = PaperKind.Custom Then
                                If Not Sizes.ContainsKey(Size.Kind) Then
                                    Sizes.Add(Size.Kind, Size)
                                End If
                            End If
                        Next
                        AllPaperSizes.Add(Printername, Sizes)
                        Return Clone(AllPaperSizes(Printername))
                    End If
                Next
                ' An unknown printer yields an empty dictionary that is not cached, so the
                ' next call enumerates the printers again.
                Return New Dictionary(Of PaperKind, PaperSize)
            End If
        Finally
            ' Any change to the application's visual style state made while printer settings
            ' were read is undone here, even when the lookup throws.
            If Not Application.VisualStyleState = OriginalVisualStyleState Then Application.VisualStyleState = OriginalVisualStyleState
        End Try
    End Function

    Public Shared Function GetPaperSizesReduced(Optional Printername As String = "") As Dictionary(Of PaperKind, PaperSize)
        Dim SourceDictionary = GetPaperSizes(Printername)
        Dim WorkDictionary As New Dictionary(Of PaperKind, PaperSize)
        For Each SheetPaperSize As SpreadsheetGear.PaperSize In [Enum].GetValues(GetType(SpreadsheetGear.PaperSize))
            Dim PaperSizeName As String = SheetPaperSize.ToString
            ' Default and User have no printer paper kind to match, so they are skipped.
            If Not (PaperSizeName = "Default" Or (PaperSizeName = "User")) Then
                ' The SpreadsheetGear value is looked up as a PaperKind by its numeric value,
                ' so only kinds whose numbers coincide are matched.
                If SourceDictionary.ContainsKey(SheetPaperSize) Then
                    WorkDictionary.Add(SheetPaperSize, SourceDictionary(SheetPaperSize))
                End If
            End If
        Next
        Return WorkDictionary
    End Function

    Public Shared Function GetDefaultPaperKind(Optional Printername As String = "") As PaperKind
        Dim OriginalVisualStyleState As VisualStyleState = Application.VisualStyleState
        Try
            Dim Work As PrintDocument = Nothing
            If Printername = "" Then
                Work = New PrintDocument
                Printername = Work.PrinterSettings.PrinterName
            End If
            If DefaultPaperSizes.ContainsKey(Printername) Then
                Return DefaultPaperSizes(Printername)
            Else
                For Each PointerPrinterName In PrinterSettings.InstalledPrinters()
                    If CStr(PointerPrinterName) = Printername Then
                        If Work Is Nothing Then
                            Work = New PrintDocument
                            Work.PrinterSettings.PrinterName = Printername
                        End If
                        DefaultPaperSizes.Add(Printername, Work.PrinterSettings.DefaultPageSettings.PaperSize.Kind)
                        Return DefaultPaperSizes(Printername)
                    End If
                Next
                ' An unknown printer falls back to A4, and this result is not cached.
                Return PaperKind.A4
            End If
        Finally
            If Not Application.VisualStyleState = OriginalVisualStyleState Then Application.VisualStyleState = OriginalVisualStyleState
        End Try
    End Function

End Class

Public Class SerializationUtility
    'Method to serialize an object to a path
    Public Shared Sub SerializeObject(ByVal fileName As String, ByVal serializer As Xml.Serialization.XmlSerializer, ByVal obj As Object)
        Dim writer As StreamWriter = Nothing
        Dim fileStream As FileStream = Nothing
        ' Writing to a temporary file first means the target is replaced only after
        ' serialization has finished.
        Dim tempFileName As String = GetQdvTempFileName("tmp", "IXDAZATempFiles", "QDVtemp_", False)
        Try
            fileStream = New FileStream(tempFileName, FileMode.Create)
            writer = New System.IO.StreamWriter(fileStream)
            serializer.Serialize(writer, obj)
        Finally
            ' The writer is closed before the stream so its buffered text reaches the file.
            SafeCloseStream(writer)
            SafeCloseStream(fileStream)
        End Try
        ' An existing target file is overwritten.
        File.Copy(tempFileName, fileName, True)
        SafeDeleteFile(tempFileName, False)
    End Sub
    'Method to deserialize an object from a file
    Public Shared Function DeserializeObject(ByVal fileName As String, ByVal serializer As Xml.Serialization.XmlSerializer) As Object
        Dim reader As StreamReader = Nothing
        Dim fileStream As FileStream = Nothing
        Try
            fileStream = New FileStream(fileName, FileMode.Open)
            reader = New StreamReader(fileStream)
            Dim obj As Object = serializer.Deserialize(reader)
            Return obj
        Catch ex As Exception
            Return Nothing
        Finally
            SafeCloseStream(reader)
            SafeCloseStream(fileStream)
        End Try
    End Function
    'Method to deserialize an object from a stream
    Public Shared Function DeserializeObject(ByVal Stream As Stream, ByVal serializer As Xml.Serialization.XmlSerializer) As Object
        Try
            Dim obj As Object = serializer.Deserialize(Stream)
            Return obj
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Logs the time between construction and Dispose. Use it in a Using block around the timed
''' work.
''' </summary>
Public Class TimeReport
    Implements IDisposable

    Private Shared _IsEnabled As Boolean = True

    Private Shared lockObj = New Object()

    Public Shared Property IsEnabled As Boolean
        Get
            SyncLock lockObj
                Return _IsEnabled
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock lockObj
                _IsEnabled = value
            End SyncLock
        End Set
    End Property

    Private logger As NLog.Logger
    Private name As String
    Private stopwatch As New Stopwatch()

    Public Sub New(name As String, logger As NLog.Logger)
        ' While timing is disabled, nothing is started, and Dispose logs nothing as long as
        ' timing is still disabled.
        If TimeReport.IsEnabled Then
            ' A null logger falls back to this class's logger.
            Me.logger = If(logger, LogManager.GetCurrentClassLogger())
            Me.name = name

            Me.stopwatch.Start()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If TimeReport.IsEnabled Then
            Me.stopwatch.Stop()
            Me.Log(Me.stopwatch.Elapsed, "complete")
        End If
    End Sub

    Private Sub Log(ellapsed As TimeSpan, msg As String)
        ' For example, 62.345 seconds gives "Load: 00:01:02.345". hh is only the hours
        ' component, so whole days are not shown.
        Dim s = Me.name + ": " + ellapsed.ToString("hh\:mm\:ss\.fff")
        Me.logger.Info(s)
    End Sub
End Class

Public Enum CL_DirectoryAttributes
    Files = 1
    Directories = 2
End Enum

''' <summary>
''' Shared helpers of the suite: paths, temporary files, logging, names and spreadsheet letters,
''' and the settings kept in the registry.
''' </summary>
Partial Public Class CommonUtility

    Private Shared logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Folder of the running program, without a trailing separator.
    ''' </summary>
    Public Shared Function ApplicationStartupPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, "\"c, "/"c)
    End Function

    Public Shared Sub HandleGeneralError(ex As Exception, Optional informUser As Boolean = True, Optional info As String = "")
        logger.Error(ex, info)
        If informUser Then
            MessageBox.Show(If(info = "", "", info & vbCrLf & vbCrLf) & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Public Shared Sub WriteToLog(message As String)
        logger.Info(message)
    End Sub

    ''' <summary>
    ''' "1", "yes", "true" (and "oui") give True, "0", "no", "false" (and "non") give False, anything
    ''' else the default.
    ''' </summary>
    Public Shared Function String2Boolean(text As String, defaultValue As Boolean) As Boolean
        Select Case If(text, "").Trim.ToLower
            Case "1", "yes", "true", "oui", "-1"
                Return True
            Case "0", "no", "false", "non"
                Return False
            Case Else
                Return defaultValue
        End Select
    End Function

    ''' <summary>
    ''' The enum value named by the text, ignoring case, or defaultValue when no member has that name.
    ''' </summary>
    Public Shared Function String2Enum(enumType As Type, text As String, defaultValue As Integer) As Object
        Try
            Return [Enum].Parse(enumType, text.Trim, True)
        Catch ex As Exception
            Return [Enum].ToObject(enumType, defaultValue)
        End Try
    End Function

    Public Shared Function FromExcelDate(value As Double) As Date
        Return Date.FromOADate(value)
    End Function

    ''' <summary>
    ''' A new file name in %TEMP%\subFolder (or the alternate temp folder), unique by a GUID. The
    ''' extension may be given with or without its dot. The name is joined to its folder with "\", as
    ''' the suite's other temp names are and as its callers take paths apart.
    ''' </summary>
    Public Shared Function GetQdvTempFileName(extension As String, subFolder As String, Optional prefix As String = "QDVtemp_", Optional useAlternateTemp As Boolean = False) As String
        Dim folder As String = If(useAlternateTemp, AlternateTempPathWithSubDir(subFolder), Path.Combine(Path.GetTempPath(), subFolder))
        Directory.CreateDirectory(folder)
        extension = If(extension, "").Trim
        If extension <> "" AndAlso Not extension.StartsWith(".") Then extension = "." & extension
        Return folder & "\" & prefix & Guid.NewGuid.ToString("N") & extension
    End Function

    ''' <summary>
    ''' A temp folder under the user's local application data, used when %TEMP% is not wanted.
    ''' </summary>
    Public Shared Function AlternateTempPathWithSubDir(subFolder As String) As String
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "QDV", "Temp", subFolder)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Deletes the files of %TEMP%\subFolder that match the pattern and are older than maxAgeDays;
    ''' -1 deletes them all.
    ''' </summary>
    Public Shared Sub CleanUpQdvTempFiles(pattern As String, subFolder As String, maxAgeDays As Integer)
        Dim folder As String = Path.Combine(Path.GetTempPath(), subFolder)
        If Not Directory.Exists(folder) Then Exit Sub
        For Each fileName In Directory.GetFiles(folder, pattern)
            If maxAgeDays < 0 OrElse File.GetLastWriteTime(fileName) < Date.Now.AddDays(-maxAgeDays) Then SafeDeleteFile(fileName)
        Next
    End Sub

    Public Shared Sub SafeDeleteFile(fileName As String, Optional reportError As Boolean = False)
        Try
            If File.Exists(fileName) Then File.Delete(fileName)
        Catch ex As Exception
            HandleGeneralError(ex, reportError, fileName)
        End Try
    End Sub

    ''' <summary>
    ''' Closes a Stream, TextWriter or TextReader; Nothing is ignored.
    ''' </summary>
    Public Shared Sub SafeCloseStream(stream As IDisposable)
        Try
            If stream IsNot Nothing Then stream.Dispose()
        Catch ex As Exception
            logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes what matches the pattern in the folder: its files, its subfolders (with their
    ''' content), or both.
    ''' </summary>
    Public Shared Sub CleanDirectory(pattern As String, folder As String, what As CL_DirectoryAttributes)
        If Not Directory.Exists(folder) Then Exit Sub
        If (what And CL_DirectoryAttributes.Files) <> 0 Then
            For Each fileName In Directory.GetFiles(folder, pattern)
                SafeDeleteFile(fileName)
            Next
        End If
        If (what And CL_DirectoryAttributes.Directories) <> 0 Then
            For Each subFolder In Directory.GetDirectories(folder, pattern)
                Try
                    Directory.Delete(subFolder, True)
                Catch ex As Exception
                    HandleGeneralError(ex, False, subFolder)
                End Try
            Next
        End If
    End Sub

    Public Shared Function GetFileBytes(fileName As String) As Byte()
        Return File.ReadAllBytes(fileName)
    End Function

    ''' <summary>
    ''' Copies the file to a new temp file and returns the copy's path.
    ''' </summary>
    Public Shared Function GetTempFileCopy(fileName As String) As String
        Dim copy As String = GetQdvTempFileName(Path.GetExtension(fileName), "QDVTempFiles")
        File.Copy(fileName, copy, True)
        Return copy
    End Function

    Public Shared Function IsSamePath(path1 As String, path2 As String) As Boolean
        Return String.Equals(Path.GetFullPath(path1).TrimEnd("\"c, "/"c), Path.GetFullPath(path2).TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Replaces the placeholders &lt;USERNAME&gt;, &lt;COMPUTERNAME&gt;, &lt;APPDATA&gt;,
    ''' &lt;LOCALAPPDATA&gt;, &lt;MYDOCUMENTS&gt;, &lt;TEMP&gt; and &lt;APPLICATIONPATH&gt; (any case),
    ''' then the %VARIABLES% of the environment.
    ''' </summary>
    Public Shared Function AdaptPathWithUserNameAndOtherStuff(pathIn As String) As String
        If String.IsNullOrEmpty(pathIn) Then Return pathIn
        Dim values As New Dictionary(Of String, String) From {
            {"<USERNAME>", Environment.UserName},
            {"<COMPUTERNAME>", Environment.MachineName},
            {"<APPDATA>", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)},
            {"<LOCALAPPDATA>", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)},
            {"<MYDOCUMENTS>", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)},
            {"<TEMP>", Path.GetTempPath().TrimEnd(Path.DirectorySeparatorChar)},
            {"<APPLICATIONPATH>", ApplicationStartupPath()}}
        For Each pair In values
            pathIn = Replace(pathIn, pair.Key, pair.Value, 1, -1, CompareMethod.Text)
        Next
        Return Environment.ExpandEnvironmentVariables(pathIn)
    End Function

    ''' <summary>
    ''' Zero-based: 0 gives "A", 25 "Z", 26 "AA".
    ''' </summary>
    Public Shared Function GetSpreadsheetLetters(column As Integer) As String
        Dim letters As String = ""
        column += 1
        While column > 0
            letters = Chr(Asc("A") + (column - 1) Mod 26) & letters
            column = (column - 1) \ 26
        End While
        Return letters
    End Function

    ''' <summary>
    ''' The reverse of GetSpreadsheetLetters: "A" gives 0, "AA" 26.
    ''' </summary>
    Public Shared Function GetColumnAsNumber(letters As String) As Integer
        Dim column As Integer = 0
        For Each letter As Char In letters.Trim.ToUpper
            column = column * 26 + (Asc(letter) - Asc("A") + 1)
        Next
        Return column - 1
    End Function

    ''' <summary>
    ''' True when the name can name a spreadsheet variable: a letter or "_" first, then letters,
    ''' digits, "_" or ".", and not the address of a cell (such as "AB12" or "R1C1").
    ''' </summary>
    Public Shared Function CanNameBeUsedToNameAVariable(name As String, showMessage As Boolean) As Boolean
        Dim valid As Boolean = Not String.IsNullOrEmpty(name) AndAlso
            Text.RegularExpressions.Regex.IsMatch(name, "^[\p{L}_][\p{L}\p{N}_.]*$") AndAlso
            Not Text.RegularExpressions.Regex.IsMatch(name, "^([A-Za-z]{1,3}[0-9]+|[Rr][0-9]*[Cc][0-9]*)$")
        If Not valid AndAlso showMessage Then
            MessageBox.Show(String.Format(My.Resources.InvalidName, name), "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Return valid
    End Function

    Public Shared Function IsValidName(name As String, displayMessages As Boolean) As Boolean
        Return CanNameBeUsedToNameAVariable(name, displayMessages)
    End Function

    ''' <summary>
    ''' Moves the rectangle into the working area of its screen, shrinking it when it is larger.
    ''' </summary>
    Public Shared Function ConstrainToScreen(bounds As Rectangle) As Rectangle
        Dim area As Rectangle = Screen.GetWorkingArea(bounds)
        Dim width As Integer = Math.Min(bounds.Width, area.Width)
        Dim height As Integer = Math.Min(bounds.Height, area.Height)
        Dim x As Integer = Math.Max(area.Left, Math.Min(bounds.Left, area.Right - width))
        Dim y As Integer = Math.Max(area.Top, Math.Min(bounds.Top, area.Bottom - height))
        Return New Rectangle(x, y, width, height)
    End Function

    ''' <summary>
    ''' Waits the given milliseconds while the window messages go on.
    ''' </summary>
    Public Shared Sub waittick(milliseconds As Integer)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds
            Application.DoEvents()
            Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Opens the folder in the desktop's file browser.
    ''' </summary>
    Public Shared Sub TryOpenDirectory(folder As String)
        Try
            Process.Start(New ProcessStartInfo(folder) With {.UseShellExecute = True})
        Catch ex As Exception
            HandleGeneralError(ex, True, folder)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the release notes shipped beside the program.
    ''' </summary>
    Public Shared Sub WhatsNewClicked()
        Dim notes As String = ApplicationStartupPath() & "\WhatsNew.html"
        Try
            Process.Start(New ProcessStartInfo(notes) With {.UseShellExecute = True})
        Catch ex As Exception
            HandleGeneralError(ex, True, notes)
        End Try
    End Sub

    ''' <summary>
    ''' True when the updater's service (QDVUpdaterService) runs, started here when it was only
    ''' stopped; alreadyRunning tells whether it ran before the call. False where no such service is
    ''' installed, or where the system has no service manager.
    ''' </summary>
    Public Shared Function IsCopyServiceRunning(ByRef alreadyRunning As Boolean) As Boolean
        alreadyRunning = False
        Try
            Using service As ServiceController = ServiceController.GetServices().FirstOrDefault(Function(s) s.ServiceName = "QDVUpdaterService")
                If service Is Nothing Then Return False
                alreadyRunning = service.Status = ServiceControllerStatus.Running
                If Not alreadyRunning Then
                    service.Start()
                    service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(10))
                End If
                Return service.Status = ServiceControllerStatus.Running
            End Using
        Catch ex As Exception
            logger.Error(ex, "IsCopyServiceRunning")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the installer with the installation folder, the language and the extra parameter.
    ''' </summary>
    Public Shared Sub LaunchUpdate(installPath As String, installerPath As String, languageParameter As String, extraParameter As String)
        Process.Start(New ProcessStartInfo(installerPath, (Chr(34) & installPath & Chr(34) & " " & languageParameter & " " & extraParameter).Trim) With {.UseShellExecute = True})
    End Sub

    Public Class clCheckAdminPermissions

        Public Shared Function IsRunningAsAdmin() As Boolean
            Try
                Return New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
            Catch ex As Exception
                logger.Error(ex, "IsRunningAsAdmin")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Windows from Vista on asks for an administrator's consent (UAC); other systems don't.
        ''' </summary>
        Public Shared Function CanElevateToAdmin() As Boolean
            Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6
        End Function

    End Class

    ''' <summary>
    ''' Reads and writes the program's values under HKEY_CURRENT_USER\Software\QDV\MAIN (PROMOPLUS
    ''' for ProMoPlus) and reads those an administrator sets under HKEY_LOCAL_MACHINE. Under Mono the
    ''' registry is kept in files.
    ''' </summary>
    Public Class AccessRegistry

        Public Enum DataType
            IsString = 0
            REG_DWORD = 1
        End Enum

        Private Const UpdateSettingsFile As String = "\updatesettings.dat"

        Private Shared Function MainKey() As String
            Return If(GetClickOnceContext() = ClickOnceContext.ProMoPlus, "Software\PROMOPLUS\MAIN", "Software\QDV\MAIN")
        End Function

        Private Shared Function ReadValue(root As Microsoft.Win32.RegistryKey, subKey As String, name As String) As Object
            Try
                Using key = root.OpenSubKey(subKey)
                    If key Is Nothing Then Return Nothing
                    Return key.GetValue(name)
                End Using
            Catch ex As Exception
                logger.Error(ex, subKey & "\" & name)
                Return Nothing
            End Try
        End Function

        Public Shared Function ReadAKey(name As String) As Object
            Return ReadValue(Microsoft.Win32.Registry.CurrentUser, MainKey(), name)
        End Function

        Public Shared Sub WriteAKey(name As String, value As Object, type As DataType)
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(MainKey())
                key.SetValue(name, value, If(type = DataType.REG_DWORD, Microsoft.Win32.RegistryValueKind.DWord, Microsoft.Win32.RegistryValueKind.String))
            End Using
        End Sub

        Public Shared Function ReadAKeyLMQDV(subKey As String, name As String) As Object
            Return ReadValue(Microsoft.Win32.Registry.LocalMachine, subKey, name)
        End Function

        ''' <summary>
        ''' The user's value, else the machine's; found tells whether either was there.
        ''' </summary>
        Public Shared Function ReadAKeyCUandLM(name As String, ByRef found As Boolean) As Object
            Return ReadCUandLM("Software\QDV\MAIN", name, found)
        End Function

        Public Shared Function ReadAKeyCUandLMProMoPlus(name As String, ByRef found As Boolean) As Object
            Return ReadCUandLM("Software\PROMOPLUS\MAIN", name, found)
        End Function

        Private Shared Function ReadCUandLM(subKey As String, name As String, ByRef found As Boolean) As Object
            Dim value As Object = ReadValue(Microsoft.Win32.Registry.CurrentUser, subKey, name)
            If value Is Nothing Then value = ReadValue(Microsoft.Win32.Registry.LocalMachine, subKey, name)
            found = value IsNot Nothing
            Return value
        End Function

        ''' <summary>
        ''' A value that the administrator put in updatesettings.dat beside the program, one
        ''' "Name=Value" a line, with the names of the registry values; "" when absent.
        ''' </summary>
        Private Shared Function ReadFromFile(name As String) As String
            Dim fileName As String = ApplicationStartupPath() & UpdateSettingsFile
            If Not File.Exists(fileName) Then Return ""
            For Each line In File.ReadAllLines(fileName)
                Dim pos As Integer = line.IndexOf("="c)
                If pos > 0 AndAlso String.Equals(line.Substring(0, pos).Trim, name, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(pos + 1).Trim
            Next
            Return ""
        End Function

        Public Shared Function ReadUpdateStatusFromFile() As String
            Return ReadFromFile("UpdateStatus")
        End Function

        Public Shared Function ReadUserMustUpdateFromFile() As Boolean
            Return String2Boolean(ReadFromFile("UserMustUpgrade"), False)
        End Function

        Public Shared Function ReadUpdateAddressFromFile() As String
            Return ReadFromFile("UpdateAddress")
        End Function

    End Class

End Class

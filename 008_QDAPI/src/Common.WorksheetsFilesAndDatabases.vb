' Collects shared helpers for the Common class that write values into SpreadsheetGear defined
' names, locate and launch the desktop executable and its converter, prepare estimate files for
' opening, build database paths and connections, and show or hide worksheet rows, columns, shapes
' and sheets from marker cells. A name is written into its single target cell, or, when it refers
' to no range, as a formula constant built according to the field format. Estimate opening goes
' through CheckIfFileInUse or the OpenEstimate overload, either of which may swap the path for a
' writable temporary copy before the real open. Temporary files are kept in a folder per usage
' value, so separate usages do not share them. ShowHideRowsAndColumns unprotects the sheet and
' switches to manual calculation first, and restores both in its Finally block.
Imports LorsaTro.Common
Imports LorsaTro.Data
Imports System.IO
Imports System.Reflection
Imports SpreadsheetGear
Imports SpreadsheetGear.Shapes
Imports System.Drawing
Imports Qdv.CommonApi

Namespace QDAPI

Partial Class Common

#Region "Variables"
#End Region

#Region "Functions"

    ''' <summary>
    ''' Reads a public field by reflection. It returns the marker text "#[ERRORMET]#" when the field
    ''' is not found or reading fails, including for a Nothing object, so callers can tell a failure
    ''' apart from a field whose value is Nothing.
    ''' </summary>
    Private Function GetFieldValueInAnyObject(ByVal obj As Object, ByVal FieldName As String) As Object
        Try
            Dim f As FieldInfo = obj.GetType.GetField(FieldName)
            If f IsNot Nothing Then
                Return f.GetValue(obj)
            End If
        Catch
        End Try
        Return "#[ERRORMET]#"
    End Function

    ''' <summary>
    ''' Counterpart of the reader above. A missing field, a Nothing object or a value of the wrong
    ''' type is silently ignored, so the caller gets no sign that nothing was written.
    ''' </summary>
    Private Sub SetFieldValueInAnyObject(ByVal obj As Object, ByVal FieldName As String, ByVal Value As Object)
        Try
            Dim f As FieldInfo = obj.GetType.GetField(FieldName)
            If f IsNot Nothing Then
                f.SetValue(obj, Value)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When the name points to cells, the raw value goes straight into them. Otherwise the name
    ''' holds a constant, so a formula text is built from the value according to FieldFormat. A
    ''' format not listed in the Select leaves the name unchanged.
    ''' </summary>
    Public Shared Sub WriteName(ByVal Name As IName, ByVal value As Object, ByVal FieldFormat As FieldFormat)
        If Name IsNot Nothing Then
            If Name.RefersToRange IsNot Nothing Then
                Name.RefersToRange.Value = value
            Else
                Select Case FieldFormat
                    Case FieldFormat.Empty
                        ' The Empty format writes the value's text unquoted, so it is evaluated as
                        ' a formula expression.
                        Name.RefersTo = "=" & value.ToString
                    Case FieldFormat.Date
                        Dim d = CDate(value)
                        ' Years 1900 and 1901 act as sentinel dates. Any other date is stored as
                        ' its OLE Automation serial number, so spreadsheet date functions can use
                        ' it.
                        If d.Year = 1900 Then
                            Name.RefersTo = "=""""" 'Return very empty
                        ElseIf d.Year = 1901 Then
                            Name.RefersTo = "=""#Error""" 'Return Very Error
                        Else
                            Dim a As Double = d.ToOADate
                            Name.RefersTo = "=" & a.ToString
                        End If
                    Case FieldFormat.Currency, FieldFormat.Numeric
                        ' The Object value is compared late-bound against ErrorNumberCheck. Any
                        ' magnitude beyond it is written as the error symbol text instead of the
                        ' number.
                        If value > ErrorNumberCheck OrElse value < -ErrorNumberCheck Then
                            Name.RefersTo = "=""" & My.Resources.General_SymbolError & """" 'Return Very Error
                        Else
                            Name.RefersTo = "=" & value.ToString
                        End If
                    Case FieldFormat.Logical
                        ' Logical values are stored quoted, so the name yields text such as True
                        ' rather than a spreadsheet boolean.
                        Name.RefersTo = "=""" & value.ToString & """"
                    Case FieldFormat.Text, FieldFormat.Memo
                        ' Embedded quotes are doubled to stay inside the string literal. For
                        ' example, He said "hi" becomes ="He said ""hi""".
                        Name.RefersTo = "=""" & value.ToString.Replace("""", """""") & """"
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Multi-cell ranges are left untouched. Only a single target cell or a constant name receives
    ''' the string.
    ''' </summary>
    Public Shared Sub WriteNameWithString(ByVal Name As IName, ByVal Value As String)
        If Name IsNot Nothing Then
            If Name.RefersToRange IsNot Nothing Then
                If Name.RefersToRange.CellCount = 1 Then
                    Name.RefersToRange.Value = Value
                End If
            Else
                ' Uses the same quote doubling as WriteName, so the text survives as a string
                ' literal formula.
                Value = Value.Replace("""", """""")
                Name.RefersTo = "=""" & Value & """"
            End If
        End If
    End Sub

    ''' <summary>
    ''' The date number format is applied only on the cell path. A constant name keeps the bare
    ''' serial number.
    ''' </summary>
    Public Shared Sub WriteNameWithValue(ByVal Name As IName, ByVal Value As Double, Optional ByVal IsDate As Boolean = False)
        If Name IsNot Nothing Then
            If Name.RefersToRange IsNot Nothing Then
                If Name.RefersToRange.CellCount = 1 Then
                    Name.RefersToRange.Value = Value
                    If IsDate Then
                        Name.RefersToRange.NumberFormat = CommonFunctions.GetDefaultDateTimeFormat
                    End If
                End If
            Else
                Name.RefersTo = "=" & Value.ToString
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the NA() formula so that dependent formulas show #N/A, again only for a single cell
    ''' or a constant name.
    ''' </summary>
    Public Shared Sub WriteNameWithNA(ByVal Name As IName)
        If Name IsNot Nothing Then
            If Name.RefersToRange IsNot Nothing Then
                If Name.RefersToRange.CellCount = 1 Then
                    Name.RefersToRange.Formula = "=NA()"
                End If
            Else
                Name.RefersTo = "=NA()"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts the digits of the integer part to pick a rounding setting. For 345.6 the bounder
    ''' climbs 1, 10, 100, 1000 and stops with i = 3, so roundings(3) is used; anything below 1 uses
    ''' roundings(0). Values of 100000000 or more let the loop run out, leaving i at 9, so roundings
    ''' needs at least ten entries.
    ''' </summary>
    Public Shared Function RoundProportional(ByVal value As Double, ByVal roundings() As Integer) As Double
        Dim bounder As Double = 1
        Dim i As Integer
        For i = 0 To 8 ' 9 digits
            If Math.Abs(value) < bounder Then
                Exit For
            End If
            bounder *= 10
        Next
        Return RoundNumber(value, roundings(i))
    End Function

    ''' <summary>
    ''' Reads the default value of the shell open command for the estimate file class, first under
    ''' the machine class root and then under the current user's classes key. It strips the quoted
    ''' "%1" argument placeholder and the remaining quotes, and accepts the result only if that file
    ''' exists. It returns an empty string when neither entry yields an existing file.
    ''' </summary>
    Public Shared Function GetQdvApplicationExecutablePath() As String
        Dim qdvPath As String = ""
        'Try Classes/root compatibility shortcut
        qdvPath = My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\QDV7 Estimates\shell\open\command", "", "")
        If Not String.IsNullOrEmpty(qdvPath) Then
            ' For example, "folder\app.exe" "%1" becomes folder\app.exe after both replacements.
            qdvPath = qdvPath.Replace(" ""%1""", "").Replace("""", "")
            If File.Exists(qdvPath) Then
                Return qdvPath
            End If
        End If

        'Try Classes/[USER] compatibility shortcut
        qdvPath = ""
        'HKEY_CURRENT_USER\Software\Classes\
        qdvPath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Classes\QDV7 Estimates\shell\open\command", "", "")
        If Not String.IsNullOrEmpty(qdvPath) Then
            qdvPath = qdvPath.Replace(" ""%1""", "").Replace("""", "")
            If File.Exists(qdvPath) Then
                Return qdvPath
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The path is wrapped in quotes so that a path with spaces reaches the executable as one
    ''' argument.
    ''' </summary>
    Public Shared Sub OpenEstimate(ByVal estimateFullPath As String)
        StartQDV("""" & estimateFullPath & """")
    End Sub

    ''' <summary>
    ''' Arguments are joined with single spaces as given, so callers must quote any argument that
    ''' contains spaces.
    ''' </summary>
    Public Shared Sub StartQDV(ParamArray args As String())
        Dim path = GetQdvApplicationExecutablePath()
        Process.Start(path, String.Join(" ", args))
    End Sub

    ''' <summary>
    ''' Picks the converter executable from a fixed install folder when a debugger is attached, or
    ''' from the startup folder otherwise. It then passes the operation and three quoted paths as
    ''' the command line. When the chosen file does not exist, a path relative to the startup folder
    ''' is started directly.
    ''' </summary>
    Public Shared Sub OpenConverter(ByVal operation As String, ByVal estimateFullPath As String, ByVal ExcelFile As String, ByVal estColumnsFileName As String)
        Dim path As String = ""
        If Debugger.IsAttached = True Then
            path = "C:\Program Files\QDV 7\QDV7 Converter.exe"
        Else
            path = CommonUtility.ApplicationStartupPath & "\QDV7 Converter.exe"
        End If

        If System.IO.File.Exists(path) Then
            Diagnostics.Process.Start(path, operation & " """ & estimateFullPath & """ """ & ExcelFile & """  """ & estColumnsFileName & """")
        Else
            path = CommonUtility.ApplicationStartupPath & "\..\..\..\..\..\QDV_Main_Converter\QDV_Main_Converter\bin\x86\Debug\QDV7 Converter.exe"
            Diagnostics.Process.Start(path, operation & " """ & estimateFullPath & """ """ & ExcelFile & """  """ & estColumnsFileName & """")
        End If
    End Sub

    ''' <summary>
    ''' Overwrites any existing temp file of that name and clears the read-only attribute inherited
    ''' from the source. The copy can then be opened for writing while the original stays untouched.
    ''' </summary>
    Private Function CopyEstimateToOpenAsReadonly(ByVal filename As String) As String
        Dim temp As String = GetQdvTempFileName("qdv", "QDVtemp_")
        File.Copy(filename, temp, True)
        Dim attrs As FileAttributes = File.GetAttributes(temp)
        'Clear Readonly
        attrs = attrs And Not FileAttributes.ReadOnly
        File.SetAttributes(temp, attrs)
        Return temp
    End Function

    ''' <summary>
    ''' Filename is ByRef. On return it is unchanged when the file can be opened for writing,
    ''' replaced with a temporary copy's path when it must be opened read-only, or set to "" when
    ''' the user declines. An empty or nonexistent name is left as is.
    ''' </summary>
    Public Sub CheckIfFileInUse(ByRef Filename As String, ByVal OpenAsReadOnly As Boolean)
        If Not Filename = "" AndAlso File.Exists(Filename) Then
            If OpenAsReadOnly Then 'Copy the estimate file for write to be able to open as read only shared. (Data Protection for write in this file)
                Filename = CopyEstimateToOpenAsReadonly(Filename)
                Exit Sub
            End If
            Dim fi As New FileInfo(Filename)
            Dim fs As FileStream = Nothing
            Try
                ' Opening for write only probes for a lock or the read-only attribute. The stream
                ' is closed in Finally, including on the Exit Sub paths.
                fs = fi.OpenWrite
            Catch ex As Exception
                ' Each failure reason gets its own prompt. Answering No clears Filename and stops;
                ' answering Yes falls through to the temp copy below.
                If Not ((fi.Attributes And FileAttributes.ReadOnly) = 0) Then 'File is read only for us.
                    If MyMsgBoxForAPI(String.Format(My.Resources.OpenReadOnly, vbCrLf & vbCrLf), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Resources.Question, MsgBoxResult.Yes) = MsgBoxResult.No Then
                        Filename = ""
                        Exit Sub
                    Else
                        'Continue
                    End If
                Else
                    Dim BookedDevisFile As String = ""
                    ' The lock-file lookup decides the message. A non-empty result selects one
                    ' prompt; otherwise the BookedDevisFile out value, when filled, is named in
                    ' the message. With neither, a generic prompt is shown.
                    Dim BdDevis = CommonFunctions.GetQDXFileFromLckFile(Filename, BookedDevisFile)
                    If Not BdDevis = "" Then
                        If MyMsgBoxForAPI(String.Format(My.Resources.OpenReadOnly3, vbCrLf & vbCrLf), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Resources.Question, MsgBoxResult.Yes) = MsgBoxResult.No Then
                            Filename = ""
                            Exit Sub
                        Else
                            'Continue
                        End If
                    Else
                        If Not BookedDevisFile = "" Then
                            If MyMsgBoxForAPI(String.Format(My.Resources.OpenReadOnly1, vbCrLf & vbCrLf, BookedDevisFile), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Resources.Question, MsgBoxResult.Yes) = MsgBoxResult.No Then
                                Filename = ""
                                Exit Sub
                            Else
                                'Continue
                            End If
                        Else
                            If MyMsgBoxForAPI(String.Format(My.Resources.OpenReadOnly2, vbCrLf & vbCrLf), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Resources.Question, MsgBoxResult.Yes) = MsgBoxResult.No Then
                                Filename = ""
                                Exit Sub
                            Else
                                'Continue
                            End If
                        End If
                    End If
                End If
                ' If copying fails, the error is shown and Filename keeps the original path.
                Try
                    Filename = CopyEstimateToOpenAsReadonly(Filename)
                Catch ex2 As Exception
                    MyMsgBoxForAPI(My.Resources.CannotCopyToTemporaryFile & vbCrLf & vbCrLf & ex2.Message, MsgBoxStyle.Critical, "", 0)
                End Try
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' A positive pathNo names a configured database folder, resolved by GetDatabasePath. Zero
    ''' means filename is a full path, which is split into folder and file name.
    ''' </summary>
    Public Function GetDatabaseInfo(ByVal pathNo As Integer, ByVal filename As String) As QDVDatabaseInfo
        If pathNo > 0 Then
            Return QDVDatabaseList.CreateDatabaseInfo(pathNo, GetDatabasePath(pathNo, False, False), filename)
        Else 'pathnO=0
            Return QDVDatabaseList.CreateDatabaseInfo(0, System.IO.Path.GetDirectoryName(filename), System.IO.Path.GetFileName(filename))
        End If
    End Function

    Public Shared Function GetDatabaseInfo(ByVal databasefullpath As String) As QDVDatabaseInfo
        Return QDVDatabaseList.CreateDatabaseInfo(databasefullpath)
    End Function

    Public Function GetQdvTempFileName(Optional ByVal extension As String = "tmp",
                                    Optional ByVal filePrefix As String = "QDVtemp_",
                                    Optional ByVal GetAlternateTemp As Boolean = False) As String

        ' The temp folder name carries _usage, so each usage keeps its own temporary files and
        ' cleaning one does not touch another's.
        Return CommonUtility.GetQdvTempFileName(extension, "QDVTempFiles" & _usage.ToString, filePrefix, GetAlternateTemp)
    End Function

    Public Sub CleanUpQdvTempFiles()
        ' Removes every file matching "*" in this usage's temp folder.
        CommonUtility.CleanUpQdvTempFiles("*", "QDVTempFiles" & _usage.ToString, -1)
    End Sub

    ''' <summary>
    ''' Remote paths are parsed into provider, server, proxy, database and credentials, and the
    ''' stored password is decrypted before use. Anything else is treated as a local Access file in
    ''' dbPath.
    ''' </summary>
    Public Shared Function GetConnectionManager(ByVal dbPath As String, ByVal fileName As String) As ConnectionManager
        'Local Path and File or Snapshot(.qdv file: When user create an estimate and is opened to save it)
        'or Cache (A copy of local path and file)
        If QdvDatabasePath.IsRemotePath(dbPath) Then
            Dim qdvPath As New QdvDatabasePath(-1, dbPath)
            Return New ConnectionManager(qdvPath.ProviderName, qdvPath.Server, qdvPath.Proxy, qdvPath.Database, qdvPath.UserName, Crypto.DecryptData(qdvPath.Psw), qdvPath.WindowsAuthentication)
        Else
            Return New ConnectionManager(EProvider.ACCESS, System.IO.Path.Combine(dbPath, fileName), "", "", "", False)
        End If
    End Function

    Public Shared Function GetDatabaseType(ByVal fileOrFullName As String) As DatabaseType
        ' The extension is lowercased, so ".QDB" and ".qdb" map alike. GetDatabaseExtension is the
        ' inverse mapping, giving None and "" for anything unknown.
        Dim ext As String = Path.GetExtension(fileOrFullName).ToLower
        Select Case ext
            Case ".qdb"
                Return DatabaseType.ArticleDatabase
            Case ".grp"
                Return DatabaseType.SetDatabase
            Case ".qdv"
                Return DatabaseType.Estimate
            Case Else
                Return DatabaseType.None
        End Select
    End Function

    Public Shared Function GetDatabaseExtension(ByVal dbType As DatabaseType) As String

        Select Case dbType
            Case DatabaseType.ArticleDatabase
                Return ".qdb"
            Case DatabaseType.SetDatabase
                Return ".grp"
            Case DatabaseType.Estimate
                Return ".qdv"
            Case Else
                Return ""
        End Select
    End Function

    Public Shared Function IsFileDatabase(ByVal dbPathOrFullName As String) As Boolean
        ' A semicolon marks a connection-style remote path, the same test CombineDatabasePath
        ' uses. Any path without one counts as a file.
        Return Not dbPathOrFullName.Contains(";")
    End Function

    Friend Shared Function GetEmbeddedFile(ByVal fileName As String) As StreamReader
        ' Resource names are prefixed with the root namespace "QDAPI.", so fileName must be the
        ' name relative to it. A missing resource gives a null stream, and the StreamReader
        ' constructor then throws.
        Return New StreamReader([Assembly].GetExecutingAssembly().GetManifestResourceStream("QDAPI." & fileName))
    End Function

    ''' <summary>
    ''' The move runs only while the local lastsaved folder is absent. Any error is reported in a
    ''' message box instead of propagating.
    ''' </summary>
    Private Sub migrateQDVRoamingToLocal(ByVal SilentMode As Boolean)
        Try
            If Not IsQDVRoamingToLocalMigrated() Then
                ' cache is moved before lastsaved because the local lastsaved folder is the
                ' completion marker. If the first move fails, the next call retries both.
                migrateDirectory(QDUserRoamingPath & "cache", QDUserLocalPath & "cache")
                migrateDirectory(QDUserRoamingPath & "lastsaved", QDUserLocalPath & "lastsaved")
            End If
        Catch ex As Exception
            MsgBox("Migration of Roaming\QDV\cache and lastsaved directories failed due to an error: " & ex.Message, MsgBoxStyle.Exclamation, "", 0)
        End Try
    End Sub

    Private Sub migrateDirectory(ByVal sourceDir As String, ByVal destDir As String)
        If Directory.Exists(sourceDir) Then
            ' Overwrite is True, so files already in the destination are replaced. When the source
            ' is missing, the destination is still created, so the marker check succeeds
            ' afterwards.
            My.Computer.FileSystem.MoveDirectory(sourceDir, destDir, True)
        Else
            System.IO.Directory.CreateDirectory(destDir)
        End If
    End Sub

    Private Function IsQDVRoamingToLocalMigrated() As Boolean
        Return Directory.Exists(QDUserLocalPath & "lastsaved")
    End Function

    ''' <summary>
    ''' When useTempFile is set, the estimate is opened from a writable copy, while initialName
    ''' keeps the original path for the overload that does the opening.
    ''' </summary>
    Public Function OpenEstimate(ByVal fileName As String, ByVal useTempFile As Boolean, Optional Password As String = "") As Estimate
        Dim initialName As String = fileName
        If useTempFile Then
            fileName = CopyEstimateToOpenAsReadonly(fileName)
        End If
        Return OpenEstimate(fileName, 1, False, Nothing, Password, initialName, False)
    End Function
#End Region

    ''' <summary>
    ''' For a remote path (one containing a semicolon), the file name is appended directly after
    ''' removing a trailing bracketed tag of the form four digits, dot, two digits, dot, two digits,
    ''' " - ", text. For example, "Prices [1234.56.78 - x].qdb" becomes "Prices.qdb", with the minus
    ''' one also dropping the space before "[". Local paths use Path.Combine.
    ''' </summary>
    Public Shared Function CombineDatabasePath(ByVal path1 As String, ByVal path2 As String) As String
        If path1.Contains(";") Then
            Dim filename As String
            If path2 Like "* [[]####.##.## - *].*" Then
                filename = path2.Substring(0, path2.LastIndexOf("[") - 1) & Path.GetExtension(path2)
            Else
                filename = path2
            End If
            Return path1 & filename
        Else
            Return Path.Combine(path1, path2)
        End If
    End Function

    ''' <summary>
    ''' Pointer size reflects the bitness of the current process: 8 bytes gives 64, anything else
    ''' 32.
    ''' </summary>
    Private Shared Function getWindowsRunningMode() As Integer
        If System.IntPtr.Size = 8 Then
            Return 64
        End If
        Return 32
    End Function

    Public Shared Function GetErrorFileName(usage As Usage) As String
        ' GetTempPath ends with a directory separator, so plain concatenation yields one file per
        ' usage directly in the temp folder.
        Return Path.GetTempPath & "QDVErrors" & usage.ToString & ".txt"
    End Function

    Public Shared Function GetLogFileName(usage As Usage) As String
        Return Path.GetTempPath & "QDVLog" & usage.ToString & ".txt"
    End Function

    ''' <summary>
    ''' Looks up the default definition for coldef. When one is found, it replaces the ByRef
    ''' argument and its ColumnId is returned; otherwise "" is returned and coldef is unchanged. The
    ''' first default in list order that matches wins.
    ''' </summary>
    Public Shared Function FindReferenceField(ByRef coldef As ColumnDefiner) As String
        For Each colDefa As ColumnDefiner In DefaultColumnsSettings
            If coldef.ColumnId = colDefa.ColumnId Then
                coldef = colDefa
                Return colDefa.ColumnId
            ElseIf Not coldef.SetOfFields = "" AndAlso Not colDefa.SetOfFields = "" AndAlso coldef.FromWhichTable = colDefa.FromWhichTable AndAlso coldef.HardColumnName = colDefa.HardColumnName Then 'Check the SetOfFields
                Dim col1 As String = coldef.ColumnId.Replace(coldef.SetOfFields & "_", "")
                Dim col2 As String = colDefa.ColumnId.Replace(colDefa.SetOfFields & "_", "")
                If col1 = col2 Then
                    coldef = colDefa
                    Return colDefa.ColumnId
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Drives visibility from marker cells: rows from a column flagged {SCANROWS} in the first used
    ''' row, columns from a row flagged {SCANCOLUMNS} in the first used column, then shapes, then
    ''' the whole sheet from the text in CellForHideSheet. OnlySheetHandling skips everything but
    ''' the sheet step and leaves protection alone.
    ''' </summary>
    Public Shared Sub ShowHideRowsAndColumns(worksheet As IWorksheet, password As String, AlsoShapes As Boolean, Optional UnhideAll As Boolean = False, Optional ByVal EditMode As Boolean = False, Optional CellForHideSheet As String = "A1", Optional OnlySheetHandling As Boolean = False)
        Dim protectionHasBeenDone As Boolean = False
        Dim initialCalculation = worksheet.WorkbookSet.Calculation
        Try
            If Not OnlySheetHandling Then

                ' Protection is lifted only if it was on, and this flag makes Finally re-protect
                ' with the same password only in that case.
                protectionHasBeenDone = worksheet.ProtectContents
                If protectionHasBeenDone Then
                    worksheet.Unprotect(password)
                End If

                ' Manual calculation avoids recalculating on every hide or unhide. Finally
                ' restores the original mode even after an error.
                worksheet.WorkbookSet.Calculation = SpreadsheetGear.Calculation.Manual

                Dim min As Integer = 0
                Dim max As Integer = worksheet.UsedRange.RowCount - 1
                Dim shift As Integer = 1

                Dim defLevel As Integer = NumberOfDatabasePaths
                Dim i As Integer
                ' Only the first marker column is used. Indexes are relative to the used range,
                ' not to column A or row 1.
                For t As Integer = 0 To worksheet.UsedRange.ColumnCount - 1
                    If worksheet.UsedRange(0, t) IsNot Nothing AndAlso worksheet.UsedRange(0, t).Text.ToUpper = "{SCANROWS}" Then 'Scan up to Down
                        ' With summary rows below their details, the scan runs bottom-up, so each
                        ' summary row is met before the detail rows it controls.
                        If worksheet.Outline.SummaryRow = SummaryRow.Below Then
                            min = max
                            max = 0
                            shift = -1
                        End If
                        For i = min To max Step shift 'Scan only Data rows 

                            ' An italic cell marks a collapsed summary: its outline level becomes
                            ' the limit, and deeper rows that follow are hidden. A non-italic row
                            ' at or above the limit ends the collapse by resetting the limit to
                            ' NumberOfDatabasePaths. For example, an italic row at level 2 hides
                            ' the following rows at level 3 until a normal row at level 2 or less.
                            If worksheet.UsedRange(i, t).Font.Italic Then
                                If defLevel > worksheet.UsedRange(i, t).EntireRow.OutlineLevel Then
                                    defLevel = worksheet.UsedRange(i, t).EntireRow.OutlineLevel 'For the following dataRows hide
                                End If
                            ElseIf defLevel >= worksheet.UsedRange(i, t).EntireRow.OutlineLevel Then
                                defLevel = NumberOfDatabasePaths
                            End If
                            If worksheet.UsedRange(i, t).EntireRow.OutlineLevel > defLevel Then
                                If worksheet.UsedRange(i, t).EntireRow.Hidden = False Then
                                    worksheet.UsedRange(i, t).EntireRow.Hidden = True
                                End If
                            ElseIf worksheet.UsedRange(i, t) IsNot Nothing Then
                                Select Case worksheet.UsedRange(i, t).Text.ToUpper
                                    Case "{SHOWROW}"
                                        If worksheet.UsedRange(i, t).EntireRow.Hidden = True Then
                                            worksheet.UsedRange(i, t).EntireRow.Hidden = False
                                        End If
                                    Case "{HIDEROW}"
                                        ' UnhideAll turns {HIDEROW} into an unhide, while
                                        ' {SHOWROW} always unhides. Cells without a marker keep
                                        ' their state.
                                        Dim VisibleHidden As Boolean = If(UnhideAll, False, True)
                                        If Not worksheet.UsedRange(i, t).EntireRow.Hidden = VisibleHidden Then
                                            worksheet.UsedRange(i, t).EntireRow.Hidden = VisibleHidden
                                        End If
                                End Select
                            End If
                        Next
                        Exit For
                    End If
                Next

                ' The same algorithm runs for columns, reversed when summary columns sit to the
                ' right.
                min = 0
                max = worksheet.UsedRange.ColumnCount - 1
                shift = 1

                defLevel = NumberOfDatabasePaths
                For i = 0 To worksheet.UsedRange.RowCount - 1
                    If worksheet.UsedRange(i, 0) IsNot Nothing AndAlso worksheet.UsedRange(i, 0).Text.ToUpper = "{SCANCOLUMNS}" Then 'Scan up to Down
                        If worksheet.Outline.SummaryColumn = SummaryColumn.Right Then
                            min = max
                            max = 0
                            shift = -1
                        End If
                        For t As Integer = min To max Step shift 'Scan only Data rows 

                            If worksheet.UsedRange(i, t).Font.Italic Then
                                If defLevel > worksheet.UsedRange(i, t).EntireColumn.OutlineLevel Then
                                    defLevel = worksheet.UsedRange(i, t).EntireColumn.OutlineLevel 'For the following dataRows hide
                                End If
                            ElseIf defLevel >= worksheet.UsedRange(i, t).EntireColumn.OutlineLevel Then
                                defLevel = NumberOfDatabasePaths
                            End If
                            If worksheet.UsedRange(i, t).EntireColumn.OutlineLevel > defLevel Then
                                If worksheet.UsedRange(i, t).EntireColumn.Hidden = False Then
                                    worksheet.UsedRange(i, t).EntireColumn.Hidden = True
                                End If
                            ElseIf worksheet.UsedRange(i, t) IsNot Nothing Then
                                Select Case worksheet.UsedRange(i, t).Text.ToUpper
                                    Case "{SHOWCOLUMN}"
                                        If worksheet.UsedRange(i, t).EntireColumn.Hidden = True Then
                                            worksheet.UsedRange(i, t).EntireColumn.Hidden = False
                                        End If
                                    Case "{HIDECOLUMN}"
                                        Dim VisibleHidden As Boolean = If(UnhideAll, False, True)
                                        If Not worksheet.UsedRange(i, t).EntireColumn.Hidden = VisibleHidden Then
                                            worksheet.UsedRange(i, t).EntireColumn.Hidden = VisibleHidden
                                        End If
                                End Select
                            End If
                        Next
                        Exit For
                    End If
                Next

                If AlsoShapes Then
                    ' A shape follows its top-left cell: it is hidden when that cell's row or
                    ' column is hidden and shown otherwise. Internal controls are never touched.
                    For Each MyShape As IShape In worksheet.Shapes
                        If Not IsInternalControl(MyShape) Then 'Check if Shape(Object) is internal control
                            Dim r As Integer = MyShape.TopLeftCell.Row
                            Dim c As Integer = MyShape.TopLeftCell.Column

                            If worksheet.Cells(r, 0).EntireRow.Hidden OrElse worksheet.Cells(0, c).EntireColumn.Hidden Then
                                MyShape.Visible = False
                            Else
                                MyShape.Visible = True
                            End If
                        End If
                    Next
                End If

            End If


            Dim OtherCommand As String = worksheet.Cells(CellForHideSheet).Text.ToUpper
            ' Only these three texts trigger sheet handling; any other text leaves the sheet's
            ' visibility unchanged. EditMode forces the sheet visible.
            If OtherCommand = "{SHOWSHEET}" OrElse OtherCommand = "{HIDESHEET}" OrElse OtherCommand = " " Then

                Dim ShowHideSheet = If(EditMode, True, If(worksheet.Cells(CellForHideSheet).Text.ToUpper = "{HIDESHEET}", False, True))

                ' A list-box sheet with a value in IV5 is tied to the origin sheet that has the
                ' same IV4 text and an empty IV5. If that origin is not visible, this sheet is
                ' hidden too. Only the first such origin is checked.
                If worksheet.Cells("IV2").Text = "LIST BOX" AndAlso Not worksheet.Cells("IV5").Text = "" Then
                    Dim ListBoxOrigin = worksheet.Cells("IV4").Text
                    For Each cSheet As IWorksheet In worksheet.Workbook.Worksheets
                        If cSheet.Cells("IV2").Text = "LIST BOX" AndAlso cSheet.Cells("IV5").Text = "" AndAlso cSheet.Cells("IV4").Text = ListBoxOrigin Then
                            If ShowHideSheet AndAlso Not cSheet.Visible = SheetVisibility.Visible Then
                                ShowHideSheet = False
                            End If
                            Exit For
                        End If
                    Next
                End If
                If ShowHideSheet AndAlso worksheet.Visible = SheetVisibility.Hidden Then
                    ' The previously active sheet is selected again after unhiding, so the current
                    ' selection stays where it was.
                    Dim tmp = worksheet.Workbook.ActiveWorksheet
                    worksheet.Visible = SheetVisibility.Visible
                    tmp.Select()
                ElseIf Not ShowHideSheet AndAlso worksheet.Visible = SheetVisibility.Visible Then
                    worksheet.Visible = SheetVisibility.Hidden
                End If
            End If

        Finally
            worksheet.WorkbookSet.Calculation = initialCalculation

            If protectionHasBeenDone Then

                worksheet.Protect(password)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Internal shapes are recognized by the exception thrown when reading Locked, matched on its
    ''' exact message text. The shape is then renamed to the marker name, so later calls return on
    ''' the name check without raising the exception.
    ''' </summary>
    Private Shared Function IsInternalControl(MyShape As Shapes.IShape) As Boolean
        If MyShape.Name = "#InternalControl#" Then
            Return True
        Else
            Try
                Dim dummy As Boolean = MyShape.Locked 'Only job is to generate exception
            Catch ex As Exception
                If ex.Message = "Invalid operation on internal shape." Then
                    MyShape.Name = "#InternalControl#"
                    Return True
                End If
            End Try
        End If
        Return False
    End Function

End Class

End Namespace

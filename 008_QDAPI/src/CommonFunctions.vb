' Shared helpers for the estimating API. They cover spreadsheet column letters and path splitting,
' formula locale conversion, and per-user lock files beside estimate files. They also cover
' task-ID level arithmetic, SQL and culture-neutral string formatting, XML lookups, file
' checksums, window focus, column-position updates through a ConnectionManager, and
' error-number-to-message lookup. The three lock-file routines must agree on the same naming rule
' and the same XML shape (QDVFileInfo). GetSignificantPart and GetLevel read the same 3-character
' task-ID groups. UniqueKey is module state that GetUniqueKeyForSession advances on every call for
' the life of the process. GetError builds some messages from the extension fields, so its text
' follows their current values.
Imports System.Security.Cryptography
Imports System.IO
Imports LorsaTro.Data
Imports LorsaTro.Common
Imports DocumentFormat.OpenXml.Office2013.Excel
Imports Stimulsoft.Report.Components.Table
Imports System.CodeDom
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace QDAPI
Public Module CommonFunctions
    Friend Const ArticleDatabaseFilesVersion As Integer = 23
    Friend Const GroupDatabaseFilesVersion As Integer = 19
    Public Const ManagementToolsFilesVersion As Integer = 7
    Friend Const ApplicationId As String = "QDV"
    Friend Const EstimateFilesVersion As Decimal = 289.05D

    Friend ZippedExtension As String = "QDV"
    Friend ExpandedExtension As String = "QDX"
    Friend ArticleExtension As String = "QDB"
    Friend GroupsExtension As String = "GRP"
    Friend MaxNumberOfFilesInCache As Integer = 100
    ''' <summary>
    ''' Computed once when the module initializes: the folder of the assembly that defines Common,
    ''' always ending in a backslash so callers can append a file name directly.
    ''' </summary>
    Public APIAssemblyDirectory As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetAssembly(GetType(Common)).Location) + "\"
    Friend TheUserName As String = ""
    ''' <summary>
    ''' Seed of the session key counter; GetUniqueKeyForSession pre-increments it, so the first key
    ''' handed out is 1001.
    ''' </summary>
    Private UniqueKey As Integer = 1000
    Friend BufferFile As String = ""
    Public UpdateWasRequestedInThisSession As Boolean = False

''' <summary>
''' Converts a 1-based column number to spreadsheet letters. For example, 26 gives "Z", 28 gives
''' "AB", 52 gives "AZ" and 703 gives "AAA". Values outside 1..999 give an empty string.
''' </summary>
Friend Function Num2Column(ByVal Value As Integer) As String
    Dim N As Integer = 0
    Dim Level As Integer = 0
    Dim Resu As String = ""

    ' Only 1..999 are accepted; zero, negatives and larger numbers return "" without any
    ' computation.
    If Value <= 0 Or Value > 999 Then
        Num2Column = ""
        Exit Function
    End If

    Num2Column = ""
    N = Value
    Level = 1
    ' Finds the highest power of 26 at which the leading digit fits in a single letter. For 703
    ' this is Int(702/26)=27, which is above 26, so Level becomes 2 and Int(702/676)=1.
    Do Until (Int((N - 1) / 26 ^ Level) <= 26)
        Level = Level + 1
    Loop

    ' Emits one letter per level from the most significant down and subtracts that digit's weight.
    ' For 28: Int(27/26)=1 gives "A", and N becomes 28-26=2.
    Do 
        If (N - 1) / 26 ^ Level >= 1 Then
            Resu = Resu + Chr(64 + Int((N - 1) / 26 ^ Level))
            N = N - Int((N - 1) / 26 ^ Level) * 26 ^ Level
            Level = Level - 1
        End If
    Loop Until N <= 26

    ' The remaining N is 1..26 here and maps to "A".."Z" via Chr(64+N). For 28 the leftover 2
    ' gives "B", which yields "AB".
    Resu = Resu + Chr(64 + (N Mod 27))

    Num2Column = Resu
End Function

''' <summary>
''' Returns the folder part up to and including the last backslash, e.g. "C:\a\b.qdv" gives "C:\a\".
''' It returns "XXX" when there is no backslash or the only one is the first character.
''' </summary>
Friend Function GetPath(ByVal FullPathPassed As String) As String
    GetPath = "XXX"
    Dim Position As Integer = InStrRev(FullPathPassed, "\")
    If Position > 1 Then
        GetPath = Left(FullPathPassed, Position)
    End If
End Function

''' <summary>
''' Returns the trimmed text after the last backslash, at most 255 characters. It uses the same
''' "XXX" fallback as GetPath when no usable backslash exists.
''' </summary>
Friend Function GetFile(ByVal FullPathPassed As String) As String
    GetFile = "XXX"
    Dim Position As Integer = InStrRev(FullPathPassed, "\")
    If Position > 1 Then
        GetFile = Trim(Mid(FullPathPassed, Position + 1, 255))
    End If
End Function

''' <summary>
''' Rewrites a formula from one decimal mark and argument separator to another. Example: with ","
''' and ";" converted to "." and ",", "SUM(1,5;2)" becomes "SUM(1.5,2)". Text inside double quotes
''' is left alone, and decimal marks inside square brackets are also kept.
''' </summary>
Public Function AdaptComaAndSeparatorInFormula(existingFormula As String, comaInExisting As String, separatorInExisting As String, comaInAdapted As String, separatorInAdapted As String) As String
    ' When nothing changes, the original string is returned as is; the trim below only applies
    ' when a conversion happens.
    If comaInExisting = comaInAdapted AndAlso separatorInExisting = separatorInAdapted Then
        Return existingFormula
    End If

    ' Matches are first replaced by single-character markers, and only at the end by the target
    ' characters. This avoids mixing the two sets when they swap roles (e.g. "," and "."
    ' exchanging places), and keeps every index valid because the length never changes.
    Dim comaMarker As String = "½"
    Dim separatorMarker As String = "¼"
    Dim formula As String = existingFormula.Trim()
    Dim inQuotes As Boolean = False
    Dim inBrackets As Boolean = False

    ' Single pass that tracks quote and bracket state. A quote toggles inQuotes, and brackets only
    ' count outside quotes.
    For position As Integer = 0 To formula.Length - 1
        Dim currentChar As String = formula.Substring(position, 1)
        If currentChar = """" Then
            If Not inQuotes Then
                inQuotes = True
            Else
                inQuotes = False
            End If
        ElseIf currentChar = "[" Then
            If Not inQuotes Then
                inBrackets = True
            End If
        ElseIf currentChar = "]" Then
            If Not inQuotes Then
                inBrackets = False
            End If
        ElseIf currentChar = comaInExisting Then
            ' A decimal mark is converted only outside quotes and brackets, and only when a digit
            ' follows. A mark at the very end of the formula is never converted.
            If Not inQuotes And Not inBrackets AndAlso position + 1 <= formula.Length - 1 Then
                Dim nextChar As String = formula.Substring(position + 1, 1)
                If "1234567890".Contains(nextChar) Then
                    ' The preceding character must be a digit or an operator/parenthesis, or the
                    ' mark must be the first character. Otherwise the character is treated as an
                    ' argument separator or plain text and left unchanged.
                    If position - 1 >= 0 Then
                        Dim previousChar As Object = formula.Substring(position - 1, 1)
                        If "1234567890+-/*()\^".Contains(previousChar) Then
                            ' Mid is 1-based while position is 0-based, hence position + 1.
                            Mid(formula, position + 1, 1) = comaMarker
                        End If
                    Else
                        Mid(formula, position + 1, 1) = comaMarker
                    End If
                End If
            End If
        ElseIf currentChar = separatorInExisting AndAlso Not inQuotes Then
            ' Argument separators are converted anywhere outside quotes, including inside square
            ' brackets, unlike decimal marks.
            Mid(formula, position + 1, 1) = separatorMarker
        End If
    Next

    ' Marker replacement happens last, so each original character is rewritten exactly once even
    ' when the target characters equal the source ones crossed over.
    formula = formula.Replace(comaMarker, comaInAdapted)
    formula = formula.Replace(separatorMarker, separatorInAdapted)
    Return formula
End Function

''' <summary>
''' Content of a .lck file, written and read with XmlSerializer. It records which expanded file a
''' user has open and who that user is.
''' </summary>
<Serializable>
Public Class QDVFileInfo
    Public QDXFile As String
    Public UserName As String
End Class

''' <summary>
''' Writes a lock file next to a .qdv estimate. It replaces the last three characters of the name
''' with "lck", so "C:\x\Est.QDV" gives "C:\x\Est.lck". Names not ending in .qdv (case-insensitive)
''' are ignored, and every error is swallowed.
''' </summary>
Friend Sub CreateLckFile(QDVFileName As String, QDXFileName As String)
    Try
        Dim lckfile As String = ""
        If QDVFileName.ToLower().EndsWith(".qdv") Then
        ' determine .lck file
            lckfile = QDVFileName.Substring(0, QDVFileName.Length - 3) + "lck"
            ' The XML is serialized into a temporary file first and then copied over the lock path
            ' with overwrite. The lock file is therefore created or replaced only from a fully
            ' written and closed document.
            Dim lckTmpFile As String = CommonUtility.GetQdvTempFileName("tmp", "QDVTempFiles", "QDVtemp_", False)
            ' write content
            Dim Serializer As New System.Xml.Serialization.XmlSerializer(GetType(QDVFileInfo))
            ' The stored user name is Environment.UserName. GetQDXFileFromLckFile compares against
            ' this same value to decide whether the lock belongs to the caller.
            Using Str As New IO.StreamWriter(lckTmpFile)
                Dim x As New QDVFileInfo()
                x.QDXFile = QDXFileName
                x.UserName = System.Environment.UserName
                Serializer.Serialize(Str, x)
                Str.Close()
            End Using
            ' copy file
            File.Copy(lckTmpFile, lckfile, True)
            ' The temporary copy is removed once the lock file exists. The False argument is
            ' passed through to CommonUtility unchanged.
            CommonUtility.SafeDeleteFile(lckTmpFile, False)
        End If
    Catch ex As Exception
        ' ignore
    End Try
End Sub

''' <summary>
''' Deletes the lock file derived with the same naming rule as CreateLckFile. A missing file, a
''' non-.qdv name and any I/O error all leave things unchanged silently.
''' </summary>
Friend Sub RemoveLckFile(qdvfilename As String)
    Try
        Dim lckfile As String = ""
        If qdvfilename.ToLower().EndsWith(".qdv") Then
            ' determine .lck file
            lckfile = qdvfilename.Substring(0, qdvfilename.Length - 3) + "lck"
            If IO.File.Exists(lckfile) Then
                IO.File.Delete(lckfile)
            End If
        End If
    Catch ex As Exception
        ' ignore
    End Try
End Sub

''' <summary>
''' Reads the lock file for an estimate. It returns the recorded expanded-file path only when the
''' lock was written by the current Windows user; otherwise it returns "". User receives the
''' recorded owner, so callers can report who holds the file.
''' </summary>
Friend Function GetQDXFileFromLckFile(ByVal qdvfilename As String, Optional ByRef User As String ="") As String
    Try
        Dim lckfile As String = ""
        ' User is cleared up front, so it stays "" when there is no lock file or the name is not
        ' .qdv. When an error occurs after reading, it may already hold the owner's name.
        User = ""
        If qdvfilename.ToLower().EndsWith(".qdv") Then
            ' determine .lck file
            lckfile = qdvfilename.Substring(0, qdvfilename.Length - 3) + "lck"
            If IO.File.Exists(lckfile) Then
                ' copy to temp file
                Dim lckTmpFile As String = CommonUtility.GetQdvTempFileName("tmp", "QDVTempFiles", "QDVtemp_", False)
                ' The lock file is copied to a temporary file and the copy is deserialized, so the
                ' lock file itself is only read briefly during the copy.
                IO.File.Copy(lckfile, lckTmpFile, True)
                ' read file
                Dim Serializer As New System.Xml.Serialization.XmlSerializer(GetType(QDVFileInfo))
                ' Read the file.
                Using Str As New IO.StreamReader(lckTmpFile)
                    Dim x As QDVFileInfo = CType(Serializer.Deserialize(Str), QDVFileInfo)
                    Str.Close()
                    User = x.UserName
                    ' An exact, case-sensitive comparison with Environment.UserName. A lock from
                    ' any other account yields "" while User still names that account.
                    If User = System.Environment.UserName Then
                        Return x.QDXFile
                    Else
                        Return ""
                    End If
                End Using
            End If
        End If
    Catch ex As Exception
        ' ignore
    End Try
    ' Reached when no lock file exists, the name is not .qdv, or any exception was swallowed
    ' above.
    Return ""
End Function

''' <summary>
''' Exchanges two variables through ByRef Object parameters. Callers pass variables of any type,
''' which are boxed and written back.
''' </summary>
Friend Sub Swap(ByRef v1 As Object, ByRef v2 As Object)
    Dim tmp2 As Object
    tmp2 = v1
    v1 = v2
    v2 = tmp2
End Sub

''' <summary>
''' Pre-increments the module-level counter, so each call in the process returns a new value
''' starting at 1001. Nothing resets it.
''' </summary>
Friend Function GetUniqueKeyForSession() As Integer
    UniqueKey = UniqueKey + 1
    GetUniqueKeyForSession = UniqueKey
End Function

''' <summary>
''' Turns database-style values into strings: Nothing and DBNull both become "".
''' </summary>
Public Function EnsureNotNullString(ExpectedStringData As Object) As String
    EnsureNotNullString = ""
    If ExpectedStringData Is Nothing Then Return ""
    If IsDBNull(ExpectedStringData) Then Return ""
    ' Any other value is converted to String by the implicit return conversion.
    Return ExpectedStringData
End Function

''' <summary>
''' Doubles single quotes for use inside a SQL string literal, e.g. O'Neil becomes O''Neil. Nothing
''' is passed through unchanged.
''' </summary>
Public Function SqlEscapeString(str As String) As String
    If str Is Nothing Then Return Nothing
    Return str.Replace("'", "''")
End Function

''' <summary>
''' Task IDs are read as 3-character groups, up to eight groups or 24 characters. The result is the
''' prefix before the first "000" group, e.g. "001002000000..." gives "001002". With no zero group,
''' the whole ID is returned.
''' </summary>
Public Function GetSignificantPart(ByVal taskHexID As String) As String
    Dim i As Integer = 0
    GetSignificantPart = taskHexID
    For i = 1 To 22 Step 3
        ' Appending "000" makes an ID shorter than 24 characters end in a zero group. A
        ' 6-character ID "001002" therefore still stops at position 7.
        If Mid(taskHexID + "000", i, 3) = "000" Then
            GetSignificantPart = Left(taskHexID, i - 1)
            Exit For
        End If
    Next i
End Function

''' <summary>
''' Depth of a task ID: the number of non-"000" groups before the first "000" group. "001002000..."
''' is level 2, "001" is level 1 and "" is level 0. It stays 8 when all eight groups are non-zero.
''' </summary>
Public Function GetLevel(ByVal TaskGiven As String) As Integer
    Dim i As Integer = 0
    GetLevel = 8
    For i = 1 To 22 Step 3
        If Mid(TaskGiven + "000", i, 3) = "000" Then
            ' i steps through 1, 4, 7, ..., 22, so (i - 1) / 3 counts the groups already passed.
            GetLevel = (i - 1) / 3
            Exit For
        End If
    Next i
End Function

''' <summary>
''' Formats a Double with 19 fixed decimals and a dot as the decimal mark, whatever the culture.
''' With "," as separator, 1.5 gives "1,5000000000000000000", which becomes "1.5000000000000000000".
''' </summary>
Friend Function FormatWithDot(ByVal Value As Double) As String
    Dim Result As String = Format(Value, "0.0000000000000000000")
    ' Only the first occurrence is swapped; the fixed-point pattern adds no group separators, so
    ' that occurrence is the decimal mark.
    If Common.DecimalSeparator <> "." AndAlso InStr(Result, Common.DecimalSeparator) > 0 Then
        Mid(Result, InStr(Result, Common.DecimalSeparator), 1) = "."
    End If
    Return Result
End Function

''' <summary>
''' Streams an XML file and returns the trimmed text of the first child element named Element under
''' a root element named Category. Names are compared with CaseTrim, so case and surrounding spaces
''' are ignored. A non-matching root or missing child yields "".
''' </summary>
Friend Function ReadXMLElement(ByVal FileName As String, ByVal Category As String, ByVal Element As String) As String
    Try
        Dim reader As New System.Xml.XmlTextReader(FileName)
        ' With no resolver, the reader does not fetch external resources referenced by the
        ' document.
        reader.XmlResolver = Nothing
        ReadXMLElement = ""
        Dim InCategory As Boolean = False

        ' InCategory is set on the matching root. Meeting another depth-0 element after that ends
        ' the search with "".
        Do While reader.Read()
            'attention if the same name of element and catgory exist in the stack of the XML file, it will not work.
            If reader.NodeType = System.Xml.XmlNodeType.Element And reader.Depth = 0 Then
                If InCategory Then
                    ReadXMLElement = ""
                    Exit Do
                End If
                If CaseTrim(reader.Name) = CaseTrim(Category) Then
                    InCategory = True
                End If
            ElseIf reader.NodeType = System.Xml.XmlNodeType.Element And reader.Depth = 1 Then
                ' Depth-1 elements only count once the root has matched.
                If InCategory AndAlso CaseTrim(reader.Name) = CaseTrim(Element) Then
                    ' Moves to the node after the start tag, normally its text. The Value of that
                    ' node is the result; an end tag in its place has an empty Value, giving "".
                    reader.Read()
                    ReadXMLElement = Trim(reader.Value)
                    Exit Do
                End If
            End If
        Loop

        reader.Close()
    Catch ex As Exception
        ReadXMLElement = ""
        ' Any reading or parsing failure is rethrown as QDAPIException 30093, the number GetError
        ' maps to the CannotReadXML message.
        Throw New QDAPIException(30093, ex)
    End Try
End Function

''' <summary>
''' Normalizes names for case-insensitive comparisons by upper-casing and trimming both ends.
''' </summary>
Public Function CaseTrim(ByVal StringGiven As String) As String
    CaseTrim = Trim(UCase(StringGiven))
End Function

''' <summary>
''' Prepares text for a SQL literal: it optionally trims spaces at both ends, then doubles single
''' quotes as SqlEscapeString does.
''' </summary>
Public Function String2SQL(ByVal Data As String, ByVal RemovetrailingSpaces As Boolean) As String
    If RemovetrailingSpaces Then
        Data = Trim(Data)
    End If
    Data = Data.Replace("'", "''")
    Return Data
End Function

''' <summary>
''' SHA-1 of the file's bytes as 40 uppercase hex characters without separators. The stream is
''' disposed by the Using block even when hashing fails.
''' </summary>
Public Function GetChecksum(ByVal FileName As String) As String
    Using stream As FileStream = File.OpenRead(FileName)
        Dim sha As New SHA1Managed
        Dim checksum As Byte() = sha.ComputeHash(stream)
        ' BitConverter.ToString yields pairs like "A1-0F-..."; removing the dashes gives the
        ' compact form.
        Return BitConverter.ToString(checksum).Replace("-", String.Empty)
    End Using
End Function

''' <summary>
''' Formats a date as text with the fixed day-month-year, 24-hour pattern; the result is returned as
''' Object.
''' </summary>
Public Function Date2SQL(ByVal TheDate As Date) As Object
    Date2SQL = Format(TheDate, "dd/MM/yyyy HH:mm:ss")
End Function

''' <summary>
''' Truncates to at most Length characters; shorter strings come back unchanged, as Object.
''' </summary>
Public Function SetLength(ByVal Data As String, ByVal Length As Integer) As Object
    If Len(Data) > Length Then
        Data = Left(Data, Length)
    End If
    Return Data
End Function

''' <summary>
''' The result is exactly SystemInformation.TerminalServerSession, returned through an explicit
''' True/False branch.
''' </summary>
Public Function IsRunningTSEOrCitrix() As Boolean
    ' This code does not really work any more since Windows 7 & Citrix
    ' https://www.ppedv.de/file.php?ID=230901&type=file 
    ' What is ? We could use the environment variables SSID and SESSIONNAME
    If SystemInformation.TerminalServerSession Then
        Return True
    Else
        Return False
    End If
End Function

''' <summary>
''' True when the current Windows identity is in the built-in Administrators role. Any failure to
''' obtain the identity or check the role returns False instead of throwing.
''' </summary>
Public Function CurrentUserIsAdmin() As Boolean
    Try
        Dim currId As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim currPrincipal As WindowsPrincipal = New WindowsPrincipal(currId)
        Return currPrincipal.IsInRole(WindowsBuiltInRole.Administrator)
    Catch
        Return false
    End Try
End Function

''' <summary>
''' Visits every shape on every worksheet and hides the outline of shapes whose type value is 15,
''' leaving all other shapes as they are. The workbook is modified in place.
''' </summary>
Public Sub RemoveImageBordersCauseSGBug(ByRef workbook As SpreadsheetGear.IWorkbook)
    For Each worksheet As SpreadsheetGear.IWorksheet In workbook.Worksheets
        ' remove object borders (image) (Rectangles etc...) because of SG bug
        For Each rect As SpreadsheetGear.Shapes.IShape In worksheet.Shapes
            Dim shapeType As SpreadsheetGear.Shapes.ShapeType = rect.Type
            ' The numeric shape type is cast from an integer rather than named.
            If shapeType = CType(15, SpreadsheetGear.Shapes.ShapeType) Then
                rect.Line.Visible = False
            End If
        Next
    Next
End Sub

''' <summary>
''' Builds a spreadsheet-style date-time format from the current culture's short date and short time
''' patterns. The .NET am/pm designator becomes AM/PM, e.g. "M/d/yyyy h:mm tt" turns into "M/d/yyyy
''' h:mm AM/PM".
''' </summary>
Public Function GetDefaultDateTimeFormat() As String
    ' "tt" is replaced before "t" so a double designator yields one AM/PM. The second Replace
    ' cannot hit the inserted text because "AM/PM" has no lowercase t.
    Return (Application.CurrentCulture.DateTimeFormat.ShortDatePattern + " " + Application.CurrentCulture.DateTimeFormat.ShortTimePattern).Replace("tt", "AM/PM").Replace("t", "AM/PM")
End Function

''' <summary>
''' Platform invoke declaration for user32 SetActiveWindow; the empty body is normal, because the
''' call goes to the native function.
''' </summary>
<DllImportAttribute("user32.dll", EntryPoint:="SetActiveWindow")>
Public Function SetActiveWindow(hwnd As Integer) As Integer
End Function
''' <summary>
''' Activates the main window of the first running process with this name (without extension) that
''' has a window. When ProcessTitleMustContain is given, the window title must contain it, compared
''' case-insensitively. The method stops after the first activation; nothing happens if no process
''' qualifies.
''' </summary>
Public Sub GiveFocusToApplication(ProcessName As String, Optional ProcessTitleMustContain As String = "")
    Dim processes As Process() = Process.GetProcessesByName(ProcessName)
    For Each proc As Process In processes
        If Not proc Is Nothing Then
            ' An empty filter skips the title check and takes the first process with a non-zero
            ' main window handle.
            If ProcessTitleMustContain <> "" Then
                If proc.MainWindowTitle.ToLower().Contains(ProcessTitleMustContain.ToLower()) Then
                    Dim hwnd As Integer = proc.MainWindowHandle
                    ' A zero handle means the process has no main window, so the loop moves on to
                    ' the next process.
                    If hwnd <> Nothing Then
                        SetActiveWindow(hwnd)
                        Exit Sub
                    End If
                End If
            Else
                Dim hwnd As Integer = proc.MainWindowHandle
                If hwnd <> Nothing Then
                    CommonFunctions.SetActiveWindow(hwnd)
                    Exit Sub
                End If
            End If
        End If
    Next
End Sub

' returns a updated dictionary which indicates which column id has which field position index
Friend Function SetColumnPositions(colPositions As Dictionary(Of String, Integer), conMgr As ConnectionManager, fieldsTableName As String, Optional fieldsCondition As String = "") As Dictionary(Of String, Integer)
    ' Writes each column's position into PositionOfField of fieldsTableName, one UPDATE per
    ' dictionary entry, all through a single reused command. It returns a new dictionary holding
    ' the pairs that were executed, so an empty input runs no statement and returns an empty
    ' dictionary.
    Dim changedColPositions As New Dictionary(Of String, Integer)
    ' When fieldsCondition is given, it is appended verbatim after "and" to narrow every update,
    ' e.g. to one owner's rows.
    Using cmd As System.Data.IDbCommand = conMgr.CreateCommand($"update {fieldsTableName} set PositionOfField = @PositionOfField where ColumnId = @ColumnId{If(String.IsNullOrEmpty(fieldsCondition), "", " and " & fieldsCondition)}")
        ' Both parameters are created once with placeholder values and then overwritten per entry
        ' below; the 80 is the declared size of the ColumnId parameter.
        conMgr.AddParameter(cmd, "@PositionOfField", DbType.Int32, -1)
        conMgr.AddParameter(cmd, "@ColumnId", DbType.String, 80, "")
        For Each columnWithPosition As System.Collections.Generic.KeyValuePair(Of String, Integer) In colPositions
            ' Parameters are looked up through conMgr.GetParameterName rather than the literal "@"
            ' names used when they were added.
            cmd.Parameters(conMgr.GetParameterName("PositionOfField")).Value = columnWithPosition.Value
            cmd.Parameters(conMgr.GetParameterName("ColumnId")).Value = columnWithPosition.Key
            cmd.ExecuteNonQuery()
            ' An entry is recorded only after its ExecuteNonQuery returns, so an exception leaves
            ' no record of the failing column in the result.
            changedColPositions(columnWithPosition.Key) = columnWithPosition.Value
        Next
    End Using

    Return changedColPositions
End Function

Private Sub UpdatePositionOfFields(colPositions As Dictionary(Of String, Integer), cmd As IDbCommand, changedColPositions As Dictionary(Of String, Integer))
End Sub

' colPositions: colId -> position
Friend Sub UpdateVarColsPositions(varCols As Dictionary(Of String, ColumnDefiner), colPositions As Dictionary(Of String, Integer), UseUpper As Boolean)
    ' Copies positions into the in-memory column definitions keyed by column ID. With UseUpper the
    ' key is upper-cased before lookup, for dictionaries stored with upper-case keys. Definitions
    ' with an empty ColumnId are skipped, and a Nothing varCols makes the whole call do nothing.
    For Each columnWithPosition As System.Collections.Generic.KeyValuePair(Of String, Integer) In colPositions
        If Not varCols Is Nothing Then
            If UseUpper Then
                ' The dictionary indexer throws KeyNotFoundException when a position refers to a
                ' column absent from varCols.
                Dim v As ColumnDefiner = varCols(columnWithPosition.Key.ToUpper())
                If Not String.IsNullOrEmpty(v.ColumnId) Then
                    v.PositionOfField = columnWithPosition.Value
                    ' The modified definition is stored back under the same key. This is what
                    ' makes the change visible if ColumnDefiner is a value type.
                    varCols(columnWithPosition.Key.ToUpper()) = v
                End If
            Else
                Dim v As ColumnDefiner = varCols(columnWithPosition.Key)
                If Not String.IsNullOrEmpty(v.ColumnId) Then
                    v.PositionOfField = columnWithPosition.Value
                    varCols(columnWithPosition.Key) = v
                End If
            End If
        End If
    Next
End Sub

''' <summary>
''' Maps API error numbers to localized resource messages. Unknown numbers, including gaps such as
''' 30185..30193, yield "", and 30206 is explicitly empty.
''' </summary>
Friend Function GetError(ByVal ErrorNumber As Integer) As String
    GetError = ""
    Select Case ErrorNumber
        Case 30001
            GetError = My.Resources.APIShouldBeInit
        Case 30002
            GetError = My.Resources.InvalidePath
        Case 30003
            GetError = My.Resources.CannotWriteToPath
        Case 30004
            GetError = My.Resources.FileAlreadyExists
        Case 30005
            GetError = My.Resources.CannotCreateDb
        Case 30006
            GetError = My.Resources.CannotCreateBufferS3
        Case 30007
            GetError = My.Resources.CannotDeleteExistingFile
        Case 30008
            GetError = My.Resources.CannotDeleteExistingDir
        Case 30009
            GetError = My.Resources.CannotCreate + "{0} " + My.Resources.DirInUsersProfile
        ' The "{0}" stays in the text for the caller to fill in with String.Format.
        Case 30010
            ' Messages about file types embed the extension fields' current values, so they follow
            ' any change to those fields.
            GetError = My.Resources.FileMustHavea + ZippedExtension + " " + My.Resources.Extension
        Case 30011
            GetError = My.Resources.CannotCreateInCacheDir
        Case 30012
            GetError = My.Resources.CannotCompressToLocation
        Case 30013
            GetError = My.Resources.CannotExpandToCache
        Case 30014
            GetError = My.Resources.CannotCopyToCache
        Case 30015
            GetError = My.Resources.FileMustHavea + ZippedExtension + My.Resources.Ora + ExpandedExtension + " " + My.Resources.Extension
        Case 30016
            GetError = My.Resources.FileMustHavea + ArticleExtension + " " + My.Resources.Extension
        Case 30017
            GetError = My.Resources.ArgumentmustBe24char
        Case 30018
            GetError = My.Resources.CannotCreateMoreThan999
        Case 30019
            GetError = My.Resources.TaskIndexDoesntmatch
        Case 30020
            GetError = My.Resources.OnlyOneTaskIsAllowed
        Case 30021
            GetError = My.Resources.WouldExceedDepthLimit
        Case 30022
            GetError = My.Resources.NoTaskToDelete
        Case 30023
            GetError = My.Resources.CannotDeleteTask
        Case 30024
            GetError = My.Resources.CannotCreateNewSubTask
        Case 30025
            GetError = My.Resources.CannotCreateNewTask
        Case 30026
            GetError = My.Resources.CannotDeleteFirstTaskOfBOQ
        Case 30027
            GetError = My.Resources.CannotCreateMorerThan32767
        Case 30028
            GetError = My.Resources.CannotCompressFileToTemp
        Case 30029
            GetError = My.Resources.CannotDeleteTempFile
        Case 30030
            GetError = My.Resources.CannotRenameTempFile
        Case 30031
            GetError = My.Resources.Filewasbadlyclosed
        Case 30032
            GetError = My.Resources.NumericRange160
        Case 30033
            GetError = My.Resources.TextUserFieldsRange15
        Case 30034
            GetError = My.Resources.RowsMustRange19999
        Case 30035
            GetError = My.Resources.RowDoesNotExist
        Case 30036
            GetError = My.Resources.MustProvideValidFile
        Case 30037
            GetError = My.Resources.NoRecordInDBtoSave
        Case 30038
            GetError = My.Resources.CannotDeleteExistingFile
        Case 30039
            GetError = My.Resources.NoDataInSpecWord
        Case 30040
            GetError = My.Resources.MustProvideMatKindID
        Case 30041
            GetError = My.Resources.CannotDelTempzip
        Case 30042
            GetError = My.Resources.CannotCompressFile
        Case 30043
            GetError = My.Resources.FileDoesNotExist
        Case 30044
            GetError = My.Resources.CannotExpandFile
        Case 30045
            GetError = My.Resources.StartingRowMustRange19999
        Case 30046
            GetError = My.Resources.StartingRowMustRange09998
        Case 30047
            GetError = My.Resources.WouldResultInMorethan9999rows
        Case 30048
            GetError = My.Resources.WorkforceAndMatRange099
        Case 30049
            GetError = My.Resources.CannotInserRows
        Case 30050
            GetError = My.Resources.CannotDeleteRows
        Case 30051
            GetError = My.Resources.CannotWriteInfoToTask
        Case 30052
            GetError = My.Resources.CannotWriteInfoToRow
        Case 30053
            GetError = My.Resources.CurrenciesMustBe3Char
        Case 30054
            GetError = My.Resources.CannotFindCurrency
        Case 30055
            GetError = My.Resources.CannotRemoveCurrencyStillInUse
        Case 30056
            GetError = My.Resources.CannotRemoveTheMasterCurrency
        Case 30057
            GetError = My.Resources.CannotFindMaterialKind
        Case 30058
            GetError = My.Resources.InvalidOrReservedVariableName
        Case 30059
            GetError = My.Resources.VariableNoesNotExist
        Case 30060
            GetError = My.Resources.CurrencyIDPrividedDoesNotExist
        Case 30061
            GetError = My.Resources.CurrencyHasNoRate
        Case 30062
            GetError = My.Resources.CannotRemoveMaterialKind
        Case 30063
            GetError = My.Resources.NoCurrencyDefined
        Case 30064
            GetError = My.Resources.MustProvideWorkforceID
        Case 30065
            GetError = My.Resources.CannotFindWorkforceKind
        Case 30066
            GetError = My.Resources.CannotRemoveThisWorkforce
        Case 30067
            GetError = My.Resources.CannotRemoveThisCurrancy
        Case 30068
            GetError = My.Resources.InvalidWorkforceUnit
        Case 30069
            GetError = My.Resources.WorkforceUnitPerHourIsOutof
        Case 30070
            GetError = My.Resources.CurrencyDoesNotExist
        Case 30071
            GetError = My.Resources.DefaultCurrency1000
        Case 30072
            GetError = My.Resources.PathNumberRange
        Case 30073
            GetError = My.Resources.FileExtensionsMustBeDifferent
        Case 30074
            GetError = My.Resources.FileExtensionsShouldBe3
        Case 30075
            GetError = My.Resources.CannotCreateLastSavedDir
        Case 30076
            GetError = My.Resources.CannotCreateCacheAndMore
        Case 30077
            GetError = My.Resources.CannotCopyTempToInitial
        Case 30078
            GetError = My.Resources.CannotCopyMasterEst
        Case 30079
            GetError = My.Resources.CannotAccessBuffer
        Case 30080
            GetError = My.Resources.BadParameters19999
        Case 30081
            GetError = My.Resources.CannotWriteToBuffer
        Case 30082
            GetError = My.Resources.NoDataInBuffer
        Case 30083
            GetError = My.Resources.NumberRowsGreater0
        Case 30084
            GetError = My.Resources.NoDataInMemory
        Case 30085
            GetError = My.Resources.CannotReadFromBuffer
        Case 30086
            GetError = My.Resources.CannotInsertRowsInfo
        Case 30087
            GetError = My.Resources.TheRowsTaskIndexDoesNotExist
        Case 30088
            GetError = My.Resources.InsertionOfThatMemory
        Case 30089
            GetError = My.Resources.TaskIndexDoesNotEx
        Case 30090
            GetError = My.Resources.BufferID09999
        Case 30091
            GetError = My.Resources.BufferID099
        Case 30092
            GetError = My.Resources.CannotInserTaskBOQ
        Case 30093
            GetError = My.Resources.CannotReadXML
        Case 30094
            GetError = My.Resources.UnableToWrite + "QDV.XML"
        Case 30095
            GetError = My.Resources.FileAlreadyOpened
        Case 30096
            GetError = My.Resources.TaskIndexMatchesABranch
        Case 30097
            GetError = My.Resources.Roundings17
        Case 30098
            GetError = My.Resources.RondingsDetatil17
        Case 30099
            GetError = My.Resources.Roundings64
        Case 30100
            GetError = My.Resources.CompensateForcedNotSupported
        Case 30101
            GetError = My.Resources.NumberOfRows01000
        Case 30102
            GetError = My.Resources.OldVersionCannotBeUpgraded
        Case 30103
            GetError = My.Resources.MustProvideATimeKind
        Case 30104
            GetError = My.Resources.Factors0100
        Case 30105
            GetError = My.Resources.FileGreaterVersion + vbCrLf + vbCrLf + My.Resources.FileGreaterVersionExtended
        Case 30106
            GetError = My.Resources.MustProvideMaterIfRoot
        Case 30107
            GetError = My.Resources.EndingRow19999
        Case 30108
            GetError = My.Resources.SartingLowerThanEnding
        Case 30109
            GetError = My.Resources.DepthMust09
        Case 30110
            GetError = My.Resources.CannotReachTaskRow
        Case 30111
            GetError = My.Resources.CanceledByUser
        Case 30112
            GetError = My.Resources.MustProvideOneField
        Case 30113
            GetError = My.Resources.AnArticleAlreadyExists
        Case 30114
            GetError = My.Resources.MustProvideARefProp
        Case 30115
            GetError = My.Resources.AnArticlWRefAlreadyEx
        Case 30116
            GetError = My.Resources.CannotInsertArt
        Case 30117
            GetError = My.Resources.NoArtWithSpecExistInDB
        Case 30118
            GetError = My.Resources.NoArtWithSpecRefExistInDB
        Case 30119
            GetError = My.Resources.CannotDeleteArt
        Case 30120
            GetError = My.Resources.MustProvideSupplierRef
        Case 30121
            GetError = My.Resources.ArecordWithExistAlready
        Case 30122
            GetError = My.Resources.CannotInsRecord
        Case 30123
            GetError = My.Resources.RowToInsAftDoes
        Case 30124
            GetError = My.Resources.NoRecFoundwSR
        Case 30125
            GetError = My.Resources.CannotUpdateRec
        Case 30126
            GetError = My.Resources.CannotDelRec
        Case 30127
            GetError = My.Resources.MustProvTreeItem
        Case 30128
            GetError = My.Resources.ItemDoesNotExist
        Case 30129
            GetError = My.Resources.CannotDelItem
        Case 30130
            GetError = My.Resources.FieldPostition15
        Case 30131
            GetError = My.Resources.FieldPosition160
        Case 30132
            GetError = My.Resources.FieldDoesNotExist
        Case 30133
            GetError = My.Resources.NoSppForReferenceProvided
        Case 30134
            GetError = My.Resources.CannotWriteInfoToArt
        Case 30135
            GetError = My.Resources.ArtWithNewRefExists
        Case 30136
            GetError = My.Resources.ArtWith5FieldsExists
        Case 30137
            GetError = My.Resources.MaxNumberErrReached
        Case 30138
            GetError = My.Resources.CannotImportXML
        Case 30139
            GetError = My.Resources.CannotCreateErrReport
        Case 30140
            GetError = My.Resources.LastErrorEncouWas
        Case 30141
            GetError = My.Resources.FieldSpeMustBeOneChar
        Case 30142
            GetError = My.Resources.CannotExport
        Case 30143
            GetError = My.Resources.WrongHeader
        Case 30144
            GetError = My.Resources.CannotImport
        Case 30145
            GetError = My.Resources.CannotInsArticles
        Case 30146
            GetError = My.Resources.RowsMustRange19999
        Case 30147
            GetError = My.Resources.CannotUpdateRows
        Case 30148
            GetError = My.Resources.ArticleArlExInDB
        Case 30149
            GetError = My.Resources.MoMatchingRecInSupplierTable
        Case 30150
            GetError = My.Resources.CannotRecordArt
        Case 30151
            GetError = My.Resources.CannotFindAnyDiscounts3db
        Case 30152
            GetError = My.Resources.NoRebateCodeFoundOnTheArt
        Case 30153
            GetError = My.Resources.NoManufacturerCodeFoundInDB
        Case 30154
            GetError = My.Resources.CannotFindRebateS3db
        Case 30155
            GetError = My.Resources.CannotAccessDiscS3db
        Case 30156
            GetError = My.Resources.CannotDeleteOfCreateUndo
        Case 30157
            GetError = My.Resources.CannotCreateTempDir
        Case 30158
            GetError = My.Resources.ListID15
        Case 30159
            GetError = My.Resources.CannotWriteToSpecFile
        Case 30160
            GetError = My.Resources.CannotReadFromSpecFile
        Case 30161
            GetError = My.Resources.MuseWhat04
        Case 30162
            GetError = My.Resources.MustProvideInternalFieldName
        Case 30163
            GetError = My.Resources.CannotInsertExtendedField
        Case 30164
            GetError = My.Resources.CannotInsertFieldTree
        Case 30165
            GetError = My.Resources.MustProvideAFieldName
        Case 30166
            GetError = My.Resources.CannotWriteToRecord
        Case 30167
            GetError = My.Resources.MustProvideAtLeastOnIField
        Case 30168
            GetError = My.Resources.SomeRowsWereUpdated
        Case 30169
            GetError = My.Resources.CannotCopyToCache
        Case 30170
            GetError = My.Resources.CannotDeleteTargeInCache
        Case 30171
            GetError = My.Resources.NoCurrentRow
        Case 30172
            GetError = My.Resources.NoZeroRow
        Case 30173
            GetError = My.Resources.TheNewIDAlreadyExists
        Case 30174
            GetError = My.Resources.SetStructureWrouldObliterate
        Case 30175
            GetError = My.Resources.DatabaseCannotBeOpened
        Case 30176
            GetError = My.Resources.DatabaseDoesNotExist
        Case 30177
            GetError = My.Resources.EstimateCannotBeUpgraded
        Case 30178
            GetError = My.Resources.TooDeeepNesting
        Case 30179
            GetError = My.Resources.CyclicReferencesInSets
        Case 30180
            GetError = My.Resources.FileMustHavea + GroupsExtension + " " + My.Resources.Extension
        Case 30181
            GetError = My.Resources.NoArticleWithSpecifiedID
        Case 30182
            GetError = My.Resources.ArticleDbCannotBeUpgraded
        Case 30183
            GetError = My.Resources.GroupDbCannotBeUpgraded
        Case 30184
            GetError = My.Resources.CAnnotWriteInfoToGrp
        Case 30194
            GetError = My.Resources.CannotOpenDbConnect
        Case 30195
            GetError = My.Resources.SetWithFieldsAlreadyExists
        Case 30196
            GetError = My.Resources.SetWithRefAlreadyExists
        Case 30197
            GetError = My.Resources.CannotInsertSet
        Case 30198
            GetError = My.Resources.InvalidCharInGlbVarName
        Case 30199
            GetError = My.Resources.InvalidPrefix
        Case 30200
            GetError = My.Resources.LicenseNotAllowedForDatabaseOfSets
        Case 30201
            GetError = My.Resources.ZipNotPossible
        Case 30202
            GetError = My.Resources.UnzipNotPossible
        Case 30203
            GetError = My.Resources.LicenseNotAllowedForDatabaseOfArticles
        Case 30204
            GetError = My.Resources.CannotInsertBecauseCircularReference
        Case 30205
            GetError = My.Resources.CannotInsertBecauseSetDepthToDeep
        Case 30206
            GetError = ""
        Case 30207
            GetError = My.Resources.ExcludeFieldDoesNotBelongToMinutesTable
        Case 30208
            GetError = My.Resources.IdentifyFieldDoesNotBelongToMinutesTable
        Case 30209
            GetError = My.Resources.UpdateFieldDoesNotExist
        Case 30210
            GetError = My.Resources.NotAllowedToUpdateField
        Case 30211
            GetError = My.Resources.TaskOrKeyInGanttDoesNotExist
        Case 30212
            GetError = My.Resources.InvalidPassword
        Case 30213
            GetError = My.Resources.InvalidGanttImage
        Case 30214
            GetError = My.Resources.CannotAddColumnsToThisSheet
        Case 30215
            GetError = My.Resources.CannotAddColumnsBecauseLimitReached
        Case 30216
            GetError = My.Resources.CannotReadRowIDFromDatabase
        Case 30217
            GetError = My.Resources.CopyPasteNotViaInterfaceDLL
        Case 30218
            GetError = My.Resources.NothingStoredForThisSet
        Case 30219
            GetError = My.Resources.StoredInputFieldsNotCompatible
        Case 30220
            GetError = My.Resources.SetContainsDisplayText
        Case 30221
            GetError = My.Resources.EstimateCannotBeDowngraded
        Case 30300
            GetError = My.Resources.FieldNotKnown
        Case 30301
            GetError = My.Resources.FieldNotAllowedForMinutes
        Case 30302
            GetError = My.Resources.FieldNotAllowedForNomenclatures
        Case 30303
            GetError = My.Resources.FilesInvoledAreCorrupted
    End Select
End Function

''' <summary>
''' Identifies which part of the product is using the API.
''' </summary>
Public Enum EQDVModule
    Main
    Converter
    Management
    Browser
End Enum

''' <summary>
''' The program the API serves, as Common.UsageOfAPI names it.
''' </summary>
Public Enum LorsaTroApplication
    LorsaTro = Common.Usage.Main
End Enum

''' <summary>
''' The debugger steps over this method.
''' </summary>
<System.Diagnostics.DebuggerStepThrough()>
Public Function ReplaceString(ByVal str As String,
                              ByVal oldValue As String,
                              ByVal newValue As String,
                              ByVal comparisonType As StringComparison) As String

    ' String replace with a chosen StringComparison, e.g. OrdinalIgnoreCase. Matches are
    ' non-overlapping and scanned left to right, and inserted text is never rescanned. Example:
    ' "aXbx" with "x" to "-" ignoring case gives "a-b-".
    If (str Is Nothing) Then
        Throw New ArgumentNullException("str")
    End If

    ' An empty str is returned before oldValue is validated, so "" with a Nothing oldValue does
    ' not throw.
    If (str.Length = 0) Then
        Return str
    End If

    If (oldValue Is Nothing) Then
        Throw New ArgumentNullException("oldValue")
    End If

    If (oldValue.Length = 0) Then
        Throw New ArgumentException("String cannot be of zero length.")
    End If

    Dim sb As New Text.StringBuilder(str.Length)
    ' A Nothing or empty newValue means each match is simply removed.
    Dim repVal As Boolean = String.IsNullOrEmpty(newValue)
    Dim startIndex As Integer = 0
    Dim foundAt As Integer

    foundAt = str.IndexOf(oldValue, startIndex, comparisonType)

    ' Copies the text between matches, then the replacement, and resumes just after the match. In
    ' "aXbx" the first match is at 1: "a" and "-" are appended and the scan resumes at 2.
    Do While foundAt <> -1
        Dim charsUntilReplacment As Integer = foundAt - startIndex
        Dim isReplacementAtStart As Boolean = (charsUntilReplacment = 0)

        If Not isReplacementAtStart Then
            sb.Append(str, startIndex, charsUntilReplacment)
        End If

        If Not repVal Then
            sb.Append(newValue)
        End If

        ' Resuming after the whole match is what keeps matches non-overlapping, e.g. "aaa" with
        ' old "aa" replaces only the first two characters.
        startIndex = foundAt + oldValue.Length

        ' When a match ends exactly at the end of str, the result is complete; for "aXbx" the
        ' second match ends at 4, so "a-b-" is returned here.
        If startIndex = str.Length Then
            Return sb.ToString()
        Else
            foundAt = str.IndexOf(oldValue, startIndex, comparisonType)
        End If
    Loop

    ' Appends the tail after the last match, or the whole string when nothing matched.
    Dim charsUntilStringEnd As Integer = str.Length - startIndex
    sb.Append(str, startIndex, charsUntilStringEnd)

    Return sb.ToString()
End Function


End Module
End Namespace

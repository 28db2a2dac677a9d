Imports System.IO
Imports System.Globalization
Imports SpreadsheetGear

Namespace Global.ProMoPlus.Common
    ''' <summary>
    ''' The PM helpers that the code calls bare: logging, error reports, workbook names,
    ''' conversions. ProMoPlus.Common.CommonUtility.X reaches the same members.
    ''' </summary>
    Public Module PMCommonUtility
        ''' <summary>The log file; PMApplication points it at the PMapp's PM_log.txt.</summary>
        Public C_LOG_FILE As String = Path.Combine(Path.GetTempPath(), "PM_internal_log.txt")
        ''' <summary>
        ''' Read once from the current culture when the module first loads, so a later change of
        ''' culture does not update it.
        ''' </summary>
        Public ListSeparator As String = CultureInfo.CurrentCulture.TextInfo.ListSeparator

        ''' <summary>
        ''' Every line starts with the local time, for example "2024-01-31 14:05:09 message". If the
        ''' append fails, for instance because the file is locked or the path is bad, the message
        ''' goes to debug output only and no exception reaches the caller.
        ''' </summary>
        Public Sub WriteToLog(mes As String)
            Try
                File.AppendAllText(C_LOG_FILE, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & mes & Environment.NewLine)
            Catch ex As Exception
                Debug.Print(mes)
            End Try
        End Sub

        ''' <summary>
        ''' With debugPrint the message goes to debug output as well as to the log file.
        ''' </summary>
        Public Sub WriteLog(mes As String, Optional debugPrint As Boolean = False)
            If debugPrint Then
                Debug.Print(mes)
            End If
            WriteToLog(mes)
        End Sub

        ''' <summary>
        ''' Logs the error and, when informUser, shows its message (with infoMes before it).
        ''' </summary>
        Public Sub HandleGeneralError(ex As Exception, Optional informUser As Boolean = True, Optional infoMes As String = "")
            ' The log gets ex.ToString(), which includes the stack trace and inner exceptions,
            ' while the user sees only ex.Message. infoMes is joined by a space in the log and by
            ' a line break in the box.
            WriteToLog(If(String.IsNullOrEmpty(infoMes), "", infoMes & " ") & ex.ToString())
            If informUser Then
                MessageBox.Show(If(String.IsNullOrEmpty(infoMes), "", infoMes & Environment.NewLine) & ex.Message,
                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Sub

        Public Sub AddWorkbookName(wbk As IWorkbook, name As String, refersTo As Object)
            ' A value that starts with "=" is used as a formula. Anything else becomes a constant:
            ' "Sheet1!$A$1" without "=" is stored as the text constant ="Sheet1!$A$1", not as a
            ' reference.
            Dim formula As String = CStr(refersTo)
            If Not formula.StartsWith("=") Then
                formula = ConstantFormula(refersTo)
            End If
            wbk.Names.Add(name, formula)
        End Sub

        Public Sub DeleteWorkbookName(wbk As IWorkbook, name As String)
            ' The Nothing check lets a call for a name that does not exist pass quietly.
            Dim n As IName = wbk.Names(name)
            If n IsNot Nothing Then
                n.Delete()
            End If
        End Sub

        Public Sub DeleteWorksheetName(wsht As IWorksheet, name As String)
            ' Works on the sheet's own names, which are separate from the workbook-level names of
            ' the same spelling.
            Dim n As IName = wsht.Names(name)
            If n IsNot Nothing Then
                n.Delete()
            End If
        End Sub

        ''' <summary>
        ''' The value of the cell that the name refers to, or the constant it holds; dft when the
        ''' name is missing or its cell is empty.
        ''' </summary>
        Public Function GetWorkbookDefinedName(wbk As IWorkbook, name As String, dft As Object) As Object
            ' A missing workbook also yields dft instead of failing.
            Dim n As IName = If(wbk Is Nothing, Nothing, wbk.Names(name))
            If n Is Nothing Then
                Return dft
            End If
            Dim value As Object
            If n.RefersToRange IsNot Nothing Then
                ' Only the top-left cell is read when the name covers several cells.
                value = n.RefersToRange(0, 0).Value
            Else
                value = ConstantValue(n.RefersTo)
            End If
            ' An empty cell reads as Nothing, so it falls back to dft.
            Return If(value Is Nothing, dft, value)
        End Function

        ''' <summary>
        ''' Writes the value into the cell that the name refers to, or makes the name a constant.
        ''' </summary>
        Public Sub SetWorkbookDefinedName(wbk As IWorkbook, name As String, value As Object)
            Dim n As IName = wbk.Names(name)
            ' A name that points at a cell keeps its reference and gets the value written into
            ' that cell. A constant or missing name is replaced by a constant.
            If n IsNot Nothing AndAlso n.RefersToRange IsNot Nothing Then
                n.RefersToRange(0, 0).Value = value
            Else
                ' The old definition is removed first, so the name ends up holding only the new
                ' constant.
                DeleteWorkbookName(wbk, name)
                wbk.Names.Add(name, ConstantFormula(value))
            End If
        End Sub

        ''' <summary>
        ''' The inverse of ConstantValue. Nothing gives ="", the text a"b gives ="a""b", True gives
        ''' =TRUE, and 2.5 gives =2.5 with a decimal point under any culture.
        ''' </summary>
        Private Function ConstantFormula(value As Object) As String
            If value Is Nothing Then
                Return "="""""
            ElseIf TypeOf value Is String Then
                Return "=""" & CStr(value).Replace("""", """""") & """"
            ElseIf TypeOf value Is Boolean Then
                Return If(CBool(value), "=TRUE", "=FALSE")
            Else
                Return "=" & Convert.ToString(value, CultureInfo.InvariantCulture)
            End If
        End Function

        ''' <summary>
        ''' Undoes ConstantFormula. ="a""b" gives a"b, =3 gives the Double 3.0, and =true gives
        ''' True. Any other text is returned with its leading "=" signs removed.
        ''' </summary>
        Private Function ConstantValue(refersTo As String) As Object
            If String.IsNullOrEmpty(refersTo) Then
                Return Nothing
            End If
            Dim s As String = refersTo.TrimStart("="c).Trim
            Dim d As Double
            ' The length test keeps a lone quote character from being read as a quoted empty
            ' string.
            If s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then
                Return s.Substring(1, s.Length - 2).Replace("""""", """")
            ElseIf Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                Return d
            ElseIf s.ToUpper = "TRUE" OrElse s.ToUpper = "FALSE" Then
                Return s.ToUpper = "TRUE"
            End If
            Return s
        End Function

        Public Sub SafeCloseWorkbook(wbk As IWorkbook)
            ' A failure to close is logged only; the user is never shown it.
            Try
                If wbk IsNot Nothing Then
                    wbk.Close()
                End If
            Catch ex As Exception
                HandleGeneralError(ex, False, "")
            End Try
        End Sub

        Public Sub SafeDeleteFile(fileName As String, Optional informUser As Boolean = False)
            Try
                ' An empty name or a file that is not there does nothing.
                If Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName) Then
                    File.Delete(fileName)
                End If
            Catch ex As Exception
                ' By default a failure, such as a file in use, is only logged.
                HandleGeneralError(ex, informUser, "")
            End Try
        End Sub

        ''' <summary>1, yes, true (and oui, vrai) give True; 0, no, false (non, faux) give False.</summary>
        Public Function String2Boolean(value As Object, dft As Boolean) As Boolean
            ' DBNull covers values read from a database. A Boolean passes through unchanged.
            If value Is Nothing OrElse IsDBNull(value) Then
                Return dft
            ElseIf TypeOf value Is Boolean Then
                Return CBool(value)
            End If
            ' Other types go through their text. The number 1 gives "1", which is True; 2 matches
            ' nothing and gives dft. "-1" is accepted because it is how Visual Basic's True
            ' converts to an integer.
            Select Case CStr(value).Trim.ToLower
                Case "1", "yes", "true", "oui", "vrai", "-1"
                    Return True
                Case "0", "no", "false", "non", "faux"
                    Return False
                Case Else
                    Return dft
            End Select
        End Function

        ''' <summary>
        ''' Matching ignores case and surrounding spaces. A text that is not a member gives dft
        ''' rather than throwing.
        ''' </summary>
        Public Function String2Enum(enumType As Type, value As String, Optional dft As Object = Nothing) As Object
            Try
                If String.IsNullOrEmpty(value) Then
                    Return dft
                End If
                Return [Enum].Parse(enumType, value.Trim, True)
            Catch ex As ArgumentException
                Return dft
            End Try
        End Function

        ''' <summary>0 gives A, 25 Z, 26 AA.</summary>
        Public Function GetSpreadsheetLetters(colIndex As Integer) As String
            Dim letters As String = ""
            ' The shift to 1-based turns this into base 26 with no zero digit. Tracing 27: it
            ' becomes 28, (28-1) Mod 26 = 1 gives B, then (28-1) \ 26 = 1, and (1-1) Mod 26 = 0
            ' gives A, so the result is "AB".
            colIndex += 1
            While colIndex > 0
                letters = ChrW(AscW("A"c) + (colIndex - 1) Mod 26) & letters
                colIndex = (colIndex - 1) \ 26
            End While
            Return letters
        End Function

        Public Function RangeLastRow(rng As IRange) As Integer
            ' Row is a zero-based index, so a range starting at row 4 with 3 rows ends at row 6.
            Return rng.Row + rng.RowCount - 1
        End Function

        Public Function Points2Pixels(points As Single, dpi As Single) As Integer
            ' There are 72 points in an inch: 12 points at 96 dpi is 16 pixels. CInt rounds halves
            ' to the even number, so 2.5 gives 2.
            Return CInt(points * dpi / 72.0F)
        End Function

        Public Function CHAlignToHorizontalAlignment(align As HAlign) As HorizontalAlignment
            ' CenterAcrossSelection is shown as plain centering. Every alignment not listed falls
            ' to Left.
            Select Case align
                Case HAlign.Center, HAlign.CenterAcrossSelection
                    Return HorizontalAlignment.Center
                Case HAlign.Right
                    Return HorizontalAlignment.Right
                Case Else
                    Return HorizontalAlignment.Left
            End Select
        End Function

        Public Sub CopyFiles(sourceDir As String, destDir As String)
            ' A missing source folder leaves everything untouched. Only files directly in the
            ' folder are copied, not subfolders, and files already in destDir are overwritten.
            If Not Directory.Exists(sourceDir) Then
                Return
            End If
            Directory.CreateDirectory(destDir)
            For Each f As String In Directory.GetFiles(sourceDir)
                File.Copy(f, Path.Combine(destDir, Path.GetFileName(f)), True)
            Next
        End Sub

        ''' <summary>
        ''' The reverse of PMApplication.SaveConfigToTemplate: the template's DatabaseType, server,
        ''' Database, pmuser and password names, kept as held (encrypted).
        ''' </summary>
        Public Sub LoadConfig(cfg As PMConfig, wbk As IWorkbook)
            ' The name may hold a number or an EProvider member name. Both "0" and a numeric cell
            ' holding 0 give 0, while "PgSQL" is parsed as the enum member.
            Dim dbType As Object = GetWorkbookDefinedName(wbk, "DatabaseType", Nothing)
            If dbType IsNot Nothing Then
                Dim d As Double
                If Double.TryParse(CStr(dbType), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                    cfg.DatabaseType = CInt(d)
                Else
                    ' An unknown name keeps the DatabaseType that cfg already has, since that
                    ' value is passed as the default.
                    cfg.DatabaseType = CInt(String2Enum(GetType(LorsaTro.Data.EProvider), CStr(dbType), cfg.DatabaseType))
                End If
            End If
            ' Each setting falls back to cfg's current value when the template does not define the
            ' name.
            cfg.Remote_Address = CStr(GetWorkbookDefinedName(wbk, "server", cfg.Remote_Address))
            cfg.Remote_Database = CStr(GetWorkbookDefinedName(wbk, "Database", cfg.Remote_Database))
            Dim login As String = CStr(GetWorkbookDefinedName(wbk, "pmuser", cfg.Remote_Login))
            ' This login marker turns on Windows authentication and clears the stored login.
            cfg.WindowsAuthentication = (login = "_USE_WIN_AUTH_")
            cfg.Remote_Login = If(cfg.WindowsAuthentication, "", login)
            cfg.Remote_Password = CStr(GetWorkbookDefinedName(wbk, "password", cfg.Remote_Password))
            ' The values were copied as held in the template, so they are marked as already
            ' encrypted.
            cfg.Remote_Replicate = True
        End Sub
    End Module
End Namespace

Namespace Global.ProMoPlus.Common.CommonUtility
    ''' <summary>
    ''' ProMoPlus.Common.CommonUtility.X: the same helpers under their qualified name. A namespace,
    ''' so that a bare CommonUtility in files that also import LorsaTro.Common stays LorsaTro's.
    ''' </summary>
    Public Module CommonUtilityModule
        ''' <summary>
        ''' Both property accessors go to the same module field, so setting the log path through
        ''' either name moves the log for all callers.
        ''' </summary>
        Public Property C_LOG_FILE As String
            Get
                Return PMCommonUtility.C_LOG_FILE
            End Get
            Set(value As String)
                PMCommonUtility.C_LOG_FILE = value
            End Set
        End Property

        Public Sub WriteToLog(mes As String)
            PMCommonUtility.WriteToLog(mes)
        End Sub

        Public Sub WriteLog(mes As String, Optional debugPrint As Boolean = False)
            PMCommonUtility.WriteLog(mes, debugPrint)
        End Sub

        Public Sub HandleGeneralError(ex As Exception, Optional informUser As Boolean = True, Optional infoMes As String = "")
            PMCommonUtility.HandleGeneralError(ex, informUser, infoMes)
        End Sub

        Public Sub AddWorkbookName(wbk As IWorkbook, name As String, refersTo As Object)
            PMCommonUtility.AddWorkbookName(wbk, name, refersTo)
        End Sub

        Public Sub DeleteWorkbookName(wbk As IWorkbook, name As String)
            PMCommonUtility.DeleteWorkbookName(wbk, name)
        End Sub

        Public Sub DeleteWorksheetName(wsht As IWorksheet, name As String)
            PMCommonUtility.DeleteWorksheetName(wsht, name)
        End Sub

        Public Function GetWorkbookDefinedName(wbk As IWorkbook, name As String, dft As Object) As Object
            Return PMCommonUtility.GetWorkbookDefinedName(wbk, name, dft)
        End Function

        Public Sub SetWorkbookDefinedName(wbk As IWorkbook, name As String, value As Object)
            PMCommonUtility.SetWorkbookDefinedName(wbk, name, value)
        End Sub

        Public Sub SafeCloseWorkbook(wbk As IWorkbook)
            PMCommonUtility.SafeCloseWorkbook(wbk)
        End Sub

        Public Sub SafeDeleteFile(fileName As String, Optional informUser As Boolean = False)
            PMCommonUtility.SafeDeleteFile(fileName, informUser)
        End Sub

        Public Function String2Boolean(value As Object, dft As Boolean) As Boolean
            Return PMCommonUtility.String2Boolean(value, dft)
        End Function

        Public Function String2Enum(enumType As Type, value As String, Optional dft As Object = Nothing) As Object
            Return PMCommonUtility.String2Enum(enumType, value, dft)
        End Function

        ''' <summary>
        ''' True only for a null reference; unlike the members around it, it does not forward to
        ''' PMCommonUtility.
        ''' </summary>
        Public Function IsNothing(value As Object) As Boolean
            Return value Is Nothing
        End Function

        Public Function GetSpreadsheetLetters(colIndex As Integer) As String
            Return PMCommonUtility.GetSpreadsheetLetters(colIndex)
        End Function

        Public Function CHAlignToHorizontalAlignment(align As HAlign) As HorizontalAlignment
            Return PMCommonUtility.CHAlignToHorizontalAlignment(align)
        End Function

        Public Sub CopyFiles(sourceDir As String, destDir As String)
            PMCommonUtility.CopyFiles(sourceDir, destDir)
        End Sub

        ''' <summary>
        ''' Through either name, cfg is updated in place from the workbook's names.
        ''' </summary>
        Public Sub LoadConfig(cfg As PMConfig, wbk As IWorkbook)
            PMCommonUtility.LoadConfig(cfg, wbk)
        End Sub
    End Module
End Namespace

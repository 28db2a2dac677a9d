Imports System.IO
Imports System.Reflection
Imports SpreadsheetGear
Imports LorsaTro.Common

Namespace QDAPI

    ''' <summary>
    ''' The API's own instance, its compression into its temp folder, the libraries it loads from
    ''' CustomizableDLLs, file-name and formula-separator checks, unit lists and error numbers.
    ''' </summary>
    Partial Public Class Common

        ''' <summary>
        ''' The API instance last created in this process (the host makes one).
        ''' </summary>
        Public Shared Property SingleAPI As Common

        Public Sub New()
            SingleAPI = Me
        End Sub

        ''' <summary>
        ''' Same as CompressFiles2, using this instance's TempDirectory. Returns 0 if all went well.
        ''' </summary>
        Public Function CompressFiles(filesToCompress As String, destZipFile As String,
                                      Optional renameInsideZip As String = "",
                                      Optional password As String = "",
                                      Optional writeComment As Boolean = False,
                                      Optional compressLocally As Boolean = False) As Integer
            Return CompressFiles2(filesToCompress, destZipFile, TempDirectory, renameInsideZip, password, writeComment, compressLocally)
        End Function

        ''' <summary>
        ''' Loads the assemblies that the user drops in the CustomizableDLLs folder of the program,
        ''' so that macros and reports can use their types. A file that does not load is skipped.
        ''' </summary>
        Private Sub LoadCustomizableDLLs()
            Dim folder As String = Path.Combine(CommonUtility.ApplicationStartupPath, "CustomizableDLLs")
            If Not Directory.Exists(folder) Then Return
            For Each dll As String In Directory.GetFiles(folder, "*.dll")
                Try
                    Assembly.LoadFrom(dll)
                Catch
                End Try
            Next
        End Sub

        ''' <summary>
        ''' True when the name can be a file name: not empty, and none of \ / : * ? " &lt; &gt; | or
        ''' control characters.
        ''' </summary>
        Public Shared Function FilenameIsOK(fileName As String) As Boolean
            If String.IsNullOrWhiteSpace(fileName) Then Return False
            For Each c As Char In fileName
                If AscW(c) < 32 OrElse "\/:*?""<>|".IndexOf(c) >= 0 Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Brings the planner of an estimate to the current version: it is read and written back.
        ''' </summary>
        Private Shared Sub AdaptAllGanttProperties(estimate As Estimate)
            If estimate.GanttFeature = Estimate.EGantt.NoGantt Then Return
            estimate.LoadPlanner()
            If estimate.Gantt1 IsNot Nothing Then estimate.SaveGantt(False)
        End Sub

        Private Shared Function IsNumericInColumn(wbsWorkbook As IWorkbook, keyOfColumn As Integer) As Boolean
            Return clQDVAnalytics.IsNumericInColumn(wbsWorkbook, keyOfColumn)
        End Function

        ''' <summary>
        ''' True when this machine is not joined to a Windows domain.
        ''' </summary>
        Public ReadOnly Property NotInDomain As Boolean
            Get
                Dim domain As String = Environment.UserDomainName
                Return String.IsNullOrEmpty(domain) OrElse String.Equals(domain, Environment.MachineName, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Writes a formula typed with US separators ("," between arguments, "." in numbers) with
        ''' the separators of the current culture. Quoted texts and sheet names stay as they are.
        ''' </summary>
        Public Shared Function FormatFormulaToCurrentCulture(formula As String) As String
            Return SwapFormulaSeparators(formula, ","c, "."c, ListSeparator, DecimalSeparator)
        End Function

        ''' <summary>
        ''' The reverse of FormatFormulaToCurrentCulture.
        ''' </summary>
        Public Shared Function FormatFormulaToUS(formula As String) As String
            Return SwapFormulaSeparators(formula, ListSeparator, DecimalSeparator, ","c, "."c)
        End Function

        Private Shared Function SwapFormulaSeparators(formula As String, fromList As Char, fromDecimal As Char, toList As Char, toDecimal As Char) As String
            If String.IsNullOrEmpty(formula) Then Return formula
            Dim result As New System.Text.StringBuilder(formula.Length)
            Dim quote As Char = Nothing
            For Each c As Char In formula
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                    result.Append(c)
                ElseIf c = """"c OrElse c = "'"c Then
                    quote = c
                    result.Append(c)
                ElseIf c = fromList Then
                    result.Append(toList)
                ElseIf c = fromDecimal Then
                    result.Append(toDecimal)
                Else
                    result.Append(c)
                End If
            Next
            Return result.ToString
        End Function

        ''' <summary>
        ''' Replaces each unit type of a list, written "[Type]" as in the unit list of
        ''' DataConversion.xlsx ("Unitname [Unittype]"), by the units of that type. Other entries,
        ''' "[FreeInput]" among them, stay.
        ''' </summary>
        Public Shared Sub AdaptListWithUnits(list As List(Of String))
            Dim units As List(Of String) = MdlUnitConvertor.GetAvailableUnits()
            If list Is Nothing OrElse units Is Nothing Then Return
            Dim result As New List(Of String)
            For Each entry As String In list
                Dim ofType As List(Of String) = Nothing
                If entry.StartsWith("[") AndAlso entry.EndsWith("]") Then
                    ofType = units.Where(Function(u) u.EndsWith(" " & entry, StringComparison.OrdinalIgnoreCase)).
                                   Select(Function(u) u.Substring(0, u.Length - entry.Length - 1)).ToList()
                End If
                If ofType IsNot Nothing AndAlso ofType.Count > 0 Then result.AddRange(ofType) Else result.Add(entry)
            Next
            list.Clear()
            list.AddRange(result)
        End Sub

        ''' <summary>
        ''' Error numbers, as CommonFunctions.GetError knows them.
        ''' </summary>
        Public Enum ErrNumbers
            BoQHexIndexInvalid = 30017
        End Enum

        ''' <summary>
        ''' Values of ColumnDefiner.SumGroupsKind.
        ''' </summary>
        Public Enum WBEnum
            finalmeasure = 5
        End Enum

    End Class

End Namespace

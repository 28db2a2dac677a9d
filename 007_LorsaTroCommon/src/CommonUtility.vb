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
        Dim tempFileName As String = GetIxdazaTempFileName("tmp", "IXDAZATempFiles", "QDVtemp_", False)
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

' Works out which host application is installed next to this code and loads an optional
' enforced-settings XML file. It holds licence and publishing defaults and checks installed files
' against a checksum manifest. All files are read from CommonUtility.ApplicationStartupPath.
' GetClickOnceContext remembers its answer in a module field, while the other readers go back to
' disk on every call.
Imports System.IO
Imports System.Xml.Serialization

Public Module mdlClickOnceStuff

    ''' <summary>
    ''' Holds the remembered context. None also means "not yet determined", so a None result is
    ''' probed again on the next call.
    ''' </summary>
    Private TheClickOnceContext As ClickOnceContext = ClickOnceContext.None

    ''' <summary>
    ''' QDV and LorsaTro share the value 1, so they compare equal and cannot be told apart.
    ''' </summary>
    Public Enum ClickOnceContext
        None = 0
        QDV = 1
        LorsaTro = 1
        ProMoPlus = 2
    End Enum

    Public Function GetClickOnceContext() As ClickOnceContext
        ' While a debugger is attached, the answer is QDV without probing disk or touching the
        ' cached field.
        If System.Diagnostics.Debugger.IsAttached Then Return ClickOnceContext.QDV

        If TheClickOnceContext = ClickOnceContext.None Then
            Dim InstallPath As String = CommonUtility.ApplicationStartupPath()
            ' The first of the two executables found in the startup folder decides the context.
            If File.Exists(InstallPath & "\QDV7.exe") Then
                TheClickOnceContext = ClickOnceContext.QDV
                Return ClickOnceContext.QDV
            ElseIf File.Exists(InstallPath & "\ProMoPlus.exe") Then
                TheClickOnceContext = ClickOnceContext.ProMoPlus
                Return ClickOnceContext.ProMoPlus
            Else
                TheClickOnceContext = ClickOnceContext.None
                Return ClickOnceContext.None
            End If
        Else
            Return TheClickOnceContext
        End If
    End Function

    Public Enum InstallTo
        UserProfile = 0
        LetUserChoose = 1
        ProgramFiles = 2
    End Enum

    Public Enum Version
        Ultimate = 3
        Enterprise = 2
        SmallBusiness = 1
        Free = 0
    End Enum

    Public Enum OfficialBeta
        Official = 0
        Beta = 1
    End Enum

    ''' <summary>
    ''' XmlSerializer fills these public fields from the enforcing file, and any field the file
    ''' omits keeps the initializer shown. CheckedXMLItems has no initializer, so it stays Nothing
    ''' unless the file supplies it.
    ''' </summary>
    Public Class ServerSettings
        Public InstallerName As String = ""
        Public ServerAddress As String = "http://www.myserver.com/Publish"
        Public InstallTo As mdlClickOnceStuff.InstallTo = mdlClickOnceStuff.InstallTo.UserProfile
        Public InstallVersion As Version = Version.Free
        Public InstallOfficialOrBeta As OfficialBeta = OfficialBeta.Official
        Public TypeOfLicense As License = License.UseLicenseServer
        Public LicenseServerAddress As String = "http://wwww.mylicenseserver.com/server.aspx"
        Public LicenseGlobalCode As String = ""
        Public BlockLicenseSettings As Boolean = True
        Public MakeNameTelephoneMandatory As Boolean
        Public CheckedXMLItems As System.Collections.Generic.List(Of String)
        Public EnableClickOnce As Boolean = False
        Public PublishedPMApplications As New Generic.List(Of String)
    End Class

    ''' <summary>
    ''' Returns Nothing when the file is absent, unreadable or has EnableClickOnce False.
    ''' </summary>
    Public Function DeserializeClickOnceEnforcing() As ServerSettings
        Dim ClickOnceEnforcingFile As String = CommonUtility.ApplicationStartupPath() & "\enforcexmlsettings.dat"
        If File.Exists(ClickOnceEnforcingFile) Then
            Dim Conf As New ServerSettings
            Try
                Dim reader As New StreamReader(ClickOnceEnforcingFile)
                Dim serializer As New XmlSerializer(Conf.GetType)
                Try
                    Conf = CType(serializer.Deserialize(reader), ServerSettings)
                Catch ex As Exception
                    MsgBox("Cannot read from: " & ClickOnceEnforcingFile & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
                End Try
                reader.Close()

                If Not Conf.EnableClickOnce Then Return Nothing

                Return Conf
            Catch ex As Exception
                MsgBox("Cannot read from: " & ClickOnceEnforcingFile & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, "")
            End Try
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' These module-level defaults differ from ServerSettings: LetUserEnterCode against
    ''' UseLicenseServer, and BlockLicenseSettings False against True.
    ''' </summary>
    Public TypeOfLicense As License = License.LetUserEnterCode
    Public Enum License
        UseLicenseServer = 0
        GlobalLicense = 1
        LetUserEnterCode = 2
        ' The user's licence as a settings file names it: ESTIMATOR takes it from the central
        ' server only (FromServerOnly 1), ADMIN may also use a local file (FromServerOnly 2).
        ESTIMATOR = 3
        ADMIN = 4
    End Enum

    Public BlockLicenseSettings As Boolean = False

    Public EnableClickOnce As Boolean = False

    Public MakeNameTelephoneMandatory As Boolean = False


    ''' <summary>
    ''' Hashes the file with SHA-1, and BitConverter gives upper-case hex pairs joined by dashes.
    ''' For example "0A-1B" becomes "0A1B".
    ''' </summary>
    Private Function GetChecksum(FileName As String) As String
        Using stream As FileStream = File.OpenRead(FileName)
            Dim sha As New System.Security.Cryptography.SHA1Managed()
            Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", String.Empty)
        End Using
    End Function

    Public IntegrityOfFilesCheckedAndSuccess As Boolean = False
    ''' <summary>
    ''' Returns True with an empty Message when the manifest is absent. Otherwise it stops at the
    ''' first bad entry, setting Message and returning False.
    ''' </summary>
    Public Function CheckIntegrityOfFiles(ByRef Message As String) As Boolean
        Message = ""
        Dim FilesToSkip As New List(Of String)
        ' Names are stored lower-case because they are matched against the lower-cased, trimmed
        ' file name.
        FilesToSkip.Add("ChilkatDotNet4.dll".ToLower)
        FilesToSkip.Add("ChilkatDotNetForService.dll".ToLower)
        FilesToSkip.Add("msvcr100.dll".ToLower)
        FilesToSkip.Add("System.Data.SQLite.dll".ToLower)
        FilesToSkip.Add("System.Data.SQLite.Linq.dll".ToLower)
        FilesToSkip.Add("SQLite.Interop.dll".ToLower)

        Dim ClickOnceEnforcingFile As String = CommonUtility.ApplicationStartupPath() & "\checkintegrity.dat"
        Dim NumberOfLines As Integer = 0
        If File.Exists(ClickOnceEnforcingFile) Then
            Using reader As New StreamReader(ClickOnceEnforcingFile)
            While Not reader.EndOfStream
                ' The check runs before the count is raised, so at most 5001 lines are read: the
                ' line counted as 5001 is read, then the loop exits.
                If NumberOfLines > 5000 Then Exit While
                NumberOfLines += 1
                Dim Line As String = Crypto.DecryptData(reader.ReadLine)
                Dim parts() As String = Split(Line, "|")
                ' Only lines with at least nine fields are checked. Field 1 is the relative path,
                ' 2 the file name and 5 the checksum.
                If UBound(parts) >= 8 Then
                    Dim Checksum As String = parts(5)
                    Dim FileName As String = parts(2)
                    Dim RelativePath As String = parts(1)
                    ' Listed files, .chm files, and paths containing the reserved profile-image
                    ' folder are never checked.
                    If FilesToSkip.Contains(FileName.ToLower.Trim) = False AndAlso Path.GetExtension(FileName).ToLower <> ".chm".ToLower AndAlso RelativePath.ToLower.Trim.Contains("\_Reserved_ImageOfProfiles".ToLower) = False Then
                        ' Paths are joined by plain concatenation, so the relative path must carry
                        ' its own leading and trailing separators.
                        If Directory.Exists(Path.GetDirectoryName(CommonUtility.ApplicationStartupPath() & RelativePath & FileName)) Then
                            If File.Exists(CommonUtility.ApplicationStartupPath() & RelativePath & FileName) Then
                                ' Only the computed hash is upper-cased, so the stored checksum
                                ' must already be upper-case to match.
                                If GetChecksum(CommonUtility.ApplicationStartupPath() & RelativePath & FileName).ToUpper.Trim = Checksum.Trim Then
                                    'OK
                                Else
                                    Message = "Altered: " & RelativePath & FileName
                                    Return False
                                End If
                            Else
                                Message = "Missing File: " & RelativePath & FileName
                                Return False
                            End If
                        Else
                            Message = "Missing Folder: " & RelativePath & FileName
                            Return False
                        End If
                    End If
                End If
            End While
            End Using
        End If
        Return True
    End Function

End Module

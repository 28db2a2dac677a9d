Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The program's version and the edition that its licence grants. A licence is a corporate licence
''' file that reads and has not expired, or a token that the licence server gives. The maker's
''' licence file format can't be read here, so every corporate licence file is refused; without a
''' token the program runs unlicensed, as the Free edition.
''' </summary>
Public Class LicenseVersion

    Private Shared MajorVersion As Integer = 7
    Private Shared MinorVersion As Integer = 0
    Private Shared BetaIndex As Integer = 0
    Private Shared DisplayBeta As Boolean = False

    ''' <summary>
    ''' 24-character identifier of this client for the licence server (ConnectServer).
    ''' </summary>
    Public Shared sGUIDForServer As String = ""
    Public Shared LoggedOnABorrowedToken As Boolean = False
    Public Shared ApplicationISQuitting As Boolean = False

    Private Shared LicenceRead As Boolean = False
    Private Shared LicensedEdition As QDV7Versions = QDV7Versions.Free
    Private Shared IsLicensed As Boolean = False

    Private Const CorporateLicenseFileName As String = "CorporateLic.license"

    ''' <summary>
    ''' Editions in rising order; several names stand for one edition.
    ''' </summary>
    Public Enum QDV7Versions
        Undefined = -1
        Free = 0
        Personal = 2
        Professional = 10
        SmallBusiness = 10
        Small = 10
        ProfessionalPlus = 15
        Business = 20
        Expert = 20
        QDV7Advanced = 25
        Ultimate = 40
        Unlimited = 40
        UnlimitedtotheMax = 40
        QDVGold = 50
        mluAggregate2Quantity = 60
    End Enum

    Public Enum IXDAZA7Versions
        IXDAZA7Standard = 0
        IXDAZA7Advanced = 1
    End Enum

    Public Enum CorporateLicenseInstalled
        NotInstalled = 0
        True_ApplicationFolder = 1
        True_AppDataFolder = 2
    End Enum

    Public Class CorporateLicense
        Public CompanyName As String = ""
        Public LimitDate As Date = Date.MinValue
        Public Edition As QDV7Versions = QDV7Versions.Free
        Public Logo As Image
    End Class

    Public Shared Function GetMajorVersion() As Integer
        Return MajorVersion
    End Function

    Public Shared Function GetMinorVersion() As Integer
        Return MinorVersion
    End Function

    Public Shared Function GetMinorSubVersion() As Integer
        Return BetaIndex
    End Function

    Public Shared Function IsBeta() As Boolean
        Return DisplayBeta
    End Function

    Public Shared ReadOnly Property FullVersionAsText As String
        Get
            Return MajorVersion & "." & MinorVersion & "." & BetaIndex & If(DisplayBeta, " Beta", "")
        End Get
    End Property

    ''' <summary>
    ''' The licensed edition, read once: Free when no licence is found.
    ''' </summary>
    Public Shared Function WhichVersion() As QDV7Versions
        If Not LicenceRead Then
            LicenceRead = True
            ReadLicence()
        End If
        Return LicensedEdition
    End Function

    Private Shared Sub ReadLicence()
        Dim appData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\QDV\"
        Dim corporateFile As String = ""
        Select Case IsCorporateLicenseInstalled(appData, True)
            Case CorporateLicenseInstalled.True_ApplicationFolder
                corporateFile = CommonUtility.ApplicationStartupPath() & "\" & CorporateLicenseFileName
            Case CorporateLicenseInstalled.True_AppDataFolder
                corporateFile = appData & CorporateLicenseFileName
        End Select
        If corporateFile <> "" Then
            Dim logoFile As String = ""
            LicensedEdition = GetCorporateLicenseFromFile(logoFile, corporateFile, False).Edition
            IsLicensed = True
            Exit Sub
        End If

        ' A token from the licence server, when the licence settings name one.
        Dim isForced As Boolean = False
        Dim serverAddress As String = ReadForcedLicenseAddressByAdmin(isForced)
        Dim namedBySettings As Boolean = serverAddress <> ""
        If serverAddress = "" Then serverAddress = GetSelectedDataFromRegistry("ServerAddress").Trim
        If serverAddress = "" Then Exit Sub
        Dim request As New ConnectServer.InputDataToServer With {
            .GetWhatFromServer = ConnectServer.WhichInfoFromServer.GiveMeAToken,
            .ServerAddress = serverAddress,
            .UserLogin = Environment.UserName,
            .UserName = Environment.UserName,
            .UserTelephone = "",
            .UserEmail = ""}
        Dim connection As Chilkat.Socket = Nothing
        Dim answer As ConnectServer.OutputDataFromServer = New ConnectServer().GetDataFromServer(request, connection)
        If connection IsNot Nothing AndAlso connection.IsConnected Then connection.Close(2000)
        If answer.ServerID <> "" Then
            IsLicensed = True
            ' The edition of the settings that name the server; Free when none do.
            LicensedEdition = If(namedBySettings, EditionOfInstall(mdlClickOnceStuff.DeserializeClickOnceEnforcing().InstallVersion), QDV7Versions.Free)
        End If
    End Sub

    Private Shared Function EditionOfInstall(version As mdlClickOnceStuff.Version) As QDV7Versions
        Select Case version
            Case mdlClickOnceStuff.Version.SmallBusiness
                Return QDV7Versions.SmallBusiness
            Case mdlClickOnceStuff.Version.Enterprise
                Return QDV7Versions.Business
            Case mdlClickOnceStuff.Version.Ultimate
                Return QDV7Versions.Ultimate
            Case Else
                Return QDV7Versions.Free
        End Select
    End Function

    ''' <summary>
    ''' False, with a message, when no licence is found. Programming features need the Business
    ''' edition or a higher one.
    ''' </summary>
    Public Shared Function GetSimpleQDVLicenseInfo(ByRef message As String, ByRef typeOfLicense As String, ByRef versionNumber As String,
                                                   ByRef isBeta As Boolean, ByRef canUseProgramingFeatures As Boolean) As Boolean
        Dim edition As QDV7Versions = WhichVersion()
        typeOfLicense = If(IsLicensed, edition.ToString, "Unlicensed")
        versionNumber = FullVersionAsText
        isBeta = LicenseVersion.IsBeta()
        canUseProgramingFeatures = IsLicensed AndAlso edition >= QDV7Versions.Business
        message = If(IsLicensed, "", My.Resources.NoLicenceFound)
        Return IsLicensed
    End Function

    ''' <summary>
    ''' 12 hexadecimal characters drawn from the machine name and its first network card.
    ''' </summary>
    Public Shared Function GetUniqueIdentifierToHardware() As String
        Dim mac As String = ""
        Try
            For Each card In NetworkInterface.GetAllNetworkInterfaces()
                If card.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso card.GetPhysicalAddress().GetAddressBytes().Length > 0 Then
                    mac = card.GetPhysicalAddress().ToString
                    Exit For
                End If
            Next
        Catch ex As Exception
            CommonUtility.HandleGeneralError(ex, False, "GetUniqueIdentifierToHardware")
        End Try
        Using sha As New SHA1Managed()
            Dim hash() As Byte = sha.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpper & "|" & mac))
            Return BitConverter.ToString(hash).Replace("-", "").Substring(0, 12)
        End Using
    End Function

    ''' <summary>
    ''' The user's choice kept in the registry (for example "ServerAddress"); "" when unset.
    ''' </summary>
    Public Shared Function GetSelectedDataFromRegistry(name As String) As String
        Dim value As Object = CommonUtility.AccessRegistry.ReadAKey(name)
        Return If(value Is Nothing, "", CStr(value))
    End Function

    ''' <summary>
    ''' The licence server that the administrator's settings file (enforcexmlsettings.dat) names; it
    ''' is forced when those settings block the user's own choice.
    ''' </summary>
    Public Shared Function ReadForcedLicenseAddressByAdmin(ByRef isForced As Boolean) As String
        isForced = False
        Dim settings As mdlClickOnceStuff.ServerSettings = mdlClickOnceStuff.DeserializeClickOnceEnforcing()
        If settings Is Nothing OrElse settings.TypeOfLicense <> mdlClickOnceStuff.License.UseLicenseServer Then Return ""
        isForced = settings.BlockLicenseSettings
        Return If(settings.LicenseServerAddress, "").Trim
    End Function

    ''' <summary>
    ''' True when the administrator's settings give the whole company one licence.
    ''' </summary>
    Public Shared Function ReadForcedCorporateByAdmin() As Boolean
        Dim settings As mdlClickOnceStuff.ServerSettings = mdlClickOnceStuff.DeserializeClickOnceEnforcing()
        Return settings IsNot Nothing AndAlso settings.TypeOfLicense = mdlClickOnceStuff.License.GlobalLicense
    End Function

    ''' <summary>
    ''' Where CorporateLic.license lies: the program folder first, then appDataFolder. With
    ''' mustBeValid, a file counts only when it reads and has not expired.
    ''' </summary>
    Public Shared Function IsCorporateLicenseInstalled(appDataFolder As String, mustBeValid As Boolean) As CorporateLicenseInstalled
        Dim candidates() As String = {CommonUtility.ApplicationStartupPath() & "\" & CorporateLicenseFileName, appDataFolder & CorporateLicenseFileName}
        For i As Integer = 0 To 1
            If File.Exists(candidates(i)) Then
                Dim logoFile As String = ""
                Dim licence As CorporateLicense = If(mustBeValid, GetCorporateLicenseFromFile(logoFile, candidates(i), False), Nothing)
                If Not mustBeValid OrElse licence IsNot Nothing AndAlso Date.UtcNow <= licence.LimitDate Then
                    Return If(i = 0, CorporateLicenseInstalled.True_ApplicationFolder, CorporateLicenseInstalled.True_AppDataFolder)
                End If
            End If
        Next
        Return CorporateLicenseInstalled.NotInstalled
    End Function

    ''' <summary>
    ''' Reads a corporate licence. Its format is the maker's and can't be checked here, so every
    ''' file is refused as unreadable: Nothing.
    ''' </summary>
    Public Shared Function GetCorporateLicenseFromFile(ByRef logoFile As String, licenceFile As String, showErrors As Boolean) As CorporateLicense
        CommonUtility.HandleGeneralError(New InvalidDataException(My.Resources.CorporateLicenceUnreadable), showErrors, licenceFile)
        Return Nothing
    End Function

End Class

' Tests of LorsaTro.Common (007): one a job, through the part's own code.
' The tests that write files beside the program (the startup folder) share one collection, so they
' never run at the same time.

<CollectionDefinition("StartupFolder", DisableParallelization:=True)>
Public Class StartupFolderCollection
End Class

Public Class CryptoTests

    <Fact>
    Public Sub EncryptedTextComesBackOnlyWithTheSameExtraKey()
        Dim secret As String = "pm / pässwörd 42"
        Dim encrypted As String = Crypto.EncryptData(secret, "extra")
        Assert.NotEqual(secret, encrypted)
        Assert.Equal(secret, Crypto.DecryptData(encrypted, "extra"))
        Assert.NotEqual(secret, Crypto.DecryptData(encrypted, "other"))
        Assert.Equal("", Crypto.DecryptData(""))
    End Sub

End Class

Public Class PathSanitizerTests

    <Fact>
    Public Sub InvalidCharactersAreReplacedOneForOne()
        Dim invalid As Char = Path.GetInvalidFileNameChars().First(Function(c) c <> ChrW(0))
        Assert.Equal("a_b.txt", PathSanitizer.SanitizeFilename("a" & invalid & "b.txt", "_"c))
        Assert.Equal("ab.txt", PathSanitizer.SanitizeFilename("ab.txt", "_"c))
        Assert.Null(PathSanitizer.SanitizePath(Nothing, "_"c))
    End Sub

End Class

Public Class CommonUtilityTests

    <Fact>
    Public Sub SpreadsheetLettersAreZeroBasedAndGoBothWays()
        Assert.Equal("A", CommonUtility.GetSpreadsheetLetters(0))
        Assert.Equal("Z", CommonUtility.GetSpreadsheetLetters(25))
        Assert.Equal("AA", CommonUtility.GetSpreadsheetLetters(26))
        Assert.Equal("ZZ", CommonUtility.GetSpreadsheetLetters(701))
        Assert.Equal("AAA", CommonUtility.GetSpreadsheetLetters(702))
        For Each column In {0, 25, 26, 701, 702, 16383}
            Assert.Equal(column, CommonUtility.GetColumnAsNumber(CommonUtility.GetSpreadsheetLetters(column)))
        Next
    End Sub

    <Fact>
    Public Sub TempFileNamesTakeTheExtensionWithOrWithoutItsDot()
        Dim first As String = CommonUtility.GetQdvTempFileName("zip", "QDVTempFiles")
        Dim second As String = CommonUtility.GetQdvTempFileName(".zip", "QDVTempFiles", "Report_", False)
        Assert.EndsWith(".zip", first)
        Assert.DoesNotContain("..", second)
        Assert.NotEqual(first, second)
        ' The name is joined to its folder with a backslash, as the callers take paths apart.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "QDVTempFiles")
        Assert.StartsWith(folder & "\QDVtemp_", first)
        Assert.StartsWith(folder & "\Report_", second)
        Assert.True(Directory.Exists(folder))
    End Sub

    <Fact>
    Public Sub PathPlaceholdersAreExpanded()
        Assert.Equal("/data/" & Environment.UserName & "/db", CommonUtility.AdaptPathWithUserNameAndOtherStuff("/data/<username>/db"))
        Assert.Equal(CommonUtility.ApplicationStartupPath() & "/x", CommonUtility.AdaptPathWithUserNameAndOtherStuff("<APPLICATIONPATH>/x"))
        Assert.True(CommonUtility.IsSamePath("/tmp/a/", "/tmp/a"))
    End Sub

    <Fact>
    Public Sub VariableNamesMustNotLookLikeCells()
        Assert.True(CommonUtility.CanNameBeUsedToNameAVariable("Total_Cost", False))
        Assert.False(CommonUtility.CanNameBeUsedToNameAVariable("AB12", False))
        Assert.False(CommonUtility.CanNameBeUsedToNameAVariable("1st", False))
        Assert.False(CommonUtility.IsValidName("a b", False))
    End Sub

End Class

<Collection("StartupFolder")>
Public Class ClickOnceTests

    Private ReadOnly Folder As String = CommonUtility.ApplicationStartupPath()

    <Fact>
    Public Sub SettingsFileIsReadOnlyWhenItEnablesClickOnce()
        Dim fileName As String = Path.Combine(Folder, "enforcexmlsettings.dat")
        Try
            Dim serializer As New Xml.Serialization.XmlSerializer(GetType(mdlClickOnceStuff.ServerSettings))
            Dim settings As New mdlClickOnceStuff.ServerSettings With {.EnableClickOnce = True, .TypeOfLicense = mdlClickOnceStuff.License.ESTIMATOR, .LicenseServerAddress = "127.0.0.1:1"}
            Using writer As New StreamWriter(fileName)
                serializer.Serialize(writer, settings)
            End Using
            Dim read As mdlClickOnceStuff.ServerSettings = mdlClickOnceStuff.DeserializeClickOnceEnforcing()
            Assert.NotNull(read)
            Assert.Equal(mdlClickOnceStuff.License.ESTIMATOR, read.TypeOfLicense)
            Assert.Equal("127.0.0.1:1", read.LicenseServerAddress)

            settings.EnableClickOnce = False
            Using writer As New StreamWriter(fileName)
                serializer.Serialize(writer, settings)
            End Using
            Assert.Null(mdlClickOnceStuff.DeserializeClickOnceEnforcing())
        Finally
            File.Delete(fileName)
        End Try
        Assert.Null(mdlClickOnceStuff.DeserializeClickOnceEnforcing())
    End Sub

    <Fact>
    Public Sub IntegrityCheckFindsAlteredAndMissingFiles()
        Dim listFile As String = Path.Combine(Folder, "checkintegrity.dat")
        Dim subFolder As String = Path.Combine(Folder, "integritytest")
        Dim checkedFile As String = Path.Combine(subFolder, "data.txt")
        Directory.CreateDirectory(subFolder)
        Try
            File.WriteAllText(checkedFile, "original")
            Dim hash As String
            Using sha As New Security.Cryptography.SHA1Managed()
                hash = BitConverter.ToString(sha.ComputeHash(File.ReadAllBytes(checkedFile))).Replace("-", "")
            End Using
            ' Fields: 1 = relative path, 2 = file name, 5 = checksum; at least nine.
            File.WriteAllLines(listFile, {Crypto.EncryptData("file1|\integritytest\|data.txt|8|40830.5|" & hash & "|0|0|0")})
            Dim message As String = Nothing
            Assert.True(mdlClickOnceStuff.CheckIntegrityOfFiles(message), message)

            File.WriteAllText(checkedFile, "altered!")
            Assert.False(mdlClickOnceStuff.CheckIntegrityOfFiles(message))
            Assert.Equal("Altered: \integritytest\data.txt", message)

            File.Delete(checkedFile)
            Assert.False(mdlClickOnceStuff.CheckIntegrityOfFiles(message))
            Assert.StartsWith("Missing File:", message)
        Finally
            File.Delete(listFile)
            Directory.Delete(subFolder, True)
        End Try
    End Sub

End Class

<Collection("StartupFolder")>
Public Class LicenseVersionTests

    <Fact>
    Public Sub WithoutALicenceTheProgramIsUnlicensed()
        Assert.Equal(LicenseVersion.CorporateLicenseInstalled.NotInstalled, LicenseVersion.IsCorporateLicenseInstalled(Path.Combine(Path.GetTempPath(), "nolicence") & "/", False))
        Assert.Equal(LicenseVersion.QDV7Versions.Free, LicenseVersion.WhichVersion())
        Dim message As String = "", typeOfLicense As String = "", versionNumber As String = ""
        Dim isBeta As Boolean, canProgram As Boolean = True
        Assert.False(LicenseVersion.GetSimpleQDVLicenseInfo(message, typeOfLicense, versionNumber, isBeta, canProgram))
        Assert.False(canProgram)
        Assert.Equal("Unlicensed", typeOfLicense)
        Assert.Equal(LicenseVersion.FullVersionAsText, versionNumber)
        Assert.NotEqual("", message)
    End Sub

    <Fact>
    Public Sub AnUnreadableCorporateLicenceGrantsNothing()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "corporatetest_" & Guid.NewGuid.ToString("N")) & "/"
        Directory.CreateDirectory(folder)
        Try
            File.WriteAllText(folder & "CorporateLic.license", "COMPANY=Anyone" & vbLf & "LIMITDATE=2999-12-31")
            Assert.Equal(LicenseVersion.CorporateLicenseInstalled.True_AppDataFolder, LicenseVersion.IsCorporateLicenseInstalled(folder, False))
            Assert.Equal(LicenseVersion.CorporateLicenseInstalled.NotInstalled, LicenseVersion.IsCorporateLicenseInstalled(folder, True))
            Assert.Null(LicenseVersion.GetCorporateLicenseFromFile("", folder & "CorporateLic.license", False))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class

' Groups shared helpers of the Common class: conversion between DateTime values and Julian Day
' numbers, identifier validation, rounding, in-memory zip blobs, and loading of settings files.
' JulianDayFromDateTime and DateTimeFromJulianDay convert in both directions, carry a Utc Kind
' through the stored number as a tenth of a second, and shift whole-hour zones through the two
' private Calc helpers. Each blob method creates, unlocks and disposes its own Chilkat Zip in
' TempDirectory and works with the first entry of an archive. loadSettings reads a settings file
' and falls back to its backup when the result reports IsDefault. It then hands the result to
' EnforceSettingsWithClickOnce, which may overwrite chosen fields with values from an enforcement
' file beside the application.
Imports Chilkat
Imports System.Data.SQLite
Imports System.Drawing.Printing
Imports LorsaTro.Common.CommonUtility
Imports LorsaTro.Data.ClsDataUtility
Imports KS.Gantt
Imports System.IO

Imports System.Drawing
Imports System.Windows.Forms

Imports System.Xml

Imports LorsaTro.Common

Namespace QDAPI
Partial Public Class Common

#Region "Functions to be implemented in QDAPI"

    ''' <summary>
    ''' Check the integrity of the file (already expanded)
    ''' </summary>
    ''' <param name="ExpandedFileToCheck">Expanded file to check</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckFileIntegrity(ByVal ExpandedFileToCheck As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Fix an existing file (OOXML or QDV)
    ''' </summary>
    ''' <param name="ExpandedFileToRepair">Expanded file to repair</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RepairFile(ByVal ExpandedFileToRepair As String, ByRef ErrorMessage As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Return the Julian Day (in number of days) from a System.DateTime object
    ''' </summary>
    ''' <param name="dDate">DateTime</param>
    ''' <param name="iZone">Time zone (TreatAsUtc if 0)</param>
    ''' <returns>Julian Day</returns>
    ''' <remarks></remarks>
    Public Shared Function JulianDayFromDateTime(ByVal dDate As DateTime, Optional ByVal iZone As Integer = 0) As Double

        ' A non-zero iZone means dDate is zone time, so it is first shifted back to universal time
        ' by iZone hours and the Julian Day is always computed on UT; for iZone = 2, 14:00 becomes
        ' 12:00.
        If iZone <> 0 Then
            dDate = CalcUTFromZT(dDate, iZone)
        End If

        Dim dYear As Double, dMonth As Double, dDay As Double, _
        didit As Double, Hour As Double, Minute As Double, sec As Double

        ' Only whole seconds are read from dDate, so milliseconds are dropped. For a Utc Kind the
        ' code then adds 0.1 s to sec, and DateTimeFromJulianDay reads that tenth back to restore
        ' Utc; any other Kind comes back as Local.
        dYear = dDate.Year
        dMonth = dDate.Month
        dDay = dDate.Day
        Hour = dDate.Hour
        Minute = dDate.Minute
        sec = dDate.Second

        ' Test if Utc
        If dDate.Kind = DateTimeKind.Utc Then sec += 0.1

        Dim dUT, jda, ja, jy, jm As Double
        ' dUT is the day of month plus the time as a fraction of a day; 12:00 on the 1st gives
        ' 1.5.
        dUT = dDay + (Hour + Minute / 60 + sec / 60 / 60) / 24
        ' didit switches the century correction jda off for years before 1582, so those dates
        ' follow the Julian calendar; the test looks at the year only, not the month or day.
        If dYear < 1582 Then didit = 0 Else didit = 1
        ' January and February are counted as months 13 and 14 of the previous year, so the leap
        ' day falls at the end of the counted year and the 30.6001 month factor works for every
        ' month.
        If dMonth = 1 Or dMonth = 2 Then dYear -= 1 : dMonth += 12
        ' Worked example for 2000-01-01 12:00 with Unspecified Kind: year 1999 and month 13, ja =
        ' 19, jda = 2 - 19 + 4 = -13, jy = 730134, jm = 428, and adding 1720994.5 and dUT 1.5
        ' gives 2451545.0.
        ja = CLng(Math.Floor(dYear / 100))
        jda = (2 - ja + CLng(Math.Floor(ja / 4))) * didit
        If dYear < 0 Then
            jy = CInt(Math.Floor(365.25 * (dYear) - 0.75))
        Else
            jy = CInt(Math.Floor(365.25 * (dYear)))
        End If
        jm = CInt(Math.Floor(30.6001 * (dMonth + 1)))

        ' Because Julian Days begin at noon, a result ending in .5 stands for midnight and one
        ' ending in .0 for noon.
        Return jda + jy + jm + 1720994.5 + dUT

    End Function

    ''' <summary>
    ''' Return a new DateTime from a Julian Day
    ''' </summary>
    ''' <param name="fJD">Julian Day</param>
    ''' <returns>DateTime</returns>
    ''' <remarks></remarks>
    Public Shared Function DateTimeFromJulianDay(ByVal fJD As Double, Optional ByVal iZone As Integer = 0) As DateTime

        Dim b, c, d, E, ai, Z, A1, A2, YY As Integer, _
        Alpha, DG As Integer, F As Double, JD0 As Double, _
        DGH As Integer, mn As Integer, dy As Integer, _
        Hour As Integer, Minute As Integer, Sec As Integer, _
        EST As Boolean, _
        Converted As DateTime

        ' A Julian Day begins at noon; adding 0.5 moves the day boundary to midnight so F is the
        ' fraction of the civil day.
        ' A hundredth of a second is also added, so a value stored just under a whole second
        ' still reads as that second.
        JD0 = fJD + 0.5 + 0.01 / 86400

        ' Z is the whole day number and F the fraction of the civil day, so F = 0.5 means noon.
        Z = CInt(Math.Floor(JD0))
        F = JD0 - Z


        ' Day numbers above 2299160 get the century correction through Alpha, the counterpart of
        ' didit in JulianDayFromDateTime, and lower numbers are read as Julian calendar dates. For
        ' 2451545.0, Z = 2451545, Alpha = 15 and A1 = 2451545 + 1 + 15 - 3 = 2451558.
        If Z > 2299160 Then
            Alpha = CInt(Math.Floor((Z - 1867216.25) / 36524.25))
            A1 = Z + 1 + Alpha - CInt(Math.Floor(Alpha / 4))
        Else
            Alpha = 0
            A1 = Z
        End If

        ' Continuing the example: A2 = 2453082, YY = 6715, DG = 2452653 and dy = 14, the month
        ' counted from March as in the forward formula.
        A2 = A1 + 1524
        YY = CInt(Math.Floor((A2 - 122.1) / 365.25))
        DG = CInt(Math.Floor(365.25 * YY))
        dy = CInt(Math.Floor((A2 - DG) / 30.6001))

        Dim Dg2 As Double

        ' Dg2 is the day of month with its fraction; in the example 429 + 0.5 - 428 = 1.5, so E =
        ' 1 and the .5 fraction yields 12:00:00.
        Dg2 = A2 - DG + F - CLng(Math.Floor(30.6001 * dy))

        E = CInt(Math.Floor(Dg2))


        Dim DGT As Double


        ' Hours, minutes and seconds are peeled off the day fraction by repeated multiply and
        ' Floor; the hundredth of a second added to JD0 keeps a value such as 11:59:59.9999 from
        ' dropping to the lower second.
        DGT = (Dg2 - E) * 24
        Hour = CInt(Math.Floor(DGT))
        DGT = (DGT - Hour) * 60
        Minute = CInt(Math.Floor(DGT))
        DGT = (DGT - Minute) * 60
        Sec = CInt(Math.Floor(DGT))
        ' DGH is the leftover in tenths of a second, rounded by CInt; the 0.1 s UTC marker from
        ' JulianDayFromDateTime gives 1, while the tiny offset alone gives 0.
        DGH = CInt((DGT - Sec) * 10)


        ' dy values 14 and 15 map back to January and February, whose year is one higher than for
        ' March to December; in the example dy = 14 gives month 1 and year 6715 - 4715 = 2000.
        If dy < 13.5 Then mn = dy - 1 Else mn = dy - 13

        If mn > 2.5 Then d = YY - 4716 Else d = YY - 4715


        ' The DateTime constructor throws ArgumentOutOfRangeException when the computed year falls
        ' outside 1 to 9999.
        Converted = New System.DateTime(d, CInt(Math.Floor(mn)), E, Hour, Minute, Sec)
        ' The zone shift is applied to the rebuilt UT value, the inverse of the shift in
        ' JulianDayFromDateTime.
        If iZone <> 0 Then Converted = CalcZTFromUT(Converted, iZone)

        ' SpecifyKind only relabels the value; Utc is chosen solely by the tenth-second marker, so
        ' an Unspecified input that went through JulianDayFromDateTime returns as Local.
        If DGH = 1 Then
            Converted = Date.SpecifyKind(Converted, DateTimeKind.Utc)
        Else
            Converted = Date.SpecifyKind(Converted, DateTimeKind.Local)
        End If
        Return Converted
    End Function


    ''' <summary>
    ''' Moves a zone time back to UT by subtracting iZone hours; both branches come to the same
    ''' thing, so iZone = -5 turns 07:00 into 12:00. DateTime arithmetic keeps the Kind, so the UTC
    ''' test in JulianDayFromDateTime still sees it.
    ''' </summary>
    Private Shared Function CalcUTFromZT(ByVal dDate As Date, ByVal iZone As Integer) As DateTime

        ' Test if the offset between UT and Zone Time is positive or negative
        ' to convert this Date from/to Universal time to/from Exact Zone Time

        If (iZone >= 0) Then
            Return dDate.Subtract(New TimeSpan(iZone, 0, 0))
        Else
            Return dDate.AddHours(Math.Abs(iZone))
        End If
    End Function

    ''' <summary>
    ''' Inverse of CalcUTFromZT: adds iZone hours, so 12:00 UT with iZone = 2 gives 14:00.
    ''' </summary>
    Private Shared Function CalcZTFromUT(ByVal dDate As Date, ByVal iZone As Integer) As DateTime

        ' Test if the offset between UT and Zone Time is positive or negative
        ' to convert this Date from/to Universal time to/from  Exact Zone Time 

        If (iZone >= 0) Then
            Return dDate.AddHours(iZone)
        Else
            Return dDate.Subtract(New TimeSpan(Math.Abs(iZone), 0, 0))
        End If
    End Function

    ''' <summary>
    ''' Check if the passed field is only composed of alphanumeric characters (letters, digits and low dash)
    ''' </summary>
    ''' <param name="field"></param>
    ''' <param name="PoundSignAllowed">If True, allows a pound sign at the beginning and end of the string</param>
    ''' <returns>0 if the field is OK, 1 if one more the characters are not allowed, 2 if the string begins with a digit</returns>
    ''' <remarks>Returns 0 for an empty string</remarks>
    Public Shared Function IsAlphaNumeric(ByVal [field] As String, ByVal PoundSignAllowed As Boolean, Optional ByVal DotSignAllowed As Boolean = False, Optional ByVal MinusSignAllowed As Boolean = False) As Integer

        ' With PoundSignAllowed, every leading and trailing dollar sign is removed before
        ' checking, so "$Name$" is tested as "Name"; dollar signs inside the string still count as
        ' bad characters.
        If PoundSignAllowed Then
            field = [field].Trim("$")
        End If

        ' Lowercasing first lets uppercase ASCII letters pass the a to z range; letters outside
        ' ASCII, such as accented ones, fail.
        Dim letters() As Char = [field].ToLower.ToCharArray()
        Dim CurrentLetter As Integer

        IsAlphaNumeric = 0

        ' An empty string, including one left empty after trimming, skips all checks and returns
        ' 0.
        If [field].Length > 0 Then

            For Each letter As Char In letters
                CurrentLetter = AscW(letter)
                ' A character passes if it is a digit, an ASCII letter, an underscore, or a dot or
                ' minus when its option is on; the loop does not stop at the first failure, the
                ' result simply stays 1.
                If Not (((CurrentLetter >= Asc("0")) And (CurrentLetter <= Asc("9"))) Or ((CurrentLetter >= Asc("a")) And (CurrentLetter <= Asc("z"))) Or CurrentLetter = Asc("_")) Then
                    If Not (DotSignAllowed AndAlso CurrentLetter = Asc(".")) Then
                        If Not (MinusSignAllowed AndAlso CurrentLetter = Asc("-")) Then IsAlphaNumeric = 1
                    End If
                End If
            Next

            ' The leading-digit test runs after the character loop and overwrites its result, so
            ' "9a b" returns 2, not 1.
            Dim FirstLetter As Integer = AscW(letters(0))
            If FirstLetter >= Asc("0") AndAlso FirstLetter <= Asc("9") Then IsAlphaNumeric = 2
        End If

    End Function

    ''' <summary>
    ''' Compress a byte array if the compressed data is less than the original size
    ''' </summary>
    ''' <param name="Inbytes">Array to compress</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompressByteArray(ByVal Inbytes() As Byte, Optional ByVal FileName As String = "MyName") As Byte()

        Dim BackupBytes() As Byte = Nothing
        Dim zip As New Zip

        zip.TempDir = TempDirectory

        ' Unlock the component for a fully-functional 30-day trial.
        Dim success As Boolean = zip.UnlockComponent("YOUR_CHILKAT_ZIP_UNLOCK_CODE")
        ' If component is not already unlocked, return original bytes

        If success <> True Then

            ' When unlocking fails the input is returned unchanged and uncompressed, so callers
            ' can receive raw bytes; InflateByteArray likewise returns its input as-is in the same
            ' case.
            zip.Dispose()
            Return Inbytes

        Else

            ' The data becomes a single entry named FileName in an in-memory archive, and the
            ' whole archive is returned whatever its size compared with the input.
            zip.AppendData(FileName, Inbytes)
            BackupBytes = zip.WriteToMemory()

            ' Failure is detected three ways: LastErrorText lacking "Success.", no output, or an
            ' archive under 120 bytes from more than 10000 input bytes; each throws QDAPIException
            ' 30201 with the Chilkat log text after the Zip is disposed.
            If zip.LastErrorText.Contains("Success.") = False OrElse BackupBytes Is Nothing OrElse (Inbytes.Length > 10000 AndAlso BackupBytes.Length < 120) Then
                Dim BackupMessage As String = zip.LastErrorText
                zip.Dispose()
                Throw New QDAPIException(30201, BackupMessage)
            End If

            zip.Dispose()

        End If

        Return BackupBytes

    End Function

    ''' <summary>
    ''' Uncompress a zipped byte array
    ''' </summary>
    ''' <param name="Inbytes">Array to uncompress</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InflateByteArray(ByVal Inbytes() As Byte) As Byte()

        Dim BackupBytes() As Byte = Nothing
        Dim zip As New Zip

        zip.TempDir = TempDirectory
        ' Unlock the component for a fully-functional 30-day trial.
        Dim success As Boolean = zip.UnlockComponent("YOUR_CHILKAT_ZIP_UNLOCK_CODE")

        ' If component is not already unlocked, return original bytes
        If success <> True Then

            zip.Dispose()
            Return Inbytes

        End If

        ' Input that Chilkat cannot open as an archive throws QDAPIException 202 carrying
        ' LastErrorText.
        If zip.OpenFromMemory(Inbytes) = False Then
            Dim BackupMessage As String = zip.LastErrorText
            zip.Dispose()
            Throw New QDAPIException(202, BackupMessage)
        End If

        ' Only the first entry is inflated; any further entries in the archive are ignored.
        BackupBytes = zip.FirstEntry.Inflate

        ' Inflate success is judged from the "Success." text in LastErrorText, as in
        ' CompressByteArray.
        If zip.LastErrorText.Contains("Success.") = False Then
            Dim BackupMessage As String = zip.LastErrorText
            zip.Dispose()
            Throw New QDAPIException(202, BackupMessage)
        End If

        zip.Dispose()
        Return BackupBytes

    End Function

    ''' <summary>
    ''' Get the FileName of a zipped byte array
    ''' </summary>
    ''' <param name="Inbytes">zipped byte array</param>
    ''' <returns>FileName</returns>
    ''' <remarks></remarks>
    Public Function GetFileNameFromZippedByteArray(ByVal Inbytes() As Byte) As String

        Dim zip As New Zip

        zip.TempDir = TempDirectory
        ' Unlock the component for a fully-functional 30-day trial.
        Dim success As Boolean = zip.UnlockComponent("YOUR_CHILKAT_ZIP_UNLOCK_CODE")

        ' If component is not already unlocked, return an empty name
        If success <> True Then

            ' Unlock failure gives an empty name rather than an exception, so an empty result can
            ' also mean the archive was not read.
            zip.Dispose()
            Return ""

        End If

        If zip.OpenFromMemory(Inbytes) = False Then
            Dim BackupMessage As String = zip.LastErrorText
            zip.Dispose()
            Throw New QDAPIException(202, BackupMessage)
        End If

        ' The first entry's name is the result; it is stored in the function value before the Zip
        ' is disposed.
        GetFileNameFromZippedByteArray = zip.FirstEntry.FileName

        zip.Dispose()


    End Function

    ''' <summary>
    ''' Write the filename in a zipped byte array
    ''' </summary>
    ''' <param name="Inbytes">array to update (passed by ref)</param>
    ''' <param name="FileName">New file name</param>
    ''' <remarks></remarks>
    Public Sub WriteFileNameInBlob(ByRef Inbytes() As Byte, ByVal FileName As String)

        Dim zip As New Zip()
        zip.TempDir = TempDirectory
        ' Unlock the component for a fully-functional 30-day trial.
        Dim success As Boolean = zip.UnlockComponent("YOUR_CHILKAT_ZIP_UNLOCK_CODE")

        If success <> True Then
            zip.Dispose()
        End If

        ' A blob that is not a readable archive throws QDAPIException 202 and leaves Inbytes
        ' untouched.
        If zip.OpenFromMemory(Inbytes) = False Then
            Dim BackupMessage As String = zip.LastErrorText
            zip.Dispose()
            Throw New QDAPIException(202, BackupMessage)
        End If

        ' Only the first entry is renamed; its data is written unchanged into the new archive.
        zip.FirstEntry.FileName = FileName

        ' Inbytes is replaced before the checks below, so when QDAPIException 30201 is thrown the
        ' caller's variable already holds the new, possibly Nothing, result.
        Inbytes = zip.WriteToMemory()

        If zip.LastErrorText.Contains("Success.") = False OrElse Inbytes Is Nothing OrElse (Inbytes.Length > 10000 AndAlso Inbytes.Length < 120) Then
            Dim BackupMessage As String = zip.LastErrorText
            zip.Dispose()
            Throw New QDAPIException(30201, BackupMessage)
        End If

        zip.Dispose()


    End Sub

    ''' <summary>
    ''' Round a number to the specified number of decimals
    ''' </summary>
    ''' <param name="Value">Decimal value</param>
    ''' <param name="nbdecimals">Negative = round to nearest dec/ten (-1) /hundred (-2)... Positive = Round at n decimals</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RoundNumber(ByVal Value As Double, ByVal nbdecimals As Integer) As Double

        ' A negative nbdecimals rounds to tens, hundreds and so on by scaling: for -2, 1234.5 /
        ' 100 = 12.345, rounded to 12, times 100 gives 1200.
        If nbdecimals < 0 Then
            Dim adjratio As Double = (10 ^ (-nbdecimals))
            ' Math.Round without a MidpointRounding argument rounds halves to even, so with -2,
            ' 1250 gives 1200 and 1350 gives 1400; the positive branch does the same, 0.125 at 2
            ' decimals giving 0.12.
            RoundNumber = Math.Round((Value / adjratio), 0) * adjratio
        Else
            RoundNumber = Math.Round(Value, nbdecimals)
        End If

    End Function

    ''' <summary>
    ''' Load LOCAL settings and apply clickonce restrictions (if exists)
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function loadSettings(ByVal fileName As String, ByVal type As Type) As QDVSettingsBase
        Dim qdvSettings = QDVSettingsUtility.LoadSettings(fileName, type)
        ' When the loaded object reports IsDefault, the backup copy of the same file is loaded in
        ' its place; enforcement then runs on whichever object was kept.
        If qdvSettings.IsDefault Then
            qdvSettings = QDVSettingsUtility.LoadBackupSettings(fileName, type)
        End If
        EnforceSettingsWithClickOnce(qdvSettings, fileName, type)
        Return qdvSettings
    End Function

    ''' <summary>
    ''' Load LOCAL settings and apply clickonce restrictions (if exists)
    ''' </summary>
    ''' <param name="qdvSettings"></param>
    ''' <param name="fileName"></param>
    ''' <param name="type"></param>
    ''' <remarks>This sub overwrites the object "qdvSettings"</remarks>
    Private Sub EnforceSettingsWithClickOnce(ByRef qdvSettings As QDVSettingsBase, ByVal fileName As String, ByVal type As Type)

        ' Enforcement happens only when clickoncetargets.dat exists in the startup folder and its
        ' first line names that same folder, compared without case; otherwise qdvSettings stays as
        ' loaded.
        If File.Exists(CommonUtility.ApplicationStartupPath & "\" & "clickoncetargets.dat") Then

            Dim sr As StreamReader = Nothing
            Dim clickonceLocation As String = ""
            Dim errorRaised As Boolean = False

            ' Any error while reading the target file only sets errorRaised, which skips
            ' enforcement; the reader is closed in Finally either way.
            Try

                sr = New StreamReader(CommonUtility.ApplicationStartupPath & "\" & "clickoncetargets.dat")
                clickonceLocation = sr.ReadLine()

            Catch

                errorRaised = True

            Finally

                If Not IsNothing(sr) Then sr.Close()

            End Try

            If errorRaised = False AndAlso clickonceLocation IsNot Nothing AndAlso clickonceLocation.ToLower = CommonUtility.ApplicationStartupPath.ToLower Then

                Dim clickOnceEnforcing As mdlClickOnceStuff.ServerSettings = mdlClickOnceStuff.DeserializeClickOnceEnforcing()

                ' When mdlClickOnceStuff returns no enforcement data, nothing is changed.
                If Not IsNothing(clickOnceEnforcing) Then

                    Dim localsectionName As String = ""
                    Dim qdvSettingsClickOnce As QDVSettingsBase = Nothing

                    ' The local file name, matched without case, picks both the section name used
                    ' in item keys and the matching enforce .dat file; any other file name leaves
                    ' the settings untouched.
                    Select Case Path.GetFileName(fileName).ToLower
                        Case "QDVSettings.xml".ToLower
                            localsectionName = "General"
                            If File.Exists(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettings.dat") Then qdvSettingsClickOnce = QDVSettingsUtility.LoadSettings(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettings.dat", type)
                        Case "QDVSettingsMain.xml".ToLower
                            localsectionName = "Estimation module"
                            If File.Exists(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettingsMain.dat") Then qdvSettingsClickOnce = QDVSettingsUtility.LoadSettings(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettingsMain.dat", type)
                        Case "QDVSettingsConverter.xml".ToLower
                            localsectionName = "Converter module"
                            If File.Exists(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettingsConverter.dat") Then qdvSettingsClickOnce = QDVSettingsUtility.LoadSettings(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettingsConverter.dat", type)
                        Case "QDVSettingsManagement.xml".ToLower
                            localsectionName = "Management module"
                            If File.Exists(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettingsManagement.dat") Then qdvSettingsClickOnce = QDVSettingsUtility.LoadSettings(CommonUtility.ApplicationStartupPath & "\" & "enforceQDVsettingsManagement.dat", type)
                        Case Else
                            qdvSettingsClickOnce = Nothing
                            Exit Sub
                    End Select

                    ' A missing or default enforcement file ends the method before any module flag
                    ' or registry value is written.
                    If qdvSettingsClickOnce Is Nothing OrElse qdvSettingsClickOnce.IsDefault Then qdvSettingsClickOnce = Nothing : Exit Sub

                    ' From here on the four ClickOnce flags in mdlClickOnceStuff and the
                    ' FromServerOnly registry value are set even if no item below applies to this
                    ' section.
                    mdlClickOnceStuff.BlockLicenseSettings = clickOnceEnforcing.BlockLicenseSettings
                    mdlClickOnceStuff.EnableClickOnce = clickOnceEnforcing.EnableClickOnce
                    mdlClickOnceStuff.MakeNameTelephoneMandatory = clickOnceEnforcing.MakeNameTelephoneMandatory
                    mdlClickOnceStuff.TypeOfLicense = clickOnceEnforcing.TypeOfLicense

                    ' FromServerOnly is written as a DWORD: 1 for an estimator license, 2 for
                    ' admin, 0 for any other type.
                    Select Case mdlClickOnceStuff.TypeOfLicense
                        Case mdlClickOnceStuff.License.ESTIMATOR
                            AccessRegistry.WriteAKey("FromServerOnly", 1, AccessRegistry.DataType.REG_DWORD)
                        Case mdlClickOnceStuff.License.ADMIN
                            AccessRegistry.WriteAKey("FromServerOnly", 2, AccessRegistry.DataType.REG_DWORD)
                        Case Else
                            AccessRegistry.WriteAKey("FromServerOnly", 0, AccessRegistry.DataType.REG_DWORD)
                    End Select

                    ' The first pass only decides whether any checked item applies to this
                    ' section, so the casts and copying below run only when needed.
                    Dim clickonceEnforcingExists = False

                    ' Each item must carry "{#}[CHECKED]" and is split on the literal text "\~",
                    ' whose first part must be the section name. Two shapes qualify: a plain field
                    ' as exactly two parts, such as "General\~SomeField{#}[CHECKED]", outside the
                    ' four list names; or an entry of DataPaths, QuickAccessControls,
                    ' ListOfMasterEstimates or AdditionalFeatures whose last part starts with
                    ' "string".
                    For Each programItem In clickOnceEnforcing.CheckedXMLItems
                        If programItem.Contains("{#}[CHECKED]") Then
                            Dim programItemArray = Split(programItem, "\~")
                            If programItemArray.Length > 1 AndAlso programItemArray(0).ToLower = localsectionName.ToLower Then
                                Dim programItemSettings = programItemArray(UBound(programItemArray)).Replace("{#}[CHECKED]", "").Trim()
                                If UBound(programItemArray) = 1 AndAlso programItem.Contains("\~DataPaths\~") = False AndAlso programItem.Contains("\~QuickAccessControls\~") = False AndAlso programItem.Contains("\~ListOfMasterEstimates\~") = False AndAlso programItem.Contains("\~AdditionalFeatures\~") = False Then
                                    clickonceEnforcingExists = True
                                    Exit For
                                ElseIf programItemArray(UBound(programItemArray)).StartsWith("string") AndAlso (programItem.Contains("\~DataPaths\~") Or programItem.Contains("\~QuickAccessControls\~") Or programItem.Contains("\~ListOfMasterEstimates\~") Or programItem.Contains("\~AdditionalFeatures\~")) Then
                                    clickonceEnforcingExists = True
                                    Exit For
                                End If
                            End If
                        End If
                    Next

                    If clickonceEnforcingExists Then

                        ' Both objects are cast to the concrete settings class for the file so the
                        ' fields named in items can be reached; members such as DataPaths are then
                        ' resolved at run time through the Object variables.
                        Dim clickOnceEnforcingDataConverted As Object = Nothing
                        Dim localDataConverted As Object = qdvSettings
                        Select Case Path.GetFileName(fileName).ToLower
                            Case "QDVSettings.xml".ToLower
                                clickOnceEnforcingDataConverted = CType(qdvSettingsClickOnce, QDVSettingsCommon)
                                localDataConverted = CType(qdvSettings, QDVSettingsCommon)
                            Case "QDVSettingsMain.xml".ToLower
                                clickOnceEnforcingDataConverted = CType(qdvSettingsClickOnce, QDVSettingsMain)
                                localDataConverted = CType(qdvSettings, QDVSettingsMain)
                            Case "QDVSettingsConverter.xml".ToLower
                                clickOnceEnforcingDataConverted = CType(qdvSettingsClickOnce, QDVSettingsConverter)
                                localDataConverted = CType(qdvSettings, QDVSettingsConverter)
                            Case "QDVSettingsManagement.xml".ToLower
                                clickOnceEnforcingDataConverted = CType(qdvSettingsClickOnce, QDVSettingsManagement)
                                localDataConverted = CType(qdvSettings, QDVSettingsManagement)
                        End Select

                        For Each programItem In clickOnceEnforcing.CheckedXMLItems
                            If programItem.Contains("{#}[CHECKED]") Then
                                Dim programItemArray = Split(programItem, "\~")
                                If programItemArray.Length > 1 AndAlso programItemArray(0).ToLower = localsectionName.ToLower Then
                                    Dim programItemSettings = programItemArray(UBound(programItemArray)).Replace("{#}[CHECKED]", "").Trim()
                                    If UBound(programItemArray) = 1 AndAlso programItem.Contains("\~DataPaths\~") = False AndAlso programItem.Contains("\~QuickAccessControls\~") = False AndAlso programItem.Contains("\~ListOfMasterEstimates\~") = False AndAlso programItem.Contains("\~AdditionalFeatures\~") = False Then
                                        ' The enforced value is read from the enforcement object
                                        ' by field name and written to the same field of the local
                                        ' object; a string equal to "#[ERRORMET]#" is not copied,
                                        ' any other value is.
                                        Dim value As Object = GetFieldValueInAnyObject(clickOnceEnforcingDataConverted, programItemSettings)
                                        If value.GetType.ToString = "System.String" Then
                                            If value.ToString <> "#[ERRORMET]#" Then SetFieldValueInAnyObject(localDataConverted, programItemSettings, value)
                                        Else
                                            SetFieldValueInAnyObject(localDataConverted, programItemSettings, value)
                                        End If
                                    ElseIf programItemArray(UBound(programItemArray)).StartsWith("string") AndAlso (programItem.Contains("\~DataPaths\~") Or programItem.Contains("\~QuickAccessControls\~") Or programItem.Contains("\~ListOfMasterEstimates\~") Or programItem.Contains("\~AdditionalFeatures\~")) Then
                                        If programItem.Contains("\~DataPaths\~") Then
                                            If IsNothing(clickOnceEnforcingDataConverted.DataPaths) = False Then
                                                ' The last three characters of the token convert to
                                                ' a 1-based position, so "string003" selects element
                                                ' 2; an ending that is not numeric makes the
                                                ' implicit conversion throw.
                                                Dim index As Integer = programItemSettings.Substring(programItemSettings.Length - 3, 3)
                                                Dim value As String = ""
                                                ' DataPaths entries overwrite the local value at the
                                                ' same position, and only when both arrays are long
                                                ' enough; no element is added.
                                                If UBound(clickOnceEnforcingDataConverted.DataPaths) >= index - 1 Then
                                                    value = clickOnceEnforcingDataConverted.DataPaths(index - 1)
                                                    If UBound(localDataConverted.DataPaths) >= index - 1 Then
                                                        localDataConverted.DataPaths(index - 1) = value
                                                    End If
                                                End If
                                            End If
                                        ElseIf programItem.Contains("\~QuickAccessControls\~") Then
                                            If IsNothing(clickOnceEnforcingDataConverted.QuickAccessControls) = False Then
                                                Dim index As Integer = programItemSettings.Substring(programItemSettings.Length - 3, 3)
                                                Dim value As String = ""
                                                ' For this and the two following lists the enforced
                                                ' value is appended when the local list lacks it;
                                                ' nothing is replaced or removed, so extra local
                                                ' entries stay.
                                                If clickOnceEnforcingDataConverted.QuickAccessControls.count - 1 >= index - 1 Then
                                                    value = clickOnceEnforcingDataConverted.QuickAccessControls(index - 1)
                                                    If localDataConverted.QuickAccessControls.contains(value) = False Then localDataConverted.QuickAccessControls.add(value)
                                                End If
                                            End If
                                        ElseIf programItem.Contains("\~ListOfMasterEstimates\~") Then
                                            If IsNothing(clickOnceEnforcingDataConverted.ListOfMasterEstimates) = False Then
                                                Dim index As Integer = programItemSettings.Substring(programItemSettings.Length - 3, 3)
                                                Dim value As String = ""
                                                If clickOnceEnforcingDataConverted.ListOfMasterEstimates.count - 1 >= index - 1 Then
                                                    value = clickOnceEnforcingDataConverted.ListOfMasterEstimates(index - 1)
                                                    If localDataConverted.ListOfMasterEstimates.contains(value) = False Then localDataConverted.ListOfMasterEstimates.add(value)
                                                End If
                                            End If
                                        ElseIf programItem.Contains("\~AdditionalFeatures\~") Then
                                            If IsNothing(clickOnceEnforcingDataConverted.AdditionalFeatures) = False Then
                                                Dim index As Integer = programItemSettings.Substring(programItemSettings.Length - 3, 3)
                                                Dim value As String = ""
                                                If clickOnceEnforcingDataConverted.AdditionalFeatures.count - 1 >= index - 1 Then
                                                    value = clickOnceEnforcingDataConverted.AdditionalFeatures(index - 1)
                                                    If localDataConverted.AdditionalFeatures.contains(value) = False Then localDataConverted.AdditionalFeatures.add(value)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' The converted local object goes back through the ByRef parameter, so the
                        ' caller of loadSettings receives the settings with enforced values.
                        qdvSettings = CType(localDataConverted, QDVSettingsBase)
                    End If
                End If

            End If


        End If
    End Sub


#End Region

End Class
End Namespace

Imports System.Windows.Forms
Imports LorsaTro.Common


Imports My

Namespace QDAPI.QDVSplashScreen
Public Class SplashForm


    Public Sub New(ByVal qdvModule As CommonFunctions.EQDVModule)

        ' Cet appel est nécessaire pour le concepteur.
        InitializeComponent()

        '------------------------------------------------------------------------
        ' Set the splash screen to orange if this is the Converter...

        Dim Path As String = CommonUtility.ApplicationStartupPath() & "\"
        ' Each module sets its own title. A matching JPEG in the startup folder replaces the
        ' background and shows the "powered by" picture. Main keeps the designer background when
        ' no such file exists, and any other module keeps the designer title and background.
        Select Case qdvModule
            Case CommonFunctions.EQDVModule.Main
                Me.Label3.Text = My.Resources.Resources.Splash_Screen_Title_Main
                If System.IO.File.Exists(Path & "CustomSplashScreenMain.jpg") Then
                    ' A Bitmap loaded from a path keeps the file open while the image lives, so
                    ' a copy is used and the loaded one is released, leaving the JPEG unlocked.
                    Dim myBM As Bitmap
                    Using fileBM As New Bitmap(Path & "CustomSplashScreenMain.jpg")
                        myBM = New Bitmap(fileBM)
                    End Using
                    Me.BackgroundImage = myBM
                    PictureBoxPoweredByQDV.Visible = True
                End If
            Case CommonFunctions.EQDVModule.Converter
                Me.Label3.Text = My.Resources.Resources.Splash_Screen_Title_Converter
                If System.IO.File.Exists(Path & "CustomSplashScreenConverter.jpg") Then
                    Dim myBM As New Bitmap(Path & "CustomSplashScreenConverter.jpg")
                    Me.BackgroundImage = myBM
                    PictureBoxPoweredByQDV.Visible = True
                Else
                    Me.BackgroundImage = My.Resources.Splash_Screen_Orange
                End If
            Case CommonFunctions.EQDVModule.Management
                Me.Label3.Text = My.Resources.Resources.Splash_Screen_Title_ManagementTools
                If System.IO.File.Exists(Path & "CustomSplashScreenManagement.jpg") Then
                    Dim myBM As New Bitmap(Path & "CustomSplashScreenManagement.jpg")
                    Me.BackgroundImage = myBM
                    PictureBoxPoweredByQDV.Visible = True
                Else
                    Me.BackgroundImage = My.Resources.Splash_Screen_Purple
                End If
            Case CommonFunctions.EQDVModule.Browser
                Me.Label3.Text = My.Resources.Resources.Splash_Screen_Title_Browser
                If System.IO.File.Exists(Path & "CustomSplashScreenBrowser.jpg") Then
                    Dim myBM As New Bitmap(Path & "CustomSplashScreenBrowser.jpg")
                    Me.BackgroundImage = myBM
                    PictureBoxPoweredByQDV.Visible = True
                Else
                    Me.BackgroundImage = My.Resources.Splash_Screen_Green
                End If
        End Select

        '------------------------------------------------------------------------


        Dim bConnectFromServerOnly As Boolean = False
        Dim tmpConnect As Object = Nothing

        '------------------------------------------------------------------------
        ' Read whether the connection must be made with a central server only
        '------------------------------------------------------------------------

        tmpConnect = CommonUtility.AccessRegistry.ReadAKey("FromServerOnly")
        If Not IsNothing(tmpConnect) Then

            ' Only the value 1 forces server-only. Any other value, or a missing key, leaves a
            ' local connection allowed.
            If CInt(tmpConnect) = 1 Then
                '1 means, OK: connect with a central server only
                bConnectFromServerOnly = True
            ElseIf CInt(tmpConnect) = 2 Then
                ' 2 means: OK: Connect with a local file
                bConnectFromServerOnly = False
            Else
                bConnectFromServerOnly = False
            End If

        End If

        '------------------------------------------------------------------------
        ' Let's determine the type of connection we should make...
        ' We have to make sure, if no file has been selected by the administrator, that the user does not choose the "Connect with a server" option.

        Dim localserver As String
        Dim bIsForced As Boolean = False
        ' An address forced by the administrator wins over the user's registry address. Only when
        ' it is flagged as forced does it also switch to server-only.
        localserver = LicenseVersion.ReadForcedLicenseAddressByAdmin(bIsForced)
        If localserver = "" Then
            localserver = LicenseVersion.GetSelectedDataFromRegistry("ServerAddress").Trim
        Else
            ' If an administrator forced the ServerAddress, the connection is made with the server only
            If bIsForced = True Then
                bConnectFromServerOnly = True
            End If
        End If

        ' Check forced parameter in the license
        If LicenseVersion.ReadForcedCorporateByAdmin = True Then
            ' This check comes after the registry and address checks, so a corporate setting
            ' forced in the license re-enables the local path whatever they decided.
            bConnectFromServerOnly = False
        End If

        ' The corporate logo and company name are shown only when a local connection is allowed.
        If Not bConnectFromServerOnly Then

            '------------------------------------------------------------------------
            ' Determine if there is a Corporate License present on the disc
            ' If yes, the read it and check the limit date.
            ' If all is OK, then read the logo and display it...
            '------------------------------------------------------------------------

            Dim CorporateFile As String = ""

            ' First look if there is a file in the ApplicationPath
            Dim strAppData = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\QDV\"

            ' The application folder is checked before AppData. Any other result leaves
            ' CorporateFile empty, so no logo is shown.
            Select Case LicenseVersion.IsCorporateLicenseInstalled(strAppData, False)

                ' If the file is present -> Get the name of the file
                Case LicenseVersion.CorporateLicenseInstalled.True_ApplicationFolder
                    CorporateFile = CommonUtility.ApplicationStartupPath() & "\CorporateLic.license"

                    ' If the file is not present in the ApplicationPath, look in the AppData folder
                    ' If the file is present -> Get the name of the file
                Case LicenseVersion.CorporateLicenseInstalled.True_AppDataFolder
                    CorporateFile = strAppData & "CorporateLic.license"

            End Select

            If Not CorporateFile = "" Then
                Dim CorpoLic As LicenseVersion.CorporateLicense = Nothing
                Dim CorporateLogoFileName As String = ""
                CorpoLic = LicenseVersion.GetCorporateLicenseFromFile(CorporateLogoFileName, CorporateFile, False)

                ' Check if the file is free of any specification... apart that it has to be "corporate"
                If Not IsNothing(CorpoLic) Then
                    ' Check validity
                    If Date.UtcNow <= CorpoLic.LimitDate Then
                        ' -- Prepare for Logo of company and associate -- 
                        Label1.Top = 7
                        Label1.Left = 7
                        Label1.TextAlign = ContentAlignment.MiddleLeft
                        ' Only the height follows the logo. The width stays as designed, and
                        ' SizeMode Normal draws from the top-left corner, clipping a wider logo.
                        PictureBoxLogoCompany.Height = CorpoLic.Logo.Height
                        ' Keeps the logo's bottom edge fixed inside a 150-pixel area. For example,
                        ' an 100-pixel logo moves down by 50 pixels, and one taller than 150 moves
                        ' up.
                        PictureBoxLogoCompany.Top = PictureBoxLogoCompany.Top + (150 - PictureBoxLogoCompany.Height)
                        PictureBoxLogoCompany.Image = CorpoLic.Logo
                        PictureBoxLogoCompany.SizeMode = PictureBoxSizeMode.Normal
                        PictureBoxLogoCompany.Visible = True
                        LabelCompany.Text = CorpoLic.CompanyName
                        LabelCompany.Visible = True
                        LabelForExclusiveUseOf.Visible = True
                    End If
                End If
            End If
        End If
        '------------------------------------------------------------------------

        Select Case LicenseVersion.WhichVersion
            ' Any edition not listed here is shown as Enterprise.
            Case LicenseVersion.QDV7Versions.SmallBusiness
                Me.Label4.Text = "Small Business Edition"
            Case LicenseVersion.QDV7Versions.Ultimate
                Me.Label4.Text = "Ultimate Edition"
            Case LicenseVersion.QDV7Versions.Free
                Me.Label4.Text = "Free Edition"
            Case Else
                Me.Label4.Text = "Enterprise Edition"
        End Select

        Dim FullVersion As String = LicenseVersion.FullVersionAsText

        ' IntPtr.Size tells whether this process runs as 64-bit, not whether the operating system
        ' is 64-bit.
        If IntPtr.Size = 8 Then
            'Do x64 specific config and init code   
            Me.Label1.Text = String.Format(My.Resources.Version64bits, FullVersion)
        Else
            'Do x86 specific config and init code   
            Me.Label1.Text = String.Format(My.Resources.Version32bits, FullVersion)
        End If

        ' The size is set last, so it overrides the size from the resources.
        Me.Width = 482
        Me.Height = 342
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Handlers run in the base call before Cancel is set, so they cannot undo it. Form.Close
        ' called from code is also reported as UserClosing, so it is cancelled too.
        MyBase.OnFormClosing(e)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub


    Private Sub LinkLabel1_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        CommonUtility.WhatsNewClicked()

    End Sub


End Class
End Namespace

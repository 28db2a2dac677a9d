Imports PM

''' <summary>
''' The start of the main program: from MyApplication's pieces to the connected main window.
''' </summary>
<Collection("MainForm")>
Public Class StartTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
    End Sub

    <Fact>
    Public Sub Shown_ConnectsThroughTheLogOnDialog_OnTheProfileOfTheConnectDialog_AndLoadsTheProjects()
        _fx.ShowConnected()

        ' The settings that the Connect dialog's OK stored encrypted load decrypted once.
        Assert.Equal("127.0.0.1", Crypto.DecryptData(MainModule.PMapp.AppSettings.ConnectionConfig.Remote_Address))
        Assert.Equal("pm_test", Crypto.DecryptData(MainModule.PMapp.AppSettings.ConnectionConfig.Remote_Database))
        Assert.True(MainModule.CurrentUser.IsAuthenticated)
        Assert.True(MainModule.UserSettings.ConnectRemember)
        Assert.True(_fx.Form.BackstageViewButtonDisconnect.Enabled)
        Assert.False(_fx.Form.BackstageViewButtonConnect.Enabled)
        Assert.Equal(New String() {"P-0001", "P-0002", "P-0003"}, _fx.LoadedAtStart)
        Assert.NotEqual(-1, _fx.Form.CurrentProjectID)
        ' The detail sheet below the grid keeps the height its resources give it.
        Assert.True(_fx.DetailHeightAtStart > 200)
    End Sub

    <Fact>
    Public Sub Connect_WithAWrongPasswordOrAnUnknownLogin_IsRefused_AndNotRemembered()
        _fx.ShowConnected()
        Try
            For Each logon As String() In {New String() {"admin", "wrong"}, New String() {"nobody", MainFormFixture.AdminPassword}}
                MainModule.UserSettings.ConnectRemember = True
                MainModule.UserSettings.ConnectLogin = logon(0)
                MainModule.UserSettings.ConnectPassword = Crypto.EncryptData(logon(1))
                MainFormFixture.Messages.Clear()
                Assert.False(_fx.Form.Connect())
                Assert.Equal("Not allowed", MainFormFixture.Messages.Single())
                Assert.False(MainModule.CurrentUser.IsAuthenticated)
                Assert.False(MainModule.UserSettings.ConnectRemember)
            Next
        Finally
            MainModule.UserSettings.ConnectRemember = True
            MainModule.UserSettings.ConnectLogin = "admin"
            MainModule.UserSettings.ConnectPassword = Crypto.EncryptData(MainFormFixture.AdminPassword)
            ' Connected again, as the administrator (whose logon stays taken for 2 minutes).
            MainFormFixture.Query("UPDATE users SET last_batch = NULL")
            Assert.True(_fx.Form.Connect())
        End Try
    End Sub
End Class

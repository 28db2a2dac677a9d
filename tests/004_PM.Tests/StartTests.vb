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
    Public Sub Shown_ConnectsWithTheRememberedLogon_AndLoadsTheProjects()
        _fx.ShowConnected()

        Assert.True(MainModule.CurrentUser.IsAuthenticated)
        Assert.True(_fx.Form.BackstageViewButtonDisconnect.Enabled)
        Assert.False(_fx.Form.BackstageViewButtonConnect.Enabled)
        Assert.Equal(New String() {"P-0001", "P-0002", "P-0003"}, _fx.LoadedAtStart)
        Assert.NotEqual(-1, _fx.Form.CurrentProjectID)
        ' The detail sheet below the grid keeps the height its resources give it.
        Assert.True(_fx.DetailHeightAtStart > 200)
    End Sub

    <Fact>
    Public Sub Connect_WithAWrongPassword_IsRefused()
        _fx.ShowConnected()
        MainModule.UserSettings.ConnectPassword = Crypto.EncryptData("wrong")
        Try
            Assert.False(_fx.Form.Connect())
            Assert.False(MainModule.CurrentUser.IsAuthenticated)
        Finally
            MainModule.UserSettings.ConnectPassword = Crypto.EncryptData(MainFormFixture.AdminPassword)
        End Try
    End Sub
End Class

Imports Npgsql
Imports PM

''' <summary>
''' Starts of their own. The start-up upgrade: a customization published in the database (upgrade
''' 1003), or at the remote link that its row names, is downloaded, unzipped into the profile and
''' loaded before the main window is made. The template's settings that the connection reads.
''' </summary>
Public Class UpgradeTests

    ''' <summary>
    ''' The profile's template with a newer company version, zipped and published as upgrade 1003:
    ''' in the row itself, or at the remote link that the row names.
    ''' </summary>
    Private Shared Sub PublishCustomization(atRemoteLink As Boolean)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pm_upgrade_004")
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook(MainModule.PMapp.TemplateFileName)
        wbk.Worksheets("General Settings").Cells(10, 2).Value = 1.5
        wbk.SaveAs(Path.Combine(dir, "TEMPLATE.xlsx"), SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        wbk.Close()
        Dim zip As String = Path.Combine(dir, "custom.zip")
        Assert.True(ZipUtility.NewZip(zip, {"TEMPLATE.xlsx"}, dir, Nothing, CL_Method.Deflated))
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=pm;Password=pm;Database=pm_test"), cmd As New NpgsqlCommand("INSERT INTO upgrade (id, version, remotelink, application) VALUES (1003, '1.50', @link, @zip)", cn)
            cmd.Parameters.AddWithValue("link", If(atRemoteLink, New Uri(zip).AbsoluteUri, ""))
            cmd.Parameters.AddWithValue("zip", If(atRemoteLink, CObj(DBNull.Value), File.ReadAllBytes(zip)))
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
        ' The download dialog asks whether to apply the upgrade.
        MainFormFixture.AnswerYes = True
    End Sub

    ''' <summary>
    ''' A start of its own: before runs on the new profile and database, then checks on the started program.
    ''' </summary>
    Private Shared Sub OwnStart(before As Action, checks As Action(Of MainFormFixture))
        MainFormFixture.BeforeStart = before
        MainFormFixture.Messages.Clear()
        Dim fx As MainFormFixture = Nothing
        Try
            fx = New MainFormFixture()
            checks(fx)
        Finally
            MainFormFixture.BeforeStart = Nothing
            MainFormFixture.AnswerYes = False
            If fx IsNot Nothing Then
                fx.Dispose()
                ' The commands are shared: the closed window no longer answers them.
                For Each f As Reflection.FieldInfo In GetType(ApplicationCommands).GetFields()
                    Dim executed As Reflection.FieldInfo = GetType(Elegant.Ui.Command).GetField("Executed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    Dim handlers As [Delegate] = CType(executed.GetValue(f.GetValue(Nothing)), [Delegate])
                    For Each h As [Delegate] In If(handlers?.GetInvocationList(), {})
                        If h.Target Is fx.Form Then handlers = [Delegate].Remove(handlers, h)
                    Next
                    executed.SetValue(f.GetValue(Nothing), handlers)
                Next
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Starts on the published customization, and checks that the template it holds is loaded.
    ''' </summary>
    Private Shared Sub StartInstalls(atRemoteLink As Boolean)
        OwnStart(Sub() PublishCustomization(atRemoteLink),
                 Sub(fx)
                     Assert.Contains("Apply update", MainFormFixture.Messages)
                     Assert.Equal("1.50", MainModule.PMapp.GetCompanyPMVersion())
                     Assert.Equal(1.5, CDbl(MainModule.cfgWBook.Worksheets("General Settings").Cells(10, 2).Value))
                 End Sub)
    End Sub

    <Fact>
    Public Sub Start_InstallsTheCustomizationPublishedInTheDatabase()
        StartInstalls(False)
    End Sub

    <Fact>
    Public Sub Start_InstallsTheCustomizationAtTheRemoteLinkOfItsRow()
        StartInstalls(True)
    End Sub

    <Fact>
    Public Sub Connect_WithTheQdvFunctionsOfTheTemplateDisabled_HidesTheEstimateButton()
        OwnStart(Sub() MainFormFixture.Query("UPDATE settings SET variablevalue = 1 WHERE variablename = 'HIDEQDVESTIMATEBUTTONS'"),
                 Sub(fx)
                     fx.ShowConnected()
                     Assert.True(MainModule.CurrentUser.IsAuthenticated)
                     Assert.False(fx.Form.MNUQDV.Visible)
                     Assert.False(fx.Form.MNUQDV.Enabled)
                 End Sub)
    End Sub
End Class

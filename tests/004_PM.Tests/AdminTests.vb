Imports PM

''' <summary>
''' The admin tab of the main window: configuration (numbering rules, document settings), users and
''' reports windows, passwords and the published customisation.
''' </summary>
<Collection("MainForm")>
Public Class AdminTests

    ''' <summary>
    ''' Tests in the "MainForm" collection share one fixture and one main window, and xUnit runs
    ''' them one after another.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub Configuration_NumberingRules_AreStoredInTheRulesTable()
        ' The current numbering values are kept so that Finally can restore both the objects in
        ' memory and the database rows.
        Dim length As Integer = MainModule.PMapp.PMNumber.GLB_NumberLen
        Dim statusModify As PMApplication.ModifyNumberOption = MainModule.PMapp.GLB_StatusModify
        Try
            ' The menu click opens the modal Admin dialog, and the steps run while it is open.
            ModalWindow.WhileOpen(Of Admin)(Sub() MainFormFixture.Click(_fx.Form.MNUConfiguration),
                Sub(dlg)
                    ' Index 5 is saved as a length of 6, as the asserts below show.
                    dlg.cmbNumberLen.SelectedIndex = 5
                    dlg.rbNum1.Checked = True
                    dlg.btnNumApply.PerformClick()
                    ' Apply turns itself off after a successful save; when the rules are refused
                    ' it stays on.
                    Assert.False(dlg.btnNumApply.Enabled)
                End Sub)
            Assert.Equal(6, CInt(MainFormFixture.Query("SELECT longnumber FROM rules WHERE internalindex = 1")))
            ' Choosing rbNum1 stores the allProjects option under STATUSMODIFY.
            Assert.Equal(CDbl(PMApplication.ModifyNumberOption.allProjects), CDbl(MainFormFixture.Query("SELECT variablevalue FROM settings WHERE variablename = 'STATUSMODIFY'")))
            Assert.Equal(6, MainModule.PMapp.PMNumber.GLB_NumberLen)
        Finally
            MainModule.PMapp.PMNumber.GLB_NumberLen = length
            MainModule.PMapp.GLB_StatusModify = statusModify
            ' The rules UPDATE has no WHERE clause, so every rules row gets the saved length back.
            MainFormFixture.Query($"UPDATE rules SET longnumber = {length}; UPDATE settings SET variablevalue = {CInt(statusModify)} WHERE variablename = 'STATUSMODIFY'")
        End Try
    End Sub

    <Fact>
    Public Sub Configuration_FixedTextPrefix_StartsTheNumberOfANewProject()
        Dim number As ProMoPlus.Apps.PMNumber = MainModule.PMapp.PMNumber
        Dim prefix As String = number.GLB_Prefix, fixedText As String = number.GLB_FixedText
        Try
            ModalWindow.WhileOpen(Of Admin)(Sub() MainFormFixture.Click(_fx.Form.MNUConfiguration),
                Sub(dlg)
                    ' The prefix items are objects that carry a public Name field, read through
                    ' reflection to pick the FixedText entry.
                    dlg.cmbPrefix.SelectedItem = dlg.cmbPrefix.Items.Cast(Of Object).First(Function(i) CStr(i.GetType().GetField("Name").GetValue(i)) = "FixedText")
                    dlg.txtFixedTextPrefix.Text = "PR"
                    dlg.btnNumApply.PerformClick()
                End Sub)
            MainFormFixture.Click(_fx.Form.btnAdd)
            ' The project gets a title before it is applied.
            MainModule.PMDesc.GetPMControldByName("TEXTBOX_TITLE").AddValue("Pier", "Pier")
            MainFormFixture.Click(_fx.Form.btnApply)
            ' The new number is the fixed text, a dash and four digits.
            Assert.Matches("^PR-\d{4}$", _fx.Form.CurrentProjectNumber)
        Finally
            number.GLB_Prefix = prefix
            number.GLB_FixedText = fixedText
            MainFormFixture.Query($"UPDATE rules SET prefix = '{prefix}', fixedtext = '{fixedText}'")
        End Try
    End Sub

    <Fact>
    Public Sub Configuration_NumberLongerThanItsColumn_IsRefused()
        Dim before As Object = MainFormFixture.Query("SELECT longprefix FROM rules WHERE internalindex = 1")
        MainFormFixture.Messages.Clear()
        ModalWindow.WhileOpen(Of Admin)(Sub() MainFormFixture.Click(_fx.Form.MNUConfiguration),
            Sub(dlg)
                ' Every part is set to its last choice and every length to index 9, which makes
                ' the number longer than its column.
                For Each part As ComboBox In {dlg.cmbPrefix, dlg.cmbNext1, dlg.cmbNext2, dlg.cmbSuffix}
                    part.SelectedIndex = part.Items.Count - 1
                Next
                For Each len As ComboBox In {dlg.cmbPrefixLen, dlg.cmbNext1Len, dlg.cmbNext2Len, dlg.cmbSuffixLen, dlg.cmbNumberLen}
                    len.SelectedIndex = 9
                Next
                dlg.btnNumApply.PerformClick()
                ' The refusal leaves Apply enabled, shows one message and leaves the rules row as
                ' it was.
                Assert.True(dlg.btnNumApply.Enabled)
            End Sub)
        Assert.StartsWith("The number parts are 50 + 4 characters long", MainFormFixture.Messages.Single())
        Assert.Equal(before, MainFormFixture.Query("SELECT longprefix FROM rules WHERE internalindex = 1"))
    End Sub

    <Fact>
    Public Sub Configuration_DocumentSettings_AreStored()
        ModalWindow.WhileOpen(Of Admin)(Sub() MainFormFixture.Click(_fx.Form.MNUConfiguration),
            Sub(dlg)
                dlg.TabControl1.SelectedTab = dlg.tabParametres
                ' rbParamDoc is stored as DOCSORLINKS 2, and the comma-separated extensions are
                ' stored separated by semicolons and loaded as an array.
                dlg.rbParamDoc.Checked = True
                dlg.txtAllowedExtensions.Text = "pdf,txt"
                dlg.nupMaxFileSize.Value = 20
                MainFormFixture.Click(dlg.btnParamApply)
            End Sub)
        Assert.Equal(2.0, CDbl(MainFormFixture.Query("SELECT variablevalue FROM settings WHERE variablename = 'DOCSORLINKS'")))
        Assert.Equal("pdf;txt", CStr(MainFormFixture.Query("SELECT variabletext FROM settings WHERE variablename = 'DOC_ALLOWED_EXTENSIONS'")))
        Assert.Equal(20.0, CDbl(MainFormFixture.Query("SELECT variablevalue FROM settings WHERE variablename = 'DOC_MAX_ZIP_FILESIZE'")))
        Assert.Equal({"pdf", "txt"}, MainModule.PMapp.GLB_DOC_ALLOWED_EXTENSIONS)
        ' This second pass puts back the links-and-documents mode, the earlier extension list and
        ' the 10 size for later tests; it asserts nothing.
        ModalWindow.WhileOpen(Of Admin)(Sub() MainFormFixture.Click(_fx.Form.MNUConfiguration),
            Sub(dlg)
                dlg.TabControl1.SelectedTab = dlg.tabParametres
                dlg.rbParamLienDoc.Checked = True
                dlg.txtAllowedExtensions.Text = "xls*;doc*;pdf;txt"
                dlg.nupMaxFileSize.Value = 10
                MainFormFixture.Click(dlg.btnParamApply)
            End Sub)
    End Sub

    <Fact>
    Public Sub UsersButton_OpensTheUsersList()
        Dim rows As DataView = Nothing
        ' The list window's grid is bound to a DataView, which is read while the window is open.
        ModalWindow.WhileOpen(Of ListTable)(Sub() MainFormFixture.Click(_fx.Form.MNUUsers), Sub(lt) rows = CType(lt.dgList.DataSource, DataView))
        Assert.Contains(rows.Cast(Of DataRowView), Function(r) r.Row.ItemArray.Contains("admin"))
    End Sub

    <Fact>
    Public Sub ReportsButton_ListsTheSharedReports_WithoutTheBuiltInOnes()
        ' A shared report row is added; the list shows only it and no built-in report, and its
        ' name appears in the FieldsDisplayed column.
        MainFormFixture.Query("INSERT INTO xlreports (number, reportname, reportchunk, document_type, whoown) VALUES ('R-1', 'Shared.xlsx', 1, 2, '')")
        Try
            Dim names As String() = Nothing
            ModalWindow.WhileOpen(Of ListTable)(Sub() MainFormFixture.Click(_fx.Form.MNUReports),
                Sub(lt) names = CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CStr(r("FieldsDisplayed"))).ToArray())
            Assert.Equal({"Shared.xlsx"}, names)
        Finally
            MainFormFixture.Query("DELETE FROM xlreports WHERE number = 'R-1'")
        End Try
    End Sub

    <Fact>
    Public Sub Password_Changed_IsStoredEncrypted_AndRemembered()
        Try
            ModalWindow.WhileOpen(Of PasswordForm)(Sub() MainFormFixture.Click(_fx.Form.MNUPasswords),
                Sub(dlg)
                    dlg.txtOldPsw.Text = MainFormFixture.AdminPassword
                    dlg.txtNewPsw.Text = "pm-new"
                    dlg.txtConfirmNewPsw.Text = "pm-new"
                    dlg.btnOk.PerformClick()
                End Sub)
            ' Comparing cipher texts relies on EncryptData returning the same text each time for
            ' the same password.
            Assert.Equal(Crypto.EncryptData("pm-new"), CStr(MainFormFixture.Query("SELECT password FROM users WHERE login = 'admin'")))
            ' The new password is also kept as the connection password in the user settings.
            Assert.Equal(Crypto.EncryptData("pm-new"), MainModule.UserSettings.ConnectPassword)
        Finally
            ' Both the users row and the user settings are restored, so later tests can still log
            ' on with the admin password.
            MainFormFixture.Query($"UPDATE users SET password = '{Crypto.EncryptData(MainFormFixture.AdminPassword)}' WHERE login = 'admin'")
            MainModule.UserSettings.ConnectPassword = Crypto.EncryptData(MainFormFixture.AdminPassword)
        End Try
    End Sub

    <Fact>
    Public Sub Password_WithAWrongOldOneOrAnotherConfirmation_IsRefused()
        MainFormFixture.Messages.Clear()
        ' One try has a wrong old password and the other a different confirmation; each gives its
        ' own message, in order, and the stored password does not change.
        For Each typed As String() In {New String() {"wrong", "pm-new", "pm-new"}, New String() {MainFormFixture.AdminPassword, "pm-new", "pm-other"}}
            ModalWindow.WhileOpen(Of PasswordForm)(Sub() MainFormFixture.Click(_fx.Form.MNUPasswords),
                Sub(dlg)
                    dlg.txtOldPsw.Text = typed(0)
                    dlg.txtNewPsw.Text = typed(1)
                    dlg.txtConfirmNewPsw.Text = typed(2)
                    dlg.btnOk.PerformClick()
                End Sub)
        Next
        Assert.Equal({"The old password is wrong.", "The new password and its confirmation differ."}, MainFormFixture.Messages)
        Assert.Equal(Crypto.EncryptData(MainFormFixture.AdminPassword), CStr(MainFormFixture.Query("SELECT password FROM users WHERE login = 'admin'")))
    End Sub

    <Fact>
    Public Sub ExcelEditorPassword_OfTheEnabledEditor_OnceConfirmed_IsStoredEncrypted()
        ' The button is offered, from the next logon, once the Excel editor is enabled.
        MainFormFixture.Query("UPDATE settings SET variablevalue = 1 WHERE variablename = 'UCC_ENABLED'")
        ' Init reloads the settings, and the disconnect and reconnect make a new logon, which is
        ' when the button is offered.
        MainModule.PMapp.Init()
        _fx.OpenBackstage()
        MainFormFixture.Click(_fx.Form.BackstageViewButtonDisconnect)
        MainFormFixture.Query("UPDATE users SET last_batch = NULL")
        MainFormFixture.Click(_fx.Form.BackstageViewButtonConnect)
        ' These answer the confirmation and the text prompt raised by the menu click.
        MainFormFixture.AnswerYes = True
        MainFormFixture.InputText = "eep-secret"
        Try
            MainFormFixture.Click(_fx.Form.MNUSetEEP)
        Finally
            ' The editor is turned off again and the application reloaded before the assert runs,
            ' so a failure still leaves later tests with the editor disabled.
            MainFormFixture.AnswerYes = False
            MainFormFixture.InputText = Nothing
            MainFormFixture.Query("UPDATE settings SET variablevalue = 0 WHERE variablename = 'UCC_ENABLED'")
            MainModule.PMapp.Init()
        End Try
        Assert.Equal(Crypto.EncryptData("eep-secret"), CStr(MainFormFixture.Query("SELECT variabletext FROM settings WHERE variablename = 'UCC_PSW'")))
    End Sub

    <Fact>
    Public Sub PublishCustomization_StoresTheZippedProfileAsUpgrade1003()
        ' The queued texts answer the prompts in order: the version first, then an empty second
        ' answer.
        MainFormFixture.InputTexts.Enqueue("9.1.2")
        MainFormFixture.InputTexts.Enqueue("")
        Try
            MainFormFixture.Click(_fx.Form.MNUInstallCustomization)
            Assert.Equal("9.1.2", CStr(MainFormFixture.Query("SELECT version FROM upgrade WHERE id = 1003")))
            Dim zip As String = Path.GetTempFileName()
            ' The application column holds the zip as bytes; it is written to a temporary file and
            ' unzipped to check that it contains TEMPLATE.xlsx.
            File.WriteAllBytes(zip, CType(MainFormFixture.Query("SELECT application FROM upgrade WHERE id = 1003"), Byte()))
            Dim dir As String = zip & ".dir"
            Assert.True(ZipUtility.UnZip(zip, dir, Nothing, Nothing))
            Assert.True(File.Exists(Path.Combine(dir, "TEMPLATE.xlsx")))
            Directory.Delete(dir, True)
            File.Delete(zip)
        Finally
            ' The upgrade row is deleted even when an assert fails, so a later run can publish
            ' again.
            MainFormFixture.Query("DELETE FROM upgrade WHERE id = 1003")
        End Try
    End Sub
End Class

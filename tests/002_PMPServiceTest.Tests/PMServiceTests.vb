Imports System.Net.Sockets

''' <summary>
''' The jobs of PMPServiceForm through the service it drives: Init, a scan (Execute) that mails a
''' change, the no-send switch, the test mail and the password encryption, the domain settings.
''' </summary>
Public Class PMServiceTests
    Implements IClassFixture(Of PMServiceFixture)

    ''' <summary>
    ''' The fixture is shared by every test of the class, so database rows and received mails
    ''' accumulate across tests.
    ''' </summary>
    Private ReadOnly _fx As PMServiceFixture
    ''' <summary>
    ''' Each PMEmailSent raise is stored as an array in the handler's argument order, so index 1 is
    ''' To, 2 is CC, 3 is the subject, 4 the body, 5 success and 6 the administrator flag.
    ''' </summary>
    Private ReadOnly _sent As New List(Of Object())

    Public Sub New(fx As PMServiceFixture)
        _fx = fx
        ' Some tests point the shared file name at a copy of the settings, so each test class
        ' instance sets it back.
        PMService.SettingsFileName = fx.SettingsFile
    End Sub

    ''' <summary>
    ''' A service started as btnInit does, with a project made before it.
    ''' </summary>
    Private Function StartService(number As String, owner As String) As PMService
        ' The row exists before Init, so the first scan reports nothing for it, as the first test
        ' checks.
        _fx.Execute(PMServiceFixture.Database, "INSERT INTO projects (number, whoown, lastchguser) VALUES (@p0, @p1, 'jdoe')", number, owner)
        Dim service As New PMService
        service.Init()
        ' The handler is attached after Init, so only mails sent by later scans are recorded.
        AddHandler service.PMEmailSent, Sub(type, sendTo, sendCC, subject, body, success, isAdminEmail) _sent.Add({type, sendTo, sendCC, subject, body, success, isAdminEmail})
        Return service
    End Function

    Private Function Received(subject As String) As List(Of SmtpServer.ReceivedMail)
        ' Matching the whole header line up to CRLF keeps one subject from also matching a longer
        ' one.
        Return _fx.Smtp.Messages.Where(Function(m) m.Data.Contains("Subject: " & subject & vbCrLf)).ToList
    End Function

    <Fact>
    Public Sub ScanMailsAProjectChangeToItsOwner()
        Using service As PMService = StartService("P-1", "jdoe")
            Assert.True(service.ProjectHistoryInstalled)
            Assert.True(service.ExcelEditorHistoryInstalled)
            Dim before As Date = service.LastChangeDate
            service.Execute()
            Assert.Empty(_sent)

            ' The change date is pushed one second ahead so it falls after the date the service
            ' has already scanned up to.
            _fx.Execute(PMServiceFixture.Database, "UPDATE projects SET status = 'WON', lastchgdate = localtimestamp + interval '1 second' WHERE number = 'P-1'")
            service.Execute()

            Dim mail As Object() = Assert.Single(_sent)
            Assert.Equal({"jdoe@example.com"}, CType(mail(1), List(Of String)))
            Assert.Equal("Project P-1: status WON", mail(3))
            Assert.Equal("Changed by jdoe.", mail(4))
            Assert.True(CBool(mail(5)))
            Assert.False(CBool(mail(6)))
            Assert.True(service.LastChangeDate > before)
            ' [lastchguser] resolves to the same login as the owner, so the copy goes to the same
            ' address.
            Assert.Equal({"jdoe@example.com"}, CType(mail(2), List(Of String)))
            Assert.Contains("Cc: jdoe@example.com", Assert.Single(Received("Project P-1: status WON")).Data)
            ' A scan with no new change sends nothing more, so each change is mailed only once.
            service.Execute()
            Assert.Single(_sent)
        End Using
    End Sub

    <Fact>
    Public Sub ScanMailsTheAdministratorWhenTheOwnerIsUnknown()
        Dim notFound As New List(Of String)
        ' NTUserNotFound is a shared event; the handler is removed in Finally so that later tests
        ' do not keep feeding this list.
        Dim handler As PMService.NTUserNotFoundEventHandler = Sub(login) notFound.Add(login)
        AddHandler PMService.NTUserNotFound, handler
        Try
            ' "nobody" is not found in the machine directory set by the fixture, so the mail goes
            ' to the administrator address with the administrator flag set.
            Using service As PMService = StartService("P-2", "nobody")
                _fx.Execute(PMServiceFixture.Database, "UPDATE projects SET status = 'LOST' WHERE number = 'P-2'")
                service.Execute()
                Dim mail As Object() = Assert.Single(_sent)
                Assert.Equal({"admin@example.com"}, CType(mail(1), List(Of String)))
                Assert.True(CBool(mail(6)))
                Assert.Equal({"nobody"}, notFound)
                Assert.Single(Received("Project P-2: status LOST"))
            End Using
        Finally
            RemoveHandler PMService.NTUserNotFound, handler
        End Try
    End Sub

    <Fact>
    Public Sub NoSendSwitchSendsNothing()
        Using service As PMService = StartService("P-3", "jdoe")
            ' With sending off, the event is still raised, but with success False, and no mail
            ' reaches the server.
            service.SendEmails = False
            _fx.Execute(PMServiceFixture.Database, "UPDATE projects SET status = 'HOLD' WHERE number = 'P-3'")
            service.Execute()
            Assert.False(CBool(Assert.Single(_sent)(5)))
            Assert.Empty(Received("Project P-3: status HOLD"))
        End Using
    End Sub

    <Fact>
    Public Sub ScanMailsAnExcelEditorStatusChange()
        Using service As PMService = StartService("P-4", "jdoe")
            ' Status 1 does not match the action's value of 2, so this first scan mails nothing.
            _fx.Execute(PMServiceFixture.Database, "INSERT INTO eucc_projects (pid, status) SELECT id, 1 FROM projects WHERE number = 'P-4'")
            service.Execute()
            Assert.Empty(_sent)
            _fx.Execute(PMServiceFixture.Database, "UPDATE eucc_projects SET status = 2 WHERE pid = (SELECT id FROM projects WHERE number = 'P-4')")
            service.Execute()
            ' [bu_code] comes out empty for this project, which leaves the two spaces after
            ' "workbook".
            Assert.Equal("Project P-4: workbook  status 2", Assert.Single(_sent)(3))
            Assert.Single(Received("Project P-4: workbook  status 2"))
        End Using
    End Sub

    <Fact>
    Public Sub TestMailGoesToTheAddressesAndLogins()
        Using service As PMService = StartService("P-5", "jdoe")
            ' The list mixes an address with a login, and the login is resolved to that user's
            ' address; an empty string yields one Nothing entry.
            Dim sendTo As List(Of String) = service.GetEmailAddressList("someone@example.com; jdoe")
            Dim config As New PMEmailConfig With {.UserName = "tester", .Password = Crypto.EncryptData("pw"), .Server = "127.0.0.1", .Port = _fx.Smtp.Port}
            Assert.True(EmailService.SendEmail(config, sendTo, Nothing, "Test mail", "Hello", sendTo(0)))
            Dim mail As SmtpServer.ReceivedMail = Assert.Single(Received("Test mail"))
            Assert.Equal("someone@example.com", mail.From)
            Assert.Equal({"someone@example.com", "jdoe@example.com"}, mail.To)
            Assert.Null(Assert.Single(service.GetEmailAddressList("")))

            ' Opening a listener on port 0 and stopping it leaves a port number where nothing
            ' listens, so SendEmail returns False and writes its failure to the log.
            Dim closed As New TcpListener(Net.IPAddress.Loopback, 0)
            closed.Start()
            config.Port = CType(closed.LocalEndpoint, Net.IPEndPoint).Port
            closed.Stop()
            Assert.False(EmailService.SendEmail(config, sendTo, Nothing, "Failed mail", "Hello", sendTo(0)))
            Assert.Contains("SendEmail to someone@example.com,jdoe@example.com", File.ReadAllText(service.PMWorkingDirectory & "\PM_log.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub ScanImportsTheUsersOfTheWorkbookOnceItIsSaved()
        ' The login sits in the second row of the first column of the Users sheet; "ghost" is
        ' unknown to the machine directory, so the import reports a count of 0 and names it as not
        ' found.
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook()
        wbk.Worksheets(0).Name = "Users"
        wbk.Worksheets(0).Cells(1, 0).Value = "ghost"
        wbk.SaveAs(_fx.UsersFile, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        wbk.Close()
        Using service As PMService = StartService("P-6", "jdoe")
            Dim usersImports As New List(Of Object())
            AddHandler service.PMUsersImport, Sub(count, notFound) usersImports.Add({count, notFound})
            service.Execute()
            ' The second scan raises no second import event, because the saved file has not
            ' changed since the first one.
            service.Execute()
            Assert.Equal({0, "ghost"}, Assert.Single(usersImports))
        End Using
    End Sub

    <Fact>
    Public Sub FailedUsersImportIsLoggedOnceAndTheScanGoesOn()
        ' The settings are copied so that the domain settings can be changed without touching the
        ' fixture's file.
        Dim file As String = Path.Combine(Path.GetTempPath(), "PMPServiceNoDomain.xml")
        IO.File.Copy(_fx.SettingsFile, file, True)
        Dim wbk As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook()
        wbk.Worksheets(0).Name = "Users"
        wbk.Worksheets(0).Cells(1, 0).Value = "ghost"
        wbk.SaveAs(_fx.UsersFile, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        wbk.Close()
        Try
            ' The default domain settings: no domain serves them here.
            PMService.SaveDomainSettings(New DomainSettings, file)
            PMService.SettingsFileName = file
            Using service As PMService = StartService("P-7", "jdoe")
                Dim usersImports As New List(Of Object())
                AddHandler service.PMUsersImport, Sub(count, notFound) usersImports.Add({count, notFound})
                Dim log As String = service.PMWorkingDirectory & "\PM_log.txt"
                ' This counts the log lines for the import; the log may not exist yet, and it
                ' keeps lines from earlier runs, hence the baseline.
                Dim logged As Func(Of Integer) = Function() If(IO.File.Exists(log), IO.File.ReadAllLines(log).Count(Function(l) l.Contains("Users import " & _fx.UsersFile)), 0)
                Dim before As Integer = logged()
                service.Execute()
                _fx.Execute(PMServiceFixture.Database, "UPDATE projects SET status = 'WON', lastchgdate = localtimestamp + interval '1 second' WHERE number = 'P-7'")
                ' The second scan still mails the status change even though the import failed.
                service.Execute()
                Assert.Equal("Project P-7: status WON", Assert.Single(_sent)(3))
                Assert.Empty(usersImports)
                ' Two scans but only one new log line: the failed import is logged once.
                Assert.Equal(before + 1, logged())
            End Using
        Finally
            ' The shared file name is restored before the copy is deleted, so later tests read the
            ' fixture's settings.
            PMService.SettingsFileName = _fx.SettingsFile
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub PasswordIsEncryptedAndComesBack()
        Dim encrypted As String = Crypto.EncryptData("s3cret")
        ' The cipher text differs from the password and decrypts back to it.
        Assert.NotEqual("s3cret", encrypted)
        Assert.Equal("s3cret", Crypto.DecryptData(encrypted))
    End Sub

    <Fact>
    Public Sub DomainSettingsAreSavedInTheSettingsFile()
        Dim file As String = Path.Combine(Path.GetTempPath(), "PMPServiceDomainTest.xml")
        IO.File.Copy(_fx.SettingsFile, file, True)
        Try
            Dim settings As DomainSettings = PMService.GetDomainSettings(file)
            settings.DefaultSettings = False
            ' The domain name is stored encrypted and read back through DecryptData.
            settings.DomainName = Crypto.EncryptData("corp.example")
            PMService.SaveDomainSettings(settings, file)
            Assert.Equal("corp.example", Crypto.DecryptData(PMService.GetDomainSettings(file).DomainName))
            PMService.SettingsFileName = file
            Using service As New PMService
                service.Init()
                ' Saving the domain settings leaves the rest of the file in place: the two actions
                ' written by the fixture are still loaded.
                Assert.Equal(2, service.PMActions.Count)
            End Using
        Finally
            PMService.SettingsFileName = _fx.SettingsFile
            IO.File.Delete(file)
        End Try
    End Sub
End Class

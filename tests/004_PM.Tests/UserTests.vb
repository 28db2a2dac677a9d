Imports PM

''' <summary>
''' The users window of the admin tab: a user edited, copied and given branch access through
''' their dialogs.
''' </summary>
<Collection("MainForm")>
Public Class UserTests

    ''' <summary>
    ''' Shared fixture of the "MainForm" collection. Its form and its message log carry over from
    ''' test to test, so the constructor restores a connected, unfiltered state before each test.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test. It can run
    ''' repeatedly: the user and the two branch rows are inserted only when the login is absent.
    ''' </summary>
    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
        ' A test of a refused logon leaves the window disconnected: the users are managed by the
        ' administrator (whose logon stays taken for 2 minutes after its last heartbeat).
        If Not MainModule.CurrentUser.IsAuthenticated Then
            ' Puts the admin's last heartbeat 3 minutes back, past the 2-minute hold, so that
            ' Connect can take the admin logon again.
            MainFormFixture.Query("UPDATE users SET last_batch = now() - interval '3 minutes' WHERE login = 'admin'")
            Assert.True(_fx.Form.Connect())
            _fx.NoFilter()
        End If
        ' The user and both branches are inserted together, so a present login implies the
        ' branches exist too. The user's owner value '0001' is the branch that the access test
        ' expects to find checked.
        If CLng(MainFormFixture.Query("SELECT count(*) FROM users WHERE login = 'jdoe'")) = 0 Then
            MainFormFixture.Query("INSERT INTO users (username, login, whoown) VALUES ('John Doe', 'jdoe', '0001'); INSERT INTO list_tree (id, source, label) VALUES ('0001', 'users', 'North'), ('0002', 'users', 'South')")
        End If
        ' Cleared last, so that messages raised during setup cannot fail the tests' Assert.Empty
        ' checks.
        MainFormFixture.Messages.Clear()
    End Sub

    ''' <summary>
    ''' Opens the users window from its ribbon button with the row of the given login current.
    ''' </summary>
    Private Sub WithUser(login As String, steps As Action(Of ListTable))
        WhileOpen(Of ListTable)(Sub() MainFormFixture.Click(_fx.Form.MNUUsers),
            Sub(lt)
                Dim dv As DataView = CType(lt.dgList.DataSource, DataView)
                ' Grid columns carry the descriptor's alias names, so the login is read through
                ' the alias. First throws when no row has the login, which fails the test before
                ' any steps run.
                lt.dgList.CurrentRowIndex = Enumerable.Range(0, dv.Count).First(Function(i) CStr(dv(i)(MainModule.PMDesc.PMcolumns("users.login").ColumnAlias)) = login)
                steps(lt)
            End Sub)
    End Sub

    <Fact>
    Public Sub Groups_OfTheHomeTab_ShowsTheUsersUnderTheirGroups()
        MainFormFixture.Click(_fx.Form.MNUGroups)
        _fx.Pump(300)
        ' This window is not opened through WhileOpen, so the newest visible ListTable is taken
        ' after pumping, and the Finally block closes it.
        Dim lt As ListTable = Application.OpenForms.OfType(Of ListTable).Last(Function(f) f.Visible)
        Try
            Assert.Empty(MainFormFixture.Messages)
            Assert.Contains("jdoe", CType(lt.dgList.DataSource, DataView).Cast(Of DataRowView).Select(Function(r) CStr(r(MainModule.PMDesc.PMcolumns("users.login").ColumnAlias))))
            Assert.Contains("North", lt.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Finally
            ' Closing in Finally keeps a failed assertion from leaving the window open for later
            ' tests of the shared collection.
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub Edit_SavesTheChangedEmail()
        WithUser("jdoe", Sub(lt) WhileOpen(Of EditUser)(Sub() MainFormFixture.Click(lt.NMnuEdit),
            Sub(dlg)
                dlg.txtEmail.Text = "jdoe@example.com"
                dlg.btnOk.PerformClick()
            End Sub))
        ' Read from the database only after the dialog has closed, so the check covers the saved
        ' row and not just the text box.
        Assert.Equal("jdoe@example.com", CStr(MainFormFixture.Query("SELECT email FROM users WHERE login = 'jdoe'")))
        Assert.Empty(MainFormFixture.Messages)
    End Sub

    <Fact>
    Public Sub Edit_WithoutName_IsRefused()
        WithUser("jdoe", Sub(lt) WhileOpen(Of EditUser)(Sub() MainFormFixture.Click(lt.NMnuEdit),
            Sub(dlg)
                dlg.txtName.Text = ""
                dlg.btnOk.PerformClick()
                ' A dialog that is still visible after OK shows that the save was refused.
                Assert.True(dlg.Visible)
            End Sub))
        Assert.Equal("John Doe", CStr(MainFormFixture.Query("SELECT username FROM users WHERE login = 'jdoe'")))
        Assert.Equal({"Please enter a name."}, MainFormFixture.Messages)
    End Sub

    <Fact>
    Public Sub Copy_IsRefused_WhenTheTrialLicenceIsFull()
        Dim count As Long = CLng(MainFormFixture.Query("SELECT count(*) FROM users"))
        ' No dialog is expected, since the copy is refused at the menu, and the user count must
        ' stay as it was.
        WithUser("jdoe", Sub(lt) MainFormFixture.Click(lt.NMnuNewCopy))
        Assert.Equal(count, CLng(MainFormFixture.Query("SELECT count(*) FROM users")))
        Assert.StartsWith("No free licence", MainFormFixture.Messages.Single())
    End Sub

    <Fact>
    Public Sub BranchAccess_GrantsAnotherCategory()
        WithUser("jdoe", Sub(lt) WhileOpen(Of UserBranchAccessForm)(Sub() MainFormFixture.Click(lt.NMnuBranchAccessList),
            Sub(dlg)
                ' Branch '0001' is the user's owner value, so it starts checked.
                Assert.True(dlg.TreeView1.Nodes.Find("0001", True).Single().Checked)
                Dim south As TreeNode = dlg.TreeView1.Nodes.Find("0002", True).Single()
                dlg.TreeView1.SelectedNode = south
                south.Checked = True
                dlg.btnOK.PerformClick()
            End Sub))
        Assert.Empty(MainFormFixture.Messages)
        ' Exactly one access row must exist for the newly checked branch.
        Assert.Equal(1L, CLng(MainFormFixture.Query("SELECT count(*) FROM users_branch_access a JOIN users u ON u.id = a.uid WHERE u.login = 'jdoe' AND a.bid = '0002'")))
    End Sub
End Class

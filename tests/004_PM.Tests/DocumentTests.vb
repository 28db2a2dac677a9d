Imports PM

''' <summary>
''' The documents of the focused project (MNUDocs): a zipped copy, a link and a directory link
''' added, opened, saved and deleted; the project row then shows whether it holds documents.
''' </summary>
<Collection("MainForm")>
Public Class DocumentTests

    Private ReadOnly _fx As MainFormFixture
    ''' <summary>
    ''' One temporary folder shared by all tests; files in it are rewritten by name.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "PMDocumentTests")

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
        Directory.CreateDirectory(_dir)
        ' Mono's file dialogs open on the desktop folder and refuse to work without one.
        Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Desktop"))
        ' Cleared so the message assertions see only this test's messages.
        MainFormFixture.Messages.Clear()
    End Sub

    Private Function NewFile(name As String, text As String) As String
        Dim file As String = Path.Combine(_dir, name)
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    ''' <summary>
    ''' Opens the documents of a project, with the copy-or-link question answered by the setting
    ''' DOCSORLINKS (0 ask, 1 links, 2 copies).
    ''' </summary>
    Private Sub WithDocuments(project As String, linksOrDocuments As Integer, steps As Action(Of ListTable))
        ' Focusing the project row makes MNUDocs open that project's documents.
        _fx.Focus(project)
        ' Sets the answer to the copy-or-link question that the added file meets.
        MainModule.PMapp.GLB_LinksOrDocuments = linksOrDocuments
        ' The steps run while the documents list window is open.
        WhileOpen(Of ListTable)(Sub() MainFormFixture.Click(_fx.Form.MNUDocs), steps)
    End Sub

    Private Shared Sub SelectItem(lt As ListTable, name As String)
        Dim dv As DataView = CType(lt.dgList.DataSource, DataView)
        ' Moves the current row to the item with that name. First throws if the item is not
        ' listed.
        lt.dgList.CurrentRowIndex = Enumerable.Range(0, dv.Count).First(Function(i) CStr(dv(i)("ItemName")) = name)
    End Sub

    Private Shared Function Query(sql As String) As Object
        Return MainFormFixture.Query(sql)
    End Function

    <Fact>
    Public Sub Copy_IsStoredZipped_ThenOpenedAndSavedFromTheDatabase()
        Dim saved As String = Path.Combine(_dir, "saved.txt")
        WithDocuments("P-0002", 2, Sub(lt)
                                       ' The click opens a file dialog, which ChooseFile gets
                                       ' through with the new file.
                                       ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NewFile("notes.txt", "hello"))
                                       ' The source is deleted, so the open and the save below can
                                       ' only work from the copy in the database.
                                       File.Delete(Path.Combine(_dir, "notes.txt"))
                                       SelectItem(lt, "notes.txt")
                                       ' Opens the selected document.
                                       MainFormFixture.Click(lt.btnCreateRepOrDoc)
                                       ' The save dialog gets the path of saved.txt.
                                       ChooseFile(Sub() MainFormFixture.Click(lt.NMnuSaveDoc), saved)
                                   End Sub)
        Dim id As Integer = CInt(Query("SELECT id FROM embededdocuments WHERE filename = 'notes.txt'"))
        ' The copy is stored zipped.
        Assert.Equal("yes", CStr(Query($"SELECT iszipped FROM embededdocuments WHERE id = {id}")))
        ' Opened from a temporary copy, the host then shows it.
        Assert.Equal("hello", File.ReadAllText(Path.Combine(Path.GetTempPath(), "ProjectsMonitor~" & id, "notes.txt")))
        Assert.Equal("hello", File.ReadAllText(saved))
    End Sub

    <Fact>
    Public Sub Copy_OfADisallowedExtension_IsRefused()
        ' An .exe file is offered as a copy and must not be stored.
        WithDocuments("P-0002", 2, Sub(lt) ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NewFile("setup.exe", "MZ")))
        Assert.Equal(0L, CLng(Query("SELECT count(*) FROM embededdocuments WHERE filename = 'setup.exe'")))
        ' The refusal must be the only message.
        Assert.Equal({"This file type is not allowed."}, MainFormFixture.Messages)
    End Sub

    <Fact>
    Public Sub Link_IsStored_AndOpenedAsAReadOnlyTemporaryCopy()
        ' The temporary copies that already exist, so the new copy is found by difference.
        Dim before As String() = Directory.GetFiles(Path.GetTempPath(), "ProjectsMonitor~*.txt")
        ' With mode 0 the question is asked, and the yes answer stores a link, as the
        ' document_type 5 and filepath check below shows.
        MainFormFixture.AnswerYes = True
        Try
            WithDocuments("P-0002", 0, Sub(lt)
                                           ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NewFile("link.txt", "linked"))
                                           SelectItem(lt, "link.txt")
                                           MainFormFixture.Click(lt.btnCreateRepOrDoc)
                                       End Sub)
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        Assert.Equal(Path.Combine(_dir, "link.txt"), CStr(Query("SELECT filepath FROM embededdocuments WHERE filename = 'link.txt' AND document_type = 5")))
        ' Single requires exactly one new temporary copy.
        Dim copy As String = Directory.GetFiles(Path.GetTempPath(), "ProjectsMonitor~*.txt").Except(before).Single()
        Assert.Equal("linked", File.ReadAllText(copy))
        Assert.True(File.GetAttributes(copy).HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub Link_InPlaceOfACopyWhoseNameHasAnApostrophe_IsRefused_AndTheCopyStays()
        ' First the file is stored as a copy. Then the same name, which contains an apostrophe, is
        ' offered again in link mode.
        WithDocuments("P-0001", 2, Sub(lt) ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NewFile("it's.txt", "kept")))
        MainFormFixture.AnswerYes = True
        Try
            WithDocuments("P-0001", 1, Sub(lt) ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NewFile("it's.txt", "kept")))
        Finally
            MainFormFixture.AnswerYes = False
        End Try
        ' The apostrophe is doubled for the SQL literal. The stored row must still be the zipped
        ' copy.
        Assert.Equal("yes", CStr(Query("SELECT iszipped FROM embededdocuments WHERE filename = 'it''s.txt'")))
    End Sub

    <Fact>
    Public Sub DirectoryLink_IsAddedOnce()
        ' The directory dialog starts at _dir, which is the folder both clicks add.
        MainModule.PMapp.UserSettings.AddDirectoryInitialDirectory = _dir
        WithDocuments("P-0001", 0, Sub(lt)
                                       ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNewDir))
                                       ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNewDir))
                                   End Sub)
        ' One row, although the folder was offered twice.
        Assert.Equal(1L, CLng(Query($"SELECT count(*) FROM embededdocuments WHERE document_type = 6 AND filepath = '{_dir}'")))
        Assert.Equal(2, MainFormFixture.Messages.Count)
        ' The second message reports that the folder was already added.
        Assert.Contains("already", MainFormFixture.Messages(1))
    End Sub

    <Fact>
    Public Sub Delete_OnceConfirmed_AndTheProjectRowShowsItsDocuments()
        ' Turns on the HasDocument column, so the project row shows whether documents exist.
        MainFormFixture.Click(_fx.Form.MNUDisplayHasDocument)
        Try
            WithDocuments("P-0003", 2, Sub(lt) ChooseFile(Sub() MainFormFixture.Click(lt.NMnuNew), NewFile("plan.txt", "plan")))
            ' The focused row is P-0003, the project just given a document.
            Assert.Equal("x", CStr(_fx.Form.dgMain.GetDataRow(_fx.Form.dgMain.FocusedRowHandle)("HasDocument")))
            ' Confirms the deletion question.
            MainFormFixture.AnswerYes = True
            WithDocuments("P-0003", 2, Sub(lt)
                                           SelectItem(lt, "plan.txt")
                                           MainFormFixture.Click(lt.NMnuDelete)
                                       End Sub)
            ' With its only document gone, the row shows no document.
            Assert.Equal("", CStr(_fx.Form.dgMain.GetDataRow(_fx.Form.dgMain.FocusedRowHandle)("HasDocument")))
        Finally
            MainFormFixture.AnswerYes = False
            ' Turns the column off again for the other tests.
            MainFormFixture.Click(_fx.Form.MNUDisplayHasDocument)
        End Try
        ' The deletion removed the row from the database.
        Assert.Equal(0L, CLng(Query("SELECT count(*) FROM embededdocuments WHERE filename = 'plan.txt'")))
    End Sub
End Class

Imports PM

''' <summary>
''' Rows of a list window (the BUs list of the ribbon): edited in the grid, deleted, refreshed, and
''' the columns reset.
''' </summary>
<Collection("MainForm")>
Public Class ListRowTests

    ''' <summary>
    ''' The fixture is shared by every class of the "MainForm" collection: one main window, one
    ''' profile and one database for all of them, so rows added by one test are still there for
    ''' later tests.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        ' ShowConnected returns at once if the window is already visible, so only the first test
        ' class to run goes through the log-on.
        _fx.ShowConnected()
    End Sub

    Private Function OpenList() As ListTable
        ' Opens the BUs list on the eucc_bu table through the helper in ListCategoryTests.
        Return New ListCategoryTests(_fx).OpenList("eucc_bu")
    End Function

    ''' <summary>
    ''' A row stored in the database, shown by a refresh of the list and made the current row.
    ''' </summary>
    Private Shared Function AddRow(lt As ListTable, number As String) As Integer
        ' The number goes into the SQL text unchanged and is also used as bu_code, so it must not
        ' contain a quote.
        MainFormFixture.Query($"INSERT INTO eucc_bu (number, bu_code, whoown) VALUES ('{number}', '{number}', '')")
        ' The root node is selected before Refresh, so the refresh reloads the list under the
        ' root, and the new row is expected to appear there.
        lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
        MainFormFixture.Click(lt.RefreshDisplay)
        Dim dv As DataView = Rows(lt)
        ' Single throws if no line, or more than one line, shows the number, so each number must
        ' be unique among the shown rows; the index returned is the row's position in the view,
        ' not in the table.
        Dim row As Integer = Enumerable.Range(0, dv.Count).Single(Function(i) CStr(dv(i)("Lnumber")) = number)
        lt.dgList.CurrentRowIndex = row
        Return row
    End Function

    Friend Shared Function Rows(lt As ListTable) As DataView
        ' The grid is bound to a DataView, so row indexes follow the view's Sort rather than the
        ' order of the table.
        Return CType(lt.dgList.DataSource, DataView)
    End Function

    <Fact>
    Public Sub Edit_InTheGrid_OfARowButTheFirst_IsSavedOnItsRowWhenPressedAgain()
        Dim lt As ListTable = OpenList()
        Try
            AddRow(lt, "BU-ED1")
            AddRow(lt, "BU-ED2")
            Dim row As Integer = Enumerable.Range(1, Rows(lt).Count - 1).First(Function(i) CStr(Rows(lt)(i)("Lnumber")).StartsWith("BU-ED"))
            ' The number is kept before the edit so that the database row can be found afterwards.
            Dim edited As String = CStr(Rows(lt)(row)("Lnumber"))
            lt.dgList.CurrentRowIndex = row
            ' The first Edit click turns editing on (AllowEdit becomes True); the second click
            ' saves and turns it off again, as the last assert checks.
            MainFormFixture.Click(lt.NMnuEdit)
            Assert.True(Rows(lt).AllowEdit)
            lt.dgList(row, lt.dgList.IndexByName(MainModule.PMDesc.PMcolumns("eucc_bu.bu_name").ColumnAlias)) = "Edited"
            MainFormFixture.Click(lt.NMnuEdit)
            Assert.Equal("Edited", CStr(MainFormFixture.Query($"SELECT bu_name FROM eucc_bu WHERE number = '{edited}'")))
            Assert.Equal(1L, CLng(MainFormFixture.Query("SELECT count(*) FROM eucc_bu WHERE bu_name = 'Edited'")))
            Assert.False(Rows(lt).AllowEdit)
        Finally
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub PressOnTheNewRowLine_IsNoDrag()
        Dim lt As ListTable = OpenList()
        Try
            ' Row index Rows.Count is one past the last data row, which is the new-row line at the
            ' bottom of the grid.
            Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(Rows(lt).Count, 0)
            ListCategoryTests.Raise(lt.dgList, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, cell.X + 2, cell.Y + 2, 0))
            ' A value of -1 means no row was taken up for dragging.
            Assert.Equal(-1, PMDescriptor.DraggingObject.TheDraggedCustomerRow)
        Finally
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub ColumnWidths_AreKeptByARefresh_AndResetToTheTemplate()
        Dim lt As ListTable = OpenList()
        Try
            Dim name As String = MainModule.PMDesc.PMcolumns("eucc_bu.bu_name").ColumnAlias
            ' The lambda looks up the column style again on each call, so it reads the width the
            ' grid holds after ResetDefaults.
            Dim width As Func(Of Integer) = Function() lt.dgList.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle).Single(Function(c) c.MappingName = name).Width
            Dim templateWidth As Integer = width()
            ' For example, a template width of 100 becomes 177; the refresh must then store 177 in
            ' ColumnSettings under a name starting with "eucc_bu.", and ResetDefaults must bring
            ' the width back to 100.
            lt.dgList.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle).Single(Function(c) c.MappingName = name).Width = templateWidth + 77
            MainFormFixture.Click(lt.RefreshDisplay)
            Assert.True(MainModule.UserSettings.ColumnSettings.Exists(Function(s) s.ColumnName.StartsWith("eucc_bu.") AndAlso s.Width = templateWidth + 77))
            MainFormFixture.Click(lt.ResetDefaults)
            Assert.Equal(templateWidth, width())
        Finally
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub Delete_IsRefusedForARowThatAProjectUses_ThenDeletedOnceConfirmed()
        Dim lt As ListTable = OpenList()
        ' With AnswerYes set, the fixture's timer clicks Yes on the deletion question; the Finally
        ' block clears it, so later message boxes are only closed.
        MainFormFixture.AnswerYes = True
        Try
            AddRow(lt, "BU-DEL")
            Dim id As Integer = CInt(MainFormFixture.Query("SELECT id FROM eucc_bu WHERE number = 'BU-DEL'"))
            ' Pointing P-0003's leadbu at the new BU's id is what makes the first delete refuse
            ' the row.
            MainFormFixture.Query($"UPDATE projects SET leadbu = {id} WHERE number = 'P-0003'")
            ' The list is cleared so that Last is the message from this delete alone.
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(lt.NMnuDelete)
            Assert.Equal("Deletion failed" & vbCrLf & "A project uses this item.", MainFormFixture.Messages.Last())
            Assert.Equal(1L, CLng(MainFormFixture.Query("SELECT count(*) FROM eucc_bu WHERE number = 'BU-DEL'")))

            ' Once the link is removed, the second delete goes through on the same current row
            ' that AddRow set.
            MainFormFixture.Query("UPDATE projects SET leadbu = NULL WHERE number = 'P-0003'")
            MainFormFixture.Click(lt.NMnuDelete)
            Assert.Equal(0L, CLng(MainFormFixture.Query("SELECT count(*) FROM eucc_bu WHERE number = 'BU-DEL'")))
            Assert.DoesNotContain("BU-DEL", Rows(lt).Cast(Of DataRowView).Select(Function(r) CStr(r("Lnumber"))))
        Finally
            MainFormFixture.AnswerYes = False
            lt.CloseForm()
        End Try
    End Sub
End Class

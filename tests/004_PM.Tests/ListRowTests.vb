Imports PM

''' <summary>
''' Rows of a list window (the BUs list of the ribbon): edited in the grid, deleted, refreshed, and
''' the columns reset.
''' </summary>
<Collection("MainForm")>
Public Class ListRowTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    Private Function OpenList() As ListTable
        Return New ListCategoryTests(_fx).OpenList("eucc_bu")
    End Function

    ''' <summary>
    ''' A row stored in the database, shown by a refresh of the list and made the current row.
    ''' </summary>
    Private Shared Function AddRow(lt As ListTable, number As String) As Integer
        MainFormFixture.Query($"INSERT INTO eucc_bu (number, bu_code, whoown) VALUES ('{number}', '{number}', '')")
        lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
        MainFormFixture.Click(lt.RefreshDisplay)
        Dim dv As DataView = Rows(lt)
        Dim row As Integer = Enumerable.Range(0, dv.Count).Single(Function(i) CStr(dv(i)("Lnumber")) = number)
        lt.dgList.CurrentRowIndex = row
        Return row
    End Function

    Friend Shared Function Rows(lt As ListTable) As DataView
        Return CType(lt.dgList.DataSource, DataView)
    End Function

    <Fact>
    Public Sub Edit_InTheGrid_IsSavedWhenPressedAgain()
        Dim lt As ListTable = OpenList()
        Try
            Dim row As Integer = AddRow(lt, "BU-EDT")
            MainFormFixture.Click(lt.NMnuEdit)
            Assert.True(Rows(lt).AllowEdit)
            Rows(lt)(row)(MainModule.PMDesc.PMcolumns("eucc_bu.bu_name").ColumnAlias) = "Edited"
            MainFormFixture.Click(lt.NMnuEdit)
            Assert.Equal("Edited", CStr(MainFormFixture.Query("SELECT bu_name FROM eucc_bu WHERE number = 'BU-EDT'")))
            Assert.False(Rows(lt).AllowEdit)
        Finally
            lt.CloseForm()
        End Try
    End Sub

    <Fact>
    Public Sub ColumnWidths_AreKeptByARefresh_AndResetToTheTemplate()
        Dim lt As ListTable = OpenList()
        Try
            Dim name As String = MainModule.PMDesc.PMcolumns("eucc_bu.bu_name").ColumnAlias
            Dim width As Func(Of Integer) = Function() lt.dgList.TableStyles(0).GridColumnStyles.Cast(Of DataGridColumnStyle).Single(Function(c) c.MappingName = name).Width
            Dim templateWidth As Integer = width()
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
        MainFormFixture.AnswerYes = True
        Try
            AddRow(lt, "BU-DEL")
            Dim id As Integer = CInt(MainFormFixture.Query("SELECT id FROM eucc_bu WHERE number = 'BU-DEL'"))
            MainFormFixture.Query($"UPDATE projects SET leadbu = {id} WHERE number = 'P-0003'")
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(lt.NMnuDelete)
            Assert.StartsWith("Deletion failed", MainFormFixture.Messages.Last())
            Assert.Equal(1L, CLng(MainFormFixture.Query("SELECT count(*) FROM eucc_bu WHERE number = 'BU-DEL'")))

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

Imports PM

''' <summary>
''' A list window opened from its ribbon button: categories and rows.
''' </summary>
<Collection("MainForm")>
Public Class ListWindowTests

    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    ''' <summary>
    ''' The table of the first list button of the ribbon.
    ''' </summary>
    Private Function FirstTable() As String
        Return CStr(_fx.Form.GrpLists.Controls.Cast(Of Control).First(Function(c) TypeOf c.Tag Is String).Tag)
    End Function

    Private Function OpenList() As ListTable
        Return New ListCategoryTests(_fx).OpenList(FirstTable())
    End Function

    <Fact>
    Public Sub NewRow_WithoutNumber_IsRefused_ThenSaved()
        Dim lt As ListTable = OpenList()
        Try
            Dim table As String = FirstTable()
            Dim dv As DataView = ListRowTests.Rows(lt)
            Dim count As Integer = dv.Count
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(lt.NMnuNew)
            MainFormFixture.Click(lt.MnuApply)
            Assert.Equal("Empty number", MainFormFixture.Messages.Single())

            ' The number is typed into its column, shown with its caption.
            Dim number As DataGridColumnStyle = lt.dgList.TableStyles(0).GridColumnStyles(lt.dgList.IndexByName("Lnumber"))
            Assert.Equal("Number", number.HeaderText)
            Assert.False(number.ReadOnly)
            lt.dgList(dv.Count - 1, lt.dgList.IndexByName("Lnumber")) = "C-01"
            MainFormFixture.Click(lt.MnuApply)
            Assert.Equal(1, MainFormFixture.Messages.Count)
            Assert.Equal(1L, CLng(MainFormFixture.Query($"SELECT count(*) FROM {table} WHERE number = 'C-01'")))
            Assert.Equal(count + 1, ListRowTests.Rows(lt).Count)
        Finally
            lt.Close()
        End Try
    End Sub

    <Fact>
    Public Sub NewCategory_UnderTheRoot_GetsTheNextGroupOfItsId()
        Dim lt As ListTable = OpenList()
        Try
            Dim table As String = FirstTable()
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.NMnuNewCategory)
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            MainFormFixture.Click(lt.NMnuNewCategory)
            Assert.Equal(New String() {"0001", "0002"}, lt.TreeView1.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) CStr(n.Tag)).ToArray())
            Assert.Equal(2L, CLng(MainFormFixture.Query($"SELECT count(*) FROM list_tree WHERE source = '{table}' AND id IN ('0001', '0002')")))
        Finally
            lt.Close()
        End Try
    End Sub
End Class

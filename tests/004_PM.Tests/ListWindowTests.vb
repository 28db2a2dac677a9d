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

    ''' <summary>
    ''' The first column of the list's own table that the grid shows: its name.
    ''' </summary>
    Private Function FirstShownColumn(lt As ListTable) As ProMoPlus.Apps.PMColumn
        Dim table As String = FirstTable()
        Return MainModule.PMDesc.PMcolumns.Values.First(Function(c) c.TableName = table AndAlso lt.dgList.IndexByName(c.ColumnAlias) > -1)
    End Function

    Private Function OpenList() As ListTable
        Return New ListCategoryTests(_fx).OpenList(FirstTable())
    End Function

    <Fact>
    Public Sub NewRow_WithoutNumber_IsRefused_ThenSaved()
        ' A saved row stands before the new one.
        MainFormFixture.Query($"INSERT INTO {FirstTable()} (number) VALUES ('C-00')")
        Dim lt As ListTable = OpenList()
        Try
            Dim table As String = FirstTable()
            Dim dv As DataView = ListRowTests.Rows(lt)
            Dim count As Integer = dv.Count
            MainFormFixture.Messages.Clear()
            MainFormFixture.Click(lt.NMnuNew)
            ' Apply saves one row: a click on the line below the new row adds no second one.
            Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(dv.Count - 1, lt.dgList.IndexByName("Lnumber"))
            For Each onMethod As String In {"OnMouseDown", "OnMouseUp"}
                ListCategoryTests.Raise(lt.dgList, onMethod, New MouseEventArgs(MouseButtons.Left, 1, cell.X + 3, cell.Bottom + 3, 0))
            Next
            Assert.Equal(count + 1, dv.Count)
            Dim nameColumn As ProMoPlus.Apps.PMColumn = FirstShownColumn(lt)
            TypeInCell(lt, count, lt.dgList.IndexByName(nameColumn.ColumnAlias), "Delta plc")
            MainFormFixture.Click(lt.NMnuEdit)
            Assert.Equal("Empty number", MainFormFixture.Messages.Single())
            ' The list shows the saved rows again.
            count = ListRowTests.Rows(lt).Count
            Assert.Equal(CLng(MainFormFixture.Query($"SELECT count(*) FROM {table}")), CLng(count))

            ' New again: the name and the number, shown with its caption, typed into the new row are saved.
            Dim number As DataGridColumnStyle = lt.dgList.TableStyles(0).GridColumnStyles(lt.dgList.IndexByName("Lnumber"))
            Assert.Equal("Number", number.HeaderText)
            Assert.False(number.ReadOnly)
            MainFormFixture.Click(lt.NMnuNew)
            TypeInCell(lt, count, lt.dgList.IndexByName(nameColumn.ColumnAlias), "Delta plc", "C-01")
            MainFormFixture.Click(lt.NMnuEdit)
            Assert.Equal(1, MainFormFixture.Messages.Count)
            Assert.Equal("Delta plc", CStr(MainFormFixture.Query($"SELECT {nameColumn.ColumnName} FROM {table} WHERE number = 'C-01'")))
            Assert.Equal(count + 1, ListRowTests.Rows(lt).Count)
        Finally
            lt.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A click on a cell of the list grid, then each field typed and left by Tab, the keys sent as a
    ''' keyboard does: key down, then its character, both to the text box that has the focus when the key
    ''' is pressed.
    ''' </summary>
    Private Sub TypeInCell(lt As ListTable, row As Integer, column As Integer, ParamArray fields As String())
        Dim cell As Drawing.Rectangle = lt.dgList.GetCellBounds(row, column)
        For Each onMethod As String In {"OnMouseDown", "OnMouseUp"}
            ListCategoryTests.Raise(lt.dgList, onMethod, New MouseEventArgs(MouseButtons.Left, 1, cell.X + 3, cell.Y + 3, 0))
        Next
        Dim wndProc As Reflection.MethodInfo = GetType(TextBox).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        For Each field As String In fields
            For Each ch As Char In field & vbTab
                Dim focused As TextBox = CType(lt.dgList.TableStyles(0).GridColumnStyles(lt.dgList.CurrentCell.ColumnNumber), DataGridTextBoxColumn).TextBox
                Dim key As Keys = If(ch = vbTab, Keys.Tab, CType(AscW(Char.ToUpper(ch)), Keys))
                For Each msg As Message In {Message.Create(focused.Handle, &H100, CType(key, IntPtr), IntPtr.Zero), Message.Create(focused.Handle, &H102, CType(AscW(ch), IntPtr), IntPtr.Zero)}
                    wndProc.Invoke(focused, {msg})
                Next
            Next
        Next
        _fx.Pump(100)
    End Sub

    <Fact>
    Public Sub TwoNewRows_InAListSortedByCreation_ThenAnEditOfTheSecondLine_SavesThatRowOnly()
        Dim lt As ListTable = OpenList()
        Try
            Dim table As String = FirstTable()
            Dim dv As DataView = ListRowTests.Rows(lt)
            Assert.Equal("creationdate DESC", dv.Sort)
            Dim nameColumn As ProMoPlus.Apps.PMColumn = FirstShownColumn(lt)
            Dim name As String = nameColumn.ColumnAlias
            For Each item As String In {"WL-A", "WL-B"}
                MainFormFixture.Click(lt.NMnuNew)
                TypeInCell(lt, dv.Count - 1, lt.dgList.IndexByName(name), item, item)
                MainFormFixture.Click(lt.MnuApply)
            Next
            ' The newer row is now the first line, and the current one of the grid and of its binding; the
            ' older one is the second line, selected by a click.
            Assert.Equal("WL-B", CStr(dv(0)("Lnumber")))
            Assert.Equal(0, lt.dgList.CurrentRowIndex)
            Assert.Equal(0, lt.dgList.BindingContext(dv).Position)
            Assert.Equal("WL-A", CStr(dv(1)("Lnumber")))
            TypeInCell(lt, 1, lt.dgList.IndexByName(name))
            MainFormFixture.Click(lt.NMnuEdit)
            TypeInCell(lt, 1, lt.dgList.IndexByName("Lnumber"), "WL-A2")
            MainFormFixture.Click(lt.NMnuEdit)

            Assert.Equal("WL-A", CStr(MainFormFixture.Query($"SELECT {nameColumn.ColumnName} FROM {table} WHERE number = 'WL-A2'")))
            Assert.Equal("WL-B", CStr(MainFormFixture.Query($"SELECT {nameColumn.ColumnName} FROM {table} WHERE number = 'WL-B'")))
            For i As Integer = 0 To dv.Count - 1
                Assert.Equal(CStr(MainFormFixture.Query($"SELECT number || '/' || {nameColumn.ColumnName} FROM {table} WHERE id = {dv(i)("id")}")), dv(i)("Lnumber") & "/" & dv(i)(name))
            Next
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

    ''' <summary>
    ''' The search box of the customers window, on the column it is sorted by (the creation date, whose
    ''' text begins with its month as SQL Server writes it, "Jan  5 2024  9:07AM"), and in all columns.
    ''' </summary>
    <Fact>
    Public Sub Search_OnTheSortedColumn_AndInAllColumns_ShowsOnlyTheMatchingRows()
        MainFormFixture.Query("INSERT INTO customers (number, customer_name) VALUES ('C001', 'Acme Ltd'), ('C002', 'Acme Corp'), ('C003', 'Bolt')")
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("customers")
        Try
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            Dim box As TextBox = lt.Controls.OfType(Of TextBox).Single()
            Dim shown = Function() ListRowTests.Rows(lt).Cast(Of DataRowView).Select(Function(r) CStr(r("Lnumber"))).OrderBy(Function(n) n).ToArray()
            Dim search = Sub(text As String, button As Control)
                             box.Text = text
                             If button Is Nothing Then ListCategoryTests.Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Return)) Else MainFormFixture.Click(button)
                         End Sub
            Assert.Equal("creationdate DESC", ListRowTests.Rows(lt).Sort)
            MainFormFixture.Messages.Clear()
            search(Date.Now.ToString("MMM", Globalization.CultureInfo.InvariantCulture), lt.btnSearch)
            Assert.Equal(CLng(MainFormFixture.Query("SELECT count(*) FROM customers")), shown().Length)
            Assert.Contains("C003", shown())
            search("zzz", Nothing)
            Assert.Empty(shown())
            search("Acme", lt.btnSearchInAllColumns)
            Assert.Equal({"C001", "C002"}, shown())
            search("C00", Nothing)
            Assert.Equal({"C001", "C002", "C003"}, shown())
            Assert.Empty(MainFormFixture.Messages)
        Finally
            lt.CloseForm()
            MainFormFixture.Query("DELETE FROM customers WHERE number IN ('C001', 'C002', 'C003')")
        End Try
    End Sub
End Class

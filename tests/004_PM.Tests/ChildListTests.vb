Imports PM

''' <summary>
''' A list whose table another list links to (contacts.customer -> customers) shows a button for
''' that child list, which opens the child rows of the current row.
''' </summary>
<Collection("MainForm")>
Public Class ChildListTests

    ''' <summary>
    ''' The shared window fixture of the "MainForm" collection.
    ''' </summary>
    Private ReadOnly _fx As MainFormFixture

    Public Sub New(fx As MainFormFixture)
        _fx = fx
        _fx.ShowConnected()
    End Sub

    <Fact>
    Public Sub ContactsButton_OpensTheContactsOfTheSelectedCustomerOnly()
        ' Each customer gets one contact, so a list filtered by parent shows exactly one of the
        ' two.
        MainFormFixture.Query("INSERT INTO customers (number, customer_name) VALUES ('CU-CHD1', 'Child One'), ('CU-CHD2', 'Child Two')")
        Dim id1 As Integer = CInt(MainFormFixture.Query("SELECT id FROM customers WHERE number = 'CU-CHD1'"))
        Dim id2 As Integer = CInt(MainFormFixture.Query("SELECT id FROM customers WHERE number = 'CU-CHD2'"))
        MainFormFixture.Query($"INSERT INTO contacts (number, contact_name, customer) VALUES ('CT-CHD1', 'Ann', {id1}), ('CT-CHD2', 'Bob', {id2})")
        ' Opens the customers list window through the helper of ListCategoryTests, using this
        ' class's fixture.
        Dim lt As ListTable = New ListCategoryTests(_fx).OpenList("customers")
        Dim child As ListTable = Nothing
        Try
            lt.TreeView1.SelectedNode = lt.TreeView1.Nodes(0)
            ' Selecting the first tree node and refreshing loads the rows into the list.
            MainFormFixture.Click(lt.RefreshDisplay)
            ListPickTests.ClickRow(lt, "CU-CHD1", 1)
            ' The child list's button is found by its Tag, the name of the table that links here.
            ' Single fails if there is none or more than one.
            Dim button As Control = lt.RibbonGroupLists.Controls.Cast(Of Control).Single(Function(c) CStr(c.Tag) = "contacts")
            MainFormFixture.Click(button)
            _fx.Pump(300)
            ' The child window is the only visible ListTable owned by the customer list.
            child = Application.OpenForms.OfType(Of ListTable).Single(Function(f) f.Visible AndAlso f.Owner Is lt)
            Assert.Equal(id1, child.ParentID)
            child.TreeView1.SelectedNode = child.TreeView1.Nodes(0)
            MainFormFixture.Click(child.RefreshDisplay)
            Dim dv As DataView = CType(child.dgList.DataSource, DataView)
            ' Only Ann's contact must show; Bob's belongs to the other customer.
            Assert.Equal({"CT-CHD1"}, Enumerable.Range(0, dv.Count).Select(Function(i) CStr(dv(i)("Lnumber"))).ToArray())
        Finally
            If child IsNot Nothing Then child.CloseForm()
            lt.CloseForm()
            ' Contacts are deleted before the customers they reference.
            MainFormFixture.Query("DELETE FROM contacts WHERE number LIKE 'CT-CHD%'; DELETE FROM customers WHERE number LIKE 'CU-CHD%'")
        End Try
    End Sub

End Class

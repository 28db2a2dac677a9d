''' <summary>
''' Picks one of the NT groups of the current user (SID and name) for an NT group log on. The
''' search pattern, prefilled from the user's last one or else the template's, narrows the list.
''' </summary>
Public Class SelectNTGroupDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps each SID to its group name. A null argument becomes an empty dictionary, so the list
    ''' fills empty and SelectedSID stays usable.
    ''' </summary>
    Private ReadOnly _groups As Dictionary(Of String, String)
    Private ReadOnly _pattern As New TextBox With {.Dock = DockStyle.Top}
    Private ReadOnly _list As New ListBox With {.Dock = DockStyle.Fill}
    Private ReadOnly _ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    ''' <param name="groups">SID → group name</param>
    Public Sub New(groups As Dictionary(Of String, String), pattern As String, userPattern As String)
        _groups = If(groups, New Dictionary(Of String, String))
        Text = My.Resources.SelectNTGroup
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 320)
        ' The user's own last pattern wins over the template's whenever it is not empty.
        _pattern.Text = If(String.IsNullOrEmpty(userPattern), pattern, userPattern)
        Controls.Add(_list)
        Controls.Add(_pattern)
        Controls.Add(_ok)
        AcceptButton = _ok
        ' Every keystroke in the pattern box rebuilds the list.
        AddHandler _pattern.TextChanged, Sub() FillList()
        AddHandler _list.DoubleClick, Sub() If _list.SelectedItem IsNot Nothing Then DialogResult = DialogResult.OK
        FillList()
    End Sub

    Private Sub FillList()
        _list.Items.Clear()
        ' The text is trimmed, lowercased and wrapped in stars for Like; "adm" gives "*adm*",
        ' which matches "domain admins". Replace collapses the "**" left by empty text or a typed
        ' star.
        Dim pattern As String = "*" & If(_pattern.Text, "").Trim.ToLower & "*"
        For Each g In _groups.OrderBy(Function(kv) kv.Value)
            If g.Value.ToLower Like pattern.Replace("**", "*") Then _list.Items.Add(g.Value)
        Next
        ' OK is disabled when nothing matches, and the first match is preselected so Enter accepts
        ' it.
        _ok.Enabled = _list.Items.Count > 0
        If _list.Items.Count > 0 Then _list.SelectedIndex = 0
    End Sub

    Public ReadOnly Property SelectedNTGroupName As String
        Get
            Return CStr(_list.SelectedItem)
        End Get
    End Property

    Public ReadOnly Property SelectedSID As String
        Get
            ' The SID comes from a reverse lookup on the shown name, so of two SIDs sharing a name
            ' the first one found wins.
            Return _groups.FirstOrDefault(Function(kv) kv.Value = SelectedNTGroupName).Key
        End Get
    End Property

    Public ReadOnly Property UserSearchPattern As String
        Get
            Return _pattern.Text
        End Get
    End Property
End Class

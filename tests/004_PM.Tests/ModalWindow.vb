''' <summary>
''' Drives a modal window: once the window that a click opens shows, the given steps run on it
''' from the idle loop of its own modal loop; it is closed afterwards if they left it open.
''' </summary>
Friend Module ModalWindow
    Public Sub WhileOpen(Of T As Form)(open As Action, steps As Action(Of T), Optional match As Func(Of T, Boolean) = Nothing)
        Dim failure As Exception = Nothing
        Dim ran As Boolean
        Dim handler As EventHandler = Nothing
        handler = Sub()
                      Dim f As T = Application.OpenForms.OfType(Of T)().LastOrDefault(Function(w) match Is Nothing OrElse match(w))
                      If f Is Nothing OrElse Not f.Visible OrElse Not f.Modal Then Return
                      RemoveHandler Application.Idle, handler
                      ran = True
                      Try
                          steps(f)
                      Catch ex As Exception
                          failure = ex
                      End Try
                      If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                  End Sub
        AddHandler Application.Idle, handler
        Try
            open()
        Finally
            RemoveHandler Application.Idle, handler
        End Try
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
        Assert.True(ran, GetType(T).Name & " did not open. " & String.Join(" / ", MainFormFixture.Messages))
    End Sub

    ''' <summary>
    ''' Answers the file or folder dialog that a click opens with its OK button (Open, Save),
    ''' after typing the given file name.
    ''' </summary>
    Public Sub ChooseFile(open As Action, Optional fileName As String = Nothing)
        WhileOpen(Of Form)(open,
            Sub(f)
                Dim all As List(Of Control) = AllControls(f).ToList()
                If fileName IsNot Nothing Then all.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                all.OfType(Of Button).First(Function(b) {"Open", "Save", "OK"}.Contains(b.Text.Replace("&", ""))).PerformClick()
            End Sub, Function(f) f.GetType().FullName.Contains("DialogForm"))
    End Sub

    Private Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function
End Module

''' <summary>
''' Drives a modal window: once the window that a click opens shows, the given steps run on it
''' from the idle loop of its own modal loop; it is closed afterwards if they left it open.
''' </summary>
Friend Module ModalWindow
    Public Sub WhileOpen(Of T As Form)(open As Action, steps As Action(Of T))
        Dim failure As Exception = Nothing
        Dim ran As Boolean
        Dim handler As EventHandler = Nothing
        handler = Sub()
                      Dim f As T = Application.OpenForms.OfType(Of T)().LastOrDefault()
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
        Assert.True(ran, GetType(T).Name & " did not open.")
    End Sub
End Module

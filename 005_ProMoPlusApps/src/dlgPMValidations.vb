Public Class dlgPMValidations

  Public Sub New(ByVal notPassedValidations As List(Of String))

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    For Each line In notPassedValidations
      ' Each failed validation goes on its own line. An empty list leaves the box empty.
      txtPMValidations.AppendText(line)
      txtPMValidations.AppendText(vbCrLf)
    Next
  End Sub

  Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
    Me.DialogResult = Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub

  Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

End Class

Imports System.Windows.Forms

Public NotInheritable Class clTopMostMessageBox
    Public Shared Function Show(ByVal message As String) As DialogResult
        Return Show(message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.None)
    End Function

    Public Shared Function Show(ByVal message As String, ByVal title As String) As DialogResult
        Return Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.None)
    End Function

    ''' <summary>
    ''' The box is owned by a 1x1 form set to TopMost, so it shows above other windows. Each call
    ''' creates its own owner form and disposes it once the box closes.
    ''' </summary>
    Public Shared Function Show(ByVal message As String, ByVal title As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon) As DialogResult
        'Create a temporary form to serve as the owner of the message box.
        Dim topmostForm As New Form With {
          .Size = New System.Drawing.Size(1, 1),
          .StartPosition = FormStartPosition.Manual}
        Dim rect As System.Drawing.Rectangle = SystemInformation.VirtualScreen
        topmostForm.Location = New Point(rect.Bottom + 10, rect.Right + 10)
        ' The owner form must be shown before the message box so that it exists as a window.
        topmostForm.Show()
        'Give the form the input focus.
        topmostForm.Focus()
        'Bring the form to the top and place in topmost position.
        topmostForm.BringToFront()
        topmostForm.TopMost = True
        'Create the message box owned by the form.
        Dim result As DialogResult = MessageBox.Show(topmostForm, message, title, buttons, icon)
        'Clean up the form. 
        topmostForm.Dispose()
        Return result
    End Function
End Class

''' <summary>
''' The profile dialog of MyApplication's start (PMapps, select only), with more than one profile so
''' that it shows.
''' </summary>
<Collection("MainForm")>
Public Class StartDialogTests

    <Fact>
    Public Sub SelectOnly_ShowsTheListApartFromTheButtons_AndStartReturnsTheSelectedProfile()
        ' A second profile, so that there is more than one and the dialog shows.
        Const other As String = "UnitTest004Other"
        PMApplication.CreatePMApp(other)
        Try
            Dim dlg As New PMapps(True, False, False, True)
            Assert.Equal("", dlg.AutoStartPMappName)
            Dim result As DialogResult
            ' ShowDialog blocks inside open; result is set once the steps have closed the dialog.
            ModalWindow.WhileOpen(Of PMapps)(Sub() result = dlg.ShowDialog(),
                Sub(f)
                    ' Every visible control but the menu strip must lie inside the window and off
                    ' the list.
                    Dim shown As Control() = f.Controls.Cast(Of Control).Where(Function(c) c.Visible AndAlso TypeOf c IsNot MenuStrip).ToArray()
                    Dim list As Control = f.Controls("lstPMapps")
                    Assert.All(shown, Sub(c) Assert.True(f.ClientRectangle.Contains(c.Bounds), c.Name & " lies outside the window"))
                    Assert.All(shown.Where(Function(c) c IsNot list), Sub(c) Assert.False(c.Bounds.IntersectsWith(list.Bounds), c.Name & " lies over the list"))
                    DirectCast(list, ListBox).SelectedItem = other
                    DirectCast(f.Controls("btnStart"), Button).PerformClick()
                End Sub)
            Assert.Equal(DialogResult.OK, result)
            Assert.Equal(other, dlg.SelectedPMappName)
            ' A dialog shown with ShowDialog is not disposed on closing, so it is disposed here.
            dlg.Dispose()
        Finally
            ' The extra profile is deleted even when a check fails.
            PMApplication.DeletePMapp(other)
        End Try
    End Sub
End Class

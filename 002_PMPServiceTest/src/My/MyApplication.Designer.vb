Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.PMPServiceTest.PMPServiceForm
        End Sub

    End Class

End Namespace

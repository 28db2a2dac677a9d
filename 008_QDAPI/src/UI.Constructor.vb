Namespace QDAPI

    ''' <summary>
    ''' The ribbon model that WebMainForm reads: its controls are built when it is created.
    ''' </summary>
    Partial Public Class UI

        Public Sub New()
            InitializeComponent()
            ShowControls()
        End Sub

        ''' <summary>
        ''' Shows every control that InitializeComponent built, as the desktop ribbon shows the
        ''' controls of its designer: the model's controls start hidden.
        ''' </summary>
        Private Sub ShowControls()
            For Each field In GetType(UI).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                Dim ctrl = TryCast(field.GetValue(Me), Elegant.Ui.Control)
                If ctrl IsNot Nothing Then ctrl.Visible = True
            Next
        End Sub

    End Class

End Namespace

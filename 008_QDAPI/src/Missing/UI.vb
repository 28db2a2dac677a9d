Namespace QDAPI

    ''' <summary>
    ''' The ribbon model that WebMainForm reads: its controls are built when it is created.
    ''' </summary>
    Partial Public Class UI

        Public Sub New()
            InitializeComponent()
        End Sub

    End Class

End Namespace

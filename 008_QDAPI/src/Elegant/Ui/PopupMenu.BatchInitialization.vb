Namespace QDAPI.Elegant.Ui

    ''' <summary>
    ''' A popup menu takes a change of its items as one batch, between BeginInit and EndInit. The
    ''' model draws nothing, so there is nothing to hold back meanwhile.
    ''' </summary>
    Partial Public Class PopupMenu
        Implements System.ComponentModel.ISupportInitialize

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace

' Partial progress form that exposes its splash screen manager's wait form. Write-only properties
' set the caption and description, and ShowWaitingForm displays it.
Namespace QDAPI

Partial Public Class frmEditableProgressPanel

    ''' <summary>
    ''' The setter only forwards the value; nothing is stored, so there is no getter.
    ''' </summary>
    Public WriteOnly Property SetCaption As String
        Set(value As String)
            SplashScreenManager1.SetWaitFormCaption(value)
        End Set
    End Property
    Public WriteOnly Property SetDescription As String
        Set(value As String)
            SplashScreenManager1.SetWaitFormDescription(value)
        End Set
    End Property
    Public Sub ShowWaitingForm()
        SplashScreenManager1.ShowWaitForm()
    End Sub
End Class
End Namespace

Namespace QDAPI

    ''' <summary>
    ''' The wait form that frmEditableProgressPanel shows through its SplashScreenManager, with the
    ''' caption and description it sets.
    ''' </summary>
    Public Class WaitForm1
        Inherits DevExpress.XtraWaitForm.WaitForm
    End Class

End Namespace

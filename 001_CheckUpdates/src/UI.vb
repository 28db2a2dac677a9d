' Lets the user stop a running update: the button, the close box and the restart link each set
' UpdateState.MustCancel, disable the button and show a cancelling caption. A user close is
' refused, so the form stays open. On load the window is forced above others, and a one-shot timer
' then returns it to normal z-order.
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Win32
Public Class UI
    ''' <summary>
    ''' Changes only z-order here: callers pass SWP_NOMOVE and SWP_NOSIZE, so the zero position and
    ''' size arguments are ignored.
    ''' </summary>
    Private Declare Function SetWindowPos _
       Lib "user32" (ByVal hwnd As Int32, _
       ByVal hWndInsertAfter As Int32, _
       ByVal x As Int32, _
       ByVal y As Int32, _
       ByVal cx As Int32, _
       ByVal cy As Int32, _
       ByVal wFlags As Int32) As Long
    Const HWND_TOPMOST As Integer = -1
    ''' <summary>
    ''' When True, MakeTopMost does nothing, but MakeNormal still runs.
    ''' </summary>
    Public NotTopmost As Boolean = False
    Const HWND_NOTOPMOST As Integer = -2
    Const SWP_NOMOVE As Integer = &H2
    Const SWP_NOSIZE As Integer = &H1
    Const SWP_NOACTIVATE As Integer = &H10
    Const SWP_SHOWWINDOW As Integer = &H40
    Const TOPMOST_FLAGS As Integer = SWP_NOMOVE Or SWP_NOSIZE


    Private Sub UI_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Other close reasons pass through, while a user close becomes a cancel request and
        ' e.Cancel keeps the form open.
        If e.CloseReason = CloseReason.UserClosing Then
            UpdateState.MustCancel = True
            Button1.Text = My.Resources.Cancelling
            Button1.Enabled = False
            Me.Refresh()
            e.Cancel = True
        End If
    End Sub

    Private Sub UI_Load(sender As Object, e As EventArgs) Handles Me.Load
        TopMost = True

        MakeTopMost(Handle.ToInt32)
        ' The tick disables the timer at once, so the window stays on top only for one interval.
        TimerTopMost.Enabled = True

    End Sub

    Public Sub MakeNormal(ByVal hwnd As Long)
        SetWindowPos(hwnd, HWND_NOTOPMOST, 0, 0, 0, 0, TOPMOST_FLAGS Or SWP_NOACTIVATE Or SWP_SHOWWINDOW)
    End Sub

    Public Sub MakeTopMost(ByVal hwnd As Long)
        If Not NotTopmost Then
            SetWindowPos(hwnd, HWND_TOPMOST, 0, 0, 0, 0, TOPMOST_FLAGS Or SWP_NOACTIVATE Or SWP_SHOWWINDOW)
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        UpdateState.MustCancel = True
        Button1.Text = My.Resources.Cancelling
        Button1.Enabled = False
        Me.Refresh()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim ret = MsgBox(My.Resources.RestartFromBeginning & vbCrLf & vbCrLf & My.Resources.WantToDoThis, MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, My.Resources.RestartAll)
        ' Only OK sets the delete flag together with the cancel request.
        If ret = MsgBoxResult.Ok Then
            UpdateState.MustDeleteAllTempFiles = True
            UpdateState.MustCancel = True
            Button1.Text = My.Resources.Cancelling
            Button1.Enabled = False
            Me.Refresh()
        End If
    End Sub

    Private Sub TimerTopMost_Tick(sender As Object, e As EventArgs) Handles TimerTopMost.Tick
        TimerTopMost.Enabled = False
        MakeNormal(Handle.ToInt32)
    End Sub

End Class

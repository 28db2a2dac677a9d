Imports System.Net
Imports ProMoPlus.Common

Public Class DownloadUpgradeDialog

    ''' <summary>
    ''' The caller sets these fields before showing the dialog: Load puts them into the labels,
    ''' Shown uses SourceURI, FileName and AutoApply, and the database button uses UpgradeID and
    ''' FileName.
    ''' </summary>
    Public UpgradeName As String
    Public FileName As String
    Public SourceURI As String
    Public CurrentVersion As String
    Public NewVersion As String
    Public UpgradeID As Integer
    Public AutoApply As Boolean

    ''' <summary>
    ''' _client is set only while a web download is running, and btnClose_Click checks it to choose
    ''' between cancelling and closing.
    ''' </summary>
    Private _client As WebClient
    ''' <summary>
    ''' The database load reports no progress, so this timer keeps the bar moving while it runs.
    ''' </summary>
    Private WithEvents timer1 As Timer

    Private Sub client_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        ProgressBar1.Value = e.ProgressPercentage
        ' Byte counts are shown in kilobytes with two decimals, so 1536 bytes received shows as
        ' "1.50".
        lblProgress.Text = (e.BytesReceived / 1024).ToString(".00") & "/" & (e.TotalBytesToReceive / 1024).ToString(".00") & " kbytes"
    End Sub


    Private Sub client_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' _client is cleared first so that a later Close click closes the dialog instead of
            ' cancelling.
            _client = Nothing
            ' On success the user is asked whether to apply; if they answer No the dialog stays
            ' open and the database button is enabled again.
            If (Not e.Cancelled) AndAlso (e.Error Is Nothing) Then
                If MessageBox.Show(My.Resources.MsgBoxApplyUpdate, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    CloseMe(True)
                End If
            ElseIf e.Cancelled Then
                MessageBox.Show(My.Resources.MsgBoxDownloadCancelled)
                SetProgressBarValue(0)
            ElseIf e.Error IsNot Nothing Then
                MessageBox.Show(String.Format(My.Resources.MsgBoxDownloadError, e.Error.Message))
            End If
            ' The database button is re-enabled whatever the outcome, so the stored copy can still
            ' be fetched.
            SetDownloadState(True)
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try


    End Sub


    Private Sub DownloadUpgradeDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        lblSourceURI.Text = String.Format(My.Resources.DownloadSourceFile, SourceURI)
        lblDestURI.Text = String.Format(My.Resources.DownloadDestinationFile, FileName)
        lblCurrentVersion.Text = String.Format(My.Resources.DownloadCurrentVersion, CurrentVersion)
        lblNewVersion.Text = String.Format(My.Resources.DownloadNewVersion, NewVersion)
        Me.Text &= " " & UpgradeName
        ' The button starts enabled; Shown disables it again when a web download begins.
        SetDownloadState(True)

    End Sub


    Private Sub btnDownloadFromDB_Click(sender As Object, e As EventArgs) Handles btnDownloadFromDB.Click

        Try
            Me.Cursor = Cursors.WaitCursor
            SetDownloadState(False)
            ' The timer is created once and reused on later clicks, ticking every 400 ms.
            If timer1 Is Nothing Then
                timer1 = New Timer()
                timer1.Interval = 400
            End If

            timer1.Start()

            ' The delegate's BeginInvoke runs PMapp.LoadUpgrades on a thread-pool thread, and
            ' LoadUpgradesCallback runs there too, which is why the setters below marshal to the
            ' UI thread.
            Dim asyncCall = New AsyncLoadUpgradesCaller(AddressOf PMapp.LoadUpgrades)

            asyncCall.BeginInvoke(UpgradeID, _
                                 FileName, _
                                 New AsyncCallback(AddressOf LoadUpgradesCallback), _
                                 Nothing)

        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try

    End Sub

    Private Delegate Function AsyncLoadUpgradesCaller(ByVal updateID As Integer, ByVal fileName As String) As Boolean
    Private Delegate Sub SubDelegate()

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer1.Tick
        ' The bar wraps: one step past Maximum it goes back to Minimum, so it cycles for as long
        ' as the load runs.
        Dim i = ProgressBar1.Value + 1
        If i > ProgressBar1.Maximum Then
            i = ProgressBar1.Minimum
        End If
        ProgressBar1.Value = i
    End Sub

    Private Sub LoadUpgradesCallback(ByVal ar As IAsyncResult)

        Try
            timer1.Stop()
            ' EndInvoke is reached through the AsyncResult's AsyncDelegate; it returns
            ' LoadUpgrades' result or rethrows its exception into the Catch below.
            Dim result = DirectCast(DirectCast(ar, System.Runtime.Remoting.Messaging.AsyncResult). _
                                   AsyncDelegate, AsyncLoadUpgradesCaller).EndInvoke(ar)
            ' A False result shows no message; the button is just enabled again.
            If result Then
                SetProgressBarValue(ProgressBar1.Maximum)
                If MessageBox.Show(My.Resources.MsgBoxApplyUpdate, "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    CloseMe(True)
                End If
            End If
            SetDownloadState(True)
        Catch ex As Exception
            SetDownloadState(True)
            Utility.HandleGeneralError(ex, True, "")
        End Try

    End Sub

    Private Delegate Sub IntegerValueDelegate(value As Integer)

    ''' <summary>
    ''' Each public setter checks InvokeRequired and posts itself back through BeginInvoke, so
    ''' background threads can call it; any exception it raises is swallowed.
    ''' </summary>
    Public Sub SetProgressBarValue(value As Integer)
        Try
            If InvokeRequired Then
                Dim d As New IntegerValueDelegate(AddressOf Me.SetProgressBarValue)
                Me.BeginInvoke(d, New Object() {value})
            Else
                ' Values above Maximum wrap to Minimum, in the same way as the timer tick.
                If value > ProgressBar1.Maximum Then
                    value = ProgressBar1.Minimum
                End If
                ProgressBar1.Value = value
            End If
        Catch

        End Try

    End Sub

    Private Delegate Sub BooleanValueDelegate(value As Boolean)

    Public Sub SetDownloadState(enabled As Boolean)

        Try
            If InvokeRequired Then
                Dim d As New BooleanValueDelegate(AddressOf Me.SetDownloadState)
                Me.BeginInvoke(d, New Object() {enabled})
            Else
                btnDownloadFromDB.Enabled = enabled
                ' The cursor is reset only when enabling; the click handler sets the wait cursor
                ' itself when disabling.
                If enabled Then
                    Me.Cursor = Cursors.Default
                End If
                lblProgress.Text = ""
            End If
        Catch

        End Try

    End Sub

    Public Sub CloseMe(value As Boolean)

        Try
            If InvokeRequired Then
                Dim d As New BooleanValueDelegate(AddressOf Me.CloseMe)
                Me.BeginInvoke(d, New Object() {value})
            Else
                ' The timer is stopped so that no further ticks touch the closing form.
                If timer1 IsNot Nothing Then timer1.Enabled = False
                ' Yes tells the caller to apply the downloaded file, and No means nothing is to be
                ' applied.
                Me.DialogResult = If(value, Windows.Forms.DialogResult.Yes, Windows.Forms.DialogResult.No)
                Me.Close()
            End If
        Catch

        End Try

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click

        Try
            ' During a web download the first Close click only cancels; the completion handler
            ' then reports it and clears _client, so the next click closes.
            If _client IsNot Nothing Then
                _client.CancelAsync()
            Else
                CloseMe(False)
            End If
        Catch ex As Exception
            Utility.HandleGeneralError(ex, True, "")
        End Try

    End Sub


    Private Sub DownloadUpgradeDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' AutoApply skips the web download and loads straight from the database.
        If AutoApply Then
            btnDownloadFromDB_Click(Nothing, Nothing)
        Else
            ' A remote link is downloaded, with its progress; should it fail, the copy in the database can be taken.
            SetDownloadState(False)
            _client = New WebClient()
            AddHandler _client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
            AddHandler _client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted
            _client.DownloadFileAsync(New Uri(SourceURI), FileName)
        End If

    End Sub
End Class

' Holds a serializable record of a window's size, position and state, plus table sort and search
' options, and reapplies the window part to a form. A null setting leaves the form untouched. Size
' and location are restored only when the restored state is normal, and the resulting bounds
' always pass through CommonUtility.ConstrainToScreen.
Imports System.Windows.Forms

<Serializable>
Public Class WindowSetting

  Public TableName As String
  Public WindowSize As Drawing.Size
  Public WindowLocation As Drawing.Point
  Public WindowState As FormWindowState
  Public SortedColumnName As String
  Public SortOrder As Integer
  Public SearchInAllColumns As Boolean

  Public Sub New()

  End Sub

  Public Sub New(name As String, winSize As Drawing.Size, winLocation As Drawing.Point, winState As FormWindowState, sortedColumnName As String, sortOrder As Integer, searchInAllColumns As Boolean)

    TableName = name
    WindowSize = winSize
    WindowLocation = winLocation
    WindowState = winState
    Me.SortedColumnName = sortedColumnName
    Me.SortOrder = sortOrder
    Me.SearchInAllColumns = searchInAllColumns

  End Sub

End Class

Public Class WindowUtility

  Public Shared Sub ApplyWindowSettings(winSetting As WindowSetting, window As Form)

    If winSetting IsNot Nothing Then

      With window
        ' Manual start position keeps the form from choosing its own location over the restored
        ' one.
        .StartPosition = FormStartPosition.Manual
        .WindowState = winSetting.WindowState
        If window.WindowState = FormWindowState.Normal Then
          .Size = winSetting.WindowSize
          .Location = winSetting.WindowLocation
        End If
        .Bounds = CommonUtility.ConstrainToScreen(.Bounds)
      End With
    End If

  End Sub


End Class

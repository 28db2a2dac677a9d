''' <summary>
''' Text column of the list grid: the header keeps its own alignment while the data uses
''' DataAlignment; hyperlink columns draw their text as links.
''' </summary>
Public Class HeaderAndDataAlignColumn
    Inherits DataGridTextBoxColumn

    Private _dataAlignment As HorizontalAlignment = HorizontalAlignment.Left
    Private ReadOnly _fieldSize As Integer
    Private ReadOnly _selBackColor As Color
    Private ReadOnly _selForeColor As Color
    Private ReadOnly _isHyperlink As Boolean

    Public Sub New(fieldSize As Integer, selBackColor As Color, selForeColor As Color, isHyperlink As Boolean, allowNull As Boolean)
        _fieldSize = fieldSize
        _selBackColor = selBackColor
        _selForeColor = selForeColor
        _isHyperlink = isHyperlink
        If fieldSize > 0 Then TextBox.MaxLength = fieldSize
    End Sub

    Public Property DataAlignment As HorizontalAlignment
        Get
            Return _dataAlignment
        End Get
        Set(value As HorizontalAlignment)
            _dataAlignment = value
        End Set
    End Property

    ''' <summary>
    ''' Only the shown text box holds a typed value. Under Mono the Tab that leaves a cell also reaches
    ''' its text box once hidden, as a key press that marks it edited, and the grid would then write
    ''' that old text into the row on which this column is next entered.
    ''' </summary>
    Protected Overrides Function Commit(dataSource As CurrencyManager, rowNum As Integer) As Boolean
        Return Not TextBox.Visible OrElse MyBase.Commit(dataSource, rowNum)
    End Function

    Protected Overloads Overrides Sub Paint(g As Graphics, bounds As Rectangle, source As CurrencyManager, rowNum As Integer, backBrush As Brush, foreBrush As Brush, alignToRight As Boolean)
        Dim text As String = GetText(GetColumnValueAtRow(source, rowNum))
        g.FillRectangle(backBrush, bounds)
        Dim format As New StringFormat With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
        Select Case _dataAlignment
            Case HorizontalAlignment.Right : format.Alignment = StringAlignment.Far
            Case HorizontalAlignment.Center : format.Alignment = StringAlignment.Center
            Case Else : format.Alignment = StringAlignment.Near
        End Select
        Dim font As Font = DataGridTableStyle.DataGrid.Font
        If _isHyperlink AndAlso text <> "" Then
            Using linkFont As New Font(font, FontStyle.Underline)
                g.DrawString(text, linkFont, Brushes.Blue, RectangleF.op_Implicit(bounds), format)
            End Using
        Else
            g.DrawString(text, font, foreBrush, RectangleF.op_Implicit(bounds), format)
        End If
    End Sub

    Private Function GetText(value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return NullText
        If Format <> "" AndAlso TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(Format, FormatInfo)
        Return value.ToString()
    End Function
End Class

''' <summary>
''' Arguments of a list grid cell being formatted (FormatCellEventHandler).
''' </summary>
Public Class DataGridFormatCellEventArgs
    Inherits EventArgs

    Public Sub New(row As Integer, column As Integer, value As Object)
        Me.Row = row
        Me.Column = column
        Me.CurrentCellValue = value
    End Sub

    Public ReadOnly Property Row As Integer
    Public ReadOnly Property Column As Integer
    Public ReadOnly Property CurrentCellValue As Object
End Class

' Adds number format, background colour and pattern fill to the basic cell formatting. Its copy
' runs the base copy first and then writes these four extra values, so copying through
' ICellFormatting carries everything.
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports Qdv.UserApi.Attributes
Imports Qdv.UserApi.Fields
Imports System.Drawing

Namespace QDAPI
Public Class CellFormatting
    Inherits BasicCellFormatting
    Implements ICellFormatting

    Public Overridable Property NumberFormat As String = "" Implements ICellFormatting.NumberFormat
    Public Overridable Property BackgroundColor As Color Implements ICellFormatting.BackgroundColor
    Public Overridable Property PatternColor As Color Implements ICellFormatting.PatternColor
    Public Overridable Property PatternStyle As SpreadsheetGear.Pattern = SpreadsheetGear.Pattern.None Implements ICellFormatting.PatternStyle

    Public Shadows Sub CopyTo(destFormatting As CellFormatting)
        CopyToImpl(destFormatting)
    End Sub

    ''' <summary>
    ''' Shadows hides the base method rather than overriding it. A CellFormatting passed to the base
    ''' CopyTo as a BasicCellFormatting therefore receives only the basic values.
    ''' </summary>
    Protected Shadows Sub CopyToImpl(destFormatting As ICellFormatting) Implements ICellFormatting.CopyTo
        MyBase.CopyToImpl(destFormatting)
        destFormatting.BackgroundColor = Me.BackgroundColor
        destFormatting.NumberFormat = Me.NumberFormat
        destFormatting.PatternColor = Me.PatternColor
        destFormatting.PatternStyle = Me.PatternStyle
    End Sub

End Class

End Namespace

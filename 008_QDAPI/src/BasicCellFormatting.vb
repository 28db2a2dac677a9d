' Holds a cell's basic visual formatting (alignment, font and colour, wrapping, shrinking,
' merging, rotation, underline, super/subscript), with defaults set on the properties themselves.
' The Superscript and Subscript setters keep those two flags mutually exclusive. CopyTo pushes
' every value onto another object through the interface, so a derived class can extend the copy
' with its own values.
Imports Qdv.CommonApi
Imports Qdv.UserApi
Imports Qdv.UserApi.Attributes
Imports Qdv.UserApi.Fields
Imports System.Drawing

Namespace QDAPI
Public Class BasicCellFormatting
    Implements IBasicCellFormatting
    Public Overridable Property HorizontalAlign As ColumnHalign = ColumnHalign.General Implements IBasicCellFormatting.HorizontalAlign
    Public Overridable Property VerticalAlign As ColumnValign = ColumnValign.Bottom Implements IBasicCellFormatting.VerticalAlign
    Public Overridable Property ForeColor As Color Implements IBasicCellFormatting.ForeColor
    Public Overridable Property WrapText As Boolean = False Implements IBasicCellFormatting.WrapText
    Public Overridable Property ShrinkToFit As Boolean = False Implements IBasicCellFormatting.ShrinkToFit
    Public Overridable Property MergeCells As Boolean = False Implements IBasicCellFormatting.MergeCells
    Public Overridable Property Orientation As Integer = 0 Implements IBasicCellFormatting.Orientation
    Public Overridable Property Font As Font Implements IBasicCellFormatting.Font
    Public Overridable Property UnderlineStyle As SpreadsheetGear.UnderlineStyle = SpreadsheetGear.UnderlineStyle.None Implements IBasicCellFormatting.UnderlineStyle

    Private _Superscript As Boolean = False
    ''' <summary>
    ''' Setting True clears Subscript. Setting False leaves Subscript alone. For example, with
    ''' Subscript True, assigning Superscript = True ends with Superscript True and Subscript False.
    ''' The cleared setter receives False, so the two setters never call each other back in a loop.
    ''' </summary>
    Public Overridable Property Superscript As Boolean Implements IBasicCellFormatting.Superscript
        Get
            Return _Superscript
        End Get
        Set(value As Boolean)
            _Superscript = value
            If value Then
                Subscript = False
            End If
        End Set
    End Property

    Private _Subscript As Boolean = False
    Public Overridable Property Subscript As Boolean Implements IBasicCellFormatting.Subscript
        Get
            Return _Subscript
        End Get
        Set(value As Boolean)
            _Subscript = value
            If value Then
                Superscript = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Typed public entry point. The implementation is Protected, so outside code reaches it only
    ''' through this method or the IBasicCellFormatting interface.
    ''' </summary>
    Public Sub CopyTo(destFormatting As BasicCellFormatting)
        CopyToImpl(destFormatting)
    End Sub

    ''' <summary>
    ''' Subscript is written before Superscript, and this order is safe in both cases. If the source
    ''' has Superscript True, the destination ends with Superscript True and Subscript False. If the
    ''' source has Subscript True, writing Superscript False does not clear it. The Font reference
    ''' is assigned directly, not rebuilt.
    ''' </summary>
    Protected Sub CopyToImpl(destFormatting As IBasicCellFormatting) Implements IBasicCellFormatting.CopyTo
        destFormatting.Font = Me.Font
        destFormatting.ForeColor = Me.ForeColor
        destFormatting.HorizontalAlign = Me.HorizontalAlign
        destFormatting.MergeCells = Me.MergeCells
        destFormatting.Orientation = Me.Orientation
        destFormatting.ShrinkToFit = Me.ShrinkToFit
        destFormatting.Subscript = Me.Subscript
        destFormatting.Superscript = Me.Superscript
        destFormatting.UnderlineStyle = Me.UnderlineStyle
        destFormatting.VerticalAlign = Me.VerticalAlign
        destFormatting.WrapText = Me.WrapText
    End Sub


End Class
End Namespace

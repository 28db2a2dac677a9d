' Produces grid row background colors by blending three palettes, one for database rows, one for
' groups and one for color markings, into a cache that is filled lazily on first use. It also
' picks black or white text for a given background. MixColors averages RGB channels and treats
' pure white as neutral, AdjustDark scales channels, and GetLineColor maps stored color-marking
' values to ColorIdx through a fixed translation table.
Namespace QDAPI
Public Class clColorMixer

    ''' <summary>
    ''' Built from ColorTranslation the first time GetLineColor runs.
    ''' </summary>
    Private Shared ColorTranslationList As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Each row pairs a stored marking value (column 0) with the ColorIdx it maps to (column 1).
    ''' </summary>
    Private Shared ColorTranslation(,) As Integer =
   {{0, 0},
    {3, 4},
    {2, 1},
    {5, 5},
    {4, 7},
    {6, 6},
    {7, 3},
    {1, 2}}

    ''' <summary>
    ''' Dimensions 3 x 3 x 8 match the lengths of DBColors, GroupColors and ColorColors.
    ''' </summary>
    Private Shared mycolors(2, 2, 7) As System.Drawing.Color

    Private Shared DBColors() As System.Drawing.Color = {Drawing.Color.White, Drawing.Color.LightBlue, Drawing.Color.LightCyan}
    Private Shared GroupColors() As System.Drawing.Color = {Drawing.Color.White, Drawing.Color.Gainsboro, Drawing.Color.WhiteSmoke}
    Private Shared ColorColors() As System.Drawing.Color = {Drawing.Color.White, Drawing.Color.PaleGreen, Drawing.Color.Khaki, Drawing.Color.Salmon, Drawing.Color.PaleTurquoise, Drawing.Color.SandyBrown, Drawing.Color.Plum, Drawing.Color.LightPink}

    Public Shared Function GetMatchingForeColor(ByVal BackColor As System.Drawing.Color) As System.Drawing.Color
        ' Weighted brightness: the square root of the squared channels weighted 0.241 (R), 0.691
        ' (G) and 0.068 (B). The weights sum to 1, so the result lies in 0..255. White gives 255,
        ' so the text is black; pure blue gives sqrt(65025*0.068) ≈ 66, so the text is white.
        Dim luma As Integer = CType(Math.Sqrt(CType(BackColor.R, UInteger) * CType(BackColor.R, UInteger) * 0.241 + CType(BackColor.B, UInteger) * CType(BackColor.B, UInteger) * 0.068 + CType(BackColor.G, UInteger) * CType(BackColor.G, UInteger) * 0.691), UInteger)
        If luma > 130 Then
            Return Drawing.Color.Black
        Else
            Return Drawing.Color.White
        End If
    End Function

    Public Shared Function MixColors(ByVal c1 As System.Drawing.Color, ByVal c2 As System.Drawing.Color) As System.Drawing.Color
        Dim red1 As Integer = c1.R
        Dim green1 As Integer = c1.G
        Dim blue1 As Integer = c1.B
        Dim red2 As Integer = c2.R
        Dim green2 As Integer = c2.G
        Dim blue2 As Integer = c2.B
        Dim red As Integer = 0
        Dim green As Integer = 0
        Dim blue As Integer = 0
        ' Pure white acts as neutral, so mixing with it returns the other color unchanged.
        ' Otherwise each channel is averaged, for example (200,100,0) with (100,50,0) gives
        ' (150,75,0). The result is opaque.
        If red1 = 255 And green1 = 255 And blue1 = 255 Then
            Return c2
        ElseIf red2 = 255 And green2 = 255 And blue2 = 255 Then
            Return c1
        Else
            red = System.Math.Min(CInt((red1 + red2) * 0.5), 255)
            green = System.Math.Min(CInt((green1 + green2) * 0.5), 255)
            blue = System.Math.Min(CInt((blue1 + blue2) * 0.5), 255)
            Return System.Drawing.Color.FromArgb(Convert.ToByte(red), Convert.ToByte(green), Convert.ToByte(blue))
        End If
    End Function

    Public Shared Function MixColors(ByVal c1 As System.Drawing.Color, ByVal c2 As System.Drawing.Color, ByVal c3 As System.Drawing.Color) As System.Drawing.Color
        Dim red1 As Integer = c1.R
        Dim green1 As Integer = c1.G
        Dim blue1 As Integer = c1.B
        Dim red2 As Integer = c2.R
        Dim green2 As Integer = c2.G
        Dim blue2 As Integer = c2.B
        Dim red3 As Integer = c3.R
        Dim green3 As Integer = c3.G
        Dim blue3 As Integer = c3.B
        Dim red As Integer = 0
        Dim green As Integer = 0
        Dim blue As Integer = 0
        ' Any white input is dropped and the other two are mixed, so white, white and X yields X.
        ' Without white, (90,30,0), (30,30,30) and (0,0,60) give (40,20,30).
        If red1 = 255 And green1 = 255 And blue1 = 255 Then
            Return MixColors(c2, c3)
        ElseIf red2 = 255 And green2 = 255 And blue2 = 255 Then
            Return MixColors(c1, c3)
        ElseIf red3 = 255 And green3 = 255 And blue3 = 255 Then
            Return MixColors(c1, c2)
        Else
            red = System.Math.Min(CInt((red1 + red2 + red3) / 3), 255)
            green = System.Math.Min(CInt((green1 + green2 + green3) / 3), 255)
            blue = System.Math.Min(CInt((blue1 + blue2 + blue3) / 3), 255)
            Return System.Drawing.Color.FromArgb(Convert.ToByte(red), Convert.ToByte(green), Convert.ToByte(blue))
        End If
    End Function

    ''' <summary>
    ''' Multiplies each channel by darklevel; values below 1 darken, and values above 1 brighten,
    ''' capped at 255. For example, Gainsboro (220,220,220) at 0.95 becomes (209,209,209).
    ''' </summary>
    Public Shared Function AdjustDark(ByVal c1 As System.Drawing.Color, ByVal darklevel As Single) As System.Drawing.Color
        Dim red As Integer = c1.R * darklevel
        Dim green As Integer = c1.G * darklevel
        Dim blue As Integer = c1.B * darklevel

        If red > 255 Then
            red = 255
        End If
        If green > 255 Then
            green = 255
        End If
        If blue > 255 Then
            blue = 255
        End If
        Return System.Drawing.Color.FromArgb(Convert.ToByte(red), Convert.ToByte(green), Convert.ToByte(blue))
    End Function

    Public Shared Function GetLineColor(ByVal DBColoridx As QDAPI.Estimate.ColorMarking) As QDAPI.ColorIdx
        If ColorTranslationList Is Nothing Then
            ColorTranslationList = New Dictionary(Of Integer, Integer)
            For i As Integer = 0 To UBound(ColorTranslation, 1)
                ColorTranslationList.Add(ColorTranslation(i, 0), ColorTranslation(i, 1))
            Next
        End If
        ' Marking values missing from the table fall back to white.
        If ColorTranslationList.ContainsKey(DBColoridx) Then
            Return ColorTranslationList(DBColoridx)
        Else
            Return ColorIdx.White
        End If
    End Function

    Public Shared Function GetColor(ByVal DBrow As DBidx, ByVal GroupRow As GroupIdx, ByVal ColorRow As ColorIdx) As System.Drawing.Color
        ' An unset Color has ARGB 0, while every mixed result is opaque, so this check fills the
        ' cache exactly once.
        If mycolors(0, 0, 0).ToArgb = 0 Then
            ' The shared group shades are darkened by 5% before mixing, so rows in groups stand
            ' out a little more.
            GroupColors(1) = AdjustDark(Drawing.Color.Gainsboro, (0.95))
            GroupColors(2) = AdjustDark(Drawing.Color.WhiteSmoke, (0.95))
            For DB As Integer = 0 To UBound(DBColors)
                For Group As Integer = 0 To UBound(GroupColors)
                    For Colors As Integer = 0 To UBound(ColorColors)
                        mycolors(DB, Group, Colors) = MixColors(DBColors(DB), GroupColors(Group), ColorColors(Colors))
                    Next
                Next
            Next
        End If

        ' Indices must lie within 0..2, 0..2 and 0..7, or the array access throws.
        Return mycolors(DBrow, GroupRow, ColorRow)
    End Function

End Class
End Namespace

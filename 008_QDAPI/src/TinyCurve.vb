' Paints a small preview of a repartition curve onto PictureBox1 using Friend fields that other
' code in the assembly sets. The curve kind chooses an orange caption, and Peaks adds a second
' line of text. The 184 points are drawn either as a smoothed curve or as straight segments.
' Relative-percent curves also get translucent colored bands, one for each flat run of the points,
' so all fields must be filled before the box paints.
Imports QDAPI.clReadCurves
Imports LorsaTro.Common

Namespace QDAPI
Public Class TinyCurve

    ''' <summary>
    ''' "CURVE" draws a spline through pts; any other value, including empty, draws straight
    ''' segments.
    ''' </summary>
    Friend typeofgraphic As String = ""
    Friend KindOfCurve As TypeOfRepartitionCurve
    ''' <summary>
    ''' Holds 184 points, indices 0 to 183, and every one is drawn, so slots left unset are drawn at
    ''' (0,0).
    ''' </summary>
    Friend pts(183) As System.Drawing.Point
    ''' <summary>
    ''' Shown in dark blue under the caption only when KindOfCurve is Peaks.
    ''' </summary>
    Friend textForTinyPicCurve As String = ""

    Private Sub PictureBox1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint

        Dim KindOfCurveString As String = ""
        Dim stTextPeaks As String = ""
        ' Only Peaks fills stTextPeaks; every other kind leaves it empty, so the second text line
        ' is skipped.
        Select Case KindOfCurve
            Case TypeOfRepartitionCurve.Graphic
                KindOfCurveString = "Graphic"
            Case TypeOfRepartitionCurve.MonthlyPercent
                KindOfCurveString = "Monthly %"
            Case TypeOfRepartitionCurve.Points
                KindOfCurveString = "Points"
            Case TypeOfRepartitionCurve.RelativePercent
                KindOfCurveString = "Relative %"
            Case TypeOfRepartitionCurve.Peaks
                KindOfCurveString = "Peaks"
                stTextPeaks = textForTinyPicCurve
        End Select

        Dim fontinfo As Font = New Font("Arial", 8, FontStyle.Regular)
        e.Graphics.DrawString(KindOfCurveString, fontinfo, Brushes.Orange, New Point(120, 1))
        If Not stTextPeaks = "" Then
            e.Graphics.DrawString(stTextPeaks, fontinfo, Brushes.DarkBlue, New Point(110, 14))
        End If


        e.Graphics.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
        Dim myPen As Pen = New Pen(Color.FromArgb(10, 10, 140))
        myPen.Width = 1

        Dim myPenMyRed As Pen = New Pen(Color.FromArgb(140, 10, 140))


        Select Case typeofgraphic
            Case "CURVE"
                e.Graphics.DrawCurve(myPen, pts)
            Case Else
                e.Graphics.DrawLines(myPen, pts)
        End Select

        ' Draw the background color in the relative percent pic curve
        If KindOfCurve = TypeOfRepartitionCurve.RelativePercent Then
            Dim myPen2 As Pen
            Dim MySign As String = Common.DecimalSeparator
            Dim NewRect() As Rectangle
            Dim i As Integer
            Dim j As Integer

            Dim mycolors(12) As System.Drawing.Color
            mycolors(0) = Drawing.Color.LightBlue
            mycolors(1) = Drawing.Color.LightCoral
            mycolors(2) = Drawing.Color.LightCyan
            mycolors(3) = Drawing.Color.LightGray
            mycolors(4) = Drawing.Color.LightGreen
            mycolors(5) = Drawing.Color.LightPink
            mycolors(6) = Drawing.Color.LightSeaGreen
            mycolors(7) = Drawing.Color.LightSkyBlue
            mycolors(8) = Drawing.Color.LightSlateGray
            mycolors(9) = Drawing.Color.LightSteelBlue

            j = 0
            Dim cpt As Integer = 0
            Dim mycolorsCpt As Integer = 5
            ' A band closes whenever Y differs from the previous point, or at the last index so
            ' the final flat run is filled too. For example, with j = 0 and the first change at i
            ' = 10, the band starts at x 1, just below pts(9).Y, is pts(10).X - 2 wide and 50
            ' high, and then j becomes 10.
            For i = 1 To 183

                ' --------------------------------------------------------------    
                If Not pts(i).Y = pts(i - 1).Y Or i = 183 Then

                    ' Make the color lighter
                    For colorIndex As Integer = 0 To 9
                        ' Alpha 75 makes the fills translucent, so the curve drawn earlier still
                        ' shows through them.
                        mycolors(colorIndex) = System.Drawing.Color.FromArgb(75, mycolors(colorIndex).R, mycolors(colorIndex).G, mycolors(colorIndex).B)
                    Next


                    ReDim Preserve NewRect(cpt)
                    Dim fill As New System.Drawing.SolidBrush(mycolors(mycolorsCpt))

                    Dim myrec As New Rectangle(j + 1, pts(i - 1).Y + 1, pts(i).X - j - 2, 50)
                    ' Colors start at index 5 and wrap from 9 back to 0, so only the ten assigned
                    ' entries are ever used.
                    mycolorsCpt = mycolorsCpt + 1
                    If mycolorsCpt > 9 Then mycolorsCpt = 0

                    e.Graphics.FillRectangle(fill, myrec)
                    fill.Dispose()

                    NewRect(cpt) = myrec
                    cpt = cpt + 1
                    j = i
                End If

            Next

            myPen2 = New Pen(Color.FromArgb(255, 255, 255))
            myPen2.Width = 0
            ' Outlines every band collected in NewRect in white, separating neighbouring bands.
            e.Graphics.DrawRectangles(myPen2, NewRect)
            myPen2.Dispose()

        End If

        fontinfo.Dispose()
        myPen.Dispose()
        myPenMyRed.Dispose()
    End Sub
End Class
End Namespace

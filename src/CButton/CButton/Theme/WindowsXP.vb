' Paints a rounded-corner push-button face onto a paint event's Graphics, then its centered
' caption, using colors built with ColorMath.FromRgbClamped. The constructor captures the bounds
' that every drawing method measures from. DrawTheme first paints a dark outer border and then a
' state-specific stack of layers. Each layer's rounded shape comes from DrawControlBox. DrawText
' reads the TextFX flag that DrawTheme stores, so DrawTheme must run before DrawText in the same
' paint for the caption highlight to follow the current setting.
Imports ColorEffects

Namespace CButton.Theme
Public Class WindowsXP
    ''' <summary>
    ''' Set only in the constructor, so after the control is resized, drawing with the new size
    ''' needs a new instance.
    ''' </summary>
    Dim rectBounds As Rectangle
    ''' <summary>
    ''' Written by DrawTheme and read by DrawText; when True, DrawText draws a translucent white
    ''' copy of the caption behind the real one.
    ''' </summary>
    Dim TextFX As Boolean

    Public Sub New(ByVal Owner As Rectangle)
        rectBounds = Owner
    End Sub

    ''' <summary>
    ''' Fills g as a rectangle whose corners are rounded with radius e. It draws a circle of
    ''' diameter 2e in each corner, then two overlapping rectangles. For example, with e=2 and
    ''' g=(0,0,75,23), the circles are 4x4 at x 0 or 70 and y 0 or 18, and the rectangles are
    ''' (0,2,75,19) and (2,0,71,23).
    ''' </summary>
    Private Sub DrawControlBox(ByVal b As Brush, ByVal e As Integer, ByVal g As Rectangle, ByVal ee As System.Windows.Forms.PaintEventArgs)
        Dim p1, p2, p3, p4 As Point
        p1 = New Point(g.Left, g.Top)
        p2 = New Point(g.Left + g.Width, g.Top)
        p3 = New Point(g.Left, g.Top + g.Height)
        p4 = New Point(g.Left + g.Width, g.Top + g.Height)
        ee.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ee.Graphics.FillEllipse(b, New Rectangle(p1.X, p1.Y, e * 2, e * 2))
        ee.Graphics.FillEllipse(b, New Rectangle(p3.X, p3.Y - (e * 2) - 1, e * 2, e * 2))
        ee.Graphics.FillEllipse(b, New Rectangle(p2.X - (e * 2) - 1, p2.Y, e * 2, e * 2))
        ee.Graphics.FillEllipse(b, New Rectangle(p4.X - (e * 2) - 1, p4.Y - (e * 2) - 1, e * 2, e * 2))
        ' Only the corner circles are antialiased; the straight rectangles are drawn with default
        ' smoothing so their edges land on whole pixels.
        ee.Graphics.SmoothingMode = Drawing2D.SmoothingMode.Default
        ' Together the two rectangles form a cross that covers everything except the four corner
        ' squares, which the circles have already rounded.
        ee.Graphics.FillRectangle(b, New Rectangle(p1.X, p1.Y + e, g.Width, g.Height - (e * 2)))
        ee.Graphics.FillRectangle(b, New Rectangle(p1.X + e, p1.Y, g.Width - (e * 2), g.Height))
    End Sub

    Private Sub DrawOuterBorder(ByVal ee As System.Windows.Forms.PaintEventArgs, ByVal ValueState As States)
        Dim borderBrush As Brush
        If ValueState = States.Disabled Then
            borderBrush = New SolidBrush(ColorMath.FromRgbClamped(201, 199, 186))
        Else
            borderBrush = New SolidBrush(ColorMath.FromRgbClamped(0, 60, 116))
        End If
        ' Covers the full bounds with radius 2; every state layer is inset by at least one pixel,
        ' so this stays visible as a one-pixel rim.
        DrawControlBox(borderBrush, 2, New Rectangle(rectBounds.Left, rectBounds.Top, rectBounds.Width, rectBounds.Height), ee)
        borderBrush.Dispose()
    End Sub
    Private Sub DrawDisabled(ByVal ee As System.Windows.Forms.PaintEventArgs)
        Dim fillBrush As Brush = New SolidBrush(ColorMath.FromRgbClamped(245, 244, 234))
        ' Inset one pixel so the grey outer rim from DrawOuterBorder frames this pale fill.
        DrawControlBox(fillBrush, 1, New Rectangle(rectBounds.Left + 1, rectBounds.Top + 1, rectBounds.Width - 2, rectBounds.Height - 2), ee)
        fillBrush.Dispose()
    End Sub

    Private Sub DrawFocused(ByVal ee As System.Windows.Forms.PaintEventArgs)
        Dim glossLineColor1, glossLineColor2, glossLineColor3 As Color
        Dim glossPath As Drawing2D.LinearGradientBrush
        Dim cb As Drawing2D.ColorBlend              'For the Gradient inside the control

        cb = New Drawing2D.ColorBlend()

        ' Draw/Fill Border Stuff
        glossLineColor1 = ColorMath.FromRgbClamped(194, 219, 255)
        glossLineColor2 = ColorMath.FromRgbClamped(140, 180, 242)

        ' The gradient runs vertically from y=1 to Height-1, so the colored ring shades from light
        ' at the top to darker at the bottom.
        glossPath = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, rectBounds.Height - 1), glossLineColor1, glossLineColor2)
        glossPath.GammaCorrection = True
        ' The fill at the end of this method is inset three pixels, so only a two-pixel band of
        ' this blue box stays visible as the focus ring.
        DrawControlBox(glossPath, 1, New Rectangle(rectBounds.Left + 1, rectBounds.Top + 1, rectBounds.Width - 2, rectBounds.Height - 2), ee)
        ' End Draw Border Stuff

        ' Top Line
        ee.Graphics.DrawLine(New Pen(ColorMath.FromRgbClamped(206, 231, 255)), 2, 1, rectBounds.Width - 3, 1)

        ' End of Line

        ' Bottom Line
        ee.Graphics.DrawLine(New Pen(ColorMath.FromRgbClamped(105, 130, 238)), 2, rectBounds.Height - 2, rectBounds.Width - 3, rectBounds.Height - 2)

        ' End of Line

        'Fill Gradient
        glossLineColor1 = ColorMath.FromRgbClamped(255, 255, 255)
        glossLineColor2 = ColorMath.FromRgbClamped(244, 242, 232)
        glossLineColor3 = ColorMath.FromRgbClamped(220, 215, 203)

        glossPath = New Drawing2D.LinearGradientBrush(New Point(rectBounds.Left, rectBounds.Top + 1), New Point(rectBounds.Left, rectBounds.Height - 1), glossLineColor1, glossLineColor3)
        cb.Colors = New Color() {glossLineColor1, glossLineColor2, glossLineColor3}
        ' The middle stop sits five pixels above the bottom. For Height 23 it is 18/23, about
        ' 0.78, so the fill stays near white for most of its height and darkens only in the last
        ' few pixels.
        cb.Positions = New Single() {0.0!, CSng((rectBounds.Height - 5) / rectBounds.Height), 1.0!}
        glossPath.InterpolationColors = cb
        glossPath.GammaCorrection = True
        ee.Graphics.FillRectangle(glossPath, rectBounds.Left + 3, rectBounds.Top + 3, rectBounds.Width - 6, rectBounds.Height - 6)
        'End Fill Gradient

    End Sub

    Private Sub DrawPressed(ByVal ee As System.Windows.Forms.PaintEventArgs)

        Dim glossLineColor1, glossLineColor2, glossLineColor3 As Color
        Dim glossPath As Drawing2D.LinearGradientBrush
        Dim cb As Drawing2D.ColorBlend              'For the Gradient inside the control

        'Fill Gradient
        cb = New Drawing2D.ColorBlend()

        glossLineColor1 = ColorMath.FromRgbClamped(209, 204, 193)
        glossLineColor2 = ColorMath.FromRgbClamped(227, 226, 218)
        glossLineColor3 = ColorMath.FromRgbClamped(239, 238, 234)

        glossPath = New Drawing2D.LinearGradientBrush(New Point(0, rectBounds.Top + 1), New Point(0, rectBounds.Height - 1), glossLineColor1, glossLineColor3)
        cb.Colors = New Color() {glossLineColor1, glossLineColor2, glossLineColor2, glossLineColor3}
        ' Four stops give a short band at each end and a flat middle band. With Height 23 they are
        ' 0, 4/23 (about 0.17), 18/23 (about 0.78) and 1. The stops stay in ascending order only
        ' while Height is at least 9.
        cb.Positions = New Single() {0.0!, CSng(4 / rectBounds.Height), CSng((rectBounds.Height - 5) / rectBounds.Height), 1.0!}
        glossPath.InterpolationColors = cb
        glossPath.GammaCorrection = True
        'End Fill Gradient

        ' Draw/Fill Border Stuff
        DrawControlBox(glossPath, 1, New Rectangle(rectBounds.Left + 1, rectBounds.Top + 1, rectBounds.Width - 2, rectBounds.Height - 2), ee)
        ' End Draw Border Stuff

        ' Left  Line
        ee.Graphics.DrawLine(New Pen(glossLineColor1), rectBounds.Left + 1, rectBounds.Top + 2, rectBounds.Left + 1, rectBounds.Height - 3)

        ' End of Line

    End Sub

    Private Sub DrawMouseOver(ByVal ee As System.Windows.Forms.PaintEventArgs)

        Dim glossLineColor1, glossLineColor2, glossLineColor3 As Color
        Dim glossPath As Drawing2D.LinearGradientBrush
        Dim cb As Drawing2D.ColorBlend              'For the Gradient inside the control

        cb = New Drawing2D.ColorBlend()

        ' Draw/Fill Border Stuff
        glossLineColor1 = ColorMath.FromRgbClamped(255, 218, 140)
        glossLineColor2 = ColorMath.FromRgbClamped(255, 184, 52)

        ' Uses the same layering as the focused state: an orange gradient box inset one pixel,
        ' highlight lines on top, then a fill inset three pixels, which leaves a two-pixel orange
        ' ring.
        glossPath = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, rectBounds.Height - 1), glossLineColor1, glossLineColor2)
        glossPath.GammaCorrection = True
        DrawControlBox(glossPath, 1, New Rectangle(rectBounds.Left + 1, rectBounds.Top + 1, rectBounds.Width - 2, rectBounds.Height - 2), ee)
        ' End Draw Border Stuff

        ' Top Line
        ee.Graphics.DrawLine(New Pen(ColorMath.FromRgbClamped(255, 240, 207)), 2, 1, rectBounds.Width - 3, 1)

        ' End of Line

        ' Bottom Line
        ee.Graphics.DrawLine(New Pen(ColorMath.FromRgbClamped(229, 151, 0)), 2, rectBounds.Height - 2, rectBounds.Width - 3, rectBounds.Height - 2)

        ' End of Line

        ' Fill Gradient
        glossLineColor1 = ColorMath.FromRgbClamped(255, 255, 255)
        glossLineColor2 = ColorMath.FromRgbClamped(244, 242, 232)
        glossLineColor3 = ColorMath.FromRgbClamped(220, 215, 203)

        glossPath = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, rectBounds.Height - 1), glossLineColor1, glossLineColor3)
        cb.Colors = New Color() {glossLineColor1, glossLineColor2, glossLineColor3}
        cb.Positions = New Single() {0.0!, CSng((rectBounds.Height - 5) / rectBounds.Height), 1.0!}
        glossPath.InterpolationColors = cb
        glossPath.GammaCorrection = True
        ee.Graphics.FillRectangle(glossPath, rectBounds.Left + 3, rectBounds.Top + 3, rectBounds.Width - 6, rectBounds.Height - 6)
        'End Fill Gradient

    End Sub

    Private Sub DrawNormal(ByVal ee As System.Windows.Forms.PaintEventArgs)
        Dim glossLineColor1, glossLineColor2, glossLineColor3 As Color
        Dim glossPath As Drawing2D.LinearGradientBrush
        Dim cb As Drawing2D.ColorBlend              'For the Gradient inside the control

        ' Fill Gradient
        cb = New Drawing2D.ColorBlend()

        glossLineColor1 = ColorMath.FromRgbClamped(255, 255, 255)
        glossLineColor2 = ColorMath.FromRgbClamped(244, 242, 232)
        glossLineColor3 = ColorMath.FromRgbClamped(220, 215, 203)

        glossPath = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, rectBounds.Height - 1), glossLineColor1, glossLineColor3)
        cb.Colors = New Color() {glossLineColor1, glossLineColor2, glossLineColor3}
        cb.Positions = New Single() {0.0!, CSng((rectBounds.Height - 5) / rectBounds.Height), 1.0!}
        glossPath.InterpolationColors = cb
        glossPath.GammaCorrection = True
        'End Fill Gradient

        ' Draw/Fill Border Stuff
        DrawControlBox(glossPath, 1, New Rectangle(rectBounds.Left + 1, rectBounds.Top + 1, rectBounds.Width - 2, rectBounds.Height - 2), ee)
        ' End Draw Border Stuff

        'Right Line
        ee.Graphics.DrawLine(New Pen(glossLineColor3), rectBounds.Width - 2, 2, rectBounds.Width - 2, rectBounds.Height - 3)

        ' End of Line

    End Sub

    ''' <summary>
    ''' The outer border must come first because each state's layers paint over its inside. A state not
    ''' listed here gets only the outer border.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal state As States, ByVal TextFX As Boolean)
        DrawOuterBorder(e, state)
        ' Kept in the field because DrawText takes no such parameter and relies on the value from
        ' the latest DrawTheme call.
        Me.TextFX = TextFX
        Select Case state
            Case States.Normal

                DrawNormal(e)

            Case States.MouseOver

                DrawMouseOver(e)

            Case States.Focused

                DrawFocused(e)

            Case States.MouseDown

                DrawPressed(e)

            Case States.Disabled

                DrawDisabled(e)
        End Select
    End Sub

    ''' <summary>
    ''' Centers the caption in the bounds shrunk by two pixels and trims it with an ellipsis when it
    ''' does not fit. The drawing offsets depend on the state: pressed text moves one pixel right
    ''' and down from its usual (1,1) origin, and disabled text uses the system GrayText color with
    ''' no highlight.
    ''' </summary>
    Public Sub DrawText(ByVal e As PaintEventArgs, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color)
        Dim format As StringFormat
        Dim textBrush As Brush
        format = New StringFormat
        format.LineAlignment = StringAlignment.Center
        format.Alignment = StringAlignment.Center
        format.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.MeasureString(text, font, New SizeF(rectBounds.Width - 2, rectBounds.Height - 2), format)
        ' Concatenating with an empty string turns a Nothing caption into a String before it is
        ' drawn.
        text = text & ""

        Select Case s
            Case States.MouseDown
                If TextFX Then
                    ' Alpha 191 of 255 is about 75 percent opacity. This copy is drawn one pixel
                    ' below and right of the real text and goes first, so the real text covers it.
                    textBrush = New SolidBrush(Color.FromArgb(191, Color.White))
                    e.Graphics.DrawString(text, font, textBrush, New RectangleF(3, 3, rectBounds.Width - 2, rectBounds.Height - 2), format)
                    textBrush.Dispose()
                End If
                textBrush = New SolidBrush(forecolor)
                e.Graphics.DrawString(text, font, textBrush, New RectangleF(2, 2, rectBounds.Width - 2, rectBounds.Height - 2), format)
            Case States.Disabled
                textBrush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
                e.Graphics.DrawString(text, font, textBrush, New RectangleF(1, 1, rectBounds.Width - 2, rectBounds.Height - 2), format)
            Case Else
                If TextFX Then
                    textBrush = New SolidBrush(Color.FromArgb(191, Color.White))
                    e.Graphics.DrawString(text, font, textBrush, New RectangleF(2, 2, rectBounds.Width - 2, rectBounds.Height - 2), format)
                    textBrush.Dispose()
                End If
                textBrush = New SolidBrush(forecolor)
                e.Graphics.DrawString(text, font, textBrush, New RectangleF(1, 1, rectBounds.Width - 2, rectBounds.Height - 2), format)
        End Select
        ' Each branch assigns a new brush after any highlight brush has been disposed, so this
        ' releases the brush for the main text.
        textBrush.Dispose()
        format.Dispose()
    End Sub

End Class
End Namespace

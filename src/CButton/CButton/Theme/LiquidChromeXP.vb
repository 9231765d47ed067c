' Paints a chrome-style button face and its caption onto a PaintEventArgs surface, sized from a
' rectangle given at construction. DrawTheme first lays a dark or, when disabled, pale rounded
' outline over the whole area through DrawBack, then picks one state routine that stacks
' progressively inset rounded fills, most ending in a vertical gradient. Every rounded fill goes
' through GradRect. DrawTheme stores the text-effect flag that DrawText reads, so DrawTheme should
' run before DrawText in each paint.
Imports System.Drawing.Drawing2D

Namespace CButton.Theme
Public Class LiquidChromeXP

    ''' <summary>
    ''' Only Width and Height are read from this, so the owner's position is ignored and all drawing
    ''' is placed relative to the surface origin.
    ''' </summary>
    Dim Rectangle As Rectangle
    Sub New(Owner As Rectangle)
        Rectangle = Owner
    End Sub

    ''' <summary>
    ''' Fills a rounded rectangle with corner diameter e*2: four ellipses for the corners, then a
    ''' horizontal and a vertical band for the body. Example g=(1,1,100,30), e=3: ellipses 6x6 at
    ''' (1,1), (1,23), (94,1), (94,23); bands (1,4,100,24) and (4,1,94,30).
    ''' </summary>
    Private Sub GradRect(b As Brush, e As Integer, g As Rectangle, ByVal o As PaintEventArgs)
        Dim point1, point2, point3, point4 As Point
        point1 = New Point(g.Left, g.Top)
        point3 = New Point(g.Left + g.Width, g.Top)
        point2 = New Point(g.Left, g.Top + g.Height)
        point4 = New Point(g.Left + g.Width, g.Top + g.Height)

        o.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        o.Graphics.FillEllipse(b, New Rectangle(point1.X, point1.Y, e * 2, e * 2))
        o.Graphics.FillEllipse(b, New Rectangle(point2.X, point2.Y - (e * 2) - 1, e * 2, e * 2))
        o.Graphics.FillEllipse(b, New Rectangle(point3.X - (e * 2) - 1, point3.Y, e * 2, e * 2))
        o.Graphics.FillEllipse(b, New Rectangle(point4.X - (e * 2) - 1, point4.Y - (e * 2) - 1, e * 2, e * 2))
        ' Smoothing is reset before the bands, so the straight fills, and any later fills on this
        ' Graphics, are drawn without anti-aliasing.
        o.Graphics.SmoothingMode = SmoothingMode.Default

        o.Graphics.FillRectangle(b, New Rectangle(point1.X, point1.Y + e, g.Width, g.Height - (e * 2)))
        o.Graphics.FillRectangle(b, New Rectangle(point1.X + e, point1.Y, g.Width - (e * 2), g.Height))

    End Sub

    ''' <summary>
    ''' Paints the outer frame at radius 4 over the full area; the state routines cover it from
    ''' inset 1, leaving a one-pixel ring visible.
    ''' </summary>
    Private Sub DrawBack(ByVal b As PaintEventArgs, e As States)
        Dim br As Brush
        Select Case e

            Case States.Disabled
                br = New SolidBrush(Color.FromArgb(201, 199, 186))
            Case Else
                br = New SolidBrush(Color.FromArgb(35, 55, 85))
        End Select : GradRect(br, 4, New Rectangle(0, 0, Rectangle.Width, Rectangle.Height), b)
    End Sub

    Private Sub DrawGradientBack(ByVal b As PaintEventArgs)
        Dim Gradient As Brush = New SolidBrush(Color.FromArgb(245, 244, 234))
        GradRect(Gradient, 3, New Rectangle(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), b)
    End Sub

    ''' <summary>
    ''' The white layer shares the gray layer's right and bottom edges but starts a pixel further
    ''' in, leaving gray only along the top and left; the gradient then stops a pixel short, leaving
    ''' a white line at right and bottom.
    ''' </summary>
    Private Sub DrawPressed(ByVal b As PaintEventArgs)
        Dim c1, c2 As Color
        Dim BackBrush As SolidBrush
        Dim GradBrush As LinearGradientBrush

        BackBrush = New SolidBrush(Color.FromArgb(137, 141, 146))
        GradRect(BackBrush, 3, New Rectangle(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), b)

        BackBrush = New SolidBrush(Color.FromArgb(255, 255, 255))
        GradRect(BackBrush, 3, New Rectangle(2, 2, Rectangle.Width - 3, Rectangle.Height - 3), b)

        c1 = Color.FromArgb(170, 175, 185)
        c2 = Color.FromArgb(230, 232, 234)

        ' The gradient spans y=1 to Height-1, so colors change by row only.
        GradBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, Rectangle.Height - 1), c1, c2)
        GradBrush.GammaCorrection = True

        GradRect(GradBrush, 1, New Rectangle(2, 2, Rectangle.Width - 4, Rectangle.Height - 4), b)

    End Sub

    ''' <summary>
    ''' Same layering as DrawMouseOver in blue tones: a pale ring, a dark ring, a bright fill at
    ''' radius 2, then the gradient inset 3.
    ''' </summary>
    Private Sub DrawFocused(ByVal b As PaintEventArgs)

        Dim c1, c2, c3 As Color
        Dim BackBrush As SolidBrush
        Dim GradBrush As LinearGradientBrush
        Dim Blend As ColorBlend

        Blend = New ColorBlend()

        BackBrush = New SolidBrush(Color.FromArgb(153, 214, 255))
        GradRect(BackBrush, 3, New Rectangle(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), b)

        BackBrush = New SolidBrush(Color.FromArgb(0, 122, 204))
        GradRect(BackBrush, 3, New Rectangle(2, 2, Rectangle.Width - 3, Rectangle.Height - 3), b)

        BackBrush = New SolidBrush(Color.FromArgb(0, 153, 255))
        GradRect(BackBrush, 2, New Rectangle(2, 2, Rectangle.Width - 4, Rectangle.Height - 4), b)

        c1 = Color.FromArgb(238, 240, 241)
        c2 = Color.FromArgb(206, 209, 214)
        c3 = Color.White

        GradBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, Rectangle.Height - 1), c1, c2)
        Blend.Colors = New Color() {c1, c2, c3}
        ' c2 is reached at 75% of the span; with Height 30 the span is rows 1..29, so c2 lands
        ' near row 22 and fades to white below.
        Blend.Positions = New Single() {0.0F, 0.75F, 1.0F}
        GradBrush.InterpolationColors = Blend
        GradBrush.GammaCorrection = True

        GradRect(GradBrush, 1, New Rectangle(3, 3, Rectangle.Width - 6, Rectangle.Height - 6), b)

    End Sub
    ''' <summary>
    ''' Has no colored ring; white then gray layers, and the gradient keeps radius 2 at inset 2.
    ''' Once InterpolationColors is set, the blend replaces the two end colors given to the
    ''' constructor.
    ''' </summary>
    Private Sub DrawDefault(ByVal b As PaintEventArgs)

        Dim c1, c2, c3 As Color
        Dim BackBrush As SolidBrush
        Dim GradBrush As LinearGradientBrush
        Dim Blend As ColorBlend

        Blend = New ColorBlend()

        BackBrush = New SolidBrush(Color.White)
        GradRect(BackBrush, 3, New Rectangle(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), b)

        BackBrush = New SolidBrush(Color.FromArgb(185, 185, 185))
        GradRect(BackBrush, 3, New Rectangle(2, 2, Rectangle.Width - 3, Rectangle.Height - 3), b)

        c1 = Color.FromArgb(238, 240, 241)
        c2 = Color.FromArgb(206, 209, 214)
        c3 = Color.White

        GradBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, Rectangle.Height - 1), c1, c3)
        Blend.Colors = New Color() {c1, c2, c3}
        Blend.Positions = New Single() {0.0F, 0.75F, 1.0F}
        GradBrush.InterpolationColors = Blend
        GradBrush.GammaCorrection = True

        GradRect(GradBrush, 2, New Rectangle(2, 2, Rectangle.Width - 4, Rectangle.Height - 4), b)

    End Sub

    ''' <summary>
    ''' Same geometry as DrawFocused with an orange ring and a lighter gradient.
    ''' </summary>
    Private Sub DrawMouseOver(ByVal b As PaintEventArgs)

        Dim c1, c2, c3 As Color
        Dim BackBrush As SolidBrush
        Dim GradBrush As LinearGradientBrush
        Dim Blend As ColorBlend

        Blend = New ColorBlend()

        BackBrush = New SolidBrush(Color.FromArgb(255, 214, 153))
        GradRect(BackBrush, 3, New Rectangle(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), b)

        BackBrush = New SolidBrush(Color.FromArgb(204, 122, 0))
        GradRect(BackBrush, 3, New Rectangle(2, 2, Rectangle.Width - 3, Rectangle.Height - 3), b)

        BackBrush = New SolidBrush(Color.FromArgb(255, 153, 0))
        GradRect(BackBrush, 2, New Rectangle(2, 2, Rectangle.Width - 4, Rectangle.Height - 4), b)

        c1 = Color.FromArgb(243, 244, 245)
        c2 = Color.FromArgb(218, 221, 224)
        c3 = Color.White

        GradBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, Rectangle.Height - 1), c1, c2)
        Blend.Colors = New Color() {c1, c2, c3}
        Blend.Positions = New Single() {0.0F, 0.75F, 1.0F}
        GradBrush.InterpolationColors = Blend
        GradBrush.GammaCorrection = True

        GradRect(GradBrush, 1, New Rectangle(3, 3, Rectangle.Width - 6, Rectangle.Height - 6), b)

    End Sub

    ''' <summary>
    ''' A state matched by no case gets only the back from DrawBack.
    ''' </summary>
    Sub DrawTheme(ByVal e As PaintEventArgs, ByVal state As States, ByVal textfx As Boolean)
        DrawBack(e, state)
        Me.TextEffect = textfx
        Select Case state
            Case States.Default
                DrawDefault(e)
            Case States.MouseOver
                DrawMouseOver(e)
            Case States.Focused
                DrawFocused(e)
            Case States.MouseDown
                DrawPressed(e)
            Case States.Disabled
                DrawGradientBack(e)
        End Select

    End Sub
    ''' <summary>
    ''' Written by DrawTheme and read by DrawText to decide whether a translucent white shadow is
    ''' drawn under the caption.
    ''' </summary>
    Dim TextEffect As Boolean
    ''' <summary>
    ''' Centers the text inside a box of Width-2 by Height-2, trimming with an ellipsis when it does
    ''' not fit.
    ''' </summary>
    Function DrawText(ByVal e As PaintEventArgs, s As States, text As String, font As Font, ByVal forecolor As Color) As Object
        Dim textcolor As Brush
        Dim StrFormat As StringFormat
        StrFormat = New StringFormat
        StrFormat.LineAlignment = StringAlignment.Center
        StrFormat.Alignment = StringAlignment.Center
        StrFormat.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.MeasureString(text, font, New SizeF(Rectangle.Width - 2, Rectangle.Height - 2), StrFormat)

        ' Concatenating with an empty string turns a Nothing text into an empty string before
        ' drawing.
        text = text & ""

        ' When pressed, the shadow is at (3,3) and the text at (2,2), one pixel further down-right
        ' than the normal (2,2)/(1,1) pair, so the caption appears to sink.
        If s = States.MouseDown Then
            If TextEffect Then
                textcolor = New SolidBrush(Color.FromArgb(128, Color.White))
                e.Graphics.DrawString(text, font, textcolor, New RectangleF(3, 3, Rectangle.Width - 2, Rectangle.Height - 2), StrFormat)
                textcolor.Dispose()
            End If
            textcolor = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, textcolor, New RectangleF(2, 2, Rectangle.Width - 2, Rectangle.Height - 2), StrFormat)
        ElseIf s = States.Disabled Then
            textcolor = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
            e.Graphics.DrawString(text, font, textcolor, New RectangleF(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), StrFormat)
        Else
            If TextEffect Then
                textcolor = New SolidBrush(Color.FromArgb(128, Color.White))
                e.Graphics.DrawString(text, font, textcolor, New RectangleF(2, 2, Rectangle.Width - 2, Rectangle.Height - 2), StrFormat)
                textcolor.Dispose()
            End If
            textcolor = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, textcolor, New RectangleF(1, 1, Rectangle.Width - 2, Rectangle.Height - 2), StrFormat)
        End If
        ' Every branch assigns textcolor last, so this disposes the brush used for the main
        ' caption.
        textcolor.Dispose()
        StrFormat.Dispose()
    End Function
End Class
End Namespace

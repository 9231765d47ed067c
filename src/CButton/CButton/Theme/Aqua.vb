' Paints an aqua-style rounded button with GDI+ for each button state, at a size fixed when the
' instance is built. DrawTheme stores the theme color and the text-effect flag, fills the
' pill-shaped base with DrawButton, then lays a state-specific cover over it. DrawText is called
' separately and reads the flag that DrawTheme stored, so DrawTheme should run first in each
' paint. Every shape goes through DrawSmoothCorners, which builds a capsule from two circles and a
' rectangle.
Imports ColorEffects
Imports System.Drawing.Drawing2D

Namespace CButton.Theme
Partial Public Class Aqua
#Region " Theme Header "

    Sub DrawTheme( _
    ByVal e As System.Windows.Forms.PaintEventArgs, _
    ByVal state As States, _
    ByVal textfx As Boolean, _
    ByVal themecolor As Color)
        ' Must be set before DrawButton, which reads it for the base fill color.
        CurrentThemeColor = themecolor
        DrawButton(e, state)
        ' Only stored here for the later DrawText call; it has no effect on the shapes drawn in
        ' this method.
        TextEffect = textfx
        Select Case state
            Case States.Normal
                DrawCover(e)
            Case States.MouseOver
                DrawTopCover(e)
            Case States.Focused
                DrawBackCover(e)
            Case States.MouseDown
                DrawBottomCover(e)
            Case States.Disabled
                DrawBorder(e)
        End Select
    End Sub

    ''' <summary>
    ''' Control size captured once by the constructor; every shape and text rectangle is sized from
    ''' it, so an existing instance does not see a resize.
    ''' </summary>
    Private _Bounds As Rectangle
    Private TextEffect As Boolean

    Private CurrentThemeColor As Color

    Sub DrawText( _
    ByVal e As System.Windows.Forms.PaintEventArgs, _
    ByVal s As States, _
    ByVal text As String, _
    ByVal font As Font, _
    ByVal forecolor As Color)
        Dim GraphicsText As StringFormat
        Dim ForeColorBrush As Brush
        GraphicsText = New StringFormat
        With GraphicsText
            .LineAlignment = StringAlignment.Center
            .Alignment = StringAlignment.Center
            .Trimming = StringTrimming.EllipsisCharacter
        End With
        e.Graphics.MeasureString(text, font, New SizeF(_Bounds.Width - 2, _Bounds.Height - 2), GraphicsText)
        text = text & ""
        Select Case s
            ' Pressed text is drawn one pixel further right and down than in other states (2,2
            ' versus 1,1), with its shadow at 3,3, so it appears to sink.
            Case States.MouseDown
                If TextEffect = True Then
                    ' The shadow is black at alpha 89 of 255, about 35 percent opaque, drawn first
                    ' so the real text lands on top of it.
                    ForeColorBrush = New SolidBrush(Color.FromArgb(89, Color.Black))
                    e.Graphics.DrawString(text, font, ForeColorBrush, _
                   New RectangleF(3, 3, _Bounds.Width - 2, _Bounds.Height - 2), GraphicsText)
                    ForeColorBrush.Dispose()
                End If
                ForeColorBrush = New SolidBrush(forecolor)
                e.Graphics.DrawString(text, font, ForeColorBrush, _
               New RectangleF(2, 2, _Bounds.Width - 2, _Bounds.Height - 2), GraphicsText)
            Case States.Disabled
                ' Disabled text never gets a shadow, whatever TextEffect says.
                ForeColorBrush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
                e.Graphics.DrawString(text, font, ForeColorBrush, _
               New RectangleF(1, 1, _Bounds.Width - 2, _Bounds.Height - 2), GraphicsText)
            Case Else
                If TextEffect = True Then
                    ForeColorBrush = New SolidBrush(Color.FromArgb(89, Color.Black))
                    e.Graphics.DrawString(text, font, ForeColorBrush, _
                   New RectangleF(2, 2, _Bounds.Width - 2, _Bounds.Height - 2), GraphicsText)
                    ForeColorBrush.Dispose()
                End If
                ForeColorBrush = New SolidBrush(forecolor)
                e.Graphics.DrawString(text, font, ForeColorBrush, _
               New RectangleF(1, 1, _Bounds.Width - 2, _Bounds.Height - 2), GraphicsText)
        End Select
        ' Disposes the brush left by whichever branch ran; the shadow brushes were already
        ' disposed inside their branches.
        ForeColorBrush.Dispose()
        GraphicsText.Dispose()
    End Sub

    Sub New(ByVal owner As Rectangle)
        _Bounds = owner
    End Sub

#End Region

#Region " Theme "

    Private Sub DrawSmoothCorners( _
    ByVal b As Brush, _
    ByVal e As Rectangle, _
    ByVal g As PaintEventArgs)
        ' Builds a capsule: for a 100x30 rectangle at 0,0, circles cover x 0-30 and 70-100, and
        ' the rectangle spans x 15 to 85, joining the circle centers.
        If e.Width > e.Height Then
            ' Anti-aliasing is on only for the curved ends; the straight middle is filled with
            ' default smoothing, and the mode is reset afterwards.
            g.Graphics.SmoothingMode = SmoothingMode.HighQuality
            g.Graphics.FillEllipse(b, New Rectangle(e.Left, e.Top, e.Height, e.Height))
            g.Graphics.FillEllipse(b, New Rectangle(e.Left + e.Width - e.Height, e.Top, e.Height, e.Height))
            g.Graphics.SmoothingMode = SmoothingMode.Default
            g.Graphics.FillRectangle(b, New Rectangle(CInt((e.Left + e.Height / 2)), e.Top, e.Width - e.Height, e.Height))
        ElseIf e.Width < e.Height Then
            g.Graphics.SmoothingMode = SmoothingMode.HighQuality
            g.Graphics.FillEllipse(b, New Rectangle(e.Left, e.Top, e.Width, e.Width))
            g.Graphics.FillEllipse(b, New Rectangle(e.Left, e.Top + e.Height - e.Width, e.Width, e.Width))
            g.Graphics.SmoothingMode = SmoothingMode.Default
            g.Graphics.FillRectangle(b, New Rectangle(e.Left, CInt((e.Top + e.Width / 2)), e.Width, e.Height - e.Width))
        ElseIf e.Width = e.Height Then
            g.Graphics.SmoothingMode = SmoothingMode.HighQuality
            g.Graphics.FillEllipse(b, e)
            g.Graphics.SmoothingMode = SmoothingMode.Default
        End If
    End Sub

    Private Sub DrawButton( _
    ByVal b As PaintEventArgs, _
    ByVal state As States)
        Dim brush As Brush
        ' Disabled uses a fixed color that ignores the theme color; other states blend the theme
        ' color with black at a weight of 70.
        If state <> States.Disabled Then
            brush = New SolidBrush(ColorMath.BlendColors(Color.Black, CurrentThemeColor, 70))
        Else
            brush = New SolidBrush(ColorMath.FromRgbClamped(201, 199, 186))
        End If
        DrawSmoothCorners(brush, New Rectangle(0, 0, _Bounds.Width, _Bounds.Height), b)
        brush.Dispose()
    End Sub

    Private Sub DrawBorder(ByVal b As System.Windows.Forms.PaintEventArgs)
        Dim BorderBrush As New SolidBrush(ColorMath.FromRgbClamped(245, 244, 234))
        ' Inset by one pixel, so the base fill from DrawButton stays visible as a one-pixel
        ' outline around this lighter fill.
        DrawSmoothCorners(BorderBrush, New Rectangle(1, 1, _Bounds.Width - 2, _Bounds.Height - 2), b)
        BorderBrush.Dispose()
    End Sub

    ''' <summary>
    ''' The Focused state looks identical to Normal.
    ''' </summary>
    Private Sub DrawBackCover(ByVal b As PaintEventArgs)
        DrawCover(b)
    End Sub

    Private Sub DrawBottomCover(ByVal b As System.Windows.Forms.PaintEventArgs)
        Dim c As New ColorBlend, Grad2 As LinearGradientBrush
        With c
            ' Three stops: the darker blend at both ends and the pure theme color at the midpoint,
            ' so the band is brightest across the middle.
            .Colors = New Color() {ColorMath.BlendColors(Color.Black, CurrentThemeColor, 25), CurrentThemeColor, ColorMath.BlendColors(Color.Black, CurrentThemeColor, 25)}
            .Positions = New Single() {0.0F, 0.5F, 1.0F}
        End With
        ' The two end colors passed here are replaced by InterpolationColors below; the gradient
        ' runs vertically from y 0 to Height-1.
        Grad2 = New LinearGradientBrush( _
        New Point(1, 0), _
        New Point(1, _Bounds.Height - 1), _
        ColorMath.BlendColors(Color.Black, CurrentThemeColor, 25), _
        ColorMath.BlendColors(Color.Black, CurrentThemeColor, 25))
        Grad2.InterpolationColors = c
        DrawSmoothCorners(Grad2, New Rectangle(1, 1, _Bounds.Width - 2, _Bounds.Height - 2), b)
        Grad2.Dispose()
    End Sub

#End Region

End Class
End Namespace

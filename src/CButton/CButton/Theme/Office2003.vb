' Paints an Office 2003 style button face and caption into a rectangle fixed at construction.
' DrawTheme stores the text-effect flag, focus flag and theme color in fields. It then picks one
' of four private fill routines by state, and those routines read the stored color and focus.
' DrawText reads the text-effect flag left by the last DrawTheme call, so DrawTheme must run first
' in each paint for the shadow setting to be current. Every fill color is derived from the theme
' color through ColorMath blend, overlay and invert helpers.
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports ColorEffects

Namespace CButton.Theme
Public Class Office2003

#Region " Office 2003 Theme "

    ''' <summary>
    ''' Copied once in the constructor; the fill routines position everything from its Left and Top,
    ''' while DrawText uses only its Width and Height.
    ''' </summary>
    Private SizeBounds As Rectangle
    ''' <summary>
    ''' Written by DrawTheme and read by DrawText; when True, a translucent black copy of the
    ''' caption is drawn one pixel down and right of the real text as a shadow.
    ''' </summary>
    Private UseTextEffect As Boolean = False
    ''' <summary>
    ''' Only the pressed and hover routines consult this; the flat routine draws its dotted
    ''' rectangle unconditionally and the normal gradient never draws one.
    ''' </summary>
    Private Focus As Boolean
    Private CurrentThemeColor As Color

    ''' <summary>
    ''' Rectangle is a structure, so the bounds are captured by value; a resized control needs a new
    ''' instance for the drawing to follow.
    ''' </summary>
    Public Sub New(ByVal Owner As Rectangle)

        SizeBounds = Owner

    End Sub

    ''' <summary>
    ''' Used for the Focused state: a three-stop vertical gradient, then a dotted inner rectangle,
    ''' then a raised bevel of one-pixel lines.
    ''' </summary>
    Private Sub O2003_Flat(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Color3 As Color
        Dim Brush2 As LinearGradientBrush
        Dim blend As ColorBlend
        Dim Pen As Pen

        blend = New ColorBlend()
        Color1 = ColorMath.OverlayColors(ColorMath.BlendColors(Color.White, CurrentThemeColor, 55), Color.White, 60)
        Color2 = ColorMath.BlendColors(Color.White, CurrentThemeColor, 55)
        Color3 = ColorMath.BlendColors(Color.Black, Color2, 15)
        blend.Colors = New Color() {Color1, Color2, Color3}
        blend.Positions = New Single() {0.0F, 0.5F, 1.0F}
        ' Both points share x = 0, so color varies only top to bottom; the two end colors given
        ' here are replaced by the InterpolationColors blend set next.
        Brush2 = New LinearGradientBrush(New Point(0, SizeBounds.Top), New Point(0, SizeBounds.Top + SizeBounds.Height), Color1, Color3)
        Brush2.InterpolationColors = blend
        e.Graphics.FillRectangle(Brush2, SizeBounds.Left, SizeBounds.Top, SizeBounds.Width, SizeBounds.Height)
        Pen = New System.Drawing.Pen(Color.FromArgb(128, Color.Black))
        Pen.DashStyle = DashStyle.Dot
        ' DrawRectangle covers width + 1 pixels, so Width - 7 keeps the inset even: at Left 0 and
        ' Width 75 the outline spans x 3 to 71, leaving three columns (72 to 74) on the right.
        e.Graphics.DrawRectangle(Pen, SizeBounds.Left + 3, SizeBounds.Top + 3, SizeBounds.Width - 7, SizeBounds.Height - 7)
        ' White lines at alpha 64 on top and left, black at alpha 26 on bottom and right, form the
        ' raised bevel.
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(64, Color.White)), SizeBounds.Left, SizeBounds.Top, SizeBounds.Left + SizeBounds.Width, SizeBounds.Top)
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(64, Color.White)), SizeBounds.Left, SizeBounds.Top, SizeBounds.Left, SizeBounds.Top + SizeBounds.Height)
        ' Top + Height - 1 is the last pixel row inside the bounds; the right edge likewise uses
        ' Left + Width - 1.
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(26, Color.Black)), SizeBounds.Left, SizeBounds.Top + SizeBounds.Height - 1, SizeBounds.Left + SizeBounds.Width, SizeBounds.Top + SizeBounds.Height - 1)
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(26, Color.Black)), SizeBounds.Left + SizeBounds.Width - 1, SizeBounds.Top, SizeBounds.Left + SizeBounds.Width - 1, SizeBounds.Top + SizeBounds.Height)
    End Sub


    ''' <summary>
    ''' Used for MouseDown: the base color starts from the inverted theme color and is overlaid with
    ''' black at the top and white at the bottom, the reverse of the hover routine.
    ''' </summary>
    Private Sub O2003_Press(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Brush2 As LinearGradientBrush
        Dim Pen As Pen

        Dim startBorder As Color = ColorMath.BlendColors(Color.White, ColorMath.OverlayColors(ColorMath.InvertColor(CurrentThemeColor), Color.White, 10), 50)
        Color1 = ColorMath.OverlayColors(startBorder, Color.Black, 35)
        Color2 = ColorMath.OverlayColors(startBorder, Color.White, 25)
        Brush2 = New LinearGradientBrush(New Point(0, SizeBounds.Top), New Point(0, SizeBounds.Top + SizeBounds.Height), Color1, Color2)
        e.Graphics.FillRectangle(Brush2, SizeBounds.Left, SizeBounds.Top, SizeBounds.Width, SizeBounds.Height)
        ' The width and height are reduced by one because DrawRectangle draws one pixel beyond
        ' them; this keeps the dark border inside the bounds.
        e.Graphics.DrawRectangle(New System.Drawing.Pen(ColorMath.BlendColors(Color.Black, ColorMath.OverlayColors(CurrentThemeColor, Color.Black, 75), 50)), SizeBounds.Left, SizeBounds.Top, SizeBounds.Width - 1, SizeBounds.Height - 1)
        If Focus = True Then
            Pen = New System.Drawing.Pen(Color.FromArgb(128, Color.Black))
            Pen.DashStyle = DashStyle.Dot
            e.Graphics.DrawRectangle(Pen, SizeBounds.Left + 3, SizeBounds.Top + 3, SizeBounds.Width - 7, SizeBounds.Height - 7)
        End If
    End Sub

    ''' <summary>
    ''' Used for MouseOver: built like the pressed routine but with a different overlay amount on
    ''' the base, white overlaid at the top and black at the bottom.
    ''' </summary>
    Private Sub O2003_Border(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Brush2 As LinearGradientBrush
        Dim Pen As Pen

        Dim baseColor As Color = ColorMath.BlendColors(Color.White, ColorMath.OverlayColors(ColorMath.InvertColor(CurrentThemeColor), Color.White, 25), 50)
        Color1 = ColorMath.OverlayColors(baseColor, Color.White, 50)
        Color2 = ColorMath.OverlayColors(baseColor, Color.Black, 15)
        Brush2 = New LinearGradientBrush(New Point(0, SizeBounds.Top), New Point(0, SizeBounds.Top + SizeBounds.Height), Color1, Color2)
        e.Graphics.FillRectangle(Brush2, SizeBounds.Left, SizeBounds.Top, SizeBounds.Width, SizeBounds.Height)
        e.Graphics.DrawRectangle(New System.Drawing.Pen(ColorMath.BlendColors(Color.Black, ColorMath.OverlayColors(CurrentThemeColor, Color.Black, 75), 50)), SizeBounds.Left, SizeBounds.Top, SizeBounds.Width - 1, SizeBounds.Height - 1)
        If Focus = True Then
            Pen = New System.Drawing.Pen(Color.FromArgb(128, Color.Black))
            Pen.DashStyle = DashStyle.Dot
            e.Graphics.DrawRectangle(Pen, SizeBounds.Left + 3, SizeBounds.Top + 3, SizeBounds.Width - 7, SizeBounds.Height - 7)
        End If
    End Sub

    ''' <summary>
    ''' Serves both Normal and Disabled. It uses the same fill as the flat routine, with a stronger
    ''' alpha-89 highlight and no dotted rectangle.
    ''' </summary>
    Private Sub O2003_Gradient(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Color3 As Color
        Dim Brush1 As LinearGradientBrush
        Dim blend As ColorBlend

        blend = New ColorBlend()
        Color1 = ColorMath.OverlayColors(ColorMath.BlendColors(Color.White, CurrentThemeColor, 55), Color.White, 60)
        Color2 = ColorMath.BlendColors(Color.White, CurrentThemeColor, 55)
        Color3 = ColorMath.BlendColors(Color.Black, Color2, 15)
        blend.Colors = New Color() {Color1, Color2, Color3}
        blend.Positions = New Single() {0.0F, 0.5F, 1.0F}
        Brush1 = New LinearGradientBrush(New Point(0, SizeBounds.Top), New Point(0, SizeBounds.Top + SizeBounds.Height), Color1, Color3)
        Brush1.InterpolationColors = blend
        e.Graphics.FillRectangle(Brush1, SizeBounds.Left, SizeBounds.Top, SizeBounds.Width, SizeBounds.Height)
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(89, Color.White)), SizeBounds.Left, SizeBounds.Top, SizeBounds.Left + SizeBounds.Width, SizeBounds.Top)
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(89, Color.White)), SizeBounds.Left, SizeBounds.Top, SizeBounds.Left, SizeBounds.Top + SizeBounds.Height)
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(26, Color.Black)), SizeBounds.Left, SizeBounds.Top + SizeBounds.Height - 1, SizeBounds.Left + SizeBounds.Width, SizeBounds.Top + SizeBounds.Height - 1)
        e.Graphics.DrawLine(New System.Drawing.Pen(Color.FromArgb(26, Color.Black)), SizeBounds.Left + SizeBounds.Width - 1, SizeBounds.Top, SizeBounds.Left + SizeBounds.Width - 1, SizeBounds.Top + SizeBounds.Height)
    End Sub

    ''' <summary>
    ''' The fields are assigned before dispatch because the fill routines read them rather than
    ''' parameters. A State outside the five cases paints no background.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal State As States, ByVal textfx As Boolean, ByVal themecolor As System.Drawing.Color, ByVal focused As Boolean)
        UseTextEffect = textfx
        Focus = focused
        CurrentThemeColor = themecolor

        Select Case State
            Case States.Normal
                O2003_Gradient(e)
            Case States.MouseOver
                O2003_Border(e)
            Case States.Focused
                O2003_Flat(e)
            Case States.MouseDown
                O2003_Press(e)
            Case States.Disabled
                O2003_Gradient(e)
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Text is centered both ways with ellipsis trimming. Layout rectangles start at fixed offsets
    ''' from the graphics origin rather than SizeBounds.Left/Top.
    ''' </summary>
    Public Sub DrawText(ByVal e As PaintEventArgs, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As System.Drawing.Color)
        Dim sF As StringFormat
        Dim SolidBrush1 As Brush

        sF = New StringFormat()
        sF.LineAlignment = StringAlignment.Center
        sF.Alignment = StringAlignment.Center
        sF.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.MeasureString(text, font, New SizeF(SizeBounds.Width - 2, SizeBounds.Height - 2), sF)
        ' In Visual Basic, concatenating Nothing with a string gives an empty string, so
        ' DrawString always receives a string.
        text = text & ""

        ' Pressed text shifts one pixel further, from (1,1) to (2,2), with its shadow at (3,3), so
        ' the caption appears to sink with the face.
        If s = States.MouseDown Then
            If UseTextEffect = True Then
                SolidBrush1 = New SolidBrush(Color.FromArgb(38, Color.Black))
                e.Graphics.DrawString(text, font, SolidBrush1, New RectangleF(3, 3, SizeBounds.Width - 2, SizeBounds.Height - 2), sF)
                ' Disposed here because the variable is reassigned next and would otherwise lose
                ' the shadow brush.
                SolidBrush1.Dispose()
            End If
            SolidBrush1 = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, SolidBrush1, New RectangleF(2, 2, SizeBounds.Width - 2, SizeBounds.Height - 2), sF)
        ElseIf s = States.Disabled Then
            ' Disabled text ignores forecolor and the shadow flag, using the system GrayText
            ' color.
            SolidBrush1 = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
            e.Graphics.DrawString(text, font, SolidBrush1, New RectangleF(1, 1, SizeBounds.Width - 2, SizeBounds.Height - 2), sF)
        Else
            If UseTextEffect = True Then
                SolidBrush1 = New SolidBrush(Color.FromArgb(38, Color.Black))
                e.Graphics.DrawString(text, font, SolidBrush1, New RectangleF(2, 2, SizeBounds.Width - 2, SizeBounds.Height - 2), sF)
                SolidBrush1.Dispose()
            End If
            SolidBrush1 = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, SolidBrush1, New RectangleF(1, 1, SizeBounds.Width - 2, SizeBounds.Height - 2), sF)
        End If
        ' Releases whichever foreground brush the chosen branch created last.
        SolidBrush1.Dispose()
        sF.Dispose()
    End Sub
End Class
End Namespace

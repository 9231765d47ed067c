' Paints a rounded, glass-style button face and its caption for a given state, sized to a
' rectangle fixed at construction. DrawTheme stores the tint color and text-shadow flag, fills a
' dark rounded base, then stacks the state's layers on top of it. Those layers are two solid
' rounded fills inset by one and two pixels and a vertical three-stop gradient inset by two. Every
' layer goes through FillRoundedRect, which builds the rounded shape from corner ellipses plus a
' cross of two rectangles. DrawText must run after DrawTheme, because it reads the shadow flag
' that DrawTheme stores.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports ColorEffects
Namespace CButton.Theme
Public Class SoftGlassXP

    ''' <summary>
    ''' Only its Width and Height are used, and every drawing rectangle is derived from them, so the
    ''' painted size stays fixed at what the constructor received.
    ''' </summary>
    Dim mainsize As Rectangle
    ''' <summary>
    ''' Base tint for all non-disabled layers, overwritten on each DrawTheme call.
    ''' </summary>
    Dim tcolor As Color
    ''' <summary>
    ''' Text-shadow switch read by DrawText; it stays False until DrawTheme has run once.
    ''' </summary>
    Dim TextFx As Boolean

    Sub New(ByVal Owner As Rectangle)
        mainsize = Owner
    End Sub

    ''' <summary>
    ''' Builds a rounded rectangle whose corner radius is BrushWidth. It draws four ellipses of
    ''' diameter 2*BrushWidth in the corners, then a horizontal and a vertical rectangle that
    ''' together cover everything except the corner notches. For Rectg (0,0,100,30) and BrushWidth
    ''' 4: the ellipses are 8x8 at (0,0), (0,21), (91,0) and (91,21), and the rectangles are
    ''' (0,4,100,22) and (4,0,92,30).
    ''' </summary>
    Private Sub FillRoundedRect(ByVal b As Brush, ByVal BrushWidth As Integer, ByVal Rectg As Rectangle, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim RTL As New Point(Rectg.Left, Rectg.Top)
        Dim RTR As New Point(Rectg.Left + Rectg.Width, Rectg.Top)
        Dim RBL As New Point(Rectg.Left, Rectg.Top + Rectg.Height)
        Dim RBR As New Point(Rectg.Left + Rectg.Width, Rectg.Top + Rectg.Height)

        ' Anti-aliasing is applied only to the curved corners and is reset to Default before the
        ' straight fills, so the caller's previous smoothing setting is not restored.
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.FillEllipse(b, New Rectangle(RTL.X, RTL.Y, BrushWidth * 2, BrushWidth * 2))
        ' Right and bottom ellipses are pulled in one extra pixel, so they end one pixel short of
        ' the rectangles' outer edge.
        e.Graphics.FillEllipse(b, New Rectangle(RBL.X, RBL.Y - (BrushWidth * 2) - 1, BrushWidth * 2, BrushWidth * 2))
        e.Graphics.FillEllipse(b, New Rectangle(RTR.X - (BrushWidth * 2) - 1, RTR.Y, BrushWidth * 2, BrushWidth * 2))
        e.Graphics.FillEllipse(b, New Rectangle(RBR.X - (BrushWidth * 2) - 1, RBR.Y - (BrushWidth * 2) - 1, BrushWidth * 2, BrushWidth * 2))
        e.Graphics.SmoothingMode = SmoothingMode.Default

        ' The first rectangle spans the full width minus the corner heights, and the second spans
        ' the full height minus the corner widths.
        e.Graphics.FillRectangle(b, New Rectangle(RTL.X, RTL.Y + BrushWidth, Rectg.Width, Rectg.Height - (BrushWidth * 2)))
        e.Graphics.FillRectangle(b, New Rectangle(RTL.X + BrushWidth, RTL.Y, Rectg.Width - (BrushWidth * 2), Rectg.Height))
    End Sub

    ''' <summary>
    ''' Fills the full-size base with radius 4. A disabled button gets a fixed color, and every
    ''' other state gets ColorMath.BlendColors of black and the tint at 45, so the tint shows
    ''' through only outside the inner layers.
    ''' </summary>
    Private Sub DoBackgr(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal state As States)
        Dim DarkBrush As Brush

        Select Case state
            Case States.Disabled
                DarkBrush = New SolidBrush(ColorMath.FromRgbClamped(201, 199, 186))
            Case Else
                DarkBrush = New SolidBrush(ColorMath.BlendColors(Color.Black, tcolor, 45))
        End Select
        FillRoundedRect(DarkBrush, 4, (New Rectangle(0, 0, mainsize.Width, mainsize.Height)), e)
        DarkBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Disabled state paints a single fixed-color layer with radius 3, ignoring the tint entirely.
    ''' </summary>
    Private Sub DoDisabled(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim LightBrush As Brush = New SolidBrush(ColorMath.FromRgbClamped(245, 244, 234))
        ' Like the other layers, this one is drawn from the origin 0,0, one pixel inside the base.
        FillRoundedRect(LightBrush, 3, (New Rectangle(1, 1, mainsize.Width - 2, mainsize.Height - 2)), e)
        LightBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Same layer structure as DoNormal, but every color chain starts from the tint first passed
    ''' through SoftLightColors with white at 50.
    ''' </summary>
    Private Sub DoMouseOver(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Color3 As Color
        Dim TopBrush As SolidBrush
        Dim LowerBrush As LinearGradientBrush
        Dim blend As ColorBlend

        blend = New ColorBlend

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 50), Color.Black, 60), Color.White, 100), Color.White, 60))
        ' Layer inset one pixel on all sides: for width 100 it covers x 1 to 98.
        FillRoundedRect(TopBrush, 3, (New Rectangle(1, 1, mainsize.Width - 2, mainsize.Height - 2)), e)
        TopBrush.Dispose()

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 50), Color.White, 60), Color.Black, 60))
        ' Starts one pixel further in at the top and left but keeps the same right and bottom edge
        ' as the previous layer (width 100 gives x 2 to 98). The previous layer therefore shows
        ' only as a one-pixel strip along the top and left.
        FillRoundedRect(TopBrush, 3, (New Rectangle(2, 2, mainsize.Width - 3, mainsize.Height - 3)), e)
        TopBrush.Dispose()

        Color1 = ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 50), Color.Black, 60), Color.White, 100)
        Color2 = ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 50), ColorMath.FromRgbClamped(52, 52, 52), 60)
        Color3 = ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 50), Color.White, 60)

        blend.Colors = New Color() _
            {Color1, Color2, Color3}

        ' Color1 sits at the top edge, Color2 a quarter of the way down, and Color3 at the bottom.
        ' With height 30 the gradient runs from y 1 to 29, so Color2 falls at y 8.
        blend.Positions = New Single() {0.0F, 0.25F, 1.0F}

        ' The two constructor colors are superseded by InterpolationColors on the next line. The
        ' fill below spans y 2 to 27, which lies inside the gradient's 1 to 29 range, so no
        ' wrapped repeat of the gradient appears.
        LowerBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, mainsize.Height - 1), Color1, Color3)
        LowerBrush.InterpolationColors = blend
        LowerBrush.GammaCorrection = True
        ' Smallest layer, radius 2, inset two pixels on every side.
        FillRoundedRect(LowerBrush, 2, (New Rectangle(2, 2, mainsize.Width - 4, mainsize.Height - 4)), e)
        LowerBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same color chains, insets and gradient stops as DoNormal.
    ''' </summary>
    Private Sub DoFocus(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Color3 As Color
        Dim TopBrush As SolidBrush
        Dim LowerBrush As LinearGradientBrush
        Dim blend As ColorBlend

        blend = New ColorBlend

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.Black, 60), Color.White, 100), Color.White, 60))
        FillRoundedRect(TopBrush, 3, (New Rectangle(1, 1, mainsize.Width - 2, mainsize.Height - 2)), e)
        TopBrush.Dispose()

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 60), Color.Black, 60))
        FillRoundedRect(TopBrush, 3, (New Rectangle(2, 2, mainsize.Width - 3, mainsize.Height - 3)), e)
        TopBrush.Dispose()

        Color1 = ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.Black, 60), Color.White, 100)
        Color2 = ColorMath.SoftLightColors(tcolor, ColorMath.FromRgbClamped(52, 52, 52), 60)
        Color3 = ColorMath.SoftLightColors(tcolor, Color.White, 60)

        blend.Colors = New Color() _
            {Color1, Color2, Color3}

        blend.Positions = New Single() {0.0F, 0.25F, 1.0F}

        LowerBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, mainsize.Height - 1), Color1, Color3)
        LowerBrush.InterpolationColors = blend
        LowerBrush.GammaCorrection = True
        FillRoundedRect(LowerBrush, 2, (New Rectangle(2, 2, mainsize.Width - 4, mainsize.Height - 4)), e)
        LowerBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Default look: a light rim layer, an inner fill, then the top-to-bottom gradient, all derived
    ''' from the tint through ColorMath.SoftLightColors chains.
    ''' </summary>
    Private Sub DoNormal(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Color3 As Color
        Dim TopBrush As SolidBrush
        Dim LowerBrush As LinearGradientBrush
        Dim blend As New ColorBlend

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.Black, 60), Color.White, 100), Color.White, 60))
        FillRoundedRect(TopBrush, 3, (New Rectangle(1, 1, mainsize.Width - 2, mainsize.Height - 2)), e)
        TopBrush.Dispose()

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 60), Color.Black, 60))
        FillRoundedRect(TopBrush, 3, (New Rectangle(2, 2, mainsize.Width - 3, mainsize.Height - 3)), e)
        TopBrush.Dispose()

        Color1 = ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.Black, 60), Color.White, 100)
        Color2 = ColorMath.SoftLightColors(tcolor, ColorMath.FromRgbClamped(52, 52, 52), 60)
        Color3 = ColorMath.SoftLightColors(tcolor, Color.White, 60)

        blend.Colors = New Color() _
        {Color1, Color2, Color3}

        blend.Positions = New Single() {0.0F, 0.25F, 1.0F}

        LowerBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, mainsize.Height - 1), Color1, Color3)
        LowerBrush.InterpolationColors = blend
        LowerBrush.GammaCorrection = True

        FillRoundedRect(LowerBrush, 2, (New Rectangle(2, 2, mainsize.Width - 4, mainsize.Height - 4)), e)
        LowerBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Pressed look reverses the light direction. The chains pass Color.Black where the normal
    ''' state passes Color.White, the gradient's quarter stop uses the light gray 203 instead of 52,
    ''' and the bottom stop mixes in black.
    ''' </summary>
    Private Sub DoMouseDown(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim Color1 As Color
        Dim Color2 As Color
        Dim Color3 As Color
        Dim TopBrush As SolidBrush
        Dim LowerBrush As LinearGradientBrush
        Dim blend As ColorBlend

        blend = New ColorBlend

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 40), Color.Black, 100), Color.Black, 50))
        FillRoundedRect(TopBrush, 3, (New Rectangle(1, 1, mainsize.Width - 2, mainsize.Height - 2)), e)
        TopBrush.Dispose()

        TopBrush = New SolidBrush(ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.Black, 60), Color.White, 100))
        FillRoundedRect(TopBrush, 3, (New Rectangle(2, 2, mainsize.Width - 3, mainsize.Height - 3)), e)
        TopBrush.Dispose()

        Color1 = ColorMath.SoftLightColors(ColorMath.SoftLightColors(tcolor, Color.White, 40), Color.Black, 100)
        Color2 = ColorMath.SoftLightColors(tcolor, ColorMath.FromRgbClamped(203, 203, 203), 60)
        Color3 = ColorMath.SoftLightColors(tcolor, Color.Black, 60)

        blend.Colors = New Color() _
            {Color1, Color2, Color3}

        blend.Positions = New Single() {0.0F, 0.25F, 1.0F}

        LowerBrush = New LinearGradientBrush(New Point(0, 1), New Point(0, mainsize.Height - 1), Color1, Color3)
        LowerBrush.InterpolationColors = blend
        LowerBrush.GammaCorrection = True
        FillRoundedRect(LowerBrush, 2, (New Rectangle(2, 2, mainsize.Width - 4, mainsize.Height - 4)), e)
        LowerBrush.Dispose()
    End Sub

    ''' <summary>
    ''' The tcolor and TextFx parameters shadow the fields of the same names, hence the Me.
    ''' assignments. The base is always drawn first and the state layer over it; a state value not
    ''' listed in the Select gets only the base.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal state As States, ByVal tcolor As Color, ByVal TextFx As Boolean)
        Me.tcolor = tcolor
        Me.TextFx = TextFx
        DoBackgr(e, state)
        Select Case state
            Case States.Normal
                DoNormal(e)
            Case States.MouseOver
                DoMouseOver(e)
            Case States.Focused
                DoFocus(e)
            Case States.MouseDown
                DoMouseDown(e)
            Case States.Disabled
                DoDisabled(e)
        End Select
    End Sub

    ''' <summary>
    ''' Centers the caption both ways in a rectangle two pixels smaller than the button, trimming
    ''' with an ellipsis. The result of MeasureString is not used.
    ''' </summary>
    Public Sub DrawText(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal s As States, ByVal text As String, ByVal font As System.Drawing.Font, ByVal forecolor As Color)
        Dim stringFormat As StringFormat
        Dim SBrush As Brush

        stringFormat = New StringFormat
        stringFormat.LineAlignment = StringAlignment.Center
        stringFormat.Alignment = StringAlignment.Center
        stringFormat.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.MeasureString(text, font, New SizeF(mainsize.Width - 2, mainsize.Height - 2), stringFormat)
        text = text & ""

        ' Pressed text is shifted one pixel right and down compared with the other states (text at
        ' 2,2 and shadow at 3,3 instead of 1,1 and 2,2). Its shadow is black at alpha 76 of 255.
        If s = States.MouseDown Then
            If TextFx Then
                SBrush = New SolidBrush(Color.FromArgb(76, Color.Black))
                e.Graphics.DrawString(text, font, SBrush, New RectangleF(3, 3, mainsize.Width - 2, mainsize.Height - 2), stringFormat)
                SBrush.Dispose()
            End If
            SBrush = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, SBrush, New RectangleF(2, 2, mainsize.Width - 2, mainsize.Height - 2), stringFormat)
        ElseIf s = States.Disabled Then
            SBrush = New SolidBrush(System.Drawing.SystemColors.GrayText)
            e.Graphics.DrawString(text, font, SBrush, New RectangleF(1, 1, mainsize.Width - 2, mainsize.Height - 2), stringFormat)
        Else
            If TextFx Then
                SBrush = New SolidBrush(Color.FromArgb(76, Color.Black))
                e.Graphics.DrawString(text, font, SBrush, New RectangleF(2, 2, mainsize.Width - 2, mainsize.Height - 2), stringFormat)
                SBrush.Dispose()
            End If
            SBrush = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, SBrush, New RectangleF(1, 1, mainsize.Width - 2, mainsize.Height - 2), stringFormat)
        End If
        ' Disposes whichever brush the chosen branch created last; the shadow brushes are disposed
        ' inside their own If blocks.
        SBrush.Dispose()
        stringFormat.Dispose()
    End Sub
End Class
End Namespace

' Paints a themed push button into a fixed rectangle with GDI+, in two passes that a caller makes
' from a paint handler. DrawTheme first fills a background with clipped corners for the given
' state, then adds a face for that state: a framed white-to-lavender gradient with a four-colour
' stripe along the bottom, the same face shifted one pixel down and right when pressed, or grey
' nested panels when disabled. DrawTheme also stores the text-shadow flag that DrawText reads, so
' DrawText must run after DrawTheme to use the current flag. All geometry is computed from the
' rectangle given to the constructor.
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace CButton.Theme
Public Class MSNLoginButton

    ''' <summary>
    ''' Area every drawing call is measured from, in the coordinates of the Graphics passed in each
    ''' PaintEventArgs.
    ''' </summary>
    Private Bounds As Rectangle
    ''' <summary>
    ''' Text-shadow flag, written by DrawTheme and read by DrawText; it stays False until DrawTheme
    ''' has run once.
    ''' </summary>
    Private textfx As Boolean

    ''' <summary>
    ''' Rectangle is a structure, so the owner's size is copied here; if the owner is resized, a new
    ''' instance is needed for the drawing to follow it.
    ''' </summary>
    Sub New(ByVal Owner As Rectangle)
        Me.Bounds = Owner
    End Sub

    ''' <summary>
    ''' Each branch fills two overlapping rectangles, one inset at top and bottom and one at left
    ''' and right, so the four corner pixels stay unpainted. With Bounds (0,0,80,24), the first
    ''' covers x 0–78 and y 1–21, the second x 1–77 and y 0–23, so the point (0,0) is left clear.
    ''' </summary>
    Private Sub DrawBackground(ByVal e As PaintEventArgs, ByVal state As States, ByVal backcolor As Color)
        Dim backgroundBrush As Brush

        Select Case state

            Case States.MouseDown

                ' The pressed look uses two layers: a translucent blue at the usual position, then
                ' the opaque blue shifted one pixel right and down, which leaves a faint one-pixel
                ' fringe along the top and left edges.
                backgroundBrush = New SolidBrush(Color.FromArgb(64, 7, 66, 131))
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left, Bounds.Top + 1, Bounds.Width - 1, Bounds.Height - 3)
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left + 1, Bounds.Top, Bounds.Width - 3, Bounds.Height - 1)

                backgroundBrush = New SolidBrush(Color.FromArgb(7, 66, 131))
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left + 1, Bounds.Top + 2, Bounds.Width - 1, Bounds.Height - 3)
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left + 2, Bounds.Top + 1, Bounds.Width - 3, Bounds.Height - 1)

            Case States.Disabled

                backgroundBrush = New SolidBrush(Color.FromArgb(117, 120, 138))
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left, Bounds.Top + 1, Bounds.Width - 1, Bounds.Height - 3)
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left + 1, Bounds.Top, Bounds.Width - 3, Bounds.Height - 1)

            Case Else

                backgroundBrush = New SolidBrush(Color.FromArgb(7, 66, 131))
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left, Bounds.Top + 1, Bounds.Width - 1, Bounds.Height - 3)
                e.Graphics.FillRectangle(backgroundBrush, Bounds.Left + 1, Bounds.Top, Bounds.Width - 3, Bounds.Height - 1)

        End Select

    End Sub

    ''' <summary>
    ''' Disabled face: a mid-grey panel inset one pixel, a lighter panel inset two pixels, and a
    ''' slightly darker line two pixels above the bottom of the lighter panel.
    ''' </summary>
    Private Sub DrawBorder_Disabled(ByVal e As PaintEventArgs)

        Dim brush1 As SolidBrush
        Dim X1 As Single
        Dim Y1 As Single

        brush1 = New SolidBrush(Color.FromArgb(176, 178, 191))
        e.Graphics.FillRectangle(brush1, Bounds.Left + 1, Bounds.Top + 1, Bounds.Width - 3, Bounds.Height - 3)

        brush1 = New SolidBrush(Color.FromArgb(224, 226, 236))
        e.Graphics.FillRectangle(brush1, Bounds.Left + 2, Bounds.Top + 2, Bounds.Width - 5, Bounds.Height - 5)

        X1 = Bounds.Left + 2
        Y1 = Bounds.Top + Bounds.Height - 4
        e.Graphics.DrawLine(New Pen(Color.FromArgb(194, 197, 209)), X1, Y1, Bounds.Left + Bounds.Width - 3, Y1)

    End Sub

    ''' <summary>
    ''' Focused has no look of its own and reuses the normal face.
    ''' </summary>
    Private Sub DrawOverlay_Focused(ByVal e As PaintEventArgs)
        DrawOverlay(e)
    End Sub


    ''' <summary>
    ''' Normal face: an orange frame, a white inner panel, a gradient panel inside that, a pale blue
    ''' line near the right edge, and two rows of four-colour stripes at the bottom.
    ''' </summary>
    Private Sub DrawOverlay(ByVal e As PaintEventArgs)

        Dim offset As Single = 0
        Dim Y As Single = 0
        Dim increment As Single

        Dim brush As LinearGradientBrush
        Dim backcolor1, backcolor2 As Color
        Dim fillBrush As SolidBrush
        Dim colorblend As ColorBlend

        colorblend = New ColorBlend()

        fillBrush = New SolidBrush(Color.FromArgb(238, 163, 53))
        e.Graphics.FillRectangle(fillBrush, Bounds.Left + 1, Bounds.Top + 1, Bounds.Width - 3, Bounds.Height - 3)

        fillBrush = New SolidBrush(Color.White)
        e.Graphics.FillRectangle(fillBrush, Bounds.Left + 2, Bounds.Top + 2, Bounds.Width - 5, Bounds.Height - 5)

        backcolor1 = Color.White
        backcolor2 = Color.FromArgb(218, 225, 252)

        brush = New LinearGradientBrush(New Point(0, Bounds.Top + 2), New Point(0, Bounds.Top + Bounds.Height - 3), backcolor1, backcolor2)

        colorblend = New ColorBlend()
        colorblend.Colors = New Color() {backcolor1, backcolor1, backcolor2}
        ' The blend stays white for the first two pixels of the gradient span and then fades to
        ' lavender. With a height of 24 the middle position is 2/21, about 0.095. For heights of 5
        ' or less the middle position reaches or passes 1.
        colorblend.Positions = New Single() {0.0F, 2 / (Bounds.Height - 3), 1.0F}
        brush.InterpolationColors = colorblend
        brush.GammaCorrection = True

        e.Graphics.FillRectangle(brush, Bounds.Left + 4, Bounds.Top + 4, Bounds.Width - 10, Bounds.Height - 7)

        e.Graphics.DrawLine(New Pen(Color.FromArgb(186, 201, 245)), Bounds.Left + Bounds.Width - 4, Bounds.Top + 3, Bounds.Left + Bounds.Width - 4, Bounds.Top + Bounds.Height - 4)

        offset = Bounds.Left + 2
        Y = Bounds.Top + Bounds.Height - 3
        ' Each stripe line starts one quarter further right but all end at the same x, so each
        ' later line paints over the tail of the one before and four equal segments remain. With
        ' Left 0 and Width 80, increment is 19 and the segments start at 2, 21, 40 and 59, all
        ' ending at 77.
        increment = (((Bounds.Width - 4)) / 4)

        e.Graphics.DrawLine(New Pen(Color.FromArgb(249, 172, 20)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(152, 53, 3)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(7, 80, 143)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(17, 147, 49)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)

        offset = Bounds.Left + 2
        ' The second row, one pixel higher, repeats the same split with lighter shades.
        Y -= 1

        e.Graphics.DrawLine(New Pen(Color.FromArgb(251, 181, 42)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(236, 112, 102)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(39, 119, 209)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(36, 190, 74)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)

    End Sub

    ''' <summary>
    ''' Mouse-over reuses the normal face; the hover difference comes from DrawText's colours.
    ''' </summary>
    Private Sub DrawOverlay_MouseOver(ByVal e As PaintEventArgs)
        DrawOverlay(e)
    End Sub

    ''' <summary>
    ''' Pressed face: it matches DrawOverlay but sits one pixel further right and down, with a
    ''' blue-grey frame instead of orange. This matches the shifted background from DrawBackground.
    ''' </summary>
    Private Sub DrawOverlay_MouseDown(ByVal e As PaintEventArgs)

        Dim Y As Single = 0
        Dim offset As Single = 0
        Dim increment As Single

        Dim brush As LinearGradientBrush
        Dim backcolor1, backcolor2 As Color
        Dim fillBrush As SolidBrush
        Dim colorblend As ColorBlend

        colorblend = New ColorBlend()

        fillBrush = New SolidBrush(Color.FromArgb(123, 140, 196))
        e.Graphics.FillRectangle(fillBrush, Bounds.Left + 2, Bounds.Top + 2, Bounds.Width - 3, Bounds.Height - 3)

        fillBrush = New SolidBrush(Color.White)
        e.Graphics.FillRectangle(fillBrush, Bounds.Left + 3, Bounds.Top + 3, Bounds.Width - 5, Bounds.Height - 5)

        backcolor1 = Color.White
        backcolor2 = Color.FromArgb(218, 225, 252)

        brush = New LinearGradientBrush(New Point(0, Bounds.Top + 3), New Point(0, Bounds.Top + Bounds.Height - 2), backcolor1, backcolor2)

        colorblend = New ColorBlend()
        colorblend.Colors = New Color() {backcolor1, backcolor1, backcolor2}
        ' The blend positions are computed as in DrawOverlay, with the same small-height limit.
        colorblend.Positions = New Single() {0.0F, 2 / (Bounds.Height - 3), 1.0F}
        brush.InterpolationColors = colorblend
        brush.GammaCorrection = True

        e.Graphics.FillRectangle(brush, Bounds.Left + 5, Bounds.Top + 5, Bounds.Width - 10, Bounds.Height - 7)

        e.Graphics.DrawLine(New Pen(Color.FromArgb(186, 201, 245)), Bounds.Left + Bounds.Width - 3, Bounds.Top + 4, Bounds.Left + Bounds.Width - 3, Bounds.Top + Bounds.Height - 3)

        offset = Bounds.Left + 3
        Y = Bounds.Top + Bounds.Height - 2
        increment = (((Bounds.Width - 4)) / 4)

        e.Graphics.DrawLine(New Pen(Color.FromArgb(249, 172, 20)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(152, 53, 3)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(7, 80, 143)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(17, 147, 49)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)

        offset = Bounds.Left + 3
        Y -= 1

        e.Graphics.DrawLine(New Pen(Color.FromArgb(251, 181, 42)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(236, 112, 102)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(39, 119, 209)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)
        offset += increment
        e.Graphics.DrawLine(New Pen(Color.FromArgb(36, 190, 74)), offset, Y, Bounds.Left + Bounds.Width - 3, Y)

    End Sub

    ''' <summary>
    ''' Paints the background first, so that the state-specific face is drawn on top of it. A state
    ''' not matched below gets only the background.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal state As Theme.States, ByVal textfx As Boolean, ByVal backcolor As System.Drawing.Color)

        DrawBackground(e, state, backcolor)

        ' Stored for the later DrawText call, which has no shadow parameter of its own.
        Me.textfx = textfx

        Select Case state

            Case States.Normal

                DrawOverlay(e)

            Case States.MouseOver

                DrawOverlay_MouseOver(e)

            Case States.Focused

                DrawOverlay_Focused(e)

            Case States.MouseDown

                DrawOverlay_MouseDown(e)

            Case States.Disabled

                DrawBorder_Disabled(e)

        End Select

    End Sub

    Public Function DrawText(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal s As Theme.States, ByVal text As String, ByVal font As System.Drawing.Font) As Object

        Dim sf As StringFormat
        Dim textBrush As Brush

        sf = New StringFormat()
        ' Centres the caption on both axes and trims overflow with an ellipsis.
        sf.LineAlignment = StringAlignment.Center
        sf.Alignment = StringAlignment.Center
        sf.Trimming = StringTrimming.EllipsisCharacter

        e.Graphics.MeasureString(text, font, New SizeF(Bounds.Width - 2, Bounds.Height - 2), sf)

        ' The padded string is drawn in every branch below.
        text = text & "   "

        Select Case s

            Case States.MouseDown

                ' When the shadow flag is set, a copy at alpha 64 is drawn first, one pixel right
                ' and down of the main text, so the solid text covers most of it. The shadow brush
                ' is disposed here because the variable is reused for the main text.
                If Me.textfx Then

                    textBrush = New SolidBrush(Color.FromArgb(64, 100, 127, 205))

                    e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 4, Bounds.Top + 4, Bounds.Width - 5, Bounds.Height - 2), sf)
                    textBrush.Dispose()

                End If

                textBrush = New SolidBrush(Color.FromArgb(100, 127, 205))

                ' Pressed text sits at offset 3, one pixel lower and further right than in the
                ' other states, moving with the shifted pressed face.
                e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 3, Bounds.Top + 3, Bounds.Width - 5, Bounds.Height - 2), sf)

            Case States.Disabled

                textBrush = New SolidBrush(Color.FromArgb(117, 120, 138))

                e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 2, Bounds.Top + 2, Bounds.Width - 5, Bounds.Height - 2), sf)

            ' Hover uses the same lighter blue as the pressed state but at the normal offset of 2.
            Case States.MouseOver

                If Me.textfx Then

                    textBrush = New SolidBrush(Color.FromArgb(64, 100, 127, 205))

                    e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 3, Bounds.Top + 3, Bounds.Width - 5, Bounds.Height - 2), sf)
                    textBrush.Dispose()

                End If

                textBrush = New SolidBrush(Color.FromArgb(100, 127, 205))

                e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 2, Bounds.Top + 2, Bounds.Width - 5, Bounds.Height - 2), sf)

            ' Normal, focused and any other state share a darker blue caption.
            Case Else

                If Me.textfx Then

                    textBrush = New SolidBrush(Color.FromArgb(64, 47, 74, 143))

                    e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 3, Bounds.Top + 3, Bounds.Width - 5, Bounds.Height - 2), sf)
                    textBrush.Dispose()

                End If

                textBrush = New SolidBrush(Color.FromArgb(47, 74, 143))

                e.Graphics.DrawString(text, font, textBrush, New RectangleF(Bounds.Left + 2, Bounds.Top + 2, Bounds.Width - 5, Bounds.Height - 2), sf)

        End Select
        ' Only the brush from the branch that ran is still undisposed at this point, so one
        ' Dispose call is enough.
        textBrush.Dispose()
        sf.Dispose()

        ' The function has no result to give; the caller gets Nothing.
        Return Nothing

    End Function

End Class
End Namespace

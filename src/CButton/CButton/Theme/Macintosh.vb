' Paints a Macintosh-style button face inside a fixed rectangle and then draws its centred caption
' onto the Graphics of the supplied PaintEventArgs. The caller builds an instance from the button
' bounds and calls DrawTheme before DrawText on each paint, because DrawTheme stores the theme
' colour and the text-effect flag that the drawing steps read afterwards. Each face is built from
' outer to inner by stacked fills, where every later fill covers most of the earlier one and
' leaves one-pixel edges showing.
Imports System.Drawing
Imports System.Windows.Forms
Imports ColorEffects

Namespace CButton.Theme
Public Class Macintosh
    ''' <summary>
    ''' All face drawing is placed relative to these bounds, and they are set only in the
    ''' constructor.
    ''' </summary>
    Dim Border As Rectangle
    ''' <summary>
    ''' Set by DrawTheme and read by DrawText, so it holds the value passed on the most recent
    ''' DrawTheme call.
    ''' </summary>
    Dim tfx As Boolean
    Dim CurrentThemeColor As Color

    Sub New(Owner As Rectangle)
        MyBase.New()
        Border = Owner
    End Sub

    ''' <summary>
    ''' Two overlapping fills, one trimmed by a pixel at the top and bottom and one at the left and
    ''' right, leave only the four corner pixels unpainted; e.g. a 10x6 rectangle at (0,0) keeps
    ''' (0,0), (9,0), (0,5) and (9,5) untouched.
    ''' </summary>
    Private Sub FillWithoutCorners(b As Brush, e As Rectangle, g As PaintEventArgs)
        g.Graphics.FillRectangle(b, e.Left, e.Top + 1, e.Width, e.Height - 2)
        g.Graphics.FillRectangle(b, e.Left + 1, e.Top, e.Width - 2, e.Height)
    End Sub

    Private Sub DrawOuterBorder(g As PaintEventArgs)
        Dim b As New SolidBrush(ColorMath.BlendColors(Color.Black, ColorMath.SoftLightColors(CurrentThemeColor, Color.Black, 100), 50))
        ' Covers the full bounds; the raised or pressed face starts one pixel inside, so only this
        ' outer rim stays visible.
        Me.FillWithoutCorners(b, New Rectangle(Border.Left, Border.Top, Border.Width, Border.Height), g)
        b.Dispose()
    End Sub

    Private Sub DrawPressed(g As PaintEventArgs)
        Dim b As SolidBrush, c As Color, lc As Color
        c = ColorMath.BlendColors(Color.Black, ColorMath.SoftLightColors(CurrentThemeColor, Color.Black, 100), 30)
        b = New SolidBrush(ColorMath.SoftLightColors(c, Color.Black, 75))
        ' Left and top stay at offset 2 while width and height shrink by one per layer; with width
        ' 20 the fills end at x 18, 17 and 16 from Left, so column 18 keeps c and column 17 keeps
        ' the whitened blend as thin edges.
        FillWithoutCorners(b, New Rectangle(Border.Left + 1, Border.Top + 1, Border.Width - 2, Border.Height - 2), g)
        b = New SolidBrush(c)
        FillWithoutCorners(b, New Rectangle(Border.Left + 2, Border.Top + 2, _
                                     Border.Width - 3, Border.Height - 3), g)
        b = New SolidBrush(ColorMath.BlendColors(Color.White, c, 15))
        FillWithoutCorners(b, New Rectangle(Border.Left + 2, Border.Top + 2, _
                                     Border.Width - 4, Border.Height - 4), g)
        b = New SolidBrush(c)
        FillWithoutCorners(b, New Rectangle(Border.Left + 2, Border.Top + 2, _
                                     Border.Width - 5, Border.Height - 5), g)
        lc = ColorMath.SoftLightColors(c, Color.Black, 25)
        ' Left and top lines in the softened colour give an inner shadow on the sides facing the
        ' light.
        g.Graphics.DrawLine(New Pen(lc), Border.Left + 2, Border.Top + 3, _
                            Border.Left + 2, Border.Top + Border.Height - 2)
        g.Graphics.DrawLine(New Pen(lc), Border.Left + 3, Border.Top + 2, Border.Left + Border.Width - 2, Border.Top + 2)
    End Sub

    Private Sub DrawRaised(g As PaintEventArgs)
        Dim b As SolidBrush, c As Color
        b = New SolidBrush(ColorMath.BlendColors(Color.Black, ColorMath.SoftLightColors(CurrentThemeColor, Color.Black, 100), 30))
        ' The later fills start at the same corner but are one pixel narrower, so this darker
        ' colour survives only as the right and bottom pixel edge, acting as the shadow.
        FillWithoutCorners(b, New Rectangle(Border.Left + 1, Border.Top + 1, _
                                     Border.Width - 2, Border.Height - 2), g)
        b = New SolidBrush(CurrentThemeColor)
        FillWithoutCorners(b, New Rectangle(Border.Left + 1, Border.Top + 1, _
                                     Border.Width - 3, Border.Height - 3), g)
        b = New SolidBrush(Color.White)
        ' The fill at offset 3 covers this white one except its left column and top row, which
        ' stay as the highlight.
        FillWithoutCorners(b, New Rectangle(Border.Left + 2, Border.Top + 2, _
                                     Border.Width - 4, Border.Height - 4), g)
        b = New SolidBrush(CurrentThemeColor)
        FillWithoutCorners(b, New Rectangle(Border.Left + 3, Border.Top + 3, _
                                     Border.Width - 5, Border.Height - 5), g)
        c = ColorMath.SoftLightColors(CurrentThemeColor, Color.Black, 50)
        ' Bottom and right lines lie just inside the shadow edge and thicken it by a second pixel
        ' row.
        g.Graphics.DrawLine(New Pen(c), Border.Left + _
                            1, Border.Top + Border.Height - 3, Border.Left + Border.Width - 4, _
                            Border.Top + Border.Height - 3)
        g.Graphics.DrawLine(New Pen(c), Border.Left + Border.Width - 3, _
                            Border.Top + 1, Border.Left + Border.Width - 3, Border.Top + Border.Height - 4)
    End Sub

    Public Sub DrawTheme(e As PaintEventArgs, state As States, textfx As Boolean, themecolor As Color)
        tfx = textfx
        CurrentThemeColor = themecolor
        DrawOuterBorder(e)

        ' Only MouseDown gets the sunken face, and any value other than these five leaves just the
        ' rim.
        If state = States.Normal Then
            DrawRaised(e)
        ElseIf state = States.MouseOver Then
            DrawRaised(e)
        ElseIf state = States.Focused Then
            DrawRaised(e)
        ElseIf state = States.MouseDown Then
            DrawPressed(e)
        ElseIf state = States.Disabled Then
            DrawRaised(e)
        End If
    End Sub

    Public Sub DrawText(e As PaintEventArgs, s As States, text As String, font As Font, forecolor As Color)
        Dim b As Brush
        Dim sf As StringFormat

        sf = New StringFormat
        sf.LineAlignment = StringAlignment.Center
        sf.Alignment = StringAlignment.Center
        sf.Trimming = StringTrimming.EllipsisCharacter
        ' The text rectangles use fixed offsets from the Graphics origin rather than Border.Left
        ' and Border.Top.
        e.Graphics.MeasureString(text, font, New SizeF(Border.Width - 2, Border.Height - 2), sf)
        text = text & ""

        ' Pressed text moves to (2,2) from the usual (1,1), so the caption sinks with the face,
        ' and the optional half-transparent white copy sits one pixel further down and right.
        If s = States.MouseDown Then
            If tfx Then
                b = New SolidBrush(Color.FromArgb(128, Color.White))
                e.Graphics.DrawString(text, font, b, _
                                      New RectangleF(3, 3, Border.Width - 2, Border.Height - 2), sf)
                b.Dispose()
            End If
            b = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, b, _
                                  New RectangleF(2, 2, Border.Width - 2, Border.Height - 2), sf)
        ElseIf s = States.Disabled Then
            ' Disabled text always gets the white copy at (3,3), whatever tfx is, under a GrayText
            ' copy at (1,1), which gives an etched look.
            b = New SolidBrush(Color.FromArgb(128, Color.White))
            e.Graphics.DrawString(text, font, b, _
                                  New RectangleF(3, 3, Border.Width - 2, Border.Height - 2), sf)
            b.Dispose()
            b = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
            e.Graphics.DrawString(text, font, b, _
                                  New RectangleF(1, 1, Border.Width - 2, Border.Height - 2), sf)
        Else
            If tfx Then
                b = New SolidBrush(Color.FromArgb(128, Color.White))
                e.Graphics.DrawString(text, font, b, _
                                      New RectangleF(2, 2, Border.Width - 2, Border.Height - 2), sf)
                b.Dispose()
            End If
            b = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, b, _
                                  New RectangleF(1, 1, Border.Width - 2, Border.Height - 2), sf)
        End If
        b.Dispose()
        sf.Dispose()
    End Sub
End Class
End Namespace

' Paints an Office XP style button face and caption into the rectangle given to the constructor.
' DrawTheme stores the text-effect flag, focus flag and theme color in fields, then picks one
' painter by state: a dotted focus outline, a pale hover fill or a darker pressed fill. DrawText
' reads the stored TextEffect flag, so it should be called after DrawTheme in the same paint pass.
' States with no case in DrawTheme paint no background.
Imports System.Drawing.Drawing2D


Namespace CButton
Namespace Theme
Public Class OfficeXP
    Private Rec As Rectangle
    Private TextEffect As Boolean
    Private IsFocused As Boolean
    Private CurrentThemeColor As Color

    Public Sub New(ByVal Owner As Rectangle)
        Rec = Owner
    End Sub

    Private Sub DrawShadow(ByVal e As PaintEventArgs)
        Dim p As New Pen(Color.FromArgb(128, Color.Black))
        p.DashStyle = Drawing2D.DashStyle.Dot
        ' Width - 7 instead of - 6 because DrawRectangle strokes one pixel past its width. A
        ' 75-wide rectangle gets an outline on columns 3 through 71, which leaves a 3-pixel margin
        ' on each side.
        e.Graphics.DrawRectangle(p, Rec.Left + 3, Rec.Top + 3, Rec.Width - 7, Rec.Height - 7)
        p.Dispose()
    End Sub

    Private Sub DrawOver(ByVal e As PaintEventArgs)
        Dim Brush As New SolidBrush(CurrentThemeColor)
        Dim p As Pen
        ' The full theme-color fill is covered by an inset fill one pixel smaller on every side,
        ' so a one-pixel theme-colored border stays visible.
        e.Graphics.FillRectangle(Brush, Rec.Left, Rec.Top, Rec.Width, Rec.Height)
        Brush.Dispose()
        ' Alpha 191 of 255 is about 75% white over the theme color, which gives the pale hover
        ' tint.
        Brush = New SolidBrush(Color.FromArgb(191, Color.White))
        e.Graphics.FillRectangle(Brush, Rec.Left + 1, Rec.Top + 1, Rec.Width - 2, Rec.Height - 2)
        If IsFocused = True Then
            p = New Pen(Color.FromArgb(128, Color.Black))
            p.DashStyle = Drawing2D.DashStyle.Dot
            e.Graphics.DrawRectangle(p, Rec.Left + 3, Rec.Top + 3, Rec.Width - 7, Rec.Height - 7)
            p.Dispose()
        End If
        Brush.Dispose()
    End Sub

    Private Sub DrawPressed(ByVal e As PaintEventArgs)
        Dim Brush As SolidBrush
        Dim p As Pen
        Brush = New SolidBrush(CurrentThemeColor)
        e.Graphics.FillRectangle(Brush, Rec.Left, Rec.Top, Rec.Width, Rec.Height)
        Brush.Dispose()
        ' The pressed interior mixes the theme color with white and then with black through
        ' ColorMath. It keeps the same one-pixel theme-colored border as the hover state.
        Brush = New SolidBrush(ColorEffects.ColorMath.OverlayColors(ColorEffects.ColorMath.BlendColors(Color.White, CurrentThemeColor, 75), Color.Black, 50))
        e.Graphics.FillRectangle(Brush, Rec.Left + 1, Rec.Top + 1, Rec.Width - 2, Rec.Height - 2)
        If IsFocused = True Then
            p = New Pen(Color.FromArgb(128, Color.Black))
            p.DashStyle = Drawing2D.DashStyle.Dot
            e.Graphics.DrawRectangle(p, Rec.Left + 3, Rec.Top + 3, Rec.Width - 7, Rec.Height - 7)
            p.Dispose()
        End If
        Brush.Dispose()
    End Sub

    Public Sub DrawTheme(ByVal e As PaintEventArgs, ByVal state As States, ByVal textfx As Boolean, ByVal themecolor As Color, ByVal focused As Boolean)
        ' These values are cached in fields because the private painters and DrawText take only
        ' the paint arguments.
        TextEffect = textfx
        IsFocused = focused
        CurrentThemeColor = themecolor

        Select Case state
            Case States.MouseOver
                DrawOver(e)
            Case States.Focused
                DrawShadow(e)
            Case States.MouseDown
                DrawPressed(e)
        End Select
    End Sub

    Public Sub DrawText(ByVal e As PaintEventArgs, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color)
        Dim strFormat As StringFormat
        Dim TextBrush As Brush

        strFormat = New StringFormat
        strFormat.LineAlignment = StringAlignment.Center
        strFormat.Alignment = StringAlignment.Center
        strFormat.Trimming = StringTrimming.EllipsisCharacter

        e.Graphics.MeasureString(text, font, New SizeF(Rec.Width - 2, Rec.Height - 2), strFormat)
        text = text & " "

        If s = States.MouseDown Then
            If TextEffect Then
                TextBrush = New SolidBrush(Color.FromArgb(38, Color.Black))
                ' The translucent shadow (alpha 38) sits one pixel below and right of the caption.
                ' The pressed caption is drawn at (2,2) instead of (1,1), so the whole label
                ' shifts one pixel while pressed.
                e.Graphics.DrawString(text, font, TextBrush, New RectangleF(3, 3, Rec.Width - 2, Rec.Height - 2), strFormat)
                TextBrush.Dispose()
            End If
            TextBrush = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, TextBrush, New RectangleF(2, 2, Rec.Width - 2, Rec.Height - 2), strFormat)
        ElseIf s = States.Disabled Then
            ' Disabled text always uses the system gray and ignores forecolor and the text effect.
            TextBrush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
            e.Graphics.DrawString(text, font, TextBrush, New RectangleF(1, 1, Rec.Width - 2, Rec.Height - 2), strFormat)
        Else
            If TextEffect Then
                TextBrush = New SolidBrush(Color.FromArgb(38, Color.Black))
                e.Graphics.DrawString(text, font, TextBrush, New RectangleF(2, 2, Rec.Width - 2, Rec.Height - 2), strFormat)
                TextBrush.Dispose()
            End If
            TextBrush = New SolidBrush(forecolor)
            e.Graphics.DrawString(text, font, TextBrush, New RectangleF(1, 1, Rec.Width - 2, Rec.Height - 2), strFormat)
        End If
        TextBrush.Dispose()
        strFormat.Dispose()
    End Sub
End Class
End Namespace
End Namespace

' Paints a translucent 3D border around a button face and then its centred label. DrawTheme picks
' the border for the current state and stores the text-effect and focus flags that the other
' methods read. DrawText uses that stored text-effect flag, so it relies on DrawTheme being called
' first in the same paint; otherwise it uses the flag's default of False. Every edge is a
' semi-transparent line, so the control's own background shows through.
Imports System.Windows.Forms, System.Drawing, System.Drawing.Drawing2D, System.ComponentModel

Namespace CButton.Theme
Public Class Hover3D

    Private WRc As Rectangle
    Private txtfx As Boolean
    Private mfocused As Boolean
    ''' <summary>
    ''' Rectangle is a structure, so the bounds are copied here; a later resize is not seen unless a
    ''' new instance is made.
    ''' </summary>
    Sub New(ByVal Owner As Rectangle)
        If Not Owner = Nothing Then
            WRc = Owner
        End If
    End Sub

    ''' <summary>
    ''' Draws a dotted focus rectangle inset by 3 px, then faint raised edges. For Left 0 and Width
    ''' 100 it spans 3 to 96, which is three pixels in from the last column, 99. The Width - 7 sets
    ''' that inset.
    ''' </summary>
    Private Sub DrawFocused(ByVal gr As PaintEventArgs)
        Dim p As New Pen(Color.FromArgb(128, Color.Black))
        p.DashStyle = DashStyle.Dot
        gr.Graphics.DrawRectangle(p, WRc.Left + 3, WRc.Top + 3, WRc.Width - 7, WRc.Height - 7)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(64, Color.White)), WRc.Left, WRc.Top, WRc.Left + WRc.Width, WRc.Top)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(64, Color.White)), WRc.Left, WRc.Top, WRc.Left, WRc.Top + WRc.Height)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(26, Color.Black)), WRc.Left, WRc.Top + WRc.Height - 1, WRc.Left + WRc.Width, WRc.Top + WRc.Height - 1)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(26, Color.Black)), WRc.Left + WRc.Width - 1, WRc.Top, WRc.Left + WRc.Width - 1, WRc.Top + WRc.Height)
    End Sub

    ''' <summary>
    ''' Swaps the raised colours, with dark top and left edges and light bottom and right edges, so
    ''' the face looks pressed. A very faint black wash covers the whole face. The focus rectangle
    ''' comes after the wash so it is not dimmed.
    ''' </summary>
    Private Sub DrawMouseDown(ByVal gr As PaintEventArgs)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(38, Color.Black)), WRc.Left, WRc.Top, WRc.Left + WRc.Width, WRc.Top)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(38, Color.Black)), WRc.Left, WRc.Top, WRc.Left, WRc.Top + WRc.Height)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(166, Color.White)), WRc.Left, WRc.Top + WRc.Height - 1, WRc.Left + WRc.Width, WRc.Top + WRc.Height - 1)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(166, Color.White)), WRc.Left + WRc.Width - 1, WRc.Top, WRc.Left + WRc.Width - 1, WRc.Top + WRc.Height)
        gr.Graphics.FillRectangle(New SolidBrush(Color.FromArgb(6, Color.Black)), WRc.Left, WRc.Top, WRc.Width, WRc.Height)
        If mfocused = True Then
            Dim p As New Pen(Color.FromArgb(128, Color.Black))
            p.DashStyle = DashStyle.Dot
            gr.Graphics.DrawRectangle(p, WRc.Left + 3, WRc.Top + 3, WRc.Width - 7, WRc.Height - 7)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same raised layout as DrawFocused but with stronger edges (alpha 191 and 89 instead
    ''' of 64 and 26). Here the focus rectangle is drawn before the edges.
    ''' </summary>
    Private Sub DrawMouseOver(ByVal gr As PaintEventArgs)
        If mfocused = True Then
            Dim p As New Pen(Color.FromArgb(128, Color.Black))
            p.DashStyle = DashStyle.Dot
            gr.Graphics.DrawRectangle(p, WRc.Left + 3, WRc.Top + 3, WRc.Width - 7, WRc.Height - 7)
        End If
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(191, Color.White)), WRc.Left, WRc.Top, WRc.Left + WRc.Width, WRc.Top)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(191, Color.White)), WRc.Left, WRc.Top, WRc.Left, WRc.Top + WRc.Height)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(89, Color.Black)), WRc.Left, WRc.Top + WRc.Height - 1, WRc.Left + WRc.Width, WRc.Top + WRc.Height - 1)
        gr.Graphics.DrawLine(New Pen(Color.FromArgb(89, Color.Black)), WRc.Left + WRc.Width - 1, WRc.Top, WRc.Left + WRc.Width - 1, WRc.Top + WRc.Height)
    End Sub


    ''' <summary>
    ''' Any state other than these three, such as Disabled, draws no border at all. The flags are
    ''' still stored for DrawText.
    ''' </summary>
    Sub DrawTheme(ByVal e As PaintEventArgs, ByVal state As States, ByVal textfx As Boolean, ByVal focused As Boolean)
        txtfx = textfx
        mfocused = focused
        Select Case state
            Case States.MouseOver
                DrawMouseOver(e)
            Case States.Focused
                DrawFocused(e)
            Case States.MouseDown
                DrawMouseDown(e)
        End Select
    End Sub

    ''' <summary>
    ''' Only the rectangle's size is used; text is placed at fixed offsets from the graphics origin.
    ''' The label is centred in a box 2 px smaller than the face and trimmed with an ellipsis.
    ''' </summary>
    Sub DrawText(ByVal e As PaintEventArgs, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color)
        Dim textstring As StringFormat
        Dim brush As Brush
        textstring = New StringFormat()
        textstring.LineAlignment = StringAlignment.Center
        textstring.Alignment = StringAlignment.Center
        textstring.Trimming = StringTrimming.EllipsisCharacter
        e.Graphics.MeasureString(text, font, New SizeF(WRc.Width - 2, WRc.Height - 2), textstring)
        text = text + vbNullString
        Select Case s
            Case States.MouseDown
                ' The shadow goes down first, one pixel right and below the label, so the label
                ' covers most of it. Pressed text sits at (2,2) rather than (1,1), so it moves
                ' with the sunken border.
                If txtfx = True Then
                    brush = New SolidBrush(Color.FromArgb(38, Color.Black))
                    e.Graphics.DrawString(text, font, brush, New RectangleF(3, 3, WRc.Width - 2, WRc.Height - 2), textstring)
                    brush.Dispose()
                End If
                brush = New SolidBrush(forecolor)
                e.Graphics.DrawString(text, font, brush, New RectangleF(2, 2, WRc.Width - 2, WRc.Height - 2), textstring)
            Case States.Disabled
                ' Disabled text uses the system GrayText colour and never gets a shadow, whatever
                ' the text-effect flag is.
                brush = New SolidBrush(Color.FromKnownColor(KnownColor.GrayText))
                e.Graphics.DrawString(text, font, brush, New RectangleF(1, 1, WRc.Width - 2, WRc.Height - 2), textstring)
            Case Else
                If txtfx = True Then
                    brush = New SolidBrush(Color.FromArgb(38, Color.Black))
                    e.Graphics.DrawString(text, font, brush, New RectangleF(2, 2, WRc.Width - 2, WRc.Height - 2), textstring)
                    brush.Dispose()
                End If
                brush = New SolidBrush(forecolor)
                e.Graphics.DrawString(text, font, brush, New RectangleF(1, 1, WRc.Width - 2, WRc.Height - 2), textstring)
        End Select
        ' Each shadow brush is disposed inside its branch because this variable is reused; this
        ' call frees the last brush created.
        brush.Dispose()
        textstring.Dispose()
    End Sub


End Class
End Namespace

Imports CButton.Theme

''' <summary>
''' Paints every theme in every state with a caption into one PNG, as a button control's Paint
''' would: one theme per bounds rectangle, DrawTheme, then DrawText.
''' </summary>
Module Buttons
    ''' <summary>
    ''' Row order on the sheet follows this array, and each name needs a matching Case in Paint; a
    ''' name without one leaves its cells showing only the cleared background.
    ''' </summary>
    Public ReadOnly Themes As String() = {"Aqua", "Hover3D", "LiquidChromeXP", "Macintosh", "MSNLoginButton", "Office2003", "OfficeXP", "SoftGlassXP", "WindowsXP"}

    ''' <summary>
    ''' Each theme class takes its own DrawTheme arguments, so one Case per theme builds it over the
    ''' clip rectangle and calls DrawTheme before DrawText. Hover3D and MSNLoginButton read their
    ''' text-shadow flag from DrawTheme, so swapping the calls would use a stale flag.
    ''' </summary>
    Sub Paint(theme As String, state As States, e As PaintEventArgs)
        ' Run passes the whole 90 by 30 button as the clip rectangle, so here the bounds are the
        ' full button.
        Dim bounds = e.ClipRectangle
        Dim font As New Font(FontFamily.GenericSansSerif, 9), tint = Color.SteelBlue, fore = Color.Black
        Select Case theme
            Case "Aqua" : With New Aqua(bounds) : .DrawTheme(e, state, True, tint) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "Hover3D" : With New Hover3D(bounds) : .DrawTheme(e, state, True, True) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "LiquidChromeXP" : With New LiquidChromeXP(bounds) : .DrawTheme(e, state, True) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "Macintosh" : With New Macintosh(bounds) : .DrawTheme(e, state, True, tint) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "MSNLoginButton" : With New MSNLoginButton(bounds) : .DrawTheme(e, state, True, tint) : .DrawText(e, state, "Roast", font) : End With
            Case "Office2003" : With New Office2003(bounds) : .DrawTheme(e, state, True, tint, True) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "OfficeXP" : With New OfficeXP(bounds) : .DrawTheme(e, state, True, tint, True) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "SoftGlassXP" : With New SoftGlassXP(bounds) : .DrawTheme(e, state, tint, True) : .DrawText(e, state, "Roast", font, fore) : End With
            Case "WindowsXP" : With New WindowsXP(bounds) : .DrawTheme(e, state, True) : .DrawText(e, state, "Roast", font, fore) : End With
        End Select
    End Sub

    Sub Run(args As String())
        Dim path = If(args.Length > 0, args(0), "run/buttons.png")
        ' GetValues lists the states sorted by value, giving one column per state in that order.
        Dim states = CType([Enum].GetValues(GetType(States)), States())
        ' The sheet has a 110-pixel label column plus 100 pixels per state, and 10 pixels plus 40
        ' per theme, so the nine themes give a height of 370.
        Using sheet As New Bitmap(110 + states.Length * 100, 10 + Themes.Length * 40), g = Graphics.FromImage(sheet)
            g.Clear(Color.White)
            For col = 0 To states.Length - 1
                g.DrawString(states(col).ToString(), SystemFonts.DefaultFont, Brushes.Black, 110 + col * 100, 0)
            Next
            For row = 0 To Themes.Length - 1
                ' The label sits 7 pixels below the top of its row's buttons, which start at 15 +
                ' row * 40.
                g.DrawString(Themes(row), SystemFonts.DefaultFont, Brushes.Black, 2, 22 + row * 40)
                For col = 0 To states.Length - 1
                    ' A fresh bitmap per cell keeps each button at origin 0,0, where Hover3D
                    ' places its caption, and stops one cell's drawing spilling into the next.
                    Using button As New Bitmap(90, 30), bg = Graphics.FromImage(button)
                        bg.Clear(SystemColors.Control)
                        Paint(Themes(row), states(col), New PaintEventArgs(bg, New Rectangle(0, 0, 90, 30)))
                        ' A 100-pixel column stride and 40-pixel row stride around 90 by 30
                        ' buttons leave 10-pixel gaps.
                        g.DrawImage(button, 110 + col * 100, 15 + row * 40)
                    End Using
                Next
            Next
            ' Save does not create folders, so the run folder must exist for the default path.
            sheet.Save(path, Imaging.ImageFormat.Png)
        End Using
        Console.WriteLine("wrote " & IO.Path.GetFullPath(path))
    End Sub
End Module

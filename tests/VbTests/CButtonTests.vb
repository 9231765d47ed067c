Imports CButton
Imports CButton.Theme

''' <summary>
''' Each test compares paints as whole PNG byte arrays, so two paints count as equal only if they
''' encode to exactly the same bytes.
''' </summary>
Public Class CButtonTests
    ' Paints one button as a control's Paint would: a theme for the bounds, DrawTheme, DrawText. The
    ' bounds sit at location within the parent; the graphics start at the button's own corner.
    Private Shared Function Paint(theme As String, state As States, caption As String, Optional location As Point = Nothing) As Byte()
        ' A new 90 by 30 bitmap, cleared to the control color on every call, keeps each paint
        ' independent of the ones before it.
        Using image As New Bitmap(90, 30), g = Graphics.FromImage(image)
            g.Clear(SystemColors.Control)
            ' The clip rectangle always starts at 0,0, while bounds moves by location. A Point
            ' defaulted to Nothing is the origin, so by default the two agree.
            Dim e As New PaintEventArgs(g, New Rectangle(0, 0, 90, 30)), bounds As New Rectangle(location, e.ClipRectangle.Size)
            Dim font As New Font(FontFamily.GenericSansSerif, 9), tint = Color.SteelBlue, fore = Color.Black
            ' Each theme's DrawTheme takes different arguments, so every case passes its own. An
            ' unlisted name matches no case and leaves the cleared bitmap.
            Select Case theme
                Case "Aqua" : With New Aqua(bounds) : .DrawTheme(e, state, True, tint) : .DrawText(e, state, caption, font, fore) : End With
                Case "Hover3D" : With New Hover3D(bounds) : .DrawTheme(e, state, True, True) : .DrawText(e, state, caption, font, fore) : End With
                Case "LiquidChromeXP" : With New LiquidChromeXP(bounds) : .DrawTheme(e, state, True) : .DrawText(e, state, caption, font, fore) : End With
                Case "Macintosh" : With New Macintosh(bounds) : .DrawTheme(e, state, True, tint) : .DrawText(e, state, caption, font, fore) : End With
                Case "MSNLoginButton" : With New MSNLoginButton(bounds) : .DrawTheme(e, state, True, tint) : .DrawText(e, state, caption, font) : End With
                Case "Office2003" : With New Office2003(bounds) : .DrawTheme(e, state, True, tint, True) : .DrawText(e, state, caption, font, fore) : End With
                Case "OfficeXP" : With New OfficeXP(bounds) : .DrawTheme(e, state, True, tint, True) : .DrawText(e, state, caption, font, fore) : End With
                Case "SoftGlassXP" : With New SoftGlassXP(bounds) : .DrawTheme(e, state, tint, True) : .DrawText(e, state, caption, font, fore) : End With
                Case "WindowsXP" : With New WindowsXP(bounds) : .DrawTheme(e, state, True) : .DrawText(e, state, caption, font, fore) : End With
            End Select
            ' The bytes are compared with xUnit's Assert.Equal and Assert.NotEqual, which check
            ' collections element by element.
            Using png As New MemoryStream()
                image.Save(png, Imaging.ImageFormat.Png)
                Return png.ToArray()
            End Using
        End Using
    End Function

    <Theory>
    <InlineData("Aqua")>
    <InlineData("Hover3D")>
    <InlineData("LiquidChromeXP")>
    <InlineData("Macintosh")>
    <InlineData("MSNLoginButton")>
    <InlineData("Office2003")>
    <InlineData("OfficeXP")>
    <InlineData("SoftGlassXP")>
    <InlineData("WindowsXP")>
    Public Sub EachThemePaintsItsStatesDifferentlyWithTheCaption(theme As String)
        ' The caption check paints the resting face with and without text, so a caption that never
        ' gets drawn fails the test.
        Dim resting = If(theme = "LiquidChromeXP", States.Default, States.Normal)
        Dim normal = Paint(theme, resting, "Roast")
        Assert.NotEqual(Paint(theme, resting, ""), normal)
        Assert.NotEqual(normal, Paint(theme, States.MouseDown, "Roast"))
        Assert.NotEqual(normal, Paint(theme, States.Disabled, "Roast"))
        ' MouseDown and Disabled must differ from each other, not only from the resting face.
        Assert.NotEqual(Paint(theme, States.MouseDown, "Roast"), Paint(theme, States.Disabled, "Roast"))
    End Sub

    <Theory>
    <InlineData("Aqua")>
    <InlineData("LiquidChromeXP")>
    <InlineData("SoftGlassXP")>
    Public Sub EveryStatePaintsTheSameWhereverTheButtonSitsInItsParent(theme As String)
        ' GetValues walks all six states, Default included. A button placed at 40,20 must give the
        ' same pixels as one at the origin, so painting may not depend on the bounds' location.
        For Each state As States In [Enum].GetValues(GetType(States))
            Assert.Equal(Paint(theme, state, "Roast"), Paint(theme, state, "Roast", New Point(40, 20)))
        Next
    End Sub

    <Fact>
    Public Sub AquaNormalHoverAndPressedDiffer()
        ' Captions are empty, so only the face is compared. The bytes become Base64 strings
        ' because Distinct on Byte() arrays would compare references.
        Dim faces = {States.Normal, States.MouseOver, States.MouseDown}.Select(Function(s) Convert.ToBase64String(Paint("Aqua", s, ""))).ToArray()
        Assert.Equal(3, faces.Distinct().Count())
        ' For Aqua, Focused is expected to paint the same face as Normal.
        Assert.Equal(faces(0), Convert.ToBase64String(Paint("Aqua", States.Focused, "")))
    End Sub

    <Fact>
    Public Sub ColorConversionGivesEveryFormFromEachConstructor()
        ' All four constructors describe one color, as a hex string, bytes, a Win32 integer and a
        ' Color. The Win32 form keeps red in the low byte and blue in the high one.
        For Each c In {New ColorConversion("#0A80FF"), New ColorConversion(CByte(10), CByte(128), CByte(255)), New ColorConversion(&HFF800A), New ColorConversion(Color.FromArgb(10, 128, 255))}
            Assert.Equal({10, 128, 255}, {c.R, c.G, c.B})
            Assert.Equal("#0A80FF", c.Hexadecimal)
            Assert.Equal(&HFF800A, c.Win32)
        Next
        ' Built from three Singles and True, the object gives #0080FF, and it reads the same three
        ' values back as Hue, Saturation and Brightness.
        Dim hsb As New ColorConversion(210.0F, 1.0F, 0.5F, True)
        Assert.Equal("#0080FF", hsb.Hexadecimal)
        Assert.Equal({210.0F, 1.0F, 0.5F}, {hsb.Hue, hsb.Saturation, hsb.Brightness})
    End Sub
End Class

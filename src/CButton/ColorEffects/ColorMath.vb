' Builds System.Drawing.Color values from raw channel numbers, from HSL triples and from
' per-channel blend formulas. Every color returned goes through FromRgbClamped, which pins each
' channel to 0..255, so the arithmetic elsewhere may overshoot. The multiply, screen, soft light
' and overlay functions compute an effect result and pass it to BlendColors with color1. As a
' result, intColor1Percent weights the effect: 100 gives the pure effect and 0 gives color1
' unchanged.
Imports System.Drawing.Color

Namespace ColorEffects
Module ColorMath

    ''' <summary>
    ''' Out-of-range channels are pinned rather than rejected, so (300, -5, 128) becomes (255, 0,
    ''' 128). RGB packs them into a Win32 color value, and FromWin32 turns that back into a Color.
    ''' </summary>
    Public Function FromRgbClamped( _
       ByVal R As Integer, _
       ByVal G As Integer, _
       ByVal B As Integer) _
       As Color

        If R > 255 Then R = 255
        If G > 255 Then G = 255
        If B > 255 Then B = 255

        If R < 0 Then R = 0
        If G < 0 Then G = 0
        If B < 0 Then B = 0

        Return ColorTranslator.FromWin32(RGB(R, G, B))

    End Function
    ''' <summary>
    ''' H is in degrees, while S and L are clamped to 0..1, and S = 0 yields a gray of level L. For
    ''' H=0, S=1, L=0.5: temp2 = 1.5 - 0.5 = 1 and temp1 = 0, so HueToRgb gives R = 1, G = 0 and B
    ''' near 0, which is pure red.
    ''' </summary>
    Public Function FromHsl( _
       ByVal H As Single, _
       ByVal S As Single, _
       ByVal L As Single) _
       As Color

        Dim R As Single
        Dim G As Single
        Dim B As Single
        Dim temp1 As Single
        Dim temp2 As Single
        Dim tempR As Single
        Dim tempG As Single
        Dim tempB As Single
        Dim Hdegrees As Single
        Dim Hhue As Single
        If L > 1 Then L = 1
        If L < 0 Then L = 0
        If S > 1 Then S = 1
        If S < 0 Then S = 0
        If S = 0 Then
            R = L
            G = L
            B = L
        Else
            If L < 0.5 Then
                temp2 = L * (1 + S)
            Else 'L >= 0.5 Then
                temp2 = (L + S) - (L * S)
            End If

            temp1 = 2 * L - temp2
            Hdegrees = H
            If Hdegrees < 0 Then Hdegrees = 0
            ' Negative hues become 0, and only one turn is removed, so 370 maps to 10.
            If Hdegrees > 359 Then Hdegrees -= 360
            Hhue = Hdegrees / 360

            ' set R,G, and B to intermediate temp values
            tempR = Hhue + 0.3333333333333333
            ' The one-third offsets put red and blue 120 degrees either side of green.
            tempG = Hhue
            tempB = Hhue - 0.3333333333333333

            ' each input value now goes through a filter
            R = HueToRgb(temp1, temp2, tempR)
            G = HueToRgb(temp1, temp2, tempG)
            B = HueToRgb(temp1, temp2, tempB)

        End If

        ' return the resulting RGB color
        Return FromRgbClamped(R * 255, G * 255, B * 255)
    End Function

    'find R, G or B value
    Private Function HueToRgb( _
       ByVal temp1 As Single, _
       ByVal temp2 As Single, _
       ByVal destinationColor As Single) _
       As Single
        ' A single wrap brings FromHsl's offsets into 0..1. The level then rises from temp1 to
        ' temp2 over the first sixth, holds at temp2 up to one half, falls back by two thirds and
        ' stays at temp1 after that.
        If destinationColor < 0 Then
            destinationColor += 1

        ElseIf destinationColor > 1 Then
            destinationColor -= 1
        End If

        If 6 * destinationColor < 1 Then

            destinationColor = temp1 + (temp2 - temp1) * 6 * destinationColor
        ElseIf 2 * destinationColor < 1 Then
            destinationColor = temp2

        ElseIf 3 * destinationColor < 2 Then
            destinationColor = temp1 + (temp2 - temp1) * _
                (0.6666666666666666 - destinationColor) * 6
        Else
            destinationColor = temp1
        End If
        Return destinationColor
    End Function
    ''' <summary>
    ''' Linear mix in which intColor1Percent is color1's share. For example, red 200 and 100 at 25
    ''' percent give 200*0.25 + 100*0.75 = 125.
    ''' </summary>
    Public Function BlendColors( _
       ByVal color1 As Color, _
       ByVal color2 As Color, _
       ByVal intColor1Percent As Integer) _
       As Color

        Dim byteR1 As Byte = color1.R
        Dim intG1 As Integer = color1.G
        Dim intB1 As Integer = color1.B

        Dim intR2 As Integer = color2.R
        Dim intG2 As Integer = color2.G
        Dim intB2 As Integer = color2.B

        Dim intR3 As Integer = CInt( _
            byteR1 * (intColor1Percent / 100) + _
            intR2 * (1 - intColor1Percent / 100))
        Dim intG3 As Integer = CInt( _
            intG1 * (intColor1Percent / 100) + _
            intG2 * (1 - intColor1Percent / 100))
        Dim intB3 As Integer = CInt( _
            intB1 * (intColor1Percent / 100) + _
            intB2 * (1 - intColor1Percent / 100))

        Return FromRgbClamped(intR3, intG3, intB3)

    End Function


    ''' <summary>
    ''' Each channel is mirrored, so (10, 200, 255) becomes (245, 55, 0). The alpha of oldColor is
    ''' not carried over.
    ''' </summary>
    Public Function InvertColor(ByVal oldColor As Color) As Color

        Dim intR As Integer = oldColor.R
        Dim intG As Integer = oldColor.G
        Dim intB As Integer = oldColor.B

        ' Get complimentary color:
        Return FromRgbClamped(255 - intR, _
            255 - intG, 255 - intB)

    End Function

    ''' <summary>
    ''' The product scaled by 255 can only darken, and 255 leaves the other channel as it is. For
    ''' example, 128 and 128 give 64.
    ''' </summary>
    Public Function MultiplyColors( _
       ByVal color1 As Color, _
       ByVal color2 As Color, _
       ByVal intColor1Percent As Integer) _
       As Color

        Dim byteR1 As Byte = color1.R
        Dim intG1 As Integer = color1.G
        Dim intB1 As Integer = color1.B

        Dim intR2 As Integer = color2.R
        Dim intG2 As Integer = color2.G
        Dim intB2 As Integer = color2.B

        Dim intR3 As Integer = CInt( _
            byteR1 * intR2 / 255)
        Dim intG3 As Integer = CInt( _
            intG1 * intG2 / 255)
        Dim intB3 As Integer = CInt( _
            intB1 * intB2 / 255)

        Return BlendColors(FromRgbClamped(intR3, _
            intG3, intB3), color1, intColor1Percent)

    End Function
    ''' <summary>
    ''' Multiplies the inverted channels and inverts the product, so it can only lighten; 255 on
    ''' either side gives 255.
    ''' </summary>
    Private Function ScreenColors( _
       ByVal color1 As Color, _
       ByVal color2 As Color, _
       ByVal intColor1Percent As Integer) _
       As Color

        Dim byteR1 As Byte = color1.R
        Dim intG1 As Integer = color1.G
        Dim intB1 As Integer = color1.B

        Dim intR2 As Integer = color2.R
        Dim intG2 As Integer = color2.G
        Dim intB2 As Integer = color2.B

        Dim intR3 As Integer = CInt((1 - (1 - byteR1 / 255) _
             * (1 - intR2 / 255)) * 255)
        Dim intG3 As Integer = CInt((1 - (1 - intG1 / 255) _
             * (1 - intG2 / 255)) * 255)
        Dim intB3 As Integer = CInt((1 - (1 - intB1 / 255) _
             * (1 - intB2 / 255)) * 255)

        Return BlendColors(FromRgbClamped(intR3, intG3, intB3), _
            color1, intColor1Percent)

    End Function
    ''' <summary>
    ''' The formula is picked by c2: below one half the result is at most c1, otherwise at least c1.
    ''' For example, c1=64 and c2=0 give 0.251^2*255, about 16. Storing the result into an Integer
    ''' rounds it.
    ''' </summary>
    Private Function SoftLightChannel(ByVal c1 As Integer, ByVal c2 As Integer) As Integer
        ' seperable blend modes for pegtop light
        Dim NewColor As Integer
        Dim Col1, Col2 As Single

        Col1 = c1 / 255
        Col2 = c2 / 255

        If Col2 < 0.5 Then
            NewColor = _
                 (2 * Col1 * Col2 + _
                 Col1 ^ 2 * (1 - 2 * Col2)) * 255
        Else
            NewColor = (Math.Sqrt(Col1) * (2 * Col2 - 1) + _
                 2 * Col1 * (1 - Col2)) * 255
        End If

        Return NewColor

    End Function
    ''' <summary>
    ''' color1 is the base and color2 the layer for each channel, and the result is then weighted
    ''' against color1.
    ''' </summary>
    Public Function SoftLightColors(ByVal color1 As Color, _
        ByVal color2 As Color, ByVal intColor1Percent As Integer) As Color
        Dim byteR1 As Byte = color1.R
        Dim intG1 As Integer = color1.G
        Dim intB1 As Integer = color1.B

        Dim intR2 As Integer = color2.R
        Dim intG2 As Integer = color2.G
        Dim intB2 As Integer = color2.B

        Dim intR3 As Integer = SoftLightChannel(byteR1, intR2)
        Dim intG3 As Integer = SoftLightChannel(intG1, intG2)
        Dim intB3 As Integer = SoftLightChannel(intB1, intB2)

        Return BlendColors(FromRgbClamped(intR3, intG3, intB3), color1, intColor1Percent)

    End Function
    Public Function OverlayColors(ByVal color1 As Color, _
        ByVal color2 As Color, ByVal intColor1Percent As Integer) As Color

        Dim byteR1 As Byte = color1.R
        Dim intG1 As Integer = color1.G
        Dim intB1 As Integer = color1.B

        Dim intR2 As Integer = color2.R
        Dim intG2 As Integer = color2.G
        Dim intB2 As Integer = color2.B

        Dim intR3 As Integer = OverlayChannel(byteR1, intR2)
        Dim intG3 As Integer = OverlayChannel(intG1, intG2)
        Dim intB3 As Integer = OverlayChannel(intB1, intB2)

        Return BlendColors(FromRgbClamped(intR3, intG3, intB3), color1, intColor1Percent)

    End Function
    ''' <summary>
    ''' Unlike SoftLightChannel, this branches on the base c1. For example, c1=64 and c2=200 give
    ''' 2*0.251*0.784*255, about 100, while c1=200 and c2=200 give (1 - 2*0.216*0.216)*255, about
    ''' 231.
    ''' </summary>
    Public Function OverlayChannel(ByVal c1 As Integer, ByVal c2 As Integer) As Integer
        Dim NewColor As Integer
        Dim Col1, Col2 As Double

        Col1 = c1 / 255
        Col2 = c2 / 255

        If Col1 < 0.5 Then
            NewColor = 2 * Col1 * Col2 * 255
        Else
            NewColor = (1 - 2 * (1 - Col1) * (1 - Col2)) * 255
        End If

        Return NewColor

    End Function
End Module
End Namespace

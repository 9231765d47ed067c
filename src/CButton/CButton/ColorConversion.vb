' Wraps one System.Drawing Color, built from RGB bytes, hue/saturation/brightness values, an HTML
' colour string or a Win32 integer, and reports it back in each of those forms. Each constructor
' sets the read-only Color once, and every other property derives from it on each read, so an
' instance does not change after construction.
Imports System.Drawing.Drawing2D, System.Math

Namespace CButton
Public Class ColorConversion
    Sub New(ByVal inputColor As Color)
        Color = inputColor
    End Sub
    Sub New(ByVal R As Byte, ByVal G As Byte, ByVal B As Byte)
        Color = ColorEffects.ColorMath.FromRgbClamped(R, G, B)
    End Sub
    Sub New(ByVal Hue As Single, ByVal Saturation As Single, ByVal Brightness As Single, ByVal hsb As Boolean)
        Color = ColorEffects.ColorMath.FromHsl(Hue, Saturation, Brightness)
    End Sub
    Sub New(ByVal Hexadecimal As String)
        ' FromHtml accepts forms such as "#RRGGBB" or a known colour name, and throws when the
        ' string cannot be parsed.
        Color = Drawing.ColorTranslator.FromHtml(Hexadecimal)
    End Sub
    Sub New(ByVal Win32 As Integer)
        Color = Drawing.ColorTranslator.FromWin32(Win32)
    End Sub
    Public ReadOnly Property Color As Color
    Public ReadOnly Property R As Byte
        Get
            Return Color.R
        End Get
    End Property
    Public ReadOnly Property G As Byte
        Get
            Return Color.G
        End Get
    End Property
    Public ReadOnly Property B As Byte
        Get
            Return Color.B
        End Get
    End Property
    Public ReadOnly Property Hue As Single
        Get
            ' GetHue gives degrees from 0 to 360. Convert.ToInt32 rounds that to the nearest whole
            ' degree, halves to even, before it is widened back to Single, so 120.6 becomes 121.
            Return Convert.ToInt32(Color.GetHue)
        End Get
    End Property
    Public ReadOnly Property Saturation As Single
        Get
            Return Color.GetSaturation
        End Get
    End Property
    Public ReadOnly Property Brightness As Single
        Get
            Return Color.GetBrightness
        End Get
    End Property
    Public ReadOnly Property Hexadecimal As String
        Get
            ' Hex returns uppercase digits without leading zeros, so each channel is padded to two
            ' digits. R=10, G=255, B=0 gives "#0AFF00". Alpha is left out.
            Return "#" & AutoSetLenght(Hex(Color.R)) & AutoSetLenght(Hex(Color.G)) & AutoSetLenght(Hex(Color.B))
        End Get
    End Property
    ''' <summary>
    ''' A Byte's hex text is one or two characters, so a single zero of padding is always enough.
    ''' </summary>
    Private Function AutoSetLenght(b As String) As String
        If b.Length < 2 Then
            Return ("0" & b)
        Else
            Return b
        End If
    End Function
    Public ReadOnly Property Win32 As Integer
        Get
            ' ToWin32 packs the colour as red in the low byte, then green, then blue, with no
            ' alpha.
            Return Drawing.ColorTranslator.ToWin32(Color)
        End Get
    End Property
End Class
End Namespace

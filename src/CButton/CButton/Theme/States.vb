Namespace CButton.Theme
''' <summary>
''' The button state a theme paints: DrawTheme picks the body from it and DrawText the caption.
''' LiquidChromeXP paints Default where the others paint Normal.
''' </summary>
Public Enum States
    Normal
    MouseOver
    Focused
    MouseDown
    Disabled
    [Default]
End Enum
End Namespace

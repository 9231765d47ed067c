Namespace CButton.Theme
Partial Public Class Aqua

    ''' <summary>
    ''' The resting face (Normal and Focused): the theme colour lightened towards white at the top,
    ''' plain at the bottom, one pixel inside the body.
    ''' </summary>
    Private Sub DrawCover(ByVal b As PaintEventArgs)
        Dim Grad As New Drawing2D.LinearGradientBrush( _
        New Point(1, 0), _
        New Point(1, _Bounds.Height - 1), _
        ColorEffects.ColorMath.BlendColors(Color.White, CurrentThemeColor, 50), _
        CurrentThemeColor)
        DrawSmoothCorners(Grad, New Rectangle(1, 1, _Bounds.Width - 2, _Bounds.Height - 2), b)
        Grad.Dispose()
    End Sub

    ''' <summary>
    ''' The hover face: the same gradient as the resting face, lighter all the way down.
    ''' </summary>
    Private Sub DrawTopCover(ByVal b As PaintEventArgs)
        Dim Grad As New Drawing2D.LinearGradientBrush( _
        New Point(1, 0), _
        New Point(1, _Bounds.Height - 1), _
        ColorEffects.ColorMath.BlendColors(Color.White, CurrentThemeColor, 75), _
        ColorEffects.ColorMath.BlendColors(Color.White, CurrentThemeColor, 30))
        DrawSmoothCorners(Grad, New Rectangle(1, 1, _Bounds.Width - 2, _Bounds.Height - 2), b)
        Grad.Dispose()
    End Sub

End Class
End Namespace

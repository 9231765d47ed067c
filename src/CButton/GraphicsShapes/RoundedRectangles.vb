' Builds a closed GraphicsPath around a rectangle shrunk by inset on every side, and rounds only
' the corners chosen in the RoundedCorners flag mask. The figure runs clockwise from the top-left
' corner. Each corner is either a quarter arc in a 2*radius square or two straight segments that
' meet at the sharp corner. Straight edges join the ends of neighbouring corners. RectangleFactory
' supplies the arc boxes and keeps each of them at least 1 unit wide and tall.
Imports System.Drawing.Drawing2D

Namespace GraphicsShapes
Module RoundedRectangles
    ''' <summary>
    ''' Each corner has its own bit so corners can be combined with Or, and All = 15 sets all four
    ''' bits.
    ''' </summary>
    Enum RoundedCorners
        TopLeft = 1
        TopRight = 2
        BottomLeft = 4
        BottomRight = 8
        All = 15
    End Enum
    Function CreatePath(ByVal rect As RectangleF, Optional radius As Integer = 5, Optional inset As Integer = 2, Optional corners As RoundedCorners = RoundedCorners.All) As GraphicsPath
        Dim path As GraphicsPath, x As Single, y As Single, width As Single, height As Single
        path = New GraphicsPath
        x = rect.X
        y = rect.Y
        width = rect.Width
        height = rect.Height
        ' inset moves every edge in from rect, and arcs use a 2*radius box. With the defaults,
        ' rect 0,0,100,40 gives a top edge from (7,2) to (93,2).
        path.StartFigure()
        ' The And result is nonzero only when the corner's bit is set, and VB treats nonzero as
        ' True. With corners = TopLeft Or BottomRight = 9, the top-right test gives 9 And 2 = 0,
        ' so that corner stays sharp.
        If (corners And RoundedCorners.TopLeft) Then
            ' The sweep from 180 to 270 degrees runs from the left edge up onto the top edge,
            ' which is clockwise on screen.
            path.AddArc(RectangleFactory.CreateRectangle(x + inset, y + inset, 2 * radius, 2 * radius), 180, 90)
        Else
            ' The sharp corner starts radius below the corner and ends radius to its right, which
            ' are the same points an arc would touch, so the joining edges are unchanged.
            path.AddLine(New PointF(x + inset, y + inset + radius), New PointF(x + inset, y + inset))
            path.AddLine(New PointF(x + inset, y + inset), New PointF(x + inset + radius, y + inset))
        End If
        ' If width is less than 2*(inset+radius), this edge runs right to left and the corner
        ' shapes overlap. Nothing here checks for that.
        path.AddLine(New PointF(x + inset + radius, y + inset), New PointF(x + width - inset - radius, y + inset))
        If (corners And RoundedCorners.TopRight) Then
            ' The sweep from 270 to 360 degrees turns from the top edge down onto the right edge.
            path.AddArc(RectangleFactory.CreateRectangle(x + width - inset - 2 * radius, y + inset, 2 * radius, 2 * radius), 270, 90)
        Else
            path.AddLine(New PointF(x + width - inset - radius, y + inset), New PointF(x + width - inset, y + inset))
            path.AddLine(New PointF(x + width - inset, y + inset), New PointF(x + width - inset, y + inset + radius))
        End If
        path.AddLine(New PointF(x + width - inset, y + inset + radius), New PointF(x + width - inset, y + height - inset - radius))
        If (corners And RoundedCorners.BottomRight) Then
            ' The sweep from 0 to 90 degrees turns from the right edge onto the bottom edge.
            path.AddArc(RectangleFactory.CreateRectangle(x + width - inset - 2 * radius, y + height - inset - 2 * radius, 2 * radius, 2 * radius), 0, 90)
        Else
            path.AddLine(New PointF(x + width - inset, y + height - inset - radius), New PointF(x + width - inset, y + height - inset))
            path.AddLine(New PointF(x + width - inset, y + height - inset), New PointF(x + width - inset - radius, y + height - inset))
        End If
        path.AddLine(New PointF(x + width - inset - radius, y + height - inset), New PointF(x + inset + radius, y + height - inset))
        If (corners And RoundedCorners.BottomLeft) Then
            ' The sweep from 90 to 180 degrees turns from the bottom edge up onto the left edge.
            path.AddArc(RectangleFactory.CreateRectangle(x + inset, y + height - inset - 2 * radius, 2 * radius, 2 * radius), 90, 90)
        Else
            path.AddLine(New PointF(x + inset + radius, y + height - inset), New PointF(x + inset, y + height - inset))
            path.AddLine(New PointF(x + inset, y + height - inset), New PointF(x + inset, y + height - inset - radius))
        End If
        ' The left edge ends where the top-left corner began, and CloseFigure joins the last point
        ' back to the first.
        path.AddLine(New PointF(x + inset, y + height - inset - radius), New PointF(x + inset, y + inset + radius))
        path.CloseFigure()
        Return path
    End Function
    Friend Class RectangleFactory
        Public Shared Function CreateRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As RectangleF
            ' A width or height of zero or less becomes 1, so arc boxes stay non-empty when radius
            ' is 0 or below.
            Return New RectangleF(x, y, CSng(IIf(width <= 0, 1, width)), CSng(IIf(height <= 0, 1, height)))
        End Function
        ''' <summary>
        ''' Integer form of CreateRectangle for Rectangle, with the same clamping of widths and
        ''' heights of zero or less up to 1.
        ''' </summary>
        Public Shared Function CreateRectangleInt(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As Rectangle
            Return New Rectangle(x, y, CInt(IIf(width <= 0, 1, width)), CInt(IIf(height <= 0, 1, height)))
        End Function
    End Class
End Module
End Namespace

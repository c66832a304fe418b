' Builds closed GraphicsPath outlines of rectangles whose chosen corners are rounded with
' quarter-circle arcs. The six-argument Create does the work, going clockwise from the top-left
' and adding an arc for each flagged corner, or two straight segments meeting at the square
' corner, joined by the straight edges between. The other overloads supply defaults: all corners,
' then radius 5. The caller disposes the returned path.
Imports System.Drawing.Drawing2D


Namespace trig.windows
Public MustInherit Class TRoundedRectangle
	' UPDATE 3.5.2005

    <Flags()> _
    Public Enum RectangleCorners
        None = 0
        TopLeft = 1
        TopRight = 2
        BottomLeft = 4
        BottomRight = 8
        Top = TopLeft Or TopRight
        Bottom = BottomLeft Or BottomRight
        All = Top Or Bottom
    End Enum

    Public Shared Function Create(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal radius As Integer, ByVal corners As RectangleCorners) As GraphicsPath
        Dim right, bottom As Integer
        right = x + width
        bottom = y + height

        ' Points one radius in from the right and bottom edges, where straight edges end; e.g.
        ' x=10, width=100, radius=5 gives right=110, xw=105.
        Dim xw, yh As Integer
        xw = right - radius
        yh = bottom - radius

        Dim xpw, ypw As Integer
        xpw = x + radius
        ypw = y + radius

        ' wh is the side of the arc's bounding square; xw2 and yh2 put that square flush with the
        ' right and bottom edges, e.g. 110-10=100.
        Dim wh, xw2, yh2 As Integer
        wh = radius * 2
        xw2 = right - wh
        yh2 = bottom - wh

        Dim gp As GraphicsPath = New GraphicsPath
        gp.StartFigure()

        If (CInt(corners) And CInt(RectangleCorners.TopLeft)) = CInt(RectangleCorners.TopLeft) Then
            ' Angles run clockwise from the positive x axis, so 180 to 270 sweeps from the left
            ' edge up to the top edge.
            gp.AddArc(x, y, wh, wh, 180, 90)
        Else
            gp.AddLine(x, ypw, x, y)
            gp.AddLine(x, y, xpw, y)
        End If

        gp.AddLine(xpw, y, xw, y)

        If (CInt(corners) And CInt(RectangleCorners.TopRight)) = CInt(RectangleCorners.TopRight) Then
            gp.AddArc(xw2, y, wh, wh, 270, 90)
        Else
            gp.AddLine(xw, y, right, y)
            gp.AddLine(right, y, right, ypw)
        End If

        gp.AddLine(right, ypw, right, yh)

        If (CInt(corners) And CInt(RectangleCorners.BottomRight)) = CInt(RectangleCorners.BottomRight) Then
            gp.AddArc(xw2, yh2, wh, wh, 0, 90)
        Else
            gp.AddLine(right, yh, right, bottom)
            gp.AddLine(right, bottom, xw, bottom)
        End If

        gp.AddLine(xw, bottom, xpw, bottom)

        If (CInt(corners) And RectangleCorners.BottomLeft) = RectangleCorners.BottomLeft Then
            gp.AddArc(x, yh2, wh, wh, 90, 90)
        Else
            gp.AddLine(xpw, bottom, x, bottom)
            gp.AddLine(x, bottom, x, yh)
        End If

        gp.AddLine(x, yh, x, ypw)

        ' Joins the last point back to the start, closing the outline for filling or clipping.
        gp.CloseFigure()

        Return gp
    End Function

    Public Shared Function Create(ByVal rect As Rectangle, ByVal radius As Integer, ByVal corners As RectangleCorners) As GraphicsPath
        Return Create(rect.X, rect.Y, rect.Width, rect.Height, radius, corners)
    End Function


    Public Shared Function Create(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal radius As Integer) As GraphicsPath
        Return Create(x, y, width, height, radius, RectangleCorners.All)
    End Function

    Public Shared Function Create(ByVal rect As Rectangle, ByVal radius As Integer) As GraphicsPath
        Return Create(rect.X, rect.Y, rect.Width, rect.Height, radius)
    End Function

    Public Shared Function Create(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As GraphicsPath
        ' Default radius of 5 pixels, all corners rounded.
        Return Create(x, y, width, height, 5)
    End Function

    Public Shared Function Create(ByVal rect As Rectangle) As GraphicsPath
        Return Create(rect.X, rect.Y, rect.Width, rect.Height)
    End Function


End Class
End Namespace

' Paints a themed box. PaintBackground shrinks the bounds by the style's margin, fills them with
' the back color brush, then draws the borders. Rounded styles use one path for both the fill and
' the outline, and draw only the Borders.All edge. Square styles fill a rectangle and hand off to
' PaintBorder, so each side can differ.
Imports System.Drawing

Public Class DblThemePainter

    Public Shared Sub PaintBackground(ByVal s As DblTheme.Style, ByVal g As Graphics, ByVal bounds As Rectangle)

        If bounds.Width = 0 Then Exit Sub
        If bounds.Height = 0 Then Exit Sub

        If s.IsTransparent Then Exit Sub

        Dim br As Brush
        Dim path As Drawing2D.GraphicsPath = Nothing

        ' Example: bounds of 100x40 at (0,0) with a margin of 2 on each side become 96x36 at
        ' (2,2).
        Dim m As Padding = s.Margin
        bounds.Width -= m.Horizontal
        bounds.X += m.Left
        bounds.Height -= m.Vertical
        bounds.Y += m.Top

        br = s.BackColor.CreateBrush(bounds)

        ' A Nothing brush skips only the fill; the borders below are still drawn.
        If br IsNot Nothing Then
            If s.IsRounded Then
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                path = trig.Windows.TRoundedRectangle.Create(bounds, s.RoundedRadius, s.RoundedCorners)
                g.FillPath(br, path)
            Else
                g.FillRectangle(br, bounds)
            End If
            br.Dispose()
        End If

        If s.IsRounded Then

            Dim b As DblTheme.Border = s.Borders.All
            If Not b.IsEmpty Then
                If path Is Nothing Then path = trig.Windows.TRoundedRectangle.Create(bounds, s.RoundedRadius, s.RoundedCorners)
                Dim p As Pen = s.Borders.All.CreatePen
                Try
                    g.DrawPath(p, path)
                Finally
                    If p IsNot Nothing Then p.Dispose()
                End Try
            End If

        Else

            PaintBorder(s.Borders, g, bounds)

        End If

        If path IsNot Nothing Then path.Dispose()

    End Sub

    Public Shared Sub PaintBorder(ByVal b As DblTheme.Borders, ByVal g As Graphics, ByVal r As Rectangle)

        If Not b.Left.IsEmpty Then
            Using p As Pen = b.Left.CreatePen
                g.DrawLine(p, r.X, r.Y, r.X, r.Bottom - 1)
            End Using
        End If

        If Not b.Top.IsEmpty Then
            Using p As Pen = b.Top.CreatePen
                g.DrawLine(p, r.X, r.Y, r.Right - 1, r.Y)
            End Using
        End If

        ' Right and Bottom lie one pixel past the rectangle, so 1 is subtracted. With X=2 and
        ' Width=96, Right is 98 and the right edge is drawn at x=97.
        If Not b.Right.IsEmpty Then
            Using p As Pen = b.Right.CreatePen
                g.DrawLine(p, r.Right - 1, r.Y, r.Right - 1, r.Bottom - 1)
            End Using
        End If

        If Not b.Bottom.IsEmpty Then
            Using p As Pen = b.Bottom.CreatePen
                g.DrawLine(p, r.X, r.Bottom - 1, r.Right - 1, r.Bottom - 1)
            End Using
        End If

    End Sub

End Class

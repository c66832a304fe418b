' Shared GDI+ painting helpers: drawing custom grid-style buttons (combo, ellipsis, arrow) over a
' standard button face, fitting and aligning an image inside a rectangle by cropping or padding,
' mapping a ContentAlignment to a StringFormat, and turning a Font into an inline CSS style
' string. DrawButton dispatches to the specific button painters, each of which first paints the
' ordinary button so its glyph lands on top. The other helpers are independent and keep no state.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Text

Namespace trig.windows
#Region "TDrawing"
Public Class TDrawing

#Region "Custom Buttons"

	''' <summary>
	''' Empty, and any value not matched in DrawButton, draws a plain button with no glyph.
	''' </summary>
	Enum CustomButtons
		[Empty]
		Combo
		Ellipsis
        Arrow
	End Enum

    Public Shared Sub DrawButton(ByVal g As Graphics, ByVal bounds As Rectangle, _
        ByVal buttonType As CustomButtons, ByVal buttonState As ButtonState)

        If (buttonType = CustomButtons.Combo) Then
            DrawComboButton(g, bounds, buttonState)
        ElseIf (buttonType = CustomButtons.Ellipsis) Then
            DrawEllipsisButton(g, bounds, buttonState)
        ElseIf (buttonType = CustomButtons.Arrow) Then
            DrawArrowButton(g, bounds, buttonState)
        Else
            ControlPaint.DrawButton(g, bounds, buttonState)
        End If
    End Sub

	Public Shared Sub DrawEllipsisButton(ByVal g As Graphics, ByVal bounds As Rectangle, _
		ByVal buttonState As ButtonState)

		ControlPaint.DrawButton(g, bounds, buttonState)

		Dim brushWidth As Integer
		Dim horizOffset As Integer
		Dim dotRect As Rectangle
		dotRect.Width = 1
		dotRect.Height = 1
		brushWidth = 1

        ' Centres three 1-pixel dots separated by 1-pixel gaps; e.g. bounds.Width 20 gives
        ' X+1+(20-3-3-2)\2 = X+7, so dots land at X+7, X+9 and X+11.
        dotRect.X = bounds.X + 1 + (bounds.Width - 3 - 3 * dotRect.Width - 2 * brushWidth) \ 2
		' Vertical centre with integer division, e.g. Height 20 gives Y+9.
		dotRect.Y = bounds.Y + (bounds.Height - dotRect.Height) \ 2

		For horizOffset = 0 To 2
			g.FillRectangle(SystemBrushes.ControlText, dotRect)

			dotRect.X += dotRect.Width + brushWidth
		Next horizOffset
	End Sub

    Public Shared Sub DrawArrowButton(ByVal g As Graphics, ByVal bounds As Rectangle, _
        ByVal buttonState As ButtonState)
        ControlPaint.DrawButton(g, bounds, buttonState)

        ' Insets the glyph area by 2 pixels on every side so the arrow does not touch the button
        ' border.
        Dim r As Rectangle = bounds
        r.X += 2
        r.Y += 2
        r.Width -= 4
        r.Height -= 4

        ControlPaint.DrawMenuGlyph(g, r, MenuGlyph.Arrow, SystemColors.ControlText, SystemColors.ButtonFace)
    End Sub

	Public Shared Sub DrawComboButton(ByVal g As Graphics, ByVal bounds As Rectangle, _
		ByVal buttonState As ButtonState)

		ControlPaint.DrawComboButton(g, bounds, buttonState)
	End Sub

#End Region

    ''' <summary>
    ''' A dblScale of zero or less means fit the whole image; iAlignH and iAlignV pick near (&lt;0),
    ''' far (&gt;0) or centre (0) placement for the slack on each axis.
    ''' </summary>
    Public Shared Sub DrawImage(ByVal img As Image, ByVal g As Graphics, ByVal r As Rectangle, ByVal dblScale As Double, ByVal iAlignH As Integer, ByVal iAlignV As Integer)
        Dim j As Double, i As Double
        Dim imgw As Integer, imgx As Integer, imgh As Integer, imgy As Integer
        Dim w As Integer, x As Integer, h As Integer, y As Integer
        Dim img_h As Integer, img_w As Integer, img_x As Integer, img_y As Integer

        ' Uses the smaller of the width and height ratios so the entire image fits; a zero image
        ' dimension falls back to ratio 1.
        If dblScale <= 0 Then
            If img.Width > 0 Then
                j = CDbl(r.Width) / CDbl(img.Width)
            Else
                j = 1
            End If
            If img.Height > 0 Then
                i = CDbl(r.Height) / CDbl(img.Height)
            Else
                i = 1
            End If
            dblScale = Math.Min(j, i)
        End If

        ' img_w and img_h are the source-space size that maps onto r at this scale; img_x and
        ' img_y are how much the image exceeds it.
        img_w = Math.Round(CInt(r.Width / dblScale))
        img_h = Math.Round(CInt(r.Height / dblScale))
        img_x = img.Width - img_w
        img_y = img.Height - img_h

        ' Example: r 100x50, image 200x200, scale 0.25 gives img_w 400, and imgw = 200*(100/400) =
        ' 50, which fits, so the image is padded and centred with offset (100-50)/2 = 25.
        imgw = Math.Round(CInt(img.Width * (r.Width / img_w)))
        ' When the scaled image is wider than r it is cropped, so alignment moves the source X;
        ' otherwise the source starts at 0 and imgw is reused as the destination X offset.
        If imgw > r.Width Then
            imgw = 0
            If iAlignH < 0 Then imgx = 0 _
            Else If iAlignH > 0 Then imgx = img_x _
            Else imgx = Math.Round(CInt(img_x / 2))
        Else
            imgx = 0
            If iAlignH < 0 Then imgw = 0 _
            Else If iAlignH > 0 Then imgw = r.Width - imgw _
            Else imgw = Math.Round(CInt((r.Width - imgw) / 2))
        End If

        ' Same crop-or-pad choice for the vertical axis; in the example imgh is 50, exactly
        ' r.Height, so the vertical offset is 0.
        imgh = Math.Round(CInt(img.Height * (r.Height / img_h)))
        If imgh > r.Height Then
            imgh = 0
            If iAlignV < 0 Then imgy = 0 _
            Else If iAlignV > 0 Then imgy = img_y _
            Else imgy = Math.Round(CInt(img_y / 2))
        Else
            imgy = 0
            If iAlignV < 0 Then imgh = 0 _
            Else If iAlignV > 0 Then imgh = r.Height - imgh _
            Else imgh = Math.Round(CInt((r.Height - imgh) / 2))
        End If

        ' The source rectangle may extend past the image, which shrinks the drawn image within the
        ' destination rectangle.
        g.DrawImage(img, New Rectangle(imgw, imgh, r.Width, r.Height), New Rectangle(imgx, imgy, img_w, img_h), GraphicsUnit.Pixel)
    End Sub

    Public Shared Sub SetStringFormatContentAlignment(ByVal sf As StringFormat, _
     ByVal ca As ContentAlignment)

        Dim align As StringAlignment
        Dim lineAlign As StringAlignment

        ' A value matching none of these cases leaves both alignments at Near, the default for the
        ' enum.
        Select Case ca
            Case ContentAlignment.TopLeft
                align = StringAlignment.Near
                lineAlign = StringAlignment.Near
            Case ContentAlignment.TopCenter
                align = StringAlignment.Center
                lineAlign = StringAlignment.Near
            Case ContentAlignment.TopRight
                align = StringAlignment.Far
                lineAlign = StringAlignment.Near

            Case ContentAlignment.MiddleLeft
                align = StringAlignment.Near
                lineAlign = StringAlignment.Center
            Case ContentAlignment.MiddleCenter
                align = StringAlignment.Center
                lineAlign = StringAlignment.Center
            Case ContentAlignment.MiddleRight
                align = StringAlignment.Far
                lineAlign = StringAlignment.Center

            Case ContentAlignment.BottomLeft
                align = StringAlignment.Near
                lineAlign = StringAlignment.Far
            Case ContentAlignment.BottomCenter
                align = StringAlignment.Center
                lineAlign = StringAlignment.Far
            Case ContentAlignment.BottomRight
                align = StringAlignment.Far
                lineAlign = StringAlignment.Far

        End Select

        sf.Alignment = align
        sf.LineAlignment = lineAlign

    End Sub

    ''' <summary>
    ''' A missing font yields an empty style rather than an exception.
    ''' </summary>
    Public Shared Function GetFontCssStyle(ByVal font As Font) As String
        If font Is Nothing Then Return String.Empty

        Dim style As New StringBuilder
        style.Append("font-family: ")
        style.Append(font.Name)
        style.Append(";"c)
        style.Append("font-size: ")
        ' Invariant culture keeps a period as the decimal separator regardless of the user's
        ' locale.
        style.Append(font.SizeInPoints.ToString(CultureInfo.InvariantCulture))
        style.Append("pt;")

        If font.Bold Then
            style.Append(ControlChars.CrLf)
            style.Append("font-weight: bold")
            style.Append(";"c)
        End If
        If font.Italic Then
            style.Append(ControlChars.CrLf)
            style.Append("font-style: italic")
            style.Append(";"c)
        End If
        ' Underline and strikeout share a single text-decoration declaration, since a second one
        ' would override the first.
        If font.Underline OrElse font.Strikeout Then
            style.Append(ControlChars.CrLf)
            style.Append("text-decoration:")
            If font.Underline Then
                style.Append(" underline")
            End If
            If font.Strikeout Then
                style.Append(" line-through")
            End If
            style.Append(";"c)
        End If

        Return style.ToString
    End Function


End Class
#End Region
End Namespace

' Draws a custom-painted button that cannot take focus, with an optional theme background, an
' image on the left (greyed when disabled), a toggle glyph on the right picked by the collapsed
' flag, and single-line text between them. One private layout routine splits the padded client
' area into image, text and toggle rectangles. Painting, toggle hit-testing and placement of the
' in-place editor all call that routine, so they always agree on the geometry. In-place editing
' shows a lazily created TextBox over the text rectangle. DblEndEditMode hides the box and, unless
' cancelled, copies non-empty changed text back into Text and raises DblTextChangeCommited.
Imports prisarex.base
Imports System.ComponentModel

<ToolboxItem(false)>
Partial Public Class DblButton
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Drawn at its natural size at the left edge. Null means no image column, and the text starts
    ''' at the padded left edge.
    ''' </summary>
    Public DblImage As Image
    ''' <summary>
    ''' When set, it supplies the background painting, the text colour and the casing. When null,
    ''' the background is left to the transparent back colour and the text uses ForeColor as
    ''' written.
    ''' </summary>
    Public DblStyle As DblTheme.Style
    ''' <summary>
    ''' The wider of the two toggle images sets the width of the toggle column. With both null there
    ''' is no toggle area, and DblMouseClickToggles returns False.
    ''' </summary>
    Public DblToggleOnImage As Image
    Public DblToggleOffImage As Image
    ''' <summary>
    ''' Picks the toggle glyph: False draws DblToggleOffImage and True draws DblToggleOnImage.
    ''' </summary>
    Private m_collapsed As Boolean = false

    ''' <summary>
    ''' StandardClick and StandardDoubleClick make the control raise Click and DoubleClick.
    ''' Selectable False keeps it out of focus. The three paint styles route all drawing through
    ''' OnPaint into a double buffer.
    ''' </summary>
    Public Sub New()
        MyBase.SetStyle(ControlStyles.StandardClick, True)
        MyBase.SetStyle(ControlStyles.StandardDoubleClick, True)
        MyBase.SetStyle(ControlStyles.Selectable, False)
        MyBase.SetStyle(ControlStyles.UserPaint, True)
        MyBase.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        'need the following lines, to update transparent buttons on background changes
        MyBase.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        MyBase.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' The setter does not invalidate the control, so the other glyph appears only at the next
    ''' repaint.
    ''' </summary>
    Public Property DblCollapsed() As Boolean
        Get
            Return m_collapsed
        End Get
        Set(ByVal value As Boolean)
            Me.m_collapsed = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As System.Drawing.Graphics = e.Graphics

        Dim btRect As Rectangle
        Dim ddRect As Rectangle
        Dim textRect As Rectangle
        ' Layout is recomputed on every paint, so it follows the current size, Padding and images.
        Me.DblGetLayoutRects(btRect, textRect, ddRect)

        If Not Me.DblStyle Is Nothing Then
            Me.DblStyle.PaintBackground(g, ClientRectangle)
        End If

        If Not Me.DblImage Is Nothing Then
            If Me.Enabled Then
                g.DrawImage(Me.DblImage, btRect.X, btRect.Y)
            Else
                controlPaint.DrawImageDisabled(g, Me.DblImage, btRect.X, btRect.Y, Color.Transparent)
            End If
        End If

        If Not ddRect.IsEmpty Then
            Dim img As Image
            If Not Me.m_collapsed Then
                img = Me.DblToggleOffImage
            Else
                img = Me.DblToggleOnImage
            End If
            If Not img Is Nothing Then
                ' Centres the glyph with integer division. For a 16x26 toggle area and a 12x12
                ' image, the offsets are (16-12)\2 = 2 and (26-12)\2 = 7.
                g.DrawImageUnscaled(img, ddRect.X + (ddRect.Width - img.Width) \ 2, ddRect.Y + (ddRect.Height - img.Height) \ 2)
            End If
        End If

        Dim fgColor As Color
        ' Without a style fgColor stays Color.Empty, and an empty style colour also falls back to
        ' the control's ForeColor.
        If Not Me.DblStyle Is Nothing Then fgColor = Me.DblStyle.ForeColor.Color
        If fgColor.IsEmpty Then fgColor = Me.ForeColor
        Dim brush As System.Drawing.SolidBrush
        If Me.Enabled Then
            brush = New System.Drawing.SolidBrush(fgColor)
        Else
            ' Disabled text is drawn in a much lighter shade of the same colour.
            brush = New System.Drawing.SolidBrush(controlPaint.LightLight(fgColor))
        End If
        ' Finally disposes the brush even if DrawString throws.
        Try
            Using sf As New StringFormat(StringFormat.GenericDefault)
                sf.LineAlignment = StringAlignment.Center
                ' Text stays on one line, centred vertically and clipped to textRect instead of
                ' wrapping.
                sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.NoWrap
                Dim displayedText As String = Me.Text
                If displayedText IsNot Nothing AndAlso Me.DblStyle IsNot Nothing Then
                    ' Any other casing value, such as Normal, leaves the text unchanged.
                    Select Case DblStyle.CharacterCasing
                        Case CharacterCasing.Lower
                            displayedText = displayedText.ToLower()
                        Case CharacterCasing.Upper
                            displayedText = displayedText.ToUpper()
                    End Select
                End If
                g.DrawString(displayedText, Me.Font, brush, textRect, sf)

            End Using
        Finally
            brush.Dispose()
        End Try
        ' Base painting runs last, so Paint handlers draw over background, image, toggle and text.
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Découpe la zone client moins le Padding : l'image à gauche, centrée en hauteur, la zone de
    ''' bascule à droite, large comme la plus large des deux images de bascule (vide sans elles),
    ''' et le texte entre les deux.
    ''' </summary>
    Private Sub DblGetLayoutRects(ByRef btRect As Rectangle, ByRef textRect As Rectangle, ByRef ddRect As Rectangle)
        Const Spacing As Integer = 4
        Dim r As Rectangle = Me.ClientRectangle
        ' Example: a 200x30 client area with Padding 2 gives r = (2,2,196,26). Max(0, …) keeps the
        ' size non-negative when the padding is larger than the control.
        r = New Rectangle(r.X + Me.Padding.Left, r.Y + Me.Padding.Top, _
                          Math.Max(0, r.Width - Me.Padding.Horizontal), Math.Max(0, r.Height - Me.Padding.Vertical))
        Dim x1 As Integer = r.Left
        Dim x2 As Integer = r.Right

        btRect = Rectangle.Empty
        If Not Me.DblImage Is Nothing Then
            ' Continuing the example, a 16x16 image lands at (2, 2+(26-16)\2 = 7), and x1 becomes
            ' 18+4 = 22.
            btRect = New Rectangle(x1, r.Y + (r.Height - Me.DblImage.Height) \ 2, Me.DblImage.Width, Me.DblImage.Height)
            x1 = btRect.Right + Spacing
        End If

        Dim ddw As Integer = 0
        If Not Me.DblToggleOnImage Is Nothing Then ddw = Me.DblToggleOnImage.Width
        If Not Me.DblToggleOffImage Is Nothing Then ddw = Math.Max(ddw, Me.DblToggleOffImage.Width)
        ddRect = Rectangle.Empty
        If ddw > 0 Then
            ' With toggle images 12 and 10 wide, ddw = 12, so ddRect = (198-12 = 186, 2, 12, 26)
            ' and x2 = 182.
            ddRect = New Rectangle(x2 - ddw, r.Y, ddw, r.Height)
            x2 = ddRect.Left - Spacing
        End If

        ' Continuing the example, textRect = (22, 2, 160, 26). The width is clamped to 0 when the
        ' image and toggle columns overlap.
        textRect = New Rectangle(x1, r.Y, Math.Max(0, x2 - x1), r.Height)
    End Sub

    Public Function DblMouseClickToggles() As Boolean
        ' Reads the cursor position at call time rather than from event arguments, so call this
        ' while handling the mouse event.
        Dim p As Point = Me.PointToClient(Control.MousePosition)
        Dim btRect As Rectangle
        Dim ddRect As Rectangle
        Dim textRect As Rectangle
        Me.DblGetLayoutRects(btRect, textRect, ddRect)
        ' With no toggle images, no click ever counts as a toggle click.
        If ddRect.IsEmpty Then Return False
        Return ddRect.Contains(p)
    End Function


    ' *************************************************************
    ' The label edit portion of the button: Not ideal.
    ' For a clean solution we should use a separate control which
    ' grabs the mouse completely and always shows a textedit over
    ' its whole area in edit mode
    ' *************************************************************

    Private WithEvents m_tb As TextBox

    ''' <summary>
    ''' Raised only by a committing DblEndEditMode, after Text has already been updated.
    ''' </summary>
    Public Event DblTextChangeCommited(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub DblStartEditMode()
        ' The editor is created once, added as a hidden child, and reused by later edits.
        If Me.m_tb Is Nothing Then
            Me.m_tb = New TextBox()
            Me.m_tb.Visible = False
            Me.m_tb.AcceptsReturn = True
            Me.Controls.Add(Me.m_tb)
        End If

        Dim btRect As Rectangle
        Dim ddRect As Rectangle
        Dim textRect As Rectangle
        Me.DblGetLayoutRects(btRect, textRect, ddRect)
        ' Centres the box vertically in the text area. For example, a 26-high text area and a
        ' 20-high box give an offset of 3.
        Me.m_tb.Location = New Point(textRect.X, textRect.Y + (textRect.Height - Me.m_tb.Height) \ 2)
        Me.m_tb.Size = textRect.Size
        Me.m_tb.Text = Me.Text
        Me.m_tb.Visible = True

        'Capture the mouse to identify if the user clicks completely outside of 
        'the textbox, because the OnLostFocus-Event is unrealiable if regarding OnMouseOutside
        Me.m_tb.Capture = True

        ' Focus is needed so typing goes to the box. From now on, losing focus cancels the edit.
        Me.m_tb.Focus()
    End Sub

    ''' <summary>
    ''' Does nothing if editing never started. cancel True discards the typed text. In both cases
    ''' capture is released and the box is hidden.
    ''' </summary>
    Public Sub DblEndEditMode(ByVal cancel As Boolean)
        If Me.m_tb Is Nothing Then Return
        If Not cancel Then
            Dim tt As String = Me.m_tb.Text
            ' Empty text, or text that is ordinally unchanged, commits nothing. A change of case
            ' only, such as "Save" to "save", does commit.
            If Not String.IsNullOrEmpty(tt) AndAlso 0 <> String.CompareOrdinal(Me.Text, Me.m_tb.Text) Then
                Me.Text = Me.m_tb.Text
                RaiseEvent DblTextChangeCommited(Me, EventArgs.Empty)
            End If
        End If
        Me.m_tb.Capture = False
        Me.m_tb.Visible = False
    End Sub

    ''' <summary>
    ''' Losing focus always cancels, so a commit has to happen through Enter.
    ''' </summary>
    Private Sub m_tb_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles m_tb.LostFocus
        Me.DblEndEditMode(True)
    End Sub

    Private Sub m_tb_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_tb.MouseDown
        ' Because the box holds capture, it receives presses outside itself. e is in box
        ' coordinates, and adding Left/Top converts it to button coordinates. Only presses outside
        ' the button end the edit.
        If Not Me.ClientRectangle.Contains(Me.m_tb.Left + e.X, Me.m_tb.Top + e.Y) Then
            Me.DblEndEditMode(True)
        End If
    End Sub

    ''' <summary>
    ''' Escape discards the edit and Enter commits it.
    ''' </summary>
    Private Sub m_tb_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles m_tb.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.DblEndEditMode(True)
        ElseIf e.KeyCode = Keys.Enter Then
            Me.DblEndEditMode(False)
        End If
    End Sub

    ''' <summary>
    ''' Enter that reaches this control during dialog-key handling, including Enter passed up from
    ''' the child TextBox, commits the edit. It is reported as handled, so the form does not process
    ''' it further.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        If keyData = Keys.Enter Then
            Me.DblEndEditMode(False)
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

End Class

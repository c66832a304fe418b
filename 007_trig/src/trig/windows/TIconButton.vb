' Owner-drawn button that centres one picture, either an Icon or an Image, on a background that
' changes while hovered or pressed, and draws a frame and a focus rectangle over it. The picture
' comes from the Icon property, from a SystemIcon taken from the shared 16x16 list, or from an
' icon loaded by resource name. A non-empty icon clears the image, and a system icon clears the
' icon and the resource name. Mouse and key handlers set the m_Hover and m_Clicked flags and
' invalidate, and OnPaint reads those flags. Clickable drives the cursor, the hover and press
' feedback and whether Click is raised, and Selectable decides whether the control takes focus.
Option Explicit On

Imports System.Drawing
Imports trig
Namespace trig.windows
Public Class TIconButton
    Inherits Control
    Private m_SysIcon As TSystemIcon = TSystemIcon.Undefined
    Private m_IcoResName As String = String.Empty
    Private m_Ico As Icon
    Private m_Img As System.Drawing.Image
    Private m_Selectable As Boolean = True
    Private m_Clickable As Boolean = True
    Private m_HoverBackground As Color = Color.FromKnownColor(System.Drawing.KnownColor.Beige)
    ''' <summary>
    ''' Field initializers run in declaration order, so this copies the Beige already assigned
    ''' above, and hover and click backgrounds start out equal.
    ''' </summary>
    Private m_ClickBackground As Color = m_HoverBackground
    Private m_Hover As Boolean = False
    Private m_Clicked As Boolean = False

    Public Sub New()
        MyBase.New()

        Size = New Size(20, 20)
        ' UserPaint makes OnPaint draw the whole control, and ResizeRedraw repaints on resize
        ' because the picture is centred on the current size.
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
        ' Calls the helper directly because the property setter would exit early, since the field
        ' already holds True, and the Selectable style would never be set.
        SetSelectable(m_Selectable)
        SetClickable(True)
    End Sub

    <System.ComponentModel.Browsable(True), _
      System.ComponentModel.Category("TRIG"), _
     System.ComponentModel.DefaultValue(True)> _
    Public Property Selectable() As Boolean
        Get
            Return m_Selectable
        End Get
        Set(ByVal value As Boolean)
            ' Skips the style change when the value is unchanged; both properties use this guard.
            If m_Selectable = value Then Exit Property
            SetSelectable(value)
        End Set
    End Property

    Private Sub SetSelectable(ByVal value As Boolean)
        m_Selectable = value
        SetStyle(ControlStyles.Selectable, value)
    End Sub


    <System.ComponentModel.Browsable(True), _
      System.ComponentModel.Category("TRIG"), _
     System.ComponentModel.DefaultValue(True)> _
    Public Property Clickable() As Boolean
        Get
            Return m_Clickable
        End Get
        Set(ByVal value As Boolean)
            If m_Clickable = value Then Exit Property
            SetClickable(value)
        End Set
    End Property

    Private Sub SetClickable(ByVal value As Boolean)
        m_Clickable = value
        ' The hand cursor shows that the control reacts to clicks; a non-clickable button keeps
        ' the default arrow.
        If Not m_Clickable Then
            Cursor = Cursors.Default
        Else
            Cursor = Cursors.Hand
        End If
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
    System.ComponentModel.Browsable(False), _
     System.ComponentModel.Category("TRIG")> _
    Public Property Icon() As Icon
        Get
            Return m_Ico
        End Get
        Set(ByVal value As Icon)
            m_Ico = value
            ' Assigning Nothing leaves any image in place, so a system icon image can still be
            ' drawn; OnPaint prefers the icon when both are set.
            If m_Ico IsNot Nothing Then m_Img = Nothing
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("TRIG"), _
    System.ComponentModel.DefaultValue(GetType(TSystemIcon), "Undefined")> _
    Public Property SystemIcon() As TSystemIcon
        Get
            Return m_SysIcon
        End Get
        Set(ByVal value As TSystemIcon)
            If m_SysIcon = value Then Exit Property
            m_SysIcon = value
            ' Back to Undefined: the system image is dropped, and reassigning the stored resource
            ' name reloads that icon, or clears the icon when the name is empty. The Icon setter
            ' does the repaint.
            If m_SysIcon = TSystemIcon.Undefined Then
                m_Img = Nothing
                IconResourceName = m_IcoResName
            Else
                ' The image comes from the shared 16x16 system icon list, and clearing m_Ico and
                ' m_IcoResName leaves the image as the only picture.
                m_Img = trig.windows.TSystemIconList.Default_16x16_8.GetSystemIconImage(m_SysIcon)
                m_Ico = Nothing
                m_IcoResName = String.Empty
                Invalidate()
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
      System.ComponentModel.Category("TRIG"), _
        System.ComponentModel.DefaultValue("")> _
        Public Property IconResourceName() As String
        Get
            Return m_IcoResName
        End Get
        Set(ByVal value As String)
            m_IcoResName = value
            ' Len returns 0 for both Nothing and an empty string, so either one clears the icon.
            If Len(m_IcoResName) = 0 Then
                Me.Icon = Nothing
            Else
                Me.Icon = tgWindowsForms.resLoadIcon(m_IcoResName)
            End If
        End Set
    End Property


    '    Paint the control
    '------------------------
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim b_Background As Color
        Dim r As Rectangle
        Dim p As Pen = Nothing
        Dim r_DisplayRectangle As Rectangle

        Try
            ' Hover is checked first, so while the pointer is over a pressed button the hover
            ' colour wins.
            If m_Hover Then
                b_Background = m_HoverBackground
            ElseIf m_Clicked Then
                b_Background = m_ClickBackground
            Else
                b_Background = BackColor
            End If


            e.Graphics.Clear(b_Background)
            r_DisplayRectangle = Me.DisplayRectangle
            If m_Ico IsNot Nothing Then
                ' Integer division centres the picture. For a 20x20 display area and a 16x16 icon,
                ' x = (20-16)\2 = 2 and y = 2. A picture larger than the control gets a negative
                ' offset and is clipped on both sides.
                Dim x As Integer = (r_DisplayRectangle.Width - m_Ico.Width) \ 2
                Dim y As Integer = (r_DisplayRectangle.Height - m_Ico.Height) \ 2
                r = New Rectangle(x, y, m_Ico.Width, m_Ico.Height)
                e.Graphics.DrawIcon(m_Ico, r)
            ElseIf m_Img IsNot Nothing Then
                Dim x As Integer = (r_DisplayRectangle.Width - m_Img.Width) \ 2
                Dim y As Integer = (r_DisplayRectangle.Height - m_Img.Height) \ 2
                r = New Rectangle(x, y, m_Img.Width, m_Img.Height)
                e.Graphics.DrawImage(m_Img, r)
            End If

            '   If Hover or Click deliver contrast and trace the frame around the image
            If (m_Clicked Or m_Hover) Then

                ' The 2-pixel pen is centred on the outline, so the rectangle moves in by 1 and
                ' shrinks by 2 to keep the thick frame inside the control. For 20x20 this gives
                ' (1,1,18,18).
                If m_Clicked Then
                    p = New Pen(SystemColors.WindowFrame, 2)
                    r_DisplayRectangle.X += 1
                    r_DisplayRectangle.Y += 1
                    r_DisplayRectangle.Width -= 2
                    r_DisplayRectangle.Height -= 2
                Else
                    p = New Pen(SystemColors.WindowFrame)
                    ' DrawRectangle covers Width+1 by Height+1 pixels, so shrinking by 1 keeps the
                    ' thin frame's right and bottom edges visible. For 20x20 this gives
                    ' (0,0,19,19).
                    r_DisplayRectangle.Width -= 1
                    r_DisplayRectangle.Height -= 1
                End If
                e.Graphics.DrawRectangle(p, r_DisplayRectangle)
            End If

            ' If focused draw focus rectangle
            If Me.Focused Then
                ' Works on the rectangle already changed for the frame and moves in a further 3
                ' pixels. Without a frame, 20x20 becomes (3,3,14,14).
                r_DisplayRectangle.X += 3
                r_DisplayRectangle.Y += 3
                r_DisplayRectangle.Width -= 6
                r_DisplayRectangle.Height -= 6
                ControlPaint.DrawFocusRectangle(e.Graphics, r_DisplayRectangle)
            End If

        Finally
            ' Finally releases the pen even when drawing throws; p stays Nothing when no frame was
            ' drawn.
            If p IsNot Nothing Then p.Dispose()
        End Try


    End Sub

    '   React to mouse and keyboard events
    '--------------------------------------------
    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        ' Hover feedback appears only on a clickable button, but OnMouseLeave always clears it.
        If m_Clickable Then
            m_Hover = True
            Invalidate()
        End If
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        m_Hover = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Focus is taken on press only when selectable, which also shows the focus rectangle.
        If m_Selectable Then Focus()
        If m_Clickable Then
            m_Clicked = True
            Invalidate()
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Private Sub RedrawAfterClick()
        m_Clicked = False
        ' After release, hover is restored only if the button is clickable and the cursor is still
        ' inside the display area, because the pointer may have left while the button was held.
        m_Hover = m_Clickable And Me.DisplayRectangle.Contains(Me.PointToClient(System.Windows.Forms.Cursor.Position))
        Me.Invalidate()
    End Sub


    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Mouse up and click both reset the pressed look. Repeating the reset is harmless because
        ' it only rewrites the flags and repaints.
        RedrawAfterClick()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        RedrawAfterClick()
        ' Without calling the base method no Click event is raised, which is how Clickable = False
        ' suppresses clicks.
        If m_Clickable Then MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        ' Space behaves like a mouse press for keyboard users, but only on a clickable button.
        If m_Clickable AndAlso e.KeyCode = Keys.Space Then
            m_Clicked = True
            Invalidate()
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Space Then
            RedrawAfterClick()
            ' Raises Click through the base class, bypassing this class's OnClick and its second
            ' reset. Space release resets the look even when the button is not clickable.
            If m_Clickable Then MyBase.OnClick(EventArgs.Empty)
        End If
        MyBase.OnKeyUp(e)

    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        ' Focus changes repaint to show or hide the focus rectangle.
        Invalidate()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        ' Repaints so the focus rectangle is removed once focus leaves.
        Invalidate()
        MyBase.OnLostFocus(e)
    End Sub
End Class
End Namespace

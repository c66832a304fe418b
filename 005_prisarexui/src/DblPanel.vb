' Themed panel that places its children in an inner container, inset by its padding, margin and
' style borders. Derived controls pass the container type to the protected constructor and add
' children through DblAddControl, which attaches the container on first use. LayoutContainer
' re-runs whenever size, padding, margin, auto-size or maximum size change. It positions the
' container and either sizes it or, under AutoSize, gives it a reduced maximum size. Setting Style
' applies the style, and OnPaint draws its background.
Imports System.Drawing
Imports System.ComponentModel
Imports System.ComponentModel.Design

<ToolboxItem(False)> _
<Designer(GetType(DblPanelDesigner))> _
Public Class DblPanel
    Inherits Panel
    Implements IDblSupportsStyle

    Public Sub New()
        Me.New(GetType(Panel))
    End Sub
    'end sub

    Protected Sub New(ByVal cntType As Type)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        ' The type must derive from Panel or the cast fails. The container is made transparent and
        ' unspaced so the outer panel's themed background shows through.
        m_cnt = DirectCast((Activator.CreateInstance(cntType)), Panel)
        m_cnt.BackColor = Color.Transparent
        m_cnt.Margin = Padding.Empty
        m_cnt.Padding = Padding.Empty
        LayoutContainer()
    End Sub

    Protected Sub LayoutContainer()
        If Not m_cnt Is Nothing Then
            ' This flag is set while DblUpdateStyle applies a style, so the layout that work
            ' causes runs only once, at its end.
            If m_suspendLayout Then Return

            Dim pbw As Padding = Padding
            Dim pm As Padding = Margin
            If Not m_stl Is Nothing Then
                ' Style border padding adds to the panel's own padding, and Margin is also counted
                ' inside the panel's bounds.
                pbw = Padding.Add(pbw, m_stl.Borders.GetPadding())
            End If

            Dim sz As Size = Size
            sz.Width = sz.Width - (pbw.Horizontal + pm.Horizontal)
            If sz.Width < 0 Then sz.Width = 0
            ' Example: a 200x100 panel with padding 5 and no margin or style gives a 190x90
            ' container at (5,5). Negative results are clamped to 0.
            sz.Height = sz.Height - (pbw.Vertical + pm.Vertical)
            If sz.Height < 0 Then sz.Height = 0
            m_cnt.Location = New Point(pbw.Left + pm.Left, pbw.Top + pm.Top)

            If AutoSize Then
                Dim maxSz As Size = MaximumSize
                ' A zero maximum means no limit and is left as is. A set width is reduced by the
                ' same insets, so 450 with padding 5 becomes 440.
                If maxSz.Width <> 0 Then
                    maxSz.Width = maxSz.Width - (pbw.Horizontal + pm.Horizontal)
                    ' Docked, the width comes from the parent: the cap never exceeds the current inner width.
                    If maxSz.Width > sz.Width AndAlso (Dock = DockStyle.Top OrElse Dock = DockStyle.Bottom OrElse Dock = DockStyle.Fill) Then
                        maxSz.Width = sz.Width
                    End If
                End If

                If maxSz.Height <> 0 Then
                    maxSz.Height = maxSz.Height - (pbw.Vertical + pm.Vertical)
                    ' The height cap is always limited to the current inner height, docked or not.
                    If maxSz.Height > sz.Height Then
                        maxSz.Height = sz.Height
                    End If
                End If

                m_cnt.MaximumSize = maxSz
            Else
                ' Without AutoSize, the container fills the inner area exactly.
                m_cnt.Size = sz
            End If
        End If
    End Sub

    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        MyBase.OnControlAdded(e)
    End Sub

    Protected Overrides Sub OnPaddingChanged(ByVal e As EventArgs)
        LayoutContainer()
        MyBase.OnPaddingChanged(e)
    End Sub

    Protected Overrides Sub OnMarginChanged(ByVal e As EventArgs)
        LayoutContainer()
        MyBase.OnMarginChanged(e)
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        LayoutContainer()
        MyBase.OnSizeChanged(e)
    End Sub

    Public Overrides Property AutoSize() As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoSize = Value
            ' The container gets the same setting, and LayoutContainer then switches between
            ' capping it and sizing it.
            m_cnt.AutoSize = Value
            LayoutContainer()
        End Set
    End Property
    'end Property

    Public Overrides Property AutoSizeMode() As AutoSizeMode
        Get
            Return MyBase.AutoSizeMode
        End Get
        Set(ByVal value As AutoSizeMode)
            MyBase.AutoSizeMode = value
            m_cnt.AutoSizeMode = value
            LayoutContainer()
        End Set
    End Property
    'end Property

    Public Overrides Property MaximumSize() As Size
        Get
            Return MyBase.MaximumSize
        End Get
        Set(ByVal Value As Size)
            MyBase.MaximumSize = Value
            LayoutContainer()
        End Set
    End Property
    'end property

    Protected Overrides ReadOnly Property DefaultMargin() As Padding
        Get
            Return Padding.Empty
        End Get
    End Property
    'end Property

    Public Overrides Property AutoScroll() As Boolean
        Get
            ' Scrolling happens in the inner container, which holds the children.
            Return m_cnt.AutoScroll
        End Get
        Set(ByVal Value As Boolean)
            m_cnt.AutoScroll = Value
        End Set
    End Property
    'end Property

#Region " IDblSupportsStyle "
    Protected m_stl As DblTheme.Style
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <ComponentModel.Browsable(False)> _
    Public Property Style() As DblTheme.Style Implements IDblSupportsStyle.Style
        Get
            Return m_stl
        End Get
        Set(ByVal Value As DblTheme.Style)
            m_stl = Value
            DblUpdateStyle()
            Invalidate()
        End Set
    End Property
    'end property

    Private Sub DblUpdateStyle()
        If m_stl Is Nothing Then
            LayoutContainer()
            Return
        End If
        Dim stl As DblTheme.Style = m_stl
        SuspendLayout()
        m_suspendLayout = True
        Try
            stl.SetControlStyleBase(Me)
            ' LayoutContainer counts the margin inside the panel, so a style with a margin leaves
            ' that band to the transparent back color.
            If stl.Margin <> Padding.Empty Then
                BackColor = Color.Transparent
            End If
            If Not stl.Size.IsEmpty Then
                ' Assigning Size raises OnSizeChanged, whose layout pass is skipped here because
                ' of the flag.
                Size = stl.Size
            End If
        Finally
            ResumeLayout()
            m_suspendLayout = False
        End Try
        stl = Nothing

        ' One layout pass runs after the flag is cleared, using the new borders.
        LayoutContainer()
    End Sub
    'sub

    Public Sub DblAddControl(ByVal c As Control)
        ' The container is attached lazily and joins Controls only when the first child is added.
        If m_cnt.Parent Is Nothing Then
            Controls.Add(m_cnt)
        End If
        m_cnt.Controls.Add(c)
    End Sub
    'sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Not m_stl Is Nothing Then
            ' The background is painted before the base handler, so Paint subscribers draw over
            ' it.
            DblThemePainter.PaintBackground(m_stl, e.Graphics, ClientRectangle)
        End If
        MyBase.OnPaint(e)
    End Sub
#End Region

#Region " private "
    Private m_suspendLayout As Boolean = False
    Protected WithEvents m_cnt As Panel
#End Region

End Class

' Status label that pairs a 24-pixel icon with auto-sized, wrapping text inside a DblPanel
' container. The label's maximum width follows the container width, limited by
' DblLabelMaximumWidth. Each change in the label's size, or in the control's margin or padding,
' resizes the control's height to fit the wrapped text.
Imports System.Drawing
<System.ComponentModel.ToolboxItem(True)> _
Partial Public Class DblLabel
    Inherits prisarex.ui.DblPanel

    Public Sub New()
        InitializeComponent()
        InitControls()
    End Sub

    Private Sub InitControls()
        ' The icon sits at the left, and the label starts at x 32, just past the icon's right edge
        ' at 27.
        icon = New PictureBox()
        icon.Location = New System.Drawing.Point(3, 0)
        icon.Size = New Size(24, 24)
        icon.SizeMode = PictureBoxSizeMode.StretchImage

        label = New Label()
        label.AutoSize = True
        label.Location = New Point(32, 0)
        label.Margin = New Padding(3, 0, 3, 12)
        label.Padding = New Padding(0, 3, 0, 0)

        DblAddControl(icon)
        DblAddControl(label)
    End Sub

    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Always)> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            ' The label is updated before the base text, so it has already resized to the new text
            ' when Text changes.
            label.Text = Value
            MyBase.Text = Value
        End Set
    End Property
    'end property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property DblStatusImage() As Image
        Get
            Return icon.Image
        End Get
        Set(ByVal Value As Image)
            icon.Image = Value
        End Set
    End Property
    REM end property

    Public Const DblDefaultMaximumWidth As Integer = 400
    <System.ComponentModel.DefaultValue(DblDefaultMaximumWidth)> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.Category("Prisarex")> _
    Public Property DblLabelMaximumWidth() As Integer
        Get
            Return m_maxw
        End Get
        Set(ByVal Value As Integer)
            m_maxw = Value
            DblSetMaxSize()
        End Set
    End Property
    REM end property

    Private Sub DblSetMaxSize()
        ' The width left for the label is the container width from the label's left edge. A
        ' positive DblLabelMaximumWidth lowers it: a 500-pixel container gives 468, then 400 with
        ' the default. A value of 0 or less leaves 468.
        Dim w As Integer = m_cnt.Width - label.Left
        If m_maxw > 0 AndAlso m_maxw < w Then
            w = m_maxw
        End If
        ' A maximum height of 0 leaves the label free to grow downward as it wraps.
        label.MaximumSize = New Size(w, 0)
    End Sub

    Private Sub DblSetHeight()
        ' The height adds the panel's padding and margin, plus the style's border padding, below
        ' the label's bottom edge.
        Dim h As Integer = Padding.Vertical + Margin.Vertical
        If Not m_stl Is Nothing Then
            h += m_stl.Borders.GetPadding().Vertical
        End If
        Height = label.Bottom + h
    End Sub

    Private Sub cnt_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_cnt.SizeChanged
        DblSetMaxSize()
    End Sub

    Private Sub label_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles label.SizeChanged, Me.MarginChanged, Me.PaddingChanged
        DblSetHeight()
    End Sub

    Private m_maxw As Integer = DblDefaultMaximumWidth
End Class

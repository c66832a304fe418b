' Help panel that shows marked-up text as a wrapping run of labels. It hosts a FlowLayoutPanel as
' its inner container. Setting DblHelpText discards the old labels, parses the text with
' DblIndigentTextParser and adds one auto-sized label per item, using a bold variant of the
' style's font for bold items. Trailing line breaks in an item become flow breaks plus extra
' bottom padding, and the 450-pixel default width cap makes long text wrap into rows.
Imports System.Drawing

<System.ComponentModel.ToolboxItem(True)> _
Public Class DblInlineHelpCtl
    Inherits prisarex.ui.DblPanel

    Public Sub New()
        ' Asks the base to create a FlowLayoutPanel as the inner container; m_fp below is the same
        ' object under its real type.
        MyBase.New(GetType(FlowLayoutPanel))
        InitializeComponent()
        SetStyle(ControlStyles.ResizeRedraw, True)
        AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        ' AutoSize goes through the override, which also sets auto-size on the inner container and
        ' recomputes its cap.
        AutoSize = True

        m_fp = DirectCast(m_cnt, FlowLayoutPanel)
        LayoutContainer()

    End Sub
    'sub

    REM ************
    REM **** defaults
    REM *
    REM
    Protected Overrides ReadOnly Property DefaultMaximumSize() As System.Drawing.Size
        Get
            ' A zero height means no limit, so only the width is capped. LayoutContainer subtracts
            ' padding, margin and borders from 450 to get the inner width.
            Return New Size(450, 0)
        End Get
    End Property

    Public Shared ReadOnly DblDefaultMargin As Padding = New Padding(9)
    Protected Overrides ReadOnly Property DefaultMargin() As System.Windows.Forms.Padding
        Get
            Return DblDefaultMargin
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultPadding() As System.Windows.Forms.Padding
        Get
            Return Padding.Empty
        End Get
    End Property

    REM ************
    REM **** published
    REM *
    REM
    <System.ComponentModel.DefaultValue(True)> _
    Public Overloads Overrides Property AutoSize() As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(ByVal value As Boolean)
            MyBase.AutoSize = value
        End Set
    End Property

    ''' <summary>
    ''' Declares the GrowAndShrink mode the constructor sets as the designer default, so the value
    ''' is not serialized.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(AutoSizeMode), "GrowAndShrink")> _
    Public Overloads Overrides Property AutoSizeMode() As AutoSizeMode
        Get
            Return MyBase.AutoSizeMode
        End Get
        Set(ByVal value As AutoSizeMode)
            MyBase.AutoSizeMode = value
        End Set
    End Property

    <System.ComponentModel.Category("Prisarex")> _
    <System.ComponentModel.DefaultValue("")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    <System.ComponentModel.Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property DblHelpText() As String
        Get
            Return m_text
        End Get
        Set(ByVal value As String)
            m_text = value
            DblUpdateTextControls()
        End Set
    End Property
    'end property

    Private Sub DblUpdateTextControls()
        SuspendLayout()
        Try
            ' Runs first so the inner cap reflects the current size and style before any labels
            ' are added.
            LayoutContainer()
            ' The children are copied out before Clear, which only detaches them, so each one can
            ' then be disposed.
            Dim oldCtls(m_fp.Controls.Count - 1) As Control
            m_fp.Controls.CopyTo(oldCtls, 0)
            m_fp.Controls.Clear()
            For Each oldCtl As Control In oldCtls
                oldCtl.Dispose()
            Next
            If [String].IsNullOrEmpty(m_text) Then
                Return
            End If

            Dim stl As DblTheme.Style = m_stl
            If stl Is Nothing Then
                ' Without a style of its own, the control uses the theme default, and without a
                ' font there, it uses its own Font.
                stl = DblTheme.Current.[Default]
            End If
            Dim basefont As Font = stl.Font
            If basefont Is Nothing Then
                basefont = Me.Font
            End If

            Dim blocks As List(Of DblIndigentTextParser.Item) = DblIndigentTextParser.Parse(m_text)
            Dim ctl As Control, br As Integer
            For Each b As DblIndigentTextParser.Item In blocks
                ctl = DblAddTextControl(b.text, stl, basefont, b.style)
                br = b.brCount
                If br > 0 Then
                    ' A label ending in line breaks forces a new row. With two or more breaks,
                    ' each extra one adds one font height of bottom padding; for example, brCount
                    ' 3 with a 13-pixel font gives 26 pixels.
                    m_fp.SetFlowBreak(ctl, True)
                    If br > 1 Then ctl.Padding = New Padding(0, 0, 0, (br - 1) * basefont.Height)
                    ' A zero-size control is added right after the broken label, so the next label
                    ' follows it on the new row.
                    Dim cnt As Control = New System.Windows.Forms.Control()
                    cnt.Size = Size.Empty
                    cnt.Padding = Padding.Empty
                    cnt.Margin = Padding.Empty
                    DblAddControl(cnt)
                End If
            Next
        Finally
            ResumeLayout()
        End Try
    End Sub
    'sub

    Private Function DblAddTextControl(ByVal text As String, ByVal stl As DblTheme.Style, ByVal basefont As Font, ByVal style As FontStyle) As Control
        Dim fnt As Font = basefont
        If style <> FontStyle.Regular Then
            ' Only non-regular styles fetch a font variant; regular items share the base font.
            fnt = stl.Theme.Fonts.GetFontVariant(fnt, style)
        End If
        Dim lb As New Label()
        lb.AutoSize = True
        lb.Font = fnt
        lb.Text = text
        lb.Padding = Padding.Empty
        lb.Margin = Padding.Empty
        lb.TextAlign = ContentAlignment.MiddleLeft
        DblAddControl(lb)
        Return lb
    End Function
    'function

    REM ************
    REM **** private
    REM *
    REM
    Private m_fp As FlowLayoutPanel
    Private m_text As String = String.Empty
End Class

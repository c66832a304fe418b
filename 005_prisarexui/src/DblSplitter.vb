' Turns a panel into a drag handle that changes the width of another control, DblResizedControl. A
' left press captures the mouse, and Capture then also serves as the dragging flag. While the
' mouse is captured, each move sets the target's width so that its right edge follows the pointer,
' measured in the parent's coordinates and kept inside DblSplitterMargin at both ends. Releasing
' any button ends the drag. Only horizontal resizing is handled.
Imports trig
''' <summary>
''' Cadre et ligne de séparation
''' </summary>
''' <remarks></remarks>
Partial Public Class DblSplitter
    Inherits DblPanel
    ''' <summary>
    ''' Used both as the field's initial value and in the DefaultValue attribute, so the two stay
    ''' equal and the designer does not serialise an unchanged margin.
    ''' </summary>
    Private Const DefaultSplitterMargin As Integer = 50

    ''' <summary>
    ''' crée une nouvelle instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Cursor = Cursors.SizeWE
    End Sub
    Private m_rszctl As Control
    <ComponentModel.Category("Prisarex")> _
    Public Property DblResizedControl() As Control
        Get
            Return m_rszctl
        End Get
        Set(ByVal value As Control)
            m_rszctl = value
        End Set
    End Property
    ''' <summary>
    ''' Designer ShouldSerialize convention: the reference is written into the form's code only when
    ''' one is set.
    ''' </summary>
    Friend Function ShouldSerializeDblResizedControl() As Boolean
        Return (m_rszctl IsNot Nothing)
    End Function

    ''' <summary>
    ''' Serves as the smallest width the target may take and as the smallest gap kept before the
    ''' parent's right edge.
    ''' </summary>
    Private m_spltm As Integer = DefaultSplitterMargin
    <ComponentModel.Category("Prisarex")> _
    <ComponentModel.DefaultValue(DefaultSplitterMargin)> _
    Public Property DblSplitterMargin() As Integer
        Get
            Return m_spltm
        End Get
        Set(ByVal value As Integer)
            m_spltm = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the first drag that actually resizes the target and never reset.
    ''' </summary>
    Private m_userchanges As Boolean = False
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property DblChangedByUser() As Boolean
        Get
            Return m_userchanges
        End Get
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            ' While captured, this control keeps receiving moves even after the pointer leaves it.
            Me.Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        Me.Capture = False
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Me.Capture Then ' Redimensionner
            Dim rzcrtl As Control = m_rszctl
            If rzcrtl Is Nothing Then Exit Sub
            Dim ctl As Control = Me.Parent
            If ctl Is Nothing Then Exit Sub
            ' The target's Left is compared in the splitter parent's coordinates, so the target is
            ' assumed to share that parent.
            Dim pt As Drawing.Point = ctl.PointToClient(Me.PointToScreen(e.Location))
            Dim xmin As Integer = rzcrtl.Left + m_spltm, xmax As Integer = ctl.Width - m_spltm
            ' Example: with Left 10, margin 50 and parent width 400, the move counts only for 60 <
            ' X < 350. X = 200 gives a width of 190, and any point outside that range leaves the
            ' width unchanged.
            If pt.X > xmin AndAlso pt.X < xmax Then
                rzcrtl.Width = pt.X - rzcrtl.Left
                m_userchanges = True
            End If
        End If
    End Sub
End Class

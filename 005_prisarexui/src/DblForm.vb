' Form base that paints itself from a theme style. The constructor turns on user-painted,
' double-buffered drawing and, at run time, loads the style named by DblDefaultStyleName. Setting
' Style stores the style, applies it to the form and repaints. OnPaintBackground then draws the
' style's background instead of the default fill.
Imports System.Drawing

Public Class DblForm
    Implements IDblSupportsStyle

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        If Not DesignMode Then
            DblSetDefaultStyle(False)
        End If
    End Sub

    ''' <summary>
    ''' Derived forms override this to load another key; the default "/Window" is looked up through
    ''' DblTheme.Current.GetStyle.
    ''' </summary>
    Protected Overridable ReadOnly Property DblDefaultStyleName() As String
        Get
            Return "/Window"
        End Get
    End Property
    'end property

    Protected Sub DblSetDefaultStyle(ByVal force As Boolean)
        ' Without force, a style that is already assigned is kept, but the icon is set on every
        ' call either way.
        If force OrElse m_stl Is Nothing Then
            Style = DblTheme.Current.GetStyle(DblDefaultStyleName)
        End If
        Icon = DblTheme.DblIcon
    End Sub
    'sub

#Region "IDblSupportsStyle"
    Private m_stl As DblTheme.Style

    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <ComponentModel.Browsable(False)> _
    Public Property Style() As DblTheme.Style Implements IDblSupportsStyle.Style
        Get
            Return m_stl
        End Get
        Set(ByVal Value As DblTheme.Style)
            m_stl = Value
            Style.SetControlStyleBase(Me)
            Invalidate()
        End Set
    End Property
    'end property

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' A missing or transparent style falls back to the stock background.
        If m_stl IsNot Nothing AndAlso (Not m_stl.IsTransparent) Then
            DblThemePainter.PaintBackground(m_stl, e.Graphics, ClientRectangle)
        Else
            MyBase.OnPaintBackground(e)
        End If
    End Sub
#End Region

End Class

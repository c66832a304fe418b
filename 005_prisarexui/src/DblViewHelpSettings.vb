#Region " Imports "

Imports System.ComponentModel
Imports System.Windows.Forms

#End Region

''' <summary>
''' Les paramètres d'aide inline pour une vue 
''' </summary>
Public Class DblViewHelpSettings
    Inherits trig.TBaseComponent

#Region " Fields "

    ''' <summary>
    ''' La vue à laquelle les paramètres sont associés
    ''' </summary>
    Private m_view As DblView

    ''' <summary>
    ''' Le texte de l'aide inline
    ''' </summary>
    Private m_text As String = String.Empty

    ''' <summary>
    ''' Le contrôle parent
    ''' </summary>
    Private m_pctl As Control

    ''' <summary>
    ''' Le positionnement interne du contrôle aide au sein du parent
    ''' </summary>
    Private m_dock As DockStyle = DockStyle.Top

    ''' <summary>
    ''' La marge du contrôle aide dans le parent
    ''' </summary>
    Private m_margin As Padding = DefaultMargin

    ''' <summary>
    ''' La taille du contrôle aide
    ''' </summary>
    Private m_maxsize As Size = Size.Empty

    ''' <summary>
    ''' La marge par défaut du contrôle d'aide
    ''' </summary>
    Private Shared ReadOnly DefaultMargin As Padding = DblInlineHelpCtl.DblDefaultMargin

#End Region

#Region " Construction "

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="view">La vue à laquelle les paramètres sont associés</param>
    Friend Sub New(ByVal view As DblView)
        ' Friend, so only code in this assembly, such as DblView for its own m_helpSettings,
        ' creates instances.
        MyBase.New()
        m_view = view
    End Sub

#End Region

#Region " Texte d'aide "

    ''' <summary>
    ''' Le texte de l'aide inline
    ''' </summary>
    ''' <remarks>Si spécifié et non null et la longueur non nulle, override la ressource</remarks>
    <DefaultValue("")> _
    Public Property HelpText() As String
        Get
            ' Defaults to the empty string, matching DefaultValue(""), so the designer writes
            ' nothing for an untouched value. An empty or Nothing value lets the resource text
            ' apply.
            Return m_text
        End Get
        Set(ByVal value As String)
            m_text = value
        End Set
    End Property

#End Region

#Region " Contrôle parent "

    ''' <summary>
    ''' Le contrôle parent dans lequel insérer le contrôle d'aide inline
    ''' </summary>
    Public Property ParentControl() As Control
        Get
            Return m_pctl
        End Get
        Set(ByVal value As Control)
            ' While this is Nothing, DblInitInlineHelp creates no help control, unless the
            ' view already contains help controls.
            m_pctl = value
        End Set
    End Property

    ''' <summary>
    ''' Le sérialiseur de la propriété ParentControl
    ''' </summary>
    Friend Function ShouldSerializeParentControl() As Boolean
        ' The designer calls ShouldSerialize methods by naming convention, so only a parent
        ' that has been set is written to designer code.
        Return m_pctl IsNot Nothing
    End Function

#End Region

#Region " Dock et marge "

    ''' <summary>
    ''' Le positionnement du contrôle d'aide par rapport au parent
    ''' </summary>
    ''' <remarks>Si le parent est DblPanel, ne peut être qu'à DockStyle.Top</remarks>
    <DefaultValue(GetType(DockStyle), "Top")> _
    Public Property Dock() As DockStyle
        Get
            ' Copied to the Dock of the help control when DblInitInlineHelp creates it. The
            ' default is Top.
            Return m_dock
        End Get
        Set(ByVal value As DockStyle)
            m_dock = value
        End Set
    End Property

    ''' <summary>
    ''' La marge du contrôle d'aide par rapport à son parent, et par rapport au contrôle suivant 
    ''' </summary>
    Public Property Margin() As Padding
        Get
            ' The initial value comes from DblInlineHelpCtl.DblDefaultMargin.
            Return m_margin
        End Get
        Set(ByVal value As Padding)
            m_margin = value
        End Set
    End Property

    ''' <summary>
    ''' Le sérialiseur de la propriété Margin
    ''' </summary>
    Friend Function ShouldSerializeMargin() As Boolean
        ' Compared with that default so that only a changed margin is written to designer
        ' code.
        Return m_margin <> DefaultMargin
    End Function

#End Region

#Region " Taille "

    ''' <summary>
    ''' La taille du contrôle d'aide
    ''' </summary>
    Public Property MaximumSize() As Size
        Get
            ' Size.Empty means no maximum. DblInitInlineHelp applies the value only when it is
            ' not empty.
            Return m_maxsize
        End Get
        Set(ByVal value As Size)
            m_maxsize = value
        End Set
    End Property

    ''' <summary>
    ''' Le sérialiseur pour MaximumSize
    ''' </summary>
    Friend Function ShouldSerializeMaximumSize() As Boolean
        ' Only a size that has been set is written to designer code.
        Return Not m_maxsize.IsEmpty
    End Function

#End Region

End Class

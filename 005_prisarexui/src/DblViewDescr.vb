#Region " Imports "

Imports System.ComponentModel
Imports System.Windows.Forms
Imports trig.windows

#End Region

''' <summary>
''' Description d'une vue, utilisée par le framework
''' </summary>
Public Class DblViewDescr
    Implements IDblCommandTarget

#Region " Fields "

    ''' <summary>
    ''' Type de la vue
    ''' </summary>
    Private m_viewType As Type

    ''' <summary>
    ''' Fichier pour lequel la vue est ouverte
    ''' </summary>
    Private m_file As DblDatafile

    ''' <summary>
    ''' ID interne
    ''' </summary>
    Protected m_id As String

#End Region

#Region " Construction "

    ''' <summary>
    ''' Constructeur
    ''' </summary>
    ''' <param name="viewType">Type de la vue</param>
    ''' <param name="file">Fichier de destination</param>
    Public Sub New(ByVal viewType As Type, ByVal file As DblDatafile)
        ' The view type is required. The file is optional and may be Nothing.
        If viewType Is Nothing Then Throw New ArgumentNullException("viewType")
        m_viewType = viewType
        m_file = file
    End Sub

    ''' <summary>
    ''' Constructeur recevant juste le type de vue
    ''' </summary>
    ''' <param name="viewType">Type de la vue</param>
    Public Sub New(ByVal viewType As Type)
        Me.New(viewType, Nothing)
    End Sub

#End Region

#Region " Basic info "

    ''' <summary>
    ''' Identifiant de la vue
    ''' </summary>
    Public ReadOnly Property ID() As String
        Get
            ' Cached on first read. Type DblCustomerView with file Id 12 gives
            ' "DblCustomerView-12", and without a file it gives "DblCustomerView". Two
            ' descriptors for the same type and file therefore share an ID. m_id is Protected,
            ' so a subclass can preset it, and it is then never recomputed.
            If m_id Is Nothing Then
                If m_file Is Nothing Then
                    m_id = m_viewType.Name
                Else
                    m_id = String.Format("{0}-{1}", m_viewType.Name, m_file.Id)
                End If
            End If
            Return m_id
        End Get
    End Property

    ''' <summary>
    ''' Type de la vue
    ''' </summary>
    Public ReadOnly Property ViewType() As Type
        Get
            Return m_viewType
        End Get
    End Property

    ''' <summary>
    ''' Fichier pour lequel la vue est ouverte
    ''' </summary>
    ''' <remarks>Null si aucun</remarks>
    Public ReadOnly Property File() As DblDatafile
        Get
            Return m_file
        End Get
    End Property

    ''' <summary>
    ''' Texte de la vue
    ''' </summary>
    ''' <remarks>Utilisé uniquement en interne. Si non nul alors la vue ne peut pas être ouverte via l'UI</remarks>
    Public Overridable ReadOnly Property Text() As String
        Get
            ' Nothing unless a subclass overrides it.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Menu contextuel de la vue (facultatif)
    ''' </summary>
    ''' <remarks>Utilisé uniquement si la vue est ouverte via l'UI</remarks>
    Public Overridable ReadOnly Property ContextMenu() As ContextMenuStrip
        Get
            Return Nothing
        End Get
    End Property

#End Region

#Region " Commands "

    ''' <summary>
    ''' Exécuter une commande
    ''' </summary>
    ''' <param name="cmd">Commande à exécuter</param>
    ''' <param name="data">Données éventuelles associées à la commande</param>
    Public Overridable Sub Execute(ByVal cmd As String, ByVal data As Object) Implements IDblCommandTarget.Execute
        ' Every command throws unless Execute is overridden. The message carries the command
        ' name.
        Throw New NotImplementedException(String.Format("Command: {0}", cmd))
    End Sub

#End Region

#Region " Factory "

    ''' <summary>
    ''' Créer une instance de la vue
    ''' </summary>
    ''' <returns>La nouvelle instance</returns>
    Public Overridable Function CreateView() As DblView
        ' ViewType must derive from DblView and have a public parameterless constructor. The
        ' constructor does not check this, so a bad type fails only here, with
        ' MissingMethodException or InvalidCastException.
        Return DirectCast(Activator.CreateInstance(ViewType), DblView)
    End Function

#End Region

End Class

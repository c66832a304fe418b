' Minimal IComponent base class: it keeps the site given by a container or designer, reports
' DesignMode from that site, and raises Disposed when Dispose is called.
Imports System.ComponentModel

<System.Serializable()> _
<DesignTimeVisible(False)> _
Public Class TBaseComponent
    Implements IComponent

    ' Impl icomponent
    Protected m_site As ISite
    Public Event Disposed As EventHandler Implements IComponent.Disposed
    Public Overridable Property Site() As ISite Implements IComponent.Site
        Get
            Return m_site
        End Get
        Set(ByVal Value As ISite)
            m_site = Value
        End Set
    End Property

    ''' <summary>
    ''' Overrides should call the base method so that Disposed subscribers are still notified.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IComponent.Dispose
        RaiseEvent Disposed(Me, EventArgs.Empty)
    End Sub

    <Browsable(False)> _
        Public ReadOnly Property DesignMode() As Boolean
        Get
            ' Without a site, the component counts as running, not being designed.
            If m_site Is Nothing Then Return False
            Return m_site.DesignMode
        End Get
    End Property

End Class

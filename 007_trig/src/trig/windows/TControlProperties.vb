Option Explicit On
Option Strict On



Namespace trig.windows

''' <summary>
''' Property set of a control (TControl.TProperties) and base of TControlContainerProperties.
''' Each Current value is resolved by cascade: the local value, then the nearest container
''' (ITControlContainer), then TWindowsContext.Current.
''' </summary>
Public Class TControlProperties

    Private m_Ctl As Control
    'valeurs locales : Default, -1 ou "" signifient "non renseigné"
    Private m_AccessMode As TControlAccessMode = TControlAccessMode.Default
    Private m_LabelLayout As TControlLabelLayout = TControlLabelLayout.Default
    Private m_LabelAlignment As TControlLabelAlignment = TControlLabelAlignment.Default
    Private m_LabelSuffix As String = String.Empty
    Private m_LabelMargin As Integer = -1

    Friend Sub New(ByVal ctl As Control)
        m_Ctl = ctl
    End Sub

    'propriétés du conteneur le plus proche (Nothing s'il n'y en a pas)
    Private ReadOnly Property ParentProperties() As TControlContainerProperties
        Get
            ' The search starts at the parent, so a container's own ContainerProperties are never
            ' used for itself. The nearest ITControlContainer ancestor wins. The chain is walked
            ' again on every call, so moving the control into another container changes the
            ' inherited values at once.
            Dim p As Control = m_Ctl.Parent
            Do Until p Is Nothing
                If TypeOf p Is ITControlContainer Then
                    Return DirectCast(p, ITControlContainer).ContainerProperties
                End If
                p = p.Parent
            Loop
            Return Nothing
        End Get
    End Property

    'contrôles concernés par un changement : le contrôle lui-même ou ceux du conteneur
    Private Function TControls() As System.Collections.ArrayList
        ' A TControl affects only itself. For a container, FindControlsOfType looks into plain
        ' child controls but not into a matched TControl, so TControls nested inside another
        ' TControl are not reached.
        If TypeOf m_Ctl Is TControl Then
            Dim list As New System.Collections.ArrayList
            list.Add(m_Ctl)
            Return list
        End If
        Return TControl.FindControlsOfType(m_Ctl, GetType(TControl))
    End Function

    Protected Friend Sub Layout()
        ' Each affected control lays itself out again, because TLayout reads the Current label
        ' values through the cascade when it runs.
        For Each c As TControl In TControls()
            c.TLayout()
        Next
    End Sub

    <Category("SYSATRO")> _
    <DefaultValue(GetType(TControlAccessMode), "Default")> _
    Public Property LocalAccessMode() As TControlAccessMode
        Get
            Return m_AccessMode
        End Get
        Set(ByVal Value As TControlAccessMode)
            ' There is no equality check, so handlers run even when the mode is unchanged. Unlike
            ' the label setters, this does not lay the controls out again. It goes through
            ' NotifyPropertyChange, which refreshes the button's enabled state and raises
            ' TAccessModeChanged.
            m_AccessMode = Value
            For Each c As TControl In TControls()
                c.NotifyPropertyChange("AccessMode")
            Next
        End Set
    End Property

    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public ReadOnly Property CurrentAccessMode() As TControlAccessMode
        Get
            ' For example, a Default local mode inside a container that resolves to ReadOnlyValue
            ' gives ReadOnlyValue. With no container the result is ReadWrite, and TWindowsContext
            ' is not read here, unlike for the label values.
            If m_AccessMode <> TControlAccessMode.Default Then Return m_AccessMode
            Dim pp As TControlContainerProperties = Me.ParentProperties
            If Not pp Is Nothing Then Return pp.CurrentAccessMode
            Return TControlAccessMode.ReadWrite
        End Get
    End Property

    <Category("SYSATRO")> _
    <DefaultValue(GetType(TControlLabelLayout), "Default")> _
    Public Property LocalLabelLayout() As TControlLabelLayout
        Get
            Return m_LabelLayout
        End Get
        Set(ByVal Value As TControlLabelLayout)
            m_LabelLayout = Value
            ' The label setters also skip any equality check, so assigning the same value still
            ' lays every affected control out again.
            Me.Layout()
        End Set
    End Property

    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public ReadOnly Property CurrentLabelLayout() As TControlLabelLayout
        Get
            If m_LabelLayout <> TControlLabelLayout.Default Then Return m_LabelLayout
            Dim pp As TControlContainerProperties = Me.ParentProperties
            If Not pp Is Nothing Then Return pp.CurrentLabelLayout
            ' This fallback is reached only when no ancestor implements ITControlContainer.
            Return TWindowsContext.Current.LabelLayout
        End Get
    End Property

    <Category("SYSATRO")> _
    <DefaultValue(GetType(TControlLabelAlignment), "Default")> _
    Public Property LocalLabelAlignment() As TControlLabelAlignment
        Get
            Return m_LabelAlignment
        End Get
        Set(ByVal Value As TControlLabelAlignment)
            m_LabelAlignment = Value
            Me.Layout()
        End Set
    End Property

    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public ReadOnly Property CurrentLabelAlignment() As TControlLabelAlignment
        Get
            If m_LabelAlignment <> TControlLabelAlignment.Default Then Return m_LabelAlignment
            Dim pp As TControlContainerProperties = Me.ParentProperties
            If Not pp Is Nothing Then Return pp.CurrentLabelAlignment
            Return TWindowsContext.Current.LabelAlignment
        End Get
    End Property

    <Category("SYSATRO")> _
    <DefaultValue("")> _
    Public Property LocalLabelSuffix() As String
        Get
            Return m_LabelSuffix
        End Get
        Set(ByVal Value As String)
            m_LabelSuffix = Value
            Me.Layout()
        End Set
    End Property

    ''' <summary>
    ''' Local value, else the container's; "" when neither is set (the container adds the value
    ''' of TWindowsContext.Current).
    ''' </summary>
    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public Overridable ReadOnly Property CurrentLabelSuffix() As String
        Get
            ' Because an empty string means unset, setting the local suffix to "" cannot hide a
            ' container's non-empty suffix; it lets the container's value through.
            If Len(m_LabelSuffix) <> 0 Then Return m_LabelSuffix
            Dim pp As TControlContainerProperties = Me.ParentProperties
            If Not pp Is Nothing Then Return pp.CurrentLabelSuffix
            Return String.Empty
        End Get
    End Property

    <Category("SYSATRO")> _
    <DefaultValue(-1)> _
    Public Property LocalLabelMargin() As Integer
        Get
            Return m_LabelMargin
        End Get
        Set(ByVal Value As Integer)
            m_LabelMargin = Value
            Me.Layout()
        End Set
    End Property

    ''' <summary>
    ''' Local value, else the container's; -1 when neither is set (the container adds the value of
    ''' TWindowsContext.Current).
    ''' </summary>
    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public Overridable ReadOnly Property CurrentLabelMargin() As Integer
        Get
            ' Only -1 means unset, so 0 and other negative numbers are returned as they are.
            ' TLayout turns a final -1 into DefaultLabelMargin, and a margin larger than the label
            ' size gives the label a negative width.
            If m_LabelMargin <> -1 Then Return m_LabelMargin
            Dim pp As TControlContainerProperties = Me.ParentProperties
            If Not pp Is Nothing Then Return pp.CurrentLabelMargin
            Return -1
        End Get
    End Property

End Class

End Namespace

' Extends TControlProperties for containers with a local label suffix and label margin. Each
' resolves in three steps: the local value, then the base class result, then the current
' TWindowsContext. Setting either local value reruns the inherited Layout.
Option Explicit On
Option Strict On

Imports System.ComponentModel

Imports System.Windows.Forms

Namespace trig.windows

Public Class TControlContainerProperties
    Inherits TControlProperties


    'les propriétés sont résolues par cascade :
    'on cherche d'abord la valeur locale
    'puis on fait appel à un objet gérant une suite de contrôles (Cf. TControlPropertiesScope)
    'si on ne trouve rien, on prend la valeur par défaut sur la classe
    Private m_LabelSuffix As String = String.Empty
    ''' <summary>
    ''' -1 marks the margin as unset, so 0 remains a valid explicit margin.
    ''' </summary>
    Private m_LabelMargin As Integer = -1

    Friend Sub New(ByVal ctl As Control)
        MyBase.New(ctl)
    End Sub

    ''' <summary>
    ''' Shadows hides the base member of the same name, so code holding a TControlProperties
    ''' reference reaches the base version instead.
    ''' </summary>
    <Category("SYSATRO")> _
    <DefaultValue("")> _
    <Browsable(True)> _
    Public Shadows Property LocalLabelSuffix() As String
        Get
            Return Me.m_LabelSuffix
        End Get
        Set(ByVal Value As String)
            Me.m_LabelSuffix = Value
            Me.Layout()
        End Set
    End Property
    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public Overrides ReadOnly Property CurrentLabelSuffix() As String
        Get
            Dim s As String
            ' An empty local suffix defers to the base result, and an empty base result defers to
            ' the context.
            If Len(Me.m_LabelSuffix) <> 0 Then
                Return Me.m_LabelSuffix
            End If
            s = MyBase.CurrentLabelSuffix
            If Len(s) <> 0 Then
                Return s
            End If
            Return TWindowsContext.Current.LabelSuffix
        End Get
    End Property

    <Category("SYSATRO")> _
    <Browsable(True)> _
    <DefaultValue(-1)> _
    Public Shadows Property LocalLabelMargin() As Integer
        Get
            Return Me.m_LabelMargin
        End Get
        Set(ByVal Value As Integer)
            Me.m_LabelMargin = Value
            Me.Layout()
        End Set
    End Property

    <Category("SYSATRO")> _
    <Browsable(True)> _
    Public Overrides ReadOnly Property CurrentLabelMargin() As Integer
        Get
            Dim s As Integer
            ' The same cascade uses -1 as unset: a local 4 wins; a local -1 with a base 12 gives
            ' 12; both at -1 give the context's LabelMargin.
            If Me.m_LabelMargin <> -1 Then
                Return Me.m_LabelMargin
            End If
            s = MyBase.CurrentLabelMargin
            If s <> -1 Then
                Return s
            End If
            Return TWindowsContext.Current.LabelMargin
        End Get
    End Property

End Class

End Namespace

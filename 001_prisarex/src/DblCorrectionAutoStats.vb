' Extends the correction statistics with two extra integer counters, ChampsTropLongs and
' Cp4Caractères, exposed as plain read/write properties on top of the inherited per-field
' correction counts.
Option Strict On
Option Explicit On


''' -----------------------------------------------------------------------------
''' Project	 : prisarex
''' Class	 : DblCorrectionAutoStats
''' -----------------------------------------------------------------------------
Public Class DblCorrectionAutoStats
    Inherits DblCorrectionStats

    Public Sub New(ByVal setDefaults As Boolean)
        MyBase.New(setDefaults)
    End Sub

    ''' <summary>
    ''' Unlike the other constructor, this one chains to the base parameterless constructor and
    ''' forwards no setDefaults flag.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Both counters start at 0 and change only through their property setters.
    ''' </summary>
    Private m_errLongueurChamps, m_cp4 As Integer


    Public Property ChampsTropLongs() As Integer
        Get
            Return Me.m_errLongueurChamps
        End Get
        Set(ByVal value As Integer)
            Me.m_errLongueurChamps = value
        End Set
    End Property

    Public Property Cp4Caractères() As Integer
        Get
            Return m_cp4
        End Get
        Set(ByVal value As Integer)
            m_cp4 = value
        End Set
    End Property
End Class

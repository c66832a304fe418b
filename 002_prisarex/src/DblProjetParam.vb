''' <summary>
''' Holds a project's dedup score thresholds, the display colours for certain, possible and eventual
''' duplicates, and the perf index used for interface queries. The constructor reads sc1, sc2 and
''' lgpfxc from the project settings, defaulting to 75, 90 and 2. If sc1 is greater than sc2 they
''' are swapped by arithmetic, so Score1 ≤ Score2 after loading; for example, stored values 95 and
''' 80 load as 80 and 95. The setters do not enforce that order. Enregistrer writes the three
''' integers back and saves; the colours are neither read from nor written to settings.
''' </summary>
Public Class DblProjetParam

	' Utilisé pour la dédup.
	Private Const DefaultSc1 As Integer = 75
	Private Const DefaultSc2 As Integer = 90
	' Utilisé pour le requêtage depuis l'ihm
	Private Const DefaultPerfIndex As Integer = 2
	'
	Private m_prj As DblProjet
	'
	Private m_sc1 As Integer = DefaultSc1, m_sc2 As Integer = DefaultSc2
	Private m_clr_dbl_certain As String = "Red"
	Private m_clr_dbl_possible As String = "Green"
	Private m_clr_dbl_eventuel As String = "Blue"
	'
	Private m_perfindex As Integer = DefaultPerfIndex

	Public Sub New(prj As DblProjet)

		m_prj = prj
		Me.Lire()

	End Sub

	Public Property Score1 As Integer
		Get
			Return m_sc1
		End Get
		Set(val As Integer)
			m_sc1 = val
		End Set
	End Property

	Public Property Score2 As Integer
		Get
			Return m_sc2
		End Get
		Set(val As Integer)
			m_sc2 = val
		End Set
	End Property

	Public Property CouleurDblCertain As String
		Get
			Return m_clr_dbl_certain
		End Get
		Set(value As String)
			m_clr_dbl_certain = value
		End Set
	End Property

	Public Property CouleurDblPossible As String
		Get
			Return m_clr_dbl_possible
		End Get
		Set(value As String)
			m_clr_dbl_possible = value
		End Set
	End Property

	Public Property CouleurDblEventuel As String
		Get
			Return m_clr_dbl_eventuel
		End Get
		Set(value As String)
			m_clr_dbl_eventuel = value
		End Set
	End Property

	Public Property PerfIndex As Integer
		Get
			Return m_perfindex
		End Get
		Set(val As Integer)
			m_perfindex = val
		End Set
	End Property

	Private Sub Lire()

		Dim s As DblSettings = m_prj.Settings
		m_sc1 = s.GetInteger("ddbl.sc1", DefaultSc1)
		m_sc2 = s.GetInteger("ddbl.sc2", DefaultSc2)
		If m_sc1 > m_sc2 Then
			m_sc1 += m_sc2
			m_sc2 = m_sc1 - m_sc2
			m_sc1 -= m_sc2
		End If
		'
		m_perfindex = s.GetInteger("ddbl.lgpfxc", DefaultPerfIndex)
		s = Nothing

	End Sub

	Public Sub Enregistrer()

		Dim s As DblSettings = m_prj.Settings
		s.Set("ddbl.sc1", m_sc1)
		s.Set("ddbl.sc2", m_sc2)
		s.Set("ddbl.lgpfxc", m_perfindex)
		s.Save(True)
		s = Nothing

	End Sub

End Class

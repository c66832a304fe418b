''' <summary>Contrôle pour sélectionner les options de colonne de rapport</summary>
Public Class DblReportColumnsOptionsCtl

	''' <summary>CTOR</summary>
	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>Indique si on souhaite inclure les données avant correction</summary>
	Public ReadOnly Property DblInclureDonnéesInit As Boolean
		Get
			Return chkInit.Checked
		End Get
	End Property

	''' <summary>
	''' Corrected data is always included; only the initial columns are optional.
	''' </summary>
	Public ReadOnly Property DblInclureDonnéesCorrigées As Boolean
		Get
			Return True
		End Get
	End Property
End Class

Imports trig
Imports trig.trig_lib
Imports System.Windows.Forms

''' <summary>Descripteur de vue de projet (pour le panneau MDI)</summary>
Public Class DblProjetViewDescr : Inherits ui.DblViewDescr
	' propriétés
	Private m_prj As DblProjet
	' menu contextuel
	Dim WithEvents cxm As ContextMenuStrip

	''' <summary>Initialise une nouvelle vue (associée à un projet)</summary>
	Public Sub New(ByVal prj As DblProjet)
		MyBase.New(GetType(DblProjetView))
		m_prj = prj
	End Sub

	''' <summary>texte de la vue</summary>
	Public Overrides ReadOnly Property Text() As String
		Get
			return m_prj.Nom
		End Get
	End Property

	''' <summary>Exécute une commande</summary>
	Public Overrides Sub Execute(ByVal cmd As String, ByVal data As Object)
		' Commands match case-insensitively. Anything other than "rename" goes to the base
		' descriptor.
		Select Case cmd.ToLower
			Case "rename"
				m_prj.Renommer(CStr(data))
			Case Else
				MyBase.Execute(cmd, data)
		End Select
	End Sub

	''' <summary>menu contextuel de la vue</summary>
	Public Overrides ReadOnly Property ContextMenu() As ContextMenuStrip
		Get
			' The menu is built on first access and the same instance is returned afterwards.
			If (cxm Is Nothing) Then
				cxm = New ContextMenuStrip()
				cxm.Items.Add(My.Resources.cmd_rename).Tag = "rename"
			End If
			return cxm
		End Get
	End Property

	Private Sub cxm_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles cxm.ItemClicked
		' Items without a tag carry no command and are ignored.
		If (String.IsNullOrEmpty(NStr(e.ClickedItem.Tag))) Then Exit Sub

		' déterminer le contrôle source
		Dim crt As Control = cxm.SourceControl
		' Walk up from the control that opened the menu to the first ancestor implementing
		' IDblCommandTarget. If there is none, the click does nothing.
		Do While Not (crt Is Nothing)
			If (TypeOf crt Is ui.IDblCommandTarget) Then Exit Do
			crt = crt.Parent
		Loop
		If (crt Is Nothing) Then Exit Sub

		' exécuter la commande
		DirectCast(crt, ui.IDblCommandTarget).Execute(CStr(e.ClickedItem.Tag), Nothing)
	End Sub
End Class

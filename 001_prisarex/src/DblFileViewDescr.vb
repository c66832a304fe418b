''' <summary>Descripteur de vue de fichier (pour le panneau MDI)</summary>
Public Class DblFileViewDescr : Inherits ui.DblViewDescr
	' propriétés
	Private m_file As DblDatafile
	' menu contextuel
	Dim WithEvents cxm As ContextMenuStrip

	''' <summary>Initialise une nouvelle vue (associée à un fichier)</summary>
	Public Sub New(ByVal file As DblDatafile)
		MyBase.New(GetType(DblFileView), file)
		m_file = file
	End Sub

	''' <summary>texte de la vue</summary>
	Public Overrides ReadOnly Property Text() As String
		Get
			return m_file.Nom
		End Get
	End Property

	''' <summary>Exécute une commande</summary>
	Public Overrides Sub Execute(ByVal cmd As String, ByVal data As Object)
		Select Case cmd.ToLower
			Case "rename"
				m_file.Renommer(CStr(data))
			Case Else
				MyBase.Execute(cmd, data)
		End Select
	End Sub

	''' <summary>menu contextuel de la vue</summary>
	Public Overrides ReadOnly Property ContextMenu() As ContextMenuStrip
		Get
			If (cxm Is Nothing) Then
				cxm = New ContextMenuStrip()
				cxm.Items.Add(My.Resources.cmd_rename).Tag = "rename"
			End If
			return cxm
		End Get
	End Property

	Private Sub cxm_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles cxm.ItemClicked
		If (String.IsNullOrEmpty(NStr(e.ClickedItem.Tag))) Then Exit Sub

		' déterminer le contrôle source
		Dim crt As Control = cxm.SourceControl
		Do While Not (crt Is Nothing)
			If (TypeOf crt Is ui.IDblCommandTarget) Then Exit Do
			crt = crt.Parent
		Loop
		If (crt Is Nothing) Then Exit Sub

		' exécuter la commande
		DirectCast(crt, ui.IDblCommandTarget).Execute(CStr(e.ClickedItem.Tag), Nothing)
	End Sub
End Class

''' <summary>Item représentant un fichier de données (projet view)</summary>
Public Class DblProjetViewItem

	''' <summary>
	''' The two theme styles are looked up once here from the current theme, and only the name style
	''' is applied (to the fname label).
	''' </summary>
	Public Sub New()
		InitializeComponent()

		' style
		m_istl = ui.DblTheme.Current.GetStyle("/ProjetView/Item")
		m_istl_name = ui.DblTheme.Current.GetStyle("/ProjetView/Item/Name")
		m_istl_name.SetControlStyle(fname, False)
	End Sub

	''' <summary>Initialise le contrôle</summary>
	Public Sub DblInitialiser(ByVal [file] As DblDatafile)
		' DblInitialiser must run before either link is clicked, because the delete and reset
		' handlers both read m_file.
		m_file = [file]
		Dim icn As Icon = trig.windows.TWindowsShell.GetFileIcon([file].FichierSource, False)
		' When the shell returns no icon, the picture box keeps whatever image it already had.
		If (Not icn Is Nothing) Then pb.Image = icn.ToBitmap
		fname.Text = m_file.Nom
	End Sub

	''' <summary>Supprimer le fichier</summary>
	Private Sub DblSupprimerFichier()
		' Answering No leaves the file untouched and raises no event.
		If (Not trig.windows.TMsgbox.QuestionYesNo1(String.Format(My.Resources.prj_dropFilePrompt, m_file.Nom))) Then Exit Sub
		m_file.Supprimer()
		' The event is raised only after Supprimer returns, so the owner can drop this item from
		' its list; if Supprimer throws, no event is raised.
		RaiseEvent DblFichierSupprimé(Me, EventArgs.Empty)
	End Sub

	''' <summary>Réinitialise le fichier</summary>
	Private Sub DblRéinitialiserFichier()
		If (Not trig.windows.TMsgbox.QuestionYesNo1(String.Format(My.Resources.prj_reinitFilePrompt, m_file.Nom))) Then Exit Sub
		m_file.Réinitialiser()
		trig.windows.TMsgbox.Info(My.Resources.prj_reinitFileConf)
	End Sub

	' propriétés
	Protected m_file As DblDatafile
	Private m_istl As ui.DblTheme.Style, m_istl_name As ui.DblTheme.Style

	''' <summary>les fichier sous-jacent</summary>
	Public ReadOnly Property DblFile As DblDatafile
		Get
			Return m_file
		End Get
	End Property

	Public Event DblFichierSupprimé(ByVal sender As Object, ByVal e As EventArgs)

	Private Sub lnkDrop_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkDrop.LinkClicked
		DblSupprimerFichier()
	End Sub

	Private Sub lnkReset_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkReset.LinkClicked
		DblRéinitialiserFichier()
	End Sub
End Class

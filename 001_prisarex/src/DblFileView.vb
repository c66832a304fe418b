''' <summary>Vue d'un fichier du projet : informations, structure et statistiques (DblFileCtl)</summary>
Partial Public Class DblFileView
    Inherits ui.DblView

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Protected Overloads Overrides Function DblInitialiserInterne() As Boolean
        fc.DblInitialiser(m_file)
        Return True
    End Function

    ''' <summary> Pas d'initialisation de commande. </summary>
    Protected Overrides Sub DblInitCommands()
    End Sub

End Class

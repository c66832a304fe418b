''' <summary> Identification avant l'ouverture d'un projet SQL Server. </summary>
Public Class DblProjectSqlLogin

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Demande l'utilisateur et le mot de passe, puis ouvre le projet avec eux. Renvoie Nothing si
    ''' l'utilisateur annule. Un utilisateur vide ouvre en authentification Windows.
    ''' </summary>
    Public Function DblOpenProject(ByVal owner As System.Windows.Forms.IWin32Window, ByVal app As DblApp, ByVal ci As DblDbConnectInfo) As DblProjet
        lbcnx.Text = String.Format("{0} - {1}", ci.Server, ci.Database)
        txtUser.Text = ci.User
        txtPassword.Text = String.Empty
        DialogResult = System.Windows.Forms.DialogResult.None
        MyBase.DblShowDialog(owner)
        If DialogResult <> System.Windows.Forms.DialogResult.OK Then Return Nothing
        ci.User = txtUser.Text
        ci.Password = txtPassword.Text
        Return app.OpenProject(ci)
    End Function

End Class

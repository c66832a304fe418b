''' <summary> Paramètres de connexion d'un projet SQL Server (création de projet). </summary>
Public Class DblProjectSqlParametersCtl

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Reporte serveur, base et identifiants dans la connexion. Avec l'authentification Windows,
    ''' aucun utilisateur n'est enregistré (connexion approuvée).
    ''' </summary>
    Public Sub DblUpdateConnectInfo(ByVal ci As DblDbConnectInfo)
        ci.Server = txtServer.Text
        ci.Database = txtDatabase.Text
        If chkTrusted.Checked Then
            ci.User = Nothing
            ci.Password = Nothing
        Else
            ci.User = txtUser.Text
            ci.Password = txtPassword.Text
        End If
    End Sub

    ''' <summary> Vérifie que les champs requis sont renseignés; sinon avertit et renvoie False. </summary>
    Public Function DblValidate() As Boolean
        If txtServer.TValueIsNull OrElse txtDatabase.TValueIsNull Then
            TMsgbox.Warn(My.Resources.prj_new_sql_nullFields)
            Return False
        End If
        If Not chkTrusted.Checked AndAlso (txtUser.TValueIsNull OrElse txtPassword.TValueIsNull) Then
            TMsgbox.Warn(My.Resources.prj_new_sql_nullUser)
            Return False
        End If
        Return True
    End Function

    Private Sub chkTrusted_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkTrusted.CheckedChanged
        txtUser.Enabled = Not chkTrusted.Checked
        txtPassword.Enabled = Not chkTrusted.Checked
    End Sub

End Class

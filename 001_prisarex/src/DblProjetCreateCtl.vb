Public Class DblProjetCreateCtl

    Private m_app As DblApp

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Sub DblInitialiser(ByVal app As DblApp)
        m_app = app
        Dim pth As String
        If app.Projet Is Nothing Then
            pth = app.UserDir
        Else
            pth = System.IO.Path.GetDirectoryName(app.Projet.Path)
        End If
        txtPath.TValue = pth
        Dim n As Integer = DblLicense.Current.MaxRecords
        ' A licence capped at 1 to 50000 records hides the storage choice and adds no items. A cap
        ' of zero or less, or one above 50000, offers both handlers.
        If n > 0 AndAlso n <= 50000 Then
            cbType.Visible = False
        Else
            cbType.Items = New trig.windows.TListItemCollection( _
            New trig.windows.TListItem() { _
            New trig.windows.TListItem(New DblProjectCreateHandlerJet, My.Resources.prj_new_strJet), _
            New trig.windows.TListItem(New DblProjectCreateHandlerSql, My.Resources.prj_new_strSql) _
                        })
            cbType.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Shows any error and returns False, so the caller does not accept. The selected item's value
    ''' is used as the creation handler; without the storage choice (hidden, no items) the project
    ''' is a Jet file.
    ''' </summary>
    Function DblCreerProjet() As Boolean
        Try
            Dim cm As DblProjectCreateHandler = cbType.TValue
            If cm Is Nothing Then cm = New DblProjectCreateHandlerJet
            Return cm.Create(m_app, Me)
        Catch ex As Exception
            DblExceptionDlg.DisplayException(ex)
            Return False
        End Try
    End Function
    Private Sub HandlePathClickEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles btBrowse.Click
        Dim pth As String = txtPath.Text

        ' The browser opens on the user's documents folder when the typed path is empty or does
        ' not exist.
        If String.IsNullOrEmpty(pth) OrElse Not System.IO.Directory.Exists(pth) Then
            pth = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If
        fbdPath.SelectedPath = pth
        If fbdPath.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso fbdPath.SelectedPath <> "" Then
            txtPath.Text = fbdPath.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Any value other than the Jet handler, including none, shows the SQL parameters.
    ''' </summary>
    Private Sub cbType_TValueChanged(ByVal sender As Object, ByVal e As trig.windows.TValueChangedEventArgs) Handles cbType.TValueChanged
        Dim b As Boolean = Not TypeOf cbType.TValue Is DblProjectCreateHandlerJet
        psql.Visible = b
    End Sub
End Class

''' <summary>
''' Hosts the project-creation control in a dialog: DblAfficherDlgCréation sets up the control with
''' the app, shows the dialog and reports whether it ended with OK, while the shared selector lets
''' the user pick an existing project file.
''' </summary>
Public Class DblProjetCreateFrm

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
    Shared Function DblSélectionnerProjet(ByVal app As DblApp) As String
        Dim pth As String
        Dim dlg As New System.Windows.Forms.OpenFileDialog
        pth = My.Settings.dblFileFilter
        ' An empty filter setting falls back to the filter from the resources.
        If String.IsNullOrEmpty(pth) Then pth = My.Resources.dblFileFilter
        Try
            dlg.Filter = pth
            dlg.InitialDirectory = app.UserDir
            dlg.CheckFileExists = True
            dlg.AddExtension = True
            ' Cleared before showing, so a cancelled dialog or an error returns an empty string.
            pth = String.Empty
            dlg.FileName = String.Empty
            If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                pth = dlg.FileName
            End If
        Catch ex As Exception
            pth = String.Empty
            DblExceptionDlg.DisplayException(ex)
        Finally
            dlg.Dispose()
        End Try
        Return pth
    End Function
    Private m_app As DblApp
    Function DblAfficherDlgCréation(ByVal owner As System.Windows.Forms.IWin32Window, ByVal app As DblApp) As Boolean
        m_app = app
        cc.DblInitialiser(m_app)
        ' Reset so that a result left from an earlier showing cannot make the return value True.
        DialogResult = DialogResult.None
        MyBase.DblShowDialog(owner)
        Return DialogResult = Windows.Forms.DialogResult.OK
    End Function

    Protected Overrides Sub OnDblAccept()
        ' The base accept runs only when creation succeeded; otherwise the error has already been
        ' shown and the dialog is not accepted.
        If cc.DblCreerProjet Then
            MyBase.OnDblAccept()
        End If
    End Sub
End Class

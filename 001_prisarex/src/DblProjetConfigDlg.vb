Public Class DblProjetConfigDlg

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Overloads Sub DblShowDialog(ByVal prj As DblProjet, ByVal owner As IWin32Window)
        cv.DblInitialiser(prj)
        MyBase.DblShowDialog(owner)
    End Sub
    ''' <summary>
    ''' If saving throws, MyBase.OnDblAccept is skipped, so the dialog is not accepted and the error
    ''' is shown.
    ''' </summary>
    Protected Overloads Overrides Sub OnDblAccept()
        Try
            cv.DblUpdate()
            MyBase.OnDblAccept()
        Catch ex As Exception
            DblExceptionDlg.DisplayException(ex)
        End Try
    End Sub
End Class

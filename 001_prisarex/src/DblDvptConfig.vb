' Shows a modal dialog whose property grid edits the application's settings object directly.
Option Explicit On 
Option Strict On

Public Class DblDvptConfig

    Public Shared Sub ShowConfigDialog(ByVal owner As System.Windows.Forms.IWin32Window)
        Dim frm As New DblDvptConfig

        frm.pg.SelectedObject = My.Settings

        frm.ShowDialog(owner)
        frm.Dispose()
    End Sub
End Class

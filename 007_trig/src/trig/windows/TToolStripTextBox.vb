' Adds a ProcessReturnKey event to a ToolStrip text box. When AcceptsReturn is set,
' ProcessDialogKey consumes Enter and raises that event instead of passing it on to the default
' dialog-key handling.
Namespace trig.windows
Public Class TToolStripTextBox
    Inherits System.Windows.Forms.ToolStripTextBox


    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Enter AndAlso AcceptsReturn Then
            Me.OnProcessReturnKey(EventArgs.Empty)
            Return True
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Public Event ProcessReturnKey(ByVal sender As Object, ByVal e As EventArgs)
    Protected Overridable Sub OnProcessReturnKey(ByVal e As EventArgs)
        RaiseEvent ProcessReturnKey(Me, e)
    End Sub
End Class
End Namespace

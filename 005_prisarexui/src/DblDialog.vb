' A base dialog form whose command bar supplies accept and cancel buttons, themed from
' "/Dialog/Commands". Clicks on them route to the overridable OnDblAccept and OnDblCancel, which
' set DialogResult and close the form. Subclasses can override these to act before closing.
Imports trig
Imports trig.windows

Public Class DblDialog

    Public Sub New()
        Me.InitializeComponent()
        cmdb.Style = DblTheme.Current.GetStyle("/Dialog/Commands")
    End Sub

    Protected Overrides ReadOnly Property DblDefaultStyleName() As String
        Get
            Return "/Dialog"
        End Get
    End Property

    <System.ComponentModel.Category("Prisarex")> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DefaultValue("&Ok")> _
    Public Property DblAcceptButtonText() As String
        Get
            Return cmdb.DblAcceptButtonText
        End Get
        Set(ByVal value As String)
            cmdb.DblAcceptButtonText = value
        End Set
    End Property

    ''' <summary>
    ''' The bar's buttons become the form's Accept and Cancel buttons just before showing, so Enter
    ''' and Escape trigger them.
    ''' </summary>
    Public Overridable Sub DblShowDialog(ByVal owner As IWin32Window)
        AcceptButton = cmdb.DblAcceptButton
        CancelButton = cmdb.DblCancelButton
        ShowDialog(owner)
    End Sub

    Protected Overridable Sub OnDblAccept()
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Protected Overridable Sub OnDblCancel()
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub HandleDblAcceptClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdb.DblAcceptClicked
        OnDblAccept()
    End Sub

    Private Sub HandleDblCancelClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdb.DblCancelClicked
        OnDblCancel()
    End Sub

End Class

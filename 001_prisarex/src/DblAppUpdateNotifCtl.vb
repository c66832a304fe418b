' Shows an update notice as a themed panel holding a text label and an update button. A click on
' the button only raises DblUpdateRequested, and the host must perform the update.
' DblShowNotification sets the text, shows the panel and re-runs DblLayout, which pads the label
' so its text sits vertically centred in m_cnt. Layout also runs again whenever m_cnt or the label
' changes size.
Imports trig

<System.ComponentModel.ToolboxItem(True)>
Partial Public Class DblAppUpdateNotifCtl
    Inherits prisarex.ui.DblPanel

    Public Event DblUpdateRequested(sender As Object, e As EventArgs)

    Friend WithEvents prompt As Label
    Friend WithEvents dlbt As Button

    Public Sub New()
        InitializeComponent()
        InitializeControls()
        Me.Style = prisarex.ui.DblTheme.Current.GetStyle("/AppUpdateNotification")
    End Sub

    Private Sub InitializeControls()
        prompt = New Label()
        prompt.AutoSize = True
        prompt.Text = "(...)"
        prompt.Dock = DockStyle.Left
        prompt.TextAlign = ContentAlignment.MiddleLeft
        dlbt = New Button()
        dlbt.AutoSize = True
        dlbt.Text = My.Resources.cmdUpdateNow
        dlbt.Dock = DockStyle.Left
        DblAddControl(dlbt)
        DblAddControl(prompt)
        DblLayout()
    End Sub

    Private Sub DblHandleLayoutEvent(sender As Object, e As EventArgs) Handles m_cnt.SizeChanged, prompt.SizeChanged
        DblLayout()
    End Sub

    Private m_layout As Boolean

    Private Sub DblLayout()
        ' Setting the padding resizes the label, which raises SizeChanged and calls this method
        ' again; the flag stops that recursion.
        If m_layout Then Return
        Try
            m_layout = True
            ' Centers the label vertically. For example, a 30 px container and a 16 px label give
            ' 7 px top and bottom. The label's height is its text's, without the padding set before.
            Dim m As Integer = (m_cnt.Height - (prompt.PreferredHeight - prompt.Padding.Vertical)) \ 2
            prompt.Padding = New Padding(6, m, 6, m)
        Catch ex As Exception
            ' Layout errors are logged and swallowed, so a resize never throws from here.
            TLog.LogWrite(ex)
        Finally
            m_layout = False
        End Try
    End Sub

    Public Sub DblShowNotification(text As String)
        prompt.Text = text
        Me.Visible = True
        DblLayout()
    End Sub

    Private Sub dlbt_Click(sender As Object, e As EventArgs) Handles dlbt.Click
        RaiseEvent DblUpdateRequested(Me, e)
    End Sub
End Class

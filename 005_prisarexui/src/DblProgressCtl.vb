''' <summary>
''' Barre d'avancement d'un traitement de fond (DblWorker) : message, barre de progression et
''' bouton d'annulation. DblView la place en bas de la vue pendant le traitement.
''' </summary>
<System.ComponentModel.ToolboxItem(False)> _
Public Class DblProgressCtl
    Inherits UserControl

    ''' <summary>
    ''' Demande d'annulation du traitement (bouton Annuler)
    ''' </summary>
    Public Event DblCancelRequested(ByVal sender As Object, ByVal e As EventArgs)

    Private lbMessage As Label
    Private pbAvancement As ProgressBar
    Private WithEvents btCancel As Button

    Public Sub New()
        Me.lbMessage = New Label
        Me.pbAvancement = New ProgressBar
        Me.btCancel = New Button

        Me.lbMessage.AutoEllipsis = True
        Me.lbMessage.Dock = DockStyle.Fill
        Me.lbMessage.TextAlign = ContentAlignment.MiddleLeft

        Me.pbAvancement.Dock = DockStyle.Right
        Me.pbAvancement.Width = 200

        Me.btCancel.Dock = DockStyle.Right
        Me.btCancel.Text = My.Resources.cmdCancel
        Me.btCancel.MinimumSize = DblTheme.CmdButtonMinButtonSize

        ' Le message, ajouté en premier, se place en dernier et prend la place laissée à gauche
        ' par le bouton et la barre.
        Me.Controls.Add(Me.lbMessage)
        Me.Controls.Add(Me.pbAvancement)
        Me.Controls.Add(Me.btCancel)
        Me.Padding = New Padding(6)
        Me.Height = 36
    End Sub

    ''' <summary>
    ''' Préparer l'affichage au début d'un traitement
    ''' </summary>
    ''' <param name="supportsCancellation">Le traitement peut être annulé : le bouton Annuler est affiché</param>
    Public Sub DblInitialiser(ByVal supportsCancellation As Boolean)
        Me.lbMessage.Text = My.Resources.WorkerInitMessage
        Me.pbAvancement.Style = ProgressBarStyle.Marquee
        Me.btCancel.Visible = supportsCancellation
        Me.btCancel.Enabled = supportsCancellation
    End Sub

    ''' <summary>
    ''' Afficher l'avancement : le message s'il y en a un, la valeur sur le maximum s'il est donné,
    ''' sinon une barre sans fin.
    ''' </summary>
    Public Sub DblNotifierAvancement(ByVal e As DblWorkerEventArgs)
        If Not String.IsNullOrEmpty(e.Message) Then Me.lbMessage.Text = e.Message
        If e.MaxValue > 0 Then
            Me.pbAvancement.Style = ProgressBarStyle.Continuous
            Me.pbAvancement.Maximum = e.MaxValue
            Me.pbAvancement.Value = Math.Max(0, Math.Min(e.CurrentValue, e.MaxValue))
        Else
            Me.pbAvancement.Style = ProgressBarStyle.Marquee
        End If
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btCancel.Click
        RaiseEvent DblCancelRequested(Me, EventArgs.Empty)
    End Sub

End Class

''' <summary>
''' Shows the de-dup pointage of a file in the hosted control dctl, with the command bar cmd for
''' accepting or cancelling edits. Initialisation either hides both and sets m_disabled when the
''' file has more than 50000 records, or binds dctl to the file and its reference file. Data events
''' from dctl set the view state, and the state decides whether cmd is enabled. Clicks on cmd are
''' forwarded to dctl, and settings calls are skipped while the view is disabled.
''' </summary>
Public Class DblDedupPointageView
    Inherits ui.DblView

    Private m_disabled As Boolean

    Public Sub New()
        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

    ''' <summary>
    ''' Returns False only when the reference file is missing. With 50001 records it still returns
    ''' True but stays disabled, while 50000 records take the normal branch.
    ''' </summary>
    Protected Overrides Function DblInitialiserInterne() As Boolean
        Dim ddb As DblDatafile

        ' Chargement du fichier De-Dup 
        If m_file.RecordCount > 50000 Then
            dctl.Visible = False
            cmd.Visible = False
            m_disabled = True
        Else
            ddb = m_file.DdpFichierRéférence
            If ddb Is Nothing Then
                Return False
            End If

            dctl.DblInitialiser(m_file, ddb)
            dctl.Visible = True
            cmd.Visible = True
            m_disabled = False
            ' Starting in Initial leaves cmd disabled until dctl reports a change.
            DblChangeState(ui.DblViewState.Initial)
        End If

        Return True
    End Function

    Protected Overrides Sub DblInitCommands()
    End Sub

    Public Overrides Sub DblRestoreSettings()
        If Not m_disabled Then
            dctl.DblRestoreSettings()
        End If
    End Sub

    Public Overrides Sub DblSaveSettings()
        If Not m_disabled Then
            dctl.DblSaveSettings(True)
        End If
    End Sub

    Protected Overrides Sub DblChangeState(ByVal state As ui.DblViewState)
        ' Accept and cancel are only usable after a change, because the saved and cancelled events
        ' return the view to Initial.
        cmd.Enabled = (state <> ui.DblViewState.Initial)
        MyBase.DblChangeState(state)
    End Sub

    Private Sub dctl_DblDataChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dctl.DblDataChanged
        DblChangeState(ui.DblViewState.Changed)
    End Sub

    Private Sub dctl_DblDataChangesCancelled(ByVal sender As Object, ByVal e As System.EventArgs) Handles dctl.DblDataChangesCancelled
        DblChangeState(ui.DblViewState.Initial)
    End Sub

    Private Sub dctl_DblDataChangesSaved(ByVal sender As Object, ByVal e As System.EventArgs) Handles dctl.DblDataChangesSaved
        DblChangeState(ui.DblViewState.Initial)

    End Sub

    Private Sub cmd_DblAcceptClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd.DblAcceptClicked
        dctl.DblSaveChanges()
    End Sub

    Private Sub cmd_DblCancelClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd.DblCancelClicked
        dctl.DblCancelChanges()
    End Sub
End Class

''' <summary>
''' Pairs the view type with a file, builds a new view on demand and takes its label from the
''' resources.
''' </summary>
Public Class DblDedupPointageViewDescr
    Inherits ui.DblViewDescr

    Public Sub New(ByVal file As DblDatafile)
        MyBase.New(GetType(DblDedupPointageView), file)
    End Sub

    Public Overrides Function CreateView() As ui.DblView
        Return New DblDedupPointageView()
    End Function

    Public Overrides ReadOnly Property Text() As String
        Get
            Return My.Resources.menu_DedupPointage
        End Get
    End Property
End Class

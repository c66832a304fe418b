' Provides a view over a data file that hands editing to the embedded control dctl and wires the
' command bar cmd to it. Initialization picks one of two modes from the file's record count: files
' that are too large hide both controls and put the view in the disabled state, while the rest
' initialize dctl with the file. Events from dctl drive the view state, moving to modified on
' edits and back to readonly once changes are saved or cancelled. The descriptor class pairs this
' view type with a file and gives its menu text.
Imports prisarex.ui


Public Class DblDedouPointageView
    Inherits prisarex.ui.DblView


    ''' <summary>
    ''' Set during initialization; keeps settings calls away from dctl when it was never
    ''' initialized.
    ''' </summary>
    Private m_disabled As Boolean
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Protected Overrides Function DblInitialiserInterne() As Boolean
        ' For example, 50001 records disables the view, while exactly 50000 still initializes
        ' dctl.
        If (m_file.RecordCount > 50000) Then
            cmd.Visible = False
            dctl.Visible = False
            m_disabled = True
            DblChangeState(DblViewState.disabled)
        Else
            dctl.DblInitialiser(m_file)
            dctl.Visible = True
            cmd.Visible = True
            m_disabled = False
        End If
        Return True
    End Function


    Protected Overrides Sub DblInitCommands()

    End Sub

    Public Overrides Sub DblRestoreSettings()
        If (Not m_disabled) Then
            dctl.DblRestoreSettings()

        End If
    End Sub
    Public Overrides Sub DblSaveSettings()
        If (Not m_disabled) Then
            dctl.DblSaveSettings(True)

        End If
    End Sub


    Protected Overrides Sub DblChangeState(ByVal state As DblViewState)
        ' The command bar stays usable in every state except disabled.
        cmd.Enabled = state <> DblViewState.disabled
        MyBase.DblChangeState(state)
    End Sub


    Private Sub dctl_DblDataChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dctl.DblDataChanged
        DblChangeState(DblViewState.modified)
    End Sub

    Private Sub dctl_DblDataChangesCancelled(ByVal sender As Object, ByVal e As System.EventArgs) Handles dctl.DblDataChangesCancelled
        ' Cancelling and saving both return the view to readonly.
        DblChangeState(DblViewState.readonly)
    End Sub

    Private Sub dctl_DblDataChangesSaved(ByVal sender As Object, ByVal e As System.EventArgs) Handles dctl.DblDataChangesSaved
        DblChangeState(DblViewState.readonly)
    End Sub

    Private Sub cmd_DblAcceptClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd.DblAcceptClicked
        dctl.DblSaveChanges()

    End Sub

    Private Sub cmd_DblCancelClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmd.DblCancelClicked
        dctl.DblCancelChanges()
    End Sub
End Class

Public Class DblDedouPointageViewDescr
    Inherits DblViewDescr

    Public Sub New(ByVal file As DblDatafile)
        MyBase.New(GetType(DblDedouPointageView), file)
    End Sub

    Public Overrides Function CreateView() As prisarex.ui.DblView
        Return New DblDedouPointageView()
    End Function

    ''' <summary>
    ''' Menu label comes from the application's resources.
    ''' </summary>
    Public Overrides ReadOnly Property Text() As String
        Get
            Return My.Resources.Resources.menu_DedouPointage
        End Get
    End Property

End Class

''' <summary>
''' Collects the dedup settings and launches the deduplication in the background. Accepting reads
''' the scores and the performance index, then runs a DblDedouTraitementWorker asynchronously. When
''' that finishes without cancellation, the pointage view opens in place of the file's other views.
''' </summary>
Public Class DblDedouTraitementView

    Protected Overrides Function DblInitialiserInterne() As Boolean
        DblDedupTraitementView.DblInitialiserScoreConfig(scc, m_file)
        fsel.DblInitialiser(m_file, m_file.DdblFields)

        Return True
    End Function

    Protected Overrides Function DblAcceptInternal() As Boolean

        Dim sc1 As Integer = scc.DblValue1
        Dim perfidx As Integer

        ' A hidden first score becomes 0.
        If Not scc.DblValue1Visible Then sc1 = 0

        Dim sc2 As Integer = scc.DblValue2

        ' The project's performance index is used unless the execution parameters are shown.
        If Me.scc.DblAfficherParamExec Then
            perfidx = scc.DblPerfIndex
        Else
            perfidx = m_prj.Param.PerfIndex
        End If

        Dim tw As New DblDedouTraitementWorker(m_file, fsel.DblSelectedFields, sc1, sc2, perfidx, scc.DblConfig)

        DblExécuterTraitementAsync(tw)

        Return False
    End Function

    Protected Overrides Sub DblRunAfterAsyncExec(ByVal canceled As Boolean)
        If Not canceled Then
            Dim dv As New DblDedouPointageViewDescr(m_file)

            DblOpenView(dv, ui.DblViewOpenMode.FermerVuesDuFichier)

        End If

        MyBase.DblRunAfterAsyncExec(canceled)
    End Sub

End Class

Public Class DblDedouTraitementViewDescr
    Inherits ui.DblViewDescr
    Public Sub New(ByVal file As DblDatafile)
        MyBase.New(GetType(DblDedouTraitementView), file)
    End Sub
    Public Overrides ReadOnly Property Text() As String
        Get
            ' The menu label switches to the _re variant once DdblDate is no longer NullDate.
            If File.DdblDate = trig.TDateTime.NullDate Then Return My.Resources.menu_DedouTraitement
            Return My.Resources.menu_DedouTraitement_re
        End Get
    End Property

End Class

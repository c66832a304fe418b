Public Class DblProjetConfigView
    Protected m_prj As DblProjet
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Sub DblInitialiser(ByVal prj As DblProjet)
        Dim pr As DblProjetParam
        m_prj = prj
        pr = m_prj.Param
        cfg.DblValue1 = pr.Score1
        cfg.DblValue1Visible = My.Settings.ddblEnableScoreFilter
        cfg.DblValue2 = pr.Score2
        cfg.DblPerfIndex = pr.PerfIndex
        pr = Nothing
    End Sub
    ''' <summary>
    ''' Writes the control values back into m_prj.Param and saves them. DblInitialiser must have run
    ''' first, or m_prj is Nothing.
    ''' </summary>
    Sub DblUpdate()
        Dim pr As DblProjetParam
        pr = m_prj.Param
        pr.Score1 = cfg.DblValue1
        pr.Score2 = cfg.DblValue2
        pr.PerfIndex = cfg.DblPerfIndex
        pr = Nothing
        m_prj.Param.Enregistrer()
    End Sub
End Class

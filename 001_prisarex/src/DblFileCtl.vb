Imports trig
Imports prisarex.ui

Public Class DblFileCtl

    Dim m_file As prisarex.DblDatafile

    Public Sub New()

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

    End Sub

    ''' <summary>
    ''' Renseigne les valeurs des TextBox d'infos sur un enregistrement fichier donné.
    ''' </summary>
    Public Sub DblInitialiser(ByVal file As prisarex.DblDatafile)

        m_file = file
        ' Reads m_file, so it must be assigned first; a Nothing file fails here before any tab is
        ' initialised.
        DblViewData.InitControlsFromRecord(Me, m_file.Record)

        struct.DblInitialiser(file)

        ' All three stats tabs get the same project, file and open mode.
        stcorr.DblInitialiser(file.Projet, file, DblViewOpenMode.NewPersit)
        stddbl.DblInitialiser(file.Projet, file, DblViewOpenMode.NewPersit)
        stdedup.DblInitialiser(file.Projet, file, DblViewOpenMode.NewPersit)

    End Sub

End Class

' Background worker that runs a deduplication with the parameters chosen in the view. Execute
' first runs the matcher and stops if it was cancelled. It then turns cancellation off before
' saving the pairs and recording the run's settings on the file.
Option Explicit On 
Option Strict On

Imports trig.ui
Imports trig.winui
Imports trig.dialogs
Imports trig.aide


Public Class DblDedupTraitementWorker
    Inherits DblWorker

    Private m_file As DblDatafile
    Private m_fields As DblFieldId()
    Private m_refile As DblDatafile
    Private m_sc1 As Integer
    Private m_sc2 As Integer
    Private m_perfidx As Integer
    Private m_cfgid As String
    Private m_proj As DblProjet

    Public Sub New(ByVal file As DblDatafile, ByVal fields As DblFieldId(), ByVal refile As DblDatafile, _
                   ByVal sc1 As Integer, ByVal sc2 As Integer, ByVal perfidx As Integer, ByVal cfgid As String)
        MyBase.New(True)
        m_file = file
        m_fields = fields
        m_refile = refile
        m_sc1 = sc1
        m_sc2 = sc2
        m_perfidx = perfidx
        m_cfgid = cfgid
        m_proj = file.Projet
    End Sub

    Public Overrides Sub Execute(ByVal wh As DblWorkerHelper)
        Dim dma As DblDedupMatcher = DblDedupMatcher.RechercherDoublons(m_file, m_fields, m_refile, m_sc1, m_sc2, m_perfidx, m_cfgid, wh)
        If dma Is Nothing Then Return

        ' From here on the run cannot be cancelled, so the dedup tables and the file's stored
        ' settings are written together. If cancel support cannot be withdrawn, nothing is saved.
        If Not SetSupportsCancel(False) Then Return

        dma.EnregistrerAssociations()
        m_file.DedupEnregistrer(m_refile, m_fields, m_sc1, m_sc2)
    End Sub
End Class

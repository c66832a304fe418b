''' <summary>
''' Background job that finds the file's duplicates, saves them, and records the settings used on
''' the file.
''' </summary>
Public Class DblDedouTraitementWorker
    Inherits DblWorker

    Private m_file As DblDatafile
    Private m_fields() As DblFieldId
    Private m_sc1, m_sc2 As Integer
    Private m_perfidx As Integer
    Private m_cfgid As String

    Public Sub New(ByVal file As DblDatafile, ByVal fields() As DblFieldId, ByVal sc1 As Integer, ByVal sc2 As Integer, ByVal perfidx As Integer, ByVal cfgid As String)
        MyBase.New(True)
        m_file = file
        m_fields = fields
        m_sc1 = sc1
        m_sc2 = sc2
        m_perfidx = perfidx
        m_cfgid = cfgid
    End Sub

    Public Overrides Sub Execute(ByVal wh As DblWorkerHelper)

        Dim dd As DblDedouMatcher = DblDedouMatcher.RechercherDoublons(m_file, m_fields, m_sc1, m_sc2, m_perfidx, m_cfgid, wh)

        ' Nothing means the search was cancelled.
        If dd Is Nothing Then Return
        ' Cancellation is switched off before anything is written, and a False result stops the
        ' job here.
        If Not SetSupportsCancel(False) Then Return

        dd.EnregistrerDoublons()
        m_file.DdblEnregistrer(m_fields, m_sc1, m_sc2, m_perfidx, m_cfgid)

    End Sub

End Class

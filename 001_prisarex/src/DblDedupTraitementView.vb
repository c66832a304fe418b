' Dialog view for starting a deduplication of the current file against another file of the
' project. It fills the reference-file list, the score/performance controls and the field
' selector. On accept it asks for confirmation and starts a DblDedupTraitementWorker
' asynchronously. When the run ends without cancellation, it opens the pointage view for the same
' file.
Option Explicit On 
Option Strict On

Imports trig.ui
Imports trig.winui
Imports trig.dialogs
Imports trig.aide
Imports prisarex.ui

Public Class DblDedupTraitementView
#Region "Constructeur"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Before the file's first dedup run (null DdblDate) the project's default scores are shown,
    ''' otherwise the scores of the last run. A negative stored performance index means none was
    ''' saved. It becomes 4 above 50000 records, else the project default. The execution parameters
    ''' are visible when the setting asks for them or the license is unlimited (0) or allows more
    ''' than 50000 records.
    ''' </summary>
    Friend Shared Sub DblInitialiserScoreConfig(ByVal scc As DblScoreConfigCtl, ByVal file As DblDatafile)
        Dim proj As DblProjet = file.Projet

        If file.DdblDate = trig.TDateTime.NullDate Then
            scc.DblValue1 = proj.Param.Score1
            scc.DblValue2 = proj.Param.Score2
        Else
            scc.DblValue1 = file.DdblScore1
            scc.DblValue2 = file.DdblScore2
        End If

        Dim perfIdx As Integer = file.DdblPerfIndex
        If perfIdx < 0 Then
            If file.RecordCount > 50000 Then
                perfIdx = 4
            Else
                perfIdx = proj.Param.PerfIndex
            End If
        End If

        scc.DblPerfIndex = perfIdx
        scc.DblInitConfig(file.Projet.Ctrl, file.DdblConfigId)
        scc.DblAfficherParamExec = My.Settings.ddblShowPerfIndex _
                OrElse (DblLicense.Current.MaxRecords = 0) _
                OrElse (DblLicense.Current.MaxRecords > 50000)
    End Sub

    Protected Overrides Function DblInitialiserInterne() As Boolean
        ' A reference file must be another file, so at least two are needed.
        If m_prj.Fichiers.Count <= 1 Then
            trig.windows.TMsgbox.Warn(My.Resources.Resources.DedupTraitementUnSeulFichier)
            Return False
        End If

        Dim f As DblDatafile

        'initialisation de la liste des fichiers de reference
        Dim files As New List(Of DblDatafile)
        Dim ref As DblDatafile = m_file.DdpFichierRéférence
        Dim refok As Boolean = False

        For Each f In m_prj.Fichiers
            If f Is m_file Then Continue For
            files.Add(f)
            ' refok only says the list is not empty, not that ref is in it.
            refok = True
        Next

        cbDdpFile.DataSource = files
        If refok Then cbDdpFile.SelectedItem = ref
        ' Falls back to the first candidate when the stored reference cannot be selected.
        If cbDdpFile.SelectedItem Is Nothing AndAlso cbDdpFile.Items.Count > 0 Then cbDdpFile.SelectedIndex = 0

        DblInitialiserScoreConfig(scc, m_file)
        fsel.DblInitialiser(m_file, m_file.DedupFields)

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Returns False on every path, even after the worker starts. The result of the run is handled
    ''' in DblRunAfterAsyncExec.
    ''' </summary>
    Private Function DblValiderDeduplication() As Boolean
        Dim fileRef As DblDatafile = DirectCast(cbDdpFile.SelectedItem, DblDatafile)
        If fileRef Is Nothing Then
            MessageBox.Show(My.Resources.Resources.DedupTraitementUnSeulFichier, _
                            "Prisarex", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Warning)
            Return False
        End If

        'validation de la confirmation de déduplication
        Dim msg As String = String.Format(My.Resources.Resources.DedupTraitementConf, _
                                          m_file.Nom, _
                                          fileRef.Nom)
        Dim res As DialogResult = _
                MessageBox.Show(msg, _
                                "Prisarex", _
                                MessageBoxButtons.YesNo, _
                                MessageBoxIcon.Question)
        If (res = Windows.Forms.DialogResult.No) Then Return False

        Dim sc1 As Integer = scc.DblValue1
        ' A hidden first score means no minimum score is applied.
        If Not scc.DblValue1Visible Then sc1 = 0
        Dim sc2 As Integer = scc.DblValue2

        Dim perfidx As Integer
        ' The performance index the user sees is used only when that control is shown, otherwise
        ' the project default.
        If scc.DblAfficherParamExec Then
            perfidx = scc.DblPerfIndex
        Else
            perfidx = m_prj.Param.PerfIndex
        End If

        Dim w As New DblDedupTraitementWorker(m_file, fsel.DblSelectedFields, fileRef, sc1, sc2, perfidx, scc.DblConfig)
        DblExécuterTraitementAsync(w)

        Return False
    End Function

    Protected Overrides Function DblAcceptInternal() As Boolean
        Return DblValiderDeduplication()
    End Function

    Protected Overrides Sub DblRunAfterAsyncExec(ByVal canceled As Boolean)
        If Not canceled Then
            ' After a completed run the user moves straight on to reviewing the stored pairs.
            Dim d As New DblDedupPointageViewDescr(m_file)
            DblOpenView(d, DblViewOpenMode.AddNew)
        End If
        MyBase.DblRunAfterAsyncExec(canceled)
    End Sub
End Class

Public Class DblDedupTraitementViewDescr
    Inherits DblViewDescr

    Public Sub New(ByVal file As DblDatafile)
        MyBase.New(GetType(DblDedupTraitementView), file)
    End Sub

    Public Overrides ReadOnly Property Text() As String
        Get
            ' The menu text differs for a first run and a repeat run, based on DedupDate.
            If File.DedupDate = trig.TDateTime.NullDate Then
                Return My.Resources.Resources.menu_DedupTraitement
            Else
                Return My.Resources.Resources.menu_DedupTraitement_re
            End If
        End Get
    End Property
End Class

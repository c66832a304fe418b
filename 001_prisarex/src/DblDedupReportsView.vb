''' <summary>
''' Report screen for deduplication results, with a descriptor class that creates it. Initialization
''' needs a reference file and offers group filtering only up to 50000 records. Building a report
''' checks writability, the export limit and the file type before it creates a
''' `DblDedupReportsWorker` and runs it asynchronously. The record filter and sort order persist in
''' the file settings under the "ddp.rpt" prefix.
''' </summary>
Public Class DblDedupReportsView
    Inherits DblReportsBaseView

    Private m_indcount As Integer = -1

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Function DblInitReport() As Boolean
        ' Without a reference file the report cannot be initialized.
        If m_file.DdpFichierRéférence Is Nothing Then Return False
        DblInitialiserPath(My.Resources.ddp_report_filenameTemplate)
        ' Same 50000 threshold as the file-type check below.
        recflt.DblEnableGroups = m_file.RecordCount <= 50000
        Return True
    End Function

    ''' <summary>
    ''' Overridable factory so derived views can supply another worker; it receives both the scanned
    ''' file and its reference file.
    ''' </summary>
    Protected Overridable Function DblCreateWorker(ByVal targetFile As String, ByVal rf As DblDedupRecFilter, ByVal so As DblDedupSortOrder, ByVal fusionnerCedex As Boolean) As prisarex.DblWorker
        Return New DblDedupReportsWorker(m_file, m_file.DdpFichierRéférence, targetFile, rf, so, fusionnerCedex)
    End Function

    ''' <summary>
    ''' Example: 60000 records with "out.xlsx" is rejected with a warning showing the count.
    ''' "OUT.CSV" passes because the extension is lowercased.
    ''' </summary>
    Protected Function DblCheckTargetFileType(ByVal targetFile As String) As Boolean
        Dim c As Long, ext As String
        c = m_file.RecordCount

        ' jusqu'à une certaine limite, on peut envoyer
        ' un fichier Excel.
        If c <= 50000 Then Return True

        ' on s'attend à un fichier xml, csv ou txt.
        ext = System.IO.Path.GetExtension(targetFile).ToLower
        If ext = ".xml" OrElse ext = ".csv" OrElse ext = ".txt" Then Return True

        trig.windows.TMsgbox.Warn(My.Resources.DedupReportInvFileType, c)
        Return False
    End Function

    Protected Overrides Function DblBuildReport(ByVal targetFile As String) As Boolean
        ' vérifier disponibilité pour écriture
        If Not DblCheckTargetFileWritable(targetFile) Then Return False
        If Not DblShowExportLimitWarning() Then Return False
        If Not DblCheckTargetFileType(targetFile) Then Return False

        ' créer un travailleur pour exécuter le rapport
        Dim rf As DblDedupRecFilter
        Dim so As DblDedupSortOrder
        Dim t As DblWorker

        ' forcer le tri par nom pour les fichiers
        rf = recflt.DblValue
        ' The two whole-file filters always sort by name; other filters use the order chosen in
        ' the control.
        Select Case rf
            Case DblDedupRecFilter.FichierDdbl, _
                 DblDedupRecFilter.FichierDoublons
                so = DblDedupSortOrder.Name
            Case Else
                so = recflt.DblSortOrder
        End Select
        t = DblCreateWorker(targetFile, rf, so, DblCedexMerge)

        ' exécuter le travailleur
        m_outputFile = targetFile
        DblExécuterTraitementAsync(t)

        ' Ne pas ouvrir le fichier avec le visualisateur externe
        ' --> au moins pour l'instant
        Return False
    End Function

    Default Protected Overloads Overrides ReadOnly Property DblSettingsKey(ByVal k As String, ByVal pre As String) As String
        Get
            ' `pre` is ignored, so every key of this view gets the "ddp.rpt" prefix.
            Return MyBase.DblSettingsKey(k, "ddp.rpt")
        End Get
    End Property

    Public Overrides Sub DblRestoreSettings()
        ' Defaults apply when no value is stored; the stored integers are converted back to the
        ' enums.
        Dim v As DblDedupRecFilter = DblDedupRecFilter.FichierDdbl
        Dim t As DblDedupSortOrder = DblDedupSortOrder.Name

        v = m_file.Settings.GetInteger(DblSettingsKey("rec_filter"), v)
        recflt.DblValue = v
        t = m_file.Settings.GetInteger(DblSettingsKey("sort_order"), t)
        recflt.DblSortOrder = t
        MyBase.DblRestoreSettings()
    End Sub

    Public Overrides Sub DblSaveSettings()
        Dim s As DblSettings = m_file.Settings
        s.Set(DblSettingsKey("rec_filter"), CInt(recflt.DblValue))
        s.Set(DblSettingsKey("sort_order"), CInt(recflt.DblSortOrder))
        s = Nothing
        MyBase.DblSaveSettings()
    End Sub
End Class

''' <summary>
''' Links the view type to a data file and supplies its menu text; `CreateView` returns a fresh view
''' each time.
''' </summary>
Public Class DblDedupReportsViewDescr
    Inherits prisarex.ui.DblViewDescr

    Public Sub New(ByVal f As prisarex.DblDatafile)
        MyBase.New(GetType(DblDedupReportsView), f)
    End Sub

    Public Overrides Function CreateView() As prisarex.ui.DblView
        Return New DblDedupReportsView
    End Function

    Public Overrides ReadOnly Property Text() As String
        Get
            Return My.Resources.menu_DedupReports
        End Get
    End Property
End Class

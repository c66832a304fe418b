' Configures and launches the corrections report export. It preselects a template path and prompt
' text, then builds the field selection from the column-panel options. The report itself is built
' by an asynchronous worker. Settings keys always use the "cor" prefix, whatever prefix the caller
' passes.
Imports prisarex.ui
Imports trig

Public Class DblCorrectionReportsView
    Inherits DblReportsBaseView

    Private m_defpath As String

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Protected Overrides Function DblInitReport() As Boolean
        fsel.FsCurrentFile = DblFormaterPath(My.Resources.cor_report_tmpl)
        fsel.Text = My.Resources.cor_report_fprompt
        Return True
    End Function

    Default Protected Overrides ReadOnly Property DblSettingsKey(ByVal k As String, ByVal pre As String) As String
        Get
            Return MyBase.DblSettingsKey(k, "cor")
        End Get
    End Property

    Protected Overrides Function DblBuildReport(ByVal targetFile As String) As Boolean
        ' Stops before any work if the target cannot be written or the export-limit warning is
        ' declined.
        If Not DblCheckTargetFileWritable(targetFile) Then
            Return False
        End If

        If Not DblShowExportLimitWarning() Then
            Return False
        End If

        ' options starts at the enum's zero value, and each checked option adds its flag; with
        ' both options checked, the worker receives withC Or withInit.
        Dim options As DblFieldsSelection

        If pcols.DblInclureDonnéesCorrigées Then
            options = options Or DblFieldsSelection.withC
        End If

        If pcols.DblInclureDonnéesInit Then
            options = options Or DblFieldsSelection.withInit
        End If

        Dim merge As Boolean = DblCedexMerge
        Dim w As DblWorker
        w = DblCorrectionReportsWorker.CréerWorkerReportCorrections(m_file, targetFile, options, merge)
        m_outputFile = targetFile
        DblExécuterTraitementAsync(w)
        ' Returns False even after the worker is started; the target path is kept in m_outputFile
        ' for the asynchronous run.
        Return False
    End Function
End Class

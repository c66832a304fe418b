' Builds the corrections report on a worker. Records are read with the requested column selection
' and wrapped in a DataView, and town and Cedex columns are merged when requested. The result is
' written through an XSLT template to the target file. Instances come only from the shared
' factory, which stores the file, target, selection and merge flag in fields that Execute then
' uses.
Imports trig
Imports trig.sql
Imports prisarex.ui
Imports System.Xml.Xsl


Public Class DblCorrectionReportsWorker
    Inherits DblWorker

    Private m_file As DblDatafile
    Private m_target As String
    Private m_cols As DblFieldsSelection
    Private m_mcedex As Boolean

    Public Shared Function CréerWorkerReportCorrections(ByVal file As DblDatafile, ByVal target As String, ByVal cols As DblFieldsSelection, ByVal fusionnerCedex As Boolean) As DblCorrectionReportsWorker
        Dim c As New DblCorrectionReportsWorker
        c.m_file = file
        c.m_target = target
        c.m_cols = cols
        c.m_mcedex = fusionnerCedex
        Return c
    End Function

    Private Sub New()
    End Sub

    Public Overrides Sub Execute(ByVal wh As DblWorkerHelper)
        ' The helper argument is not used, so this run reports no progress and checks no
        ' cancellation.
        GénérerReportCorrections()
    End Sub

    Private Sub GénérerReportCorrections()
        Dim fields As New List(Of DblReportField)
        Dim args As XsltArgumentList
        Dim dvreport As DataView
        Dim rd As DblReportData
        Dim dt As TDataTable

        dt = m_file.LireEnregistrements(True, m_cols)
        dvreport = New DataView(dt)
        fields = DblReportField.GetReportFieldsFromFile(m_file, m_cols)

        If m_mcedex Then
            ' Merging acts on the view and field list before they are wrapped in report data, so
            ' the report sees the merged columns.
            DblReportField.FusionnerVilleCedex(dvreport, fields)
        End If

        ' Output is capped at the current license's ExportMaxRecords.
        rd = New DblReportData(m_file, fields, False, DblLicense.Current.ExportMaxRecords, dvreport)
        args = DblReportsWriter.PrepareProjectArgList(m_file.Projet)
        DblReportsWriter.WriteRecordsToFile(rd, m_target, "prisarex.DblCorrectionReport1.xslt", args)
    End Sub
End Class

Public Class DblDedupReportsWorker
    Inherits DblWorker

    Protected m_file, m_refile As DblDatafile
    Protected m_target As String
    Protected m_flt As DblDedupRecFilter
    Protected m_sort As DblDedupSortOrder
    Protected m_grp As Boolean
    Protected m_mcedex As Boolean

    Public Sub New(ByVal file As DblDatafile, ByVal refile As DblDatafile, ByVal target As String, ByVal flt As DblDedupRecFilter, ByVal sort As DblDedupSortOrder, ByVal fusionnerCedex As Boolean)
        m_file = file
        m_refile = refile
        m_target = target
        m_flt = flt
        m_sort = sort
        ' Output is grouped unless the filter has the FichierDdbl or FichierDoublons bit set.
        m_grp = (0 = (CInt(flt) And (DblDedupRecFilter.FichierDdbl Or DblDedupRecFilter.FichierDoublons)))
        m_mcedex = fusionnerCedex
    End Sub

    Protected Overridable ReadOnly Property TransformId() As String
        Get
            Return "prisarex.DblDedupReport1.xslt"
        End Get
    End Property

    Protected Overridable Function CreateView() As System.Data.DataView
        Dim dedwr As New DblDedupPointageWorker(m_file, m_refile)
        Dim flt As New DblDedupFilter(m_flt, m_sort)
        Return dedwr.CreateView(flt)
    End Function

    Protected Overridable Function CreateReaderCommand() As String
        Dim sb As New System.Text.StringBuilder
        ' Only the two file filters build SQL. Any other filter returns an empty string, and
        ' Execute never asks for it in that case.
        Select Case m_flt
            Case DblDedupRecFilter.FichierDdbl
                ' les enregistrements qui n'ont pas été considérés
                ' comme doublons dans le pointage
                sb.AppendFormat("select b.*, null as id_ref, null as rstate, null as score_ref from {0} as b", m_file.Table)
                sb.Append(" where not exists (")
                ' A record is left out as soon as one of its dedup rows is deleted (a duplicate).
                sb.AppendFormat("select null from {0} as d where (b.id = d.id) and (d.rstate = {1})", m_file.TableDedup, CInt(DblDedupRecState.Delete))
                sb.Append(")")

            Case DblDedupRecFilter.FichierDoublons
                ' jointure pour obtenir les données du fichier de référence
                ' colonnes du fichier scrutiné
                sb.Append("select b.*, d.id_ref, d.rstate, d.score_ref")
                ' colonnes du fichier de référence
                Dim f As DblField
                For Each f In m_refile.Champs
                    ' The _ref suffix must match the field names GetReportFields adds for this
                    ' filter.
                    sb.AppendFormat(", dd.{0} as {0}{1}", f.ColumnName, "_ref")
                Next

                ' première table
                sb.AppendFormat(" from ({0} as b ", m_file.Table)
                ' seconde table
                sb.AppendFormat(" inner join {0} as d on (b.id = d.id))", m_file.TableDedup)
                ' fichier de référence
                sb.AppendFormat(" inner join {0} as dd on (d.id_ref = dd.id)", m_refile.Table)

                ' condition
                sb.AppendFormat(" where (d.rstate = {0})", CInt(DblDedupRecState.Delete))
        End Select
        Return sb.ToString
    End Function

    Protected Function GetReportFields() As System.Collections.Generic.List(Of DblReportField)
        Dim fields As New System.Collections.Generic.List(Of prisarex.DblReportField)
        Dim f, rf As DblField

        ' Group columns come first, so field order differs between grouped and flat reports.
        If m_grp Then
            fields.Add(New DblReportField(DblDedupPointageWorkerBase.StaticSortOrder))
            fields.Add(New prisarex.DblReportField("rtype"))
            fields.Add(New prisarex.DblReportField("rstate"))
        End If

        ' sauter les champs de dédup si on est en fichier dédupliqué
        If m_flt <> DblDedupRecFilter.FichierDdbl Then
            ' ajouter le lien entre le fichier scrutiné et le fichier de réf
            fields.Add(New prisarex.DblReportField("id_ref"))
            fields.Add(New prisarex.DblReportField("score_ref"))
        End If

        ' laisser tout apparaître dans les champs
        ' les données de dédup seront ajoutées avec CreateView
        fields.AddRange(prisarex.DblReportField.GetReportFieldsFromFile(m_file, prisarex.DblFieldsSelection.All))

        If m_flt = DblDedupRecFilter.FichierDoublons Then
            ' c'est juste le fichier doublons 
            ' qui ajoute les données du fichier de réf
            ' pour ne pas confondre les doublons scrutiné/ref de même nom
            For Each f In m_refile.Champs
                ' le suffixe est _ref
                fields.Add(New prisarex.DblReportField(String.Format("{0}{1}", f.ColumnName, "_ref"), f))
            Next
        ElseIf m_flt <> DblDedupRecFilter.FichierDdbl AndAlso m_refile IsNot Nothing AndAlso m_refile IsNot m_file Then
            ' il faut sauter les colonnes déjà mises
            For Each f In m_refile.Champs
                ' A FieldId of 0 counts as no match, so such a reference field is always added
                ' with the _ref suffix.
                If f.FieldId <> DblFieldId.Undefined Then
                    rf = m_file.ChampId(f.FieldId)
                Else
                    rf = Nothing
                End If
                ' ajouter le champ seulement
                ' s'il ne va pas venir avec la partie scrutiné
                If rf Is Nothing Then
                    fields.Add(New prisarex.DblReportField(String.Format("{0}{1}", f.ColumnName, "_ref"), f))
                End If
            Next
        End If

        Return fields
    End Function

    Public Overrides Sub Execute(ByVal wh As prisarex.DblWorkerHelper)
        Dim fields As System.Collections.Generic.List(Of prisarex.DblReportField)
        Dim dt As prisarex.DblReportData
        Dim xa As System.Xml.Xsl.XsltArgumentList

        fields = GetReportFields()

        ' Group filters read from the view built by DblDedupPointageWorker. Only this path can
        ' merge the Cedex city.
        If m_flt <> DblDedupRecFilter.FichierDdbl AndAlso m_flt <> DblDedupRecFilter.FichierDoublons Then
            Dim dv As System.Data.DataView = CreateView()
            If m_mcedex Then
                DblReportField.FusionnerVilleCedex(dv, fields)
            End If
            ' The number of exported records is capped by ExportMaxRecords of the current license.
            dt = New DblReportData(m_file, fields, m_grp, prisarex.DblLicense.Current.ExportMaxRecords, dv)
        Else
            Dim selcmd As String = CreateReaderCommand()
            dt = New DblReportData(m_file, fields, m_grp, prisarex.DblLicense.Current.ExportMaxRecords, selcmd)
        End If

        xa = DblReportsWriter.PrepareProjectArgList(m_file.Projet)

        xa.AddParam("GroupSequenceField", String.Empty, DblDedupPointageWorkerBase.StaticSortOrder)
        xa.AddParam("RecordTypeField", String.Empty, "rtype")
        ' The stylesheet receives the flag as the string "1" or "0".
        If m_grp Then xa.AddParam("Grouped", String.Empty, "1") Else xa.AddParam("Grouped", String.Empty, "0")

        DblReportsWriter.WriteRecordsToFile(dt, m_target, TransformId, xa)
    End Sub
End Class

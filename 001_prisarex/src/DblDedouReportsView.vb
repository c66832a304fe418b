''' <summary>
''' Produces reports over the result of deduplicating one file against itself. The view sets the
''' output path and creates a DblDedouReportsWorker for the chosen filter and sort, and the
''' descriptor registers that view and its menu text. The worker passes the same file twice to its
''' base class and supplies the XSLT resource name, the data view, and the SQL that reads the
''' records.
''' </summary>
Public Class DblDedouReportsView

    Protected Overrides Function DblInitReport() As Boolean

        DblInitialiserPath(My.Resources.ddbl_report_filenameTemplate)
        ' Grouping is offered only up to 50000 records, so a file of 60000 records gets it
        ' disabled.
        recflt.DblEnableGroups = m_file.RecordCount <= 50000

        Return True
    End Function

    Protected Overrides Function DblCreateWorker(ByVal targetFile As String, ByVal rf As DblDedupRecFilter, ByVal so As DblDedupSortOrder, ByVal fusionnerCedex As Boolean) As DblWorker
        Return New DblDedouReportsWorker(m_file, targetFile, rf, so, fusionnerCedex)
    End Function

    Default Protected Overrides ReadOnly Property DblSettingsKey(ByVal k As String, ByVal pre As String) As String
        Get
            ' The pre argument is ignored, and every key of this view gets the ddbl.rpt prefix.
            Return MyBase.DblSettingsKey(k, "ddbl.rpt")
        End Get
    End Property
End Class

Public Class DblDedouReportsViewDescr
    Inherits prisarex.ui.DblViewDescr
    Public Sub New(ByVal file As DblDatafile)
        MyBase.New(GetType(DblDedouReportsView), file)
    End Sub

    Public Overrides Function CreateView() As ui.DblView
        Return New DblDedouReportsView
    End Function

    Public Overrides ReadOnly Property Text() As String
        Get
            Return My.Resources.menu_DedouReports
        End Get
    End Property
End Class

Public Class DblDedouReportsWorker
    Inherits DblDedupReportsWorker

    Public Sub New(ByVal file As DblDatafile, ByVal target As String, ByVal flt As DblDedupRecFilter, ByVal sort As DblDedupSortOrder, ByVal fusionnerCedex As Boolean)
        MyBase.New(file, file, target, flt, sort, fusionnerCedex)
    End Sub

    Protected Overrides ReadOnly Property TransformId() As String
        Get
            Return "prisarex.DblDedouReport1.xslt"
        End Get
    End Property

    Protected Overrides Function CreateView() As System.Data.DataView
        Dim pw As New DblDedouPointageWorker(m_file)
        ' Rows come from the pointage worker's view, built with the same filter and sort as the
        ' report.
        Return pw.CreateView(New DblDedupFilter(m_flt, m_sort), True)
    End Function

    Protected Overrides Function CreateReaderCommand() As String

        Dim s As New Text.StringBuilder

        ' Any filter other than the two handled here leaves the command empty.
        Select Case m_flt
            Case DblDedupRecFilter.FichierDdbl
                ' FichierDdbl is the deduplicated file: every record except pointed details, so
                ' referents and unpointed details remain. The null columns match the id_ref,
                ' rstate and score_ref of the other branch.
                s.AppendFormat("select b.*, null as id_ref, null as rstate, null as score_ref from {0} as b", m_file.Table)

                s.Append(" where not exists (")
                s.AppendFormat("select null from {0} as d where (b.id = d.id) and (d.rstate = {1}) and (d.rtype = {2})", m_file.TableDdbl, CInt(DblDedupRecState.Pointe), CInt(DblDedupRecType.Detail))
                s.Append(")")

            Case DblDedupRecFilter.FichierDoublons

                ' pour ne charger que les enregistrements de type detail pointés
                s.AppendFormat("select b.*, d.id_ref, d.rstate, d.score_ref")

                ' on ajoute une copie de chaque champs, suffixée par _ref avec les valeurs de l'enregistrement de reference
                For Each fd As DblField In m_file.Champs
                    ' Each field is repeated from the referent record; for example, a column nom
                    ' yields dd.nom as nom_ref.
                    s.AppendFormat(", dd.{0} as {0}{1}", fd.ColumnName, "_ref")
                Next

                s.AppendFormat(" from ({0} as b ", m_file.Table)
                s.AppendFormat(" inner join {0} as d on (b.id = d.id))", m_file.TableDdbl)

                ' A second join back to the base table on id_ref supplies the referent's values
                ' for the _ref columns.
                s.AppendFormat(" inner join {0} as dd on (d.id_ref = dd.id)", m_file.Table)

                s.AppendFormat(" where (d.rstate = {0}) and (d.rtype = {1})", CInt(DblDedupRecState.Pointe), CInt(DblDedupRecType.Detail))

        End Select

        Return s.ToString

    End Function


End Class

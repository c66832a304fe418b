' Compares initial and current counts of deduplication records and groups marked deleted ("found")
' or undetermined. DblInitStats picks the current table and builds a derived initial source.
' DblInitStatsDedup then runs once for records and once for groups, reading both sources through
' the overridable DblLireStatsDedup. Each run adds one header row with its children, in difference
' mode.
Imports trig

''' <summary> Vue affichant les statistiques sur la table des décisions doubles. </summary>
Partial Public Class DblFileStatsDedupView
        Inherits DblFileStatsCtl


        ''' <summary> Initialise la grille. </summary>
        Protected Overrides Sub DblInitStats()
            ' The columns are relabelled because Value1 holds the initial count, Value2 the
            ' current count and the last column their difference.
            dgcAuto.HeaderText = "Initial"
            dgcUser.HeaderText = "Courant"
            dgcTotal.HeaderText = "Différence"
            ' recherche de la table initiale
            Dim tc, tinit As String
            If m_file.DedupDate <> TDateTime.NullDate Then
                tc = m_file.TableDedup
                ' False leaves rtype out of the derived source, since this class's query filters
                ' only on rstate.
                tinit = DblPrépareSourceDdblInit(tc, m_file.TableDedupC1, False)
            Else
                tc = String.Empty
                tinit = String.Empty
            End If

            ' récupère les informations sur les enregistrements
            DblInitStatsDedup(tc, tinit, False, My.Resources.file_stat_ddbl_rec)
            DblInitStatsDedup(tc, tinit, True, My.Resources.file_stat_ddbl_grp)
        End Sub


        ''' <summary> Initialise les stats sur l'unicité. </summary>
        Protected Sub DblInitStatsDedup(ByVal tblc As String, ByVal tblinit As String, ByVal grp As Boolean, ByVal htext As String)
            Dim lf As New List(Of DblFileStatsCtl.Stat)
            ' lit l'état courant des stats
            Dim drc, drinit As TDataRecord
            ' An empty current table name means no deduplication date is set, so nothing is
            ' queried and every count below is zero.
            If Not String.IsNullOrEmpty(tblc) Then
                drc = DblLireStatsDedup(tblc, grp)
                drinit = DblLireStatsDedup(tblinit, grp)
            Else
                drc = Nothing
                drinit = Nothing
            End If

            ' trouvés
            If drc Is Nothing Then
                lf.Add(New DblFileStatsCtl.Stat(My.Resources.file_stat_found, 0, 0))
                ' indéterminés
                lf.Add(New DblFileStatsCtl.Stat(My.Resources.file_stat_undet, 0, 0))
                If Not grp Then
                    ' non-trouvé
                    lf.Add(New DblFileStatsCtl.Stat(My.Resources.file_stat_nf, 0, 0))
                End If
            Else
                lf.Add(New DblFileStatsCtl.Stat(My.Resources.file_stat_found, drinit.GetInteger("tr"), drc.GetInteger("tr")))
                lf.Add(New DblFileStatsCtl.Stat(My.Resources.file_stat_undet, drinit.GetInteger("ind"), drc.GetInteger("ind")))
                ' The not-found row is derived from RecordCount, a record count, so it appears
                ' only in record mode.
                If Not grp Then
                    ' uniquement dans record
                    Dim vind1, vind2 As Integer
                    ' Worked example: with 100 records, current tr 30 and ind 10 give 60, and
                    ' initial tr 20 and ind 5 give 75. The row then shows a difference of -15.
                    vind1 = m_file.RecordCount - (drc.GetInteger("tr") + drc.GetInteger("ind")) ' valeur courante
                    vind2 = m_file.RecordCount - (drinit.GetInteger("tr") + drinit.GetInteger("ind")) ' valeur initiale
                    lf.Add(New DblFileStatsCtl.Stat(My.Resources.file_stat_nf, vind2, vind1))
                End If
            End If

            ' The Stat constructor sets the header's values to the sums of its child rows, and
            ' True makes every row show current minus initial instead of the total.
            DblAddStats(New DblFileStatsCtl.Stat(htext, lf), 0, True)
        End Sub


        Private Function DblLireStatsDedup(ByVal tbl As String) As TDataRecord
            Return DblLireStatsDedup(tbl, True)
        End Function
        ''' <summary> Lit les stats sur l'unicité. </summary>
        Protected Overridable Function DblLireStatsDedup(ByVal tbl As String, ByVal grp As Boolean) As TDataRecord
            Dim sql As New System.Text.StringBuilder
            Dim sf As trig.sql.SqlFormatter = m_file.Cn.SqlFormatter
            ' In group mode the per-record sums become an inner query grouped by id_ref, and the
            ' outer query counts groups with at least one matching row. For example, a group
            ' holding two deleted rows adds 1 to tr, not 2.
            If grp Then
                sql.Append("select")
                sql.AppendFormat("  sum({0}) as tr", sf.SqlIIf("d.tr > 0", "1", "0"))
                sql.AppendFormat(", sum({0}) as ind", sf.SqlIIf("d.ind > 0", "1", "0"))
                sql.Append(" from (")
            End If
            sql.Append("select")
            If grp Then
                sql.Append(" d.id_ref, ")
            End If
            sql.AppendFormat("  sum({0}) as tr", sf.SqlIIf("(d.rstate = {0})", "1", "0", CInt(DblDedupRecState.Supprimé)))
            sql.AppendFormat(", sum({0}) as ind", sf.SqlIIf("(d.rstate = {0})", "1", "0", CInt(DblDedupRecState.Indéterminé)))
            sql.AppendFormat(" from {0} as d", tbl)
            If grp Then
                sql.Append(" where (d.id_ref <> 0) and (d.id_ref is not null)")
                sql.Append(" group by d.id_ref) as d")
            End If
            Return m_file.Cn.ExecuteRecord(sql.ToString)
        End Function


        ''' <summary> Prépare la source d'information <paramref name="th"/> permettant d'obtenir les valeurs initiales. </summary>
        ''' <param name="tc"> Nom de la table courante. </param>
        ''' <param name="th"> Nom de la table d'historique permettant d'obtenir les valeurs initiales. </param>
        Protected Function DblPrépareSourceDdblInit(ByVal tc As String, ByVal th As String, ByVal incrtype As Boolean) As String
            Dim sql As New System.Text.StringBuilder
            Dim fld As String
            If incrtype Then
                fld = "id, id_ref, rtype, rstate, user_changes"
            Else
                fld = "id, id_ref, rstate, user_changes"
            End If

            sql.Append("(")
            ' Both tables contribute only rows with a null change_nr, and the enclosing
            ' parentheses let the result stand as a derived table in the "from {0} as d" clause of
            ' DblLireStatsDedup.
            sql.AppendFormat("select {0} from {1} where (change_nr is null)", fld, tc)
            sql.AppendFormat(" union all select {0} from {1} where (change_nr is null)", fld, th)
            sql.Append(")")
            Return sql.ToString
        End Function


End Class

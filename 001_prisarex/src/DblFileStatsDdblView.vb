' Fills the statistics grid for the double-decision table, reusing the deduplication view's layout
' and replacing only its SQL reader. DblInitStats builds the current and initial sources, then the
' inherited DblInitStatsDedup reads each one through the overridden DblLireStatsDedup, once for
' records and once for groups. That reader counts only rows whose rtype is not Simple.
Imports trig

''' <summary> Vue affichant les statistiques sur la table décisions doubles. </summary>
Partial Public Class DblFileStatsDdblView
        Inherits DblFileStatsDedupView

        ''' <summary> Initialise la grille. </summary>
        Protected Overrides Sub DblInitStats()
            dgcAuto.HeaderText = "Initial"
            dgcUser.HeaderText = "Courant"
            dgcTotal.HeaderText = "Différence"
            ' recherche de la table initiale
            Dim tc, tinit As String
            ' With no double-decision date, both names stay empty, and DblInitStatsDedup then
            ' shows zero counts without running any query.
            If m_file.DdblDate <> TDateTime.NullDate Then
                tc = m_file.TableDdbl
                ' True adds the rtype column to the derived initial source, which the rtype filter
                ' in DblLireStatsDedup below requires.
                tinit = DblPrépareSourceDdblInit(tc, m_file.TableDdblC1, True)
            Else
                tc = String.Empty
                tinit = String.Empty
            End If

            ' récupère les informations sur les enregistrements
            DblInitStatsDedup(tc, tinit, False, My.Resources.file_stat_ddbl_rec)
            DblInitStatsDedup(tc, tinit, True, My.Resources.file_stat_ddbl_grp)
        End Sub

        Protected Overrides Function DblLireStatsDedup(ByVal tbl As String, ByVal grp As Boolean) As TDataRecord
            Dim sql As New System.Text.StringBuilder
            Dim sf As trig.sql.SqlFormatter = m_file.Cn.SqlFormatter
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
            sql.AppendFormat("  sum({0}) as tr", sf.SqlIIf("(d.rtype <> {0}) and (d.rstate = {1})", "1", "0", CInt(DblDedupRecType.Simple), CInt(DblDedupRecState.Supprimé)))
            sql.AppendFormat(", sum({0}) as ind", sf.SqlIIf("(d.rtype <> {0}) and (d.rstate = {1})", "1", "0", CInt(DblDedupRecType.Simple), CInt(DblDedupRecState.Indéterminé)))
            sql.AppendFormat(" from {0} as d", tbl)
            If grp Then
                ' Unlike the base query, rows whose id_ref equals their own id are left out of
                ' group counting.
                sql.Append(" where (d.id_ref <> 0) and (d.id_ref is not null) and (d.id_ref <> d.id)")
                sql.Append(" group by d.id_ref) as d")
            End If
            Return m_file.Cn.ExecuteRecord(sql.ToString)
        End Function

End Class

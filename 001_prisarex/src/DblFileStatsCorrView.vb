''' <summary> Vue affichant les statistiques sur les corrections de données. </summary>
Partial Public Class DblFileStatsCorrView
    Inherits DblFileStatsCtl

    ''' <summary> Initialise la grille. </summary>
    Protected Overrides Sub DblInitStats()
        ' lecture des statistiques
        Dim csauto As DblCorrectionStats = CType(m_file.LireStatsTraitement(GetType(DblCorrectionAutoStats), "correct.auto"), DblCorrectionStats)
        Dim csuser As New DblCorrectionStats
        Dim v1, v2 As Integer
        ' Manual corrections are the sum of these four treatment stats, each read with the same
        ' auto stats type.
        For Each ts As String In New String() {"correct.civilités", "correct.villes", "correct.util", "correct.prénoms"}
            csuser.Combine(m_file.LireStatsTraitement(GetType(DblCorrectionAutoStats), ts))
        Next
        ' récupération des statistiques: pour chaque champ identifié
        Dim lf As New List(Of DblFileStatsCtl.Stat)
        For Each fld As DblField In m_file.ChampsIdentifiés
            Select Case fld.FieldId
                ' These fields get no row at all, so they add nothing to the parent's sums.
                Case DblFieldId.CategorieSocioProfessionnelle, DblFieldId.NumeroContrat, DblFieldId.Unknown
                    ' ces champs n'ont pas de correction automatique associée
                Case Else
                    ' With no "correct.auto" stats recorded, the automatic column shows 0 rather
                    ' than failing.
                    If csauto Is Nothing Then
                        v1 = 0
                    Else
                        v1 = csauto(fld.FieldId)
                    End If
                    v2 = csuser(fld.FieldId)
                    lf.Add(New DblFileStatsCtl.Stat(DblApp.GetFieldText(fld.FieldId), v1, v2))
            End Select
        Next
        ' The parent row's two values are the sums of the field rows, and Total adds them, e.g.
        ' auto 12 and manual 5 give 17.
        DblAddStats(New DblFileStatsCtl.Stat(My.Resources.file_stat_cor, lf), 0)
    End Sub

End Class

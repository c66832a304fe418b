Partial Public Class DblNormePostaleWorker

    ''' <summary>
    ''' Normalise un enregistrement selon la norme postale et enregistre ses changements.
    ''' La mention CEDEX est d'abord déplacée vers le champ Cedex (s'il existe et est vide), puis
    ''' chaque champ est normalisé : prénom et résidence selon les options de casse, lignes
    ''' d'adresse (abréviations), code postal, et ville d'après le département du code postal.
    ''' Avec la protection demandée, les champs déjà modifiés par l'utilisateur sont laissés tels
    ''' quels. Une valeur qui dépasse la longueur du champ n'est pas écrite.
    ''' </summary>
    Private Sub NormalizeRecord(ByVal r As TDataRecord)
        m_chg.Reset(r)
        Dim ucf As Integer = r.GetInteger("uc_fields")
        Dim vals As New Dictionary(Of DblField, String)
        Dim f As DblField
        Dim s As String

        ' valeurs des champs à traiter
        For Each f In m_fields
            If Not DblProtégé(f, ucf) Then
                vals(f) = r.GetString(f.ColumnName)
                m_stats.FieldsRead += 1
            End If
        Next

        ' mention CEDEX -> champ Cedex : la première trouvée (ville, puis adresse 3, 2, 1)
        If m_fcedex IsNot Nothing AndAlso Not DblProtégé(m_fcedex, ucf) AndAlso r.GetString(m_fcedex.ColumnName).Trim.Length = 0 Then
            For Each f In m_cedexSourceFileds
                If vals.ContainsKey(f) Then
                    Dim m As Match = DblNormePostale.CedexRegex.Match(vals(f))
                    If m.Success Then
                        vals(f) = vals(f).Substring(0, m.Index).Trim
                        vals(m_fcedex) = DblNormePostale.WsRegex.Replace(m.Value, " ").Trim(" "c, "-"c).ToUpper
                        Exit For
                    End If
                End If
            Next
        End If

        ' normalisation des champs (le code postal avant la ville, dont il donne le département)
        For Each f In m_fields
            If vals.ContainsKey(f) Then
                s = vals(f)
                If f.FieldId = DblFieldId.Prénom Then
                    m_np.NormaliserPrenom(s, m_optPrenom)
                ElseIf m_lfields.Contains(f) Then
                    m_np.NormaliserChampAdresse(s, DblCorrectionOptionsCasse.Inchangée)
                    If Not String.IsNullOrEmpty(s) Then m_np.NormaliserChampAdresseRue(s, m_optAdresse)
                ElseIf f.FieldId = DblFieldId.Résidence Then
                    m_np.NormaliserChampAdresse(s, m_optAdresse)
                ElseIf f Is m_fcp Then
                    m_np.NormaliserChampAdresse(s)
                ElseIf f.FieldId = DblFieldId.Ville Then
                    Dim cp As String = String.Empty
                    If m_fcp IsNot Nothing Then
                        If vals.ContainsKey(m_fcp) Then cp = vals(m_fcp) Else cp = r.GetString(m_fcp.ColumnName)
                    End If
                    If Not String.IsNullOrEmpty(s) Then m_np.NormaliserVille(s, DblNormePostale.DeptDepuisCP(cp.Trim))
                End If
                vals(f) = s
            End If
        Next

        ' enregistrement des champs modifiés
        For Each f In vals.Keys
            s = vals(f)
            If 0 <> String.CompareOrdinal(s, r.GetString(f.ColumnName)) Then
                If f.Length > 0 AndAlso s.Length > f.Length Then
                    m_stats.ChampsTropLongs += 1
                Else
                    m_chg.DblModifier(f, s)
                    m_stats(f.FieldId) += 1
                End If
            End If
        Next
        If m_chg.Update() Then m_stats.RecordsUpdated += 1
    End Sub

    ''' <summary>
    ''' Vrai si la protection est demandée et que l'utilisateur a déjà modifié le champ (son bit
    ''' 2^FieldId est posé dans uc_fields).
    ''' </summary>
    Private Function DblProtégé(ByVal f As DblField, ByVal ucf As Integer) As Boolean
        If Not m_protectUserChanges Then Return False
        Return ((ucf \ CInt(2 ^ f.FieldId)) Mod 2) <> 0
    End Function

    Partial Private Class ChangeHelper
        ''' <summary>
        ''' Enregistre la nouvelle valeur d'un champ : la colonne reçoit la valeur, la colonne
        ''' initiale garde la valeur d'origine et le bit du champ est posé dans in_fields.
        ''' </summary>
        Public Sub DblModifier(ByVal f As DblField, ByVal v As String)
            m_ucmd.Item(f.InitColumnName) = f.SqlUserChangeExpr(m_cn.SqlFormatter, m_rec.GetValue(f.ColumnName))
            m_ucmd.Item(f.ColumnName) = v
            If f.FieldId <> DblFieldId.Undefined Then m_in_fields = m_in_fields Or CInt(2 ^ f.FieldId)
            m_cc += 1
        End Sub
    End Class

End Class

' Scores how alike two field values are when looking for duplicates. Each value is a
' DblMatcherString that holds raw and normalized text. Values are compared one to one, or as lists
' joined into one string per side, or as values gathered through AddValue1/AddValue2 and then
' compared by CompareValues. The section record given at construction supplies each field's weight
' and distance cap, the edit-distance helper supplies the distances, and
' SecRecord.GetScoreFromDist maps a distance to a score. The StringBuilders and value lists are
' instance state reused on every call, so one instance must run only one comparison at a time.
Imports trig

Public Class DblComparer
    Public Sub New(prj As DblProjet, sec As DblComparerConfig.SecRecord)
        m_norm = New DblNormalizer(prj, True)
        m_sec = sec
        m_lvhlp = New MyersEditDistance(False, False)
    End Sub
    Public ReadOnly Property Config() As DblComparerConfig.SecRecord
        Get
            Return m_sec
        End Get
    End Property
    Dim m_param As DblMatcherParameters

    Dim m_norm As DblNormalizer
    Public ReadOnly Property Normalizer() As DblNormalizer
        Get
            Return m_norm
        End Get
    End Property

    Public ReadOnly Property StNormalizeCount() As Int64
        Get
            Return m_norm.StNormalizeCount
        End Get
    End Property
    Public ReadOnly Property StTokenizeCount() As Int64
        Get
            Return m_norm.StTokenizeCount
        End Get
    End Property

    Dim m_sec As DblComparerConfig.SecRecord
    Dim m_lvhlp As TLevenshteinDistance
    ''' <summary>
    ''' m_tsb1b and m_tsb2b collect the joined raw text of each side, and m_tsb1n and m_tsb2n
    ''' collect the joined normalized text; Compare(IList...) empties all four at the start of each
    ''' call.
    ''' </summary>
    Dim m_tsb1b As New System.Text.StringBuilder
    Dim m_tsb1n As New System.Text.StringBuilder
    Dim m_tsb2b As New System.Text.StringBuilder
    Dim m_tsb2n As New System.Text.StringBuilder

    Public Function NormalizeText(t As String) As String
        Return m_norm.NormalizeText(t)
    End Function

    Public Function GetString(s As String, n As String, tokenize As Boolean) As DblMatcherString
        Return m_norm.GetString(s, n, tokenize)
    End Function
    Public Function GetString(s As String, tokenize As Boolean) As DblMatcherString
        Return m_norm.GetString(s, tokenize)
    End Function

    ''' <summary>
    ''' These lists keep their contents across comparisons until ClearValues runs, so callers clear
    ''' them before filling the next pair.
    ''' </summary>
    Dim m_val1 As New List(Of DblMatcherString)
    Dim m_val2 As New List(Of DblMatcherString)
    Friend Sub ClearValues()
        m_val1.Clear()
        m_val2.Clear()
    End Sub
    Friend Sub AddValue1(v As DblMatcherString)
        m_val1.Add(v)
    End Sub
    Friend Sub AddValue2(v As DblMatcherString)
        m_val2.Add(v)
    End Sub

    Friend Function CompareValues(refld As DblField) As DblComparerResults
        Return Compare(m_val1, m_val2, refld)
    End Function

    ''' <summary>
    ''' Raw and normalized texts are joined separately with single spaces, and null or empty entries
    ''' are skipped so no double spaces appear. Example: entries with raw/norm ("Jean","JEAN"),
    ''' ("",""), ("Marie","MARIE") give raw "Jean Marie" and norm "JEAN MARIE", which are then
    ''' wrapped again with tokenize set to True.
    ''' </summary>
    Public Function Compare(s1 As IList(Of DblMatcherString), s2 As IList(Of DblMatcherString), refld As DblField) As DblComparerResults
        m_tsb1b.Length = 0
        m_tsb1n.Length = 0
        m_tsb2b.Length = 0
        m_tsb2n.Length = 0

        For ii As Integer = 0 To s1.Count - 1
            Dim w As DblMatcherString = s1(ii)
            Dim v As String = w.raw
            Dim n As String = w.norm
            If Not String.IsNullOrEmpty(v) Then
                If m_tsb1b.Length > 0 Then
                    m_tsb1b.Append(" "c)
                End If
                m_tsb1b.Append(v)
            End If
            If Not String.IsNullOrEmpty(n) Then
                If m_tsb1n.Length > 0 Then
                    m_tsb1n.Append(" "c)
                End If
                m_tsb1n.Append(n)
            End If
        Next
        For ii As Integer = 0 To s2.Count - 1
            Dim w As DblMatcherString = s2(ii)
            Dim v As String = w.raw
            Dim n As String = w.norm
            If Not String.IsNullOrEmpty(v) Then
                If m_tsb2b.Length > 0 Then
                    m_tsb2b.Append(" "c)
                End If
                m_tsb2b.Append(v)
            End If
            If Not String.IsNullOrEmpty(n) Then
                If m_tsb2n.Length > 0 Then
                    m_tsb2n.Append(" "c)
                End If
                m_tsb2n.Append(n)
            End If
        Next

        Dim a As DblMatcherString = m_norm.GetString(m_tsb1b.ToString, m_tsb1n.ToString, True)
        Dim b As DblMatcherString = m_norm.GetString(m_tsb2b.ToString, m_tsb2n.ToString, True)
        Return Compare(a, b, refld)
    End Function
    ''' <summary>
    ''' The field's settings are looked up by FieldId, and then the field and both raw values are
    ''' filled in, because the config overload leaves them unset.
    ''' </summary>
    Public Function Compare(s1 As DblMatcherString, s2 As DblMatcherString, refld As DblField) As DblComparerResults
        Dim res As New DblComparerResults
        res = Compare(s1, s2, m_sec(refld.FieldId))
        res.field = refld
        res.v1 = s1.raw
        res.v2 = s2.raw
        Return res
    End Function
    ''' <summary>
    ''' The checks run in order, and each can return early: one side empty, containment, a single
    ''' letter, an exact match, then edit and token distances. Only the last path is capped and
    ''' scaled by 0.9, so a fuzzy match scores at most 90. Containment returns 90 and an exact match
    ''' returns 100 or 99, both unscaled.
    ''' </summary>
    Friend Function Compare(s1 As DblMatcherString, s2 As DblMatcherString, fcfg As DblComparerConfig.SecField) As DblComparerResults
        Dim res As New DblComparerResults
        res.weight = fcfg.Weight
        ' When exactly one side is empty, the result has distance 1, score 0 and weight 0.
        If (String.IsNullOrEmpty(s1.norm) Xor String.IsNullOrEmpty(s2.norm)) Then
            'une seule valeur est füe contre une valeur vide
            res.weight = 0
            res.distance = 1
            Return res
        End If

        Dim start As Integer
        Dim maxlen As Integer
        ' maxlen is the longer normalized length and is passed to GetScoreFromDist. Only a
        ' strictly longer value is searched for the shorter one, so values of equal length never
        ' count as contained, even when they are identical. Example: "MARTIN" inside "MARTINEZ"
        ' gives start 0 and score 90.
        If s1.norm.Length > s2.norm.Length Then
            maxlen = s1.norm.Length
            start = s1.norm.IndexOf(s2.norm)
        ElseIf s2.norm.Length > s1.norm.Length Then
            maxlen = s2.norm.Length
            start = s2.norm.IndexOf(s1.norm)
        Else
            maxlen = s1.norm.Length
            start = -1
        End If
        If start >= 0 Then
            'une valeur est contenue dans l'autre
            res.distance = 1
            res.score = 90
            Return res
        End If

        ' A longer value that begins with the same letter was already returned by the containment
        ' test. In practice these branches therefore handle two equal one-letter values: weight
        ' becomes 0, distance stays 0 and the score ends at 0.
        If s1.norm.Length = 1 AndAlso s2.norm(0) = s1.norm(0) Then
            'pas de traitement pour une lettre isolée
            res.weight = 0
        ElseIf s2.norm.Length = 1 AndAlso s2.norm(0) = s1.norm(0) Then
            'pas de traitement pour une lettre isolée
            res.weight = 0
        Else
            res.distance = CalcDistance(s1.norm, s2.norm, fcfg.DistMax)
            ' Distance 0 scores 100 when the raw texts are also equal ignoring case, otherwise 99.
            If res.distance = 0 Then
                If 0 = String.Compare(s1.raw, s2.raw, True) Then
                    res.score = 100
                Else
                    res.score = 99
                End If
                Return res
            Else
                ' Example with no scores table: distance 2 and maxlen 8 give CInt(100 / 2^(2/8)) =
                ' 84, which is later scaled to 75.6.
                res.score = m_sec.GetScoreFromDist(res.distance, maxlen, fcfg.DistMax)
                Dim tk1 As String() = s1.tokens
                Dim tk2 As String() = s2.tokens
                ' A missing or empty token array falls back to the whole normalized string. The
                ' token distance replaces the whole-string result only when it is strictly
                ' smaller, and the score is recomputed with the same maxlen.
                If tk1 IsNot Nothing OrElse tk2 IsNot Nothing Then
                    If tk1 Is Nothing OrElse tk1.Length = 0 Then
                        tk1 = New String() {s1.norm}
                    End If
                    If tk2 Is Nothing OrElse tk2.Length = 0 Then
                        tk2 = New String() {s2.norm}
                    End If
                    Dim mtkdist As Integer = CalcMtkDistance(tk1, tk2, fcfg.DistMax)
                    If mtkdist < res.distance Then
                        res.distance = mtkdist
                        res.score = m_sec.GetScoreFromDist(mtkdist, maxlen, fcfg.DistMax)
                    End If
                End If
            End If
        End If

        ' A negative score means the distance went past DistMax, and it is reported as -1 without
        ' scaling.
        If res.score < 0 Then
            res.score = -1
        Else
            If res.score > 100 Then
                res.score = 100
            End If
            res.score = res.score * 0.9
        End If

        Return res
    End Function

    Dim m_dist(,) As Integer
    Private Function CalcMtkDistance(tk1 As String(), tk2 As String(), dmax As Integer) As Integer
        Return m_lvhlp.CalcMtkDistance(tk1, tk2, dmax)
    End Function
    Public Function CalcDistance(s1 As String, s2 As String, dmax As Integer) As Integer
        Return m_lvhlp.CalcDistance(s1, s2, dmax)
    End Function
End Class

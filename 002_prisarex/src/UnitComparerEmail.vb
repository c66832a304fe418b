' Compares e-mail addresses by splitting each side's raw value into user name and domain. Close
' user names bring the domain into play, while differing ones lead to a comparison of the two
' whole addresses. Tokenizing is off, and the first file's field is the reference for every
' comparison. Create yields Nothing when either field is missing.
Partial Public Class UnitComparerEmail
    Inherits UnitComparer

    Public Shared Shadows Function Create(f1 As DblField, f2 As DblField) As UnitComparer
        If f1 Is Nothing OrElse f2 Is Nothing Then Return Nothing
        Return New UnitComparerEmail(f1, f2)
    End Function

    Private m_refld As DblField
    Private m_uf1, m_uf2 As Field

    Public Sub New(f1 As DblField, f2 As DblField)
        MyBase.New(New DblField() {f1}, New DblField() {f2}, False)
        m_refld = f1
        m_uf1 = m_f1(0)
        m_uf2 = m_f2(0)
    End Sub

    Public Overrides Function Compare(cmp As DblComparer, i1 As DblMatcherRecord, i2 As DblMatcherRecord) As DblComparerResults()
        Dim em1 As DblEmailAddr = TokenizeAddr(i1, True)
        Dim em2 As DblEmailAddr = TokenizeAddr(i2, False)

        Dim s1, s2 As DblMatcherString
        Dim r1, r2 As DblComparerResults
        s1 = cmp.GetString(em1.userName, False)
        s2 = cmp.GetString(em2.userName, False)
        r1 = cmp.Compare(s1, s2, m_refld)
        ' User names count as close at distance 1 or less with lengths differing by at most one
        ' character.
        If r1.distance <= 1 AndAlso Math.Abs(em1.userName.Length - em2.userName.Length) <= 1 Then
            s1 = cmp.GetString(em1.domain, False)
            s2 = cmp.GetString(em2.domain, False)
            r2 = cmp.Compare(s1, s2, m_refld)
            If r2.score < 100 Then
                r1.distance += 1
                ' A domain score under 100 adds one to the distance and scales the score. Example:
                ' a domain score of 80 gives a factor of 0.83, so a user-name score of 100 becomes
                ' 83.
                r1.score *= 0.75 + r2.score / 1000
            End If
        Else
            s1 = cmp.GetString(em1.userName & "@" & em1.domain, False)
            s2 = cmp.GetString(em2.userName & "@" & em2.domain, False)
            r1 = cmp.Compare(s1, s2, m_refld)
        End If

        Return New DblComparerResults() {r1}
    End Function

    Protected Function TokenizeAddr(i As DblMatcherRecord, i1 As Boolean) As DblEmailAddr
        Dim s As String
        If i1 Then s = i.RawValue(m_uf1.Index) Else s = i.RawValue(m_uf2.Index)
        Return DblEmailAddr.TokenizeAddr(s)
    End Function

End Class

' Implements a fuzzy token index based on q-grams. While records are read, each key token gets a
' slot in m_tk, and each of its q-grams maps to the set of slots containing it. Rebuild then
' numbers every distinct character and encodes each q-gram as a number in that radix, so m_qga is
' addressed directly. Lookup counts the q-grams each indexed token shares with a query token,
' applies overlap and length thresholds, and returns record positions.
Imports trig

Public Class DblMatcherIndexQgram
    Inherits DblMatcherIndex

    <Serializable()>
    Private Structure Token
        Public ip As Integer
        Public length As Integer
        Public tk As String
    End Structure

    Private Const MaxCharDist As Integer = 5

    Protected m_qlength As Integer
    Protected m_qstart As Integer
    Protected m_qr As Double
    Protected m_qmaxdist As Integer
    Protected m_qglst() As String
    Private m_tk() As Token
    Private m_tkused As Integer

    Private m_qgrams As New Dictionary(Of String, Dictionary(Of Integer, DBNull))
    Private m_qgchars() As Integer
    Private m_qgn As Integer
    Private m_qga()() As Integer
    Private m_found() As Integer
    Private m_foundlst As New List(Of Integer)

    Public Sub New(
        ByVal norm As DblNormalizer,
        ByVal perfIndex As Integer)

        MyBase.New(norm, perfIndex)
        m_qlength = 3
        m_qstart = 2
        m_qmaxdist = 5
        ' Higher perfIndex values demand a larger share of common q-grams and so return fewer
        ' candidates: 0.005 at 0 or below, then 0.2, 0.25, 0.3, and 0.4 from 4 on.
        If perfIndex <= 0 Then
            m_qr = 0.005
        ElseIf perfIndex = 1 Then
            m_qr = 0.2
        ElseIf perfIndex = 2 Then
            m_qr = 0.25
        ElseIf perfIndex = 3 Then
            m_qr = 0.3
        Else
            m_qr = 0.4
        End If
        Reset()
    End Sub

    Public Sub New(
        ByVal norm As DblNormalizer,
        ByVal perfIndex As Integer,
        ByVal qlength As Integer,
        ByVal qstart As Integer,
        ByVal qr As Double,
        ByVal qmaxdist As Integer)

        MyBase.New(norm, perfIndex)
        m_qlength = qlength
        m_qstart = qstart
        m_qr = qr
        m_qmaxdist = qmaxdist
        Reset()
    End Sub

    Protected Overridable Sub Reset()
        m_qgrams.Clear()
        ReDim m_qglst(99)
        If m_tk Is Nothing Then
            ReDim m_tk(9999)
        End If
        m_tkused = 0
    End Sub

    Public Overrides Function IndexRecords(
        ByVal rd As TDataReader,
        ByVal src As DblMatcherSource,
        ByVal count As Integer,
        ByVal wh As DblWorkerHelper) As Integer

        ' Reset must come before reading so slot numbers restart at 0, and Rebuild must follow so
        ' Lookup sees the array form of the index.
        Reset()
        'Fill-in the values
        Dim nr As Integer = MyBase.IndexRecords(rd, src, count, wh)
        Rebuild()
        Return nr
    End Function

    Protected Sub Rebuild()
        'Instead of a Hashtable, an array might be used
        '(note the hash function used is optimized for the extended ascii code (0-255))
        ReDim m_qgchars(65535)
        ' Every UTF-16 code unit starts unmapped at -1, and codes are handed out from 1. m_qgn
        ' therefore ends as the distinct-character count plus one and serves as the radix, and
        ' because no digit is zero, q-grams of different lengths never share a value.
        For j As Integer = 0 To m_qgchars.Length - 1
            m_qgchars(j) = -1
        Next
        m_qgn = 1
        Dim qgl As Integer = 0
        Dim qg, qgv, l, i As Integer
        For Each qgs As String In m_qgrams.Keys
            l = qgs.Length
            If l > qgl Then qgl = l
            For i = 0 To l - 1
                qg = AscW(qgs(i))
                If m_qgchars(qg) < 0 Then
                    m_qgchars(qg) = m_qgn
                    m_qgn += 1
                End If
            Next
        Next
        ' Sized for the longest q-gram. With a=1, b=2 and c=3 the radix is 4, "abc" encodes as
        ' (1*4+2)*4+3 = 27, and the upper bound is 4^3 = 64.
        ReDim m_qga(CInt(m_qgn ^ qgl))
        Dim qgd As ICollection(Of Integer)
        For Each qgs As String In m_qgrams.Keys
            qgv = GetQGramValue(qgs)
            qgd = m_qgrams(qgs).Keys
            Dim da(qgd.Count - 1) As Integer
            qgd.CopyTo(da, 0)
            m_qga(qgv) = da
        Next
        ReDim m_found(m_tkused - 1)
    End Sub

    Protected Overrides Sub IndexRecord(ByVal rec As DblMatcherRecord)
        Dim i, qgl, qgi As Integer
        Dim qgs As String
        Dim qgd As Dictionary(Of Integer, DBNull)

        ' i is the position the record gets in m_records; it is stored with each token so lookups
        ' can return it.
        i = m_records.Count
        m_records.Add(rec)
        InitTokensList(rec)
        For Each s As String In m_tlst
            ' Grows the token array by about 20% while keeping one spare slot, for example from
            ' 10000 to 12000 slots once 9999 are used.
            If m_tkused >= (m_tk.Length - 1) Then
                ReDim Preserve m_tk(CInt(m_tkused * 1.2))
            End If
            With m_tk(m_tkused)
                .ip = i
                .tk = s
                .length = s.Length
            End With
            qgl = GetQGrams(s)
            'For each qgram of the current token
            For qgi = 0 To qgl
                qgs = m_qglst(qgi)
                qgd = Nothing
                If Not m_qgrams.TryGetValue(qgs, qgd) Then
                    qgd = New Dictionary(Of Integer, DBNull)
                    m_qgrams.Add(qgs, qgd)
                End If
                qgd(m_tkused) = DBNull.Value
            Next
            m_tkused += 1
        Next
    End Sub

    Public Overrides Sub Lookup( _
        ByVal r As DblMatcherRecord,
        ByVal rlst As List(Of Integer))
        'Count the grams occurences, grouped by token. 
        'Then group grams common to the same token.

        InitTokensList(r)
        For Each rs As String In m_tlst
            m_foundlst.Clear()
            For j As Integer = 0 To GetQGrams(rs)
                Dim qgv As Integer = GetQGramValue(m_qglst(j))
                ' A q-gram that contains a character never seen in the index, or that is itself
                ' absent from the index, cannot match any slot.
                If qgv < 0 Then Continue For
                Dim da() As Integer = m_qga(qgv)
                If da Is Nothing Then Continue For
                MergeResults(da)
            Next
            For i As Integer = 0 To m_foundlst.Count - 1
                Dim ti As Integer = m_foundlst(i)
                Dim o As Integer = m_found(ti)
                Dim qgi, d1, d2 As Integer
                If rs.Length < m_tk(ti).length Then
                    d1 = rs.Length
                    d2 = m_tk(ti).length
                Else
                    d1 = m_tk(ti).length
                    d2 = rs.Length
                End If
                ' With the defaults the shift is 0, and a token of 3 or more characters has as
                ' many q-grams as characters. For a query "martin" against "martine", the shared
                ' grams are ma, mar, art, rti and tin, so o = 5, d1 = 6 and d2 = 7. Since 5 < 7,
                ' the length difference 1 is within MaxCharDist, 5/7 ≈ 0.71 passes a 0.2 ratio and
                ' 7 - 5 = 2 is within 5, so the token is selected.
                d1 += m_qlength - (2 * m_qstart - 1)
                d2 += m_qlength - (2 * m_qstart - 1)
                qgi = m_tk(ti).length - rs.Length
                'Approximation of the distance (linear diff, no backtracking)
                If qgi < 0 Then qgi = -qgi

                Dim sel As Boolean

                If o >= (d1 + 1) Then
                    'accept 1 change in the middle
                    sel = True
                ElseIf qgi <= MaxCharDist Then
                    'At end (or locally at start) of regexp, more tolerance is accepted
                    sel = ((o / d2) >= m_qr AndAlso (m_qmaxdist <= 0 OrElse (d2 - o) <= m_qmaxdist))
                Else
                    sel = False
                End If

                If sel Then rlst.Add(m_tk(ti).ip)
                ' Resetting here leaves m_found all zero for the next query token, since only the
                ' slots listed in m_foundlst were touched.
                m_found(ti) = 0
            Next
        Next
        FilterDuplicates(rlst)
    End Sub

    Private Sub MergeResults(ByVal ka() As Integer)
        Dim i, k As Integer

        For j As Integer = 0 To ka.Length - 1
            i = ka(j)
            k = m_found(i)
            m_found(i) = k + 1
            If k = 0 Then m_foundlst.Add(i)
        Next
    End Sub

    Protected Overridable Function GetQGrams(ByVal tk As String) As Integer
        'With vocalic and accents, this would be a bad solution since accents make high compression.
        'characters may be indexed as chars(122) < 0, then chars(122) = count = count + 1 -> no hash generation required 
        Dim i, c, l, p1 As Integer
        l = tk.Length
        'Max p1 for qg from start
        p1 = Math.Min(m_qlength, l) - 1
        c = 0
        If p1 >= m_qstart Then
            c = 2 * (1 + (p1 - m_qstart))
        End If
        If l >= m_qlength Then
            c += 1 + (l - m_qlength)
        End If
        If c >= m_qglst.Length Then
            ReDim m_qglst(CInt(c * 1.2))
        End If
        c = 0
        For i = m_qstart To p1
            m_qglst(c) = tk.Substring(0, i)
            c += 1
        Next
        For i = 0 To l - m_qlength
            m_qglst(c) = tk.Substring(i, m_qlength)
            c += 1
        Next
        For i = m_qstart To p1
            ' The trailing tab keeps a suffix distinct from a prefix made of the same letters.
            m_qglst(c) = tk.Substring(l - i) & ControlChars.Tab
            c += 1
        Next
        Return c - 1
    End Function

    Private Function GetQGramValue(ByVal qg As String) As Integer
        Dim qnv, i, v As Integer
        v = 0
        For i = 0 To qg.Length - 1
            qnv = m_qgchars(AscW(qg(i)))
            If qnv < 0 Then Return -1
            v *= m_qgn
            v += qnv
        Next
        Return v
    End Function

    Public Overrides Function GetSize() As Long
        Return GetSize(m_tk, _
            m_qgrams, _
            m_found, _
            m_foundlst, _
            m_qgchars, _
            m_qga)
    End Function
End Class

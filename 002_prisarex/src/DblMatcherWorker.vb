' Performs one worker's share of matching. ReadIndex must first build an index over rows of the
' first source; the list form of CompareRecords then looks up each record and scores every
' retained candidate pair field by field with the unit comparers. Pairs reaching the minimum score
' are kept as DblMatch entries, while times and counters accumulate across calls. The overload
' taking two data rows scores any single pair outside this flow.
Imports trig

Public Class DblMatcherWorker
    Private m_mr As DblMatcher
    Private m_param As DblMatcherParameters
    Private m_flst As UnitComparerList
    Private m_src1 As DblMatcherSource
    Private m_src2 As DblMatcherSource
    Private m_wh As DblWorkerHelper

    Private m_cmp As DblComparer
    Private m_sec As DblComparerConfig.SecRecord
    Private m_compareCount As Long
    Private m_matches As New List(Of DblMatch)

    Private m_idx As DblMatcherIndex
    Private m_idxOffset As Integer
    Private m_idxLookupTime As Long
    Private m_idxBuildTime As Long
    Private m_idxLookupCount As Long
    Private m_idxMatchCount As Long
    Private m_compareTime As Long

    Public Sub New(ByVal mr As DblMatcher)
        m_mr = mr
        m_param = mr.Parameters
        m_flst = mr.Fields
        m_src1 = mr.Source1
        m_src2 = mr.Source2
        m_wh = mr.WorkerHelper
        m_cmp = mr.CreateComparer()
        m_sec = m_cmp.Config
    End Sub

    Public ReadOnly Property CompareCount() As Long
        Get
            Return m_compareCount
        End Get
    End Property

    Public ReadOnly Property MatchCount() As Long
        Get
            Return m_matches.Count
        End Get
    End Property

    Public ReadOnly Property IndexBuildTime() As Long
        Get
            Return m_idxBuildTime
        End Get
    End Property

    Public ReadOnly Property IndexLookupTime() As Long
        Get
            Return m_idxLookupTime
        End Get
    End Property

    Public ReadOnly Property IndexLookupCount() As Long
        Get
            Return m_idxLookupCount
        End Get
    End Property

    Public ReadOnly Property IndexMatchCount() As Long
        Get
            Return m_idxMatchCount
        End Get
    End Property

    Public ReadOnly Property NormalizeCount() As Long
        Get
            Return m_cmp.StNormalizeCount
        End Get
    End Property

    Public ReadOnly Property TokenizeCount() As Long
        Get
            Return m_cmp.StTokenizeCount
        End Get
    End Property

    Public ReadOnly Property CompareTime() As Long
        Get
            Return m_compareTime
        End Get
    End Property

    Public Function ReadIndex(ByVal rd As TDataReader, ByVal count As Integer, ByVal offset As Integer) As Integer
        Dim sw As Stopwatch = Stopwatch.StartNew

        ' The index is created once with the comparer's normalizer and refilled on later calls;
        ' offset is the global position of its first record, used to order self-comparisons.
        If m_idx Is Nothing Then m_idx = m_mr.CreateIndex(m_cmp.Normalizer)
        count = m_idx.IndexRecords(rd, m_src1, count, m_wh)
        m_idxOffset = offset
        m_idxBuildTime += sw.ElapsedMilliseconds
        Return count
    End Function

    Public Sub GetIndexedRecords(ByVal lst As List(Of DblMatcherRecord))
        m_idx.GetIndexedRecords(lst)
    End Sub

    Public Sub GetMatches(ByVal matches As List(Of DblMatch))
        matches.AddRange(m_matches)
    End Sub

    'returns the score or 0 if it fails
    Private Function CompareRecords(ByVal i1 As DblMatcherRecord, ByVal i2 As DblMatcherRecord, ByVal res() As DblComparerResults) As Integer
        ' The score is the smallest score times weight over weighted field results, clamped to
        ' 0..100 (100 when no result is weighted). A weighted score of 0 or less, a running
        ' minimum below ScoreMin, or a summed distance above a positive DistMax returns 0 at once.
        ' For example, with weights of 1, scores 90 then 80 give 80, but with ScoreMin 85 the
        ' second field returns 0.
        Dim ri As Integer
        Dim si As Integer
        Dim sf As Double
        Dim sc As DblComparerResults
        Dim res2() As DblComparerResults
        Dim dst As Integer
        Dim ui As UnitComparer

        If Not res Is Nothing Then
            For ri = 0 To res.Length - 1
                res(ri).Clear()
            Next
        End If

        dst = 0
        sf = System.Double.MaxValue
        For ri = 0 To m_flst.Count - 1
            ui = m_flst(ri)
            ui.PrepareValues(i1, m_cmp)
            ui.PrepareValues(i2, m_cmp)
            res2 = ui.Compare(m_cmp, i1, i2)
            For si = 0 To res2.Length - 1
                sc = res2(si)
                If Not res Is Nothing Then
                    ' res is indexed by field id, which is why it is sized by CreateResultsArray.
                    res(sc.field.FieldId) = sc
                End If

                If (sc.weight > 0) AndAlso (sc.score <= 0) Then
                    Return 0
                End If
                If (sc.weight > 0) Then
                    sf = Math.Min(sf, (sc.score * sc.weight))
                End If
                dst = dst + sc.distance
                If (sf < m_param.ScoreMin) Then
                    Return 0
                End If
                If (m_sec.DistMax > 0) AndAlso (dst > m_sec.DistMax) Then
                    Return 0
                End If
            Next
        Next

        If sf < 0 Then
            sf = 0
        ElseIf sf > 100 Then
            sf = 100
        End If
        Return CInt(sf)
    End Function

    Private Sub CompareRecords(ByVal i1 As DblMatcherRecord, ByVal i2 As DblMatcherRecord)
        Dim r As Integer

        If i1.Equals(i2) Then Return
        m_compareCount += 1

        r = CompareRecords(i1, i2, Nothing)

        ' With a positive ScoreMin the score must reach it, otherwise any non-zero score counts;
        ' the indexed record's id comes first in the match.
        If ((m_param.ScoreMin > 0) AndAlso (r >= m_param.ScoreMin)) OrElse ((m_param.ScoreMin <= 0) AndAlso (r > 0)) Then
            Dim idx As Integer = i1.Id
            m_matches.Add(New DblMatch(i1.Id, i2.Id, r))
        End If
    End Sub

    Public Sub CompareRecords(ByVal rlst As List(Of DblMatcherRecord), ByVal position As Integer, ByVal globalOffset As Integer, ByVal notifyprog As Boolean)
        Dim count As Integer
        Dim lkres As Long
        Dim i As Integer
        Dim idx As Integer

        Dim l As New List(Of Integer)
        Dim i1 As DblMatcherRecord
        Dim swl As New Stopwatch
        Dim swc As New Stopwatch
        ' b is True when the two sources are different files, in which case every candidate is
        ' compared.
        Dim b As Boolean = (m_src1.FileId <> m_src2.FileId)
        Dim stepc As Integer = m_mr.Steps * m_mr.Workers * 500
        Dim step_progress As Integer = 0

        count = rlst.Count
        lkres = m_compareCount
        ' Visits every record of the list once, starting at position and wrapping to 0.
        For i = 1 To count
            If Not m_wh Is Nothing AndAlso m_wh.CancellationPending Then Return

            ' Progress is reported every Steps times Workers times 500 records, and the remainder
            ' is reported after the loop.
            If step_progress = stepc Then
                If notifyprog Then m_mr.NotifyProgress(step_progress)
                step_progress = 0
            End If

            i1 = rlst(position)
            ' The stopwatches are only started and stopped, never reset, so they sum lookup and
            ' compare time over the whole loop.
            swl.Start()
            l.Clear()
            m_idx.Lookup(i1, l)
            m_idxLookupCount += 1
            m_idxMatchCount += l.Count
            swl.Stop()
            swc.Start()
            For ri As Integer = 0 To l.Count - 1
                idx = l(ri)
                ' Within one file, a pair is compared only when the indexed record's global
                ' position is below the current one, so each pair is scored once. With both
                ' offsets at 0, record 5 is compared with indexed records 0 to 4, and record 3
                ' skips record 5.
                If b OrElse ((idx + m_idxOffset) < (position + globalOffset)) Then
                    CompareRecords(m_idx(idx), i1)
                    lkres += 1
                End If
            Next
            swc.Stop()
            step_progress += 1
            position += 1

            If position >= count Then position = 0
        Next
        m_idxLookupTime += swl.ElapsedMilliseconds
        m_compareTime += swc.ElapsedMilliseconds
        If notifyprog AndAlso (step_progress > 0) Then m_mr.NotifyProgress(step_progress)
    End Sub

    Public Function CompareRecords(ByVal r1 As ITDataRecord, ByVal r2 As ITDataRecord, ByRef res() As DblComparerResults) As Integer
        'Beurk: CompareRecords is already optimized for the lookup/compare operation
        Dim mr1 As DblMatcherRecord
        Dim mr2 As DblMatcherRecord

        ' Ordinals are taken from each reader's columns and remain set on the shared sources after
        ' this call.
        m_src1.SetOrdinals(m_flst.GetOrdinals(r1, True))
        m_src2.SetOrdinals(m_flst.GetOrdinals(r2, True))

        mr1 = New DblMatcherRecord(m_src1, r1)
        mr2 = New DblMatcherRecord(m_src2, r2)

        ' res is ByRef, so an array created here reaches the caller with the per-field details.
        If res Is Nothing Then res = DblMatcherBase.CreateResultsArray()
        Return CompareRecords(mr1, mr2, res)
    End Function
End Class

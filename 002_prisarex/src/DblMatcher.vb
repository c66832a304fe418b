''' <summary>
''' Finds candidate duplicate pairs between two files, or within one. The records of file1 are
''' loaded into an index in chunks of at most IndexMaxRecords rows, spread over several
''' DblMatcherWorker instances. For each chunk, file2 is streamed from the database in batches, and
''' each batch goes to all workers, in parallel when there are several. Counters and progress are
''' gathered after each batch, and each worker's matches are collected at the end of Run.
''' </summary>
Public Class DblMatcher
    Inherits DblMatcherBase

    Private Shared Sub Trace(msg As String, ParamArray args() As Object)
        DblController.Trace.WriteLine(String.Format("[ddblm]: {0}", String.Format(msg, args)))
    End Sub

    Public Sub New(param As DblMatcherParameters)
        MyBase.New(param)

        ' InitFields must run first: the sources are built with the key field's position in the
        ' comparer list it creates.
        InitFields()
        m_src1 = New DblMatcherSource(Me, m_file1, True, m_flst.GetFieldIndex(m_file1.KeyField, True))
        m_src2 = New DblMatcherSource(Me, m_file2, False, m_flst.GetFieldIndex(m_file2.KeyField, False))
    End Sub

    Public ReadOnly Property Source1 As DblMatcherSource
        Get
            Return Me.m_src1
        End Get
    End Property
    Protected m_src1 As DblMatcherSource

    Public ReadOnly Property Source2 As DblMatcherSource
        Get
            Return Me.m_src2
        End Get
    End Property
    Protected m_src2 As DblMatcherSource

    Public ReadOnly Property Fields As UnitComparerList
        Get
            Return Me.m_flst
        End Get
    End Property
    Private m_flst As UnitComparerList

    Public ReadOnly Property Parameters As DblMatcherParameters
        Get
            Return Me.m_param
        End Get
    End Property

    Friend ReadOnly Property WorkerHelper As DblWorkerHelper
        Get
            Return Me.m_wh
        End Get
    End Property
    Private m_wh As DblWorkerHelper
    ''' <summary>
    ''' Started at construction and restarted by Run; TraceStep divides progress by its elapsed
    ''' time.
    ''' </summary>
    Private m_sw As Stopwatch = Stopwatch.StartNew

    Public ReadOnly Property Steps As Int32
        Get
            ' This is the number of index chunks, since m_steps holds the last zero-based chunk
            ' number.
            Return Me.m_steps + 1
        End Get
    End Property

    Public ReadOnly Property Workers As Int32
        Get
            If (Me.m_workers Is Nothing) Then
                Return 0
            End If

            Return Me.m_workers.Count
        End Get
    End Property

#Region "Matching"
    Public Overrides Function Run(wh As DblWorkerHelper) As List(Of DblMatch)
        m_wh = wh
        m_stCompareCount = 0
        m_stMatchCount = 0
        m_recnt = 0
        ' -1 means no progress has been reported yet; the first NotifyProgress call only sets it
        ' to 0.
        m_recp = -1
        m_sw = Stopwatch.StartNew

        Try
            CompareFiles()
        Finally
            ' The index reader stays open across chunks, so it is released here even after a
            ' failure or a cancellation.
            If (m_ireader IsNot Nothing) Then
                m_ireader.Dispose()
                m_ireader = Nothing
            End If
        End Try
        ' Matches are gathered in worker order, each worker appending its own.
        Return GetMatches()
    End Function

    Private Function GetMatches() As List(Of DblMatch)
        Dim lst As New List(Of DblMatch)
        For Each w As DblMatcherWorker In m_workers
            w.GetMatches(lst)
        Next

        Return lst
    End Function

    Private Sub CompareFiles()
        Dim max As Int32 = m_file1.RecordCount
        Trace(">CompareFiles")

        ' Chunk size; a zero or negative setting means 50000 records.
        Dim idx As Int32 = Me.m_param.IndexMaxRecords
        If (idx <= 0) Then
            idx = 50000
        End If
        Try
            Dim rc As Int32
            If (m_file1.RecordCount <= idx) Then
                'small enough
                Me.m_selfidx = (m_file2.Id = m_file1.Id)
                Me.m_steps = 0
                Me.InitWorkers(1)
                CompareFiles(0, 0)
                Return
            End If

            Me.m_selfidx = False
            ' m_steps is the last zero-based chunk number: 120000 records with idx 50000 give 2
            ' (chunks at 0, 50000 and 100000), while 100000 records give 2 minus 1, so two chunks.
            Me.m_steps = max \ idx
            If ((max Mod idx) = 0) Then
                Me.m_steps -= 1
            End If

            Me.InitWorkers(0)
            ' m_cstep is a field so that TraceStep can report the current chunk; cancellation is
            ' checked before each chunk is built.
            For m_cstep = 0 To m_steps
                TraceStep(True)
                If (m_wh IsNot Nothing AndAlso m_wh.CancellationPending) Then
                    Exit For
                End If

                If (m_cstep = m_steps) Then
                    rc = 0
                Else
                    rc = idx
                End If
                CompareFiles(m_cstep * idx, rc)
            Next
        Finally
            TraceStep(False)
        End Try
    End Sub

    Private Sub TraceStep(running As Boolean)
        Dim state As String
        Dim bstep As Int32
        If (running) Then
            state = " CompareFiles running"
        Else
            state = "<CompareFiles done"
            bstep = m_cstep - 1
        End If
        bstep = m_cstep
        If (bstep > m_steps + 1) Then
            bstep -= 1
        End If

        Dim dt As Double = m_sw.ElapsedMilliseconds
        dt = dt / 1000
        Dim rs, rh As Double
        ' Throughput stays 0 until time has passed and progress exists: 5000 records after 20 s
        ' give 250 records/s and 900000 records/h.
        If (dt > 0 AndAlso m_recp > 0) Then
            rs = Math.Round(m_recp / dt, 1)
            rh = Math.Round(m_recp / dt * 3600.0, 1)
        End If
        dt = Math.Round(dt, 1)

        Dim ss As String = state + " - step={0}/{1}, recp={2}, totalTime={3} s, records/s={4}; records/h={5}; compareTime={6} s; indexBuildTime={7} s; indexLookupTime={8} s; compareCount={9}; matchCount={10}; normalizeCount={11}; tokenizeCount={12}; workers={13}; indexMatchCountAvg={14}"
        Trace(ss, bstep, m_steps + 1, Math.Round(m_recp, 0), dt, rs, rh, Math.Round(m_stCompareTime / 1000.0, 1), Math.Round(m_stIndexBuildTime / 1000.0, 1), Math.Round(m_stIndexLookupTime / 1000.0, 1), m_stCompareCount, m_stMatchCount, m_stNormalizeCount, m_stTokenizeCount, Me.m_workers.Count, Math.Round(Me.m_stIndexResultsCountAvg, 1))
        ' Restarts the running total that NotifyProgress tests to decide when to trace again.
        Me.m_tracep = 0
    End Sub

#Region "File matching"
    Private Sub CompareFiles(offset As Int32, rc As Int32)
        Dim t As Int64

        Trace(">InitIndex")
        t = Me.m_sw.ElapsedMilliseconds
        ' Build time adds up over all chunks, whereas the compare counters are rebuilt from the
        ' workers after each batch.
        InitIndex(offset, rc)
        m_stIndexBuildTime += (m_sw.ElapsedMilliseconds - t)
        Trace("<InitIndex")

        If (m_wh IsNot Nothing AndAlso m_wh.CancellationPending) Then
            Return
        End If

        Trace(">CompareFiles(offset={0}, rc={1})", offset, rc)
        If (m_selfidx) Then
            Dim lst As List(Of DblMatcherRecord) = Me.GetIndexedRecords()
            m_recnt = lst.Count
            If (offset = 0) Then
                NotifyProgress(0)
            End If
            CompareRecords(lst, 0)
        Else
            Dim cmd As trig.sql.SqlSelectCommand
            ' For the same file spread over several chunks, file2 is re-read with file1's sort
            ' order, which is the order InitIndex also uses in this case.
            If (m_file1.Id = m_file2.Id) Then
                cmd = PrepareSelectCmd(m_file1, Me.m_param.File1SortOrder, Me.m_param.IgnoreDuplicates, Me.m_param.IncludeIds)
            Else
                cmd = New trig.sql.SqlSelectCommand
                With cmd
                    .From = m_file2.Table
                    ' With IgnoreDuplicates and a dedup date set, rows whose entry in the dedup
                    ' table has the Supprimé state are left out.
                    If (Me.m_param.IgnoreDuplicates AndAlso m_file2.DdblDate <> trig.TDateTime.NullDate) Then
                        Dim w As String = "not exists (select null from {0} where ({0}.id = {1}.id) and ({0}.rstate = {2}))"
                        w = String.Format(w, m_file2.TableDdbl, m_file2.Table, CInt(DblDedupRecState.Supprimé))
                        .Where = w
                    End If
                End With
            End If

            Dim rd As trig.TDataReader
            ' m_recnt is 0 only before the first chunk, so the count query runs once; later chunks
            ' stream file2 again without counting it.
            If (m_recnt = 0) Then
                rd = m_cn.ExecuteReaderWithCount(cmd.GetSelectCommand, cmd.GetCountCommand("c", m_cn.SqlFormatter))
                m_recnt = rd.RecordCount
                NotifyProgress(0)
            Else
                rd = m_cn.ExecuteReader(cmd.GetSelectCommand)
            End If

            Try
                ' Ordinals are set for every chunk because each chunk opens a new reader over
                ' file2.
                m_src2.SetOrdinals(m_flst.GetOrdinals(rd, False))
                Me.CompareRecords(rd)
            Finally
                If (rd IsNot Nothing) Then
                    rd.Close()
                End If
            End Try
        End If
        Trace("<CompareFiles")
    End Sub
#End Region

    Private Overloads Sub CompareRecords(rd As trig.TDataReader)
        Dim cnt As Int32
        Dim offset As Int32
        Dim max As Int32 = m_workers.Count
        Dim lst As New List(Of DblMatcherRecord)

        offset = 0
        ' file2 is read in batches of at most 10000 rows, and offset is the position of each batch
        ' within the stream. A cancellation in mid-batch still compares the rows already read
        ' before leaving.
        Do
            cnt = 0
            lst.Clear()

            While (rd.Read)
                If (m_wh IsNot Nothing AndAlso m_wh.CancellationPending) Then
                    Exit While
                End If

                lst.Add(New DblMatcherRecord(m_src2, rd))
                cnt += 1
                If (cnt = 10000) Then
                    Exit While
                End If
            End While

            If (lst.Count = 0) Then
                Exit Do
            End If

            CompareRecords(lst, offset)
            If (m_wh IsNot Nothing AndAlso m_wh.CancellationPending) Then
                Exit Do
            End If
            offset += lst.Count
        Loop
    End Sub

    Private Overloads Sub CompareRecords(rlst As List(Of DblMatcherRecord), offset As Int32)
        Dim runAsync As Boolean = (m_workers.Count > 1)
        ' Every worker gets the whole list, with starting points spread by tc: 10000 records and 3
        ' workers give starts 0, 3333 and 6666.
        Dim tc As Int32 = rlst.Count \ m_workers.Count
        Dim start As Int32 = 0

        Dim lstt As New List(Of DblMatcherWorkerThread)
        Dim nonotif As Boolean = (m_workers.Count = 1)
        For Each w As DblMatcherWorker In m_workers
            Dim wt As New DblMatcherWorkerThread(w, rlst, start, offset, nonotif)
            lstt.Add(wt)
            If (runAsync) Then
                wt.RunAsync()
            Else
                wt.Run()
            End If
            start += tc
        Next

        ' Threads are joined before counters are read, so the figures below cover the whole batch.
        If (runAsync) Then
            For Each wt As DblMatcherWorkerThread In lstt
                wt.WaitForEnd()
            Next
        End If
        If (Not nonotif) Then
            ' Each worker handles every record of the batch, so the count reported is records
            ' times workers; NotifyProgress divides it back.
            NotifyProgress(rlst.Count * m_workers.Count)
        End If

        Dim ridxcnt As Int32
        Dim ridxtot As Double
        ' Totals are rebuilt from the workers' own counters rather than added to, which is why
        ' they are reset first.
        m_stCompareCount = 0
        m_stCompareTime = 0
        m_stMatchCount = 0
        m_stIndexLookupTime = 0
        m_stNormalizeCount = 0
        m_stTokenizeCount = 0
        For Each w As DblMatcherWorker In m_workers
            m_stCompareCount += w.CompareCount
            m_stMatchCount += w.MatchCount
            m_stCompareTime += w.CompareTime
            m_stIndexLookupTime += w.IndexLookupTime
            m_stNormalizeCount += w.NormalizeCount
            m_stTokenizeCount += w.TokenizeCount

            ' Average matches per index lookup, over the workers with at least one lookup: 300/100
            ' and 100/100 give (3 + 1) / 2 = 2.
            If (w.IndexLookupCount > 0) Then
                ridxtot += (CType(w.IndexMatchCount, Double) / CType(w.IndexLookupCount, Double))
                ridxcnt += 1
            End If
        Next
        If (ridxcnt = 0) Then
            m_stIndexResultsCountAvg = 0.0
        Else
            m_stIndexResultsCountAvg = (ridxtot / ridxcnt)
        End If
    End Sub

    Public Overrides Function CompareRecords(r1 As trig.ITDataRecord, r2 As trig.ITDataRecord, ByRef res() As DblComparerResults) As Int32
        ' A one-off comparison uses a fresh worker, leaving the workers that hold the index
        ' untouched.
        Dim w As New DblMatcherWorker(Me)
        Return w.CompareRecords(r1, r2, res)
    End Function

    Friend Sub NotifyProgress(rc As Int32)
        Dim cp, lp As Int32
        Dim doTrace As Boolean

        Dim x As UnitComparerList = m_flst
        ' Worker threads call this concurrently; the comparer list serves as the shared lock
        ' object.
        SyncLock x
            If (m_recp < 0) Then
                lp = -1
                m_recp = 0
                doTrace = False
            Else
                lp = CInt(m_recp) \ 100
                ' m_recp counts file2 records handled across all chunks and workers. With 3 chunks
                ' and 4 workers, rct is 12, and a batch of 10000 seen by 4 workers adds 40000 /
                ' 12, about 3333; after every chunk has seen the batch, the total is 10000.
                Dim rct As Int32 = (Me.m_steps + 1) * m_workers.Count
                m_recp += rc / rct

                m_tracep += rc
                ' A trace line is written each time the running total lands on a multiple of 2000
                ' × rct.
                doTrace = ((m_tracep Mod (2000 * rct)) = 0)
            End If
        End SyncLock

        If (doTrace) Then
            TraceStep(True)
        End If

        If (m_wh Is Nothing) Then
            Return
        End If

        cp = CInt(m_recp) \ 100
        ' A message goes out only when progress enters a new block of 100: moving from 1234 to
        ' 1310 reports 1300 of m_recnt. Because the first call leaves lp at -1, 0 is always
        ' reported.
        If (lp <> cp) Then
            cp = (cp * 100)
            m_wh.NotifierAvancement(String.Format("Recherche de correspondances, enregistrement {0}/{1}", cp, Me.m_recnt), cp, m_recnt)
        End If
    End Sub
    Private m_steps As Int32
    Private m_cstep As Int32
    Private m_recp As Double
    Private m_recnt As Int32
    Private m_tracep As Int64

    Private Function GetIndexedRecords() As List(Of DblMatcherRecord)
        Dim lst As New List(Of DblMatcherRecord)
        For Each w As DblMatcherWorker In m_workers
            ' Records are gathered in worker order, the order in which InitIndex filled the
            ' workers.
            w.GetIndexedRecords(lst)
        Next

        Return lst
    End Function
#End Region

#Region "Index matcher workers"
    Private Sub InitIndex(offset As Int32, rc As Int32)
        Me.m_ioffset = offset

        Dim rd As trig.TDataReader = m_ireader
        ' The index reader is opened once and kept across chunks, so each later chunk continues
        ' where the previous one stopped; Run disposes it.
        If (rd Is Nothing) Then
            If (m_file1.Id <> m_file2.Id) Then
                m_ireader = DblMatcherBase.OpenReader(m_file1, String.Empty, Me.m_param.IgnoreDuplicates, Me.m_param.IncludeIds)
            Else
                m_ireader = DblMatcherBase.OpenReader(m_file1, Me.m_param.File1SortOrder, Me.m_param.IgnoreDuplicates, Me.m_param.IncludeIds)
            End If
            rd = m_ireader

            ' On opening, the rows before offset are skipped; if the file ends first, no index is
            ' built.
            Dim [of] As Int32 = offset
            While ([of] > 0)
                If (Not rd.Read) Then
                    Exit While
                End If
                [of] -= 1
            End While
            If ([of] > 0) Then
                Return
            End If
        End If

        ' Ordinals are read once because the same reader serves every chunk.
        If (offset = 0) Then
            m_src1.SetOrdinals(m_flst.GetOrdinals(rd, True))
        End If

        Dim wcnt As Int32 = m_workers.Count
        ' Each worker except the last asks for rc \ wcnt rows; the rows it reads are taken off rc
        ' and added to offset, and the last worker takes what is left. For example, 50000 rows
        ' over 3 workers give 16666, 16666 and 16668.
        Dim wrc As Int32 = rc \ wcnt
        Dim ci As Int32 = 0
        For Each w As DblMatcherWorker In m_workers
            ci += 1
            If (ci = wcnt) Then
                w.ReadIndex(rd, rc, offset)
            Else
                wrc = w.ReadIndex(rd, wrc, offset)
                rc -= wrc
                offset += wrc
            End If
        Next
    End Sub

    Private Sub InitWorkers(wcnt As Int32)
        Me.m_workers.Clear()

        ' Zero asks for a count based on the processor count. ThreadsRatio scales it, truncated
        ' with a floor of 1 (8 cores × 0.5 give 4). Without a ratio, 3 cores give 2, more than 3
        ' give three quarters rounded down (8 give 6), and 1 or 2 are kept as they are.
        If (wcnt <= 0) Then
            wcnt = Environment.ProcessorCount
            If (Me.m_param.ThreadsRatio > 0) Then
                wcnt = CInt(Math.Truncate(wcnt * Me.m_param.ThreadsRatio))
                If (wcnt <= 0) Then
                    wcnt = 1
                End If
            Else
                If (wcnt = 3) Then
                    wcnt = 2
                    ' then 4 becomes 3.
                ElseIf (wcnt > 3) Then
                    wcnt = (wcnt * 3) \ 4
                End If
            End If
        End If

        Do While (wcnt > 0)
            m_workers.Add(New DblMatcherWorker(Me))
            wcnt -= 1
        Loop
    End Sub

    Private m_workers As New List(Of DblMatcherWorker)
    Private m_ioffset As Int32
    Private m_ireader As trig.TDataReader
#End Region

    Private Sub InitFields()
        m_flst = New UnitComparerList()
        Dim ucls As UnitComparer

        ' Without explicit fields, file1's default dedup fields are used.
        Dim fld() As DblFieldId = m_param.Fields
        If (fld Is Nothing) Then
            fld = m_file1.DefaultDedupFields
        End If

        Dim w As Double
        For Each f As DblFieldId In fld
            w = m_sec.Weight(f)
            ' A field with no positive weight gets no generic comparer.
            If (w <= 0.0) Then
                Continue For
            End If

            ' Name, first name, address, postcode, city and email fields are skipped here because
            ' dedicated comparers are added after the loop. Those comparers are added whatever fld
            ' holds and whatever their weight, whenever their Create returns one.
            Select Case (f)
                Case DblFieldId.Nom, DblFieldId.Prénom
                    Continue For

                Case DblFieldId.Adr1, DblFieldId.Adr2, DblFieldId.Adr3
                    Continue For

                Case DblFieldId.CodePostal, DblFieldId.Ville
                    Continue For

                Case DblFieldId.Email
                    Continue For

                Case Else
                    ucls = UnitComparer.Create(m_file1, m_file2, New DblFieldId() {f}, False)
                    If (ucls Is Nothing) Then
                    Else
                        m_flst.Add(ucls)
                    End If
            End Select
        Next

        '' prenoms
        ucls = UnitComparer.Create(m_file1, m_file2, DblFieldId.Prénom, True)
        If (ucls Is Nothing) Then
        Else
            m_flst.Add(ucls)
        End If

        '' villes
        ucls = UnitComparerCity.Create(m_file1, m_file2)
        If (ucls Is Nothing) Then
        Else
            m_flst.Add(ucls)
        End If

        ' emails
        ucls = UnitComparerEmail.Create(m_file1(DblFieldId.Email), m_file2(DblFieldId.Email))
        If (ucls Is Nothing) Then
        Else
            m_flst.Add(ucls)
        End If

        ' adresses
        ucls = UnitComparer.Create(m_file1, m_file2, New DblFieldId() {DblFieldId.Adr1, DblFieldId.Adr2, DblFieldId.Adr3}, True)
        If (ucls Is Nothing) Then
        Else
            m_flst.Add(ucls)
        End If

        '' noms
        ucls = UnitComparer.Create(m_file1, m_file2, DblFieldId.Nom, True)
        If (ucls Is Nothing) Then
        Else
            m_flst.Add(ucls)
        End If

        ' This runs once every comparer is in the list, so indices follow the final order: generic
        ' fields first, then first name, city, email, address and name.
        m_flst.SetIndices()
    End Sub

    Public Overridable Function CreateComparer() As DblComparer
        Return New DblComparer(m_file1.Projet, Me.m_sec)
    End Function

    Public Overridable Function CreateIndex(nrm As DblNormalizer, pindex As Int32) As DblMatcherIndex
        Return New DblMatcherIndexQgram(nrm, pindex)
    End Function

    ''' <summary>
    ''' Builds a q-gram index with the PerfIndex setting directly, without going through the
    ''' overridable overload.
    ''' </summary>
    Public Function CreateIndex(nrm As DblNormalizer) As DblMatcherIndex
        Return New DblMatcherIndexQgram(nrm, Me.m_param.PerfIndex)
    End Function
End Class

''' <summary>
''' Loads the comparison settings: named configuration sections, each a SecRecord with per-field
''' weights and distance caps plus an optional scores table. The XML comes from
''' DblComparerConfig.xml in the controller's user directory when that file exists, otherwise from
''' the embedded resource. ReadConfigDoc turns each Config element into a SecRecord, and the section
''' whose id sorts first becomes Default. GetScoreFromDist then turns an edit distance and a length
''' into a score from 0 to 100, using the table or a formula.
''' </summary>
Public Class DblComparerConfig
    Private Shared Function GetNumValue(v As String, def As Decimal) As Decimal
        ' Missing or empty text gives the default. Other text is parsed with the invariant
        ' culture, so the decimal separator is a dot and malformed text throws.
        If String.IsNullOrEmpty(v) Then Return def
        Return System.Convert.ToDecimal(v, System.Globalization.NumberFormatInfo.InvariantInfo)
    End Function

    ''' <summary>
    ''' The row is chosen by each Scores element's dmax attribute, and its comma-separated values
    ''' fill columns 0, 1 and so on. Elements with dmax of 0 or less, or with no values, are
    ''' ignored, and when dmax repeats the last element wins. With no usable element the result is a
    ''' single zero cell.
    ''' </summary>
    Private Shared Function ParseScoresTable(e As System.Xml.XmlElement) As Double(,)
        Dim scores As New Dictionary(Of Integer, List(Of Double))
        Dim maxval As Integer
        Dim maxlen As Integer

        For Each te As System.Xml.XmlElement In e.SelectNodes("Scores")
            Dim dmax As Integer = trig.trig_lib.NInteger(te.GetAttribute("dmax"))
            If dmax > 0 Then
                maxval = Math.Max(maxval, dmax)
                Dim tl As New List(Of Double)
                For Each s As String In te.InnerText.Split(","c)
                    s = s.Trim
                    If Not String.IsNullOrEmpty(s) Then
                        tl.Add(Double.Parse(s, System.Globalization.NumberFormatInfo.InvariantInfo))
                    End If
                Next
                If tl.Count > 0 Then
                    maxlen = Math.Max(maxlen, tl.Count - 1)
                    scores(dmax) = tl
                End If
            End If
        Next

        Dim ar(maxval, maxlen) As Double

        ' Each row from 2 upward that has no element of its own copies the nearest defined row
        ' below it, or the smallest defined row if none lies below. Example: with rows 3 and 6
        ' defined, rows 2, 4 and 5 become copies of row 3, while rows 0 and 1 stay zero.
        maxval = Integer.MaxValue
        For Each i As Integer In scores.Keys
            maxval = Math.Min(maxval, i)
            Dim tl As List(Of Double) = scores(i)
            For j As Integer = 0 To tl.Count - 1
                ar(i, j) = tl(j)
            Next
        Next

        For i As Integer = 2 To ar.GetUpperBound(0)
            If Not scores.ContainsKey(i) Then
                Dim tl As List(Of Double) = scores(maxval)
                For j As Integer = 0 To tl.Count - 1
                    ar(i, j) = tl(j)
                Next
            Else
                maxval = i
            End If
        Next

        Return ar
    End Function

    Public Sub New(c As DblController)
        Dim fn As String
        Dim doc As New System.Xml.XmlDocument
        ' With no resolver, loading fetches no external DTDs or entities.
        doc.XmlResolver = Nothing
        fn = System.IO.Path.Combine(c.UserDir, "DblComparerConfig.xml")
        If System.IO.File.Exists(fn) Then
            doc.Load(fn)
        Else
            ' Falls back to the copy compiled into the assembly as a manifest resource.
            fn = String.Format("prisarex.{0}", "DblComparerConfig.xml")
            Using rs As System.IO.Stream = Me.GetType.Assembly.GetManifestResourceStream(fn)
                doc.Load(rs)
            End Using
        End If

        m_cd = ReadConfigDoc(doc)
        ' Default is the section whose id sorts first (current culture, ignoring case), not the
        ' first one in the file. A document with no Config elements makes Values(0) throw.
        m_def = m_cd.Values(0)
    End Sub

    Public ReadOnly Property [Default] As SecRecord
        Get
            Return m_def
        End Get
    End Property

    Private m_cd As SortedList(Of String, SecRecord)
    Private m_def As SecRecord
    Public ReadOnly Property ConfigCount() As Integer
        Get
            Return m_cd.Count
        End Get
    End Property
    Public ReadOnly Property ConfigIds() As IList(Of String)
        Get
            Return m_cd.Keys
        End Get
    End Property

    Default Public ReadOnly Property Configuration(id As String) As SecRecord
        Get
            ' Null, empty and unknown ids all return Nothing rather than the default section.
            If String.IsNullOrEmpty(id) Then Return Nothing
            Dim r As SecRecord = Nothing
            If m_cd.TryGetValue(id, r) Then
                Return r
            End If
            Return Nothing
        End Get
    End Property

    Private Function ReadConfigDoc(d As System.Xml.XmlDocument) As SortedList(Of String, SecRecord)
        ' Ids compare ignoring case, so ids that repeat or differ only in case keep the last
        ' element read.
        Dim r As New SortedList(Of String, SecRecord)(StringComparer.CurrentCultureIgnoreCase)
        For Each e As System.Xml.XmlElement In d.SelectNodes("/Prisarex/Config")
            Dim id As String = e.GetAttribute("id")
            r(id) = New SecRecord(id, e)
        Next
        Return r
    End Function

    Public Class SecField
        Public Sub New(weight As Integer)
            Me.Weight = weight
            ' Fields built with this constructor get DistMax 5. Fields read from XML default to
            ' weight 1 and DistMax 0, and 0 turns off the cutoff in GetScoreFromDist.
            Me.DistMax = 5
        End Sub
        Friend Sub New(e As System.Xml.XmlElement)
            Weight = GetNumValue(e.GetAttribute("w"), 1)
            DistMax = GetNumValue(e.GetAttribute("dmax"), 0)
        End Sub
        Public ReadOnly Weight As Double
        Public ReadOnly DistMax As Integer
    End Class
    Public Class SecRecord
        Dim m_id As String
        Sub New(id As String, cfg As System.Xml.XmlElement)
            m_id = id
            ' Every field id first gets a zero-weight placeholder, so fields absent from the XML
            ' still resolve and carry weight 0.
            InitArray()
            m_dmax = GetNumValue(cfg.GetAttribute("dmax"), 0)

            For Each fe As System.Xml.XmlElement In cfg.SelectNodes("Field")
                ' Field ids are matched by enum name, and an unknown name makes Enum.Parse throw.
                Dim fid As DblFieldId = System.Enum.Parse(GetType(DblFieldId), fe.GetAttribute("id"))
                m_fields(fid) = New SecField(fe)
            Next

            Dim e As System.Xml.XmlElement = cfg.SelectSingleNode("ScoresTable")
            If e IsNot Nothing Then
                m_scoretbl = ParseScoresTable(e)
            End If
        End Sub
        Private Sub InitArray()
            ' The array is sized to the largest enum value, so any DblFieldId can index m_fields
            ' directly.
            Dim maxval As Integer = 0
            For Each fid As Integer In System.Enum.GetValues(GetType(DblFieldId))
                maxval = Math.Max(fid, maxval)
            Next
            ReDim m_fields(maxval)
            For i As Integer = 0 To maxval
                m_fields(i) = New SecField(0)
            Next
        End Sub
        Public ReadOnly Property Id As String
            Get
                Return m_id
            End Get
        End Property
        Dim m_dmax As Integer
        Public ReadOnly Property DistMax As Integer
            Get
                Return m_dmax
            End Get
        End Property
        Private m_scoretbl(,) As Double
        Private m_fields() As SecField
        Default Public ReadOnly Property Field(index As Integer) As SecField
            Get
                Return m_fields(index)
            End Get
        End Property
        Public ReadOnly Property Weight(index As Integer) As Double
            Get
                Return m_fields(index).Weight
            End Get
        End Property
        ''' <summary>
        ''' The checks run in order: a distance above a positive dmax gives -1, a distance that
        ''' reaches the length gives 0, and a distance of zero or less gives 100. Without a table
        ''' the score is 100 / dist^(dist/length); for example, dist 3 and length 6 give CInt(57.7)
        ''' = 58.
        ''' </summary>
        Public Function GetScoreFromDist(dist As Integer, length As Integer, dmax As Integer) As Integer
            If dmax > 0 AndAlso dist > dmax Then
                Return -1
            End If

            If dist >= length Then
                Return 0
            End If

            If dist <= 0 Then
                Return 100
            End If

            If m_scoretbl Is Nothing Then
                Return CInt(100 / (dist ^ (dist / length)))
            End If

            ' The table is read at column dist-1 and row length, with length clamped to the last
            ' row, and a distance past the last column scores 0. Example: dist 2 and length 7 with
            ' rows up to 6 read cell (6, 1).
            dist = dist - 1

            Dim ub0 As Integer = m_scoretbl.GetUpperBound(1)
            If dist > ub0 Then Return 0
            ub0 = m_scoretbl.GetUpperBound(0)
            If length > ub0 Then length = ub0

            Return CInt(100 * m_scoretbl(length, dist))
        End Function
    End Class

End Class

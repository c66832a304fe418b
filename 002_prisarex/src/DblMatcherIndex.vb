' Defines the common part of a record index. IndexRecords reads rows from a data reader, wraps
' each one in a DblMatcherRecord and hands it to the derived IndexRecord, which must add it to
' m_records and index it. Lookup then fills a list with positions that resolve through the default
' Record property, and helpers derive a key's token list and remove repeated positions.
Imports trig

Public MustInherit Class DblMatcherIndex
    Implements IDisposable

    Protected m_norm As DblNormalizer
    Protected m_perfIndex As Integer
    Protected m_tlst As New List(Of String)
    Protected m_records As List(Of DblMatcherRecord)

    Protected MustOverride Sub IndexRecord(ByVal r As DblMatcherRecord)
    Public MustOverride Sub Lookup(ByVal r As DblMatcherRecord, ByVal rlst As List(Of Integer))

    Protected Sub New(ByVal norm As DblNormalizer, ByVal pi As Integer)
        m_norm = norm
        m_perfIndex = pi
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_records.Count
        End Get
    End Property

    Default Public ReadOnly Property Record(ByVal index As Integer) As DblMatcherRecord
        Get
            Return m_records(index)
        End Get
    End Property

    Public Overridable Function IndexRecords(
        ByVal rd As TDataReader,
        ByVal src As DblMatcherSource,
        ByVal count As Integer,
        ByVal wh As DblWorkerHelper) As Integer

        If m_records Is Nothing Then
            ' A positive count sizes the list, with at least 50000 slots; a later call clears and
            ' reuses the existing list.
            m_records = New List(Of DblMatcherRecord)(Math.Max(count, 50000))
        Else
            m_records.Clear()
        End If

        While rd.Read()
            If (Not wh Is Nothing) AndAlso wh.CancellationPending Then Exit While
            Dim rec As New DblMatcherRecord(src, rd)
            IndexRecord(rec)
            ' A count of zero or less reads to the end of the reader, while count = 3 stops after
            ' three rows, and cancellation stops earlier. The result is the number of records the
            ' derived class kept.
            If count > 0 Then
                count -= 1
                If count = 0 Then Exit While
            End If
        End While
        Return m_records.Count
    End Function

    Public Overridable Sub GetIndexedRecords(ByVal lst As List(Of DblMatcherRecord))
        lst.AddRange(m_records)
    End Sub

    ''' <summary>
    ''' Fills the shared m_tlst buffer, whose content is valid only until the next call; excluded
    ''' tokens are included because filter is False.
    ''' </summary>
    Protected Overridable Sub InitTokensList(ByVal rec As DblMatcherRecord)
        m_tlst.Clear()
        GetRecordKey(rec).AddTokensToCollection(m_tlst, False)
    End Sub

    Protected Function GetRecordKey(ByVal rec As DblMatcherRecord) As DblMatcherString
        Dim f As DblField = rec.KeyField
        Dim kv As DblMatcherString

        'Special email handling
        If (Not f Is Nothing) AndAlso (f.FieldId = DblFieldId.Email) Then
            ' For an email key, only the user-name part of the address is normalized and used as
            ' the key.
            Dim ea As DblEmailAddr = DblEmailAddr.TokenizeAddr(rec.KeyRawValue)
            kv = m_norm.GetString(ea.userName, True)
        Else
            'Default
            kv = rec.KeyValue
            ' DblMatcherString is a structure, so kv is a copy, and normalizing it here does not
            ' store the result in the record.
            If kv.norm Is Nothing Then

                kv = m_norm.GetString(kv.raw, True)
            End If
        End If
        Return kv
    End Function

    Private m_dupflt As New Dictionary(Of Integer, DBNull)

    Protected Sub FilterDuplicates(ByVal rlst As List(Of Integer))
        Dim i As Integer

        m_dupflt.Clear()
        ' Walking backwards keeps the last occurrence of each position and lets RemoveAt run
        ' without shifting items not yet visited; for example, [4, 7, 4] becomes [7, 4].
        For i = rlst.Count - 1 To 0 Step -1
            Dim idx As Integer = rlst(i)

            If m_dupflt.ContainsKey(idx) Then
                rlst.RemoveAt(i)
            Else
                m_dupflt(idx) = DBNull.Value
            End If
        Next
    End Sub

    Protected Function GetSize(ParamArray objects() As Object) As Long
        ' Measures size as the byte length of the objects serialized with BinaryFormatter to a
        ' temporary file, which is deleted afterwards; every object must be serializable.
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim sz As Long
        Dim f As String = IO.Path.GetTempFileName()
        Dim fs As IO.FileStream = IO.File.OpenWrite(f)

        bf.Serialize(fs, objects)
        fs.Flush()
        sz = fs.Length
        fs.Close()

        IO.File.Delete(f)

        Return sz
    End Function

    Public Overridable Function GetSize() As Long
        Return 0
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Code ajouté par Visual Basic pour implémenter correctement le modèle Dispose pouvant être supprimé.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Insérez votre code de nettoyage dans Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class

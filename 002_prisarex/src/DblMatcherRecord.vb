' Holds one row prepared for matching: its id and, for each column ordinal of its source, the raw
' text in a DblMatcherString. The normalized form and tokens of those values are computed later
' through PrepareValues, and the key accessors go through the source's key field index.
Imports trig

Public Class DblMatcherRecord
    Private m_src As DblMatcherSource
    Private m_id As Integer
    Private m_values() As DblMatcherString

    Friend Sub New(ByVal src As DblMatcherSource, ByVal r As ITDataRecord)
        Init(src, r)
    End Sub

    Friend Sub Init(ByVal src As DblMatcherSource, ByVal r As ITDataRecord)
        m_src = src
        Dim c As Integer
        Dim x As Integer
        Dim ord() As Integer = src.Ordinals

        c = ord.Length
        ' The value array is reused when Init is called again with the same number of ordinals.
        If m_values Is Nothing OrElse m_values.Length <> c Then
            ReDim m_values(c - 1)
        End If

        While c > 0
            c -= 1
            x = ord(c)

            ' A negative ordinal gives an empty raw value instead of reading a column.
            If x < 0 Then
                m_values(c).SetRawValue(String.Empty)
            Else
                m_values(c).SetRawValue(r.GetString(x))
            End If
        End While
        m_id = r.GetInteger("id")
    End Sub

    Public ReadOnly Property FileId() As Integer
        Get
            Return m_src.FileId
        End Get
    End Property

    Public ReadOnly Property Id() As Integer
        Get
            Return m_id
        End Get
    End Property

    Default Public ReadOnly Property Value(ByVal index As Integer) As DblMatcherString
        Get
            Return m_values(index)
        End Get
    End Property

    Public ReadOnly Property RawValue(ByVal index As Integer) As String
        Get
            Return m_values(index).raw
        End Get
    End Property

    Public ReadOnly Property KeyField() As DblField
        Get
            Return m_src.KeyField
        End Get
    End Property

    Public ReadOnly Property KeyValue() As DblMatcherString
        Get
            Return Me.Value(m_src.KeyFieldIndex)
        End Get
    End Property

    Public ReadOnly Property KeyRawValue() As String
        Get
            Return RawValue(m_src.KeyFieldIndex)
        End Get
    End Property

    Public Overloads Function Equals(ByVal rec As DblMatcherRecord) As Boolean
        ' Records are equal when they come from the same file and share an id, whatever their
        ' values.
        If (m_src.FileId <> rec.FileId) OrElse (Me.Id <> rec.Id) Then Return False
        Return True
    End Function

    Friend Sub PrepareValues(ByVal index As Integer, ByVal count As Integer, ByVal cmp As DblComparer, ByVal tokenize As Boolean)
        ' Only the first value of the range is checked, and if it is already normalized the whole
        ' range is skipped. Calling through the array element updates the stored structure in
        ' place.
        If Not m_values(index).norm Is Nothing Then Exit Sub
        While count > 0
            m_values(index).PrepareValues(cmp, tokenize)
            index += 1
            count -= 1
        End While
    End Sub
End Class

''' <summary>
''' Holds one field value in raw form, with its normalized text and tokens computed lazily by
''' PrepareValues. Being a structure, it is copied on assignment, so derived values stay with the
''' copy that computed them.
''' </summary>
Public Structure DblMatcherString
    Private m_norm As String
    Private m_raw As String
    'tokens is not excluded then filtered during the lookup operation if requested
    Private m_tokens() As String
    'normalized tokens excluded during the list operation
    Private m_excltk() As String

    Friend Sub New(ByVal raw As String, ByVal norm As String, ByVal tokens() As String, ByVal excltk() As String)
        m_raw = raw
        m_norm = norm
        m_tokens = tokens
        m_excltk = excltk
    End Sub

    Friend Sub SetRawValue(ByVal raw As String)
        ' Clears the derived values so an earlier normalization never outlives a new raw value.
        m_raw = raw
        m_norm = Nothing
        m_tokens = Nothing
        m_excltk = Nothing
    End Sub

    Public ReadOnly Property raw() As String
        Get
            Return m_raw
        End Get
    End Property

    Public ReadOnly Property norm() As String
        Get
            Return m_norm
        End Get
    End Property

    Friend ReadOnly Property tokens() As String()
        Get
            Return m_tokens
        End Get
    End Property

    Public Function IsEmpty() As Boolean
        ' This is also true before PrepareValues has run, since norm is then Nothing.
        Return String.IsNullOrEmpty(m_norm)
    End Function

    Public Sub AddTokensToCollection(ByVal sc As List(Of String), ByVal filter As Boolean)
        ' An untokenized value contributes its whole normalized text as one entry, and filter =
        ' True leaves out the excluded tokens.
        If m_tokens Is Nothing Then
            sc.Add(m_norm)
        Else
            sc.AddRange(m_tokens)
            If Not filter AndAlso (Not m_excltk Is Nothing) Then sc.AddRange(m_excltk)
        End If
    End Sub

    Friend Sub PrepareValues(ByVal cmp As DblComparer, ByVal tokenize As Boolean)
        If m_norm Is Nothing Then
            ' Empty or Nothing raw text normalizes to an empty string and is never tokenized.
            If String.IsNullOrEmpty(m_raw) Then
                m_norm = String.Empty
            Else
                m_norm = cmp.NormalizeText(m_raw)
                If tokenize Then cmp.Normalizer.Tokenize(m_norm, m_tokens, m_excltk)
            End If
        End If
    End Sub
End Structure

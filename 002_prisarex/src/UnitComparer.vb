''' <summary>
''' Pairs the fields of two data files that one comparison covers, and scores a first-file record
''' against a second-file record. Create keeps the requested fields that each file has, and yields
''' Nothing when either side has none. SetIndex gives each field a slot in the records' values,
''' numbering both sides from the same start. GetOrdinals, PrepareValues and Compare rely on those
''' slots, so SetIndex must run first. Comparison goes through a DblComparer: field to field when
''' each side has one field, otherwise by pooling each side's values.
''' </summary>
Public Class UnitComparer
    Protected m_tokenize As Boolean
    Protected m_f1, m_f2 As FieldList
    Private m_onefield As Boolean
    Private m_allfields As FieldList()
    ''' <summary>
    ''' First slot and slot count of this comparer; they stay -1 and 0 until SetIndex runs.
    ''' </summary>
    Private m_index As Integer = -1
    Private m_count As Integer = 0


    Public Shared Function Create(f1 As DblDatafile, f2 As DblDatafile, ids As DblFieldId(), tokenize As Boolean) As UnitComparer
        Dim f As DblField
        Dim l1 As New List(Of DblField), l2 As New List(Of DblField)
        For Each id In ids
            f = f1(id) : If f IsNot Nothing Then l1.Add(f)
            f = f2(id) : If f IsNot Nothing Then l2.Add(f)
        Next

        ' When one of the files has none of the requested fields there is nothing to pair, so the
        ' caller gets Nothing.
        If l1.Count = 0 OrElse l2.Count = 0 Then Return Nothing

        Return New UnitComparer(l1.ToArray, l2.ToArray, tokenize)
    End Function

    Public Shared Function Create(f1 As DblDatafile, f2 As DblDatafile, ids As DblFieldId()) As UnitComparer
        Return Create(f1, f2, ids, True)
    End Function

    Public Shared Function Create(f1 As DblDatafile, f2 As DblDatafile, id As DblFieldId, tokenize As Boolean) As UnitComparer
        Return Create(f1, f2, New DblFieldId() {id}, tokenize)
    End Function

    Public Sub New(fields1 As DblField(), fields2 As DblField(), tokenize As Boolean)
        m_f1 = CreateFieldList(fields1)
        m_f2 = CreateFieldList(fields2)
        m_tokenize = tokenize
        ' Only exactly one field per side takes the direct path; two fields against one use the
        ' pooled path in Compare.
        m_onefield = (m_f1.Count = 1 AndAlso m_f2.Count = 1)
        m_allfields = New FieldList() {m_f1, m_f2}
    End Sub

    Private Function CreateFieldList(fields As DblField()) As FieldList
        Dim lst As New List(Of UnitComparer.Field)
        For Each f In fields
            lst.Add(New UnitComparer.Field(f))
        Next
        Return New FieldList(lst)
    End Function

    Public ReadOnly Property Index As Integer
        Get
            Return m_index
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_count
        End Get
    End Property

    ''' <summary>
    ''' Matches the field by reference within the side that f1 selects, and returns its slot, or -1.
    ''' </summary>
    Public Function GetFieldIndex(fld As DblField, f1 As Boolean) As Integer
        Dim lst As FieldList = If(f1, m_f1, m_f2)
        For Each fld1 In lst
            If fld1.field Is fld Then Return fld1.Index
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Both sides take the same slots, because a first-file record is read through m_f1 and a
    ''' second-file record through m_f2. Example: from index 5, two first-file fields take 5-6 and
    ''' three second-file fields take 5-7; Count becomes 3 and 8 is returned as the next comparer's
    ''' start.
    ''' </summary>
    Friend Function SetIndex(index As Integer) As Integer
        Dim i As Integer
        Dim maxindex As Integer = 0
        For Each lst In m_allfields
            i = index
            For Each fld In lst
                fld.SetIndex(i)
                i = i + 1
            Next
            maxindex = Math.Max(maxindex, i)
        Next
        m_index = index
        m_count = maxindex - m_index
        Return maxindex
    End Function

    ''' <summary>
    ''' Stores each field's column ordinal in r at that field's slot, so ord must be longer than the
    ''' highest slot.
    ''' </summary>
    Friend Sub GetOrdinals(r As trig.ITDataRecord, f1 As Boolean, ord As Integer())
        Dim lst As FieldList = If(f1, m_f1, m_f2)
        For Each fld1 In lst
            ord(fld1.Index) = r.GetOrdinal(fld1.field.ColumnName)
        Next
    End Sub

    Friend Sub PrepareValues(i As DblMatcherRecord, cmp As DblComparer)
        i.PrepareValues(m_index, m_count, cmp, m_tokenize)
    End Sub

    Public Overridable Function Compare(cmp As DblComparer, i1 As DblMatcherRecord, i2 As DblMatcherRecord) As DblComparerResults()
        Dim fld1 As Field, fld As DblField = Nothing, index As Integer, r As DblComparerResults
        If m_onefield Then
            r = Compare1(cmp, i1, i2, 0)
        Else
            ' Clears the values pooled by an earlier call, so only this pair is scored.
            cmp.ClearValues()
            For Each fld1 In m_f1
                index = fld1.Index
                ' The first field of the first side serves as reference for the pooled score.
                If fld Is Nothing Then fld = fld1.field
                cmp.AddValue1(i1(index))
            Next
            For Each fld1 In m_f2
                index = fld1.Index
                cmp.AddValue2(i2(index))
            Next
            r = cmp.CompareValues(fld)
        End If
        Return New DblComparerResults() {r}
    End Function

    ''' <summary>
    ''' Reads the same slot from both records. This relies on SetIndex having given the second
    ''' side's field at that position the same slot; position 1 reads slot Index+1 on both.
    ''' </summary>
    Protected Function Compare1(cmp As DblComparer, i1 As DblMatcherRecord, i2 As DblMatcherRecord, index As Integer) As DblComparerResults
        Dim fld1 As Field = m_f1(index)
        Dim i As Integer = fld1.Index
        Return cmp.Compare(i1(i), i2(i), fld1.field)
    End Function

    Protected Class Field
        Public ReadOnly field As DblField
        Private m_index As Integer = -1

        Public Sub New(f As DblField)
            field = f
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return m_index
            End Get
        End Property

        Friend Sub SetIndex(index As Integer)
            m_index = index
        End Sub
    End Class

    Protected Class FieldList
        Implements IEnumerable(Of Field)

        Private m_lst As List(Of Field)

        Public Sub New(lst As List(Of Field))
            m_lst = lst
        End Sub

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Field) Implements System.Collections.Generic.IEnumerable(Of Field).GetEnumerator
            Return m_lst.GetEnumerator
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return m_lst.GetEnumerator
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_lst.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Field
            Get
                Return m_lst(index)
            End Get
        End Property
    End Class

End Class

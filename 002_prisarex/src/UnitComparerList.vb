''' <summary>
''' Holds the comparers of a match in order and lays out their shared value slots. SetIndices starts
''' each comparer at the slot after the previous one's last, so slots run from 0 with no overlap
''' between comparers. GetOrdinals sizes its array from the highest slot, so SetIndices must run
''' before it. GetFieldIndex returns the slot from the first comparer holding the field, or -1.
''' </summary>
Public Class UnitComparerList
    Implements IEnumerable(Of UnitComparer)

    Private m_lst As New List(Of UnitComparer)

    Public Sub Add(uc As UnitComparer)
        m_lst.Add(uc)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_lst.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As UnitComparer
        Get
            Return m_lst(index)
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of UnitComparer) Implements System.Collections.Generic.IEnumerable(Of UnitComparer).GetEnumerator
        Return m_lst.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_lst.GetEnumerator
    End Function

    Public Function GetFieldIndex(fld As DblField, f1 As Boolean) As Integer
        Dim i As Integer
        For Each fld1 In m_lst
            i = fld1.GetFieldIndex(fld, f1)
            If i >= 0 Then Return i
        Next
        Return -1
    End Function

    Private m_maxindex As Integer = -1

    Friend Sub SetIndices()
        Dim start As Integer = 0
        For Each u In m_lst
            start = u.SetIndex(start)
        Next
        ' Example: comparers spanning 2 and 3 slots end at 5, so m_maxindex is 4 and GetOrdinals
        ' returns five ordinals; with no comparers it stays -1 and the array is empty.
        m_maxindex = start - 1
    End Sub

    Friend Function GetOrdinals(r As trig.ITDataRecord, f1 As Boolean) As Integer()
        Dim ret(m_maxindex) As Integer
        For Each u In m_lst
            u.GetOrdinals(r, f1, ret)
        Next
        Return ret
    End Function

End Class

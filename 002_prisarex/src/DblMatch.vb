''' <summary>
''' Holds one candidate pair of record ids and its score. Equality and hashing use only the two ids,
''' so the same pair with different scores counts as one, and sorting orders by id1, then id2.
''' </summary>
Public Structure DblMatch
    Implements IComparable(Of DblMatch)

    Public Sub New(id1 As Int32, id2 As Int32, score As Int32)
        Me.id1 = id1
        Me.id2 = id2
        Me.score = score
    End Sub

    Public ReadOnly id1 As Int32
    Public ReadOnly id2 As Int32
    Public ReadOnly score As Int32

    Public Overrides Function Equals(obj As Object) As Boolean
        If Not (TypeOf (obj) Is DblMatch) Then
            Return False
        End If

        Dim other As DblMatch = DirectCast(obj, DblMatch)
        If (Me.id1 <> other.id1 OrElse Me.id2 <> other.id2) Then
            Return False
        End If

        Return True
    End Function

    Public Overrides Function GetHashCode() As Int32
        ' id1 goes into the high 32 bits and id2 into the low 32 bits, and the 64-bit value is
        ' hashed.
        Return ((CType(Me.id1, UInt64) << 32) Or CType(Me.id2, UInt64)).GetHashCode()
    End Function

    Public Function CompareTo(other As DblMatch) As Int32 Implements IComparable(Of DblMatch).CompareTo
        Dim rv As Int32 = (Me.id1 - other.id1)
        If (rv = 0) Then
            rv = (Me.id2 - other.id2)
        End If

        Return rv
    End Function
End Structure

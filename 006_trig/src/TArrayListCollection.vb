' Wraps a private ArrayList as a non-generic ICollection with indexed reads, IndexOf and ToArray.
' The public constructor copies a given collection; subclasses use the protected constructor and
' InitArray, then work on m_Items directly.
Imports System.Collections

Public Class TArrayListCollection
    Implements ICollection

    Protected m_Items As ArrayList

    Protected Sub New()
        InitArray(Nothing)
    End Sub

    Public Sub New(ByVal items As ICollection)
        InitArray(items)
    End Sub

    ''' <summary>
    ''' Always starts a new list, so calling it again drops earlier contents. Nothing gives an empty
    ''' collection, and AddRange copies the references, so later changes to the source collection
    ''' are not seen.
    ''' </summary>
    Protected Sub InitArray(ByVal items As ICollection)
        m_Items = New ArrayList
        If Not items Is Nothing Then
            m_Items.AddRange(items)
        End If
    End Sub

#Region " Item: wrap the ArrayList class item implementation "
    ''' <summary>
    ''' Same bounds rule as ArrayList: an index outside 0..Count-1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return m_Items.Item(index)
        End Get
    End Property

    Public Function IndexOf(ByVal value As Object) As Integer
        Return m_Items.IndexOf(value)
    End Function
#End Region

#Region " Convert collection to array "
    Public Function ToArray() As Object()
        Return m_Items.ToArray
    End Function
#End Region

#Region " ICollection implementation "
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        m_Items.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return m_Items.Count
        End Get
    End Property

    ''' <summary>
    ''' The ArrayList enumerator becomes invalid if m_Items is changed during enumeration.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Return m_Items.GetEnumerator
    End Function

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return m_Items.SyncRoot
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return m_Items.IsSynchronized
        End Get
    End Property
#End Region

End Class

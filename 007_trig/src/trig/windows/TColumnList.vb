' Holds the columns of a TBaseCombobox in a private ArrayList and exposes them through IList,
' adding strongly typed Add, Insert and Item members for TColumn. Every member that changes the
' list calls the owner's ColumnListChanged right after the ArrayList operation, so the owner
' always sees the updated contents. Read-only members pass straight through to the ArrayList. The
' untyped IList members cast to TColumn and forward to the typed ones, so both paths notify the
' owner the same way.
Namespace trig.windows
Public Class TColumnList
    Implements IList
    ''' <summary>
    ''' Owning combobox, set once by the Friend constructor and told about every change to the list.
    ''' </summary>
    Private m_parent As TBaseCombobox
    Private m_list As New ArrayList
    Friend Sub New(ByVal cb As TBaseCombobox)
        MyBase.New()
        m_parent = cb
    End Sub

    Default Public Property Item(ByVal index As Integer) As TColumn
        Get
            Return CType(m_list.Item(index), TColumn)
        End Get
        Set(ByVal Value As TColumn)
            ' The owner is notified only after the replacement succeeds; a bad index throws before
            ' ColumnListChanged runs.
            m_list.Item(index) = Value
            m_parent.ColumnListChanged()
        End Set
    End Property

    ''' <summary>
    ''' Returns the ArrayList position of the new column, for example 0 for the first column added.
    ''' </summary>
    Public Function Add(ByVal c As TColumn) As Integer
        Dim i As Integer
        i = m_list.Add(c)
        m_parent.ColumnListChanged()
        Return i
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As TColumn)
        m_list.Insert(index, value)
        m_parent.ColumnListChanged()
    End Sub

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        m_list.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return m_list.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return m_list.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return m_list.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return m_list.GetEnumerator
    End Function

    ''' <summary>
    ''' A value that is not a TColumn fails the CType cast before the list is touched, so nothing is
    ''' added and the owner is not notified.
    ''' </summary>
    Private Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Return Add(CType(value, TColumn))
    End Function

    Public Sub Clear() Implements IList.Clear
        m_list.Clear()
        m_parent.ColumnListChanged()
    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Return m_list.Contains(value)
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Return m_list.IndexOf(value)
    End Function

    Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        Insert(index, CType(value, TColumn))
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return m_list.IsFixedSize
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return m_list.IsReadOnly
        End Get
    End Property

    Private Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Item(index)
        End Get
        Set(ByVal Value As Object)
            Item(index) = CType(Value, TColumn)
        End Set
    End Property

    Public Sub Remove(ByVal value As Object) Implements IList.Remove
        ' ColumnListChanged runs even when the value was not in the list and nothing was removed.
        m_list.Remove(value)
        m_parent.ColumnListChanged()
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        m_list.RemoveAt(index)
        m_parent.ColumnListChanged()
    End Sub


End Class
End Namespace

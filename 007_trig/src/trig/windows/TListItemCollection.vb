' Item collection for list controls, built from an enum type, any enumerable or a collection. Each
' collection owns one null item with value Nothing; list controls set its text and compare it by
' reference, and IncludeNullItem inserts it at index 0 or removes it from there. The typed indexer
' and the FindItemBy methods work on the inherited m_Items through TListItem's shared lookups.
Imports trig
Namespace trig.windows
Public Class TListItemCollection
    Inherits TArrayListCollection

    Private m_IncludeNullItem As Boolean
    ''' <summary>
    ''' One null item per collection; its identity stays the same, so reference comparisons against
    ''' it keep working.
    ''' </summary>
    Private m_NullItem As New TListItem(Nothing, String.Empty)

    '   Create a list with one item for each value of an enumeration
    Public Shared Function FromEnumType(ByVal et As Type) As TListItemCollection
        Dim lst As New List(Of TListItem)
        For Each v As Object In [Enum].GetValues(et)
            ' Each item's value is the boxed enum member and its text is the member name, e.g. a
            ' member A = 0 gives value A and text "A".
            lst.Add(New TListItem(v, [Enum].GetName(et, v)))
        Next
        Return New TListItemCollection(lst)
    End Function

    '   Create a list from any enumerable, reusing list items and named values
    Public Shared Function FromEnumerable(ByVal en As IEnumerable) As TListItemCollection
        Dim lst As New List(Of TListItem)
        Dim nv As TNamedValue
        For Each obj As Object In en
            If TypeOf obj Is TListItem Then
                ' An existing TListItem is added as is, so the same instance can sit in more than
                ' one collection.
                lst.Add(CType(obj, TListItem))
            ElseIf TypeOf obj Is TNamedValue Then
                nv = CType(obj, TNamedValue)
                lst.Add(New TListItem(nv.Value, nv.Text))
            Else
                ' Every other element becomes an item with its ToString text, so elements must not
                ' be Nothing.
                lst.Add(New TListItem(obj, obj.ToString()))
            End If
        Next
        Return New TListItemCollection(lst)
    End Function

    Public Shared Function FromCollection(ByVal co As ICollection) As TListItemCollection
        Return FromEnumerable(co)
    End Function

    Protected Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal co As ICollection)
        MyBase.New(co)
    End Sub

    Public ReadOnly Property NullItem() As TListItem
        Get
            Return m_NullItem
        End Get
    End Property

    Friend Property NullItemText() As String
        Get
            Return m_NullItem.Text
        End Get
        Set(ByVal value As String)
            m_NullItem.SetText(value)
        End Set
    End Property

    Public Property IncludeNullItem() As Boolean
        Get
            Return m_IncludeNullItem
        End Get
        Set(ByVal value As Boolean)
            If value = m_IncludeNullItem Then Exit Property
            SetIncludeNullItem(value)
        End Set
    End Property

    Protected Sub SetIncludeNullItem(ByVal include As Boolean)
        ' Before the inner list exists nothing changes, and the flag keeps its old value.
        If m_Items Is Nothing Then Exit Sub
        If include Then
            ' Prevents a second copy of the null item.
            If m_Items.IndexOf(m_NullItem) >= 0 Then Exit Sub
            m_Items.Insert(0, m_NullItem)
        Else
            ' Removes only when the null item sits at index 0; otherwise the list and the flag
            ' stay as they are.
            If m_Items(0) IsNot m_NullItem Then Exit Sub
            m_Items.RemoveAt(0)
        End If
        ' The flag is updated only after an actual insert or removal.
        m_IncludeNullItem = include
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As TListItem
        Get
            ' Casts the stored element, so every element must be a TListItem.
            Return CType(m_Items(index), TListItem)
        End Get
    End Property

    Public Function FindItemByValue(ByVal value As String, ByVal ignoreCase As Boolean) As TListItem
        Return TListItem.FindItemByValue(m_Items, value, ignoreCase)
    End Function

    Public Function FindItemByValue(ByVal value As String) As TListItem
        Return TListItem.FindItemByValue(m_Items, value, False)
    End Function

    Public Function FindItemByValue(ByVal value As Integer) As TListItem
        Return TListItem.FindItemByValue(m_Items, value)
    End Function

    Public Function FindItemByRef(ByVal value As Object) As TListItem
        Return TListItem.FindItemByRef(m_Items, value)
    End Function

End Class
End Namespace

' Defines a group header, a text caption that spans Colspan columns, and the list that stores a
' column's group headers. Changing a header's text makes the owning list refresh its column.
' Changing its span, or adding, removing or clearing entries through the list, makes the column
' lay out again. A header learns its owning list either from the constructor used by AddNew or
' from SetList.
Imports System.Collections
Imports System.ComponentModel

Namespace trig.windows

<DesignTimeVisible(False)> _
Public Class TGridGroupHeader
    Inherits Component

    Const DefaultText As String = "GroupHeader"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Colspan values of zero or less are stored as 1.
    ''' </summary>
    Friend Sub New(ByVal lst As TGridGroupHeaderList, ByVal text As String, ByVal colspan As Integer)
        Me.m_List = lst
        Me.m_Text = text
        Me.m_Colspan = colspan
        If Me.m_Colspan <= 0 Then
            Me.m_Colspan = 1
        End If
    End Sub

    ''' <summary>
    ''' Takes the header out of its previous list before switching owners; assigning the same list
    ''' again does nothing.
    ''' </summary>
    Friend Sub SetList(ByVal lst As TGridGroupHeaderList)
        If m_List Is lst Then
            Return
        End If
        If m_List IsNot Nothing Then
            m_List.Remove(Me)
        End If
        m_List = lst
    End Sub

    Dim m_List As TGridGroupHeaderList
    Dim m_Text As String = DefaultText
    <DefaultValue(DefaultText)> _
    Public Property Text() As String
        Get
            Return m_Text
        End Get
        Set(ByVal Value As String)
            m_Text = Value
            If m_List IsNot Nothing Then
                m_List.Refresh()
            End If
        End Set
    End Property
    Dim m_Colspan As Integer = 1
    <DefaultValue(1)> _
    Public Property Colspan() As Integer
        Get
            Return m_Colspan
        End Get
        Set(ByVal Value As Integer)
            ' An unchanged value returns early to avoid a needless layout. Values of zero or less
            ' become 1.
            If m_Colspan = Value Then
                Return
            End If
            m_Colspan = Value
            If m_Colspan <= 0 Then
                m_Colspan = 1
            End If
            If m_List IsNot Nothing Then
                m_List.Layout()
            End If
        End Set

    End Property
End Class

''' <summary>
''' Wraps an ArrayList for one column and forwards changes that affect column layout to that column.
''' Members without a column do nothing.
''' </summary>
Public Class TGridGroupHeaderList
    Implements IList

    Private m_Column As TGridColumn

    Friend Sub New(ByVal c As TGridColumn)
        MyBase.New()
        Me.m_Column = c
    End Sub


    Friend Sub Refresh()
        If Not m_Column Is Nothing Then
            m_Column.Refresh()
        End If
    End Sub

    Friend Sub Layout()
        If Not m_Column Is Nothing Then
            m_Column.Layout()
        End If
    End Sub


    Private m_List As New ArrayList

    ''' <summary>
    ''' Add does not set the header's owning list, so text and span changes on a header added this
    ''' way do not reach the column.
    ''' </summary>
    Public Function Add(ByVal gh As TGridGroupHeader) As Integer
        Dim result As Integer = m_List.Add(gh)
        Me.Layout()
        Return result
    End Function

    Public Function AddNew(ByVal text As String, ByVal colspan As Integer) As TGridGroupHeader
        Dim gh As TGridGroupHeader = New TGridGroupHeader(Me, text, colspan)
        Me.Add(gh)
        Return gh
    End Function

    Public Sub Remove(ByVal gh As TGridGroupHeader)
        m_List.Remove(gh)
        Me.Layout()
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        m_List.RemoveAt(index)
        Me.Layout()
    End Sub


    ''' <summary>
    ''' Replacing an entry here does not trigger a layout, unlike Add, Remove and Clear.
    ''' </summary>
    Public Default Property Item(ByVal index As Integer) As TGridGroupHeader
        Get
            Return DirectCast(m_List(index), TGridGroupHeader)
        End Get
        Set(ByVal Value As TGridGroupHeader)
            m_List(index) = Value
        End Set
    End Property

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return m_List.Count
        End Get
    End Property
    Public Sub Clear() Implements IList.Clear
        m_List.Clear()
        Me.Layout()
    End Sub

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        m_List.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return m_List.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return m_List.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_List.GetEnumerator()
    End Function

    ''' <summary>
    ''' The non-generic IList members cast to TGridGroupHeader, so any other object type throws
    ''' InvalidCastException.
    ''' </summary>
    Private Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Return Me.Add(DirectCast(value, TGridGroupHeader))
    End Function

    Private Function System_Collections_IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        Return m_List.Contains(value)
    End Function

    Private Function System_Collections_IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return m_List.IndexOf(value)
    End Function

    ''' <summary>
    ''' Insert goes straight to the inner list and, unlike Add, triggers no layout.
    ''' </summary>
    Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        m_List.Insert(index, CType(value, TGridGroupHeader))
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return m_List.IsFixedSize
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return m_List.IsReadOnly
        End Get
    End Property

    Private Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal Value As Object)
            Me.Item(index) = DirectCast(Value, TGridGroupHeader)
        End Set
    End Property

    Private Sub System_Collections_IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Me.Remove(DirectCast(value, TGridGroupHeader))
    End Sub
End Class
End Namespace

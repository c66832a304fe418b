' Presents a DataTable as a bindable list of its DataRows, refilled from DataTable.Select using a
' stored filter expression and sort string. Sort and filter requests from a bound control update
' those strings and rebuild the list, raising a single Reset each time. The constructor builds one
' property descriptor per table column, so a bound grid sees the columns as item properties, and
' each descriptor reads and writes the row value for its column. Table row events are turned into
' ItemChanged notifications, or into a full refresh when a row is deleted.
Imports System.ComponentModel
Imports System.Data
Imports System.Text

''' <summary>
''' An instance of this class is used in the DataSource of a bindingSource.
''' 
''' This class provide functions for sorting and filtering, and raise to the bindingSource an event
''' that the list of items changed.
''' </summary>
''' <remarks>
''' ITypedList is implemented to let DataGridView display columns according to the columns of the table
''' </remarks>
Public Class TStaticDataView
    Inherits BindingList(Of DataRow)
    Implements ITypedList, IBindingListView

    ''' <summary>
    ''' Assigning m_dt also hooks the row handlers, because the field is declared WithEvents. The
    ''' descriptor collection is built before Refresh raises Reset, so a grid that asks for
    ''' GetItemProperties at that point finds it ready.
    ''' </summary>
    Public Sub New(dt As DataTable, filter As String, sortOrder As String)
        MyBase.New()
        Me.m_dt = dt
        Me.m_filter = filter
        Me.m_sortOrder = sortOrder
        ' prepare the columns to be displayed according to the table
        Dim pdList As New List(Of TStaticViewPropertyDescriptor)
        Dim dcol As DataColumn
        For Each dcol In dt.Columns
            pdList.Add(New TStaticViewPropertyDescriptor(dcol))
        Next
        m_pc = New PropertyDescriptorCollection(pdList.ToArray, False)
        'now populate
        Refresh(Me.m_filter, Me.m_sortOrder)
    End Sub

    Private WithEvents m_dt As DataTable
    Private m_filter As String
    Private m_sortOrder As String
    Private m_pc As PropertyDescriptorCollection
    ''' <summary>
    ''' The last Select result, in the same order as the list items, so an index in this array is
    ''' also the list index of that row.
    ''' </summary>
    Private m_rows As DataRow()

    Public Sub Refresh()
        Refresh(Me.m_filter, Me.m_sortOrder)
    End Sub

    Public Sub Refresh(filter As String, sortOrder As String)
        Dim lce As Boolean = Me.RaiseListChangedEvents
        Me.RaiseListChangedEvents = False
        Try
            Me.m_filter = filter
            Me.m_sortOrder = sortOrder
            Me.ClearItems()
            ' A Nothing or empty filter selects every row, and an empty sort keeps the table's own
            ' row order.
            Me.m_rows = Me.m_dt.Select(m_filter, m_sortOrder)
            Dim drow As DataRow
            For Each drow In Me.m_rows
                Me.Add(drow)
            Next
        Finally
            ' The caller's setting is restored first, so the per-row Add calls stay silent while
            ' the final Reset still reaches bound controls, even when Select throws.
            Me.RaiseListChangedEvents = lce
            ' always raise events, even if some error occurred
            Me.OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
        End Try
    End Sub


    Public ReadOnly Property Table As DataTable
        Get
            Return Me.m_dt
        End Get
    End Property

#Region "ITypedList"

    Public Function GetItemProperties(listAccessors() As PropertyDescriptor) _
        As System.ComponentModel.PropertyDescriptorCollection _
        Implements System.ComponentModel.ITypedList.GetItemProperties
        ' Only the top-level list is described; requests for nested lists through accessors get
        ' Nothing.
        If listAccessors Is Nothing OrElse listAccessors.Length = 0 Then
            Return Me.m_pc
        End If
        Return Nothing
    End Function

    Public Function GetListName(listAccessors() As PropertyDescriptor) As String Implements System.ComponentModel.ITypedList.GetListName
        If listAccessors Is Nothing OrElse listAccessors.Length = 0 Then
            Return Me.m_dt.TableName
        End If
        Return String.Empty
    End Function

#End Region ' ITypedList

#Region "Sorting"

    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property IsSortedCore As Boolean
        Get
            ' m_sortProp is set only by ApplySort with at least one description, and
            ' RemoveSortCore clears it.
            Return Not (Me.m_sortProp Is Nothing)
        End Get
    End Property

    Private m_sortDir As ListSortDirection = ListSortDirection.Ascending
    Private m_sortProp As PropertyDescriptor

    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        Get
            Return Me.m_sortDir
        End Get
    End Property

    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        Get
            Return Me.m_sortProp
        End Get
    End Property

    Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
        If prop Is Nothing Then
            Me.RemoveSortCore()
        Else
            ' A single-column sort goes through ApplySort, so both paths build the sort string the
            ' same way.
            Me.ApplySort(New ListSortDescriptionCollection(New ListSortDescription() {New ListSortDescription(prop, direction)}))
        End If
    End Sub

    Private m_sortDesc As ListSortDescriptionCollection

    Protected Overrides Sub RemoveSortCore()
        Me.m_sortDir = ListSortDirection.Ascending
        Me.m_sortProp = Nothing
        Me.m_sortDesc = Nothing
        ' With the sort order cleared, Select returns rows in table order; this also drops any
        ' sort order passed to the constructor.
        Me.m_sortOrder = Nothing
        Me.Refresh()
    End Sub

    Public Sub ApplySort(sorts As ListSortDescriptionCollection) Implements System.ComponentModel.IBindingListView.ApplySort
        If sorts Is Nothing OrElse sorts.Count = 0 Then
            'remove sort
            Me.RemoveSortCore()
        Else
            ' apply sort
            Me.m_sortDesc = sorts
            Dim strSort As New StringBuilder
            Dim lsd As ListSortDescription
            For Each lsd In sorts
                ' BindingList reports only one sort property and direction, so the first
                ' description is the one exposed through SortPropertyCore and SortDirectionCore.
                If strSort.Length = 0 Then
                    'first
                    Me.m_sortProp = lsd.PropertyDescriptor
                    Me.m_sortDir = lsd.SortDirection
                Else
                    strSort.Append(","c)
                End If
                ' For example, Name ascending plus Date descending gives "[Name],[Date] DESC".
                strSort.Append("["c).Append(lsd.PropertyDescriptor.Name).Append("]"c)
                If lsd.SortDirection = ListSortDirection.Descending Then
                    strSort.Append(" DESC")
                End If
            Next
            ' The whole sort string is replaced, while the current filter is kept for the refresh.
            Me.m_sortOrder = strSort.ToString
            Me.Refresh()
        End If
    End Sub

#End Region ' Sorting

#Region "Filtering"

    Public Property Filter As String Implements System.ComponentModel.IBindingListView.Filter
        Get
            Return Me.m_filter
        End Get
        Set(value As String)
            ' The list is refilled at once with the new expression and the current sort order.
            Me.m_filter = value
            Me.Refresh()
        End Set
    End Property

    Public Sub RemoveFilter() Implements System.ComponentModel.IBindingListView.RemoveFilter
        Me.m_filter = Nothing
        Me.Refresh()
    End Sub

    Public ReadOnly Property SortDescriptions As System.ComponentModel.ListSortDescriptionCollection Implements System.ComponentModel.IBindingListView.SortDescriptions
        Get
            Return Me.m_sortDesc
        End Get
    End Property

    Public ReadOnly Property SupportsAdvancedSorting As Boolean Implements System.ComponentModel.IBindingListView.SupportsAdvancedSorting
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFiltering As Boolean Implements System.ComponentModel.IBindingListView.SupportsFiltering
        Get
            Return True
        End Get
    End Property

#End Region ' Filtering

#Region "Events"

    Protected Overrides ReadOnly Property SupportsChangeNotificationCore As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' This handles both RowChanged and RowDeleted. A deletion refreshes the whole list because the
    ''' row leaves the Select result and later indices shift. For other actions, the row's position
    ''' in m_rows is reported; a row outside the last result, such as one just added or excluded by
    ''' the filter, gives -1.
    ''' </summary>
    Private Sub m_dt_RowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs) Handles m_dt.RowChanged, m_dt.RowDeleted
        If e.Action = DataRowAction.Delete Then
            Me.Refresh()
            Return
        End If
        Dim index As Integer
        ' m_rows stays Nothing until a Select has completed.
        If Me.m_rows IsNot Nothing Then
            index = Array.IndexOf(Me.m_rows, e.Row)
        Else
            index = -1
        End If
        OnListChanged(New ListChangedEventArgs(ListChangedType.ItemChanged, index))
    End Sub

#End Region ' Events

End Class ' TStaticDataView

''' <summary>
''' Describes a table column
''' </summary>
Friend NotInheritable Class TStaticViewPropertyDescriptor
    Inherits PropertyDescriptor
    ''' <summary>
    ''' The descriptor name is the column name. ApplySort places this name in brackets in the sort
    ''' string, so it must match a column Select knows.
    ''' </summary>
    Friend Sub New(dataColumn As DataColumn)
        MyBase.New(dataColumn.ColumnName, Nothing)
        Me.column = dataColumn
    End Sub

    ' column
    Private column As DataColumn

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Equality and the hash code both depend only on the wrapped column instance, so they agree
    ''' with each other.
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
        Dim descriptor As TStaticViewPropertyDescriptor = TryCast(other, TStaticViewPropertyDescriptor)
        If descriptor IsNot Nothing Then
            Return descriptor.column Is Me.column
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.column.GetHashCode
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        Dim row As DataRow = DirectCast(component, DataRow)
        ' A null cell comes back as DBNull.Value rather than Nothing.
        Return row(Me.column)
    End Function

    Public Overrides Sub ResetValue(component As Object)
        DirectCast(component, DataRow).Item(Me.column) = DBNull.Value
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
        DirectCast(component, DataRow).Item(Me.column) = value
        ' Writing the cell can also raise the table's RowChanged, which the view reports as
        ' ItemChanged.
        Me.OnValueChanged(component, EventArgs.Empty)
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides ReadOnly Property Attributes As System.ComponentModel.AttributeCollection
        Get
            ' Columns holding an IList get ListBindableAttribute(False), so binding does not treat
            ' the value as a child list. The array is one slot longer than the base set: with 2
            ' base attributes it has 3, and the new attribute goes into index 2.
            If GetType(System.Collections.IList).IsAssignableFrom(Me.PropertyType) Then
                Dim newAttributes(MyBase.Attributes.Count) As Attribute
                MyBase.Attributes.CopyTo(newAttributes, 0)
                newAttributes(newAttributes.Length - 1) = New ListBindableAttribute(False)
                Return New AttributeCollection(newAttributes)
            End If
            Return MyBase.Attributes
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentType As System.Type
        Get
            Return GetType(DataRow)
        End Get
    End Property

    Public Overrides ReadOnly Property IsBrowsable As Boolean
        Get
            ' Columns mapped as Hidden are not browsable, so a grid that generates columns
            ' automatically skips them.
            If Me.column.ColumnMapping = System.Data.MappingType.Hidden OrElse Not MyBase.IsBrowsable Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return Me.column.ReadOnly
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As System.Type
        Get
            Return Me.column.DataType
        End Get
    End Property

End Class ' TStaticViewPropertyDescriptor

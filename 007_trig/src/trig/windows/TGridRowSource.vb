' Abstract data provider behind a TGrid. Subclasses supply the row count and cell reads and
' writes, and the base class adds value formatting, checkbox handling, row geometry, sorting and a
' row-selection list on top. Row geometry uses either one fixed height plus the grid's RowPadding
' per row, or a per-row walk over GetRowHeight. Selection is an ArrayList of row indices kept in
' the order the rows were selected. Changes to it reach the grid through NotifyRowSelectionChange,
' which DisableRowSelectionEvents can hold back during batch work and raise once at the end.
' Deleting, moving and reordering rows go through overridable hooks that by default do nothing or
' return False.
Imports System.Collections

Namespace trig.windows
Public MustInherit Class TGridRowSource

    Public Enum CheckBoxState
        [Unchecked]
        Checked
        Hidden
        InactiveUnchecked
        InactiveChecked
    End Enum

    ''' <summary>
    ''' When True, row tops, total height and hit-testing are computed by multiplication. Subclasses
    ''' set it False so that geometry walks GetRowHeight row by row.
    ''' </summary>
    Protected m_FixedRowHeight As Boolean = True
    Private m_InnerRowHeight As Integer
    Private m_RowHeight As Integer             ' m_InnerRowHeight + 2 * RowMargin
    ''' <summary>
    ''' While True, selection notifications are not sent. m_rsevent_raise records that one was held
    ''' back, so it can be raised once when events are enabled again.
    ''' </summary>
    Private m_rsevent_disabled As Boolean = False
    Private m_rsevent_raise As Boolean
    ''' <summary>
    ''' Stays Nothing until the first row is selected. Holds row indices in the order they were
    ''' selected, and GetRowSelectionOrder exposes that order.
    ''' </summary>
    Private m_SelectedRows As ArrayList

    Protected m_Grid As TGrid
    Protected mbAllowCreations As Boolean = False
    Protected mbAllowUpdates As Boolean = False
    Protected mbAllowDeletions As Boolean = False

    Public MustOverride ReadOnly Property RowCount As Integer
    Public MustOverride Function GetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Object
    Public MustOverride Function SetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Hands itself to the grid's SetRowSource. m_Grid is not assigned here; it is set only through
    ''' SetGrid.
    ''' </summary>
    Public Sub New(ByVal parentGrid As TGrid)
        MyBase.New()
        If parentGrid IsNot Nothing Then
            parentGrid.SetRowSource(Me)
        End If
    End Sub

    Friend Sub SetGrid(ByVal parentGrid As TGrid)
        m_Grid = parentGrid
    End Sub

    ''' <summary>
    ''' Packs the values of the qualifying columns into values, in the grid's column order, and
    ''' stops once the array is full. Example: columns A (visible), B (hidden), C (visible) with
    ''' includeHiddenCols False give values(0)=A and values(1)=C. Slots past the last match are left
    ''' untouched.
    ''' </summary>
    Public Sub GetAllCellsValues(ByVal rowIndex As Integer, ByVal includeHiddenCols As Boolean, ByVal values() As Object)
        Dim col As TGridColumn
        Dim i As Integer = 0
        For Each col In m_Grid.Columns
            If col.Visible OrElse includeHiddenCols Then
                values(i) = GetCellValue(col, rowIndex)
                i += 1
                If i >= values.Length Then
                    Exit Sub
                End If
            End If
        Next
    End Sub

    Public Function GetAllCellsValues(ByVal rowIndex As Integer, ByVal includeHiddenCols As Boolean) As Object()
        ' Sized to the full column count, so when hidden columns are excluded the trailing slots
        ' stay Nothing.
        Dim values(m_Grid.Columns.Count - 1) As Object
        GetAllCellsValues(rowIndex, includeHiddenCols, values)
        Return values
    End Function

    ''' <summary>
    ''' Requires m_Grid to be set. Example: a height of 16 with RowMargin 2 stores 20 as the row
    ''' height.
    ''' </summary>
    Public Sub SetDefaultRowHeight(ByVal iHeight As Integer)
        m_InnerRowHeight = iHeight
        m_RowHeight = m_InnerRowHeight + 2 * m_Grid.RowMargin
    End Sub

    ''' <summary>
    ''' Both notifications do nothing while no grid is attached.
    ''' </summary>
    Protected Sub NotifyRowCountChange()
        If m_Grid IsNot Nothing Then m_Grid.RowCountChanged()
    End Sub

    Protected Sub NotifyDataChange()
        If m_Grid IsNot Nothing Then m_Grid.DataChanged()
    End Sub

#Region " Public properties "

    Public Property AllowUpdates As Boolean
        Get
            Return mbAllowUpdates
        End Get
        Set(value As Boolean)
            mbAllowUpdates = value
        End Set
    End Property

    Public ReadOnly Property AllowCreations As Boolean
        Get
            Return mbAllowCreations
        End Get
    End Property

    Public ReadOnly Property AllowDeletions As Boolean
        Get
            Return mbAllowDeletions
        End Get
    End Property

    Public ReadOnly Property Grid As TGrid
        Get
            Return m_Grid
        End Get
    End Property

    Public ReadOnly Property [ReadOnly] As Boolean
        Get
            ' A detached row source reports False.
            If m_Grid Is Nothing Then
                Return False
            Else
                Return m_Grid.ReadOnly
            End If
        End Get
    End Property

    Public ReadOnly Property DefaultRowHeight As Integer
        Get
            Return m_RowHeight
        End Get
    End Property

    Public ReadOnly Property IsRowHeightFixed As Boolean
        Get
            Return m_FixedRowHeight
        End Get
    End Property

    Public Overridable Function GetRowHeight(ByVal rowIndex As Integer) As Integer
        Return m_RowHeight
    End Function

    ''' <summary>
    ''' The default ignores the row and returns the column-wide list.
    ''' </summary>
    Public Overridable Function GetCellBoundList(ByVal col As TGridColumn, ByVal rowIndex As Integer) As IEnumerable
        Return col.ListValues
    End Function

    Public Overridable Function GetCellBoundListItem(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As Object
        Return Nothing
    End Function

#End Region

#Region " Optional row source service "

    Public Overridable Function CheckCellInputChar(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal c As Char) As Boolean
        Return True
    End Function

    Public Overridable Function CanEditCell(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Called by subclasses after they insert a row. When asked, it writes every column's
    ''' DefaultValue, hidden columns included, and then tells the grid the row count changed. It
    ''' needs m_Grid to be set.
    ''' </summary>
    Protected Sub AddNewRowInternal(ByVal rowIndex As Integer, ByVal bSetDefaultValues As Boolean)
        If bSetDefaultValues Then
            Dim col As TGridColumn
            For Each col In m_Grid.Columns
                SetCellValue(col, rowIndex, col.DefaultValue)
            Next col
        End If
        NotifyRowCountChange()
    End Sub

    Public Overridable Function AddNewRow(ByVal bSetDefaultValues As Boolean) As Boolean
        Return False
    End Function

    Protected Overridable Function DeleteRowInternal(ByVal row As Integer) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Selection indices are shifted and the grid notified only when the subclass reports a
    ''' successful delete.
    ''' </summary>
    Public Function DeleteRow(ByVal row As Integer) As Boolean
        If DeleteRowInternal(row) Then
            UpdateSelectedRows(row, -1)
            NotifyRowCountChange()
            Return True
        End If
        Return False
    End Function

    Public Overridable Function MoveRow(ByVal row As Integer, ByVal delta As Integer) As Boolean
        Return False
    End Function

    Public Overridable Function CellValueToString(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As String
        ' Nothing and DBNull both give empty text. After that, a non-empty TextFormatString takes
        ' priority over type-based formatting; Strings.Len returns a non-zero length, which reads
        ' as True.
        If value Is Nothing Or value Is DBNull.Value Then Return String.Empty
        Dim fs As String = col.TextFormatString
        If Strings.Len(fs) Then
            Return String.Format(fs, value)
        End If
        If TypeOf (value) Is Decimal Then
            Return trig.TString.FormatDecimalType(value)
        ElseIf TypeOf (value) Is DateTime Then
            Dim d As DateTime = value
            ' DateTime columns use the general date with short time ("g"); other columns holding
            ' dates show only the short date.
            If col.DataType = DbType.DateTime Then
                Return d.ToString("g")
            Else
                Return d.ToShortDateString
            End If
        End If
        Return value.ToString
    End Function

    Public Overridable Function CellValueFromString(ByVal col As TGridColumn,
    ByVal rowIndex As Integer, ByVal text As String) As Object
        ' Checkbox columns convert the text with CBool, which accepts text such as "True" or
        ' numbers. Other columns map empty text to Nothing and otherwise return the text
        ' unchanged.
        If col.Type = TGridColumn.ColumnType.Checkbox Then
            Return CBool(text)
        Else
            If text.Length = 0 Then
                Return Nothing
            End If
            Return text
        End If
    End Function

    Public Overridable Function GetCellCheckBoxState(ByVal col As TGridColumn, ByVal rowIndex As Integer) As CheckBoxState
        ' Index -1 and index RowCount, the new-row slot just past the last row, show the column
        ' default: any nonzero default is Checked. The base never returns Hidden or the Inactive
        ' states; overrides may.
        If rowIndex = -1 OrElse rowIndex = Me.RowCount Then
            If Convert.ToInt32(col.DefaultValue) <> 0 Then
                Return CheckBoxState.Checked
            Else
                Return CheckBoxState.Unchecked
            End If
        End If
        Dim value As Object = GetCellValue(col, rowIndex)
        ' Nothing and DBNull count as unchecked. Any nonzero number is Checked, and True converts
        ' to a nonzero value.
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return CheckBoxState.Unchecked
        ElseIf Convert.ToInt32(value) <> 0 Then
            Return CheckBoxState.Checked
        Else
            Return CheckBoxState.Unchecked
        End If
    End Function

    Public Overridable Function ToggleCheckboxState(ByVal col As TGridColumn, ByVal rowindex As Integer) As Boolean
        Dim curState As CheckBoxState = Me.GetCellCheckBoxState(col, rowindex)
        ' Hidden cells are left unwritten and return False. Checked writes False, and every other
        ' state, including InactiveChecked, writes True. The result is True whatever SetCellValue
        ' returns.
        If curState = TGridRowSource.CheckBoxState.Hidden Then
            Return False
        ElseIf curState = TGridRowSource.CheckBoxState.Checked Then
            SetCellValue(col, rowindex, False)
        Else
            SetCellValue(col, rowindex, True)
        End If
        Return True
    End Function

#End Region

#Region " Optional Row Height Service "

    Public Overridable Function GetRowTop(ByVal rowIndex As Integer) As Integer
        ' Example with fixed heights: row 3 with height 20 and padding 1 starts at 3 * 21 = 63.
        If rowIndex <= 0 Then Return 0
        If m_FixedRowHeight Then
            Return rowIndex * (m_RowHeight + m_Grid.RowPadding)
        Else
            Dim nRet As Integer = 0
            Dim iMax As Integer = RowCount - 1
            ' In variable mode the walk may include the new-row slot, but only when creations are
            ' allowed and the grid is not read-only.
            If AllowCreations And (Not [ReadOnly]) Then iMax += 1
            ' An index inside the range sums the rows before it. An index beyond it sums every
            ' row, which gives the bottom of the last row.
            If rowIndex <= iMax Then iMax = rowIndex - 1
            Dim i As Integer
            For i = 0 To iMax
                nRet += GetRowHeight(i) + m_Grid.RowPadding
            Next i
            Return nRet
        End If
    End Function

    ''' <summary>
    ''' Covers only the RowCount data rows, without the new-row slot. Every row adds its height plus
    ''' RowPadding.
    ''' </summary>
    Public Overridable Function ComputeGridHeight() As Integer
        Dim iMax As Integer = RowCount
        If m_FixedRowHeight Then
            Return iMax * (m_RowHeight + m_Grid.RowPadding)
        Else
            Dim nRet As Integer = 0
            iMax -= 1
            Dim i As Integer
            For i = 0 To iMax
                nRet += GetRowHeight(i) + m_Grid.RowPadding
            Next i
            Return nRet
        End If
    End Function

    ''' <summary>
    ''' Maps a y offset to a row and its top, with the new-row slot counting as a row when creations
    ''' are allowed and the grid is not read-only. Both outputs are reset first, so a False result
    ''' leaves -1 and 0.
    ''' </summary>
    Public Overridable Function GetRowIndexAtPosition(ByVal y As Integer, ByRef outRowIndex As Integer,
    ByRef outRowTop As Integer) As Boolean
        outRowIndex = -1
        outRowTop = 0
        Dim imax As Integer = RowCount
        If AllowCreations And Not [ReadOnly] Then
            imax += 1
        End If
        Dim i As Integer
        If m_FixedRowHeight Then
            ' Integer division picks the row. Example: y=45 with height 20 and padding 1 gives 45
            ' \ 21 = 2, with top 42.
            i = y \ (m_RowHeight + m_Grid.RowPadding)
            If i < 0 Or i >= imax Then
                Return False
            Else
                outRowIndex = i
                outRowTop = outRowIndex * (m_RowHeight + m_Grid.RowPadding)
                Return True
            End If
        Else
            Dim h As Integer
            Dim t As Integer = 0
            i = 0
            While i < imax
                h = GetRowHeight(i)
                ' Padding is added before every row except the first. Example: heights 20 and 30
                ' with padding 1 put row 0 at 0 to 19 and row 1 at 20 to 50, so y=25 returns row 1
                ' with top 20.
                If i > 0 Then h += m_Grid.RowPadding
                If t + h > y Then
                    outRowIndex = i
                    outRowTop = t
                    Return True
                End If
                i += 1
                t += h
            End While
        End If
        Return False
    End Function

#End Region

    Public Overridable Function GetCellTextColor(ByVal rowIndex As Integer, ByVal bAltRow As Boolean, ByVal col As TGridColumn) As Color
        Return Color.Empty
    End Function

    Public Overridable Function GetCellBackColor(ByVal rowIndex As Integer, ByVal bAltRow As Boolean, ByVal col As TGridColumn) As Color
        If bAltRow Then
            Return col.CellAltBackColor
        Else
            Return col.CellBackColor
        End If
    End Function

    Public Overridable Function GetCellFont(ByVal rowIndex As Integer, ByVal bAltRow As Boolean, ByVal col As TGridColumn) As Font
        Return Nothing
    End Function

    Public Overridable Function GetRowBackColor(ByVal rowIndex As Integer, ByVal bAltRow As Boolean) As Color
        If m_Grid Is Nothing Then
            ' Falls back to the control default colour while no grid is attached.
            Return Control.DefaultBackColor
        ElseIf bAltRow Then
            Return m_Grid.RowAltBackColor
        Else
            Return m_Grid.RowBackColor
        End If
    End Function

    Public Overridable Function GetRowDepth(ByVal rowIndex As Integer) As Integer
        Return 0
    End Function

    Public Overridable Function GetRowIndentation(ByVal rowIndex As Integer) As Integer
        Return 0
    End Function

    Public Overridable Function GetCellIcon(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Icon
        Return Nothing
    End Function

#Region " Sorting "

    ''' <summary>
    ''' The default does nothing. Overrides can call SortColumnOnText for a text-based ordering.
    ''' </summary>
    Public Overridable Sub Sort(ByVal sortColumn As TGridColumn)
    End Sub

    Private Structure ColumnTextSortItem
        Public RowIndex As Integer
        Public Text As String
    End Structure

    ''' <summary>
    ''' Empty texts always sort after non-empty ones, in either direction. m_desc flips the sign of
    ''' the culture-aware String.Compare result for descending order.
    ''' </summary>
    Private Class ColumnTextComparer
        Implements IComparer
        Dim m_desc As Integer
        Friend Sub New(ByVal desc As Boolean)
            If desc Then
                m_desc = -1
            Else
                m_desc = 1
            End If
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim s1 As String = DirectCast(x, ColumnTextSortItem).Text
            Dim s2 As String = DirectCast(y, ColumnTextSortItem).Text
            If Strings.Len(s1) = 0 Then
                If Strings.Len(s2) > 0 Then Return 1
                Return 0
            End If
            If Strings.Len(s2) = 0 Then Return -1
            Return m_desc * String.Compare(s1, s2)
        End Function
    End Class

    ''' <summary>
    ''' Sorting on the grid's selection column needs no subclass code. Selected rows come first in
    ''' their selection order, then unselected rows in ascending order, and the selection becomes
    ''' rows 0 to n-1. Example: 5 rows with selection [3,1] give the order 3,1,0,2,4, and the new
    ''' selection is [0,1]. Other columns go to the overridable Sort.
    ''' </summary>
    Friend Sub SortInternal(ByVal sortColumn As TGridColumn)
        If m_Grid Is Nothing Then Exit Sub
        Dim rowCount As Integer = Me.RowCount
        If rowCount = 0 Then Exit Sub
        If sortColumn IsNot m_Grid.SelectionColumn Then
            Sort(sortColumn)
        ElseIf Not m_SelectedRows Is Nothing Then
            ' Sort by selected or unselected
            Dim r As Integer, i As Integer, BF(rowCount - 1) As Integer
            ' The selected indices fill the front of the order array, and the unselected rows are
            ' appended after them.
            m_SelectedRows.CopyTo(BF, 0)
            r = m_SelectedRows.Count
            For i = 0 To rowCount - 1
                If m_SelectedRows.IndexOf(i) < 0 Then
                    BF(r) = i
                    r += 1
                End If
            Next i
            ReorderSortedRows(BF)
            ' rowCount is reused here as the number of selected rows, which become the first
            ' positions.
            rowCount = m_SelectedRows.Count
            m_SelectedRows.Clear()
            For i = 0 To rowCount - 1
                m_SelectedRows.Add(i)
            Next i
            Me.NotifyRowSelectionChange()
        End If
    End Sub

    ''' <summary>
    ''' Sorts by the first column in grid order that is sortable and has a nonzero SortOrder. It
    ''' calls the overridable Sort directly, so the selection-column handling in SortInternal does
    ''' not apply.
    ''' </summary>
    Public Sub Sort()
        If m_Grid Is Nothing Then Exit Sub
        Dim col As TGridColumn
        For Each col In m_Grid.Columns
            If col.Sortable AndAlso col.SortOrder <> 0 Then
                Sort(col)
                Exit Sub
            End If
        Next col
    End Sub

    ''' <summary>
    ''' rows(i) holds the old index of the row that should end up at position i. The default does
    ''' nothing.
    ''' </summary>
    Protected Overridable Sub ReorderSortedRows(ByVal rows() As Integer)
    End Sub

    ''' <summary>
    ''' Takes a snapshot of each row's display text and sorts on it; a negative SortOrder means
    ''' descending. Array.Sort does not keep rows with equal text in their original order.
    ''' </summary>
    Public Overridable Sub SortColumnOnText(ByVal sortColumn As TGridColumn)
        Dim nMax As Integer = Me.RowCount
        If nMax <= 0 Then Exit Sub
        Dim i As Integer
        Dim BF(nMax - 1) As ColumnTextSortItem
        For i = 0 To nMax - 1
            BF(i).RowIndex = i
            BF(i).Text = Me.CellValueToString(sortColumn, i, GetCellValue(sortColumn, i))
        Next
        Array.Sort(BF, New ColumnTextComparer(sortColumn.SortOrder < 0))
        Dim newOrder(nMax - 1) As Integer
        For i = 0 To nMax - 1
            newOrder(i) = BF(i).RowIndex
        Next
        ReorderSortedRows(newOrder)
        If Not m_SelectedRows Is Nothing Then
            Dim newSelectedRows As New ArrayList
            ' Each selected old index is mapped to its new position by finding it in newOrder, and
            ' the selection order is kept. Example: newOrder 2,0,1 moves old row 0 to position 1.
            For Each i In m_SelectedRows
                i = Array.IndexOf(newOrder, i)
                If i >= 0 Then newSelectedRows.Add(i)
            Next
            m_SelectedRows = newSelectedRows
            Me.NotifyRowSelectionChange()
        End If
    End Sub

#End Region

#Region " Row selection "

    Public Overridable Function CanSelectRow(ByVal rowIndex As Integer) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the selection by selecting rows again: rows before targetRow keep their index, and
    ''' the others shift by delta. Example: selection [1,5] after deleting row 3 becomes [1,4].
    ''' Clearing m_SelectedRows first makes SelectRow start a fresh list. Rows that fail its checks
    ''' are dropped, and each call notifies unless events are disabled.
    ''' </summary>
    Protected Overridable Sub UpdateSelectedRows(ByVal targetRow As Integer, ByVal delta As Integer)
        If m_SelectedRows Is Nothing Then Exit Sub
        Dim sr As ArrayList = m_SelectedRows
        m_SelectedRows = Nothing
        Dim r As Integer
        For Each r In sr
            If r < targetRow Then
                SelectRow(r, True)
            ElseIf r >= targetRow Then
                SelectRow(r + delta, True)
            End If
        Next r
    End Sub

    Friend Sub DisableRowSelectionEvents(ByVal disable As Boolean)
        ' Repeated calls with the same value are ignored. Enabling events again raises a single
        ' notification if any was held back.
        If m_rsevent_disabled = disable Then Exit Sub
        m_rsevent_disabled = disable
        If disable Then
            m_rsevent_raise = False
        ElseIf m_rsevent_raise Then
            NotifyRowSelectionChange()
        End If
    End Sub

    Private Sub NotifyRowSelectionChange()
        If m_rsevent_disabled Then
            m_rsevent_raise = True
        ElseIf m_Grid IsNot Nothing Then
            m_Grid.NotifyRowSelectionChanged()
        End If
    End Sub

    Public Overridable ReadOnly Property SelectedRowsCount As Integer
        Get
            If m_SelectedRows Is Nothing Then
                Return 0
            Else
                Return m_SelectedRows.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the lowest selected index. It is -1 when nothing is selected, whether the list is
    ''' Nothing or empty.
    ''' </summary>
    Public Overridable ReadOnly Property SelectedRow As Integer
        Get
            If m_SelectedRows Is Nothing Then
                Return -1
            Else
                Dim r As Integer
                Dim rs As Integer = -1
                For Each r In m_SelectedRows
                    If rs < 0 Or r < rs Then rs = r
                Next r
                Return rs
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns an ascending copy. It is Nothing if no row was ever selected, and an empty array
    ''' after a clear.
    ''' </summary>
    Public Overridable Function GetSelectedRowsArray() As Integer()
        If m_SelectedRows Is Nothing Then
            Return Nothing
        Else
            Dim arr(m_SelectedRows.Count - 1) As Integer
            m_SelectedRows.CopyTo(arr, 0)
            Array.Sort(arr)
            Return arr
        End If
    End Function

    Protected Sub SetSelectedRows(ByVal rows As ArrayList)
        ' Adopts the caller's list as it is.
        m_SelectedRows = rows
        NotifyRowSelectionChange()
    End Sub

    Public Overridable Function IsRowSelected(ByVal row As Integer) As Boolean
        If m_SelectedRows Is Nothing Then
            Return False
        Else
            Return m_SelectedRows.Contains(row)
        End If
    End Function

    Public Function GetRowSelectionOrder(ByVal row As Integer) As Integer
        If m_SelectedRows Is Nothing Then
            Return -1
        Else
            Return m_SelectedRows.IndexOf(row)
        End If
    End Function

    ''' <summary>
    ''' Accepts indices up to RowCount inclusive, which includes the new-row slot. It returns False
    ''' for a row out of range, a row refused by CanSelectRow, or a deselect while no list exists.
    ''' Otherwise it returns True and notifies even if nothing changed, and a row is never added
    ''' twice.
    ''' </summary>
    Public Overridable Function SelectRow(ByVal row As Integer, ByVal [select] As Boolean) As Boolean
        If row < 0 OrElse row > Me.RowCount OrElse Not Me.CanSelectRow(row) Then Return False
        If m_SelectedRows Is Nothing Then
            If Not [select] Then Return False
            m_SelectedRows = New ArrayList
        End If
        If m_SelectedRows.Contains(row) Then
            If Not [select] Then
                m_SelectedRows.Remove(row)
            End If
        ElseIf [select] Then
            m_SelectedRows.Add(row)
        End If
        Me.NotifyRowSelectionChange()
        Return True
    End Function

    Friend Sub SelectSingleRow(ByVal row As Integer)
        ' The clear raises no notification of its own. If the row is refused, the selection ends
        ' up empty without any notification.
        If Not m_SelectedRows Is Nothing Then m_SelectedRows.Clear()
        Me.SelectRow(row, True)
    End Sub

    ''' <summary>
    ''' Returns how many rows were cleared, and notifies every time.
    ''' </summary>
    Public Overridable Function ClearRowSelection() As Integer
        Dim r As Integer
        If m_SelectedRows Is Nothing Then
            r = 0
        Else
            r = m_SelectedRows.Count
            m_SelectedRows.Clear()
        End If
        NotifyRowSelectionChange()
        Return r
    End Function

    ''' <summary>
    ''' Adds to the existing selection, going from the last row down, so the selection order lists
    ''' high rows first.
    ''' </summary>
    Public Overridable Sub SelectAllRows()
        Dim r As Integer = RowCount
        While r > 0
            r -= 1
            SelectRow(r, True)
        End While
    End Sub

    ''' <summary>
    ''' An empty selection becomes select-all. Otherwise the new selection is the complement over
    ''' the data rows, in ascending order, keeping only rows CanSelectRow accepts.
    ''' </summary>
    Public Overridable Sub InvertRowSelection()
        Dim i As Integer
        Dim newSelectedRows As ArrayList
        Dim iMax As Integer = Me.RowCount
        If iMax = 0 Then Exit Sub
        If m_SelectedRows Is Nothing OrElse m_SelectedRows.Count = 0 Then
            SelectAllRows()
            Exit Sub
        End If
        newSelectedRows = New ArrayList
        For i = 0 To iMax - 1
            If Not m_SelectedRows.Contains(i) AndAlso Me.CanSelectRow(i) Then
                newSelectedRows.Add(i)
            End If
        Next
        m_SelectedRows = newSelectedRows
        NotifyRowSelectionChange()
    End Sub

    ''' <summary>
    ''' Deletes from low to high. Each successful delete shifts the later rows up by one, so each
    ''' index is reduced by the number already removed. Example: selected rows 2 and 5 delete row 2,
    ''' then row 4. The selection is cleared, one notification is sent at the end, and the number of
    ''' deleted rows is returned.
    ''' </summary>
    Public Function DeleteSelectedRows() As Integer
        Dim row As Integer, nOffset As Integer
        Dim selectedRows() As Integer
        selectedRows = Me.GetSelectedRowsArray()
        If selectedRows Is Nothing OrElse selectedRows.Length = 0 Then Return 0
        DisableRowSelectionEvents(True)
        Array.Sort(selectedRows)
        ClearRowSelection()
        For Each row In selectedRows
            If DeleteRowInternal(row - nOffset) Then nOffset += 1
        Next row
        If nOffset > 0 Then NotifyRowCountChange()
        DisableRowSelectionEvents(False)
        Return nOffset
    End Function

    ''' <summary>
    ''' Moves the selected rows, or the focus row when none are selected, by delta through MoveRow,
    ''' and selects them again where they land.
    ''' </summary>
    Public Sub MoveSelectedRows(ByVal delta As Integer)
        If delta = 0 Then Exit Sub
        Dim r As Integer, nMax As Integer, pos As Integer, newpos As Integer
        Dim done As Boolean
        Dim d() As Integer = Me.GetSelectedRowsArray()
        If d Is Nothing OrElse d.Length = 0 Then
            ' The focus row is selected through the grid's own SelectRow.
            If m_Grid.FocusRow < 0 Then Exit Sub
            m_Grid.SelectRow(m_Grid.FocusRow, True)
            d = Me.GetSelectedRowsArray()
            If d Is Nothing Then Exit Sub
            If d.Length = 0 Then Exit Sub
        End If
        DisableRowSelectionEvents(True)
        Array.Sort(d)
        ' Rows are processed starting from the side they move toward: ascending for a negative
        ' delta, descending for a positive one. The leading row therefore moves first.
        If delta > 0 Then Array.Reverse(d)
        ClearRowSelection()
        r = -1
        nMax = Me.RowCount - 1
        For Each pos In d
            newpos = pos + delta
            done = False
            If newpos >= 0 AndAlso newpos <= nMax Then
                ' r is where the last row ended up, and a row moves only if it stays behind it, so moved
                ' rows never pass each other. Example: rows 3 and 4 with delta -1 go to 2, then to
                ' 3.
                If r < 0 OrElse (delta < 0 AndAlso newpos > r) OrElse (delta > 0 AndAlso newpos < r) Then
                    If MoveRow(pos, delta) Then
                        SelectRow(newpos, True)
                        r = newpos
                        done = True
                    End If
                End If
            End If
            ' A row that would leave the range, be blocked, or that MoveRow refuses is selected
            ' again in place and becomes the new limit. Example: rows 0 and 1 with delta -1 both
            ' stay where they are.
            If Not done Then
                SelectRow(pos, True)
                r = pos
            End If
        Next
        ' The grid is refreshed first, and then the single held-back selection notification is
        ' raised.
        m_Grid.Refresh()
        DisableRowSelectionEvents(False)
    End Sub

#End Region

End Class
End Namespace

' Adapts a TDataRecordCollection to the grid row-source model, with each row index standing for
' the record at that position and each column reading and writing the record field named by its
' MappingName. Besides converting values between records and cells, it keeps edit state in three
' lists: records created through AddNewRow, records marked deleted, and records found already
' logically deleted when InitEditRecordsList ran. Those lists drive the deletion checkbox column,
' the cell fonts and HasChanged. Marking a row deleted also writes the logical-deletion value from
' m_UpdatedTable into the record. ReinitEditState applies the lists to the collection and clears
' them, while SetRecords simply discards them.
Namespace trig.windows
Public Class TDataGridRowSource
    Inherits TGridRowSource

    ''' <summary>
    ''' When True, GetCellValue shows a descriptive text for a column whose MappingName matches no
    ''' field, instead of returning Nothing.
    ''' </summary>
    Protected m_ShowInvalidMappings As Boolean = False
    ''' <summary>
    ''' Column with no MappingName whose checkbox shows and toggles membership in m_DeletedRecords;
    ''' it is recognised by reference, not by name.
    ''' </summary>
    Protected m_DeletionColumn As TGridColumn
    ''' <summary>
    ''' Supplies the logical-deletion field name and value used by InitEditRecordsList and
    ''' MarkRowAsDeleted.
    ''' </summary>
    Protected m_UpdatedTable As TDataTableProperties
    Protected m_Records As TDataRecordCollection

    Public Sub New()
    End Sub

    Public Sub New(ByVal rc As TDataRecordCollection)
        m_Records = rc
    End Sub

    Public Overrides ReadOnly Property RowCount() As Integer
        Get
            If (m_Records Is Nothing) Then Return 0
            Return m_Records.Count
        End Get
    End Property

    ''' <summary>
    ''' An out-of-range row gives Nothing, the deletion column gives a Boolean, and any exception is
    ''' logged and turned into Nothing so that drawing never fails.
    ''' </summary>
    Public Overrides Function GetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Object
        Try
            If (m_Records Is Nothing) OrElse (rowIndex < 0) OrElse (rowIndex >= m_Records.Count) Then Return Nothing
            Dim r As TDataRecord = m_Records(rowIndex)

            ' Among unmapped columns, only the deletion column yields a value.
            If Len(col.MappingName) = 0 Then
                If col Is m_DeletionColumn Then
                    Return (m_DeletedRecords.IndexOf(r) >= 0)
                End If
                Return Nothing
            End If

            Dim ic As Integer = r.GetOrdinal(col.MappingName)

            Dim val As Object
            If ic < 0 Then
                If m_ShowInvalidMappings = False Then Return Nothing
                val = "- Invalid column name: " & col.MappingName
            Else
                val = r(ic)
            End If

            ' Nothing and DBNull are returned as they are, so RecordValueToCellValue never has to
            ' handle them.
            If (val Is Nothing) OrElse (val Is DBNull.Value) Then
                Return val
            End If

            Return RecordValueToCellValue(col, rowIndex, r, val)

        Catch ex As Exception
            TLog.LogWrite(ex)
            Return Nothing
        End Try
    End Function

    Public Overrides Function SetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As Boolean
        ' TInvalidValue.Value is the sentinel that CellValueFromString returns for text that fails
        ' validation, so that text is never stored.
        If (m_Records Is Nothing) OrElse (value Is TInvalidValue.Value) Then Return False
        ' The deletion column is handled before the update rules below, so deletions depend only
        ' on AllowDeletions.
        If col Is m_DeletionColumn Then
            If Not AllowDeletions Then Return False
            MarkRowAsDeleted(rowIndex, nBool(value))
            Return True
        End If

        ' When updates are off, only rows created in this session can be edited, and only while
        ' creations are allowed.
        If Not mbAllowUpdates Then
            If Not IsRowNew(rowIndex) Then Return False
            If Not mbAllowCreations Then Return False
        End If

        Dim r As TDataRecord = GetRecordAt(rowIndex)
        If r Is Nothing Then Return False
        r(col.MappingName) = CellValueToRecordValue(col, rowIndex, r, value)
        Return True
    End Function

    Public Overridable Function CellValueToRecordValue(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal r As TDataRecord, ByVal Value As Object) As Object
        ' A TListItem chosen from a list is stored as its Value, except in Object-typed columns,
        ' which keep the item itself.
        If (TypeOf Value Is TListItem) AndAlso (col.DataType <> DbType.Object) Then Return DirectCast(Value, TListItem).Value
        Return Value
    End Function

    Public Overridable Function RecordValueToCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal r As TDataRecord, ByVal Value As Object) As Object
        ' For checkbox columns the stored code becomes a Boolean. With TBooleanTrueCode "O", the
        ' value "O" gives True and "N" gives False. With only a false code "N", every value except
        ' "N" gives True. With neither code set, the value passes through unchanged.
        If col.Type = TGridColumn.ColumnType.Checkbox Then
            Dim s As String
            If Len(col.TBooleanTrueCode) Then
                s = Value
                Return (s = col.TBooleanTrueCode)
            ElseIf Len(col.TBooleanFalseCode) Then
                s = Value
                Return (s <> col.TBooleanFalseCode)
            End If
        End If

        Return Value
    End Function

    Public Overrides Function CellValueFromString(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal text As String) As Object
        ' Empty text clears the cell. Other text is validated in the mode implied by the column's
        ' DbType, and failure returns the TInvalidValue sentinel.
        If Len(text) = 0 Then Return Nothing

        ' If we know what we expect, we can be a bit more liberal in the strings we accept and convert to data:
        Dim vv As Object
        Dim vmode As TTextValidationMode = TTextValidator.GetDbTypeValidationMode(col.DataType)
        If TTextValidator.Validate(text, vmode, vv) Then Return vv
        Return TInvalidValue.Value
    End Function

    Public Overrides Function CellValueToString(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As String
        ' List-bound cells show the matching item's text rather than the raw stored value.
        Dim li As Object = GetCellBoundListItem(col, rowIndex, value)
        If (li IsNot Nothing) AndAlso (TypeOf li Is TListItem) Then Return DirectCast(li, TListItem).ToString

        Return MyBase.CellValueToString(col, rowIndex, value)
    End Function

    Public Overrides Function GetCellCheckBoxState(ByVal col As TGridColumn, ByVal rowIndex As Integer) As CheckBoxState
        If (m_Records Is Nothing) Then Return CheckBoxState.Hidden

        ' The row one past the last record has no deletion checkbox.
        If (col Is m_DeletionColumn) AndAlso (rowIndex = m_Records.Count) Then Return CheckBoxState.Hidden

        Return MyBase.GetCellCheckBoxState(col, rowIndex)
    End Function

    Public Overrides Function GetCellFont(ByVal rowIndex As Integer, ByVal bAltRow As Boolean, ByVal col As TGridColumn) As System.Drawing.Font
        ' Precedence: a deleted row wins over a new row, and a new row wins over a single changed
        ' field. A changed field is only highlighted while updates are allowed.
        If IsRowMarkedAsDeleted(rowIndex) Then Return m_Grid.DeletedRowFont
        If IsRowNew(rowIndex) Then Return m_Grid.UpdatedRowFont
        If String.IsNullOrEmpty(col.MappingName) Then Return MyBase.GetCellFont(rowIndex, bAltRow, col)

        If (m_Records IsNot Nothing) AndAlso (mbAllowUpdates) AndAlso (rowIndex >= 0) AndAlso (rowIndex < m_Records.Count) Then
            Dim ic As Integer = m_Records.Fields.GetOrdinal(col.MappingName)
            If (ic >= 0) AndAlso (m_Records(rowIndex).HasItemChanged(ic)) Then Return m_Grid.UpdatedRowFont
        End If

        Return MyBase.GetCellFont(rowIndex, bAltRow, col)
    End Function

    Public Overrides Sub Sort(ByVal sortColumn As TGridColumn)
        If (m_Records Is Nothing) Then Exit Sub

        ' Columns without text sorting, and mapped to a real field, are sorted on the field values
        ' themselves. The sort is descending when SortOrder is negative.
        If sortColumn.SortMethod <> TGridColumn.ColumnSortMethod.Text Then
            Dim ic As Integer = m_Records.Fields.GetOrdinal(sortColumn.MappingName)
            If (ic >= 0) Then
                ' Try sort on field value instead of displayed text:
                Dim r As TDataRecord
                ' The selection is captured as records before sorting, because the sort changes
                ' row indices. Afterwards each record is looked up again to restore the same
                ' selection at its new index.
                Dim sl As TDataRecordCollection = Me.SelectedRecords
                m_Records.Sort(ic, (sortColumn.SortOrder < 0))

                If sl Is Nothing Then Exit Sub
                Dim nl As New ArrayList
                For Each r In sl
                    ic = m_Records.IndexOf(r)
                    If (ic >= 0) Then nl.Add(ic)
                Next

                Me.SetSelectedRows(nl)
                Exit Sub
            End If
        End If

        ' Fallback to default text sort method:
        MyBase.SortColumnOnText(sortColumn)
    End Sub

    ''' <summary>
    ''' Applies the permutation computed by the base text sort to the record collection, so the data
    ''' follows the displayed order.
    ''' </summary>
    Protected Overrides Sub ReorderSortedRows(ByVal order() As Integer)
        m_Records.Reorder(order)
    End Sub

    ''' <summary>
    ''' The record is removed, then reinserted at row+delta, clamped at 0, or appended if that index
    ''' is past the shortened list. With 5 records, moving row 3 by +4 targets 7, which is at or
    ''' beyond 4, so the record goes last. Moving row 1 by -3 targets -2, so the record goes first.
    ''' </summary>
    Public Overrides Function MoveRow(ByVal row As Integer, ByVal delta As Integer) As Boolean
        If delta = 0 Then Return True
        If ([ReadOnly]) OrElse (m_Records Is Nothing) OrElse (row < 0 Or row >= m_Records.Count) Then Return False

        Try
            Dim r As TDataRecord = m_Records(row)
            m_Records.RemoveRecords(New Object() {r})
            row += delta
            If row < 0 Then row = 0
            If row < m_Records.Count Then
                m_Records.AddRecord(r, row)
            Else
                m_Records.AddRecord(r)
            End If
            Return True
        Catch ex As Exception
            TLog.LogWrite(ex)
            Return False
        End Try
    End Function

    Public ReadOnly Property Records() As TDataRecordCollection
        Get
            Return m_Records
        End Get
    End Property

    ''' <summary>
    ''' Records added through AddNewRow and not yet applied by ReinitEditState.
    ''' </summary>
    Protected m_CreatedRecords As New ArrayList
    Protected m_DeletedRecords As New ArrayList
    ''' <summary>
    ''' Records that already held the logical-deletion value when InitEditRecordsList ran. They are
    ''' compared with m_DeletedRecords to detect undeletion.
    ''' </summary>
    Protected m_InitDeletedRecords As New ArrayList

    ''' <summary>
    ''' Edit lists refer to records of the previous collection, so they are emptied before
    ''' switching.
    ''' </summary>
    Protected Sub SetRecords(ByVal rc As TDataRecordCollection)
        m_CreatedRecords.Clear()
        m_DeletedRecords.Clear()
        m_InitDeletedRecords.Clear()

        m_Records = rc
        NotifyRowCountChange()
    End Sub

    Public Overridable Function SelectRecord(ByVal r As TDataRecord, ByVal [select] As Boolean) As Boolean
        If (r Is Nothing) OrElse (m_Records Is Nothing) Then Return False
        Dim i As Integer = m_Records.IndexOf(r)
        ' A record not found in the collection falls through and returns the default False.
        If i >= 0 Then Return SelectRow(i, [select])
    End Function

    Public Property SelectedRecord() As TDataRecord
        Get
            ' When nothing is selected, the focused row is used instead.
            If (m_Grid Is Nothing) Or (m_Records Is Nothing) Then Return Nothing
            Dim i As Integer = Me.SelectedRow
            If i < 0 Then
                i = m_Grid.FocusRow
                If i < 0 Then Return Nothing
            End If

            ' An index at or past Count has no record, so the result is Nothing.
            If i >= m_Records.Count Then Return Nothing
            Return GetRecordAt(i)
        End Get
        Set(ByVal value As TDataRecord)
            Me.SelectRecord(value, True)
        End Set
    End Property

    Public ReadOnly Property SelectedRecords() As TDataRecordCollection
        Get
            ' Returns Nothing when there is no selection or no selected index resolves to a
            ' record. The new collection takes the field layout of the first record found.
            Dim lst() As Integer = Me.GetSelectedRowsArray
            If lst Is Nothing Then Return Nothing

            Dim rc As TDataRecordCollection = Nothing
            Dim r As TDataRecord
            Dim i As Integer

            For Each i In lst
                r = Me.GetRecordAt(i)
                If r IsNot Nothing Then
                    If rc Is Nothing Then rc = New TDataRecordCollection(r.Fields)
                    rc.AddRecord(r)
                End If
            Next

            Return rc
        End Get
    End Property

    Public ReadOnly Property SelectedRecordsArray(ByVal type As Type) As TDataRecord()
        Get
            Dim rc As TDataRecordCollection = Me.SelectedRecords
            If rc Is Nothing Then Return Nothing

            ' Creating the array with the requested element type lets callers ask for a derived
            ' record type. The CopyTo call fills that array.
            Dim l As Array = Array.CreateInstance(type, rc.Count)
            rc.CopyTo(l, 0)
            Return l
        End Get
    End Property

    Public ReadOnly Property SelectedRecordsArray() As TDataRecord()
        Get
            Return SelectedRecordsArray(GetType(TDataRecord))
        End Get
    End Property

    ''' <summary>
    ''' Does no range or null check; callers check the index against m_Records first.
    ''' </summary>
    Public Function GetRecordAt(ByVal rowIndex As Integer) As TDataRecord
        Return m_Records(rowIndex)
    End Function

    Public ReadOnly Property CreatedRecords() As TDataRecord()
        Get
            Return m_CreatedRecords.ToArray(GetType(TDataRecord))
        End Get
    End Property

    Public ReadOnly Property DeletedRecords() As TDataRecord()
        Get
            Return m_DeletedRecords.ToArray(GetType(TDataRecord))
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds edit state from the data. When the logical-deletion field exists and a deletion
    ''' value can be determined, each record holding that value starts out both in the initial list
    ''' and marked deleted.
    ''' </summary>
    Protected Sub InitEditRecordsList()
        m_CreatedRecords.Clear()
        m_DeletedRecords.Clear()
        m_InitDeletedRecords.Clear()

        If (m_Records Is Nothing) OrElse (Len(m_UpdatedTable.SuppressionLogiqueChamp) = 0) Then Exit Sub

        Dim ic As Integer = m_Records.Fields.GetOrdinal(m_UpdatedTable.SuppressionLogiqueChamp)
        If ic < 0 Then Exit Sub
        Dim ff As TDataRecordFields.Field = m_Records.Fields(ic)
        Dim r As TDataRecord

        Dim v As Object = m_UpdatedTable.DéterminerValeurSuppressionLogique(ff)
        If v Is Nothing Then Exit Sub

        For Each r In m_Records
            ' DBNull fields are skipped before the Equals comparison.
            If (Not r.IsDBNull(ic)) AndAlso v.Equals(r(ic)) Then m_InitDeletedRecords.Add(r)
        Next
        m_DeletedRecords.AddRange(m_InitDeletedRecords)
    End Sub

    Protected Sub ReinitEditState()
        ' Created records that were also deleted are dropped from the created list first, so the
        ' loop below does not add them back.
        For Each r As TDataRecord In m_DeletedRecords
            m_CreatedRecords.Remove(r)
        Next

        m_Records.RemoveRecords(m_DeletedRecords)
        m_DeletedRecords.Clear()

        For Each r As TDataRecord In m_CreatedRecords
            If m_Records.IndexOf(r) < 0 Then m_Records.AddRecord(r)
        Next

        m_CreatedRecords.Clear()

        ' Resetting the original values makes HasItemChanged and HasRecordChanged report no
        ' change, so fonts and HasChanged start clean.
        m_Records.ResetOriginalValues()
        NotifyRowCountChange()
    End Sub

    Protected Sub MarkRowAsDeleted(ByVal rowIndex As Integer, ByVal deleted As Boolean)
        Dim r As TDataRecord = m_Records(rowIndex)

        If deleted Then
            ' Marking an already deleted record again exits early, which leaves its field
            ' unchanged and raises no notification.
            If m_DeletedRecords.IndexOf(r) >= 0 Then Exit Sub
            m_DeletedRecords.Add(r)
        Else
            m_DeletedRecords.Remove(r)
        End If

        With m_UpdatedTable
            If Len(.SuppressionLogiqueChamp) <> 0 Then
                Dim i As Integer = r.GetOrdinal(.SuppressionLogiqueChamp)
                If i >= 0 Then
                    If deleted Then
                        ' Deleting writes the logical-deletion value into the field, and
                        ' undeleting sets the field to Nothing.
                        r(i) = .DéterminerValeurSuppressionLogique(r.Fields(i))
                    Else
                        r(i) = Nothing
                    End If
                End If
            End If
        End With

        NotifyDataChange()
    End Sub

    Protected Function IsRowMarkedAsDeleted(ByVal rowIndex As Integer) As Boolean
        ' The row at Count, past the last record, is never deleted.
        If (m_Records Is Nothing) OrElse (rowIndex >= m_Records.Count) Then Return False
        Return IsRecordMarkedAsDeleted(m_Records(rowIndex))
    End Function

    Public Function IsRecordMarkedAsDeleted(ByVal r As TDataRecord) As Boolean
        Return m_DeletedRecords.IndexOf(r) >= 0
    End Function

    ''' <summary>
    ''' True for a record that was logically deleted on load but has since been unmarked.
    ''' </summary>
    Public Function IsRecordMarkedAsUndeleted(ByVal r As TDataRecord) As Boolean
        Return m_InitDeletedRecords.IndexOf(r) >= 0 AndAlso m_DeletedRecords.IndexOf(r) < 0
    End Function

    Public Function IsRowNew(ByVal rowIndex As Integer) As Boolean
        If (m_Records Is Nothing) OrElse (rowIndex >= m_Records.Count) Then Return False
        Return IsRecordNew(m_Records(rowIndex))
    End Function

    Public Function IsRecordNew(ByVal r As TDataRecord) As Boolean
        Return m_CreatedRecords.IndexOf(r) >= 0
    End Function

    ''' <summary>
    ''' The new record gets each mapped column's DefaultValue when requested, and it is tracked as
    ''' created so that it can be edited even when updates are off.
    ''' </summary>
    Public Overrides Function AddNewRow(ByVal bSetDefaultValues As Boolean) As Boolean
        If (m_Grid Is Nothing) Or (Not mbAllowCreations) OrElse (m_Records Is Nothing) Then Return False

        Dim r As TDataRecord = m_Records.AddNewRecord
        If bSetDefaultValues = True Then
            Dim c As TGridColumn
            Dim i As Integer
            For Each c In m_Grid.Columns
                i = r.GetOrdinal(c.MappingName)
                If i >= 0 Then r(i) = c.DefaultValue
            Next
        End If

        m_CreatedRecords.Add(r)
        NotifyRowCountChange()
        Return True
    End Function

    ''' <summary>
    ''' True when any record was created or deleted or any field changed since the last reset.
    ''' Otherwise it falls through to the default False.
    ''' </summary>
    Public Function HasChanged() As Boolean
        If (m_Records Is Nothing) Then Return False
        If (m_CreatedRecords IsNot Nothing) AndAlso (m_CreatedRecords.Count > 0) Then Return True
        If (m_DeletedRecords IsNot Nothing) AndAlso (m_DeletedRecords.Count > 0) Then Return True

        For Each r As TDataRecord In m_Records
            If r.HasRecordChanged Then Return True
        Next
    End Function
End Class
End Namespace

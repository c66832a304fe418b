' Holds an array of TDataRecord objects that all share one TDataRecordFields schema, and supports
' adding, removing, sorting, reordering, searching and value extraction over them. Adding,
' removing and clearing replace m_Records with a new array rather than resizing it, so an
' enumeration already running keeps seeing the old contents. Sorting goes through
' CreateSortComparer, which picks a comparer from the field's declared type, and
' MultipleFieldsComparer chains several of them for multi-field sorts. FindRecords and
' GetRecordsGroup return new collections that share the same schema and the same record objects.
' The IList members are implemented privately and forward to AddRecord, RemoveRecord and Item.
Imports System.Collections

Partial Public Class TDataRecordCollection
    Implements IList

    ''' <summary>
    ''' Schema for every record; records are accepted only when their Fields is this same instance,
    ''' compared by reference.
    ''' </summary>
    Protected m_Fields As TDataRecordFields
    Protected m_Records() As TDataRecord
    ''' <summary>
    ''' When True, AddRecord, RemoveRecords, Clear and the IList item setter throw
    ''' ReadOnlyException.
    ''' </summary>
    Protected m_Readonly As Boolean

    ''' <summary>
    ''' Collects the distinct values that are neither Nothing nor DBNull by using them as Hashtable
    ''' keys, so the result order follows the hash table rather than the input. Duplicates are found
    ''' with the values' own Equals, so a boxed Integer 1 and a boxed Long 1 remain separate
    ''' entries.
    ''' </summary>
    Public Shared Function GetUniqueFieldValues(ByVal rlst As ICollection, ByVal field As String) As Object()
        Dim dict As New Hashtable()
        Dim R As TDataRecord
        Dim lst As New ArrayList
        Dim value As Object

        For Each R In rlst
            value = R(field)
            If value IsNot Nothing AndAlso value IsNot DBNull.Value Then
                dict(value) = Nothing
            End If
        Next

        lst.AddRange(dict.Keys)
        Return lst.ToArray(GetType(Object))
    End Function

    ''' <summary>
    ''' Reads each value through GetInteger and filters nothing here, so what a null value becomes
    ''' depends on GetInteger.
    ''' </summary>
    Public Shared Function GetUniqueFieldIntegerValues(ByVal rlst As ICollection, ByVal field As String) As Integer()
        Dim dict As New Hashtable()
        Dim R As TDataRecord

        For Each R In rlst
            dict(R.GetInteger(field)) = Nothing
        Next

        ' The array is sized to the distinct key count before copying; for example, values 3, 3, 7
        ' give a two-element array in hash order.
        Dim vals() As Integer = CType(Array.CreateInstance(GetType(Integer), dict.Keys.Count), Integer())
        dict.Keys.CopyTo(vals, 0)
        Return vals
    End Function

    ''' <summary>
    ''' Same approach as the integer version, reading each value through GetString.
    ''' </summary>
    Public Shared Function GetUniqueFieldStringValues(ByVal rlst As ICollection, ByVal field As String) As String()
        Dim dict As New Hashtable()
        Dim R As TDataRecord

        For Each R In rlst
            dict(R.GetString(field)) = Nothing
        Next

        Dim vals() As String = CType(Array.CreateInstance(GetType(String), dict.Keys.Count), String())
        dict.Keys.CopyTo(vals, 0)
        Return vals
    End Function

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Uses the given schema as is and copies the records into a new array without checking their
    ''' Fields; a Nothing records argument gives an empty collection.
    ''' </summary>
    Public Sub New(ByVal fields As TDataRecordFields, ByVal records As ICollection)
        m_Fields = fields
        If records IsNot Nothing Then
            m_Records = CType(Array.CreateInstance(GetType(TDataRecord), records.Count), TDataRecord())
            records.CopyTo(m_Records, 0)
        Else
            m_Records = CType(Array.CreateInstance(GetType(TDataRecord), 0), TDataRecord())
        End If
    End Sub

    ''' <summary>
    ''' Shares the schema and clones the array, so both collections hold the same record objects but
    ''' can be added to, removed from or sorted independently.
    ''' </summary>
    Public Sub New(ByVal co As TDataRecordCollection)
        m_Fields = co.m_Fields
        m_Records = CType(co.m_Records.Clone(), TDataRecord())
    End Sub

    ''' <summary>
    ''' These overloads infer the schema from the records through NewCollection.
    ''' </summary>
    Public Sub New(ByVal records() As TDataRecord, ByVal [readonly] As Boolean)
        NewCollection(records, [readonly])
    End Sub
    Public Sub New(ByVal records() As TDataRecord)
        NewCollection(records, False)
    End Sub
    Public Sub New(ByVal records As ICollection, ByVal [readonly] As Boolean)
        NewCollection(records, [readonly])
    End Sub
    Public Sub New(ByVal records As ICollection)
        NewCollection(records, False)
    End Sub
    ''' <summary>
    ''' Gives an empty collection with an explicit schema, for cases where there are no records to
    ''' infer it from.
    ''' </summary>
    Public Sub New(ByVal fields As TDataRecordFields)
        If fields Is Nothing Then Throw New ArgumentNullException("fields")
        m_Fields = fields
        m_Records = New TDataRecord() {}
    End Sub

    ''' <summary>
    ''' Adopts the first record's schema and requires every later record to reference that same
    ''' TDataRecordFields instance, otherwise it throws InvalidOperationException. With an empty
    ''' input m_Fields stays Nothing.
    ''' </summary>
    Protected Sub NewCollection(ByVal records As ICollection, ByVal [readonly] As Boolean)
        Dim r As TDataRecord
        For Each r In records
            If m_Fields Is Nothing Then
                m_Fields = r.Fields
            ElseIf m_Fields IsNot r.Fields Then
                Throw New InvalidOperationException()
            End If
        Next

        m_Records = CType(Array.CreateInstance(GetType(TDataRecord), records.Count), TDataRecord())
        records.CopyTo(m_Records, 0)

        m_Readonly = [readonly]
    End Sub

    Public ReadOnly Property Fields() As TDataRecordFields
        Get
            Return m_Fields
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As TDataRecord
        Get
            Return m_Records(index)
        End Get
    End Property

    ''' <summary>
    ''' Returns -1 when the record is not in the collection.
    ''' </summary>
    Public ReadOnly Property IndexOf(ByVal r As TDataRecord) As Integer
        Get
            Return Array.IndexOf(m_Records, r)
        End Get
    End Property

    ''' <summary>
    ''' Inserts by building an array one element longer. A negative index appends; otherwise the
    ''' records from index onward shift right. A Nothing record, or one with a different schema
    ''' instance, returns -1 and leaves the collection unchanged, and this check runs before the
    ''' read-only check. Example: [A,B,C] with index 1 becomes [A,rec,B,C] and returns 1; index -1
    ''' becomes [A,B,C,rec] and returns 3.
    ''' </summary>
    Public Overloads Function AddRecord(ByVal rec As TDataRecord, ByVal index As Integer) As Integer
        If rec Is Nothing OrElse rec.Fields IsNot m_Fields Then Return -1
        If m_Readonly Then Throw New ReadOnlyException()

        Dim n As Integer = m_Records.Length
        Dim nr(n) As TDataRecord
        m_Records.CopyTo(nr, 0)
        ' Only a negative index reaches the append branch; an index equal to n goes to the shift
        ' branch, which copies nothing and so also appends.
        If index < 0 And index < n Then
            index = n
        Else
            Array.Copy(nr, index, nr, index + 1, n - index)
        End If
        nr(index) = rec

        m_Records = nr

        Return index
    End Function
    Public Overloads Function AddRecord(ByVal rec As TDataRecord) As Integer
        Return AddRecord(rec, -1)
    End Function
    ''' <summary>
    ''' The new record is built on this schema, so the schema check in AddRecord passes. If
    ''' AddRecord returns -1, the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function AddNewRecord(ByVal index As Integer) As TDataRecord
        Dim r As New TDataRecord(m_Fields)
        Dim i As Integer = AddRecord(r, index)
        If i >= 0 Then Return Me(i)
    End Function
    Public Function AddNewRecord() As TDataRecord
        Return AddNewRecord(-1)
    End Function
    ''' <summary>
    ''' Works in two passes: it first blanks the slot of each record found and counts the survivors,
    ''' then compacts the non-Nothing slots, in their original order, into a new array of that size.
    ''' A blanked slot can no longer be found, so a record listed twice in rc is counted only once.
    ''' Example: removing 2 of 5 records leaves n = 3 and a three-element array.
    ''' </summary>
    Public Sub RemoveRecords(ByVal rc As ICollection)
        If rc Is Nothing Then Return
        If m_Readonly Then Throw New ReadOnlyException()

        Dim n As Integer = m_Records.Length
        Dim i As Integer

        ' Find rows to remove and set them to Nothing
        Dim r As TDataRecord
        For Each r In rc
            i = Array.IndexOf(m_Records, r)
            ' The r IsNot Nothing test stops a Nothing entry in rc from matching a slot that is
            ' already blanked and lowering n a second time.
            If r IsNot Nothing AndAlso i >= 0 Then
                m_Records(i) = Nothing
                n -= 1
            End If
        Next

        ' Move all nonnull items to another array with new index.
        Dim nr(n - 1) As TDataRecord
        ' nr(n - 1) declares n elements; when n is 0 it is an empty array.
        i = 0
        For Each r In m_Records
            If r IsNot Nothing Then
                nr(i) = r
                i += 1
            End If
        Next

        m_Records = nr
    End Sub
    Public Sub RemoveRecord(ByVal r As TDataRecord)
        Me.RemoveRecords(New TDataRecord() {r})
    End Sub
    Public Sub Clear() Implements IList.Clear
        If m_Readonly Then Throw New ReadOnlyException()

        ' Only the array is replaced; the records themselves are not touched.
        m_Records = New TDataRecord() {}
    End Sub

    ''' <summary>
    ''' Chooses a comparer from the declared type. Integral and Decimal fields compare as Decimal
    ''' and DateTime fields as dates. Every other type, including Double, Single, Byte and Boolean,
    ''' compares by its string form. An ordinal of -1 from an unknown name fails at m_Fields.Item.
    ''' </summary>
    Private Function CreateSortComparer(ByVal ordinal As Integer, ByVal desc As Boolean) As IComparer
        Dim fld As TDataRecordFields.Field = m_Fields.Item(ordinal)
        Dim T As Type = fld.FieldType
        If T Is GetType(Decimal) OrElse _
            T Is GetType(Short) OrElse _
            T Is GetType(Integer) OrElse _
            T Is GetType(Long) OrElse _
            T Is GetType(UShort) OrElse _
            T Is GetType(UInteger) OrElse _
            T Is GetType(ULong) Then
            Return New NumberComparer(ordinal, desc)
        ElseIf T Is GetType(DateTime) OrElse _
            T Is GetType(Date) Then
            Return New DateTimeComparer(ordinal, desc)
        Else
            Return New StringComparer(ordinal, desc)
        End If
    End Function
    Private Function CreateSortComparer(ByVal field As String, ByVal desc As Boolean) As IComparer
        Return CreateSortComparer(m_Fields.GetOrdinal(field), desc)
    End Function
    ''' <summary>
    ''' Compares GetString results with culture-sensitive, case-sensitive String.Compare, under
    ''' which Nothing sorts before any string; m_Desc flips the sign for descending order.
    ''' </summary>
    Private Class StringComparer
        Implements IComparer

        Dim m_Ordinal As Integer
        ''' <summary>
        ''' Multiplier applied to the ascending result: 1 for ascending, -1 for descending.
        ''' </summary>
        Dim m_Desc As Integer

        Public Sub New(ByVal ordinal As Integer, ByVal desc As Boolean)
            m_Ordinal = ordinal
            If desc Then
                m_Desc = -1
            Else
                m_Desc = 1
            End If
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' It's ascending order comparison value.
            Dim sx As String = CType(x, TDataRecord).GetString(m_Ordinal)
            Dim sy As String = CType(y, TDataRecord).GetString(m_Ordinal)
            Dim cmp As Integer = [String].Compare(sx, sy)
            Return cmp * m_Desc
        End Function
    End Class
    ''' <summary>
    ''' Reads both values with GetDecimal, which holds any integral value up to ULong. Example: with
    ''' dx = 2 and dy = 9 it returns -1 ascending and 1 descending.
    ''' </summary>
    Private Class NumberComparer
        Implements IComparer

        Dim m_Ordinal As Integer
        Dim m_Desc As Integer

        Public Sub New(ByVal ordinal As Integer, ByVal desc As Boolean)
            m_Ordinal = ordinal
            If desc Then
                m_Desc = -1
            Else
                m_Desc = 1
            End If
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' It's ascending order comparison value.

            Dim dx As Decimal = CType(x, TDataRecord).GetDecimal(m_Ordinal)
            Dim dy As Decimal = CType(y, TDataRecord).GetDecimal(m_Ordinal)

            If dx < dy Then
                Return -m_Desc
            ElseIf dx > dy Then
                Return m_Desc
            Else
                Return 0
            End If
        End Function
    End Class
    ''' <summary>
    ''' Uses the same pattern as NumberComparer, reading both values with GetDateTime.
    ''' </summary>
    Private Class DateTimeComparer
        Implements IComparer

        Dim m_Ordinal As Integer
        Dim m_Desc As Integer

        Public Sub New(ByVal ordinal As Integer, ByVal desc As Boolean)
            m_Ordinal = ordinal
            If desc Then
                m_Desc = -1
            Else
                m_Desc = 1
            End If
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' It's ascending order comparison value.

            Dim dx As DateTime = CType(x, TDataRecord).GetDateTime(m_Ordinal)
            Dim dy As DateTime = CType(y, TDataRecord).GetDateTime(m_Ordinal)

            If dx < dy Then
                Return -m_Desc
            ElseIf dx > dy Then
                Return m_Desc
            Else
                Return 0
            End If
        End Function
    End Class
    ''' <summary>
    ''' Tries each comparer in order and returns the first nonzero result, so later fields only
    ''' break ties left by earlier ones.
    ''' </summary>
    Private Class MultipleFieldsComparer
        Implements IComparer

        Dim m_Cmp As IComparer()
        Dim m_Last As Integer

        Friend Sub New(ByVal comparers As IComparer())
            m_Cmp = comparers
            m_Last = m_Cmp.Length - 1
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' It's ascending order comparison value.

            Dim cmp As Integer
            Dim i As Integer
            For i = 0 To m_Last
                cmp = m_Cmp(i).Compare(x, y)
                ' If cmp converts the Integer to Boolean, which is True for any nonzero value.
                If cmp Then Return cmp
            Next

            Return 0
        End Function
    End Class

    Public Sub Sort(ByVal ordinal As Integer, ByVal desc As Boolean)
        ' Sorts the existing array in place. Array.Sort is not stable, so records that are equal
        ' on the key may change their relative order.
        Array.Sort(m_Records, CreateSortComparer(ordinal, desc))
    End Sub
    Public Sub Sort(ByVal comparer As IComparer)
        Array.Sort(m_Records, comparer)
    End Sub
    ''' <summary>
    ''' Builds one comparer per ordinal, all with the same direction; for example, ordinals {2, 0}
    ''' sort by field 2 and then by field 0 among equal values.
    ''' </summary>
    Public Sub Sort(ByVal ordinals() As Integer, ByVal desc As Boolean)
        Dim a As New ArrayList()
        Dim ordinal As Integer

        For Each ordinal In ordinals
            a.Add(CreateSortComparer(ordinal, desc))
        Next

        Array.Sort(m_Records, New MultipleFieldsComparer(CType(a.ToArray(GetType(IComparer)), IComparer())))
    End Sub
    Public Sub Sort(ByVal fields() As String, ByVal desc As Boolean)
        Me.Sort(m_Fields.GetMultipleFieldsOrdinals(fields), desc)
    End Sub
    Public Sub Sort(ByVal fields As String, ByVal desc As Boolean)
        ' Takes a comma-separated list of field names, such as "Name, Date".
        Me.Sort(m_Fields.GetMultipleFieldsOrdinals(fields), desc)
    End Sub

    ' Order changes the records order (by position) in collection
    Public Sub Reorder(ByVal order() As Integer)
        Dim n As Integer = order.Length
        Dim np(n - 1) As TDataRecord
        Dim i As Integer
        For i = 0 To n - 1
            np(i) = m_Records(order(i))
        Next
        m_Records = np
    End Sub

    ''' <summary>
    ''' First converts each search value to its field's declared type with Convert.ChangeType,
    ''' because Object.Equals on boxed values needs matching types (a boxed Integer 5 does not equal
    ''' a boxed Long 5). A record then matches only if every field matches. An empty search table
    ''' matches all records. A value that cannot be converted throws before any record is checked.
    ''' </summary>
    Public Function FindRecords(ByVal searchValues As Hashtable) As TDataRecordCollection
        Dim fields As IDictionary = New Hashtable()
        Dim field As String
        Dim match As Boolean
        Dim record As TDataRecord

        For Each field In searchValues.Keys
            Dim val As Object = searchValues(field)
            If val Is Nothing OrElse val Is DBNull.Value Then
                fields(field) = Nothing
            Else
                fields(field) = Convert.ChangeType(val, m_Fields(field).FieldType)
            End If
        Next

        Dim rlst As New ArrayList()
        For Each record In m_Records
            match = True
            For Each field In fields.Keys
                Dim val As Object = fields(field)
                ' A Nothing entry marks a null search: it matches a record value that is Nothing
                ' or DBNull, and Continue For skips the Equals check below.
                If val Is Nothing Then
                    ' Compare to DBNull
                    val = record(field)
                    If val Is Nothing OrElse val Is DBNull.Value Then
                        Continue For
                    Else
                        match = False
                        Exit For
                    End If
                End If

                If Not [Object].Equals(record(field), val) Then
                    match = False
                    Exit For
                End If
            Next

            If match Then
                rlst.Add(record)
            End If
        Next

        Return New TDataRecordCollection(m_Fields, rlst)
    End Function
    Public Function FindRecords(ByVal field As String, ByVal value As Object) As TDataRecordCollection
        Dim search As New Hashtable()
        search.Add(field, value)

        Return FindRecords(search)
    End Function
    ''' <summary>
    ''' Returns Nothing for zero matches and the record for one match; more than one match throws.
    ''' </summary>
    Public Function FindSingleRecord(ByVal searchValues As Hashtable) As TDataRecord
        Dim rc As TDataRecordCollection = Me.FindRecords(searchValues)
        If rc.Count = 0 Then Return Nothing
        If rc.Count = 1 Then Return rc.Item(0)
        Throw New Exception("Multiple records found")
    End Function
    Public Function FindSingleRecord(ByVal field As String, ByVal value As Object) As TDataRecord
        Dim search As New Hashtable()
        search.Add(field, value)

        Return FindSingleRecord(search)
    End Function

    Public Sub CancelAllChanges()
        Dim r As TDataRecord
        ' Delegates to each record in the current order.
        For Each r In m_Records
            r.CancelChanges()
        Next
    End Sub

    Public Sub ResetOriginalValues()
        Dim r As TDataRecord
        For Each r In m_Records
            r.ResetOriginalValues()
        Next
    End Sub

    ''' <summary>
    ''' Returns one entry per record in the current order, nulls included, unlike
    ''' GetUniqueFieldValues.
    ''' </summary>
    Public Function GetAllFieldValues(ByVal field As String) As Object()
        Dim lst As New ArrayList()
        Dim r As TDataRecord

        For Each r In m_Records
            lst.Add(r(field))
        Next

        Return CType(lst.ToArray(GetType(Object)), Object())
    End Function
    Public Function GetAllFieldStringValues(ByVal field As String) As String()
        Dim lst As New ArrayList()
        Dim r As TDataRecord

        For Each r In m_Records
            lst.Add(r.GetString(field))
        Next

        Return CType(lst.ToArray(GetType(String)), String())
    End Function
    Public Function GetUniqueFieldValues(ByVal field As String) As Object()
        Return GetUniqueFieldValues(Me.m_Records, field)
    End Function
    Public Function GetUniqueFieldIntegerValues(ByVal field As String) As Integer()
        Return GetUniqueFieldIntegerValues(Me.m_Records, field)
    End Function
    Public Function GetUniqueFieldStringValues(ByVal field As String) As String()
        Return GetUniqueFieldStringValues(Me.m_Records, field)
    End Function
    ''' <summary>
    ''' Formats each record's values for the listed fields with String.Format, where {0} refers to
    ''' the first field. Empty results are skipped, and only the first record for each distinct text
    ''' is kept. The SortedList orders the texts with its default comparer, and each text is paired
    ''' with its first record. Example: "{0} {1}" over records ("A","B"), ("A","B"), ("C","D")
    ''' yields two entries, "A B" and then "C D".
    ''' </summary>
    Public Function GetUniqueFormattedValues(ByVal fields() As String, ByVal formatString As String) As TNamedValue()
        Dim record As TDataRecord
        Dim list As New SortedList()
        Dim rlst As New ArrayList()
        Dim value As String

        ' This buffer is reused for every record and filled by GetValues; its length matches
        ' fields.
        Dim objs() As Object = CType(Array.CreateInstance(GetType(Object), fields.Length), Object())

        For Each record In m_Records
            record.GetValues(fields, objs)

            value = String.Format(formatString, objs)
            ' Len returns 0 for an empty or Nothing string, and 0 converts to False.
            If Len(value) Then
                If Not list.ContainsKey(value) Then
                    list.Add(value, record)
                End If
            End If
        Next

        For Each value In list.Keys
            rlst.Add(New TNamedValue(list(value), value))
        Next

        Return CType(rlst.ToArray(GetType(TNamedValue)), TNamedValue())
    End Function

    ''' <summary>
    ''' The element type must accept TDataRecord, otherwise CopyTo throws.
    ''' </summary>
    Public Function ToArray(ByVal type As Type) As Array
        Dim data As Array = Array.CreateInstance(type, m_Records.Length)
        m_Records.CopyTo(data, 0)
        Return data
    End Function
    Public Function ToArray() As Array
        ' Returns a shallow clone: a new array holding the same record objects.
        Return m_Records.Clone()
    End Function

    ''' <summary>
    ''' Returns the run of consecutive records, starting at startIndex, whose groupFields values
    ''' equal the first record's under Object.Equals, and stops at the first difference. The records
    ''' should be sorted by those fields for a group to hold all its matches. Returns Nothing when
    ''' startIndex is past the end. Example: values A, A, B, A from index 0 give a group of two, so
    ''' the next call starts at 0 + 2.
    ''' </summary>
    Public Function GetRecordsGroup(ByVal startIndex As Integer, ByVal groupFields() As String) As TDataRecordCollection
        Dim rCount As Integer = Me.Count
        If startIndex >= rCount Then Return Nothing

        Dim r0 As TDataRecord = Me(startIndex)
        Dim r As TDataRecord
        Dim field As String
        Dim lst As New ArrayList()
        lst.Add(r0)
        startIndex += 1

        Do Until startIndex >= rCount
            r = Me(startIndex)
            For Each field In groupFields
                If Not [Object].Equals(r0(field), r(field)) Then
                    ' Exit Do leaves both loops, so the record that differs is not added.
                    Exit Do
                End If
            Next
            lst.Add(r)
            startIndex += 1
        Loop

        Return New TDataRecordCollection(Me.Fields, lst)
    End Function
    Public Function GetRecordsGroup(ByVal startIndex As Integer, ByVal groupField As String) As TDataRecordCollection
        Return Me.GetRecordsGroup(startIndex, New String() {groupField})
    End Function

#Region " IList Members "

    Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return m_Readonly
        End Get
    End Property
    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Return Me.m_Records.Length
        End Get
    End Property

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        m_Records.CopyTo(array, index)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        ' Enumerates the array current at the time of the call; a later add or remove replaces
        ' m_Records without affecting this enumerator.
        Return m_Records.GetEnumerator()
    End Function

    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return m_Records.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return m_Records.SyncRoot
        End Get
    End Property

    ''' <summary>
    ''' A rejected record returns -1 instead of throwing.
    ''' </summary>
    Private Function Add(ByVal value As Object) As Integer Implements IList.Add
        Return Me.AddRecord(CType(value, TDataRecord))
    End Function

    Private Function Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Return Array.IndexOf(m_Records, value) >= 0
    End Function

    Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Return Me.IndexOf(CType(value, TDataRecord))
    End Function

    Private Sub Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        ' The result of AddRecord is discarded, so a rejected record leaves the collection
        ' unchanged without an exception.
        AddRecord(CType(value, TDataRecord), index)
    End Sub

    Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal Value As Object)
            If m_Readonly Then Throw New ReadOnlyException()
            Dim rec As TDataRecord = CType(Value, TDataRecord)
            If rec IsNot Nothing AndAlso rec.Fields IsNot m_Fields Then Throw New ArgumentException("value")
            m_Records(index) = rec
        End Set
    End Property

    Private Sub Remove(ByVal value As Object) Implements IList.Remove
        RemoveRecord(CType(value, TDataRecord))
    End Sub

    Private Sub IList_RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        ' Removes the first position that holds this record object, which differs from index when
        ' the same object is stored more than once.
        RemoveRecord(Me(index))
    End Sub

#End Region

End Class

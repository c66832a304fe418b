' Describes the schema shared by TDataRecord objects: an ordered list of Field entries, each with
' a name and a type, plus a case-insensitive dictionary from name to position. Every constructor
' fills m_Fields first and then calls InitNameIndex, because GetOrdinal, the name indexer and
' Field.Ordinal all read that dictionary. Each Field points back to its owning list, so it can
' find its own position by name. Join builds a combined schema from two others and prefixes the
' names so columns from the two sides stay apart.
Imports System.Collections
Imports System.Collections.Generic

Public Class TDataRecordFields
    Implements ICollection

    Private m_Fields As ArrayList
    ''' <summary>
    ''' Built only by InitNameIndex from the current contents of m_Fields.
    ''' </summary>
    Private m_NameIndex As Dictionary(Of String, Integer)

    ''' <summary>
    ''' Creates new Field objects owned by the result instead of reusing the inputs, with left
    ''' fields first. For example, prefixes "l_" and "r_" turn an Id field on both sides into l_Id
    ''' and r_Id; without distinct prefixes, duplicate names collide in the index.
    ''' </summary>
    Friend Shared Function Join(ByVal left As TDataRecordFields, ByVal leftPrefix As String, ByVal right As TDataRecordFields, ByVal rightPrefix As String) As TDataRecordFields
        Dim f As TDataRecordFields = New TDataRecordFields()
        Dim c As Field

        For Each c In left
            f.m_Fields.Add(New Field(f, leftPrefix & c.Name, c.FieldType))
        Next

        For Each c In right
            f.m_Fields.Add(New Field(f, rightPrefix & c.Name, c.FieldType))
        Next

        f.InitNameIndex()

        Return f
    End Function

    ''' <summary>
    ''' Used by Join, which fills the list and builds the index itself.
    ''' </summary>
    Private Sub New()
        m_Fields = New ArrayList()
    End Sub
    ''' <summary>
    ''' Adds one Field per column of the record, in column order, with the record's names and types.
    ''' </summary>
    Public Sub New(ByVal record As IDataRecord)
        m_Fields = New ArrayList()

        Dim cc As Integer = record.FieldCount
        Dim i As Integer
        For i = 0 To cc - 1
            m_Fields.Add(New Field(Me, record.GetName(i), record.GetFieldType(i)))
        Next

        InitNameIndex()
    End Sub
    ''' <summary>
    ''' Adopts the given Field objects and points each one back at this list, so a Field belongs to
    ''' the last list built from it.
    ''' </summary>
    Public Sub New(ByVal columns() As Field)
        m_Fields = New ArrayList()
        m_Fields.AddRange(columns)
        Dim c As Field
        For Each c In m_Fields
            c.ParentList = Me
        Next
        InitNameIndex()
    End Sub

    Private Sub InitNameIndex()
        ' Uses current-culture, case-insensitive matching, so "ID" and "Id" resolve to the same
        ' entry. With duplicate names the later position overwrites the earlier; for example,
        ' names Id, Name, id map "id" to 2.
        m_NameIndex = New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        Dim f As Field
        Dim i As Integer = 0
        For Each f In m_Fields
            m_NameIndex(f.Name) = i
            i = i + 1
        Next
    End Sub

    Public Class Field
        Private m_List As TDataRecordFields
        Private m_Name As String
        Private m_Type As Type

        Friend Sub New(ByVal parentList As TDataRecordFields, ByVal name As String, ByVal type As Type)
            m_List = parentList
            m_Name = name
            m_Type = type
        End Sub
        Public Sub New(ByVal name As String, ByVal type As Type)
            Me.New(Nothing, name, type)
        End Sub
        ''' <summary>
        ''' Starts with Object and then replaces it with the type returned by
        ''' TDbConnection.GetTypeFromDbType.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal dbtype As DbType)
            Me.New(Nothing, name, GetType(Object))
            m_Type = TDbConnection.GetTypeFromDbType(dbtype)
        End Sub

        Friend Property ParentList() As TDataRecordFields
            Get
                Return m_List
            End Get
            Set(ByVal Value As TDataRecordFields)
                m_List = Value
            End Set
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property
        ''' <summary>
        ''' Returns -1 while the Field has no owning list. Because it resolves by name, Fields that
        ''' share a name all report the last such position.
        ''' </summary>
        Public ReadOnly Property Ordinal() As Integer
            Get
                If m_List Is Nothing Then Return -1

                Return m_List.GetOrdinal(m_Name)
            End Get
        End Property
        Public ReadOnly Property FieldType() As Type
            Get
                Return m_Type
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Orders Fields by position when built with True, otherwise by name with culture-sensitive
    ''' String.Compare.
    ''' </summary>
    Public Class FieldComparer
        Implements IComparer

        Private m_ord As Boolean

        Public Sub New()
            m_ord = False
        End Sub
        Public Sub New(ByVal compareOrdinals As Boolean)
            m_ord = compareOrdinals
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim f1 As Field = CType(x, Field)
            Dim f2 As Field = CType(y, Field)

            If m_ord Then
                Return f1.Ordinal - f2.Ordinal
            Else
                Return String.Compare(f1.Name, f2.Name)
            End If
        End Function
    End Class

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return m_Fields.Count
        End Get
    End Property

    Public Function GetName(ByVal i As Integer) As String
        Return CType(m_Fields.Item(i), Field).Name
    End Function

    ''' <summary>
    ''' Returns -1 for an unknown name instead of throwing.
    ''' </summary>
    Public Function GetOrdinal(ByVal name As String) As Integer
        Dim value As Integer
        If Not m_NameIndex.TryGetValue(name, value) Then
            value = -1
        End If
        Return value
    End Function
    Public Function GetMultipleFieldsOrdinals(ByVal fields() As String) As Integer()
        Dim ordinals() As Integer = CType(Array.CreateInstance(GetType(Integer), fields.Length), Integer())
        Dim i As Integer
        For i = 0 To fields.Length - 1
            ordinals(i) = GetOrdinal(fields(i))
        Next
        Return ordinals
    End Function
    ''' <summary>
    ''' Splits on commas and trims each part, so "Name , Date" becomes {"Name", "Date"}; unknown
    ''' parts map to -1.
    ''' </summary>
    Public Function GetMultipleFieldsOrdinals(ByVal fields As String) As Integer()
        Dim flds() As String = fields.Split(","c)
        Dim i As Integer
        For i = 0 To flds.Length - 1
            flds(i) = flds(i).Trim()
        Next
        Return GetMultipleFieldsOrdinals(flds)
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As Field
        Get
            Return CType(m_Fields.Item(index), Field)
        End Get
    End Property
    ''' <summary>
    ''' An unknown name gives ordinal -1, which the ArrayList indexer rejects with
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As Field
        Get
            Return Me.Item(GetOrdinal(name))
        End Get
    End Property

    ''' <summary>
    ''' The exclusion Hashtable compares string keys case-sensitively, unlike the name index, so an
    ''' exclusion must match the field name's case exactly. Nothing excludes no fields, and the
    ''' result keeps schema order.
    ''' </summary>
    Public Function GetFieldsList(ByVal excludedFields() As String) As ArrayList
        Dim excluded As New Hashtable()
        Dim sfields As New ArrayList()
        Dim sfld As String

        If excludedFields IsNot Nothing Then
            For Each sfld In excludedFields
                excluded(sfld) = Nothing
            Next
        End If

        Dim field As Field
        For Each field In m_Fields
            If Not excluded.ContainsKey(field.Name) Then
                sfields.Add(field)
            End If
        Next

        Return sfields
    End Function
    ''' <summary>
    ''' Returns the names from GetFieldsList in the same order.
    ''' </summary>
    Public Function GetNamesList(ByVal excludedFields() As String) As ArrayList
        Dim namesList As New ArrayList()
        Dim field As Field
        Dim fieldsList As ArrayList = Me.GetFieldsList(excludedFields)

        For Each field In fieldsList
            namesList.Add(field.Name)
        Next

        Return namesList
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        m_Fields.CopyTo(array, index)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Fields.GetEnumerator()
    End Function

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return m_Fields.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return m_Fields.SyncRoot
        End Get
    End Property

End Class

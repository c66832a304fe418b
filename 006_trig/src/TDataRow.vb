' Exposes each row of a DataTable as a typed data record. The class derives from DataRow, is
' created by the table's row builder, and answers IDataRecord and ITDataRecord calls from its own
' current values. The typed getters read Me(i) and turn DBNull or Nothing into a fixed default
' instead of throwing. Each by-name overload resolves the ordinal through GetOrdinal and calls its
' ordinal twin. Bulk readers copy values into caller arrays, the stream-style getters throw, and
' HasItemChanged compares the current and original versions of one column.
Imports System.Reflection

''' <summary>
''' The attribute names the inherited DataRow.Item as the class's default member, so row(i) and
''' row(name) read and write the row's values from other assemblies and through late binding, as
''' Me(i) does in this class.
''' </summary>
<DefaultMember("Item")> _
Public Class TDataRow
    Inherits DataRow
    Implements ITDataRecord

    ''' <summary>
    ''' TDataTable.NewRowFromBuilder calls this constructor; the builder ties the row to its table,
    ''' which every Table.Columns lookup below relies on.
    ''' </summary>
    Public Sub New(ByVal builder As DataRowBuilder)
        MyBase.New(builder)
    End Sub

    Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
        Get
            Return Table.Columns.Count
        End Get
    End Property

    Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
        ' DataColumnCollection falls back to a case-insensitive match. An unknown name yields
        ' Nothing, so reading .Ordinal then throws NullReferenceException.
        Return Table.Columns(name).Ordinal
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
        Return IsNull(i)
    End Function

    ''' <summary>
    ''' Private, so the public default Item stays the inherited DataRow.Item; callers holding the
    ''' row as IDataRecord reach the current value through this explicit implementation.
    ''' </summary>
    Private ReadOnly Property RecordItem(ByVal i As Integer) As Object Implements IDataRecord.Item
        Get
            Return MyBase.Item(i)
        End Get
    End Property

    Private ReadOnly Property RecordItem(ByVal name As String) As Object Implements IDataRecord.Item
        Get
            Return MyBase.Item(name)
        End Get
    End Property

    ''' <summary>
    ''' Every typed getter follows this pattern: DBNull.Value or Nothing returns the type's default,
    ''' and anything else goes through the VB conversion. A stored "1" string yields True here, and
    ''' a value that cannot convert throws InvalidCastException.
    ''' </summary>
    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return False
        End If
        Return CBool(obj)
    End Function
    Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return TDateTime.NullDate
        End If
        Return CDate(obj)
    End Function
    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return 0D
        End If
        Return CDec(obj)
    End Function
    Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return 0R
        End If
        Return CDbl(obj)
    End Function
    Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return 0.0F
        End If
        Return CSng(obj)
    End Function
    Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return 0
        End If
        Return CShort(obj)
    End Function
    ''' <summary>
    ''' The private GetInt32 below forwards here, so IDataRecord.GetInt32 and
    ''' ITDataRecord.GetInteger share one null rule. CInt rounds to even, so a stored 2.5 returns 2
    ''' and 3.5 returns 4.
    ''' </summary>
    Public Function GetInteger(ByVal i As Integer) As Integer
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return 0
        End If
        Return CInt(obj)
    End Function
    Private Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32, ITDataRecord.GetInteger
        Return GetInteger(i)
    End Function
    Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return 0L
        End If
        Return CLng(obj)
    End Function

    Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            ' Null gives String.Empty, so an empty string and a missing value look the same to the
            ' caller.
            Return String.Empty
        End If
        Return CStr(obj)
    End Function

    Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return CByte(0)
        End If
        Return CByte(obj)
    End Function

    Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
        Dim obj As Object = Me(i)
        If obj Is DBNull.Value OrElse obj Is Nothing Then
            ' Null gives ChrW(0); for a longer string, CChar keeps only its first character.
            Return ChrW(0)
        End If
        Return CChar(obj)
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
        Return GetFieldType(i).Name
    End Function

    ''' <summary>
    ''' Reports the runtime type of the stored value, not the column's DataType, so a null cell
    ''' reports DBNull and GetDataTypeName gives "DBNull".
    ''' </summary>
    Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
        Return Me(i).GetType()
    End Function

    Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
        Return Table.Columns(i).ColumnName
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
        Return Me(i)
    End Function

    ''' <summary>
    ''' Copies min(FieldCount, values.Length) values and returns that number. With 5 columns and a
    ''' 3-slot array it fills slots 0 to 2 and returns 3; extra slots in a longer array are left
    ''' untouched.
    ''' </summary>
    Public Function GetValues(ByVal values As Object()) As Integer Implements IDataRecord.GetValues
        Dim i, n, l As Integer
        n = FieldCount
        l = values.Length
        If l < n Then
            n = l
        End If
        For i = 0 To n - 1
            values(i) = Me(i)
        Next
        Return n
    End Function
    Public Function GetValues() As Object() Implements ITDataRecord.GetValues
        Dim values() As Object

        values = CType(Array.CreateInstance(GetType(Object), FieldCount), Object())
        GetValues(values)
        Return values
    End Function

    ''' <summary>
    ''' values must be at least as long as fields. Each name goes through the DataRow indexer, which
    ''' throws for an unknown column.
    ''' </summary>
    Public Sub GetValues(ByVal fields() As String, ByVal values() As Object) Implements ITDataRecord.GetValues
        Dim i As Integer
        For i = 0 To fields.Length - 1
            values(i) = Me(fields(i))
        Next
    End Sub
    Public Sub GetValues(ByVal fields() As Integer, ByVal values() As Object) Implements ITDataRecord.GetValues
        Dim i As Integer
        For i = 0 To fields.Length - 1
            values(i) = Me(fields(i))
        Next
    End Sub

    ''' <summary>
    ''' The by-name overloads below resolve the ordinal once and reuse the ordinal getters, so they
    ''' share the same null defaults.
    ''' </summary>
    Public Function GetBoolean(ByVal name As String) As Boolean Implements ITDataRecord.GetBoolean
        Return GetBoolean(GetOrdinal(name))
    End Function
    Public Function GetDateTime(ByVal name As String) As Date Implements ITDataRecord.GetDateTime
        Return GetDateTime(GetOrdinal(name))
    End Function
    Public Function GetDecimal(ByVal name As String) As Decimal Implements ITDataRecord.GetDecimal
        Return GetDecimal(GetOrdinal(name))
    End Function
    Public Function GetDouble(ByVal name As String) As Double Implements ITDataRecord.GetDouble
        Return GetDouble(GetOrdinal(name))
    End Function
    Public Function GetShort(ByVal name As String) As Short Implements ITDataRecord.GetShort
        Return GetInt16(GetOrdinal(name))
    End Function
    Public Function GetInteger(ByVal name As String) As Integer Implements ITDataRecord.GetInteger
        Return GetInteger(GetOrdinal(name))
    End Function
    Public Function GetLong(ByVal name As String) As Long Implements ITDataRecord.GetLong
        Return GetInt64(GetOrdinal(name))
    End Function
    Public Function GetString(ByVal name As String) As String Implements ITDataRecord.GetString
        Return GetString(GetOrdinal(name))
    End Function
    Public Function GetValue(ByVal name As String) As Object Implements ITDataRecord.GetValue
        Return GetValue(GetOrdinal(name))
    End Function
    Public Function IsDBNull(ByVal name As String) As Boolean Implements ITDataRecord.IsDBNull
        Return IsDBNull(GetOrdinal(name))
    End Function

    ''' <summary>
    ''' This member and the next three (GetChars, GetData, GetGuid) throw InvalidOperationException
    ''' on every call.
    ''' </summary>
    Public Function GetBytes(ByVal i As Integer, _
      ByVal fieldOffset As Long, ByVal buffer() As Byte, _
      ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
        Throw New InvalidOperationException
    End Function

    Public Function GetChars(ByVal i As Integer, _
      ByVal fieldoffset As Long, ByVal buffer() As Char, _
      ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
        Throw New InvalidOperationException
    End Function

    Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
        Throw New InvalidOperationException
    End Function

    Public Function GetGuid(ByVal i As Integer) As System.Guid Implements IDataRecord.GetGuid
        Throw New InvalidOperationException
    End Function


    ''' <summary>
    ''' Returns True only for a Modified row that still holds an Original version and whose current
    ''' and original values for the named column differ.
    ''' </summary>
    Public Function HasItemChanged(ByVal name As String) As Boolean
        Dim ordinal As Integer

        ' Added, Unchanged, Deleted and Detached rows report False. After AcceptChanges, as
        ' TDataTable.Fill calls, a loaded row stays Unchanged until edited.
        If Not (RowState = DataRowState.Modified) Then
            Return False
        End If
        If Not HasVersion(DataRowVersion.Original) Then
            Return False
        End If

        Dim currentValue As Object
        Dim originalValue As Object

        ordinal = GetOrdinal(name)
        currentValue = Me(ordinal)
        originalValue = Me(ordinal, DataRowVersion.Original)

        ' Object.Equals compares boxed values by value and type. Integer 5 against Integer 5
        ' counts as unchanged, while Integer 5 against Long 5 counts as changed.
        Return Not [Object].Equals(currentValue, originalValue)
    End Function

End Class

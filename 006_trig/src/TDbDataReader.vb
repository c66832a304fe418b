' Wraps any IDataReader and forwards the DbDataReader members to it, so provider readers can be
' used through one type that also implements ITDataRecord. The typed getters read the raw value
' and map DBNull or Nothing to a default instead of throwing: False, TDateTime.NullDate, zero or
' an empty string. The by-name overloads resolve the ordinal on the wrapped reader and then reuse
' the by-index getters, so both paths apply the same defaults.
Imports trig
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports trig.trig_lib

Namespace Global.trig
Public Class TDbDataReader
    Inherits DbDataReader
    Implements ITDataRecord

    ''' <summary>
    ''' The wrapped reader. The protected parameterless constructor leaves it Nothing, so a subclass
    ''' using it must assign it before any member is called.
    ''' </summary>
    Protected m_rd As IDataReader

    Public Sub New(ByVal rd As IDataReader)
        m_rd = rd
    End Sub

    Protected Sub New()
    End Sub

    Public Overrides Sub Close()
        m_rd.Close()
    End Sub

    Public Overrides ReadOnly Property IsClosed() As Boolean
        Get
            Return m_rd.IsClosed
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        Return m_rd.Read()
    End Function

    Public Overrides ReadOnly Property Depth() As Integer
        Get
            Return m_rd.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount() As Integer
        Get
            Return m_rd.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected() As Integer
        Get
            Return m_rd.RecordsAffected
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        ' Passing False means that enumerating the rows does not close the reader when enumeration
        ' ends.
        Return New DbEnumerator(Me, False)
    End Function

    Public Overrides Function GetSchemaTable() As System.Data.DataTable
        Return m_rd.GetSchemaTable()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return m_rd.NextResult()
    End Function

    Public Overrides Function GetByte(ByVal i As Integer) As Byte
        Return m_rd.GetByte(i)
    End Function

    Public Overrides Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, _
        ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long

        Return m_rd.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
    End Function

    Public Overrides Function GetChar(ByVal i As Integer) As Char
        Return m_rd.GetChar(i)
    End Function

    Public Overrides Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long
        Return m_rd.GetChars(i, fieldoffset, buffer, bufferoffset, length)
    End Function

    Public Overrides Function GetDataTypeName(ByVal i As Integer) As String
        Return m_rd.GetDataTypeName(i)
    End Function

    Public Overrides Function GetFieldType(ByVal i As Integer) As System.Type
        Return m_rd.GetFieldType(i)
    End Function

    Public Overrides Function GetGuid(ByVal i As Integer) As System.Guid
        Return m_rd.GetGuid(i)
    End Function

    Public Overrides Function GetName(ByVal i As Integer) As String
        Return m_rd.GetName(i)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return m_rd.GetOrdinal(name)
    End Function

    Public Overrides Function GetValue(ByVal i As Integer) As Object
        Return m_rd.GetValue(i)
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        Return m_rd.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
        Return m_rd.IsDBNull(i)
    End Function

    Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            Return m_rd(i)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return m_rd(name)
        End Get
    End Property

    ''' <summary>
    ''' Allocates one slot per column and fills it in a single call. For FieldCount 3, ReDim ob(2)
    ''' gives indexes 0 to 2. Values come back raw, with DBNull left as it is.
    ''' </summary>
    Public Overloads Function GetValues() As Object() Implements ITDataRecord.GetValues
        Dim ob() As Object
        Dim n As Integer

        n = Me.FieldCount
        ReDim ob(n - 1)
        Me.GetValues(ob)
        Return ob
    End Function

    ''' <summary>
    ''' values must be at least as long as fields; values(i) receives the raw value of the column
    ''' named fields(i), with DBNull not mapped. An unknown name fails in the wrapped reader's
    ''' lookup.
    ''' </summary>
    Public Overloads Sub GetValues(ByVal fields() As String, ByVal values() As Object) Implements ITDataRecord.GetValues
        Dim i As Integer
        For i = 0 To fields.Length - 1
            values(i) = Me(fields(i))
        Next
    End Sub

    ''' <summary>
    ''' Same as the name version, but the columns are given by ordinal.
    ''' </summary>
    Public Overloads Sub GetValues(ByVal fields() As Integer, ByVal values() As Object) Implements ITDataRecord.GetValues
        Dim i As Integer
        For i = 0 To fields.Length - 1
            values(i) = Me(fields(i))
        Next
    End Sub

    ''' <summary>
    ''' The by-name getters resolve the ordinal once and call the by-index overload, so they get the
    ''' same null handling.
    ''' </summary>
    Public Overloads Function GetBoolean(ByVal name As String) As Boolean Implements ITDataRecord.GetBoolean
        Return Me.GetBoolean(m_rd.GetOrdinal(name))
    End Function

    Public Overloads Function GetDateTime(ByVal name As String) As Date Implements ITDataRecord.GetDateTime
        Return Me.GetDateTime(m_rd.GetOrdinal(name))
    End Function

    Public Overloads Function GetDecimal(ByVal name As String) As Decimal Implements ITDataRecord.GetDecimal
        Return Me.GetDecimal(m_rd.GetOrdinal(name))
    End Function

    Public Overloads Function GetDouble(ByVal name As String) As Double Implements ITDataRecord.GetDouble
        Return Me.GetDouble(m_rd.GetOrdinal(name))
    End Function

    ''' <summary>
    ''' Resolves to the Integer overload of GetShort, which forwards to GetInt16.
    ''' </summary>
    Public Function GetShort(ByVal name As String) As Int16 Implements ITDataRecord.GetShort
        Return Me.GetShort(m_rd.GetOrdinal(name))
    End Function
    Public Function GetInteger(ByVal name As String) As Integer Implements ITDataRecord.GetInteger
        Return Me.GetInteger(m_rd.GetOrdinal(name))
    End Function

    Public Function GetLong(ByVal name As String) As Int64 Implements ITDataRecord.GetLong
        Return Me.GetLong(m_rd.GetOrdinal(name))
    End Function

    Public Overloads Function GetString(ByVal name As String) As String Implements ITDataRecord.GetString
        Return Me.GetString(m_rd.GetOrdinal(name))
    End Function

    Public Overloads Function GetValue(ByVal name As String) As Object Implements ITDataRecord.GetValue
        Return Me.GetValue(m_rd.GetOrdinal(name))
    End Function

    Public Overloads Function IsDBNull(ByVal name As String) As Boolean Implements ITDataRecord.IsDBNull
        Return Me.IsDBNull(m_rd.GetOrdinal(name))
    End Function

    Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
        ' Null gives False. Otherwise CBool converts, so a numeric 1 gives True and a numeric 0
        ' gives False, not only stored booleans.
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return False
        Return CBool(val)
    End Function

    Public Overrides Function GetDateTime(ByVal i As Integer) As Date
        Dim val As Object = m_rd.GetValue(i)
        ' A null column gives TDateTime.NullDate rather than an exception, so callers compare
        ' against that value to detect missing dates.
        If val Is DBNull.Value OrElse val Is Nothing Then Return TDateTime.NullDate
        Return CType(val, DateTime)
    End Function

    Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return Decimal.Zero
        ' The numeric getters convert with VB conversions instead of the provider's typed getters,
        ' so a column stored as another numeric type is still read, and null gives zero.
        Return CType(val, Decimal)
    End Function

    Public Overrides Function GetDouble(ByVal i As Integer) As Double
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return 0.0
        Return CType(val, Double)
    End Function

    Public Overrides Function GetFloat(ByVal i As Integer) As Single
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return 0.0
        Return CSng(val)
    End Function

    Public Overrides Function GetInt16(ByVal i As Integer) As Int16
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return 0
        Return CShort(val)
    End Function
    Public Function GetShort(ByVal i As Integer) As Int16
        Return Me.GetInt16(i)
    End Function

    Public Overrides Function GetInt32(ByVal i As Integer) As Integer
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return 0
        ' CInt rounds non-integer values to the nearest even integer, so 2.5 gives 2 and 3.5 gives
        ' 4. It throws OverflowException when the value is out of range.
        Return CInt(val)
    End Function
    Public Function GetInteger(ByVal i As Integer) As Integer Implements ITDataRecord.GetInteger
        Return Me.GetInt32(i)
    End Function

    Public Overrides Function GetInt64(ByVal i As Integer) As Int64
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return 0
        Return CType(val, Long)
    End Function
    Public Function GetLong(ByVal i As Integer) As Int64
        Return Me.GetInt64(i)
    End Function

    Public Overrides Function GetString(ByVal i As Integer) As String
        Dim val As Object = m_rd.GetValue(i)
        If val Is DBNull.Value OrElse val Is Nothing Then Return String.Empty
        ' Null gives an empty string. Non-string values are converted, so a numeric 42 gives "42".
        Return CType(val, String)
    End Function

End Class
End Namespace

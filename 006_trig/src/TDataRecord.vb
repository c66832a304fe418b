' Holds one data row in memory as a value array aligned by index with a TDataRecordFields metadata
' object, and exposes it through IDataRecord-style typed getters that turn Nothing and DBNull into
' default values. Writes through Item go to SetValue, which lazily records each field's first
' prior value in a parallel originals array. OriginalValue, HasItemChanged, CancelChanges and the
' changed-only mode of SetSqlCommandFields read that array. Values come in from a reader or record
' at construction, by name through UpdateFromRecord, or back from an SqlUpdateCommand, and go out
' as command values, SQL select literals, a Hashtable or XML attributes. A record can be cloned
' with its own arrays or built to share another record's value array.
Imports trig.sql


Partial Public Class TDataRecord
    Implements ITDataRecord, ICloneable

    ''' <summary>
    ''' Field metadata, indexed in the same order as m_Values; clones and shared records hold the
    ''' same object rather than a copy.
    ''' </summary>
    Private m_Fields As TDataRecordFields
    ''' <summary>
    ''' One slot per field, so FieldCount is this array's length; a slot holding Nothing is read as
    ''' null by every typed getter.
    ''' </summary>
    Private m_Values() As Object

#Region "ctor"
    ''' <summary>
    ''' Sizes the array from the metadata count, then lets the source record fill it, so fields and
    ''' record must describe the same columns.
    ''' </summary>
    Friend Sub New(ByVal record As IDataRecord, ByVal fields As TDataRecordFields)
        MyBase.New()
        m_Fields = fields
        ReDim m_Values(fields.Count - 1)
        record.GetValues(m_Values)
    End Sub

    ''' <summary>
    ''' Builds fresh field metadata from the reader's current schema before copying the current row.
    ''' </summary>
    Friend Sub New(ByVal rd As IDataReader)
        Me.New(rd, New TDataRecordFields(rd))
    End Sub

    ''' <summary>
    ''' With clone True the record gets its own copies of the values and originals; with False it
    ''' shares rec's value array, so a write through either record is seen by both, while change
    ''' tracking starts empty here.
    ''' </summary>
    Public Sub New(ByVal rec As TDataRecord, ByVal clone As Boolean)
        MyBase.New()

        If clone Then
            CloneRecordInternal(rec)
        Else
            SetRefRecord(rec)
        End If
    End Sub

    ''' <summary>
    ''' Every slot starts as Nothing, so typed getters return their defaults until values are set.
    ''' </summary>
    Public Sub New(ByVal fields As TDataRecordFields)
        MyBase.New()
        m_Fields = fields
        ReDim m_Values(fields.Count - 1)
    End Sub

    ''' <summary>
    ''' The given array is kept as the record's storage without copying, so it must have one slot
    ''' per field and later changes by the caller show up in the record.
    ''' </summary>
    Friend Sub New(ByVal values() As Object, ByVal fields As TDataRecordFields)
        m_Fields = fields
        m_Values = values
    End Sub

    ''' <summary>
    ''' The value and original arrays are copied one level deep: the element objects themselves are
    ''' shared, and the field metadata is shared too.
    ''' </summary>
    Public Function CloneRecord() As TDataRecord
        Return New TDataRecord(Me, True)
    End Function

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return CloneRecord()
    End Function
#End Region

#Region "metadata"
    Public ReadOnly Property Fields() As TDataRecordFields
        Get
            Return m_Fields
        End Get
    End Property
#End Region

#Region "cloning"
    Protected Sub CloneRecordInternal(ByVal rec As TDataRecord)
        m_Fields = rec.m_Fields
        ' Array.Clone gives a new array holding the same element references, so a later write into
        ' one record's slot does not reach the other.
        m_Values = CType(rec.m_Values.Clone(), Object())
        If Not (rec.m_OriginalValues Is Nothing) Then
            m_OriginalValues = CType(rec.m_OriginalValues.Clone(), Object())
        End If
    End Sub

    Protected Sub SetRefRecord(ByVal rec As TDataRecord)
        m_Fields = rec.Fields
        m_Values = rec.m_Values
        ' Pending changes are not carried over to a record that shares values, because originals
        ' are tracked separately from the shared array.
        m_OriginalValues = Nothing
    End Sub
#End Region

#Region "sql"
    ''' <summary>
    ''' Walks fields by position and writes each value into the command under its field name. With
    ''' changedFieldsOnly, only fields written since the last reset are sent, and a record with no
    ''' writes yet sends nothing.
    ''' </summary>
    Public Sub SetSqlCommandFields(ByVal ucmd As SqlUpdateCommand, ByVal changedFieldsOnly As Boolean)
        Dim f As TDataRecordFields.Field
        Dim i As Integer
        For i = 0 To m_Values.Length - 1
            f = m_Fields(i)
            If Not changedFieldsOnly OrElse HasItemChanged(i) Then
                ucmd.Item(f.Name) = m_Values(i)
            End If
        Next
    End Sub

    Public Sub SetSqlCommandField(ByVal ucmd As SqlUpdateCommand, ByVal field As String)
        ucmd.Item(field) = Me(field)
    End Sub

    ''' <summary>
    ''' The reverse of SetSqlCommandFields: the command's values are copied into the record, which
    ''' then holds what the update wrote.
    ''' </summary>
    Public Sub UpdateFromCommand(ByVal ucmd As SqlUpdateCommand)
        For Each field As String In ucmd.Fields
            ' Writes straight into the array, bypassing SetValue, so these values are not tracked
            ' as changes. Every command field name must exist in this record.
            m_Values(GetOrdinal(field)) = ucmd.Item(field)
        Next
    End Sub
#End Region

#Region "field retrieval"
    Public Function GetBoolean(ByVal name As String) As Boolean Implements ITDataRecord.GetBoolean
        Return GetBoolean(GetOrdinal(name))
    End Function

    Public Function GetDateTime(ByVal name As String) As DateTime Implements ITDataRecord.GetDateTime
        Return GetDateTime(GetOrdinal(name))
    End Function

    Public Function GetDecimal(ByVal name As String) As Decimal Implements ITDataRecord.GetDecimal
        Return GetDecimal(GetOrdinal(name))
    End Function

    Public Function GetDouble(ByVal name As String) As Double Implements ITDataRecord.GetDouble
        Return GetDouble(GetOrdinal(name))
    End Function

    ''' <summary>
    ''' Named GetShort for the ITDataRecord interface but delegates to the IDataRecord GetInt16.
    ''' </summary>
    Public Function GetShort(ByVal name As String) As Short Implements ITDataRecord.GetShort
        Return GetInt16(GetOrdinal(name))
    End Function

    Public Function GetInteger(ByVal name As String) As Integer Implements ITDataRecord.GetInteger
        Return GetInteger(GetOrdinal(name))
    End Function

    Public Function GetLong(ByVal name As String) As Long Implements ITDataRecord.GetLong
        Return GetInt64(GetOrdinal(name))
    End Function

    Public Function GetString(ByVal name As String, ByVal maxlength As Integer) As String
        Return GetString(GetOrdinal(name), maxlength)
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
    ''' Formatting is left to TString.FormatDataRecord with the given format string.
    ''' </summary>
    Public Overloads Function ToString(ByVal formatString As String) As String
        Return TString.FormatDataRecord(formatString, Me)
    End Function

    Public Overrides Function ToString() As String
        Return TString.FormatDataRecord(Me)
    End Function
#End Region


#Region "IDataRecord"

    'Exposed Members

    Public ReadOnly Property FieldCount() As Integer Implements IDataRecord.FieldCount
        Get
            Return m_Values.Length
        End Get
    End Property

    Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
        Return m_Fields.GetOrdinal(name)
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
        ' Both Nothing and DBNull count as null, matching the null test used by the typed getters
        ' below.
        Return (m_Values(i) Is Nothing) Or (m_Values(i) Is DBNull.Value)
    End Function

    ''' <summary>
    ''' Private interface implementations; the public default Item properties further down expose
    ''' the same values with a setter.
    ''' </summary>
    Private ReadOnly Property IDataRecord_Item(ByVal i As Integer) As Object Implements IDataRecord.Item
        Get
            Return m_Values(i)
        End Get
    End Property

    Private ReadOnly Property IDataRecord_Item(ByVal name As String) As Object Implements IDataRecord.Item
        Get
            Return m_Values(GetOrdinal(name))
        End Get
    End Property

    'Useable Members

    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
        ' Null gives False; other values go through CBool, so a number converts by non-zero test
        ' and an unconvertible value throws InvalidCastException.
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return False
        Return CBool(v)
    End Function

    Public Function GetDateTime(ByVal i As Integer) As DateTime Implements IDataRecord.GetDateTime
        Dim v As Object = m_Values(i)
        ' Null maps to TDateTime.NullDate rather than throwing, so callers compare against that
        ' value to detect a missing date.
        If v Is DBNull.Value OrElse v Is Nothing Then Return TDateTime.NullDate
        Return CDate(v)
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return Decimal.Zero
        Return CDec(v)
    End Function

    Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return 0.0R
        Return CDbl(v)
    End Function

    Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return 0.0F
        Return CSng(v)
    End Function

    Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
        Dim v As Object = m_Values(i)
        ' Return Nothing in a Short function yields 0, so null and a stored zero cannot be told
        ' apart here; use IsDBNull first when that matters.
        If v Is DBNull.Value OrElse v Is Nothing Then Return Nothing
        Return CShort(v)
    End Function

    Public Function GetInteger(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32, ITDataRecord.GetInteger
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return Nothing
        ' CInt rounds to even, so a stored 2.5 returns 2 and 3.5 returns 4; strings holding
        ' numbers are parsed.
        Return CInt(v)
    End Function

    Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return Nothing
        Return CLng(v)
    End Function

    ''' <summary>
    ''' Null gives an empty string. A maxlength of 0 or less means no limit; otherwise longer text
    ''' is cut, so "abcdef" with maxlength 3 returns "abc".
    ''' </summary>
    Public Function GetString(ByVal i As Integer, ByVal maxlength As Integer) As String
        Dim s As String
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return String.Empty
        s = CStr(v)
        If maxlength > 0 AndAlso s.Length > maxlength Then s = s.Substring(0, maxlength)
        Return s

    End Function
    Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
        Return GetString(i, 0)
    End Function

    Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return Nothing
        Return CByte(v)
    End Function


    Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
        Dim v As Object = m_Values(i)
        If v Is DBNull.Value OrElse v Is Nothing Then Return Nothing
        ' CChar takes the first character of a string value.
        Return CChar(v)
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
        ' Gives the CLR type name of the current value, such as "Int32", not a database type name.
        Return GetFieldType(i).Name
    End Function

    Public Function GetFieldType(ByVal i As Integer) As System.Type Implements IDataRecord.GetFieldType
        ' The type comes from the value held now, not from the field metadata, so it can change
        ' after a write. A field holding Nothing reports the type of its field.
        Dim v As Object = m_Values(i)
        If v Is Nothing Then Return m_Fields(i).FieldType
        Return v.GetType
    End Function

    Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
        Return m_Fields.GetName(i)
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
        Return m_Values(i)
    End Function

    ''' <summary>
    ''' Copies as many values as both sizes allow and returns that count: with 5 fields and an array
    ''' of 3, the first 3 are copied and 3 is returned.
    ''' </summary>
    Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
        Dim i As Integer
        Dim len, vlen As Integer

        len = FieldCount
        vlen = values.Length

        If vlen < len Then len = vlen

        For i = 0 To len - 1
            values(i) = m_Values(i)
        Next
        Return len

    End Function

    ''' <summary>
    ''' Returns a new array, so replacing its elements leaves the record unchanged.
    ''' </summary>
    Public Function GetValues() As Object() Implements ITDataRecord.GetValues
        Dim values() As Object

        ReDim values(FieldCount - 1)
        GetValues(values)

        Return values

    End Function

    ''' <summary>
    ''' Looks each name up through the indexer; values must have at least as many slots as fields.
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

    Public Function GetValues(ByVal fields() As Integer) As Object()
        Dim values() As Object
        ReDim values(fields.Length - 1)
        GetValues(fields, values)
        Return values
    End Function

    Public Function GetValues(ByVal fields() As String) As Object()
        Dim values() As Object
        ReDim values(fields.Length - 1)
        GetValues(fields, values)
        Return values
    End Function

    ''' <summary>
    ''' Keys are field names under the Hashtable's default comparer; if two fields share a name, the
    ''' later one wins.
    ''' </summary>
    Public Function GetValuesHashTable() As Hashtable
        Dim f As TDataRecordFields.Field
        Dim ht As Hashtable

        ht = New Hashtable

        For Each f In m_Fields
            ht(f.Name) = Me(f.Name)
        Next

        Return ht

    End Function

    ''' <summary>
    ''' With no field list, all fields are emitted in metadata order, using c both as comma guard
    ''' and as value index. Each value is rendered by fmt.SqlObj and, with includeNames, wrapped by
    ''' fmt.AliasExpr under its field name. For fields A and B the result is the rendering for A, a
    ''' comma, then the rendering for B.
    ''' </summary>
    Public Function GetValuesSqlSelectClause(ByVal fmt As SqlFormatter, ByVal fields() As String, ByVal includeNames As Boolean) As String
        Dim sb As New System.Text.StringBuilder
        Dim f As TDataRecordFields.Field
        Dim c As Integer = 0

        If fields Is Nothing OrElse fields.Length = 0 Then
            For Each f In m_Fields
                If c > 0 Then sb.Append(","c)
                If includeNames Then
                    sb.Append(fmt.AliasExpr(fmt.SqlObj(GetValue(c)), f.Name))
                Else
                    sb.Append(fmt.SqlObj(GetValue(c)))
                End If
                c += 1
            Next
        Else
            Dim fn As String
            For Each fn In fields
                If c > 0 Then sb.Append(","c)
                If includeNames Then
                    sb.Append(fmt.AliasExpr(fmt.SqlObj(GetValue(fn)), fn))
                Else
                    sb.Append(fmt.SqlObj(GetValue(fn)))
                End If
                c += 1
            Next
        End If

        Return sb.ToString

    End Function

    Public Function GetValuesSqlSelectClause(ByVal fmt As SqlFormatter, ByVal fields() As String) As String
        Return GetValuesSqlSelectClause(fmt, fields, False)
    End Function


    ''' <summary>
    ''' These byte, char, nested reader and Guid members always throw InvalidOperationException.
    ''' </summary>
    Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
        Throw New InvalidOperationException
    End Function

    Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
        Throw New InvalidOperationException
    End Function

    Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
        Throw New InvalidOperationException
    End Function

    Public Function GetGuid(ByVal i As Integer) As System.Guid Implements IDataRecord.GetGuid
        Throw New InvalidOperationException
    End Function

#End Region


    ''' <summary>
    ''' Setting goes through SetValue so the change is tracked; reading does not touch tracking.
    ''' </summary>
    Default Public Property Item(ByVal i As Integer) As Object
        Get
            Return m_Values(i)
        End Get
        Set(ByVal Value As Object)
            SetValue(i, Value)
        End Set
    End Property

    Default Public Property Item(ByVal name As String) As Object
        Get
            Return m_Values(GetOrdinal(name))
        End Get
        Set(ByVal Value As Object)
            SetValue(GetOrdinal(name), Value)
        End Set
    End Property

    ''' <summary>
    ''' The originals array is created on the first write, with every slot set to the
    ''' TUndefinedValue sentinel. Only the first write to a slot stores the old value, so writing 1
    ''' to 2 to 3 keeps 1 as original. Writing back the old value still counts as changed, as the
    ''' test is against the sentinel, not a value comparison.
    ''' </summary>
    Protected Overridable Sub SetValue(ByVal i As Integer, ByVal value As Object)

        If m_OriginalValues Is Nothing Then
            ReDim m_OriginalValues(m_Values.Length - 1)
            Dim i2 As Integer
            For i2 = 0 To m_OriginalValues.Length - 1
                m_OriginalValues(i2) = TUndefinedValue.Value
            Next
        End If

        If m_OriginalValues(i) Is TUndefinedValue.Value Then m_OriginalValues(i) = m_Values(i)
        m_Values(i) = value

    End Sub

#Region "Original Values"
    ''' <summary>
    ''' Nothing until the first tracked write; a slot holding TUndefinedValue.Value means that field
    ''' has no recorded change.
    ''' </summary>
    Private m_OriginalValues() As Object

    Public ReadOnly Property OriginalValue(ByVal i As Integer) As Object
        Get
            ' Falls back to the current value when no change was recorded, so unchanged fields
            ' report their present value as original.
            If m_OriginalValues Is Nothing OrElse m_OriginalValues(i) Is TUndefinedValue.Value Then
                Return Me(i)
            Else
                Return m_OriginalValues(i)
            End If
        End Get
    End Property

    Public ReadOnly Property OriginalValue(ByVal name As String) As Object
        Get
            Return OriginalValue(GetOrdinal(name))
        End Get
    End Property

    Public ReadOnly Property HasItemChanged(ByVal i As Integer) As Boolean
        Get
            If m_OriginalValues Is Nothing Then
                Return False
            Else
                Return Not (m_OriginalValues(i) Is TUndefinedValue.Value)
            End If
        End Get
    End Property

    Public ReadOnly Property HasItemChanged(ByVal name As String) As Boolean
        Get
            Return HasItemChanged(m_Fields.GetOrdinal(name))
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any slot holds a recorded original, even if the current value equals it.
    ''' </summary>
    Public ReadOnly Property HasRecordChanged() As Boolean
        Get
            If m_OriginalValues Is Nothing Then
                Return False
            Else
                Dim v As Object
                For Each v In m_OriginalValues
                    If Not (v Is TUndefinedValue.Value) Then Return True
                Next
                Return False
            End If

        End Get
    End Property

    ''' <summary>
    ''' Marks the field unchanged while keeping its current value; the originals array must already
    ''' exist, which takes at least one tracked write since the last full reset.
    ''' </summary>
    Public Sub ResetItemOriginalValue(ByVal index As Integer)
        m_OriginalValues(index) = TUndefinedValue.Value
    End Sub

    Public Sub ResetItemOriginalValue(ByVal name As String)
        ResetItemOriginalValue(m_Fields.GetOrdinal(name))
    End Sub

    ''' <summary>
    ''' Accepts the current values as the new baseline; the next write allocates a fresh originals
    ''' array.
    ''' </summary>
    Public Sub ResetOriginalValues()
        m_OriginalValues = Nothing
    End Sub

    ''' <summary>
    ''' Restores each changed field from its original, then drops the originals so the record
    ''' reports no changes.
    ''' </summary>
    Public Sub CancelChanges()
        If m_OriginalValues Is Nothing Then Exit Sub
        Dim i As Integer
        For i = 0 To m_Values.Length - 1
            CancelItemChanges(i)
        Next
        ResetOriginalValues()
    End Sub

    Public Sub CancelItemChanges(ByVal index As Integer)
        If m_OriginalValues Is Nothing Then Exit Sub
        If Not (m_OriginalValues(index) Is TUndefinedValue.Value) Then
            m_Values(index) = m_OriginalValues(index)
            m_OriginalValues(index) = TUndefinedValue.Value
        End If
    End Sub

    Public Sub CancelItemChanges(ByVal name As String)
        CancelItemChanges(GetOrdinal(name))
    End Sub

#End Region

#Region "Utility"
    Public Sub UpdateFromRecord(ByVal src As IDataRecord, ByVal clearMissingFields As Boolean)
        UpdateFromRecord(src, clearMissingFields, True)
    End Sub

    Public Sub UpdateFromRecord(ByVal src As IDataRecord)
        UpdateFromRecord(src, False)
    End Sub

    ''' <summary>
    ''' Copies the fields of src found by name. Fields absent from src are cleared to DBNull when
    ''' clearMissingFields is set. trackChanges writes through SetValue, so the originals are kept.
    ''' </summary>
    Public Sub UpdateFromRecord(ByVal src As IDataRecord, ByVal clearMissingFields As Boolean, ByVal trackChanges As Boolean)
        ' For each own field, scans src for a name match ignoring case, so a field named Id
        ' matches a source column ID; the first match is used. Unmatched fields are skipped, or
        ' set to DBNull when clearMissingFields is on.
        For i As Integer = 0 To m_Values.Length - 1
            Dim j As Integer = -1
            Dim name As String = Fields(i).Name
            For k As Integer = 0 To src.FieldCount - 1
                If String.Compare(src.GetName(k), name, True) = 0 Then j = k : Exit For
            Next
            If j < 0 AndAlso Not clearMissingFields Then Continue For
            Dim v As Object = If(j < 0, DBNull.Value, src.GetValue(j))
            If trackChanges Then SetValue(i, v) Else m_Values(i) = v
        Next
    End Sub

#End Region


#Region "Xml rendering"
    ''' <summary>
    ''' Skips Nothing and DBNull values and lowercases the attribute names; values are formatted
    ''' with the given provider.
    ''' </summary>
    Public Sub WriteFieldsAsXmlAttributes(ByVal w As Xml.XmlTextWriter, ByVal formatProvider As IFormatProvider)
        Dim f As TDataRecordFields.Field
        Dim i As Integer = 0
        Dim v As Object
        For Each f In m_Fields
            v = Me(i)
            If Not v Is Nothing AndAlso v IsNot DBNull.Value Then
                w.WriteAttributeString(f.Name.ToLower, Convert.ToString(v, formatProvider))
            End If

            i += 1
        Next
    End Sub

    Public Sub WriteFieldsAsXmlAttributes(ByVal e As System.Xml.XmlElement, ByVal formatProvider As IFormatProvider, ByVal fields() As TDataRecordFields.Field)
        Dim col As System.Collections.ICollection = fields
        ' A Nothing field list means all fields of this record; listed fields are looked up by
        ' name, so each must exist here.
        If col Is Nothing Then col = m_Fields
        Dim f As TDataRecordFields.Field
        Dim v As Object

        For Each f In col
            v = Me(f.Name)
            If Not v Is Nothing AndAlso v IsNot DBNull.Value Then
                e.SetAttribute(f.Name.ToLower, Convert.ToString(v, formatProvider))
            End If
        Next

    End Sub

    Public Sub WriteFieldsAsXmlAttributes(ByVal e As System.Xml.XmlElement, ByVal formatProvider As IFormatProvider)
        WriteFieldsAsXmlAttributes(e, formatProvider, Nothing)
    End Sub


#End Region

End Class

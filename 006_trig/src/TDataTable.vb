' Supplies a DataTable subclass whose rows are TDataRow objects, plus a designer component holding
' table settings. The table overrides CreateInstance, NewRowFromBuilder and GetRowType so that
' NewRow, Clone and loads produce TDataRow instances. Its Fill methods load from a TDataReader or
' from a data adapter obtained from a TDbConnection, tracing the row count and elapsed
' milliseconds. TDataTableProperties stores a table name, primary-key column names and several
' field-name strings. It also derives a value of a given field type from SuppressionLogiqueValeur.
Imports System.Data.Common
Imports System.ComponentModel
Imports System.Runtime.Serialization

Public Class TDataTable
    Inherits DataTable
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Copies only table-level settings, not columns or rows. CaseSensitive, Locale and Namespace
    ''' are copied only where the source differs from its DataSet, and the source must belong to a
    ''' DataSet because table.DataSet is read without a check.
    ''' </summary>
    Friend Sub New(ByVal table As DataTable)
        Me.New()
        Me.TableName = table.TableName
        If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
            Me.CaseSensitive = table.CaseSensitive
        End If
        If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
            Me.Locale = table.Locale
        End If
        If (table.Namespace <> table.DataSet.Namespace) Then
            Me.Namespace = table.Namespace
        End If
        Me.Prefix = table.Prefix
        Me.MinimumCapacity = table.MinimumCapacity
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' MyBase.Clone builds the copy through CreateInstance, so the cast holds. The copy gets the
    ''' columns and constraints but no rows.
    ''' </summary>
    Public Overloads Overrides Function Clone() As DataTable
        Return CType(MyBase.Clone, TDataTable)
    End Function

    Protected Overrides Function CreateInstance() As DataTable
        Return New TDataTable
    End Function

    ''' <summary>
    ''' Together with GetRowType, this makes every row the table creates a TDataRow, which the casts
    ''' in NewRow and Item rely on.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
        Return New TDataRow(builder)
    End Function

    Protected Overrides Function GetRowType() As System.Type
        Return GetType(TDataRow)
    End Function

    Public Overloads Function NewRow() As TDataRow
        Return CType(MyBase.NewRow(), TDataRow)
    End Function

    ''' <summary>
    ''' Rows(index) throws for an index outside 0 to Rows.Count - 1.
    ''' </summary>
    Public Overloads ReadOnly Property Item(ByVal index As Integer) As TDataRow
        Get
            Return CType(Me.Rows(index), TDataRow)
        End Get
    End Property

    ''' <summary>
    ''' A positive count streams through a TDataReader and stops after count rows. Zero or less
    ''' fills through a DbDataAdapter, and filterEmpty then plays no part.
    ''' </summary>
    Public Overloads Sub Fill(ByVal cn As TDbConnection, _
                    ByVal commandText As String, _
                    ByVal commandType As CommandType, _
                    ByVal count As Integer, _
                    ByVal filterEmpty As Boolean)
        If (count > 0) Then
            Dim rd As TDataReader = cn.ExecuteReader(commandText, commandType)
            Try
                Me.Fill(rd, count, filterEmpty)
            Finally
                rd.Close()
            End Try
        Else
            Dim ticks As Integer
            Dim da As DbDataAdapter
            Trace.WriteLine("ExecuteDataTable (fill): type=[" & CType(commandType, Integer).ToString & _
                              "], text=[" & commandText & "]")
            ticks = Environment.TickCount
            ' Existing rows are dropped, but existing columns stay, and the adapter maps result
            ' columns onto them by name.
            Me.Rows.Clear()
            da = cn.CreateDataAdapter(commandText, commandType)
            da.Fill(Me)
            ' TickCount is in milliseconds, so a 15 ms fill traces as "15.00 ms"; the decimals are
            ' always zero.
            ticks = Environment.TickCount - ticks
            Trace.WriteLine("ExecuteDataTable (fill): " & Me.Rows.Count & " records read, " + _
                              ticks.ToString("0.00") + " ms")
        End If
    End Sub

    ''' <summary>
    ''' The caller keeps ownership of rd and must close it. The fast path uses DataTable.Load;
    ''' otherwise columns are built from the reader and rows are copied one at a time.
    ''' </summary>
    Public Overloads Sub Fill(ByVal rd As TDataReader, ByVal count As Integer, ByVal filterEmpty As Boolean)
        Dim ticks, records As Integer
        Dim r As DataRow
        Dim i, fieldCount As Integer
        Dim column As DataColumn

        ticks = Environment.TickCount
        Me.Rows.Clear()
        ' Notifications, index upkeep and constraint checks stay suspended until EndLoadData
        ' below.
        Me.BeginLoadData()
        If (count <= 0) AndAlso (Not filterEmpty) Then
            Me.Load(rd)
            ' Load can mark columns read-only from the reader's schema; clearing the flag keeps
            ' the loaded rows editable.
            For Each column In Columns
                column.ReadOnly = False
            Next
            records = Rows.Count
        Else
            ' fieldCount holds the last ordinal, so both loops run from 0 to FieldCount - 1.
            ' Columns.Add throws DuplicateNameException for a name the table already has, so this
            ' path expects a table without those columns.
            fieldCount = rd.FieldCount - 1
            For i = 0 To fieldCount
                Columns.Add(rd.GetName(i), rd.GetFieldType(i))
            Next
            records = 0
            While (rd.Read(filterEmpty))
                r = NewRow()
                For i = 0 To fieldCount
                    r.Item(i) = rd.Item(i)
                Next
                Rows.Add(r)
                records = records + 1
                ' With count = 3 the loop exits right after the third row is added. With count <=
                ' 0 and filterEmpty set there is no limit, and every row rd.Read(filterEmpty)
                ' returns is kept.
                If (count > 0) AndAlso (records >= count) Then
                    Exit While
                End If
            End While
        End If
        ' AcceptChanges marks the loaded rows Unchanged, so TDataRow.HasItemChanged sees only
        ' later edits. It runs before EndLoadData re-enables constraints.
        Me.AcceptChanges()
        Me.EndLoadData()
        ticks = Environment.TickCount - ticks
        TDbConnection.Trace.WriteLine("ReadDataTable: " & records & " records read, " + _
                         ticks.ToString("0.00") + " ms")
    End Sub

End Class

''' <summary>
''' DefaultValue("") on each string property tells the designer that an empty string is the default,
''' so empty settings are not serialized.
''' </summary>
Public Class TDataTableProperties
    Inherits TBaseComponent

    Private m_Table As String = String.Empty
    ''' <summary>
    ''' Nothing means no key. CléPrimaire reads it as String.Empty to match its DefaultValue.
    ''' </summary>
    Private m_PrimaryKey() As String = Nothing
    Private m_ModificationChampDate As String = String.Empty
    Private m_ModificationChampUtil As String = String.Empty
    Private m_CréationChampDate As String = String.Empty
    Private m_CréationChampUtil As String = String.Empty
    Private m_SuppressionLogiqueChamp As String = String.Empty
    Private m_SuppressionLogiqueValeur As String = String.Empty
    Private m_SuppressionLogiqueChampDate As String = String.Empty
    Private m_SuppressionLogiqueChampUtil As String = String.Empty

    Public Sub New()
        MyBase.new()
    End Sub

    Protected Overridable ReadOnly Property CodeSuppressionLogiqueTexte() As String
        Get
            Return "X"
        End Get
    End Property

    <Category("TRIG")> _
    <Browsable(True)> _
    <DefaultValue("")> _
    Public Property Table() As String
        Get
            Return m_Table
        End Get
        Set(ByVal Value As String)
            m_Table = Value
        End Set
    End Property

    <Category("TRIG")> _
    <Browsable(True)> _
    <DefaultValue("")> _
    Public Property CléPrimaire() As String
        Get
            If (m_PrimaryKey Is Nothing) Then
                Return String.Empty
            Else
                Return String.Join(",", m_PrimaryKey)
            End If
        End Get
        Set(ByVal Value As String)
            If (Len(Value) = 0) Then
                m_PrimaryKey = Nothing

            Else
                ' Splitting " ID , CODE" gives {"ID", "CODE"}, and the getter then returns
                ' "ID,CODE". Empty parts, as in "ID,,CODE", are kept as empty names; Len treats
                ' Nothing and "" alike, so both clear the key.
                Dim s() As String = Value.Split(New Char() {","c})
                Dim i As Integer
                For i = 0 To s.Length - 1
                    s(i) = s(i).Trim
                Next
                m_PrimaryKey = s
            End If
        End Set
    End Property

    Public ReadOnly Property CléPrimaireArray() As String()
        Get
            If (m_PrimaryKey Is Nothing) Then
                Return Nothing
            Else
                ' Returning a copy keeps callers from altering the stored key through the array.
                Return CType(m_PrimaryKey.Clone, String())
            End If
        End Get
    End Property

    Public Function VérifierChampCléPrimaire(ByVal fld As String) As Boolean
        Dim fldRef As String
        Dim keyFlds() As String

        If (m_PrimaryKey Is Nothing) Then
            Return False
        End If
        keyFlds = Me.CléPrimaireArray
        For Each fldRef In keyFlds
            ' Matching ignores case, so "id" matches a key listed as "ID".
            If String.Compare(fldRef, fld, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property ModificationChampDate() As String
        Get
            Return m_ModificationChampDate
        End Get
        Set(ByVal Value As String)
            m_ModificationChampDate = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property ModificationChampUtil() As String
        Get
            Return m_ModificationChampUtil
        End Get
        Set(ByVal Value As String)
            m_ModificationChampUtil = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property CréationChampDate() As String
        Get
            Return m_CréationChampDate
        End Get
        Set(ByVal Value As String)
            m_CréationChampDate = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property CréationChampUtil() As String
        Get
            Return m_CréationChampUtil
        End Get
        Set(ByVal Value As String)
            m_CréationChampUtil = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property SuppressionLogiqueChamp() As String
        Get
            Return m_SuppressionLogiqueChamp
        End Get
        Set(ByVal Value As String)
            m_SuppressionLogiqueChamp = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property SuppressionLogiqueValeur() As String
        Get
            Return m_SuppressionLogiqueValeur
        End Get
        Set(ByVal Value As String)
            m_SuppressionLogiqueValeur = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property SuppressionLogiqueChampDate() As String
        Get
            Return m_SuppressionLogiqueChampDate
        End Get
        Set(ByVal Value As String)
            m_SuppressionLogiqueChampDate = Value
        End Set
    End Property

    <Category("TRIG")> _
    <DefaultValue("")> _
    Public Property SuppressionLogiqueChampUtil() As String
        Get
            Return m_SuppressionLogiqueChampUtil
        End Get
        Set(ByVal Value As String)
            m_SuppressionLogiqueChampUtil = Value
        End Set
    End Property

    ''' <summary>
    ''' For typed fields with no SuppressionLogiqueValeur, a String field gets "S" and any other
    ''' type gets -1 converted, such as -1S for Int16 or True for Boolean. A type with no conversion
    ''' from Int32, such as DateTime, throws InvalidCastException.
    ''' </summary>
    Public Function DéterminerValeurSuppressionLogique(ByVal fieldType As TypeCode) As Object
        If (fieldType <> TypeCode.Object) AndAlso (fieldType <> TypeCode.DBNull) Then
            If Len(m_SuppressionLogiqueValeur) = 0 Then
                If (fieldType = TypeCode.String) Then
                    Return "S"
                Else
                    Return Convert.ChangeType(-1, fieldType)
                End If
            Else
                ' Conversion uses the current culture, so "1" gives 1 for Int32, while non-numeric
                ' text for a numeric type throws FormatException.
                Return Convert.ChangeType(m_SuppressionLogiqueValeur, fieldType)
            End If
        Else
            ' Object and DBNull type codes return -1 when unset, an Integer when TString.IsInteger
            ' accepts the text, and otherwise the text itself.
            If Len(m_SuppressionLogiqueValeur) = 0 Then
                Return -1
            ElseIf TString.IsInteger(m_SuppressionLogiqueValeur) Then
                Return CInt(m_SuppressionLogiqueValeur)
            Else
                Return m_SuppressionLogiqueValeur
            End If
        End If
    End Function
    Public Function DéterminerValeurSuppressionLogique(ByVal fld As TDataRecordFields.Field) As Object
        ' A missing field descriptor falls back to the untyped TypeCode.Object result.
        If fld Is Nothing Then
            Return DéterminerValeurSuppressionLogique()
        Else
            Return DéterminerValeurSuppressionLogique(Type.GetTypeCode(fld.FieldType))
        End If
    End Function
    Public Function DéterminerValeurSuppressionLogique() As Object
        Return DéterminerValeurSuppressionLogique(TypeCode.Object)
    End Function

End Class

' Stand-in for the Jet/ACE OLE DB engine (Microsoft.Jet.OLEDB.4.0, Microsoft.ACE.OLEDB.12.0 and their
' text and Excel drivers), part 1: the ADO.NET provider. Mono has no OLE DB, so trig's OLE DB
' connections take their objects from the factory that the appSetting trig.OleDbProvider names;
' the config files register this one (JetSqliteFactory.Instance) under the name stubs.JetSqlite.
' Its connections run the program's Jet SQL on SQLite (Mono.Data.Sqlite):
'   Data Source=<file>[;Mode=Share Exclusive|Read]       a project database: one SQLite file
'   Data Source=<dir>;Extended Properties='text;...'     the text files of dir (schema.ini)
'   Data Source=<file>;Extended Properties='Excel ...'   the worksheets of a workbook ([Sheet$])

Public NotInheritable Class JetSqliteFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New JetSqliteFactory

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(JetSqliteTextCollation))
        SqliteFunction.RegisterFunction(GetType(JetSqliteUCase))
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New JetSqliteConnection()
    End Function
    Public Overrides Function CreateCommand() As DbCommand
        Return New JetSqliteCommand()
    End Function
    Public Overrides Function CreateParameter() As DbParameter
        Return New SqliteParameter()
    End Function
    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New JetSqliteDataAdapter()
    End Function
    Public Overrides Function CreateCommandBuilder() As DbCommandBuilder
        Return New JetSqliteCommandBuilder()
    End Function
    Public Overrides Function CreateConnectionStringBuilder() As DbConnectionStringBuilder
        Return New DbConnectionStringBuilder()
    End Function
End Class

''' <summary>
''' An error as the OLE DB provider reports it: Errors(0).SQLState holds Jet's error number
''' (3356: the database is opened exclusively by another user; 3024: file not found).
''' </summary>
Public Class JetSqliteException
    Inherits DbException

    Private m_errors As New List(Of JetSqliteError)

    Public Sub New(ByVal sqlState As String, ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
        m_errors.Add(New JetSqliteError(sqlState, message))
    End Sub

    Public ReadOnly Property Errors As List(Of JetSqliteError)
        Get
            Return m_errors
        End Get
    End Property
End Class

Public Class JetSqliteError
    Public ReadOnly Property SQLState As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property NativeError As Integer
    Public ReadOnly Property Source As String = "Microsoft JET Database Engine"
    Public Sub New(ByVal state As String, ByVal msg As String)
        SQLState = state
        Message = msg
        NativeError = Integer.Parse(state)
    End Sub
End Class

Public Class JetSqliteConnection
    Inherits DbConnection

    Private Enum SourceKind
        Database
        Text
        Excel
    End Enum

    Private m_cs As String = String.Empty
    Private m_source As String
    Private m_kind As SourceKind
    Private m_mode As String = String.Empty
    Private m_hdr As Boolean = True
    Private m_cn As New SqliteConnection()
    Private m_ext As Integer
    ' The SQLite commands of the open readers: SQLite keeps a file locked while a statement of a
    ' closed connection is not finalized, Jet does not.
    Private m_readers As New List(Of KeyValuePair(Of SqliteCommand, SqliteDataReader))
    ' The database files that connections of this process hold open, with their number: Jet
    ' refuses an exclusive open while anyone has the file open, which SQLite's locks do not see.
    Private Shared ReadOnly s_held As New Dictionary(Of String, Integer)
    Private m_held As String

    Public Sub New()
    End Sub

    Friend ReadOnly Property Inner As SqliteConnection
        Get
            Return m_cn
        End Get
    End Property

    Public Overrides Property ConnectionString As String
        Get
            Return m_cs
        End Get
        Set(ByVal value As String)
            m_cs = value
            Dim b As New DbConnectionStringBuilder()
            b.ConnectionString = value
            m_source = LocalPath(If(b.ContainsKey("Data Source"), CStr(b("Data Source")), String.Empty))
            m_mode = If(b.ContainsKey("Mode"), CStr(b("Mode")), String.Empty)
            Dim xp As String = If(b.ContainsKey("Extended Properties"), CStr(b("Extended Properties")), String.Empty)
            m_hdr = Not xp.ToUpperInvariant().Replace(" ", "").Contains("HDR=NO")
            If xp.StartsWith("text", StringComparison.OrdinalIgnoreCase) Then
                m_kind = SourceKind.Text
            ElseIf xp.StartsWith("excel", StringComparison.OrdinalIgnoreCase) Then
                m_kind = SourceKind.Excel
            Else
                m_kind = SourceKind.Database
            End If
        End Set
    End Property

    ''' <summary>A Windows path as this machine writes it (SQLite opens files by itself, without MONO_IOMAP).</summary>
    Friend Shared Function LocalPath(ByVal p As String) As String
        If Path.DirectorySeparatorChar = "/"c Then Return p.Replace("\"c, "/"c)
        Return p
    End Function

    Public ReadOnly Property Exclusive As Boolean
        Get
            Return m_mode.IndexOf("Exclusive", StringComparison.OrdinalIgnoreCase) >= 0 OrElse m_mode.Trim() = "12"
        End Get
    End Property

    Public Overrides Sub Open()
        If m_cn.State = ConnectionState.Open Then Exit Sub
        If m_kind <> SourceKind.Database Then
            ' Text files and worksheets are read into a database in memory.
            If Not (If(m_kind = SourceKind.Text, Directory.Exists(m_source), File.Exists(m_source))) Then
                Throw New JetSqliteException("3044", String.Format("'{0}' n'est pas un chemin d'accès valide.", m_source), Nothing)
            End If
            m_cn.ConnectionString = "Data Source=:memory:"
            m_cn.Open()
            If m_kind = SourceKind.Text Then
                JetSqliteSources.LoadTextDirectory(m_cn, m_source, m_hdr)
            Else
                JetSqliteSources.LoadWorkbook(m_cn, m_source, m_hdr, Nothing, Nothing)
            End If
            Exit Sub
        End If

        If Not File.Exists(m_source) Then
            Throw New JetSqliteException("3024", String.Format("Fichier '{0}' introuvable.", m_source), Nothing)
        End If
        Dim cs As String = String.Format("Data Source={0};Default Timeout=1", m_source)
        If m_mode.Trim().Equals("Read", StringComparison.OrdinalIgnoreCase) Then cs &= ";Read Only=True"
        m_cn.ConnectionString = cs
        Hold(Path.GetFullPath(m_source))
        Try
            m_cn.Open()
            If Me.Exclusive Then
                ' The lock taken here is kept until the connection closes: every other
                ' connection to the file fails.
                Using cmd As New SqliteCommand("pragma locking_mode=EXCLUSIVE; begin exclusive; commit;", m_cn)
                    cmd.CommandTimeout = 1
                    cmd.ExecuteNonQuery()
                End Using
            Else
                Using cmd As New SqliteCommand("select count(*) from sqlite_master", m_cn)
                    cmd.CommandTimeout = 1
                    cmd.ExecuteScalar()
                End Using
            End If
        Catch x As SqliteException
            ' The provider reports every failure to open as its own error, with Jet's number.
            m_cn.Close()
            Release()
            If x.ErrorCode = SQLiteErrorCode.Busy OrElse x.ErrorCode = SQLiteErrorCode.Locked Then
                Throw New JetSqliteException("3356", String.Format( _
                    "Vous avez tenté d'ouvrir une base de données déjà ouverte en mode exclusif par un autre utilisateur : '{0}'.", m_source), x)
            ElseIf x.ErrorCode = SQLiteErrorCode.NotADatabase Then
                Throw New JetSqliteException("3343", String.Format("Format de base de données '{0}' non reconnu.", m_source), x)
            Else
                Throw New JetSqliteException("3051", String.Format("Le moteur de base de données ne peut pas ouvrir le fichier '{0}'.", m_source), x)
            End If
        End Try
    End Sub

    ''' <summary>Counts the file as held by this connection; an exclusive open of a file held by another fails.</summary>
    Private Sub Hold(ByVal file As String)
        SyncLock s_held
            Dim n As Integer = 0
            s_held.TryGetValue(file, n)
            If n > 0 AndAlso Me.Exclusive Then
                Throw New JetSqliteException("3356", String.Format( _
                    "Vous avez tenté d'ouvrir en mode exclusif une base de données déjà ouverte par un autre utilisateur : '{0}'.", m_source), Nothing)
            End If
            s_held(file) = n + 1
        End SyncLock
        m_held = file
    End Sub

    Private Sub Release()
        If m_held Is Nothing Then Exit Sub
        SyncLock s_held
            If s_held(m_held) > 1 Then s_held(m_held) -= 1 Else s_held.Remove(m_held)
        End SyncLock
        m_held = Nothing
    End Sub

    Friend Sub Track(ByVal cmd As SqliteCommand, ByVal rd As SqliteDataReader)
        ReleaseReaders(False)
        m_readers.Add(New KeyValuePair(Of SqliteCommand, SqliteDataReader)(cmd, rd))
    End Sub

    ''' <summary>Disposes the commands whose reader is closed; all of them with all.</summary>
    Private Sub ReleaseReaders(ByVal all As Boolean)
        For Each kv In m_readers.ToArray()
            If all OrElse kv.Value.IsClosed Then
                Try
                    kv.Value.Dispose()
                    kv.Key.Parameters.Clear()
                    kv.Key.Dispose()
                Catch
                End Try
                m_readers.Remove(kv)
            End If
        Next
    End Sub

    Public Overrides Sub Close()
        ReleaseReaders(True)
        m_cn.Close()
        Release()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ReleaseReaders(True)
            m_cn.Dispose()
            Release()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return m_cn.State
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return m_source
        End Get
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return m_source
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return m_cn.ServerVersion
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return m_cn.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Dim c As New JetSqliteCommand()
        c.Connection = Me
        Return c
    End Function

    Public Overrides Function GetSchema() As DataTable
        Return m_cn.GetSchema()
    End Function
    Public Overrides Function GetSchema(ByVal collectionName As String) As DataTable
        Return m_cn.GetSchema(collectionName)
    End Function
    Public Overrides Function GetSchema(ByVal collectionName As String, ByVal restrictionValues() As String) As DataTable
        Return m_cn.GetSchema(collectionName, restrictionValues)
    End Function

    ''' <summary>
    ''' [source] in '&lt;dir or file&gt;' '&lt;connect&gt;': reads the text file or the worksheet into a
    ''' temporary table and gives that table's name.
    ''' </summary>
    Friend Function LoadExternal(ByVal source As String, ByVal location As String, ByVal connect As String) As String
        m_ext += 1
        Dim tn As String = String.Format("jet_ext{0}", m_ext)
        location = LocalPath(location)
        Dim hdr As Boolean = Not connect.ToUpperInvariant().Replace(" ", "").Contains("HDR=NO")
        If connect.StartsWith("text", StringComparison.OrdinalIgnoreCase) Then
            JetSqliteSources.LoadTextFile(m_cn, "temp.[" & tn & "]", location, source, hdr)
        Else
            Dim sheet As String = source
            If sheet.EndsWith("$") Then sheet = sheet.Substring(0, sheet.Length - 1)
            JetSqliteSources.LoadWorkbook(m_cn, location, hdr, sheet, "temp.[" & tn & "]")
        End If
        Return "temp.[" & tn & "]"
    End Function

End Class

Public Class JetSqliteCommand
    Inherits DbCommand

    Private m_conn As JetSqliteConnection
    ' Holds the parameters only; each execution runs a SQLite command of its own.
    Private m_params As New SqliteCommand()
    Private m_text As String = String.Empty
    Private m_timeout As Integer = 30
    Private m_tx As SqliteTransaction
    Private m_running As SqliteCommand

    Public Overrides Property CommandText As String
        Get
            Return m_text
        End Get
        Set(ByVal value As String)
            m_text = value
        End Set
    End Property

    ''' <summary>0 waits without limit in Jet; here a locked file is waited for 30 seconds.</summary>
    Public Overrides Property CommandTimeout As Integer
        Get
            Return m_timeout
        End Get
        Set(ByVal value As Integer)
            m_timeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return CommandType.Text
        End Get
        Set(ByVal value As CommandType)
            If value <> CommandType.Text Then Throw New NotSupportedException()
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return m_conn
        End Get
        Set(ByVal value As DbConnection)
            m_conn = CType(value, JetSqliteConnection)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return m_params.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return m_tx
        End Get
        Set(ByVal value As DbTransaction)
            m_tx = CType(value, SqliteTransaction)
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Public Overrides Sub Cancel()
        If m_running IsNot Nothing Then m_running.Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqliteParameter()
    End Function

    ''' <summary>
    ''' Rewrites the text for SQLite, runs what must come first and gives the SQLite command that
    ''' runs the statement.
    ''' </summary>
    Private Function Prepared(ByRef st As JetSqlStatement) As SqliteCommand
        Dim inner As SqliteConnection = m_conn.Inner
        ' A transaction already ended (Connection Nothing) is no longer given to the command.
        Dim tx As SqliteTransaction = If(m_tx IsNot Nothing AndAlso m_tx.Connection IsNot Nothing, m_tx, Nothing)
        st = JetSql.Translate(m_conn, m_text)
        For Each s As String In st.Before
            Using c As New SqliteCommand(s, inner, tx)
                c.ExecuteNonQuery()
            End Using
        Next
        Dim cmd As New SqliteCommand(st.Sql, inner, tx)
        cmd.CommandTimeout = If(m_timeout <= 0, 30, m_timeout)
        For Each p As SqliteParameter In m_params.Parameters
            cmd.Parameters.Add(p)
        Next
        m_running = cmd
        Return cmd
    End Function

    Private Sub Done(ByVal cmd As SqliteCommand, ByVal st As JetSqlStatement)
        m_running = Nothing
        cmd.Parameters.Clear()
        cmd.Dispose()
        For Each t As String In st.TempTables
            Using c As New SqliteCommand("drop table if exists " & t, m_conn.Inner)
                c.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Public Overrides Function ExecuteNonQuery() As Integer
        Dim st As JetSqlStatement = Nothing
        Dim cmd As SqliteCommand = Prepared(st)
        Try
            Return cmd.ExecuteNonQuery()
        Finally
            Done(cmd, st)
        End Try
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim st As JetSqlStatement = Nothing
        Dim cmd As SqliteCommand = Prepared(st)
        Try
            Return cmd.ExecuteScalar()
        Finally
            Done(cmd, st)
        End Try
    End Function

    ''' <summary>
    ''' The SQLite command lives as long as its reader; the connection ends both when it closes.
    ''' A command whose reader fails to start is ended at once: its statement would keep the file
    ''' locked after the connection closes.
    ''' </summary>
    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Dim st As JetSqlStatement = Nothing
        Dim cmd As SqliteCommand = Prepared(st)
        Dim rd As SqliteDataReader
        Try
            rd = cmd.ExecuteReader(behavior)
        Catch
            Done(cmd, st)
            Throw
        End Try
        m_running = Nothing
        m_conn.Track(cmd, rd)
        Return New JetSqliteDataReader(cmd, rd)
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then m_params.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>
''' The SQLite reader, but its whole-number columns (counters, declared "integer", and computed
''' values such as "select 3 as rtype") read as Int32, as Jet's Long, Counter and numeric
''' expressions do: Jet has no 64-bit integer, SQLite gives Int64.
''' </summary>
Public Class JetSqliteDataReader
    Inherits DbDataReader

    Private ReadOnly m_cmd As SqliteCommand
    Private ReadOnly m_rd As SqliteDataReader
    Private m_types() As Type

    Friend Sub New(ByVal cmd As SqliteCommand, ByVal rd As SqliteDataReader)
        m_cmd = cmd
        m_rd = rd
    End Sub

    ''' <summary>
    ''' The columns' types, read once. SQLite types a computed column by the value of the row it
    ''' stands on; where that is null, the first value that is not gives the type (the statement
    ''' runs again to find it), so that, as in Jet, the type does not depend on the rows' order.
    ''' </summary>
    Private Function SqliteType(ByVal i As Integer) As Type
        If m_types Is Nothing Then
            m_types = New Type(m_rd.FieldCount - 1) {}
            Dim untyped As New List(Of Integer)
            For c As Integer = 0 To m_types.Length - 1
                m_types(c) = m_rd.GetFieldType(c)
                If m_types(c) Is GetType(Object) Then untyped.Add(c)
            Next
            If untyped.Count > 0 Then
                Using cmd As SqliteCommand = CType(m_cmd.Clone(), SqliteCommand), rd As SqliteDataReader = cmd.ExecuteReader()
                    While untyped.Count > 0 AndAlso rd.Read()
                        For Each c As Integer In untyped.Where(Function(x) Not rd.IsDBNull(x)).ToList()
                            m_types(c) = rd.GetFieldType(c)
                            untyped.Remove(c)
                        Next
                    End While
                End Using
            End If
        End If
        Return m_types(i)
    End Function

    Private Function IsCounter(ByVal i As Integer) As Boolean
        Return SqliteType(i) Is GetType(Long)
    End Function

    Public Overrides Function GetFieldType(ByVal i As Integer) As Type
        If IsCounter(i) Then Return GetType(Integer)
        Return SqliteType(i)
    End Function

    Public Overrides Function GetValue(ByVal i As Integer) As Object
        Dim v As Object = m_rd.GetValue(i)
        If TypeOf v Is Long AndAlso IsCounter(i) Then Return CInt(v)
        Return v
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        Dim n As Integer = Math.Min(values.Length, m_rd.FieldCount)
        For i As Integer = 0 To n - 1
            values(i) = GetValue(i)
        Next
        Return n
    End Function

    Public Overrides Function GetSchemaTable() As DataTable
        Dim t As DataTable = m_rd.GetSchemaTable()
        For Each r As DataRow In t.Rows
            r("DataType") = GetFieldType(CInt(r("ColumnOrdinal")))
        Next
        Return t
    End Function

    Public Overrides Function GetInt32(ByVal i As Integer) As Integer
        Return Convert.ToInt32(m_rd.GetValue(i))
    End Function

    Default Public Overrides ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            Return GetValue(i)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return GetValue(m_rd.GetOrdinal(name))
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return m_rd.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return m_rd.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return m_rd.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return m_rd.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return m_rd.RecordsAffected
        End Get
    End Property

    Public Overrides Function GetBoolean(ByVal i As Integer) As Boolean
        Return m_rd.GetBoolean(i)
    End Function

    Public Overrides Function GetByte(ByVal i As Integer) As Byte
        Return m_rd.GetByte(i)
    End Function

    Public Overrides Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long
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

    Public Overrides Function GetDateTime(ByVal i As Integer) As Date
        Return m_rd.GetDateTime(i)
    End Function

    Public Overrides Function GetDecimal(ByVal i As Integer) As Decimal
        Return m_rd.GetDecimal(i)
    End Function

    Public Overrides Function GetDouble(ByVal i As Integer) As Double
        Return m_rd.GetDouble(i)
    End Function

    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        Return New DbEnumerator(Me)
    End Function

    Public Overrides Function GetFloat(ByVal i As Integer) As Single
        Return m_rd.GetFloat(i)
    End Function

    Public Overrides Function GetGuid(ByVal i As Integer) As Guid
        Return m_rd.GetGuid(i)
    End Function

    Public Overrides Function GetInt16(ByVal i As Integer) As Short
        Return m_rd.GetInt16(i)
    End Function

    Public Overrides Function GetInt64(ByVal i As Integer) As Long
        Return m_rd.GetInt64(i)
    End Function

    Public Overrides Function GetName(ByVal i As Integer) As String
        Return m_rd.GetName(i)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return m_rd.GetOrdinal(name)
    End Function

    Public Overrides Function GetString(ByVal i As Integer) As String
        Return m_rd.GetString(i)
    End Function

    Public Overrides Function IsDBNull(ByVal i As Integer) As Boolean
        Return m_rd.IsDBNull(i)
    End Function

    Public Overrides Function NextResult() As Boolean
        Return m_rd.NextResult()
    End Function

    Public Overrides Function Read() As Boolean
        Return m_rd.Read()
    End Function

    Public Overrides Sub Close()
        m_rd.Close()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then m_rd.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class JetSqliteDataAdapter
    Inherits DbDataAdapter

    Public Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

    Protected Overrides Sub OnRowUpdating(ByVal value As RowUpdatingEventArgs)
        RaiseEvent RowUpdating(Me, value)
    End Sub
End Class

Public Class JetSqliteCommandBuilder
    Inherits DbCommandBuilder

    Public Sub New()
        QuotePrefix = "["
        QuoteSuffix = "]"
    End Sub

    ''' <summary>The parameters are reused from row to row: each keeps its column's type.</summary>
    Protected Overrides Sub ApplyParameterInfo(ByVal parameter As DbParameter, ByVal row As DataRow, ByVal statementType As StatementType, ByVal whereClause As Boolean)
        parameter.DbType = CType(row(SchemaTableColumn.ProviderType), DbType)
    End Sub

    Protected Overrides Function GetParameterName(ByVal parameterOrdinal As Integer) As String
        Return "@param" & parameterOrdinal
    End Function

    Protected Overrides Function GetParameterName(ByVal parameterName As String) As String
        Return "@" & parameterName
    End Function

    Protected Overrides Function GetParameterPlaceholder(ByVal parameterOrdinal As Integer) As String
        Return "@param" & parameterOrdinal
    End Function

    Protected Overrides Sub SetRowUpdatingHandler(ByVal adapter As DbDataAdapter)
        Dim a As JetSqliteDataAdapter = CType(adapter, JetSqliteDataAdapter)
        If adapter Is MyBase.DataAdapter Then
            RemoveHandler a.RowUpdating, AddressOf OnRowUpdating
        Else
            AddHandler a.RowUpdating, AddressOf OnRowUpdating
        End If
    End Sub

    Private Sub OnRowUpdating(ByVal sender As Object, ByVal e As RowUpdatingEventArgs)
        MyBase.RowUpdatingHandler(e)
    End Sub
End Class

' Wraps a provider DbConnection and a SqlFormatter behind the DbConnection contract, forwarding
' state and schema calls to the wrapped connection. Every command is made through
' CreateBasecommand: it opens the connection when closed, sets no timeout and attaches the current
' transaction. The Execute helpers build a TDbCommand, run it, and dispose the command in a
' Finally block; readers, records and tables are handed back to the caller. One transaction at a
' time is tracked in m_CurrentTx, and BeginTransaction reuses it while it is pending. Commit,
' rollback and drop clear it again.
Imports trig
Imports System.Data.OleDb
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Threading
Imports trig.trig_lib
Imports trig.sql

Namespace Global.trig
Partial Public MustInherit Class TDbConnection
    Inherits DbConnection

    ''' <summary>
    ''' A single shared trace channel for all connections; it logs open, close and each transaction
    ''' step.
    ''' </summary>
    Public Shared Trace As New TTrace("sysatro.data")

    ''' <summary>
    ''' Maps a DbType to the CLR type of the values it carries. Each string variant gives String,
    ''' and Currency, Decimal and VarNumeric give Decimal. Date, DateTime and Time give DateTime.
    ''' Any type not listed, such as Guid or Binary, falls to Object.
    ''' </summary>
    Public Shared Function GetTypeFromDbType(ByVal t As DbType) As Type
        Select Case t
            Case DbType.AnsiString, DbType.AnsiStringFixedLength, _
            DbType.String, DbType.StringFixedLength
                Return GetType(String)
            Case DbType.Boolean
                Return GetType(Boolean)
            Case DbType.Byte
                Return GetType(Byte)
            Case DbType.Currency, DbType.Decimal, DbType.VarNumeric
                Return GetType(Decimal)
            Case DbType.Date, DbType.DateTime, DbType.Time
                Return GetType(DateTime)
            Case DbType.Double
                Return GetType(Double)
            Case DbType.Int16
                Return GetType(Int16)
            Case DbType.Int32
                Return GetType(Int32)
            Case DbType.Int64
                Return GetType(Int64)
            Case DbType.SByte
                Return GetType(SByte)
            Case DbType.Single
                Return GetType(Single)
            Case DbType.UInt16
                Return GetType(UInt16)
            Case DbType.UInt32
                Return GetType(UInt32)
            Case DbType.UInt64
                Return GetType(UInt64)
            Case Else
                Return GetType(Object)
        End Select
    End Function

    ''' <summary>
    ''' Picks a DbType for a TypeCode. Empty, DBNull and Char are mapped to String, as are strings
    ''' themselves.
    ''' </summary>
    Public Shared Function GetDbTypeFromTypecode(ByVal t As TypeCode) As DbType
        Select Case t
            Case TypeCode.Boolean
                Return DbType.Boolean
            Case TypeCode.Byte
                Return DbType.Byte
            Case TypeCode.Empty, TypeCode.DBNull, TypeCode.Char, TypeCode.String
                Return DbType.String
            Case TypeCode.DateTime
                Return DbType.DateTime
            Case TypeCode.Decimal
                Return DbType.Decimal
            Case TypeCode.Double
                Return DbType.Double
            Case TypeCode.Int16
                Return DbType.Int16
            Case TypeCode.Int32
                Return DbType.Int32
            Case TypeCode.Int64
                Return DbType.Int64
            Case TypeCode.SByte
                Return DbType.SByte
            Case TypeCode.Single
                Return DbType.Single
            Case TypeCode.UInt16
                Return DbType.UInt16
            Case TypeCode.UInt32
                Return DbType.UInt32
            Case TypeCode.UInt64
                Return DbType.UInt64
        End Select
    End Function

    ''' <summary>
    ''' Nothing and every reference type give String, so a byte array or a custom object is also
    ''' sent as String. A value type goes through its TypeCode: a boxed 5 gives TypeCode.Int32,
    ''' hence DbType.Int32.
    ''' </summary>
    Public Shared Function GetDbTypeFromObject(ByVal o As Object) As DbType
        If o Is Nothing Then Return DbType.String
        If Not o.GetType().IsValueType Then
            Return DbType.String
        Else
            Return GetDbTypeFromTypecode(Type.GetTypeCode(o.GetType()))
        End If
    End Function

    Public MustOverride ReadOnly Property OleDbConnectionString() As String
    MustOverride Function CreateDataAdapter(ByVal selectCommand As String, ByVal commandType As CommandType) As DbDataAdapter
    MustOverride Function CreateComandBuilder(ByVal selectCommand As String) As DbCommandBuilder
    MustOverride Function CreateParameter() As DbParameter

    ''' <summary>
    ''' The wrapped provider connection. The parameterless constructor leaves it Nothing, and only
    ''' Open, Close, IsOpen and Dispose check for that. The other forwarding members need it set.
    ''' </summary>
    Protected m_Cn As DbConnection
    Protected m_fmt As sql.SqlFormatter
    ''' <summary>
    ''' When True, BeginTransaction closes and reopens the connection before starting, so each new
    ''' transaction begins on a freshly opened connection.
    ''' </summary>
    Protected m_reopenOnBeginTrans As Boolean = True

    Protected Sub New(ByVal cn As DbConnection, ByVal fmt As sql.SqlFormatter)
        m_Cn = cn
        m_fmt = fmt
    End Sub

    Protected Sub New()
    End Sub

    Friend ReadOnly Property InternalConnection() As DbConnection
        Get
            Return m_Cn
        End Get
    End Property

#Region "Connection"

    Public Overrides Sub Open()
        ' Opens only from Closed. A connection already open, or in any other state, is left as it
        ' is, so Open can be called before every command.
        If Me.m_Cn IsNot Nothing AndAlso Me.m_Cn.State = ConnectionState.Closed Then
            Trace.WriteLine("Connection.Open")
            Me.m_Cn.Open()
        End If
    End Sub

    Public Overrides Sub Close()
        ' Closes whenever a connection exists, whatever its state. That includes while a
        ' transaction is pending, and the pending transaction is then ended by the provider.
        If Me.m_Cn IsNot Nothing Then
            Trace.WriteLine("Connection.Close")
            Me.m_Cn.Close()
        End If
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            If Me.m_cn Is Nothing Then Return False
            Return Me.m_Cn.State = ConnectionState.Open
        End Get
    End Property

    Public Overrides ReadOnly Property State() As ConnectionState
        Get
            Return Me.m_Cn.State
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion() As String
        Get
            Return Me.m_Cn.ServerVersion
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Me.m_Cn.ChangeDatabase(databaseName)
    End Sub

    Public Overrides ReadOnly Property Database() As String
        Get
            Return Me.m_Cn.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource() As String
        Get
            Return Me.m_Cn.DataSource
        End Get
    End Property

    Public Overrides Function GetSchema() As DataTable
        ' The schema overloads open the connection first, so they work on a connection that has
        ' not been opened yet.
        Me.Open()
        Return Me.m_Cn.GetSchema()
    End Function

    Public Overrides Function GetSchema(ByVal collectionName As String) As DataTable
        Me.Open()
        Return Me.m_Cn.GetSchema(collectionName)
    End Function

    Public Overrides Function GetSchema(ByVal collectionName As String, ByVal restrictionValues() As String) As DataTable
        Me.Open()
        Return Me.m_Cn.GetSchema(collectionName, restrictionValues)
    End Function

    Public ReadOnly Property SqlFormatter() As sql.SqlFormatter
        Get
            Return Me.m_fmt
        End Get
    End Property

    Public Overrides Property ConnectionString() As String
        Get
            Return Me.m_Cn.ConnectionString
        End Get
        Set(ByVal Value As String)
            Me.m_Cn.ConnectionString = Value
        End Set
    End Property

    Public Overrides ReadOnly Property ConnectionTimeout() As Integer
        Get
            Return Me.m_Cn.ConnectionTimeout
        End Get
    End Property

    Protected Overrides Function CreateDbCommand() As DbCommand
        ' Routes the base DbConnection.CreateCommand to this class, so it returns a TDbCommand on
        ' an opened connection rather than a raw provider command.
        Return Me.CreateCommand()
    End Function

    Protected Overridable Function CreateBasecommand(ByVal text As String, ByVal type As CommandType) As DbCommand
        Dim cmd As DbCommand = m_Cn.CreateCommand()
        cmd.Connection = m_Cn
        cmd.CommandText = text
        cmd.CommandType = type
        ' A CommandTimeout of 0 tells ADO.NET providers to wait without limit.
        cmd.CommandTimeout = 0  ' no timeout
        ' Providers such as SqlClient reject commands on a connection with a pending local
        ' transaction unless the command carries that transaction. Attaching it here lets every
        ' command made through this class join the current transaction.
        If m_CurrentTx IsNot Nothing Then
            cmd.Transaction = m_CurrentTx.Transaction
        End If

        Return cmd
    End Function

    Public Function CreateCommand(ByVal commandText As String, ByVal commandType As CommandType) As TDbCommand
        ' Opening before the base command is built means callers never need to call Open
        ' themselves.
        Me.Open()
        Dim dcmd As DbCommand = CreateBasecommand(commandText, commandType)
        Return New TDbCommand(Me, dcmd)
    End Function

    Public Function CreateCommand(ByVal commandText As String) As TDbCommand
        Return CreateCommand(commandText, CommandType.Text)
    End Function

    Public Function CreateCommand() As TDbCommand
        ' The command starts with empty text; the caller must set CommandText before running it.
        Return CreateCommand(String.Empty, CommandType.Text)
    End Function

#End Region

#Region "ExecuteNonQuery"

    Public Function ExecuteNonQuery(ByVal commandText As String, ByVal commandType As CommandType) As Integer
        Dim cmd As TDbCommand = Nothing
        ' If CreateCommand throws, cmd stays Nothing and the Finally block skips Dispose.
        ' Otherwise the command is disposed after it runs, even when it fails.
        Try
            cmd = Me.CreateCommand(commandText, commandType)
            Return cmd.ExecuteNonQuery()
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    Public Function ExecuteNonQuery(ByVal commandText As String) As Integer
        Return Me.ExecuteNonQuery(commandText, CommandType.Text)
    End Function

#End Region

#Region "ExecuteReader"

    Public Function ExecuteReaderWithCount(ByVal commandText As String, _
            ByVal commandType As CommandType, ByVal commandBehavior As CommandBehavior, ByVal countCommandText As String) As TDataReader

        Dim cmd As TDbCommand = Nothing
        Try
            cmd = Me.CreateCommand(commandText, commandType)
            ' The command object is disposed once the reader has been returned; the reader belongs
            ' to the caller, who must dispose it.
            Return cmd.ExecuteReaderWithCount(commandBehavior, countCommandText)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try
    End Function

    Public Function ExecuteReaderWithCount(ByVal commandText As String, _
            ByVal commandType As CommandType, ByVal countCommandText As String) As TDataReader

        Return Me.ExecuteReaderWithCount(commandText, commandType, _
                    CommandBehavior.Default, countCommandText)
    End Function

    Public Function ExecuteReaderWithCount(ByVal commandText As String, _
            ByVal countCommandText As String) As TDataReader

        Return Me.ExecuteReaderWithCount(commandText, CommandType.Text, _
                    CommandBehavior.Default, countCommandText)
    End Function

    Public Function ExecuteReaderWithCount(ByVal selectCmd As SqlSelectCommand) As TDataReader
        ' The count query is built by the select command itself, using the alias c and this
        ' connection's formatter, so its SQL matches the provider's dialect.
        Return Me.ExecuteReaderWithCount(selectCmd.GetSelectCommand(), _
                    selectCmd.GetCountCommand("c", m_fmt))
    End Function

    Public Function ExecuteReaderWithReadCount(ByVal commandText As String, _
            ByVal commandType As CommandType, ByVal commandBehavior As CommandBehavior) As TDataReader

        Dim cmd As TDbCommand = Nothing
        Try
            cmd = Me.CreateCommand(commandText, commandType)
            Return cmd.ExecuteReaderWithReadCount(commandBehavior)
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
        End Try

    End Function

    Public Function ExecuteReaderWithReadCount(ByVal commandText As String, _
            ByVal commandType As CommandType) As TDataReader
        Return Me.ExecuteReaderWithReadCount(commandText, commandType, _
                    CommandBehavior.Default)
    End Function

    Public Function ExecuteReaderWithReadCount(ByVal commandText As String) As TDataReader
        Return Me.ExecuteReaderWithReadCount(commandText, CommandType.Text, _
                    CommandBehavior.Default)
    End Function

    Public Function ExecuteReaderWithReadCount(ByVal selectCmd As SqlSelectCommand) As TDataReader
        Return Me.ExecuteReaderWithReadCount(selectCmd.GetSelectCommand())
    End Function


    Public Function ExecuteReader(ByVal commandText As String, _
            ByVal commandType As CommandType, ByVal commandBehavior As CommandBehavior) As TDataReader
        ' Passing Nothing as the count text asks for a plain reader with no separate count query.
        Return Me.ExecuteReaderWithCount(commandText, commandType, commandBehavior, Nothing)
    End Function

    Public Function ExecuteReader(ByVal commandText As String, _
            ByVal commandType As CommandType) As TDataReader
        Return Me.ExecuteReader(commandText, commandType, CommandBehavior.Default)
    End Function

    Public Function ExecuteReader(ByVal commandText As String) As TDataReader
        Return Me.ExecuteReader(commandText, CommandType.Text, CommandBehavior.Default)
    End Function
#End Region

#Region "ExecuteRecord"
    'Usato per selezionare un record singolo su chiave
    Public Function ExecuteRecord(ByVal commandText As String, ByVal commandType As CommandType) As TDataRecord

        Dim ret As TDataRecord
        ' The reader is disposed after ReadSingleRecord, also when it throws.
        Dim rd As TDataReader = Me.ExecuteReader(commandText, commandType)
        Try
            ret = rd.ReadSingleRecord(True)
        Finally
            rd.Dispose()
        End Try
        Return ret
    End Function

    Public Function ExecuteRecord(ByVal commandText As String) As TDataRecord
        Return Me.ExecuteRecord(commandText, CommandType.Text)
    End Function
#End Region

#Region "ExecuteRecordCollection"
    Public Function ExecuteRecordCollection(ByVal commandText As String, ByVal count As Integer, ByVal commandType As CommandType) As TDataRecordCollection
        ' A count of 0 is what the shorter overloads pass. The reader from ExecuteReader is used
        ' inline and is not disposed here.
        Return Me.ExecuteReader(commandText, commandType).ReadMultipleRecords(count, True)
    End Function

    Public Function ExecuteRecordCollection(ByVal commandText As String, ByVal commandType As CommandType) As TDataRecordCollection
        Return Me.ExecuteRecordCollection(commandText, 0, commandType)
    End Function

    Public Function ExecuteRecordCollection(ByVal commandText As String, ByVal count As Integer) As TDataRecordCollection
        Return Me.ExecuteRecordCollection(commandText, count, CommandType.Text)
    End Function

    Public Function ExecuteRecordCollection(ByVal commandText As String) As TDataRecordCollection
        Return Me.ExecuteRecordCollection(commandText, 0, CommandType.Text)
    End Function
#End Region

#Region "ExecuteDataTable"
    Public Function ExecuteDataTable(ByVal commandText As String, ByVal commandType As CommandType, ByVal count As Integer, ByVal filterEmpty As Boolean) As TDataTable
        Dim tb As New TDataTable
        ' TDataTable.Fill runs the query through this connection; the overloads pass count 0 and
        ' filterEmpty False.
        tb.Fill(Me, commandText, commandType, count, filterEmpty)
        Return tb
    End Function

    Public Function ExecuteDataTable(ByVal commandText As String, ByVal commandType As CommandType, ByVal count As Integer) As TDataTable
        Return Me.ExecuteDataTable(commandText, commandType, count, False)
    End Function

    Public Function ExecuteDataTable(ByVal commandText As String, ByVal count As Integer) As TDataTable
        Return Me.ExecuteDataTable(commandText, CommandType.Text, count)
    End Function

    Public Function ExecuteDataTable(ByVal commandText As String) As TDataTable
        Return Me.ExecuteDataTable(commandText, CommandType.Text, 0)
    End Function

#End Region

#Region "ExecuteScalar"

    Public Function ExecuteScalar(ByVal commandText As String, ByVal commandType As CommandType, ByVal column As Integer) As Object
        Dim rec As TDataRecord = Me.ExecuteRecord(commandText, commandType)
        ' Returns Nothing when the query yields no record; otherwise it returns the value in the
        ' given column of the first record. The shorter overloads read column 0.
        If rec Is Nothing Then Return Nothing
        Return rec(column)
    End Function

    Public Function ExecuteScalar(ByVal commandText As String, ByVal commandType As CommandType, ByVal column As String) As Object
        Dim rec As TDataRecord = Me.ExecuteRecord(commandText, commandType)
        If rec Is Nothing Then Return Nothing
        Return rec(column)
    End Function

    Public Function ExecuteScalar(ByVal commandText As String, ByVal commandType As CommandType) As Object
        Return Me.ExecuteScalar(commandText, commandType, 0)
    End Function

    Public Function ExecuteScalar(ByVal commandText As String, ByVal column As String) As Object
        Return Me.ExecuteScalar(commandText, CommandType.Text, column)
    End Function

    Public Function ExecuteScalar(ByVal commandText As String) As Object
        Return Me.ExecuteScalar(commandText, CommandType.Text, 0)
    End Function

    Public Function ExecuteScalarString(ByVal commandText As String, ByVal column As String) As String
        ' The typed scalar helpers always run text commands and pass the raw value, which may be
        ' Nothing, through NStr or NInteger.
        Return NStr(Me.ExecuteScalar(commandText, CommandType.Text, column))
    End Function

    Public Function ExecuteScalarString(ByVal commandText As String) As String
        Return NStr(Me.ExecuteScalar(commandText, CommandType.Text, 0))
    End Function

    Public Function ExecuteScalarInteger(ByVal commandText As String, ByVal column As String) As Integer
        Return NInteger(Me.ExecuteScalar(commandText, CommandType.Text, column))
    End Function

    Public Function ExecuteScalarInteger(ByVal commandText As String) As Integer
        Return NInteger(Me.ExecuteScalar(commandText, CommandType.Text, 0))
    End Function

#End Region

    Public Function ExecuteUpdateCommand(ByVal ucmd As SqlUpdateCommand) As Integer
        ' The formatter turns the update description into provider-specific SQL text, which runs
        ' as a plain text command in the current transaction.
        Return Me.ExecuteNonQuery(ucmd.GetUpdateCommand(Me.SqlFormatter), CommandType.Text)
    End Function

    Public Function ExecuteInsertCommand(ByVal ucmd As SqlUpdateCommand) As Integer
        Return Me.ExecuteNonQuery(ucmd.GetInsertCommand(Me.SqlFormatter), CommandType.Text)
    End Function


#Region "Transaction"

    ''' <summary>
    ''' Reached through the base DbConnection.BeginTransaction. It returns a raw provider
    ''' transaction that is not stored in m_CurrentTx, so commands made later are not attached to it
    ''' automatically.
    ''' </summary>
    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As System.Data.IsolationLevel) As System.Data.Common.DbTransaction
        Return m_Cn.BeginTransaction(isolationLevel)
    End Function

    ''' <summary>
    ''' The tracked transaction. Nothing means none is pending; CreateBasecommand reads it for every
    ''' new command.
    ''' </summary>
    Protected m_CurrentTx As TDbTransaction

    Public ReadOnly Property CurrentTransaction() As TDbTransaction
        Get
            Return m_CurrentTx
        End Get
    End Property

    Public ReadOnly Property IsInTransaction() As Boolean
        Get
            Return Me.m_CurrentTx IsNot Nothing
        End Get
    End Property

    'Apre una nuova transazione, se quella corrente
    'non è pendente, altrimenti riutilizza quella 
    'corrente.
    Public Function BeginTransaction() As TDbTransaction
        ' Nested calls share the pending transaction instead of starting a second one. A commit or
        ' rollback through either caller ends it for both.
        If m_CurrentTx IsNot Nothing Then
            Return m_CurrentTx
        Else
            Trace.WriteLine("BeginTransaction")
            If m_reopenOnBeginTrans Then
                Me.Close()
                Me.Open()
            End If

            ' Tracked transactions always use ReadCommitted isolation.
            Dim tx As DbTransaction = m_Cn.BeginTransaction(IsolationLevel.ReadCommitted)
            m_CurrentTx = New TDbTransaction(Me, tx)
            Return m_CurrentTx
        End If
    End Function

    Public Sub RollbackCurrentTransaction()
        Trace.WriteLine("Rollback")
        ' Requires a pending transaction. m_CurrentTx is cleared only after Rollback succeeds, so
        ' if the provider throws, the transaction stays current.
        m_CurrentTx.Transaction.Rollback()
        m_CurrentTx = Nothing
    End Sub

    Public Sub CommitCurrentTransaction()
        Trace.WriteLine("Commit")
        ' As with rollback, the transaction stays current if Commit throws, so the caller can
        ' still roll back or drop it.
        m_CurrentTx.Transaction.Commit()
        m_CurrentTx = Nothing
    End Sub

    Public Sub DropCurrentTransaction()
        Trace.WriteLine("DropTransaction")
        ' The trace line is written even when there is nothing to drop.
        If m_CurrentTx Is Nothing Then Exit Sub
        Try
            ' Errors from Rollback are swallowed, because the connection is reset just below
            ' anyway.
            m_CurrentTx.Transaction.Rollback()
        Catch ex As Exception

        End Try
        m_CurrentTx = Nothing
        ' Closing and reopening discards any provider-side transaction state, so the next command
        ' starts on a clean connection.
        Me.Close()
        Me.Open()
    End Sub

#End Region
    'Utility methods
    Public Function CreateDataAdapter(ByVal selectCommand As String) As DbDataAdapter
        Return Me.CreateDataAdapter(selectCommand, CommandType.Text)
    End Function

    Public Function CreateDataAdapter() As DbDataAdapter
        Return Me.CreateDataAdapter(String.Empty)
    End Function

    Public Function CreateParameter(ByVal name As String) As DbParameter
        Dim prm As DbParameter
        ' The provider-specific parameter comes from the subclass; only its name is set here.
        prm = CreateParameter()
        prm.ParameterName = name
        Return prm
    End Function

    ''' <summary>
    ''' Set and cleared only through SetCurrentReader and ReleaseCurrentReader.
    ''' </summary>
    Private m_CurrentReader As TDataReader
    ''' <summary>
    ''' Disposing closes the provider's connection (and so releases a database opened exclusively).
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The provider connection is disposed only on an explicit Dispose, not from a finalizer,
        ' and only when it exists.
        If disposing AndAlso m_Cn IsNot Nothing Then
            m_Cn.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub


    Friend Sub SetCurrentReader(ByVal reader As TDataReader)
        m_CurrentReader = reader
    End Sub

    Friend Sub ReleaseCurrentReader()
        m_CurrentReader = Nothing
    End Sub

End Class
End Namespace

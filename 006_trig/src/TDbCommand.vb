' Wraps a provider DbCommand so the rest of the code works with TDbConnection while each call
' still runs on the inner command. Properties, parameters, Prepare and Cancel forward to the inner
' command. Every Execute method times the call with Environment.TickCount, writes a line through
' TraceCommand, and passes any exception with the inner command to
' TDbCommandException.ThrowException. Helpers read a function's return value into typed results,
' open readers that carry a row count, and add parameters through overloads that all end in the
' five-argument AddParameter.
Imports System.Data.Common
Imports System.ComponentModel
Imports System.Text

Public Class TDbCommand
    Inherits DbCommand

    Private m_designTimevisible As Boolean
    Private m_cn As TDbConnection
    Private m_cmd As DbCommand

    ''' <summary>
    ''' Builds one trace line such as "ExecuteScalar: time=[15], type=[1], text=[SELECT 1]". A
    ''' negative record count leaves out the records part, and a Nothing command leaves out type and
    ''' text.
    ''' </summary>
    Friend Shared Sub TraceCommand(ByVal cmdname As String, ByVal ticks As Integer, ByVal records As Integer, ByVal cmd As IDbCommand)
        Dim s As New StringBuilder

        s.Append(cmdname)
        s.Append(": ")
        s.Append("time=[")
        s.Append(ticks.ToString)
        s.Append("]")
        If (records >= 0) Then
            s.Append(", records=[")
            s.Append(records.ToString)
            s.Append("]")
        End If
        If (cmd IsNot Nothing) Then
            s.Append(", type=[") : s.Append(CInt(cmd.CommandType)) : s.Append("]")
            s.Append(", text=[") : s.Append(cmd.CommandText) : s.Append("]")
        End If

        TDbConnection.Trace.WriteLine(s.ToString)
    End Sub

    ''' <summary>
    ''' The wrapper owns the inner command and disposes it. The inner command's Connection is left
    ''' as given; only the DbConnection setter changes it.
    ''' </summary>
    Friend Sub New(ByVal cn As TDbConnection, ByVal cmd As DbCommand)
        m_cn = cn
        m_cmd = cmd
    End Sub

    ''' <summary>
    ''' Only an explicit Dispose releases the inner command; a call with disposing False leaves it
    ''' alone.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing = True Then
            m_cmd.Dispose()
        End If
    End Sub

    Public Overrides Property DesignTimeVisible() As Boolean
        Get
            Return m_designTimevisible
        End Get
        Set(ByVal Value As Boolean)
            m_designTimevisible = Value
            ' Refresh makes designers re-read this component's properties after the flag changes.
            TypeDescriptor.Refresh(Me)
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the wrapper, while the setter also points the inner command at
    ''' m_cn.InternalConnection. A connection that is not a TDbConnection fails the CType cast with
    ''' InvalidCastException.
    ''' </summary>
    Protected Overrides Property DbConnection() As System.Data.Common.DbConnection
        Get
            Return m_cn
        End Get
        Set(ByVal Value As System.Data.Common.DbConnection)
            m_cn = CType(Value, TDbConnection)
            If m_cn Is Nothing Then
                m_cmd.Connection = Nothing
            Else
                m_cmd.Connection = m_cn.InternalConnection
            End If
        End Set
    End Property

    Protected Overrides Property DbTransaction() As System.Data.Common.DbTransaction
        Get
            ' The transaction passes to and from the inner command unchanged, so it must be one
            ' the inner provider accepts.
            Return m_cmd.Transaction
        End Get
        Set(ByVal Value As System.Data.Common.DbTransaction)
            m_cmd.Transaction = Value
        End Set
    End Property

    Public Overrides Property CommandType() As System.Data.CommandType
        Get
            Return m_cmd.CommandType
        End Get
        Set(ByVal Value As System.Data.CommandType)
            m_cmd.CommandType = Value
        End Set
    End Property

    Public Overrides Property CommandText() As String
        Get
            Return m_cmd.CommandText
        End Get
        Set(ByVal Value As String)
            m_cmd.CommandText = Value
        End Set
    End Property

    Public Overrides Property CommandTimeout() As Integer
        Get
            Return m_cmd.CommandTimeout
        End Get
        Set(ByVal Value As Integer)
            m_cmd.CommandTimeout = Value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource() As System.Data.UpdateRowSource
        Get
            Return m_cmd.UpdatedRowSource
        End Get
        Set(ByVal Value As System.Data.UpdateRowSource)
            m_cmd.UpdatedRowSource = Value
        End Set
    End Property

    Public Overrides Function ExecuteNonQuery() As Integer
        Dim rc, ticks As Integer

        Try
            ticks = Environment.TickCount
            rc = m_cmd.ExecuteNonQuery
            ticks = Environment.TickCount - ticks
            ' rc is the provider's affected-row count; when the provider returns -1, the trace
            ' line has no records part.
            TraceCommand("ExecuteNonQuery", ticks, rc, m_cmd)
            Return rc
        Catch ex As System.Exception
            TDbCommandException.ThrowException(m_cmd, ex)
        End Try
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Dim rc As Object
        Dim ticks As Integer

        Try
            ticks = Environment.TickCount
            rc = m_cmd.ExecuteScalar
            ticks = Environment.TickCount - ticks
            TraceCommand("ExecuteScalar", ticks, -1, m_cmd)
            Return rc
        Catch ex As System.Exception
            TDbCommandException.ThrowException(m_cmd, ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds a ReturnValue parameter, runs the command as a non-query and returns that parameter's
    ''' value. Each call appends another such parameter, so reusing the command needs
    ''' ClearParameters in between.
    ''' </summary>
    Public Function ExecuteFunction(ByVal dbtype As DbType, ByVal size As Integer) As Object
        Dim rcExec As Integer
        Dim p As IDbDataParameter
        Dim ticks As Integer

        Try
            p = m_cmd.CreateParameter
            p.Direction = ParameterDirection.ReturnValue
            p.DbType = dbtype
            ' A size of 0 or less keeps the provider's default; the Int32 and Decimal helpers pass
            ' 0.
            If (size > 0) Then p.Size = size
            m_cmd.Parameters.Add(p)

            ticks = Environment.TickCount
            rcExec = m_cmd.ExecuteNonQuery
            ticks = Environment.TickCount - ticks
            TraceCommand("ExecuteFunction", ticks, rcExec, m_cmd)
            Return p.Value
        Catch ex As System.Exception
            TDbCommandException.ThrowException(m_cmd, ex)
        End Try
    End Function

    Public Function ExecuteFunction_Integer() As Integer
        Dim rc As Object

        rc = ExecuteFunction(DbType.Int32, 0)
        ' CInt of a DBNull return value throws InvalidCastException. Only the Binary helper checks
        ' for DBNull, returning Nothing.
        Return CInt(rc)
    End Function

    Public Function ExecuteFunction_AnsiString(ByVal size As Integer) As String
        Dim rc As Object

        rc = ExecuteFunction(DbType.AnsiString, size)
        Return NStr(rc)
    End Function

    Public Function ExecuteFunction_String(ByVal size As Integer) As String
        Dim rc As Object

        rc = ExecuteFunction(DbType.String, size)
        Return NStr(rc)
    End Function

    Public Function ExecuteFunction_Decimal() As Decimal
        Dim rc As Object

        rc = ExecuteFunction(DbType.Decimal, 0)
        Return CDec(rc)
    End Function

    Public Function ExecuteFunction_Binary(ByVal size As Integer) As Byte()
        Dim rc As Object

        rc = ExecuteFunction(DbType.Binary, size)
        If rc Is DBNull.Value Then Return Nothing Else Return CType(rc, Byte())
    End Function

    ''' <summary>
    ''' With a count query, that query runs first through m_cn.ExecuteRecord and column 0 becomes
    ''' the count; without one the count is -1. The timing covers only the main ExecuteReader.
    ''' </summary>
    Public Function ExecuteReaderWithCount(ByVal behavior As CommandBehavior, ByVal countCommandText As String) As TDataReader
        Dim rd As TDataReader
        Dim cnt As Integer
        Dim countRec As TDataRecord
        Dim ticks As Integer

        Try
            If (Len(countCommandText) <> 0) Then
                countRec = m_cn.ExecuteRecord(countCommandText, CommandType.Text)
                cnt = countRec.GetInteger(0)
            Else
                cnt = -1
            End If
            ticks = Environment.TickCount
            rd = New TDataReader(m_cn, Me, m_cmd.ExecuteReader(behavior), cnt)
            ticks = Environment.TickCount - ticks
            TraceCommand("ExecuteReader", ticks, cnt, m_cmd)
            Return rd
        Catch ex As System.Exception
            TDbCommandException.ThrowException(m_cmd, ex)
        End Try
    End Function

    Public Function ExecuteReaderWithReadCount(ByVal behavior As CommandBehavior) As TDataReader
        Dim rd As TDataReader
        Dim cnt As Integer
        Dim ticks As Integer

        Try
            ticks = Environment.TickCount
            ' CloseConnection is removed here so that closing the counting reader keeps the
            ' connection open for the second execution.
            rd = New TDataReader(m_cn, Me, m_cmd.ExecuteReader(behavior And Not CommandBehavior.CloseConnection), cnt)
            Try
                ' The query runs twice: this pass reads every row to count it (120 rows gives cnt
                ' = 120), and the execution below returns a fresh reader carrying that count.
                cnt = 0
                While rd.Read
                    cnt = cnt + 1
                End While
            Finally
                rd.Close()
            End Try
            ticks = Environment.TickCount - ticks
            TraceCommand("ExecuteReaderWithCount", ticks, cnt, m_cmd)
            ticks = Environment.TickCount
            rd = New TDataReader(m_cn, Me, m_cmd.ExecuteReader(behavior), cnt)
            ticks = Environment.TickCount - ticks
            TraceCommand("ExecuteReader", ticks, -1, m_cmd)
            Return rd
        Catch ex As System.Exception
            TDbCommandException.ThrowException(m_cmd, ex)
        End Try
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As System.Data.CommandBehavior) As System.Data.Common.DbDataReader
        ' Base ExecuteReader calls land here with no count query, so those readers carry a count
        ' of -1.
        Return ExecuteReaderWithCount(behavior, Nothing)
    End Function

    Public Overrides Sub Prepare()
        m_cmd.Prepare()
    End Sub

    Public Overrides Sub Cancel()
        m_cmd.Cancel()
    End Sub

    Protected Overrides Function CreateDbParameter() As System.Data.Common.DbParameter
        Return m_cmd.CreateParameter
    End Function

    ''' <summary>
    ''' Parameters added through the base DbCommand API go straight into the inner command's
    ''' collection, the same one AddParameter and ClearParameters use.
    ''' </summary>
    Protected Overrides ReadOnly Property DbParameterCollection() As System.Data.Common.DbParameterCollection
        Get
            Return m_cmd.Parameters
        End Get
    End Property

    Public Sub ClearParameters()
        m_cmd.Parameters.Clear()
    End Sub

    Public Function AddParameter( _
                    ByVal value As Object, ByVal name As String, _
                    ByVal dbtype As DbType, ByVal direction As ParameterDirection, ByVal size As Integer) As IDataParameter
        Dim p As DbParameter

        p = m_cmd.CreateParameter()
        p.Value = value
        p.ParameterName = name
        p.DbType = dbtype
        p.Direction = direction
        ' The shorter overloads pass -1 to keep the provider default; 0 is set explicitly.
        If size >= 0 Then p.Size = size
        m_cmd.Parameters.Add(p)
        Return p
    End Function

    Public Function AddParameter( _
                   ByVal value As Object, ByVal name As String, _
                   ByVal dbtype As DbType, ByVal direction As ParameterDirection) As IDataParameter
        Return AddParameter(value, name, dbtype, direction, -1)
    End Function

    Public Function AddParameter( _
                    ByVal value As Object, ByVal name As String, ByVal dbtype As DbType) As IDataParameter
        Return AddParameter(value, name, dbtype, ParameterDirection.Input)
    End Function

    ''' <summary>
    ''' The DbType comes from TDbConnection.GetDbTypeFromObject and the direction is Input; the
    ''' one-argument overload below also leaves the name empty.
    ''' </summary>
    Public Function AddParameter(ByVal value As Object, ByVal name As String) As IDataParameter
        Return AddParameter(value, name, TDbConnection.GetDbTypeFromObject(value))
    End Function

    Public Function AddParameter(ByVal value As Object) As IDataParameter
        Return AddParameter(value, String.Empty, TDbConnection.GetDbTypeFromObject(value))
    End Function

    ''' <summary>
    ''' Output parameters start with Nothing as their value; read Value after the command executes.
    ''' </summary>
    Public Function AddOutputParameter(ByVal name As String, ByVal dbtype As DbType, ByVal size As Integer) As IDataParameter
        Return AddParameter(Nothing, name, dbtype, ParameterDirection.Output, size)
    End Function

    Public Function AddOutputParameter(ByVal name As String, ByVal dbtype As DbType) As IDataParameter
        Return AddParameter(Nothing, name, dbtype, ParameterDirection.Output, -1)
    End Function

End Class

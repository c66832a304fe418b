Namespace Global.trig
''' <summary>
''' A Microsoft SQL Server database through SqlClient, with the SQL Server formatter.
''' </summary>
Public Class TDbSqlConnection
    Inherits TDbConnection

    Protected Sub New(ByVal cn As SqlConnection)
        MyBase.New(cn, sql.SqlFormatter.SqlServer)
    End Sub

    ''' <summary>
    ''' Builds the SqlClient connection from connectString and opens it before returning, so callers
    ''' always get an open connection.
    ''' </summary>
    Public Overloads Shared Function Open(ByVal connectString As String) As TDbSqlConnection
        Dim cn As New TDbSqlConnection(New SqlConnection(connectString))
        cn.Open()
        Return cn
    End Function

    Public ReadOnly Property SqlConnection() As SqlConnection
        Get
            Return CType(m_Cn, SqlConnection)
        End Get
    End Property

    Public Overrides ReadOnly Property OleDbConnectionString() As String
        Get
            ' Prefixing the SQLOLEDB provider gives a string an OLE DB consumer can use, e.g.
            ' "Server=s;Database=d" becomes "Provider=SQLOLEDB;Server=s;Database=d".
            Return "Provider=SQLOLEDB;" & m_Cn.ConnectionString
        End Get
    End Property

    Public Overrides Function CreateDataAdapter(ByVal selectCommand As String, ByVal commandType As CommandType) As DbDataAdapter
        ' Opens the connection before building the select command, as the OLE DB connection's
        ' adapter does.
        Me.Open()
        Return New SqlDataAdapter(CType(Me.CreateBasecommand(selectCommand, commandType), SqlCommand))
    End Function

    Public Overrides Function CreateComandBuilder(ByVal selectCommand As String) As DbCommandBuilder
        ' The builder is bound to a fresh adapter over a text select, from which SqlCommandBuilder
        ' derives the insert, update and delete commands.
        Return New SqlCommandBuilder(CType(Me.CreateDataAdapter(selectCommand, CommandType.Text), SqlDataAdapter))
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqlParameter()
    End Function

End Class
End Namespace

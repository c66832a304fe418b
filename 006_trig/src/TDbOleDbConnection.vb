Namespace Global.trig
''' <summary>
''' A TDbConnection over an OLE DB provider. The connection, its commands, parameters, adapters and
''' command builders all come from the provider factory named by the appSetting trig.OleDbProvider,
''' System.Data.OleDb when that is not set.
''' </summary>
Public Class TDbOleDbConnection
    Inherits TDbConnection

    Protected m_factory As DbProviderFactory

    Protected Sub New(ByVal factory As DbProviderFactory, ByVal cn As DbConnection, ByVal fmt As SqlFormatter)
        MyBase.New(cn, fmt)
        m_factory = factory
    End Sub

    ''' <summary>
    ''' The factory of the OLE DB provider: the invariant name in the appSetting trig.OleDbProvider,
    ''' else System.Data.OleDb.
    ''' </summary>
    Public Shared Function GetOleDbFactory() As DbProviderFactory
        Dim name As String = ConfigurationManager.AppSettings("trig.OleDbProvider")
        If String.IsNullOrEmpty(name) Then name = "System.Data.OleDb"
        Return DbProviderFactories.GetFactory(name)
    End Function

    ''' <summary>
    ''' Opens a connection with "Provider=provider;" followed by connectString, e.g.
    ''' "Data Source=dir;Extended Properties='text;HDR=YES;'".
    ''' </summary>
    Public Shared Function OpenOleDbConnection(ByVal provider As String, ByVal connectString As String, ByVal fmt As SqlFormatter) As TDbOleDbConnection
        Dim f As DbProviderFactory = GetOleDbFactory()
        Dim cn As New TDbOleDbConnection(f, CreateOleDbConnection(f, provider, connectString), fmt)
        cn.Open()
        Return cn
    End Function

    Protected Shared Function CreateOleDbConnection(ByVal f As DbProviderFactory, ByVal provider As String, ByVal connectString As String) As DbConnection
        Dim cn As DbConnection = f.CreateConnection()
        cn.ConnectionString = String.Format("Provider={0};{1}", provider, connectString)
        Return cn
    End Function

    Public Overrides ReadOnly Property OleDbConnectionString() As String
        Get
            Return m_Cn.ConnectionString
        End Get
    End Property

    Public Overrides Function CreateDataAdapter(ByVal selectCommand As String, ByVal commandType As CommandType) As DbDataAdapter
        Dim da As DbDataAdapter = m_factory.CreateDataAdapter()
        Me.Open()
        da.SelectCommand = Me.CreateBasecommand(selectCommand, commandType)
        Return da
    End Function

    Public Overrides Function CreateComandBuilder(ByVal selectCommand As String) As DbCommandBuilder
        Dim cb As DbCommandBuilder = m_factory.CreateCommandBuilder()
        cb.DataAdapter = Me.CreateDataAdapter(selectCommand, CommandType.Text)
        Return cb
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return m_factory.CreateParameter()
    End Function

End Class
End Namespace

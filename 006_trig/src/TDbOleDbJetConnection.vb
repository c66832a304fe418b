Namespace Global.trig
''' <summary>
''' A Jet 4.0 (.mdb) or ACE 12.0 (.accdb) database file, with the Jet SQL formatter.
''' </summary>
Public Class TDbOleDbJetConnection
    Inherits TDbOleDbConnection

    Public Enum JetOpenMode
        [Shared]
        Exclusive
        [ReadOnly]
    End Enum

    Public Const JetProvider As String = "Microsoft.Jet.OLEDB.4.0"
    Public Const AceProvider As String = "Microsoft.ACE.OLEDB.12.0"

    Protected Sub New(ByVal factory As DbProviderFactory, ByVal cn As DbConnection)
        MyBase.New(factory, cn, SqlFormatter.Jet)
    End Sub

    Public Shared Function OpenOleDbJetConnection(ByVal path As String, ByVal mode As JetOpenMode) As TDbOleDbJetConnection
        Return OpenConnection(JetProvider, path, mode)
    End Function

    Public Shared Function OpenOleDbJetConnection(ByVal path As String, ByVal exclusive As Boolean) As TDbOleDbJetConnection
        Return OpenConnection(JetProvider, path, If(exclusive, JetOpenMode.Exclusive, JetOpenMode.Shared))
    End Function

    Public Shared Function OpenOleDbAceConnection(ByVal path As String, ByVal exclusive As Boolean) As TDbOleDbJetConnection
        Return OpenConnection(AceProvider, path, If(exclusive, JetOpenMode.Exclusive, JetOpenMode.Shared))
    End Function

    ''' <summary>
    ''' The OLE DB Mode property: "Share Exclusive" keeps every other user out of the file, "Read"
    ''' opens it read-only, "Share Deny None" shares it.
    ''' </summary>
    Private Shared Function OpenConnection(ByVal provider As String, ByVal path As String, ByVal mode As JetOpenMode) As TDbOleDbJetConnection
        Dim s As String
        Select Case mode
            Case JetOpenMode.Exclusive
                s = "Share Exclusive"
            Case JetOpenMode.ReadOnly
                s = "Read"
            Case Else
                s = "Share Deny None"
        End Select
        s = String.Format("Data Source={0};Mode={1}", path, s)
        Dim f As DbProviderFactory = GetOleDbFactory()
        Dim cn As New TDbOleDbJetConnection(f, CreateOleDbConnection(f, provider, s))
        cn.Open()
        Return cn
    End Function

End Class
End Namespace

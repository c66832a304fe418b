' Supplies the SQL Server form of the database. Open copies the connection string from the connect
' info, forces MultipleActiveResultSets on, opens a TDbSqlConnection and keeps its SqlConnection
' for bulk loads. Create opens the database the same way, then inspects the existing tables. It
' either creates the four tables with their seed rows or checks the existing structure, and then
' writes the connection file. The two overrides turn field definitions into SQL Server column
' types. LoadTable streams a loader reader into a table through SqlBulkCopy, mapping each named
' source field to a column c1, c2 and so on by its position in the structure.
Imports System.Data.OleDb
Imports trig
Imports trig.sql
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO

''' <summary>
''' Microsoft SQL Server prisarex database
''' </summary>
Public Class DblDbSql
    Inherits DblDb

    ''' <summary>
    ''' This is the raw connection taken from the wrapper at construction, because SqlBulkCopy in
    ''' LoadTable needs a SqlConnection rather than the wrapper.
    ''' </summary>
    Protected m_sqlcn As SqlConnection

    Protected Sub New(ByVal path As String, ByVal exclusive As Boolean, ByVal cn As TDbSqlConnection)
        MyBase.new(path, exclusive, cn)
        m_sqlcn = cn.SqlConnection
    End Sub

    Public Shared Function Open(ByVal ci As DblDbConnectInfo) As DblDbSql
        Dim cncs As New TDbConnectString(ci.GetConnectionString(True))
        ' With MultipleActiveResultSets on, SQL Server allows several open readers or commands on
        ' the one connection at the same time.
        cncs.Item("MultipleActiveResultSets") = "true"
        Dim sqlcn As TDbSqlConnection = TDbSqlConnection.Open(cncs.ToString())
        Return New DblDbSql(ci.File, ci.ExclusiveMode, sqlcn)
    End Function

    Public Shared Function Create(ByVal ci As DblDbConnectInfo) As DblDbSql
        Dim db As DblDbSql = Open(ci)
        db.CreateInternal(ci)
        Return db
    End Function

    ''' <summary>
    ''' These codes travel inside CreateException. Only TablesExist is raised in this class.
    ''' </summary>
    Public Enum CreateError
        Ok = 0
        TablesExist = 1
    End Enum

    Public Class CreateException
        Inherits Exception
        Public ReadOnly ErrorCode As CreateError
        Public Sub New(ByVal err As CreateError, ByVal message As String)
            MyBase.new(message)
            ErrorCode = err
        End Sub
    End Class

    ''' <summary>
    ''' Create the new database
    ''' </summary>
    Private Sub CreateInternal(ByVal ci As DblDbConnectInfo)
        Dim schema As System.Data.DataTable
        ' The list starts with all four expected tables, and each one found is removed, so
        ' whatever is left is the set of missing tables.
        Dim tablesManquantes As New List(Of String)
        With tablesManquantes
            .AddRange(New String() {"dbl", Table_dbl_files, Table_dbl_log _
                , Table_dbl_ref_communes_insee _
                })
        End With
        Dim existCount As Integer = 0
        m_cn.Open()
        schema = m_cn.GetSchema("tables")
        For Each dr As DataRow In schema.Rows
            ' The name is lowercased before Remove, which compares exactly, so an entry only
            ' leaves the list when its constant is spelled the same way.
            Dim table_name As String = NStr(dr("TABLE_NAME")).ToLower()
            Dim flagCount As Boolean = False
            If 0 = String.Compare(table_name, "dbl", True) Then flagCount = True
            ' This prefix test also covers the exact name "dbl", so existCount counts every table
            ' with that prefix, expected or not.
            If table_name.StartsWith("dbl", StringComparison.CurrentCultureIgnoreCase) Then flagCount = True
            If flagCount Then
                existCount += 1
                tablesManquantes.Remove(table_name)
            End If
        Next
        ' Suppose no dbl tables exist: existCount is 0 and all four are missing, so the tables are
        ' created. If all four exist, the structure is checked. If only two exist, the call
        ' throws, listing the two missing names one per line.
        If tablesManquantes.Count > 0 AndAlso existCount > 0 Then _
            Throw New CreateException(CreateError.TablesExist, TString.JoinCollectionItems(tablesManquantes, vbCrLf))
        If tablesManquantes.Count > 0 Then
            CreateTables()
        Else
            CheckDatabaseStruct()
        End If
        ' The connection file is written only after creation or checking has succeeded, because an
        ' exception above skips this call.
        ci.WriteConnectionFile()
    End Sub

    Private Sub CreateTables()
        Const tkey As TypeCode = TypeCode.DateTime
        Dim st As String
        Const fkey As TypeCode = TypeCode.Int32
        Const ftkey As TypeCode = TypeCode.DateTime
        Const futkey As TypeCode = TypeCode.DateTime
        Const fiid As TypeCode = TypeCode.Int32
        Dim tablesCreated As New List(Of String)
        Dim struct As List(Of DblDbFieldDef) = New List(Of DblDbFieldDef)
        ' The dbl table is addressed by the pair file_id and key, which the seed rows at the end
        ' of this method fill.
        st = "dbl"
        struct.Clear()
        struct.Add(New DblDbFieldDef("file_id", fkey, False))
        struct.Add(New DblDbFieldDef("key", 200, False))
        struct.Add(New DblDbFieldDef(Fld_updated_on, futkey))
        struct.Add(New DblDbFieldDef("updated_by", 50))
        struct.Add(New DblDbFieldDef("value", 255))
        CreateTable(st, False, struct, New String() {"file_id", "key"})
        tablesCreated.Add(st)

        '--- table TFiles
        st = Table_dbl_files
        struct.Clear()
        struct.Add(New DblDbFieldDef("created_on", ftkey, False))
        struct.Add(New DblDbFieldDef("created_by", 50))
        struct.Add(New DblDbFieldDef("f_name", 100, False))
        struct.Add(New DblDbFieldDef("f_source", 255))
        struct.Add(New DblDbFieldDef("f_table", 50, False))
        struct.Add(New DblDbFieldDef("f_records", fiid))
        struct.Add(New DblDbFieldDef("f_struct", 0))
        struct.Add(New DblDbFieldDef("f_ddbl_date", tkey))
        struct.Add(New DblDbFieldDef("f_ddbl_sc1", fiid))
        struct.Add(New DblDbFieldDef("f_ddbl_sc2", fiid))
        struct.Add(New DblDbFieldDef("f_dedup_date", tkey))
        struct.Add(New DblDbFieldDef("f_dedup_sc1", fiid))
        struct.Add(New DblDbFieldDef("f_dedup_sc2", fiid))
        struct.Add(New DblDbFieldDef("f_dedup_ref", fiid))
        CreateTableWithId(st, struct)
        tablesCreated.Add(st)

        '--- table TLog
        st = Table_dbl_log
        struct.Clear()
        struct.Add(New DblDbFieldDef("created_on", ftkey))
        struct.Add(New DblDbFieldDef("created_by", 50))
        struct.Add(New DblDbFieldDef("l_event", fiid, False))
        struct.Add(New DblDbFieldDef("l_text", 255))
        struct.Add(New DblDbFieldDef("l_data", 0))
        CreateTableWithId(st, struct)
        tablesCreated.Add(st)

        '--- Table TRefCommunesIns
        st = Table_dbl_ref_communes_insee
        struct.Clear()
        struct.Add(New DblDbFieldDef("id", fkey, False))
        struct.Add(New DblDbFieldDef("CDC", fkey))
        struct.Add(New DblDbFieldDef("CHEFLIEU", fkey))
        struct.Add(New DblDbFieldDef("REG", fkey))
        struct.Add(New DblDbFieldDef("DEP", 3))
        struct.Add(New DblDbFieldDef("COM", fkey))
        struct.Add(New DblDbFieldDef("AR", fkey))
        struct.Add(New DblDbFieldDef("CT", fkey))
        struct.Add(New DblDbFieldDef("TNCC", fkey))
        struct.Add(New DblDbFieldDef("ARTN", fkey))
        struct.Add(New DblDbFieldDef("NOM", 55, False))
        CreateTable(st, False, struct, New String() {"id"})
        tablesCreated.Add(st)

        ' One insert command is reused. The second row changes only key and value, so it shares
        ' file_id 0 and the same updated_on time, and records 0 against the communes table name.
        Dim usi As SqlUpdateCommand
        usi = New SqlUpdateCommand
        With usi
            .Target = "dbl"
            .Item("file_id") = 0
            .Item(Fld_updated_on) = Date.Now
            .Item("key") = "version"
            .Item("value") = VersionBase
        End With
        m_cn.ExecuteInsertCommand(usi)
        usi.Item("key") = Table_dbl_ref_communes_insee
        usi.Item("value") = 0
        m_cn.ExecuteInsertCommand(usi)
    End Sub

    ''' <summary>
    ''' The base class receives this as the column definition for identity columns.
    ''' </summary>
    Protected Overrides Function GetIdentityFieldDef() As String
        Return "int identity not null"
    End Function

    ''' <summary>
    ''' A string of length 100 becomes nvarchar(100). A length of 0 or above 4000 becomes ntext,
    ''' since 4000 is the largest size nvarchar can declare. Any type not listed here, such as
    ''' Boolean or Int64, throws.
    ''' </summary>
    Protected Overrides Function GetFieldTypeDef(ByVal fd As prisarex.DblDbFieldDef) As String
        Select Case fd.Type
            Case System.TypeCode.String
                If fd.Length > 0 AndAlso fd.Length <= 4000 Then
                    Return String.Format("nvarchar({0})", fd.Length)
                Else
                    Return "ntext"
                End If
            Case System.TypeCode.DateTime
                Return "datetime"
            Case System.TypeCode.Int16, TypeCode.UInt16, System.TypeCode.Int32, TypeCode.UInt32
                Return "int"
            Case System.TypeCode.Single, TypeCode.Double
                Return "float"
            Case System.TypeCode.Decimal
                Return "decimal"
            Case Else
                Throw New Exception(String.Format("Unsupported field type: {0}", fd.Type))
        End Select
    End Function

    ''' <summary>
    ''' Read forwards to the base overload with True, so every row SqlBulkCopy pulls passes through
    ''' TDataReader, whose ReadCount LoadTable returns.
    ''' </summary>
    Private Class ReaderHelper
        Inherits TDataReader
        Public Sub New(ByVal r As IDataReader)
            MyBase.New(r, 0)
        End Sub
        Public Overrides Function Read() As Boolean
            Return Read(True)
        End Function
    End Class

    Public Overrides Function LoadTable(ByVal p As DblDatafileLoaderParameters, ByVal rd As DblDatafileLoaderReader, ByVal table As String) As Integer
        Dim sbc As SqlBulkCopy
        sbc = New SqlBulkCopy(m_sqlcn)
        sbc.DestinationTableName = table
        ' Rows go to the server in batches of 200000, and a timeout of 0 lets the copy run without
        ' a time limit.
        sbc.BatchSize = 200000
        sbc.BulkCopyTimeout = 0

        Dim colsrcIC As Integer = 0
        Dim colname As String
        For colsrcIC = 0 To p.struct.Count - 1
            Dim fi As DblFieldInfo
            fi = p.struct(colsrcIC)
            ' Unnamed fields are not loaded. The target column follows the index in the structure,
            ' so entry 2 goes to c3, while fi.Ordinal picks the source column.
            If Not String.IsNullOrEmpty(fi.Name) Then
                colname = String.Format("c{0}", colsrcIC + 1)
                sbc.ColumnMappings.Add(fi.Ordinal, colname)
            End If
        Next

        Dim rdh As ReaderHelper = Nothing
        Try
            rdh = New ReaderHelper(rd.OpenReader())

            ' WriteToServer pulls every row through the helper, so the count returned is the
            ' number of rows read from the source.
            sbc.WriteToServer(rdh)
            Return rdh.ReadCount
        Finally
            ' The reader is disposed and the bulk copy closed even when the write throws.
            If rdh IsNot Nothing Then rdh.Dispose()
            sbc.Close()
        End Try
    End Function
End Class

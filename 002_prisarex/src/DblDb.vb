' Opens a Jet, ACE or SQL Server database through the shared Open. Open picks the concrete
' subclass from the connect info, then checks that the fixed tables dbl, dbl_files and dbl_log
' have their required columns and that the stored version is current, upgrading from one version
' back. The connection m_cn belongs to the instance and is closed by Dispose. Subclasses supply
' the column-type and identity dialect that CreateTable uses to build create statements. Per-file
' derived table names are built by suffixing a base name. LoadTable copies rows from a reader into
' a table, either with one parameterized insert per row inside a transaction or, on Jet, as a
' single insert-select statement.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports trig
Imports trig.trig_lib
Imports trig.sql

Public MustInherit Class DblDb
	Implements IDisposable

    ''' <summary>
    ''' Schema version expected in the dbl table's version row. A stored value one lower (15) is
    ''' upgraded on open, and any other value makes opening fail.
    ''' </summary>
    Public Const VersionBase As Integer = 16
	''' <summary>
	''' Maps each fixed table name to the columns CheckDatabaseStruct requires. It is filled once in
	''' the shared constructor and only read afterwards.
	''' </summary>
	Shared ReadOnly Struct As Dictionary(Of String, String())
    Public Const Table_prefix As String = "dbl"
    Public Const Table_dbl As String = "dbl"
    Public Const Table_dbl_files As String = "dbl_files"
    Public Const Table_dbl_log As String = "dbl_log"
    Public Const Table_dbl_ref_communes_insee As String = "dbl_ref_communes_insee"
	''' <summary>
	''' Format pattern for a per-file table name; String.Format with 7 gives dbl_f7.
	''' </summary>
	Public Const FileTableTemplate As String = "dbl_f{0}"
    ''' <summary>
    ''' Suffixes of the derived tables; they match what the TableDdbl to TableDedupC1 properties
    ''' append after an underscore.
    ''' </summary>
    Public Const Tblsfx_ddbl As String = "dbl"
    Public Const Tblsfx_ddbl_c0 As String = "dbl_c0"
    Public Const Tblsfx_ddbl_c1 As String = "dbl_c1"
    Public Const Tblsfx_dedup As String = "dedup"
    Public Const Tblsfx_dedup_c0 As String = "dedup_c0"
    Public Const Tblsfx_dedup_c1 As String = "dedup_c1"
	Public Const Fld_updated_on As String = "updated_on"
    Public Const Fld_in_fields As String = "in_fields"
    Public Const Fld_uc_fields As String = "uc_fields"
    Public Const Fld_uc_date As String = "uc_date"

	Shared Sub New()
		Struct = New Dictionary(Of String, String())
		' Only absent columns are reported; extra columns found in the database are allowed.
		Struct.Add(Table_dbl, New String(){"file_id","key",Fld_updated_on,"updated_by","value"} )
		Struct.Add(Table_dbl_files, New String(){"id","created_on","created_by","f_name","f_source","f_table","f_records","f_struct",
										"f_ddbl_date","f_ddbl_sc1","f_ddbl_sc2","f_dedup_date","f_dedup_sc1","f_dedup_sc2","f_dedup_ref"} )
        Struct.Add(Table_dbl_log, New String(){"id","created_on","created_by","l_event","l_text","l_data"} )
    End Sub

    Protected MustOverride Function GetIdentityFieldDef() As String
    Protected MustOverride Function GetFieldTypeDef(fd As DblDbFieldDef) As String

    ''' <summary>
    ''' Chooses the subclass by DatabaseType: Ace and Jet both use DblDbJet, SqlServer uses
    ''' DblDbSql, and any other value throws before a connection is opened.
    ''' </summary>
    Public Shared Function Open(ci As DblDbConnectInfo) As DblDb
        Dim db As DblDb
        Select Case ci.DatabaseType
            Case DblDbType.Ace, DblDbType.Jet
                db = DblDbJet.Open(ci)
            Case DblDbType.SqlServer
                db = DblDbSql.Open(ci)
            Case Else
                Throw New Exception(String.Format("Unsupported database type: {0}", ci.DatabaseType))
        End Select
        ' ok becomes True only after the check returns, so the Finally disposes the new instance
        ' and its connection exactly when CheckDatabaseStruct threw, and the exception still
        ' propagates to the caller.
        Dim ok As Boolean
        Try
            ok = False
            db.CheckDatabaseStruct()
            ok = True
        Finally
            If Not ok Then
                db.Dispose()
            End If
        End Try
        Return db
	End Function

    ''' <summary>
    ''' Derived table names for a base table: dbl_f1 gives dbl_f1_dbl, dbl_f1_dbl_c0,
    ''' dbl_f1_dedup_c1 and so on. Because each adds an underscore after the base name,
    ''' DropTables(base, True) drops all of them along with the base table.
    ''' </summary>
    Friend Shared ReadOnly Property TableDdbl(basetable As String) As String
        Get
            Return basetable + "_dbl"
        End Get
	End Property
    Friend Shared ReadOnly Property TableDdblC0(basetable As String) As String
        Get
            Return basetable + "_dbl_c0"
        End Get
	End Property
    Friend Shared ReadOnly Property TableDdblC1(basetable As String) As String
        Get
            Return basetable + "_dbl_c1"
        End Get
	End Property
    Friend Shared ReadOnly Property TableDedup(basetable As String) As String
        Get
            Return basetable + "_dedup"
        End Get
	End Property
    Friend Shared ReadOnly Property TableDedupC0(basetable As String) As String
        Get
            Return basetable + "_dedup_c0"
        End Get
	End Property
    Friend Shared ReadOnly Property TableDedupC1(basetable As String) As String
        Get
            Return basetable + "_dedup_c1"
        End Get
    End Property

    Protected m_path As String
    Protected m_exclusive As Boolean
    ''' <summary>
    ''' Connection owned by this instance; every query goes through it and Dispose closes it.
    ''' </summary>
    Protected m_cn As TDbConnection

    Protected Sub New(path As String, exclusive As Boolean, cn As TDbConnection)
        m_path = path
        m_exclusive = exclusive
        m_cn = cn
	End Sub

    Private disposedValue As Boolean = False		' To detect redundant calls
    ''' <summary>
    ''' Disposes the connection only on the first call made with disposing True; any later call does
    ''' nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                m_cn.Dispose()
            End If
        End If
        Me.disposedValue = True
	End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
	End Sub
#End Region

    Public ReadOnly Property Connection As TDbConnection
        Get
            Return m_cn
		End Get
	End Property

    ''' <summary>
    ''' Loads every table.column pair from the connection's column schema into a case-insensitive
    ''' set. It then reports all required columns that are absent in one DblDbStructException, and
    ''' only after that reads the version row, so the version query never runs against a table that
    ''' lacks its columns.
    ''' </summary>
    Protected Overridable Sub CheckDatabaseStruct()
        Dim sql, f As String
        Dim tf As String()

        Dim all As New Dictionary(Of String,Object)(StringComparer.CurrentCultureIgnoreCase)
        Dim missing As New List(Of String)

        Dim dt = m_cn.GetSchema("columns")
        Dim k As String
        For Each dr As DataRow In dt.Rows
			k = String.Format("{0}.{1}",dr("TABLE_NAME"),dr("COLUMN_NAME"))
			all.Add(k, Nothing)
		Next

        For Each tk As String In Struct.Keys
			tf = Struct(tk)
            For Each f In tf
				k = String.Format("{0}.{1}", tk, f)
				If Not(all.ContainsKey(k)) Then
					missing.Add(k)
				End If
			Next
		Next
        ' Absent columns are gathered first so that one exception lists all of them, for example
        ' dbl.value together with dbl_log.l_data.
        If missing.Count > 0 Then
            Throw New DblDbStructException(missing)
		End If

        ' The version is the dbl row with file_id 0 and key version; its value is read back
        ' through ExecuteScalarInteger.
        sql = String.Format("select [value] from {0} where file_id=0 and [key]={1}", Table_dbl, m_cn.SqlFormatter.SqlStr("version"))
        Dim ret As Integer = m_cn.ExecuteScalarInteger(sql)
        ' Example: a stored 16 passes unchanged. A stored 15 runs Upgrade_v16, which widens
        ' dbl.value and then writes 16. A stored 14 or 17 throws, with both the read and the
        ' expected number in the message.
        Select Case ret
            Case VersionBase
            Case VersionBase - 1
				Me.Upgrade_v16()
            Case Else
                Throw New System.Exception(String.Format("Version de base incorrecte. Version lue: {0}, attendue: {1}", ret, VersionBase))
        End Select
	End Sub

    ''' <summary>
    ''' Alters the column first and records version 16 only afterwards. If the alter fails, the
    ''' version stays at 15 and the upgrade is attempted again on the next open.
    ''' </summary>
    Protected Overridable Sub Upgrade_v16()
        Dim sql As String

        sql = "alter table [dbl] alter column [value] varchar(255)"
        m_cn.ExecuteNonQuery(sql)

        SetVersion(VersionBase)
	End Sub

    ''' <summary>
    ''' Writes v into the same row CheckDatabaseStruct reads. That row must already exist, because
    ''' an update that matches no rows changes nothing.
    ''' </summary>
    Protected Sub SetVersion(v As integer)
        Dim sql As String
        sql = "update [dbl] set [value] = {0} where file_id=0 and [key]='version'"
        sql = String.Format(sql, v)
        m_cn.ExecuteNonQuery(sql)
	End Sub

    ''' <summary>
    ''' With pfx set, the table nm and every table whose name starts with nm followed by "_" are
    ''' dropped, ignoring case, so "dbl_f1" drops "dbl_f1" and "dbl_f1_dbl" but not "dbl_f10".
    ''' Without pfx only the first exact match, ignoring case, is dropped. A name that matches
    ''' nothing is not an error.
    ''' </summary>
    Friend Sub DropTables(nm As String, pfx As Boolean)
        Dim bpfx As Boolean = pfx
        Dim sql As String
        Dim doit As Boolean
        Dim tbnm As String

        Dim dt As DataTable = m_cn.GetSchema("Tables")
        For Each dr As DataRow In dt.Rows
            ' The third column of each Tables schema row is read as the table name.
            tbnm = NStr(dr(2))
            If bpfx AndAlso ((0 = String.Compare(tbnm, nm, True)) OrElse tbnm.StartsWith(nm & "_", StringComparison.InvariantCultureIgnoreCase)) Then
                doit = True
            ElseIf (Not bpfx) AndAlso (0 = String.Compare(tbnm, nm, True)) Then
                doit = True
            Else
                doit = False
            End If

            If doit Then
                sql = String.Format("drop table [{0}]", tbnm)
                m_cn.ExecuteNonQuery(sql, CommandType.Text)
                ' Without the prefix flag one match is enough, so the loop stops after the first
                ' drop.
                If Not bpfx Then
                    Exit Sub
                End If
            End If
        Next

    End Sub

    Public Sub DropTable(nm As String)
        DropTables(nm, False)
	End Sub

    ''' <summary>
    ''' Builds one create statement: an optional identity column named id, then one line per field
    ''' with the subclass's type and a null or not null clause, then an optional primary key
    ''' constraint named after the table plus _pk. Example: name t, idcolumn True, one nullable
    ''' string field c1 of length 50 and pk {id} give columns id and c1 (varchar(50) on Jet) plus
    ''' constraint t_pk on id. Every name is passed through MakeID.
    ''' </summary>
    Protected Overridable Sub CreateTable(name As String, idcolumn As Boolean, fields As IEnumerable(Of DblDbFieldDef), pk As String())
        Dim sql As New Text.StringBuilder
		Dim sf As SqlFormatter = m_cn.SqlFormatter
		Dim fd As DblDbFieldDef

        sql.AppendFormat("create table {0} (", sf.MakeID(name))
        Dim i As Integer = 0
        If idcolumn Then
            sql.AppendLine()
            sql.AppendFormat("id {0}", Me.GetIdentityFieldDef())
            i += 1
        End If
		For Each fd In fields
            ' i counts the columns written so far, so commas go only between columns.
            If i > 0 Then sql.Append(","c)
            sql.AppendLine()
            sql.AppendFormat("{0} {1} {2}", sf.MakeID(fd.Name), Me.GetFieldTypeDef(fd), IIf(fd.Null, "null", "not null"))
            i += 1
        Next
        If pk IsNot Nothing Then
            ' A pk of Nothing leaves the constraint out; each key column name is passed through
            ' MakeID like the fields.
            sql.Append(","c)
            sql.AppendLine()
            sql.AppendFormat("constraint {0} primary key (", sf.MakeID(name + "_pk"))
            i = 0
            For Each nm As String In pk
			    If i > 0 Then sql.Append(","c)
				sql.Append(sf.MakeID(nm))
                i += 1
            Next
			sql.Append(")")
        End If
        sql.AppendLine()
		sql.Append(")"c)

		' Any table with the same exact name is dropped first, so creating replaces that table and
		' its rows. Derived tables with suffixed names are left in place.
		Me.DropTable(name)
        m_cn.ExecuteNonQuery(sql.ToString())
	End Sub

    ''' <summary>
    ''' The identity column id also becomes the primary key.
    ''' </summary>
    Public Sub CreateTableWithId(name As String, fields As IEnumerable(Of DblDbFieldDef))
		Me.CreateTable(name, True, fields, New String(){"id"})
	End Sub

    Public Sub CreateTable(name As String, fields As IEnumerable(Of DblDbFieldDef), pk As String())
		Me.CreateTable(name, False, fields, pk)
	End Sub

	''' <summary>
	''' Row-by-row load. It restarts the reader and reads the first record to resolve column
	''' ordinals by name. It then builds one parameterized insert and executes it for every record
	''' inside its own transaction. It returns the sum of affected-row counts, or 0 without opening
	''' a transaction when the source has no records.
	''' </summary>
	Public Overridable Function LoadTable(p As DblDatafileLoaderParameters, rd As DblDatafileLoaderReader, table As String) As Integer
		Dim sins, sprms As New Text.StringBuilder
		Dim cmd As TDbCommand
		Dim nparams As Integer
		Dim pre As String
		Dim i As Integer

		Dim list As New List(Of Integer)
		Dim lp As New List(Of IDataParameter)
		Dim rdr As ITDataRecord

        rd.Restart()
		rdr = rd.ReadNextRecord(True)
        If rdr Is Nothing Then Return 0

		sins.AppendFormat("insert into {0} (", table)
		' Only struct entries that have a name are loaded. The target column is c followed by the
		' 1-based position in struct, so names {A, empty, B} give columns c1 and c3 with
		' parameters @c1 and @c3.
		For i = 0 To p.struct.Count - 1
			Dim x As DblFieldInfo = p.struct(i)
			If Not String.IsNullOrEmpty(x.Name) Then
				If list.Count > 0 Then 
					sins.Append(","c)
					sprms.Append(","c)
				End If
				pre = String.Format("c{0}", i+1)

				sins.Append(pre)
				sprms.AppendFormat("@{0}", pre)

				' list and lp stay index-aligned: list(i) is the reader ordinal whose value feeds
				' parameter lp(i).
				list.Add(rdr.GetOrdinal(x.Name))
				lp.Add(m_cn.CreateParameter(pre))
			End If
		Next
		sins.Append(") values (")
		sins.Append(sprms)
		sins.Append(")"c)

		Dim nrec As Integer
        Dim dis As Boolean
		Dim t As TDbTransaction
		Dim tm As Integer
        t = m_cn.BeginTransaction()
        Try
			tm = Environment.TickCount
			cmd = t.CreateCommand(sins.ToString(), CommandType.Text)
			cmd.Parameters.AddRange(lp.ToArray())
			nrec = 0
			nparams = list.Count - 1
			' Tracing is turned off for the loop, and its previous state is restored in Finally
			' even when an insert fails.
			dis = TDbConnection.Trace.Disable
			While True
				For i = 0 To nparams
					' The first record was already read above, so each pass binds the current
					' record before fetching the next one.
					lp(i).Value = rdr.GetValue(list(i))
				Next
                nrec += cmd.ExecuteNonQuery
				rdr = rd.ReadNextRecord(True)
				If rdr Is Nothing Then Exit While
			End While
			t.Commit()
            ' Clearing t after Commit marks success. Finally rolls back only while t is still set,
            ' that is, when anything after BeginTransaction threw.
            t = Nothing
		Finally
            TDbConnection.Trace.Enable(dis)
			If t IsNot Nothing Then
				t.Rollback()
			End If
			tm = Environment.TickCount - tm
		End Try
        Return nrec
	End Function

	''' <summary>
	''' Same row-by-row load from a plain data reader, but the column and parameter names are the
	''' reader's own field names, so the table must have columns with those names. If the connection
	''' already has a transaction, the inserts join it and this method neither commits nor rolls
	''' back. Otherwise it starts its own transaction and commits or rolls it back.
	''' </summary>
	Public Overridable Function LoadTable(rd As TDataReader, table As String) As Integer
		Dim sins, sprms As New Text.StringBuilder
		Dim cmd As TDbCommand
		Dim nparams As Integer
		Dim pre As String
		Dim i As Integer

		Dim list As New List(Of Integer)
		Dim dothem As Boolean
		Dim lp As New List(Of IDataParameter)

        If Not rd.Read() Then Return 0

		sins.AppendFormat("insert into {0} (", table)
		For i = 0 To rd.FieldCount - 1
            If i > 0 Then 
				sins.Append(","c)
                sprms.Append(","c)
            End If
            pre = rd.GetName(i)

			sins.Append(pre)
            sprms.AppendFormat("@{0}", pre)

            list.Add(i)
            lp.Add(m_cn.CreateParameter(pre))
		Next
		sins.Append(") values (")
		sins.Append(sprms)
		sins.Append(")"c)

		Dim nrec As Integer
        Dim dis As Boolean
        Dim t As TDbTransaction
		Dim tm As Integer
        t = m_cn.CurrentTransaction
        If t Is Nothing Then
			t = m_cn.BeginTransaction()
			dothem = True
		Else
			dothem = False
		End If
        Try
            tm = Environment.TickCount
            cmd = t.CreateCommand(sins.ToString(), CommandType.Text)
            cmd.Parameters.AddRange(lp.ToArray())
            nrec = 0
            nparams = list.Count - 1
            dis = TDbConnection.Trace.Disable
            ' Do...Loop While is used because the Read at the top already positioned the reader on
            ' the first row.
            Do
			    For i = 0 To nparams
                    lp(i).Value = rd.GetValue(list(i))
                Next
                nrec += cmd.ExecuteNonQuery
            Loop While rd.Read()
			If dothem Then
				t.Commit()
				t = Nothing
			End If
        Finally
            TDbConnection.Trace.Enable(dis)
			If dothem AndAlso (t IsNot Nothing) Then
				t.Rollback()
			End If
            tm = Environment.TickCount - tm
        End Try
		Return nrec
		End Function
End Class

''' <summary>
''' Jet and ACE variant; both use the same SQL dialect here and differ only in the call that opens
''' the connection.
''' </summary>
Public Class DblDbJet
	Inherits DblDb

    ''' <summary>
    ''' Shadows DblDb.Open, which calls it. This method only opens the connection and leaves the
    ''' structure check to DblDb.Open.
    ''' </summary>
    Public Shared Shadows Function Open(ci As DblDbConnectInfo) As DblDbJet
        Dim cn As TDbOleDbJetConnection

        Try
            If ci.DatabaseType = DblDbType.Ace Then
                cn = TDbOleDbJetConnection.OpenOleDbAceConnection(ci.File, ci.ExclusiveMode)
            Else
                cn = TDbOleDbJetConnection.OpenOleDbJetConnection(ci.File, ci.ExclusiveMode)
            End If
        Catch x As Data.Common.DbException
            ' Only this SQLState becomes DblDbOpenExclusiveException, so callers can tell it
            ' apart. Any other provider error is rethrown. Errors is read late-bound: the
            ' provider's exception, OleDbException or another, carries Jet's number there.
            Dim e As Object = x
            If (e.Errors.Count > 0) AndAlso (e.Errors(0).SQLState = "3356") Then
                Throw New DblDbOpenExclusiveException(x)
            Else
                Throw x
            End If
        End Try

        Return New DblDbJet(ci.File, ci.ExclusiveMode, cn)
    End Function

    Protected Sub New(path As String, exclusive As Boolean, cn As TDbOleDbJetConnection)
		MyBase.New(path, exclusive, cn)
    End Sub

    Protected Overrides Function GetIdentityFieldDef() As String
        Return "identity not null"
    End Function

    ''' <summary>
    ''' Maps a field's TypeCode to a Jet column type. Strings of length 1 to 255 become
    ''' varchar(length), while length 0 (the default of the constructors without a length) or above
    ''' 255 becomes memo. Int16 through UInt32 become int, and Int64, Boolean and the other unlisted
    ''' codes throw.
    ''' </summary>
    Protected Overrides Function GetFieldTypeDef(fd As DblDbFieldDef) As String
		Select Case fd.Type
			Case TypeCode.String
                If (fd.Length > 0) AndAlso (fd.Length <= 255) Then
                    Return String.Format("varchar({0})", fd.Length)
                Else
                    Return "memo"
                End If
			Case TypeCode.DateTime
				Return "datetime"
            Case TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32
                Return "int"
            Case TypeCode.Single, TypeCode.Double
                Return "double"
            Case TypeCode.Decimal
                Return "decimal"
			Case Else
				Throw New System.Exception(String.Format("Unsupported field type: {0}", fd.Type))
		End Select
		End Function

    ''' <summary>
    ''' Loads with a single insert-select statement instead of one insert per row, so the engine
    ''' copies the rows itself. Target columns follow the base method: c plus the 1-based struct
    ''' position, skipping unnamed entries. The select list takes the struct names, passed through
    ''' MakeID, in the same order.
    ''' </summary>
    Public Overrides Function LoadTable(p As DblDatafileLoaderParameters, rd As DblDatafileLoaderReader, table As String) As Integer
        Dim s As Text.StringBuilder, col As String
        Dim i, n As Integer
        Dim sf As SqlFormatter = m_cn.SqlFormatter
        Dim w As New SqlWhereStringBuilder(sf, " or ")

        s = New Text.StringBuilder
        s.AppendFormat("insert into {0} (", table)
        For i = 0 To p.struct.Count - 1
            Dim x As DblFieldInfo = p.struct(i)
            If Not String.IsNullOrEmpty(x.Name) Then
                If n > 0 Then
                    s.Append(",")
                End If
                s.AppendFormat("c{0}", i+1)
                n += 1
            End If
        Next
        s.Append(") select ")
        ' n is reset so the second pass places commas the same way as the first.
        n = 0
        For i = 0 To p.struct.Count - 1
            Dim x As DblFieldInfo = p.struct(i)
            If Not String.IsNullOrEmpty(x.Name) Then
                col = sf.MakeID(p.struct(i).Name)
                If n > 0 Then
                    s.Append(",")
                End If
                s.Append(col)
                n += 1

                ' The where clause ORs one not-null test per column, so a source row whose mapped
                ' columns are all null is not inserted.
                w.Append(String.Format("({0} is not null)", col))
            End If
        Next

        ' The reader is neither restarted nor read here; only its source and its from clause are
        ' used.
        s.Append(rd.GetSqlFromClause(rd.Source))

		If (p.imex) Then
			s.Append("IMEX=1;")
		End If
        s.Append("'"c)

        'unsupported: where ACETEXT() is not the same as '' so >> problems with N_Str!
        s.AppendFormat(" where {0}", w.ToString())

        ' Returns the row count that ExecuteNonQuery reports for the single statement.
        Return m_cn.ExecuteNonQuery(s.ToString())
	End Function
End Class

''' <summary>
''' Raised by DblDbJet.Open for the one provider SQLState it checks. It keeps the provider's message
''' and wraps the provider's exception as the inner exception.
''' </summary>
Public Class DblDbOpenExclusiveException
    Inherits System.Exception
	
    Public Sub New(ex As System.Exception)
        MyBase.New(ex.Message, ex)
	End Sub
	End Class

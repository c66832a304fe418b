' Stand-in for the Jet/ACE OLE DB engine (Microsoft.Jet.OLEDB.4.0, Microsoft.ACE.OLEDB.12.0), part 2:
' the Jet SQL the program sends, rewritten where SQLite would not take it as Jet means it
' (dates, top, @@IDENTITY, operators, functions, select into, identity, column types, text compared
' without case, external sources). Everything else goes to SQLite as it is.

Friend Enum JetTokKind
    Space
    Word
    Quoted      ' [identifier]
    Str         ' 'text'
    DStr        ' "text"
    DateLit     ' #date#
    Number
    Param       ' @name, @@IDENTITY
    Op
End Enum

Friend Class JetTok
    Public Kind As JetTokKind
    Public Text As String
    Public Sub New(ByVal k As JetTokKind, ByVal t As String)
        Kind = k
        Text = t
    End Sub
    Public Function IsWord(ByVal w As String) As Boolean
        Return Kind = JetTokKind.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
    End Function
    Public Function IsOp(ByVal o As String) As Boolean
        Return Kind = JetTokKind.Op AndAlso Text = o
    End Function
    ''' <summary>The name of an identifier, without brackets.</summary>
    Public ReadOnly Property Name As String
        Get
            If Kind = JetTokKind.Quoted Then Return Text.Substring(1, Text.Length - 2)
            Return Text
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Text
    End Function
End Class

''' <summary>
''' A statement after rewriting: statements to run first, then the statement itself.
''' </summary>
Friend Class JetSqlStatement
    Public Before As New List(Of String)
    Public Sql As String
    Public TempTables As New List(Of String)
End Class

Friend Class JetSql

    Public Const Collation As String = "JETTEXT"

    Public Shared Function Tokenize(ByVal sql As String) As List(Of JetTok)
        Dim l As New List(Of JetTok)
        Dim i As Integer = 0, j As Integer
        Dim n As Integer = sql.Length
        Dim c As Char
        While i < n
            c = sql(i)
            j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < n AndAlso Char.IsWhiteSpace(sql(j))
                    j += 1
                End While
                l.Add(New JetTok(JetTokKind.Space, sql.Substring(i, j - i)))
            ElseIf c = "["c Then
                j = sql.IndexOf("]"c, i) + 1
                If j = 0 Then j = n
                l.Add(New JetTok(JetTokKind.Quoted, sql.Substring(i, j - i)))
            ElseIf c = "'"c OrElse c = """"c Then
                While j < n
                    If sql(j) = c Then
                        If j + 1 < n AndAlso sql(j + 1) = c Then
                            j += 2
                            Continue While
                        End If
                        j += 1
                        Exit While
                    End If
                    j += 1
                End While
                l.Add(New JetTok(If(c = "'"c, JetTokKind.Str, JetTokKind.DStr), sql.Substring(i, j - i)))
            ElseIf c = "#"c Then
                j = sql.IndexOf("#"c, i + 1) + 1
                If j = 0 Then j = n
                l.Add(New JetTok(JetTokKind.DateLit, sql.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c)
                    j += 1
                End While
                If j < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) Then
                    Dim k As Integer = j + 1
                    If k < n AndAlso (sql(k) = "+"c OrElse sql(k) = "-"c) Then k += 1
                    If k < n AndAlso Char.IsDigit(sql(k)) Then
                        j = k
                        While j < n AndAlso Char.IsDigit(sql(j))
                            j += 1
                        End While
                    End If
                End If
                l.Add(New JetTok(JetTokKind.Number, sql.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "$"c)
                    j += 1
                End While
                l.Add(New JetTok(JetTokKind.Word, sql.Substring(i, j - i)))
            ElseIf c = "@"c Then
                While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "@"c)
                    j += 1
                End While
                l.Add(New JetTok(JetTokKind.Param, sql.Substring(i, j - i)))
            ElseIf j < n AndAlso "<>!|".IndexOf(c) >= 0 AndAlso "=>|".IndexOf(sql(j)) >= 0 Then
                j += 1
                l.Add(New JetTok(JetTokKind.Op, sql.Substring(i, 2)))
            Else
                l.Add(New JetTok(JetTokKind.Op, c.ToString()))
            End If
            i = j
        End While
        Return l
    End Function

    Public Shared Function Join(ByVal l As IEnumerable(Of JetTok)) As String
        Dim sb As New StringBuilder
        For Each t As JetTok In l
            sb.Append(t.Text)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Index of the next token that is not a space, or -1.</summary>
    Private Shared Function NextTok(ByVal l As List(Of JetTok), ByVal i As Integer) As Integer
        i += 1
        While i < l.Count
            If l(i).Kind <> JetTokKind.Space Then Return i
            i += 1
        End While
        Return -1
    End Function

    ''' <summary>Index of the parenthesis closing the one at i.</summary>
    Private Shared Function Closing(ByVal l As List(Of JetTok), ByVal i As Integer) As Integer
        Dim d As Integer = 0
        For k As Integer = i To l.Count - 1
            If l(k).IsOp("(") Then d += 1
            If l(k).IsOp(")") Then
                d -= 1
                If d = 0 Then Return k
            End If
        Next
        Return l.Count - 1
    End Function

    Public Shared Function Quote(ByVal s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Private Shared Function Unquote(ByVal t As JetTok) As String
        Dim q As Char = t.Text(0)
        Return t.Text.Substring(1, t.Text.Length - 2).Replace(q & q, q)
    End Function

    Private Shared ReadOnly DateFormats As String() = { _
        "MM/dd/yyyy HH:mm:ss", "M/d/yyyy H:mm:ss", "MM/dd/yyyy", "M/d/yyyy", _
        "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}

    ''' <summary>
    ''' A #date# literal as the text SQLite stores dates in (the layout Mono.Data.Sqlite writes and
    ''' reads: yyyy-MM-dd HH:mm:ss).
    ''' </summary>
    Public Shared Function DateLiteral(ByVal s As String) As String
        s = s.Trim("#"c).Trim()
        Dim d As DateTime
        If Not DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            d = DateTime.Parse(s, CultureInfo.InvariantCulture)
        End If
        Return Quote(d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Rewrites one Jet statement for SQLite. cn is the stand-in connection (tables it must look
    ''' up or load: select into, alter table, external sources).
    ''' </summary>
    Public Shared Function Translate(ByVal cn As JetSqliteConnection, ByVal sql As String) As JetSqlStatement
        Dim st As New JetSqlStatement
        Dim l As List(Of JetTok) = Tokenize(sql)
        Dim i, k, m As Integer
        Dim t As JetTok

        ' Tokens one by one
        i = 0
        While i < l.Count
            t = l(i)
            Select Case t.Kind
                Case JetTokKind.DStr
                    ' "text" is a string in Jet; in SQLite it could be read as a column name.
                    l(i) = New JetTok(JetTokKind.Str, Quote(Unquote(t)))
                Case JetTokKind.DateLit
                    l(i) = New JetTok(JetTokKind.Str, DateLiteral(t.Text))
                Case JetTokKind.Param
                    If String.Equals(t.Text, "@@IDENTITY", StringComparison.OrdinalIgnoreCase) Then
                        l(i) = New JetTok(JetTokKind.Word, "last_insert_rowid()")
                    End If
                Case JetTokKind.Op
                    ' Jet's & treats a Null operand as an empty string, so 'a' & Null gives 'a';
                    ' SQLite's || gives NULL when either side is NULL, so in this stub a
                    ' concatenation with a Null value comes out Null.
                    If t.Text = "&" Then
                        l(i) = New JetTok(JetTokKind.Op, "||")         ' string concatenation
                    ElseIf t.Text = "\" Then
                        ' Jet's \ rounds both operands to whole numbers and returns a whole
                        ' number, so 7.6 \ 2 gives 4. SQLite's / divides as integers only when
                        ' both operands are integers, so here 7.6 / 2 gives 3.8.
                        l(i) = New JetTok(JetTokKind.Op, "/")          ' integer division
                    End If
                Case JetTokKind.Word
                    k = NextTok(l, i)
                    Dim fn As Boolean = k >= 0 AndAlso l(k).IsOp("(")
                    If t.IsWord("mod") Then
                        ' Jet's Mod rounds real operands to whole numbers first, so 7.6 Mod 2 is 8
                        ' Mod 2, which is 0. SQLite's % truncates them to integers, so 7.6 % 2 is
                        ' 7 % 2, which is 1 in this stub.
                        l(i) = New JetTok(JetTokKind.Op, "%")
                    ElseIf fn AndAlso t.IsWord("chr") Then
                        l(i) = New JetTok(JetTokKind.Word, "char")
                    ElseIf fn AndAlso t.IsWord("len") Then
                        l(i) = New JetTok(JetTokKind.Word, "length")
                    ElseIf fn AndAlso t.IsWord("mid") Then
                        l(i) = New JetTok(JetTokKind.Word, "substr")
                    ElseIf fn AndAlso t.IsWord("left") Then
                        ' left(x, n) -> substr(x, 1, n)
                        l(i) = New JetTok(JetTokKind.Word, "substr")
                        Dim e As Integer = Closing(l, k), d As Integer = 0
                        For m = k To e
                            If l(m).IsOp("(") Then d += 1
                            If l(m).IsOp(")") Then d -= 1
                            If d = 1 AndAlso l(m).IsOp(",") Then
                                l.Insert(m + 1, New JetTok(JetTokKind.Op, " 1,"))
                                Exit For
                            End If
                        Next
                    ElseIf t.IsWord("select") Then
                        ' select [distinct] top n ... -> select [distinct] ... limit n
                        If k >= 0 AndAlso l(k).IsWord("distinct") Then k = NextTok(l, k)
                        ' Jet's TOP n also returns rows that tie with the nth row on the order by
                        ' columns, so it can return more than n rows. The limit n written here
                        ' stops at exactly n. The top n percent form is not recognised, so the
                        ' word percent stays in the column list.
                        If k >= 0 AndAlso l(k).IsWord("top") Then
                            m = NextTok(l, k)
                            Dim n As String = l(m).Text
                            l.RemoveRange(k, m - k + 1)
                            Dim d As Integer = 0
                            For m = i To l.Count
                                If m = l.Count Then Exit For
                                If l(m).IsOp("(") Then d += 1
                                If l(m).IsOp(")") Then
                                    d -= 1
                                    If d < 0 Then Exit For
                                End If
                            Next
                            l.Insert(m, New JetTok(JetTokKind.Word, " limit " & n & " "))
                        End If
                    ElseIf t.IsWord("in") Then
                        ' [source] in '<dir or file>' '<connect>': a text file or a worksheet
                        m = NextTok(l, k)
                        If k >= 0 AndAlso m >= 0 AndAlso l(k).Kind = JetTokKind.Str AndAlso l(m).Kind = JetTokKind.Str Then
                            Dim p As Integer = i - 1
                            While l(p).Kind = JetTokKind.Space
                                p -= 1
                            End While
                            Dim tn As String = cn.LoadExternal(l(p).Name, Unquote(l(k)), Unquote(l(m)))
                            st.TempTables.Add(tn)
                            l.RemoveRange(p, m - p + 1)
                            l.Insert(p, New JetTok(JetTokKind.Word, tn))
                            i = p
                        End If
                    End If
            End Select
            i += 1
        End While

        ' Whole statements
        Dim f As Integer = NextTok(l, -1)
        If f >= 0 AndAlso l(f).IsWord("create") Then
            k = NextTok(l, f)
            If k >= 0 AndAlso l(k).IsWord("table") Then CreateTable(l, k)
        ElseIf f >= 0 AndAlso l(f).IsWord("alter") Then
            If AlterAddPrimaryKey(cn, l, st) Then Return st
        ElseIf f >= 0 AndAlso l(f).IsWord("select") Then
            If SelectInto(cn, l, st) Then Return st
        End If
        st.Sql = Join(l)
        Return st
    End Function

    Private Shared Function IsTextType(ByVal w As String) As Boolean
        Select Case w.ToLowerInvariant()
            Case "varchar", "char", "nvarchar", "nchar", "text", "string", "character", "memo", "longtext", "longchar", "note", "ntext"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' create table: identity columns become SQLite autoincrement keys (numbered from 1, never
    ''' reused, as Jet numbers them); memo becomes text (memo would have numeric affinity and turn
    ''' '00123' into 123); text columns compare without case, as Jet does.
    ''' </summary>
    Private Shared Sub CreateTable(ByVal l As List(Of JetTok), ByVal tableTok As Integer)
        Dim o As Integer = tableTok
        While o < l.Count AndAlso Not l(o).IsOp("(")
            o += 1
        End While
        If o >= l.Count Then Exit Sub
        Dim e As Integer = Closing(l, o)
        ' the items of the list
        Dim items As New List(Of List(Of JetTok))
        Dim cur As New List(Of JetTok)
        Dim d As Integer = 0
        For m As Integer = o + 1 To e - 1
            If l(m).IsOp("(") Then d += 1
            If l(m).IsOp(")") Then d -= 1
            If d = 0 AndAlso l(m).IsOp(",") Then
                items.Add(cur)
                cur = New List(Of JetTok)
            Else
                cur.Add(l(m))
            End If
        Next
        items.Add(cur)

        Dim identity As String = Nothing
        Dim identityItem As List(Of JetTok) = Nothing
        Dim pkItem As List(Of JetTok) = Nothing
        Dim pkCols As New List(Of String)
        For Each it As List(Of JetTok) In items
            Dim a As Integer = NextTok(it, -1)
            If a < 0 Then Continue For
            If it(a).IsWord("constraint") OrElse it(a).IsWord("primary") Then
                Dim p As Integer = it.FindIndex(Function(x) x.IsWord("primary"))
                If p >= 0 Then
                    pkItem = it
                    For Each x As JetTok In it.Skip(it.FindIndex(Function(y) y.IsOp("(")))
                        If x.Kind = JetTokKind.Word OrElse x.Kind = JetTokKind.Quoted Then pkCols.Add(x.Name.ToLowerInvariant())
                    Next
                End If
                Continue For
            End If
            Dim ty As Integer = NextTok(it, a)
            If ty < 0 Then Continue For
            If it(ty).IsWord("identity") OrElse it(ty).IsWord("counter") OrElse it(ty).IsWord("autoincrement") Then
                it(ty) = New JetTok(JetTokKind.Word, "integer")
                identity = it(a).Name.ToLowerInvariant()
                identityItem = it
            ElseIf it(ty).Kind = JetTokKind.Word AndAlso IsTextType(it(ty).Text) Then
                If it(ty).IsWord("memo") OrElse it(ty).IsWord("longtext") OrElse it(ty).IsWord("longchar") OrElse it(ty).IsWord("note") Then
                    it(ty) = New JetTok(JetTokKind.Word, "text")
                End If
                Dim at As Integer = ty
                Dim nx As Integer = NextTok(it, ty)
                If nx >= 0 AndAlso it(nx).IsOp("(") Then at = Closing(it, nx)
                it.Insert(at + 1, New JetTok(JetTokKind.Word, " collate " & Collation))
            End If
        Next
        If identity IsNot Nothing AndAlso (pkItem Is Nothing OrElse (pkCols.Count = 1 AndAlso pkCols(0) = identity)) Then
            If pkItem IsNot Nothing Then items.Remove(pkItem)
            Dim ty As Integer = NextTok(identityItem, NextTok(identityItem, -1))
            identityItem.Insert(ty + 1, New JetTok(JetTokKind.Word, " primary key autoincrement"))
        End If

        Dim body As New List(Of JetTok)
        For Each it As List(Of JetTok) In items
            If body.Count > 0 Then body.Add(New JetTok(JetTokKind.Op, ","))
            body.AddRange(it)
        Next
        l.RemoveRange(o + 1, e - o - 1)
        l.InsertRange(o + 1, body)
    End Sub

    ''' <summary>
    ''' alter table t add constraint n primary key (cols): nothing to do when t already has that
    ''' key; otherwise a unique index named n stands for it (SQLite cannot add a key).
    ''' </summary>
    Private Shared Function AlterAddPrimaryKey(ByVal cn As JetSqliteConnection, ByVal l As List(Of JetTok), ByVal st As JetSqlStatement) As Boolean
        Dim w As List(Of JetTok) = l.FindAll(Function(x) x.Kind <> JetTokKind.Space)
        If w.Count < 9 OrElse Not (w(1).IsWord("table") AndAlso w(3).IsWord("add") AndAlso w(4).IsWord("constraint") _
                AndAlso w(6).IsWord("primary") AndAlso w(7).IsWord("key")) Then Return False
        Dim table As String = w(2).Name
        Dim cols As New List(Of String)
        For m As Integer = 8 To w.Count - 1
            If w(m).Kind = JetTokKind.Word OrElse w(m).Kind = JetTokKind.Quoted Then cols.Add(w(m).Name)
        Next
        Dim pk As New List(Of String)
        Using cmd As New SqliteCommand("pragma table_info(" & Quote(table) & ")", cn.Inner)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    If Convert.ToInt32(rd("pk")) > 0 Then pk.Add(CStr(rd("name")))
                End While
            End Using
        End Using
        If String.Join(",", pk.ToArray()).ToLowerInvariant() = String.Join(",", cols.ToArray()).ToLowerInvariant() Then
            ' Jet refuses to add a primary key to a table that already has one. This stub accepts
            ' the statement and does nothing when the existing key has the same columns.
            st.Sql = "select 0 where 0"
        Else
            st.Sql = String.Format("create unique index [{0}] on [{1}] ({2})", w(5).Name, table, "[" & String.Join("],[", cols.ToArray()) & "]")
        End If
        Return True
    End Function

    ''' <summary>
    ''' select ... into new from old: new gets the declaration of old (its column types) when the
    ''' select takes all of a single table's columns, else the types of the selected values.
    ''' </summary>
    Private Shared Function SelectInto(ByVal cn As JetSqliteConnection, ByVal l As List(Of JetTok), ByVal st As JetSqlStatement) As Boolean
        Dim d As Integer = 0, into As Integer = -1
        For m As Integer = 0 To l.Count - 1
            If l(m).IsOp("(") Then d += 1
            If l(m).IsOp(")") Then d -= 1
            If d = 0 AndAlso l(m).IsWord("into") Then
                into = m
                Exit For
            End If
        Next
        If into < 0 Then Return False
        Dim nt As Integer = NextTok(l, into)
        Dim target As String = l(nt).Name
        l.RemoveRange(into, nt - into + 1)
        Dim w As List(Of JetTok) = l.FindAll(Function(x) x.Kind <> JetTokKind.Space)
        Dim sel As String = Join(l)
        If w.Count >= 4 AndAlso w(1).IsOp("*") AndAlso w(2).IsWord("from") Then
            Dim src As String = w(3).Name
            Dim ddl As String = Nothing
            Using cmd As New SqliteCommand("select sql from sqlite_master where type='table' and name=" & Quote(src), cn.Inner)
                ddl = TryCast(cmd.ExecuteScalar(), String)
            End Using
            If ddl IsNot Nothing Then
                Dim dt As List(Of JetTok) = Tokenize(ddl)
                Dim tt As Integer = NextTok(dt, NextTok(dt, NextTok(dt, -1)))
                dt(tt) = New JetTok(JetTokKind.Quoted, "[" & target & "]")
                ' Copying the source table's declaration also copies its primary key, its
                ' autoincrement and its constraints. Jet's select into creates the new table
                ' without the source's primary key.
                st.Before.Add(Join(dt))
                st.Sql = String.Format("insert into [{0}] {1}", target, sel)
                Return True
            End If
        End If
        st.Sql = String.Format("create table [{0}] as {1}", target, sel)
        Return True
    End Function

End Class

''' <summary>
''' Text compared as Jet compares it: without regard to case (the collation of every text column).
''' </summary>
<SqliteFunction(Name:=JetSql.Collation, FuncType:=FunctionType.Collation)>
Public Class JetSqliteTextCollation
    Inherits SqliteFunction
    Public Overrides Function Compare(ByVal param1 As String, ByVal param2 As String) As Integer
        Return String.Compare(param1, param2, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase)
    End Function
End Class

''' <summary>
''' Jet's UCase: every letter, accented ones too (SQLite's upper() changes ASCII letters only).
''' </summary>
<SqliteFunction(Name:="ucase", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetSqliteUCase
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If TypeOf args(0) Is String Then Return CStr(args(0)).ToUpperInvariant()
        Return args(0)
    End Function
End Class

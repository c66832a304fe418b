' Stand-in for the Jet/ACE OLE DB engine, part 3: its text driver (delimited files described by the
' schema.ini beside them) and its Excel driver (worksheets, read here with ExcelDataReader). A file
' or worksheet is read into a SQLite table, which the SQL then reads.

Friend Class JetSqliteSources

    ''' <summary>
    ''' Every text file of dir that schema.ini describes, and the .csv/.txt files, each as a table
    ''' named after the file ([name.csv]).
    ''' </summary>
    Public Shared Sub LoadTextDirectory(ByVal cn As SqliteConnection, ByVal dir As String, ByVal hdr As Boolean)
        Dim names As New List(Of String)(ReadSchemaIni(dir).Keys)
        For Each f As String In Directory.GetFiles(dir)
            Dim ext As String = Path.GetExtension(f).ToLowerInvariant()
            If (ext = ".csv" OrElse ext = ".txt") AndAlso Not names.Exists(Function(x) String.Equals(x, Path.GetFileName(f), StringComparison.OrdinalIgnoreCase)) Then
                names.Add(Path.GetFileName(f))
            End If
        Next
        For Each n As String In names
            If File.Exists(Path.Combine(dir, n)) Then LoadTextFile(cn, "[" & n & "]", dir, n, hdr)
        Next
    End Sub

    ''' <summary>The sections of dir\schema.ini: file name -> its keys.</summary>
    Private Shared Function ReadSchemaIni(ByVal dir As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim d As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim f As String = Path.Combine(dir, "schema.ini")
        If Not File.Exists(f) Then Return d
        Dim cur As Dictionary(Of String, String) = Nothing
        For Each line As String In File.ReadAllLines(f, Encoding.Default)
            Dim s As String = line.Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                cur = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                d(s.Substring(1, s.Length - 2)) = cur
            ElseIf cur IsNot Nothing AndAlso s.Contains("=") Then
                cur(s.Substring(0, s.IndexOf("="c)).Trim()) = s.Substring(s.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return d
    End Function

    ''' <summary>
    ''' One delimited file as the table tableName. schema.ini gives Format=Delimited(x),
    ''' TabDelimited or CSVDelimited (the default), ColNameHeader and CharacterSet (ANSI by default).
    ''' </summary>
    Public Shared Sub LoadTextFile(ByVal cn As SqliteConnection, ByVal tableName As String, ByVal dir As String, ByVal fileName As String, ByVal hdr As Boolean)
        Dim ini As Dictionary(Of String, String) = Nothing
        ReadSchemaIni(dir).TryGetValue(fileName, ini)
        If ini Is Nothing Then ini = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sep As Char = ","c
        Dim fmt As String = Nothing
        If ini.TryGetValue("Format", fmt) Then
            If fmt.StartsWith("TabDelimited", StringComparison.OrdinalIgnoreCase) Then
                sep = ControlChars.Tab
            ElseIf fmt.StartsWith("Delimited(", StringComparison.OrdinalIgnoreCase) AndAlso fmt.Length > 10 Then
                sep = fmt(10)
            End If
        End If
        Dim v As String = Nothing
        If ini.TryGetValue("ColNameHeader", v) Then hdr = v.Equals("True", StringComparison.OrdinalIgnoreCase)
        ' Here, CharacterSet=ANSI, or no CharacterSet at all, always gives code page 1252,
        ' whatever the machine. Jet's ANSI setting uses the system's ANSI code page instead.
        Dim enc As Encoding = Encoding.GetEncoding(1252)
        If ini.TryGetValue("CharacterSet", v) Then
            If v.Equals("OEM", StringComparison.OrdinalIgnoreCase) Then
                enc = Encoding.GetEncoding(850)
            ElseIf v.Equals("UNICODE", StringComparison.OrdinalIgnoreCase) Then
                enc = Encoding.Unicode
            ElseIf v.Equals("UTF-8", StringComparison.OrdinalIgnoreCase) OrElse v = "65001" Then
                enc = Encoding.UTF8
            ElseIf IsNumeric(v) Then
                enc = Encoding.GetEncoding(CInt(v))
            End If
        End If

        Dim rows As New List(Of Object())
        Using rd As New StreamReader(Path.Combine(dir, fileName), enc, True)
            Dim rec As List(Of String) = ReadRecord(rd, sep)
            While rec IsNot Nothing
                If Not (rec.Count = 1 AndAlso rec(0).Length = 0) Then rows.Add(rec.Cast(Of Object).ToArray())
                rec = ReadRecord(rd, sep)
            End While
        End Using
        Dim cols As New List(Of String)
        If hdr AndAlso rows.Count > 0 Then
            For Each o As Object In rows(0)
                cols.Add(CStr(o))
            Next
            rows.RemoveAt(0)
        End If
        For Each r As Object() In rows
            While cols.Count < r.Length
                cols.Add(String.Empty)
            End While
        Next
        ' Empty fields are nulls; each column gets the type all its values have.
        Dim types(cols.Count - 1) As String
        ' Types are guessed here from every row, using the current culture. Jet's text driver
        ' behaves differently: it scans only the first MaxScanRows rows (25 by default) and
        ' honours the schema.ini keys Col1=…, DecimalSymbol and DateTimeFormat. This stub reads
        ' none of those keys.
        For c As Integer = 0 To cols.Count - 1
            types(c) = GuessTextType(rows, c)
        Next
        For Each r As Object() In rows
            For c As Integer = 0 To r.Length - 1
                r(c) = ConvertText(CStr(r(c)), types(c))
            Next
        Next
        CreateAndFill(cn, tableName, cols, types, rows)
    End Sub

    ''' <summary>One record: fields split on sep, "quoted" fields may hold sep, "" and new lines.</summary>
    Private Shared Function ReadRecord(ByVal rd As TextReader, ByVal sep As Char) As List(Of String)
        If rd.Peek() < 0 Then Return Nothing
        Dim l As New List(Of String)
        Dim sb As New StringBuilder
        Dim q As Boolean = False
        Dim c As Integer
        Do
            c = rd.Read()
            If c < 0 Then Exit Do
            Dim ch As Char = ChrW(c)
            If q Then
                If ch = """"c Then
                    If rd.Peek() = AscW(""""c) Then
                        rd.Read()
                        sb.Append(""""c)
                    Else
                        q = False
                    End If
                Else
                    sb.Append(ch)
                End If
            ElseIf ch = """"c Then
                q = True
            ElseIf ch = sep Then
                l.Add(sb.ToString())
                sb.Length = 0
            ElseIf ch = ControlChars.Cr Then
                If rd.Peek() = 10 Then rd.Read()
                Exit Do
            ElseIf ch = ControlChars.Lf Then
                Exit Do
            Else
                sb.Append(ch)
            End If
        Loop
        l.Add(sb.ToString())
        Return l
    End Function

    ''' <summary>
    ''' int, double or datetime when every non-empty value reads as one (in the current culture);
    ''' text otherwise, and always when a number starts with 0 (postal codes such as 01000 stay
    ''' text).
    ''' </summary>
    Private Shared Function GuessTextType(ByVal rows As List(Of Object()), ByVal c As Integer) As String
        Dim cu As CultureInfo = CultureInfo.CurrentCulture
        Dim isInt, isDbl, isDate, any As Boolean
        isInt = True : isDbl = True : isDate = True
        Dim i As Integer, d As Double, dt As DateTime
        For Each r As Object() In rows
            If c >= r.Length Then Continue For
            Dim s As String = CStr(r(c))
            If String.IsNullOrEmpty(s) Then Continue For
            any = True
            If s.Length > 1 AndAlso s(0) = "0"c AndAlso Char.IsDigit(s(1)) Then
                isInt = False : isDbl = False
            End If
            If isInt AndAlso Not Integer.TryParse(s, NumberStyles.AllowLeadingSign, cu, i) Then isInt = False
            If isDbl AndAlso Not Double.TryParse(s, NumberStyles.Float, cu, d) Then isDbl = False
            If isDate AndAlso Not DateTime.TryParse(s, cu, DateTimeStyles.None, dt) Then isDate = False
            If Not (isInt OrElse isDbl OrElse isDate) Then Exit For
        Next
        If Not any Then Return "text"
        If isInt Then Return "int"
        If isDbl Then Return "double"
        If isDate Then Return "datetime"
        Return "text"
    End Function

    Private Shared Function ConvertText(ByVal s As String, ByVal type As String) As Object
        If String.IsNullOrEmpty(s) Then Return DBNull.Value
        Dim cu As CultureInfo = CultureInfo.CurrentCulture
        Select Case type
            Case "int"
                Return Integer.Parse(s, NumberStyles.AllowLeadingSign, cu)
            Case "double"
                Return Double.Parse(s, NumberStyles.Float, cu)
            Case "datetime"
                Return DateTime.Parse(s, cu)
        End Select
        Return s
    End Function

    ''' <summary>
    ''' The worksheets of a workbook: each as the table [name$], or only sheet as tableName.
    ''' Cells keep their types (number: double, date: datetime, boolean); a column whose cells
    ''' have different types reads as text.
    ''' </summary>
    Public Shared Sub LoadWorkbook(ByVal cn As SqliteConnection, ByVal file As String, ByVal hdr As Boolean, ByVal sheet As String, ByVal tableName As String)
        Dim found As Boolean = False
        Using st As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using rd As IExcelDataReader = ExcelReaderFactory.CreateReader(st)
                Do
                    If sheet Is Nothing OrElse String.Equals(rd.Name, sheet, StringComparison.OrdinalIgnoreCase) Then
                        found = True
                        Dim rows As New List(Of Object())
                        While rd.Read()
                            Dim r(rd.FieldCount - 1) As Object
                            For c As Integer = 0 To rd.FieldCount - 1
                                r(c) = rd.GetValue(c)
                                If r(c) Is Nothing OrElse (TypeOf r(c) Is String AndAlso CStr(r(c)).Length = 0) Then r(c) = DBNull.Value
                            Next
                            rows.Add(r)
                        End While
                        Dim cols As New List(Of String)
                        If hdr AndAlso rows.Count > 0 Then
                            For Each o As Object In rows(0)
                                cols.Add(If(IsDBNull(o), String.Empty, Convert.ToString(o, CultureInfo.CurrentCulture)))
                            Next
                            rows.RemoveAt(0)
                        End If
                        For Each r As Object() In rows
                            While cols.Count < r.Length
                                cols.Add(String.Empty)
                            End While
                        Next
                        Dim types(cols.Count - 1) As String
                        For c As Integer = 0 To cols.Count - 1
                            Dim t As Type = Nothing
                            Dim mixed As Boolean = False
                            For Each r As Object() In rows
                                If c < r.Length AndAlso Not IsDBNull(r(c)) Then
                                    If t Is Nothing Then
                                        t = r(c).GetType()
                                    ElseIf t IsNot r(c).GetType() Then
                                        mixed = True
                                    End If
                                End If
                            Next
                            ' A column whose cells have more than one type becomes text for every
                            ' cell, judged over all rows. Jet's Excel driver does otherwise: it
                            ' gives the column the type held by most of the first TypeGuessRows
                            ' rows (8 by default) and returns null for cells of any other type,
                            ' unless IMEX=1 is set.
                            If mixed OrElse t Is Nothing OrElse t Is GetType(String) Then
                                types(c) = "text"
                                For Each r As Object() In rows
                                    If c < r.Length AndAlso Not IsDBNull(r(c)) Then r(c) = Convert.ToString(r(c), CultureInfo.CurrentCulture)
                                Next
                            ElseIf t Is GetType(DateTime) Then
                                types(c) = "datetime"
                            ElseIf t Is GetType(Boolean) Then
                                types(c) = "bit"
                            Else
                                ' read as a source of an insert, a whole number goes into a text column
                                ' as Jet writes it (42, not 42.0): numeric affinity keeps it an integer
                                types(c) = If(tableName Is Nothing, "double", "numeric")
                            End If
                        Next
                        CreateAndFill(cn, If(tableName, "[" & rd.Name & "$]"), cols, types, rows)
                    End If
                Loop While rd.NextResult()
            End Using
        End Using
        If Not found Then
            Throw New JetSqliteException("3011", String.Format("Le moteur de base de données n'a pas pu trouver l'objet '{0}$'.", sheet), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Creates the table (columns without a name are called F1, F2... by position, as Jet names
    ''' them) and inserts the rows.
    ''' </summary>
    Private Shared Sub CreateAndFill(ByVal cn As SqliteConnection, ByVal tableName As String, ByVal cols As List(Of String), ByVal types As String(), ByVal rows As List(Of Object()))
        Dim sb As New StringBuilder
        Dim ins As New StringBuilder
        If cols.Count = 0 Then
            cols.Add(String.Empty)
            types = New String() {"text"}
        End If
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For c As Integer = 0 To cols.Count - 1
            Dim n As String = cols(c).Trim()
            If n.Length = 0 OrElse seen.Contains(n) Then n = "F" & (c + 1)
            seen.Add(n)
            If c > 0 Then
                sb.Append(", ")
                ins.Append(", ")
            End If
            sb.AppendFormat("[{0}] {1}", n, types(c))
            If types(c) = "text" Then sb.Append(" collate " & JetSql.Collation)
            ins.AppendFormat("@p{0}", c)
        Next
        Using cmd As New SqliteCommand("drop table if exists " & tableName, cn)
            cmd.ExecuteNonQuery()
            cmd.CommandText = String.Format("create table {0} ({1})", tableName, sb)
            cmd.ExecuteNonQuery()
            cmd.CommandText = String.Format("insert into {0} values ({1})", tableName, ins)
            For c As Integer = 0 To cols.Count - 1
                cmd.Parameters.Add(New SqliteParameter("p" & c))
            Next
            ' one savepoint: a transaction of its own, or a part of the connection's
            Using sp As New SqliteCommand("savepoint jet_load", cn)
                sp.ExecuteNonQuery()
                For Each r As Object() In rows
                    For c As Integer = 0 To cols.Count - 1
                        cmd.Parameters(c).Value = If(c < r.Length, r(c), DBNull.Value)
                    Next
                    cmd.ExecuteNonQuery()
                Next
                sp.CommandText = "release jet_load"
                sp.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class

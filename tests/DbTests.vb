''' <summary>
''' trig's database connections (TDbOleDbJetConnection, TDbOleDbConnection, TDbOleDbExcelReader),
''' with the Jet/ACE stand-in of stubs/ behind them (registered in App.config).
''' </summary>
<TestFixture>
Public Class DbTests

    ''' <summary>
    ''' Per-test temporary folder that holds the project file, the text files and the workbook;
    ''' TearDown deletes it with everything inside.
    ''' </summary>
    Private m_dir As String
    Private m_db As String

    <SetUp>
    Public Sub SetUp()
        m_dir = DossierTemporaire("dbtests_")
        m_db = Path.Combine(m_dir, "projet.dbl")
        ' an empty file is an empty database
        File.Create(m_db).Close()
    End Sub

    <TearDown>
    Public Sub TearDown()
        ' The recursive delete needs every file in the folder released, so each test disposes or
        ' closes the connections and readers it opened before returning.
        Directory.Delete(m_dir, True)
    End Sub

    ''' <summary>A file table made by the program's DDL (DblDbJet.CreateTable): id, CP, date, memo, int.</summary>
    Private Function OpenWithTable() As DblDb
        Dim db As DblDb = DblDbJet.Open(DblDbConnectInfo.CreateFromFile(m_db))
        ' The table gets an id column besides the four fields, and later queries select rows by it
        ' ("where id = 1"), so rows are numbered from 1 in insert order.
        db.CreateTableWithId("dbl_f1", New DblDbFieldDef() {
            New DblDbFieldDef("c1", 10), New DblDbFieldDef("c2", TypeCode.DateTime),
            New DblDbFieldDef("c3", 0), New DblDbFieldDef("c4", TypeCode.Int32)})
        Return db
    End Function

    Private Sub WriteCsv()
        ' The CP values carry leading zeros and the header row gives the column names; the text is
        ' written in code page 1252.
        File.WriteAllText(Path.Combine(m_dir, "clients.csv"), "CP;Nom;Ville" & vbCrLf & "01000;dupont;Bourg" & vbCrLf & "75001;Martin;Paris" & vbCrLf, Encoding.GetEncoding(1252))
        ' Declares the semicolon as the delimiter for clients.csv, so each line splits into the
        ' three columns of the header.
        File.WriteAllText(Path.Combine(m_dir, "schema.ini"), "[clients.csv]" & vbCrLf & "Format=Delimited(;)")
    End Sub

    <Test>
    Public Sub InsertWithParameters_ReadsBackDatesLeadingZerosAndTextWithoutCase()
        Using db As DblDb = OpenWithTable()
            Dim cn As TDbConnection = db.Connection
            ' OleDb binds parameters by position rather than by name, so the loop below must add
            ' them in the order of the placeholders; the dictionary is only filled and then read
            ' in the order it was written.
            Dim cmd As TDbCommand = cn.CreateCommand("insert into dbl_f1 (c1,c2,c3,c4) values (@c1,@c2,@c3,@c4)")
            ' c1 and c3 get strings with leading zeros, to check that they come back as text and
            ' not as numbers.
            Dim values As New Dictionary(Of String, Object) From {{"c1", "00123"}, {"c2", New Date(2020, 1, 2, 3, 4, 5)}, {"c3", "00456"}, {"c4", 7}}
            For Each kv In values
                Dim prm As DbParameter = cn.CreateParameter(kv.Key)
                prm.Value = kv.Value
                cmd.Parameters.Add(prm)
            Next
            cmd.ExecuteNonQuery()
            ' Second row (id 2) goes through the program's command builder instead of parameters;
            ' c4 stays unset and c3 holds a pipe character.
            Dim ucmd As New SqlUpdateCommand()
            ucmd.Target = "dbl_f1"
            ucmd("c1") = "JEAN"
            ucmd("c2") = New Date(2021, 12, 31)
            ucmd("c3") = "a|b"
            cn.ExecuteInsertCommand(ucmd)

            Dim r As TDataRecord = cn.ExecuteRecord("select * from dbl_f1 where id = 1")
            Assert.That(r.GetString("c1"), [Is].EqualTo("00123"))
            Assert.That(r.GetDateTime("c2"), [Is].EqualTo(New Date(2020, 1, 2, 3, 4, 5)))
            Assert.That(r.GetString("c3"), [Is].EqualTo("00456"))
            Assert.That(r.GetInteger("c4"), [Is].EqualTo(7))
            ' The lowercase literal matches the uppercase value stored, so text comparison ignores
            ' case; the date literal is written month first, between # signs.
            Assert.That(cn.ExecuteScalarString("select c3 from dbl_f1 where c1 = ""jean"" and c2 = #12/31/2021 00:00:00#"), [Is].EqualTo("a|b"))
            ' Only the first row's 2020-01-02 is before 2021-06-01; the second row's 2021-12-31 is
            ' not, so the count is 1.
            Assert.That(cn.ExecuteScalarInteger("select count(*) from dbl_f1 where c2 < #06/01/2021#"), [Is].EqualTo(1))
        End Using
    End Sub

    <Test>
    Public Sub Transaction_RolledBack_LeavesNothing()
        Using db As DblDb = OpenWithTable()
            Dim cn As TDbConnection = db.Connection
            Dim tx As TDbTransaction = cn.BeginTransaction()
            tx.ExecuteNonQuery("insert into dbl_f1 (c1) values (""x"")")
            ' The same connection sees its own uncommitted insert before the rollback.
            Assert.That(cn.ExecuteScalarInteger("select count(*) from dbl_f1"), [Is].EqualTo(1))
            tx.Rollback()
            Assert.That(cn.IsInTransaction, [Is].False)
            Assert.That(cn.ExecuteScalarInteger("select count(*) from dbl_f1"), [Is].EqualTo(0))
        End Using
    End Sub

    <Test>
    Public Sub Identity_AfterInsert_IsNeverReused()
        Using db As DblDb = OpenWithTable()
            Dim cn As TDbConnection = db.Connection
            cn.ExecuteNonQuery("insert into dbl_f1 (c1) values (""a"")")
            cn.ExecuteNonQuery("insert into dbl_f1 (c1) values (""b"")")
            ' @@IDENTITY returns the last id this connection generated: the second insert got 2.
            Assert.That(cn.ExecuteScalarInteger("select @@IDENTITY"), [Is].EqualTo(2))
            cn.ExecuteNonQuery("delete from dbl_f1 where id = 2")
            cn.ExecuteNonQuery("insert into dbl_f1 (c1) values (""c"")")
            ' After row 2 is deleted, the next insert gets 3, not 2 again.
            Assert.That(cn.ExecuteScalarInteger("select @@IDENTITY"), [Is].EqualTo(3))
        End Using
    End Sub

    ''' <summary>
    ''' Statements the program sends as Jet wrote them: top 1 (undo), select into + primary key
    ''' (DblProjet.DupliquerFichier), \ and mod (DblField), len/ucase/left/mid (dblnormepostale).
    ''' </summary>
    <Test>
    Public Sub JetStatements_RunAsJetMeansThem()
        Using db As DblDb = OpenWithTable()
            Dim cn As TDbConnection = db.Connection
            cn.ExecuteNonQuery("insert into dbl_f1 (c1,c4) values (""75001"",6)")
            cn.ExecuteNonQuery("insert into dbl_f1 (c1,c4) values (""1300"",5)")
            ' With rows ordered by id descending, top 1 is the second row, whose c4 is 5.
            Assert.That(cn.ExecuteScalarInteger("select top 1 c4 from dbl_f1 order by id desc"), [Is].EqualTo(5))
            ' Row 1 ("75001", 6) fails len < 5; row 2 ("1300", 5) passes it, and 5 \ 4 = 1, 1 mod
            ' 2 = 1, so the count is 1.
            Assert.That(cn.ExecuteScalarInteger("select count(*) from dbl_f1 where (len(c1) < 5) and (((c4 \ 4) mod 2) = 1)"), [Is].EqualTo(1))
            ' For "75001", ucase gives "75001", left(,2) gives "75" and mid(,3,1) gives "0"; &
            ' joins them into "75001750".
            Assert.That(cn.ExecuteScalarString("select ucase(c1) & left(c1, 2) & mid(c1, 3, 1) from dbl_f1 where id = 1"), [Is].EqualTo("75001750"))
            ' The copy gets the rows; the next statement then gives it a primary key on id, and a
            ' sum of 6 + 5 = 11 shows both rows arrived.
            cn.ExecuteNonQuery("select * into dbl_f2 from dbl_f1")
            cn.ExecuteNonQuery("alter table dbl_f2 add constraint dbl_f2_pk primary key (id)")
            Assert.That(cn.ExecuteScalarInteger("select sum(c4) from dbl_f2"), [Is].EqualTo(11))
        End Using
    End Sub

    <Test>
    Public Sub TextFile_WithSchemaIni_ReadThroughOleDbConnection()
        WriteCsv()
        ' The data source is the folder itself, and each file in it is a table named in brackets;
        ' HDR=YES takes the first line as column names.
        Dim cn As TDbOleDbConnection = TDbOleDbConnection.OpenOleDbConnection("Microsoft.Jet.OLEDB.4.0",
            String.Format("Data Source={0};Extended Properties='text;HDR=YES;'", m_dir), SqlFormatter.Jet)
        Try
            ' The always-false condition returns no rows but still returns the columns, so only
            ' the header is checked.
            Dim t As TDataTable = cn.ExecuteDataTable("select * from [clients.csv] where 0=1")
            Assert.That(t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), [Is].EqualTo({"CP", "Nom", "Ville"}))
            Assert.That(cn.ExecuteScalarInteger("select count(*) from [clients.csv]"), [Is].EqualTo(2))
            Dim r As TDataRecord = cn.ExecuteReader("select * from [clients.csv]").ReadSingleRecord(True)
            ' The leading zero and the lowercase letters read back unchanged.
            Assert.That(r.GetString("CP"), [Is].EqualTo("01000"))
            Assert.That(r.GetString("Nom"), [Is].EqualTo("dupont"))
        Finally
            ' Closing in Finally releases the folder even when an assertion fails.
            cn.Close()
        End Try
    End Sub

    ''' <summary>The import of DblDbJet.LoadTable from a text file.</summary>
    <Test>
    Public Sub JetImport_InsertSelectFromTextFile()
        WriteCsv()
        Using db As DblDb = OpenWithTable()
            ' The IN clause reads the csv from the folder inside the project's own connection; the
            ' where clause drops lines where both columns are empty. The return value is the
            ' number of rows inserted.
            Dim n As Integer = db.Connection.ExecuteNonQuery(String.Format(
                "insert into dbl_f1 (c1,c3) select [CP],[Nom] from [clients.csv] in '{0}' 'text;HDR=YES' where ([CP] is not null) or ([Nom] is not null)", m_dir))
            Assert.That(n, [Is].EqualTo(2))
            ' The uppercase literal matches the lowercase value imported, so this lookup also
            ' ignores case.
            Assert.That(db.Connection.ExecuteScalarString("select c1 from dbl_f1 where c3 = ""DUPONT"""), [Is].EqualTo("01000"))
        End Using
    End Sub

    <Test>
    Public Sub Worksheet_ReadThroughExcelReader()
        Dim xlsx As String = Path.Combine(m_dir, "clients.xlsx")
        ' A header row and three data rows, the second of them fully empty.
        WriteWorkbook(xlsx, {"Clients", "Vide"}, {{"CP", "Nom"}, {"01000", "Dupont"}, {Nothing, Nothing}, {"75001", "Martin"}})
        Using rd As New TDbOleDbExcelReader(xlsx, True, String.Empty)
            Assert.That(rd.GetWorksheetsNames(), [Is].EqualTo({"Clients", "Vide"}))
            rd.OpenWorksheet("Clients")
            Assert.That(rd.ReadTableStructure().Columns(1).ColumnName, [Is].EqualTo("Nom"))
            ' The count includes the empty row, yet reading skips it: the second read returns the
            ' last row, and a third returns Nothing.
            Assert.That(rd.CountRecords(), [Is].EqualTo(3))
            Dim r As TDataRecord = rd.ReadNextRecord(True)
            Assert.That(r.GetString("CP"), [Is].EqualTo("01000"))
            ' An unknown column name gives -1 rather than an exception.
            Assert.That(r.GetOrdinal("Absent"), [Is].EqualTo(-1))
            Assert.That(rd.ReadNextRecord(True).GetString("Nom"), [Is].EqualTo("Martin"))
            Assert.That(rd.ReadNextRecord(True), [Is].Null)
        End Using
    End Sub

    <Test>
    Public Sub ExclusiveOpen_KeepsOthersOut()
        Dim cn As TDbConnection = TDbOleDbJetConnection.OpenOleDbJetConnection(m_db, True)
        ' While the exclusive connection is open, a shared open of the same file fails.
        Dim ex As DbException = Assert.Catch(Of DbException)(Sub() TDbOleDbJetConnection.OpenOleDbJetConnection(m_db, False))
        ' CObj makes the Errors access late-bound, since DbException itself has no Errors
        ' collection; only the SQLState of the first error is checked.
        Assert.That(CObj(ex).Errors(0).SQLState, [Is].EqualTo("3356"))
        cn.Dispose()
        ' Once the exclusive connection is disposed, a read-only open succeeds.
        TDbOleDbJetConnection.OpenOleDbJetConnection(m_db, TDbOleDbJetConnection.JetOpenMode.ReadOnly).Dispose()
    End Sub

    <Test>
    Public Sub ClosingAfterQueries_ReleasesTheFileAtOnce()
        Dim db As DblDb = OpenWithTable()
        Assert.That(db.Connection.ExecuteDataTable("select * from [dbl_f1]").Rows.Count, [Is].EqualTo(0))
        ' a query that fails while it runs (integer overflow) leaves no statement behind either
        Assert.Catch(Of DbException)(Sub() db.Connection.ExecuteDataTable("select abs(-9223372036854775807 - 1) as [x]"))
        db.Connection.Close()
        ' The exclusive open succeeds while db is still undisposed, so Close alone must have
        ' released the file; the Dispose after it must not throw.
        DblDbJet.Open(DblDbConnectInfo.CreateFromFile(m_db)).Dispose()
        db.Dispose()
    End Sub

    <Test>
    Public Sub ExclusiveOpen_OfAProjectHeldOpenElsewhere_GivesDblDbOpenExclusiveException()
        Dim ci As DblDbConnectInfo = DblDbConnectInfo.CreateFromFile(m_db)
        Dim db As DblDb = DblDbJet.Open(ci)
        ' The first DblDb still holds the file, so a second open is refused with the program's own
        ' exception.
        Assert.Throws(Of DblDbOpenExclusiveException)(Sub() DblDbJet.Open(ci))
        db.Dispose()
        ' as Jet, an exclusive open fails while anyone has the file open, even shared
        Dim cn As TDbConnection = TDbOleDbJetConnection.OpenOleDbJetConnection(m_db, False)
        Assert.Throws(Of DblDbOpenExclusiveException)(Sub() DblDbJet.Open(ci))
        cn.Dispose()
        DblDbJet.Open(ci).Dispose()
    End Sub

    ''' <summary>A workbook (.xlsx) whose first sheet holds rows (first row: names), the others nothing.</summary>
    Private Shared Sub WriteWorkbook(ByVal file As String, ByVal sheets As String(), ByVal rows As String(,))
        ' Builds a minimal workbook package: content types, root relationships, workbook, workbook
        ' relationships and one sheet part per name; disposing the archive closes the file stream.
        Using z As New ZipArchive(New FileStream(file, FileMode.Create), ZipArchiveMode.Create)
            ' Writes each entry as UTF-8 without a byte order mark.
            Dim put = Sub(name As String, text As String)
                          Using w As New StreamWriter(z.CreateEntry(name).Open(), New UTF8Encoding(False))
                              w.Write(text)
                          End Using
                      End Sub
            Dim ct As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>")
            Dim wb As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets>")
            Dim rels As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">")
            ' Sheet numbers start at 1 and tie together the sheet id, the relationship id rId{s}
            ' and the part sheet{s}.xml.
            For s As Integer = 1 To sheets.Length
                ct.AppendFormat("<Override PartName=""/xl/worksheets/sheet{0}.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>", s)
                wb.AppendFormat("<sheet name=""{0}"" sheetId=""{1}"" r:id=""rId{1}""/>", sheets(s - 1), s)
                rels.AppendFormat("<Relationship Id=""rId{0}"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet{0}.xml""/>", s)
                Dim sd As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
                ' Only the first sheet gets rows; the others keep an empty sheetData.
                If s = 1 Then
                    For r As Integer = 0 To rows.GetLength(0) - 1
                        sd.AppendFormat("<row r=""{0}"">", r + 1)
                        For c As Integer = 0 To rows.GetLength(1) - 1
                            ' ChrW(65 + c) turns column index 0 into "A" and 1 into "B". Nothing
                            ' cells are skipped, so an all-Nothing row is written as an empty row
                            ' element. Inline strings keep values such as "01000" as text.
                            If rows(r, c) IsNot Nothing Then sd.AppendFormat("<c r=""{0}{1}"" t=""inlineStr""><is><t>{2}</t></is></c>", ChrW(65 + c), r + 1, rows(r, c))
                        Next
                        sd.Append("</row>")
                    Next
                End If
                sd.Append("</sheetData></worksheet>")
                put(String.Format("xl/worksheets/sheet{0}.xml", s), sd.ToString())
            Next
            ' These three parts are written after the loop, because each holds an entry for every
            ' sheet.
            put("[Content_Types].xml", ct.Append("</Types>").ToString())
            put("_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
            put("xl/workbook.xml", wb.Append("</sheets></workbook>").ToString())
            put("xl/_rels/workbook.xml.rels", rels.Append("</Relationships>").ToString())
        End Using
    End Sub

End Class

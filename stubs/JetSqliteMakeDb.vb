' Stand-in for the Jet/ACE OLE DB engine, part 4: where Jet would start from an empty .mdb, a new
' empty SQLite file, filled by running Jet SQL text through the stand-in (the build makes the
' template database dbldb this way).

Public Class JetSqliteMakeDb

    Public Shared Sub MakeDb(ByVal target As String, ByVal sqlFiles As String())
        If File.Exists(target) Then File.Delete(target)
        File.Create(target).Close()
        Using cn As DbConnection = JetSqliteFactory.Instance.CreateConnection()
            cn.ConnectionString = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Mode=Share Exclusive", target)
            cn.Open()
            Using tx As DbTransaction = cn.BeginTransaction()
                For Each f As String In sqlFiles
                    For Each s As String In Statements(File.ReadAllText(f, Encoding.UTF8))
                        Using cmd As DbCommand = cn.CreateCommand()
                            cmd.Transaction = tx
                            cmd.CommandText = s
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                Next
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>The statements of the text: split at each ';' outside strings, comments dropped.</summary>
    Public Shared Function Statements(ByVal text As String) As List(Of String)
        Dim sb As New StringBuilder
        For Each line As String In text.Split(New Char() {ControlChars.Lf})
            If Not line.TrimStart().StartsWith("--") Then sb.Append(line).Append(ControlChars.Lf)
        Next
        Dim l As New List(Of String)
        Dim cur As New StringBuilder
        For Each t As JetTok In JetSql.Tokenize(sb.ToString())
            If t.IsOp(";") Then
                If cur.ToString().Trim().Length > 0 Then l.Add(cur.ToString().Trim())
                cur.Length = 0
            Else
                cur.Append(t.Text)
            End If
        Next
        If cur.ToString().Trim().Length > 0 Then l.Add(cur.ToString().Trim())
        Return l
    End Function

End Class

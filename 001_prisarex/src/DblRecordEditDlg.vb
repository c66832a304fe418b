''' <summary> Modification d'un enregistrement d'un fichier, champ par champ. </summary>
Public Class DblRecordEditDlg

    Private m_file As DblDatafile
    Private m_row As TDataRow
    Private m_fields As New List(Of DblField)
    Private m_tbs As New List(Of trig.windows.TTextbox)
    Private m_init As New List(Of String)
    Private m_changed As Boolean

    ''' <summary>
    ''' The column of the row that holds the record's id in the file: id, or id_ref when the row
    ''' shows a record of another file (the reference file of the review grid).
    ''' </summary>
    Public Property DblRecordIdColumn As String = "id"

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Affiche les champs du fichier présents dans la ligne. A la validation, les valeurs
    ''' modifiées sont reportées dans la ligne et enregistrées dans la table du fichier. Renvoie True
    ''' si l'enregistrement a changé (la ligne reste à accepter par l'appelant).
    ''' </summary>
    Public Function DblShowEditDlg(ByVal owner As System.Windows.Forms.Form, ByVal file As DblDatafile, ByVal r As TDataRow, ByVal title As String) As Boolean
        m_file = file
        m_row = r
        m_changed = False
        Me.Text = title
        DblInitialiserChamps()
        DialogResult = System.Windows.Forms.DialogResult.None
        MyBase.DblShowDialog(owner)
        Return DialogResult = System.Windows.Forms.DialogResult.OK AndAlso m_changed
    End Function

    Private Sub DblInitialiserChamps()
        For Each tb As trig.windows.TTextbox In m_tbs
            pfields.Controls.Remove(tb)
            tb.Dispose()
        Next
        m_tbs.Clear()
        m_fields.Clear()
        m_init.Clear()

        Dim y As Integer = 8
        For Each f As DblField In m_file.Champs
            If m_row.Table.Columns.Contains(f.ColumnName) Then
                Dim tb As New trig.windows.TTextbox
                tb.Location = New System.Drawing.Point(8, y)
                tb.Size = New System.Drawing.Size(pfields.ClientSize.Width - 32, 23)
                tb.TButtonIconResourceName = Nothing
                tb.TLabelSize = 160
                tb.TLabelText = f.Text
                If f.Type = DblFieldDatatype.Text AndAlso f.Length > 0 Then tb.TMaxLength = f.Length
                Dim s As String = NStr(m_row(f.ColumnName))
                tb.Text = s
                tb.TabIndex = m_tbs.Count
                pfields.Controls.Add(tb)
                m_fields.Add(f)
                m_tbs.Add(tb)
                m_init.Add(s)
                y += 28
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reporte les valeurs modifiées dans la ligne et les enregistre. En cas d'erreur, la ligne
    ''' reprend ses valeurs, l'erreur est affichée et le dialogue reste ouvert.
    ''' </summary>
    Protected Overrides Sub OnDblAccept()
        Dim old As New Dictionary(Of String, Object)
        Try
            For i As Integer = 0 To m_fields.Count - 1
                Dim s As String = m_tbs(i).Text
                If 0 <> String.CompareOrdinal(s, m_init(i)) Then
                    Dim cn As String = m_fields(i).ColumnName
                    old(cn) = m_row(cn)
                    If String.IsNullOrEmpty(s) Then
                        m_row(cn) = DBNull.Value
                    Else
                        m_row(cn) = Convert.ChangeType(s, m_row.Table.Columns(cn).DataType)
                    End If
                End If
            Next
            If old.Count > 0 Then
                Dim cnx As TDbConnection = m_file.Cn
                cnx.BeginTransaction()
                Try
                    Dim upd As New DblDatafileUpdater(m_file, Now)
                    If DblRecordIdColumn = "id" Then
                        upd.UpdateRow(m_row)
                    Else
                        ' the record as the file's table holds it gets the changed values
                        Dim cmd As TDbCommand = cnx.CreateCommand(String.Format("select * from {0} where id = ?", m_file.Table))
                        cmd.AddParameter(CInt(m_row(DblRecordIdColumn)))
                        Dim t As New DataTable
                        t.Load(cmd.ExecuteReader())
                        Dim rec As DataRow = t.Rows(0)
                        For Each cn As String In old.Keys
                            rec(cn) = m_row(cn)
                        Next
                        upd.UpdateRow(rec)
                    End If
                    cnx.CommitCurrentTransaction()
                Finally
                    If cnx.IsInTransaction Then cnx.RollbackCurrentTransaction()
                End Try
                m_changed = True
            End If
            MyBase.OnDblAccept()
        Catch ex As Exception
            For Each cn As String In old.Keys
                m_row(cn) = old(cn)
            Next
            DblExceptionDlg.DisplayException(ex)
        End Try
    End Sub

End Class

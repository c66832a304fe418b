' Writes edits made to DataRows back to the datafile's table, with one update per changed row. For
' each field whose current value differs from its original, the new value is written along with an
' expression built from the old value. That field id's bit is set in in_fields and uc_fields, and
' a per-id change count feeds the indexer.
Imports trig
Imports trig.sql

Public Class DblDatafileUpdater
  Private m_file As DblDatafile
  Private m_execDate As Date
  Private m_fcnt As Dictionary(Of DblFieldId, Integer)

  Public Sub New(ByVal file As DblDatafile, ByVal execDate As Date)
    m_fcnt = New Dictionary(Of DblFieldId, Integer)
    m_file = file
    m_execDate = execDate
  End Sub

  ''' <summary>
  ''' Returns 0 for ids never changed.
  ''' </summary>
  Default Public ReadOnly Property UpdateCount(ByVal fid As DblFieldId) As Integer
    Get
      Dim count As Integer = 0
      m_fcnt.TryGetValue(fid, count)
      Return count
    End Get
  End Property

  Private Sub UpdateRowsInternal(ByVal rows As IEnumerable)
    Dim cmd As New SqlUpdateCommand()
    Dim cn as TDbconnection = m_file.Cn
    Dim inFlags As Integer
    Dim ucFlags As Integer
    Dim ck As Boolean

    For Each r As DataRow In rows

      cmd.Clear()

      cmd.Target = m_file.Table
      ' Each row needs an id column and an original version, as left after loading and then
      ' editing.
      cmd.Where = String.Format("id = {0}", CInt(r("id")))
      inFlags = NInteger(r("in_fields"))
      ck = False
      ucFlags = NInteger(r("uc_fields"))

      For Each f As DblField In m_file.Champs

        Dim v As Object = r(f.ColumnName)
        Dim vo As Object = r(f.ColumnName, DataRowVersion.Original)

        If Not Equals(v, vo) Then
          cmd(f.InitColumnName) = f.SqlUserChangeExpr(cn.SqlFormatter, vo)
          cmd(f.ColumnName) = r(f.ColumnName)
          ck = True
          If f.FieldId <> DblFieldId.Undefined Then
            ' One bit per field id, e.g. FieldId 3 adds 8; bits already in the row are kept.
            ucFlags = ucFlags Or CInt(2 ^ f.FieldId)
            inFlags = inFlags Or CInt(2 ^ f.FieldId)
            If m_fcnt.ContainsKey(f.FieldId) Then
              m_fcnt(f.FieldId) += 1
            Else
              m_fcnt(f.FieldId) = 1
            End If
          End If
        End If
      Next

      ' Rows with no changed field send no command and keep their timestamps.
      If ck Then
        cmd("updated_on") = m_execDate
        cmd("in_fields") = inFlags
        cmd("uc_fields") = ucFlags
        cmd("uc_date") = m_execDate
        cn.ExecuteUpdateCommand(cmd)
      End If
    Next
  End Sub

  Public Sub UpdateRows(ByVal rows as IEnumerable(Of DataRow))
    UpdateRowsInternal(rows)
  End Sub

  Public Sub UpdateRows(ByVal rows as DataRowCollection)
    UpdateRowsInternal(rows)
  End Sub

  Public sub UpdateRow(ByVal r as DataRow)
    UpdateRowsInternal(New DataRow(0) {r})
  End Sub

End Class

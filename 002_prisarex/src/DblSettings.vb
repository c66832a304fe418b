' Loads the key/value rows of the "dbl" table for one file_id into memory and serves typed reads
' from that copy. Changes are recorded only in memory, and the database is written only when Save
' is called. Rows.Find relies on the primary key set in the constructor, so the constructor must
' run before any other member. Integers are read and written with the invariant culture. An empty
' value removes a key, so reads of that key then fall back to their default.
Imports trig
Imports trig.sql

Public Class DblSettings
    Private m_cn As TDbConnection
    Private m_fileId As Integer
    Private m_fp As IFormatProvider
    Private m_settings As TDataTable

    '------------------------------------------------------------------------
    '   Public
    '------------------------------------------------------------------------
    Friend Sub New(ByVal cn As TDbConnection, ByVal fileId As Integer)
        m_cn = cn
        m_fileId = fileId
        m_fp = Globalization.CultureInfo.InvariantCulture

        Dim sql As String = "select * from {0} where file_id={1}"
        sql = String.Format(sql, "dbl", m_fileId)
        m_settings = m_cn.ExecuteDataTable(sql)
        ' Making "key" the primary key is what lets Rows.Find look rows up by key; if the loaded
        ' rows hold the same key twice, adding the constraint throws.
        m_settings.Constraints.Add("pk", m_settings.Columns("key"), True)
    End Sub

    'lecture
    Public Function GetString(ByVal key As String, ByVal [default] As String) As String
        ' A key with no row returns the caller's default; a row that exists returns its stored
        ' "value" as is.
        Dim dr As TDataRow = DirectCast(m_settings.Rows.Find(key), TDataRow)
        If dr Is Nothing Then Return [default]
        Return dr.GetString("value")
    End Function
    Public Function GetString(ByVal key As String) As String
        Return GetString(key, String.Empty)
    End Function
    Public Function GetInteger(ByVal key As String, ByVal [default] As Integer) As Integer
        Dim sv = GetString(key)
        ' A missing key and an empty value both give the default. Otherwise the text is parsed
        ' strictly: "42" gives 42, while "4,2" throws instead of falling back.
        If String.IsNullOrEmpty(sv) Then Return [default]
        Return Integer.Parse(GetString(key), m_fp)
    End Function
    Public Function GetInteger(ByVal key As String) As Integer
        Return GetInteger(key, 0)
    End Function
    'modif
    Private Sub SetInternal(ByVal key As String, ByVal value As String)
        Dim dr As TDataRow = DirectCast(m_settings.Rows.Find(key), TDataRow)
        ' Null or empty means removal: an existing row is marked deleted so Save sends a delete,
        ' and a missing row is simply left alone.
        If String.IsNullOrEmpty(value) Then
            'faut le supprimer si existant
            If Not dr Is Nothing Then dr.Delete()
        Else
            ' A new row is added in memory with this file_id, so Save turns it into an insert.
            If dr Is Nothing Then
                dr = m_settings.NewRow()
                dr.Item("file_id") = m_fileId
                dr.Item("key") = key
                m_settings.Rows.Add(dr)
            End If
            ' Longer values are cut to their first 255 characters, so a 300-character string loses
            ' its last 45 characters.
            If value.Length > 255 Then
                dr.Item("value") = value.Substring(0, 255)
            Else
                dr.Item("value") = value
            End If
            ' The local time is recorded on each write, and GetChangeDate reads it back.
            dr.Item("updated_on") = Date.Now
        End If
    End Sub
    Public Sub [Set](ByVal key As String, ByVal value As String)
        SetInternal(key, value)
    End Sub
    Public Sub [Set](ByVal key As String, ByVal value As Integer)
        ' Integers are stored as invariant text, so GetInteger parses them back with the same
        ' culture.
        SetInternal(key, value.ToString(m_fp))
    End Sub
    Public Sub Remove(ByVal key As String)
        SetInternal(key, Nothing)
    End Sub
    Public Function GetChangeDate(ByVal key As String) As Date
        Dim dr As TDataRow = DirectCast(m_settings.Rows.Find(key), TDataRow)
        ' Returning Nothing from a Date function yields the default Date value, not a null.
        If dr Is Nothing Then Return Nothing
        Return dr.GetDateTime("updated_on")
    End Function
    ''' <summary>
    ''' With throw set, update errors propagate to the caller; otherwise they are logged and False
    ''' is returned. Either way, rows pushed before the failure are not undone here.
    ''' </summary>
    Public Function Save(ByVal [throw] As Boolean) As Boolean
        Dim cb = m_cn.CreateComandBuilder("select * from dbl")
        If [throw] Then
            ' The adapter applies every added, modified and deleted row of the in-memory table in
            ' one call.
            cb.DataAdapter.Update(m_settings)
        Else
            Try
                cb.DataAdapter.Update(m_settings)
            Catch x As Exception
                trig.TLog.LogWrite(x)
                Return False
            End Try
        End If
        Return True
    End Function
    Public Function GetSubset(ByVal prefix As String) As Generic.Dictionary(Of String, String)
        Dim s As New Generic.Dictionary(Of String, String)
        ' The filter runs against the in-memory copy only, so it also sees changes that have not
        ' been saved.
        Dim L As DataRow() = m_settings.Select(String.Format("(key like {0})", SqlFormatter.SqlServer.SqlLike(prefix)))
        For Each dr As TDataRow In L
            ' The prefix is stripped from each key, so with prefix "col." the key "col.width"
            ' comes back as "width".
            Dim k As String = dr.GetString("key").Substring(prefix.Length)
            s(k) = dr.GetString("value")
        Next
        Return s
    End Function
End Class

Namespace Global.trig
''' <summary>
''' Reads the worksheets of an Excel workbook through the OLE DB Excel driver: Jet's "Excel 8.0"
''' for .xls, ACE's "Excel 12.0 Xml" otherwise. A worksheet is the table [name$].
''' </summary>
Public Class TDbOleDbExcelReader
    Implements IDisposable

    Private m_file As String
    Private m_cn As TDbOleDbConnection
    Private m_rd As TDataReader
    Private m_sheet As String

    ''' <summary>
    ''' firstRowHeader gives HDR=YES (the first row holds the column names); extraProperties (such
    ''' as "IMEX=1;") is added to the extended properties.
    ''' </summary>
    Public Sub New(ByVal file As String, ByVal firstRowHeader As Boolean, ByVal extraProperties As String)
        Dim provider, xp As String
        m_file = file
        If Path.GetExtension(file).ToLower() = ".xls" Then
            provider = TDbOleDbJetConnection.JetProvider
            xp = "Excel 8.0"
        Else
            provider = TDbOleDbJetConnection.AceProvider
            xp = "Excel 12.0 Xml"
        End If
        xp = String.Format("{0};HDR={1};{2}", xp, If(firstRowHeader, "YES", "NO"), extraProperties)
        m_cn = TDbOleDbConnection.OpenOleDbConnection(provider, _
                    String.Format("Data Source={0};Extended Properties='{1}'", file, xp), SqlFormatter.Jet)
    End Sub

    ''' <summary>
    ''' The worksheets, without the trailing $ that the driver gives their table names. Named ranges
    ''' (names without $) are left out.
    ''' </summary>
    Public Function GetWorksheetsNames() As String()
        Dim l As New List(Of String)
        Dim s As String
        For Each dr As DataRow In m_cn.GetSchema("Tables").Rows
            s = CStr(dr("TABLE_NAME"))
            ' Names with spaces come quoted: 'My sheet$'
            If s.StartsWith("'") AndAlso s.EndsWith("'") AndAlso s.Length > 1 Then
                s = s.Substring(1, s.Length - 2).Replace("''", "'")
            End If
            If s.EndsWith("$") Then
                l.Add(s.Substring(0, s.Length - 1))
            End If
        Next
        Return l.ToArray()
    End Function

    Public Sub OpenWorksheet(ByVal name As String)
        CloseReader()
        m_sheet = name
    End Sub

    Private Function FromClause() As String
        Return String.Format(" from [{0}$]", m_sheet)
    End Function

    ''' <summary>
    ''' The columns of the open worksheet, without rows.
    ''' </summary>
    Public Function ReadTableStructure() As DataTable
        Return m_cn.ExecuteDataTable("select *" & FromClause() & " where 0=1")
    End Function

    Public Function CountRecords() As Integer
        Return m_cn.ExecuteScalarInteger("select count(*)" & FromClause())
    End Function

    ''' <summary>
    ''' The next row of the open worksheet, Nothing after the last one. filterEmpty skips the
    ''' rows whose cells are all empty.
    ''' </summary>
    Public Function ReadNextRecord(ByVal filterEmpty As Boolean) As TDataRecord
        If m_rd Is Nothing Then
            m_rd = m_cn.ExecuteReader("select *" & FromClause())
        End If
        Return m_rd.ReadSingleRecord(False, filterEmpty)
    End Function

    ''' <summary>
    ''' Reads from the first row: count rows at most (0: all).
    ''' </summary>
    Public Function ReadToDataTable(ByVal count As Integer, ByVal filterEmpty As Boolean) As DataTable
        Return CType(Me.OpenReader(), TDataReader).ReadDataTable(count, filterEmpty)
    End Function

    ''' <summary>
    ''' A reader on the open worksheet from its first row.
    ''' </summary>
    Public Function OpenReader() As IDataReader
        CloseReader()
        m_rd = m_cn.ExecuteReader("select *" & FromClause())
        Return m_rd
    End Function

    Private Sub CloseReader()
        If m_rd IsNot Nothing Then
            m_rd.Dispose()
            m_rd = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseReader()
        If m_cn IsNot Nothing Then
            m_cn.Close()
            m_cn.Dispose()
            m_cn = Nothing
        End If
    End Sub

End Class
End Namespace

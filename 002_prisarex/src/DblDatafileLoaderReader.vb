' Reads a CSV, tab-delimited or Excel file record by record through one interface. The file
' extension decides the route. .csv and .txt go through the Jet text driver on a temporary copy,
' and anything else goes through the Excel reader, with one source per worksheet. Readers and the
' text connection are created on first use and released by Restart or Dispose. Callers open a
' source before reading structure, counts or records, and must call Dispose to delete the
' temporary directory. DblDatafileLoaderStruct carries one source's name, column names and record
' count.
Imports System.IO
Imports System.Globalization
Imports trig
Imports trig.sql

Public Class DblDatafileLoaderReader
  Implements IDisposable

  Private m_file As String
  Private m_xls As Boolean
  Private m_tempfile As String
  Private m_xrd As TDbOleDbExcelReader
  Private m_tcn As TDbOleDbConnection
  Private m_trd As TDataReader
  Private m_currentsrc As String

  Friend Sub New(ByVal file As String)
    Dim schema As String
    Dim s As String
    Dim w As StreamWriter
    Dim sch As String = String.Empty
    m_file = file
    s = Path.GetExtension(file)
    s = s.ToLower()
    If s = ".csv" Then
      m_xls = False
      ' The delimiter is the current culture's list separator, e.g. ';' under French and ',' under
      ' US English.
      sch = String.Format("Delimited({0})", CultureInfo.CurrentCulture.TextInfo.ListSeparator)
    ElseIf s = ".txt" Then
      m_xls = False
      sch = String.Format("TabDelimited")
    Else
      m_xls = True
    End If

    ' The copy sits in a fresh temporary directory beside a schema.ini holding one section named
    ' after the file, so the driver finds the format settings in the same folder.
    If Not m_xls Then
      'In order to read a csv or tab delimited file we need a schema.ini
      ' in same directory as file
      schema = TPath.CreateTempDirectory()
      s = Path.GetFileName(file)
      w = System.IO.File.CreateText(Path.Combine(schema, "schema.ini"))
      w.WriteLine(String.Format("[{0}]", s))
      w.Write(String.Format("Format={0}", sch))
      w.Close()

      schema = Path.Combine(schema, s)
      System.IO.File.Copy(file, schema)
      m_tempfile = schema
    End If

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    If m_xrd IsNot Nothing Then
      m_xrd.Dispose()
      m_xrd = Nothing
    End If
    If m_trd IsNot Nothing Then
      m_trd.Dispose()
      m_trd = Nothing
    End If
    If m_tcn IsNot Nothing Then
      m_tcn.Close()
      m_tcn = Nothing
    End If
    ' Deletes the whole temporary directory, schema.ini included.
    If Not String.IsNullOrEmpty(m_tempfile) Then
      Directory.Delete(Path.GetDirectoryName(m_tempfile), True)
      m_tempfile = Nothing
    End If
  End Sub

  Public ReadOnly Property File As String
    Get
      Return m_file
    End Get
  End Property

  Public ReadOnly Property Excel As Boolean
    Get
      Return m_xls
    End Get
  End Property

  Public ReadOnly Property Source As String
    Get
      Return m_currentsrc
    End Get
  End Property

  Private Function GetExcelReader() As TDbOleDbExcelReader
    If m_xrd Is Nothing Then
      m_xrd = New TDbOleDbExcelReader(m_file, True, String.Empty)
    End If
    Return m_xrd
  End Function

  Private Function GetTextConnection() As TDbOleDbConnection
    Dim s As String
    If m_tcn Is Nothing Then
      s = "Data Source={0};Extended Properties='text;HDR=YES;'"
      s = String.Format(s, Path.GetDirectoryName(m_tempfile))
      m_tcn = TDbOleDbConnection.OpenOleDbConnection("Microsoft.Jet.OLEDB.4.0", s, SqlFormatter.Jet)
    End If
    Return m_tcn
  End Function

  Private Function GetTextReader() As TDataReader
    Dim sql As String
    If m_trd Is Nothing Then
      sql = "select * from [{0}]"
      sql = String.Format(sql, Path.GetFileName(m_tempfile))
      m_trd = GetTextConnection().ExecuteReader(sql)
    End If
    Return m_trd
  End Function

  Public Function GetAvailableSources() As String()
    If Not Me.m_xls Then
      ' A text file is one source named after the file.
      Return New String() {Path.GetFileName(m_file)}
    End If

    Return GetExcelReader().GetWorksheetsNames()
  End Function

  ''' <summary>
  ''' For text files only the name is recorded; the query is opened by the first read.
  ''' </summary>
  Public Sub OpenSource(ByVal src As String)
    If m_xls Then
      GetExcelReader().OpenWorksheet(src)
    End If
    m_currentsrc = src
  End Sub

  ''' <summary>
  ''' Disposing the readers makes the next read start again at the first record, while the text
  ''' connection is kept. The current source is reopened, so OpenSource must have been called
  ''' before.
  ''' </summary>
  Public Sub Restart()
    If m_trd IsNot Nothing Then
      m_trd.Dispose()
      m_trd = Nothing
    End If
    If m_xrd IsNot Nothing Then
      m_xrd.Dispose()
      m_xrd = Nothing
    End If
    Me.OpenSource(m_currentsrc)
  End Sub

  Public Function ReadStructure() As DataTable
    Dim sql As String
    If m_xls Then
      Return GetExcelReader.ReadTableStructure()
    Else
      sql = "select * from [{0}] where 0=1"
      sql = String.Format(sql, Path.GetFileName(m_tempfile))
      Return GetTextConnection().ExecuteDataTable(sql)
    End If
  End Function

  Public Function CountRecords() As Integer
    Dim sql As String
    If m_xls Then
      Return GetExcelReader.CountRecords()
    Else
      sql = "select count(*) from [{0}]"
      sql = String.Format(sql, Path.GetFileName(m_tempfile))
      Return GetTextConnection().ExecuteScalarInteger(sql)
    End If
  End Function

  Public Function ReadNextRecord(ByVal filterEmpty As Boolean) As TDataRecord
    If m_xls Then
      Return GetExcelReader.ReadNextRecord(filterEmpty)
    Else
      Return GetTextReader().ReadSingleRecord(False, filterEmpty)
    End If
  End Function

  ''' <summary>
  ''' Builds a Jet FROM ... IN clause that points at the source inside the file. Excel sheet names
  ''' get the '$' suffix, and a text source points at the temporary directory.
  ''' </summary>
  Public Function GetSqlFromClause(ByVal src As String) As String
    Dim sql As String
    If Me.m_xls Then
      sql = String.Format(" from [{0}$] in '{1}' 'Excel 8.0;", src, m_file)
    Else
      sql = String.Format(" from [{0}] in '{1}' 'text;HDR=YES", src, Path.GetDirectoryName(m_tempfile))
    End If
    Return sql
  End Function

  ''' <summary>
  ''' Restarts first, so the table starts at the first record whatever was read before.
  ''' </summary>
  Public Function ReadToDataTable(ByVal count As Integer, ByVal filterEmpty As Boolean) As DataTable
    Me.Restart()

    If m_xls Then
      Return GetExcelReader().ReadToDataTable(count, filterEmpty)
    End If

    Return GetTextReader.ReadDataTable(count, filterEmpty)
  End Function

  ''' <summary>
  ''' Also restarts. For text files the returned reader is the one this object holds, so Dispose
  ''' also disposes it.
  ''' </summary>
  Public Function OpenReader() As IDataReader
    Me.Restart()

    If Me.m_xls Then
      Return GetExcelReader.OpenReader()
    End If

    Return GetTextReader()
  End Function

End Class

Public Class DblDatafileLoaderStruct
  Private m_name As String
  Private m_columns As List(Of String)
  Private m_records As Integer

  Friend Sub New(ByVal name As String, ByVal columns As List(Of String), ByVal recordsCount As Integer)
    m_name = name
    ' The column list is kept as passed.
    m_columns = columns
    m_records = recordsCount
  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return m_name
    End Get
  End Property

  Public ReadOnly Property Columns() As List(Of String)
    Get
      Return m_columns
    End Get
  End Property

  Public ReadOnly Property RecordsCount() As Integer
    Get
      Return m_records
    End Get
  End Property

  ''' <summary>
  ''' Returns the source name when the object is turned into text.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return m_name
  End Function

End Class

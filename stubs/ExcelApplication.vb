' Stand-in for Microsoft Excel's automation server, ProgId "Excel.Application" (COM), which this
' machine cannot have. TMsoExcel.ConvertFileToXls (007_trig/src/trig/windows/TMsoExcel.vb) gets it
' through CreateObject("Excel.Application") - Mono's CreateObject makes the class whose ProgId attribute
' fits, looking through the .dll/.exe files of the program's directory (AppDomain base directory) and
' of the calling assembly's, so stubs.dll and NPOI's DLLs sit beside the program - and calls only:
' Application.Workbooks, Workbooks.Open(Filename, UpdateLinks, ReadOnly), Workbook.Worksheets,
' Worksheets.Item(index), Worksheet.Name, Workbook.SaveAs(Filename, FileFormat), Workbooks.Close,
' Application.Quit (TComInterop must pass BindingFlags.Public to reach them). Open reads the HTML
' page the report writer made the way Excel imports one (the rows of its tables, one row for each
' block of text outside them; a cell whose style or class carries mso-number-format "@" stays text,
' other cells that read as numbers become numbers); SaveAs writes the sheet with NPOI in the format
' asked: 51 (xlOpenXMLWorkbook) .xlsx, -4143 (xlWorkbookNormal) or 56 (xlExcel8) .xls.
' InstallRegistry writes the key an Excel install leaves in HKEY_CLASSES_ROOT (Excel.Application\CurVer)
' that DblReportsWriter.CheckIfExcelIsInstalled reads; Mono keeps that registry in its own files.

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ProgId("Excel.Application")>
Public Class ExcelApplication

    ' The version the install step registers (Excel.Application.16): 12 and above allow .xlsx.
    Public Const VersionMajeure As Integer = 16

    Private ReadOnly m_workbooks As ExcelWorkbooks

    Public Sub New()
        m_workbooks = New ExcelWorkbooks()
    End Sub

    Public ReadOnly Property Workbooks() As ExcelWorkbooks
        Get
            Return m_workbooks
        End Get
    End Property

    Public Sub Quit()
        m_workbooks.Close()
    End Sub

    ''' <summary>
    ''' Writes HKCR\Excel.Application\CurVer = "Excel.Application.16" in Mono's registry.
    ''' </summary>
    Public Shared Sub InstallRegistry()
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("Excel.Application\CurVer")
            key.SetValue(String.Empty, "Excel.Application." & VersionMajeure.ToString())
        End Using
    End Sub

End Class

Public Class ExcelWorkbooks

    Private ReadOnly m_list As New List(Of ExcelWorkbook)

    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As ExcelWorkbook
        Dim wb As New ExcelWorkbook(Me, Filename)
        m_list.Add(wb)
        Return wb
    End Function

    Public Sub Close()
        m_list.Clear()
    End Sub

    Friend Sub Remove(ByVal wb As ExcelWorkbook)
        m_list.Remove(wb)
    End Sub

End Class

Public Class ExcelWorkbook

    Private ReadOnly m_books As ExcelWorkbooks
    Private ReadOnly m_sheets As New ExcelWorksheets()

    Friend Sub New(ByVal books As ExcelWorkbooks, ByVal filename As String)
        m_books = books
        Dim ws As New ExcelWorksheet()
        ' Excel names the sheet of an opened page after the file.
        ws.Name = System.IO.Path.GetFileNameWithoutExtension(filename)
        If ws.Name.Length > 31 Then ws.Name = ws.Name.Substring(0, 31)
        ExcelHtmlImport.Read(ExcelHtmlImport.ReadFile(filename), ws)
        m_sheets.Add(ws)
    End Sub

    Public ReadOnly Property Worksheets() As ExcelWorksheets
        Get
            Return m_sheets
        End Get
    End Property

    Public Sub SaveAs(ByVal Filename As String, ByVal FileFormat As Object)
        Dim wb As NPOI.SS.UserModel.IWorkbook
        Select Case CInt(FileFormat)
            Case 51 ' xlOpenXMLWorkbook
                wb = New NPOI.XSSF.UserModel.XSSFWorkbook()
            Case -4143, 56 ' xlWorkbookNormal, xlExcel8
                wb = New NPOI.HSSF.UserModel.HSSFWorkbook()
            Case Else
                Throw New ArgumentException("FileFormat " & CStr(FileFormat))
        End Select
        Dim txt As NPOI.SS.UserModel.ICellStyle = wb.CreateCellStyle()
        txt.DataFormat = wb.CreateDataFormat().GetFormat("@")
        For Each ws As ExcelWorksheet In m_sheets
            Dim sh As NPOI.SS.UserModel.ISheet = wb.CreateSheet(ws.Name)
            For r As Integer = 0 To ws.Rows.Count - 1
                Dim row As NPOI.SS.UserModel.IRow = sh.CreateRow(r)
                For c As Integer = 0 To ws.Rows(r).Count - 1
                    Dim v As Object = ws.Rows(r)(c)
                    If v Is Nothing Then Continue For
                    Dim cell As NPOI.SS.UserModel.ICell = row.CreateCell(c)
                    If TypeOf v Is Double Then
                        cell.SetCellValue(CDbl(v))
                    Else
                        cell.SetCellValue(CStr(v))
                        cell.CellStyle = txt
                    End If
                Next
            Next
        Next
        Using fs As New System.IO.FileStream(Filename, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            wb.Write(fs)
        End Using
        wb.Close()
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        m_books.Remove(Me)
    End Sub

End Class

Public Class ExcelWorksheets
    Implements System.Collections.IEnumerable

    Private ReadOnly m_list As New List(Of ExcelWorksheet)

    Friend Sub Add(ByVal ws As ExcelWorksheet)
        m_list.Add(ws)
    End Sub

    ''' <summary>
    ''' A 1-based position or a sheet name, as in Excel.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As ExcelWorksheet
        Get
            If TypeOf Index Is String Then
                Return m_list.First(Function(ws) String.Compare(ws.Name, CStr(Index), True) = 0)
            End If
            Return m_list(CInt(Index) - 1)
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_list.GetEnumerator()
    End Function

End Class

Public Class ExcelWorksheet

    Public Property Name() As String

    ' Cell values by row then column: Nothing (empty), String or Double.
    Friend ReadOnly Rows As New List(Of List(Of Object))

End Class

''' <summary>
''' Reads an HTML page into a sheet as Excel's import does: each table row gives a row (colspan
''' moves the next cell on), each block of text outside the tables gives a one-cell row; cells are
''' text when their inline style, or a class whose rule in a &lt;style&gt; block, sets
''' mso-number-format to "@", otherwise numbers when they read as one.
''' </summary>
Friend Class ExcelHtmlImport

    Private Shared ReadOnly TagRegex As New System.Text.RegularExpressions.Regex(
        "<(/?)([a-zA-Z][a-zA-Z0-9]*)((?:[^>""']|""[^""]*""|'[^']*')*)>",
        System.Text.RegularExpressions.RegexOptions.Singleline)
    Private Shared ReadOnly StripRegex As New System.Text.RegularExpressions.Regex(
        "<!--.*?-->|<(script|style|head)\b.*?</\1\s*>|<![^>]*>|<\?.*?\?>",
        System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    Private Shared ReadOnly StyleRegex As New System.Text.RegularExpressions.Regex(
        "<style\b[^>]*>(.*?)</style\s*>",
        System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    Private Shared ReadOnly RuleRegex As New System.Text.RegularExpressions.Regex(
        "([^{}]+)\{([^}]*)\}", System.Text.RegularExpressions.RegexOptions.Singleline)
    Private Shared ReadOnly TextFormatRegex As New System.Text.RegularExpressions.Regex(
        "mso-number-format\s*:\s*[""']?\\?@", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    Private Shared ReadOnly NumberRegex As New System.Text.RegularExpressions.Regex(
        "^-?(\d+(\.\d*)?|\.\d+)([eE][-+]?\d+)?$")
    Private Shared ReadOnly BlockTags As New HashSet(Of String)(
        {"p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "br", "li", "ul", "ol", "body", "table", "pre", "hr"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The page's text: a byte order mark decides, else the charset its head names, else UTF-8.
    ''' </summary>
    Public Shared Function ReadFile(ByVal filename As String) As String
        Dim data As Byte() = System.IO.File.ReadAllBytes(filename)
        Dim enc As System.Text.Encoding = New System.Text.UTF8Encoding(False)
        Dim head As String = System.Text.Encoding.ASCII.GetString(data, 0, Math.Min(data.Length, 2048))
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(head,
            "charset\s*=\s*[""']?([-\w:.]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If m.Success Then
            Try
                enc = System.Text.Encoding.GetEncoding(m.Groups(1).Value)
            Catch ex As ArgumentException
            End Try
        End If
        Using r As New System.IO.StreamReader(New System.IO.MemoryStream(data), enc, True)
            Return r.ReadToEnd()
        End Using
    End Function

    Public Shared Sub Read(ByVal html As String, ByVal ws As ExcelWorksheet)
        Dim textClasses As HashSet(Of String) = ReadTextClasses(html)
        html = StripRegex.Replace(html, String.Empty)

        Dim tableDepth As Integer = 0
        Dim row As List(Of Object) = Nothing
        Dim cell As System.Text.StringBuilder = Nothing
        Dim cellIsText As Boolean
        Dim cellSpan As Integer
        Dim outside As New System.Text.StringBuilder()
        Dim pos As Integer = 0

        For Each m As System.Text.RegularExpressions.Match In TagRegex.Matches(html)
            Dim between As String = html.Substring(pos, m.Index - pos)
            pos = m.Index + m.Length
            If cell IsNot Nothing Then
                ' The page's own line feeds are white space: only <br> breaks a cell's line.
                cell.Append(between.Replace(vbLf, " "))
            ElseIf tableDepth = 0 Then
                outside.Append(between)
            End If

            Dim closing As Boolean = m.Groups(1).Value = "/"
            Dim tag As String = m.Groups(2).Value.ToLowerInvariant()
            Dim attrs As String = m.Groups(3).Value

            If tag = "table" Then
                If closing Then
                    tableDepth = Math.Max(0, tableDepth - 1)
                Else
                    If tableDepth = 0 Then FlushOutside(outside, ws)
                    tableDepth += 1
                End If
                Continue For
            End If
            If tableDepth = 0 Then
                If BlockTags.Contains(tag) Then FlushOutside(outside, ws)
                Continue For
            End If
            Select Case tag
                Case "tr"
                    If cell IsNot Nothing Then EndCell(row, cell, cellIsText, cellSpan) : cell = Nothing
                    If Not closing Then
                        row = New List(Of Object)
                        ws.Rows.Add(row)
                    Else
                        row = Nothing
                    End If
                Case "td", "th"
                    If cell IsNot Nothing Then EndCell(row, cell, cellIsText, cellSpan) : cell = Nothing
                    If Not closing Then
                        If row Is Nothing Then
                            row = New List(Of Object)
                            ws.Rows.Add(row)
                        End If
                        cell = New System.Text.StringBuilder()
                        cellIsText = IsTextCell(attrs, textClasses)
                        cellSpan = Math.Max(1, ToInt(GetAttribute(attrs, "colspan")))
                    End If
                Case "br"
                    If cell IsNot Nothing Then cell.Append(vbLf)
            End Select
        Next
        If cell IsNot Nothing Then EndCell(row, cell, cellIsText, cellSpan)
        If tableDepth = 0 Then
            outside.Append(html.Substring(pos))
            FlushOutside(outside, ws)
        End If
    End Sub

    Private Shared Function ToInt(ByVal s As String) As Integer
        Dim i As Integer
        Integer.TryParse(s, i)
        Return i
    End Function

    Private Shared Sub FlushOutside(ByVal outside As System.Text.StringBuilder, ByVal ws As ExcelWorksheet)
        Dim t As String = CleanText(outside.ToString())
        outside.Length = 0
        If t.Length = 0 Then Return
        ws.Rows.Add(New List(Of Object) From {CellValue(t, False)})
    End Sub

    Private Shared Sub EndCell(ByVal row As List(Of Object), ByVal cell As System.Text.StringBuilder, ByVal isText As Boolean, ByVal span As Integer)
        Dim t As String = String.Join(vbLf, cell.ToString().Split(CChar(vbLf)).Select(Function(l) CleanText(l)))
        row.Add(If(t.Length = 0, Nothing, CellValue(t, isText)))
        For i As Integer = 2 To span
            row.Add(Nothing)
        Next
    End Sub

    Private Shared Function CellValue(ByVal t As String, ByVal isText As Boolean) As Object
        If Not isText AndAlso NumberRegex.IsMatch(t) Then
            Dim d As Double
            If Double.TryParse(t, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, d) Then Return d
        End If
        Return t
    End Function

    ' Tags removed, entities decoded, runs of white space made one space, as a browser shows it.
    Private Shared Function CleanText(ByVal s As String) As String
        s = TagRegex.Replace(s, String.Empty)
        s = System.Text.RegularExpressions.Regex.Replace(s, "[ \t\r\n\f]+", " ")
        Return System.Net.WebUtility.HtmlDecode(s).Replace(ChrW(160), " "c).Trim()
    End Function

    Private Shared Function IsTextCell(ByVal attrs As String, ByVal textClasses As HashSet(Of String)) As Boolean
        If TextFormatRegex.IsMatch(GetAttribute(attrs, "style")) Then Return True
        For Each c As String In GetAttribute(attrs, "class").Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If textClasses.Contains(c) Then Return True
        Next
        Return False
    End Function

    Private Shared Function GetAttribute(ByVal attrs As String, ByVal name As String) As String
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(attrs,
            "\b" & name & "\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]+))",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return String.Empty
        Return System.Net.WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value)
    End Function

    ' Class names of the rules (".name" or "td.name" selectors) that set mso-number-format to "@".
    Private Shared Function ReadTextClasses(ByVal html As String) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each sm As System.Text.RegularExpressions.Match In StyleRegex.Matches(html)
            For Each rm As System.Text.RegularExpressions.Match In RuleRegex.Matches(sm.Groups(1).Value)
                If Not TextFormatRegex.IsMatch(rm.Groups(2).Value) Then Continue For
                For Each cm As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(rm.Groups(1).Value, "\.([-_a-zA-Z0-9]+)")
                    result.Add(cm.Groups(1).Value)
                Next
            Next
        Next
        Return result
    End Function

End Class

' Exports the rows and columns of one or more TGrid instances to CSV, to an XML layout with
' styles, to XHTML by running an XSL transform over that XML, and to Excel by converting temporary
' CSV or HTML files. Every format uses the same filters: a column is exported when it is visible
' or when hidden columns are requested, and a row is exported when IsRowExportable allows it. The
' Excel path writes one temporary file per ExportParameters entry, records its path in the entry,
' hands all of them to TMsoExcel and deletes them afterwards. The XHTML path works the same way
' with a single temporary XML file.
Imports System.Drawing
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl


Namespace trig.windows

Public Class TGridDataExporter

Public Enum ExportFormat
    Excel
    CSV
    XML
    XHTML
End Enum

#Region "Export parameters"
''' <summary>
''' Describes one grid to export, with its sheet or section title and optional per-column header
''' text keyed by column MappingName. ExpFile is filled in by ExportToXls so that the temporary file
''' can be deleted later.
''' </summary>
Public Structure ExportParameters
    Public Grid As TGrid
    Public Title As String
    Public ColumnHeaders As Hashtable
    Public ColumnHeadersOnSingleRow As Boolean
    Friend ExpFile As String
    ''' <summary>
    ''' Per-column Excel data types keyed by MappingName; it stays Nothing until the first type is
    ''' assigned.
    ''' </summary>
    Private m_texttypes As Hashtable

    ''' <summary>
    ''' Returns General when no type has been assigned for the column, so callers only need to set
    ''' the columns that differ.
    ''' </summary>
    Default Public Property TextColumnType(ByVal name As String) As TMsoExcel.XlColumnDataType
        Get
            If (m_texttypes Is Nothing) Then
                Return TMsoExcel.XlColumnDataType.General
            ElseIf Not m_texttypes.ContainsKey(name) Then
                Return TMsoExcel.XlColumnDataType.General
            Else
                Return m_texttypes(name)
            End If
        End Get

        Set(ByVal Value As TMsoExcel.XlColumnDataType)
            If (m_texttypes Is Nothing) Then
                m_texttypes = New Hashtable
            End If
            m_texttypes(name) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns one type per exported column, in grid column order, so each entry lines up with the
    ''' matching CSV column. Returns Nothing when no type was ever set.
    ''' </summary>
    Friend Function GetTextColumnTypes(ByVal includeHiddenColumns As Boolean) As TMsoExcel.XlColumnDataType()
        If (m_texttypes Is Nothing) Then
            Return Nothing
        End If
        Dim arr As New ArrayList
        For Each c As TGridColumn In Grid.Columns
            If includeHiddenColumns OrElse c.Visible Then
                arr.Add(Me.TextColumnType(c.MappingName))
            End If
        Next
        Return arr.ToArray(GetType(TMsoExcel.XlColumnDataType))

    End Function


End Structure


''' <summary>
''' Only CSV and HTML are handled by ExportToXls; Excel makes it throw NotImplementedException.
''' </summary>
Public Enum ExcelExportMode
    Excel
    CSV
    HTML
End Enum

#End Region

    Public Sub ExportToCsv(ByVal grid As TGrid, _
            ByVal file As String, ByVal includeHiddenCols As Boolean _
    )
        Me.ExportToCsv(grid, file, includeHiddenCols, Nothing, False)
    End Sub

    ''' <summary>
    ''' Writes header rows first, then a row of column captions, then one line per exportable grid
    ''' row. The wait cursor is reset even on failure.
    ''' </summary>
    Public Sub ExportToCsv(ByVal grid As TGrid, _
            ByVal file As String, ByVal includeHiddenCols As Boolean, _
            ByVal columnHeaders As Hashtable, ByVal columnHeadersOnSingleRow As Boolean _
    )
        Dim vals() As Object
        Dim depth As Integer
        Dim i_Columns As Integer
        Dim use_headers As Boolean
        Dim str As String
        Dim arr() As String
        Dim col As TGridColumn
        Dim hdr_cols() As Object
        Dim j As Integer
        Dim icnt As Integer
        Dim hdr_rows As ArrayList
        Dim w As TCsvWriter
        Try
            TCurrentCursor.SetWait()
            ' The column count sizes every header array, so it must use the same visibility filter
            ' as the loops below.
            If includeHiddenCols Then
                i_Columns = grid.Columns.Count
            Else
                i_Columns = 0
                For Each col In grid.Columns
                    If col.Visible Then
                        i_Columns = i_Columns + 1
                    End If
                Next
            End If

            w = TCsvWriter.OpenWriter(file)

            ' When columnHeaders is given, each header value may span several rows. For example,
            ' with a header "Sales" followed by a line break and "Q1", and
            ' columnHeadersOnSingleRow False, the values go to header rows 0 and 1. Columns with a
            ' one-line header leave their row 1 cell empty.
            use_headers = (columnHeaders IsNot Nothing)
            If use_headers Then
                hdr_rows = New ArrayList
                hdr_cols = Array.CreateInstance(GetType(Object), i_Columns)
                hdr_rows.Add(hdr_cols)
                j = 0
                For Each col In grid.Columns
                    If col.Visible OrElse includeHiddenCols Then
                        str = NStr(columnHeaders(col.MappingName))
                        If columnHeadersOnSingleRow Then
                            hdr_cols(j) = str
                        Else
                            arr = TString.SplitLines(str)
                            ' Header rows are added on demand, so the row count equals the longest
                            ' multi-line header.
                            If arr.Length > hdr_rows.Count Then
                                For icnt = hdr_rows.Count To arr.Length - 1
                                    hdr_rows.Add(Array.CreateInstance(GetType(Object), i_Columns))
                                Next
                            End If
                            For icnt = 0 To arr.Length - 1
                                hdr_cols = hdr_rows(icnt)
                                hdr_cols(j) = arr(icnt)
                            Next
                        End If
                        j = j + 1
                    End If
                Next
                For Each hdr_cols In hdr_rows
                    w.WriteHeader(hdr_cols)
                Next
            End If

            ' The caption row is always written; multi-level captions are joined with " / ".
            vals = Array.CreateInstance(GetType(Object), i_Columns)
            j = 0
            For Each col In grid.Columns
                If col.Visible OrElse includeHiddenCols Then

                    vals(j) = col.GetFullText(" / ")
                    j = j + 1
                End If
            Next
            w.WriteHeader(vals)

            vals = Array.CreateInstance(GetType(Object), grid.Columns.Count)
            For i_Rows As Integer = 0 To grid.Rows.RowCount - 1
                If IsRowExportable(grid, i_Rows) Then
                    grid.Rows.GetAllCellsValues(i_Rows, includeHiddenCols, vals)
                    depth = grid.Rows.GetRowDepth(i_Rows)
                    ' Child rows are indented by four spaces per depth level. For example, depth 2
                    ' writes an 8-space prefix before the values.
                    If depth <= 0 Then
                        w.WriteValues(vals)
                    Else
                        w.WriteValues(vals, New String(Chr(32), 4 * depth))
                    End If
                End If
            Next

            ' Setting w to Nothing after Close makes the Finally block dispose the writer only
            ' when an exception interrupted the export.
            w.Close()
            w = Nothing
        Finally
            If w IsNot Nothing Then
                w.Dispose()
                w = Nothing
            End If

            TCurrentCursor.SetDefault()
        End Try
    End Sub

    ''' <summary>
    ''' Each parameter set is exported to its own temporary CSV or HTML file named after the target
    ''' file. A single set is converted with ConvertFileToXls, and in CSV mode the column text types
    ''' are passed along. Several sets go to ConvertMultipleFilesToXls as (file, title) pairs.
    ''' </summary>
    Sub ExportToXls(ByVal expparams As ExportParameters(), _
                    ByVal file As String, _
                    ByVal expmode As ExcelExportMode, _
                    ByVal includeHiddenCols As Boolean)
        If expmode <> ExcelExportMode.HTML AndAlso expmode <> ExcelExportMode.CSV Then
            Throw New NotImplementedException
        End If

        Dim iExp As Integer
        Dim expfile As String

        Try
            TCurrentCursor.SetWait()

            Dim useCsv As Boolean = expmode = ExcelExportMode.CSV

            Dim xls_list(expparams.Length - 1, 1) As String
            For iExp = 0 To expparams.Length - 1
                ' With on the array element updates the stored structure itself, so ExpFile is
                ' still available to the Finally cleanup.
                With expparams(iExp)
                    If (useCsv) Then
                        expfile = TPath.GetTempFileName(String.Empty, Path.GetFileNameWithoutExtension(file), "csv")
                        ExportToCsv(.Grid, expfile, includeHiddenCols, .ColumnHeaders, .ColumnHeadersOnSingleRow)
                    Else
                        expfile = TPath.GetTempFileName(String.Empty, Path.GetFileNameWithoutExtension(file), "html")
                        ExportToXHTML(.Grid, expfile, includeHiddenCols)

                    End If

                    .ExpFile = expfile
                    xls_list(iExp, 0) = expfile
                    xls_list(iExp, 1) = .Title
                End With
            Next
            If expparams.Length = 1 Then
                If useCsv Then
                    ' expfile still holds the path of the only file created by the loop.
                    TMsoExcel.ConvertFileToXls(expfile, True, file, False, expparams(0).GetTextColumnTypes(includeHiddenCols))
                Else
                    TMsoExcel.ConvertFileToXls(expfile, False, file, False)
                End If
            Else
                TMsoExcel.ConvertMultipleFilesToXls(xls_list, useCsv, file, False)
            End If
        Finally
            ' Deletion errors are logged and do not stop the cleanup of the remaining files or the
            ' cursor reset.
            For iExp = 0 To expparams.Length - 1
                Try
                    System.IO.File.Delete(expparams(iExp).ExpFile)
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try
            Next
            TCurrentCursor.SetDefault()
        End Try
    End Sub

    Sub ExportToXls(ByVal expparams As ExportParameters(), _
                    ByVal file As String, ByVal includeHiddenCols As Boolean)
        ExportToXls(expparams, file, ExcelExportMode.CSV, includeHiddenCols)
    End Sub

    Sub ExportToXls(ByVal expparams As ExportParameters, _
                    ByVal file As String, _
                    ByVal expmode As ExcelExportMode, _
                    ByVal includeHiddenCols As Boolean)
        Me.ExportToXls(New ExportParameters() {expparams}, file, expmode, includeHiddenCols)
    End Sub

    Sub ExportToXls(ByVal expparams As ExportParameters, _
                    ByVal file As String, ByVal includeHiddenCols As Boolean)
        Me.ExportToXls(New ExportParameters() {expparams}, file, ExcelExportMode.CSV, includeHiddenCols)
    End Sub
    ''' <summary>
    ''' Groups the background color, text color and font of a row or cell, and builds the CSS text
    ''' that is written once per distinct style in the XML export.
    ''' </summary>
    Private Class ExportItemStyle
        Public ReadOnly BackgroundColor As Color
        Public ReadOnly Color As Color
        Public ReadOnly Font As Font
        Public ReadOnly CssStyle As String

        Public Sub New(ByVal _backgroundcolor As Color, ByVal _color As Color, ByVal _font As Font)
            Me.BackgroundColor = _backgroundcolor
            Me.Color = _color
            Me.Font = _font

            Dim sb As New System.Text.StringBuilder

            If _font IsNot Nothing Then
                sb.Append(TDrawing.GetFontCssStyle(_font))
            End If
            ' Only RGB is written, as two-digit hex per channel. For example, (255, 0, 128) gives
            ' "background-color: #FF0080;". Declarations are separated by new lines.
            If (_backgroundcolor <> Color.Empty) Then
                If (sb.Length > 0) Then
                    sb.Append(ControlChars.NewLine)
                End If
                sb.Append("background-color: #")
                sb.Append(_backgroundcolor.R.ToString("X2"))
                sb.Append(_backgroundcolor.G.ToString("X2"))
                sb.Append(_backgroundcolor.B.ToString("X2"))
                sb.Append(";"c)
            End If

            If (Me.Color <> Color.Empty) Then
                If (sb.Length > 0) Then
                    sb.Append(ControlChars.NewLine)
                End If
                sb.Append("color: #")
                sb.Append(_color.R.ToString("X2"))
                sb.Append(_color.G.ToString("X2"))
                sb.Append(_color.B.ToString("X2"))
                sb.Append(";"c)
            End If

            Me.CssStyle = sb.ToString

        End Sub

        ''' <summary>
        ''' Drives the de-duplication in IdentifyStyle through ArrayList.IndexOf. Two styles match
        ''' when both colors are equal and the fonts are equal or both Nothing.
        ''' </summary>
        Public Overrides Function Equals(ByVal o As Object) As Boolean
            If Not TypeOf o Is ExportItemStyle Then
                Return False
            Else
                Dim exp As ExportItemStyle = DirectCast(o, ExportItemStyle)
                If Not exp.Color = Me.Color Then
                    Return False
                ElseIf Not exp.BackgroundColor = Me.BackgroundColor Then
                    Return False
                Else
                    If exp.Font Is Nothing Then
                        Return Me.Font Is Nothing
                    ElseIf Me.Font Is Nothing Then
                        Return False
                    Else
                        Return exp.Font.Equals(Me.Font)
                    End If
                End If
            End If
        End Function
    End Class

    ''' <summary>
    ''' Writes a TGridExport root holding one TGrid element per parameter set, each with Columns and
    ''' Rows. Rows and cells refer by index to a shared Styles list that is written once at the end.
    ''' The writer is closed in Finally.
    ''' </summary>
    Public Sub ExportToXml(ByVal expparams As ExportParameters(), _
                           ByVal file As String, _
                           ByVal includeHiddenCols As Boolean)
        Dim xw As TXmlTextWriter
        Try
            xw = New TXmlTextWriter(file, System.Text.Encoding.UTF8)
            xw.Formatting = Formatting.Indented
            xw.WriteStartDocument()
            xw.WriteStartElement("TGridExport")
            Dim popDepth As Integer
            Dim styles As New ArrayList
            Dim styleIndex As Integer

            Dim style As ExportItemStyle

            Dim text As String
            For Each expp As ExportParameters In expparams
                xw.WriteStartElement("TGrid")
                xw.WriteAttributeString("title", expp.Title)
                xw.WriteAttributeString("name", expp.Grid.Name)

                xw.WriteStartElement("Columns")
                For Each col As TGridColumn In expp.Grid.Columns
                    If includeHiddenCols OrElse col.Visible Then
                        xw.WriteStartElement("Column")
                        col.WriteToXmlInternal(xw)
                        xw.WriteEndElement()
                    End If
                Next
                xw.WriteEndElement()

                xw.WriteStartElement("Rows")
                ' Starts as True and is toggled before every grid row, so the first row gets
                ' False. The alternation follows the grid row index, including rows that are
                ' skipped.
                Dim useAlternatingBackColor As Boolean = True
                For i_Rows As Integer = 0 To expp.Grid.Rows.RowCount - 1
                    useAlternatingBackColor = Not useAlternatingBackColor
                    If (IsRowExportable(expp.Grid, i_Rows)) Then
                        xw.WriteStartElement("Row")

                        style = New ExportItemStyle( _
                                            expp.Grid.Rows.GetRowBackColor(i_Rows, useAlternatingBackColor), _
                                            expp.Grid.ForeColor, _
                                            expp.Grid.Font _
                                    )
                        styleIndex = IdentifyStyle(styles, style)
                        xw.WriteAttributeString("style", styleIndex)

                        ' popDepth is reused for height, indentation and depth. Indent and depth
                        ' are only written when they are positive.
                        popDepth = expp.Grid.Rows.GetRowHeight(i_Rows)
                        xw.WriteAttributeString("height", popDepth)

                        popDepth = expp.Grid.Rows.GetRowIndentation(i_Rows)
                        If popDepth > 0 Then
                            xw.WriteAttributeString("indent", popDepth)
                        End If

                        popDepth = expp.Grid.Rows.GetRowDepth(i_Rows)
                        If popDepth > 0 Then
                            xw.WriteAttributeString("depth", popDepth)
                        End If

                        For Each col As TGridColumn In expp.Grid.Columns
                            If includeHiddenCols OrElse col.Visible Then
                                xw.WriteStartElement("Cell")
                                style = New ExportItemStyle( _
                                                    expp.Grid.Rows.GetCellBackColor(i_Rows, useAlternatingBackColor, col), _
                                                    expp.Grid.Rows.GetCellTextColor(i_Rows, useAlternatingBackColor, col), _
                                                    expp.Grid.Rows.GetCellFont(i_Rows, useAlternatingBackColor, col) _
                                                )
                                styleIndex = IdentifyStyle(styles, style)
                                xw.WriteAttributeString("style", styleIndex)

                                ' Checkbox cells write their state name unless the state is
                                ' Hidden. Other cells write a Text element only when the text is
                                ' non-empty, so empty cells produce a bare Cell element.
                                If col.Type = TGridColumn.ColumnType.Checkbox Then
                                    Dim chkState As TGridRowSource.CheckBoxState = expp.Grid.Rows.GetCellCheckBoxState(col, i_Rows)
                                    If chkState <> TGridRowSource.CheckBoxState.Hidden Then
                                        xw.WriteStartElement("Checkbox")
                                        xw.WriteAttributeString("state", chkState.ToString)
                                        xw.WriteEndElement()
                                    End If
                                Else
                                    text = GetCellText(expp.Grid, col, i_Rows)
                                    If Len(text) Then
                                        xw.WriteStartElement("Text")
                                        xw.WriteString(text)
                                        xw.WriteEndElement()
                                    End If
                                End If
                                xw.WriteEndElement()
                            End If
                        Next
                        xw.WriteEndElement()

                    End If
                Next
                xw.WriteEndElement()

                xw.WriteEndElement()
            Next
            ' Positions in the styles list match the style attribute values written above, so this
            ' list must be written in the same order.
            xw.WriteStartElement("Styles")
            styleIndex = 0
            For Each style In styles
                xw.WriteStartElement("Style")
                xw.WriteAttributeString("index", styleIndex)
                xw.WriteString(style.CssStyle)
                xw.WriteEndElement()
                styleIndex += 1
            Next
            xw.WriteEndElement()


            xw.WriteEndElement()
            xw.WriteEndDocument()
        Finally
            If (xw IsNot Nothing) Then
                xw.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Default transform, loaded from an embedded resource on first use and then shared by all
    ''' instances.
    ''' </summary>
    Private Shared m_DefaultXHtmlTransform As System.Xml.Xsl.XslCompiledTransform

    ''' <summary>
    ''' Returns the index of an equal style that is already in the list, or appends the new one and
    ''' returns its index.
    ''' </summary>
    Private Function IdentifyStyle(ByVal styles As ArrayList, ByVal stl As ExportItemStyle) As Integer
        Dim styleIndex As Integer
        styleIndex = styles.IndexOf(stl)
        If styleIndex < 0 Then
            styles.Add(stl)
            styleIndex = styles.Count - 1
        End If
        Return styleIndex
    End Function

    ''' <summary>
    ''' Wraps one grid in a single parameter set, using its header text as the title and no column
    ''' headers.
    ''' </summary>
    Public Sub ExportToXml(ByVal g As TGrid, _
                           ByVal file As String, _
                           ByVal includeHiddenCols As Boolean)
        Dim expparams() As ExportParameters
        ReDim expparams(0)
        expparams(0).Grid = g
        expparams(0).Title = g.GridHeaderText
        ExportToXml(expparams, file, includeHiddenCols)
    End Sub

    ''' <summary>
    ''' Writes the XML export to a temporary file and transforms it into the target file. The
    ''' default template is used when tmpl is Nothing, and the temporary file is deleted afterwards
    ''' with failures only logged.
    ''' </summary>
    Public Sub ExportToXHTML(ByVal expparams As ExportParameters(), _
                             ByVal file As String, _
                             ByVal tmpl As System.Xml.Xsl.XslCompiledTransform, _
                             ByVal includeHiddenCols As Boolean)
        Dim temp_xml As String
        Try
            temp_xml = TPath.GetTempFileName()
            ExportToXml(expparams, temp_xml, includeHiddenCols)
            If (tmpl Is Nothing) Then
                If m_DefaultXHtmlTransform Is Nothing Then
                    m_DefaultXHtmlTransform = TResourceReader.ReadResourceXslTransform("trig.windows.TGridExportTmpl.xslt")
                End If
                tmpl = m_DefaultXHtmlTransform
            End If
            tmpl.Transform(temp_xml, file)
        Finally
            Try
                System.IO.File.Delete(temp_xml)
            Catch ex As Exception
                TLog.LogWrite(ex)
            End Try
        End Try
    End Sub

    Public Sub ExportToXHTML(ByVal g As TGrid, _
                           ByVal file As String, _
                           ByVal includeHiddenCols As Boolean)
        Dim expparams() As ExportParameters
        ReDim expparams(0)
        expparams(0).Grid = g
        expparams(0).Title = g.GridHeaderText
        ExportToXHTML(expparams, file, Nothing, includeHiddenCols)
    End Sub

    ''' <summary>
    ''' Override point for the cell text used by the XML and XHTML exports; CSV reads values through
    ''' GetAllCellsValues instead.
    ''' </summary>
    Public Overridable Function GetCellText(ByVal grid As TGrid, ByVal col As TGridColumn, ByVal rowIndex As Integer) As String
        Return grid.GetCellText(col, rowIndex)
    End Function

    ''' <summary>
    ''' Override point for leaving rows out of every export; it includes all rows by default.
    ''' </summary>
    Public Overridable Function IsRowExportable(ByVal grid As TGrid, ByVal rowIndex As Integer) As Boolean
        Return True
    End Function
End Class

End Namespace

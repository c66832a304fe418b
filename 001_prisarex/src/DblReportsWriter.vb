' Turns a DblReportData record set into export files: raw XML, HTML produced by running an XSLT
' transform over that XML, Excel files converted from that HTML, and delimited text. The formats
' are layered, so an Excel export writes a temporary XML file, transforms it into a temporary HTML
' file, converts that, and deletes each temporary file in a Finally block. WriteRecordsToFile
' picks the writer from the target extension, and overloads taking a resource id load the
' transform through TResourceReader. The XML and CSV writers both stop after MaxRecords rows when
' that value is positive.
Imports trig
Imports trig.windows

Public Class DblReportsWriter

    ''' <summary>
    ''' Returns 12 if the Excel.Application.12 class is registered; otherwise reads the default
    ''' value of Excel.Application\CurVer and returns the number after its last dot, so
    ''' "Excel.Application.11" gives 11. Returns 0 when CurVer is absent or empty and -1 when the
    ''' value has no trailing digits. The Finally block closes whichever key is held, including on
    ''' the early return of 12.
    ''' </summary>
    Public Shared Function CheckIfExcelIsInstalled() As Integer
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        Try
            key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey( _
                  "Excel.Application.12")
            If Not key Is Nothing Then
                ' v12 is installed
                Return 12
            End If
            key = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey( _
                  "Excel.Application\CurVer")
            If key Is Nothing Then
                Return 0
            End If
            Dim cv As String = trig_lib.NStr(key.GetValue(String.Empty))
            If String.IsNullOrEmpty(cv) Then
                Return 0
            End If
            ' The greedy .+ means only the digits after the final dot are captured.
            Dim mt As System.Text.RegularExpressions.Match = _
               System.Text.RegularExpressions.Regex.Match(cv, ".+\.(\d+)$")
            If Not mt.Success Then
                Return -1
            End If
            Return trig_lib.NInteger(mt.Groups(1).Value)
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for a null project and otherwise an empty argument list, which the overloads
    ''' below pass on to the transform.
    ''' </summary>
    Public Shared Function PrepareProjectArgList( _
ByVal prj As DblProjet) As System.Xml.Xsl.XsltArgumentList
        Dim arglist As New System.Xml.Xsl.XsltArgumentList()
        If prj Is Nothing Then
            Return Nothing
        End If
        Return arglist
    End Function

    ''' <summary>
    ''' Builds an inline CSS colour declaration: "red" becomes "color: red;".
    ''' </summary>
    Private Shared Function PrepareStyleArg(ByVal clr As String) As String
        Return String.Format("color: {0};", clr)
    End Function

#Region " Write to XML file (to be piped to XSLT transformations) "

    ''' <summary>
    ''' Writes a Fichier root holding, when rdata.File is set, a Champs list that describes the
    ''' columns, then one Ligne element per record whose values are attributes named after each
    ''' column. Each report field backed by a DblField gets a second Champ entry for its init-value
    ''' column, and an ord entry is added when IncludeOrderField is set.
    ''' </summary>
    Public Overloads Shared Sub WriteRecordsToXmlFile(ByVal rdata As DblReportData, _
                                                      ByVal file As String)
        Dim larg As ICollection(Of DblReportField) = rdata.Fields()
        Dim f As DblField
        Dim cn As String
        Dim colOrd As Integer
        Dim ft As DblFieldDatatype
        Dim maxRec As Integer
        Dim record As ITDataRecord
        Dim larg1 As DblReportField
        Dim rowctr As Integer
        Dim cvalue As Object
        Dim found As Boolean
        ' The writer opens the file directly, creating or overwriting it, and encodes in UTF-8.
        Dim writer As New System.Xml.XmlTextWriter(file, _
                                       System.Text.Encoding.UTF8)
        writer.WriteStartDocument()
        writer.WriteStartElement("Fichier")
        If Not rdata.File Is Nothing Then
            ' write column info
            writer.WriteStartElement("Champs")
            For Each larg1 In larg
                f = larg1.Field
                ft = larg1.DataType
                writer.WriteStartElement("Champ")
                writer.WriteAttributeString("id", larg1.ColumnName)
                writer.WriteAttributeString("text", larg1.Text)
                ' Unknown data types are written without a type attribute, so the column is still
                ' listed.
                If ft <> DblFieldDatatype.Unknown Then
                    writer.WriteAttributeString("type", ft.ToString())
                End If
                writer.WriteEndElement()
                If f Is Nothing Then
                    ' custom field
                Else
                    ' init. value
                    writer.WriteStartElement("Champ")
                    writer.WriteAttributeString("id", f.InitColumnName)
                    writer.WriteAttributeString("text", String.Format( _
                                                "{0} (valeur init.)", f.Text))
                    If ft <> DblFieldDatatype.Unknown Then
                        writer.WriteAttributeString("type", ft.ToString())
                    End If
                    writer.WriteEndElement()
                End If
            Next
            If rdata.IncludeOrderField Then
                writer.WriteStartElement("Champ")
                writer.WriteAttributeString("id", "ord")
                writer.WriteAttributeString("text", "N° d'ordre")
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()
        End If
        ' write lines
        rowctr = 0
        maxRec = rdata.MaxRecords()
        ' Records are written in enumeration order; each field is looked up in the record by
        ' column name.
        For Each record In rdata
            writer.WriteStartElement("Ligne")
            For Each larg1 In larg
                cn = larg1.ColumnName()
                colOrd = record.GetOrdinal(cn)
                found = False
                cvalue = Nothing
                ' The attribute is always started, so a column missing from the record (ordinal
                ' below 0) or holding DBNull is still written, as an empty value.
                writer.WriteStartAttribute(cn)
                If colOrd >= 0 AndAlso Not record.IsDBNull(colOrd) Then
                    cvalue = record(colOrd)
                    writer.WriteValue(cvalue)
                    found = True
                End If
                writer.WriteEndAttribute()
                ' When TString.IsInteger accepts a string value of a Str column, an extra
                ' attribute named after the column plus "-class" with value "txt" follows; for
                ' column cp that is cp-class="txt".
                If found AndAlso _
                   larg1.DataType() = DblFieldDatatype.Str AndAlso _
                   TypeOf (cvalue) Is String AndAlso TString.IsInteger(CStr(cvalue)) Then
                    ' flag pure integer strings for Excel export routine
                    writer.WriteAttributeString(cn & "-class", "txt")
                End If
            Next
            rowctr += 1 ' it IS 1-based
            If rdata.IncludeOrderField Then
                writer.WriteStartAttribute("ord")
                writer.WriteValue(rowctr)
                writer.WriteEndAttribute()
            End If
            writer.WriteEndElement()
            ' With maxRec 100, the hundredth Ligne is written and closed before the loop exits, so
            ' exactly 100 rows appear; 0 or less writes every record.
            If maxRec > 0 AndAlso _
                rowctr >= maxRec Then
                Exit For
            End If
        Next
        writer.WriteEndElement()
        writer.WriteEndDocument()
        writer.Close()
    End Sub

    Public Shared Function WriteRecordsToTempXmlFile( _
ByVal rdata As DblReportData) As String
        ' GetTempFileName creates an empty, uniquely named file that the XML writer then
        ' overwrites; the caller owns the returned path and must delete it, as the HTML writer
        ' does.
        Dim tmp As String = IO.Path.GetTempFileName()
        WriteRecordsToXmlFile(rdata, tmp)
        Return tmp
    End Function

#End Region

#Region " Write to HTML file "

    Public Overloads Shared Sub WriteRecordsToHtmlFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal t As System.Xml.Xsl.XslCompiledTransform, _
ByVal targs As System.Xml.Xsl.XsltArgumentList)
        Dim enc As System.Text.Encoding = Nothing
        Dim writer As IO.TextWriter = Nothing
        Dim txml As String = WriteRecordsToTempXmlFile(rdata)
        Try
            ' The output file takes the encoding declared by the stylesheet's output settings.
            If Not t.OutputSettings Is Nothing Then
                enc = t.OutputSettings.Encoding()
            End If
            writer = New IO.StreamWriter(file, False, enc)
            t.Transform(txml, targs, writer)
        Finally
            If writer IsNot Nothing Then
                writer.Close()
            End If
            IO.File.Delete(txml)
        End Try
    End Sub

    Public Overloads Shared Sub WriteRecordsToHtmlFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal tresid As String, _
ByVal targs As System.Xml.Xsl.XsltArgumentList)
        Dim t As System.Xml.Xsl.XslCompiledTransform = _
            TResourceReader.ReadResourceXslTransform(tresid)
        WriteRecordsToHtmlFile(rdata, file, t, targs)
    End Sub

    Public Overloads Shared Sub WriteRecordsToHtmlFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal tresid As String)
        ' Uses the project argument list, which is Nothing when rdata.Projet is Nothing.
        WriteRecordsToHtmlFile(rdata, file, tresid, _
                               PrepareProjectArgList(rdata.Projet))
    End Sub

    Public Overloads Shared Function WriteRecordsToTempHtmlFile( _
ByVal rdata As DblReportData, _
ByVal t As System.Xml.Xsl.XslCompiledTransform, _
ByVal targs As System.Xml.Xsl.XsltArgumentList) As String
        ' del stays True unless the HTML writer returns normally, so the temporary file is removed
        ' on failure and handed to the caller on success, who then owns its deletion.
        Dim del As Boolean = True
        Dim tmp As String = _
            TPath.GetTempFileName(System.IO.Path.GetTempPath(), _
                                  "", "html")
        Try
            WriteRecordsToHtmlFile(rdata, tmp, t, targs)
            del = False
            Return tmp
        Finally
            If del Then
                IO.File.Delete(tmp)
            End If
        End Try
    End Function

    Public Overloads Shared Function WriteRecordsToTempHtmlFile( _
ByVal rdata As DblReportData, _
ByVal tresid As String, _
ByVal targs As System.Xml.Xsl.XsltArgumentList) As String
        Dim t As System.Xml.Xsl.XslCompiledTransform = _
            TResourceReader.ReadResourceXslTransform(tresid)
        Return WriteRecordsToTempHtmlFile(rdata, t, targs)
    End Function

#End Region

#Region " Write to XLS file "

    ''' <summary>
    ''' Builds a temporary HTML file from the records and has TMsoExcel convert it to the target;
    ''' the HTML is deleted afterwards even if conversion fails.
    ''' </summary>
    Public Overloads Shared Sub WriteRecordsToExcelFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal t As System.Xml.Xsl.XslCompiledTransform, _
ByVal targs As System.Xml.Xsl.XsltArgumentList)
        Dim thtml As String = WriteRecordsToTempHtmlFile(rdata, t, targs)
        Try
            TMsoExcel.ConvertFileToXls(thtml, False, file, False)
        Finally
            IO.File.Delete(thtml)
        End Try
    End Sub

    Public Overloads Shared Sub WriteRecordsToExcelFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal tresid As String, _
ByVal targs As System.Xml.Xsl.XsltArgumentList)
        Dim t As System.Xml.Xsl.XslCompiledTransform = _
            TResourceReader.ReadResourceXslTransform(tresid)
        WriteRecordsToExcelFile(rdata, file, t, targs)
    End Sub

    Public Overloads Shared Sub WriteRecordsToExcelFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal tresid As String)
        WriteRecordsToExcelFile(rdata, file, tresid, _
                                PrepareProjectArgList(rdata.Projet))
    End Sub

#End Region

#Region " Write to CSV file "

    ''' <summary>
    ''' tabdelim selects a tab separator; otherwise the current culture's list separator is used, so
    ''' under a culture whose ListSeparator is ";" the columns are separated by semicolons. Decimals
    ''' use the culture's currency decimal separator, and the text is UTF-8.
    ''' </summary>
    Public Shared Sub WriteRecordsToCsvFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal tabdelim As Boolean)
        Dim rf As DblReportField
        Dim ctr As Integer
        Dim record As ITDataRecord
        Dim args As Object()
        Dim larg As New List(Of Object)
        Dim writer As TCsvWriter
        Dim ci As System.Globalization.CultureInfo = _
            System.Globalization.CultureInfo.CurrentCulture()
        If tabdelim Then
            writer = New TCsvWriter(file, False, _
                                    System.Globalization.CultureInfo.CurrentCulture, _
                                    vbTab, _
                                    ci.NumberFormat.CurrencyDecimalSeparator(), _
                                    System.Text.Encoding.UTF8)
        Else
            writer = New TCsvWriter(file, False, _
                                    System.Globalization.CultureInfo.CurrentCulture, _
                                    ci.TextInfo.ListSeparator, _
                                    ci.NumberFormat.CurrencyDecimalSeparator(), _
                                    System.Text.Encoding.UTF8)
        End If
        ci = Nothing
        ' Header labels are the field texts; a field flagged InitValueColumn gets " (init)"
        ' appended, so "Ville" becomes "Ville (init)".
        For Each rf In rdata.Fields()
            If rf.InitValueColumn Then
                larg.Add(String.Format("{0} (init)", rf.Text()))
            Else
                larg.Add(rf.Text())
            End If
        Next
        ' args is sized once from the header and reused for every row, filled in the same field
        ' order, so each value lands under its own header.
        args = larg.ToArray()
        writer.WriteHeader(args)
        Dim rowctr As Integer = 0
        For Each record In rdata
            ctr = 0
            For Each rf In rdata.Fields()
                ' Values are fetched by column name rather than by ordinal.
                args(ctr) = record(rf.ColumnName)
                ctr += 1
            Next
            writer.WriteValues(args)
            ' The licence's export limit, as in the XML writer: 0 or less means none.
            rowctr += 1
            If rdata.MaxRecords() > 0 AndAlso rowctr >= rdata.MaxRecords() Then
                Exit For
            End If
        Next
        writer.Close()
    End Sub

#End Region

#Region " Write to file (any format) "

    ''' <summary>
    ''' Dispatch is on the lowercased extension: .html and .htm go through XSLT, .xml is written raw
    ''' and ignores tresid and targs, .csv uses the culture's list separator, and .txt uses tabs.
    ''' Everything else, .xls and .xlsx included, takes the Excel route, so "out.XLSX" ends up
    ''' converted by TMsoExcel.
    ''' </summary>
    Public Overloads Shared Sub WriteRecordsToFile( _
ByVal rdata As DblReportData, _
ByVal file As String, _
ByVal tresid As String, _
ByVal targs As System.Xml.Xsl.XsltArgumentList)
        Dim ext As String = IO.Path.GetExtension(file).ToLower()
        Select Case ext
            Case ".html", ".htm"
                WriteRecordsToHtmlFile(rdata, file, tresid, targs)
            Case ".xml"
                WriteRecordsToXmlFile(rdata, file)
            Case ".csv"
                WriteRecordsToCsvFile(rdata, file, False)
            Case ".txt"
                WriteRecordsToCsvFile(rdata, file, True)
            Case Else
                WriteRecordsToExcelFile(rdata, file, tresid, targs)
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' A private constructor keeps the class from being instantiated; all its other members are
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

End Class

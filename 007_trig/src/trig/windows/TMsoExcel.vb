' Drives Microsoft Excel through late-bound COM. XlsApp owns one Excel process, and XlsWorkbook,
' XlsWorksheet, XlsRange, XlsPivotTable and XlsPivotField wrap the objects reached from it. Shared
' helpers convert text or workbook files to .xls, build query and pivot workbooks, and repoint
' data connections. A helper typically creates an XlsApp, opens or creates a workbook and works on
' its sheets. It then either shows Excel and drops its reference, leaving the process to the user,
' or quits Excel in a Finally when a step failed or no display was wanted. Most late-bound calls
' switch the thread culture to TConvert.Culture_enUS and restore the caller's culture in a
' Finally, and each workbook caches one wrapper per sheet object and releases them all when
' disposed.
Imports System.Globalization

Namespace trig.windows
    Public Class TMsoExcel
        ''' <summary>
        ''' Shared tracer that XlsApp.Quit, GetWorksheetByIndex, GetNamedRange and the pivot cache
        ''' refresh methods use to record failures and changes.
        ''' </summary>
        Public Shared Trace As New TTrace("trig.TMsoExcel")
        ''' <summary>
        ''' Column type codes handed to Excel's OpenText as the second entry of each column pair
        ''' built in OpenTextWorkbook. Skip is bracketed because it is a Visual Basic keyword.
        ''' </summary>
        Public Enum XlColumnDataType
            General = 1
            Text = 2
            [Skip] = 9
        End Enum
        ''' <summary>
        ''' Pivot layout read by SetupPivotTableStruct. The caller fills the read-only collections
        ''' with field names before passing the object to CreateExternalPivotTable or
        ''' CreateDataQueryWorkbook. Names not found on the pivot table are logged and skipped.
        ''' </summary>
        Public Class XlPivotTableStructure
            Public ReadOnly SubtotalRowfields As New System.Collections.Specialized.StringCollection
            Public ReadOnly RowFields As New System.Collections.Specialized.StringCollection
            Public ReadOnly SubtotalColumnFields As New System.Collections.Specialized.StringCollection
            Public ReadOnly ColumnFields As New System.Collections.Specialized.StringCollection
            Public ReadOnly DataFields As New System.Collections.Specialized.StringCollection
            ''' <summary>
            ''' Applied to the data pivot field after the data fields are placed; it defaults to the
            ''' column orientation.
            ''' </summary>
            Public DataFieldOrientation As TMsoExcel.XlPivotFieldOrientation = TMsoExcel.XlPivotFieldOrientation.xlColumnField
        End Class
        ''' <summary>
        ''' Sent to Excel's Orientation property as an Integer by XlsPivotField and
        ''' SetupPivotTableFields.
        ''' </summary>
        Public Enum XlPivotFieldOrientation As Integer
            xlHidden = 0
            xlRowField = 1
            xlColumnField = 2
            xlPageField = 3
            xlDataField = 4
        End Enum
        ''' <summary>
        ''' Converts a 1-based column number to its column letters. Zero or negative input never
        ''' enters the loop and returns an empty string.
        ''' </summary>
        Public Shared Function GetColumnIndex(ByVal col As Integer) As String
            Dim idx As String = String.Empty
            Dim modulo As Integer
            While col > 0
                modulo = col Mod 26
                ' Bijective base 26: a remainder of 0 means Z, so Z sits at position 0, and 26 is
                ' subtracted instead of 0 so the next digit is not one too high. For 28: 28 mod 26
                ' = 2 gives B, then (28-2)\26 = 1 gives A, so the result is AB. For 52: the
                ' remainder is 0, giving Z, then (52-26)\26 = 1 gives A, so the result is AZ.
                idx = "ZABCDEFGHIJKLMNOPQRSTUVWXY"(modulo) & idx
                If modulo = 0 Then modulo = 26
                col = (col - modulo) \ 26
            End While
            GetColumnIndex = idx
        End Function
        ''' <summary>
        ''' Opens a file for the user in an already running Excel when one exists. The workbook
        ''' wrapper is released, and the application is shown and released, so the process stays
        ''' open under the user's control.
        ''' </summary>
        Public Shared Sub OpenWorkbookInteractive(ByVal xlsFile As String, ByVal [readOnly] As Boolean)
            Dim app As New XlsApp(True)
            Dim wbk As XlsWorkbook = app.OpenWorkbook(xlsFile, [readOnly])
            If [readOnly] Then
                ' Marking a read-only workbook as saved makes Excel treat it as unchanged, so
                ' closing it does not ask to save.
                TComInterop.SetPropertyInternational(wbk.WorkbookObject, "Saved", True)
            End If
            ' Only the .NET wrapper and its COM reference are released here; the workbook stays
            ' open in Excel.
            wbk.Dispose()
            wbk = Nothing
            app.ShowApplication(True)
        End Sub
        ''' <summary>
        ''' Opens sourceFile as delimited text when bCsvFile is set, otherwise as a workbook. Its
        ''' first sheet is named after the target file, and the result is saved to targetXlsFile,
        ''' replacing any existing file. textDataTypes only affects the text path. Excel is then
        ''' either shown to the user or quit.
        ''' </summary>
        Public Shared Sub ConvertFileToXls(ByVal sourceFile As String, ByVal bCsvFile As Boolean, ByVal targetXlsFile As String, ByVal bShowExcelApp As Boolean, ByVal textDataTypes() As XlColumnDataType)
            Dim sheetName As String = System.IO.Path.GetFileNameWithoutExtension(targetXlsFile)
            ' Excel sheet names hold at most 31 characters, so a 40-character file name keeps only
            ' its first 31.
            If sheetName.Length > 31 Then
                sheetName = sheetName.Substring(0, 31)
            End If
            Dim app As New TMsoExcel.XlsApp
            Try
                Dim wbk As TMsoExcel.XlsWorkbook
                If bCsvFile Then
                    wbk = app.OpenTextWorkbook(sourceFile, sheetName, textDataTypes)
                Else
                    wbk = app.OpenWorkbook(sourceFile, False)
                    wbk.GetWorksheetAt(1).Rename(sheetName)
                End If
                ' True deletes an existing target before saving. SaveAs picks the file format from
                ' the target extension.
                wbk.SaveAs(targetXlsFile, True)

                If bShowExcelApp Then
                    app.ShowApplication(True)
                Else
                    app.Quit()
                End If
                ' Clearing app records that Excel was handed to the user or already quit, so the
                ' Finally quits it only when an earlier step threw.
                app = Nothing
            Finally
                If app IsNot Nothing Then app.Quit()
            End Try
        End Sub
        ''' <summary>
        ''' Passes no column types, so OpenTextWorkbook sends no column info to Excel.
        ''' </summary>
        Public Shared Sub ConvertFileToXls(ByVal sourceFile As String, ByVal bCsvFile As Boolean, ByVal targetXlsFile As String, ByVal bShowExcelApp As Boolean)
            ConvertFileToXls(sourceFile, bCsvFile, targetXlsFile, bShowExcelApp, Nothing)
        End Sub
        Public Shared Sub ConvertCsvToXls(ByVal sourceCsvFile As String, ByVal targetXlsFile As String, ByVal bShowExcelApp As Boolean)
            ConvertFileToXls(sourceCsvFile, True, targetXlsFile, bShowExcelApp)
        End Sub
        Public Shared Sub ConvertCsvToXls(ByVal sourceCsvFile As String, ByVal bShowExcelApp As Boolean)
            ' The target is the source path with its extension replaced, so data.csv becomes
            ' data.xls.
            TMsoExcel.ConvertCsvToXls(sourceCsvFile, System.IO.Path.ChangeExtension(sourceCsvFile, "xls"), bShowExcelApp)
        End Sub
        ''' <summary>
        ''' Builds one workbook from several sources. Each row of sourceFiles holds a path in column
        ''' 0 and a sheet name in column 1. The first file's workbook becomes the result. The first
        ''' sheet of each later file is copied in behind the previously added sheet, and that file's
        ''' workbook is then closed without saving.
        ''' </summary>
        Public Shared Sub ConvertMultipleFilesToXls(ByVal sourceFiles(,) As String, ByVal bCsvFiles As Boolean, ByVal targetXlsFile As String, ByVal bShowExcelApp As Boolean)
            Dim i, idx As Integer
            Dim wb, mainwb As TMsoExcel.XlsWorkbook
            wb = Nothing
            mainwb = Nothing
            Dim app As New TMsoExcel.XlsApp
            Try
                ' idx is the position in the main workbook of the last sheet added, starting at
                ' its first sheet. With three files A, B and C, the sheets end up in that order.
                idx = 1
                For i = 0 To sourceFiles.GetLength(0) - 1
                    If bCsvFiles Then
                        wb = app.OpenTextWorkbook(sourceFiles(i, 0), sourceFiles(i, 1))
                    Else
                        wb = app.OpenWorkbook(sourceFiles(i, 0), False)
                        wb.GetWorksheetAt(1).Rename(sourceFiles(i, 1))
                    End If
                    If 0 = i Then
                        mainwb = wb
                    Else
                        ' The copy must be made before Close, because closing the source workbook
                        ' takes its sheet with it.
                        wb.GetWorksheetAt(1).CopyAfter(mainwb.GetWorksheetAt(idx))
                        wb.Close(False)
                        idx += 1
                    End If
                Next
                ' With an empty sourceFiles, mainwb is still Nothing here, so this line throws and
                ' the Finally quits Excel.
                mainwb.SaveAs(targetXlsFile, True)
                If bShowExcelApp Then
                    app.ShowApplication(True)
                Else
                    app.Quit()
                End If
                app = Nothing
            Finally
                If app IsNot Nothing Then app.Quit()
            End Try
        End Sub
        Public Shared Sub ConvertMultipleCsvToXls(ByVal sourceFiles(,) As String, ByVal targetXlsFile As String, ByVal bShowExcelApp As Boolean)
            ConvertMultipleFilesToXls(sourceFiles, True, targetXlsFile, bShowExcelApp)
        End Sub
        ''' <summary>
        ''' Creates a new workbook, names its first sheet, and places at A1 either an external pivot
        ''' table or a query table fed by connectionString and command. Excel is then left visible
        ''' for the user. The wait cursor covers the whole build and is reset in the Finally.
        ''' </summary>
        Public Shared Sub CreateDataQueryWorkbook(ByVal command As String, ByVal connectionString As String, ByVal name As String, ByVal pivotQuery As Boolean, ByVal pivotStruct As TMsoExcel.XlPivotTableStructure)
            Dim app As XlsApp = New XlsApp
            Try
                TCurrentCursor.SetWait()
                Dim wbk As XlsWorkbook = app.CreateWorkbook
                Dim sht As XlsWorksheet = wbk.GetWorksheetAt(1)
                sht.Rename(name)
                If pivotQuery Then
                    ' pivotStruct may be Nothing, in which case the pivot table is created with no
                    ' fields placed.
                    sht.CreateExternalPivotTable(name, "A1", connectionString, command, pivotStruct)
                Else
                    sht.CreateQueryTable(name, "A1", connectionString, command)
                End If
                app.ShowApplication(True)
                ' Excel now belongs to the user; the Quit in the Finally runs only if something
                ' before this point threw.
                app = Nothing
            Finally
                If app IsNot Nothing Then app.Quit()
                TCurrentCursor.SetDefault()
            End Try
        End Sub
        Public Shared Sub CreateDataQueryWorkbook(ByVal command As String, ByVal connectionString As String, ByVal name As String, ByVal pivotQuery As Boolean)
            CreateDataQueryWorkbook(command, connectionString, name, pivotQuery, Nothing)
        End Sub
        Public Shared Sub CreatePivotTableWorkbook(ByVal command As String, ByVal connectionString As String, ByVal name As String)
            ' Always builds a pivot table, with no field layout.
            CreateDataQueryWorkbook(command, connectionString, name, True, Nothing)
        End Sub
        ''' <summary>
        ''' Writes the reader's column names in row 1 of a new sheet and each record on the rows
        ''' below, then shows Excel. The header range spans FieldCount columns through
        ''' GetColumnIndex, so 3 fields give A1:C1.
        ''' </summary>
        Public Shared Sub CreateWorkbookFromDataReader(ByVal rd As TDataReader, ByVal name As String)
            Dim app As XlsApp = New XlsApp
            Try
                TCurrentCursor.SetWait()
                Dim wbk As XlsWorkbook = app.CreateWorkbook
                Dim sht As XlsWorksheet = wbk.GetWorksheetAt(1)
                sht.Rename(name)
                Dim i As Integer
                Dim sColumnName As String = GetColumnIndex(rd.FieldCount)
                Dim rng As XlsRange = sht(String.Concat("A1:", sColumnName, "1"))
                rng.Value = rd.Fields.GetNamesList(Nothing).ToArray

                i = 2
                Do While rd.Read
                    ' Offset replaces the range held by rng, so each record lands one row below
                    ' the previous one at the header's width.
                    rng.Offset(1, 0)
                    rng.Value = rd.GetValues
                Loop

                app.ShowApplication(True)
                app = Nothing
            Finally
                If app IsNot Nothing Then app.Quit()
                TCurrentCursor.SetDefault()
            End Try
        End Sub
        ''' <summary>
        ''' Opens xlsfile read-write and points its pivot caches, its query tables, or both at
        ''' connectionString, refreshing each one. Excel is then shown with the workbook still
        ''' unsaved, so the user decides whether to keep the changes.
        ''' </summary>
        Public Shared Sub UpdateDatabaseConnections(ByVal xlsfile As String, ByVal connectionString As String, ByVal bPivotCaches As Boolean, ByVal bQueryTables As Boolean)
            Dim app As XlsApp = New XlsApp
            Try
                TCurrentCursor.SetWait()
                Dim wb As XlsWorkbook = app.OpenWorkbook(xlsfile, False)

                ' Pivot caches receive connectionString unchanged, without the "OLEDB;" prefix
                ' that RefreshSqlPivotCache adds.
                If bPivotCaches Then wb.ConnectPivotCaches(connectionString)
                If bQueryTables Then wb.ConnectQueryTables(connectionString)

                app.ShowApplication(True)
                app = Nothing
            Finally
                If app IsNot Nothing Then app.Quit()
                TCurrentCursor.SetDefault()
            End Try
        End Sub
        Public Shared Sub ConnectPivotCaches(ByVal xlsfile As String, ByVal connectionString As String)
            UpdateDatabaseConnections(xlsfile, connectionString, True, False)
        End Sub
        ''' <summary>
        ''' Points the cache of each given pivot table at newSourceRange and refreshes it. The
        ''' thread culture is TConvert.Culture_enUS for the late-bound calls and is restored
        ''' afterward, even on failure.
        ''' </summary>
        Public Shared Sub RefreshExcelPivotTables(ByVal pta() As XlsPivotTable, ByVal newSourceRange As String)
            Dim cacheObj As Object
            Dim pt As XlsPivotTable
            Dim caches As New System.Collections.ArrayList
            Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Try
                Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                For Each pt In pta
                    cacheObj = pt.GetPivotCacheObj
                    If Not caches.Contains(cacheObj) Then
                        cacheObj.SourceData = newSourceRange
                        cacheObj.Refresh()
                    End If
                Next
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = savedCulture
            End Try
            caches.Clear()
        End Sub

        ''' <summary>
        ''' Owns one Excel Application COM object; XlsWorkbook objects opened or created through it
        ''' keep a reference back. Its use ends either with Quit or Dispose, which close every
        ''' workbook and quit Excel, or with ShowApplication(True), which leaves Excel running for
        ''' the user and releases this side's reference.
        ''' </summary>
        Public Class XlsApp
            Implements IDisposable
            ''' <summary>
            ''' Late-bound Excel Application. Quit sets it to Nothing, after which further Quit
            ''' calls do nothing.
            ''' </summary>
            Private m_App As Object
            ''' <summary>
            ''' Calculation mode captured before the first switch to manual. Nothing means this
            ''' object has not overridden Excel's mode.
            ''' </summary>
            Private m_InitCalcMode As Object
            ''' <summary>
            ''' With getobject True, an already running Excel is attached. GetObject throws when
            ''' none is running, and the jump then starts a new instance; Exit Sub skips that
            ''' creation when attaching worked.
            ''' </summary>
            Public Sub New(ByVal getobject As Boolean)
                If getobject Then
                    Try
                        Me.m_App = Microsoft.VisualBasic.GetObject(, "Excel.Application")
                    Catch ex As Exception
                        'will throw an exception if no Excel instance is alive
                        GoTo CreateNewInstance
                    End Try
                    Exit Sub
                End If
CreateNewInstance:
                Me.m_App = CreateObject("Excel.Application")
            End Sub
            Public Sub New()
                Me.New(False)
            End Sub
            ''' <summary>
            ''' Fetched from Excel on each use; every workbook-opening method goes through it.
            ''' </summary>
            Private ReadOnly Property WorkbooksObject() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_App, "Workbooks")
                End Get
            End Property
            Public ReadOnly Property Version() As String
                Get
                    Return CStr(TComInterop.GetPropertyInternational(Me.m_App, "Version"))
                End Get
            End Property
            ''' <summary>
            ''' Switching to manual saves the current mode only the first time, so repeated manual
            ''' calls keep the original. Switching back restores that mode and clears the saved
            ''' value; it does nothing if no manual switch was made.
            ''' </summary>
            Public Sub ToggleManualCalculationMode(ByVal bManual As Boolean)
                If bManual Then
                    If Me.m_InitCalcMode Is Nothing Then
                        Me.m_InitCalcMode = TComInterop.GetPropertyInternational(Me.m_App, "Calculation")
                    End If
                    TComInterop.SetPropertyInternational(Me.m_App, "Calculation", -4135) 'xlCalculationManual
                Else
                    If Me.m_InitCalcMode IsNot Nothing Then
                        TComInterop.SetPropertyInternational(Me.m_App, "Calculation", Me.m_InitCalcMode)
                        Me.m_InitCalcMode = Nothing
                    End If
                End If
            End Sub
            ''' <summary>
            ''' Workbooks.Add with a file path creates a new unsaved workbook based on that file and
            ''' leaves the file itself untouched.
            ''' </summary>
            Public Function OpenNewWorkbook(ByVal file As String) As XlsWorkbook
                Dim wb As Object = TComInterop.InvokeMethodInternational(Me.WorkbooksObject, "Add", file)
                Return New XlsWorkbook(Me, wb)
            End Function
            ''' <summary>
            ''' The readOnly flag goes in the third positional argument of Workbooks.Open.
            ''' </summary>
            Public Function OpenWorkbook(ByVal file As String, ByVal [readOnly] As Boolean) As XlsWorkbook
                Dim wb As Object = TComInterop.InvokeMethodInternational(Me.WorkbooksObject, "Open", file, 0, [readOnly])
                Return New XlsWorkbook(Me, wb)
            End Function
            ''' <summary>
            ''' Opens a delimited text file as a new workbook. The delimiter comes from the list
            ''' separator of TConvert.Culture_enUS: a leading ';' or ',' sets Excel's semicolon or
            ''' comma flag, and any other character is passed as a custom delimiter. The decimal
            ''' separator comes from the same culture, so numbers are parsed the same way whatever
            ''' the user's regional settings.
            ''' </summary>
            Public Function OpenTextWorkbook(ByVal file As String, ByVal newSheetName As String, ByVal datatypes As TMsoExcel.XlColumnDataType()) As XlsWorkbook
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Dim semicolonDetected, commaDetected, otherDelimiterDetected As Boolean
                Dim listSeparator, decimalSeparator As String
                Dim wbk As XlsWorkbook
                Try
                    Dim enusCulture As CultureInfo = TConvert.Culture_enUS
                    Threading.Thread.CurrentThread.CurrentCulture = enusCulture
                    listSeparator = enusCulture.TextInfo.ListSeparator
                    ' An empty list separator falls back to a comma, so listSeparator(0) below
                    ' never indexes an empty string.
                    If (Len(listSeparator) = 0) Then listSeparator = ","
                    decimalSeparator = enusCulture.NumberFormat.NumberDecimalSeparator

                    semicolonDetected = False
                    commaDetected = False
                    otherDelimiterDetected = False

                    Dim delimiter As String = String.Empty
                    If listSeparator(0) = ";"c Then
                        semicolonDetected = True
                    ElseIf listSeparator(0) = ","c Then
                        commaDetected = True
                    Else
                        otherDelimiterDetected = True
                        delimiter = listSeparator
                    End If
                    Dim colDataTypes As Object
                    ' Excel's column info is an n-by-2 array of 1-based column numbers and type
                    ' codes, so {Text, General} becomes {{1, Text}, {2, General}}. With no types,
                    ' Type.Missing lets Excel choose.
                    If datatypes Is Nothing OrElse datatypes.Length = 0 Then
                        colDataTypes = Type.Missing
                    Else
                        Dim colCount As Integer = datatypes.Length
                        Dim aDatatypes(colCount - 1, 1) As Object
                        Do While colCount > 0
                            colCount -= 1
                            aDatatypes(colCount, 0) = colCount + 1
                            aDatatypes(colCount, 1) = datatypes(colCount)
                        Loop
                        colDataTypes = aDatatypes
                    End If

                    ' Late-bound call whose positional arguments follow Excel's OpenText order.
                    ' The consecutive-delimiter, tab and space flags are False, and the column
                    ' info and decimal separator sit near the end.
                    m_App.Workbooks.OpenText(file, 2, 1, 1, 1, False, False, _
                        semicolonDetected, commaDetected, False, otherDelimiterDetected, delimiter, _
                        colDataTypes, , decimalSeparator)

                    ' The opened workbook is taken as Excel's active workbook right after
                    ' OpenText.
                    Dim excelWbk As Object = m_App.ActiveWorkbook
                    ' A non-empty name renames the first sheet, with anything after its last dot
                    ' removed, so "report.v2" becomes "report". This rename does not go through
                    ' XlsWorksheet.Rename, so no characters are replaced and no 31-character cut
                    ' happens here.
                    If Len(newSheetName) Then
                        Dim excelWksh As Object = excelWbk.Worksheets.Item(1)
                        excelWksh.Name = System.IO.Path.GetFileNameWithoutExtension(newSheetName)
                    End If
                    wbk = New XlsWorkbook(Me, excelWbk)
                Finally
                    ' Restored even when OpenText throws, so the caller's culture is not left
                    ' changed.
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
                Return wbk
            End Function
            Public Function OpenTextWorkbook(ByVal file As String, ByVal newSheetName As String) As XlsWorkbook
                Return OpenTextWorkbook(file, newSheetName, Nothing)
            End Function
            ''' <summary>
            ''' Each shutdown step sits in its own Try, so a failing step does not skip the next
            ''' one. Errors are traced, not rethrown.
            ''' </summary>
            Public Sub Quit()
                If Me.m_App IsNot Nothing Then
                    Try
                        ' Closes every workbook open in this Excel instance, including the user's
                        ' own workbooks when the instance was attached rather than created.
                        TComInterop.InvokeMethodInternational(Me.WorkbooksObject, "Close")
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                    Try
                        Me.ToggleManualCalculationMode(False)
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                    Try
                        TComInterop.InvokeMethodInternational(Me.m_App, "Quit")
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                End If
                Me.m_App = Nothing
            End Sub
            ''' <summary>
            ''' A fixed numeric code is passed instead of a template path, so the new workbook is
            ''' not based on any file.
            ''' </summary>
            Public Function CreateWorkbook() As XlsWorkbook
                Dim wb As Object = TComInterop.InvokeMethodInternational(Me.WorkbooksObject, "Add", -4167)
                Return New XlsWorkbook(Me, wb)
            End Function
            Public Function CreateWorkbook(ByVal tmpl As String) As XlsWorkbook
                Dim wb As Object = TComInterop.InvokeMethodInternational(Me.WorkbooksObject, "Add", tmpl)
                Return New XlsWorkbook(Me, wb)
            End Function
            ''' <summary>
            ''' Runs a macro by name in this Excel instance. Failures are logged and swallowed, so
            ''' callers cannot tell whether the macro ran.
            ''' </summary>
            Public Sub RunMacro(ByVal macro As String)
                Trace.WriteLine("RunMacro: [" & macro & "]")
                Try
                    TComInterop.InvokeMethodInternational(Me.m_App, "Run", macro)
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try
            End Sub
            ''' <summary>
            ''' Invokes "Value" on the application object with v; any failure is logged and
            ''' swallowed.
            ''' </summary>
            Public Sub SetValue(ByVal v As String)
                Try
                    TComInterop.InvokeMethodInternational(Me.m_App, "Value", v)
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try
            End Sub
            ''' <summary>
            ''' Makes Excel visible and accepting user input. With release, the calculation mode is
            ''' restored and the COM reference is released. The forced collection and finalizer wait
            ''' let remaining runtime wrappers let go of Excel as well, so its lifetime passes to
            ''' the user; callers clear their own reference afterward.
            ''' </summary>
            Public Sub ShowApplication(ByVal release As Boolean)
                TComInterop.SetPropertyInternational(Me.m_App, "Visible", True)
                TComInterop.SetPropertyInternational(Me.m_App, "Interactive", True)
                If release Then
                    Try
                        Me.ToggleManualCalculationMode(False)
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                    End Try
                    TComInterop.ReleaseComObject(Me.m_App)
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            End Sub
            Public Sub Calculate()
                TComInterop.InvokeMethodInternational(Me.m_App, "Calculate")
            End Sub
            ''' <summary>
            ''' Disposing quits Excel and closes all its workbooks, so an instance meant to stay
            ''' open for the user is not disposed.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Me.Quit()
            End Sub
        End Class
        ''' <summary>
        ''' Wraps one Excel workbook for an XlsApp. It caches XlsWorksheet wrappers so repeated
        ''' lookups of the same sheet object reuse one wrapper. Most late-bound calls run under
        ''' TConvert.Culture_enUS and restore the caller's culture in a Finally.
        ''' </summary>
        Public Class XlsWorkbook
            Implements IDisposable
            Private m_App As XlsApp
            Private m_Wbk As Object
            ''' <summary>
            ''' Worksheet wrappers handed out so far. Dispose disposes them and sets this to
            ''' Nothing, after which lookups through GetWorksheetByWsObj fail.
            ''' </summary>
            Private m_Worksheets As New ArrayList
            Friend Sub New(ByVal app As XlsApp, ByVal wbk As Object)
                Me.m_App = app
                Me.m_Wbk = wbk
            End Sub
            ''' <summary>
            ''' Releases each cached sheet wrapper before the workbook COM object. The workbook
            ''' itself stays open in Excel.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If Me.m_Worksheets IsNot Nothing Then
                    Dim ws As XlsWorksheet
                    For Each ws In Me.m_Worksheets
                        ws.Dispose()
                    Next
                    Me.m_Worksheets = Nothing
                End If
                TComInterop.ReleaseComObject(Me.m_Wbk)
                Me.m_App = Nothing
            End Sub
            ''' <summary>
            ''' Friend accessor that OpenWorkbookInteractive and CreateExternalPivotTable use for
            ''' late-bound calls on the COM workbook.
            ''' </summary>
            Friend ReadOnly Property WorkbookObject() As Object
                Get
                    Return Me.m_Wbk
                End Get
            End Property
            Private ReadOnly Property WorksheetsObject() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_Wbk, "Worksheets")
                End Get
            End Property
            Public ReadOnly Property WorksheetsCount() As Integer
                Get
                    Return CInt(TComInterop.GetPropertyInternational(Me.WorksheetsObject, "Count"))
                End Get
            End Property
            ''' <summary>
            ''' Matching uses reference identity on the COM object. A sheet returned as the same
            ''' runtime object gets its existing wrapper; anything else is wrapped and added to the
            ''' cache.
            ''' </summary>
            Private Function GetWorksheetByWsObj(ByVal wsobj As Object) As XlsWorksheet
                Dim ws As XlsWorksheet
                For Each ws In Me.m_Worksheets
                    If ws.WorksheetObject Is wsobj Then
                        Return ws
                    End If
                Next
                ws = New XlsWorksheet(Me, wsobj)
                Me.m_Worksheets.Add(ws)
                Return ws
            End Function
            ''' <summary>
            ''' index is Object, so both a sheet name and a 1-based position reach Worksheets.Item.
            ''' With throwException False, a bad name or position is traced and Nothing is returned.
            ''' </summary>
            Private Function GetWorksheetByIndex(ByVal index As Object, ByVal throwException As Boolean) As XlsWorksheet
                Dim wsobj As Object
                If throwException Then
                    wsobj = TComInterop.GetPropertyInternational(Me.WorksheetsObject, "Item", index)
                Else
                    Try
                        wsobj = TComInterop.GetPropertyInternational(Me.WorksheetsObject, "Item", index)
                    Catch ex As Exception
                        Trace.WriteLine(ex)
                        Return Nothing
                    End Try
                End If
                Return Me.GetWorksheetByWsObj(wsobj)
            End Function
            Public Function GetWorksheet(ByVal name As String, ByVal throwException As Boolean) As XlsWorksheet
                Return Me.GetWorksheetByIndex(name, throwException)
            End Function
            Public Function GetWorksheet(ByVal name As String) As XlsWorksheet
                Return Me.GetWorksheetByIndex(name, True)
            End Function
            Public Function GetWorksheetAt(ByVal index As Integer, ByVal throwException As Boolean) As XlsWorksheet
                Return Me.GetWorksheetByIndex(index, throwException)
            End Function
            Public Function GetWorksheetAt(ByVal index As Integer) As XlsWorksheet
                Return Me.GetWorksheetByIndex(index, True)
            End Function
            ''' <summary>
            ''' Cursor-style enumeration: index is advanced past the returned sheet, and values of 0
            ''' or less restart at 1. With three sheets, calls starting at 0 return sheets 1, 2 and
            ''' 3, then Nothing with index left at 4.
            ''' </summary>
            Public Function EnumWorksheets(ByRef index As Integer) As XlsWorksheet
                If index <= 0 Then
                    index = 1
                End If
                If index > Me.WorksheetsCount Then Return Nothing
                EnumWorksheets = Me.GetWorksheetAt(index)
                index += 1
            End Function
            ''' <summary>
            ''' Walks the Worksheets collection in order, wrapping each sheet through the cache.
            ''' </summary>
            Public Function GetAllWorksheets() As XlsWorksheet()
                Dim arr As New ArrayList
                Dim wsobj As Object
                For Each wsobj In CType(TComInterop.GetPropertyInternational(Me.m_Wbk, "Worksheets"), System.Collections.IEnumerable)
                    arr.Add(Me.GetWorksheetByWsObj(wsobj))
                Next
                Return CType(arr.ToArray(GetType(XlsWorksheet)), XlsWorksheet())
            End Function
            ''' <summary>
            ''' Uses Sheets rather than Worksheets, so a chart sheet in first place is the one
            ''' activated.
            ''' </summary>
            Public Sub ActivateFirstSheet()
                Dim shts As Object = TComInterop.GetPropertyInternational(Me.m_Wbk, "Sheets")
                Dim sht As Object = TComInterop.GetPropertyInternational(shts, "Item", 1)
                TComInterop.InvokeMethodInternational(sht, "Activate")
            End Sub
            ''' <summary>
            ''' With bDeleteExisting set, an existing file is deleted first so SaveAs does not stop on an overwrite prompt. A
            ''' failed delete is ignored and left to SaveAs.
            ''' </summary>
            Public Sub SaveAs(ByVal file As String, ByVal bDeleteExisting As Boolean)
                Try
                    If bDeleteExisting AndAlso System.IO.File.Exists(file) Then System.IO.File.Delete(file)
                Catch
                End Try
                ' The comparison ignores case, so "Report.XLSX" takes the first branch. Every
                ' other extension, including .xlsm and .xls, gets the second format code.
                If 0 = String.Compare(System.IO.Path.GetExtension(file), ".xlsx", True) Then
                    TComInterop.InvokeMethodInternational(Me.m_Wbk, "SaveAs", file, 51)
                Else
                    TComInterop.InvokeMethodInternational(Me.m_Wbk, "SaveAs", file, -4143)
                End If

            End Sub
            Public Sub Close(ByVal bSave As Boolean)
                TComInterop.InvokeMethodInternational(Me.m_Wbk, "Close", bSave)
            End Sub
            ''' <summary>
            ''' Resolves a workbook-level name to its range and wraps that range with the cached
            ''' wrapper of the sheet it is on. With throwException False, an unknown name, or one
            ''' whose RefersToRange fails, is traced and Nothing is returned.
            ''' </summary>
            Public Function GetNamedRange(ByVal name As String, ByVal throwException As Boolean) As XlsRange
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Dim rName As Object
                    Dim rg As Object
                    If throwException Then
                        rName = Me.m_Wbk.Names.Item(name)
                        rg = rName.RefersToRange
                    Else
                        Try
                            rName = Me.m_Wbk.Names.Item(name)
                            rg = rName
                            If rg Is Nothing Then
                                Return Nothing
                            End If
                            rg = rg.RefersToRange
                        Catch ex As Exception
                            Trace.WriteLine(ex)
                            Return Nothing
                        End Try
                    End If
                    Return New XlsRange(Me.GetWorksheetByWsObj(rg.Worksheet), rg)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Function
            ''' <summary>
            ''' This form does not throw, so callers check the result for Nothing.
            ''' </summary>
            Public Function GetNamedRange(ByVal name As String) As XlsRange
                Return Me.GetNamedRange(name, False)
            End Function
            ''' <summary>
            ''' Default property, so wbk("Name") reads the named range's value. GetNamedRange(name)
            ''' returns Nothing for an unknown name, so reading Value then throws
            ''' NullReferenceException.
            ''' </summary>
            Public Default ReadOnly Property NameValue(ByVal name As String) As Object
                Get
                    Dim rg As XlsRange = Me.GetNamedRange(name)
                    Return rg.Value
                End Get
            End Property
            Public ReadOnly Property NameStringValue(ByVal name As String) As String
                Get
                    Return trig_lib.NStr(Me.NameValue(name))
                End Get
            End Property
            Public ReadOnly Property NameIntegerValue(ByVal name As String) As Integer
                Get
                    Return trig_lib.NInteger(Me.NameValue(name))
                End Get
            End Property
            Public ReadOnly Property NameDecimalValue(ByVal name As String) As Decimal
                Get
                    Return trig_lib.NDec(Me.NameValue(name))
                End Get
            End Property
            Public ReadOnly Property NameDateValue(ByVal name As String) As Date
                Get
                    Return trig_lib.NDate(Me.NameValue(name))
                End Get
            End Property
            Private ReadOnly Property PivotCachesObject() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_Wbk, "PivotCaches")
                End Get
            End Property
            ''' <summary>
            ''' Probes whether a pivot cache exists at a 1-based index; any exception from Item
            ''' becomes False. The inner Return still passes through the outer Finally, so the
            ''' culture is restored on both results.
            ''' </summary>
            Public Function CheckPivotCache(ByVal index As Integer) As Boolean
                Dim oCache As Object
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Try
                        Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                        oCache = Me.m_Wbk.PivotCaches.Item(index)
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Function
            ''' <summary>
            ''' Reconfigures one cache as an SQL query. "OLEDB;" is prefixed here, so
            ''' connectionString must be given without it, unlike ConnectPivotCaches, which sets the
            ''' string as given. Refresh runs the new command at once, and any error propagates.
            ''' </summary>
            Public Sub RefreshSqlPivotCache(ByVal index As Integer, ByVal connectionString As String, ByVal commandText As String)
                Trace.WriteLine("RefreshSqlPivotCache - nouvelle commande:" & vbCrLf & TString.PrefixLines(commandText, vbTab))
                Dim oCache As Object
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    oCache = Me.m_Wbk.PivotCaches.Item(index)
                    oCache.Connection = "OLEDB;" & connectionString
                    oCache.CommandText = commandText
                    oCache.CommandType = 2 'xlCmdSQL
                    oCache.Refresh()
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' Points one cache at a worksheet range given as text and refreshes it. An error from
            ''' Excel propagates after the culture is restored.
            ''' </summary>
            Public Sub RefreshExcelPivotCache(ByVal index As Integer, ByVal range As String)
                Trace.WriteLine("RefreshPivotCache - index: [" & CStr(index) & "], nouvelle source: [" & range & "]")
                Dim oCache As Object
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    oCache = Me.m_Wbk.PivotCaches.Item(index)
                    oCache.SourceData = range
                    oCache.Refresh()
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' An empty or Nothing newSourceRange only refreshes the caches; otherwise each cache
            ''' is first pointed at that same range. Any failure stops the loop and propagates.
            ''' </summary>
            Public Sub RefreshAllPivotCaches(ByVal newSourceRange As String)
                If Len(newSourceRange) = 0 Then
                    Trace.WriteLine("RefreshAllPivotCaches")
                Else
                    Trace.WriteLine("RefreshAllPivotCaches - nouvelle source: [" & newSourceRange & "]")
                End If
                Dim oCache As Object
                Dim oCaches As Object
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    oCaches = Me.m_Wbk.PivotCaches
                    For Each oCache In CType(oCaches, System.Collections.IEnumerable)
                        If Len(newSourceRange) Then
                            oCache.SourceData = newSourceRange
                        End If
                        oCache.Refresh()
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try

            End Sub
            Public Sub RefreshAllPivotCaches()
                Me.RefreshAllPivotCaches(String.Empty)
            End Sub
            ''' <summary>
            ''' A cursor starting at 0 makes EnumWorksheets begin at sheet 1, and the loop ends when
            ''' it returns Nothing. The worksheet method logs failing tables, so one bad table does
            ''' not stop the loop.
            ''' </summary>
            Public Sub RefreshAllPivotTables()
                Dim i As Integer = 0
                Dim ws As TMsoExcel.XlsWorksheet
                While True
                    ws = Me.EnumWorksheets(i)
                    If ws Is Nothing Then Exit Sub
                    ws.RefreshAllPivotTables()
                End While
            End Sub
            ''' <summary>
            ''' Sets each pivot cache's connection verbatim and refreshes it, walking 1-based
            ''' positions up to the count read once at the start. A failing refresh stops the loop
            ''' and propagates.
            ''' </summary>
            Public Sub ConnectPivotCaches(ByVal connectionString As String)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Dim last As Integer
                    Dim i As Integer
                    Dim oCache As Object
                    last = Me.m_Wbk.PivotCaches.Count
                    For i = 1 To last
                        oCache = Me.m_Wbk.PivotCaches.Item(i)
                        oCache.Connection = connectionString
                        oCache.Refresh()
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            Public ReadOnly Property PivotCachesCount() As Integer
                Get
                    Dim cachesObj As Object = TComInterop.InvokeMethodInternational(Me.m_Wbk, "PivotCaches")
                    Return CInt(TComInterop.GetPropertyInternational(cachesObj, "Count"))
                End Get
            End Property
            ''' <summary>
            ''' Points every query table on every worksheet at connectionString and refreshes it. A
            ''' failure stops the loop and propagates.
            ''' </summary>
            Public Sub ConnectQueryTables(ByVal connectionString As String)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Dim qt As Object
                    Dim wks As Object
                    For Each wks In CType(Me.m_Wbk.Worksheets, System.Collections.IEnumerable)
                        For Each qt In CType(wks.QueryTables, System.Collections.IEnumerable)
                            qt.Connection = connectionString
                            qt.Refresh()
                        Next
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' Only an array result from LinkSources is walked; any other result ends the method
            ''' with nothing to break. Each link is broken with the same type code passed to
            ''' LinkSources.
            ''' </summary>
            Public Sub BreakAllExcelLinks()
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Dim links As Object = Me.m_Wbk.LinkSources(1)
                    If Not TypeOf links Is System.Array Then Exit Sub

                    Dim linkNames As System.Array = CType(links, System.Array)
                    Dim linkName As String
                    For Each linkName In linkNames
                        Me.m_Wbk.BreakLink(linkName, 1)
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' Collects the pivot tables on every worksheet, each tied to its sheet's cached
            ''' wrapper so FreezePanesAtDataBody can activate that sheet.
            ''' </summary>
            Public Function GetAllPivotTables() As XlsPivotTable()
                Dim arr As New ArrayList
                Dim wks, pvt As Object
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    For Each wks In CType(Me.m_Wbk.Worksheets, System.Collections.IEnumerable)
                        For Each pvt In CType(wks.PivotTables, System.Collections.IEnumerable)
                            arr.Add(New XlsPivotTable(Me.GetWorksheetByWsObj(wks), pvt))
                        Next
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
                Return CType(arr.ToArray(GetType(TMsoExcel.XlsPivotTable)), TMsoExcel.XlsPivotTable())
            End Function
        End Class
        ''' <summary>
        ''' Wraps one worksheet COM object together with its owning XlsWorkbook. Instances come from
        ''' the workbook's cache, and XlsRange and XlsPivotTable objects made from it keep a
        ''' reference back.
        ''' </summary>
        Public Class XlsWorksheet
            Implements IDisposable
            Private m_Wbk As XlsWorkbook
            Private m_Ws As Object
            Friend Sub New(ByVal wbk As XlsWorkbook, ByVal ws As Object)
                Me.m_Wbk = wbk
                Me.m_Ws = ws
            End Sub
            ''' <summary>
            ''' Releases the COM sheet; the workbook's Dispose calls this for each cached wrapper.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                TComInterop.ReleaseComObject(Me.m_Ws)
                Me.m_Wbk = Nothing
            End Sub
            Public ReadOnly Property Workbook() As XlsWorkbook
                Get
                    Return Me.m_Wbk
                End Get
            End Property
            ''' <summary>
            ''' Friend so XlsWorkbook can match cached wrappers against sheet objects and CopyAfter
            ''' can reach the target sheet.
            ''' </summary>
            Friend ReadOnly Property WorksheetObject() As Object
                Get
                    Return Me.m_Ws
                End Get
            End Property
            Public ReadOnly Property Name() As String
                Get
                    Return CStr(TComInterop.GetPropertyInternational(Me.m_Ws, "Name"))
                End Get
            End Property
            Public ReadOnly Property UsedRange() As XlsRange
                Get
                    Dim rg As Object = TComInterop.GetPropertyInternational(Me.m_Ws, "UsedRange")
                    Return New XlsRange(Me, rg)
                End Get
            End Property
            ''' <summary>
            ''' Default property, so sht("A1:C1") yields an XlsRange for that address.
            ''' </summary>
            Public Default ReadOnly Property Range(ByVal address As String) As XlsRange
                Get
                    Dim rg As Object = TComInterop.GetPropertyInternational(Me.m_Ws, "Range", address)
                    Return New XlsRange(Me, rg)
                End Get
            End Property
            Public Sub Activate()
                TComInterop.InvokeMethodInternational(Me.m_Ws, "Activate")
            End Sub
            ''' <summary>
            ''' For each pivot table, fields from PivotFields and then from DataFields are appended
            ''' in that order; nothing removes a field that appears in both.
            ''' </summary>
            Public Function GetAllPivotTablesFields() As XlsPivotField()
                Dim arr As New ArrayList
                Dim pvt, pvtFields, fld As Object
                Dim fields() As Object
                Dim i As Integer
                pvtFields = TComInterop.GetPropertyInternational(Me.m_Ws, "PivotTables")
                For Each pvt In CType(pvtFields, System.Collections.IEnumerable)
                    fields = New Object() { _
                        TComInterop.GetPropertyInternational(pvt, "PivotFields"), _
                        TComInterop.GetPropertyInternational(pvt, "DataFields")}
                    For i = 0 To fields.Length - 1
                        For Each fld In CType(fields(i), System.Collections.IEnumerable)
                            arr.Add(New XlsPivotField(fld))
                        Next
                    Next
                Next
                Return CType(arr.ToArray(GetType(XlsPivotField)), XlsPivotField())
            End Function
            ''' <summary>
            ''' Each table is refreshed in its own Try, so a failing table is logged and the rest
            ''' are still refreshed.
            ''' </summary>
            Public Sub RefreshAllPivotTables()
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Dim pts As Object = Me.m_Ws.PivotTables
                    Dim i As Integer = 1
                    Dim pt As Object
                    For Each pt In CType(pts, System.Collections.IEnumerable)
                        Try
                            pt.RefreshTable()
                        Catch ex As Exception
                            TLog.LogWrite(ex)
                        End Try
                        i += 1
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' index is the 1-based number that Excel's Columns.Item takes; HideRow works the same
            ''' way on rows.
            ''' </summary>
            Public Sub HideColumn(ByVal index As Integer)
                Dim cols As Object = TComInterop.GetPropertyInternational(Me.m_Ws, "Columns")
                Dim col As Object = TComInterop.GetPropertyInternational(cols, "Item", index)
                TComInterop.SetPropertyInternational(col, "Hidden", True)
            End Sub
            Public Sub HideRow(ByVal index As Integer)
                Dim rows As Object = TComInterop.GetPropertyInternational(Me.m_Ws, "Rows")
                Dim row As Object = TComInterop.GetPropertyInternational(rows, "Item", index)
                TComInterop.SetPropertyInternational(row, "Hidden", True)
            End Sub
            ''' <summary>
            ''' An empty or Nothing password protects the sheet without a password.
            ''' </summary>
            Public Sub Protect(ByVal password As String)
                If Len(password) = 0 Then
                    TComInterop.InvokeMethodInternational(Me.m_Ws, "Protect")
                Else
                    TComInterop.InvokeMethodInternational(Me.m_Ws, "Protect", password)
                End If
            End Sub
            ''' <summary>
            ''' Empty names are ignored. Colons and both kinds of slash become spaces, and the
            ''' result is cut to 31 characters, so "Q1/Q2:North" becomes "Q1 Q2 North". Any other
            ''' characters go to Excel unchanged.
            ''' </summary>
            Public Sub Rename(ByVal newName As String)
                If Len(newName) = 0 Then Exit Sub
                newName = newName.Replace(":"c, " "c)
                newName = newName.Replace("\"c, " "c)
                newName = newName.Replace("/"c, " "c)
                If Len(newName) > 31 Then newName = newName.Substring(0, 31)
                TComInterop.SetPropertyInternational(Me.m_Ws, "Name", newName)
            End Sub
            ''' <summary>
            ''' Adds an external pivot cache to the workbook, sets it up as an SQL command over
            ''' datasourceConnectionString, and creates the pivot table at targetCell. An empty
            ''' tableName takes the sheet's name. The connection string is set as given.
            ''' </summary>
            Public Sub CreateExternalPivotTable(ByVal tableName As String, ByVal targetCell As String, ByVal datasourceConnectionString As String, ByVal datasourceCommand As String, ByVal pivotstruct As XlPivotTableStructure)
                If Len(tableName) = 0 Then tableName = CStr(Me.m_Ws.Name)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Dim pvtCache As Object
                Dim pvt As Object
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    ' m_Wbk is the XlsWorkbook wrapper, so WorkbookObject supplies the COM
                    ' workbook for the late-bound call.
                    pvtCache = Me.m_Wbk.WorkbookObject.PivotCaches.Add(2) 'xlExternal
                    pvtCache.Connection = datasourceConnectionString
                    pvtCache.CommandType = 2 'xlCmdSQL
                    pvtCache.CommandText = datasourceCommand
                    pvt = pvtCache.CreatePivotTable(Me.m_Ws.Range(targetCell), tableName)

                    ' Fields are placed only when a layout is given; otherwise the pivot table is
                    ' left empty.
                    If Not pivotstruct Is Nothing Then
                        SetupPivotTableStruct(pvt, pivotstruct)
                    End If
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            Public Sub CreateExternalPivotTable(ByVal tableName As String, ByVal targetCell As String, ByVal datasourceConnectionString As String, ByVal datasourceCommand As String)
                CreateExternalPivotTable(tableName, targetCell, datasourceConnectionString, datasourceCommand, Nothing)
            End Sub
            ''' <summary>
            ''' Data fields come first, then the data pivot field's orientation, then the row and
            ''' column fields, with subtotaled fields placed before plain ones on each axis. A
            ''' failure while setting the data orientation is logged and setup continues.
            ''' </summary>
            Private Sub SetupPivotTableStruct(ByVal pvt As Object, ByVal [struct] As XlPivotTableStructure)
                SetupPivotTableFields(pvt, [struct].DataFields, XlPivotFieldOrientation.xlDataField, False)
                Try
                    pvt.DataPivotField.Orientation = [struct].DataFieldOrientation
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try
                SetupPivotTableFields(pvt, [struct].SubtotalRowfields, XlPivotFieldOrientation.xlRowField, True)
                SetupPivotTableFields(pvt, [struct].RowFields, XlPivotFieldOrientation.xlRowField, False)
                SetupPivotTableFields(pvt, [struct].SubtotalColumnFields, XlPivotFieldOrientation.xlColumnField, True)
                SetupPivotTableFields(pvt, [struct].ColumnFields, XlPivotFieldOrientation.xlColumnField, False)
            End Sub
            ''' <summary>
            ''' Each field is handled in its own Try, so an unknown name is logged and the rest are
            ''' still placed. The subtotal flag is written only for row and column orientations.
            ''' </summary>
            Private Sub SetupPivotTableFields(ByVal tbl As Object, ByVal fields As System.Collections.Specialized.StringCollection, ByVal orientation As XlPivotFieldOrientation, ByVal subtotals As Boolean)
                Dim fieldName As String
                Dim fld As Object
                For Each fieldName In fields
                    Try
                        fld = tbl.PivotFields(fieldName)
                        fld.Orientation = orientation
                        If orientation = TMsoExcel.XlPivotFieldOrientation.xlRowField OrElse orientation = TMsoExcel.XlPivotFieldOrientation.xlColumnField Then
                            fld.Subtotals(1) = subtotals
                        End If
                    Catch ex As Exception
                        TLog.LogWrite(ex)
                    End Try
                Next
            End Sub
            ''' <summary>
            ''' Adds a query table at targetCell fed by datasourceConnectionString and runs
            ''' datasourceCommand. Refresh(False) waits for the data rather than fetching in the
            ''' background.
            ''' </summary>
            Public Sub CreateQueryTable(ByVal tableName As String, ByVal targetCell As String, ByVal datasourceConnectionString As String, ByVal datasourceCommand As String)
                If Len(tableName) = 0 Then tableName = CStr(Me.m_Ws.Name)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Dim qt As Object
                Dim rng As Object
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    rng = Me.m_Ws.Range(targetCell)
                    qt = Me.m_Ws.QueryTables.Add(datasourceConnectionString, rng)
                    qt.CommandText = datasourceCommand
                    qt.Refresh(False)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' The named After argument puts the copy right behind ws, in ws's workbook, which may
            ''' differ from this sheet's workbook. ConvertMultipleFilesToXls relies on this to copy
            ''' between workbooks.
            ''' </summary>
            Public Sub CopyAfter(ByVal ws As XlsWorksheet)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Me.m_Ws.Copy(After:=ws.m_Ws)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' Excel alerts are switched off so the delete needs no confirmation, then switched
            ''' back on. Afterward this wrapper holds nothing and must not be used, although the
            ''' workbook's cache still lists it.
            ''' </summary>
            Public Sub Delete()
                Dim excelApp As Object = TComInterop.GetPropertyInternational(Me.m_Ws, "Application")
                TComInterop.SetPropertyInternational(excelApp, "DisplayAlerts", False)
                TComInterop.InvokeMethodInternational(Me.m_Ws, "Delete")
                TComInterop.SetPropertyInternational(excelApp, "DisplayAlerts", True)
                Me.m_Wbk = Nothing
                Me.m_Ws = Nothing
            End Sub
            ''' <summary>
            ''' Writes dt at the 1-based column and row: an optional header row of column names,
            ''' then the data rows in blocks of up to 50 rows per Value assignment. rng starts one
            ''' row high across all columns, so column 2, row 5 and three columns give B5:D5.
            ''' </summary>
            Public Sub WriteDataTable(ByVal dt As DataTable, ByVal column As Integer, ByVal row As Integer, ByVal writeHeader As Boolean, ByVal copyDataRow As Boolean)
                Dim bCount As Integer
                Dim i, j, k As Integer
                Dim iColTotal As Integer = dt.Columns.Count
                Dim data(0, iColTotal - 1) As Object
                Dim dataColumn1 As DataColumn
                Dim dr As DataRow
                Dim sEndColumn As String = TMsoExcel.GetColumnIndex(column + (iColTotal - 1))
                Dim rowCount As Integer
                Dim sEndRow As String
                Dim rng As TMsoExcel.XlsRange
                sEndRow = row.ToString(NumberFormatInfo.InvariantInfo)
                rng = Me(TMsoExcel.GetColumnIndex(column) & sEndRow & ":" & sEndColumn & sEndRow)
                If writeHeader Then
                    'write columns in 1st row
                    j = 0
                    For Each dataColumn1 In dt.Columns
                        data(0, j) = dataColumn1.ColumnName
                        j += 1
                    Next
                    rng.Value = data
                    ' Offset moves rng itself, so the data starts one row under the header.
                    rng.Offset(1, 0)
                End If
                ' copyDataRow copies the first data row's current content and format onto the rows
                ' below it before any data is written, so with 10 rows it fills the next 9.
                If copyDataRow Then
                    If dt.Rows.Count > 1 Then
                        Dim rngCopie As TMsoExcel.XlsRange
                        rngCopie = rng.OffsetNew(1, 0)
                        ' A column count of 0 keeps the width, so only the height changes, to
                        ' Rows.Count - 1.
                        rngCopie.Resize(dt.Rows.Count - 1, 0)
                        rng.Copy(rngCopie)
                    End If
                End If
                ' Each block goes to Excel as one 2-D array rather than cell by cell, so 120 rows
                ' are written as blocks of 50, 50 and 20.
                bCount = 50
                data = CType(System.Array.CreateInstance(GetType(System.Object), bCount, iColTotal), Object(,))
                rng.Resize(bCount, 0)
                i = 0
                rowCount = dt.Rows.Count
                ' With no rows the loop never runs, and only the header, if requested, is written.
                While i < rowCount
                    ' For the last partial block, the array and rng shrink to the remaining rows,
                    ' so no blank rows are written past the table.
                    If (rowCount - i) < 50 Then
                        bCount = rowCount - i
                        data = CType(System.Array.CreateInstance(GetType(Object), bCount, iColTotal), Object(,))
                        rng.Resize(bCount, 0)
                    End If
                    For j = 0 To bCount - 1
                        dr = dt.Rows(i)
                        For k = 0 To iColTotal - 1
                            data(j, k) = dr(k)
                        Next
                        i += 1
                    Next
                    Try
                        rng.Value = data
                        ' After each block, rng moves down by the block height to the next empty
                        ' row.
                        rng.Offset(bCount, 0)
                    Catch ex As Exception
                        ' By this point i already counts the rows of the failed block, so the
                        ' message shows the row count reached after filling it.
                        Throw New Exception("WriteDataTable exception at bp=" & CStr(i), ex)
                    End Try
                End While

            End Sub
            Public Sub WriteDataTable(ByVal dt As DataTable, ByVal column As Integer, ByVal row As Integer)
                WriteDataTable(dt, column, row, True, False)
            End Sub
            Public Sub AutofitColumns()
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Me.m_Ws.UsedRange.Columns.Autofit()
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            ''' <summary>
            ''' Each pivot table's column range is fitted separately and failures are logged, so one
            ''' bad table does not stop the others.
            ''' </summary>
            Public Sub AutofitColumnsOnAllPivotTables()
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Dim pivots As Object = Me.m_Ws.PivotTables
                    Dim pvt As Object
                    For Each pvt In CType(pivots, System.Collections.IEnumerable)
                        Try
                            pvt.ColumnRange.Columns.Autofit()
                        Catch ex As Exception
                            TLog.LogWrite(ex)
                        End Try
                    Next
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
        End Class
        ''' <summary>
        ''' Wraps one Excel range together with its worksheet wrapper. Offset and Resize change the
        ''' range this object holds, while OffsetNew and the Range properties return new wrappers,
        ''' so every holder of a shared XlsRange sees it move.
        ''' </summary>
        Public Class XlsRange
            Private m_Ws As XlsWorksheet
            Private m_Rg As Object
            Friend Sub New(ByVal ws As XlsWorksheet, ByVal rg As Object)
                Me.m_Ws = ws
                Me.m_Rg = rg
            End Sub
            Public ReadOnly Property Worksheet() As XlsWorksheet
                Get
                    Return Me.m_Ws
                End Get
            End Property
            ''' <summary>
            ''' Friend so FreezePanesAtDataBody can make late-bound calls on the COM range.
            ''' </summary>
            Friend ReadOnly Property RangeObject() As Object
                Get
                    Return Me.m_Rg
                End Get
            End Property
            Public ReadOnly Property Count() As Integer
                Get
                    Return CInt(TComInterop.GetPropertyInternational(Me.m_Rg, "Count"))
                End Get
            End Property
            Public ReadOnly Property RowCount() As Integer
                Get
                    Dim rows As Object = TComInterop.GetPropertyInternational(Me.m_Rg, "Rows")
                    Return CInt(TComInterop.GetPropertyInternational(rows, "Count"))
                End Get
            End Property
            Public ReadOnly Property ColumnCount() As Integer
                Get
                    Dim cols As Object = TComInterop.GetPropertyInternational(Me.m_Rg, "Columns")
                    Return CInt(TComInterop.GetPropertyInternational(cols, "Count"))
                End Get
            End Property
            ''' <summary>
            ''' An XlsRange argument is returned unchanged. Any other value goes to Excel's
            ''' Range.Range, which resolves addresses relative to this range's top-left cell, so
            ''' "A1" on a range starting at C3 gives C3.
            ''' </summary>
            Public Default ReadOnly Property Range(ByVal cell As Object) As XlsRange
                Get
                    If TypeOf cell Is XlsRange Then Return CType(cell, XlsRange)
                    Dim rg As Object = TComInterop.GetPropertyInternational(Me.m_Rg, "Range", cell)
                    Return New XlsRange(Me.m_Ws, rg)
                End Get
            End Property
            ''' <summary>
            ''' XlsRange arguments are unwrapped to their COM ranges so Excel receives objects it
            ''' recognizes.
            ''' </summary>
            Public Default ReadOnly Property Range(ByVal cell1 As Object, ByVal cell2 As Object) As XlsRange
                Get
                    If TypeOf cell1 Is XlsRange Then cell1 = CType(cell1, XlsRange).RangeObject
                    If TypeOf cell2 Is XlsRange Then cell2 = CType(cell2, XlsRange).RangeObject
                    Dim rg As Object = TComInterop.GetPropertyInternational(Me.m_Rg, "Range", cell1, cell2)
                    Return New XlsRange(Me.m_Ws, rg)
                End Get
            End Property
            Public ReadOnly Property UsedRange() As XlsRange
                Get
                    Return Me.m_Ws.UsedRange
                End Get
            End Property
            ''' <summary>
            ''' For a multi-cell range, Excel exchanges a 2-D array; WriteDataTable relies on this
            ''' to write whole blocks.
            ''' </summary>
            Public Property Value() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_Rg, "Value")
                End Get
                Set(ByVal value As Object)
                    TComInterop.SetPropertyInternational(Me.m_Rg, "Value", value)
                End Set
            End Property
            Public ReadOnly Property StringValue() As String
                Get
                    Return trig_lib.NStr(Me.Value)
                End Get
            End Property
            Public ReadOnly Property IntegerValue() As Integer
                Get
                    Return trig_lib.NInteger(Me.Value)
                End Get
            End Property
            Public ReadOnly Property DecimalValue() As Decimal
                Get
                    Return trig_lib.NDec(Me.Value)
                End Get
            End Property
            Public ReadOnly Property DateValue() As Date
                Get
                    Return trig_lib.NDate(Me.Value)
                End Get
            End Property
            ''' <summary>
            ''' Formula uses English function names and separators whatever Excel's language is;
            ''' FormulaLocal below uses the user's.
            ''' </summary>
            Public Property Formula_EnUS() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_Rg, "Formula")
                End Get
                Set(ByVal value As Object)
                    TComInterop.SetPropertyInternational(Me.m_Rg, "Formula", value)
                End Set
            End Property
            Public Property FormulaLocal() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_Rg, "FormulaLocal")
                End Get
                Set(ByVal value As Object)
                    TComInterop.SetPropertyInternational(Me.m_Rg, "FormulaLocal", value)
                End Set
            End Property
            ''' <summary>
            ''' local selects AddressLocal. r1c1 sends the reference style as the third argument and
            ''' leaves the first two to Excel's defaults.
            ''' </summary>
            Public ReadOnly Property Address(ByVal r1c1 As Boolean, ByVal local As Boolean) As String
                Get
                    Dim addrProp As String
                    If local Then
                        addrProp = "AddressLocal"
                    Else
                        addrProp = "Address"
                    End If
                    If r1c1 Then
                        Return CStr(TComInterop.GetPropertyInternational(Me.m_Rg, addrProp, Type.Missing, Type.Missing, -4150)) 'xlR1C1
                    Else
                        Return CStr(TComInterop.GetPropertyInternational(Me.m_Rg, addrProp))
                    End If
                End Get
            End Property
            Public ReadOnly Property Address() As String
                Get
                    Return Me.Address(False, False)
                End Get
            End Property
            Public ReadOnly Property AddressLocal(ByVal r1c1 As Boolean) As String
                Get
                    Return Me.Address(r1c1, True)
                End Get
            End Property
            Public ReadOnly Property AddressLocal() As String
                Get
                    Return Me.AddressLocal(False)
                End Get
            End Property
            Public ReadOnly Property Row() As Integer
                Get
                    Return CInt(TComInterop.GetPropertyInternational(Me.m_Rg, "Row"))
                End Get
            End Property
            Public ReadOnly Property Column() As Integer
                Get
                    Return CInt(TComInterop.GetPropertyInternational(Me.m_Rg, "Column"))
                End Get
            End Property
            Public ReadOnly Property TopLeftCell() As TMsoExcel.XlsRange
                Get
                    Dim cellsObj As Object = TComInterop.GetPropertyInternational(Me.m_Rg, "Cells")
                    Return New TMsoExcel.XlsRange(Me.m_Ws, TComInterop.GetPropertyInternational(cellsObj, "Item", 1, 1))
                End Get
            End Property
            ''' <summary>
            ''' Cells.Item with the row and column counts gives the last cell, so for B2:D5 that is
            ''' Item(4, 3), which is D5.
            ''' </summary>
            Public ReadOnly Property BottomRightCell() As TMsoExcel.XlsRange
                Get
                    Dim cellsObj As Object = TComInterop.GetPropertyInternational(Me.m_Rg, "Cells")
                    Return New TMsoExcel.XlsRange(Me.m_Ws, TComInterop.GetPropertyInternational(cellsObj, "Item", Me.RowCount, Me.ColumnCount))
                End Get
            End Property
            ''' <summary>
            ''' part picks between two LookAt codes, with LookIn fixed. Nothing is returned when
            ''' Excel finds no match, and Excel keeps these search settings for a later FindNext.
            ''' </summary>
            Public Function FindValue(ByVal what As Object, ByVal part As Boolean) As XlsRange
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Dim rg As Object
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    If part Then
                        rg = Me.m_Rg.Find(what, LookIn:=-4163, LookAt:=2)
                    Else
                        rg = Me.m_Rg.Find(what, LookIn:=-4163, LookAt:=1)
                    End If
                    If rg Is Nothing Then Return Nothing
                    Return New XlsRange(m_Ws, rg)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Function
            ''' <summary>
            ''' after is normally the result of FindValue or of a previous FindNext. Excel's
            ''' FindNext wraps around past the last match, so a caller looping on it needs its own
            ''' stop condition.
            ''' </summary>
            Public Function FindNext(ByVal after As XlsRange) As XlsRange
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Dim rg As Object
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    rg = Me.m_Rg.FindNext(after.m_Rg)
                    If rg Is Nothing Then Return Nothing
                    Return New XlsRange(Me.m_Ws, rg)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Function
            Public Sub Insert()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "Insert")
            End Sub
            ''' <summary>
            ''' Copies content and format onto destRange; WriteDataTable uses this to repeat a
            ''' template row.
            ''' </summary>
            Public Sub Copy(ByVal destRange As XlsRange)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Me.m_Rg.Copy(destRange.m_Rg)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            Public Sub Delete()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "Delete")
            End Sub
            Public Sub Clear()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "Clear")
            End Sub
            Public Sub ClearContents()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "ClearContents")
            End Sub
            ''' <summary>
            ''' Replaces the held range in place; OffsetNew leaves this one unchanged instead.
            ''' </summary>
            Public Sub Offset(ByVal rows As Integer, ByVal columns As Integer)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Me.m_Rg = Me.m_Rg.Offset(rows, columns)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            Public Function OffsetNew(ByVal rows As Integer, ByVal columns As Integer) As XlsRange
                Dim rg As Object
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    rg = Me.m_Rg.Offset(rows, columns)
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
                Return New XlsRange(Me.m_Ws, rg)
            End Function
            ''' <summary>
            ''' rows of 0 or less keep the current height, and with a positive rows value, columns
            ''' of 0 or less keep the current width. So Resize(50, 0) gives 50 rows at the current
            ''' width.
            ''' </summary>
            Public Sub Resize(Optional ByVal rows As Integer = 0, Optional ByVal columns As Integer = 0)
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    If rows <= 0 Then
                        Me.m_Rg = Me.m_Rg.Resize(, columns)
                    Else
                        If columns <= 0 Then
                            Me.m_Rg = Me.m_Rg.Resize(rows)
                        Else
                            Me.m_Rg = Me.m_Rg.Resize(rows, columns)
                        End If
                    End If
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
            Public Sub Autofit()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "Autofit")
            End Sub
            Public Sub Autofilter()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "Autofilter")
            End Sub
            Public Sub Group()
                TComInterop.InvokeMethodInternational(Me.m_Rg, "Group")
            End Sub
            Public Property NumberFormat() As Object
                Get
                    Return TComInterop.GetPropertyInternational(Me.m_Rg, "NumberFormat")
                End Get
                Set(ByVal value As Object)
                    TComInterop.SetPropertyInternational(Me.m_Rg, "NumberFormat", value)
                End Set
            End Property
            Public Property Width() As Integer
                Get
                    Return trig_lib.NInteger(TComInterop.GetPropertyInternational(Me.m_Rg, "Width"))
                End Get
                Set(ByVal value As Integer)
                    TComInterop.SetPropertyInternational(Me.m_Rg, "Width", value)
                End Set
            End Property
            Public Property Height() As Integer
                Get
                    Return trig_lib.NInteger(TComInterop.GetPropertyInternational(Me.m_Rg, "Height"))
                End Get
                Set(ByVal value As Integer)
                    TComInterop.SetPropertyInternational(Me.m_Rg, "Height", value)
                End Set
            End Property
        End Class
        ''' <summary>
        ''' Wraps one pivot field COM object; Orientation is exchanged with Excel as an Integer.
        ''' </summary>
        Public Class XlsPivotField
            Private m_Fld As Object
            Friend Sub New(ByVal fld As Object)
                Me.m_Fld = fld
            End Sub
            Public Property Name() As String
                Get
                    Return CStr(TComInterop.GetPropertyInternational(Me.m_Fld, "Name"))
                End Get
                Set(ByVal value As String)
                    TComInterop.SetPropertyInternational(Me.m_Fld, "Name", value)
                End Set
            End Property
            Public Property Position() As Integer
                Get
                    Return CInt(TComInterop.GetPropertyInternational(Me.m_Fld, "Position"))
                End Get
                Set(ByVal value As Integer)
                    TComInterop.SetPropertyInternational(Me.m_Fld, "Position", value)
                End Set
            End Property
            Public Property Orientation() As XlPivotFieldOrientation
                Get
                    Return CType(TComInterop.GetPropertyInternational(Me.m_Fld, "Orientation"), TMsoExcel.XlPivotFieldOrientation)
                End Get
                Set(ByVal value As XlPivotFieldOrientation)
                    TComInterop.SetPropertyInternational(Me.m_Fld, "Orientation", CInt(value))
                End Set
            End Property
            ''' <summary>
            ''' Index 0 reads the whole Subtotals array, and in the setter Type.Missing goes in the
            ''' index position so Excel receives the whole array. Any other index addresses one
            ''' element.
            ''' </summary>
            Public Property Subtotals(Optional ByVal index As Integer = 0) As Object
                Get
                    If index = 0 Then
                        Return TComInterop.GetPropertyInternational(Me.m_Fld, "Subtotals")
                    End If
                    Return TComInterop.GetPropertyInternational(Me.m_Fld, "Subtotals", index)
                End Get
                Set(ByVal value As Object)
                    If index = 0 Then
                        TComInterop.SetPropertyInternational(Me.m_Fld, "Subtotals", Type.Missing, value)
                    Else
                        TComInterop.SetPropertyInternational(Me.m_Fld, "Subtotals", index, value)
                    End If
                End Set
            End Property
        End Class
        ''' <summary>
        ''' Wraps one pivot table with the worksheet it lives on, which FreezePanesAtDataBody
        ''' activates first.
        ''' </summary>
        Public Class XlsPivotTable
            Private m_ws As TMsoExcel.XlsWorksheet
            Private m_pt As Object
            Friend Sub New(ByVal ws As XlsWorksheet, ByVal pt As Object)
                Me.m_ws = ws
                Me.m_pt = pt
            End Sub
            ''' <summary>
            ''' Friend so RefreshExcelPivotTables can reach the cache through late binding.
            ''' </summary>
            Friend Function GetPivotCacheObj() As Object
                Return TComInterop.InvokeMethodInternational(Me.m_pt, "PivotCache")
            End Function
            ''' <summary>
            ''' Searches display names first and source names second, both ignoring case. A field
            ''' renamed "Total Sales" over the source column "amount" is found by either "total
            ''' sales" or "AMOUNT". A missing field gives Nothing, or an exception when
            ''' throwException is set.
            ''' </summary>
            Public Function GetPivotField(ByVal name As String, ByVal throwException As Boolean) As TMsoExcel.XlsPivotField
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Dim fld As Object
                Dim fldObj As TMsoExcel.XlsPivotField = Nothing
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    For Each fld In Me.m_pt.PivotFields
                        If 0 = String.Compare(CStr(fld.Name), name, True) Then
                            fldObj = New TMsoExcel.XlsPivotField(fld)
                            Exit For
                        End If
                    Next
                    If fldObj Is Nothing Then
                        For Each fld In Me.m_pt.PivotFields
                            If 0 = String.Compare(CStr(fld.SourceName), name, True) Then
                                fldObj = New TMsoExcel.XlsPivotField(fld)
                                Exit For
                            End If
                        Next
                    End If
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
                If fldObj Is Nothing Then
                    If throwException Then Throw New Exception("Field not found: [" & name & "]")
                End If
                Return fldObj
            End Function
            Public Function DataBodyRange() As TMsoExcel.XlsRange
                Dim rngObj As Object = TComInterop.GetPropertyInternational(Me.m_pt, "DataBodyRange")
                Return New TMsoExcel.XlsRange(Me.m_ws, rngObj)
            End Function
            ''' <summary>
            ''' Freezes the panes above and to the left of the first data cell. The sheet is
            ''' activated first because Excel can only activate a cell on the active sheet, and
            ''' FreezePanes applies to the active window at that cell.
            ''' </summary>
            Public Sub FreezePanesAtDataBody()
                Dim rng As TMsoExcel.XlsRange
                Dim savedCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = TConvert.Culture_enUS
                    Me.m_ws.Activate()
                    rng = Me.DataBodyRange
                    rng = rng.TopLeftCell
                    rng.RangeObject.Activate()
                    rng.RangeObject.Application.ActiveWindow.FreezePanes = True
                Finally
                    Threading.Thread.CurrentThread.CurrentCulture = savedCulture
                End Try
            End Sub
        End Class
    End Class
End Namespace

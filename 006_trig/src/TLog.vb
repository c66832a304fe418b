' Writes timestamped log lines to files, to the Trace listeners and to a shared default trace
' file, and reads them back. TLog formats each message, optionally collapses repeated exception
' text, and hands the result to its TLogFileWriter; the instance held in the shared Current also
' copies every line to the file named by TTrace.DefaultTraceFile. TLogFileWriter builds the file
' name from a directory, base name, optional name pattern and retry index, opening the file afresh
' for each write. It also rotates old files into numbered archives once per instance, with limits
' taken from app settings. TTrace gates messages behind a BooleanSwitch and sends them to its own
' TLog or straight to Trace.
Option Strict On
Option Explicit On

Imports trig.TString
Imports System.Collections.Specialized

Public Class TLog

    Private m_writer As New TLogFileWriter
    Private m_deftw As TLogFileWriter

    ''' <summary>
    ''' Built when the class is first used, so the default constructor already touches
    ''' DefaultDirectory and DefaultFileName here; every shared LogWrite call goes to whatever
    ''' instance this holds at that moment.
    ''' </summary>
    Private Shared m_Current As New TLog

    Public Shared Property Current() As TLog
        Get
            Return m_Current
        End Get
        Set(ByVal Value As TLog)
            m_Current = Value
        End Set
    End Property

    Public Shared Sub LogWrite(ByVal message As String, ByVal ParamArray args() As Object)
        m_Current.WriteLine(String.Format(message, args))
    End Sub

    Public Shared Sub LogWrite(ByVal e As Exception)
        m_Current.WriteLine(e)
    End Sub
    Public Shared Sub LogWriteLastError()
        m_Current.WriteLine(Err().GetException())
    End Sub

    Public Shared ReadOnly Property DefaultDirectory() As String
        Get
            Return TApplication.LogDir
        End Get
    End Property
    Public Shared ReadOnly Property DefaultFileName() As String
        Get
            ' The app setting wins when non-empty; otherwise the name of the entry assembly is
            ' used, then of the calling assembly, with the literal "trig" as the last fallback.
            Dim s As String = System.Configuration.ConfigurationManager.AppSettings("trig.Log.Name")
            If Len(s) <> 0 Then Return s
            Dim ass = Reflection.Assembly.GetEntryAssembly()
            If IsNothing(ass) Then
                ass = Reflection.Assembly.GetCallingAssembly()
                If (IsNothing(ass)) Then
                    Return "trig"
                End If
            End If
            Return TAssembly.GetAssemblyName(ass)
        End Get
    End Property

    Public Shared Function FormatMessage(ByVal message As String) As String
        ' The format gives day/month and time down to hundredths of a second, e.g. "25/12
        ' 14:03:07.42", with no year.
        Return Date.Now.ToString("dd/MM HH:mm:ss.ff") & PrefixLines(message, vbTab)
    End Function

    ''' <summary>
    ''' Matches the first line of an entry written with thread info: "[pid-tid] " from
    ''' WriteInternal, then the FormatMessage timestamp, then a tab. Lines without this prefix count
    ''' as continuation lines of the entry above them.
    ''' </summary>
    Private Shared LogFileBlockStartRegex As New System.Text.RegularExpressions.Regex("^\[\d+-\d+\] \d{2}/\d{2} \d{2}:\d{2}:\d{2}.\d{2}\t")
    ''' <summary>
    ''' Worked example with fromEnd and count 2 on entries A (two lines), B and C: reaching C's
    ''' start makes linecount 3, so lines are removed up to and including A's last line, leaving B
    ''' and C with linecount back at 2.
    ''' </summary>
    Public Shared Function ReadLinesFromLogFile( _
                    ByVal logfile As String, ByVal count As Integer, ByVal fromEnd As Boolean) _
                    As StringCollection
        Dim sr As IO.StreamReader
        Dim sc As New StringCollection
        Dim s As String
        Dim linecount As Integer
        linecount = 0
        Try
            sr = New IO.StreamReader(logfile, System.Text.Encoding.Default)
            While (True)
                s = sr.ReadLine()
                If (s Is Nothing) Then Exit While
                sc.Add(s)
                If (LogFileBlockStartRegex.Match(s).Success) Then
                    linecount += 1
                    ' With count zero or less this never matches, and the whole file is
                    ' returned. Reading forward stops on the count-th entry start, which is
                    ' included. With fromEnd, each further entry start drops the oldest entry
                    ' held, with all its lines.
                    If fromEnd Then
                        If count > 0 AndAlso linecount > count Then
                            ' Any lines before the first matching entry start are dropped here
                            ' before the oldest entry itself is removed.
                            While Not LogFileBlockStartRegex.Match(sc(0)).Success
                                sc.RemoveAt(0)
                            End While
                            Do
                                sc.RemoveAt(0)
                            Loop While Not LogFileBlockStartRegex.Match(sc(0)).Success
                            linecount = linecount - 1
                        End If
                    ElseIf linecount = count Then
                        Exit While
                    End If
                End If
            End While
        Finally
            If (sr IsNot Nothing) Then sr.Close()
        End Try
        Return sc
    End Function
    Public Shared Function ReadLinesFromLogFile_str( _
                            ByVal logfile As String, ByVal count As Integer, ByVal fromEnd As Boolean) _
                            As String
        Dim sb As New System.Text.StringBuilder
        Dim str As String
        ' Lines are joined by newlines with no trailing newline, so an empty result gives an empty
        ' string.
        For Each str In ReadLinesFromLogFile(logfile, count, fromEnd)
            If sb.Length > 0 Then sb.Append(ControlChars.NewLine)
            sb.Append(str)
        Next
        Return sb.ToString
    End Function

    Public Sub New()
        Dim fullname = IO.Path.Combine(DefaultDirectory, DefaultFileName & ".log")
        Init(fullname, Nothing, True)
    End Sub
    Public Sub New(ByVal filePath As String, ByVal nameFormat As String)
        Init(filePath, nameFormat, True)
    End Sub
    Private Sub Init(ByVal filePath As String, ByVal nameFormat As String, ByVal thread As Boolean)
        ' FilePath must be set before the name format, because the FileNameFormatString setter
        ' substitutes the base name taken from this path.
        m_writer.FilePath = filePath
        m_writer.FileNameFormatString = nameFormat
        m_writer.IncludeThreadInfo = thread
    End Sub

#Region "Repeated exceptions filter"
    Private m_repeatFilter As Boolean
    Public Property RepeatedExceptionsFilter() As Boolean
        Get
            Return m_repeatFilter
        End Get
        Set(ByVal value As Boolean)
            ' Switching the filter off first writes the pending repeat count; any assignment then
            ' clears the remembered message.
            If m_repeatFilter AndAlso Not value Then
                WriteRepeatMessage()
            End If
            m_repeatFilter = value
            m_repeatCount = 0
            m_repeatLastMsg = String.Empty
        End Set
    End Property

    Private m_repeatLastMsg As String
    Private m_repeatCount As Integer
    ''' <summary>
    ''' The fields are cleared before calling WriteLine, so the nested WriteLine(msg, False) reaches
    ''' this method again with a count of 0 and writes nothing more. Nothing is written for a count
    ''' of 1, since that message was already logged.
    ''' </summary>
    Private Sub WriteRepeatMessage()
        Dim i As Integer = m_repeatCount
        m_repeatLastMsg = String.Empty
        m_repeatCount = 0
        If i > 1 Then
            Dim msg As String = "Message précédent répété " & i & " fois"
            WriteLine(msg, False)
        End If
    End Sub
#End Region

    Private Sub WriteLine(ByVal message As String, ByVal rptfilter As Boolean)
        ' Only calls with rptfilter True, which come from the Exception overload, are compared;
        ' any other message flushes the pending count first. Example: the same exception three
        ' times and then a plain line gives one exception entry, a line reporting a count of 3,
        ' then the plain line.
        If m_repeatFilter Then
            If Not rptfilter Then
                WriteRepeatMessage()
            ElseIf Len(m_repeatLastMsg) = 0 Then
                m_repeatLastMsg = message
                m_repeatCount = 1
            Else
                ' String.Compare here is case-sensitive, so only text that matches exactly is
                ' suppressed.
                If 0 = String.Compare(message, m_repeatLastMsg) Then
                    m_repeatCount += 1
                    Return
                End If
                WriteRepeatMessage()
                m_repeatLastMsg = message
                m_repeatCount = 1
            End If
        End If

        message = FormatMessage(message)
        m_writer.WriteLine(message)

        '==============
        'Trace
        Trace.WriteLine(message)
        '==============

        '==============
        'Default log
        If Me Is m_Current Then
            ' Only the Current instance copies its lines to the default trace file. That writer is
            ' created on first use and takes its thread-info setting from this instance's writer
            ' at that moment.
            If m_deftw Is Nothing Then
                m_deftw = New TLogFileWriter
                m_deftw.FilePath = TTrace.DefaultTraceFile()
                m_deftw.IncludeThreadInfo = m_writer.IncludeThreadInfo
            End If
            m_deftw.WriteLine(message)
        End If
        '==============

    End Sub

    Public Sub WriteLine(ByVal message As String)
        WriteLine(message, False)
    End Sub

    Public Sub WriteLine(ByVal e As Exception)
        ' A Nothing exception is ignored. Otherwise its full ToString text goes through the repeat
        ' filter.
        If e Is Nothing Then Return

        WriteLine(e.ToString, True)
    End Sub

    Public ReadOnly Property Writer() As TLogFileWriter
        Get
            Return m_writer
        End Get
    End Property

    Public ReadOnly Property CurrentFile() As String
        Get
            Return m_writer.CurrentFile
        End Get
    End Property
End Class

''' <summary>
''' A TraceListener that appends each message to a file whose name can carry user, machine and date
''' parts, and that rotates the file into numbered archives.
''' </summary>
Public Class TLogFileWriter : Inherits TraceListener
    Private m_FDir As String
    Private m_FName As String
    Private m_FExt As String
    Private m_FNameFormatString As String
    ''' <summary>
    ''' Name, user and machine are fixed when the format is set; year, month and day are replaced on
    ''' every write in PreparePath, so the target file changes when the date does.
    ''' </summary>
    Private m_FNamePreparedFormatString As String
    Private m_IncludeThreadInfo As Boolean

    Public Shared Sub ArchiveTraceFile(ByVal file As String, ByVal archiveCount As Integer)
        '===============
        'rotate log files
        Try
            Dim ext As String
            Dim i As Integer

            Dim s As String = file
            ext = IO.Path.GetExtension(s)
            ' With archiveCount 3 and "app.log": app-3.log is deleted, then app-2 becomes app-3,
            ' app-1 becomes app-2 and app.log becomes app-1. Counting down frees each destination
            ' before the move into it. Errors on a single file are ignored, so rotation carries
            ' on.
            Dim basefn As String = s.Substring(0, s.Length - ext.Length)
            Dim dest As String
            For i = archiveCount To 0 Step -1
                If i = 0 Then
                    s = basefn & ext
                Else
                    s = basefn & "-" & i & ext
                End If
                If IO.File.Exists(s) Then
                    If i = archiveCount Then
                        Try
                            IO.File.Delete(s)
                        Catch ex As Exception
                        End Try
                    Else
                        Try
                            dest = basefn & "-" & (i + 1) & ext
                            IO.File.Move(s, dest)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        '===============
    End Sub

    Public Property FilePath() As String
        Get
            ' The parts are joined with no separator, so the setter relies on m_FDir being stored
            ' with a trailing separator.
            Return m_FDir & m_FName & m_FExt
        End Get
        Set(ByVal Value As String)
            m_FDir = IO.Path.GetDirectoryName(Value)
            m_FName = IO.Path.GetFileNameWithoutExtension(Value)
            m_FExt = IO.Path.GetExtension(Value)
            ' If the folder of the given path does not exist, the default log directory is used
            ' while the name and extension are kept.
            If Not IO.Directory.Exists(m_FDir) Then
                m_FDir = TLog.DefaultDirectory
            End If
            m_FDir = trig_lib.pathAddDirSep(m_FDir)
        End Set
    End Property

    Public Property FileNameFormatString() As String
        Get
            Return m_FNameFormatString
        End Get
        Set(ByVal Value As String)
            m_FNameFormatString = Value
            If Len(m_FNameFormatString) = 0 Then
                m_FNamePreparedFormatString = Nothing
            Else
                m_FNamePreparedFormatString = m_FNameFormatString
                m_FNamePreparedFormatString = m_FNamePreparedFormatString.Replace("%name", m_FName)
                m_FNamePreparedFormatString = m_FNamePreparedFormatString.Replace("%user", Environment.UserName)
                m_FNamePreparedFormatString = m_FNamePreparedFormatString.Replace("%machine", Environment.MachineName)
            End If
        End Set
    End Property

    Public Property IncludeThreadInfo() As Boolean
        Get
            Return m_IncludeThreadInfo
        End Get
        Set(ByVal Value As Boolean)
            m_IncludeThreadInfo = Value
        End Set
    End Property

    Public ReadOnly Property CurrentFile() As String
        Get
            ' Index 0 always yields the first path without a numeric suffix, which is where
            ' rotation looks.
            Return PreparePath(0)
        End Get
    End Property

    Private Function PreparePath(ByVal i As Integer) As String
        Dim s As String = m_FName
        If Len(m_FNamePreparedFormatString) <> 0 Then
            Dim tmp As String = m_FNamePreparedFormatString
            Dim Today As Date = Date.Today
            tmp = tmp.Replace("%year", Today.Year.ToString("0000"))
            tmp = tmp.Replace("%month", Today.Month.ToString("00"))
            tmp = tmp.Replace("%day", Today.Day.ToString("00"))
            ' Example: base name "app" with format "%user-%year" gives "app-<user>-<year>" before
            ' the directory and extension are added.
            s = s & "-" & tmp
        End If
        s = m_FDir & s
        ' Indices 0–9 all map to the plain file, so the first ten attempts retry it. From 10 a
        ' suffix i-9 is added, e.g. i=12 gives "-3", up to "-10" at i=19.
        If (i >= 10) Then
            s = s & "-" & (i - 9)
        End If
        s = s & m_FExt
        Return s
    End Function

    Private Sub WriteInternal(ByVal message As String, ByVal bWriteLine As Boolean)
        Dim file As String
        Dim random As Random = Nothing
        Dim i As Integer = 0
        Dim s As IO.StreamWriter
        While (i < 20)
            Try
                file = PreparePath(i)
                ' Append mode with FileShare.Read lets others read the file while it is written.
                ' An IOException, e.g. another writer holding the file, triggers a pause of
                ' 100–999 ms before the next attempt.
                s = New IO.StreamWriter(IO.File.Open(file, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read), _
                     System.Text.Encoding.Default)
            Catch ioex As IO.IOException
                i += 1
                If random Is Nothing Then
                    random = New Random(Environment.TickCount)
                End If
                System.Threading.Thread.Sleep(random.Next(100, 1000))
                Continue While
            Catch ex As Exception
                Return
            End Try
            Exit While
        End While

        Try
            Try
                If Me.m_IncludeThreadInfo Then
                    ' This "[pid-tid] " prefix is what TLog's entry-start regex needs for
                    ' ReadLinesFromLogFile to find entries.
                    message = "[" & Process.GetCurrentProcess.Id & "-" & _
                              AppDomain.GetCurrentThreadId & "] " & message
                End If
                If bWriteLine Then
                    s.WriteLine(message)
                Else
                    s.Write(message)
                End If
            Catch e As Exception
                'pas d'exception lors de l'écriture du logFile 
            End Try
        Finally
            If (Not s Is Nothing) Then s.Close()
        End Try
    End Sub
    Private m_ArchivedSinceStart As Boolean = False
    Friend Sub ArchiveTraceFileIfNeeded(ByVal lastWriteTimeSpan As TimeSpan, _
                                              ByVal maxSize As Integer, ByVal archiveCount As Integer)
        ' The flag is set before any check, so each writer instance considers archiving only once,
        ' even if the file does not exist yet.
        If m_ArchivedSinceStart Then Return
        m_ArchivedSinceStart = True

        Dim file As String = PreparePath(0)
        If Not IO.File.Exists(file) Then Return

        ' A file not written within the time span is always archived. A recent one is archived
        ' only when maxSize is positive and the file is at least that many bytes. If opening it
        ' for the size check fails, it falls through to archiving.
        If Date.Now - IO.File.GetLastWriteTime(file) < lastWriteTimeSpan Then
            If maxSize <= 0 Then Return

            Dim s As System.IO.Stream
            Try
                s = IO.File.OpenRead(file)
                If s.Length < maxSize Then Return
            Catch ex As Exception
            Finally
                If Not s Is Nothing Then s.Close()
            End Try
        End If
        ArchiveTraceFile(file, archiveCount)
    End Sub
    
    Friend Sub ArchiveTraceFileIfNeeded()
        Try
            ' Missing or non-integer settings fall back to 48 hours, 1,048,576 bytes and 5
            ' archives. Any failure here means no archiving.
            Dim s As String = System.Configuration.ConfigurationManager.AppSettings("trig.Trace.LastWriteTimeSpanHours")
            Dim lastWriteTimeSpan As TimeSpan
            If TString.IsInteger(s) Then
                lastWriteTimeSpan = New TimeSpan(CInt(s), 0, 0)
            Else
                lastWriteTimeSpan = New TimeSpan(48, 0, 0)
            End If
            s = System.Configuration.ConfigurationManager.AppSettings("trig.Trace.MaxSize")
            Dim maxSize As Integer
            If TString.IsInteger(s) Then
                maxSize = CInt(s)
            Else
                maxSize = 1024 * 1024
            End If
            s = System.Configuration.ConfigurationManager.AppSettings("trig.Trace.MaxArchives")
            Dim archiveCount As Integer
            If TString.IsInteger(s) Then
                archiveCount = CInt(s)
            Else
                archiveCount = 5
            End If
            ArchiveTraceFileIfNeeded(lastWriteTimeSpan, maxSize, archiveCount)
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        WriteInternal(message, True)
    End Sub
    Public Overrides Sub Write(ByVal message As String)
        WriteInternal(message, False)
    End Sub
End Class

''' <summary>
''' A named on/off trace channel built on a BooleanSwitch, writing through its own TLog or, without
''' one, directly to Trace.
''' </summary>
Public Class TTrace
    Private m_Switch As Diagnostics.BooleanSwitch
    Public Shared ReadOnly Property DefaultTraceFile() As String
        Get
            ' Example: a default name "app" gives "<log dir>\app-trace.log". This is also the file
            ' where the Current TLog copies its lines.
            Return (IO.Path.Combine(TLog.DefaultDirectory, TLog.DefaultFileName) & "-trace.log")
        End Get
    End Property
    Public Sub New(ByVal name As String, ByVal description As String, _
                        ByVal forceEnable As Boolean, ByVal defaultLog As Boolean)
        'minimal init
        m_Switch = New Diagnostics.BooleanSwitch(name, description)
        ' forceEnable overrides whatever the switch read from configuration, but only to turn it
        ' on.
        If forceEnable Then m_Switch.Enabled = True
        If defaultLog Then
            Dim sFile As String = DefaultTraceFile()
            m_Log = New TLog(sFile, Nothing)
            ' The trace file may be rotated once here, at creation, before anything is written to
            ' it.
            m_Log.Writer.ArchiveTraceFileIfNeeded()
        End If
    End Sub

    Public Sub New(ByVal name As String, ByVal description As String)
        Me.New(name, description, False, True)
    End Sub

    Public Sub New(ByVal name As String)
        Me.New(name, name)
    End Sub

    Public Property Enabled() As Boolean
        Get
            Return m_Switch.Enabled
        End Get
        Set(ByVal Value As Boolean)
            m_Switch.Enabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the previous state so a caller can restore it afterwards.
    ''' </summary>
    Public Function Enable(ByVal e As Boolean) As Boolean
        Dim b As Boolean = m_Switch.Enabled
        m_Switch.Enabled = e
        Return b
    End Function

    Public Function Enable() As Boolean
        Return Enable(True)
    End Function
    Public Function Disable() As Boolean
        Return Enable(False)
    End Function


    Private m_Log As TLog
    Public Property Log() As TLog
        Get
            Return m_Log
        End Get
        Set(ByVal Value As TLog)
            m_Log = Value
        End Set
    End Property

    Public Sub WriteLine(ByVal message As String)

        If Not Enabled Then Return

        ' Messages are dropped while the switch is off. Otherwise the switch's display name and a
        ' tab go in front of the text.
        message = "[" & m_Switch.DisplayName & "]: " & vbTab & message
        If Not m_Log Is Nothing Then
            m_Log.WriteLine(message)
        Else
            ' Without a TLog the line gets a timestamp and goes only to the Trace listeners, with
            ' no file and no repeat filter.
            message = TLog.FormatMessage(message)
            Trace.WriteLine(message)
        End If
    End Sub
    Public Sub WriteLine(ByVal e As Exception)
        If e Is Nothing Then Return

        WriteLine(e.ToString)
    End Sub

    Public Sub WriteLoadedAssemblies()
        Dim assembly As System.Reflection.Assembly
        Dim sb As New Text.StringBuilder

        sb.Append("Loaded assemblies:")
        ' One tab-indented line per assembly in the current AppDomain, all sent as a single
        ' message. If one assembly fails, the error goes to the Current TLog and the loop moves
        ' on.
        For Each assembly In AppDomain.CurrentDomain.GetAssemblies()
            Try
                sb.Append(ControlChars.NewLine)
                sb.Append(ControlChars.Tab)
                sb.Append(assembly.FullName)
            Catch ex As Exception
                TLog.LogWrite(ex)
            End Try
        Next
        WriteLine(sb.ToString)
    End Sub
End Class

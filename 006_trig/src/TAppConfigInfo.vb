' Builds a diagnostic snapshot of the running process and turns it into an XML document. The
' snapshot holds named sections of name/value and path items, the loaded assemblies, an optional
' exception, and the last lines of the current log and default trace files. The constructor
' records the creation time and, when asked, InitStandardModuleInfos fills in the assemblies, a
' default "Processus" section and the log and trace excerpts. Callers may then add sections and
' set LastException before calling GetXmlDocument or Save. Each gathering step has its own Try
' block that logs the error and moves on, so one failing probe does not stop the others.
Imports System.Xml
Imports System.Net

Public Class TAppConfigInfo
    ''' <summary>
    ''' Caps on how many lines are read from the current log and from the default trace file when
    ''' their excerpts are captured.
    ''' </summary>
    Private Const LinesToReadFromLog As Integer = 100
    Private Const LinesToReadFromTrace As Integer = 1000
    ''' <summary>
    ''' Element names written by GetXmlDocument; they are public so code that reads the XML can use
    ''' the same names.
    ''' </summary>
    Public Const ExceptionElementName As String = "Exception"
    Public Const ConfigElementName As String = "Config"
    Public Const ConfigSectionElementName As String = "Section"
    Public Const ConfigItemElementName As String = "Item"
    Public Const ConfigItemFileElementName As String = "File"
    Public Const ConfigItemDirectoryElementName As String = "Directory"
    Public Const LoadedAssembliesElementName As String = "LoadedAssemblies"
    Public Const AssemblyElementName As String = "Assembly"
    Public Const LogElementName As String = "Log"
    Public Const TraceElementName As String = "Trace"

#Region " ConfigItem "
    ''' <summary>
    ''' Immutable name/value pair. The value is kept as an Object so GetXmlDocument can format it
    ''' with the invariant culture instead of the user's culture.
    ''' </summary>
    Public Class ConfigItem
        Private m_name As String
        Private m_value As Object

        Friend Sub New(ByVal name As String, ByVal value As Object)
            m_name = name
            m_value = value
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Return m_value
            End Get
        End Property

        Public ReadOnly Property ValueString() As String
            Get
                ' A Nothing value gives an empty string instead of an exception.
                If m_value Is Nothing Then Return String.Empty
                Return m_value.ToString
            End Get
        End Property

        ''' <summary>
        ''' Formats through IConvertible with the invariant culture, so a Double 1.5 stays "1.5"
        ''' even where the current culture would write "1,5". Values that are not IConvertible fall
        ''' back to plain ToString.
        ''' </summary>
        Public ReadOnly Property ValueStringInvariant() As String
            Get
                If m_value Is Nothing Then Return String.Empty
                If Not (TypeOf m_value Is IConvertible) Then Return m_value.ToString
                Return CType(m_value, IConvertible).ToString(Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Item whose value is a path. The constructor splits the path and checks the file system once,
    ''' so IsDirectory and IsFile show the state at creation time, not at serialization time.
    ''' </summary>
    Public Class ConfigItemFile
        Inherits ConfigItem
        Private m_dir, m_file As String
        Private m_isdir, m_isfile As Boolean

        Friend Sub New(ByVal name As String, ByVal path As String)
            MyBase.New(name, path)
            ' If any of these calls throws, the error is logged and the fields keep their
            ' defaults: Nothing for the names and False for both flags.
            Try
                m_dir = System.IO.Path.GetDirectoryName(path)
                m_file = System.IO.Path.GetFileName(path)
                m_isdir = System.IO.Directory.Exists(path)
                m_isfile = System.IO.File.Exists(path)
            Catch ex As Exception
                TLog.LogWrite(ex)
            End Try
        End Sub

        Public ReadOnly Property IsDirectory() As Boolean
            Get
                Return m_isdir
            End Get
        End Property

        Public ReadOnly Property IsFile() As Boolean
            Get
                Return m_isfile
            End Get
        End Property

        Public ReadOnly Property Filename() As String
            Get
                Return m_file
            End Get
        End Property

        Public ReadOnly Property DirectoryName() As String
            Get
                Return m_dir
            End Get
        End Property

        ''' <summary>
        ''' The base Value, which is the path string exactly as passed to the constructor.
        ''' </summary>
        Public ReadOnly Property FullPath() As String
            Get
                Return ValueString
            End Get
        End Property
    End Class
#End Region

#Region " ConfigSection "
    ''' <summary>
    ''' Ordered list of items under a name. Item names are not checked, so adding the same name
    ''' twice gives two entries.
    ''' </summary>
    Public Class ConfigSection
        Private m_name As String
        Private m_items As New ArrayList
        Public Sub New(ByVal sectionName As String)
            m_name = sectionName
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_name
        End Function

        ''' <summary>
        ''' Read-only wrapper over the live list: callers see later additions but can only add
        ''' through AddItem or AddFile.
        ''' </summary>
        Public ReadOnly Property Items() As ArrayList
            Get
                Return ArrayList.ReadOnly(m_items)
            End Get
        End Property

        Public Function AddItem(ByVal name As String, ByVal value As Object) As ConfigItem
            Dim ci As New ConfigItem(name, value)
            m_items.Add(ci)
            Return ci
        End Function

        ''' <summary>
        ''' The result is typed as ConfigItem; cast it to ConfigItemFile to reach the path
        ''' properties.
        ''' </summary>
        Public Function AddFile(ByVal name As String, ByVal path As String) As ConfigItem
            Dim ci As New ConfigItemFile(name, path)
            m_items.Add(ci)
            Return ci
        End Function
    End Class
#End Region

#Region " ConfigAssemblyInfo "
    ''' <summary>
    ''' Renvoie les informations (location, version, date fichier) sur une assembly.
    ''' </summary>
    Public Class ConfigAssemblyInfo
        Private m_name As String
        Private m_location As String
        Private m_ver As Version
        ''' <summary>
        ''' Starts at NullDate so FileDateString can tell "no file date" apart from a real date.
        ''' </summary>
        Private m_date As Date = TDateTime.NullDate

        ''' <summary>
        ''' If anything fails while reading the assembly, the error is logged and the remaining
        ''' fields keep their defaults.
        ''' </summary>
        Friend Sub New(ByVal a As System.Reflection.Assembly)
            Try
                Dim an As Reflection.AssemblyName = a.GetName()
                m_name = an.Name
                m_ver = an.Version
                ' Location and date are read only when the assembly is not an AssemblyBuilder and
                ' has a non-empty Location. Otherwise Location stays Nothing and the date stays
                ' NullDate.
                If TypeOf a IsNot System.Reflection.Emit.AssemblyBuilder AndAlso _
                    Not String.IsNullOrEmpty(a.Location) Then
                    m_location = a.Location
                    m_date = System.IO.File.GetLastWriteTime(a.Location)
                End If
            Catch ex As Exception
                TLog.LogWrite(ex)
            End Try
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Location() As String
            Get
                Return m_location
            End Get
        End Property

        Public ReadOnly Property Version() As Version
            Get
                Return m_ver
            End Get
        End Property

        Public ReadOnly Property VersionString() As String
            Get
                Return m_ver.ToString
            End Get
        End Property

        Public ReadOnly Property FileDate() As Date
            Get
                Return m_date
            End Get
        End Property

        Public ReadOnly Property FileDateString() As String
            Get
                If m_date = TDateTime.NullDate Then Return String.Empty
                ' Local short date and short time joined by a space. This depends on the culture,
                ' unlike the invariant date written to the XML.
                Return m_date.ToShortDateString + " " + m_date.ToShortTimeString
            End Get
        End Property

    End Class
#End Region

    ''' <summary>
    ''' Creation time, written as the root "date" attribute.
    ''' </summary>
    Private m_InitDate As Date
    Private m_sections As New ArrayList
    Private m_asm As New ArrayList
    Private m_exception As Exception
    ''' <summary>
    ''' Set only by InitStandardModuleInfos; stays Nothing when the constructor is called with
    ''' False.
    ''' </summary>
    Private m_defsct As ConfigSection
    ''' <summary>
    ''' Path and captured text for the log and trace excerpts. They stay empty unless the file
    ''' existed during initialization, and GetXmlDocument skips empty ones.
    ''' </summary>
    Private m_log_file, m_log_lastlines As String
    Private m_trace_file, m_trace_lastlines As String

    ''' <summary>
    ''' Passing False gives an empty snapshot with no assemblies and no default section, for callers
    ''' that fill everything themselves.
    ''' </summary>
    Public Sub New(ByVal initStdModuleInfos As Boolean)
        m_InitDate = Now
        If initStdModuleInfos Then InitStandardModuleInfos()
    End Sub

#Region " Standard process infos "
    Protected Sub InitStandardModuleInfos()
        Try
            'Assemblies chargées
            For Each a As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies
                m_asm.Add(New ConfigAssemblyInfo(a))
            Next
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        ' AddSection returns an existing section with the same name (ignoring case) instead of
        ' creating a second one.
        m_defsct = AddSection("Processus")
        'Version assembly principale
        Try
            Dim a As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly
            ' The version strings go in through AddFile, so they are written as File elements with
            ' the version in the "path" attribute. They become Directory only if the string
            ' happens to name an existing directory.
            m_defsct.AddFile("Version " + a.GetName.Name, a.GetName.Version.ToString)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Version .NET  
        Try
            m_defsct.AddFile("Version .NET", System.Environment.Version.ToString)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Version Windows
        Try
            m_defsct.AddFile("Version Windows", System.Environment.OSVersion.ToString)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Utilisateur
        Try
            m_defsct.AddItem("Utilisateur Windows", System.Environment.UserDomainName + "\" + System.Environment.UserName)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Machine
        Try
            m_defsct.AddItem("Station", System.Environment.MachineName)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Ligne de commande
        Try
            m_defsct.AddItem("Ligne de commande", System.Environment.CommandLine)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Répertoire de travail
        Try
            m_defsct.AddFile("Répertoire de travail", System.Environment.CurrentDirectory)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        'Répertoire temporaire
        Try
            m_defsct.AddFile("Répertoire temporaire", System.IO.Path.GetTempPath)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        ' Log courant
        Try
            ' An exception here drops only this item; the remaining probes still run.
            m_defsct.AddFile("Fichier log courant", TLog.Current.Writer.CurrentFile)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        ' Trace courant
        Try
            m_defsct.AddFile("Fichier trace par défaut", TTrace.DefaultTraceFile)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        ' Proxy
        Try
            ' Added only when a proxy actually applies; GetDefaultProxy returns Nothing otherwise.
            Dim proxy As String = GetDefaultProxy()
            If Not String.IsNullOrEmpty(proxy) Then
                m_defsct.AddItem("Proxy", proxy)
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        ' Contenu du fichier log
        Try
            ' The excerpt is read now, so lines written to the log later are not in the snapshot.
            Dim f As String = TLog.Current.Writer.CurrentFile
            If IO.File.Exists(f) Then
                m_log_file = f
                m_log_lastlines = TLog.ReadLinesFromLogFile_str(f, LinesToReadFromLog, True)
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        ' Contenu du fichier trace par défaut
        Try
            Dim f As String = TTrace.DefaultTraceFile
            If IO.File.Exists(f) Then
                m_trace_file = f
                m_trace_lastlines = TLog.ReadLinesFromLogFile_str(f, LinesToReadFromTrace, True)
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Asks the default WebClient proxy which proxy it would use for a probe URI.
    ''' IWebProxy.GetProxy returns the target URI itself when the request would bypass the proxy, so
    ''' a result equal to the probe means "no proxy" and the function returns Nothing.
    ''' </summary>
    Private Function GetDefaultProxy() As String
        Dim web As New WebClient
        If web.Proxy Is Nothing Then Return Nothing
        Dim proxy As String = web.Proxy.GetProxy(New Uri("http://test.url/")).ToString
        If 0 = String.CompareOrdinal(proxy, "http://test.url/") Then Return Nothing
        Return proxy
    End Function
#End Region

    Public Property LastException() As Exception
        Get
            Return m_exception
        End Get
        Set(ByVal Value As Exception)
            m_exception = Value
        End Set
    End Property


    ''' <summary>
    ''' Looks the name up through the case-insensitive Section property first, so
    ''' AddSection("processus") returns the existing "Processus" section.
    ''' </summary>
    Public Function AddSection(ByVal name As String) As ConfigSection
        Dim c As ConfigSection = Me.Section(name)
        If c Is Nothing Then
            c = New ConfigSection(name)
            m_sections.Add(c)
        End If
        Return c
    End Function

    ''' <summary>
    ''' Merges into an existing section if there is one; a name already present there gets a second
    ''' entry, not a replacement.
    ''' </summary>
    Protected Function AddSection(ByVal name As String, ByVal contents As Dictionary(Of String, String)) As ConfigSection
        Dim c As ConfigSection = AddSection(name)
        For Each n As String In contents.Keys
            c.AddItem(n, contents.Item(n))
        Next
        Return c
    End Function

    ''' <summary>
    ''' Linear search that ignores case; returns Nothing when no section matches. As the default
    ''' property, it lets callers write info("Processus").
    ''' </summary>
    Default Public ReadOnly Property Section(ByVal name As String) As ConfigSection
        Get
            For Each s As ConfigSection In m_sections
                If 0 = String.Compare(s.Name, name, True) Then Return s
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Sections() As ICollection
        Get
            Return ArrayList.ReadOnly(m_sections)
        End Get
    End Property

    Public ReadOnly Property DefaultSection() As ConfigSection
        Get
            Return m_defsct
        End Get
    End Property


    Public Overridable ReadOnly Property DocumentElementName() As String
        Get
            Return "TAppConfigInfo"
        End Get
    End Property

    ''' <summary>
    ''' Builds the document in this order: declaration, root element with the date, an optional
    ''' Exception, Config with its sections, LoadedAssemblies, then Log and Trace if they were
    ''' captured.
    ''' </summary>
    Public Function GetXmlDocument() As XmlDocument
        Dim xdoc As New XmlDocument
        xdoc.AppendChild(xdoc.CreateXmlDeclaration("1.0", "utf-8", String.Empty))
        Dim xe_root As XmlElement = xdoc.CreateElement(DocumentElementName)
        xdoc.AppendChild(xe_root)
        ' Uses the invariant culture so the date format does not depend on the machine's regional
        ' settings.
        xe_root.SetAttribute("date", m_InitDate.ToString(Globalization.CultureInfo.InvariantCulture))
        ' Exception
        Dim xe_item As XmlElement
        If Not m_exception Is Nothing Then
            xe_item = xdoc.CreateElement(ExceptionElementName)
            xe_root.AppendChild(xe_item)
            ' The CDATA section holds the full exception text, including the stack trace, without
            ' escaping.
            Dim xcd As XmlCDataSection = xdoc.CreateCDataSection(m_exception.ToString)
            xe_item.AppendChild(xcd)
        End If
        ' Config software
        Dim xe_config As XmlElement = xdoc.CreateElement(ConfigElementName)
        xe_root.AppendChild(xe_config)
        For Each cs As ConfigSection In m_sections
            Dim xe_sct As XmlElement = xdoc.CreateElement(ConfigSectionElementName)
            xe_config.AppendChild(xe_sct)
            xe_sct.SetAttribute("name", cs.Name)
            For Each ci As ConfigItem In cs.Items
                ' IsDirectory was captured when the item was created. A path that is neither a
                ' file nor a directory is still written as a File element.
                If TypeOf ci Is ConfigItemFile Then
                    Dim cif As ConfigItemFile = CType(ci, ConfigItemFile)
                    If cif.IsDirectory Then
                        xe_item = xdoc.CreateElement(ConfigItemDirectoryElementName)
                    Else
                        xe_item = xdoc.CreateElement(ConfigItemFileElementName)
                    End If
                    xe_item.SetAttribute("name", ci.Name)
                    xe_item.SetAttribute("path", cif.FullPath)
                Else
                    xe_item = xdoc.CreateElement(ConfigItemElementName)
                    xe_item.SetAttribute("name", ci.Name)
                    xe_item.SetAttribute("value", ci.ValueStringInvariant)
                End If
                xe_sct.AppendChild(xe_item)
            Next
        Next
        ' Assemblies
        Dim xe_asmblst As XmlElement = xdoc.CreateElement(LoadedAssembliesElementName)
        xe_root.AppendChild(xe_asmblst)
        For Each cai As ConfigAssemblyInfo In m_asm
            xe_item = xdoc.CreateElement(AssemblyElementName)
            xe_asmblst.AppendChild(xe_item)
            xe_item.SetAttribute("name", cai.Name)
            xe_item.SetAttribute("location", cai.Location)
            xe_item.SetAttribute("version", cai.VersionString)
            ' Assemblies without a location still get a date attribute, carrying NullDate.
            xe_item.SetAttribute("date", cai.FileDate.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        ' Trace et log
        If Len(m_log_file) <> 0 Then
            xe_item = xdoc.CreateElement(LogElementName)
            xe_root.AppendChild(xe_item)
            xe_item.SetAttribute("path", m_log_file)
            If Len(m_log_lastlines) <> 0 Then
                Dim xcd As XmlCDataSection = xdoc.CreateCDataSection(m_log_lastlines)
                xe_item.AppendChild(xcd)
            End If
        End If

        If Len(m_trace_file) <> 0 Then
            xe_item = xdoc.CreateElement(TraceElementName)
            xe_root.AppendChild(xe_item)
            xe_item.SetAttribute("path", m_trace_file)
            If Len(m_trace_lastlines) <> 0 Then
                Dim xcd As XmlCDataSection = xdoc.CreateCDataSection(m_trace_lastlines)
                xe_item.AppendChild(xcd)
            End If
        End If


        Return xdoc
    End Function

    ''' <summary>
    ''' XmlDocument.Save replaces an existing file; I/O errors reach the caller.
    ''' </summary>
    Public Sub Save(ByVal filename As String)
        Dim xdoc As XmlDocument = GetXmlDocument()
        xdoc.Save(filename)
    End Sub

End Class

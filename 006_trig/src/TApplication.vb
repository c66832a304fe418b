''' <summary>
''' Finds two folders once per process, through a single lazily created instance that caches each
''' path after its first lookup. The local folder sits under the user's LocalApplicationData and is
''' named after the entry assembly's company and name. The log folder is the "trig.Log.Directory"
''' app setting with environment variables expanded; failing that, a "logs" subfolder of the local
''' folder; then the local folder itself; and finally the temp path. Folders that do not exist are
''' created along the way.
''' </summary>
Public Class TApplication
    Private Shared m_app As TApplication
    Public Sub New()
    End Sub

    Private Shared ReadOnly Property App() As TApplication
        Get
            If m_app Is Nothing Then m_app = New TApplication
            Return m_app
        End Get
    End Property

    Public Shared ReadOnly Property LocalAppDir() As String
        Get
            Return App._LocalAppDir
        End Get
    End Property

    Public Shared ReadOnly Property LogDir() As String
        Get
            Return App._LogDir
        End Get
    End Property

    Protected m_localApDir As String
    Protected m_logDir As String

    Protected ReadOnly Property _LocalAppDir() As String
        Get
            If m_localApDir Is Nothing Then
                ' Company C and assembly A give LocalApplicationData\C\A; with no company
                ' attribute, or an empty one, the path is LocalApplicationData\A.
                Dim a As System.Reflection.Assembly = TAssembly.EntryOrCallingAssembly
                Dim appName As String = a.GetName.Name
                Dim ats() As Object = a.GetCustomAttributes(GetType(System.Reflection.AssemblyCompanyAttribute), True)
                If Not ats Is Nothing AndAlso ats.Length > 0 Then
                    Dim companyName As String = CType(ats(0), System.Reflection.AssemblyCompanyAttribute).Company
                    If Len(companyName) <> 0 Then appName = String.Format("{0}\{1}", companyName, appName)
                End If
                Dim dirname As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), appName)
                ' If the folder cannot be created the field stays Nothing, so this property
                ' returns Nothing and tries again on the next access.
                If CheckDirectory(dirname) Then
                    m_localApDir = dirname
                End If
            End If
            Return m_localApDir
        End Get
    End Property

    Protected ReadOnly Property _LogDir() As String
        Get
            If m_logDir Is Nothing Then
                Dim logPath As String = System.Configuration.ConfigurationManager.AppSettings("trig.Log.Directory")
                If Len(logPath) <> 0 Then
                    logPath = Environment.ExpandEnvironmentVariables(logPath)
                    ' A configured folder that cannot be created is ignored, and the fallbacks
                    ' below apply.
                    If CheckDirectory(logPath) Then m_logDir = logPath
                End If
                If m_logDir Is Nothing Then
                    logPath = LocalAppDir
                    If Not logPath Is Nothing Then
                        Dim dl As String = IO.Path.Combine(logPath, "logs")
                        If CheckDirectory(dl) Then
                            m_logDir = dl
                        Else
                            ' If the "logs" subfolder cannot be created, logs go directly into the
                            ' local folder.
                            m_logDir = logPath
                        End If
                    End If
                End If
                ' The temp path is the last resort, so once m_logDir is set it is never Nothing.
                If m_logDir Is Nothing Then m_logDir = IO.Path.GetTempPath
            End If
            Return m_logDir
        End Get
    End Property


    ''' <summary>
    ''' Returns True when the folder exists or was just created; any creation error gives False.
    ''' </summary>
    Private Function CheckDirectory(ByVal dir As String, ByVal create As Boolean) As Boolean
        If IO.Directory.Exists(dir) Then Return True
        If Not create Then Return False
        Try
            IO.Directory.CreateDirectory(dir)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function CheckDirectory(ByVal dir As String) As Boolean
        Return CheckDirectory(dir, True)
    End Function


End Class

' Controls the application's projects. It holds the user directory, the developer-mode flag, the
' field mapper, the recently used project paths and the one project that is currently open. The
' constructor reads the developer settings, the field mappings and the history from the base
' directory, in that order. OpenProject and CreateProject replace the current project, dispose the
' previous one and update the history, which is saved to disk and announced through
' ProjectsHistoryChanged. Disposing the controller disposes the open project.
Imports System.IO
Imports System.IO.Path
Imports System.Reflection

Partial Public Class DblController
    Implements IDisposable

    Public Const DefaultProjectName As String = "Prisarex"

    Public Const ProjectFileExtension As String = ".dbl"
    Public Const AltProjectFileExtension As String = ".dbla"
    Public Const ConnectionFileExtension As String = ".dblcn"

    Public Const TemplateDatabaseName As String = "dbldb"
    Public Const MappingsFileName As String = "associations.xml"
    Public Const ProjectsFileName As String = "projets.xml"
    ''' <summary>
    ''' Upper limit on the history length, enforced by SetLruProject.
    ''' </summary>
    Const HistoryMaxItems As Integer = 20

    Public Shared ReadOnly Trace As trig.TTrace = New trig.TTrace("dbl")
    Friend Shared Function GetTemplateDatabaseLocation() As String
        ' An appSettings entry named templateDb overrides the location; otherwise the template is
        ' expected next to the assembly under TemplateDatabaseName.
        Dim dbname As String = System.Configuration.ConfigurationManager.AppSettings.Item("templateDb")
        If String.IsNullOrEmpty(dbname) Then
            dbname = GetDirectoryName(GetType(DblController).Assembly.Location)
            dbname = Combine(dbname, DblController.TemplateDatabaseName)
        End If
        Return dbname
    End Function
#Region "disposing"
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Only a managed dispose releases the open project. The flag is set in either case, so later
    ''' calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso m_prj IsNot Nothing Then
                m_prj.Dispose()
                m_prj = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Ce code est ajouté par Visual Basic pour permettre l'implémentation correcte du modèle Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne modifiez pas ce code. Dans la méthode Dispose(ByVal disposing As Boolean), insérez votre code de nettoyage.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    Sub New(ByVal basedir As String)
        ' m_basedir must be set first, because every step below builds its paths from it.
        Me.m_basedir = basedir

        InitializeDevConfig()

        Dim af As String
        af = Path.Combine(m_basedir, DblController.MappingsFileName)
        m_fmap = New DblFieldMapper(af)

        m_projectsHistFile = Path.Combine(m_basedir, DblController.ProjectsFileName)
        ReadProjectsHistory()
    End Sub

#Region "dev config"
    '##VPJ571
    Protected m_devmode As Boolean
    ''' <summary>
    ''' Without the file, developer mode stays False. With the file, an empty or missing devmode
    ''' attribute turns it on, and any other value is converted by NBool.
    ''' </summary>
    Private Sub InitializeDevConfig()
        Dim doc As New Xml.XmlDocument
        doc.XmlResolver = Nothing
        Dim fn As String
        Dim s As String
        fn = Me.m_basedir
        fn = Path.Combine(fn, "swe4wuw4.xml")
        If Not File.Exists(fn) Then Return
        doc.Load(fn)
        Dim e As Xml.XmlElement = doc.DocumentElement
        s = e.GetAttribute("devmode")
        If String.IsNullOrEmpty(s) Then
            Me.m_devmode = True
        Else
            Me.m_devmode = trig.trig_lib.NBool(s)
        End If
    End Sub
#End Region

#Region "Projects History"
    Dim m_projectsHistFile As String
    Dim m_projectsHist As New List(Of String)

    ''' <summary>
    ''' A missing file leaves the history empty. A read or deserialization failure is logged and the
    ''' previous list is kept, because the assignment happens only after Deserialize succeeds.
    ''' </summary>
    Private Sub ReadProjectsHistory()
        If Not File.Exists(m_projectsHistFile) Then Return

        Dim stm As System.IO.StreamReader = Nothing
        Try
            stm = New System.IO.StreamReader(m_projectsHistFile)
            Dim szh As New System.Xml.Serialization.XmlSerializer(GetType(List(Of String)))
            m_projectsHist = szh.Deserialize(stm)
        Catch ex As Exception
            trig.TLog.LogWrite(ex)
        Finally
            If stm IsNot Nothing Then stm.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites the whole file as UTF-8 XML. Failures are logged and not thrown, so the in-memory
    ''' history can be ahead of the file.
    ''' </summary>
    Private Sub WriteProjectsHistory()
        Dim stm As System.IO.StreamWriter = Nothing
        Try
            stm = New System.IO.StreamWriter(m_projectsHistFile, False, System.Text.Encoding.UTF8)
            Dim szh As New System.Xml.Serialization.XmlSerializer(GetType(List(Of String)))
            szh.Serialize(stm, m_projectsHist)
        Catch ex As Exception
            trig.TLog.LogWrite(ex)
        Finally
            If stm IsNot Nothing Then stm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Puts the project's path first in the history (once, compared ignoring case), keeps at
    ''' most HistoryMaxItems entries, saves the file and raises ProjectsHistoryChanged.
    ''' </summary>
    Private Sub SetLruProject(ByVal prj As DblProjet)
        m_projectsHist.RemoveAll(Function(s) String.Compare(s, prj.Path, True) = 0)
        m_projectsHist.Insert(0, prj.Path)
        ' Example: with 20 paths saved, adding a new one makes 21 after the insert, and
        ' RemoveRange(20, 1) drops the oldest.
        If m_projectsHist.Count > HistoryMaxItems Then
            m_projectsHist.RemoveRange(HistoryMaxItems, m_projectsHist.Count - HistoryMaxItems)
        End If
        WriteProjectsHistory()
        OnProjectsHistoryChanged(EventArgs.Empty)
    End Sub

    Public Event ProjectsHistoryChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Protected Overridable Sub OnProjectsHistoryChanged(ByVal e As System.EventArgs)
        RaiseEvent ProjectsHistoryChanged(Me, e)
    End Sub

#End Region
    Public Overridable Function OpenProject(ByVal ci As DblDbConnectInfo, ByVal updateHistory As Boolean) As DblProjet
        ' When Open returns Nothing, the current project and the history stay as they were.
        ' Otherwise the previous project is disposed before the new one takes its place.
        Dim prj As DblProjet = DblProjet.Open(Me, ci)
        If prj IsNot Nothing Then
            If m_prj IsNot Nothing Then m_prj.Dispose()
            If updateHistory Then
                SetLruProject(prj)
            End If
            m_prj = prj
        End If
        Return prj
    End Function
    ''' <summary>
    ''' This overload always records the project in the history.
    ''' </summary>
    Public Function OpenProject(ByVal ci As DblDbConnectInfo) As DblProjet
        Return OpenProject(ci, True)
    End Function

    Public Function OpenProject(ByVal file As String) As DblProjet
        Dim ci As DblDbConnectInfo = DblDbConnectInfo.CreateFromFile(file)
        Return OpenProject(ci)
    End Function

    ''' <summary>
    ''' Recreates the project at ci.File. If the current project uses the same file (ignoring case),
    ''' its connection is closed first, and an existing file is moved to a backup name. If anything
    ''' fails before result is set, the Finally block deletes the new file, moves the backup back,
    ''' reopens the old connection and makes the old project current again. The exception still
    ''' propagates because there is no Catch. On success the backup is deleted.
    ''' </summary>
    Public Overridable Function CreateProject(ByVal ci As DblDbConnectInfo, ByVal updateHistory As Boolean) As DblProjet
        Dim r As DblProjet
        Dim result As Boolean = False

        Dim oldprj As DblProjet = Nothing
        Dim samecnx As Boolean = False
        Dim oldopen As Boolean = False
        Dim backupfile As String = Nothing
        Dim gotbackup As Boolean = False
        Dim backupdone As Boolean = False
        If m_prj IsNot Nothing Then
            oldprj = m_prj
            If 0 = String.Compare(m_prj.Path, ci.File, True) Then
                samecnx = True
            End If
        End If
        Try
            If samecnx Then
                oldprj.Cn.Close()
                oldopen = True
            End If

            If IO.File.Exists(ci.File) Then
                gotbackup = True
                backupfile = ci.File + "~temp"
                backupfile = trig.TPath.MakeUniqueFileName(backupfile)

                IO.File.Move(ci.File, backupfile)
                ' backupdone is set only after the move succeeds, so a failed move leaves nothing
                ' to restore.
                backupdone = True
            End If

            ' For SQL Server, the object from DblDbSql.Create is disposed at once, the project is
            ' opened, and DblVilleRef.CheckForUpdate runs on it. Jet and Ace start from a copy of
            ' the template file. Any other type throws, which triggers the restore in Finally.
            Select Case ci.DatabaseType
                Case DblDbType.SqlServer
                    Dim scmd As DblDbSql = DblDbSql.Create(ci)
                    scmd.Dispose()
                    r = OpenProject(ci, updateHistory)
                    DblVilleRef.CheckForUpdate(r, True, 0)
                    result = True
                Case DblDbType.Jet, DblDbType.Ace
                    r = CreateJetProject(ci)
                    result = True
                Case Else
                    Throw New InvalidOperationException(String.Format("Unsupported database type - type={0}, connect={1}", ci.DatabaseType, ci.ConnectionString))
            End Select
        Finally
            If Not result Then
                ' Restore errors are only logged, so every restore step still runs and the
                ' original exception is the one that escapes.
                If backupdone Then
                    Try
                        IO.File.Delete(ci.File)
                    Catch ex As Exception
                        trig.TLog.LogWrite(ex)
                    End Try
                    Try
                        IO.File.Move(backupfile, ci.File)
                    Catch ex As Exception
                        trig.TLog.LogWrite(ex)
                    End Try
                End If
                ' Only when the same file was replaced is the previous project made current again,
                ' after its connection is reopened.
                If samecnx Then
                    If oldopen Then
                        oldprj.Cn.Open()
                    End If
                    m_prj = oldprj
                End If
            Else
                If backupdone Then
                    Try
                        IO.File.Delete(backupfile)
                    Catch ex As Exception
                        trig.TLog.LogWrite(ex)
                    End Try
                End If
            End If
        End Try
        Return r
    End Function

    Private Function CreateJetProject(ByVal ci As DblDbConnectInfo) As DblProjet
        ' Overwrites any file at the target with the template database, then opens it through
        ' OpenProject with history recording turned on.
        Dim templatedb As String = GetTemplateDatabaseLocation()
        System.IO.File.Copy(templatedb, ci.File, True)

        Return OpenProject(ci, True)
    End Function

    ''' <summary>
    ''' The matcher used by the duplicate searches; the application overrides it to fill in its
    ''' settings.
    ''' </summary>
    Public Overridable Function CreateMatcher(ByVal p As DblMatcherParameters) As DblMatcherBase
        Return New DblMatcher(p)
    End Function

    ''' <summary>
    ''' The base version logs the exception and then throws it again; overrides can handle it
    ''' differently.
    ''' </summary>
    Public Overridable Sub NotifierException(ex As Exception)
        trig.TLog.LogWrite(ex)
        Throw ex
    End Sub

#Region "propriétés véhiculées par le contrôleur"
    Protected m_basedir As String
    Public ReadOnly Property DevMode As Boolean
        Get
            Return m_devmode
        End Get
    End Property
    Dim m_prj As DblProjet
    Public ReadOnly Property Projet() As DblProjet
        Get
            Return m_prj
        End Get
    End Property
    Public ReadOnly Property UserDir() As String
        Get
            Return Me.m_basedir
        End Get
    End Property
    Dim m_fmap As DblFieldMapper
    Public ReadOnly Property FieldMapper() As DblFieldMapper
        Get
            Return Me.m_fmap
        End Get
    End Property
    Public ReadOnly Property CurrentUser() As String
        Get
            Return System.Environment.UserName
        End Get
    End Property
    ''' <summary>
    ''' Returns a read-only wrapper over the current list, most recent first.
    ''' </summary>
    Public ReadOnly Property MruProjects() As IList(Of String)
        Get
            Return m_projectsHist.AsReadOnly
        End Get
    End Property

    Public Overridable ReadOnly Property ResourceManager As Resources.ResourceManager
        Get
            Return My.Resources.ResourceManager
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Shared by every instance and read through Current.
    ''' </summary>
    Protected Shared m_current As DblController

    Public Shared ReadOnly Property Current As DblController
        Get
            Return m_current
        End Get
    End Property
End Class

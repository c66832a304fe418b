Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports Microsoft.Win32

Imports trig
Imports prisarex.ui
Imports System.Net

''' <summary>
''' Finds a reference version document, compares its version with the running assembly's version,
''' then fetches and launches the package it points to; the reference is read once in the
''' constructor, and TéléchargerMiseàJour must run before InstallerMiseàJour.
''' </summary>
Public Class DblUpdater

    ' URL: contient le placeholder {0} pour le suffixe 'devel'
    Public Const UpdateUrl As String = "http://updates.example/downloads{0}"
    ''' <summary>
    ''' Resolved against the base URL, which is why the base is forced to end with a slash: without
    ''' it, Uri resolution would replace the last path segment instead of appending.
    ''' </summary>
    Public Const VersionDoc As String = "version.xml"

    Private m_app As DblApp
    Private m_ver_asm As System.Version
    Private m_ver_refdoc As XmlDocument
    Private m_ver_ref As System.Version
    Private m_uri As Uri
    Private m_localupd As String

#Region "Init"

    ''' <summary>
    ''' Reading the reference happens here, so constructing an instance does a network or file read;
    ''' any failure is only logged, leaving VersionRef and Url as Nothing.
    ''' </summary>
    Public Sub New(ByVal app As DblApp)
        m_app = app
        m_ver_asm = Me.GetType().Assembly.GetName().Version
        LireVersion()
    End Sub

    Public ReadOnly Property VersionCourante() As System.Version
        Get
            Return m_ver_asm
        End Get
    End Property

    Public ReadOnly Property VersionRef() As System.Version
        Get
            Return m_ver_ref
        End Get
    End Property

    Public ReadOnly Property Url() As String
        Get
            If m_uri Is Nothing Then Return Nothing
            Return m_uri.ToString()
        End Get
    End Property

    Private Sub ULog(ByVal m As String, ByVal ParamArray args() As Object)
        m = String.Format(m, args)
        m = "[DblUpdater] " & m
        TLog.LogWrite(m)
    End Sub

#End Region

    Private Sub LireVersion()

        Try

            Me.m_ver_ref = Nothing
            Me.m_uri = Nothing

            ' récupérer l'adresse de base
            ' la valeur est
            '   0) à prendre dans la config updaterUrl sinon
            '   1) constante UpdateUrl paramétrée avec Dev et la configuraiton courante

            Dim base_url As String = My.Settings.updaterUrl

            ' An empty setting falls back to UpdateUrl, whose {0} becomes "-dev" in dev mode and
            ' nothing otherwise, giving ".../downloads-dev" or ".../downloads".
            If String.IsNullOrEmpty(base_url) Then
                base_url = UpdateUrl

                If m_app.DevMode Then
                    base_url = String.Format(base_url, "-dev")
                Else
                    base_url = String.Format(base_url, String.Empty)
                End If
            End If

            If String.IsNullOrEmpty(base_url) Then
                ULog("URL de l'updater pas configurée, mise à jour impossible")
                Return
            End If

            ' s'assurer que la base se termine par un /
            If Not base_url.EndsWith("/") Then base_url &= "/"

            ' obtenir le path vers la version

            Dim source_url As New Uri(base_url)
            ' Example: ".../downloads/" plus "version.xml" gives ".../downloads/version.xml"; from
            ' ".../downloads" it would give ".../version.xml".
            source_url = New Uri(source_url, VersionDoc)

            Dim source As String = source_url.ToString()

            ULog("Lecture du fichier de version [{0}]", source)

            m_ver_refdoc = New XmlDocument()
            m_ver_refdoc.Load(source)

            Dim v As String = m_ver_refdoc.DocumentElement.GetAttribute("version")
            Dim href_str As String = m_ver_refdoc.DocumentElement.GetAttribute("href")
            ULog("Données obtenues: ver=[{0}], href=[{1}]", v, href_str)

            ' A missing or malformed version attribute makes this constructor throw, which the
            ' catch logs, so m_ver_ref stays Nothing.
            m_ver_ref = New System.Version(v)
            m_ver_ref = New System.Version(m_ver_ref.Major, m_ver_ref.Minor, Math.Max(m_ver_ref.Build, 0), Math.Max(m_ver_ref.Revision, 0))

            ' créer l'URI de la mise à jour
            Dim href As Uri = Nothing

            ' An absolute href is used as is; a relative one such as "setup.exe" is resolved under
            ' the base URL.
            If Uri.TryCreate(href_str, UriKind.Absolute, href) AndAlso href.IsAbsoluteUri Then
                m_uri = href
            Else
                href = New Uri(base_url)
                href = New Uri(href, href_str)
                m_uri = href
                ULog("URL finale: [{0}]", m_uri)
            End If

        Catch ex As Exception
            ' Exceptions are swallowed: fields not yet assigned when the failure happened stay
            ' Nothing.
            TLog.LogWrite(ex)
        End Try

    End Sub

    ' --- phase 1: vérifier qu'on a besoin de la mettre à jour ---

    Public Function VérifierVersionCourante() As Boolean
        ' An unknown reference version counts as up to date, so a failed read never offers an
        ' update.
        If m_ver_ref Is Nothing Then Return True
        Dim cmp As Integer = m_ver_asm.CompareTo(m_ver_ref)
        ' True when the assembly version is equal to or newer than the reference.
        Return (cmp > 0 OrElse cmp = 0)
    End Function

    ' --- phase 2: télécharger ---

    Public Sub TéléchargerMiseàJour(ByVal targetDir As String)
        If Not Directory.Exists(targetDir) Then Directory.CreateDirectory(targetDir)

        Dim target As String
        Dim docName As String

        ' File URIs are copied, overwriting an earlier copy; any other scheme is downloaded with
        ' WebClient.
        If m_uri.IsFile Then
            docName = m_uri.LocalPath
            target = Path.Combine(targetDir, Path.GetFileName(docName))
            File.Copy(docName, target, True)
        Else
            ' The local name is the last segment of the unescaped path, without query, e.g.
            ' "/downloads/setup%20v2.exe" gives "setup v2.exe".
            docName = m_uri.GetComponents(UriComponents.Path, UriFormat.Unescaped)
            Dim parts As String() = docName.Split(CType("/", Char()))
            docName = parts(parts.Length - 1)
            target = Path.Combine(targetDir, docName)

            Using wc As New WebClient()
                wc.DownloadFile(m_uri, target)
            End Using
        End If

        ' Recorded for InstallerMiseàJour, which throws until a download has set it.
        m_localupd = target
    End Sub

    Public Sub TéléchargerMiseàJour()
        Dim targetDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        targetDir = Path.Combine(targetDir, "Prisarex")
        ' Default target: the user's Personal folder, then "Prisarex", then the subfolder named by
        ' the updater_dldir resource.
        targetDir = Path.Combine(targetDir, My.Resources.updater_dldir)

        TéléchargerMiseàJour(targetDir)
    End Sub

    ' --- phase 3: installer ---

    Public Sub InstallerMiseàJour()
        If String.IsNullOrEmpty(m_localupd) Then
            Throw New InvalidOperationException()
        End If

        ' Opens the downloaded file through the shell, then asks the WinForms application to exit.
        System.Diagnostics.Process.Start(m_localupd)
        System.Windows.Forms.Application.Exit()
    End Sub

End Class

' Holds the Prisarex application controller and a builder for configuration reports. Initialiser
' creates DblApp and stores it as the shared current instance. DblApp supplies themes, field
' labels, the resource set, exception display, and matchers built with defaults from the user
' settings. DblAppConfigInfo reads that current instance, the license and the open project, and
' writes their public properties by reflection into named sections, one for each data file and
' each field.
Imports System
Imports System.Xml
Imports System.Configuration.CallbackValidator
Imports System.Resources

Imports trig
Imports trig.TLog
Imports trig.netw
Imports trig.windows

Public Class DblApp
    Inherits DblController

    Public Shared Shadows ReadOnly Property Current() As DblApp
        Get
            ' Returns the instance stored by Initialiser. The cast fails if m_current holds a
            ' controller that is not a DblApp.
            Return DirectCast(m_current, DblApp)
        End Get
    End Property

    Public Const AppName As String = "Prisarex"
    Public Const RapportErreur_Url_Def As String = "http://errors.example/support/sendlog.php?a=dbl"
    Public Const AdresseMailSupport_Def As String = "support@helpdesk.example"
    Public Const SamplesDirName As String = "Exemples"

    Public Const ThemesAssembly As String = "prisarex.themes.dll"
    Public Const DefaultTheme As String = "res:prisarex.themes.dubul1"
    Public Const DefaultThemeDir As String = "Themes"

    Public Overloads Shared Function GetAvailableThemes() As List(Of ui.DblTheme)
        Dim th As New Dictionary(Of String, ui.DblTheme)

        Dim themesdir As String = My.Settings.themesDirectory
        If String.IsNullOrEmpty(themesdir) Then themesdir = DefaultThemeDir

        ' A relative folder, such as the default Themes, is resolved against the folder of this
        ' assembly, not the working directory.
        If Not IO.Path.IsPathRooted(themesdir) Then
            themesdir = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(DblApp).Assembly.Location), themesdir)
        End If

        If IO.Directory.Exists(themesdir) Then

            ' Each subfolder holding a theme.xml counts as one theme, keyed by its name. A later
            ' folder with the same name replaces an earlier one.
            For Each dir As String In IO.Directory.GetDirectories(themesdir)
                Dim f As String = IO.Path.Combine(dir, "theme.xml")
                If IO.File.Exists(f) Then
                    Dim t As ui.DblTheme = ui.DblTheme.LoadTheme(f, False)
                    If t IsNot Nothing Then th(t.Name) = t
                End If
            Next

        End If

        For Each t As ui.DblTheme In themes.DblThemes.GetAvailableThemes()
            ' Themes from the themes assembly are added only for names not already found on disk,
            ' so a folder theme overrides a built-in theme of the same name.
            If t IsNot Nothing AndAlso Not th.ContainsKey(t.Name) Then th(t.Name) = t
        Next

        Dim l As New List(Of ui.DblTheme)(th.Values)
        ' Sorting follows the order that DblTheme itself defines.
        l.Sort()

        Return l
    End Function

    Public Overloads Shared Sub SetCurrentTheme(ByVal th As ui.DblTheme)
        ui.DblTheme.SetCurrentTheme(th)
    End Sub

    Public Overloads Shared Sub SetCurrentTheme(ByVal path As String)
        ui.DblTheme.LoadTheme(path, True)
    End Sub

    Public Overloads Shared Sub SetCurrentTheme()
        Try
            Dim t As Type = GetType(themes.DblThemes)
            Dim p As String = My.Settings.currentTheme
            ' The saved theme is tried first. An empty setting, a load that returns Nothing, or a
            ' logged exception all fall through to DefaultTheme.
            If Not String.IsNullOrEmpty(p) Then
                If ui.DblTheme.LoadTheme(p, True) IsNot Nothing Then Return
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        ui.DblTheme.LoadTheme(DefaultTheme, True)
    End Sub

    Public Shared Function GetFieldText(ByVal id As DblFieldId) As String
        ' The default value gives an empty label. Otherwise the resource "fieldName_" plus the
        ' id's name is looked up, with that name used as is when the resource is missing or empty.
        ' Other names stand for the same values, so the name is the first one declared.
        If id = Nothing Then Return String.Empty
        ' Scans the public shared fields of DblFieldId. First throws when the value matches none
        ' of them.
        Dim name As String = GetType(DblFieldId).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static).First(Function(f) id.Equals(f.GetValue(Nothing))).Name
        Dim ret As String = My.Resources.ResourceManager.GetString("fieldName_" & name)
        If String.IsNullOrEmpty(ret) Then ret = name
        Return ret
    End Function

    ''' <summary>
    ''' Must run before Current is read. The base folder is Prisarex under the user's Documents
    ''' folder.
    ''' </summary>
    Public Shared Function Initialiser() As DblApp
        Dim bd As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        bd = IO.Path.Combine(bd, AppName)
        Dim rv As New DblApp(bd)
        ' From now on Current returns this instance. A second call replaces it with a new one.
        m_current = rv
        Return rv
    End Function

    Protected Sub New(ByVal basedir As String)
        MyBase.New(basedir)
    End Sub

    Public Overrides ReadOnly Property ResourceManager() As System.Resources.ResourceManager
        Get
            Return My.Resources.ResourceManager
        End Get
    End Property

    Public Overrides Sub NotifierException(ByVal ex As System.Exception)
        DblExceptionDlg.DisplayException(ex)
    End Sub

    Public Overrides Function CreateMatcher(ByVal p As DblMatcherParameters) As DblMatcherBase
        ' Zero or less means unset, so the setting is used instead. If the setting is also zero or
        ' less, the limit becomes 100 * 1000 = 100000 records.
        If p.IndexMaxRecords <= 0 Then
            p.IndexMaxRecords = My.Settings.ddblIndexMaxRecords
            If p.IndexMaxRecords <= 0 Then p.IndexMaxRecords = 100 * 1000
        End If

        If p.ThreadsRatio <= 0 Then
            ' ThreadsRatio takes the setting with no further fallback, so a setting of zero or
            ' less is kept as it is.
            p.ThreadsRatio = Convert.ToDouble(My.Settings.ddblThreadsRatio)
        End If

        Return New DblMatcher(p)
    End Function

End Class


''' <summary>
''' Builds the configuration report under the Prisarex document element: user data first, then the
''' Prisarex, License and project sections, then the standard module information.
''' </summary>
Friend Class DblAppConfigInfo
    Inherits TAppConfigInfo

    ''' <summary>
    ''' The UserData section is added before the Prisarex sections, and is left out when userData is
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal userData As Dictionary(Of String, String))
        MyBase.New(False)

        If userData IsNot Nothing Then
            AddSection("UserData", userData)
        End If

        InitialiserSectionDbl()
        InitStandardModuleInfos()

    End Sub

    Public Overrides ReadOnly Property DocumentElementName() As String
        Get
            Return "Prisarex"
        End Get
    End Property


    Private Sub InitialiserSectionDbl()

        Try

            ' Nothing is added when no DblApp has been initialised. Any exception in this method
            ' is logged, not raised.
            Dim a As DblApp = DblApp.Current

            If (a IsNot Nothing) Then
                Dim sct As TAppConfigInfo.ConfigSection = AddSection("Prisarex")
                sct.AddFile("Répertoire utilisateur", a.UserDir)

                Try
                    ' The License section is added even when there is no current license, in which
                    ' case it stays empty. Errors here are logged, so the project part still runs.
                    sct = Me.AddSection("License")
                    If DblLicense.Current IsNot Nothing Then
                        DumpProperties(sct, DblLicense.Current)
                    End If
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try

                Dim p As DblProjet = a.Projet
                If (p IsNot Nothing) Then
                    sct = Me.AddSection(String.Format("{0}.project", "Prisarex"))
                    sct.AddItem("Nom", p.Nom)
                    sct.AddFile("Emplacement", p.Path)
                    sct.AddItem("Mode exclusif", p.ExclusiveMode)

                    For Each f As DblDatafile In p.Fichiers
                        ' Each data file gets its own section, for example Prisarex.files.#3 for
                        ' Id 3. Each also has its own Try, so a file that fails does not stop the
                        ' others.
                        Try

                            sct = Me.AddSection(String.Format("{0}.files.#{1}", "Prisarex", f.Id))
                            DumpFileInfo(sct, f)

                        Catch ex As Exception
                            TLog.LogWrite(ex)
                        End Try
                    Next
                End If
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
    End Sub


    Private Sub DumpFileInfo(ByVal sct As TAppConfigInfo.ConfigSection, ByVal f As DblDatafile)
        Me.DumpProperties(sct, f)
        Dim idx As Integer
        For Each chp As DblField In f.Champs
            ' Field sections are numbered by position from 0 under the file section's Name, for
            ' example Prisarex.files.#3.fields.#0, not by any field id.
            Dim ssct As TAppConfigInfo.ConfigSection = Me.AddSection(String.Format("{0}.fields.#{1}", sct.Name, idx))
            Me.DumpProperties(ssct, chp)
            idx += 1
        Next

    End Sub

    Private Sub DumpProperties(ByVal sct As TAppConfigInfo.ConfigSection, ByVal obj As Object)
        Try

            For Each bprop As Reflection.PropertyInfo In obj.GetType().GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                Try
                    ' Indexed properties are skipped because they need arguments. Each getter runs
                    ' in its own Try, so a property that throws is logged and the rest are still
                    ' written.
                    If bprop.GetIndexParameters.Length = 0 Then
                        sct.AddItem(bprop.Name, bprop.GetValue(obj, Nothing))
                    End If
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try

            Next

        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
    End Sub

End Class

''' <summary>
''' The user interface library (005) and the themes (004): the default theme, a theme from a folder,
''' the style fallback, and a view running a background job with its progress bar.
''' </summary>
<TestFixture>
Public Class UiTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext

    <SetUp>
    Public Sub CreateDir()
        m_dir = DossierTemporaire("prisarex-ui-")
        m_ctx = SynchronizationContext.Current
    End Sub

    <TearDown>
    Public Sub DeleteDir()
        Directory.Delete(m_dir, True)
        RetirerFileAttente(m_ctx)
    End Sub

#Region "Themes"

    ''' <summary>
    ''' "res:" theme paths are looked up among the loaded assemblies: 001 loads the themes assembly
    ''' first (GetType(themes.DblThemes)), and so do these tests.
    ''' </summary>
    Private Shared Sub ChargerAssemblyThemes()
        Assert.That(GetType(prisarex.themes.DblThemes).Assembly.GetName().Name, [Is].EqualTo("prisarex.themes"))
    End Sub

    Private Shared Function ThemeParDefaut() As DblTheme
        ChargerAssemblyThemes()
        Return DblTheme.LoadTheme("res:prisarex.themes.dubul1", False)
    End Function

    ' The themes assembly offers its embedded default theme (001 DblApp.GetAvailableThemes).
    <Test>
    Public Sub ThemesAssemblyOffersTheDefaultTheme()
        Dim l As List(Of DblTheme) = prisarex.themes.DblThemes.GetAvailableThemes()
        Dim th As DblTheme = l.Find(Function(t) t.Name = "dubul1")
        Assert.That(th, [Is].Not.Null)
        Assert.That(th.Location, [Is].EqualTo("res:prisarex.themes.dubul1.theme.xml"))
        Dim cmd As DblTheme.Style = th.GetStyle("/Commands")
        Assert.That(cmd, [Is].Not.SameAs(th.Default))
        Assert.That(cmd.BackColor.Color, [Is].EqualTo(Color.WhiteSmoke))
    End Sub

    ' 001 starts with DblTheme.LoadTheme(DblApp.DefaultTheme, True): the "res:" path is found among
    ' the loaded assemblies by its prefix.
    <Test>
    Public Sub DefaultThemeLoadsFromItsResourcePath()
        Dim th As DblTheme = ThemeParDefaut()
        Assert.That(th, [Is].Not.Null)
        Assert.That(th.Name, [Is].EqualTo("dubul1"))
        Assert.That(th.Default.Font, [Is].Not.Null)
        Assert.That(th.GetStyle("/View/Title").Font.Bold, [Is].True)
    End Sub

    ' A theme folder holds theme.xml; with a template, its elements are merged over the template's,
    ' so it keeps its own name and values and takes the rest from the template.
    <Test>
    Public Sub FolderThemeOverridesItsTemplate()
        ChargerAssemblyThemes()
        Dim dir As String = Path.Combine(m_dir, "essai")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "theme.xml"),
            "<Theme name=""essai"" template=""res:prisarex.themes.dubul1"">" &
            "<Style name=""Commands""><BackColor>Gold</BackColor></Style>" &
            "<Style name=""Essai""><ForeColor>Red</ForeColor></Style>" &
            "</Theme>")

        Dim th As DblTheme = DblTheme.LoadTheme(Path.Combine(dir, "theme.xml"), False)

        Assert.That(th, [Is].Not.Null)
        Assert.That(th.Name, [Is].EqualTo("essai"))
        Assert.That(th.GetStyle("/Commands").BackColor.Color, [Is].EqualTo(Color.Gold))
        Assert.That(th.GetStyle("/Essai").ForeColor.Color, [Is].EqualTo(Color.Red))
        Assert.That(th.GetStyle("/Menu").BackColor.Color, [Is].EqualTo(Color.AliceBlue))
    End Sub

    ' A theme file that cannot be read gives no theme instead of an exception.
    <Test>
    Public Sub UnreadableThemeGivesNothing()
        File.WriteAllText(Path.Combine(m_dir, "theme.xml"), "<Theme name=""casse"">")
        Assert.That(DblTheme.LoadTheme(Path.Combine(m_dir, "theme.xml"), False), [Is].Null)
    End Sub

    ' A style the theme lacks is the theme's default style; paths ignore case and a trailing "/",
    ' and a style without a font takes its parent's.
    <Test>
    Public Sub MissingStyleFallsBackToTheDefault()
        Dim th As DblTheme = ThemeParDefaut()
        Assert.That(th.GetStyle("/DblEssaiView"), [Is].SameAs(th.Default))
        Assert.That(th.GetStyle(th.GetStyle("/Menu"), "inconnu"), [Is].SameAs(th.Default))
        Assert.That(th.GetStyle(th.GetStyle("/Menu"), ""), [Is].SameAs(th.Default))

        Dim h1 As DblTheme.Style = th.GetStyle("/menu/H1/")
        Assert.That(h1.Path, [Is].EqualTo("/Menu/h1"))
        Dim hot As DblTheme.Style = th.GetStyle(h1, "hot")
        Assert.That(hot.Path, [Is].EqualTo("/Menu/h1/hot"))
        Assert.That(hot.Font, [Is].SameAs(h1.Font))
        Assert.That(hot.ForeColor.Color, [Is].EqualTo(Color.RoyalBlue))
    End Sub

#End Region

#Region "DblView and DblProgressCtl"

    ''' <summary>
    ''' Counts to n, reporting each step, and stops early once cancellation is asked.
    ''' </summary>
    Private Class Compteur
        Inherits DblWorker

        Private ReadOnly m_n As Integer
        Private ReadOnly m_pause As Integer
        Public Compte As Integer

        Public Sub New(ByVal n As Integer, ByVal pause As Integer, ByVal supportsCancel As Boolean)
            MyBase.New(supportsCancel)
            m_n = n
            m_pause = pause
        End Sub

        Public Overrides Sub Execute(ByVal wh As DblWorkerHelper)
            For i As Integer = 1 To m_n
                If wh.CancellationPending Then Return
                Compte = i
                wh.NotifierAvancement(String.Format("Comptage {0}/{1}", i, m_n), i, m_n)
                Thread.Sleep(m_pause)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A view that starts a job and records how it ended. The cancel prompt (a message box) always
    ''' answers yes.
    ''' </summary>
    Private Class DblEssaiView
        Inherits DblView

        Public Termine As Boolean
        Public Annule As Boolean

        Public Sub Lancer(ByVal w As DblWorker)
            DblExécuterTraitementAsync(w)
        End Sub

        Protected Overrides Function DblCancelAsyncPrompt() As Boolean
            Return True
        End Function

        Protected Overrides Sub DblNotifierFinTraintement(ByVal canceled As Boolean)
            Termine = True
            Annule = canceled
        End Sub
    End Class

    Private m_file As FileAttente

    Private Shared Function Progression(ByVal v As DblView) As DblProgressCtl
        Return v.Controls.OfType(Of DblProgressCtl)().SingleOrDefault()
    End Function

    <Test>
    Public Sub ViewRunsAJobToTheEndWithItsProgressBar()
        m_file = InstallerFileAttente()
        Using f As New Form()
            Dim v As New DblEssaiView()
            Dim tb As New TextBox()
            v.Controls.Add(tb)
            v.Dock = DockStyle.Fill
            f.Controls.Add(v)
            f.Show()

            Dim w As New Compteur(5, 20, False)
            v.Lancer(w)

            Dim pc As DblProgressCtl = Progression(v)
            Assert.That(pc, [Is].Not.Null)
            Assert.That(pc.Visible, [Is].True)
            Assert.That(pc.Controls.OfType(Of Button)().Single().Visible, [Is].False)
            Assert.That(tb.Enabled, [Is].False)
            Assert.That(v.DblState, [Is].EqualTo(DblViewState.Busy))

            m_file.Attendre(Function() v.Termine, 20)

            Assert.That(v.Annule, [Is].False)
            Assert.That(w.Compte, [Is].EqualTo(5))
            Dim pb As ProgressBar = pc.Controls.OfType(Of ProgressBar)().Single()
            Assert.That(pb.Maximum, [Is].EqualTo(5))
            Assert.That(pb.Value, [Is].EqualTo(5))
            Assert.That(pc.Controls.OfType(Of Label)().Single().Text, [Is].EqualTo("Comptage 5/5"))
            Assert.That(pc.Visible, [Is].False)
            Assert.That(tb.Enabled, [Is].True)
            Assert.That(v.DblState, [Is].EqualTo(DblViewState.Normal))
            Assert.That(v.DblTraitementEnCours, [Is].False)
        End Using
    End Sub

    ' A control disabled before the job stays disabled after it.
    <Test>
    Public Sub JobLeavesAControlDisabledBeforeItDisabled()
        m_file = InstallerFileAttente()
        Using f As New Form()
            Dim v As New DblEssaiView()
            Dim tb As New TextBox()
            tb.Enabled = False
            v.Controls.Add(tb)
            f.Controls.Add(v)
            f.Show()

            v.Lancer(New Compteur(1, 0, False))
            m_file.Attendre(Function() v.Termine, 20)

            Assert.That(tb.Enabled, [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub CancelButtonOfTheProgressBarStopsTheJob()
        m_file = InstallerFileAttente()
        Using f As New Form()
            Dim v As New DblEssaiView()
            v.Dock = DockStyle.Fill
            f.Controls.Add(v)
            f.Show()

            Dim w As New Compteur(100000, 5, True)
            v.Lancer(w)
            Dim pc As DblProgressCtl = Progression(v)
            Dim bt As Button = pc.Controls.OfType(Of Button)().Single()
            Assert.That(bt.Visible, [Is].True)
            Assert.That(pc.Controls.OfType(Of Label)().Single().Text, [Is].EqualTo(
                New Resources.ResourceManager("prisarex.ui.Resources", GetType(DblView).Assembly).GetString("WorkerInitMessage")))

            m_file.Attendre(Function() w.Compte > 0, 20)
            bt.PerformClick()
            m_file.Attendre(Function() v.Termine, 20)

            Assert.That(v.Annule, [Is].True)
            Assert.That(w.Compte, [Is].LessThan(100000))
            Assert.That(pc.Visible, [Is].False)
            Assert.That(v.DblState, [Is].EqualTo(DblViewState.Normal))
        End Using
    End Sub

#End Region

End Class

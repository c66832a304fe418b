''' <summary>
''' Licence activation, EULA, About box, updates, support reports and the developer menu, driven
''' through the program's own dialogs and forms. The web services are the stand-in
''' (stubs/WebServices.vb), started here on the port the tests' config names (127.0.0.1:8765).
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class SupportTests

    Private Const Port As Integer = 8765
    Private m_dir As String
    Private m_web As stubs.WebServicesServer

    <SetUp>
    Public Sub Demarrer()
        m_dir = DossierTemporaire("prisarex-support-")
        DblApp.SetCurrentTheme()
        ' As Main does behind the licence check: the application and its user folder (FinalizeSetup).
        Directory.CreateDirectory(DblApp.Initialiser().UserDir)
        m_web = stubs.WebServicesServer.Start(Port, Path.Combine(m_dir, "web"))
        ' Mono reads My.Settings from the entry program's config, here the test runner's: the
        ' settings that point the web services at the stand-in are given as the program's config does.
        Reglages()("activationUrl") = String.Format("http://127.0.0.1:{0}/activation/licenses", Port)
        Reglages()("updaterUrl") = String.Format("http://127.0.0.1:{0}/updates", Port)
    End Sub

    ''' <summary>The program's My.Settings.</summary>
    Private Shared Function Reglages() As System.Configuration.ApplicationSettingsBase
        Dim t As Type = GetType(DblApp).Assembly.GetType("prisarex.My.MySettings")
        Return DirectCast(t.GetProperty("Default", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
    End Function

    <TearDown>
    Public Sub Arreter()
        If m_web IsNot Nothing Then m_web.Stop()
        m_web = Nothing
        Directory.Delete(m_dir, True)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Drives the modal dialogs a call opens, as a user would: each tick, an open message box is
    ''' read and closed (its text is kept); otherwise the next step runs once it returns True. After
    ''' 30 s every dialog still open is closed, so a test never hangs.
    ''' </summary>
    Private Class Pilote
        Public ReadOnly Messages As New List(Of String)
        Private ReadOnly m_etapes As New Queue(Of Func(Of Boolean))
        Private ReadOnly m_timer As New System.Windows.Forms.Timer()
        Private ReadOnly m_debut As DateTime = DateTime.Now
        Public Expire As Boolean
        Private m_dansEtape As Boolean

        Public Sub New(ByVal ParamArray etapes As Func(Of Boolean)())
            For Each e In etapes
                m_etapes.Enqueue(e)
            Next
            m_timer.Interval = 150
            AddHandler m_timer.Tick, AddressOf Tick
            m_timer.Start()
        End Sub

        Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
            Dim ouvertes As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
            Dim mb As Form = ouvertes.FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
            If mb IsNot Nothing Then
                Messages.Add(CStr(Champ(mb, "msgbox_text")))
                mb.Close()
                Return
            End If
            If (DateTime.Now - m_debut).TotalSeconds > 30 Then
                Expire = True
                For Each f As Form In ouvertes.Where(Function(x) x.Modal)
                    f.Close()
                Next
                Return
            End If
            ' A step may open a modal box of its own. Mono's timer does not tick while its handler
            ' runs, so the step is posted to run after this tick; the next step waits for it to end.
            If m_etapes.Count > 0 AndAlso Not m_dansEtape AndAlso ouvertes.Count > 0 Then
                m_dansEtape = True
                ouvertes(0).BeginInvoke(New Action(Sub()
                                                       Try
                                                           If m_etapes.Peek()() Then m_etapes.Dequeue()
                                                       Finally
                                                           m_dansEtape = False
                                                       End Try
                                                   End Sub))
            End If
        End Sub

        Public Sub Fin()
            m_timer.Stop()
            m_timer.Dispose()
        End Sub
    End Class

    Private Shared Function Ouverte(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
    End Function

    ''' <summary>How many refusals (HTTP 403) of the licence service the program's log holds.</summary>
    Private Shared Function RefusJournalises() As Integer
        Dim f As String = trig.TLog.Current.CurrentFile
        If Not File.Exists(f) Then Return 0
        Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return New StreamReader(s).ReadToEnd().Split(New String() {"(403) Forbidden"}, StringSplitOptions.None).Length - 1
        End Using
    End Function

    ''' <summary>Clicks the accept button of a dialog's command bar (DblDialog.cmdb).</summary>
    Private Shared Sub Accepter(ByVal d As Form)
        DirectCast(Champ(Champ(d, "_cmdb"), "_btAccept"), Button).PerformClick()
    End Sub

    Private Shared Function ActivationPilote(ByVal uid As String, ByVal cle As String) As Pilote
        Return New Pilote(
            Function()
                Dim d As DblActivationDlg = Ouverte(Of DblActivationDlg)()
                If d Is Nothing Then Return False
                DirectCast(Champ(d, "btActivate"), Button).PerformClick()
                Return True
            End Function,
            Function()
                Dim d As DblActivationDlg = Ouverte(Of DblActivationDlg)()
                Trouver(Of TextBox)(d, "uid").Text = uid
                Trouver(Of TextBox)(d, "key").Text = cle
                Accepter(d)
                Return True
            End Function,
            Function()
                Ouverte(Of DblActivationDlg)().Close()
                Return True
            End Function)
    End Function

#End Region

#Region "Licence"

    ''' <summary>
    ''' The activation dialog as Main opens it without a licence: Activer, an e-mail and a well-formed
    ''' key, Activer. The request reaches the licence service (the stand-in answers 403), the user is
    ''' told activationErr, the dialog gives False (Main would stop) and the licence stays invalid.
    ''' </summary>
    <Test>
    Public Sub ActivationIsRefusedByTheLicenceService()
        Dim avant As Integer = RefusJournalises()
        Dim statut As trig.TLicense.TLicenseStatus = DblLicense.Current.Status
        Assert.That(statut, [Is].Not.EqualTo(trig.TLicense.TLicenseStatus.Licensed))

        Dim p As Pilote = ActivationPilote("client@exemple.test", "ab12-CD34-ef56-GH78")
        Dim ok As Boolean
        Using dlg As New DblActivationDlg()
            ok = dlg.DblShowActivationDlg(Nothing)
        End Using
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(ok, [Is].False)
        Assert.That(p.Messages, [Is].EqualTo({Ressource("activationErr")}))
        Assert.That(RefusJournalises(), [Is].EqualTo(avant + 1), "refus du service de licences (403) journalisé")
        Assert.That(DblLicense.Current.Status, [Is].EqualTo(statut))
    End Sub

    ''' <summary>A key not made of four groups of four letters or digits is refused before any request.</summary>
    <Test>
    Public Sub MalformedKeyIsRejectedBeforeAnyRequest()
        Dim avant As Integer = RefusJournalises()
        Dim p As Pilote = ActivationPilote("client@exemple.test", "AB12-CD34-EF56")
        Using dlg As New DblActivationDlg()
            Assert.That(dlg.DblShowActivationDlg(Nothing), [Is].False)
        End Using
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(p.Messages, [Is].EqualTo({Ressource("activationKeyFormatInv")}))
        Assert.That(RefusJournalises(), [Is].EqualTo(avant))
    End Sub

    ''' <summary>
    ''' "Annuler" in the activation form goes back to the status view and the dialog stays open;
    ''' "Fermer" there closes it.
    ''' </summary>
    <Test>
    Public Sub CancelInTheActivationFormGoesBackToTheStatusView()
        Dim annuler = Function(d As DblActivationDlg) DirectCast(Champ(Champ(d, "_cmdb"), "_btCancel"), Button)
        Dim vue As String = Nothing
        Dim p As New Pilote(
            Function()
                Dim d As DblActivationDlg = Ouverte(Of DblActivationDlg)()
                If d Is Nothing Then Return False
                DirectCast(Champ(d, "btActivate"), Button).PerformClick()
                annuler(d).PerformClick()
                Return True
            End Function,
            Function()
                Dim d As DblActivationDlg = Ouverte(Of DblActivationDlg)()
                If d Is Nothing Then vue = "fermée" : Return True
                vue = String.Format("{0}/{1}/{2}", Trouver(Of Control)(d, "rtb").Visible, Trouver(Of Control)(d, "pact").Visible, annuler(d).Text)
                annuler(d).PerformClick()
                Return True
            End Function)
        Using dlg As New DblActivationDlg()
            Assert.That(dlg.DblShowActivationDlg(Nothing), [Is].False)
        End Using
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(vue, [Is].EqualTo("True/False/" & Ressource("cmdClose")))
    End Sub

#End Region

#Region "EULA"

    ''' <summary>
    ''' Main's EULA step (DblEulaDlg.DblAfficherEula): closed with Refuse preselected it stops the
    ''' start; accepted, the acceptance is kept against eula.rtf's hash and the next start passes
    ''' without asking; a changed text is asked again.
    ''' </summary>
    <Test>
    Public Sub EulaIsAcceptedOnceForTheTextItShows()
        Dim acceptation As String = Path.Combine(trig.TApplication.LocalAppDir, "eula")
        Dim cote As String = Path.Combine(m_dir, "eula")
        If File.Exists(acceptation) Then File.Move(acceptation, cote)
        Dim texte As String = String.Empty
        Assert.That(DblEulaDlg.DblLocaliserEula(texte), [Is].True)
        Dim fermer As Func(Of Boolean) = Function()
                                             Dim d As DblEulaDlg = Ouverte(Of DblEulaDlg)()
                                             If d Is Nothing Then Return False
                                             d.Close()
                                             Return True
                                         End Function
        Try
            Dim p As New Pilote(fermer)
            Assert.That(DblEulaDlg.DblAfficherEula(), [Is].False)
            p.Fin()
            Assert.That(File.Exists(acceptation), [Is].False)

            p = New Pilote(Function()
                               Dim d As DblEulaDlg = Ouverte(Of DblEulaDlg)()
                               If d Is Nothing Then Return False
                               Trouver(Of RadioButton)(d, "optAccept").Checked = True
                               d.Close()
                               Return True
                           End Function)
            Assert.That(DblEulaDlg.DblAfficherEula(), [Is].True)
            p.Fin()
            Dim doc As New Xml.XmlDocument()
            doc.Load(acceptation)
            Assert.That(doc.DocumentElement.GetAttribute("hash"), [Is].EqualTo(trig.TFile.GetBase64MD5Hash(texte)))

            ' the next start: were the dialog shown again, it would be closed, which refuses
            p = New Pilote(fermer)
            Assert.That(DblEulaDlg.DblAfficherEula(), [Is].True)
            p.Fin()

            doc.DocumentElement.SetAttribute("hash", "autre texte")
            doc.Save(acceptation)
            p = New Pilote(fermer)
            Assert.That(DblEulaDlg.DblAfficherEula(), [Is].False)
            p.Fin()
            Assert.That(p.Expire, [Is].False)
        Finally
            If File.Exists(acceptation) Then File.Delete(acceptation)
            If File.Exists(cote) Then File.Move(cote, acceptation)
        End Try
    End Sub

    ''' <summary>
    ''' Menus À propos and Consulter la licence (DblAboutDlg.DblShowDialog): the About tab shows
    ''' the product, its version and the licence status text (here: no valid licence); the Licence
    ''' tab shows eula.rtf. Each menu opens its own tab.
    ''' </summary>
    <Test>
    Public Sub AboutBoxShowsVersionLicenceStatusAndTheEula()
        Dim apropos As String = Nothing, eula As String = Nothing, onglet As String = Nothing
        Dim lire As Func(Of Boolean) = Function()
                                           Dim d As DblAboutDlg = Ouverte(Of DblAboutDlg)()
                                           If d Is Nothing Then Return False
                                           apropos = Trouver(Of RichTextBox)(d, "about").Text
                                           eula = Trouver(Of RichTextBox)(d, "eula").Text
                                           onglet = Trouver(Of TabControl)(d, "tcAbout").SelectedTab.Name
                                           d.Close()
                                           Return True
                                       End Function
        Dim p As New Pilote(lire)
        Using dlg As New DblAboutDlg()
            dlg.DblShowDialog(Nothing, True)
        End Using
        p.Fin()
        Assert.That(p.Expire, [Is].False)
        Assert.That(onglet, [Is].EqualTo("tpgAbout"))
        Assert.That(apropos, Does.StartWith("Prisarex"))
        Assert.That(apropos, Does.Contain("Version " & GetType(DblApp).Assembly.GetName().Version.ToString(3) & " - "))
        Assert.That(apropos, Does.Contain("Prisarex contrôle et corrige les adresses postales"))
        Assert.That(apropos, Does.Contain("Licence non valide"))
        Assert.That(eula, Does.StartWith("Contrat de licence d'utilisation de Prisarex"))

        p = New Pilote(lire)
        Using dlg As New DblAboutDlg()
            dlg.DblShowDialog(Nothing, False)
        End Using
        p.Fin()
        Assert.That(onglet, [Is].EqualTo("tpgEula"))
    End Sub

#End Region

#Region "Updates"

    ''' <summary>
    ''' Menu Vérifier les mises à jour (DblUpdaterDlg.DblInitierMiseàJour, checking now): the
    ''' service's version.xml names a newer version; the user accepts the download, which lands in
    ''' the user folder's update directory, is announced (updater_installprompt) and started.
    ''' </summary>
    <Test>
    Public Sub UpdateCheckFindsANewerVersionDownloadsItsFileAndStartsIt()
        ' the update: a small program that leaves a mark when it is started
        Dim marque As String = Path.Combine(m_dir, "installee.txt")
        Dim maj As String = Path.Combine(m_web.UpdatesDirectory, "prisarex-maj.exe")
        Dim prm As New System.CodeDom.Compiler.CompilerParameters()
        prm.GenerateExecutable = True
        prm.OutputAssembly = maj
        Dim cr = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(prm,
            "class P { static void Main() { System.IO.File.WriteAllText(@""" & marque & """, ""ok""); } }")
        Assert.That(cr.Errors.HasErrors, [Is].False)
        File.WriteAllText(Path.Combine(m_web.UpdatesDirectory, "version.xml"), "<update version=""99.1"" href=""prisarex-maj.exe""/>")

        Dim dossier As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DblApp.AppName, Ressource("updater_dldir"))
        Dim existait As Boolean = Directory.Exists(dossier)
        Dim vu As String = Nothing
        Dim p As New Pilote(
            Function()
                Dim d As DblUpdaterDlg = Ouverte(Of DblUpdaterDlg)()
                If d Is Nothing Then Return False
                vu = Trouver(Of Label)(d, "lbMessage").Text
                Accepter(d)
                Return True
            End Function)
        Try
            Using app As DblApp = AppDansDossier(Path.Combine(m_dir, "Prisarex"))
                DblUpdaterDlg.DblInitierMiseàJour(app, Nothing, True)
            End Using
            p.Fin()

            Assert.That(p.Expire, [Is].False)
            Assert.That(vu, [Is].EqualTo(Ressource("updater_updprompt")))
            Assert.That(p.Messages, [Is].EqualTo({Ressource("updater_installprompt")}))
            Assert.That(File.ReadAllBytes(Path.Combine(dossier, "prisarex-maj.exe")), [Is].EqualTo(File.ReadAllBytes(maj)))
            Dim fin As DateTime = DateTime.Now.AddSeconds(20)
            Do While Not File.Exists(marque) AndAlso DateTime.Now < fin
                Thread.Sleep(200)
            Loop
            Assert.That(File.Exists(marque), [Is].True, "mise à jour démarrée")
        Finally
            p.Fin()
            ' InstallerMiseàJour ends with Application.Exit, which leaves a quit message for the next
            ' message loop of this thread: a loop of its own takes it.
            Using f As New Form()
                Dim t As New System.Windows.Forms.Timer()
                t.Interval = 500
                AddHandler t.Tick, Sub() f.Close()
                t.Start()
                f.ShowDialog()
                t.Dispose()
            End Using
            If existait Then
                File.Delete(Path.Combine(dossier, "prisarex-maj.exe"))
            ElseIf Directory.Exists(dossier) Then
                Directory.Delete(dossier, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The menu when the background check found nothing (not checking now): the dialog asks
    ''' first; on accept it checks, and with the service's version not newer tells the user there
    ''' is no update and closes.
    ''' </summary>
    <Test>
    Public Sub UpdateCheckWithNoNewerVersionSaysSo()
        File.WriteAllText(Path.Combine(m_web.UpdatesDirectory, "version.xml"), "<update version=""0.0.0.0"" href=""prisarex-maj.exe""/>")
        Dim vu As String = Nothing
        Dim p As New Pilote(
            Function()
                Dim d As DblUpdaterDlg = Ouverte(Of DblUpdaterDlg)()
                If d Is Nothing Then Return False
                vu = Trouver(Of Label)(d, "lbMessage").Text
                Accepter(d)
                Return True
            End Function)
        Using app As DblApp = AppDansDossier(Path.Combine(m_dir, "Prisarex"))
            DblUpdaterDlg.DblInitierMiseàJour(app, Nothing, False)
        End Using
        p.Fin()
        Assert.That(p.Expire, [Is].False)
        Assert.That(p.Messages, [Is].EqualTo({Ressource("updater_noupd")}))
        Assert.That(vu, [Is].EqualTo(Ressource("updater_prompt")))
    End Sub

    ''' <summary>
    ''' The update bar's button (checking now) when the service's version is not newer after all:
    ''' the user is told there is no update, and that is the end of it.
    ''' </summary>
    <Test>
    Public Sub UpdateCheckAtOpenWithNoNewerVersionSaysSoAndEnds()
        File.WriteAllText(Path.Combine(m_web.UpdatesDirectory, "version.xml"), "<update version=""0.0.0.0"" href=""prisarex-maj.exe""/>")
        Dim p As New Pilote()
        Using app As DblApp = AppDansDossier(Path.Combine(m_dir, "Prisarex"))
            DblUpdaterDlg.DblInitierMiseàJour(app, Nothing, True)
        End Using
        p.Fin()
        Assert.That(p.Expire, [Is].False)
        Assert.That(p.Messages, [Is].EqualTo({Ressource("updater_noupd")}))
    End Sub

#End Region

#Region "Support reports"

    Private Shared Function SupportPilote(ByVal nom As String, ByVal ParamArray suite As Func(Of Boolean)()) As Pilote
        Dim etapes As New List(Of Func(Of Boolean))
        etapes.Add(Function()
                       Dim d As DblExceptionDlg = Ouverte(Of DblExceptionDlg)()
                       If d Is Nothing Then Return False
                       Trouver(Of TextBox)(d, "txtsnom").Text = nom
                       Trouver(Of TextBox)(d, "txtscontact").Text = "jean@exemple.test"
                       Trouver(Of TextBox)(d, "txtscomment").Text = "La correction des communes s'arrête."
                       Trouver(Of Button)(d, "btssend").PerformClick()
                       Return True
                   End Function)
        etapes.AddRange(suite)
        Return New Pilote(etapes.ToArray())
    End Function

    ''' <summary>
    ''' Menu Envoyer une demande d'assistance (DblExceptionDlg.DisplayException(Nothing)): the
    ''' support form's name, contact and description go into the XML report, which is posted to
    ''' the report service (dbl.UrlRapportsErreurs) and stored there; the user is told where the
    ''' file sent is.
    ''' </summary>
    <Test>
    Public Sub SupportRequestPostsTheXmlReportToTheService()
        Dim p As Pilote = SupportPilote("Jean Essai")
        DblExceptionDlg.DisplayException(Nothing)
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(p.Messages.Count, [Is].EqualTo(1))
        Assert.That(p.Messages(0), Does.StartWith("Le rapport a été envoyé."))
        Dim recu As String = Directory.GetFiles(m_web.ReportsDirectory).Single()
        Dim doc As New Xml.XmlDocument()
        doc.Load(recu)
        Assert.That(doc.DocumentElement.Name, [Is].EqualTo("Prisarex"))
        Dim nom As Xml.XmlElement = DirectCast(doc.SelectSingleNode("/Prisarex/Config/Section[@name='UserData']/Item[@name='Nom']"), Xml.XmlElement)
        Assert.That(nom.GetAttribute("value"), [Is].EqualTo("Jean Essai"))
        Assert.That(doc.SelectSingleNode("/Prisarex/LoadedAssemblies/Assembly"), [Is].Not.Null)
    End Sub

    ''' <summary>When the report cannot be sent, the user is given the file and the support address.</summary>
    <Test>
    Public Sub FailedReportSendNamesTheFileAndTheSupportAddress()
        m_web.Stop()
        m_web = Nothing
        Dim p As Pilote = SupportPilote("Jean Essai",
            Function()
                Dim d As DblExceptionDlg = Ouverte(Of DblExceptionDlg)()
                Trouver(Of Button)(d, "btscancel").PerformClick()
                Return True
            End Function)
        DblExceptionDlg.DisplayException(Nothing)
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(p.Messages.Count, [Is].EqualTo(1))
        Assert.That(p.Messages(0), Does.Contain("support@product.example").And.Contain("Rapport d'erreur Prisarex.xml"))
    End Sub

#End Region

#Region "Main form"

    ''' <summary>
    ''' Opens the main form as Main does behind the licence check (Initialiser, New DblMainForm,
    ''' DblInitialiser), in dev mode if asked (a swe4wuw4.xml in the user folder), runs the action
    ''' and puts the user folder back as it was.
    ''' </summary>
    Private Sub AvecFenetrePrincipale(ByVal devMode As Boolean, ByVal action As Action(Of DblApp, DblMainForm))
        Dim userDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DblApp.AppName)
        Dim existait As Boolean = Directory.Exists(userDir)
        Dim dev As String = Path.Combine(userDir, "swe4wuw4.xml")
        Dim prj As String = Path.Combine(userDir, "Prisarex.dbl")
        Dim prjExistait As Boolean = File.Exists(prj)
        Directory.CreateDirectory(userDir)
        If devMode Then File.WriteAllText(dev, "<dev/>")
        Dim dbl As DblApp = Nothing
        Dim frm As DblMainForm = Nothing
        Try
            dbl = DblApp.Initialiser()
            Assert.That(dbl.DevMode, [Is].EqualTo(devMode))
            frm = New DblMainForm()
            frm.DblInitialiser(dbl, Nothing)
            Application.DoEvents()
            action(dbl, frm)
        Finally
            FermerFenetre(frm)
            LibererApp(dbl)
            If Not existait Then
                Directory.Delete(userDir, True)
            Else
                If devMode Then File.Delete(dev)
                If Not prjExistait AndAlso File.Exists(prj) Then File.Delete(prj)
            End If
        End Try
    End Sub

    Private Shared Function MenuDvpt(ByVal frm As DblMainForm, ByVal nom As String) As ToolStripMenuItem
        Dim mnu As MenuStrip = frm.Controls.OfType(Of MenuStrip)().Single()
        Dim dvpt As ToolStripMenuItem = mnu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Name = "mnuDvpt")
        If nom Is Nothing Then Return dvpt
        Return dvpt.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Name = nom)
    End Function

    ''' <summary>
    ''' At start-up the main form checks the update service in the background and, the service
    ''' naming a newer version, shows the notification bar with that version, its message readable.
    ''' </summary>
    <Test>
    Public Sub StartUpCheckShowsTheUpdateBar()
        File.WriteAllText(Path.Combine(m_web.UpdatesDirectory, "version.xml"), "<update version=""99.1"" href=""prisarex-maj.exe""/>")
        AvecFenetrePrincipale(False,
            Sub(dbl, frm)
                Dim barre As Control = frm.Controls.Find("appUpdateNotif", True).Single()
                Dim fin As DateTime = DateTime.Now.AddSeconds(20)
                Do While Not barre.Visible AndAlso DateTime.Now < fin
                    Application.DoEvents()
                    Thread.Sleep(50)
                Loop
                Assert.That(barre.Visible, [Is].True)
                Assert.That(DirectCast(Champ(barre, "_prompt"), Label).Text, [Is].EqualTo(String.Format(Ressource("updaterNotification"), "99.1.0.0")))
                Assert.That(MenuDvpt(frm, Nothing).Visible, [Is].False)
                ' the message has the room of its text inside the padding, centred in the bar
                Dim pr As Label = DirectCast(Champ(barre, "_prompt"), Label)
                Assert.That(pr.Height - pr.Padding.Vertical, [Is].GreaterThanOrEqualTo(pr.Font.Height))
                Assert.That(pr.Padding.Top, [Is].EqualTo(pr.Padding.Bottom).And.GreaterThan(0))
            End Sub)
    End Sub

    ''' <summary>
    ''' In dev mode (swe4wuw4.xml in the user folder) the main form's Développement › Thèmes menu
    ''' lists the folder themes of themesDirectory beside the built-in ones; choosing one applies
    ''' it and keeps it as currentTheme.
    ''' </summary>
    <Test>
    Public Sub ThemesMenuAppliesAFolderTheme()
        Dim theme As String
        Using s As Stream = GetType(themes.DblThemes).Assembly.GetManifestResourceStream("prisarex.themes.dubul1.theme.xml")
            theme = New StreamReader(s).ReadToEnd()
        End Using
        Dim dossierTheme As String = Path.Combine(m_dir, "Themes", "essai")
        Directory.CreateDirectory(dossierTheme)
        File.WriteAllText(Path.Combine(dossierTheme, "theme.xml"), theme.Replace("<Theme name=""dubul1"">", "<Theme name=""essai"">").Replace("<BackColor>White</BackColor>", "<BackColor>LightYellow</BackColor>"))

        Reglages()("themesDirectory") = Path.Combine(m_dir, "Themes")
        Try
            AvecFenetrePrincipale(True,
                Sub(dbl, frm)
                    Assert.That(MenuDvpt(frm, Nothing).Visible, [Is].True)
                    Dim themesMnu As ToolStripMenuItem = MenuDvpt(frm, "mnuDvptThemes")
                    Assert.That(themesMnu.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text), [Is].SupersetOf({"essai", "dubul1"}))
                    themesMnu.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "essai").PerformClick()

                    Assert.That(DblTheme.Current.Name, [Is].EqualTo("essai"))
                    Assert.That(Path.GetFullPath(DblTheme.Current.Location), [Is].EqualTo(Path.GetFullPath(Path.Combine(dossierTheme, "theme.xml"))))
                    Assert.That(CStr(Reglages()("currentTheme")), [Is].EqualTo(DblTheme.Current.Location))
                    Assert.That(themesMnu.DropDownItems.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Checked).Text, [Is].EqualTo("essai"))
                End Sub)
        Finally
            Reglages()("themesDirectory") = String.Empty
            Reglages()("currentTheme") = String.Empty
            DblApp.SetCurrentTheme()
        End Try
    End Sub

    ''' <summary>
    ''' Dev mode: Développement › Configuration shows the program's settings in a grid, and
    ''' Ctrl+F11 shows the main form's control layout.
    ''' </summary>
    <Test>
    Public Sub DevModeShowsTheSettingsGridAndTheLayoutDump()
        AvecFenetrePrincipale(True,
            Sub(dbl, frm)
                Dim grille As Object = Nothing
                Dim p As New Pilote(
                    Function()
                        Dim d As DblDvptConfig = Ouverte(Of DblDvptConfig)()
                        If d Is Nothing Then Return False
                        grille = Trouver(Of PropertyGrid)(d, "pg").SelectedObject
                        d.Close()
                        Return True
                    End Function)
                MenuDvpt(frm, "mnuDvptConfig").PerformClick()
                p.Fin()
                Assert.That(grille, [Is].SameAs(Reglages()))

                Dim dump As String = Nothing
                p = New Pilote(
                    Function()
                        Dim d As trig.windows.TMessageWDetailsDlg = Ouverte(Of trig.windows.TMessageWDetailsDlg)()
                        If d Is Nothing Then Return False
                        dump = Trouver(Of TextBox)(d, "txtDetails").Text
                        d.Close()
                        Return True
                    End Function)
                GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, New Object() {New KeyEventArgs(Keys.Control Or Keys.F11)})
                p.Fin()
                Assert.That(p.Expire, [Is].False)
                Assert.That(dump, Does.StartWith("DblMainForm, DblMainForm, bounds="))
                Assert.That(dump, Does.Contain("  MenuStrip, mnu, bounds="))
            End Sub)
    End Sub

#End Region

End Class

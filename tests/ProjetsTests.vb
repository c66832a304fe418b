''' <summary>
''' Projects, from the main window as the user runs them (behind the licence check): create, open
''' (recent list, command line, default project), rename, options, the project overview's delete
''' and reset of a file, the communes reference update, and quit/F5 with the layout saved.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class ProjetsTests

    Private m_dir As String
    Private m_userDir As String
    Private m_aside As String
    Private m_dbl As DblApp
    Private m_frm As DblMainForm
    ''' <summary>What each dialog the program shows gets done to it, in order; and what was shown.</summary>
    Private m_reponses As New Queue(Of Action(Of Form))
    Private m_vus As New List(Of String)
    Private m_erreurs As New List(Of Exception)
    Private m_timer As System.Windows.Forms.Timer

    Private Function NouveauTimer() As System.Windows.Forms.Timer
        Dim t As New System.Windows.Forms.Timer()
        t.Interval = 100
        AddHandler t.Tick, AddressOf Tick
        t.Start()
        Return t
    End Function

    <SetUp>
    Public Sub Preparer()
        m_dir = DossierTemporaire("prisarex-projets-")
        ' the user's own folder (default project, history) is set aside during the test
        m_userDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DblApp.AppName)
        m_aside = Nothing
        If Directory.Exists(m_userDir) Then
            m_aside = m_userDir & ".i8-" & Guid.NewGuid().ToString("N")
            Directory.Move(m_userDir, m_aside)
        End If
        m_reponses.Clear()
        m_vus.Clear()
        m_erreurs.Clear()
        m_timer = NouveauTimer()
    End Sub

    <TearDown>
    Public Sub Nettoyer()
        m_timer.Dispose()
        Dim echecs As New List(Of Exception)(m_echecs)
        m_echecs.Clear()
        FermerForm()
        If m_dbl IsNot Nothing Then
            m_dbl.Dispose()
            m_dbl = Nothing
        End If
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Try
            If Directory.Exists(m_userDir) Then Directory.Delete(m_userDir, True)
            Directory.Delete(m_dir, True)
        Catch ex As IOException
        End Try
        If m_aside IsNot Nothing Then Directory.Move(m_aside, m_userDir)
        Assert.That(echecs, [Is].Empty, "réponse à un dialogue")
    End Sub

    Private Sub FermerForm()
        FermerFenetre(m_frm)
        m_frm = Nothing
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' The modal dialog on top gets the next answer (none: it is closed); a message box's text is
    ''' recorded. A dialog opened while an answer runs gets its own.
    ''' </summary>
    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso Not m_enCours.Contains(x))
        If f Is Nothing Then Return
        m_enCours.Add(f)
        ' Mono runs no timer's Tick again while it runs: a dialog that this answer opens needs another
        Dim suivant As System.Windows.Forms.Timer = NouveauTimer()
        Try
            Dim t As String = TexteMessage(f)
            m_vus.Add(If(t, f.GetType().Name))
            If TypeOf f Is DblExceptionDlg Then m_erreurs.Add(CObj(Membre(f, "m_ex")))
            If m_reponses.Count > 0 Then
                m_reponses.Dequeue()(f)
            Else
                f.Close()
            End If
        Catch ex As Exception
            ' an answer that fails is reported by the test (TearDown), the dialog is closed
            m_echecs.Add(ex)
            f.Close()
        Finally
            suivant.Dispose()
            m_enCours.Remove(f)
        End Try
    End Sub
    Private m_enCours As New List(Of Form)
    Private m_echecs As New List(Of Exception)

    ''' <summary>The text of a message box (Mono's MessageBoxForm), Nothing for another form.</summary>
    Private Shared Function TexteMessage(ByVal f As Form) As String
        Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fi Is Nothing Then Return Nothing
        Return CStr(fi.GetValue(f))
    End Function

    Private Shared Sub Repondre(ByVal f As Form, ByVal r As DialogResult)
        f.DialogResult = r
    End Sub

    Private Shared Function Membre(ByVal o As Object, ByVal name As String) As Object
        Dim t As Type = o.GetType()
        Do While t IsNot Nothing
            Dim p As PropertyInfo = t.GetProperty(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            If p IsNot Nothing Then Return p.GetValue(o, Nothing)
            Dim fi As FieldInfo = t.GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            If fi IsNot Nothing Then Return fi.GetValue(o)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(o.GetType().Name, name)
    End Function

    Private Shared Function Appeler(ByVal o As Object, ByVal name As String, ByVal ParamArray args As Object()) As Object
        Dim t As Type = o.GetType()
        Do While t IsNot Nothing
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                If m.Name = name AndAlso m.GetParameters().Length = args.Length Then Return m.Invoke(o, args)
            Next
            t = t.BaseType
        Loop
        Throw New MissingMethodException(o.GetType().Name, name)
    End Function

    ''' <summary>As Main does behind the licence check: Initialiser, FinalizeSetup, New DblMainForm, DblInitialiser.</summary>
    Private Sub Demarrer(Optional ByVal projet As String = Nothing)
        DblApp.SetCurrentTheme()
        If m_dbl Is Nothing Then
            m_dbl = DblApp.Initialiser()
            GetType(DblApp).Assembly.GetType("prisarex.Main").GetMethod("FinalizeSetup", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, New Object() {m_dbl})
        End If
        m_frm = New DblMainForm()
        Assert.That(m_frm.DblInitialiser(m_dbl, projet), [Is].True)
        Application.DoEvents()
    End Sub

    Private Sub Cliquer(ByVal item As String)
        Dim mi As ToolStripMenuItem = DirectCast(Membre(m_frm, item), ToolStripMenuItem)
        Assert.That(mi.Enabled, [Is].True, item)
        mi.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>A value of table dbl, read from the project file (read-only).</summary>
    Private Shared Function Setting(ByVal db As String, ByVal name As String, Optional ByVal fileId As Integer = 0) As Object
        Using cn As TDbConnection = TDbOleDbJetConnection.OpenOleDbJetConnection(db, TDbOleDbJetConnection.JetOpenMode.ReadOnly)
            Return cn.ExecuteScalar(String.Format("select [value] from dbl where [file_id] = {0} and [key] = '{1}'", fileId, name), CommandType.Text)
        End Using
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' Menu Projet › Nouveau: the dialog's name and folder, then accept, create the project from the
    ''' template; it becomes the current project and the first of the recent list.
    ''' </summary>
    <Test>
    Public Sub NouveauCreatesTheProjectFromTheTemplateAndMakesItCurrent()
        Demarrer()
        Dim cible As String = Path.Combine(m_dir, "clients.dbl")
        m_reponses.Enqueue(Sub(f)
                               Dim cc As Object = Membre(f, "cc")
                               DirectCast(Membre(cc, "txtNom"), Control).Text = "clients"
                               DirectCast(Membre(cc, "txtPath"), Control).Text = m_dir
                               Appeler(f, "OnDblAccept")
                           End Sub)
        Appeler(m_frm, "mnuNouveauProjet_Click", Nothing, EventArgs.Empty)
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_vus, [Is].EqualTo({"DblProjetCreateFrm"}))
        Assert.That(File.Exists(cible), [Is].True)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(cible))
        Assert.That(m_dbl.MruProjects(0), [Is].EqualTo(cible))
        Assert.That(m_frm.Text, Does.Contain(cible).Or.Not.Contain(":"))
    End Sub

    ''' <summary>
    ''' A licence of at most 50000 records hides the storage choice and gives it no items: the
    ''' project is then a Jet file.
    ''' </summary>
    <Test>
    Public Sub NouveauWithoutTheStorageChoiceCreatesAJetFile()
        Demarrer()
        m_reponses.Enqueue(Sub(f)
                               Dim cc As Object = Membre(f, "cc")
                               Dim cb As trig.windows.TCombobox = DirectCast(Membre(cc, "cbType"), trig.windows.TCombobox)
                               ' as DblInitialiser leaves it under such a licence
                               cb.Visible = False
                               cb.Items = Nothing
                               cb.TValue = Nothing
                               DirectCast(Membre(cc, "txtNom"), Control).Text = "petit"
                               DirectCast(Membre(cc, "txtPath"), Control).Text = m_dir
                               Appeler(f, "OnDblAccept")
                           End Sub)
        Appeler(m_frm, "mnuNouveauProjet_Click", Nothing, EventArgs.Empty)
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(Path.Combine(m_dir, "petit.dbl")))
    End Sub

    ''' <summary>
    ''' A project file already there: the prj_new_replacePrompt, answered OK, puts a new project in
    ''' its place, and the copy set aside meanwhile is gone.
    ''' </summary>
    <Test>
    Public Sub NouveauOverAnExistingFileReplacesItAfterTheUserConfirms()
        Demarrer()
        Dim cible As String = Path.Combine(m_dir, "clients.dbl")
        File.WriteAllText(cible, "ancien")
        m_reponses.Enqueue(Sub(f)
                               Dim cc As Object = Membre(f, "cc")
                               DirectCast(Membre(cc, "txtNom"), Control).Text = "clients"
                               DirectCast(Membre(cc, "txtPath"), Control).Text = m_dir
                               Appeler(f, "OnDblAccept")
                           End Sub)
        m_reponses.Enqueue(Sub(f) Repondre(f, DialogResult.OK))
        Appeler(m_frm, "mnuNouveauProjet_Click", Nothing, EventArgs.Empty)
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_vus, [Is].EqualTo({"DblProjetCreateFrm", Ressource("prj_new_replacePrompt")}))
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(cible))
        Assert.That(Directory.GetFiles(m_dir).Select(Function(x) Path.GetFileName(x)), [Is].EqualTo({"clients.dbl"}))
    End Sub

    ''' <summary>Empty name: the prj_new_nullFields warning, and the dialog stays open.</summary>
    <Test>
    Public Sub NouveauWithAnEmptyNameWarnsAndCreatesNothing()
        Demarrer()
        Dim avant As String = m_dbl.Projet.Path
        m_reponses.Enqueue(Sub(f)
                               DirectCast(Membre(Membre(f, "cc"), "txtPath"), Control).Text = m_dir
                               Appeler(f, "OnDblAccept")
                               Assert.That(f.Visible, [Is].True)
                               Appeler(f, "OnDblCancel")
                           End Sub)
        Appeler(m_frm, "mnuNouveauProjet_Click", Nothing, EventArgs.Empty)
        Assert.That(m_vus, [Is].EqualTo({"DblProjetCreateFrm", Ressource("prj_new_nullFields")}))
        Assert.That(Directory.GetFiles(m_dir), [Is].Empty)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(avant))
    End Sub

    ''' <summary>
    ''' The SQL Server choice shows its parameters; with no server here, the connection attempt
    ''' fails and the error is shown; no connection file is left and the project stays.
    ''' </summary>
    <Test>
    Public Sub NouveauOnSqlServerShowsTheConnectionFailure()
        Demarrer()
        Dim avant As String = m_dbl.Projet.Path
        m_reponses.Enqueue(Sub(f)
                               Dim cc As Object = Membre(f, "cc")
                               DirectCast(Membre(cc, "txtNom"), Control).Text = "serveur"
                               DirectCast(Membre(cc, "txtPath"), Control).Text = m_dir
                               Dim cb As trig.windows.TCombobox = DirectCast(Membre(cc, "cbType"), trig.windows.TCombobox)
                               Assert.That(cb.Visible, [Is].True)
                               cb.SelectedIndex = 1
                               Dim psql As Object = Membre(cc, "psql")
                               Assert.That(DirectCast(psql, Control).Visible, [Is].True)
                               DirectCast(Membre(psql, "txtServer"), Control).Text = "serveur-absent.invalid"
                               DirectCast(Membre(psql, "txtDatabase"), Control).Text = "prisarex"
                               DirectCast(Membre(psql, "chkTrusted"), CheckBox).Checked = True
                               Appeler(f, "OnDblAccept")
                               Appeler(f, "OnDblCancel")
                           End Sub)
        Appeler(m_frm, "mnuNouveauProjet_Click", Nothing, EventArgs.Empty)
        Assert.That(m_vus, [Is].EqualTo({"DblProjetCreateFrm", "DblExceptionDlg"}))
        Assert.That(m_erreurs.Single(), [Is].InstanceOf(Of System.Data.SqlClient.SqlException))
        Assert.That(File.Exists(Path.Combine(m_dir, "serveur.dblcn")), [Is].False)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(avant))
    End Sub

#End Region

#Region "Open"

    Private Function CreerParMenu(ByVal nom As String) As String
        m_reponses.Enqueue(Sub(f)
                               Dim cc As Object = Membre(f, "cc")
                               DirectCast(Membre(cc, "txtNom"), Control).Text = nom
                               DirectCast(Membre(cc, "txtPath"), Control).Text = m_dir
                               Appeler(f, "OnDblAccept")
                           End Sub)
        Appeler(m_frm, "mnuNouveauProjet_Click", Nothing, EventArgs.Empty)
        Return Path.Combine(m_dir, nom & ".dbl")
    End Function

    ''' <summary>Quits and starts the program again (a new DblApp reads projets.xml again).</summary>
    Private Sub Redemarrer(ByVal projet As String)
        FermerForm()
        m_dbl.Dispose()
        m_dbl = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Demarrer(projet)
    End Sub

    ''' <summary>A Récemment ouverts item, as DblUpdateMruProjects makes it, clicked.</summary>
    Private Sub OuvrirRecent(ByVal prj As String)
        Dim item As New ToolStripMenuItem(prj)
        item.Tag = prj
        Appeler(m_frm, "DblHandleLruClick", item, EventArgs.Empty)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Récemment ouverts lists the other projects (projets.xml); a click opens one, which moves to
    ''' the top. At the next start the most recent project opens, or the one on the command line.
    ''' </summary>
    <Test>
    Public Sub RecentListOpensAProjectAndTheNextStartOpensTheMostRecentOrTheCommandLineOne()
        Demarrer()
        Dim defaut As String = m_dbl.Projet.Path
        Dim b As String = CreerParMenu("b")
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(b))

        ' next start: the most recent project, from the history in projets.xml
        Redemarrer(Nothing)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(b))
        ' a licence without several projects hides the list (as here); its items open their project
        Assert.That(DirectCast(Membre(m_frm, "mnuProjLru"), ToolStripItem).Visible, [Is].EqualTo(DblLicense.Current.AllowMultipleProjects))
        OuvrirRecent(defaut)
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(defaut))
        Assert.That(m_dbl.MruProjects, [Is].EqualTo({defaut, b}))
        Assert.That(File.ReadAllText(Path.Combine(m_userDir, DblController.ProjectsFileName)), Does.Contain(b))

        ' the command line wins over the history
        Redemarrer(b)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(b))
        Assert.That(m_erreurs, [Is].Empty)
    End Sub

    ''' <summary>Menu Ouvrir: the file chosen in the file dialog becomes the current project.</summary>
    <Test>
    Public Sub OuvrirOpensTheFileChosenInTheDialog()
        Demarrer()
        Dim b As String = Path.Combine(m_dir, "b.dbl")
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(DblApp).Assembly.Location), DblController.TemplateDatabaseName), b)
        m_reponses.Enqueue(Sub(f)
                               Dim cb As ComboBox = Trouver(Of ComboBox)(f, Function(c) c.Visible AndAlso c.Enabled AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)
                               cb.Text = b
                               Dim bt As Button = Trouver(Of Button)(f, Function(c) c Is f.AcceptButton)
                               bt.PerformClick()
                           End Sub)
        Appeler(m_frm, "mnuOuvrirProjet_Click", Nothing, EventArgs.Empty)
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(b))
        Assert.That(m_dbl.MruProjects(0), [Is].EqualTo(b))
    End Sub

    Private Shared Function Trouver(Of T As Control)(ByVal c As Control, ByVal cond As Func(Of T, Boolean)) As T
        If TypeOf c Is T AndAlso cond(DirectCast(c, T)) Then Return DirectCast(c, T)
        For Each e As Control In c.Controls
            Dim r As T = Trouver(Of T)(e, cond)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function

    ''' <summary>A project held open exclusively elsewhere: the prjOpenExclusiveEx warning, the current project stays.</summary>
    <Test>
    Public Sub OpeningAProjectHeldExclusivelyElsewhereWarns()
        Demarrer()
        Dim defaut As String = m_dbl.Projet.Path
        Dim b As String = CreerParMenu("b")
        OuvrirRecent(defaut)
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(defaut))
        Using autre As TDbConnection = TDbOleDbJetConnection.OpenOleDbJetConnection(b, True)
            OuvrirRecent(b)
        End Using
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_vus.Last(), [Is].EqualTo(String.Format(Ressource("prjOpenExclusiveEx"), b)))
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(defaut))
    End Sub

#End Region

#Region "Rename and options"

    ''' <summary>
    ''' The project heading's "rename" starts the in-place edit; Enter commits the new name into
    ''' prj.name and the heading shows it.
    ''' </summary>
    <Test>
    Public Sub RenameFromTheProjectHeadingStoresPrjName()
        Demarrer()
        Dim vp As DblMainViewVPanel = DirectCast(Membre(m_frm, "vh"), DblMainViewVPanel)
        Dim item As Object = Membre(vp, "m_prjitem")
        Dim cxm As ContextMenuStrip = DirectCast(Membre(item, "cmd"), Control).ContextMenuStrip
        Assert.That(cxm.Items.Cast(Of ToolStripItem)().Select(Function(i) CStr(i.Tag)), [Is].EqualTo({"rename"}))
        ' the context menu's item runs the command on the heading (its IDblCommandTarget)
        DirectCast(item, IDblCommandTarget).Execute("rename", Nothing)
        Dim bt As DblButton = DirectCast(Membre(item, "cmd"), DblButton)
        Dim tb As TextBox = DirectCast(Membre(bt, "m_tb"), TextBox)
        Assert.That(tb.Visible, [Is].True)
        tb.Text = "Clients 2024"
        bt.DblEndEditMode(False)
        Application.DoEvents()
        Assert.That(m_dbl.Projet.Nom, [Is].EqualTo("Clients 2024"))
        Assert.That(m_dbl.Projet.Cn.ExecuteScalar("select [value] from dbl where [file_id] = 0 and [key] = 'prj.name'"), [Is].EqualTo("Clients 2024"))
        Assert.That(bt.Text, [Is].EqualTo("Clients 2024"))
        ' the project view's title follows (DblNameChanged)
        Assert.That(DirectCast(Membre(vp, "pcntTitle"), Control).Text, [Is].EqualTo("Clients 2024"))
    End Sub

    ''' <summary>Options du projet: the thresholds and performance index are saved in table dbl.</summary>
    <Test>
    Public Sub OptionsDuProjetSavesScoresAndPerformanceIndex()
        Demarrer()
        m_reponses.Enqueue(Sub(f)
                               Dim cfg As DblScoreConfigCtl = DirectCast(Membre(Membre(f, "cv"), "cfg"), DblScoreConfigCtl)
                               cfg.DblValue1 = 75
                               cfg.DblValue2 = 85
                               cfg.DblPerfIndex = 3
                               Appeler(f, "OnDblAccept")
                           End Sub)
        Cliquer("mnuProjConfig")
        Assert.That(m_vus, [Is].EqualTo({"DblProjetConfigDlg"}))
        Dim cn As TDbConnection = m_dbl.Projet.Cn
        Assert.That(NInteger(cn.ExecuteScalar("select [value] from dbl where [file_id] = 0 and [key] = 'ddbl.sc1'")), [Is].EqualTo(75))
        Assert.That(NInteger(cn.ExecuteScalar("select [value] from dbl where [file_id] = 0 and [key] = 'ddbl.sc2'")), [Is].EqualTo(85))
        Assert.That(NInteger(cn.ExecuteScalar("select [value] from dbl where [file_id] = 0 and [key] = 'ddbl.lgpfxc'")), [Is].EqualTo(3))
        Assert.That(m_dbl.Projet.Param.Score2, [Is].EqualTo(85))
    End Sub

#End Region

#Region "Project overview"

    ''' <summary>Loads n small files (ids 1 to n) into the current project, as the loader does.</summary>
    Private Sub Charger(ByVal n As Integer)
        Dim src As String = Path.Combine(m_dir, "clients.txt")
        EcrireFichierTexte(src, "Prenom" & vbTab & "Ville", {"jean" & vbTab & "Lyon", "marie" & vbTab & "Paris"})
        For i As Integer = 1 To n
            Dim ids As DblFieldId() = {DblFieldId.Prénom, DblFieldId.Ville}
            m_dbl.Projet.ImporterFichier(ParametresImport(src, "clients" & i, ids), Nothing)
        Next
    End Sub

    Private Function Tables() As List(Of String)
        Return m_dbl.Projet.Cn.GetSchema("Tables").Rows.Cast(Of DataRow)().Select(Function(r) NStr(r(2)).ToLower()).ToList()
    End Function

    Private Function VueProjet() As DblProjetView
        Dim vh As DblViewHost = DirectCast(Membre(m_frm, "vh"), DblViewHost)
        vh.DblOpenDefaultView(DblViewOpenMode.Replace)
        Application.DoEvents()
        Return DirectCast(vh.DblCurrentView, DblProjetView)
    End Function

    ''' <summary>
    ''' On a project holding files 1 and 10, "Supprimer" on file 1 (answered yes) drops its tables
    ''' and rows, and leaves file 10's.
    ''' </summary>
    <Test>
    Public Sub DeleteOfFile1LeavesFile10()
        Demarrer()
        Charger(10)
        For Each f As DblDatafile In m_dbl.Projet.Fichiers.Where(Function(x) x.Id > 1 AndAlso x.Id < 10).ToList()
            f.Supprimer()
        Next
        Assert.That(m_dbl.Projet.Fichiers.Select(Function(f) f.Id), [Is].EqualTo({1, 10}))
        Dim t10 As List(Of String) = Tables().Where(Function(t) t.StartsWith("dbl_f10")).ToList()
        Assert.That(t10, [Is].Not.Empty)
        Dim n10 As Integer = NInteger(m_dbl.Projet.Cn.ExecuteScalar("select count(*) from dbl where [file_id] = 10"))

        Dim v As DblProjetView = VueProjet()
        Dim items As List(Of DblProjetViewItem) = DirectCast(Membre(v, "m_fclst"), List(Of DblProjetViewItem))
        Assert.That(items.Select(Function(i) i.DblFile.Id), [Is].EqualTo({1, 10}))
        m_reponses.Enqueue(Sub(f) Repondre(f, DialogResult.Yes))
        Appeler(items(0), "lnkDrop_LinkClicked", Nothing, Nothing)

        Assert.That(m_vus, [Is].EqualTo({String.Format(Ressource("prj_dropFilePrompt"), "clients1")}))
        Assert.That(m_dbl.Projet.Fichiers.Select(Function(f) f.Id), [Is].EqualTo({10}))
        Assert.That(DirectCast(Membre(v, "m_fclst"), List(Of DblProjetViewItem)).Select(Function(i) i.DblFile.Id), [Is].EqualTo({10}))
        Dim reste As List(Of String) = Tables()
        Assert.That(reste.Where(Function(t) t = "dbl_f1" OrElse t.StartsWith("dbl_f1_")), [Is].Empty)
        Assert.That(reste, [Is].SupersetOf(t10))
        Dim cn As TDbConnection = m_dbl.Projet.Cn
        Assert.That(NInteger(cn.ExecuteScalar("select count(*) from dbl where [file_id] = 1")), [Is].EqualTo(0))
        Assert.That(NInteger(cn.ExecuteScalar("select count(*) from dbl_files where id = 1")), [Is].EqualTo(0))
        Assert.That(NInteger(cn.ExecuteScalar("select count(*) from dbl where [file_id] = 10")), [Is].EqualTo(n10))
        Assert.That(NInteger(cn.ExecuteScalar("select count(*) from dbl_f10")), [Is].EqualTo(2))
    End Sub

    ''' <summary>
    ''' "Réinitialiser" (answered yes) puts back the values from their initial copies and drops the
    ''' duplicate search's results.
    ''' </summary>
    <Test>
    Public Sub ResetPutsBackInitialValuesAndDropsDuplicateResults()
        Demarrer()
        Charger(1)
        Dim f1 As DblDatafile = m_dbl.Projet.Fichiers.Single()
        Dim wrk As New DblNormePostaleWorker(f1, False, DblCorrectionOptionsCasse.MajLettre1, DblCorrectionOptionsCasse.Majuscules)
        wrk.Execute(New DblWorkerHelper(wrk, New System.ComponentModel.BackgroundWorker() With {.WorkerReportsProgress = True}))
        Dim col As String = f1(DblFieldId.Prénom).ColumnName
        Dim cn As TDbConnection = m_dbl.Projet.Cn
        Assert.That(cn.ExecuteScalar("select " & col & " from " & f1.Table & " where " & col & " = 'Jean'"), [Is].EqualTo("Jean"))

        Dim v As DblProjetView = VueProjet()
        Dim item As DblProjetViewItem = DirectCast(Membre(v, "m_fclst"), List(Of DblProjetViewItem)).Single()
        m_reponses.Enqueue(Sub(f) Repondre(f, DialogResult.Yes))
        Appeler(item, "lnkReset_LinkClicked", Nothing, Nothing)

        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_vus, [Is].EqualTo({String.Format(Ressource("prj_reinitFilePrompt"), "clients1"), Ressource("prj_reinitFileConf")}))
        Dim t As DataTable = cn.ExecuteDataTable("select " & col & ", in_fields from " & f1.Table & " order by " & col)
        Assert.That(t.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))), [Is].EqualTo({"jean", "marie"}))
        Assert.That(t.Rows.Cast(Of DataRow)().Select(Function(r) r(1)), [Is].All.EqualTo(DBNull.Value))
    End Sub

#End Region

#Region "Communes reference"

    ''' <summary>
    ''' A template whose communes reference is newer than the project's: the notification bar
    ''' offers the update; accepting it reloads the table and stores the template's version.
    ''' </summary>
    <Test>
    Public Sub NewerCommunesReferenceIsOfferedAndReloaded()
        Demarrer()
        Dim cn As TDbConnection = m_dbl.Projet.Cn
        Dim n As Integer = NInteger(cn.ExecuteScalar("select count(*) from dbl_ref_communes_insee"))
        Assert.That(n, [Is].GreaterThan(0))
        ' the project holds an older reference than the template's (version 1)
        cn.ExecuteNonQuery("delete from dbl_ref_communes_insee")
        m_dbl.Projet.Settings.Set("dbl_ref_communes_insee.version", 0)
        m_dbl.Projet.Settings.Save(True)

        Appeler(m_frm, "DblCheckForRefUpdates", New Object() {Nothing})
        Dim bar As DblAppUpdateNotifCtl = DirectCast(Membre(m_frm, "refUpdateNotif"), DblAppUpdateNotifCtl)
        Assert.That(bar.Visible, [Is].True)
        Assert.That(Textes(bar, True), Has.Member(String.Format(Ressource("updaterRefNotification"), 1)))

        Appeler(m_frm, "refUpdateNotif_DblUpdateRequested", Nothing, EventArgs.Empty)
        Assert.That(m_erreurs, [Is].Empty)
        Assert.That(m_vus, [Is].EqualTo({Ressource("refUpdated")}))
        Assert.That(bar.Visible, [Is].False)
        cn = m_dbl.Projet.Cn
        Assert.That(NInteger(cn.ExecuteScalar("select count(*) from dbl_ref_communes_insee")), [Is].EqualTo(n))
        Assert.That(m_dbl.Projet.Settings.GetInteger("dbl_ref_communes_insee.version"), [Is].EqualTo(1))
        ' up to date: nothing more is offered
        Assert.That(DblVilleRef.CheckForUpdate(m_dbl.Projet, False, 0), [Is].False)
    End Sub

#End Region

#Region "Quit and F5"

    ''' <summary>
    ''' Quitter saves the window state, bounds, current view and panel width in table dbl; the next
    ''' opening restores them.
    ''' </summary>
    <Test>
    Public Sub QuitSavesTheLayoutAndTheNextOpeningRestoresIt()
        Demarrer()
        Dim prj As String = m_dbl.Projet.Path
        m_frm.WindowState = FormWindowState.Normal
        m_frm.Bounds = New Drawing.Rectangle(40, 30, 700, 500)
        Cliquer("mnuLoadFile")
        Dim vh As DblViewHost = DirectCast(Membre(m_frm, "vh"), DblViewHost)
        Dim vue As String = vh.DblCurrentViewId
        Assert.That(vue, [Is].EqualTo("DblFileLoaderView"))
        Dim pmenu As Control = DirectCast(Membre(vh, "pmenu"), Control)
        pmenu.Width = 250
        Dim ident As String = DirectCast(Membre(Membre(vh, "m_prjitem"), "DblViewDescr"), DblViewDescr).ID

        Cliquer("mnuQuit")
        Assert.That(m_frm.Visible, [Is].False)
        m_frm.Dispose()
        m_frm = Nothing
        m_dbl.Dispose()
        m_dbl = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.That(NInteger(Setting(prj, "main_wnd.window_state")), [Is].EqualTo(CInt(FormWindowState.Normal)))
        Assert.That(Setting(prj, "main_wnd.bounds"), [Is].EqualTo("40, 30, 700, 500"))
        Assert.That(Setting(prj, "main_wnd.view_id"), [Is].EqualTo(vue))
        Assert.That(NInteger(Setting(prj, "vpanel." & ident & ".mwidth")), [Is].EqualTo(250))

        Demarrer()
        vh = DirectCast(Membre(m_frm, "vh"), DblViewHost)
        Assert.That(m_frm.WindowState, [Is].EqualTo(FormWindowState.Normal))
        Assert.That(m_frm.Bounds, [Is].EqualTo(New Drawing.Rectangle(40, 30, 700, 500)))
        Assert.That(vh.DblCurrentViewId, [Is].EqualTo(vue))
        Assert.That(DirectCast(Membre(vh, "pmenu"), Control).Width, [Is].EqualTo(250))
        Assert.That(m_erreurs, [Is].Empty)
    End Sub

    ''' <summary>F5 saves the layout, rebuilds the window and comes back on the same view.</summary>
    <Test>
    Public Sub F5RefreshKeepsTheCurrentView()
        Demarrer()
        Cliquer("mnuLoadFile")
        Dim avant As DblViewHost = DirectCast(Membre(m_frm, "vh"), DblViewHost)
        Appeler(m_frm, "OnKeyDown", New KeyEventArgs(Keys.F5))
        Application.DoEvents()
        Dim vh As DblViewHost = DirectCast(Membre(m_frm, "vh"), DblViewHost)
        Assert.That(vh, [Is].Not.SameAs(avant))
        Assert.That(vh.Visible, [Is].True)
        Assert.That(vh.DblCurrentViewId, [Is].EqualTo("DblFileLoaderView"))
        Assert.That(m_dbl.Projet.Settings.GetString("main_wnd.view_id"), [Is].EqualTo("DblFileLoaderView"))
        Assert.That(m_erreurs, [Is].Empty)
    End Sub

    ''' <summary>F5 when the default project could not be opened: the window stays empty, with no error.</summary>
    <Test>
    Public Sub F5WithNoCurrentProjectKeepsTheWindowEmpty()
        Directory.CreateDirectory(m_userDir)
        File.WriteAllText(Path.Combine(m_userDir, "Prisarex.dbl"), "pas une base")
        Demarrer()
        Assert.That(m_vus, [Is].EqualTo({"DblExceptionDlg"}))
        m_erreurs.Clear()
        Appeler(m_frm, "OnKeyDown", New KeyEventArgs(Keys.F5))
        Application.DoEvents()
        Assert.That(DirectCast(Membre(m_frm, "vh"), DblViewHost).Visible, [Is].False)
        Assert.That(m_erreurs, [Is].Empty)
    End Sub

#End Region

End Class

''' <summary>
''' The application (001), behind the licence check of Main: the main form as Main opens it
''' (DblApp.Initialiser, New DblMainForm, DblInitialiser), Main's command-line project extraction
''' and FinalizeSetup's copy of the samples.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class AppTests

    Private m_dir As String

    <SetUp>
    Public Sub CreateDir()
        m_dir = DossierTemporaire("prisarex-app-")
    End Sub

    <TearDown>
    Public Sub DeleteDir()
        Directory.Delete(m_dir, True)
    End Sub

    Private Shared Function ModuleMain(ByVal name As String) As MethodInfo
        Return GetType(DblApp).Assembly.GetType("prisarex.Main").GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static)
    End Function

#Region "Main form"

    ''' <summary>
    ''' As Main does behind the licence check (Initialiser, FinalizeSetup, New DblMainForm): with no
    ''' project given and none recent, the main form creates the user's default project
    ''' Prisarex.dbl from the template dbldb, and shows its menus and the left panel with the project
    ''' and its "load a file" entry. The user's own default project and history, if any, are set
    ''' aside during the test and put back after it.
    ''' </summary>
    <Test>
    Public Sub MainFormCreatesTheDefaultProjectFromTheTemplateAndShowsMenusAndLeftPanel()
        DblApp.SetCurrentTheme()
        Dim userDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DblApp.AppName)
        Dim existait As Boolean = Directory.Exists(userDir)
        Dim aside As New Dictionary(Of String, String)
        For Each n As String In New String() {"Prisarex.dbl", "Prisarex.dbla", DblController.ProjectsFileName}
            Dim f As String = Path.Combine(userDir, n)
            If File.Exists(f) Then
                aside(f) = Path.Combine(m_dir, n)
                File.Move(f, aside(f))
            End If
        Next
        Dim dbl As DblApp = Nothing
        Dim frm As DblMainForm = Nothing
        Try
            dbl = DblApp.Initialiser()
            Assert.That(dbl.UserDir, [Is].EqualTo(userDir))
            FinalizeSetup(dbl)

            frm = New DblMainForm()
            Dim dialogues As List(Of String) = FermerLesDialogues()
            Assert.That(frm.DblInitialiser(dbl, Nothing), [Is].True)
            Application.DoEvents()
            Assert.That(dialogues, [Is].Empty, "dialogue affiché pendant l'ouverture")

            ' the default project, a copy of the template, is open
            Dim prj As String = Path.Combine(userDir, "Prisarex.dbl")
            Assert.That(File.Exists(prj), [Is].True)
            Assert.That(dbl.Projet, [Is].Not.Null)
            Assert.That(dbl.Projet.Path, [Is].EqualTo(prj))
            Assert.That(frm.Visible, [Is].True)

            ' menus: Projet and ?, the file commands enabled once a project is open
            Dim mnu As MenuStrip = Trouver(Of MenuStrip)(frm)
            Dim items As List(Of ToolStripMenuItem) = mnu.Items.OfType(Of ToolStripMenuItem)().ToList()
            Assert.That(items.Select(Function(i) i.Text), [Is].SupersetOf({"&Projet", "&?"}))
            Dim projet As ToolStripMenuItem = items.First(Function(i) i.Text = "&Projet")
            Dim charger As ToolStripItem = projet.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "&Charger un nouveau fichier")
            Assert.That(charger.Enabled, [Is].True)

            ' left panel: the project's entry and the file loader's entry
            Dim vp As DblMainViewVPanel = Trouver(Of DblMainViewVPanel)(frm)
            Assert.That(vp, [Is].Not.Null)
            Assert.That(vp.Visible, [Is].True)
            Dim pmenu As Control = vp.Controls.Find("pmenu", True).Single()
            Assert.That(pmenu.Visible, [Is].True)
            Dim t As List(Of String) = Textes(pmenu, True)
            Assert.That(t, Has.Member(dbl.Projet.Nom))
            Assert.That(t, Has.Member(Ressource("menu_FileLoader")))
        Finally
            m_timer.Dispose()
            FermerFenetre(frm)
            LibererApp(dbl)
            If Not existait Then
                Directory.Delete(userDir, True)
            Else
                For Each n As String In New String() {"Prisarex.dbl", DblController.ProjectsFileName}
                    Dim f As String = Path.Combine(userDir, n)
                    If File.Exists(f) AndAlso Not aside.ContainsKey(f) Then File.Delete(f)
                Next
            End If
            For Each kv In aside
                If File.Exists(kv.Key) Then File.Delete(kv.Key)
                File.Move(kv.Value, kv.Key)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' A dialog (an error shown by the form) would wait for a user: after 20 s, the dialogs open
    ''' are closed and their titles listed.
    ''' </summary>
    Private Shared m_timer As New System.Windows.Forms.Timer()

    Private Shared Function FermerLesDialogues() As List(Of String)
        Dim l As New List(Of String)
        Dim t As New System.Windows.Forms.Timer()
        m_timer = t
        t.Interval = 20000
        AddHandler t.Tick, Sub()
                               t.Stop()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                   l.Add(f.Text)
                                   f.Close()
                               Next
                           End Sub
        t.Start()
        Return l
    End Function

#End Region

#Region "Command line"

    ''' <summary>
    ''' Runs Main.ExtraireProjetLigneCommande in a process of its own with the given arguments
    ''' (it reads the process's command line) and returns what it answers.
    ''' </summary>
    Private Function ExtraireProjet(ByVal ParamArray args As String()) As String
        Dim exe As String = Path.Combine(m_dir, "ligne.exe")
        If Not File.Exists(exe) Then
            Dim src As String =
                "class P { static void Main() {" &
                " var a = System.Reflection.Assembly.LoadFrom(@""" & GetType(DblApp).Assembly.Location & """);" &
                " var m = a.GetType(""prisarex.Main"").GetMethod(""ExtraireProjetLigneCommande"", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);" &
                " System.Console.Write(""["" + m.Invoke(null, null) + ""]""); } }"
            Dim prm As New System.CodeDom.Compiler.CompilerParameters()
            prm.GenerateExecutable = True
            prm.OutputAssembly = exe
            Dim res = New Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(prm, src)
            Assert.That(res.Errors.HasErrors, [Is].False)
        End If
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            Dim o As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return o.Trim("["c, "]"c)
        End Using
    End Function

    ''' <summary>
    ''' The project file comes from the first argument, quoted or not; a path with spaces given
    ''' unquoted arrives split and is joined again; a file that does not exist gives none.
    ''' </summary>
    <Test>
    Public Sub CommandLineGivesTheProjectFileQuotedOrSplitAtSpaces()
        Dim prj As String = Path.Combine(m_dir, "mon projet.dbl")
        File.WriteAllText(prj, String.Empty)
        Dim simple As String = Path.Combine(m_dir, "clients.dbl")
        File.WriteAllText(simple, String.Empty)

        Assert.That(ExtraireProjet(simple), [Is].EqualTo(simple))
        Assert.That(ExtraireProjet("""" & prj & """"), [Is].EqualTo(prj))
        Assert.That(ExtraireProjet(prj), [Is].EqualTo(prj))
        Assert.That(ExtraireProjet(Path.Combine(m_dir, "absent.dbl")), [Is].Empty)
        Assert.That(ExtraireProjet(), [Is].Empty)
    End Sub

#End Region

#Region "FinalizeSetup"

    Private Shared Sub FinalizeSetup(ByVal dbl As DblApp)
        ModuleMain("FinalizeSetup").Invoke(Nothing, New Object() {dbl})
    End Sub

    ''' <summary>
    ''' The user folder is created and the samples beside the program (Exemples\) are copied into
    ''' it, once: files the user changed later are left alone.
    ''' </summary>
    <Test>
    Public Sub FinalizeSetupCopiesTheSamplesIntoANewUserFolderOnce()
        Dim exemples As String = Path.Combine(Path.GetDirectoryName(GetType(DblApp).Assembly.Location), DblApp.SamplesDirName)
        Dim samples As String() = Directory.GetFiles(exemples).Select(Function(f) Path.GetFileName(f)).ToArray()
        Assert.That(samples, [Is].Not.Empty)

        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Using dbl As DblApp = AppDansDossier(userDir)
            FinalizeSetup(dbl)
            Dim copie As String = Path.Combine(userDir, DblApp.SamplesDirName)
            Assert.That(Directory.GetFiles(copie).Select(Function(f) Path.GetFileName(f)), [Is].EquivalentTo(samples))
            Dim f0 As String = Path.Combine(copie, samples(0))
            Assert.That(File.ReadAllBytes(f0), [Is].EqualTo(File.ReadAllBytes(Path.Combine(exemples, samples(0)))))

            File.WriteAllText(f0, "modifié")
            FinalizeSetup(dbl)
            Assert.That(File.ReadAllText(f0), [Is].EqualTo("modifié"))
        End Using
    End Sub

    ''' <summary>An Exemples.lnk shortcut in the user folder stops the copy.</summary>
    <Test>
    Public Sub FinalizeSetupCopiesNothingWhenTheUserHasAnExemplesShortcut()
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        File.WriteAllText(Path.Combine(userDir, DblApp.SamplesDirName & ".lnk"), String.Empty)
        Using dbl As DblApp = AppDansDossier(userDir)
            FinalizeSetup(dbl)
        End Using
        Assert.That(Directory.Exists(Path.Combine(userDir, DblApp.SamplesDirName)), [Is].False)
    End Sub

#End Region

#Region "Automatic correction"

    ''' <summary>
    ''' The automatic correction (DblNormePostaleWorker) on a loaded file: first names and address
    ''' lines get the chosen case and the expanded abbreviations, the town is normalised (upper case,
    ''' no accents) and its CEDEX mention moves into the empty Cedex field; the changed fields keep
    ''' their first value in their initial column and are counted.
    ''' </summary>
    <Test>
    Public Sub AutoCorrectionNormalisesNamesAddressesTownsAndMovesCedex()
        Dim src As String = Path.Combine(m_dir, "clients.txt")
        EcrireFichierTexte(src, "Prenom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville" & vbTab & "Cedex", {
                               "jean" & vbTab & "12 r  de la paix" & vbTab & "69002" & vbTab & "Lyon Cedex 02" & vbTab,
                               "MARIE" & vbTab & "5 avenue Foch" & vbTab & "75016" & vbTab & "PARIS" & vbTab})
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        Using dbl As DblApp = AppDansDossier(userDir)
            Using prj As DblProjet = dbl.CreateProject(DblDbConnectInfo.CreateFromFile(Path.Combine(m_dir, "essai.dbl")), False)
                Dim ids As DblFieldId() = {DblFieldId.Prénom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville, DblFieldId.Cedex}
                Dim f As DblDatafile = prj.ImporterFichier(ParametresImport(src, "clients", ids), Nothing)

                Dim wrk As New DblNormePostaleWorker(f, False, DblCorrectionOptionsCasse.MajLettre1, DblCorrectionOptionsCasse.Majuscules)
                Dim bgw As New System.ComponentModel.BackgroundWorker()
                bgw.WorkerReportsProgress = True
                wrk.Execute(New DblWorkerHelper(wrk, bgw))

                Dim t As DataTable = f.LireEnregistrements(False, DblFieldsSelection.Tous)
                Dim r As DataRow = t.Select(f(DblFieldId.CodePostal).ColumnName & " = '69002'").Single()
                Assert.That(r(f(DblFieldId.Prénom).ColumnName), [Is].EqualTo("Jean"))
                Assert.That(r(f(DblFieldId.Adr1).ColumnName), [Is].EqualTo("12 RUE DE LA PAIX"))
                Assert.That(r(f(DblFieldId.Ville).ColumnName), [Is].EqualTo("LYON"))
                Assert.That(r(f(DblFieldId.Cedex).ColumnName), [Is].EqualTo("CEDEX 02"))
                Assert.That(r(f(DblFieldId.Ville).InitColumnName), [Is].EqualTo("Lyon Cedex 02"))
                Dim r2 As DataRow = t.Select(f(DblFieldId.CodePostal).ColumnName & " = '75016'").Single()
                Assert.That(r2(f(DblFieldId.Prénom).ColumnName), [Is].EqualTo("Marie"))
                Assert.That(r2(f(DblFieldId.Ville).ColumnName), [Is].EqualTo("PARIS"))
                Assert.That(wrk.Stats.RecordsRead, [Is].EqualTo(2))
                Assert.That(wrk.Stats.RecordsUpdated, [Is].EqualTo(2))
                Assert.That(wrk.Stats(DblFieldId.Ville), [Is].EqualTo(1))
            End Using
        End Using
    End Sub

#End Region

End Class

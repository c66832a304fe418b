''' <summary>
''' A file against a reference file (Dedup): the search from its view, and the review grid with
''' its commands, driven through the main form as the user runs them.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class DedupTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_file As FileAttente
    Private m_dbl As DblApp
    Private m_frm As DblMainForm

    <SetUp>
    Public Sub Preparer()
        m_dir = DossierTemporaire("prisarex-dedup-")
        m_ctx = SynchronizationContext.Current
        m_file = InstallerFileAttente()
        DblApp.SetCurrentTheme()
    End Sub

    <TearDown>
    Public Sub Nettoyer()
        If m_frm IsNot Nothing Then
            m_frm.Dispose()
            m_frm = Nothing
        End If
        LibererApp(m_dbl)
        m_dbl = Nothing
        RetirerFileAttente(m_ctx)
        SupprimerDossier(m_dir)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Answers the message boxes shown while the action runs, with the button whose text is the
    ''' answer (Yes/Oui, OK), and returns their texts.
    ''' </summary>
    Private Shared Function Repondre(ByVal action As Action, ByVal ParamArray reponses As String()) As List(Of String)
        Dim l As New List(Of String)
        Dim t As System.Windows.Forms.Timer = MinuterieDialogues(200, Sub(f)
                                                                          ' Mono's message box draws its text itself and keeps it in a field
                                                                          Dim t2 As IEnumerable(Of String) = f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(x) x.FieldType Is GetType(String)).Select(Function(x) CStr(x.GetValue(f)))
                                                                          l.Add(String.Join(" ", Textes(f).Concat(t2)))
                                                                          Dim b As Button = Tous(Of Button)(f).FirstOrDefault(Function(x) reponses.Contains(x.Text.Replace("&", "")))
                                                                          If b IsNot Nothing Then b.PerformClick() Else f.Close()
                                                                      End Sub)
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return l
    End Function

    Private Const Entete As String = "Nom" & vbTab & "Prenom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville"

    ''' <summary>
    ''' Imports a tab-separated file the way the loader view does; lines of six values have a
    ''' civility last.
    ''' </summary>
    Private Function Importer(ByVal prj As DblProjet, ByVal nom As String, ByVal ParamArray lignes As String()) As DblDatafile
        Dim src As String = Path.Combine(m_dir, nom & ".txt")
        Dim ids As New List(Of DblFieldId) From {DblFieldId.Nom, DblFieldId.Prénom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}
        If lignes(0).Split(CChar(vbTab)).Length > ids.Count Then ids.Add(DblFieldId.Civilité)
        EcrireFichierTexte(src, Entete & If(ids.Count > 5, vbTab & "Civilite", ""), lignes)
        Return prj.ImporterFichier(ParametresImport(src, nom, ids.ToArray()), Nothing)
    End Function

    Private Function Ligne(ByVal ParamArray v As String()) As String
        Return String.Join(vbTab, v)
    End Function

    ''' <summary>
    ''' Makes a project with the given files (the first one is searched against the second), then
    ''' opens it in the main form as Main does. The lines of clients and reference default to five
    ''' records each, of which two stand slightly changed in the other file.
    ''' </summary>
    Private Function OuvrirProjet(ByVal deuxFichiers As Boolean, Optional ByVal clients As String() = Nothing, Optional ByVal reference As String() = Nothing) As DblMainViewVPanel
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        m_dbl = AppDansDossier(userDir)
        Dim prjPath As String = Path.Combine(m_dir, "essai.dbl")
        Using prj As DblProjet = m_dbl.CreateProject(DblDbConnectInfo.CreateFromFile(prjPath), False)
            Importer(prj, "clients", If(clients, {
                     Ligne("DUPONT", "Jean", "12 rue de la Paix", "69002", "LYON"),
                     Ligne("MARTIN", "Sophie", "5 avenue Foch", "75016", "PARIS"),
                     Ligne("BERNARD", "Luc", "8 place Bellecour", "69002", "LYON"),
                     Ligne("PETIT", "Anne", "3 boulevard Victor Hugo", "06000", "NICE"),
                     Ligne("ROBERT", "Paul", "21 rue Nationale", "59000", "LILLE")}))
            If deuxFichiers Then
                Importer(prj, "reference", If(reference, {
                         Ligne("DURAND", "Marc", "40 cours Mirabeau", "13100", "AIX EN PROVENCE"),
                         Ligne("DUPOND", "Jean", "12 r de la Paix", "69002", "LYON"),
                         Ligne("LEROY", "Claire", "7 quai des Chartrons", "33000", "BORDEAUX"),
                         Ligne("MARTIN", "Sofie", "5 av Foch", "75016", "PARIS"),
                         Ligne("MOREAU", "Henri", "15 rue de Siam", "29200", "BREST")}))
            End If
        End Using

        m_frm = OuvrirFenetrePrincipale(m_dbl, prjPath)
        Return Trouver(Of DblMainViewVPanel)(m_frm)
    End Function

    Private Function Fichier(ByVal nom As String) As DblDatafile
        Return m_dbl.Projet.Fichiers.Single(Function(f) f.Nom = nom)
    End Function

    ''' <summary>Ids of the records of the file whose Nom is one of the given names.</summary>
    Private Shared Function Ids(ByVal f As DblDatafile, ByVal ParamArray noms As String()) As Integer()
        Dim t As DataTable = f.LireEnregistrements(False, DblFieldsSelection.Tous)
        Return t.Rows.Cast(Of DataRow)().Where(Function(r) noms.Contains(CStr(r(f(DblFieldId.Nom).ColumnName)))).Select(Function(r) CInt(r("id"))).OrderBy(Function(i) i).ToArray()
    End Function

    ''' <summary>
    ''' Opens the search view of clients from the left panel, clicks its search button (answering
    ''' yes to its confirmation) and waits for the job and the review view it opens.
    ''' </summary>
    Private Function Rechercher(ByVal vh As DblMainViewVPanel) As DblDedupPointageView
        Dim clients As DblDatafile = Fichier("clients")
        vh.DblOpenView(New DblDedupTraitementViewDescr(clients), DblViewOpenMode.SingleClick)
        Dim tv As DblDedupTraitementView = TryCast(vh.DblCurrentView, DblDedupTraitementView)
        Assert.That(tv, [Is].Not.Null)
        Dim cb As ComboBox = tv.Controls.Find("cbDdpFile", True).OfType(Of ComboBox)().Single()
        Assert.That(DirectCast(cb.SelectedItem, DblDatafile).Nom, [Is].EqualTo("reference"))

        Dim cmd As DblCommandsCtl = Trouver(Of DblCommandsCtl)(tv)
        Dim bt As Button = Tous(Of Button)(cmd).Single(Function(b) b.Text = cmd.DblAcceptButtonText)
        Dim msgs As List(Of String) = Repondre(Sub() bt.PerformClick(), "Yes", "Oui")
        Assert.That(msgs.Count, [Is].EqualTo(1), String.Join(" | ", msgs))
        Assert.That(msgs(0), Does.Contain("clients").And.Contain("reference"))
        m_file.Attendre(Function() TypeOf vh.DblCurrentView Is DblDedupPointageView, 60)
        Return DirectCast(vh.DblCurrentView, DblDedupPointageView)
    End Function

    ''' <summary>The rows of dbl_f{id}_dedup: (id, id_ref) -> rstate.</summary>
    Private Shared Function Associations(ByVal f As DblDatafile) As Dictionary(Of String, Integer)
        Dim d As New Dictionary(Of String, Integer)
        For Each r As DataRow In f.Cn.ExecuteDataTable("select id, id_ref, rstate from " & f.TableDedup).Rows
            d(String.Format("{0}-{1}", r("id"), r("id_ref"))) = CInt(r("rstate"))
        Next
        Return d
    End Function

    ''' <summary>The rows the review grid shows: rtype, id, id_ref, rstate.</summary>
    Private Shared Function Lignes(ByVal g As DblDedupGrid) As List(Of Integer())
        Dim l As New List(Of Integer())
        For Each r As DataGridViewRow In g.dgv.Rows
            Dim d As DataRow = DirectCast(r.DataBoundItem, DataRowView).Row
            l.Add({d("rtype"), d("id"), d("id_ref"), d("rstate")}.Select(Function(o) If(IsDBNull(o), -1, CInt(o))).ToArray())
        Next
        Return l
    End Function

    Private Shared Function Grille(ByVal pv As DblDedupPointageView) As DblDedupGrid
        Return pv.Controls.Find("dctl", True).OfType(Of DblDedupGrid)().Single()
    End Function

    ''' <summary>Selects the parent row of the record id, as a click on it does.</summary>
    Private Sub Choisir(ByVal g As DblDedupGrid, ByVal id As Integer)
        g.dgv.ClearSelection()
        g.dgv.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(DirectCast(r.DataBoundItem, DataRowView)("id")) = id AndAlso CInt(DirectCast(r.DataBoundItem, DataRowView)("id_ref")) = 0).Selected = True
        m_file.Attendre(Function() True, 60)
    End Sub

    ''' <summary>An item of the grid's context menu.</summary>
    Private Shared Function Menu(ByVal g As DblDedupGrid, ByVal name As String) As ToolStripMenuItem
        Return DirectCast(GetType(DblDedupGrid).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(g), ToolStripMenuItem)
    End Function

    ''' <summary>The grid's undo button.</summary>
    Private Shared Function Defaire(ByVal g As DblDedupGrid) As ToolStripItem
        Return Champ(Of ToolStripItem)(g, "_m_cmdUndo")
    End Function

    ''' <summary>Clicks the review view's apply button, or its cancel button.</summary>
    Private Sub Valider(ByVal pv As DblDedupPointageView, ByVal accept As Boolean)
        Dim cmd As DblCommandsCtl = pv.Controls.Find("cmd", True).OfType(Of DblCommandsCtl)().Single()
        Dim b As Button = Tous(Of Button)(cmd).Single(Function(x) x.Text = If(accept, cmd.DblAcceptButtonText, cmd.DblCancelButtonText))
        b.PerformClick()
        m_file.Attendre(Function() True, 60)
    End Sub

#End Region

    ''' <summary>
    ''' The search of clients against reference finds the two records that stand, slightly
    ''' changed, in the reference, and no other; the associations, the reference file, the fields,
    ''' the automatic threshold and the date are stored, and the review view opens.
    ''' </summary>
    <Test>
    Public Sub SearchFindsTheTwoRecordsOfTheReferenceAndOpensTheReview()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True)
        Dim pv As DblDedupPointageView = Rechercher(vh)

        Dim clients As DblDatafile = Fichier("clients")
        Dim reference As DblDatafile = Fichier("reference")
        Dim a As Dictionary(Of String, Integer) = Associations(clients)
        Dim c As Integer() = Ids(clients, "DUPONT", "MARTIN")
        Dim r As Integer() = Ids(reference, "DUPOND", "MARTIN")
        Assert.That(a.Keys, [Is].EquivalentTo({c(0) & "-" & r(0), c(1) & "-" & r(1)}))
        Assert.That(clients.DdpFichierRéférence, [Is].SameAs(reference))
        Assert.That(clients.DedupDate, [Is].Not.EqualTo(TDateTime.NullDate))
        Assert.That(clients.DedupFields, [Is].Not.Empty)
        Assert.That(clients.DedupScore2, [Is].EqualTo(m_dbl.Projet.Param.Score2))
    End Sub

    ''' <summary>
    ''' The review grid shows each found record followed by its candidate in the reference, with
    ''' the states the search stored (the sure match marked as a duplicate, the other kept). Keep
    ''' and delete from the context menu change nothing stored until "apply"; apply stores them
    ''' and the undo button puts back the stored state.
    ''' </summary>
    <Test>
    Public Sub ReviewKeepAndDeleteAreStoredAndUndone()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True)
        Dim pv As DblDedupPointageView = Rechercher(vh)
        Dim g As DblDedupGrid = Grille(pv)
        Dim clients As DblDatafile = Fichier("clients")
        Dim c As Integer() = Ids(clients, "DUPONT", "MARTIN")
        Dim r As Integer() = Ids(Fichier("reference"), "DUPOND", "MARTIN")
        Dim dupont As String = c(0) & "-" & r(0)
        Dim martin As String = c(1) & "-" & r(1)

        ' the found records (best score first), each followed by its candidate
        Dim rtype = Function() Lignes(g).Select(Function(l) String.Format("{0}:{1}:{2}", l(0), l(1), l(2))).ToList()
        Assert.That(rtype(), [Is].EqualTo({"1:" & c(0) & ":0", "2:" & c(0) & ":" & r(0), "1:" & c(1) & ":0", "2:" & c(1) & ":" & r(1)}))
        Dim init As Dictionary(Of String, Integer) = Associations(clients)
        Assert.That(init(dupont), [Is].EqualTo(CInt(DblDedupRecState.awaiting_validation)))
        Assert.That(init(martin), [Is].EqualTo(CInt(DblDedupRecState.Keep)))
        Assert.That(Lignes(g)(0)(3), [Is].EqualTo(CInt(DblDedupRecState.Delete)), "the parent row shows its candidate's state")

        Dim faire = Sub(id As Integer, menu As String, attendu As Dictionary(Of String, Integer))
                        Choisir(g, id)
                        Dim mi As ToolStripMenuItem = Me.Menu(g, menu)
                        mi.PerformClick()
                        m_file.Attendre(Function() True, 60)
                        Assert.That(pv.DblState, [Is].EqualTo(DblViewState.Changed))
                        Assert.That(Associations(clients), [Is].EquivalentTo(init), "nothing is stored before apply")
                        Valider(pv, True)
                        Assert.That(pv.DblState, [Is].EqualTo(DblViewState.Initial))
                        Assert.That(Associations(clients), [Is].EquivalentTo(attendu))
                        Assert.That(clients.Cn.ExecuteScalarInteger("select count(*) from " & clients.TableDedupC0), [Is].EqualTo(1))
                        Assert.That(Defaire(g).Enabled, [Is].True)
                        Defaire(g).PerformClick()
                        m_file.Attendre(Function() True, 60)
                        Assert.That(Associations(clients), [Is].EquivalentTo(init))
                        Assert.That(clients.Cn.ExecuteScalarInteger("select count(*) from " & clients.TableDedupC0), [Is].EqualTo(0))
                        Assert.That(Defaire(g).Enabled, [Is].False)
                    End Sub

        ' keep the sure match: it is no longer a duplicate, kept
        Dim garde As New Dictionary(Of String, Integer)(init)
        garde(dupont) = CInt(DblDedupRecState.Keep)
        faire(c(0), "mnuKeep", garde)

        ' delete the kept one: a duplicate of the reference
        Dim supprime As New Dictionary(Of String, Integer)(init)
        supprime(martin) = CInt(DblDedupRecState.Delete)
        faire(c(1), "mnuDelete", supprime)
    End Sub

    ''' <summary>
    ''' Runs the action and, in the edit dialog it opens, changes the field showing ancien into
    ''' nouveau and accepts.
    ''' </summary>
    Private Sub Modifier(ByVal action As Action, ByVal ancien As String, ByVal nouveau As String)
        Dim vu As Boolean = False
        Dim t As New System.Windows.Forms.Timer()
        t.Interval = 200
        AddHandler t.Tick, Sub()
                               Dim dlg As DblRecordEditDlg = Application.OpenForms.OfType(Of DblRecordEditDlg)().FirstOrDefault(Function(f) f.Visible)
                               If dlg Is Nothing Then Return
                               t.Stop()
                               vu = True
                               dlg.Controls.Find("pfields", True).Single().Controls.OfType(Of trig.windows.TTextbox)().Single(Function(x) x.Text = ancien).Text = nouveau
                               Tous(Of Button)(dlg).Single(Function(b) b.Text = dlg.DblAcceptButtonText).PerformClick()
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Assert.That(vu, [Is].True, "no edit dialog")
    End Sub

    Private Shared Function Adresse(ByVal f As DblDatafile, ByVal id As Integer) As String
        Return CStr(f.LireEnregistrements(False, DblFieldsSelection.Tous).Select("id = " & id).Single()(f(DblFieldId.Adr1).ColumnName))
    End Function

    ''' <summary>
    ''' "Modifier l'adresse" on a candidate row edits the record of the reference file, on a
    ''' record's row the record of the searched file.
    ''' </summary>
    <Test>
    Public Sub ReviewEditsARecordOfEitherFile()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True)
        Dim g As DblDedupGrid = Grille(Rechercher(vh))
        Dim clients As DblDatafile = Fichier("clients")
        Dim reference As DblDatafile = Fichier("reference")
        Dim c As Integer = Ids(clients, "DUPONT")(0)
        Dim r As Integer = Ids(reference, "DUPOND")(0)
        Assert.That(r, [Is].Not.EqualTo(c))

        g.dgv.ClearSelection()
        g.dgv.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CInt(DirectCast(x.DataBoundItem, DataRowView)("id_ref")) = r).Selected = True
        Modifier(Sub() Menu(g, "mnuEdit").PerformClick(), "12 r de la Paix", "12 rue de la Paix")
        Assert.That(Adresse(reference, r), [Is].EqualTo("12 rue de la Paix"))
        Assert.That(Adresse(clients, c), [Is].EqualTo("12 rue de la Paix"))
        Assert.That(Adresse(reference, c), [Is].Not.EqualTo("12 rue de la Paix"))

        Choisir(g, c)
        Modifier(Sub() Menu(g, "mnuEdit").PerformClick(), "12 rue de la Paix", "14 rue de la Paix")
        Assert.That(Adresse(clients, c), [Is].EqualTo("14 rue de la Paix"))
        Assert.That(Adresse(reference, r), [Is].EqualTo("12 rue de la Paix"))
    End Sub

    ''' <summary>The names of a report written by the reference-match report worker.</summary>
    Private Function Rapport(ByVal flt As DblDedupRecFilter) As List(Of String)
        Dim f As DblDatafile = Fichier("clients")
        Dim cible As String = Path.Combine(m_dir, flt.ToString() & ".txt")
        Dim wrk As New DblDedupReportsWorker(f, Fichier("reference"), cible, flt, DblDedupSortOrder.MaxScore, False)
        Dim bgw As New System.ComponentModel.BackgroundWorker()
        bgw.WorkerReportsProgress = True
        wrk.Execute(New DblWorkerHelper(wrk, bgw))
        Dim l As List(Of String()) = File.ReadAllLines(cible, System.Text.Encoding.Default).Where(Function(x) x.Length > 0).Select(Function(x) x.Split(CChar(vbTab))).ToList()
        Dim i As Integer = Array.IndexOf(l(0), "Nom")
        Return l.Skip(1).Select(Function(x) x(i).Trim(""""c)).ToList()
    End Function

    ''' <summary>
    ''' The file reports after the review agree with the grid: the duplicates are the records the
    ''' review marks deleted (the sure match, and the record the user deleted), the deduplicated
    ''' file the others.
    ''' </summary>
    <Test>
    Public Sub ReportAfterReviewListsTheRecordsTheReviewDeleted()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True)
        Dim pv As DblDedupPointageView = Rechercher(vh)
        Dim g As DblDedupGrid = Grille(pv)
        Assert.That(Rapport(DblDedupRecFilter.FichierDoublons), [Is].EquivalentTo({"DUPONT"}))

        Choisir(g, Ids(Fichier("clients"), "MARTIN")(0))
        Menu(g, "mnuDelete").PerformClick()
        Valider(pv, True)

        Assert.That(Rapport(DblDedupRecFilter.FichierDoublons), [Is].EquivalentTo({"DUPONT", "MARTIN"}))
        Assert.That(Rapport(DblDedupRecFilter.FichierDdbl), [Is].EquivalentTo({"BERNARD", "PETIT", "ROBERT"}))
    End Sub

    ''' <summary>
    ''' The pairs whose civility is "M." on both sides (one letter once normalised) are found as
    ''' those with "Mme": the equal letter neither counts nor rejects the pair.
    ''' </summary>
    <Test>
    Public Sub SearchFindsThePairsWhoseCivilityIsOneLetter()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True,
            {Ligne("MARTIN", "Sophie", "5 avenue Foch", "75016", "PARIS", "Mme"),
             Ligne("DUPONT", "Jean", "12 rue de la Paix", "69002", "LYON", "M."),
             Ligne("ROBERT", "Paul", "21 rue Nationale", "59000", "LILLE", "M."),
             Ligne("PETIT", "Anne", "3 boulevard Victor Hugo", "06000", "NICE", "Mme")},
            {Ligne("DUPOND", "Jean", "12 r de la Paix", "69002", "LYON", "M."),
             Ligne("MARTIN", "Sofie", "5 av Foch", "75016", "PARIS", "Mme"),
             Ligne("ROBER", "Paul", "21 r Nationale", "59000", "LILLE", "M."),
             Ligne("MOREAU", "Henri", "15 rue de Siam", "29200", "BREST", "M.")})
        Rechercher(vh)
        Dim clients As DblDatafile = Fichier("clients")
        Assert.That(clients.DedupFields, Has.Member(DblFieldId.Civilité))
        Dim paire = Function(c As String, r As String) Ids(clients, c)(0) & "-" & Ids(Fichier("reference"), r)(0)
        Assert.That(Associations(clients).Keys, [Is].EquivalentTo({paire("MARTIN", "MARTIN"), paire("DUPONT", "DUPOND"), paire("ROBERT", "ROBER")}))
    End Sub

    ''' <summary>
    ''' When the file's first record has no match in the reference, the review opens on the record
    ''' found and the "Tout" report lists every record and the candidate.
    ''' </summary>
    <Test>
    Public Sub ReviewAndReportOpenWhenTheFirstRecordHasNoMatch()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True,
            {Ligne("ROBERT", "Paul", "21 rue Nationale", "59000", "LILLE"),
             Ligne("DUPONT", "Jean", "12 rue de la Paix", "69002", "LYON"),
             Ligne("PETIT", "Anne", "3 boulevard Victor Hugo", "06000", "NICE")})
        ' an error would be shown in a dialog: it is closed and its text kept
        Dim erreurs As New List(Of String)
        Dim t As System.Windows.Forms.Timer = MinuterieDialogues(200, Sub(f)
                                                                          If Not TypeOf f Is DblExceptionDlg Then Return
                                                                          erreurs.Add(String.Join(" ", Textes(f)))
                                                                          f.Close()
                                                                      End Sub)
        Dim g As DblDedupGrid
        Try
            g = Grille(Rechercher(vh))
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Assert.That(erreurs, [Is].Empty)
        Dim c As Integer = Ids(Fichier("clients"), "DUPONT")(0)
        Dim r As Integer = Ids(Fichier("reference"), "DUPOND")(0)
        Assert.That(Lignes(g).Select(Function(l) l(1) & ":" & l(2)), [Is].EqualTo({c & ":0", c & ":" & r}))
        Assert.That(Rapport(DblDedupRecFilter.Tout), [Is].EquivalentTo({"ROBERT", "DUPONT", "DUPOND", "PETIT"}))
    End Sub

    ''' <summary>
    ''' With one file only, the search view refuses to open: it says a reference file is needed
    ''' and the view shown stays.
    ''' </summary>
    <Test>
    Public Sub SearchIsRefusedWhenTheProjectHasOneFile()
        Dim vh As DblMainViewVPanel = OuvrirProjet(False)
        Dim avant As DblView = vh.DblCurrentView
        Dim msgs As List(Of String) = Repondre(Sub() vh.DblOpenView(New DblDedupTraitementViewDescr(Fichier("clients")), DblViewOpenMode.SingleClick), "OK")
        Dim attendu As String = Ressource("DedupTraitementUnSeulFichier")
        Assert.That(msgs.Count, [Is].EqualTo(1))
        Assert.That(msgs(0), Does.Contain(attendu))
        Assert.That(vh.DblCurrentView, [Is].SameAs(avant))
    End Sub

    ''' <summary>
    ''' The file's "Rapprochement" statistics read the states stored: one record found after the
    ''' search (the sure match), two once the review deletes the other one.
    ''' </summary>
    <Test>
    Public Sub StatisticsCountTheRecordsTheSearchAndTheReviewMarked()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True)
        Dim pv As DblDedupPointageView = Rechercher(vh)
        Dim g As DblDedupGrid = Grille(pv)
        Choisir(g, Ids(Fichier("clients"), "MARTIN")(0))
        Menu(g, "mnuDelete").PerformClick()
        Valider(pv, True)

        Assert.That(vh.DblOpenView("DblFileStatsDedupView-" & Fichier("clients").Id, DblViewOpenMode.SingleClick), [Is].True)
        Dim sv As DblView = vh.DblCurrentView
        Assert.That(sv, [Is].InstanceOf(Of DblFileStatsDedupView))
        ' the records: found, undetermined, not found; each initial (after the search), current
        ' (after the review) and the difference
        Dim l As List(Of String) = Trouver(Of DataGridView)(sv).Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(If(c.FormattedValue, ""))))).ToList()
        Assert.That(l.GetRange(1, 3), [Is].EqualTo({"Trouvés|1|2|1", "Indéterminés|0|0|0", "Non trouvés|4|3|-1"}))
    End Sub

    ''' <summary>
    ''' In the "Rapprochement" statistics, a record matched to the reference record that has the
    ''' same id counts as a group found, as any other.
    ''' </summary>
    <Test>
    Public Sub StatisticsCountAGroupWhoseReferenceRecordHasTheSameId()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True, Nothing,
            {Ligne("DUPOND", "Jean", "12 r de la Paix", "69002", "LYON"),
             Ligne("MOREAU", "Henri", "15 rue de Siam", "29200", "BREST")})
        Rechercher(vh)
        Assert.That(Associations(Fichier("clients")).Keys, [Is].EqualTo({"1-1"}))

        Assert.That(vh.DblOpenView("DblFileStatsDedupView-" & Fichier("clients").Id, DblViewOpenMode.SingleClick), [Is].True)
        Dim l As List(Of String) = Trouver(Of DataGridView)(vh.DblCurrentView).Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(If(c.FormattedValue, ""))))).ToList()
        Assert.That(l.GetRange(4, 2), [Is].EqualTo({"Groupes de doublons|1|1|0", "Trouvés|1|1|0"}))
    End Sub

    ''' <summary>
    ''' "Annuler", once confirmed, drops the change made in the grid: the record shows its stored
    ''' state again and nothing is written.
    ''' </summary>
    <Test>
    Public Sub ReviewCancelDropsTheChange()
        Dim vh As DblMainViewVPanel = OuvrirProjet(True)
        Dim pv As DblDedupPointageView = Rechercher(vh)
        Dim g As DblDedupGrid = Grille(pv)
        Dim init As Dictionary(Of String, Integer) = Associations(Fichier("clients"))
        Dim martin As Integer = Ids(Fichier("clients"), "MARTIN")(0)
        Dim etat = Function() Lignes(g).Single(Function(l) l(1) = martin AndAlso l(2) = 0)(3)
        Assert.That(etat(), [Is].EqualTo(CInt(DblDedupRecState.Keep)))

        Choisir(g, martin)
        Menu(g, "mnuDelete").PerformClick()
        m_file.Attendre(Function() True, 60)
        Assert.That(etat(), [Is].EqualTo(CInt(DblDedupRecState.Delete)))
        Dim msgs As List(Of String) = Repondre(Sub() Valider(pv, False), "OK")
        Assert.That(msgs.Count, [Is].EqualTo(1))

        Assert.That(pv.DblState, [Is].EqualTo(DblViewState.Initial))
        Assert.That(etat(), [Is].EqualTo(CInt(DblDedupRecState.Keep)))
        Assert.That(Associations(Fichier("clients")), [Is].EquivalentTo(init))
    End Sub

End Class

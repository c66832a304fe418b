''' <summary>
''' Duplicates inside one file (Dedou): the search view and its worker, the review grid and its
''' commands, and the score details of dev mode, driven through the main form as the user runs
''' them, on a file imported by the test with two near-identical records and a distinct one.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class DedouTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_queue As FileAttente
    Private m_dbl As DblApp
    Private m_frm As DblMainForm
    Private m_vp As DblMainViewVPanel
    Private m_f As DblDatafile
    Private m_dialogues As List(Of String)
    Private m_timer As System.Windows.Forms.Timer
    ''' <summary>Answers a dialog the test expects (True when it did); others are closed with OK/yes.</summary>
    Private m_repondre As Func(Of Form, Boolean)

    ''' <summary>
    ''' The main form as Main opens it, in dev mode (swe4wuw4.xml in the user folder), with a new
    ''' project; the file clients.txt (Dupont and Dupond, near-identical, and Arnaud) is imported
    ''' into it as the loader does.
    ''' </summary>
    <SetUp>
    Public Sub Ouvrir()
        m_dir = DossierTemporaire("prisarex-dedou-")
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        File.WriteAllText(Path.Combine(userDir, "swe4wuw4.xml"), "<config/>")
        m_ctx = SynchronizationContext.Current
        m_queue = InstallerFileAttente()

        ' a dialog would wait for a user: it is answered and its texts kept
        m_repondre = Nothing
        m_dialogues = New List(Of String)
        m_timer = MinuterieDialogues(100, Sub(f)
                                              If m_repondre IsNot Nothing AndAlso m_repondre(f) Then Return
                                              m_dialogues.Add(String.Join(" | ", Textes(f)))
                                              Dim ok As Button = Tous(Of Button)(f).FirstOrDefault(Function(b) b.DialogResult = DialogResult.OK OrElse b.DialogResult = DialogResult.Yes)
                                              If ok IsNot Nothing Then ok.PerformClick() Else f.DialogResult = DialogResult.OK
                                          End Sub)

        DblApp.SetCurrentTheme()
        m_dbl = AppDansDossier(userDir)
        Dim prjPath As String = Path.Combine(m_dir, "essai.dbl")
        m_dbl.CreateProject(DblDbConnectInfo.CreateFromFile(prjPath), False).Dispose()
        m_frm = New DblMainForm()
        Assert.That(m_frm.DblInitialiser(m_dbl, prjPath), [Is].True)
        Assert.That(m_dbl.DevMode, [Is].True)
        m_vp = Trouver(Of DblMainViewVPanel)(m_frm)

        Dim src As String = Path.Combine(m_dir, "clients.txt")
        EcrireFichierTexte(src, "Prenom" & vbTab & "Nom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville", {
                               "Jean" & vbTab & "Dupont" & vbTab & "12 rue des Lilas" & vbTab & "75011" & vbTab & "Paris",
                               "Paul" & vbTab & "Arnaud" & vbTab & "5 avenue Foch" & vbTab & "69002" & vbTab & "Lyon",
                               "Jean" & vbTab & "Dupond" & vbTab & "12 r des Lilas" & vbTab & "75011" & vbTab & "PARIS"})
        Dim ids As DblFieldId() = {DblFieldId.Prénom, DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}
        m_f = m_dbl.Projet.ImporterFichier(ParametresImport(src, "clients", ids), Nothing)
        m_queue.Attendre(Function() True, 60, True)
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    <TearDown>
    Public Sub Fermer()
        Try
            FermerFenetre(m_frm)
            If m_timer IsNot Nothing Then m_timer.Dispose()
            LibererApp(m_dbl)
        Finally
            RetirerFileAttente(m_ctx)
            SupprimerDossier(m_dir)
        End Try
    End Sub

#Region "Helpers"

    Private Function Nom() As String
        Return m_f(DblFieldId.Nom).ColumnName
    End Function

    ''' <summary>
    ''' Opens the search view from the left panel, sets the two thresholds and clicks "Rechercher
    ''' les doublons" with the fields the view proposes; waits for the review view.
    ''' </summary>
    Private Function Rechercher(ByVal sc1 As Integer, ByVal sc2 As Integer) As DblView
        m_vp.DblOpenView(New DblDedouTraitementViewDescr(m_f), DblViewOpenMode.VrcClicked)
        Dim v As DblView = m_vp.DblCurrentView
        Assert.That(v, [Is].InstanceOf(Of DblDedouTraitementView))
        Dim scc As DblScoreConfigCtl = Trouver(Of DblScoreConfigCtl)(v, "scc")
        ' the minimum score is shown (setting ddblEnableScoreFilter)
        scc.DblValue1Visible = True
        scc.DblValue1 = sc1
        scc.DblValue2 = sc2
        Dim cmd As DblCommandsCtl = Trouver(Of DblCommandsCtl)(v, "cmd")
        Tous(Of Button)(cmd).Single(Function(b) b.Text = cmd.DblAcceptButtonText).PerformClick()
        m_queue.Attendre(Function() TypeOf m_vp.DblCurrentView Is DblDedouPointageView, 60, True)
        Return m_vp.DblCurrentView
    End Function

    ''' <summary>The stored state of each record in the ddbl table: "rtype/rstate/name of id_ref".</summary>
    Private Function Etat() As Dictionary(Of String, String)
        Dim t As DataTable = m_f.Cn.ExecuteDataTable(String.Format("select d.*, b.{0} as nom, r.{0} as nom_ref from ({1} as d inner join {2} as b on b.id = d.id) left join {2} as r on r.id = d.id_ref", Nom(), m_f.TableDdbl, m_f.Table))
        Return t.Rows.Cast(Of DataRow)().ToDictionary(Function(r) CStr(r("nom")), Function(r) String.Format("{0}/{1}/{2}", r("rtype"), r("rstate"), r("nom_ref")))
    End Function

    Private Shared Function Grille(ByVal v As DblView) As DblDedouGrid
        Return Trouver(Of DblDedouGrid)(v, "dctl")
    End Function

    Private Shared Function Barre(ByVal g As DblDedouGrid) As ToolStrip
        Return Tous(Of ToolStrip)(g).Single(Function(t) t.Items.OfType(Of ToolStripComboBox)().Any())
    End Function

    ''' <summary>The grid's rows as the user sees them: "name:rtype".</summary>
    Private Function Lignes(ByVal g As DblDedouGrid) As List(Of String)
        Return g.dgv.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Format("{0}:{1}", DirectCast(r.DataBoundItem, DataRowView)(Nom()), DirectCast(r.DataBoundItem, DataRowView)("rtype"))).ToList()
    End Function

    ''' <summary>Clicks options of the toolbar's filter drop-down in turn.</summary>
    Private Sub Filtrer(ByVal g As DblDedouGrid, ByVal ParamArray opts As String())
        Dim ctl As Control = Barre(g).Items.OfType(Of ToolStripDropDownButton)().Select(Function(b) b.DropDown.Items.OfType(Of ToolStripControlHost)().Select(Function(h) h.Control).FirstOrDefault()).Single(Function(c) TypeOf c Is DblDedupRecFilterCtl)
        For Each opt As String In opts
            Trouver(Of RadioButton)(ctl, opt).Checked = True
            m_queue.Attendre(Function() True, 60, True)
        Next
    End Sub

    Private Sub Trier(ByVal g As DblDedouGrid, ByVal so As DblDedupSortOrder)
        Dim cb As ToolStripComboBox = Barre(g).Items.OfType(Of ToolStripComboBox)().Single()
        cb.SelectedItem = cb.Items.Cast(Of trig.TNamedValue)().Single(Function(n) CInt(n.Value) = CInt(so))
        m_queue.Attendre(Function() True, 60, True)
    End Sub

    ''' <summary>Selects the rows of the named records, as the user does with Ctrl+click.</summary>
    Private Sub Choisir(ByVal g As DblDedouGrid, ByVal ParamArray noms As String())
        g.dgv.ClearSelection()
        For Each n As String In noms
            g.dgv.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(DirectCast(r.DataBoundItem, DataRowView)(Nom())) = n).Selected = True
        Next
        m_queue.Attendre(Function() True, 60, True)
    End Sub

    ''' <summary>A toolbar button of the grid, by its text.</summary>
    Private Shared Function Commande(ByVal g As DblDedouGrid, ByVal text As String) As ToolStripItem
        Return Barre(g).Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text)
    End Function

    ''' <summary>The undo button, the last of the toolbar.</summary>
    Private Shared Function Defaire(ByVal g As DblDedouGrid) As ToolStripItem
        Return Barre(g).Items.Cast(Of ToolStripItem)().Last()
    End Function

    ''' <summary>An item of the grid's context menu.</summary>
    Private Shared Function Menu(ByVal g As DblDedouGrid, ByVal name As String) As ToolStripMenuItem
        Return DirectCast(GetType(DblDedouGrid).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(g), ToolStripMenuItem)
    End Function

    ''' <summary>Clicks the review view's apply button (or its cancel button).</summary>
    Private Sub Valider(ByVal v As DblView, ByVal accept As Boolean)
        Dim cmd As DblCommandsCtl = Trouver(Of DblCommandsCtl)(v, "cmd")
        Dim b As List(Of Button) = Tous(Of Button)(cmd).Where(Function(x) x.Visible).ToList()
        b(If(accept, 0, 1)).PerformClick()
        m_queue.Attendre(Function() True, 60, True)
    End Sub

    ''' <summary>
    ''' Runs a command of the review view: the grid changes, nothing is stored until "apply", which
    ''' stores one of the expected states; undo then puts back the initial state.
    ''' </summary>
    Private Sub Faire(ByVal v As DblView, ByVal init As Dictionary(Of String, String), ByVal action As Action, ByVal ParamArray attendus As Dictionary(Of String, String)())
        Dim g As DblDedouGrid = Grille(v)
        action()
        m_queue.Attendre(Function() True, 60, True)
        Assert.That(v.DblState, [Is].EqualTo(DblViewState.Modified))
        Assert.That(Etat(), [Is].EquivalentTo(init), "rien n'est enregistré avant d'appliquer")
        Valider(v, True)
        Assert.That(attendus, Has.Some.EquivalentTo(Etat()))
        Assert.That(Defaire(g).Enabled, [Is].True)
        Defaire(g).PerformClick()
        m_queue.Attendre(Function() True, 60, True)
        Assert.That(Etat(), [Is].EquivalentTo(init))
    End Sub

    Private Shared Function D(ByVal ParamArray kv As String()) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 1 Step 2
            r(kv(i)) = kv(i + 1)
        Next
        Return r
    End Function

#End Region

    ''' <summary>
    ''' The search finds Dupont and Dupond as one group (Dupont the referent, Dupond its detail,
    ''' marked at the automatic threshold) and leaves Arnaud out; the file's date and scores are
    ''' stored and the review view opens.
    ''' </summary>
    <Test>
    Public Sub SearchFindsTheTwoNearIdenticalRecordsAsOneGroup()
        Rechercher(60, 80)

        Assert.That(Etat(), [Is].EquivalentTo(D("Dupont", "1/0/Dupont", "Dupond", "2/2/Dupont")))
        Assert.That(m_f.Cn.ExecuteScalarInteger("select score_ref from " & m_f.TableDdbl & " where rtype = 2"), [Is].InRange(80, 99))
        Assert.That(m_f.DdblDate, [Is].Not.EqualTo(trig.TDateTime.NullDate))
        Assert.That(m_f.DdblScore1, [Is].EqualTo(60))
        Assert.That(m_f.DdblScore2, [Is].EqualTo(80))
        Assert.That(m_f.DdblPerfIndex, [Is].EqualTo(m_dbl.Projet.Param.PerfIndex))
        Assert.That(m_f.DdblFields, [Is].SupersetOf({DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}))

        ' the file's page counts them: Dupond found, Dupont undetermined, Arnaud not found; in
        ' groups, one group found
        m_vp.DblOpenView(New DblFileViewDescr(m_f), DblViewOpenMode.VrcClicked)
        Dim stats As DataGridView = DirectCast(m_vp.DblCurrentView.Controls.Find("stddbl", True).Single().Controls("dgv"), DataGridView)
        Assert.That(stats.Columns.Cast(Of DataGridViewColumn)().Skip(1).Select(Function(c) c.HeaderText), [Is].EqualTo({"Initial", "Courant", "Différence"}))
        Dim courant = Function(cle As String) stats.Rows.Cast(Of DataGridViewRow)().Where(Function(r) CStr(r.Cells(0).Value) = Ressource(cle)).Select(Function(r) Convert.ToInt32(r.Cells(2).Value)).ToList()
        Assert.That(courant("file_stat_found"), [Is].EqualTo({1, 1}))
        Assert.That(courant("file_stat_undet"), [Is].EqualTo({1, 0}))
        Assert.That(courant("file_stat_nf"), [Is].EqualTo({1}))
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    ''' <summary>
    ''' Two records of one man, "M." on both (one letter once normalised), are found as one group:
    ''' the equal letter neither counts nor rejects the pair, and setting the other record as the
    ''' reference scores the group again with the same score.
    ''' </summary>
    <Test>
    Public Sub SearchFindsAPairWhoseCivilityIsOneLetter()
        Dim src As String = Path.Combine(m_dir, "civilites.txt")
        EcrireFichierTexte(src, "Civilite" & vbTab & "Prenom" & vbTab & "Nom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville", {
                               "M." & vbTab & "Jean" & vbTab & "Dupont" & vbTab & "12 rue des Lilas" & vbTab & "75011" & vbTab & "Paris",
                               "M." & vbTab & "Paul" & vbTab & "Arnaud" & vbTab & "5 avenue Foch" & vbTab & "69002" & vbTab & "Lyon",
                               "M." & vbTab & "Jean" & vbTab & "Dupond" & vbTab & "12 r des Lilas" & vbTab & "75011" & vbTab & "PARIS"})
        Dim ids As DblFieldId() = {DblFieldId.Civilité, DblFieldId.Prénom, DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}
        m_f = m_dbl.Projet.ImporterFichier(ParametresImport(src, "civilites", ids), Nothing)
        m_queue.Attendre(Function() True, 60, True)

        Dim v As DblView = Rechercher(60, 80)
        Assert.That(m_f.DdblFields, Has.Member(DblFieldId.Civilité))
        Assert.That(Etat(), [Is].EquivalentTo(D("Dupont", "1/0/Dupont", "Dupond", "2/2/Dupont")))
        Dim score = Function() m_f.Cn.ExecuteScalarInteger("select score_ref from " & m_f.TableDdbl & " where rtype = 2")
        Dim trouve As Integer = score()
        Assert.That(trouve, [Is].InRange(80, 99))

        Dim g As DblDedouGrid = Grille(v)
        Choisir(g, "Dupond")
        Commande(g, Menu(g, "mnuSetRef").Text).PerformClick()
        Valider(v, True)
        Assert.That(Etat()("Dupont"), [Is].EqualTo("2/2/Dupond"))
        Assert.That(score(), [Is].EqualTo(trouve))
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    ''' <summary>
    ''' The review grid shows the group, its reference first; the filters found, marked and all,
    ''' and the file views (deduplicated file, duplicates) choose the rows; the sort orders put
    ''' the single record Arnaud first by name and last by best score or number of duplicates.
    ''' </summary>
    <Test>
    Public Sub ReviewGridFiltersAndSortsTheGroups()
        Dim g As DblDedouGrid = Grille(Rechercher(60, 80))
        Dim grp As String() = {"Dupont:1", "Dupond:2"}

        Filtrer(g, "optTrouvés")
        Trier(g, DblDedupSortOrder.Name)
        Filtrer(g, "optPointés")
        Assert.That(Lignes(g), [Is].EqualTo(grp))
        Filtrer(g, "optToutes")
        Assert.That(Lignes(g), [Is].EqualTo({"Arnaud:3", "Dupont:1", "Dupond:2"}))
        Trier(g, DblDedupSortOrder.MaxScore)
        Assert.That(Lignes(g), [Is].EqualTo({"Dupont:1", "Dupond:2", "Arnaud:3"}))
        Trier(g, DblDedupSortOrder.Matches)
        Assert.That(Lignes(g), [Is].EqualTo({"Dupont:1", "Dupond:2", "Arnaud:3"}))
        Filtrer(g, "optLignes", "optLDdbl")
        Assert.That(Lignes(g), [Is].EquivalentTo({"Arnaud:3", "Dupont:1"}))
        Filtrer(g, "optLDoublons")
        Assert.That(Lignes(g), [Is].EqualTo({"Dupond:2"}))
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    ''' <summary>
    ''' Each review command changes the grid; "apply" stores the change in the ddbl table and undo
    ''' puts the stored state back: ungroup, set the reference, group into the existing group or a
    ''' new one, keep and delete.
    ''' </summary>
    <Test>
    Public Sub ReviewCommandsAreStoredAndUndone()
        Dim v As DblView = Rechercher(60, 80)
        Dim g As DblDedouGrid = Grille(v)
        Filtrer(g, "optToutes")
        Dim init As Dictionary(Of String, String) = Etat()


        ' ungroup the duplicate: both records are single
        Faire(v, init, Sub()
                  Choisir(g, "Dupond")
                  Commande(g, Menu(g, "mnuRemoveFromGroup").Text).PerformClick()
              End Sub, D("Dupont", "3/0/Dupont", "Dupond", "3/0/Dupond"))
        ' the duplicate becomes the reference
        Faire(v, init, Sub()
                  Choisir(g, "Dupond")
                  Commande(g, Menu(g, "mnuSetRef").Text).PerformClick()
              End Sub, D("Dupont", "2/2/Dupond", "Dupond", "1/0/Dupond"))
        ' Arnaud joins the existing group as a duplicate
        Faire(v, init, Sub()
                  Choisir(g, "Dupont", "Arnaud")
                  Menu(g, "mnuGroupAsExisting").PerformClick()
              End Sub, D("Dupont", "1/0/Dupont", "Dupond", "2/2/Dupont", "Arnaud", "2/2/Dupont"))
        ' Arnaud and the duplicate form a new group (the first selected row is its reference),
        ' Dupont is left alone
        Faire(v, init, Sub()
                  Choisir(g, "Arnaud", "Dupond")
                  Menu(g, "mnuGroupAsNew").PerformClick()
              End Sub, D("Dupont", "3/0/Dupont", "Dupond", "2/2/Arnaud", "Arnaud", "1/0/Arnaud"),
                       D("Dupont", "3/0/Dupont", "Dupond", "1/0/Dupond", "Arnaud", "2/2/Dupond"))
        ' keep the duplicate
        Faire(v, init, Sub()
                  Choisir(g, "Dupond")
                  Menu(g, "mnuRetain").PerformClick()
              End Sub, D("Dupont", "1/0/Dupont", "Dupond", "2/1/Dupont"))
        ' delete the reference
        Faire(v, init, Sub()
                  Choisir(g, "Dupont")
                  Menu(g, "mnuDelete").PerformClick()
              End Sub, D("Dupont", "1/2/Dupont", "Dupond", "2/2/Dupont"))
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    ''' <summary>
    ''' Cancel, once confirmed, drops the changes not applied: the grid shows the group again and
    ''' nothing was stored.
    ''' </summary>
    <Test>
    Public Sub CancelDropsTheChangesNotApplied()
        Dim v As DblView = Rechercher(60, 80)
        Dim g As DblDedouGrid = Grille(v)
        Filtrer(g, "optToutes")
        Dim init As Dictionary(Of String, String) = Etat()
        Dim avant As List(Of String) = Lignes(g)
        Choisir(g, "Dupond")
        Commande(g, Menu(g, "mnuRemoveFromGroup").Text).PerformClick()
        m_queue.Attendre(Function() True, 60, True)
        Assert.That(Lignes(g), [Is].Not.EqualTo(avant))

        Valider(v, False)

        Assert.That(m_dialogues.Count, [Is].EqualTo(1), "confirmation")
        Assert.That(Lignes(g), [Is].EqualTo(avant))
        Assert.That(v.DblState, [Is].Not.EqualTo(DblViewState.Modified))
        Assert.That(Etat(), [Is].EquivalentTo(init))
    End Sub

    ''' <summary>
    ''' "Modifier l'adresse" opens the record in the edit dialog; the town typed there is stored in
    ''' the file and shown in the grid.
    ''' </summary>
    <Test>
    Public Sub EditDialogStoresTheRecordChanged()
        Dim g As DblDedouGrid = Grille(Rechercher(60, 80))
        Dim ville As DblField = m_f(DblFieldId.Ville)
        Dim vu As Boolean = False
        m_repondre = Function(f As Form)
                         If Not TypeOf f Is DblRecordEditDlg Then Return False
                         If vu Then Return True
                         vu = True
                         Tous(Of trig.windows.TTextbox)(f).Single(Function(t) t.TLabelText = ville.Text).Text = "Paris"
                         Dim cmd As DblCommandsCtl = Tous(Of DblCommandsCtl)(f).Single()
                         Tous(Of Button)(cmd).Single(Function(b) b.Text = cmd.DblAcceptButtonText).PerformClick()
                         Return True
                     End Function
        Choisir(g, "Dupond")
        Menu(g, "mnuEdit").PerformClick()
        m_queue.Attendre(Function() True, 60, True)

        Assert.That(vu, [Is].True)
        Assert.That(m_f.Cn.ExecuteScalar(String.Format("select {0} from {1} where {2} = 'Dupond'", ville.ColumnName, m_f.Table, Nom())), [Is].EqualTo("Paris"))
        Dim r As DataGridViewRow = g.dgv.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(DirectCast(x.DataBoundItem, DataRowView)(Nom())) = "Dupond")
        Assert.That(DirectCast(r.DataBoundItem, DataRowView)(ville.ColumnName), [Is].EqualTo("Paris"))
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    ''' <summary>
    ''' In dev mode, two rows selected offer "Détails du % de similarité": the details show the
    ''' score of the pair and the comparison of each field.
    ''' </summary>
    <Test>
    Public Sub ScoreDetailsOfTwoRowsInDevMode()
        Dim g As DblDedouGrid = Grille(Rechercher(60, 80))
        Dim details As ToolStripMenuItem = Menu(g, "mnuDevScoreDetails")
        Choisir(g, "Dupond")
        Assert.That(details.Available, [Is].False)
        Choisir(g, "Dupont", "Dupond")
        Assert.That(details.Available, [Is].True)

        details.PerformClick()
        m_queue.Attendre(Function() m_dialogues.Count > 0, 60, True)

        Dim score As Integer = m_f.Cn.ExecuteScalarInteger("select score_ref from " & m_f.TableDdbl & " where rtype = 2")
        Assert.That(m_dialogues.Single(), Does.Contain(String.Format("Score: {0}%", score)))
        Assert.That(m_dialogues.Single(), Does.Contain("Field: Nom: "))
    End Sub

End Class

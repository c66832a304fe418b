''' <summary>
''' The corrections of a loaded file, each started from its left-panel item under the
''' file's "corrections" heading in the main form, on a file imported as the program imports one:
''' automatic normalisation, towns and postcodes, first names, civilities and manual edits.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class CorrectionsTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_queue As FileAttente
    Private m_dbl As DblApp
    Private m_frm As DblMainForm
    Private m_dialogues As List(Of String)
    Private m_timer As System.Windows.Forms.Timer

    Private Shared ReadOnly Colonnes As String() = {"Civilite", "Prenom", "Nom", "Adresse", "CP", "Ville"}
    Private Shared ReadOnly Ids As DblFieldId() = {DblFieldId.Civilité, DblFieldId.Prénom, DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}

    <SetUp>
    Public Sub Preparer()
        m_dir = DossierTemporaire("prisarex-corrections-")
        Directory.CreateDirectory(Path.Combine(m_dir, "Prisarex"))
        m_ctx = SynchronizationContext.Current
        m_queue = InstallerFileAttente()
        DblApp.SetCurrentTheme()
        m_dbl = AppDansDossier(Path.Combine(m_dir, "Prisarex"))
        ' the message boxes (confirmation, end of job) are answered "yes"; their texts are kept
        m_dialogues = New List(Of String)
        m_timer = MinuterieDialogues(100, Sub(f)
                                              m_dialogues.Add(String.Join(" | ", Textes(f)))
                                              f.DialogResult = DialogResult.Yes
                                          End Sub)
    End Sub

    <TearDown>
    Public Sub Terminer()
        If m_timer IsNot Nothing Then m_timer.Dispose()
        FermerFenetre(m_frm)
        m_frm = Nothing
        LibererApp(m_dbl)
        RetirerFileAttente(m_ctx)
        SupprimerDossier(m_dir)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' Opens a new project in the main form as Main does, then imports the rows (tab-separated, the
    ''' columns of <see cref="Colonnes"/>) with the loader's worker; the left panel shows the file.
    ''' </summary>
    Private Function OuvrirFichier(ByVal ParamArray lignes As String()) As DblDatafile
        Return OuvrirFichier(Colonnes, Ids, lignes)
    End Function

    Private Function OuvrirFichier(ByVal cols As String(), ByVal fids As DblFieldId(), ByVal lignes As String()) As DblDatafile
        Dim src As String = Path.Combine(m_dir, "clients.txt")
        EcrireFichierTexte(src, String.Join(vbTab, cols), lignes)
        Dim prjPath As String = Path.Combine(m_dir, "essai.dbl")
        m_dbl.CreateProject(DblDbConnectInfo.CreateFromFile(prjPath), False).Dispose()
        m_frm = OuvrirFenetrePrincipale(m_dbl, prjPath)
        Dim par As DblDatafileLoaderParameters = ParametresImport(src, "clients", fids)
        Dim wrk As New DblFileLoaderWorker(m_dbl.Projet, par)
        wrk.Execute(New DblWorkerHelper(wrk, New System.ComponentModel.BackgroundWorker()))
        Application.DoEvents()
        Assert.That(m_dialogues, [Is].Empty)
        Assert.That(wrk.LoadedFile, [Is].Not.Null)
        Return m_dbl.Projet.Fichiers.Single()
    End Function

    ''' <summary>Clicks the file's left-panel item that opens a view of the given type.</summary>
    Private Function Ouvrir(Of T As DblView)() As T
        Dim vp As DblMainViewVPanel = Tous(Of DblMainViewVPanel)(m_frm).Single()
        Dim bt As DblButton = Tous(Of DblButton)(vp.Controls.Find("pmenu", True).Single()).SingleOrDefault(
            Function(b)
                Dim p As Object = b.Parent
                Dim pd As PropertyInfo = p.GetType().GetProperty("DblViewDescr")
                If pd Is Nothing Then Return False
                Dim d As DblViewDescr = DirectCast(pd.GetValue(p), DblViewDescr)
                Return d IsNot Nothing AndAlso d.ViewType Is GetType(T)
            End Function)
        Assert.That(bt, [Is].Not.Null, "pas d'entrée " & GetType(T).Name & " dans le panneau")
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bt, New Object() {EventArgs.Empty})
        Application.DoEvents()
        Assert.That(m_dialogues, [Is].Empty)
        Dim v As DblView = vp.DblCurrentView
        Assert.That(v, [Is].InstanceOf(Of T)())
        Return DirectCast(v, T)
    End Function

    ''' <summary>Clicks the view's accept button ("apply").</summary>
    Private Shared Sub Accepter(ByVal v As DblView)
        Dim cmd As DblCommandsCtl = Tous(Of DblCommandsCtl)(v).First()
        Dim bt As Button = Tous(Of Button)(cmd).First(Function(b) b.Text = cmd.DblAcceptButtonText)
        Assert.That(bt.Enabled, [Is].True, "bouton d'acceptation désactivé")
        bt.PerformClick()
    End Sub

    Private Shared Function Ligne(ByVal f As DblDatafile, ByVal id As DblFieldId, ByVal valeur As String) As DataRow
        Dim t As DataTable = f.Cn.ExecuteDataTable("select * from " & f.Table)
        Return t.Select(f(id).ColumnName & " = '" & valeur & "'").Single()
    End Function

    Private Shared Function Valeur(ByVal f As DblDatafile, ByVal r As DataRow, ByVal id As DblFieldId) As String
        Return trig.NStr(r(f(id).ColumnName))
    End Function

    Private Shared Function ValeurInitiale(ByVal f As DblDatafile, ByVal r As DataRow, ByVal id As DblFieldId) As String
        Return trig.NStr(r(f(id).InitColumnName))
    End Function

#End Region

#Region "Left panel"

    ''' <summary>
    ''' Under the file's corrections heading, the towns, first names and civilities items appear
    ''' only for a file holding their fields; the automatic and manual corrections always do.
    ''' </summary>
    <Test>
    Public Sub CorrectionItemsFollowTheFieldsOfTheFile()
        OuvrirFichier({"Nom", "Adresse", "Ville"}, {DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.Ville}, {"DUPONT" & vbTab & "1 rue Foch" & vbTab & "LYON"})
        Dim pmenu As Control = Tous(Of DblMainViewVPanel)(m_frm).Single().Controls.Find("pmenu", True).Single()
        Dim vues As List(Of Type) = Tous(Of DblButton)(pmenu).Select(
            Function(b)
                Dim d As DblViewDescr = DirectCast(b.Parent.GetType().GetProperty("DblViewDescr").GetValue(b.Parent), DblViewDescr)
                Return If(d Is Nothing, Nothing, d.ViewType)
            End Function).ToList()
        Assert.That(vues, Has.Member(GetType(DblCorrectionAutoView)).And.Member(GetType(DblCorrectionManuelleView)))
        Assert.That(vues, Has.No.Member(GetType(DblCorrectionCommunesView)).And.No.Member(GetType(DblCorrectionPrenomsView)).And.No.Member(GetType(DblCorrectionCivilitesView)))
        Ouvrir(Of DblCorrectionManuelleView)()
    End Sub

#End Region

#Region "Automatic normalisation"

    Private Sub CorrectionAuto(ByVal proteger As Boolean)
        Dim v As DblCorrectionAutoView = Ouvrir(Of DblCorrectionAutoView)()
        Trouver(Of RadioButton)(v, "optCsPrenom1").Checked = True
        Trouver(Of RadioButton)(v, "optCsAdr1").Checked = True
        Trouver(Of CheckBox)(v, "chkProtectUserChanges").Checked = proteger
        Accepter(v)
        ' the confirmation, then the end-of-job message
        m_queue.Attendre(Function() m_dialogues.Count >= 2 AndAlso Not v.DblTraitementEnCours, 30)
    End Sub

    ''' <summary>
    ''' "Effectuer les corrections" with first names and addresses in "first letters upper case":
    ''' the abbreviations are expanded, the first name and the town normalised, the 4-digit postcode
    ''' repaired from the communes reference (Bourg-en-Bresse is in department 01); the first
    ''' values stay in the initial columns, in_fields flags the changed fields and the statistics
    ''' are stored for the file's page.
    ''' </summary>
    <Test>
    Public Sub AutoCorrectionFromTheLeftPanelNormalisesTheFile()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "12 av de la republique" & vbTab & "75015" & vbTab & "Paris",
            "MME" & vbTab & "marie-claire" & vbTab & "MARTIN" & vbTab & "3 bd  victor hugo" & vbTab & "1000" & vbTab & "bourg en bresse",
            "M." & vbTab & "luc" & vbTab & "BERNARD" & vbTab & "8 pl bellecour" & vbTab & "69002" & vbTab & "LYON",
            "M." & vbTab & "Paul" & vbTab & "DURAND" & vbTab & "2 résid louis xiv" & vbTab & "69002" & vbTab & "LYON")
        CorrectionAuto(True)

        Dim r As DataRow = Ligne(f, DblFieldId.Nom, "DUPONT")
        Assert.That(Valeur(f, r, DblFieldId.Adr1), [Is].EqualTo("12 avenue de la Republique"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.Adr1), [Is].EqualTo("12 av de la republique"))
        Assert.That(Valeur(f, r, DblFieldId.Prénom), [Is].EqualTo("Jean"))
        Assert.That(Valeur(f, r, DblFieldId.Ville), [Is].EqualTo("PARIS"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.CodePostal), [Is].Empty)
        Assert.That(r("in_fields"), [Is].EqualTo(4 + 16 + 256))
        r = Ligne(f, DblFieldId.Nom, "MARTIN")
        Assert.That(Valeur(f, r, DblFieldId.Prénom), [Is].EqualTo("Marie-Claire"))
        Assert.That(Valeur(f, r, DblFieldId.Adr1), [Is].EqualTo("3 boulevard Victor Hugo"))
        Assert.That(Valeur(f, r, DblFieldId.Ville), [Is].EqualTo("BOURG-EN-BRESSE"))
        Assert.That(Valeur(f, r, DblFieldId.CodePostal), [Is].EqualTo("01000"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.CodePostal), [Is].EqualTo("1000"))
        Assert.That(Valeur(f, Ligne(f, DblFieldId.Nom, "BERNARD"), DblFieldId.Adr1), [Is].EqualTo("8 place Bellecour"))
        Assert.That(Valeur(f, Ligne(f, DblFieldId.Nom, "DURAND"), DblFieldId.Adr1), [Is].EqualTo("2 résidence Louis XIV"))

        Dim st As DblCorrectionAutoStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionAutoStats), DblCorrectionStats.IdStatsAuto), DblCorrectionAutoStats)
        Assert.That(st.RecordsRead, [Is].EqualTo(4))
        Assert.That(st.RecordsUpdated, [Is].EqualTo(4))
        Assert.That(st(DblFieldId.Adr1), [Is].EqualTo(4))
        Assert.That(st.Cp4Caractères, [Is].EqualTo(1))
    End Sub

    ''' <summary>
    ''' A first name the user changed by hand is left alone by a later automatic pass while
    ''' "keep the data changed by the user" is ticked, and normalised once it is not; its first
    ''' value stays in the initial column through both.
    ''' </summary>
    <Test>
    Public Sub ProtectedUserChangeSurvivesALaterAutomaticPass()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        Dim man As DblCorrectionManuelleView = Ouvrir(Of DblCorrectionManuelleView)()
        Dim g As DataGridView = Tous(Of DataGridView)(man).First()
        Saisir(g, 0, f(DblFieldId.Prénom).ColumnName, "jean-PIERRE")
        Accepter(man)

        CorrectionAuto(True)
        Dim r As DataRow = Ligne(f, DblFieldId.Nom, "DUPONT")
        Assert.That(Valeur(f, r, DblFieldId.Prénom), [Is].EqualTo("jean-PIERRE"))

        m_dialogues.Clear()
        CorrectionAuto(False)
        r = Ligne(f, DblFieldId.Nom, "DUPONT")
        Assert.That(Valeur(f, r, DblFieldId.Prénom), [Is].EqualTo("Jean-Pierre"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.Prénom), [Is].EqualTo("jean"))
    End Sub

#End Region

#Region "Manual edits"

    ''' <summary>Types a value in a cell of the grid and leaves the row, as a user does.</summary>
    Private Shared Sub Saisir(ByVal g As DataGridView, ByVal ligne As Integer, ByVal colonne As String, ByVal valeur As String)
        Dim c As DataGridViewColumn = g.Columns.Cast(Of DataGridViewColumn)().First(Function(x) x.DataPropertyName = colonne)
        g.CurrentCell = g.Rows(ligne).Cells(c.Index)
        If Not g.IsCurrentCellInEditMode Then Assert.That(g.BeginEdit(True), [Is].True)
        g.EditingControl.Text = valeur
        Assert.That(g.EndEdit(), [Is].True)
        g.BindingContext(g.DataSource, g.DataMember).EndCurrentEdit()
    End Sub

    ''' <summary>
    ''' The full grid of the file: a cell edited and saved changes that record only, keeps its first
    ''' value, flags the field as changed by the user and stores the statistics.
    ''' </summary>
    <Test>
    Public Sub ManualEditIsSavedWithItsInitialValue()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Foch" & vbTab & "69002" & vbTab & "LYON",
            "MME" & vbTab & "marie" & vbTab & "MARTIN" & vbTab & "2 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        Dim v As DblCorrectionManuelleView = Ouvrir(Of DblCorrectionManuelleView)()
        Dim g As DataGridView = Tous(Of DataGridView)(v).First()
        Assert.That(g.Rows.Count, [Is].EqualTo(2))
        Dim i As Integer = g.Rows.Cast(Of DataGridViewRow)().First(Function(x) CStr(x.Cells(f(DblFieldId.Nom).ColumnName).Value) = "MARTIN").Index
        Saisir(g, i, f(DblFieldId.Adr1).ColumnName, "2 rue du Maréchal Foch")
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)

        Dim r As DataRow = Ligne(f, DblFieldId.Nom, "MARTIN")
        Assert.That(Valeur(f, r, DblFieldId.Adr1), [Is].EqualTo("2 rue du Maréchal Foch"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.Adr1), [Is].EqualTo("2 rue Foch"))
        Assert.That(r("in_fields"), [Is].EqualTo(16))
        Assert.That(r("uc_fields"), [Is].EqualTo(16))
        Assert.That(r("uc_date"), [Is].Not.EqualTo(DBNull.Value))
        Assert.That(Valeur(f, Ligne(f, DblFieldId.Nom, "DUPONT"), DblFieldId.Adr1), [Is].EqualTo("1 rue Foch"))
        Dim st As DblCorrectionStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionStats), DblCorrectionStats.IdStatsManuelle), DblCorrectionStats)
        Assert.That(st(DblFieldId.Adr1), [Is].EqualTo(1))
    End Sub

#End Region

#Region "First names and civilities"

    ''' <summary>
    ''' The grid of distinct first names with their counts; "jean" edited to "Jean" rewrites every
    ''' record that holds it, keeps "jean" as their first value and flags the user's change; the
    ''' grid layout is saved when the user moves to another view.
    ''' </summary>
    <Test>
    Public Sub FirstNameEditRewritesEveryRecordHoldingIt()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Foch" & vbTab & "69002" & vbTab & "LYON",
            "M." & vbTab & "jean" & vbTab & "MARTIN" & vbTab & "2 rue Foch" & vbTab & "69002" & vbTab & "LYON",
            "MME" & vbTab & "marie" & vbTab & "DURAND" & vbTab & "3 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        Dim v As DblCorrectionPrenomsView = Ouvrir(Of DblCorrectionPrenomsView)()
        Dim g As DataGridView = Tous(Of DataGridView)(v).First()
        Dim col As String = f(DblFieldId.Prénom).ColumnName
        Dim i As Integer = g.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(x.Cells(col).Value) = "jean").Index
        Assert.That(CInt(g.Rows(i).Cells("NB").Value), [Is].EqualTo(2))
        Saisir(g, i, col, "Jean")
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)

        For Each nom As String In {"DUPONT", "MARTIN"}
            Dim r As DataRow = Ligne(f, DblFieldId.Nom, nom)
            Assert.That(Valeur(f, r, DblFieldId.Prénom), [Is].EqualTo("Jean"))
            Assert.That(ValeurInitiale(f, r, DblFieldId.Prénom), [Is].EqualTo("jean"))
            Assert.That(r("uc_fields"), [Is].EqualTo(4))
            Assert.That(r("in_fields"), [Is].EqualTo(4))
        Next
        Assert.That(Valeur(f, Ligne(f, DblFieldId.Nom, "DURAND"), DblFieldId.Prénom), [Is].EqualTo("marie"))
        Dim st As DblCorrectionStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionStats), DblCorrectionStats.IdStatsPrénoms), DblCorrectionStats)
        Assert.That(st.RecordsUpdated, [Is].EqualTo(1))

        Ouvrir(Of DblCorrectionManuelleView)()
        Assert.That(f.Settings.GetSubset("cor.prenom"), [Is].Not.Empty)
    End Sub

    ''' <summary>
    ''' The civilities grid rewrites every record holding the edited civility; the flags of the
    ''' fields an earlier automatic pass changed (the town) stay set.
    ''' </summary>
    <Test>
    Public Sub CivilityEditRewritesEveryRecordHoldingIt()
        Dim f As DblDatafile = OuvrirFichier(
            "MME" & vbTab & "Marie" & vbTab & "DUPONT" & vbTab & "1 rue Foch" & vbTab & "69002" & vbTab & "lyon",
            "MME" & vbTab & "Anne" & vbTab & "MARTIN" & vbTab & "2 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        CorrectionAuto(True)
        m_dialogues.Clear()
        Dim v As DblCorrectionCivilitesView = Ouvrir(Of DblCorrectionCivilitesView)()
        Dim g As DataGridView = Tous(Of DataGridView)(v).First()
        Assert.That(g.Rows.Count, [Is].EqualTo(1))
        Saisir(g, 0, f(DblFieldId.Civilité).ColumnName, "Madame")
        Accepter(v)

        Dim r As DataRow = Ligne(f, DblFieldId.Nom, "DUPONT")
        Assert.That(Valeur(f, r, DblFieldId.Civilité), [Is].EqualTo("Madame"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.Civilité), [Is].EqualTo("MME"))
        Assert.That(r("in_fields"), [Is].EqualTo(8 + 256))
        Assert.That(r("uc_fields"), [Is].EqualTo(8))
        r = Ligne(f, DblFieldId.Nom, "MARTIN")
        Assert.That(Valeur(f, r, DblFieldId.Civilité), [Is].EqualTo("Madame"))
        Assert.That(r("in_fields"), [Is].EqualTo(8))
        Dim st As DblCorrectionStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionStats), DblCorrectionStats.IdStatsCivlités), DblCorrectionStats)
        Assert.That(st(DblFieldId.Civilité), [Is].EqualTo(1))
    End Sub

#End Region

#Region "Towns and postcodes"

    ''' <summary>
    ''' The grid of town/postcode pairs filtered on "only the communes to correct" shows "PARIS 15"
    ''' (75015) alone; selecting it fills the side list with the reference towns of department 75
    ''' found by the approximate search; choosing Paris there and applying rewrites both records of
    ''' the pair and keeps their first value.
    ''' </summary>
    <Test>
    Public Sub TownCorrectedFromTheReferenceList()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Lecourbe" & vbTab & "75015" & vbTab & "PARIS 15",
            "M." & vbTab & "paul" & vbTab & "MARTIN" & vbTab & "2 rue Lecourbe" & vbTab & "75015" & vbTab & "PARIS 15",
            "MME" & vbTab & "marie" & vbTab & "DURAND" & vbTab & "3 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        Dim v As DblCorrectionCommunesView = Ouvrir(Of DblCorrectionCommunesView)()
        Dim dgvFile As DataGridView = Trouver(Of DataGridView)(v, "dgvFile")
        Dim dgvRef As DataGridView = Trouver(Of DataGridView)(v, "dgvRef")
        Assert.That(dgvFile.Rows.Count, [Is].EqualTo(2))

        Dim chk As CheckBox = Champ(Of CheckBox)(v, "_chkFiltreInsee")
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chk, New Object() {EventArgs.Empty})
        Assert.That(chk.Checked, [Is].True)
        Assert.That(dgvFile.Rows.Count, [Is].EqualTo(1))
        Dim row As DataGridViewRow = dgvFile.Rows(0)
        Assert.That(row.Cells("dgcFileVille").Value, [Is].EqualTo("PARIS 15"))
        Assert.That(row.Cells("dgcFileCount").Value, [Is].EqualTo(2))

        dgvFile.CurrentCell = row.Cells("dgcFileVille")
        m_queue.Attendre(Function() dgvRef.Rows.Count > 0, 30)
        Dim noms As List(Of String) = dgvRef.Rows.Cast(Of DataGridViewRow)().Select(Function(x) CStr(x.Cells("dgcRefVille").Value)).ToList()
        Assert.That(noms(0), [Is].EqualTo("Paris"))
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dgvRef, New Object() {EventArgs.Empty})
        Assert.That(row.Cells("dgcFileVilleNew").Value, [Is].EqualTo("PARIS 15"))
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)

        For Each nom As String In {"DUPONT", "MARTIN"}
            Dim r As DataRow = Ligne(f, DblFieldId.Nom, nom)
            Assert.That(Valeur(f, r, DblFieldId.Ville), [Is].EqualTo("Paris"))
            Assert.That(ValeurInitiale(f, r, DblFieldId.Ville), [Is].EqualTo("PARIS 15"))
            Assert.That(r("in_fields"), [Is].EqualTo(256))
        Next
        Dim st As DblCorrectionStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionStats), DblCorrectionStats.IdStatsCommunes), DblCorrectionStats)
        Assert.That(st(DblFieldId.Ville), [Is].EqualTo(1))
        ' once saved, the pair is valid and the filtered grid is empty
        Assert.That(dgvFile.Rows.Count, [Is].EqualTo(0))
    End Sub

    ''' <summary>
    ''' The file grid's menu, opened with a right click on a pair, applies the reference town
    ''' selected in the side list to that pair.
    ''' </summary>
    <Test>
    Public Sub TownCorrectedFromTheFileMenu()
        OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Lecourbe" & vbTab & "75015" & vbTab & "PARIS 15",
            "MME" & vbTab & "marie" & vbTab & "DURAND" & vbTab & "3 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        Dim v As DblCorrectionCommunesView = Ouvrir(Of DblCorrectionCommunesView)()
        Dim dgvFile As DataGridView = Trouver(Of DataGridView)(v, "dgvFile")
        Dim dgvRef As DataGridView = Trouver(Of DataGridView)(v, "dgvRef")
        Dim row As DataGridViewRow = dgvFile.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(x.Cells("dgcFileVille").Value) = "PARIS 15")
        dgvFile.CurrentCell = row.Cells("dgcFileVille")
        m_queue.Attendre(Function() dgvRef.Rows.Count > 0, 30)

        Dim clic As New DataGridViewCellMouseEventArgs(row.Cells("dgcFileVille").ColumnIndex, row.Index, 0, 0, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
        GetType(DataGridView).GetMethod("OnCellMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dgvFile, New Object() {clic})
        Champ(Of ContextMenuStrip)(v, "_cxmFile").Close()
        Champ(Of ToolStripMenuItem)(v, "_mnuFileFix").PerformClick()
        Assert.That(row.Cells("dgcFileVille").Value, [Is].EqualTo("Paris"))
        Assert.That(row.Cells("dgcFileVilleNew").Value, [Is].EqualTo("PARIS 15"))
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)
    End Sub

    ''' <summary>
    ''' Typing a town lists the reference towns that start like it (the like search); the typed
    ''' correction, copied with the grid's menu and pasted on another pair, and a postcode typed
    ''' on a third pair, are applied to the records of each pair.
    ''' </summary>
    <Test>
    Public Sub TownsTypedCopiedAndPastedAreApplied()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Lecourbe" & vbTab & "75015" & vbTab & "PARIS 15",
            "M." & vbTab & "paul" & vbTab & "MARTIN" & vbTab & "2 rue Cler" & vbTab & "75007" & vbTab & "PRIS",
            "MME" & vbTab & "marie" & vbTab & "DURAND" & vbTab & "3 rue Foch" & vbTab & "6902" & vbTab & "LYON")
        Dim v As DblCorrectionCommunesView = Ouvrir(Of DblCorrectionCommunesView)()
        Dim dgvFile As DataGridView = Trouver(Of DataGridView)(v, "dgvFile")
        Dim dgvRef As DataGridView = Trouver(Of DataGridView)(v, "dgvRef")
        Dim ligneDe As Func(Of String, DataGridViewRow) = Function(ville) dgvFile.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(x.Cells("dgcFileVille").Value) = ville)

        dgvFile.CurrentCell = ligneDe("PARIS 15").Cells("dgcFileVille")
        Assert.That(dgvFile.IsCurrentCellInEditMode, [Is].True)
        dgvFile.EditingControl.Text = "par"
        m_queue.Attendre(Function() dgvRef.Rows.Count = 1, 30)
        Assert.That(dgvRef.Rows(0).Cells("dgcRefVille").Value, [Is].EqualTo("Paris"))
        dgvFile.EditingControl.Text = "PARIS"
        Assert.That(dgvFile.EndEdit(), [Is].True)

        Champ(Of ToolStripMenuItem)(v, "_mnuFileCopy").PerformClick()
        dgvFile.CurrentCell = ligneDe("PRIS").Cells("dgcFileVille")
        Champ(Of ToolStripMenuItem)(v, "_mnuFilePaste").PerformClick()
        Saisir(dgvFile, ligneDe("LYON").Index, "CP", "69002")
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)

        Dim r As DataRow = Ligne(f, DblFieldId.Nom, "MARTIN")
        Assert.That(Valeur(f, r, DblFieldId.Ville), [Is].EqualTo("PARIS"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.Ville), [Is].EqualTo("PRIS"))
        Assert.That(Valeur(f, Ligne(f, DblFieldId.Nom, "DUPONT"), DblFieldId.Ville), [Is].EqualTo("PARIS"))
        r = Ligne(f, DblFieldId.Nom, "DURAND")
        Assert.That(Valeur(f, r, DblFieldId.CodePostal), [Is].EqualTo("69002"))
        Assert.That(ValeurInitiale(f, r, DblFieldId.CodePostal), [Is].EqualTo("6902"))
        Assert.That(r("in_fields"), [Is].EqualTo(128))
        Dim st As DblCorrectionStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionStats), DblCorrectionStats.IdStatsCommunes), DblCorrectionStats)
        Assert.That(st(DblFieldId.Ville), [Is].EqualTo(2))
        Assert.That(st(DblFieldId.CodePostal), [Is].EqualTo(1))
    End Sub

    ''' <summary>
    ''' A postcode typed on a pair moves it to the department of that code, against which its town
    ''' is checked again.
    ''' </summary>
    <Test>
    Public Sub PostcodeTypedChecksTheTownInItsDepartment()
        OuvrirFichier(
            "MME" & vbTab & "marie" & vbTab & "DURAND" & vbTab & "3 rue Foch" & vbTab & "75002" & vbTab & "LYON")
        Dim v As DblCorrectionCommunesView = Ouvrir(Of DblCorrectionCommunesView)()
        Dim dgvFile As DataGridView = Trouver(Of DataGridView)(v, "dgvFile")
        Dim r As DataRow = DirectCast(dgvFile.Rows(0).DataBoundItem, DataRow)
        Assert.That(r("VREF_DEP"), [Is].False)
        Saisir(dgvFile, 0, "CP", "69002")
        Dim dep As Object = dgvFile.Rows(0).Cells("dgcFileDep").Value
        Dim valide As Object = r("VREF_DEP")
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)
        Assert.That(dep, [Is].EqualTo("69"))
        Assert.That(valide, [Is].True)
    End Sub

    ''' <summary>
    ''' A town typed in part, then chosen among the proposals with the keyboard (Ctrl+Enter), shows
    ''' in the edited cell and is stored by "Appliquer" once the row is left.
    ''' </summary>
    <Test>
    Public Sub TownChosenWithTheKeyboardIsApplied()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "1 rue Thiers" & vbTab & "38000" & vbTab & "GRENOBEL",
            "MME" & vbTab & "marie" & vbTab & "DURAND" & vbTab & "3 rue Foch" & vbTab & "69002" & vbTab & "LYON")
        Dim v As DblCorrectionCommunesView = Ouvrir(Of DblCorrectionCommunesView)()
        Dim dgvFile As DataGridView = Trouver(Of DataGridView)(v, "dgvFile")
        Dim dgvRef As DataGridView = Trouver(Of DataGridView)(v, "dgvRef")
        Dim ligneDe As Func(Of String, DataGridViewRow) = Function(ville) dgvFile.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(x.Cells("dgcFileVille").Value) = ville)

        Dim row As DataGridViewRow = ligneDe("GRENOBEL")
        dgvFile.CurrentCell = row.Cells("dgcFileVille")
        Assert.That(dgvFile.IsCurrentCellInEditMode, [Is].True)
        dgvFile.EditingControl.Text = "GRENOB"
        m_queue.Attendre(Function() dgvRef.Rows.Count = 1, 30)
        Assert.That(dgvRef.Rows(0).Cells("dgcRefVille").Value, [Is].EqualTo("Grenoble"))
        GetType(trig.windows.TDataGridViewCtl).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dgvFile, New Object() {New Message(), Keys.Control Or Keys.Enter})
        ' what the cell shows: its editor's text while it is edited
        Assert.That(If(dgvFile.IsCurrentCellInEditMode, dgvFile.EditingControl.Text, row.Cells("dgcFileVille").FormattedValue), [Is].EqualTo("Grenoble"))
        dgvFile.CurrentCell = ligneDe("LYON").Cells("dgcFileVille")
        Accepter(v)
        Assert.That(m_dialogues, [Is].Empty)
        Assert.That(Valeur(f, Ligne(f, DblFieldId.Nom, "DUPONT"), DblFieldId.Ville), [Is].EqualTo("Grenoble"))
    End Sub

#End Region

End Class

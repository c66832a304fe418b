Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports prisarex
Imports prisarex.ui

''' <summary>
''' The corrections of a loaded file (issue 10), each started from its left-panel item under the
''' file's "corrections" heading in the main form, on a file imported as the program imports one:
''' automatic normalisation, towns and postcodes, first names, civilities and manual edits.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class Issue10CorrectionsTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_queue As FileAttente
    Private m_dbl As DblApp
    Private m_frm As DblMainForm
    Private m_dialogues As List(Of String)
    Private m_timer As System.Windows.Forms.Timer

    Private Shared ReadOnly Colonnes As String() = {"Civilite", "Prenom", "Nom", "Adresse", "CP", "Ville"}
    Private Shared ReadOnly Ids As DblFieldId() = {DblFieldId.Civilité, DblFieldId.Prénom, DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}

    ''' <summary>
    ''' Background jobs post their events to the sync context of the thread that starts them; under
    ''' NUnit they are queued and run on the test thread while it waits, as the form's message loop
    ''' runs them in the program.
    ''' </summary>
    Private Class FileAttente
        Inherits SynchronizationContext

        Private ReadOnly m_q As New Concurrent.ConcurrentQueue(Of Action)

        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
            m_q.Enqueue(Sub() d(state))
        End Sub

        Public Overrides Function CreateCopy() As SynchronizationContext
            Return Me
        End Function

        Public Sub Executer()
            Dim a As Action = Nothing
            While m_q.TryDequeue(a)
                a()
            End While
        End Sub
    End Class

    <SetUp>
    Public Sub Preparer()
        m_dir = Path.Combine(Path.GetTempPath(), "prisarex-i10-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(m_dir, "Prisarex"))
        m_ctx = SynchronizationContext.Current
        WindowsFormsSynchronizationContext.AutoInstall = False
        m_queue = New FileAttente()
        SynchronizationContext.SetSynchronizationContext(m_queue)
        DblApp.SetCurrentTheme()
        m_dbl = DirectCast(Activator.CreateInstance(GetType(DblApp), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {Path.Combine(m_dir, "Prisarex")}, Nothing), DblApp)
        ' the message boxes (confirmation, end of job) are answered "yes"; their texts are kept
        m_dialogues = New List(Of String)
        m_timer = New System.Windows.Forms.Timer()
        m_timer.Interval = 100
        AddHandler m_timer.Tick, Sub()
                                     For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                         m_dialogues.Add(String.Join(" | ", Textes(f)))
                                         f.DialogResult = DialogResult.Yes
                                     Next
                                 End Sub
        m_timer.Start()
    End Sub

    <TearDown>
    Public Sub Terminer()
        If m_timer IsNot Nothing Then m_timer.Dispose()
        If m_frm IsNot Nothing Then
            m_frm.Close()
            m_frm.Dispose()
            m_frm = Nothing
        End If
        If m_dbl IsNot Nothing Then
            If m_dbl.Projet IsNot Nothing Then m_dbl.Projet.Dispose()
            m_dbl.Dispose()
        End If
        WindowsFormsSynchronizationContext.AutoInstall = True
        SynchronizationContext.SetSynchronizationContext(m_ctx)
        Try
            Directory.Delete(m_dir, True)
        Catch ex As IOException
        End Try
    End Sub

#Region "Helpers"

    Private Shared Function Textes(ByVal c As Control) As List(Of String)
        Dim l As New List(Of String)
        If Not String.IsNullOrEmpty(c.Text) Then l.Add(c.Text)
        For Each e As Control In c.Controls
            l.AddRange(Textes(e))
        Next
        Return l
    End Function

    Private Shared Function Tous(Of T As Control)(ByVal c As Control) As List(Of T)
        Dim l As New List(Of T)
        If TypeOf c Is T Then l.Add(DirectCast(c, T))
        For Each e As Control In c.Controls
            l.AddRange(Tous(Of T)(e))
        Next
        Return l
    End Function

    ''' <summary>
    ''' Opens a new project in the main form as Main does, then imports the rows (tab-separated, the
    ''' columns of <see cref="Colonnes"/>) with the loader's worker; the left panel shows the file.
    ''' </summary>
    Private Function OuvrirFichier(ByVal ParamArray lignes As String()) As DblDatafile
        Return OuvrirFichier(Colonnes, Ids, lignes)
    End Function

    Private Function OuvrirFichier(ByVal cols As String(), ByVal fids As DblFieldId(), ByVal lignes As String()) As DblDatafile
        Dim src As String = Path.Combine(m_dir, "clients.txt")
        File.WriteAllText(src, String.Join(vbTab, cols) & vbCrLf & String.Join(vbCrLf, lignes) & vbCrLf, System.Text.Encoding.GetEncoding(1252))
        Dim prjPath As String = Path.Combine(m_dir, "essai.dbl")
        m_dbl.CreateProject(DblDbConnectInfo.CreateFromFile(prjPath), False).Dispose()
        m_frm = New DblMainForm()
        Assert.That(m_frm.DblInitialiser(m_dbl, prjPath), [Is].True)
        Application.DoEvents()
        Assert.That(m_dbl.Projet.Path, [Is].EqualTo(prjPath))
        Dim st As DblDatafileLoaderStruct = DblDatafileLoader.LireStructure(src).Single()
        Dim par As New DblDatafileLoaderParameters()
        par.file = src
        par.datasource = st.Name
        par.name = "clients"
        par.struct = New List(Of DblFieldInfo)
        For i As Integer = 0 To fids.Length - 1
            Dim fi As New DblFieldInfo(st.Columns(i), st.Columns(i), fids(i))
            fi.Ordinal = i
            par.struct.Add(fi)
        Next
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

    Private Sub Attendre(ByVal cond As Func(Of Boolean))
        Dim fin As Date = Date.Now.AddSeconds(30)
        Do Until cond() OrElse Date.Now > fin
            m_queue.Executer()
            Application.DoEvents()
            Thread.Sleep(5)
        Loop
        Assert.That(cond(), [Is].True, "délai dépassé")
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
        DirectCast(v.Controls.Find("optCsPrenom1", True).Single(), RadioButton).Checked = True
        DirectCast(v.Controls.Find("optCsAdr1", True).Single(), RadioButton).Checked = True
        DirectCast(v.Controls.Find("chkProtectUserChanges", True).Single(), CheckBox).Checked = proteger
        Accepter(v)
        ' the confirmation, then the end-of-job message
        Attendre(Function() m_dialogues.Count >= 2 AndAlso Not v.DblTraitementEnCours)
    End Sub

    ''' <summary>
    ''' "Effectuer les corrections" with first names and addresses in "first letters upper case":
    ''' the abbreviation is expanded, the first name and the town normalised, the 4-digit postcode
    ''' repaired from the communes reference (Bourg-en-Bresse is in department 01); the first
    ''' values stay in the initial columns, in_fields flags the changed fields and the statistics
    ''' are stored for the file's page.
    ''' </summary>
    <Test>
    Public Sub AutoCorrectionFromTheLeftPanelNormalisesTheFile()
        Dim f As DblDatafile = OuvrirFichier(
            "M." & vbTab & "jean" & vbTab & "DUPONT" & vbTab & "12 av de la republique" & vbTab & "75015" & vbTab & "Paris",
            "MME" & vbTab & "marie-claire" & vbTab & "MARTIN" & vbTab & "3 bd  victor hugo" & vbTab & "1000" & vbTab & "bourg en bresse")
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

        Dim st As DblCorrectionAutoStats = DirectCast(f.LireStatsTraitement(GetType(DblCorrectionAutoStats), DblCorrectionStats.IdStatsAuto), DblCorrectionAutoStats)
        Assert.That(st.RecordsRead, [Is].EqualTo(2))
        Assert.That(st.RecordsUpdated, [Is].EqualTo(2))
        Assert.That(st(DblFieldId.Adr1), [Is].EqualTo(2))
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

    Private Shared Function Champ(Of T)(ByVal o As Object, ByVal nom As String) As T
        Return DirectCast(o.GetType().GetField(nom, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).GetValue(o), T)
    End Function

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
        Dim dgvFile As DataGridView = DirectCast(v.Controls.Find("dgvFile", True).Single(), DataGridView)
        Dim dgvRef As DataGridView = DirectCast(v.Controls.Find("dgvRef", True).Single(), DataGridView)
        Assert.That(dgvFile.Rows.Count, [Is].EqualTo(2))

        Dim chk As CheckBox = Champ(Of CheckBox)(v, "_chkFiltreInsee")
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(chk, New Object() {EventArgs.Empty})
        Assert.That(chk.Checked, [Is].True)
        Assert.That(dgvFile.Rows.Count, [Is].EqualTo(1))
        Dim row As DataGridViewRow = dgvFile.Rows(0)
        Assert.That(row.Cells("dgcFileVille").Value, [Is].EqualTo("PARIS 15"))
        Assert.That(row.Cells("dgcFileCount").Value, [Is].EqualTo(2))

        dgvFile.CurrentCell = row.Cells("dgcFileVille")
        Attendre(Function() dgvRef.Rows.Count > 0)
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
        Dim dgvFile As DataGridView = DirectCast(v.Controls.Find("dgvFile", True).Single(), DataGridView)
        Dim dgvRef As DataGridView = DirectCast(v.Controls.Find("dgvRef", True).Single(), DataGridView)
        Dim ligneDe As Func(Of String, DataGridViewRow) = Function(ville) dgvFile.Rows.Cast(Of DataGridViewRow)().Single(Function(x) CStr(x.Cells("dgcFileVille").Value) = ville)

        dgvFile.CurrentCell = ligneDe("PARIS 15").Cells("dgcFileVille")
        Assert.That(dgvFile.IsCurrentCellInEditMode, [Is].True)
        dgvFile.EditingControl.Text = "par"
        Attendre(Function() dgvRef.Rows.Count = 1)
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

#End Region

End Class

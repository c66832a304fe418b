''' <summary>
''' Importing a data file (menu Projet › Charger un nouveau fichier → DblFileLoaderView →
''' DblFileLoaderWorker → DblProjet.ImporterFichier) and the file's page (DblFileView, DblFileCtl
''' and its statistics tabs).
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class ImportTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_file As FileAttente
    Private m_dialogues As List(Of String)
    Private m_timer As System.Windows.Forms.Timer
    Private m_culture As CultureInfo

    <SetUp>
    Public Sub Preparer()
        m_dir = DossierTemporaire("prisarex-import-")
        m_ctx = SynchronizationContext.Current
        m_culture = Thread.CurrentThread.CurrentCulture
        ' Mono's WindowsFormsSynchronizationContext may post to another test's thread: the
        ' worker's events are queued here and run on the test thread (see FileAttente).
        m_file = InstallerFileAttente()
        ' Message boxes are closed as they come and their texts kept.
        m_dialogues = New List(Of String)
        m_timer = MinuterieDialogues(200, AddressOf FermerDialogue)
    End Sub

    <TearDown>
    Public Sub Nettoyer()
        m_timer.Stop()
        m_timer.Dispose()
        Thread.CurrentThread.CurrentCulture = m_culture
        RetirerFileAttente(m_ctx)
        SupprimerDossier(m_dir)
    End Sub

#Region "Helpers"

    Private Sub FermerDialogue(ByVal f As Form)
        ' Mono's message box draws its text: it is read from the form's string fields.
        Dim t As String = String.Join("|", Tous(Of Control)(f).Select(Function(c) c.Text))
        For Each fi As FieldInfo In f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If fi.FieldType Is GetType(String) Then t &= "|" & CStr(fi.GetValue(f))
        Next
        m_dialogues.Add(t)
        f.Close()
    End Sub

    Private Function AppDansDossier() As DblApp
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        Return TestSupport.AppDansDossier(userDir)
    End Function

    ''' <summary>A workbook (NPOI) with a sheet of clients, an empty sheet and a sheet of one address.</summary>
    Private Function Classeur(ByVal nom As String) As String
        Dim wb As NPOI.SS.UserModel.IWorkbook
        If nom.EndsWith(".xls") Then
            wb = New NPOI.HSSF.UserModel.HSSFWorkbook()
        Else
            wb = New NPOI.XSSF.UserModel.XSSFWorkbook()
        End If
        Dim sh As NPOI.SS.UserModel.ISheet = wb.CreateSheet("Clients")
        Dim lignes As Object()() = {
            New Object() {"Nom", "Prénom", "Code postal", "Ville", "Age"},
            New Object() {"DURAND", "Paul", 75011.0, "PARIS", 42.0},
            New Object() {"PETIT", "Anne", 13001.0, "MARSEILLE", 35.0},
            New Object() {"ROUX", "Luc", 31000.0, "TOULOUSE", 57.0}}
        For i As Integer = 0 To lignes.Length - 1
            Dim r As NPOI.SS.UserModel.IRow = sh.CreateRow(i)
            For j As Integer = 0 To lignes(i).Length - 1
                If TypeOf lignes(i)(j) Is Double Then
                    r.CreateCell(j).SetCellValue(CDbl(lignes(i)(j)))
                Else
                    r.CreateCell(j).SetCellValue(CStr(lignes(i)(j)))
                End If
            Next
        Next
        wb.CreateSheet("Vide")
        Dim ex As NPOI.SS.UserModel.ISheet = wb.CreateSheet("Export")
        ex.CreateRow(0).CreateCell(0).SetCellValue("Email")
        ex.CreateRow(1).CreateCell(0).SetCellValue("paul@example.org")
        Dim f As String = Path.Combine(m_dir, nom)
        Using s As New FileStream(f, FileMode.Create)
            wb.Write(s)
        End Using
        Return f
    End Function

    Private Shared Function Echantillon() As String
        Return Path.Combine(Path.GetDirectoryName(GetType(DblApp).Assembly.Location), DblApp.SamplesDirName, "clients.txt")
    End Function

    ''' <summary>Imports every column of the first source, mapped by the project's field mapper.</summary>
    Private Shared Function Importer(ByVal prj As DblProjet, ByVal src As String, ByVal imex As Boolean) As DblDatafile
        Dim st As DblDatafileLoaderStruct = DblDatafileLoader.LireStructure(src).First()
        Dim par As New DblDatafileLoaderParameters()
        par.file = src
        par.datasource = st.Name
        par.name = Path.GetFileNameWithoutExtension(src)
        par.imex = imex
        par.struct = New List(Of DblFieldInfo)
        For i As Integer = 0 To st.Columns.Count - 1
            Dim fi As New DblFieldInfo(st.Columns(i), st.Columns(i), prj.FieldMapper.GetAssociatedField(st.Columns(i)))
            fi.Ordinal = i
            par.struct.Add(fi)
        Next
        Return prj.ImporterFichier(par, Nothing)
    End Function

    Private Shared Function Valeurs(ByVal f As DblDatafile, ByVal id As DblFieldId) As List(Of String)
        Dim t As DataTable = f.LireEnregistrements(False, DblFieldsSelection.Tous)
        Return t.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(f(id).ColumnName))).ToList()
    End Function

    ''' <summary>Gives a file to the loader view as the file box does once a file is picked.</summary>
    Private Shared Sub ChoisirFichier(ByVal v As DblView, ByVal f As String)
        Dim fsel As trig.windows.TFileSelectionTextbox = Trouver(Of trig.windows.TFileSelectionTextbox)(v, "fsel")
        Dim m As MethodInfo = GetType(trig.windows.TFileSelectionTextbox).GetMethod("TValidateFile", BindingFlags.Instance Or BindingFlags.NonPublic)
        Assert.That(CBool(m.Invoke(fsel, New Object() {f, True})), [Is].True)
    End Sub

    ''' <summary>Clicks the accept button of the view's command bar.</summary>
    Private Shared Sub Accepter(ByVal v As DblView)
        Dim cmd As DblCommandsCtl = Tous(Of DblCommandsCtl)(v).First()
        Dim bt As Button = Tous(Of Button)(cmd) _
            .First(Function(b) b.Text = cmd.DblAcceptButtonText)
        bt.PerformClick()
    End Sub

    Private Shared Function Hote(ByVal frm As DblMainForm) As DblViewHost
        Return Tous(Of DblViewHost)(frm).First()
    End Function

#End Region

#Region "The job through the main form"

    ''' <summary>
    ''' The user opens the default project, chooses Projet › Charger un nouveau fichier, picks the
    ''' program's sample file, sees its columns mapped and accepts: the worker imports it and the
    ''' file's page opens with its record count. A workbook follows (its empty sheet is not
    ''' offered). Both files are then in the left panel.
    ''' </summary>
    <Test>
    Public Sub MenuImportsTheSampleAndAWorkbookAndOpensTheirPages()
        Dim xlsx As String = Classeur("ventes.xlsx")
        DblApp.SetCurrentTheme()
        Using dbl As DblApp = AppDansDossier()
            Dim frm As New DblMainForm()
            Try
                Assert.That(frm.DblInitialiser(dbl, Nothing), [Is].True)
                Dim prj As DblProjet = dbl.Projet
                Assert.That(prj, [Is].Not.Null)
                Dim vh As DblViewHost = Hote(frm)

                For Each src As String In {Echantillon(), xlsx}
                    Dim charger As ToolStripMenuItem = frm.Controls.OfType(Of MenuStrip)().Single().Items.OfType(Of ToolStripMenuItem)() _
                        .First(Function(i) i.Text = "&Projet").DropDownItems.OfType(Of ToolStripMenuItem)() _
                        .First(Function(i) i.Text = "&Charger un nouveau fichier")
                    charger.PerformClick()
                    Dim v As DblView = vh.DblCurrentView
                    Assert.That(v, [Is].InstanceOf(GetType(DblFileLoaderView)))

                    ChoisirFichier(v, src)
                    Dim cbws As ComboBox = Trouver(Of ComboBox)(v, "cbws")
                    Dim dg As DataGridView = Trouver(Of DataGridView)(v, "dg")
                    If src = xlsx Then
                        ' the sheets with records; choosing one shows its columns
                        Assert.That(cbws.Items.Cast(Of DblDatafileLoaderStruct)().Select(Function(x) x.Name), [Is].EqualTo({"Clients", "Export"}))
                        cbws.SelectedIndex = 1
                        Assert.That(dg.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("dgcColumnName").Value), [Is].EqualTo({"Email"}))
                        cbws.SelectedIndex = 0
                    Else
                        Assert.That(cbws.Items.Count, [Is].EqualTo(1))
                    End If
                    Dim champs As Dictionary(Of String, DblFieldId) = dg.Rows.Cast(Of DataGridViewRow)() _
                        .Select(Function(r) DirectCast(r.DataBoundItem, DblDatafileLoaderField)) _
                        .ToDictionary(Function(c) c.ColumnName, Function(c) c.FieldId)
                    Assert.That(champs("Nom"), [Is].EqualTo(DblFieldId.Nom))
                    Assert.That(champs("Ville"), [Is].EqualTo(DblFieldId.Ville))
                    If src = Echantillon() Then
                        ' the user maps the postcode column, which no built-in pattern knows
                        Assert.That(champs("CodePostal"), [Is].EqualTo(DblFieldId.Undefined))
                        dg.Rows.Cast(Of DataGridViewRow)().Single(Function(r) r.Cells("dgcColumnName").Value.Equals("CodePostal")) _
                            .Cells("dgcFieldId").Value = DblFieldId.CodePostal
                    End If

                    Accepter(v)
                    m_file.Attendre(Function() TypeOf vh.DblCurrentView Is DblFileView, 60)
                Next
                Assert.That(m_dialogues.Count, [Is].EqualTo(2))
                Assert.That(m_dialogues, Has.All.Contains(Ressource("prj_load_conf")))

                Assert.That(prj.Fichiers.Select(Function(f) f.Nom), [Is].EqualTo({"clients", "ventes - Clients"}))
                Dim clients As DblDatafile = prj.Fichiers(0)
                Assert.That(clients.RecordCount, [Is].EqualTo(12))
                Assert.That(Valeurs(clients, DblFieldId.Nom), Has.Member("DUPONT"))
                Assert.That(Valeurs(clients, DblFieldId.CodePostal), Has.Member("69002"))
                ' the mapping is kept for the next files (associations.xml)
                Using dbl2 As DblApp = AppDansDossier()
                    Assert.That(dbl2.FieldMapper.GetAssociatedField("CodePostal"), [Is].EqualTo(DblFieldId.CodePostal))
                End Using
                Dim ventes As DblDatafile = prj.Fichiers(1)
                Assert.That(ventes.RecordCount, [Is].EqualTo(3))
                Assert.That(Valeurs(ventes, DblFieldId.Ville), [Is].EqualTo({"PARIS", "MARSEILLE", "TOULOUSE"}))
                Assert.That(Valeurs(ventes, DblFieldId.CodePostal), [Is].EqualTo({"75011", "13001", "31000"}))

                ' the page of the last file: its load information
                Dim page As DblView = vh.DblCurrentView
                Assert.That(page.DblCurrentFile, [Is].SameAs(ventes))
                Assert.That(Trouver(Of Control)(page, "f_records").Text, [Is].EqualTo("3"))
                Assert.That(Trouver(Of Control)(page, "f_source").Text, [Is].EqualTo(xlsx))

                ' both files in the left panel; a click on the first opens its page
                Dim items As List(Of Control) = Tous(Of Control)(vh).Where(Function(c) c.GetType().Name = "PanelItem").ToList()
                Assert.That(items.Select(Function(c) c.Text), Has.Member("clients").And.Member("ventes - Clients"))
                Dim item As Control = items.First(Function(c) c.Text = "clients")
                item.GetType().GetMethod("DoClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(item, New Object() {False})
                Assert.That(vh.DblCurrentView, [Is].InstanceOf(GetType(DblFileView)))
                Assert.That(vh.DblCurrentView.DblCurrentFile, [Is].SameAs(clients))
                Assert.That(Trouver(Of Control)(vh.DblCurrentView, "f_records").Text, [Is].EqualTo("12"))
            Finally
                frm.Close()
                frm.Dispose()
                If dbl.Projet IsNot Nothing Then dbl.Projet.Dispose()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A capital A (Shift+A) typed in the column grid reaches the cell like any letter; Ctrl+Shift+A
    ''' shows the hidden "import all fields as text" option.
    ''' </summary>
    <Test>
    Public Sub CapitalAReachesTheGridAndCtrlShiftAShowsImportAsText()
        DblApp.SetCurrentTheme()
        Using dbl As DblApp = AppDansDossier()
            Dim frm As New DblMainForm()
            Try
                Assert.That(frm.DblInitialiser(dbl, Nothing), [Is].True)
                Dim vh As DblViewHost = Hote(frm)
                vh.DblOpenView(New DblViewDescr(GetType(DblFileLoaderView), Nothing), DblViewOpenMode.VrcClicked)
                Dim v As DblView = vh.DblCurrentView
                ChoisirFichier(v, Echantillon())
                Dim dg As DataGridView = Trouver(Of DataGridView)(v, "dg")
                dg.CurrentCell = dg.Rows(0).Cells("dgcText")
                dg.BeginEdit(True)
                Dim touche As MethodInfo = GetType(Control).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim imex As CheckBox = Trouver(Of CheckBox)(v, "chkImex")
                Assert.That(touche.Invoke(dg.EditingControl, New Object() {New Message(), Keys.Shift Or Keys.A}), [Is].False)
                Assert.That(imex.Visible, [Is].False)
                Assert.That(touche.Invoke(dg.EditingControl, New Object() {New Message(), Keys.Control Or Keys.Shift Or Keys.A}), [Is].True)
                Assert.That(imex.Visible, [Is].True)
            Finally
                frm.Close()
                frm.Dispose()
                If dbl.Projet IsNot Nothing Then dbl.Projet.Dispose()
            End Try
        End Using
    End Sub

#End Region

#Region "Import rules"

    ''' <summary>
    ''' A .csv splits on the current culture's list separator (";" under fr-FR): each column becomes
    ''' a field, and the postcode stays text with its leading zero.
    ''' </summary>
    <Test>
    Public Sub CsvSplitsOnTheCultureListSeparator()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
        Dim src As String = Path.Combine(m_dir, "abonnés.csv")
        File.WriteAllText(src, "Nom;Prénom;CP;Ville" & vbCrLf &
                               "DURAND;Paul;01000;BOURG EN BRESSE" & vbCrLf &
                               "PETIT;Anne;13001;MARSEILLE" & vbCrLf, Text.Encoding.GetEncoding(1252))
        Using dbl As DblApp = AppDansDossier()
            Using prj As DblProjet = dbl.CreateProject(DblDbConnectInfo.CreateFromFile(Path.Combine(m_dir, "essai.dbl")), False)
                Dim f As DblDatafile = Importer(prj, src, False)
                Assert.That(f.Nom, [Is].EqualTo("abonnés"))
                Assert.That(f.RecordCount, [Is].EqualTo(2))
                Assert.That(Valeurs(f, DblFieldId.Prénom), [Is].EqualTo({"Paul", "Anne"}))
                Assert.That(Valeurs(f, DblFieldId.CodePostal), [Is].EqualTo({"01000", "13001"}))
                Assert.That(prj.Fichiers, Has.Member(f))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Listing the columns of a text file leaves no temporary copy of it behind.
    ''' </summary>
    <Test>
    Public Sub ListingATextFileLeavesNoTemporaryCopy()
        Dim nom As String = "structure-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim src As String = Path.Combine(m_dir, nom)
        EcrireFichierTexte(src, "Nom" & vbTab & "Ville", {"DURAND" & vbTab & "PARIS"})
        Assert.That(DblDatafileLoader.LireStructure(src).Single().Columns, [Is].EqualTo({"Nom", "Ville"}))
        Assert.That(Directory.GetDirectories(Path.GetTempPath(), "~tmp*").Where(Function(d) File.Exists(Path.Combine(d, nom))), [Is].Empty)
    End Sub

    ''' <summary>
    ''' A blank first cell leaves a numeric column numeric: the type comes from the values given.
    ''' </summary>
    <Test>
    Public Sub BlankFirstCellKeepsANumericColumnNumeric()
        Dim src As String = Path.Combine(m_dir, "ages.txt")
        EcrireFichierTexte(src, "Nom" & vbTab & "Age", {"DURAND" & vbTab, "PETIT" & vbTab & "35", "ROUX" & vbTab & "57"})
        Using dbl As DblApp = AppDansDossier()
            Using prj As DblProjet = dbl.CreateProject(DblDbConnectInfo.CreateFromFile(Path.Combine(m_dir, "essai.dbl")), False)
                Dim f As DblDatafile = Importer(prj, src, False)
                Dim age As DblField = f.Champs.Single(Function(c) c.Name = "Age")
                Assert.That(age.Type, [Is].EqualTo(DblFieldDatatype.Integer))
                Dim t As DataTable = f.LireEnregistrements(False, DblFieldsSelection.Tous)
                Assert.That(t.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(age.ColumnName))), [Is].EqualTo({"", "35", "57"}))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' An .xls workbook: its empty sheet is not offered, and "import all fields as text" (IMEX)
    ''' makes the numeric column a text field.
    ''' </summary>
    <Test>
    Public Sub XlsWorkbookHidesEmptySheetsAndImportsAllFieldsAsText()
        Dim src As String = Classeur("ventes.xls")
        Assert.That(DblDatafileLoader.LireStructure(src).Select(Function(x) x.Name), [Is].EqualTo({"Clients", "Export"}))
        Using dbl As DblApp = AppDansDossier()
            Using prj As DblProjet = dbl.CreateProject(DblDbConnectInfo.CreateFromFile(Path.Combine(m_dir, "essai.dbl")), False)
                Dim f As DblDatafile = Importer(prj, src, True)
                Assert.That(f.RecordCount, [Is].EqualTo(3))
                Assert.That(Valeurs(f, DblFieldId.Nom), [Is].EqualTo({"DURAND", "PETIT", "ROUX"}))
                Dim age As DblField = f.Champs.Single(Function(c) c.Name = "Age")
                Assert.That(age.Type, [Is].EqualTo(DblFieldDatatype.Text))
                Dim t As DataTable = f.LireEnregistrements(False, DblFieldsSelection.Tous)
                Assert.That(t.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(age.ColumnName))), [Is].EqualTo({"42", "35", "57"}))
            End Using
        End Using
    End Sub

#End Region

#Region "The file's page"

    ' The grid of a statistics tab (its own child: each tab also holds an empty DblFileStatsCtl "st").
    Private Shared Function Grille(ByVal v As Control, ByVal tab As String) As DataGridView
        Return DirectCast(Trouver(Of Control)(v, tab).Controls("dgv"), DataGridView)
    End Function

    ''' <summary>
    ''' The file's page shows what the automatic correction stored: the correction tab counts the
    ''' changed towns, while the duplicate tabs, with no search run yet, show zeros.
    ''' </summary>
    <Test>
    Public Sub FilePageShowsTheStoredCorrectionStatistics()
        DblApp.SetCurrentTheme()
        Using dbl As DblApp = AppDansDossier()
            Using prj As DblProjet = dbl.CreateProject(DblDbConnectInfo.CreateFromFile(Path.Combine(m_dir, "essai.dbl")), False)
                Dim f As DblDatafile = Importer(prj, Echantillon(), False)
                Dim wrk As New DblNormePostaleWorker(f, False, DblCorrectionOptionsCasse.MajLettre1, DblCorrectionOptionsCasse.Majuscules)
                wrk.Execute(New DblWorkerHelper(wrk, New System.ComponentModel.BackgroundWorker() With {.WorkerReportsProgress = True}))
                Dim villes As Integer = wrk.Stats(DblFieldId.Ville)
                Assert.That(villes, [Is].GreaterThan(0))

                Using frm As New Form()
                    Dim v As New DblFileView()
                    frm.Controls.Add(v)
                    frm.Show()
                    Assert.That(v.DblInitialiser(prj, f, DblViewOpenMode.SingleClick), [Is].True)
                    Assert.That(Trouver(Of Control)(v, "f_records").Text, [Is].EqualTo("12"))

                    Dim corr As DataGridView = Grille(v, "stcorr")
                    Dim ligne As DataGridViewRow = corr.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = DblApp.GetFieldText(DblFieldId.Ville))
                    Assert.That(ligne.Cells(1).Value, [Is].EqualTo(villes))

                    For Each nom As String In {"stddbl", "stdedup"}
                        Dim dg As DataGridView = Grille(v, nom)
                        Assert.That(dg.Rows.Count, [Is].GreaterThan(0))
                        Assert.That(dg.Rows.Cast(Of DataGridViewRow)().All(Function(r) Convert.ToInt32(r.Cells(3).Value) = 0), [Is].True)
                    Next
                    Application.DoEvents()
                    Assert.That(m_dialogues, [Is].Empty)
                End Using
            End Using
        End Using
    End Sub

#End Region


End Class

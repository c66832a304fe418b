''' <summary>
''' Exports and reports: the corrected file, the in-file duplicates and the matches
''' against a reference file, each written from its view as the user exports it.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class ReportsTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_file As FileAttente
    Private m_dbl As DblApp
    Private m_prj As DblProjet
    Private m_frm As Form
    Private m_host As DblMainViewVPanel
    Private m_dialogues As List(Of String)
    Private m_timer As System.Windows.Forms.Timer

    <SetUp>
    Public Sub Preparer()
        m_dir = DossierTemporaire("prisarex-reports-")
        m_ctx = SynchronizationContext.Current
        m_file = InstallerFileAttente()
        DblApp.SetCurrentTheme()
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        m_dbl = AppDansDossier(userDir)
        m_prj = m_dbl.CreateProject(DblDbConnectInfo.CreateFromFile(Path.Combine(m_dir, "essai.dbl")), False)
        ' a dialog would wait for a user: each one is noted and closed
        m_dialogues = New List(Of String)
        m_timer = MinuterieDialogues(200, Sub(f)
                                              m_dialogues.Add(f.Text & ": " & MessageDe(f))
                                              f.Close()
                                          End Sub)
    End Sub

    <TearDown>
    Public Sub Nettoyer()
        m_timer.Stop()
        If m_frm IsNot Nothing Then m_frm.Dispose() : m_frm = Nothing
        If m_prj IsNot Nothing Then m_prj.Dispose()
        If m_dbl IsNot Nothing Then m_dbl.Dispose()
        RetirerFileAttente(m_ctx)
        SupprimerDossier(m_dir)
    End Sub

    ''' <summary>The text of a dialog: Mono's message box draws it, kept in a field of its own.</summary>
    Private Shared Function MessageDe(ByVal f As Form) As String
        Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fi IsNot Nothing Then Return CStr(fi.GetValue(f))
        Return String.Join(" | ", Textes(f))
    End Function

    ''' <summary>A tab-separated file imported into the project, each column given its field.</summary>
    Private Function Importer(ByVal nom As String, ByVal lignes As String(), ByVal ids As DblFieldId()) As DblDatafile
        Dim src As String = Path.Combine(m_dir, nom & ".txt")
        File.WriteAllLines(src, lignes, System.Text.Encoding.GetEncoding(1252))
        Return m_prj.ImporterFichier(ParametresImport(src, nom, ids), Nothing)
    End Function

    ''' <summary>The main form's view host, on a form, opening the view as the left panel does.</summary>
    Private Function OuvrirVue(ByVal descr As DblViewDescr) As DblView
        If m_frm Is Nothing Then
            m_frm = New Form()
            m_frm.Size = New Drawing.Size(900, 700)
            m_host = New DblMainViewVPanel()
            m_host.Dock = DockStyle.Fill
            m_frm.Controls.Add(m_host)
            m_frm.Show()
            m_host.DblInitialiser(m_prj, New HelpProvider())
        End If
        m_host.DblOpenView(descr, DblViewOpenMode.SingleClick)
        Application.DoEvents()
        Dim v As DblView = m_host.DblCurrentView
        Assert.That(v, [Is].InstanceOf(descr.ViewType), "vue non ouverte: " & String.Join(" / ", m_dialogues))
        Return v
    End Function

    ''' <summary>Sets the target in the view's file box and clicks "Exporter les résultats".</summary>
    Private Sub Exporter(ByVal v As DblView, ByVal cible As String)
        Fsel(v).FsCurrentFile = cible
        Dim cmd As DblCommandsCtl = v.Controls.Find("cmd", True).OfType(Of DblCommandsCtl)().Single()
        Dim bt As Button = Tous(Of Button)(cmd).Single(Function(b) b.Text = cmd.DblAcceptButtonText)
        bt.PerformClick()
        m_file.Attendre(Function() v.DblState <> DblViewState.Busy AndAlso Not v.DblTraitementEnCours, 60)
        Assert.That(m_dialogues, [Is].Empty)
        Assert.That(File.Exists(cible), [Is].True)
    End Sub

    Private Shared Function Fsel(ByVal v As DblView) As trig.windows.TFileSelectionTextbox
        Return v.Controls.Find("fsel", True).OfType(Of trig.windows.TFileSelectionTextbox)().Single()
    End Function

    Private Shared Sub Coche(ByVal v As DblView, ByVal nom As String, ByVal valeur As Boolean)
        v.Controls.Find(nom, True).OfType(Of CheckBox)().Single().Checked = valeur
    End Sub

    Private Shared ReadOnly ChampsComparés As DblFieldId() = {DblFieldId.Nom, DblFieldId.Prénom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}

    Private Function Clients() As DblDatafile
        Return Importer("clients", {
            "Nom" & vbTab & "Prenom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville" & vbTab & "Cedex",
            "DUPONT" & vbTab & "jean" & vbTab & "12 r  de la paix" & vbTab & "01000" & vbTab & "Bourg en Bresse" & vbTab,
            "MARTIN" & vbTab & "MARIE" & vbTab & "5 avenue Foch" & vbTab & "75016" & vbTab & "PARIS" & vbTab,
            "DURAND" & vbTab & "paul" & vbTab & "3 bd Vauban" & vbTab & "69002" & vbTab & "Lyon Cedex 02" & vbTab},
            {DblFieldId.Nom, DblFieldId.Prénom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville, DblFieldId.Cedex})
    End Function

    ''' <summary>Clients() after the automatic correction (first names, addresses, towns, Cedex).</summary>
    Private Function ClientsCorrigés() As DblDatafile
        Dim f As DblDatafile = Clients()
        Executer(New DblNormePostaleWorker(f, False, DblCorrectionOptionsCasse.MajLettre1, DblCorrectionOptionsCasse.Majuscules))
        Return f
    End Function

    Private Sub Executer(ByVal wrk As DblWorker)
        Dim bgw As New System.ComponentModel.BackgroundWorker()
        bgw.WorkerReportsProgress = True
        bgw.WorkerSupportsCancellation = True
        wrk.Execute(New DblWorkerHelper(wrk, bgw))
    End Sub

    Private Function Doublons() As DblDatafile
        Return Importer("doublons", {
            "Nom" & vbTab & "Prenom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville",
            "DUPONT" & vbTab & "Jean" & vbTab & "12 RUE DE LA PAIX" & vbTab & "01000" & vbTab & "BOURG EN BRESSE",
            "DUPONT" & vbTab & "Jean" & vbTab & "12 RUE DE LA PAIX" & vbTab & "01000" & vbTab & "BOURG EN BRESSE",
            "MARTIN" & vbTab & "Marie" & vbTab & "5 AVENUE FOCH" & vbTab & "75016" & vbTab & "PARIS",
            "MARTINE" & vbTab & "Marie" & vbTab & "5 AVENUE FOCH" & vbTab & "75016" & vbTab & "PARIS",
            "DURAND" & vbTab & "Paul" & vbTab & "3 BOULEVARD VAUBAN" & vbTab & "69002" & vbTab & "LYON",
            "LEROY" & vbTab & "Anne" & vbTab & "8 PLACE BELLECOUR" & vbTab & "69002" & vbTab & "LYON"},
            {DblFieldId.Nom, DblFieldId.Prénom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville})
    End Function

#Region "Reading the exports back"

    ''' <summary>
    ''' The rows of an exported file, header first, each as its cells' texts: csv and txt split at
    ''' their separator, the html table's cells, the workbook's first sheet (ExcelDataReader).
    ''' </summary>
    Private Shared Function Lire(ByVal fichier As String) As List(Of String())
        Dim l As New List(Of String())
        Select Case Path.GetExtension(fichier)
            Case ".csv", ".txt"
                Dim sep As String = If(Path.GetExtension(fichier) = ".txt", vbTab, Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)
                For Each ligne As String In File.ReadAllLines(fichier)
                    If ligne.Length = 0 Then Continue For
                    l.Add(ligne.Split({sep}, StringSplitOptions.None).Select(Function(c) c.Trim(""""c)).ToArray())
                Next
            Case ".html", ".htm"
                Dim html As String = File.ReadAllText(fichier)
                For Each tr As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(html, "<tr[^>]*>(.*?)</tr>", Text.RegularExpressions.RegexOptions.Singleline)
                    l.Add(Text.RegularExpressions.Regex.Matches(tr.Groups(1).Value, "<t[hd][^>]*>(.*?)</t[hd]>", Text.RegularExpressions.RegexOptions.Singleline) _
                          .Cast(Of Text.RegularExpressions.Match)().Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value.Trim())).ToArray())
                Next
            Case ".xls", ".xlsx"
                Using fs As FileStream = File.OpenRead(fichier)
                    Using rd As ExcelDataReader.IExcelDataReader = ExcelDataReader.ExcelReaderFactory.CreateReader(fs)
                        While rd.Read()
                            Dim r(rd.FieldCount - 1) As String
                            For c As Integer = 0 To rd.FieldCount - 1
                                Dim v As Object = rd.GetValue(c)
                                ' a number comes back as a Double, a text as a String
                                r(c) = If(v Is Nothing, String.Empty, If(TypeOf v Is String, CStr(v), "#" & Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                            Next
                            l.Add(r)
                        End While
                    End Using
                End Using
        End Select
        Return l
    End Function

    ''' <summary>The cell of the column titled titre in the row whose "id" column is id.</summary>
    Private Shared Function Cellule(ByVal lignes As List(Of String()), ByVal id As String, ByVal titre As String) As String
        Dim c As Integer = Array.IndexOf(lignes(0), titre)
        Assert.That(c, [Is].GreaterThanOrEqualTo(0), "colonne " & titre & " absente de " & String.Join(",", lignes(0)))
        Dim ci As Integer = Array.IndexOf(lignes(0), "id")
        Return lignes.Skip(1).Single(Function(r) r(ci) = id OrElse r(ci) = "#" & id)(c)
    End Function

#End Region

#Region "Corrected file"

    ''' <summary>
    ''' The corrected file, after the automatic correction, exported from its view with the
    ''' "before correction" columns in each format the file box offers: one row for each record,
    ''' the corrected and the first values side by side, and the postcode 01000 kept as written
    ''' (a text cell in the workbooks), an empty cell left empty. The written file is then handed
    ''' to the shell to open (nothing to open it here: no error).
    ''' </summary>
    <TestCase(".csv"), TestCase(".txt"), TestCase(".html"), TestCase(".xls"), TestCase(".xlsx")>
    Public Sub CorrectedFileExportsWithItsFirstValuesToEachFormat(ByVal ext As String)
        Dim f As DblDatafile = ClientsCorrigés()
        Dim v As DblView = OuvrirVue(New DblViewDescr(GetType(DblCorrectionReportsView), f))
        Coche(v, "chkInit", True)
        Dim cible As String = Path.Combine(m_dir, "clients corrigés" & ext)

        Exporter(v, cible)

        Dim lignes As List(Of String()) = Lire(cible)
        Assert.That(lignes.Count, [Is].EqualTo(1 + 3))
        Dim init As String = If(ext = ".html" OrElse ext.StartsWith(".xls"), "Ville (valeur init.)", "Ville (init)")
        Assert.That(Cellule(lignes, "3", "Ville"), [Is].EqualTo("LYON"))
        Assert.That(Cellule(lignes, "3", init), [Is].EqualTo("Lyon Cedex 02"))
        Assert.That(Cellule(lignes, "1", "Prenom"), [Is].EqualTo("Jean"))
        Assert.That(Cellule(lignes, "1", "CP"), [Is].EqualTo("01000"))
        Assert.That(Cellule(lignes, "1", "Cedex"), [Is].Empty)
    End Sub

    ''' <summary>
    ''' The xml export is the report's record file: one Ligne for each record, the columns as
    ''' attributes, and a pure-number text flagged as text for Excel.
    ''' </summary>
    <Test>
    Public Sub CorrectedFileExportsToXml()
        Dim f As DblDatafile = ClientsCorrigés()
        Dim v As DblView = OuvrirVue(New DblViewDescr(GetType(DblCorrectionReportsView), f))
        Dim cible As String = Path.Combine(m_dir, "clients.xml")

        Exporter(v, cible)

        Dim x As Xml.Linq.XDocument = Xml.Linq.XDocument.Load(cible)
        Dim l As List(Of Xml.Linq.XElement) = x.Root.Elements("Ligne").ToList()
        Assert.That(l.Count, [Is].EqualTo(3))
        Dim durand As Xml.Linq.XElement = l.Single(Function(e) e.Attribute("id").Value = "3")
        Assert.That(durand.Attribute(f(DblFieldId.Ville).ColumnName).Value, [Is].EqualTo("LYON"))
        Assert.That(durand.Attribute(f(DblFieldId.CodePostal).ColumnName & "-class").Value, [Is].EqualTo("txt"))
        Assert.That(durand.Attribute(f(DblFieldId.Ville).InitColumnName), [Is].Null)
    End Sub

    ''' <summary>
    ''' A name holding quotes, exported to csv, is read back whole when that file is imported.
    ''' </summary>
    <Test>
    Public Sub CsvExportOfANameWithQuotesImportsBackWhole()
        Dim nom As String = "DUPONT ""Jeannot"""
        Dim f As DblDatafile = Importer("surnoms", {"Nom" & vbTab & "Ville", """" & nom.Replace("""", """""") & """" & vbTab & "PARIS"}, {DblFieldId.Nom, DblFieldId.Ville})
        Dim fields As List(Of DblReportField) = DblReportField.GetReportFieldsFromFile(f, DblFieldsSelection.Tous)
        Dim rd As New DblReportData(f, fields, False, 0, New DataView(f.LireEnregistrements(True, DblFieldsSelection.Tous)))
        Dim cible As String = Path.Combine(m_dir, "surnoms.csv")
        DblReportsWriter.WriteRecordsToFile(rd, cible, "prisarex.DblCorrectionReport1.xslt", DblReportsWriter.PrepareProjectArgList(m_prj))

        Dim st As DblDatafileLoaderStruct = DblDatafileLoader.LireStructure(cible).Single()
        Dim relu As DblDatafile = m_prj.ImporterFichier(ParametresImport(cible, "relu", st.Columns.Select(Function(c) m_prj.FieldMapper.GetAssociatedField(c)).ToArray()), Nothing)
        Dim t As DataTable = relu.LireEnregistrements(False, DblFieldsSelection.Tous)
        Assert.That(t.Rows(0)(relu(DblFieldId.Nom).ColumnName), [Is].EqualTo(nom))
    End Sub

    ''' <summary>
    ''' With the Commune+Cedex merge, the Cedex mention joins the town in one column and the
    ''' Cedex column is left out; the path of the export is remembered for the next time.
    ''' </summary>
    <Test>
    Public Sub CedexMergeJoinsTownAndCedexAndThePathIsRemembered()
        Dim f As DblDatafile = ClientsCorrigés()
        Dim v As DblView = OuvrirVue(New DblViewDescr(GetType(DblCorrectionReportsView), f))
        Assert.That(v.Controls.Find("pcedex", True).Single().Visible, [Is].True)
        Coche(v, "chkCedexMerge", True)
        Dim cible As String = Path.Combine(m_dir, "fusion.csv")

        Exporter(v, cible)

        Dim lignes As List(Of String()) = Lire(cible)
        Assert.That(lignes(0), Has.No.Member("Cedex"))
        Assert.That(Cellule(lignes, "3", "Ville"), [Is].EqualTo("LYON CEDEX 02"))
        Assert.That(Cellule(lignes, "2", "Ville"), [Is].EqualTo("PARIS"))

        ' once the user has gone to another view, the report's view starts again with that path
        OuvrirVue(New DblViewDescr(GetType(DblFileLoaderView), Nothing))
        Dim v2 As DblView = OuvrirVue(New DblViewDescr(GetType(DblCorrectionReportsView), f))
        Assert.That(v2, [Is].Not.SameAs(v))
        Assert.That(Fsel(v2).FsCurrentFile, [Is].EqualTo(cible))
    End Sub

#End Region

#Region "In-file duplicates"

    ''' <summary>
    ''' After the search for duplicates inside the file, its three exports: the groups found
    ''' (each referent followed by its duplicates), the duplicates each beside its referent, and
    ''' the de-duplicated file (every record but the duplicates marked).
    ''' </summary>
    <Test>
    Public Sub InFileDuplicatesExportGroupsDuplicatesBesideReferentAndDeduplicatedFile()
        Dim f As DblDatafile = Doublons()
        Executer(New DblDedouTraitementWorker(f, ChampsComparés, m_prj.Param.Score1, m_prj.Param.Score2, m_prj.Param.PerfIndex, Nothing))
        Dim descr As New DblDedouReportsViewDescr(f)
        Assert.That(descr.Text, [Is].EqualTo(Ressource("menu_DedouReports")))
        Dim v As DblView = OuvrirVue(descr)
        Dim recflt As DblDedupRecFilterCtl = v.Controls.Find("recflt", True).OfType(Of DblDedupRecFilterCtl)().Single()

        recflt.DblValue = DblDedupRecFilter.Trouvés
        Dim groupes As String = Path.Combine(m_dir, "groupes.csv")
        Exporter(v, groupes)
        Dim l As List(Of String()) = Lire(groupes)
        Dim nom As Integer = Array.IndexOf(l(0), "Nom")
        Assert.That(l.Skip(1).Select(Function(r) r(nom)), [Is].EqualTo({"DUPONT", "DUPONT", "MARTIN", "MARTINE"}))
        Dim seq As Integer = Array.IndexOf(l(0), DblDedupPointageWorkerBase.StaticSortOrder)
        Assert.That(l(3)(seq), [Is].EqualTo(l(4)(seq)))
        Assert.That(l(2)(seq), [Is].Not.EqualTo(l(3)(seq)))

        recflt.DblValue = DblDedupRecFilter.FichierDoublons
        Dim listeDoublons As String = Path.Combine(m_dir, "doublons.xlsx")
        Exporter(v, listeDoublons)
        l = Lire(listeDoublons)
        Assert.That(l.Count, [Is].EqualTo(1 + 2))
        Assert.That(Cellule(l, "4", "Nom"), [Is].EqualTo("MARTINE"))
        ' the referent's own fields follow, under the same titles
        Assert.That(l(0).Count(Function(t) t = "Nom"), [Is].EqualTo(2))
        Assert.That(l.Single(Function(r) r.Contains("MARTINE")), Has.Member("MARTIN"))

        recflt.DblValue = DblDedupRecFilter.FichierDdbl
        Dim dedoublonne As String = Path.Combine(m_dir, "dédoublonné.txt")
        Exporter(v, dedoublonne)
        l = Lire(dedoublonne)
        nom = Array.IndexOf(l(0), "Nom")
        Assert.That(l.Skip(1).Select(Function(r) r(nom)), [Is].EquivalentTo({"DUPONT", "MARTIN", "DURAND", "LEROY"}))
    End Sub

#End Region

#Region "Against a reference file"

    ''' <summary>
    ''' After the search of a file's records in a reference file, the report of the records
    ''' found, each followed by its candidates in the reference; the filter and sort chosen are
    ''' kept in the file's settings under ddp.rpt.*.
    ''' </summary>
    <Test>
    Public Sub ReferenceMatchReportListsEachRecordWithItsReferenceCandidates()
        Dim ref As DblDatafile = Doublons()
        Dim f As DblDatafile = Importer("nouveaux", {
            "Nom" & vbTab & "Prenom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville",
            "DURANT" & vbTab & "Paul" & vbTab & "3 BOULEVARD VAUBAN" & vbTab & "69002" & vbTab & "LYON",
            "PETIT" & vbTab & "Luc" & vbTab & "1 RUE HAUTE" & vbTab & "13001" & vbTab & "MARSEILLE"},
            {DblFieldId.Nom, DblFieldId.Prénom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville})
        Executer(New DblDedupTraitementWorker(f, ChampsComparés, ref, m_prj.Param.Score1, m_prj.Param.Score2, m_prj.Param.PerfIndex, Nothing))
        Dim v As DblView = OuvrirVue(New DblDedupReportsViewDescr(f))
        Dim recflt As DblDedupRecFilterCtl = v.Controls.Find("recflt", True).OfType(Of DblDedupRecFilterCtl)().Single()
        recflt.DblValue = DblDedupRecFilter.Trouvés
        recflt.DblSortOrder = DblDedupSortOrder.MaxScore
        Dim cible As String = Path.Combine(m_dir, "rapprochement.html")

        Exporter(v, cible)

        Dim l As List(Of String()) = Lire(cible)
        Dim nom As Integer = Array.IndexOf(l(0), "Nom")
        Assert.That(l.Skip(1).Select(Function(r) r(nom)), [Is].EqualTo({"DURANT", "DURAND"}))
        ' the candidate's line carries its id in the reference file
        Dim idRef As Integer = CInt(ref.LireEnregistrements(False).Select(ref(DblFieldId.Nom).ColumnName & " = 'DURAND'").Single()("id"))
        Assert.That(l(2)(Array.IndexOf(l(0), "id_ref")), [Is].EqualTo(CStr(idRef)))
        Assert.That(l(2)(Array.IndexOf(l(0), "score_ref")), [Is].Not.Empty)

        v.DblSaveSettings()
        Assert.That(f.Settings.GetInteger("ddp.rpt.DblDedupReportsView.rec_filter", 0), [Is].EqualTo(CInt(DblDedupRecFilter.Trouvés)))
        Assert.That(f.Settings.GetInteger("ddp.rpt.DblDedupReportsView.sort_order", 0), [Is].EqualTo(CInt(DblDedupSortOrder.MaxScore)))
    End Sub

#End Region

#Region "Licence export limit"

    ''' <summary>
    ''' The report workers hand the licence's ExportMaxRecords to the writer, which stops there
    ''' in every format (here 2 of 3 records).
    ''' </summary>
    <TestCase(".csv"), TestCase(".xlsx")>
    Public Sub ExportMaxRecordsCutsTheExport(ByVal ext As String)
        Dim f As DblDatafile = Clients()
        Dim fields As List(Of DblReportField) = DblReportField.GetReportFieldsFromFile(f, DblFieldsSelection.Corrigés)
        Dim rd As New DblReportData(f, fields, False, 2, New DataView(f.LireEnregistrements(True, DblFieldsSelection.Corrigés)))
        Dim cible As String = Path.Combine(m_dir, "limite" & ext)

        DblReportsWriter.WriteRecordsToFile(rd, cible, "prisarex.DblCorrectionReport1.xslt", DblReportsWriter.PrepareProjectArgList(m_prj))

        Dim l As List(Of String()) = Lire(cible)
        Assert.That(l.Count, [Is].EqualTo(1 + 2))
    End Sub

#End Region

#Region "Above 50,000 records"

    ''' <summary>
    ''' Above 50,000 records the duplicates report offers no groups and refuses a workbook or a
    ''' page (only xml, csv or txt), before anything is written.
    ''' </summary>
    <Test>
    Public Sub LargeFileReportRefusesExcelAndOffersNoGroups()
        Dim lignes As New List(Of String)
        lignes.Add("Nom" & vbTab & "CP")
        For i As Integer = 1 To 50001
            lignes.Add("NOM" & i & vbTab & "75001")
        Next
        Dim f As DblDatafile = Importer("grand", lignes.ToArray(), {DblFieldId.Nom, DblFieldId.CodePostal})
        Assert.That(f.RecordCount, [Is].EqualTo(50001))
        ' the search's date, as the duplicate search records it, puts the report in the left panel
        f.DdblEnregistrer({DblFieldId.Nom}, m_prj.Param.Score1, m_prj.Param.Score2, m_prj.Param.PerfIndex, Nothing)
        Dim v As DblView = OuvrirVue(New DblDedouReportsViewDescr(f))
        Dim recflt As DblDedupRecFilterCtl = v.Controls.Find("recflt", True).OfType(Of DblDedupRecFilterCtl)().Single()
        Assert.That(recflt.DblEnableGroups, [Is].False)
        Assert.That(recflt.DblValue, [Is].EqualTo(DblDedupRecFilter.FichierDdbl).Or.EqualTo(DblDedupRecFilter.FichierDoublons))
        Dim cible As String = Path.Combine(m_dir, "grand.xls")
        Fsel(v).FsCurrentFile = cible
        Tous(Of Button)(v).Single(Function(b) b.Text = "&Exporter les résultats").PerformClick()
        m_file.Attendre(Function() m_dialogues.Count > 0, 60)
        Assert.That(m_dialogues.Single(), Does.Contain("50001"))
        Assert.That(v.DblTraitementEnCours, [Is].False)
    End Sub

#End Region

End Class

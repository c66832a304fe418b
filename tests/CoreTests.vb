''' <summary>
''' The core's own rules (002, 003): edit distance, the comparison settings and the column-name
''' associations.
''' </summary>
<TestFixture>
Public Class CoreTests

    ''' <summary>
    ''' Temporary user directory, created fresh by SetUp for each test; DblController reads its
    ''' config and associations files from here.
    ''' </summary>
    Private m_dir As String

    <SetUp>
    Public Sub CreateUserDir()
        m_dir = DossierTemporaire("prisarex-core-")
    End Sub

    <TearDown>
    Public Sub DeleteUserDir()
        ' The recursive delete also removes whatever files a test wrote into the directory, such
        ' as the config XML or the saved associations.
        Directory.Delete(m_dir, True)
    End Sub

#Region "MyersEditDistance"

    <Test>
    Public Sub MyersDistanceOfCloseNamesIsOneEdit()
        ' With a cap of 0 the full distance comes back: one substitution for dupont/dupond, one
        ' insertion for martin/martine, and none for equal strings.
        Dim d As New MyersEditDistance(False, False)
        Assert.That(d.CalcDistance("dupont", "dupond", 0), [Is].EqualTo(1))
        Assert.That(d.CalcDistance("martin", "martine", 0), [Is].EqualTo(1))
        Assert.That(d.CalcDistance("martin", "martin", 0), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub MyersDistanceEqualsLevenshteinOnDistantNames()
        Dim myers As New MyersEditDistance(False, False)
        Dim lev As New TLevenshteinDistance(False, False)
        ' These pairs are far apart and of different lengths, some with several words, so both
        ' algorithms do real work; Myers must give exactly the Levenshtein result.
        For Each p As String() In New String()() {
                New String() {"martin", "durand"},
                New String() {"christophe", "kristof"},
                New String() {"bernard", "leroy"},
                New String() {"rue de la paix", "avenue foch"}}
            Assert.That(myers.CalcDistance(p(0), p(1), 0), [Is].EqualTo(lev.CalcDistance(p(0), p(1), 0)), p(0) & " / " & p(1))
        Next
        ' This guard keeps the comparison above from being only between small distances: martin
        ' and durand are more than three edits apart.
        Assert.That(myers.CalcDistance("martin", "durand", 0), [Is].GreaterThan(3))
    End Sub

    <Test>
    Public Sub MyersDistanceOverTheCapIsCapPlusOne()
        Dim d As New MyersEditDistance(False, False)
        ' martin/durand is more than three edits apart, so a cap of 2 answers cap + 1 = 3;
        ' li/martinez differ by 6 in length, also over the cap.
        Assert.That(d.CalcDistance("martin", "durand", 2), [Is].EqualTo(3))
        ' A length difference larger than the cap answers without computing.
        Assert.That(d.CalcDistance("li", "martinez", 2), [Is].EqualTo(3))
    End Sub

    <Test>
    Public Sub MyersDistanceIgnoresCaseAndWhitespaceWhenAsked()
        Dim d As New MyersEditDistance(True, True)
        ' Case and the space are both ignored here, so "Jean Pierre" and "JEANPIERRE" compare
        ' equal; the strict instance sees both differences.
        Assert.That(d.CalcDistance("Jean Pierre", "JEANPIERRE", 0), [Is].EqualTo(0))
        Dim strict As New MyersEditDistance(False, False)
        Assert.That(strict.CalcDistance("Jean Pierre", "JEANPIERRE", 0), [Is].GreaterThan(0))
    End Sub

    <Test>
    Public Sub MyersDistanceOfLongTextsFallsBackToLevenshtein()
        Dim a As String = "12 boulevard du general de gaulle batiment b"
        Dim b As String = "12 bd du general de gaule bat b"
        ' This makes sure a is longer than 32 characters, so the long-text path runs; its answer
        ' must then match Levenshtein exactly.
        Assert.That(a.Length, [Is].GreaterThan(32))
        Assert.That(New MyersEditDistance(False, False).CalcDistance(a, b, 0),
                    [Is].EqualTo(New TLevenshteinDistance(False, False).CalcDistance(a, b, 0)))
    End Sub

#End Region

#Region "DblComparerConfig"

    <Test>
    Public Sub ComparerConfigLoadsItsEmbeddedSettings()
        ' m_dir holds no DblComparerConfig.xml, so the settings come from those embedded in the
        ' assembly, which define a single config.
        Dim cfg As New DblComparerConfig(New DblController(m_dir))
        Assert.That(cfg.ConfigCount, [Is].EqualTo(1))
        Assert.That(cfg.Default, [Is].Not.Null)
        Assert.That(cfg(cfg.Default.Id), [Is].SameAs(cfg.Default))
        ' The fields of the duplicate search carry a weight; the others none.
        For Each f As DblFieldId In New DblFieldId() {DblFieldId.Nom, DblFieldId.Prénom, DblFieldId.Civilité,
                DblFieldId.Adr1, DblFieldId.Adr2, DblFieldId.Adr3, DblFieldId.CodePostal, DblFieldId.Ville, DblFieldId.Email}
            Assert.That(cfg.Default.Weight(f), [Is].GreaterThan(0.0), f.ToString())
        Next
        Assert.That(cfg.Default.Weight(DblFieldId.Pays), [Is].EqualTo(0.0))
        ' The postcode tolerates a distance of one only.
        Assert.That(cfg.Default(DblFieldId.CodePostal).DistMax, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub ScoreFromDistanceFollowsLengthAndCap()
        Dim sec As DblComparerConfig.SecRecord = New DblComparerConfig(New DblController(m_dir)).Default
        ' 100 / 2^(2/8) = 84
        Assert.That(sec.GetScoreFromDist(2, 8, 3), [Is].EqualTo(84))
        ' One edit scores 100 whatever the length, since 1 raised to any power is 1.
        Assert.That(sec.GetScoreFromDist(1, 8, 3), [Is].EqualTo(100))
        ' A distance of 4 is over the cap of 3, so the result is -1, the no-score value.
        Assert.That(sec.GetScoreFromDist(4, 8, 3), [Is].EqualTo(-1))
        ' A distance equal to the whole length scores 0.
        Assert.That(sec.GetScoreFromDist(8, 8, 0), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ComparerConfigOfTheUserDirWins()
        ' The file in the user directory is used instead of the embedded settings. It holds two
        ' configs: strict, with a distance cap of 4 and its own scores table, and large, with only
        ' a bare Nom field.
        File.WriteAllText(Path.Combine(m_dir, "DblComparerConfig.xml"),
            "<Prisarex>" &
            "<Config id='strict' dmax='4'><Field id='Nom' w='2' dmax='1'/>" &
            "<ScoresTable><Scores dmax='3'>0.5, 0.2</Scores><Scores dmax='6'>0.8, 0.6, 0.4</Scores></ScoresTable></Config>" &
            "<Config id='large'><Field id='Nom'/></Config>" &
            "</Prisarex>")
        Dim cfg As New DblComparerConfig(New DblController(m_dir))
        ' ConfigIds come back sorted, not in file order.
        Assert.That(cfg.ConfigIds, [Is].EqualTo(New String() {"large", "strict"}))
        ' The default is the first id in sort order; ids match without case.
        Assert.That(cfg.Default.Id, [Is].EqualTo("large"))
        ' A Nom field without a w attribute weighs 1.
        Assert.That(cfg.Default.Weight(DblFieldId.Nom), [Is].EqualTo(1.0))
        Dim sec As DblComparerConfig.SecRecord = cfg("STRICT")
        Assert.That(sec.DistMax, [Is].EqualTo(4))
        Assert.That(sec.Weight(DblFieldId.Nom), [Is].EqualTo(2.0))
        ' Rows by length (a missing row takes the one below), columns by distance - 1.
        Assert.That(sec.GetScoreFromDist(2, 6, 0), [Is].EqualTo(60))
        ' There is no row for length 4, so the dmax='3' row below it is used; its first value 0.5
        ' gives 50.
        Assert.That(sec.GetScoreFromDist(1, 4, 0), [Is].EqualTo(50))
        ' Length 20 falls back to the dmax='6' row, the largest one below it; 0.8 gives 80.
        Assert.That(sec.GetScoreFromDist(1, 20, 0), [Is].EqualTo(80))
        ' Distance 3 needs a third column, which the dmax='3' row lacks, and the score is 0.
        Assert.That(sec.GetScoreFromDist(3, 4, 0), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub ComparerConfigWithoutConfigElementFails()
        ' A user file is read even when it has no Config element, and the constructor then throws.
        File.WriteAllText(Path.Combine(m_dir, "DblComparerConfig.xml"), "<Prisarex/>")
        Assert.Catch(Of Exception)(Sub()
                                       Dim c As New DblComparerConfig(New DblController(m_dir))
                                   End Sub)
    End Sub

#End Region

#Region "DblFieldMapper"

    <Test>
    Public Sub MapperRecognisesUsualColumnNames()
        ' With no associations file in m_dir, names are matched by the built-in patterns
        ' regardless of case; nom2 and Téléphone match none and give Undefined.
        Dim m As DblFieldMapper = New DblController(m_dir).FieldMapper
        Assert.That(m.GetAssociatedField("NOM"), [Is].EqualTo(DblFieldId.Nom))
        Assert.That(m.GetAssociatedField("Prénom"), [Is].EqualTo(DblFieldId.Prénom))
        Assert.That(m.GetAssociatedField("Code postal"), [Is].EqualTo(DblFieldId.CodePostal))
        Assert.That(m.GetAssociatedField("adresse"), [Is].EqualTo(DblFieldId.Adr1))
        Assert.That(m.GetAssociatedField("Adresse 2"), [Is].EqualTo(DblFieldId.Adr2))
        Assert.That(m.GetAssociatedField("commune"), [Is].EqualTo(DblFieldId.Ville))
        Assert.That(m.GetAssociatedField("nom2"), [Is].EqualTo(DblFieldId.Undefined))
        Assert.That(m.GetAssociatedField("Téléphone"), [Is].EqualTo(DblFieldId.Undefined))
    End Sub

    <Test>
    Public Sub MapperAssociationsFileWinsOverPatterns()
        ' Each association names a column and a field. Field ids may be aliases such as adr3 or
        ' Adresse1, while an unknown one such as Inconnu yields Undefined.
        File.WriteAllText(Path.Combine(m_dir, DblController.MappingsFileName),
            "<Associations>" &
            "<Field id='NOM_CLIENT' field='Nom'/>" &
            "<Field id='commune' field='adr3'/>" &
            "<Field id='rue' field='Adresse1'/>" &
            "<Field id='divers' field='Inconnu'/>" &
            "</Associations>")
        Dim m As DblFieldMapper = New DblController(m_dir).FieldMapper
        Assert.That(m.GetAssociatedField("nom_client"), [Is].EqualTo(DblFieldId.Nom))
        ' commune maps to Ville by pattern in the test above, yet the file's adr3 wins here, and
        ' column names match without case.
        Assert.That(m.GetAssociatedField("Commune"), [Is].EqualTo(DblFieldId.Adr3))
        Assert.That(m.GetAssociatedField("rue"), [Is].EqualTo(DblFieldId.Adr1))
        Assert.That(m.GetAssociatedField("divers"), [Is].EqualTo(DblFieldId.Undefined))
    End Sub

    <Test>
    Public Sub MapperSavedAssociationsReadBack()
        Dim m As DblFieldMapper = New DblController(m_dir).FieldMapper
        Dim d As New Dictionary(Of String, DblFieldId)
        d("Client") = DblFieldId.Nom
        d("Lieu") = DblFieldId.Ville
        d("Ligne 1") = DblFieldId.Adr1
        ' AssociateFields adds the pairs and Save writes them to the user directory; a new
        ' controller's mapper reads them back, and its lookups ignore case.
        m.AssociateFields(d)
        m.Save()
        Dim m2 As DblFieldMapper = New DblController(m_dir).FieldMapper
        Assert.That(m2.GetAssociatedField("client"), [Is].EqualTo(DblFieldId.Nom))
        Assert.That(m2.GetAssociatedField("lieu"), [Is].EqualTo(DblFieldId.Ville))
        Assert.That(m2.GetAssociatedField("ligne 1"), [Is].EqualTo(DblFieldId.Adr1))
    End Sub

#End Region

End Class

''' <summary>
''' The core on a project database, through trig's Jet connection (the stand-in engine behind it
''' here): opening a project (structure and version check, projects history), deleting a file's
''' tables, normalisation and comparison of names.
''' </summary>
<TestFixture>
Public Class CoreDbTests

    Private m_dir As String
    Private m_path As String
    ''' <summary>
    ''' This is the controller under test, on m_dir. One test replaces it, and TearDown disposes
    ''' whichever instance is current.
    ''' </summary>
    Private m_ctrl As DblController

    ''' <summary>
    ''' Field layout stored in dbl_files.f_struct for both files: four text fields at ordinals 0 to
    ''' 3, each tied to a DblFieldId. It uses double quotes only, so it can sit inside the
    ''' single-quoted SQL literal below.
    ''' </summary>
    Private Const FileStruct As String =
        "<Fields>" &
        "<Field ordinal=""0"" name=""NOM"" text=""Nom"" fieldId=""Nom"" type=""Text"" length=""50""/>" &
        "<Field ordinal=""1"" name=""PRENOM"" text=""Prénom"" fieldId=""Prénom"" type=""Text"" length=""50""/>" &
        "<Field ordinal=""2"" name=""VILLE"" text=""Ville"" fieldId=""Ville"" type=""Text"" length=""50""/>" &
        "<Field ordinal=""3"" name=""CP"" text=""Code postal"" fieldId=""CodePostal"" type=""Text"" length=""10""/>" &
        "</Fields>"

    <SetUp>
    Public Sub CreateUserDir()
        m_dir = DossierTemporaire("prisarex-coredb-")
        m_path = Path.Combine(m_dir, "essai.dbl")
        m_ctrl = New DblController(m_dir)
    End Sub

    <TearDown>
    Public Sub DeleteUserDir()
        m_ctrl.Dispose()
        Directory.Delete(m_dir, True)
    End Sub

    ''' <summary>
    ''' A project database as the template gives it (tables dbl, dbl_files, dbl_log and the version
    ''' row), plus, with files, file 1 (three records, its duplicates table) and file 10.
    ''' </summary>
    Private Sub CreateProjectDb(ByVal version As Integer, ByVal logData As Boolean, ByVal files As Boolean)
        ' version goes into the (0, 'version') row that opening checks. logData False leaves
        ' dbl_log without its l_data column, a structure that opening rejects.
        Dim sql As New List(Of String) From {
            "create table [dbl] ([file_id] int not null, [key] varchar(200) not null, [updated_on] datetime null, [updated_by] varchar(50) null, [value] varchar(255) null, constraint [dbl_pk] primary key ([file_id],[key]))",
            "create table [dbl_files] (id identity not null, [created_on] datetime not null, [created_by] varchar(50) null, [f_name] varchar(100) not null, [f_source] varchar(255) null, [f_table] varchar(50) not null, [f_records] int null, [f_struct] memo null, [f_ddbl_date] datetime null, [f_ddbl_sc1] int null, [f_ddbl_sc2] int null, [f_dedup_date] datetime null, [f_dedup_sc1] int null, [f_dedup_sc2] int null, [f_dedup_ref] int null, constraint [dbl_files_pk] primary key ([id]))",
            "create table [dbl_log] (id identity not null, [created_on] datetime null, [created_by] varchar(50) null, [l_event] int not null, [l_text] varchar(255) null" & If(logData, ", [l_data] memo null", "") & ", constraint [dbl_log_pk] primary key ([id]))",
            String.Format("insert into [dbl] ([file_id],[key],[value]) values (0,'version','{0}')", version)}
        If files Then
            ' dbl_f1 is a prefix of dbl_f10, so file 10 shows whether deleting file 1 touches only
            ' its own tables.
            For Each t As String In New String() {"dbl_f1", "dbl_f10"}
                ' Each file table has one varchar column per field of FileStruct, the same set
                ' again with an i suffix, and columns for update tracking.
                sql.Add("create table [" & t & "] (id identity not null, [c1] varchar(50) null, [c2] varchar(50) null, [c3] varchar(50) null, [c4] varchar(10) null, [c1i] varchar(50) null, [c2i] varchar(50) null, [c3i] varchar(50) null, [c4i] varchar(10) null, [updated_on] datetime null, [in_fields] int null, [uc_fields] int null, [uc_date] datetime null, constraint [" & t & "_pk] primary key ([id]))")
            Next
            ' Only file 1 gets a duplicates table, dbl_f1_dbl, which its deletion must also drop.
            sql.Add("create table [dbl_f1_dbl] ([id] int not null, [rstate] int not null, [rtype] int not null, [id_ref] int not null, constraint [dbl_f1_dbl_pk] primary key ([id]))")
            ' f_records 3 matches the three rows inserted below; file 10 records none.
            sql.Add("insert into [dbl_files] ([id],[created_on],[f_name],[f_table],[f_records],[f_struct]) values (1, #01/15/2026 10:00:00#, 'clients', 'dbl_f1', 3, '" & FileStruct & "')")
            sql.Add("insert into [dbl_files] ([id],[created_on],[f_name],[f_table],[f_records],[f_struct]) values (10, #01/16/2026 10:00:00#, 'prospects', 'dbl_f10', 0, '" & FileStruct & "')")
            ' Records 1 and 2 differ by one letter, on the name only; record 3 differs on every
            ' field.
            sql.Add("insert into [dbl_f1] ([c1],[c2],[c3],[c4]) values ('Dupont', 'Jean', 'Lyon', '69001')")
            sql.Add("insert into [dbl_f1] ([c1],[c2],[c3],[c4]) values ('Dupond', 'Jean', 'Lyon', '69001')")
            sql.Add("insert into [dbl_f1] ([c1],[c2],[c3],[c4]) values ('Martin', 'Sophie', 'Paris', '75011')")
        End If
        ' This writes the empty file the Jet connection opens. The statements then run in list
        ' order, so tables exist before the rows that fill them.
        File.Create(m_path).Close()
        Dim cn As TDbConnection = TDbOleDbJetConnection.OpenOleDbJetConnection(m_path, False)
        Try
            For Each s As String In sql
                cn.ExecuteNonQuery(s)
            Next
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Function OpenProject() As DblProjet
        Return m_ctrl.OpenProject(m_path)
    End Function

    <Test>
    Public Sub OpeningAProjectPutsItFirstInTheHistory()
        CreateProjectDb(16, True, False)
        Dim changes As Integer = 0
        ' This counts ProjectsHistoryChanged events; one open must raise exactly one.
        AddHandler m_ctrl.ProjectsHistoryChanged, Sub(s, e) changes += 1
        Dim prj As DblProjet = OpenProject()
        Assert.That(prj, [Is].Not.Null)
        Assert.That(m_ctrl.Projet, [Is].SameAs(prj))
        Assert.That(changes, [Is].EqualTo(1))
        Assert.That(m_ctrl.MruProjects, [Is].EqualTo(New String() {m_path}))
        ' The history is kept in the user directory, once per project.
        Assert.That(New DblController(m_dir).MruProjects, [Is].EqualTo(New String() {m_path}))
        m_ctrl.Dispose()
        ' A fresh controller on the same directory, created after the dispose, opens the same
        ' project again; the history still lists it once, not twice.
        m_ctrl = New DblController(m_dir)
        OpenProject()
        Assert.That(m_ctrl.MruProjects, [Is].EqualTo(New String() {m_path}))
    End Sub

    <Test>
    Public Sub OpeningADatabaseWithAMissingColumnFails()
        CreateProjectDb(16, False, False)
        ' The missing l_data column makes the open throw DblDbStructException, and nothing is left
        ' behind: no current project and no history entry.
        Dim ex = Assert.Throws(Of DblDbStructException)(Sub() OpenProject())
        Assert.That(m_ctrl.Projet, [Is].Null)
        Assert.That(m_ctrl.MruProjects, [Is].Empty)
    End Sub

    <Test>
    Public Sub OpeningADatabaseOfAnotherVersionFails()
        ' Version 17, against the 16 every other test writes, makes the open fail with the version
        ' message.
        CreateProjectDb(17, True, False)
        Dim ex = Assert.Catch(Of Exception)(Sub() OpenProject())
        Assert.That(ex.Message, Does.Contain("Version de base incorrecte"))
        Assert.That(m_ctrl.Projet, [Is].Null)
    End Sub

    <Test>
    Public Sub DeletingFileOneDropsOnlyItsOwnTables()
        CreateProjectDb(16, True, True)
        Dim prj As DblProjet = OpenProject()
        ' Both files listed in dbl_files are loaded.
        Assert.That(prj.Fichiers.Count, [Is].EqualTo(2))
        ' Deleting file 1 drops dbl_f1 and dbl_f1_dbl and removes the file from the project, while
        ' file 10 and its table stay.
        prj.SupprimerFichier(prj.Fichier(1))
        Assert.That(prj.VerifierTableExiste("dbl_f1"), [Is].False)
        Assert.That(prj.VerifierTableExiste("dbl_f1_dbl"), [Is].False)
        Assert.That(prj.VerifierTableExiste("dbl_f10"), [Is].True)
        Assert.That(prj.Fichier(1), [Is].Null)
        Assert.That(prj.Fichier(10), [Is].Not.Null)
    End Sub

    <Test>
    Public Sub NormalizerLowersAndDropsAccentsAndSeparators()
        CreateProjectDb(16, True, False)
        Dim n As New DblNormalizer(OpenProject(), True)
        ' Text is lowered and its accents removed. Hyphens, commas, semicolons, periods and
        ' slashes become single spaces, runs of spaces collapse and the ends are trimmed; the
        ' apostrophe is kept.
        Assert.That(n.NormalizeText("  Jean-Pierre, "), [Is].EqualTo("jean pierre"))
        Assert.That(n.NormalizeText("Rue de l'Église; Bât. C"), [Is].EqualTo("rue de l'eglise bat c"))
        Assert.That(n.NormalizeText("Saint-Étienne / Loire"), [Is].EqualTo("saint etienne loire"))
    End Sub

    <Test>
    Public Sub NormalizerTokensAbbreviateAndSetAsideSmallWords()
        CreateProjectDb(16, True, False)
        Dim prj As DblProjet = OpenProject()
        Dim tk() As String = Nothing, excl() As String = Nothing
        Dim n As New DblNormalizer(prj, True)
        ' With removal on, boulevard becomes the token bvd and des is set aside in excl.
        n.Tokenize("12 boulevard des lilas", tk, excl)
        Assert.That(tk, [Is].EqualTo(New String() {"12", "bvd", "lilas"}))
        Assert.That(excl, [Is].EqualTo(New String() {"des"}))
        ' Here bd is not turned into bvd but set aside with the small words, so the two spellings
        ' give different tokens.
        n.Tokenize("12 bd des lilas", tk, excl)
        Assert.That(tk, [Is].EqualTo(New String() {"12", "lilas"}))
        Assert.That(excl, [Is].EqualTo(New String() {"bd", "des"}))
        ' Without removal every word stays a token, the known ones abbreviated.
        n = New DblNormalizer(prj, False)
        n.Tokenize("12 avenue de la gare", tk, excl)
        Assert.That(tk, [Is].EqualTo(New String() {"12", "ave", "de", "la", "gare"}))
        Assert.That(excl, [Is].Null)
    End Sub

    <Test>
    Public Sub ComparerScoresCloseNamesHighAndDistantNamesOut()
        CreateProjectDb(16, True, True)
        Dim prj As DblProjet = OpenProject()
        Dim f As DblDatafile = prj.Fichier(1)
        ' This is the default comparer config, the embedded one since m_dir has no config file.
        ' nom is file 1's Nom field, whose settings drive the scores below.
        Dim cmp As New DblComparer(prj, New DblComparerConfig(m_ctrl).Default)
        Dim nom As DblField = f(DblFieldId.Nom)
        Dim r As DblComparerResults
        r = cmp.Compare(cmp.GetString("DUPONT", True), cmp.GetString("Dupont", True), nom)
        ' Case alone does not count: DUPONT and Dupont score 100.
        Assert.That(r.score, [Is].EqualTo(100.0))
        r = cmp.Compare(cmp.GetString("Dupont", True), cmp.GetString("Dupônt", True), nom)
        ' An accent difference costs a single point, giving 99, less than a letter edit costs.
        Assert.That(r.score, [Is].EqualTo(99.0))
        ' One edit: 100 / 1^(1/6), times 0.9.
        r = cmp.Compare(cmp.GetString("Dupont", True), cmp.GetString("Dupond", True), nom)
        Assert.That(r.distance, [Is].EqualTo(1))
        Assert.That(r.score, [Is].EqualTo(90.0))
        ' Two edits on eight letters: 100 / 2^(2/8) = 84, times 0.9.
        r = cmp.Compare(cmp.GetString("Lefebvre", True), cmp.GetString("Lefevbre", True), nom)
        Assert.That(r.distance, [Is].EqualTo(2))
        Assert.That(r.score, [Is].EqualTo(84 * 0.9).Within(0.001))
        ' Past the field's largest distance (3 for Nom) the name does not score at all.
        r = cmp.Compare(cmp.GetString("Martin", True), cmp.GetString("Durand", True), nom)
        Assert.That(r.score, [Is].EqualTo(-1.0))
        ' A name contained in the other scores 90.
        r = cmp.Compare(cmp.GetString("Martin", True), cmp.GetString("Martinez", True), nom)
        ' Martinez is two edits from Martin, but containment gives 90 rather than the score from
        ' the edit distance.
        Assert.That(r.score, [Is].EqualTo(90.0))
    End Sub

    <Test>
    Public Sub MatcherOfTheControllerScoresRecords()
        CreateProjectDb(16, True, True)
        Dim prj As DblProjet = OpenProject()
        Dim p As New DblMatcherParameters
        p.File1 = prj.Fichier(1)
        ' The parameters name only File1, and the matcher compares records read from that file's
        ' table.
        Dim m As DblMatcherBase = m_ctrl.CreateMatcher(p)
        Dim r1 As TDataRecord = prj.Cn.ExecuteRecord("select * from dbl_f1 where id=1")
        Dim r2 As TDataRecord = prj.Cn.ExecuteRecord("select * from dbl_f1 where id=2")
        Dim r3 As TDataRecord = prj.Cn.ExecuteRecord("select * from dbl_f1 where id=3")
        ' Same first name, town and postcode, one letter apart on the name: the name's 90 is the
        ' lowest.
        Assert.That(m.CompareRecords(r1, r2), [Is].EqualTo(90))
        ' Record 3 shares no field value with record 1, and the whole comparison gives 0.
        Assert.That(m.CompareRecords(r1, r3), [Is].EqualTo(0))
    End Sub

End Class

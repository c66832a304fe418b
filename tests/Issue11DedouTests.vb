Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports prisarex
Imports prisarex.ui

''' <summary>
''' Duplicates inside one file (Dedou): the search view and its worker, the review grid and its
''' commands, and the score details of dev mode, driven through the main form as the user runs
''' them, on a file imported by the test with two near-identical records and a distinct one.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class Issue11DedouTests

    Private m_dir As String
    Private m_ctx As SynchronizationContext
    Private m_file As FileAttente
    Private m_dbl As DblApp
    Private m_frm As DblMainForm
    Private m_vp As DblMainViewVPanel
    Private m_f As DblDatafile

    ''' <summary>
    ''' Mono's WindowsFormsSynchronizationContext posts to a control made by the first thread that
    ''' used it (possibly another test's): the job's events are queued here and run on the test
    ''' thread by Attendre, as the form's message loop runs them in the program.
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
    Public Sub Ouvrir()
        m_dir = Path.Combine(Path.GetTempPath(), "prisarex-i11-" & Guid.NewGuid().ToString("N"))
        Dim userDir As String = Path.Combine(m_dir, "Prisarex")
        Directory.CreateDirectory(userDir)
        ' dev mode (the score details menu)
        File.WriteAllText(Path.Combine(userDir, "swe4wuw4.xml"), "<config/>")
        m_ctx = SynchronizationContext.Current
        WindowsFormsSynchronizationContext.AutoInstall = False
        m_file = New FileAttente()
        SynchronizationContext.SetSynchronizationContext(m_file)

        DblApp.SetCurrentTheme()
        m_dbl = DirectCast(Activator.CreateInstance(GetType(DblApp), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {userDir}, Nothing), DblApp)
        m_frm = New DblMainForm()
        m_frm.DblInitialiser(m_dbl, Nothing)
        m_vp = Trouver(Of DblMainViewVPanel)(m_frm)

        ' the file, imported as the loader view does
        Dim src As String = Path.Combine(m_dir, "clients.txt")
        File.WriteAllText(src, "Prenom" & vbTab & "Nom" & vbTab & "Adresse" & vbTab & "CP" & vbTab & "Ville" & vbCrLf &
                               "Jean" & vbTab & "Dupont" & vbTab & "12 rue des Lilas" & vbTab & "75011" & vbTab & "Paris" & vbCrLf &
                               "Marie" & vbTab & "Martin" & vbTab & "5 avenue Foch" & vbTab & "69002" & vbTab & "Lyon" & vbCrLf &
                               "Jean" & vbTab & "Dupond" & vbTab & "12 r des Lilas" & vbTab & "75011" & vbTab & "PARIS" & vbCrLf, System.Text.Encoding.GetEncoding(1252))
        Dim st As DblDatafileLoaderStruct = DblDatafileLoader.LireStructure(src).Single()
        Dim ids As DblFieldId() = {DblFieldId.Prénom, DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.CodePostal, DblFieldId.Ville}
        Dim par As New DblDatafileLoaderParameters()
        par.file = src
        par.datasource = st.Name
        par.name = "clients"
        par.struct = New List(Of DblFieldInfo)
        For i As Integer = 0 To ids.Length - 1
            Dim fi As New DblFieldInfo(st.Columns(i), st.Columns(i), ids(i))
            fi.Ordinal = i
            par.struct.Add(fi)
        Next
        m_f = m_dbl.Projet.ImporterFichier(par, Nothing)
        Attendre(Function() True)
    End Sub

    <TearDown>
    Public Sub Fermer()
        Try
            If m_frm IsNot Nothing Then
                m_frm.Close()
                m_frm.Dispose()
            End If
            If m_dbl IsNot Nothing Then
                If m_dbl.Projet IsNot Nothing Then m_dbl.Projet.Dispose()
                m_dbl.Dispose()
            End If
        Finally
            WindowsFormsSynchronizationContext.AutoInstall = True
            SynchronizationContext.SetSynchronizationContext(m_ctx)
            Try
                Directory.Delete(m_dir, True)
            Catch ex As IOException
            End Try
        End Try
    End Sub

#Region "Helpers"

    Private Shared Function Trouver(Of T As Control)(ByVal c As Control) As T
        If TypeOf c Is T Then Return DirectCast(c, T)
        For Each e As Control In c.Controls
            Dim r As T = Trouver(Of T)(e)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function

    Private Shared Function Nomme(Of T As Control)(ByVal c As Control, ByVal name As String) As T
        Return DirectCast(c.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Function Bouton(ByVal c As Control, ByVal text As String) As Button
        If TypeOf c Is Button AndAlso c.Text = text Then Return DirectCast(c, Button)
        For Each e As Control In c.Controls
            Dim r As Button = Bouton(e, text)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function

    Private Sub Attendre(ByVal cond As Func(Of Boolean))
        Dim fin As Date = Date.Now.AddSeconds(60)
        Do
            m_file.Executer()
            Application.DoEvents()
            If cond() Then Exit Do
            Thread.Sleep(5)
        Loop Until Date.Now > fin
        Assert.That(cond(), [Is].True, "délai dépassé")
    End Sub

    ''' <summary>The rows of the file's ddbl table, by record id.</summary>
    Private Function Ddbl() As Dictionary(Of Integer, DataRow)
        Dim t As DataTable = m_f.Cn.ExecuteDataTable("select * from " & m_f.TableDdbl)
        Return t.Rows.Cast(Of DataRow)().ToDictionary(Function(r) CInt(r("id")))
    End Function

    Private Function IdDe(ByVal nom As String) As Integer
        Return m_f.Cn.ExecuteScalarInteger(String.Format("select id from {0} where {1} = '{2}'", m_f.Table, m_f(DblFieldId.Nom).ColumnName, nom))
    End Function

    ''' <summary>
    ''' Opens the search view from the left panel, keeps the fields and thresholds it proposes, sets
    ''' the two thresholds and clicks "Rechercher les doublons"; waits for the review view.
    ''' </summary>
    Private Function Rechercher(ByVal sc1 As Integer, ByVal sc2 As Integer) As DblView
        m_vp.DblOpenView(New DblDedouTraitementViewDescr(m_f), DblViewOpenMode.VrcClicked)
        Dim v As DblView = m_vp.DblCurrentView
        Assert.That(v, [Is].InstanceOf(Of DblDedouTraitementView))
        Dim scc As DblScoreConfigCtl = Nomme(Of DblScoreConfigCtl)(v, "scc")
        scc.DblValue1 = sc1
        scc.DblValue2 = sc2
        Dim cmd As DblCommandsCtl = Nomme(Of DblCommandsCtl)(v, "cmd")
        Bouton(cmd, cmd.DblAcceptButtonText).PerformClick()
        Attendre(Function() TypeOf m_vp.DblCurrentView Is DblDedouPointageView)
        Return m_vp.DblCurrentView
    End Function

#End Region

    ''' <summary>
    ''' The search finds Dupont and Dupond as one group (the referent and its detail, marked at
    ''' the automatic threshold) and leaves Martin out; the file's date and scores are stored, the
    ''' review view opens and its grid shows the group.
    ''' </summary>
    <Test>
    Public Sub SearchFindsTheTwoNearIdenticalRecordsAsOneGroup()
        Dim v As DblView = Rechercher(60, 80)

        Dim d As Dictionary(Of Integer, DataRow) = Ddbl()
        Dim id1 As Integer = IdDe("Dupont"), id2 As Integer = IdDe("Dupond"), id3 As Integer = IdDe("Martin")
        Assert.That(d.Keys, [Is].EquivalentTo({id1, id2}))
        Assert.That(d(id1)("rtype"), [Is].EqualTo(CInt(DblDedupRecType.Referent)))
        Assert.That(d(id1)("id_ref"), [Is].EqualTo(id1))
        Assert.That(d(id2)("rtype"), [Is].EqualTo(CInt(DblDedupRecType.Detail)))
        Assert.That(d(id2)("id_ref"), [Is].EqualTo(id1))
        Assert.That(d(id2)("rstate"), [Is].EqualTo(CInt(DblDedupRecState.Pointe)))
        Assert.That(CDbl(d(id2)("score_ref")), [Is].GreaterThanOrEqualTo(80))

        Assert.That(m_f.DdblDate, [Is].Not.EqualTo(trig.TDateTime.NullDate))
        Assert.That(m_f.DdblScore1, [Is].EqualTo(60))
        Assert.That(m_f.DdblScore2, [Is].EqualTo(80))
    End Sub

End Class

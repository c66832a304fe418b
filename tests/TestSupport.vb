''' <summary>
''' Mono's WindowsFormsSynchronizationContext posts to one control made by the first thread that
''' used it, which under NUnit may be another test's thread. Here the job's events (progress,
''' completion) are queued instead and run on the test thread by Attendre, as the form's message
''' loop runs them in the program.
''' </summary>
Friend Class FileAttente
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

    ''' <summary>
    ''' Runs the queued events and the message loop until the condition holds, at most the given
    ''' seconds. With executerDAbord, they run once even when the condition already holds.
    ''' </summary>
    Public Sub Attendre(ByVal cond As Func(Of Boolean), ByVal secondes As Integer, Optional ByVal executerDAbord As Boolean = False)
        Dim fin As Date = Date.Now.AddSeconds(secondes)
        If executerDAbord Then
            Do
                Executer()
                Application.DoEvents()
                If cond() Then Exit Do
                Thread.Sleep(5)
            Loop Until Date.Now > fin
        Else
            Do Until cond() OrElse Date.Now > fin
                Executer()
                Application.DoEvents()
                Thread.Sleep(5)
            Loop
        End If
        Assert.That(cond(), [Is].True, "délai dépassé")
    End Sub
End Class

''' <summary>The helpers the test fixtures share.</summary>
Friend Module TestSupport

    ''' <summary>A new folder of its own in the temporary folder, its name starting with prefixe.</summary>
    Friend Function DossierTemporaire(ByVal prefixe As String) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), prefixe & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Deletes the folder; a file still held open leaves it there.</summary>
    Friend Sub SupprimerDossier(ByVal d As String)
        Try
            Directory.Delete(d, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>Puts a <see cref="FileAttente"/> in place of the thread's sync context.</summary>
    Friend Function InstallerFileAttente() As FileAttente
        WindowsFormsSynchronizationContext.AutoInstall = False
        Dim q As New FileAttente()
        SynchronizationContext.SetSynchronizationContext(q)
        Return q
    End Function

    ''' <summary>Gives the thread back the sync context it had before InstallerFileAttente.</summary>
    Friend Sub RetirerFileAttente(ByVal ctx As SynchronizationContext)
        WindowsFormsSynchronizationContext.AutoInstall = True
        SynchronizationContext.SetSynchronizationContext(ctx)
    End Sub

    ''' <summary>The application with its user folder in userDir.</summary>
    Friend Function AppDansDossier(ByVal userDir As String) As DblApp
        Return DirectCast(Activator.CreateInstance(GetType(DblApp), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {userDir}, Nothing), DblApp)
    End Function

    ''' <summary>Disposes the application and its current project.</summary>
    Friend Sub LibererApp(ByVal dbl As DblApp)
        If dbl IsNot Nothing Then
            If dbl.Projet IsNot Nothing Then dbl.Projet.Dispose()
            dbl.Dispose()
        End If
    End Sub

    ''' <summary>Closes and disposes the form.</summary>
    Friend Sub FermerFenetre(ByVal frm As Form)
        If frm IsNot Nothing Then
            frm.Close()
            frm.Dispose()
        End If
    End Sub

    ''' <summary>A string of the program's resources.</summary>
    Friend Function Ressource(ByVal key As String) As String
        Return New Resources.ResourceManager("prisarex.Resources", GetType(DblApp).Assembly).GetString(key)
    End Function

    ''' <summary>The texts of the control and its children, the empty ones too with videsAussi.</summary>
    Friend Function Textes(ByVal c As Control, Optional ByVal videsAussi As Boolean = False) As List(Of String)
        Dim l As New List(Of String)
        If videsAussi OrElse Not String.IsNullOrEmpty(c.Text) Then l.Add(c.Text)
        For Each e As Control In c.Controls
            l.AddRange(Textes(e, videsAussi))
        Next
        Return l
    End Function

    ''' <summary>The control and its children of type T, the parents before their children.</summary>
    Friend Function Tous(Of T As Control)(ByVal c As Control) As List(Of T)
        Dim l As New List(Of T)
        If TypeOf c Is T Then l.Add(DirectCast(c, T))
        For Each e As Control In c.Controls
            l.AddRange(Tous(Of T)(e))
        Next
        Return l
    End Function

    ''' <summary>The first of the control and its children of type T, Nothing if none.</summary>
    Friend Function Trouver(Of T As Control)(ByVal c As Control) As T
        Return Tous(Of T)(c).FirstOrDefault()
    End Function

    ''' <summary>The one child of the control of the given name.</summary>
    Friend Function Trouver(Of T As Control)(ByVal c As Control, ByVal nom As String) As T
        Return DirectCast(c.Controls.Find(nom, True).Single(), T)
    End Function

    ''' <summary>A field of the object, declared by its type or one of its base types.</summary>
    Friend Function Champ(ByVal o As Object, ByVal nom As String) As Object
        Dim ty As Type = o.GetType()
        Do
            Dim f As FieldInfo = ty.GetField(nom, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f.GetValue(o)
            ty = ty.BaseType
        Loop While ty IsNot Nothing
        Throw New MissingFieldException(o.GetType().Name, nom)
    End Function

    Friend Function Champ(Of T)(ByVal o As Object, ByVal nom As String) As T
        Return DirectCast(Champ(o, nom), T)
    End Function

    ''' <summary>
    ''' Every intervalle ms, traiter is given each modal form open (a dialog would wait for a user).
    ''' The timer is started; the caller stops and disposes it.
    ''' </summary>
    Friend Function MinuterieDialogues(ByVal intervalle As Integer, ByVal traiter As Action(Of Form)) As System.Windows.Forms.Timer
        Dim t As New System.Windows.Forms.Timer()
        t.Interval = intervalle
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                   traiter(f)
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Writes a tab-separated text file (code page 1252): the heading line, then the rows.</summary>
    Friend Sub EcrireFichierTexte(ByVal src As String, ByVal entete As String, ByVal lignes As String())
        File.WriteAllText(src, entete & vbCrLf & String.Join(vbCrLf, lignes) & vbCrLf, System.Text.Encoding.GetEncoding(1252))
    End Sub

    ''' <summary>
    ''' The loader's parameters for the one source of the text file src, named nom, its columns
    ''' given the fields ids in order.
    ''' </summary>
    Friend Function ParametresImport(ByVal src As String, ByVal nom As String, ByVal ids As DblFieldId()) As DblDatafileLoaderParameters
        Dim st As DblDatafileLoaderStruct = DblDatafileLoader.LireStructure(src).Single()
        Dim par As New DblDatafileLoaderParameters()
        par.file = src
        par.datasource = st.Name
        par.name = nom
        par.struct = New List(Of DblFieldInfo)
        For i As Integer = 0 To ids.Length - 1
            Dim fi As New DblFieldInfo(st.Columns(i), st.Columns(i), ids(i))
            fi.Ordinal = i
            par.struct.Add(fi)
        Next
        Return par
    End Function

    ''' <summary>
    ''' Opens the project in a new main form as Main does; the project is the application's current one.
    ''' </summary>
    Friend Function OuvrirFenetrePrincipale(ByVal dbl As DblApp, ByVal prjPath As String) As DblMainForm
        Dim frm As New DblMainForm()
        Assert.That(frm.DblInitialiser(dbl, prjPath), [Is].True)
        Application.DoEvents()
        Assert.That(dbl.Projet.Path, [Is].EqualTo(prjPath))
        Return frm
    End Function

End Module

Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports prisarex
Imports prisarex.ui

''' <summary>
''' Licence activation, EULA, updates, support reports and the developer menu's themes, driven
''' through the program's own dialogs and forms. The web services are the stand-in
''' (stubs/WebServices.vb) on the port the tests' config names (127.0.0.1:8765).
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class Issue14SupportTests

    Private Const Port As Integer = 8765
    Private m_dir As String
    Private m_web As stubs.WebServicesServer

    <SetUp>
    Public Sub Demarrer()
        m_dir = Path.Combine(Path.GetTempPath(), "prisarex-i14-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_dir)
        DblApp.SetCurrentTheme()
        m_web = stubs.WebServicesServer.Start(Port, Path.Combine(m_dir, "web"))
        ' Mono reads My.Settings from the entry program's config, here the test runner's: the
        ' settings that point the web services at the stand-in are given as the program's config does.
        Reglages()("activationUrl") = String.Format("http://127.0.0.1:{0}/activation/licenses", Port)
        Reglages()("updaterUrl") = String.Format("http://127.0.0.1:{0}/updates", Port)
    End Sub

    ''' <summary>The program's My.Settings.</summary>
    Private Shared Function Reglages() As System.Configuration.ApplicationSettingsBase
        Dim t As Type = GetType(DblApp).Assembly.GetType("prisarex.My.MySettings")
        Return DirectCast(t.GetProperty("Default", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
    End Function

    <TearDown>
    Public Sub Arreter()
        If m_web IsNot Nothing Then m_web.Stop()
        m_web = Nothing
        Directory.Delete(m_dir, True)
    End Sub

#Region "Helpers"

    Private Shared Function Res(ByVal key As String) As String
        Return New Resources.ResourceManager("prisarex.Resources", GetType(DblApp).Assembly).GetString(key)
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal f As Control, ByVal name As String) As T
        Return DirectCast(f.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Function Champ(ByVal o As Object, ByVal name As String) As Object
        Dim t As Type = o.GetType()
        Do While t IsNot Nothing
            Dim fi As FieldInfo = t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If fi IsNot Nothing Then Return fi.GetValue(o)
            t = t.BaseType
        Loop
        Throw New MissingFieldException(o.GetType().Name, name)
    End Function

    ''' <summary>
    ''' Drives the modal dialogs a call opens, as a user would: each tick, an open message box is
    ''' read and closed (its text is kept); otherwise the next step runs once it returns True. After
    ''' 30 s every dialog still open is closed, so a test never hangs.
    ''' </summary>
    Private Class Pilote
        Public ReadOnly Messages As New List(Of String)
        Private ReadOnly m_etapes As New Queue(Of Func(Of Boolean))
        Private ReadOnly m_timer As New System.Windows.Forms.Timer()
        Private ReadOnly m_debut As DateTime = DateTime.Now
        Public Expire As Boolean
        Private m_dansEtape As Boolean

        Public Sub New(ByVal ParamArray etapes As Func(Of Boolean)())
            For Each e In etapes
                m_etapes.Enqueue(e)
            Next
            m_timer.Interval = 150
            AddHandler m_timer.Tick, AddressOf Tick
            m_timer.Start()
        End Sub

        Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
            Dim ouvertes As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
            Dim mb As Form = ouvertes.FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
            If mb IsNot Nothing Then
                Messages.Add(CStr(Champ(mb, "msgbox_text")))
                mb.Close()
                Return
            End If
            If (DateTime.Now - m_debut).TotalSeconds > 30 Then
                Expire = True
                For Each f As Form In ouvertes.Where(Function(x) x.Modal)
                    f.Close()
                Next
                Return
            End If
            ' A step may open a modal box of its own. Mono's timer does not tick while its handler
            ' runs, so the step is posted to run after this tick; the next step waits for it to end.
            If m_etapes.Count > 0 AndAlso Not m_dansEtape AndAlso ouvertes.Count > 0 Then
                m_dansEtape = True
                ouvertes(0).BeginInvoke(New Action(Sub()
                                                       Try
                                                           If m_etapes.Peek()() Then m_etapes.Dequeue()
                                                       Finally
                                                           m_dansEtape = False
                                                       End Try
                                                   End Sub))
            End If
        End Sub

        Public Sub Fin()
            m_timer.Stop()
            m_timer.Dispose()
        End Sub
    End Class

    Private Shared Function Ouverte(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
    End Function

    Private Shared Function JournalLignes() As Integer
        Dim f As String = trig.TLog.Current.CurrentFile
        If Not File.Exists(f) Then Return 0
        Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Return New StreamReader(s).ReadToEnd().Split(New String() {"(403) Forbidden"}, StringSplitOptions.None).Length - 1
        End Using
    End Function

    ''' <summary>Clicks the accept button of a dialog's command bar (DblDialog.cmdb).</summary>
    Private Shared Sub Accepter(ByVal d As Form)
        DirectCast(Champ(Champ(d, "_cmdb"), "_btAccept"), Button).PerformClick()
    End Sub

    Private Shared Function ActivationPilote(ByVal uid As String, ByVal cle As String) As Pilote
        Return New Pilote(
            Function()
                Dim d As DblActivationDlg = Ouverte(Of DblActivationDlg)()
                If d Is Nothing Then Return False
                DirectCast(Champ(d, "btActivate"), Button).PerformClick()
                Return True
            End Function,
            Function()
                Dim d As DblActivationDlg = Ouverte(Of DblActivationDlg)()
                Ctl(Of TextBox)(d, "uid").Text = uid
                Ctl(Of TextBox)(d, "key").Text = cle
                Accepter(d)
                Return True
            End Function,
            Function()
                Ouverte(Of DblActivationDlg)().Close()
                Return True
            End Function)
    End Function

#End Region

#Region "Licence"

    ''' <summary>
    ''' The activation dialog as Main opens it without a licence: Activer, an e-mail and a well-formed
    ''' key, Activer. The request reaches the licence service (the stand-in answers 403), the user is
    ''' told activationErr, the dialog gives False (Main would stop) and the licence stays invalid.
    ''' </summary>
    <Test>
    Public Sub ActivationIsRefusedByTheLicenceService()
        Dim avant As Integer = JournalLignes()
        Dim statut As trig.TLicense.TLicenseStatus = DblLicense.Current.Status
        Assert.That(statut, [Is].Not.EqualTo(trig.TLicense.TLicenseStatus.Licensed))

        Dim p As Pilote = ActivationPilote("client@exemple.test", "ab12-CD34-ef56-GH78")
        Dim ok As Boolean
        Using dlg As New DblActivationDlg()
            ok = dlg.DblShowActivationDlg(Nothing)
        End Using
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(ok, [Is].False)
        Assert.That(p.Messages, [Is].EqualTo({Res("activationErr")}))
        Assert.That(JournalLignes(), [Is].EqualTo(avant + 1), "refus du service de licences (403) journalisé")
        Assert.That(DblLicense.Current.Status, [Is].EqualTo(statut))
    End Sub

    ''' <summary>A key not made of four groups of four letters or digits is refused before any request.</summary>
    <Test>
    Public Sub MalformedKeyIsRejectedBeforeAnyRequest()
        Dim avant As Integer = JournalLignes()
        Dim p As Pilote = ActivationPilote("client@exemple.test", "AB12-CD34-EF56")
        Using dlg As New DblActivationDlg()
            Assert.That(dlg.DblShowActivationDlg(Nothing), [Is].False)
        End Using
        p.Fin()

        Assert.That(p.Expire, [Is].False)
        Assert.That(p.Messages, [Is].EqualTo({Res("activationKeyFormatInv")}))
        Assert.That(JournalLignes(), [Is].EqualTo(avant))
    End Sub

#End Region

End Class

' Shows an exception in a modal dialog, optionally logging it first, and lets the user switch to a
' support panel to send an error report. DisplayException builds the dialog, either this class or
' a type given by reflection, and calls ShowExceptionDlg, which fills the text and picks the
' panel; it then closes and disposes the dialog. The flag m_rpt records whether the dialog was
' opened only to send a report, and that changes what cancel does. Sending collects the user's
' name, contact and description, asks the overridable report generator for a file path, and
' uploads that file with an HTTP POST to the overridable URL. If anything fails, the error is
' logged and the user is told to mail the file to the overridable support address.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Net

Namespace trig.windows
Public Class TExceptionDlg

#Region "Statics"

    Private Const ErrEnvoiRapport As String = "La rapport n'a pu être envoyé. " & _
                    "Merci d'utiliser votre logiciel de messagerie habituel " & _
                    "pour ce faire, en envoyant le fichier {0} à l'adresse {1}."

    Private Const ConfEnvoiRapport As String = "Le rapport a été envoyé." & vbCrLf & vbCrLf & "Pour information, le fichier envoyé est situé à cet emplacement: {0}"

    ''' <summary>
    ''' dtype must be TExceptionDlg or a subclass with a parameterless constructor, because the
    ''' CreateInstance result is assigned to a TExceptionDlg. Any error while building or showing
    ''' the dialog is swallowed, so displaying an exception never raises a new one.
    ''' </summary>
    Protected Shared Sub DisplayException(ByVal ex As Exception, ByVal log As Boolean, ByVal dtype As System.Type)
        If log Then
            TLog.LogWrite(ex)
        End If
        Try
            Dim d As TExceptionDlg
            If dtype Is Nothing Then
                d = New TExceptionDlg
            Else
                d = Activator.CreateInstance(dtype)
            End If
            ' ShowExceptionDlg blocks until the modal dialog returns, so Close and Dispose run
            ' only after the user has finished with it.
            d.ShowExceptionDlg(ex)
            d.Close()
            d.Dispose()
        Catch ex2 As Exception
            '  ne rien faire
        End Try
    End Sub

    Public Shared Sub DisplayException(ByVal ex As Exception, ByVal log As Boolean)
        DisplayException(ex, log, Nothing)
    End Sub

    Public Shared Sub DisplayException(ByVal ex As Exception)
        DisplayException(ex, True)
    End Sub

#End Region

#Region "Construire/Détruire"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Mise en forme"

    ''' <summary>
    ''' Both panels fill the whole form, and SetView makes only one of them visible. The report
    ''' button appears only when a derived type enables ActiverEnvoiRapport.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        pex.Dock = DockStyle.Fill
        psupport.Dock = DockStyle.Fill
        btSupport.Visible = ActiverEnvoiRapport
        MyBase.OnLoad(e)
    End Sub

#End Region

#Region "Affichage"

    Public Sub ShowExceptionDlg(ByVal ex As Exception)
        Try
            m_ex = ex
            ' A null exception means report-only mode, which opens directly on the support panel.
            m_rpt = (ex Is Nothing)
            Me.Text = Titre
            pIcon.Image = SystemIcons.Error.ToBitmap
            If m_rpt Then
                SetView(True)
            Else
                txtExcp.Text = ex.ToString()
                SetView(False)
            End If
        Catch ex2 As Exception
            '  Ne rien faire
        Finally
            ' The cursor is reset in Finally, so a wait cursor never stays on while the modal
            ' dialog is open.
            TCurrentCursor.SetDefault()
        End Try
        ShowDialog()
    End Sub

#End Region

#Region "Proprietes"

    Private Sub SetView(ByVal support As Boolean)
        pex.Visible = Not support
        psupport.Visible = support
        If support Then
            CancelButton = btscancel
            txtsnom.Focus()
        Else
            CancelButton = btClose
        End If
        ' With DialogResult set to None, clicking the cancel button or pressing Escape does not
        ' close the form on its own; the click handlers decide whether to close it or switch
        ' panels.
        CancelButton.DialogResult = DialogResult.None
    End Sub

    Protected Overridable ReadOnly Property ActiverEnvoiRapport() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The title is the name of the entry or calling assembly, or empty when no assembly is found.
    ''' </summary>
    Protected Overridable ReadOnly Property Titre() As String
        Get
            Dim a As Reflection.Assembly = TAssembly.EntryOrCallingAssembly
            If Not (a Is Nothing) Then
                Return TAssembly.GetAssemblyName(a)
            End If
            Return String.Empty
        End Get
    End Property

#End Region

#Region "Traitement de l'exception"

    Protected Overridable Function GénérerRapportErreur(ByVal usrd As Dictionary(Of String, String)) As String
        Return Nothing
    End Function

    Protected Overridable ReadOnly Property UrlEnvoiRapport() As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable ReadOnly Property AdresseMailSupport() As String
        Get
            Return Nothing
        End Get
    End Property

    Private Sub EnvoyerRapportErreur()
        ' rptPath is declared outside the Try so the failure message can still show it; it stays
        ' Nothing if report generation threw.
        Dim rptPath As String = Nothing
        Try
            Dim usrd As New Dictionary(Of String, String)
            ' The send button is disabled while sending and re-enabled only on failure, because a
            ' successful send closes the dialog.
            btSupport.Enabled = False
            TCurrentCursor.SetWait()
            usrd.Add("Nom", txtsnom.Text)
            usrd.Add("Contact", txtscontact.Text)
            usrd.Add("Description", txtscomment.Text)
            rptPath = GénérerRapportErreur(usrd)
            Dim uri As String = UrlEnvoiRapport
            Using c As WebClient = New WebClient
                c.UploadFile(uri, "POST", rptPath)
            End Using
            TCurrentCursor.SetDefault()
            MessageBox.Show(String.Format(ConfEnvoiRapport, rptPath), _
                "Galrifen", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Close()
        Catch ex As Exception
            TLog.LogWrite(ex)
            TCurrentCursor.SetDefault()
            MessageBox.Show(String.Format(ErrEnvoiRapport, rptPath, AdresseMailSupport), _
                "Galrifen", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            btSupport.Enabled = True
        End Try
    End Sub

#End Region

#Region "Controles (champs)"

    Protected m_rpt As Boolean
    Protected m_ex As Exception

#End Region

#Region "UI Events"

    Private Sub btSupport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btSupport.Click
        SetView(True)
    End Sub

    ''' <summary>
    ''' In report-only mode there is no exception view to go back to, so cancel closes the dialog
    ''' instead.
    ''' </summary>
    Private Sub btscancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btscancel.Click
        If m_rpt Then
            Close()
        Else
            SetView(False)
        End If
    End Sub

    Private Sub btClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btClose.Click
        Close()
    End Sub

    Private Sub btssend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btssend.Click
        EnvoyerRapportErreur()
    End Sub

#End Region

End Class
End Namespace

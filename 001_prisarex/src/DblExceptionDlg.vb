' Specializes the shared exception dialog with this application's title, report upload address,
' support address and report format. The base dialog calls GénérerRapportErreur, which hands the
' user-entered data and the current exception to the shared report builder. That builder
' serializes them through DblAppConfigInfo to a fixed-name XML file and returns its path.
Imports trig
Imports A = trig.windows
Imports System.IO
Imports System.Configuration

Public Class DblExceptionDlg
    Inherits A.TExceptionDlg

#Region " NomRapportDbl #Cst.1 "

    Friend Const NomRapportDbl As String = "Rapport d'erreur Prisarex"

#End Region

#Region " DisplayException #Ovr.2 "

    Public Shared Overloads Sub DisplayException(ByVal ex As Exception, ByVal log As Boolean)
        ' Passing the default form instance's type lets the base dialog create this subclass
        ' instead of itself.
        A.TExceptionDlg.DisplayException(ex, log, My.Forms.DblExceptionDlg.GetType())
    End Sub


    Public Shared Overloads Sub DisplayException(ByVal ex As Exception)
        DisplayException(ex, True)
    End Sub

#End Region

#Region " GénérerRapportErreurDbl #Shd.1 "

    Public Shared Function GénérerRapportErreurDbl(ByVal ud As Generic.Dictionary(Of String, String), ByVal ex As Exception) As String
        Dim filePath As String
        Dim dc As DblAppConfigInfo

        dc = New DblAppConfigInfo(ud)
        dc.LastException = ex

        ' Without a running application object the log's default directory is used instead.
        If DblApp.Current IsNot Nothing Then
            filePath = DblApp.Current.UserDir
        Else
            filePath = TLog.DefaultDirectory
        End If

        ' The file name is fixed, so each report overwrites the previous one in the same
        ' directory.
        filePath = Path.Combine(filePath, NomRapportDbl & ".xml")

        dc.Save(filePath)

        Return filePath
    End Function

#End Region

#Region " ActiverEnvoiRapport #Ovr.2 "

    Protected Overrides ReadOnly Property ActiverEnvoiRapport() As Boolean
        Get
            Return True
        End Get
    End Property


    Protected Overrides ReadOnly Property Titre() As String
        Get
            Return "Prisarex"
        End Get
    End Property

#End Region

#Region " GénérerRapportErreur #Ovr.1 "

    Protected Overrides Function GénérerRapportErreur(ByVal ud As Generic.Dictionary(Of String, String)) As String
        ' m_ex is the base dialog's field holding the exception being displayed.
        Return GénérerRapportErreurDbl(ud, m_ex)
    End Function

#End Region

#Region " UrlEnvoiRapport #Ovr.2 "

    Protected Overrides ReadOnly Property UrlEnvoiRapport() As String
        Get
            Dim vl As String

            vl = ConfigurationManager.AppSettings("dbl.UrlRapportsErreurs")
            ' A missing or empty configuration value falls back to the built-in address.
            If String.IsNullOrEmpty(vl) Then vl = "http://vendor.example/support/sendlog.php?a=dbl"

            Return vl
        End Get
    End Property

#End Region

#Region " AdresseMailSupport #Ovr.1 "

    Protected Overrides ReadOnly Property AdresseMailSupport() As String
        Get
            Return "support@product.example"
        End Get
    End Property

#End Region

End Class

' Starts the desktop application. It installs handlers that log or display unhandled errors and
' applies the theme. It then gates startup on the license agreement and on activation before
' building the application object. Next it takes a project file from the command line, prepares
' the user folder with copies of the sample files, and runs the main form. Failures while
' preparing folders are logged and startup continues, while any other startup exception is logged
' and shown.
Imports System.Resources
Imports System.IO
Imports System.Windows.Forms
Imports trig
Imports trig.Windows

Module Main

    <STAThread()> Public Sub Main()
        Try
            '' setup exceptions handlers
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf HandleAppDomainException
            AddHandler Application.ThreadException, AddressOf HandleThreadException

            '' setup visual style and default theme
            Application.EnableVisualStyles()
            DblApp.SetCurrentTheme()

            '' activation
            If Not DblEulaDlg.DblAfficherEula() Then Return 'popup end-user license agreement
            If DblLicense.Current.Status <> TLicense.TLicenseStatus.Licensed Then
                Dim dlg As New DblActivationDlg
                If Not dlg.DblShowActivationDlg(Nothing) Then Return
                dlg.Dispose()
            End If

            '' application
            Dim dbl As DblApp = DblApp.Initialiser()

            '' extraire projet sur ligne de commande
            Dim fp As String = ExtraireProjetLigneCommande()

            '' finalise le set-up (dossier de l'utilisateur et Exemples\)
            FinalizeSetup(dbl)

            '' mainform
            Dim frm As New DblMainForm()
            If frm.DblInitialiser(dbl, fp) Then
                Application.Run(frm)
                ' Settings are saved only in dev mode, and only after the main form has closed.
                If dbl.DevMode Then My.Settings.Save()
            End If

        Catch ex As Exception
            TLog.LogWrite(ex)
            DblExceptionDlg.DisplayException(ex, False)
        End Try
    End Sub

    Private Sub HandleThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        DblExceptionDlg.DisplayException(e.Exception)
    End Sub
    Private Sub HandleAppDomainException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' The exception object is not always an Exception, so other objects are logged through a
        ' format string instead.
        If TypeOf e.ExceptionObject Is Exception Then
            TLog.LogWrite(TryCast(e.ExceptionObject, Exception))
        Else
            TLog.LogWrite("Unhandled exception: {0}", e.ExceptionObject)
        End If
    End Sub
    Private Function ExtraireProjetLigneCommande() As String
        Dim param() As String = Environment.GetCommandLineArgs
        If param Is Nothing OrElse param.Length < 2 Then Return Nothing

        ' The first argument is tried alone, with surrounding quotes removed.
        Dim f As String = param(1).Trim(""""c)
        If File.Exists(f) Then Return f

        ' An unquoted path containing spaces arrives split, so all arguments are rejoined with
        ' single spaces. For example, "C:\Mes" and "Projets\a.dbl" become "C:\Mes Projets\a.dbl".
        f = String.Join(" ", param, 1, param.Length - 1).Trim(""""c)
        If File.Exists(f) Then Return f

        Return Nothing
    End Function
    Private Sub FinalizeSetup(ByVal dbl As DblApp)
        Dim appDir As String = Path.GetDirectoryName(dbl.GetType.Assembly.Location)

        '' dossier de l'utilisateur
        Dim userDir As String = dbl.UserDir
        Try
            If Not Directory.Exists(userDir) Then Directory.CreateDirectory(userDir)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        Try
            '' copie des fichiers du dossier d'exemples de l'application dans le dossier de l'utilisateur
            Dim desexemples As String = Path.Combine(appDir, "Exemples")
            If Directory.Exists(desexemples) Then

                Dim exemples As String = Path.Combine(userDir, "Exemples") & ".lnk"
                ' An Exemples shortcut in the user folder suppresses copying. Files are copied
                ' only when the Exemples folder does not exist yet, so samples added later never
                ' reach an existing folder.
                If Not File.Exists(exemples) Then '' si le lien existe, ne rien faire
                    exemples = Path.Combine(userDir, "Exemples")
                    If Not Directory.Exists(exemples) Then
                        Directory.CreateDirectory(exemples)

                        For Each f As String In Directory.GetFiles(desexemples)
                            Try
                                ' A file that fails to copy is logged and the loop continues with
                                ' the rest.
                                File.Copy(f, Path.Combine(exemples, Path.GetFileName(f)))
                            Catch ex As Exception
                                TLog.LogWrite(ex)
                            End Try
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
    End Sub

End Module

Option Strict On
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports trig.windows
Imports trig

''' <summary>
''' Dialog with two accept steps: the first checks for updates, the next downloads and installs;
''' whether m_upd is Nothing tells which step comes next.
''' </summary>
Public Class DblUpdaterDlg
    Inherits prisarex.ui.DblDialog

    Private m_app As DblApp
    Private m_upd As DblUpdater

    Public Shared Sub DblInitierMiseàJour(ByVal app As DblApp, ByVal owner As IWin32Window, ByVal checkNow As Boolean)
        Dim dlg As New DblUpdaterDlg

        dlg.m_app = app
        dlg.lbMessage.Text = My.Resources.updater_prompt
        If checkNow Then dlg.CheckForUpdates()
        ' CheckForUpdates closes the dialog when there is nothing to do or it fails; this check
        ' skips showing it then.
        If dlg.IsDisposed Then Return
        dlg.DblShowDialog(owner)
        dlg.Dispose()
    End Sub

    Private Sub EnableUI(ByVal bEnable As Boolean)
        cmdb.Enabled = bEnable
        lbDownload.Visible = Not bEnable
        ' DoEvents repaints the disabled state before the blocking network call.
        Application.DoEvents()
    End Sub

    Private Sub CheckForUpdates()

        Try

            lbMessage.Text = My.Resources.updater_check
            EnableUI(False)
            TCurrentCursor.SetWait()

            m_upd = New DblUpdater(m_app)
            If m_upd.VérifierVersionCourante() Then

                ' Holding exactly Ctrl+Shift while up to date offers the reference version anyway;
                ' m_upd is already set, so the next accept downloads it.
                If ModifierKeys = (Keys.Control Or Keys.Shift) Then

                    lbMessage.Text = String.Format(My.Resources.updater_fprompt, m_upd.VersionRef)

                Else

                    TMsgbox.Info(My.Resources.updater_noupd)
                    Close()

                End If

            Else

                lbMessage.Text = My.Resources.updater_updprompt

            End If

        Catch ex As Exception
            DblExceptionDlg.DisplayException(ex)
            Close()
        Finally
            ' Runs even after Close, restoring the button and cursor.
            EnableUI(True)
            TCurrentCursor.SetDefault()
        End Try

    End Sub

    Private Sub DownloadUpdates()

        Try

            lbMessage.Text = My.Resources.updater_dl
            EnableUI(False)
            TCurrentCursor.SetWait()

            m_upd.TéléchargerMiseàJour()
            TMsgbox.Info(My.Resources.updater_installprompt)
            ' The dialog closes before installing because InstallerMiseàJour exits the
            ' application.
            Close()

            m_upd.InstallerMiseàJour()

        Catch ex As Exception
            ' The UI is restored only on failure; m_upd stays set, so accepting again retries the
            ' download.
            EnableUI(True)
            TCurrentCursor.SetDefault()
            DblExceptionDlg.DisplayException(ex)
        End Try

    End Sub

    Protected Overrides Sub OnDblAccept()

        If m_upd Is Nothing Then
            CheckForUpdates()
        Else
            DownloadUpdates()
        End If

    End Sub

End Class

' Shows the PRISAREX license status, lets the user switch to an activation view to enter an
' identifier and a key, and returns whether the program may continue. DblShowActivationDlg sets up
' the buttons, fills the status text and opens the dialog modally. The accept and cancel overrides
' then act on whichever view m_actvw records. The user's decision is kept in m_ok, a nullable flag
' that stays Nothing until some path sets it, and it becomes the returned Boolean once the dialog
' closes.
Option Strict On
Option Explicit On

Imports trig
Imports trig.windows
Imports prisarex.ui

''' <summary>
''' Boîte de dialogue d'activation de la license PRISAREX
''' </summary>
Public Class DblActivationDlg
    Inherits ui.DblDialog

    Private m_ls As TLicense.TLicenseStatus

    ''' <summary>
    ''' Nothing means no decision has been made yet. OnFormClosing fills it from the license status
    ''' only in that case.
    ''' </summary>
    Private m_ok As Boolean?
    Private btActivate As System.Windows.Forms.Button

    Public Function DblShowActivationDlg(ByVal owner As System.Windows.Forms.IWin32Window) As Boolean
        m_ok = Nothing
        Me.cmdb.DblAcceptButtonText = My.Resources.cmdOk
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonText = My.Resources.cmdClose
        Me.cmdb.DblCancelButtonVisible = True

        btActivate = cmdb.DblAddNewActionButton(My.Resources.cmdActivate, AddressOf DblHandleActivate, True)

        DblUpdateLicenseStatus()
        DblSetView(False)

        Me.DblShowDialog(Nothing)

        ' Only an explicit True counts. False or Nothing, as after closing the dialog on an
        ' expired license, both return False.
        If m_ok.HasValue AndAlso m_ok.Value Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub DblUpdateLicenseStatus()
        ' m_ls is cleared before the call. Its value after the call is what DblSetView,
        ' DblActivate and OnFormClosing test.
        m_ls = Nothing
        Me.rtb.Rtf = DblAboutDlg.DblGetAboutText(m_ls)
    End Sub


    ''' <summary>
    ''' True while the activation view is shown. OnDblAccept and OnDblCancel choose their action
    ''' from it.
    ''' </summary>
    Private m_actvw As Boolean

    Private Sub DblSetView(ByVal act As Boolean)

        ' Both buttons are hidden first and shown again below, so nothing from the previous view
        ' carries over.
        Me.cmdb.DblAcceptButtonVisible = False
        Me.cmdb.DblCancelButtonVisible = False

        Me.rtb.Visible = Not act
        Me.pact.Visible = act
        Me.btActivate.Visible = Not act

        Dim shwa As Boolean

        If act Then
            Me.cmdb.DblAcceptButtonText = My.Resources.cmdActivate
            shwa = True
            Me.cmdb.DblCancelButtonText = My.Resources.cmdCancel
            Me.cmdb.DblCancelButtonVisible = True
            Me.uid.Focus()
        Else
            Me.cmdb.DblAcceptButtonText = My.Resources.cmdContinue
            ' In the status view, Continue appears only for a Licensed status. Otherwise only
            ' Close and the Activate button are offered.
            shwa = (m_ls = TLicense.TLicenseStatus.Licensed)
            Me.cmdb.DblCancelButtonText = My.Resources.cmdClose
            Me.cmdb.DblCancelButtonVisible = True
        End If

        If shwa Then
            Me.cmdb.DblAcceptButtonVisible = True
        Else
            Me.cmdb.DblAcceptButtonVisible = False
        End If

        m_actvw = act

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.rtb.BackColor = Me.BackColor
        ' Cancel, the form's CancelButton, closes the dialog only where OnDblCancel says so: in the
        ' activation view it goes back to the status view.
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.None
    End Sub

    Protected Overrides Sub OnDblAccept()
        If m_actvw Then
            DblActivate()
        Else
            m_ok = True
            Me.Close()
        End If
    End Sub


    Protected Overrides Sub OnDblCancel()
        If m_actvw Then
            DblSetView(False)
        Else
            m_ok = False
            Me.Close()
        End If
    End Sub

    Protected Sub DblHandleActivate(ByVal sender As Object, ByVal e As System.EventArgs)
        DblSetView(True)
    End Sub

    Private Sub DblActivate()
        Dim uid As String = trig_lib.NStr(Me.uid.Text).Trim
        Dim key As String = trig_lib.NStr(Me.key.Text).Trim

        ' The key format is checked locally first, so a malformed key gives a warning without any
        ' download being tried.
        If Not DblLicense.KeyFormatCheckRegex.Match(key).Success Then
            TMsgbox.Warn(My.Resources.activationKeyFormatInv)
            Return
        End If

        Try
            TCurrentCursor.SetWait()
            Dim act As Boolean
            ' An empty identifier or key gets the same error message as a failed download, and
            ' DblLicense.Current.DownloadLicenseFile is not called.
            If uid = "" OrElse key = "" Then
                act = False
            Else
                act = DblLicense.Current.DownloadLicenseFile(uid, key)
            End If
            If Not act Then
                TMsgbox.Warn(My.Resources.activationErr)
            Else
                TMsgbox.Info(My.Resources.activationOk)
                DblUpdateLicenseStatus()
                DblSetView(False)
                ' After a successful activation, the dialog closes with True only in evaluation
                ' mode. With a Licensed status it stays on the status view, where Continue is now
                ' shown.
                If m_ls = TLicense.TLicenseStatus.EvaluationMode Then
                    m_ok = True
                    Me.Close()
                End If
            End If
        Finally
            ' This runs on every exit from the Try, so the cursor is reset even when the download
            ' throws.
            TCurrentCursor.SetDefault()
        End Try

    End Sub

    Private Sub rtb_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles rtb.LinkClicked
        Try
            ' Links in the status text open through the shell, and a failure is only logged.
            Process.Start(e.LinkText)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        ' This handles only a close by the user before any decision, such as through the window's
        ' close box. Licensed and EvaluationMode count as accepted. Any other status leaves m_ok
        ' as Nothing, so DblShowActivationDlg returns False.
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing AndAlso Not m_ok.HasValue Then
            Select Case m_ls
                Case TLicense.TLicenseStatus.Licensed
                    m_ok = True
                Case TLicense.TLicenseStatus.EvaluationMode
                    m_ok = True
                Case TLicense.TLicenseStatus.EvaluationExpipred
                Case Else
            End Select
        End If

        MyBase.OnFormClosing(e)
    End Sub

End Class

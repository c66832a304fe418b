' Builds the about page from an embedded RTF template chosen by licence status, fills its
' placeholders with title, build version and date, owner details and usage limits, and shows it
' beside a localised EULA in a two-tab dialog. DblShowDialog fills both boxes, then shows the
' dialog. A failure to build either text is logged and leaves that box unchanged, so the dialog
' still opens. Links clicked in the about box are opened through the shell.
Imports System.Reflection
Imports trig
Imports trig.TLicense
Imports prisarex.ui
Imports System.Text
Imports System.IO

Public Class DblAboutDlg
    Inherits DblDialog
    ''' <summary>
    ''' Returns the licence status through ls and picks the resource from it, e.g. licensed gives
    ''' "prisarex.actl.rtf". If that resource is missing, the builder stays empty and the result is
    ''' an empty string.
    ''' </summary>
    Public Shared Function DblGetAboutText(ByRef ls As TLicenseStatus) As String
        ls = DblLicense.Current.Status
        Dim Name As String
        Select Case ls
            Case TLicenseStatus.EvaluationExpipred
                Name = "evalexp"
            Case TLicenseStatus.EvaluationMode
                Name = "evalmode"
            Case TLicenseStatus.licensed
                Name = "l"
            Case Else
                Name = "inv"
        End Select
        ' The chosen code goes into the resource name, e.g. "evalmode" gives
        ' "prisarex.actevalmode.rtf".
        Name = String.Format("prisarex.act{0}.rtf", Name)
        Dim sb As StringBuilder = TResourceReader.ReadResourceText(Name)
        If sb Is Nothing Then
            sb = New StringBuilder
        End If
        ' Version and date come from the assembly that holds DblActivationDlg, and the date is
        ' that file's last write time.
        Dim asm As Assembly = GetType(DblActivationDlg).Assembly
        Dim d As DateTime = File.GetLastWriteTime(asm.Location)

        Dim s As String

        s = "Prisarex"
        s &= DblLicense.GetEvalText()

        sb.Replace("[[title]]", s)

        s = asm.GetName.Version.ToString(3) & " - " & d.ToShortDateString & " " & d.ToShortTimeString
        sb.Replace("[[version]]", s)

        sb.Replace("[[about]]", My.Resources.about)
        With DblLicense.Current
            sb.Replace("[[ownerName]]", .OwnerName)
            sb.Replace("[[ownerEmail]]", .OwnerEmail)
            ' A limit of zero or less shows the unlimited text. Each limit line ends with an RTF
            ' \par so it breaks as its own line in the rendered box.
            Dim sbLimits As New StringBuilder
            If .MaxFiles > 0 Then
                s = CStr(.MaxFiles)
            Else
                s = My.Resources.activationUnlimited
            End If
            sbLimits.AppendFormat(My.Resources.activationLimitFiles, s)
            sbLimits.AppendLine("\par")
            If .MaxRecords > 0 Then
                s = CStr(.MaxRecords)
            Else
                s = My.Resources.activationUnlimited
            End If
            sbLimits.AppendFormat(My.Resources.activationLimitRecords, s)
            sbLimits.AppendLine("\par")
            If .ExportMaxRecords > 0 Then
                s = CStr(.ExportMaxRecords)
            Else
                s = My.Resources.activationUnlimited
            End If
            sbLimits.AppendFormat(My.Resources.activationLimitExportRecords, s)
            sbLimits.AppendLine("\par")
            sb.Replace("[[limits]]", sbLimits.ToString)
        End With
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Serves callers that don't need the licence status; the status is fetched and then discarded.
    ''' </summary>
    Public Shared Function DblGetAboutText() As String
        Dim ls As TLicenseStatus
        Return DblGetAboutText(ls)
    End Function

    Public Overloads Sub DblShowDialog(ByVal owner As IWin32Window, ByVal aboutTab As Boolean)
        Try
            about.Rtf = DblGetAboutText()
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        Try
            Dim fn As String = String.Empty
            If DblEulaDlg.DblLocaliserEula(fn) Then
                eula.LoadFile(fn)
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        ' The aboutTab flag decides which tab is open when the dialog appears.
        If aboutTab Then
            tcAbout.SelectedTab = tpgAbout
        Else
            tcAbout.SelectedTab = tpgEula
        End If
        MyBase.DblShowDialog(owner)
    End Sub

    ''' <summary>
    ''' Both boxes are set to white before the base load runs; an error here is logged and loading
    ''' continues.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            about.BackColor = System.Drawing.Color.White
            eula.BackColor = System.Drawing.Color.White
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
        MyBase.OnLoad(e)
    End Sub
    ''' <summary>
    ''' The clicked link text goes to the shell as is. If it can't be started, the error is only
    ''' logged and the user sees nothing.
    ''' </summary>
    Private Sub about_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles about.LinkClicked
        Dim infos As New Diagnostics.ProcessStartInfo()
        infos.FileName = e.LinkText
        infos.UseShellExecute = True
        Try
            Diagnostics.Process.Start(infos)
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
    End Sub
End Class

' Shows the license agreement, a rich-text file next to the assembly, only when its MD5 hash
' differs from the hash recorded in an XML file in the local application directory. Acceptance
' writes that hash and the assembly version back, so the dialog reappears only after the agreement
' file changes. A missing agreement file, or a record that fails to load, counts as accepted.
Imports trig
Imports prisarex.ui
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Security.Cryptography

Public Class DblEulaDlg
    Inherits DblDialog

    ''' <summary>
    ''' The path is assigned through ByRef even when the file is absent, so callers get the expected
    ''' location either way.
    ''' </summary>
    Public Shared Function DblLocaliserEula(ByRef location As String) As Boolean
        Dim passm As Assembly

        passm = GetType(DblEulaDlg).Assembly

        location = Path.GetDirectoryName(passm.Location)
        location = Path.Combine(location, "eula.rtf")

        Return File.Exists(location)
    End Function


    Public Shared Function DblAfficherEula() As Boolean
        Dim passm As Assembly
        Dim hash As String
        Dim location As String
        Dim eulafile As String
        Dim eulaxml As XmlDocument
        Dim e As DblEulaDlg
        Dim p As Boolean


        passm = GetType(DblEulaDlg).Assembly
        location = String.Empty
        ' With no agreement file nothing is shown and the caller proceeds as if accepted.
        If Not DblLocaliserEula(location) Then Return True
        hash = trig.TFile.GetBase64MD5Hash(location)

        eulafile = Path.Combine(trig.TApplication.LocalAppDir, "eula")

        If File.Exists(eulafile) Then
            Try
                eulaxml = New XmlDocument
                eulaxml.Load(eulafile)

                If 0 = String.Compare(eulaxml.DocumentElement.GetAttribute("hash"), hash) Then
                    Return True
                End If
            Catch ex As Exception
                trig.TLog.LogWrite(ex)
                ' A corrupt or unreadable record is logged and treated as accepted rather than
                ' prompting again.
                Return True
            End Try
        End If


        e = New DblEulaDlg
        e.eula.LoadFile(location)
        ' Refuse starts selected, so closing the dialog without choosing yields False.
        e.optAccept.Checked = False
        e.optRefuse.Checked = True
        e.ShowDialog()
        ' Read the choice before Dispose releases the form's controls.
        p = e.optAccept.Checked
        e.Dispose()

        If Not p Then Return False


        Try
            eulaxml = New XmlDocument
            eulaxml.AppendChild(eulaxml.CreateElement("EULA"))
            eulaxml.DocumentElement.SetAttribute("hash", hash)
            eulaxml.DocumentElement.SetAttribute("version", passm.GetName.Version.ToString)
            eulaxml.Save(eulafile)
        Catch ex As Exception
            ' A failed save is only logged; the user is still accepted now but will be asked again
            ' next time.
            TLog.LogWrite(ex)
        End Try


        Return True
    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Try
            eula.BackColor = Me.BackColor
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        MyBase.OnLoad(e)
    End Sub


    Private Sub HandleOptionCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optAccept.CheckedChanged, optRefuse.CheckedChanged
        ' Exactly one command button is visible, matching the selected option.
        Me.cmdb.DblAcceptButtonVisible = Me.optAccept.Checked
        Me.cmdb.DblCancelButtonVisible = Me.optRefuse.Checked
    End Sub
End Class

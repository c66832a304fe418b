' Shows a modal message dialog with an icon and a details box that can be collapsed and copied to
' the clipboard. ShowMessage creates the form, fills and shows it through ShowMessageInternal,
' then closes and disposes it, swallowing any exception. ShowDetails shrinks the form by the
' details height when collapsing and adds it back when expanding.
Imports System.Windows.Forms

Namespace trig.windows
Public Class TMessageWDetailsDlg

	''' <summary>
	''' Details height recorded on collapse; it is zero until then, so an initial expand leaves the
	''' form height unchanged.
	''' </summary>
	Private m_Height As Integer

	Public Shared Sub ShowMessage(ByVal msg As String, ByVal icon As MessageBoxIcon, ByVal details As String, ByVal expanded As Boolean)
		Try
			' NEW 16.5.2006
			Dim dlg As New TMessageWDetailsDlg()

			dlg.ShowMessageInternal(msg, icon, details, expanded)

			dlg.Close()
			dlg.Dispose()

		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Information, Stop, Hand and Warning share values with the cases listed, so they match too;
	''' None gives Nothing.
	''' </summary>
	Friend Shared Function GetMessageBoxIcon(ByVal icon As MessageBoxIcon) As System.Drawing.Icon
		Select Case icon
			Case MessageBoxIcon.Asterisk     'MessageBoxIcon.Information
				Return SystemIcons.Asterisk
			Case MessageBoxIcon.Error        ' MessageBoxIcon.Stop
				Return SystemIcons.Error
			Case MessageBoxIcon.Exclamation  'MessageBoxIcon.Warning
				Return SystemIcons.Exclamation
			Case MessageBoxIcon.Question
				Return SystemIcons.Question
		End Select

		Return Nothing
	End Function

	Public Sub New()
		MyBase.New

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
	End Sub

	Private Sub ShowDetails(ByVal show As Boolean)
		If show Then
			btDetails.Text = "Détails <<"

			Me.Height += m_Height

		Else
			btDetails.Text = "Détails >>"

			m_Height = txtDetails.Height

			Me.Height -= m_Height
		End If

		txtDetails.Visible = show
		btCopy.Visible = show
	End Sub

	Private Sub btDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btDetails.Click
		ShowDetails(Not txtDetails.Visible)
	End Sub

	Private Sub ShowMessageInternal(ByVal msg As String, ByVal icon As MessageBoxIcon, ByVal details As String, ByVal expanded As Boolean)
		Dim asm As System.Reflection.Assembly = TAssembly.EntryOrCallingAssembly()
		If Not asm Is Nothing Then
			Me.Text = TAssembly.GetAssemblyName(asm)
		End If

		lbMessage.Text = msg

		txtDetails.Text = details

		ShowDetails(expanded)

		' Hidden when opened expanded or without details, e.g. expanded=False with empty details
		' gives Not (False OrElse True) = False.
		btDetails.Visible = Not (expanded OrElse Len(details) <= 0)

		Dim ic As System.Drawing.Icon = GetMessageBoxIcon(icon)
		If Not ic Is Nothing Then
			pIcon.Image = ic.ToBitmap
		End If

		' Restore default cursor
		TCurrentCursor.SetDefault()

		' Blocks until the user closes the form, so ShowMessage disposes it only afterwards.
		ShowDialog()
	End Sub

	Private Sub btCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCopy.Click
		Clipboard.SetText(txtDetails.Text)
	End Sub
End Class
End Namespace

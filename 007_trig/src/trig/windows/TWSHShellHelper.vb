' Creates or overwrites a shortcut file through the late-bound WScript.Shell COM object.
' ShellShortcut carries the path, target, arguments, icon location and description;
' CreateOrReplaceShortcut copies them onto the shortcut object and saves it.
Namespace trig.windows
Public Class TWSHShellHelper
	' VBScript's Wscript.Shell
	'
	Public Class ShellShortcut
		Public ShortcutPath As String
		Public TargetPath As String
		Public Arguments As String
		Public IconLocation As String
		Public Description As String

		Public Sub New()
		End Sub

		Public Sub New(ByVal _shortcutPath As String)
			Me.ShortcutPath = _shortcutPath
		End Sub

		Public Sub New(ByVal _shortcutPath As String, ByVal _targetPath As String, ByVal _arguments As String)
			Me.ShortcutPath = _shortcutPath
			Me.TargetPath = _targetPath
			Me.Arguments = _arguments
		End Sub
	End Class

	Public Shared Sub CreateOrReplaceShortcut(ByVal sc As ShellShortcut)
		Const WSH_SHELL As String = "WScript.Shell"

		Dim wsh, sh As Object
		wsh = CreateObject(WSH_SHELL)

		sh = wsh.CreateShortcut(sc.ShortcutPath)

		sh.TargetPath = sc.TargetPath

		' Optional fields are set only when non-empty; Len of Nothing is 0, which converts to
		' False.
		If Len(sc.Arguments) Then
			sh.Arguments = sc.Arguments
		End If

		If Len(sc.Description) Then
			sh.Description = sc.Description
		End If

		If Len(sc.IconLocation) Then
			sh.IconLocation = sc.IconLocation
		End If

		' Opens the target in a normal window.
		sh.WindowStyle = 1
		sh.Save()
	End Sub

End Class
End Namespace

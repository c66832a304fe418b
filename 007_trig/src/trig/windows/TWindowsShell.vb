Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Drawing

Namespace trig.windows
Public Class TWindowsShell
	''' <summary>
	''' Private constructor: the class has only shared members.
	''' </summary>
	Private Sub New()
	End Sub

	' Retrieve the icon of file, directory, drive,...
	'
	Public Shared Function GetFileIcon(ByVal path As String, ByVal small As Boolean) As Drawing.Icon
		' Retrieve structure information about the file
		Dim flags As SHGetFileInfoConstants
		Dim fi As New SHFILEINFO
		' Size of the marshalled layout, which depends on the CharSet chosen for the struct, so it
		' is not hard-coded.
		Dim cbFileInfo As Integer = SizeOf(fi.GetType)

		' With SHGFI_USEFILEATTRIBUTES the path need not exist. The icon is chosen from the name
		' and the given attributes, which are 0 here. Existing directories and drives are read
		' from disk instead, so they get their own icons.
		flags = SHGetFileInfoConstants.SHGFI_ICON
		If Not Directory.Exists(path) Then
			flags = flags Or SHGetFileInfoConstants.SHGFI_USEFILEATTRIBUTES
		End If

		If small Then
			flags = flags Or SHGetFileInfoConstants.SHGFI_SMALLICON
		Else
			' SHGFI_LARGEICON is 0, so large is already the default and this Or changes nothing.
			flags = flags Or SHGetFileInfoConstants.SHGFI_LARGEICON
		End If

		' Only zero, meaning failure, is tested. On success fi.hIcon holds a new icon handle that
		' must be destroyed.
		' Without the Windows shell (Mono on Linux) there is no file icon.
		Dim hImageList As IntPtr
		Try
			hImageList = SHGetFileInfo(path, 0, fi, cbFileInfo, flags)
		Catch ex As DllNotFoundException
			Return Nothing
		End Try

		If hImageList = IntPtr.Zero Then
			Return Nothing
		End If

		Return GetIconFromHandle(fi.hIcon)
	End Function

	Private Shared Function GetIconFromHandle(ByVal hIcon As IntPtr) As System.Drawing.Icon
		If hIcon = IntPtr.Zero Then
			Return Nothing
		End If

		' Icon.FromHandle does not own the handle. The clone is independent, so the native handle
		' can be destroyed next.
		Dim ic As Icon = Icon.FromHandle(hIcon)
		Dim copy As Icon = DirectCast(ic.Clone, Icon)
		ic.Dispose()

		' Frees the shell's handle. The caller owns the returned copy and should dispose it.
		DestroyIcon(hIcon)

		Return copy
	End Function

#Region "Shell Help"
	''' <summary>
	''' Field order and sizes must match the native SHFILEINFO for the call to fill it correctly.
	''' </summary>
	<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
	Private Structure SHFILEINFO
		Public hIcon As IntPtr  ' : the handle to the icon that represents the file
		Public iIcon As Integer ' : the index of the icon image within the system image list
		Public dwAttributes As Integer   ' : SFGAO_ flags
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> _
		Public szDisplayName As String
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
		Public szTypeName As String
	End Structure

	<DllImport("shell32.dll", CharSet:=CharSet.Auto)> _
	Private Shared Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
	End Function

	<DllImport("user32.dll", CharSet:=CharSet.Auto)> _
	Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Integer
	End Function

	''' <summary>
	''' Fixed length of szDisplayName.
	''' </summary>
	Private Const MAX_PATH As Integer = 260

	''' <summary>
	''' Flag values passed to SHGetFileInfo. They can be combined with Or.
	''' </summary>
	<Flags()> _
	Private Enum SHGetFileInfoConstants
		SHGFI_ICON = &H100
		SHGFI_DISPLAYNAME = &H200
		SHGFI_TYPENAME = &H400
		SHGFI_ATTRIBUTES = &H800
		SHGFI_ICONLOCATION = &H1000
		SHGFI_EXETYPE = &H2000
		SHGFI_SYSICONINDEX = &H4000
		SHGFI_LINKOVERLAY = &H8000
		SHGFI_SELECTED = &H10000
		SHGFI_ATTR_SPECIFIED = &H20000
		SHGFI_LARGEICON = &H0
		SHGFI_SMALLICON = &H1
		SHGFI_OPENICON = &H2
		SHGFI_SHELLICONSIZE = &H4
		SHGFI_PIDL = &H8
		SHGFI_USEFILEATTRIBUTES = &H10
		SHGFI_ADDOVERLAYS = &H20
		SHGFI_OVERLAYINDEX = &H40
	End Enum
#End Region
End Class
End Namespace

' Wraps common Windows Forms chores: key-press filtering, text selection, combo-box and tree-view
' lookups, file, folder and color pickers, and loading icons and bitmaps from embedded resources.
' The combo-box helpers work as a set: values added as CTGComboItem entries are the ones the
' select and get helpers later cast back and compare by their m_obj value. The resource helpers
' build manifest names from a namespace and a file name, and the wrapper overloads fill in
' defaults before delegating. TIconLoader reads icons through a ResourceManager and can register
' them by name in a TImageList, which keeps a name-to-index table beside its ImageList.
Imports System.Drawing
Imports System.Windows.Forms

Namespace trig.windows
Public Module tgWindowsForms

	Sub New()

	End Sub

	'********************************************************************************************
	'	vbDvptMsg
	'
	'	Description:Display an information message box
	'********************************************************************************************
	Public Sub vbDvptMsg()
		MsgBox("En cours de développement", vbInformation)
	End Sub

	' tgwfSetupEllipsisButton
	'------------------------------------------------------------------------
	Public Sub tgwfSetupEllipsisButton(ByVal b As System.Windows.Forms.Button)
		'Set up a standard browse button
		Try
			b.Font = New Font(b.Font.FontFamily, 5.25!, FontStyle.Regular, GraphicsUnit.Point)
			b.Text = "..."
		Catch ex As Exception
		End Try
	End Sub


	''' <summary>
	''' Adds a row whose first column is text and whose further columns come from subitems in order.
	''' On Error Resume Next means a failing step is skipped rather than raised.
	''' </summary>
	Public Function lvAddItem(ByVal lvList As System.Windows.Forms.ListView, ByVal text As String, ByVal ParamArray subitems() As String) As ListViewItem
		On Error Resume Next
		Dim lvli As ListViewItem
		Dim sub_item As String
		lvli = lvList.Items.Add(text)
		For Each sub_item In subitems
			lvli.SubItems.Add(sub_item)
		Next sub_item
		Return lvli
	End Function


	' lvCheckAllItems
	'------------------------------------------------------------------------
	Public Sub lvCheckAllItems(ByVal lvList As System.Windows.Forms.ListView, ByVal bCheck As Boolean)
		'Check all items in a listview object
		On Error Resume Next
		Dim oItem As ListViewItem

		For Each oItem In lvList.Items
			oItem.Checked = bCheck
		Next oItem
	End Sub

	' ctlSetFocus
	'------------------------------------------------------------------------
	Public Sub ctlSetFocus(ByVal oCtl As System.Windows.Forms.Control)
		'Set the focus to a specified object.
		On Error Resume Next
		oCtl.Focus()
	End Sub

	' ctlSetFont
	'------------------------------------------------------------------------
	Public Sub ctlSetFont(ByVal oCtl As System.Windows.Forms.Control, ByVal sFamily As String, ByVal iSize As Integer)
	End Sub

	''' <summary>
	''' Each value is a separate bit, so a combined key state can be tested against any of them with
	''' And.
	''' </summary>
	Public Enum tgDragDropKeystates
		ksLeftMouseButton = 1
		ksRightMouseButton = 2
		ksShift = 4
		ksControl = 8
		ksMiddleMouseButton = 16
		ksAlt = 32
	End Enum

	' tgKeypressValidation enum
	'------------------------------------------------------------------------
	Public Enum tgKeypressValidation
		vbKPNone = 0
		vbKPNum = 1
		vbKPNumInt = 2
		vbKPDate = 3
		vbKPUppercase = 4
		vbKPLowercase = 5
		vbKPPath = 6
		vbKPIdentifier = 7
		vbKPIndetifierLC = 8
	End Enum

	' ctlTestOnKeyPress
	'------------------------------------------------------------------------
	Public Function ctlTestOnKeyPress(ByRef KeyAscii As Integer, ByVal lTest As tgKeypressValidation) As Boolean

		Dim cDecimalSeparator As Integer

		'Test a Key pressed and return 0 if the key pressed is not valid
		'against a specific data type.
		If ((lTest <> tgKeypressValidation.vbKPNone) And (KeyAscii <> 8)) Then
			Select Case lTest
				Case tgKeypressValidation.vbKPLowercase
					' Lower- and upper-case modes rewrite the character instead of rejecting it.
					' For example, 'A' (65) becomes 'a' (97).
					KeyAscii = Asc(LCase(Chr(KeyAscii)))
				Case tgKeypressValidation.vbKPUppercase
					KeyAscii = Asc(UCase(Chr(KeyAscii)))
				Case tgKeypressValidation.vbKPPath        '"\","/",":","*","?",">","<"
					' Rejects the characters Windows forbids in file names: / \ : ? < > * | and
					' the double quote.
					If ((KeyAscii = 47) Or (KeyAscii = 92) Or (KeyAscii = 58) Or (KeyAscii = 63) Or (KeyAscii = 60) Or (KeyAscii = 62) Or (KeyAscii = 42) Or (KeyAscii = 124) Or (KeyAscii = 34)) Then KeyAscii = 0
				Case tgKeypressValidation.vbKPIdentifier, tgKeypressValidation.vbKPIndetifierLC
					'letter,number,_ are valid
					If (((KeyAscii >= 48) And (KeyAscii <= 57)) Or ((KeyAscii >= 97) And (KeyAscii <= 122)) Or (KeyAscii = 95)) Then
						Exit Function
					ElseIf ((KeyAscii >= 65) And (KeyAscii <= 90)) Then
						If lTest = tgKeypressValidation.vbKPIndetifierLC Then
							KeyAscii = Asc(LCase(Chr(KeyAscii)))
						End If
					Else
						KeyAscii = 0
					End If
				' Covers vbKPNum, vbKPNumInt and vbKPDate. Digits 48 to 57 always pass, and only
				' non-digits are examined further.
				Case Else
					If ((KeyAscii < 48) Or (KeyAscii > 57)) Then
						If (lTest = tgKeypressValidation.vbKPNum) Then
							'for any cultural info
							cDecimalSeparator = Asc(Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)

							'force numberDecimalSeparator instead of , or .
							'this permits to have a valid2nd parameter base on NumberDecimalSeparator
							If KeyAscii = cDecimalSeparator Then
								Exit Function
							ElseIf KeyAscii = 46 Then
								' A typed '.' is swapped for the culture separator, so under a
								' comma culture '.' (46) arrives as ',' (44). After this only '+',
								' '-' or the separator survive, and a letter such as 'a' becomes
								' 0.
								KeyAscii = cDecimalSeparator
							End If

							If Not (KeyAscii = 43 Or KeyAscii = 45 Or KeyAscii = cDecimalSeparator) Then KeyAscii = 0

						ElseIf (lTest = tgKeypressValidation.vbKPDate) Then
							' Dates accept only digits plus ':' and '/'.
							If (KeyAscii = 58) Or (KeyAscii = 47) Then
								Exit Function
							Else
								KeyAscii = 0
							End If
						Else
							' Reached for vbKPNumInt, so any non-digit is rejected.
							KeyAscii = 0
						End If
					End If
			End Select
		End If
	End Function

	' ctlSelectText
	'------------------------------------------------------------------------
	Public Sub ctlSelectText(ByVal oCtl As System.Windows.Forms.Control)

		If (oCtl Is Nothing) Then Return

		If oCtl.Enabled = True Then

			Try
				Dim txtbx As TextBoxBase
				' This assignment is a narrowing conversion and throws if the control is not a
				' TextBoxBase. The Catch then retries the cast as a ComboBox, and if both casts
				' fail nothing is selected.
				txtbx = oCtl
				txtbx.SelectAll()
			Catch
				Try
					Dim cbx As ComboBox
					cbx = oCtl
					cbx.SelectAll()
				Catch
				End Try
			End Try

		End If
	End Sub

	' ctlDropDownSetValue
	'------------------------------------------------------------------------
	Public Sub ctlDropDownSetValue(ByVal cbDD As ComboBox, ByVal sValue As String, ByVal lDefIdx As Integer)
		If cbDD Is Nothing Then
			Return
		End If

		'Set the value based on the text stored in the T/G config file.
		'if not value set use default index
		On Error GoTo DropDownTrapError
		' Len is 0 for Nothing or an empty string, so only a non-empty value is written to Text.
		If Len(sValue) Then
			cbDD.Text = sValue
			Exit Sub
		End If
' Also reached through Resume when setting Text raised an error. An invalid default index is
' ignored here because of On Error Resume Next.
DropDownSetDefault:
		On Error Resume Next
		cbDD.SelectedIndex = lDefIdx
		Exit Sub

DropDownTrapError:
		Resume DropDownSetDefault

	End Sub

	' tvGetFirstNode
	'------------------------------------------------------------------------
	Public Function tvGetFirstNode(ByVal oTreeview As System.Windows.Forms.TreeView) As TreeNode
		Dim oTnode As TreeNode
		Dim oTnParent As TreeNode

		' With no tree view, or a tree with no nodes, the function returns Nothing.
		If (oTreeview Is Nothing) Then Return oTnode

		'Walk up the first node until you find
		'the root of the Treeview
		If (oTreeview.Nodes.Count > 0) Then
			oTnode = oTreeview.Nodes(0)
			Do
				' Climbs parents until a root-level node is reached.
				oTnParent = oTnode.Parent

				If (oTnParent Is Nothing) Then
					Exit Do
				Else
					oTnode = oTnParent
				End If
			Loop

			'Found the root.  Now "rewind" to
			'the first node in the treeview
			Do
				' Steps back through PrevNode to the first sibling at root level.
				oTnParent = oTnode.PrevNode

				If (oTnParent Is Nothing) Then
					Exit Do
				Else
					oTnode = oTnParent
				End If
			Loop

			tvGetFirstNode = oTnode
		End If

	End Function

	' tvGetNodePath
	'------------------------------------------------------------------------
	Public Function tvGetNodePath(ByVal oNode As TreeNode, ByVal bUseTag As Boolean) As String
		Dim sPath As String

		'This function returns "/" separated full path of a node
		'based on the "Tag" property.
		sPath = Nothing
		' Builds the path from the leaf upward, prepending each level. For example, root "A" with
		' child "B" yields "/A/B" for node B. A Nothing node gives Nothing.
		While Not (oNode Is Nothing)
			If (bUseTag) Then
				sPath = "/" & CStr(oNode.Tag) & sPath
			Else
				sPath = "/" & oNode.Text & sPath
			End If
			oNode = oNode.Parent
		End While

		Return sPath

	End Function

	' tvFindNodeWithTag
	'------------------------------------------------------------------------
	Public Function tvFindNodeWithTag(ByVal nodes As TreeNodeCollection, ByVal tagValue As Object, ByVal bRecurse As Boolean) As TreeNode
		Dim oNode As TreeNode
		Dim oNodeSearch As TreeNode

		If (nodes Is Nothing) Then Return Nothing

		'Search the entire treeview for the node having
		'Tag = tagValue.
		For Each oNode In nodes
			If (oNode.Tag = tagValue) Then
				Return oNode
			End If
		Next oNode

		If (bRecurse = True) Then
			For Each oNode In nodes
				' Each subtree is searched fully, in collection order, before the next sibling's
				' subtree is tried.
				oNodeSearch = tvFindNodeWithTag(oNode.Nodes, tagValue, True)

				If (oNodeSearch Is Nothing = False) Then
					Return oNodeSearch
				End If
			Next oNode
		End If

		Return Nothing

	End Function

	' tvSelectNodeWithTag
	'------------------------------------------------------------------------
	Public Function tvSelectNodeWithTag(ByVal tv As TreeView, ByVal tagValue As Object) As TreeNode
		Dim oNode As TreeNode
		' Searches the whole tree. If no node has the tag, the selection is left unchanged and
		' Nothing is returned.
		oNode = tvFindNodeWithTag(tv.Nodes, tagValue, True)
		If (oNode Is Nothing = False) Then
			tv.SelectedNode = oNode
			Return oNode
		End If
	End Function


	' ctlComboAddValue
	'------------------------------------------------------------------------
	Public Sub ctlComboAddValue(ByVal cbVal As ComboBox, ByVal sText As String, ByVal iVal As Integer)
		Dim item As CTGComboItem
		' Stores the display text with an integer key, which ctlComboSelectValue and
		' ctlComboGetValue later read back through m_obj.
		item = New CTGComboItem(sText, iVal)
		cbVal.Items.Add(item)
	End Sub

	' ctlComboSelectValue
	'------------------------------------------------------------------------
	Public Function ctlComboSelectValue(ByVal cbVal As ComboBox, ByVal iVal As Integer) As Boolean
		Dim item As CTGComboItem
		Dim i As Integer

		'Select items in the comboBox based on the item.
		For i = 0 To cbVal.Items.Count - 1
			' Every item is cast to CTGComboItem, so the combo must hold only items added through
			' ctlComboAddValue.
			item = cbVal.Items.Item(i)
			If (item.m_obj = iVal) Then
				cbVal.SelectedIndex = i
				Return True
			End If
		Next

		' When no item matches, the selection is cleared and False is returned.
		cbVal.SelectedIndex = -1

		Return False
	End Function

	' ctlComboGetValue
	'------------------------------------------------------------------------
	Public Function ctlComboGetValue(ByVal cbVal As ComboBox, ByVal iDefValue As Integer) As Integer
		Dim item As CTGComboItem
		Dim iSelIndex As Integer

		iSelIndex = cbVal.SelectedIndex
		' With no selection (index -1), the caller's default is returned.
		If iSelIndex < 0 Or iSelIndex >= cbVal.Items.Count Then
			Return iDefValue
		End If

		item = cbVal.Items.Item(iSelIndex)
		If item IsNot Nothing Then
			Return CInt(item.m_obj)
		End If

		Return iDefValue
	End Function


	''' <summary>
	''' sFile is used both to seed the dialog and to receive the result. An existing file preselects
	''' that file in its folder, and an existing directory only sets the starting folder. sFile is
	''' overwritten only on OK, and any other outcome returns False.
	''' </summary>
	Public Function dlgShowOpenFile(ByRef sFile As String, Optional ByVal sFilter As String = Nothing, Optional ByVal bFileMustExist As Boolean = True, Optional ByVal sTitle As String = Nothing) As Boolean

		'display openFileDialog box
		Dim oDlg As New OpenFileDialog

		'initialFileName
		If (IO.File.Exists(sFile)) Then
			oDlg.InitialDirectory = pathGetDir(sFile)
			oDlg.FileName = sFile
		ElseIf (IO.Directory.Exists(sFile)) Then
			oDlg.InitialDirectory = sFile
		End If

		'optional
		oDlg.CheckFileExists = bFileMustExist
		oDlg.Title = sTitle

		' The filter is applied only when non-empty, so Nothing keeps the dialog's default.
		If (Len(sFilter)) Then
			oDlg.Filter = sFilter
		End If

		If (oDlg.ShowDialog() = DialogResult.OK) Then
			'filefilename is empty if DialogResult.Cancel
			sFile = oDlg.FileName
			Return True
		End If
	End Function
	''' <summary>
	''' Unlike the open dialog, this always seeds the folder and file name from sFile, whether or
	''' not the path exists. sFile changes only when the user confirms.
	''' </summary>
	Public Function dlgShowSaveFile(ByRef sFile As String, Optional ByVal sFilter As String = Nothing, Optional ByVal bPathMustExist As Boolean = True, Optional ByVal bAddExtension As Boolean = True, Optional ByVal sTitle As String = Nothing) As Boolean

		'display saveFileDialog box
		Dim oDlg As New SaveFileDialog

		'initialFileName
		oDlg.InitialDirectory = pathGetDir(sFile)
		oDlg.FileName = sFile

		'optional
		oDlg.CheckPathExists = bPathMustExist
		oDlg.AddExtension = bAddExtension
		oDlg.Title = sTitle

		If (Len(sFilter)) Then
			oDlg.Filter = sFilter
		End If

		If (oDlg.ShowDialog() = DialogResult.OK) Then
			'filefilename is empty if DialogResult.Cancel
			sFile = oDlg.FileName
			Return True
		End If
	End Function

	''' <summary>
	''' aCustomColors both seeds the custom palette and receives the edited palette. A Nothing array
	''' opens a restricted dialog with no custom-color section. bCustomColorsChanged is set to True
	''' when the returned palette differs in length or in any entry. The function returns True only
	''' after OK with a non-null palette. Exceptions are swallowed, giving False.
	''' </summary>
	Public Function dlgShowColorDialog(ByRef aCustomColors As Int32(), ByRef iColor As Color, ByRef bCustomColorsChanged As Boolean) As Boolean
		Try

			Dim oDlg As New ColorDialog
			oDlg.Color = iColor

			Dim custColors As Int32()
			If aCustomColors IsNot Nothing Then
				' Passing a clone means the caller's array still holds the old palette for the
				' comparison below.
				custColors = aCustomColors.Clone()
				oDlg.CustomColors = custColors
				oDlg.AnyColor = True
				oDlg.AllowFullOpen = True
				oDlg.FullOpen = True
			Else
				oDlg.AnyColor = False
				oDlg.AllowFullOpen = False
				oDlg.FullOpen = False
			End If

			If (oDlg.ShowDialog() = DialogResult.OK) Then
				iColor = oDlg.Color
				custColors = oDlg.CustomColors
				If custColors IsNot Nothing Then
					If aCustomColors Is Nothing Then
						bCustomColorsChanged = True
					Else
						Dim iIdx As Integer
						iIdx = custColors.Length
						If iIdx <> aCustomColors.Length Then
							bCustomColorsChanged = True
						Else
							iIdx -= 1
							For i As Integer = 0 To iIdx
								If custColors(i) <> aCustomColors(i) Then
									bCustomColorsChanged = True
									Exit For
								End If
							Next
						End If
					End If
					If bCustomColorsChanged Then
						' The caller's array reference is replaced only when a difference was
						' found.
						aCustomColors = custColors
					End If

					Return True
				End If
			End If
		Catch
		End Try
	End Function

	''' <summary>
	''' Serves callers that hold colors as Win32 integers. The value is converted with
	''' ColorTranslator into a Color for the dialog and back again, and iColor is left unchanged on
	''' cancel.
	''' </summary>
	Public Function dlgShowColorDialog(ByRef aCustomColors As Int32(), ByRef iColor As Integer, ByRef bCustomColorsChanged As Boolean) As Boolean

		Dim newColor As Color
		newColor = ColorTranslator.FromWin32(iColor)

		If dlgShowColorDialog(aCustomColors, newColor, bCustomColorsChanged) Then
			iColor = ColorTranslator.ToWin32(newColor)
			Return True  'no cancel
		End If
	End Function

	''' <summary>
	''' The field order and types must match the shell's BROWSEINFO structure, because it is passed
	''' by reference to SHBrowseForFolder.
	''' </summary>
	Private Structure BROWSEINFO
		Dim hwndOwner As IntPtr
		Dim pIDLRoot As IntPtr
		Dim pszDisplayName As IntPtr
		Dim lpszTitle As String
		Dim ulFlags As Integer
		Dim lpfnCallback As IntPtr
		Dim lParam As IntPtr
		Dim iImage As Integer
	End Structure

	Private Const BIF_RETURNONLYFSDIRS As Integer = 1
	Private Const BIF_DONTGOBELOWDOMAIN As Integer = 2

	Private Declare Function CoTaskMemFree Lib "ole32.dll" (ByVal hMem As IntPtr) As Integer
	Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BROWSEINFO) As IntPtr
	Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As IntPtr, ByVal lpBuffer As System.Text.StringBuilder) As Integer

	'http://www.codeproject.com/cpp/xbrowseforfolder.asp
	Public Function shlShowBrowseForFolder(ByVal sTitle As String) As String
		Dim pathids As IntPtr

		Dim bi As BROWSEINFO = Nothing

		'entire line is 1line
		Dim sBuf As System.Text.StringBuilder
		Dim hTitle As System.Runtime.InteropServices.GCHandle = _
		System.Runtime.InteropServices.GCHandle.Alloc(sTitle, _
			System.Runtime.InteropServices.GCHandleType.Pinned)

		bi.hwndOwner = IntPtr.Zero
		' Limits the selection to file-system folders.
		bi.ulFlags = BIF_RETURNONLYFSDIRS
		bi.lpszTitle = sTitle

		pathids = SHBrowseForFolder(bi)
		hTitle.Free()

		' A zero item-ID list means the user cancelled, and the function then returns Nothing.
		If (pathids.ToInt64() = 0) Then Exit Function

		'pathids = item id list returned by the shell

		sBuf = New System.Text.StringBuilder(260)
		' The shell writes the folder path into this 260-character buffer.
		SHGetPathFromIDList(pathids, sBuf)
		shlShowBrowseForFolder = sBuf.ToString

		'free the item id list
		CoTaskMemFree(pathids)
	End Function

	Public Function shlOpenFile(ByVal sFile As String) As Boolean
		Dim proc As New Process
		Dim pi As New ProcessStartInfo
		pi.FileName = sFile
		' Shell execution opens the file with whatever program is associated with it. Any failure
		' is logged through TLog and reported as False.
		pi.UseShellExecute = True

		Try
			Process.Start(pi)
			Return True
		Catch ex As Exception
			TLog.LogWrite(ex)
			Return False
		End Try
	End Function

	' resLoadIcon
	'--------------------------------------------------------------------
	Public Function resLoadIcon(ByVal asm As Reflection.Assembly, ByVal ns As String, ByVal icon As String) As Icon
		Dim s As IO.Stream

		If (asm Is Nothing) Then
			asm = Reflection.Assembly.GetExecutingAssembly()
		End If
		If (Len(ns) = 0) Then
			ns = "trig.windows"
		End If
		' Manifest resource names join the namespace and the file name with a dot. For example,
		' the defaults with "open.ico" look up "trig.windows.open.ico". When asm is Nothing, the
		' executing assembly, which holds this module, is searched. A missing resource returns
		' Nothing.
		s = asm.GetManifestResourceStream(ns + "." + icon)

		If (s Is Nothing = False) Then
			' The Icon is built inside Using, so the stream is disposed after construction.
			Using s
				Return New Icon(s)
			End Using
		End If

	End Function
	''' <summary>
	''' Uses the defaults, meaning this assembly and the "trig.windows" namespace.
	''' </summary>
	Public Function resLoadIcon(ByVal icon As String) As Icon
		Return resLoadIcon(Nothing, Nothing, icon)
	End Function
	' resLoadBitmap
	'-------------------------------------------------------------------
	Public Function resLoadBitmap(ByVal asm As Reflection.Assembly, ByVal ns As String, ByVal image As String) As Bitmap
		Dim s As IO.Stream

		If (asm Is Nothing) Then
			asm = Reflection.Assembly.GetExecutingAssembly()
		End If
		If (Len(ns) = 0) Then
			ns = "trig.windows"
		End If
		' Uses the same naming and defaults as resLoadIcon. A missing resource yields Nothing.
		s = asm.GetManifestResourceStream(ns + "." + image)

		If (s Is Nothing = False) Then
			Return New Bitmap(s)
		End If

	End Function

	Public Function resLoadBitmap(ByVal image As String) As Bitmap
		Return resLoadBitmap(Nothing, Nothing, image)
	End Function

	' resLoadBitmapFromIcon
	'-----------------------------------------------------------------------
	Public Function resLoadBitmapFromIcon(ByVal icon As String) As Bitmap
		Dim b As Icon
		b = resLoadIcon(icon)

		If (b Is Nothing = False) Then
			' A missing icon yields Nothing rather than an error.
			Return b.ToBitmap()
		End If
	End Function
	' resLoadImageListIcon
	'-----------------------------------------------------------------------
	Public Function resLoadImageListIcon(ByVal icon As String, ByVal ilist As ImageList) As Integer
		Dim b As Icon
		b = resLoadIcon(icon)

		If (b Is Nothing) Then
			Return -1
		Else
			ilist.Images.Add(b)

			' The newly added image is last in the list, so its index is Count - 1. A missing icon
			' gives -1 and the list is not touched.
			Return ilist.Images.Count - 1
		End If
	End Function

	' resSetFormIcon
	'-------------------------------------------------------------------------
	Public Sub resSetFormIcon(ByVal oFrm As Form, ByVal oIconResID As Object)
		If (oFrm Is Nothing) Then Return


	End Sub

End Module

Public Class TIconLoader
	Dim m_Mgr As System.Resources.ResourceManager

	Public Shared Function LoadIconFromResourceID(ByVal resid As String) As Icon
		Dim s As System.IO.Stream = Nothing
		Try
			' The stream is closed in Finally whether or not the Icon was built. Any failure,
			' including a missing resource, returns Nothing.
			s = TResourceReader.OpenResourceStream(resid)
			Return New Icon(s)
		Catch ex As Exception
			Return Nothing
		Finally
			If s IsNot Nothing Then s.Close()
		End Try
	End Function

	''' <summary>
	''' Builds the ResourceManager base name from the assembly name and the resource file name. For
	''' example, assembly "App" with rscFileName "Icons" gives "App.Icons". When asm is Nothing,
	''' GetCallingAssembly returns the assembly that called this constructor.
	''' </summary>
	Public Sub New(ByVal asm As Reflection.Assembly, ByVal baseName As String, ByVal rscFileName As String)

		If asm Is Nothing Then
			asm = Reflection.Assembly.GetCallingAssembly()
		End If

		If (baseName.Length = 0) Then
			baseName = asm.GetName().Name
		End If

		If Len(rscFileName) Then
			baseName = baseName + "." + rscFileName
		End If

		m_Mgr = New System.Resources.ResourceManager(baseName, asm)

	End Sub

	Public Sub New(ByVal asm As Reflection.Assembly, ByVal rscFileName As String)
		' Passing an empty base name forces the assembly-name default in the main constructor.
		Me.New(If(asm, Reflection.Assembly.GetCallingAssembly()), "", rscFileName)
	End Sub

	Public Function AddIcon(ByVal nil As TImageList, ByVal rscName As String, ByVal localName As String) As Integer
		Dim ic As Icon

		Try
			' A missing resource, a non-Icon object or a name already used in nil raises an
			' exception here, and -1 is returned.
			ic = CType(m_Mgr.GetObject(rscName), Icon)
			Return nil.AddIcon(ic, localName)
		Catch ex As Exception
			Return -1
		End Try
	End Function

	Public Function LoadIcon(ByVal rscName As String) As Icon
		Try
			Return CType(m_Mgr.GetObject(rscName), Icon)
		Catch
			Return Nothing
		End Try
	End Function

	Public Function LoadBitmapFromIcon(ByVal rscName As String) As Bitmap
		Try
			' A failed load returns Nothing from LoadIcon, so ToBitmap throws and this function
			' returns Nothing.
			Return LoadIcon(rscName).ToBitmap()
		Catch
		End Try

	End Function

End Class


Public Class TImageList
	Dim m_ImageList As ImageList
	''' <summary>
	''' Maps each name to its image index. Hashtable.Add throws on a duplicate or Nothing name after
	''' the image has already been added.
	''' </summary>
	Dim m_Names As New Hashtable

	Public Sub New()
		m_ImageList = New ImageList
	End Sub

	Public Sub New(ByVal imgList As ImageList)
		' The name table starts empty, so any images already in imgList cannot be found by name.
		m_ImageList = imgList
	End Sub

	Public Function AddImage(ByVal ic As System.Drawing.Image, ByVal name As String) As Integer
		Dim i As Integer
		m_ImageList.Images.Add(ic)
		' The index is read right after adding, so it refers to the image just appended.
		i = m_ImageList.Images.Count - 1
		m_Names.Add(name, i)
		Return i
	End Function

	Public Function AddIcon(ByVal ic As System.Drawing.Icon, ByVal name As String) As Integer
		Dim i As Integer
		m_ImageList.Images.Add(ic)
		i = m_ImageList.Images.Count - 1
		m_Names.Add(name, i)
		Return i
	End Function

	Public Function GetImageIndex(ByVal name As String) As Integer
		If name Is Nothing Then Return -1

		Dim obj As Object
		' A name that was never added returns Nothing from the Hashtable, which becomes -1.
		obj = m_Names(name)

		If obj Is Nothing Then
			Return -1
		Else
			Return CInt(obj)
		End If
	End Function

	Public ReadOnly Property ImageList() As ImageList
		Get
			Return m_ImageList
		End Get
	End Property
End Class

End Namespace

' Builds a two-pane view host: a left-docked, scrollable menu of nested, themed items and, to its
' right behind a splitter, a content pane with a title bar above the area where views are shown.
' DblInitMenu creates one tree of PanelItems from the project and each of its data files, records
' every item in m_items and every item with a view descriptor in m_reg under that descriptor's ID.
' Clicking an item goes to DblSelectMenuItem, which moves the selection highlight, collapses other
' file groups, asks the base host to open the item's view and then rebuilds the title. Collapse
' state and menu width are stored in the project settings and put back after the menu is rebuilt.
Imports prisarex.ui
Imports trig

Public Class DblMainViewVPanel
	Inherits DblViewHost

#Region "Declarations"

	Private Const SettingsId As String = "vpanel"
	Private Const SettingsItemId As String = "vpanel.{0}"
	''' <summary>
	''' Setting key for one property of one menu item, filled with the descriptor ID and a property
	''' name ("collapsed" or "mwidth").
	''' </summary>
	Private Const SettingsItemPropId As String = "vpanel.{0}.{1}"

	''' <summary>
	''' Heading1 marks top-level groups (the project and each data file), Heading2 marks sections
	''' inside a file, and Item marks leaf entries.
	''' </summary>
	Private Enum PanelItemType
		Item
		Heading1
		Heading2
	End Enum

	''' <summary>
	''' One menu entry: a header button docked at the top, with any child entries added below it as
	''' controls of this same panel, so nesting in the menu follows control nesting.
	''' </summary>
	Private Class PanelItem
		Inherits Panel
		Implements IDblCommandTarget

		Private pp As DblMainViewVPanel
		Private cmd As DblButton
		''' <summary>
		''' True once a style has been assigned through DblStyle; DblUpdateStyle then keeps that
		''' style and does not look one up from the theme.
		''' </summary>
		Private m_cstl As Boolean
		Private m_stl, m_stl_hot, m_stl_sel As DblTheme.Style

		Private m_type As PanelItemType
		Private m_clickable As Boolean = True
		Private m_viewdescr As DblViewDescr
		Private m_selected As Boolean = False
		''' <summary>
		''' Last command received by Execute, kept so that the text committed after a "rename" edit
		''' can be sent back as that command.
		''' </summary>
		Private m_ccmd As String
		Private m_ctext As Boolean


		Public Sub New(ByVal pp As DblMainViewVPanel)

			Me.pp = pp

			cmd = New DblButton
			With cmd
				.AutoSize = False
				.Dock = DockStyle.Top
				.TabStop = False
			End With


			AddHandler cmd.SizeChanged, AddressOf HandleSizeChange
			AddHandler cmd.MouseEnter, AddressOf HandleMouseEnter
			AddHandler cmd.MouseLeave, AddressOf HandleMouseLeave
			AddHandler cmd.Click, AddressOf HandleClick
			AddHandler cmd.DoubleClick, AddressOf HandleDoubleClick
			AddHandler cmd.DblTextChangeCommited, AddressOf HandleDblTextChangeCommited

			Me.Controls.Add(cmd)
			Me.AutoSize = True
			Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
			Me.Dock = DockStyle.Top

		End Sub

		''' <summary>
		''' The left indentation depends on ancestor items, so it has to be recomputed whenever the
		''' item is moved under a different parent.
		''' </summary>
		Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)

			DblUpdateStyle()
			MyBase.OnParentChanged(e)

		End Sub


		''' <summary>
		''' Walks up from the direct parent, never this item itself, and returns the nearest
		''' ancestor PanelItem of the given type, or Nothing once the chain runs out.
		''' </summary>
		Public Function DblGetParent(ByVal type As PanelItemType) As PanelItem

			Dim wc As Control = Me
			Do
				wc = wc.Parent
				If wc Is Nothing Then Exit Do
				If TypeOf wc Is PanelItem Then
					Dim wpi As PanelItem = DirectCast(wc, PanelItem)
					If wpi.DblItemType = type Then Return wpi
				End If
			Loop

			Return Nothing

		End Function

		''' <summary>
		''' Resolves the normal, hot and selected styles from the item type, then sets the button's
		''' font, color, height and padding.
		''' </summary>
		Private Sub DblUpdateStyle()

			If Not (m_cstl AndAlso m_stl IsNot Nothing) Then
				Dim style As String
				Select Case m_type
					Case PanelItemType.Heading1 : style = "/Menu/h1"
					Case PanelItemType.Heading2 : style = "/Menu/h2"
					Case Else : style = "/Menu/item"
				End Select
				m_stl = DblTheme.Current.GetStyle(style)
				m_stl_hot = DblTheme.Current.GetStyle(style & "/hot")
				m_stl_sel = DblTheme.Current.GetStyle(style & "/selected")
			End If

			Dim s As DblTheme.Style = DblStyle
			If s.Font IsNot Nothing Then cmd.Font = s.Font
			If Not s.ForeColor.IsEmpty Then cmd.ForeColor = s.ForeColor.Color

			' A style height of 0 means automatic: the font height, or the image height if taller.
			' With font 15 and a 32-pixel image, and a top padding of 4, the button is 32 + 4 = 36
			' pixels high.
			Dim sh As Integer = s.Size.Height
			If sh = 0 Then
				sh = cmd.Font.Height
				If DblImage IsNot Nothing Then sh = Math.Max(sh, DblImage.Height)
			End If

			' Indentation adds up: an item with left padding 8, under a Heading2 with 12, under a
			' Heading1 with 4, ends up with 8 + 12 + 4 = 24. The loop stops at the first parent
			' that is not a PanelItem.
			Dim p As Padding = s.Padding
			Dim wc As Control = Me.Parent
			Do While wc IsNot Nothing AndAlso TypeOf wc Is PanelItem
				p.Left += CType(wc, PanelItem).DblStyle.Padding.Left
				wc = wc.Parent
			Loop

			sh += p.Top

			' Bottom padding goes on the panel instead of the button, so the gap falls below the
			' item's children as well.
			cmd.Padding = New Padding(p.Left, p.Top, p.Right, 0)
			cmd.Height = sh
			Padding = New Padding(0, 0, 0, p.Bottom)

			DblUpdateBackground()

		End Sub

		Private Sub DblUpdateBackground()

			' The mouse position is turned into this panel's client coordinates, the same space as
			' the docked button's bounds, so the hot state is correct even when layout moved the
			' item under a still cursor.
			Dim wh As Boolean = cmd.Bounds.Contains(PointToClient(Control.MousePosition))
			DblSetBackground(wh)

		End Sub

		Private Sub DblSetBackground(ByVal hot As Boolean)

			' Items that are not clickable always use the plain style; otherwise hover takes
			' precedence over selection.
			Dim dst As DblTheme.Style = m_stl
			If m_clickable Then
				If hot Then
					dst = m_stl_hot
				ElseIf Me.m_selected Then
					dst = m_stl_sel
				End If
			End If
			cmd.DblStyle = dst
			cmd.Invalidate()

		End Sub

		Private Sub HandleSizeChange(ByVal sender As Object, ByVal e As EventArgs)
			DblUpdateBackground()
		End Sub

		Private Function DblGetText() As String

			' Text set explicitly, or the lack of a descriptor, wins; otherwise the host's menu
			' text for the descriptor is used, so renames and project changes appear after
			' DblUpdateText.
			If m_ctext OrElse m_viewdescr Is Nothing Then
				Return MyBase.Text
			Else
				Return pp.DblGetMenuText(Me.m_viewdescr)
			End If

		End Function

		Public Sub DblUpdateText()

			Dim t As String = DblGetText()
			MyBase.Text = t
			cmd.Text = t

		End Sub

		''' <summary>
		''' Hides or shows every child except the header button. The project item is left alone here
		''' because its collapse narrows the menu instead (see DblToggleItemStatus).
		''' </summary>
		Public Sub DblCollapse(ByVal collapse As Boolean)

			If Me Is pp.m_prjitem Then Exit Sub

			DblCollapsed = collapse
			For Each c As Control In Me.Controls
				If c Is Me.cmd Then Continue For
				c.Visible = Not collapse
			Next

		End Sub

		Private Sub HandleMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
			If Not m_clickable Then Exit Sub
			DblSetBackground(False)
		End Sub

		Private Sub HandleMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
			If Not m_clickable Then Exit Sub
			DblSetBackground(True)
		End Sub

		Private Sub HandleClick(ByVal sender As Object, ByVal e As EventArgs)
			DoClick(False)
		End Sub

		Private Sub HandleDoubleClick(ByVal sender As Object, ByVal e As EventArgs)
			DoClick(True)
		End Sub

		Private Sub DoClick(ByVal dbl As Boolean)

			' A click the button reports as a toggle only expands or collapses the item; other
			' clicks open the view, but only on clickable items.
			If cmd.DblMouseClickToggles() Then
				pp.DblToggleItemStatus(Me)
			Else
				If Not m_clickable Then Exit Sub
				If dbl Then
					pp.DblSelectMenuItem(Me, DblViewOpenMode.VrcDblClicked)
				Else
					pp.DblSelectMenuItem(Me, DblViewOpenMode.VrcClicked)
				End If
			End If

		End Sub

		Friend ReadOnly Property DblButton() As DblButton
			Get
				Return cmd
			End Get
		End Property

		Public Overloads Property DblStyle() As DblTheme.Style
			Get
				Return m_stl
			End Get
			Set(ByVal value As DblTheme.Style)
				m_stl = value
				' Assigning Nothing clears the flag, so the theme style for the item type is
				' looked up again.
				m_cstl = Not (m_stl Is Nothing)
				DblUpdateStyle()
			End Set
		End Property

		Public Property DblItemType() As PanelItemType
			Get
				Return m_type
			End Get
			Set(ByVal value As PanelItemType)
				m_type = value
				DblUpdateStyle()
			End Set
		End Property

		Public Overrides Property Text() As String
			Get
				Return DblGetText()
			End Get
			Set(ByVal value As String)
				' Nothing switches the item back to text from its descriptor; any other value
				' sticks until it is reset that way.
				If value Is Nothing Then
					m_ctext = False
				Else
					m_ctext = True
					MyBase.Text = value
				End If
				DblUpdateText()
			End Set
		End Property

		Public Property DblImage() As Image
			Get
				Return cmd.DblImage
			End Get
			Set(ByVal value As Image)
				cmd.DblImage = value
				DblUpdateStyle()
			End Set
		End Property

		Public Property DblToggleOnImage() As Image
			Get
				Return cmd.DblToggleOnImage
			End Get
			Set(ByVal value As Image)
				cmd.DblToggleOnImage = value
			End Set
		End Property

		Public Property DblToggleOffImage() As Image
			Get
				Return cmd.DblToggleOffImage
			End Get
			Set(ByVal value As Image)
				cmd.DblToggleOffImage = value
			End Set
		End Property

		Public Property DblCollapsed() As Boolean
			Get
				Return cmd.DblCollapsed
			End Get
			Set(ByVal value As Boolean)
				cmd.DblCollapsed = value
			End Set
		End Property

		Public Property DblSelected() As Boolean
			Get
				Return m_selected
			End Get
			Set(ByVal value As Boolean)
				' No-op when unchanged, which avoids repaints as DblSelectMenuItem clears the
				' selection on every item.
				If value = m_selected Then Exit Property
				m_selected = value
				DblUpdateBackground()
			End Set
		End Property

		Public Property DblClickable() As Boolean
			Get
				Return m_clickable
			End Get
			Set(ByVal value As Boolean)
				If m_clickable = value Then Exit Property
				m_clickable = value
				DblUpdateBackground()
			End Set
		End Property

		Public ReadOnly Property DblId() As String
			Get
				If m_viewdescr Is Nothing Then Return Nothing
				Return m_viewdescr.ID
			End Get
		End Property

		Public Property DblViewDescr() As DblViewDescr
			Get
				Return m_viewdescr
			End Get
			Set(ByVal value As DblViewDescr)
				m_viewdescr = value
				DblUpdateText()
				' The context menu follows the descriptor, so descriptor-less headings have none.
				If m_viewdescr Is Nothing Then
					cmd.ContextMenuStrip = Nothing
				Else
					cmd.ContextMenuStrip = m_viewdescr.ContextMenu
				End If
			End Set
		End Property

		Public ReadOnly Property DblFile() As DblDatafile
			Get
				If m_viewdescr Is Nothing Then Return Nothing
				Return m_viewdescr.File
			End Get
		End Property

		''' <summary>
		''' The parameter hides the button field named cmd, which is why the button is reached
		''' through Me.cmd here.
		''' </summary>
		Public Sub Execute(ByVal cmd As String, ByVal data As Object) Implements IDblCommandTarget.Execute

			' The lowercased command is kept so the later commit handler can resend it; "rename"
			' only starts inline editing, and every other command goes straight to the descriptor.
			m_ccmd = NStr(cmd).ToLower
			Select Case m_ccmd
				Case "rename"
					Me.cmd.DblStartEditMode()
				Case Else
					If m_viewdescr Is Nothing Then Exit Sub
					m_viewdescr.Execute(cmd, data)
			End Select

		End Sub

		''' <summary>
		''' Raised when inline editing ends: the stored command and the new text go to the
		''' descriptor, and then the text is read back from it.
		''' </summary>
		Private Sub HandleDblTextChangeCommited(ByVal sender As Object, ByVal e As EventArgs)

			If m_viewdescr Is Nothing Then Exit Sub
			m_viewdescr.Execute(m_ccmd, cmd.Text)
			DblUpdateText()

		End Sub

	End Class

	Private pmenu As DblPanel
	Private psplit As DblSplitter
	Private pcnt As DblPanel
	Private pcntTitle As PanelItem
	Private pcntContents As Panel
	Private WithEvents hlpbt As CheckBox

	''' <summary>
	''' View ID to menu item, compared case-insensitively under the current culture; a later item
	''' with the same ID replaces the earlier one.
	''' </summary>
	Private m_reg As New Dictionary(Of String, PanelItem)(StringComparer.CurrentCultureIgnoreCase)
	''' <summary>
	''' Every menu item in creation order, parents before children; the content title item is not
	''' part of it.
	''' </summary>
	Private m_items As New List(Of PanelItem)
	''' <summary>
	''' Both point at the project heading built by DblInitMenu.
	''' </summary>
	Private m_prjitem, m_defitem As PanelItem
	Private m_selectedItem As PanelItem
	''' <summary>
	''' Guards DblSelectMenuItem against a call made while a selection is still in progress.
	''' </summary>
	Private m_selecting As Boolean

	''' <summary>
	''' Menu width saved before the project item narrowed the menu to m_collapsedWidth, so expanding
	''' can restore it.
	''' </summary>
	Private m_expWidth As Integer
	Private m_collapsedWidth As Integer = 60

#End Region

#Region "Initialisation"

	Public Sub New()

		MyBase.New()
		Me.InitializeComponent()
		InitControls()

	End Sub

	''' <summary>
	''' Builds the fixed layout. Menu items are created later, in DblInitMenu.
	''' </summary>
	Private Sub InitControls()

		Dim wstl As DblTheme.Style = DblTheme.Current.GetStyle("/View")

		pcnt = New DblPanel()
		pcnt.Name = "pcnt"
		pcnt.Style = wstl
		pcnt.Dock = DockStyle.Fill

		pcntTitle = New PanelItem(Me)
		pcntTitle.Name = "pcntTitle"
		pcntTitle.Dock = DockStyle.Top
		pcntTitle.DblClickable = False
		pcntTitle.DblStyle = wstl.GetStyle("Title")

		hlpbt = New CheckBox
		With hlpbt
			.Text = String.Empty
			.Appearance = Appearance.Button
			.Image = wstl.Theme.Icons.HelpBmp16
			.ImageAlign = ContentAlignment.MiddleCenter
			.FlatStyle = FlatStyle.Flat
			.FlatAppearance.BorderSize = 0
			.FlatAppearance.CheckedBackColor = Color.Transparent
			.FlatAppearance.MouseOverBackColor = Color.FromArgb(255, 255, 231, 162)
			.FlatAppearance.MouseDownBackColor = .FlatAppearance.MouseOverBackColor
			.BackColor = Color.Transparent
			.Size = New Size(24, 24)
			.Anchor = AnchorStyles.Right
		End With
		With pcntTitle.DblButton
			' Places the help button 6 pixels from the right edge of the title button and centers
			' it vertically: for a 300 × 40 button this gives (270, 8). The right anchor keeps
			' that gap when the title widens.
			hlpbt.Location = New Point(.Width - (hlpbt.Width + 6), (.Height - hlpbt.Height) \ 2)
			.Controls.Add(hlpbt)
		End With

		pcntContents = New Panel()
		pcntContents.Name = "pcntContents"
		pcntContents.Dock = DockStyle.Fill
		pcnt.DblAddControl(pcntContents)
		pcnt.DblAddControl(pcntTitle)
		' The content panel is the container the base host shows views in.
		m_cnt = pcntContents

		pmenu = New DblPanel()
		pmenu.Name = "pmenu"
		pmenu.Style = DblTheme.Current.GetStyle("/Menu")
		pmenu.Dock = DockStyle.Left
		pmenu.AutoScroll = True

		psplit = New DblSplitter()
		psplit.Name = "psplit"
		psplit.Dock = DockStyle.Left
		psplit.Width = 6
		psplit.Style = DblTheme.Current.GetStyle("/ViewHost/Splitter")
		psplit.DblResizedControl = pmenu

		' WinForms docks from the back of the z-order, so adding the fill pane first and the menu
		' last puts the menu at the far left, the splitter next to it, and leaves the rest to the
		' content pane.
		Me.Controls.Add(pcnt)
		Me.Controls.Add(psplit)
		Me.Controls.Add(pmenu)

	End Sub

	Protected Overrides Sub DblInitialiser()

		DblInitMenu()

	End Sub

#End Region

#Region "Views"

	Public Overrides Sub DblOpenView(ByVal descr As DblViewDescr, ByVal mode As DblViewOpenMode)

		' The result of the ID overload is dropped, so an unknown ID does nothing here.
		DblOpenView(descr.ID, mode)

	End Sub

	Public Overrides Function DblOpenView(ByVal id As String, ByVal mode As DblViewOpenMode) As Boolean

		Dim wpi As PanelItem = Nothing
		' Only IDs registered by DblInitMenu can be opened; others return False with the selection
		' unchanged.
		If Not m_reg.TryGetValue(id, wpi) Then Return False
		DblSelectMenuItem(wpi, mode)
		Return True

	End Function

	Public Overrides Sub DblOpenDefaultView(ByVal mode As DblViewOpenMode)

		DblSelectMenuItem(m_defitem, mode)

	End Sub

	Public Overrides Sub DblHandleViewStateChange()

		MyBase.DblHandleViewStateChange()
		' The menu takes input only while the host is in its normal state.
		pmenu.Enabled = (DblState = DblViewState.VhsNormal)

	End Sub

	Protected Overrides Sub DblHandleException(ByVal ex As Exception)

		DblExceptionDlg.DisplayException(ex)

	End Sub

#End Region

#Region "Menu"

	Protected Overrides Sub DblActualiserNomProjet()
		DblUpdateTexts()
	End Sub

	Protected Overrides Sub DblActualiserFichier(ByVal f As DblDatafile)
		DblUpdateTexts()
	End Sub

	Private Sub DblInitMenu()

		' Expanded state of the old items by ID, so a rebuild does not lose it; a repeated ID
		' among the current items makes Add throw.
		Dim expd As New Dictionary(Of String, Boolean)

		For Each wi As PanelItem In m_items
			Dim wid As String = wi.DblId
			If wid IsNot Nothing Then
				expd.Add(wid, Not wi.DblCollapsed)
			End If
			If wi.Parent IsNot Nothing Then wi.Parent.Controls.Remove(wi)
			wi.Dispose()
		Next
		m_items.Clear()
		m_reg.Clear()

		Dim wstl As DblTheme.Style = DblTheme.Current.GetStyle("/Menu")

		Dim wp As PanelItem = DblAddMenuItem(New DblProjetViewDescr(m_prj), Nothing, PanelItemType.Heading1)
		' The project heading gets a 32 × 32 bitmap taken from the themed application icon; the
		' Icon is disposed once the bitmap is made.
		Using wico As New Icon(DblTheme.DblIcon, 32, 32)
			wp.DblImage = wico.ToBitmap
		End Using
		wp.DblToggleOffImage = wstl.GetIconAsBitmap("chv_left", My.Resources.chv_left)
		wp.DblToggleOnImage = wstl.GetIconAsBitmap("chv_right", My.Resources.chv_right)
		' The project heading is both the default view and the item whose collapse narrows the
		' menu.
		m_defitem = wp
		m_prjitem = wp

		DblAddMenuItem(GetType(DblFileLoaderView), Nothing, wp)

		Dim dfilb As Bitmap = wstl.GetIconAsBitmap("table", My.Resources.dfile, New Size(32, 32))
		Dim dfexpb As Bitmap = wstl.GetIconAsBitmap("chv_down", My.Resources.chv_down)
		Dim dfcolb As Bitmap = wstl.GetIconAsBitmap("chv_up", My.Resources.chv_up)

		For Each d As DblDatafile In m_prj.Fichiers

			Dim dp As PanelItem = DblAddMenuItem(New DblFileViewDescr(d), Nothing, PanelItemType.Heading1)
			dp.DblImage = dfilb
			dp.DblToggleOnImage = dfexpb
			dp.DblToggleOffImage = dfcolb

			Dim dc As PanelItem = DblAddMenuItem(GetType(DblFileStatsCorrView), d, dp, PanelItemType.Heading2)
			dc.Text = My.Resources.menu_cor
			DblAddMenuItem(GetType(DblCorrectionAutoView), d, dc)
			' Views that list records are built only for files of at most 50,000 records, and the
			' town-correction view also needs both the town and postal code fields.
			If d.RecordCount <= 50000 Then
				If d.ChampId(DblFieldId.Ville) IsNot Nothing AndAlso d.ChampId(DblFieldId.CPostal) IsNot Nothing Then DblAddMenuItem(GetType(DblCorrectionCommunesView), d, dc)
				If d.ChampId(DblFieldId.Prénom) IsNot Nothing Then DblAddMenuItem(GetType(DblCorrectionPrenomsView), d, dc)
				If d.ChampId(DblFieldId.Civilité) IsNot Nothing Then DblAddMenuItem(GetType(DblCorrectionCivilitesView), d, dc)
				DblAddMenuItem(GetType(DblCorrectionManuelleView), d, dc)
			End If
			DblAddMenuItem(GetType(DblCorrectionReportsView), d, dc)

			Dim dd As PanelItem = DblAddMenuItem(GetType(DblFileStatsDdblView), d, dp, PanelItemType.Heading2)
			dd.Text = My.Resources.menu_Dedou
			' Dedou marking and reports exist only once the file has a dedou date other than the
			' null date; processing is always offered.
			If d.DdblDate <> trig.TDateTime.NullDate Then
				If d.RecordCount <= 50000 Then
					DblAddMenuItem(New DblDedouPointageViewDescr(d), dd)
				End If
				DblAddMenuItem(New DblDedouReportsViewDescr(d), dd)
			End If
			DblAddMenuItem(New DblDedouTraitementViewDescr(d), dd)

			Dim de As PanelItem = DblAddMenuItem(GetType(DblFileStatsDedupView), d, dp, PanelItemType.Heading2)
			de.Text = My.Resources.menu_Dedup
			' Dedup marking and reports need a reference file, and marking needs both files at no
			' more than 50,000 records.
			If d.DdpFichierRéférence IsNot Nothing Then
				If d.RecordCount <= 50000 AndAlso d.DdpFichierRéférence.RecordCount <= 50000 Then
					DblAddMenuItem(New DblDedupPointageViewDescr(d), de)
				End If
				DblAddMenuItem(New DblDedupReportsViewDescr(d), de)
			End If
			DblAddMenuItem(New DblDedupTraitementViewDescr(d), de)

		Next

		' Items recorded as collapsed are toggled. This relies on rebuilt items starting
		' expanded. The project item is only marked collapsed: the menu kept its narrow width.
		For Each wid As String In expd.Keys
			Dim wi As PanelItem = Nothing
			If m_reg.TryGetValue(wid, wi) Then
				If Not expd.Item(wid) Then
					If wi Is m_prjitem Then
						wi.DblCollapsed = True
					Else
						DblToggleItemStatus(wi)
					End If
				End If
			End If
		Next

	End Sub

	''' <summary>
	''' Central factory that every other overload calls.
	''' </summary>
	Private Function DblAddMenuItem(ByVal vd As DblViewDescr, ByVal parent As Control, ByVal type As PanelItemType) As PanelItem

		Dim wp As New PanelItem(Me)
		' The type is set first so that the theme style is resolved; adding the item to its parent
		' later recomputes the indentation through OnParentChanged.
		wp.DblItemType = type
		Me.m_items.Add(wp)
		If vd IsNot Nothing Then
			wp.DblViewDescr = vd
			m_reg(vd.ID) = wp
		Else
			' An item without a descriptor has no view to open, so it never highlights or responds
			' to clicks.
			wp.DblClickable = False
		End If

		If parent Is Nothing Then
			pmenu.DblAddControl(wp)
		Else
			parent.Controls.Add(wp)
		End If
		' Bringing each new item to the front makes WinForms dock it after its earlier siblings,
		' so items stack below the header button in creation order.
		wp.BringToFront()

		Return wp

	End Function

	Private Function DblAddMenuItem(ByVal viewType As Type, ByVal file As DblDatafile, ByVal parent As Control, ByVal type As PanelItemType) As PanelItem

		Dim vd As DblViewDescr
		' A null view type gives a descriptor-less heading.
		If viewType IsNot Nothing Then
			vd = New DblViewDescr(viewType, file)
		Else
			vd = Nothing
		End If

		Return DblAddMenuItem(vd, parent, type)

	End Function

	Private Function DblAddMenuItem(ByVal vd As DblViewDescr, ByVal parent As Control) As PanelItem
		Return DblAddMenuItem(vd, parent, PanelItemType.Item)
	End Function

	Private Function DblAddMenuItem(ByVal viewType As Type, ByVal file As DblDatafile, ByVal parent As Control) As PanelItem
		Return DblAddMenuItem(viewType, file, parent, PanelItemType.Item)
	End Function

	Private Function DblAddMenuItem(ByVal parent As Control, ByVal type As PanelItemType) As PanelItem
		Return DblAddMenuItem(Nothing, Nothing, parent, type)
	End Function

#End Region

#Region "Selection"

	Private Sub DblSelectMenuItem(ByVal pi As PanelItem, ByVal openMode As DblViewOpenMode)

		' Items without a descriptor are ignored, and so is a call made during a selection already
		' in progress.
		If m_selecting Then Exit Sub
		If pi Is Nothing Then Exit Sub
		If pi.DblViewDescr Is Nothing Then Exit Sub

		m_selecting = True
		Try

			m_selectedItem = Nothing
			For Each wi As PanelItem In m_items
				If wi Is pi Then Continue For
				wi.DblSelected = False
			Next
			m_selectedItem = pi

			pi.DblSelected = True
			pi.DblCollapse(False)

			' The enclosing file or project heading is highlighted as well, marking the group that
			' holds the selection.
			Dim wg As PanelItem = pi.DblGetParent(PanelItemType.Heading1)
			If wg IsNot Nothing Then
				wg.DblSelected = True
			End If

			' Selecting in a file group collapses every other file heading; selecting the project
			' item or anything under it leaves the groups as they are.
			If pi IsNot Me.m_prjitem AndAlso wg IsNot Me.m_prjitem Then
				For Each o As PanelItem In Me.m_items
					If o.DblItemType <> PanelItemType.Heading1 Then Continue For
					If o Is pi Then Continue For
					If o Is wg Then Continue For
					If o Is m_prjitem Then Continue For
					o.DblCollapse(True)
				Next
			End If

			' The view opens only after the menu state is settled; the Finally clears the guard
			' even if opening throws.
			MyBase.DblOpenView(pi.DblViewDescr, openMode)
			DblUpdateTitle()

		Finally

			m_selecting = False

		End Try

	End Sub

	Private Sub DblUpdateTitle()

		If m_selectedItem Is Nothing Then
			pcntTitle.Text = String.Empty
			pcntTitle.DblImage = Nothing
		Else
			Dim c As PanelItem = m_selectedItem.DblGetParent(PanelItemType.Heading1)
			pcntTitle.Text = m_selectedItem.Text
			' A top-level selection has no Heading1 ancestor; its title text is reset to Nothing
			' so it comes from the descriptor assigned below.
			If c Is Nothing OrElse c Is m_selectedItem Then
				pcntTitle.DblImage = m_selectedItem.DblImage
				pcntTitle.Text = Nothing
			Else
				pcntTitle.DblImage = m_selectedItem.DblImage
				If pcntTitle.DblImage Is Nothing Then
					pcntTitle.DblImage = c.DblImage
				End If
				' A nested selection is shown as "group / item", for example a file name followed
				' by a section name, with the group's image used when the item has none.
				pcntTitle.Text = String.Format("{0} / {1}", DblGetMenuText(c.DblViewDescr), m_selectedItem.Text)
			End If
			' Setting the descriptor also gives the title its context menu and lets "rename" on
			' the title reach the selected view.
			pcntTitle.DblViewDescr = m_selectedItem.DblViewDescr
		End If

	End Sub

#End Region

#Region "Main updating"

	''' <summary>
	''' Runs when the project name or a file changes, since menu and title texts come from
	''' descriptors.
	''' </summary>
	Private Sub DblUpdateTexts()

		DblUpdateTitle()
		For Each wi As PanelItem In m_items
			wi.DblUpdateText()
		Next
		Me.Refresh()

	End Sub

#End Region

#Region "Status"

	''' <summary>
	''' Flips the collapsed state. For the project item it changes the menu width: with a width of
	''' 250, collapsing saves 250 and sets 60, and expanding sets 250 again.
	''' </summary>
	Private Sub DblToggleItemStatus(ByVal i As PanelItem)

		Dim ncps As Boolean = Not i.DblCollapsed
		If i Is Me.m_prjitem Then
			i.DblCollapsed = ncps
			If ncps Then
				m_expWidth = pmenu.Width
				pmenu.Width = m_collapsedWidth
			Else
				pmenu.Width = m_expWidth
			End If
		Else
			i.DblCollapse(ncps)
		End If
		i.Refresh()

	End Sub

#End Region

#Region "Serialisation"

	Public Overrides Sub DblSaveSettings()

		MyBase.DblSaveSettings()
		If m_prj Is Nothing Then Exit Sub

		Dim vd As DblViewDescr
		Dim sn As String
		Dim c As Integer
		For Each wit As PanelItem In m_items
			vd = wit.DblViewDescr
			If vd Is Nothing Then Continue For
			sn = String.Format(SettingsItemPropId, vd.ID, "collapsed")
			' Only collapsed items are stored, as 1; an expanded item's key is removed, so a
			' missing key means expanded.
			If Not wit.DblCollapsed Then
				m_prj.Settings.Remove(sn)
			Else
				m_prj.Settings.Set(sn, 1)
			End If
		Next
		sn = String.Format(SettingsItemPropId, m_prjitem.DblViewDescr.ID, "mwidth")
		' While collapsed, the width saved is the expanded width, so a restore never opens a menu
		' only 60 pixels wide.
		If Not Me.m_prjitem.DblCollapsed Then
			c = pmenu.Width
		Else
			c = m_expWidth
		End If
		m_prj.Settings.Set(sn, c)

	End Sub

	Public Overrides Sub DblRestoreSettings()

		MyBase.DblRestoreSettings()
		If m_prj Is Nothing Then Exit Sub

		Dim vd As DblViewDescr

		' 0 means no width was stored. The width is applied before the toggles below so that
		' collapsing the project item saves this restored width.
		Dim sn As String = String.Format(SettingsItemPropId, m_prjitem.DblViewDescr.ID, "mwidth")
		Dim c As Integer = m_prj.Settings.GetInteger(sn, 0)
		If c <> 0 Then pmenu.Width = c

		' Toggling assumes items start out expanded, which holds right after DblInitMenu.
		For Each wit As PanelItem In m_items
			vd = wit.DblViewDescr
			If vd Is Nothing Then Continue For
			If 0 <> m_prj.Settings.GetInteger(String.Format(SettingsItemPropId, vd.ID, "collapsed"), 0) Then
				DblToggleItemStatus(wit)
			End If
		Next

	End Sub

#End Region

	''' <summary>
	''' Connected through the WithEvents field; it opens the host's help.
	''' </summary>
	Private Sub hlpbt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles hlpbt.Click
		DblShowHelp()
	End Sub

End Class

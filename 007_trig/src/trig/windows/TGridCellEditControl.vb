Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports trig.windows.TDrawing
Imports trig.trig_lib

Namespace trig.windows

#Region "fixed_TGridListEditControl"
''' <summary>
''' wraps a standard windows list combo control so it can hook into the
''' Grids Edit functionality. Lists don't allow In Place editing.
''' </summary>
Public Class TGridListEditControl
    Implements ITGridEditControl

    ''' <summary>
    ''' Row and Column are single bits and Cell is both.
    ''' </summary>
    Public Enum ListCacheLevel
        Disable = 0
        Row = 1
        Column = 2
        Cell = 3
    End Enum

    '''<summary>
    '''Defines the minimum width of the drop down list of the combo.
    ''' </summary>

    Private Const MinDropDrownWidth As Integer = 150

    Private m_Grid As TGrid
    Private WithEvents m_Combo As CellComboBox

    ''' <summary>
    ''' True from StartEdit or focus entering the combo until commit, abort, Hide or EnterCell.
    ''' </summary>
    Private mbInEdit As Boolean

    ''' <summary>
    ''' Constructor - creates the combo control and adds it to the grid
    ''' </summary>
    Public Sub New(ByVal parentGrid As TGrid)
        m_Grid = parentGrid

        m_Combo = New CellComboBox
        m_Combo.DropDownStyle = ComboBoxStyle.DropDown
        ' Hidden until EnterCell or StartEdit places it over a cell.
        m_Combo.Hide()

        AddHandler m_Combo.KeyDown, AddressOf m_Combo_KeyDown
        AddHandler m_Combo.DropDown, AddressOf m_Combo_DropDown
        AddHandler m_Combo.Enter, AddressOf m_Combo_Enter

        ' As a child of the grid, the bounds passed to SetBounds are in grid client coordinates.
        m_Grid.Controls.Add(m_Combo)

        mbInEdit = False
    End Sub

#Region "Properties"
    ' Additional properties
    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler m_Combo.KeyDown, AddressOf m_Combo_KeyDown
        RemoveHandler m_Combo.DropDown, AddressOf m_Combo_DropDown
        RemoveHandler m_Combo.Enter, AddressOf m_Combo_Enter

        ' After this m_Combo is Nothing and IsVisible returns False.
        m_Combo.Dispose()
        m_Combo = Nothing
    End Sub

    Public ReadOnly Property Grid() As TGrid Implements ITGridEditControl.Grid
        Get
            Return m_Grid
        End Get
    End Property

    Public Property DropDownStyle() As ComboBoxStyle
        Get
            Return m_Combo.DropDownStyle
        End Get
        Set(ByVal Value As ComboBoxStyle)
            m_Combo.DropDownStyle = Value
        End Set
    End Property

    Public Property MaxDropDownItems() As Integer
        Get
            Return m_Combo.MaxDropDownItems
        End Get
        Set(ByVal Value As Integer)
            m_Combo.MaxDropDownItems = Value
        End Set
    End Property


    ''' <summary>
    ''' Sets the width of the drop down. When this is set, the auto width feature
    ''' is turned off.
    ''' </summary>
    Public Property DropDownWidth() As Integer
        Get
            Return m_Combo.DropDownWidth
        End Get
        Set(ByVal Value As Integer)
            m_Combo.DropDownWidth = Value
            'Stop base class from attempting to resize
            m_DropDownWidthAuto = False
        End Set
    End Property

    Private m_DropDownWidthAuto As Boolean = True
    Private m_ListCacheLevel As ListCacheLevel = ListCacheLevel.Cell

    Public Property ListItemsCache() As ListCacheLevel
        Get
            Return m_ListCacheLevel
        End Get
        Set(ByVal Value As ListCacheLevel)
            m_ListCacheLevel = Value
        End Set
    End Property

#End Region

#Region "IEditControl_Implementation"

    ''' <summary>
    ''' Hides this component
    ''' </summary>
    Public Sub Hide() Implements ITGridEditControl.Hide
        mbInEdit = False
        m_Combo.Hide()
    End Sub

    ''' <summary>
    ''' Resizes the control each time it is shown
    ''' </summary>
    Public Sub SetBounds(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) Implements ITGridEditControl.SetBounds
        m_Combo.SetBounds(x, y, width, height)

        'Autosize the drop down width
        If m_DropDownWidthAuto Then
            ' A cell 80 wide gets a 150-wide list; a 200-wide cell gets 200.
            If width < MinDropDrownWidth Then width = MinDropDrownWidth
            m_Combo.DropDownWidth = width
        End If
    End Sub

    ''' <summary>
    ''' Set when the control is in edit, get indicates when in edit mode
    ''' </summary>
    Public ReadOnly Property IsEditing() As Boolean Implements ITGridEditControl.IsEditing
        Get
            Return mbInEdit
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the combo control is visible.
    ''' </summary>
    Public ReadOnly Property IsVisible() As Boolean Implements ITGridEditControl.IsVisible
        Get
            ' Guards the call after Dispose.
            If m_Combo Is Nothing Then
                Return False
            Else
                Return m_Combo.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns true if this edit control would rather the grid draws a focus rect around
    ''' the selected cell.
    ''' </summary>
    ''' <remarks>Controls with sub items and buttons auto supress focus rectangles.</remarks>
    Public ReadOnly Property ShowFocusRect() As Boolean Implements ITGridEditControl.ShowFocusRect
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' -1 means no list has been loaded, which always forces a reload.
    ''' </summary>
    Private m_ListDataColIndex As Integer = -1
    Private m_ListDataRowIndex As Integer = -1
    Private m_ColIndex As Integer = -1
    Private m_RowIndex As Integer = -1

    ''' <summary>
    ''' The Row and Column bits are tested separately, so the loaded list is kept only when both
    ''' bits are set (Cell, 3) and the column and row both match the last load. Any other level, or
    ''' an index of -1, clears and refills the items.
    ''' </summary>
    Private Sub _LoadListContents()
        Dim list As System.Collections.IEnumerable
        Dim item As Object

        'Reload when caching is off, the indexes have been reset (resort sets them to -1)
        'or the cell is not covered by the cache
        If m_ListCacheLevel = TGridListEditControl.ListCacheLevel.Disable OrElse _
                m_ListDataColIndex < 0 OrElse m_ListDataRowIndex < 0 OrElse _
                m_ColIndex <> m_ListDataColIndex OrElse (m_ListCacheLevel And ListCacheLevel.Column) = 0 OrElse _
                m_RowIndex <> m_ListDataRowIndex OrElse (m_ListCacheLevel And ListCacheLevel.Row) = 0 Then

            m_Combo.Items.Clear()

            ' pick up the bound list
            list = m_Grid.Rows.GetCellBoundList(m_Grid.Columns.GetColumnAtIndex(m_ColIndex), m_RowIndex)

            If Not list Is Nothing Then
                For Each item In list
                    m_Combo.Items.Add(item)
                Next
            End If

            m_ListDataColIndex = m_ColIndex
            m_ListDataRowIndex = m_RowIndex
        End If
    End Sub

    ''' <summary>
    ''' Draws the cell
    ''' </summary>
    Public Sub DrawCell(ByVal g As Graphics, ByVal rect As Rectangle, ByVal col As TGridColumn, ByVal rowIndex As Integer) Implements ITGridEditControl.DrawCell
        'DO nothing - Just a combo box
    End Sub

    ''' <summary>
    ''' Loads the cell value into the combo and shows it over the cell
    ''' </summary>
    Public Sub EnterCell(ByVal col As TGridColumn, ByVal rowIndex As Integer) Implements ITGridEditControl.EnterCell
        ' The combo is shown here without starting an edit; focusing it raises Enter, which sets
        ' the edit flag.
        mbInEdit = False
        m_ColIndex = col.Index
        m_RowIndex = rowIndex
        Dim cellBounds As Rectangle

        Dim text As Object = m_Grid.Rows.GetCellValue(col, rowIndex)
        Dim item As Object

        ' Look up the value in a bound list
        item = m_Grid.Rows.GetCellBoundListItem(col, rowIndex, text)

        If Not item Is Nothing Then
            text = item
        End If

        If text Is Nothing Or text Is DBNull.Value Then
            m_Combo.SelectedIndex = -1
            m_Combo.Text = String.Empty
        Else
            ' Clearing first keeps the previous cell's item from staying selected when this value
            ' is not in the list.
            m_Combo.SelectedItem = Nothing
            m_Combo.SelectedItem = text
            ' If the combo did not select this very object, the value is shown as plain text with
            ' no item selected.
            If Not m_Combo.SelectedItem Is text Then
                m_Combo.SelectedIndex = -1
                m_Combo.Text = text.ToString
            End If
        End If

        m_Combo.SelectionLength = 0

        cellBounds = m_Grid.GetCellEditControlBounds(col, rowIndex)
        SetBounds(cellBounds.X, cellBounds.Y, cellBounds.Width, cellBounds.Height)

        m_Combo.Show()
        m_Combo.BringToFront()
    End Sub

    Private Sub StartEditOnEnter()
        If Not mbInEdit Then
            mbInEdit = True
        End If
    End Sub

    Private Function StartEditInternal(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal bounds As Rectangle, ByVal initialText As String, ByVal bDropDown As Boolean) As Boolean
        ' A leading control character refuses the edit before the combo is moved, shown or
        ' focused.
        If Len(initialText) <> 0 Then
            If Char.IsControl(initialText, 0) Then
                Return False
            End If
        End If

        m_ColIndex = col.Index
        m_RowIndex = rowIndex

        SetBounds(bounds.X, bounds.Y, bounds.Width, bounds.Height)
        m_Combo.Show()
        m_Combo.BringToFront()

        ' Set before Focus so the Enter handler raised by focusing finds the edit already started.
        mbInEdit = True

        m_Combo.Focus()

        If bDropDown Then
            m_Combo.DroppedDown = True
        End If

        If Len(initialText) <> 0 Then
            ' The selection is cleared before the text is set; clearing it afterwards would blank
            ' the text.
            m_Combo.SelectedIndex = -1
            m_Combo.Text = initialText
        End If

        Dim endpos As Integer

        ' Caret goes to the end with nothing selected, so typing appends instead of replacing.
        endpos = Len(m_Combo.Text)
        m_Combo.SelectionStart = endpos
        m_Combo.SelectionLength = 0

        Return True
    End Function

    ''' <summary>
    ''' Prepare by showing the inplace controls etc.
    ''' </summary>
    Public Function StartEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal bounds As Rectangle, ByVal data As Object) As Boolean Implements ITGridEditControl.StartEdit
        ' A second StartEdit while already editing is refused.
        If mbInEdit Then
            Return False
        End If

        If TypeOf data Is KeyEventArgs Then 'Keydown info 
            Dim ex As KeyEventArgs = CType(data, KeyEventArgs)
            Dim initialtext As String
            Dim padInitKey As Boolean = True

            'Alt+Down opens the list
            If ex.KeyCode = Keys.Down And ex.Alt Then
                ' An empty initial text leaves the combo's current text untouched while the list
                ' opens.
                Return StartEditInternal(col, rowIndex, bounds, String.Empty, True)
            End If

            Select Case ex.KeyCode
                ' Space and Return start with the cell's current text, loaded below.
                Case Keys.Space, Keys.Return
                    initialtext = Nothing
                Case Keys.Delete
                    initialtext = Nothing
                    ' Delete skips loading the cell text below.
                    padInitKey = False
                Case Keys.Back
                    'Display in place edit control and remove endmost character from cell text
                    initialtext = m_Grid.GetCellText(col, rowIndex)
                    ' Drops the last character, e.g. "1234" becomes "123"; a one-character text is
                    ' kept as is.
                    If Len(initialtext) > 1 Then
                        initialtext = initialtext.Remove(Len(initialtext) - 1, 1)
                    End If

                Case Else
                    ' Any other key does not start an edit from this control.
                    Return False
            End Select

            If Len(initialtext) = 0 Then
                If padInitKey Then
                    initialtext = m_Grid.GetCellText(col, rowIndex)
                End If
            End If

            Return StartEditInternal(col, rowIndex, bounds, initialtext, False)

        Else   'Display the contents of the cell
            Return StartEditInternal(col, rowIndex, bounds, NStr(data), False)

        End If
    End Function

    Public Function CommitEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Boolean Implements ITGridEditControl.CommitEdit
        Dim Success As Boolean
        Dim item As Object
        Dim indx As Integer

        If Not mbInEdit Then
            Return False
        End If

        'Search for a string match
        item = m_Combo.SelectedItem

        ' The selected item is used only when its text matches the typed text exactly, case
        ' included; otherwise the typed text is searched for in the list.
        If item Is Nothing OrElse 0 <> String.Compare(m_Combo.Text, item.ToString, False) Then

            ' The list may never have been dropped down during this edit, so it is loaded before
            ' searching it.
            _LoadListContents()

            ' FindString returns the first item whose text starts with the typed text, ignoring
            ' case, so "ab" picks "Abbey" if it comes first. With no match the edit is dropped and
            ' the cell value stays unchanged.
            indx = m_Combo.FindString(m_Combo.Text)
            If indx < 0 Then
                AbortEdit(col, rowIndex)
                Return False
            End If
            item = m_Combo.Items(indx)
        End If

        ' The result comes from the grid; the combo is hidden whether or not the value was stored.
        Success = Grid.SetCellValue(col, rowIndex, item)
        mbInEdit = False
        Hide()
        Return Success
    End Function

    ''' <summary>
    ''' Tells this control to abort an edit
    ''' </summary>
    Public Sub AbortEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer) Implements ITGridEditControl.AbortEdit
        mbInEdit = False
        Hide()
    End Sub

    Private Sub m_Combo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Return
                ' Marked handled so the combo does not also act on Return.
                e.Handled = True
                m_Grid.CommitCurrentEdit()

            Case Keys.Tab, Keys.Escape, Keys.Prior, Keys.Next
                m_Grid.ProcessControlKey(sender, e)

            ' Up and Down move within an open list; only with the list closed are they passed to
            ' the grid. Alt+Down stays with the combo, which opens the list.
            Case Keys.Up
                If Not Me.m_Combo.DroppedDown Then
                    m_Grid.ProcessControlKey(sender, e)
                End If

            Case Keys.Down
                If Not (e.Alt Or Me.m_Combo.DroppedDown) Then
                    m_Grid.ProcessControlKey(sender, e)
                End If
        End Select
    End Sub

    Private Sub m_Combo_DropDown(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Lists are loaded on drop-down rather than in EnterCell, so moving across cells does not
        ' fetch lists that are never opened.
        _LoadListContents()
    End Sub

    Private Sub m_Combo_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not mbInEdit Then
            StartEditOnEnter()
        End If
    End Sub

#End Region

    'Combo that keeps the navigation keys for itself
    Private Class CellComboBox
        Inherits ComboBox

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returning True makes these keys reach KeyDown instead of being taken for dialog
        ''' navigation; every other key returns False.
        ''' </summary>
        Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
            Select Case keyData
                Case Keys.Tab, Keys.LButton Or Keys.Back Or Keys.Shift, _
                     Keys.Return, Keys.Left, Keys.Right, Keys.Up, Keys.Down
                    Return True
            End Select
        End Function
    End Class

End Class
#End Region

#Region "TGridHeader"

''' <summary>
''' The Grid Header. displays the caption for the grid and also has the optional
''' means to stripe in controls for going to records, filtering etc.
''' </summary>
Friend Class TGridHeader
    Inherits Control

    Private Const CaptionLeftMargin As Integer = 4

    Private m_Autosize As Boolean = True
    Private m_BorderLeftMargin As Integer = 0
    Private m_BorderTopMargin As Integer = 0
    Private m_BorderRightMargin As Integer = 0
    Private m_BorderBottomMargin As Integer = 0
    Private m_BorderStyle As BorderStyle = BorderStyle.None
    Private m_Format As New StringFormat()
    Private m_TextAlign As ContentAlignment
    Private m_tclst As New ArrayList

    ''' <summary>
    ''' Paints the caption for the header
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim brush As Brush
        Dim g As Graphics = e.Graphics

        g.Clear(Me.BackColor)
        Dim pen As System.Drawing.Pen

        'Paint client area BackColor
        Dim rect As Rectangle = Me.ClientRectangle
        brush = New SolidBrush(Me.BackColor)
        g.FillRectangle(brush, rect)
        brush.Dispose()

        ' With FixedSingle on a 100x20 header the text area is X = 1 + 4 = 5, Y = 1, Width 98,
        ' Height 18.
        Dim rectTextArea As RectangleF = RectangleF.FromLTRB(rect.Left, rect.Top, rect.Right, rect.Bottom)
        'Text area inside the borders
        rectTextArea.X += m_BorderLeftMargin + CaptionLeftMargin
        rectTextArea.Y += m_BorderTopMargin
        rectTextArea.Width -= (m_BorderLeftMargin + m_BorderRightMargin)
        rectTextArea.Height -= (m_BorderTopMargin + m_BorderBottomMargin)

        brush = New SolidBrush(Me.ForeColor)
        g.DrawString(Me.Text, Me.Font, brush, rectTextArea, m_Format)
        brush.Dispose()

        'Border
        If m_BorderStyle = BorderStyle.Fixed3D Then
            ControlPaint.DrawBorder3D(g, rect, Border3DStyle.Sunken)
        ElseIf m_BorderStyle = BorderStyle.FixedSingle Then
            pen = New System.Drawing.Pen(Color.FromKnownColor(KnownColor.Black))
            ' Draws the left, top and right edges only; Right - 1 and Bottom - 1 because Right and
            ' Bottom lie one pixel outside the control.
            g.DrawLines(pen, New Point() {New Point(rect.Left, rect.Bottom - 1), _
                                         New Point(rect.Left, rect.Top), _
                                         New Point(rect.Right - 1, rect.Top), _
                                         New Point(rect.Right - 1, rect.Bottom - 1)})
            pen.Dispose()
        End If
    End Sub

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            MyBase.Text = Value
            Invalidate()
        End Set
    End Property

    ' Properties
    <Category("Appearance")> _
    Public Property TextAlign() As System.Drawing.ContentAlignment
        Get
            Return m_TextAlign
        End Get
        Set(ByVal Value As System.Drawing.ContentAlignment)
            m_TextAlign = Value
            SetStringFormatContentAlignment(m_Format, Value)
            Invalidate()
        End Set
    End Property

    Public Property Autosize() As Boolean
        Get
            Return m_Autosize
        End Get
        Set(ByVal Value As Boolean)
            m_Autosize = Value
            If m_Autosize Then
                LayoutToolbarControls()
            End If
        End Set
    End Property

    <Category("Appearance")> _
    Public Property BorderStyle() As BorderStyle
        Get
            Return m_BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
            ' Margins match the border thickness, 2 for the sunken 3D border and 1 for the single
            ' line, and feed both painting and toolbar layout.
            m_BorderStyle = Value
            Select Case m_BorderStyle
                Case BorderStyle.Fixed3D
                    m_BorderLeftMargin = 2
                    m_BorderTopMargin = 2
                    m_BorderRightMargin = 2
                    m_BorderBottomMargin = 2
                Case BorderStyle.FixedSingle
                    m_BorderLeftMargin = 1
                    m_BorderTopMargin = 1
                    m_BorderRightMargin = 1
                    m_BorderBottomMargin = 1
                Case Else
                    m_BorderLeftMargin = 0
                    m_BorderTopMargin = 0
                    m_BorderRightMargin = 0
                    m_BorderBottomMargin = 0
            End Select
            Invalidate()
        End Set
    End Property

    Private Sub LayoutToolbarControls()
        Dim ctl As Control
        Dim toolBarHeight As Integer
        ' Controls are placed right to left in the order they were shown, so the first one shown
        ' sits rightmost.
        Dim currentLeft As Integer = Width - (m_BorderRightMargin + m_BorderLeftMargin)

        'Check to find the height of the tallest control
        toolBarHeight = 0

        ' Hidden controls stay in the list, so they still count toward the height and keep their
        ' slot.
        For Each ctl In m_tclst
            If ctl.Height > toolBarHeight Then
                toolBarHeight = ctl.Height
            End If
        Next
        'Add a little padding
        toolBarHeight += 2

        'Size the header
        If m_Autosize Then
            ' Tallest control 21 with FixedSingle gives 21 + 2 + 1 + 1 = 25.
            Me.Height = toolBarHeight + (m_BorderTopMargin + m_BorderBottomMargin)
        End If

        For Each ctl In m_tclst
            currentLeft -= ctl.Width
            ctl.Left = currentLeft
            ' Centres within the borders: (25 - 2 - 21) \ 2 + 1 = 2.
            ctl.Top = m_BorderTopMargin + ((Height - (m_BorderTopMargin + m_BorderBottomMargin) - ctl.Height) \ 2)
            ' Anchored right so the controls follow the right edge when the header is resized
            ' without a new layout.
            ctl.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Next
    End Sub

    ''' <summary>
    ''' Shows a control in the tool bar
    ''' </summary>
    Friend Sub ShowToolbarControl(ByVal ctl As Control)
        ' A control already listed is not added twice, but is still made visible and laid out
        ' again.
        If m_tclst.IndexOf(ctl) < 0 Then
            m_tclst.Add(ctl)
            ' Taken from any other parent, since a control has only one parent.
            If ctl.Parent IsNot Me Then
                If ctl.Parent IsNot Nothing Then
                    ctl.Parent.Controls.Remove(ctl)
                End If
                Me.Controls.Add(ctl)
            End If
        End If
        ctl.Visible = True
        LayoutToolbarControls()
    End Sub

    ''' <summary>
    ''' Hides a control in the toolbar
    ''' </summary>
    Friend Sub HideToolbarControl(ByVal ctl As Control)
        ' Controls never shown through ShowToolbarControl are ignored.
        If m_tclst.IndexOf(ctl) < 0 Then
            Return
        End If
        ctl.Visible = False
        LayoutToolbarControls()

    End Sub

End Class

#End Region

#Region "TGridPaintControl"

''' <summary> A region of the grid that is painted by the grid itself.
''' The contents region wraps a painter that draws the cells.
''' </summary>
Friend Class TGridPaintControl
    Inherits Control

    Friend Enum GridRegion As Integer
        Contents = 1
        ColumnHeaders = 2
        RowHeaders = 3
    End Enum

    ''' <summary> Constructor - creates the region control and wraps a painter if needed
    ''' </summary>
    Friend Sub New(ByVal _grid As TGrid, ByVal _region As GridRegion)
        m_grid = _grid
        m_region = _region
        ' Only Contents gets a painter; OnPaint uses it only for that region, so it is never
        ' Nothing there.
        If m_region = GridRegion.Contents Then _
            m_painter = New TGridPainter(_grid, Me)

        ' Full user painting in WM_PAINT with double buffering avoids flicker; Selectable lets the
        ' region take focus and receive keys.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.Selectable, True)

    End Sub

    ''' <summary> This overridden method allows the arrow keys etc to be used by the grid for navigating etc.
    ''' </summary>
    Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
        'Peek at the Keydown events and prevent the cursor keys from being handled by the base code

        If msg.Msg = WinMessages.WM_KEYDOWN Or msg.Msg = WinMessages.WM_KEYUP Then
            ' The low 16 bits of WParam are the virtual key code; no modifier bits are added, so
            ' Shift, Control and Alt read as False.
            Dim ea As New KeyEventArgs(CType(msg.WParam.ToInt32 And &HFFFF, Keys))

            If ea.KeyCode = Keys.Enter Or ea.KeyCode = Keys.Tab Or _
                        ea.KeyCode = Keys.Left Or ea.KeyCode = Keys.Right Or _
                        ea.KeyCode = Keys.Up Or ea.KeyCode = Keys.Down Or _
                        ea.KeyCode = Keys.PageUp Or ea.KeyCode = Keys.PageDown Then
                If msg.Msg = WinMessages.WM_KEYDOWN Then
                    MyBase.OnKeyDown(ea)
                ElseIf msg.Msg = WinMessages.WM_KEYUP Then
                    MyBase.OnKeyUp(ea)
                End If
                ' Handled navigation keys return True so the base preprocessing, such as Tab
                ' moving focus, does not also run.
                If ea.Handled Then
                    Return True
                End If
            End If
        End If
        Return MyBase.PreProcessMessage(msg)
    End Function

    ''' <summary>
    ''' If we are one of the regions holding a canvas, then pass the event to the painter
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        If m_region = GridRegion.Contents Then m_painter.PaintGridContents(e)
    End Sub

    Private m_grid As TGrid
    Private m_region As GridRegion
    Private m_painter As TGridPainter
End Class

#End Region

End Namespace

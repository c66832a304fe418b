' Implements a scrollable data grid control. Three paint surfaces inside OuterGrid show the column
' headers, the row headers and the cells, and two scrollbars hold a Value that is the pixel offset
' subtracted from content coordinates. Rows, cell values and row selection come from an attached
' TGridRowSource. Columns live in a user list and in an internal list, which may put a checkbox
' selection column first. Property setters, resizes and row-count notifications all lead into
' ResetGridLayout, which recomputes autosized widths, header bands and scrollbar ranges. Mouse,
' keyboard and wheel input lead into SetFocusCellInternal, MoveFocusCell and StartEdit, which keep
' m_FocusCol/m_FocusRow and the active edit control in step.
Namespace trig.windows
Public Class TGrid

    ''' <summary>
    ''' InitControl adds the inner controls to OuterGrid and configures Header, so it has to run
    ''' after InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitControl()
    End Sub

#Region " Constants "
    ''' <summary>
    ''' Layout defaults in pixels. DefaultRowHeaderWidth, DefaultColHeaderHeight and
    ''' DefaultGridHeaderHeight also appear in DefaultValue attributes below, so the designer leaves
    ''' those properties out of generated code while they keep these values.
    ''' </summary>
    Public Const MinColWidth As Integer = 8
    Public Const DefaultColWidth As Integer = 50
    Public Const DefaultGridHeaderHeight As Integer = 24
    Public Const DefaultRowHeaderWidth As Integer = 14
    Public Const DefaultColHeaderHeight As Integer = 20
#End Region
#Region " Private Constants "
    ''' <summary>
    ''' Upper limits for the checkbox and cell-button glyphs. The cell rectangles computed in
    ''' GetCellCheckboxRectangle and GetCellButtonRectangle shrink to these sizes when the cell is
    ''' larger, and stay smaller when the cell is smaller.
    ''' </summary>
    Private Const m_CheckboxWidth As Integer = 14
    Private Const m_CheckboxHeight As Integer = 14
    Private Const m_ButtonWidth As Integer = 14
    Private Const m_ButtonHeight As Integer = 14

#End Region
#Region " Inner Controls "
    ''' <summary>
    ''' WithEvents lets the Handles clauses further down attach mouse and size handlers to whatever
    ''' instances InitControl assigns here. Only ColHeader and RowHeader get Paint handlers in this
    ''' class.
    ''' </summary>
    Friend WithEvents InnerGrid As TGridPaintControl
    Friend WithEvents ColHeader As TGridPaintControl
    Friend WithEvents RowHeader As TGridPaintControl

#End Region
#Region " Scrollbars "
    ''' <summary>
    ''' hsb.Value and vsb.Value are the horizontal and vertical scroll offsets in pixels. Hit
    ''' testing adds them to display coordinates, and rectangle code subtracts them to go from
    ''' content coordinates back to display coordinates.
    ''' </summary>
    Private hsb As GridHScrollbar
    Private vsb As GridVScrollbar

#End Region
#Region " Variables "
    ''' <summary>
    ''' m_InnerRowHeight is handed to the row source as its default row height. m_RowPadding is
    ''' added to each row height when drawing row headers, m_ColPadding is the gap between adjacent
    ''' columns, and the margins inset checkboxes, buttons and edit controls inside a cell.
    ''' </summary>
    Private m_InnerRowHeight As Integer = 13
    Private m_RowPadding As Integer = 1
    Private m_ColPadding As Integer = 1
    Private m_RowMargin As Integer = 1
    Private m_ColMargin As Integer = 1
    Private m_RowBackColor As Color
    Private m_RowAltBackColor As Color
    Private m_SortUpIcon As Icon
    Private m_SortDownIcon As Icon
    Private m_UpdatedRowFont As Font
    Private m_DeletedRowFont As Font
    Private m_Scrollbars As ScrollBars = ScrollBars.Both
    Private m_ShowColHeaders As Boolean = True
    Private m_ShowRowHeaders As Boolean = False
    Private m_ColHeaderStyle As ColumnHeaderStyles = ColumnHeaderStyles.Buttons
    Private m_RowHeaderWidth As Integer = DefaultRowHeaderWidth
    Private m_ColHeaderHeight As Integer = DefaultColHeaderHeight
    ''' <summary>
    ''' m_Columns is the list that gets drawn, hit-tested and indexed; focus indexes and event
    ''' column indexes refer to it. m_UserColumns is the list exposed through Columns.
    ''' UpdateColumnList rebuilds m_Columns from it, so in Checkboxes mode index 0 is the selection
    ''' column and every user column sits one index higher.
    ''' </summary>
    Private m_Columns As TGridColumnList
    Private m_UserColumns As TGridColumnList
    Private m_SelectionCol As TGridSelectionColumn
    Private m_RowSource As TGridRowSource
    Private m_Readonly As Boolean = False
    Private m_GridLinesDisplay As GridLinesDisplayModes = GridLinesDisplayModes.Both
    Private m_GridLinesColor As Color = SystemColors.ControlLight
    Private m_ShowFocusRect As Boolean = True
    Private m_RowSelMode As TGridRowSelectionMode = TGridRowSelectionMode.NotSelectable
    Private m_FullRowSelect As Boolean = False
    Private m_GridHeaderVisible As Boolean = False
    Private m_GridHeaderText As String = String.Empty
    ''' <summary>
    ''' Column drag-resize state. m_ResizedColumn is non-Nothing only between a header mouse-down
    ''' near an edge and the following mouse-up. The original X and width give the new width during
    ''' the drag. miResizeLastPositionX records where the reversible feedback line was last drawn,
    ''' so it can be erased; -1 means nothing is drawn yet.
    ''' </summary>
    Private m_ResizedColumn As TGridColumn
    Private miResizeOriginalPositionX As Integer
    Private miResizeOriginalWidth As Integer
    Private miResizeLastPositionX As Integer
    ''' <summary>
    ''' -1 means no focus. A row of 0 or more with a column of -1 is the row-level focus used in
    ''' full-row selection modes and by the deprecated selection helpers.
    ''' </summary>
    Private m_FocusCol As Integer = -1
    Private m_FocusRow As Integer = -1

    ''' <summary>
    ''' Set by InnerGrid_MouseDown when the press lands on a visible cell button, and reset to -1 by
    ''' InnerGrid_MouseUp, which raises CellButtonClick only if the release lands on that same
    ''' cell's button.
    ''' </summary>
    Friend m_PushedButtonCol As Integer = -1
    Friend m_PushedButtonRow As Integer = -1

    ''' <summary>
    ''' Created lazily by DefaultTextEditControl and DefaultListEditControl, so every column that
    ''' uses these properties shares one instance per grid.
    ''' </summary>
    Private m_DefaultTextEditControl As TGridTextboxEditControl
    Private m_DefaultListEditControl As TGridListEditControl
#End Region
#Region " Events "
    Public Event CurrentCellChanged(ByVal sender As Object, ByVal e As TGridEventArgs)
    Public Event CellButtonClick(ByVal sender As Object, ByVal e As TGridEventArgs)
    Public Event MouseDown(ByVal sender As Object, ByVal e As TGridEventArgs)
    Public Event RowHeaderMouseDown(ByVal sender As Object, ByVal e As TGridEventArgs)
    Public Event ColHeaderMouseDown(ByVal sender As Object, ByVal e As TGridEventArgs)
    Public Event RowSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ColumnWidthChanged(ByVal sender As Object, ByVal e As TGridEventArgs)
    Public Event ScrollHorizontalPositionChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ScrollVerticalPositionChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event CellValueChanged(ByVal sender As Object, ByVal e As TGridEventArgs)

#End Region
#Region " Private Utility Functions "
    ' Creates the column lists and the inner controls of the grid.
    Private Sub InitControl()
        ' Both lists take the grid so they can report changes back through ColumnListChanged.
        m_Columns = New TGridColumnList(Me)
        m_UserColumns = New TGridColumnList(Me)

        ' Create the predefined selection column.
        m_SelectionCol = New TGridSelectionColumn(Me)
        ' The selection column is built once here and only shown or hidden later by
        ' UpdateColumnList.
        m_SelectionCol.Sortable = True

        ' Create the data grid.
        InnerGrid = New TGridPaintControl(Me, TGridPaintControl.GridRegion.Contents)
        ' The column and row headers copy this colour, so areas not covered by cells or headers
        ' look the same across all three surfaces.
        InnerGrid.BackColor = SystemColors.ControlDark

        ' Get the current row background colors.
        m_RowBackColor = SystemColors.Window
        ' The alternate row colour starts equal to the normal one, so alternating rows look alike
        ' until RowAltBackColor is set.
        m_RowAltBackColor = SystemColors.Window

        ' Create the scrollbars.
        hsb = New GridHScrollbar
        vsb = New GridVScrollbar

        ' Both scrollbars share one handler, which tells them apart by sender to decide which
        ' position-changed event to raise.
        AddHandler hsb.Scroll, AddressOf HandleScroll
        AddHandler vsb.Scroll, AddressOf HandleScroll

        ' Everything is positioned inside OuterGrid's client area by ResetGridLayout using
        ' SetBounds, not by docking.
        OuterGrid.Controls.AddRange(New Control() {InnerGrid, hsb, vsb})

        ' Create the column headers.
        ColHeader = New TGridPaintControl(Me, TGridPaintControl.GridRegion.ColumnHeaders)
        ColHeader.BackColor = InnerGrid.BackColor
        AddHandler ColHeader.Paint, AddressOf PaintColumnHeaders

        ' Create the row headers.
        RowHeader = New TGridPaintControl(Me, TGridPaintControl.GridRegion.RowHeaders)
        RowHeader.BackColor = InnerGrid.BackColor
        AddHandler RowHeader.Paint, AddressOf PaintRowHeaders

        OuterGrid.Controls.Add(ColHeader)
        OuterGrid.Controls.Add(RowHeader)
        m_ResizedColumn = Nothing

        OuterGrid.Dock = DockStyle.Fill
        OuterGrid.DockPadding.All = 4

        AddHandler OuterGrid.Resize, AddressOf HandleResizeEvent

        ' The scrollbars and the cell surface send key-downs to the same handler, so navigation
        ' and edit start behave the same whichever of them receives the key. Only InnerGrid gets
        ' KeyPress and wheel handling.
        AddHandler hsb.KeyDown, AddressOf HandleKeyDownEvent
        AddHandler vsb.KeyDown, AddressOf HandleKeyDownEvent
        AddHandler InnerGrid.KeyDown, AddressOf HandleKeyDownEvent
        AddHandler InnerGrid.KeyPress, AddressOf HandleKeyPressEvent
        AddHandler InnerGrid.MouseWheel, AddressOf HandleMouseWheel

        ' The two sort icons are owned by the grid and disposed in TGrid_Disposed.
        m_SortUpIcon = tgWindowsForms.resLoadIcon("sort_arrow_up_f.ico")
        m_SortDownIcon = tgWindowsForms.resLoadIcon("sort_arrow_down_f.ico")

        'Init Header 
        Header.SendToBack()
        ' The header band is docked to the top and hidden until GridHeaderVisible is set.
        ' Assigning GridHeaderText to itself pushes the initial empty text through the setter to
        ' Header.
        Header.Dock = DockStyle.Top
        Header.Visible = False
        GridHeaderText = m_GridHeaderText

        ' Initialization of the grid fonts.
        UpdateGridFonts()
    End Sub
    ''' <summary>
    ''' Disposes every column in m_Columns by index from the last to the first, then the derived row
    ''' fonts and the sort icons. The selection column is disposed here only if it is currently part
    ''' of m_Columns.
    ''' </summary>
    Private Sub TGrid_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        Dim col As TGridColumn
        Dim ind As Integer

        For ind = m_Columns.Count - 1 To 0 Step -1
            col = m_Columns(ind)
            col.Dispose()
        Next
        DisposeGridFonts()
        If m_SortUpIcon IsNot Nothing Then m_SortUpIcon.Dispose()
        If m_SortDownIcon IsNot Nothing Then m_SortDownIcon.Dispose()
    End Sub
    ''' <summary>
    ''' Rebuilds the drawn column list. The selection column is placed in front of the user columns
    ''' only in Checkboxes mode, and its Visible flag follows that choice so loops that test Visible
    ''' skip it in other modes.
    ''' </summary>
    Private Sub UpdateColumnList()
        ' If rows accept selection, show the checkbox column.
        If m_RowSelMode = TGridRowSelectionMode.Checkboxes Then
            m_SelectionCol.Visible = True
            m_Columns.InitPrivateList(New TGridColumn() {m_SelectionCol}, m_UserColumns)
        Else
            m_SelectionCol.Visible = False
            m_Columns.InitPrivateList(Nothing, m_UserColumns)
        End If
    End Sub

#End Region
#Region " Notifications from column list and row source "
    ''' <summary>
    ''' Repaints only. Scroll positions and the current edit are kept, unlike RowCountChanged.
    ''' </summary>
    Public Sub DataChanged()
        Refresh()
    End Sub
    ''' <summary>
    ''' Passes True so the vertical scroll position returns to the top when a vertical scrollbar is
    ''' shown.
    ''' </summary>
    Public Sub RowCountChanged()
        ' Moved from DataChanged to RowCountChanged so that
        ' when simply changing cell values, you don't need to
        ' reset the scroll bars and can keep the same editing cell.
        ResetGridLayout(True)
    End Sub
    Friend Sub ColumnListChanged(ByVal list As TGridColumnList)
        ' Only changes to the user list trigger a rebuild; notifications from any other list,
        ' including m_Columns, are ignored here.
        If list IsNot m_UserColumns Then Return

        UpdateColumnList()
        ResetGridLayout(False)
    End Sub
    Protected Overridable Sub OnRowSelectionChanged(ByVal e As EventArgs)
        RaiseEvent RowSelectionChanged(Me, e)
    End Sub
    Friend Sub NotifyRowSelectionChanged()
        OnRowSelectionChanged(EventArgs.Empty)
    End Sub
    Protected Sub OnColumnWidthChanged(ByVal e As TGridEventArgs)
        RaiseEvent ColumnWidthChanged(Me, e)
    End Sub
    Friend Sub NotifyColumnWidthChanged(ByVal c As TGridColumn)
        ' While a drag resize is in progress every width change is silent. ColHeader_MouseUp
        ' clears m_ResizedColumn before calling this, so one event is raised per drag, carrying
        ' the column index, row -1 and the final width.
        If m_ResizedColumn IsNot Nothing Then Return
        Dim ge As New TGridEventArgs(c.Index, -1, c.Width, 0, MouseButtons.None)
        OnColumnWidthChanged(ge)
    End Sub
    Protected Overridable Sub OnScrollHorizontalPositionChanged(ByVal e As EventArgs)
        RaiseEvent ScrollHorizontalPositionChanged(Me, e)
    End Sub
    Protected Overridable Sub OnScrollVerticalPositionChanged(ByVal e As EventArgs)
        RaiseEvent ScrollVerticalPositionChanged(Me, e)
    End Sub
    Protected Overridable Sub OnCellValueChanged(ByVal e As TGridEventArgs)
        RaiseEvent CellValueChanged(Me, e)
    End Sub
#End Region
#Region " Automatic Reset of Grid Fonts "
    Private Sub DisposeGridFonts()
        If m_UpdatedRowFont IsNot Nothing Then
            m_UpdatedRowFont.Dispose()
            m_UpdatedRowFont = Nothing
        End If
        If m_DeletedRowFont IsNot Nothing Then
            m_DeletedRowFont.Dispose()
            m_DeletedRowFont = Nothing
        End If
    End Sub
    Private Sub UpdateGridFonts()
        ' Both derived fonts are built from the control's current Font: bold for updated rows and
        ' italic with strikeout for deleted rows. The old pair is disposed first, so callers must
        ' fetch UpdatedRowFont and DeletedRowFont again after a font change instead of keeping
        ' them.
        DisposeGridFonts()
        m_UpdatedRowFont = New Font(Font, FontStyle.Bold)
        m_DeletedRowFont = New Font(Font, FontStyle.Italic Or FontStyle.Strikeout)
    End Sub

#End Region
#Region " Public Properties "
    <System.ComponentModel.Browsable(False), _
       System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
       System.ComponentModel.Category("TRIG")> _
    Public ReadOnly Property SelectionColumn() As TGridColumn
        Get
            Return m_SelectionCol
        End Get
    End Property
    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(False)> _
    Public Property [ReadOnly]() As Boolean
        Get
            Return m_Readonly
        End Get
        Set(ByVal Value As Boolean)
            ' An unchanged value returns early and skips the full layout reset.
            If m_Readonly = Value Then Return
            m_Readonly = Value

            ' Switching to read-only discards an edit in progress instead of committing it.
            ' ResetGridLayout would abort it anyway; doing it first keeps the order explicit.
            If m_Readonly Then AbortCurrentEdit()

            ResetGridLayout(False)
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
       System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DefaultTextEditControl() As ITGridEditControl
        Get
            ' Lazy creation: the first call builds the control, and later calls return that same
            ' instance.
            If m_DefaultTextEditControl Is Nothing Then m_DefaultTextEditControl = New TGridTextboxEditControl(Me)
            Return m_DefaultTextEditControl
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
       System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property DefaultListEditControl() As ITGridEditControl
        Get
            If m_DefaultListEditControl Is Nothing Then m_DefaultListEditControl = New TGridListEditControl(Me)
            Return m_DefaultListEditControl
        End Get
    End Property

    <System.ComponentModel.Browsable(True), _
       System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible), _
       System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.DefaultValue(GetType(GridLinesDisplayModes), "Both")> _
    Public Property GridLinesDisplayMode() As GridLinesDisplayModes
        Get
            Return m_GridLinesDisplay
        End Get
        Set(ByVal Value As GridLinesDisplayModes)
            m_GridLinesDisplay = Value
            Refresh()
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.Category("TRIG")> _
Public Property GridLinesColor() As Color
        Get
            Return m_GridLinesColor
        End Get
        Set(ByVal Value As Color)
            m_GridLinesColor = Value
            Refresh()
        End Set
    End Property
    Public Function ShouldSerializeGridLinesColor() As Boolean
        ' Follows the designer ShouldSerialize convention: the colour is written to generated code
        ' only when it differs from ControlLight, the value the field starts with.
        Return m_GridLinesColor <> SystemColors.ControlLight
    End Function

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible), _
     System.ComponentModel.DefaultValue(GetType(TGridRowSelectionMode), "NotSelectable"), _
     System.ComponentModel.Category("TRIG")> _
   Public Property RowSelection() As TGridRowSelectionMode
        Get
            Return m_RowSelMode
        End Get
        Set(ByVal Value As TGridRowSelectionMode)
            ' Only a switch into or out of Checkboxes changes which columns are drawn. For
            ' example, Single to Multiple just stores the mode, while Single to Checkboxes
            ' rebuilds m_Columns and resets the layout.
            Dim updateCols As Boolean = ((Value <> m_RowSelMode) AndAlso _
               (Value = TGridRowSelectionMode.Checkboxes OrElse m_RowSelMode = TGridRowSelectionMode.Checkboxes))

            m_RowSelMode = Value

            If updateCols Then
                UpdateColumnList()
                ResetGridLayout(False)
            End If
        End Set
    End Property

    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(False), _
       System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property FullRowSelect() As Boolean
        Get
            Return m_FullRowSelect
        End Get
        Set(ByVal Value As Boolean)
            ' Stored only. The value is read on the next mouse down, key down or grid enter.
            m_FullRowSelect = Value
        End Set
    End Property
    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(True), _
       System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property ShowColumnHeaders() As Boolean
        Get
            Return m_ShowColHeaders
        End Get
        Set(ByVal Value As Boolean)
            m_ShowColHeaders = Value
            ResetGridLayout(False)
        End Set
    End Property
    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(False), _
       System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
     Public Property ShowRowHeaders() As Boolean
        Get
            Return m_ShowRowHeaders
        End Get
        Set(ByVal Value As Boolean)
            m_ShowRowHeaders = Value
            ResetGridLayout(False)
        End Set
    End Property

    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(GetType(ScrollBars), "Both")> _
    Public Property ShowScrollbars() As ScrollBars
        Get
            Return m_Scrollbars
        End Get
        Set(ByVal Value As ScrollBars)
            m_Scrollbars = Value
            ResetGridLayout(False)
        End Set
    End Property
    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(GetType(ColumnHeaderStyles), "Buttons")> _
    Public Property ColumnHeaderStyle() As ColumnHeaderStyles
        Get
            Return m_ColHeaderStyle
        End Get
        Set(ByVal Value As ColumnHeaderStyles)
            ' Stored without a repaint; the new style shows on the next header paint.
            m_ColHeaderStyle = Value
        End Set
    End Property

    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue(True)> _
    Public Property ShowFocusRectangle() As Boolean
        Get
            Return m_ShowFocusRect
        End Get
        Set(ByVal Value As Boolean)
            m_ShowFocusRect = Value
            Refresh()
        End Set
    End Property

    <System.ComponentModel.Category("TRIG"), _
        System.ComponentModel.Browsable(True), _
        System.ComponentModel.DefaultValue(1)> _
    Public Property RowMargin() As Integer
        Get
            Return m_RowMargin
        End Get
        Set(ByVal Value As Integer)
            ' Nothing more happens without a row source. With one, the default row height is sent
            ' again and the layout is reset with the vertical position returned to the top.
            m_RowMargin = Value
            If m_RowSource IsNot Nothing Then
                m_RowSource.SetDefaultRowHeight(m_InnerRowHeight)
                ResetGridLayout(True)
            End If
        End Set
    End Property
    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
         System.ComponentModel.DefaultValue(1)> _
    Public ReadOnly Property RowPadding() As Integer
        Get
            Return m_RowPadding
        End Get
    End Property


    <System.ComponentModel.Category("TRIG"), _
    System.ComponentModel.Browsable(True), _
          System.ComponentModel.DefaultValue(1)> _
    Public Property ColMargin() As Integer
        Get
            Return m_ColMargin
        End Get
        Set(ByVal Value As Integer)
            ' Margins only inset cell contents, but the layout is reset so any active edit is
            ' ended and everything is repainted.
            m_ColMargin = Value
            ResetGridLayout(False)
        End Set
    End Property
    <System.ComponentModel.Category("TRIG"), _
           System.ComponentModel.DefaultValue(1), _
           System.ComponentModel.Browsable(True)> _
    Public ReadOnly Property ColPadding() As Integer
        Get
            Return m_ColPadding
        End Get
    End Property

    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.DefaultValue(DefaultColHeaderHeight), _
       System.ComponentModel.Browsable(True)> _
    Public Property ColHeaderHeight() As Integer
        Get
            Return m_ColHeaderHeight
        End Get
        Set(ByVal Value As Integer)
            m_ColHeaderHeight = Value
            ResetGridLayout(False)
        End Set
    End Property

    <System.ComponentModel.Browsable(False), _
          System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property ScrollHorizontalPosition() As Integer
        Get
            Return hsb.Value
        End Get
        Set(ByVal Value As Integer)
            ' The value is clamped to the scrollbar's Minimum..Maximum. When the bar is hidden,
            ' HandleScroll is called directly, so the edit control moves, the grid repaints and
            ' ScrollHorizontalPositionChanged is raised.
            If Value < hsb.Minimum Then Value = hsb.Minimum
            If Value > hsb.Maximum Then Value = hsb.Maximum
            hsb.Value = Value
            If Not hsb.Visible Then _
               HandleScroll(hsb, New ScrollEventArgs(ScrollEventType.EndScroll, Value))
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property ScrollVerticalPosition() As Integer
        Get
            Return vsb.Value
        End Get
        Set(ByVal Value As Integer)
            ' Same clamping and hidden-bar handling as ScrollHorizontalPosition, for the vertical
            ' offset.
            If Value < vsb.Minimum Then Value = vsb.Minimum
            If Value > vsb.Maximum Then Value = vsb.Maximum
            vsb.Value = Value
            If Not vsb.Visible Then _
               HandleScroll(vsb, New ScrollEventArgs(ScrollEventType.EndScroll, Value))
        End Set
    End Property
    <System.ComponentModel.Category("TRIG"), _
        System.ComponentModel.Browsable(True), _
              System.ComponentModel.DefaultValue(DefaultRowHeaderWidth)> _
    Public Property RowHeaderWidth() As Integer
        Get
            Return m_RowHeaderWidth
        End Get
        Set(ByVal Value As Integer)
            ' Stored without a layout reset; the new width is used by the next ResetGridLayout.
            m_RowHeaderWidth = Value
        End Set
    End Property
    Public Property RowBackColor() As Color
        Get
            Return m_RowBackColor
        End Get
        Set(ByVal Value As Color)
            m_RowBackColor = Value
            Refresh()
        End Set
    End Property
    Public Function ShouldSerializeRowBackColor() As Boolean
        ' Serialized only when different from SystemColors.Window, the colour InitControl assigns.
        Return m_RowBackColor <> SystemColors.Window
    End Function

    Public Property RowAltBackColor() As Color
        Get
            Return m_RowAltBackColor
        End Get
        Set(ByVal Value As Color)
            ' Stored without a Refresh, unlike RowBackColor.
            m_RowAltBackColor = Value
        End Set
    End Property
    Public Function ShouldSerializeRowAltBackColor() As Boolean
        Return m_RowAltBackColor <> SystemColors.Window
    End Function

    <System.ComponentModel.Browsable(False), _
       System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property ColHeaderFont() As Font
        Get
            ' Kept on the ColHeader control itself. PaintColumnHeaders falls back to it when a
            ' column has no Font of its own.
            Return ColHeader.Font
        End Get
        Set(ByVal Value As Font)
            ColHeader.Font = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(System.Windows.Forms.BorderStyle), "Fixed3D"), _
       System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True)> _
    Public Property GridBorderStyle() As BorderStyle
        Get
            Return OuterGrid.BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
            ' Applied to both the grid body and the header band so their borders match.
            OuterGrid.BorderStyle = Value
            Header.BorderStyle = Value
        End Set
    End Property

#End Region
#Region " Friend Properties "
    Friend ReadOnly Property UpdatedRowFont() As Font
        Get
            Return m_UpdatedRowFont
        End Get
    End Property
    Friend ReadOnly Property DeletedRowFont() As Font
        Get
            Return m_DeletedRowFont
        End Get
    End Property
    ''' <summary>
    ''' Unlike Columns, this includes the selection column when it is shown, and its indexes match
    ''' focus and event indexes.
    ''' </summary>
    Friend ReadOnly Property AllColumns() As TGridColumnList
        Get
            Return m_Columns
        End Get
    End Property

#End Region
#Region " Public Column API "
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Content), _
    System.ComponentModel.Editor(GetType(System.ComponentModel.Design.CollectionEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public ReadOnly Property Columns() As TGridColumnList
        Get
            ' Editing this list causes ColumnListChanged, which rebuilds m_Columns and resets the
            ' layout.
            Return m_UserColumns
        End Get
    End Property
    ''' <summary>
    ''' Takes an X in display coordinates, adds the horizontal offset, then walks the columns adding
    ''' width plus padding for visible ones only. Each visible column claims
    ''' curX..curX+Width+padding inclusive, so a shared boundary goes to the left column. Example:
    ''' widths 50 and 30, padding 1, no scroll: x 0..51 gives index 0, x 52..82 gives index 1, and x
    ''' 83 gives -1. Hidden columns are skipped but still count in the returned index.
    ''' </summary>
    Private Function GetColumnIndexAtPointInternal(ByVal x As Integer) As Integer
        Dim col As TGridColumn
        Dim ind As Integer
        Dim curX As Integer

        x = x + hsb.Value

        curX = 0
        For ind = 0 To m_Columns.Count - 1
            col = m_Columns(ind)
            If Not col.Visible Then Continue For
            If x >= curX AndAlso x <= curX + col.Width + m_ColPadding Then Return ind
            curX = curX + col.Width + m_ColPadding
        Next ind
        Return -1
    End Function
    Private Function GetColumnAtPoint(ByVal p As System.Drawing.Point) As TGridColumn
        ' Goes through screen coordinates to convert a grid-client point into ColHeader
        ' coordinates before the hit test.
        Dim colIndex As Integer = GetColumnIndexAtPointInternal(ColHeader.PointToClient(Me.PointToScreen(p)).X)
        If colIndex >= 0 Then Return m_Columns(colIndex)
        Return Nothing
    End Function

#End Region
#Region " Public Row API "

    ''' <summary>
    ''' SetGrid is called before the source is stored so it is attached to this grid before
    ''' receiving its default row height. Passing Nothing detaches the source. In both cases the
    ''' layout is reset with the vertical position at the top.
    ''' </summary>
    Public Sub SetRowSource(ByVal src As TGridRowSource)
        If src Is Nothing Then
            m_RowSource = Nothing
        Else
            src.SetGrid(Me)
            m_RowSource = src
            m_RowSource.SetDefaultRowHeight(m_InnerRowHeight)
        End If
        ResetGridLayout(True)
    End Sub

    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Rows() As TGridRowSource
        Get
            Return m_RowSource
        End Get
    End Property

#End Region
#Region " Focus Management "
    Private Sub ClearCurrentFocus()
        Dim oldCol, oldRow As Integer
        ' Clear the current focus cell, if any.
        If m_FocusCol < 0 Or m_FocusRow < 0 Then Return

        ' Commit current cell edit, if any.
        CommitCurrentEdit()

        ' Invalidate old focus cell, if it exists.
        oldCol = m_FocusCol
        oldRow = m_FocusRow
        m_FocusCol = -1 : m_FocusRow = -1
        ' Repaints the old cell without scrolling it into view, so its focus rectangle disappears.
        InvalidateCell(oldCol, oldRow, -1, False)
    End Sub
    ''' <summary>
    ''' Has two modes. Cell mode applies when FullRowSelect is off or rows are not selectable: the
    ''' old edit is committed, the new cell is focused, scrolled into view and possibly put into
    ''' edit. Row mode applies otherwise: the column becomes -1 and the row is selected according to
    ''' the selection mode. The rowTop argument is not read.
    ''' </summary>
    Private Sub SetFocusCellInternal(ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal rowTop As Integer)
        If m_RowSource Is Nothing Then Return

        If Not m_FullRowSelect OrElse m_RowSelMode = TGridRowSelectionMode.NotSelectable Then
            ClearCurrentFocus()

            ' Set focus to the new cell.
            m_FocusCol = colIndex : m_FocusRow = rowIndex

            ' Invalidate and scroll the new focus cell.
            InvalidateCell(colIndex, rowIndex, -1, True)

            ' A cell is enterable only when the column has an edit control, neither the grid nor
            ' the column is read-only, and the row source allows editing that cell. EnterCell
            ' shows the control without starting an edit; EditOnEnter columns instead start
            ' editing after the selection handling below.
            Dim startEditFlag As Boolean = False
            Dim col As TGridColumn = m_Columns.GetColumnAtIndex(colIndex)
            If col IsNot Nothing AndAlso col.EditControl IsNot Nothing AndAlso Not m_Readonly AndAlso Not col.ReadOnly AndAlso m_RowSource.CanEditCell(col, rowIndex) Then
                ' If the current column can edit the given row, 
                If Not col.EditOnEnter Then
                    ' enter the cell without starting the edit.
                    col.EditControl.EnterCell(col, rowIndex)
                Else
                    ' otherwise start the edit once the focus is set.
                    startEditFlag = True
                End If
            End If

            ' In cell mode, focusing a real cell clears any row selection, except in Checkboxes
            ' mode where checked rows persist. The cell surface is repainted only when
            ' ClearRowSelection reports a positive value; the row headers are repainted
            ' regardless.
            If m_RowSelMode <> TGridRowSelectionMode.Checkboxes AndAlso m_FocusCol >= 0 AndAlso m_FocusRow >= 0 Then
                If m_RowSource.ClearRowSelection > 0 Then _
                   InnerGrid.Invalidate()
                RowHeader.Invalidate()
            End If

            ' Start the edit if the column edits on enter.
            If startEditFlag Then StartEdit(Nothing, Nothing)

            ' Raised only in cell mode, including when the new focus is (-1, -1).
            RaiseEvent CurrentCellChanged(Me, New TGridEventArgs(colIndex, rowIndex))

        ElseIf m_RowSelMode = TGridRowSelectionMode.Single OrElse _
              m_RowSelMode = TGridRowSelectionMode.Multiple OrElse _
              m_RowSelMode = TGridRowSelectionMode.Checkboxes Then

            Dim oldRowIndex As Integer, r As Rectangle

            ' Set focus to the new row.
            If m_RowSelMode <> TGridRowSelectionMode.Multiple Then oldRowIndex = m_FocusRow Else oldRowIndex = -1
            ' Row-level focus: the column is cleared so editing and focus-rectangle code treat no
            ' cell as current.
            m_FocusRow = rowIndex : m_FocusCol = -1

            If m_FocusRow < 0 Then
                ' A negative row clears the selection in Single mode only; Multiple and Checkboxes
                ' keep their selections.
                If m_RowSelMode = TGridRowSelectionMode.Single Then m_RowSource.ClearRowSelection()
            Else
                ' Select the currently highlighted row.
                If m_RowSelMode = TGridRowSelectionMode.Single Then
                    ' Single replaces the whole selection with this row; Multiple adds the row and
                    ' keeps the others. Checkboxes mode only moves focus here, because checking
                    ' happens through the selection column.
                    m_RowSource.SelectSingleRow(m_FocusRow)
                ElseIf m_RowSelMode = TGridRowSelectionMode.Multiple Then
                    m_RowSource.SelectRow(m_FocusRow, True)
                End If

                'Invalidate the new row. --->On ne peut pas invalider toute la ligne car peut contenir une grille
                'A l'intérieure de la grid principale. Il faut donc seulement que ça scroll...
                r = New Rectangle()
                ' A full-width row rectangle in display coordinates. TrackRegion is called with
                ' invalidate False so it only scrolls; the repaint comes from the Invalidate calls
                ' below.
                r.X = 0
                r.Y = m_RowSource.GetRowTop(m_FocusRow) - vsb.Value
                r.Width = InnerGrid.Width
                r.Height = m_RowSource.GetRowHeight(m_FocusRow)
                TrackRegion(r, False)
            End If

            ' Refresh the selection and focus rects.
            InnerGrid.Invalidate()
            RowHeader.Invalidate()

        End If
    End Sub
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property FocusColumn() As Integer
        Get
            Return m_FocusCol
        End Get
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property FocusRow() As Integer
        Get
            Return m_FocusRow
        End Get
    End Property
    Public Sub SetFocusCell(ByVal col As Integer, ByVal row As Integer)
        ' Public entry point; the row top is unknown, so the row source is asked for it.
        SetFocusCellInternal(col, row, -1L)
    End Sub
    ''' <summary>
    ''' Starting from the current focus, or column 0 / row 0 when there is none, it moves by the
    ''' deltas. Columns wrap into the previous or next row, and rows are clamped to the last row,
    ''' which includes the new-row slot when creation is allowed and the grid is writable. Hidden or
    ''' unselectable columns are stepped over by repeating the move until the start column comes
    ''' round again. Example: three columns, focus at (2, 4), colDelta 1 gives (0, 5). With no rows,
    ''' the row clamps to -1.
    ''' </summary>
    Public Sub MoveFocusCell(ByVal colDelta As Integer, ByVal rowDelta As Integer)
        ' use this function to move the focus cell by an offset.
        Dim col0 As Integer = m_FocusCol
        If col0 < 0 Then col0 = 0
        Dim row0 As Integer = m_FocusRow
        If row0 < 0 Then row0 = 0
        Dim startCol As Integer = col0
        Dim rowCount As Integer, colCount As Integer = m_Columns.Count
        Dim col As TGridColumn

        If m_RowSource IsNot Nothing Then
            rowCount = m_RowSource.RowCount
            ' The new-row slot counts as a navigable row only when the source allows creations and
            ' the grid is not read-only.
            If m_RowSource.AllowCreations And Not m_Readonly Then rowCount += 1
        Else
            rowCount = 0
        End If

        While True
            row0 += rowDelta : col0 += colDelta
            ' Wrapping left past column 0 lands on the last column of the previous row; wrapping
            ' right past the last column lands on column 0 of the next row.
            If col0 < 0 Then
                col0 = colCount - 1 : row0 -= 1
            ElseIf col0 >= colCount Then
                col0 = 0 : row0 += 1
            End If

            ' The row is clamped, not wrapped. For example, PageDown (+10) from row 95 of 100 rows
            ' stops at row 99.
            If row0 < 0 Then
                row0 = 0
            ElseIf row0 >= rowCount Then
                row0 = rowCount - 1
            End If

            col = m_Columns.GetColumnAtIndex(col0)
            ' If the computed index has no column, for instance when there are no columns at all,
            ' nothing moves.
            If col Is Nothing Then Exit Sub
            If col.Selectable AndAlso col.Visible Then
                SetFocusCell(col0, row0)
                Exit While
            ElseIf col0 = startCol Then
                'on a fait le tour des colonnes et aucune ne peut etre selectionnee
                Exit Sub
            End If
        End While
    End Sub

#End Region
#Region " Edit Controls "
    ''' <summary>
    ''' The rectangle is taken from the focus cell, not from the arguments, so callers pass the
    ''' focused column and row; the arguments only decide whether a button shares the cell. The cell
    ''' is inset by the margins, and when a button is visible the edit control gets the wider side
    ''' next to it. Example: cell X 10, width 100, margins 1, left-aligned text: the button sits at
    ''' 95..109, so the edit area is X 11, width 84. The result is converted from InnerGrid to
    ''' grid-client coordinates.
    ''' </summary>
    Public Function GetCellEditControlBounds(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Rectangle
        Dim r, rb As Rectangle
        Dim tb As Boolean

        r = GetCellRectangle(m_FocusCol, m_FocusRow, -1, True)
        tb = IsButtonVisible(col, rowIndex)
        If tb Then rb = GetCellButtonRectangle(col, r.X, r.Y, r.Height)

        r.X += m_ColMargin : r.Width -= 2 * m_ColMargin
        r.Y += m_RowMargin : r.Height -= 2 * m_RowMargin

        If tb Then
            If rb.X - r.X < r.Right - rb.Right Then
                r.Width = r.Right - rb.Right : r.X = rb.Right
            Else
                r.Width = rb.X - r.X
            End If
        End If

        r = RectangleToClient(InnerGrid.RectangleToScreen(r))
        Return r
    End Function
    ''' <summary>
    ''' Called after every scroll so an open edit control follows its cell.
    ''' </summary>
    Private Sub MoveFocusedEditControl()
        ' Move the edit control when the grid has been scrolled.
        If m_FocusCol < 0 Or m_FocusRow < 0 Then Return

        Dim editColumn As TGridColumn = m_Columns.GetColumnAtIndex(m_FocusCol)
        If editColumn Is Nothing Then Return
        If editColumn.EditControl Is Nothing Then Return

        Dim r As Rectangle = GetCellEditControlBounds(editColumn, m_FocusRow)
        editColumn.EditControl.SetBounds(r.X, r.Y, r.Width, r.Height)
    End Sub
    ''' <summary>
    ''' Returns True when the input was used. If the grid is read-only and only a row has focus,
    ''' Space toggles the selection checkbox of that row. Otherwise the focused cell must be
    ''' editable. Columns without an edit control accept only Space on checkbox columns, which
    ''' toggles the value. Otherwise the edit control starts with either the initial key (key down)
    ''' or the initial text (key press, double-click, EditOnEnter).
    ''' </summary>
    Private Function StartEdit(ByVal initialText As String, ByVal initialKey As KeyEventArgs) As Boolean
        ' Starts the edit of the current cell.
        If m_FocusRow < 0 Then Return False

        Dim editColumn As TGridColumn

        If m_Readonly AndAlso m_FocusCol < 0 Then
            editColumn = m_SelectionCol
            If editColumn Is Nothing OrElse editColumn.Type <> TGridColumn.ColumnType.Checkbox Then Return False
            If initialKey Is Nothing OrElse initialKey.KeyCode <> Keys.Space Then Return False
            ToggleCellCheckbox(editColumn, m_FocusRow)
            Return True
        End If

        ' Row-level focus (column -1) cannot start a cell edit.
        If m_Readonly Or m_FocusCol < 0 Then Return False
        editColumn = m_Columns.GetColumnAtIndex(m_FocusCol)
        If editColumn.ReadOnly Then Return False
        If Not m_RowSource.CanEditCell(editColumn, m_FocusRow) Then Return False

        If editColumn.EditControl Is Nothing Then
            ' If the user presses space and it's a checkbox column, toggle checkbox.
            If editColumn.Type = TGridColumn.ColumnType.Checkbox AndAlso initialKey IsNot Nothing AndAlso initialKey.KeyCode = Keys.Space Then
                ToggleCellCheckbox(editColumn, m_FocusRow)
                Return True
            End If
            Return False
        End If

        If initialKey IsNot Nothing Then
            Return editColumn.EditControl.StartEdit(editColumn, m_FocusRow, _
               GetCellEditControlBounds(editColumn, m_FocusRow), initialKey)
        Else
            Return editColumn.EditControl.StartEdit(editColumn, m_FocusRow, _
               GetCellEditControlBounds(editColumn, m_FocusRow), initialText)
        End If
    End Function
    ''' <summary>
    ''' Public variant: takes keyboard focus first, then starts an edit with no initial key or text.
    ''' </summary>
    Public Sub StartEdit()
        Focus()
        StartEdit(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Returns True only if an edit was actually in progress. The edit control is hidden in both
    ''' cases, which also removes a control shown by EnterCell without editing. bFocus returns
    ''' keyboard focus to the cell surface; ResetGridLayout and the Leave handler pass False so they
    ''' do not pull focus back.
    ''' </summary>
    Private Function TerminateCurrentEdit(ByVal bAbort As Boolean, ByVal bFocus As Boolean) As Boolean
        Dim bTerminated As Boolean
        If m_FocusCol < 0 Or m_FocusRow < 0 Then Return False
        Dim col As TGridColumn = m_Columns.GetColumnAtIndex(m_FocusCol)
        If col Is Nothing OrElse col.EditControl Is Nothing Then Return False
        If col.EditControl.IsEditing Then
            If bAbort Then
                col.EditControl.AbortEdit(col, m_FocusRow)
            Else
                col.EditControl.CommitEdit(col, m_FocusRow)
            End If
            bTerminated = True
        Else
            bTerminated = False
        End If
        col.EditControl.Hide()
        ' Send the focus back to the inner grid control.
        If bFocus AndAlso InnerGrid.CanFocus And Not InnerGrid.Focused Then InnerGrid.Focus()

        Return bTerminated
    End Function
    Public Function CommitCurrentEdit() As Boolean
        Return TerminateCurrentEdit(False, True)
    End Function
    Public Function AbortCurrentEdit() As Boolean
        Return TerminateCurrentEdit(True, True)
    End Function
#End Region
#Region " Layout Calculations "
    ''' <summary>
    ''' Sums visible widths with one padding between neighbours, not before the first. Example:
    ''' widths 50, 30, a hidden 20 and 40 with padding 1 give 50+1+30+1+40 = 122.
    ''' </summary>
    Friend Function ComputeGridWidth() As Integer
        Dim col As TGridColumn
        Dim colCount As Integer

        For Each col In m_Columns
            If col.Visible Then
                If colCount > 0 Then colCount += m_ColPadding
                colCount += col.Width
            End If
        Next

        Return colCount
    End Function
    ''' <summary>
    ''' Row source total plus one default-height row for the new-row slot when creations are allowed
    ''' and the grid is writable; 0 without a row source.
    ''' </summary>
    Friend Function ComputeGridHeight() As Integer
        Dim rowIndex As Integer

        If m_RowSource IsNot Nothing Then
            rowIndex = m_RowSource.ComputeGridHeight()
            ' Add a size for the new row cell (if there is one)
            If m_RowSource.AllowCreations AndAlso Not m_Readonly Then _
               rowIndex += m_RowSource.DefaultRowHeight
        End If

        Return rowIndex
    End Function
    ''' <summary>
    ''' Recomputes the whole layout. Any edit is aborted first, without moving focus, because cell
    ''' bounds may change. Old scroll values are kept so they can be restored when still in range.
    ''' Any exception is caught and the rest of the layout is skipped.
    ''' </summary>
    Friend Sub ResetGridLayout(ByVal resetVScrollPosition As Boolean)
        Try
            TerminateCurrentEdit(True, False)

            Dim oldHScrollValue As Integer = hsb.Value
            Dim oldVScrollValue As Integer = vsb.Value

            Dim col As TGridColumn
            Dim i, j As Integer
            Dim groupHeaders As TGridGroupHeaderList

            ' Count the auto size columns.
            i = 0
            ' The extra space is split evenly among visible autosize columns using integer
            ' division. Example: 400 pixels available, 250 used, two autosize columns: each grows
            ' by 75. The next call then finds no extra space, so repeated resets settle. When the
            ' columns are wider than the space, the difference is negative and they shrink.
            For Each col In m_Columns
                If col.Autosize And col.Visible Then i += 1
            Next

            ' Calculate the total width of the visible columns.
            Dim totalColWidth As Integer = ComputeGridWidth()

            If totalColWidth < 0 Then totalColWidth = 0

            ' Calculate the width available to the contents.
            Dim cols As Integer = OuterGrid.ClientRectangle.Width
            If m_ShowRowHeaders Then cols -= m_RowHeaderWidth

            If i > 0 Then
                ' Auto Size: ((current width - total width) / # of columns).
                Dim extraColWidth As Integer = (cols - totalColWidth) \ i
                For Each col In m_Columns
                    If col.Autosize And col.Visible Then col.Width += extraColWidth
                Next
            End If

            ' ------------------------------------------
            ' Calculates the rows
            ' ------------------------------------------

            ' Calculate the height needed to display the column headers.
            Dim headerHeight As Integer = m_ColHeaderHeight
            ' Count the rows of group headers.
            j = 0
            ' The tallest group-header stack across all columns sets the band height: (1 + deepest
            ' stack) header rows. Example: header height 20 with a deepest stack of 2 gives 60.
            For Each col In m_Columns
                ' Get the col group headers, if any.
                groupHeaders = col.GroupHeaders
                If groupHeaders IsNot Nothing AndAlso groupHeaders.Count > j Then _
                   j = groupHeaders.Count
            Next
            headerHeight += (j * m_ColHeaderHeight)

            Dim totalRowHeight As Integer = ComputeGridHeight()
            If totalRowHeight < 0 Then totalRowHeight = 0

            ' Calculate the height available to the data grid.

            Dim rows As Integer = OuterGrid.ClientRectangle.Height
            ' The header band is subtracted from the height only when column headers are shown.
            If m_ShowColHeaders Then rows -= headerHeight

            ' -------------------------------------------------------------

            Dim left As Integer

            ' The row header strip sits at x 0 under the header band and pushes the cell surface
            ' right by its width.
            If m_ShowRowHeaders Then
                ' Compute the bounds of the left region.
                RowHeader.SetBounds(0, headerHeight, m_RowHeaderWidth, rows)
                left = m_RowHeaderWidth
                RowHeader.Visible = True
            Else
                left = 0
                RowHeader.Visible = False
            End If

            Dim top As Integer
            If m_ShowColHeaders Then
                ' Compute the bounds of the top region.
                ColHeader.SetBounds(left, 0, cols, headerHeight)
                top = headerHeight : ColHeader.Visible = True
            Else
                top = 0 : ColHeader.Visible = False
            End If

            ' Determine the need for horizontal scrollbars.
            Dim hScroll As Boolean
            ' These first hold whether each bar is allowed by ShowScrollbars; the checks below
            ' turn them into whether each bar is needed.
            hScroll = (m_Scrollbars = ScrollBars.Both OrElse m_Scrollbars = ScrollBars.Horizontal)

            ' Determine the need for vertical scrollbars.
            Dim vScroll As Boolean
            vScroll = (m_Scrollbars = ScrollBars.Both OrElse m_Scrollbars = ScrollBars.Vertical)

            ' The horizontal check comes first: a horizontal bar takes height, which can then
            ' require a vertical bar that takes width. Otherwise a vertical bar may take width,
            ' and that narrower width is checked for horizontal overflow. Example: 300x180
            ' available, columns 250 wide, rows 400 tall: a vertical bar is needed, width drops to
            ' 300 minus the bar width, and 250 still fits, so no horizontal bar.
            If totalColWidth > cols AndAlso hScroll Then
                ' If the width requires a horizontal scrollbar, check the height.
                hScroll = True

                ' Check vertical size.
                rows -= hsb.Height

                ' If the height also requires a vertical scrollbar, update the 
                ' available width.
                If totalRowHeight > rows AndAlso vScroll Then
                    cols -= vsb.Width
                    vScroll = True
                Else
                    vScroll = False
                End If

            ElseIf totalRowHeight > rows AndAlso vScroll Then
                ' If the height requires a vertical scrollbar, update the width.
                cols -= vsb.Width
                vScroll = True

                ' Check horizontal size.
                hScroll = (totalColWidth > cols)

            Else
                vScroll = False : hScroll = False
            End If

            ' Set the size of the data grid.
            InnerGrid.SetBounds(left, top, cols, rows)

            ' Layout the scrollbars.
            Dim maxLen As Integer

            ' A bar that is allowed but not needed is reset to 0 and hidden. When ShowScrollbars
            ' disallows it, the Else branch still sets its bounds, range and restored value but
            ' leaves it hidden. The offset then remains usable through ScrollHorizontalPosition or
            ' ScrollVerticalPosition.
            If Not hScroll AndAlso (m_Scrollbars = ScrollBars.Both OrElse m_Scrollbars = ScrollBars.Horizontal) Then
                hsb.Value = 0 : hsb.Visible = False
            Else
                hsb.SetBounds(0, OuterGrid.ClientRectangle.Height - hsb.Height, cols, hsb.Height)
                ' SmallChange is an eighth and LargeChange a quarter of the visible extent.
                ' Maximum is the overflow plus LargeChange, since a scrollbar's usable top value
                ' is Maximum - LargeChange + 1. Example: 500 wide content in 300 pixels gives
                ' LargeChange 75 and Maximum 275.
                hsb.SmallChange = cols \ 8 : hsb.LargeChange = cols \ 4
                maxLen = totalColWidth - cols + hsb.LargeChange
                ' Both assignments belong to the single-line If, so with no overflow the previous
                ' range is left as it was.
                If maxLen > 0 Then hsb.Maximum = maxLen : hsb.Minimum = 0
                If oldHScrollValue <= hsb.Maximum Then hsb.Value = oldHScrollValue Else hsb.Value = 0
                hsb.Visible = hScroll
            End If

            If Not vScroll AndAlso (m_Scrollbars = ScrollBars.Both OrElse m_Scrollbars = ScrollBars.Vertical) Then
                vsb.Value = 0 : vsb.Visible = False
            Else
                ' The vertical bar is set beside the cell surface, below the header band, and
                ' matches its height.
                vsb.SetBounds(OuterGrid.ClientRectangle.Width - vsb.Width, top, vsb.Width, rows)
                vsb.SmallChange = rows \ 8 : vsb.LargeChange = rows \ 4
                maxLen = totalRowHeight - rows + vsb.LargeChange
                If maxLen > 0 Then vsb.Maximum = maxLen : vsb.Minimum = 0
                If oldVScrollValue <= vsb.Maximum Then vsb.Value = oldVScrollValue Else vsb.Value = 0
                vsb.Visible = vScroll
            End If

            ' De façon étrange si la grid soit plus petite que la data l'affichage est bugué 
            ' Si on la remetà la position 0 ça marche mieux...
            If vScroll Then
                ' A requested reset to the top is applied only when the vertical bar is shown; a
                ' hidden, allowed bar was already set to 0 above.
                If resetVScrollPosition Then
                    vsb.Value = 0
                End If
            End If
            ' Invalidate the entire grid.
            Invalidate(True)
        Catch ex As Exception
            'si la grid est immense tout va exploser...
        End Try
    End Sub
#End Region
#Region " Drawing area layout "
    ''' <summary>
    ''' Works in content coordinates: the box is centred in the cell after insetting by the margins,
    ''' then capped at the glyph size and at least 1 pixel. "/" divides as Double and the Integer
    ''' assignment rounds. Example: column 50 wide, row 13 high, margins 1: X moves 17 right, Y
    ''' would move -1.5 (rounded to -2) and is clamped back to the margin, so the box is 14x11.
    ''' </summary>
    Friend Function GetCellCheckboxRectangle(ByVal col As TGridColumn, ByVal colLeft As Integer, ByVal rowTop As Integer, ByVal rowHeight As Integer) As Rectangle
        ' Returns the checkbox rect for the given dimensions.
        ' Left and Top in parameters are relative to the inner grid's top left corner.
        Dim r As Rectangle

        r.X = colLeft + m_ColMargin
        r.Y = rowTop + m_RowMargin : r.Width = col.Width - 2 * m_ColMargin : r.Height = rowHeight - 2 * m_RowMargin
        r.X += (r.Width - m_CheckboxWidth) / 2 : If r.X < colLeft + m_ColMargin Then r.X = colLeft + m_ColMargin
        r.Y += (r.Height - m_CheckboxHeight) / 2 : If r.Y < rowTop + m_RowMargin Then r.Y = rowTop + m_RowMargin
        If r.Width > m_CheckboxWidth Then r.Width = m_CheckboxWidth
        If r.Height > m_CheckboxHeight Then r.Height = m_CheckboxHeight
        If r.Width <= 0 Then r.Width = 1
        If r.Height <= 0 Then r.Height = 1

        Return r
    End Function
    ''' <summary>
    ''' Near-aligned (left) text puts the button against the right edge of the cell; any other
    ''' alignment puts it against the left edge. The button is at most 14x14. Example: left 10,
    ''' width 100, margins 1, Near: X goes 11, then 109, then 95 once the width is capped to 14.
    ''' </summary>
    Friend Function GetCellButtonRectangle(ByVal col As TGridColumn, ByVal left As Integer, ByVal top As Integer, ByVal height As Integer) As Rectangle
        ' Returns the button rectangle for the given dimensions.
        ' Left and Top in parameters are relative to the inner grid's top left corner.
        Dim leftAligned As Boolean = (col.StringFormat.Alignment = StringAlignment.Near)
        Dim r As Rectangle

        r.Width = col.Width - 2 * m_ColMargin : r.Height = height - 2 * m_RowMargin
        r.X = left + m_ColMargin : r.Y = top + m_RowMargin
        If leftAligned Then r.X += r.Width
        If m_ButtonWidth < r.Width Then r.Width = m_ButtonWidth
        If m_ButtonHeight < r.Height Then r.Height = m_ButtonHeight
        If leftAligned Then r.X -= r.Width

        Return r
    End Function


#End Region
#Region " Scrolling and Mouse Actions "
    ''' <summary>
    ''' Invalidate(True) plus Update repaint the headers and cells synchronously at the new offset
    ''' before listeners of the position-changed events run.
    ''' </summary>
    Private Sub HandleScroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        ' When the grid is scrolled, we need to move the edit control, invalidate/update
        ' the entire grid, and finally dispatch the scroll event.
        MoveFocusedEditControl()
        Invalidate(True)
        Update()

        If sender Is hsb Then
            OnScrollHorizontalPositionChanged(EventArgs.Empty)
        ElseIf sender Is vsb Then
            OnScrollVerticalPositionChanged(EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Any resize of the outer panel reruns the layout while keeping the scroll positions.
    ''' </summary>
    Private Sub HandleResizeEvent(ByVal sender As Object, ByVal e As EventArgs)
        ResetGridLayout(False)
    End Sub
    Private Function GetNewMouseEventArgs(ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal baseControl As Control, ByVal x As Integer, ByVal y As Integer, ByVal buttons As MouseButtons) As TGridEventArgs
        Dim ge As New TGridEventArgs(colIndex, rowIndex)

        ' Make the x and y visible (otherwise it's relative to the top left corner of 
        ' the current control.
        Dim p As Point = PointToClient(baseControl.PointToScreen(New Point(x, y)))

        ge.SetMouseEventArgs(p.X, p.Y, buttons)
        Return ge
    End Function
#End Region
#Region " Column header and sizing "
    Private Sub PaintColumnHeaders(ByVal sender As Object, ByVal e As PaintEventArgs)
        PaintColumnHeaders(e.Graphics)
    End Sub
    ''' <summary>
    ''' Draws bands from the bottom up. Pass 0 draws column captions in the lowest band. Pass n
    ''' draws group header level n, taking item n-1 of a column's GroupHeaders, one band higher. A
    ''' group starts at the first column reached when no span is open that has a header at that
    ''' level, and is drawn once its Colspan columns have been walked. The loop always runs passes 0
    ''' and 1 and stops after the first pass past 1 that starts no group.
    ''' </summary>
    Private Sub PaintColumnHeaders(ByVal g As Graphics)
        Dim col As TGridColumn

        ' Paint the column headers.
        Dim destRect As Rectangle, f As Font
        Dim innerRect As Rectangle
        Dim r As TGridGroupHeader
        Dim remaining As Integer
        Dim rCol As Integer
        Dim tb As Brush
        Dim sf As StringFormat
        Dim iter As Integer = 0
        Dim groupFinished As Integer = 0
        Do
            ' Headers start at minus the horizontal offset so they scroll together with the cells.
            Dim left As Integer = 0 - hsb.Value


            ' Example: header height 20 in a 60-pixel band gives Y 40 for pass 0, 20 for pass 1
            ' and 0 for pass 2.
            destRect.Y = ColHeader.Height - m_ColHeaderHeight * (iter + 1)
            destRect.Height = m_ColHeaderHeight
            destRect.X = 0 : destRect.Width = ColHeader.Width
            Dim topRect As RectangleF
            topRect.Y = destRect.Y : topRect.Height = destRect.Height
            ' A new StringFormat is made each pass and the previous one is disposed; the last is
            ' disposed after the loop.
            If sf IsNot Nothing Then sf.Dispose()
            sf = New StringFormat(StringFormat.GenericDefault)
            sf.Alignment = StringAlignment.Center : sf.LineAlignment = StringAlignment.Center
            Dim index As Integer = 0

            groupFinished = 0

            remaining = 0

            For Each col In m_Columns

                ' remaining counts down the columns still covered by the open group span; when it
                ' drops to zero or below, the current column may start a new span at this level.
                If iter > 0 AndAlso remaining <= 0 Then
                    r = Nothing
                    Dim headers As TGridGroupHeaderList = col.GroupHeaders
                    If headers IsNot Nothing AndAlso iter <= headers.Count Then
                        r = headers.Item(iter - 1)
                        remaining = r.Colspan
                        rCol = 0
                        groupFinished += 1
                        rCol = 0
                    End If
                End If

                ' A hidden column is still handled when it is the last column of a group that has
                ' already drawn part of its width, so the group cell gets drawn.
                If col.Visible OrElse (iter > 0 AndAlso remaining = 1 AndAlso rCol > 0) Then
                    ' A caption cell or the first column of a group starts at the current left
                    ' edge. The column at index 0 gets one extra pixel of width; later ones start
                    ' one pixel to the right.
                    If iter = 0 OrElse (remaining > 0 AndAlso rCol = 0) Then
                        ' If first row or new col group header
                        destRect.X = left : destRect.Width = col.Width
                        If index > 0 Then
                            destRect.X += 1
                        Else
                            destRect.Width += 1
                        End If
                    ElseIf remaining > 0 AndAlso col.Visible Then
                        ' If remaining > 0 then we are in a col group header
                        destRect.Width += col.Width + m_ColPadding
                    End If

                    If iter > 0 Then rCol += 1

                    ' Captions are drawn per column, group cells only at their last column.
                    ' topRect holds the text area without padding, while the button or fill is
                    ' widened by the column padding to cover the gap.
                    If iter = 0 OrElse remaining = 1 Then
                        ' If first row or last col group header
                        topRect.X = destRect.X : topRect.Width = destRect.Width
                        destRect.Width += m_ColPadding

                        If m_ColHeaderStyle = ColumnHeaderStyles.ActiveCaptions Then
                            g.FillRectangle(SystemBrushes.ActiveCaption, destRect)
                            tb = SystemBrushes.HighlightText
                        Else
                            Dim butState As ButtonState
                            ' Only captions show as pushed, while ColHeader_MouseDown has marked
                            ' the header as selected.
                            If iter = 0 AndAlso col.HeaderSelected Then butState = ButtonState.Pushed Else butState = ButtonState.Normal
                            ControlPaint.DrawButton(g, destRect, butState)
                            tb = SystemBrushes.WindowText
                        End If

                        ' The selection column's caption is a flat, checked checkbox instead of
                        ' text.
                        If iter = 0 AndAlso col Is m_SelectionCol Then
                            ' Draw the selection column's header
                            innerRect.X = destRect.X + (destRect.Width - m_CheckboxWidth) \ 2
                            innerRect.Y = destRect.Y + (destRect.Height - m_CheckboxHeight) \ 2
                            innerRect.Width = m_CheckboxWidth : innerRect.Height = m_CheckboxHeight
                            ControlPaint.DrawCheckBox(g, innerRect, ButtonState.Checked Or ButtonState.Flat)

                        Else
                            ' Draw a normal column header
                            f = col.Font
                            ' Font fallback order: the column's own font, then the header font,
                            ' then the grid font.
                            If f Is Nothing Then f = ColHeader.Font
                            If f Is Nothing Then f = Font
                            Dim txt As String
                            If iter = 0 Then txt = col.Text Else txt = r.Text
                            g.DrawString(txt, f, tb, topRect, sf)
                        End If
                    End If

                    ' Draw a sort arrow, if necessary.
                    If iter = 0 AndAlso col IsNot m_SelectionCol Then
                        Dim sortIcon As Icon
                        ' Positive SortOrder shows the up arrow, negative the down arrow, zero
                        ' none; non-sortable columns get no arrow.
                        If col.Sortable AndAlso col.SortOrder > 0 Then
                            sortIcon = m_SortUpIcon
                        ElseIf col.Sortable AndAlso col.SortOrder < 0 Then
                            sortIcon = m_SortDownIcon
                        Else
                            sortIcon = Nothing
                        End If

                        If sortIcon IsNot Nothing Then
                            Dim x As Integer
                            Dim y As Integer

                            ' Find out the x location of the icon.
                            Dim textWidth As SizeF = g.MeasureString(col.Text, f, destRect.Width, sf)
                            x = CType(textWidth.Width, Integer)
                            x += (destRect.Width - x) \ 2
                            x += destRect.X
                            If x > destRect.Right - 2 Then x = destRect.Right - 2

                            ' Find out the y locaiton of the icon.
                            y = destRect.Y + ((destRect.Height - sortIcon.Height) \ 2)

                            ' Draw the sort icon.
                            g.DrawIcon(sortIcon, x, y)
                        End If
                    End If

                    ' Increment the left edge of cell if we just drew
                    If col.Visible Then left += col.Width + m_ColPadding
                End If
                index += 1
                remaining = remaining - 1
            Next col
            iter += 1
        Loop Until iter > 1 AndAlso groupFinished = 0
        sf.Dispose()

    End Sub
    ''' <summary>
    ''' Returns False when the point is over no column. Otherwise outColumn is the column under the
    ''' point. outResizableColumn stays Nothing unless the point is within 5 pixels of an edge: near
    ''' the left edge it is the previous visible column, near the right edge it is this column.
    ''' Example: column Left 51, width 30, padding 1, x 53: 2 pixels from the left edge, so the
    ''' column before it is resizable.
    ''' </summary>
    Private Function IsMouseOverColumnHeader(ByVal e As MouseEventArgs, ByRef outColumn As TGridColumn, ByRef outResizableColumn As TGridColumn) As Boolean
        ' Only resize non-left columns clicked at coord >= 1/2 width
        ' Only resize left columns clicked at coord <= 1/2 width

        Dim x As Integer

        ' Both outputs are reset first, so callers read Nothing on any path that does not set
        ' them.
        outColumn = Nothing : outResizableColumn = Nothing
        ' x is converted to content coordinates to compare with column Left; the hit test itself
        ' receives the display X and adds the offset on its own.
        x = hsb.Value + e.X

        ' Check if we're over the grid area.
        Dim colIndex As Integer = GetColumnIndexAtPointInternal(e.X)

        If colIndex < 0 Then Return False


        ' See if we're coming from the left or the right.
        outColumn = m_Columns(colIndex)

        Dim i As Integer = x - outColumn.Left
        Dim j As Integer = outColumn.Left + outColumn.Width + m_ColPadding - x
        If i > 5 And j > 5 Then
            ' Not on the edges, unresizable.
            Return True
        End If

        If i < j Then
            ' We're coming from the left, so get the first visible column going
            ' backwards (if any).
            Do While colIndex > 0
                colIndex -= 1
                outResizableColumn = m_Columns(colIndex)
                If outResizableColumn.Visible Then Exit Do
            Loop
        Else
            ' We're coming from the right, so we can resize the current column.
            outResizableColumn = outColumn
        End If

        Return True
    End Function
    Private Function IsMouseOverColumnHeader(ByVal e As MouseEventArgs) As TGridColumn
        Dim outColumn As TGridColumn, outResizableColumn As TGridColumn
        If IsMouseOverColumnHeader(e, outColumn, outResizableColumn) Then Return outColumn
        Return Nothing
    End Function
    ''' <summary>
    ''' Draws a one-pixel vertical line over the full grid height with
    ''' ControlPaint.DrawReversibleFrame, which uses screen coordinates and inverts pixels. Drawing
    ''' at the previous X first erases the old line. Passing -1 only erases. X is in ColHeader
    ''' coordinates and is shifted by InnerGrid.Left, where ResetGridLayout also places ColHeader.
    ''' </summary>
    Private Sub DrawColumnResizeFeedback(ByVal x As Integer)
        Dim colHeaderLeft As Integer
        Dim r As Rectangle
        Dim lastPoint, p As Point

        If m_ResizedColumn Is Nothing Then Return

        colHeaderLeft = InnerGrid.Left

        With r
            .Width = 1 : .Height = ClientRectangle.Height
            If miResizeLastPositionX >= 0 Then
                ' Remove the old frame, which is always done before adding
                ' a new one.
                lastPoint = New Point(miResizeLastPositionX + colHeaderLeft, ClientRectangle.Top)
                .Location = PointToScreen(lastPoint)
                ControlPaint.DrawReversibleFrame(r, InnerGrid.BackColor, FrameStyle.Thick)
            End If

            miResizeLastPositionX = x
            If x >= 0 Then
                p = New Point(miResizeLastPositionX + colHeaderLeft, ClientRectangle.Top)
                .Location = PointToScreen(p)
                ControlPaint.DrawReversibleFrame(r, InnerGrid.BackColor, FrameStyle.Thick)
            End If
        End With
    End Sub
    Private Sub ColHeader_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ColHeader.MouseMove
        ' During a left-button drag the width follows the pointer from where the drag began.
        ' Example: original width 50 grabbed at X 200, pointer at 230: width 80.
        ' NotifyColumnWidthChanged stays silent until the drag ends.
        If m_ResizedColumn IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
            ' The column is currently being resized, resize it accordingly.
            m_ResizedColumn.Width = Me.miResizeOriginalWidth + (e.X - miResizeOriginalPositionX)

            DrawColumnResizeFeedback(e.X)
        Else
            Dim ColumnOver As TGridColumn
            Dim resizeColumn As TGridColumn

            ' Outside a drag, the pointer only changes to a split cursor when it is near a
            ' resizable edge.
            If IsMouseOverColumnHeader(e, ColumnOver, resizeColumn) AndAlso resizeColumn IsNot Nothing Then
                ColHeader.Cursor = Cursors.VSplit
            Else
                ColHeader.Cursor = Cursors.Default
            End If
        End If
    End Sub
    Private Sub ColHeader_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ColHeader.MouseDown
        Dim ColumnOver As TGridColumn
        Dim resizeColumn As TGridColumn

        ' Clicks that hit no column return early, so ColHeaderMouseDown is raised only for clicks
        ' on a column.
        If Not IsMouseOverColumnHeader(e, ColumnOver, resizeColumn) Then Return


        If e.Button = MouseButtons.Left Then
            ' A left click away from the edges marks the header pushed for a possible sort on
            ' mouse up; near an edge it starts a resize. miResizeLastPositionX is set to -1 so the
            ' first feedback draw has nothing to erase.
            If resizeColumn Is Nothing Then
                ' Start column select/sort
                ColumnOver.HeaderSelected = True : ColHeader.Invalidate()

            Else
                ' Start column resize
                m_ResizedColumn = resizeColumn
                miResizeOriginalPositionX = e.X : miResizeLastPositionX = -1
                miResizeOriginalWidth = resizeColumn.Width
                DrawColumnResizeFeedback(e.X)
            End If
        End If

        ' Fire the column header event.
        RaiseEvent ColHeaderMouseDown(Me, GetNewMouseEventArgs(ColumnOver.Index, -1, ColHeader, e.X, e.Y, e.Button))
    End Sub
    ''' <summary>
    ''' Mouse up finishes either a sort or a resize. Each selected, sortable header toggles its
    ''' order: 0 or negative becomes 1 (up arrow), positive becomes -1. All other sortable columns
    ''' are reset to 0, so only one column shows a sort order.
    ''' </summary>
    Private Sub ColHeader_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ColHeader.MouseUp
        ' Sort the datasource if the column is sortable.
        Dim col As TGridColumn
        Dim sortedCol As TGridColumn = Nothing

        For Each col In m_Columns
            If col.HeaderSelected Then
                If col.Sortable AndAlso col.HeaderSelected Then
                    ' Toggle between ascending and descending.
                    If col.SortOrder <= 0 Then
                        col.SortOrder = 1
                    Else
                        col.SortOrder = -1
                    End If
                    sortedCol = col
                End If
                col.HeaderSelected = False
            End If
        Next col

        Dim dataWasChanged As Boolean = False
        If sortedCol IsNot Nothing Then
            For Each c As TGridColumn In m_Columns
                If c IsNot sortedCol AndAlso c.Sortable Then c.SortOrder = 0
            Next
            ' The edit is aborted before sorting because the rows are reordered under the focus
            ' row.
            AbortCurrentEdit()
            If m_RowSource IsNot Nothing Then m_RowSource.SortInternal(sortedCol)
            dataWasChanged = True
        End If

        If m_ResizedColumn IsNot Nothing Then
            ' End column resize
            DrawColumnResizeFeedback(-1)
            col = m_ResizedColumn
            m_ResizedColumn = Nothing : miResizeOriginalPositionX = 0 : miResizeOriginalWidth = 0
            ResetGridLayout(False)
            NotifyColumnWidthChanged(col)
        Else
            'The layout changed so the grid's state has to be updated
            If dataWasChanged Then
                DataChanged()
            End If
            ColHeader.Invalidate()
        End If
    End Sub
#End Region
#Region " Row IDs "
    Private Sub PaintRowHeaders(ByVal sender As Object, ByVal e As PaintEventArgs)
        PaintRowHeaders(e.Graphics)
    End Sub
    ''' <summary>
    ''' Finds the first row showing at the vertical offset and draws a button per row downward,
    ''' stopping past the strip's bottom. The count includes the new-row slot when creations are
    ''' allowed and the grid is writable. Each button is the row height plus m_RowPadding, so the
    ''' strip follows the cell rows. Selected rows appear pushed.
    ''' </summary>
    Private Sub PaintRowHeaders(ByVal g As Graphics)
        Dim firstRow As Integer, firstRowTop As Integer
        Dim drawY As Integer
        Dim destRect As Rectangle
        Dim rowIndex As Integer
        Dim count As Integer, rowHeight As Integer

        ' Do nothing when there's no row source.
        If m_RowSource Is Nothing Then
            g.Clear(RowHeader.BackColor) : Return
        End If

        Dim scrollPos As Integer = vsb.Value

        ' Determine the top-most row for display.
        m_RowSource.GetRowIndexAtPosition(scrollPos, firstRow, firstRowTop)

        ' Get the total count of rows.
        count = m_RowSource.RowCount
        If m_RowSource.AllowCreations And Not m_Readonly Then count += 1
        If count <= 0 Then Return

        ' Draw the rows.
        drawY = firstRowTop - scrollPos

        destRect.X = 0 : destRect.Width = RowHeader.Width

        For rowIndex = firstRow To count - 1
            ' Stop drawing when the box is out of the draw region.
            If drawY > RowHeader.Height Then Exit For

            ' Determine the top of the next row.
            rowHeight = m_RowSource.GetRowHeight(rowIndex) + m_RowPadding

            destRect.Y = drawY : destRect.Height = rowHeight
            ' Check for invisible inner rows.
            If drawY + rowHeight >= 0 Then
                ' Paint the row header as a button, pushed when the row is selected.
                Dim butState As ButtonState
                If m_RowSource.IsRowSelected(rowIndex) Then butState = ButtonState.Pushed Else butState = ButtonState.Normal
                ControlPaint.DrawButton(g, destRect, butState)
            End If

            drawY += rowHeight
        Next rowIndex
    End Sub
#End Region
#Region " Row Selection "
    ''' <summary>
    ''' Shared by row-header clicks and full-row clicks on cells. Row-selection events from the
    ''' source are turned off while the selection is changed and turned back on at the end.
    ''' RowHeaderMouseDown is raised only when the click came from the row header. A Y that maps to
    ''' no row does nothing and raises nothing.
    ''' </summary>
    Private Sub HandleRowSelectionEvent(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim rowIndex As Integer, rowTop As Integer

        If m_RowSource Is Nothing Then Return

        ' determine which row we clicked
        If Not m_RowSource.GetRowIndexAtPosition(e.Y + vsb.Value, rowIndex, rowTop) Then Return

        ' Otherwise, set the focus to this new row, and select it.
        m_RowSource.DisableRowSelectionEvents(True)

        If m_RowSelMode = TGridRowSelectionMode.Single OrElse m_RowSelMode = TGridRowSelectionMode.Multiple Then

            Dim isRowSelected As Boolean = m_RowSource.IsRowSelected(rowIndex)
            ' Shift counts only when it is the sole modifier. The range from the focus row to the
            ' clicked row, both ends included, is added to the existing selection. Example: focus
            ' row 3, click row 7: rows 3 to 7 become selected and focus moves to row 7.
            If m_RowSelMode = TGridRowSelectionMode.Multiple AndAlso m_FocusRow >= 0 AndAlso ModifierKeys = Keys.Shift Then
                ' Special case for multiple selection when shift is pressed: 
                ' Select all rows between last select index and new one
                Dim min, max As Integer
                If m_FocusRow < rowIndex Then min = m_FocusRow : max = rowIndex Else min = rowIndex : max = m_FocusRow
                While min <= max
                    m_RowSource.SelectRow(min, True)
                    min += 1
                End While
                SetFocusCell(-1, rowIndex)

            ElseIf e.Button = MouseButtons.Left OrElse _
               (m_RowSelMode = TGridRowSelectionMode.Single AndAlso e.Button = MouseButtons.Right) Then

                ' Without Ctrl, or in Single mode, the click replaces the selection. Ctrl in
                ' Multiple mode flips only the clicked row. Focus moves only when the row was not
                ' selected before the click.
                If m_RowSelMode = TGridRowSelectionMode.Single Or ModifierKeys <> Keys.Control Then
                    'singleselection or multiple selection with or without control
                    m_RowSource.SelectSingleRow(rowIndex)
                Else
                    m_RowSource.SelectRow(rowIndex, Not isRowSelected)
                End If
                If Not isRowSelected Then SetFocusCell(-1, rowIndex)
            End If

            ' Refresh the selection and focus rects.
            InnerGrid.Invalidate() : RowHeader.Invalidate()

        ElseIf m_RowSelMode = TGridRowSelectionMode.Checkboxes Then
            ' In Checkboxes mode a row click only moves focus; checking is done through the
            ' selection column's checkbox.
            SetFocusCell(-1, rowIndex)
        End If
        m_RowSource.DisableRowSelectionEvents(False)

        If sender Is RowHeader Then RaiseEvent RowHeaderMouseDown(Me, GetNewMouseEventArgs(-1, rowIndex, RowHeader, e.X, e.Y, e.Button))
    End Sub
    Private Sub RowHeader_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles RowHeader.MouseDown
        HandleRowSelectionEvent(sender, e)
    End Sub
#End Region
#Region " Grid Header "
    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True), _
       System.ComponentModel.DefaultValue("")> _
   Public Property GridHeaderText() As String
        Get
            Return m_GridHeaderText
        End Get
        Set(ByVal Value As String)
            m_GridHeaderText = Value
            ' Header can be Nothing if this runs before it has been created, so the text is only
            ' pushed when it exists.
            If Header IsNot Nothing Then Header.Text = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(True), _
    System.ComponentModel.DefaultValue(False), _
    System.ComponentModel.Category("TRIG")> _
Public Property GridHeaderVisible() As Boolean
        Get
            Return m_GridHeaderVisible
        End Get
        Set(ByVal Value As Boolean)
            m_GridHeaderVisible = Value
            ' Header visibility is set directly; the grid body does not change its own layout
            ' here.
            Header.Visible = Value
        End Set
    End Property

    <System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True)> _
    Public Property GridHeaderBackColor() As Color
        Get
            Return Header.BackColor
        End Get
        Set(ByVal Value As Color)
            Header.BackColor = Value
        End Set
    End Property
    Public Function ShouldSerializeGridHeaderBackColor() As Boolean
        ' Serialized only when different from the ActiveCaption system colour.
        Return Header.BackColor <> Color.FromKnownColor(KnownColor.ActiveCaption)
    End Function


    <System.ComponentModel.DefaultValue(DefaultGridHeaderHeight), _
    System.ComponentModel.Category("TRIG"), _
       System.ComponentModel.Browsable(True)> _
    Public Property GridHeaderHeight() As Integer
        Get
            Return (Header.Height)
        End Get
        Set(ByVal Value As Integer)
            ' With autosize on, the requested height is ignored.
            If Header.Autosize Then
                'On ne peut pas lui spécifier une height, c'est Header qui la contrôle...
            Else
                Header.Height = Value
            End If
        End Set
    End Property
    <System.ComponentModel.DefaultValue(True), _
         System.ComponentModel.Browsable(True), _
         System.ComponentModel.Category("TRIG")> _
   Public Property GridHeaderAutosize() As Boolean
        Get
            Return Header.Autosize
        End Get
        Set(ByVal Value As Boolean)
            Header.Autosize() = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
           System.ComponentModel.DefaultValue(True), _
           System.ComponentModel.Category("TRIG")> _
    Public Property GridHeaderPropertiesButtonEnabled() As Boolean
        Get
            Return (ibtConfig.Enabled)
        End Get
        Set(ByVal Value As Boolean)
            'On ne peut pas modifier le bool de ce control
            'Quand il est désactivé pcq il ne peut rien faire.
            ibtConfig.Enabled = False
        End Set
    End Property

    <System.ComponentModel.Browsable(True), _
           System.ComponentModel.DefaultValue(False), _
           System.ComponentModel.Category("TRIG")> _
    Public Property GridHeaderPropertiesButtonVisible() As Boolean
        Get
            Return (pPrefs.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' Same value: nothing happens. Otherwise pPrefs is shown or hidden through Header's
            ' toolbar methods, which decide its spacing.
            If pPrefs.Visible = Value Then Exit Property

            If Value = True Then
                'On laisse le font de Header décider du spacing
                Header.ShowToolbarControl(pPrefs)
            Else
                Header.HideToolbarControl(pPrefs)
            End If
        End Set
    End Property
    Public Sub GridHeaderShowControl(ByVal c As Control)
        Header.ShowToolbarControl(c)
    End Sub
    Public Sub GridHeaderHideControl(ByVal c As Control)
        Header.HideToolbarControl(c)
    End Sub
#End Region
#Region " Buttons and Button Clicks "
    ''' <summary>
    ''' ButtonVisibility.Always shows the button in every row. WhenFocused shows it only in the
    ''' focused cell. Any other value hides it.
    ''' </summary>
    Friend Function IsButtonVisible(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Boolean
        If col.ShowButton = TGridColumn.ButtonVisibility.Always Then _
           Return True
        If col.ShowButton <> TGridColumn.ButtonVisibility.WhenFocused OrElse rowIndex <> m_FocusRow OrElse col.Index <> m_FocusCol Then _
           Return False
        Return True
    End Function
    ''' <summary>
    ''' x and y are cell-surface display coordinates. Returns True only when both a column and a row
    ''' are found. outColIndex is written even when the result is False, and the row lookup adds the
    ''' vertical offset.
    ''' </summary>
    Private Function GetCellInfoFromPointInternal(ByVal x As Integer, ByVal y As Integer, ByRef outColIndex As Integer, ByRef outRowIndex As Integer, ByRef outRowTop As Integer) As Boolean
        If m_RowSource Is Nothing Then Return False

        ' x and y are in coordinates relative to the control.
        outColIndex = GetColumnIndexAtPointInternal(x)

        ' Check for row index.
        If m_RowSource.GetRowIndexAtPosition(y + vsb.Value, outRowIndex, outRowTop) AndAlso outColIndex >= 0 Then Return True

        Return False
    End Function
#End Region
#Region " Grid Drawing Calculations and Scroll Invalidates "
    ''' <summary>
    ''' An unknown column gives an empty rectangle. The column's Left and Width are used, and the
    ''' row's top and height come from the row source unless a rowTop of 0 or more is given. A
    ''' one-pixel offset is added. With bInnerGridCoordinates, both scroll offsets are subtracted to
    ''' give display coordinates.
    ''' </summary>
    Private Function GetCellRectangle(ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal rowTop As Integer, ByVal bInnerGridCoordinates As Boolean) As Rectangle
        ' Returns the cell rectangle in coordinates relative to the top left corner of the inner grid.
        Dim r As Rectangle, col As TGridColumn
        r.X = 0 : r.Y = 0 : r.Width = 0 : r.Height = 0

        col = m_Columns.GetColumnAtIndex(colIndex)
        If col Is Nothing Then Return r

        r.X = col.Left : r.Width = col.Width

        If m_RowSource IsNot Nothing Then


            If rowTop < 0 Then rowTop = m_RowSource.GetRowTop(rowIndex)

            r.Y = rowTop
            r.Height = m_RowSource.GetRowHeight(rowIndex)
        End If

        r.X += 1 : r.Y += 1

        If bInnerGridCoordinates Then
            ' Subtract the horizontal and vertical scroll positions to give the 
            ' coordinates relatively to the control's display region.
            r.X -= hsb.Value : r.Y -= vsb.Value
        End If
        Return r
    End Function
    ''' <summary>
    ''' Unlike the cell rectangle, this starts at minus InnerGrid.Left and spans OuterGrid's width,
    ''' so it reaches across the row header area as well as every column.
    ''' </summary>
    Private Function GetRowRectangle(ByVal rowIndex As Integer, ByVal rowTop As Integer, ByVal bInnerGridCoordinates As Boolean) As Rectangle
        Dim r As Rectangle
        r.X = 0 - InnerGrid.Left : r.Y = 0
        r.Width = OuterGrid.Width : r.Height = 0

        If m_RowSource IsNot Nothing Then
            If rowTop < 0 Then rowTop = m_RowSource.GetRowTop(rowIndex)
            r.Y = rowTop : r.Height = m_RowSource.GetRowHeight(rowIndex)
        End If

        r.X += 1 : r.Y += 1
        If bInnerGridCoordinates Then
            ' Subtract the horizontal and vertical scroll positions to give the 
            ' coordinates relatively to the control's display region.
            r.X -= hsb.Value : r.Y -= vsb.Value
        End If
        Return r
    End Function
    ''' <summary>
    ''' Scrolls so a rectangle that sticks out of the visible area starts at its left or top edge.
    ''' The target is the current offset plus the rectangle's offset, clamped to
    ''' 0..Maximum-LargeChange. Example: offset 100, row at display Y 250 with a 200-pixel view:
    ''' target 350, reduced if the maximum is lower. Each axis that moves raises its position event.
    ''' The grid is repainted only if asked. Returns whether anything scrolled.
    ''' </summary>
    Private Function TrackRegion(ByVal r As Rectangle, ByVal invalidate As Boolean) As Boolean
        Dim vScroll, hScroll As Boolean
        Dim nPos, nMaxPos As Integer

        If hsb.Visible AndAlso (r.X < 0 Or r.Right > InnerGrid.Width) Then
            nPos = hsb.Value + r.X : nMaxPos = hsb.Maximum - hsb.LargeChange
            If nPos > nMaxPos Then nPos = nMaxPos
            If nPos < 0 Then nPos = 0
            hsb.Value = nPos : hScroll = True
            OnScrollHorizontalPositionChanged(EventArgs.Empty)
        End If

        If vsb.Visible And (r.Y < 0 Or r.Bottom > InnerGrid.Height) Then
            nPos = vsb.Value + r.Y : nMaxPos = vsb.Maximum - vsb.LargeChange
            If nPos > nMaxPos Then nPos = nMaxPos
            If nPos < 0 Then nPos = 0
            vsb.Value = nPos : vScroll = True
            OnScrollVerticalPositionChanged(EventArgs.Empty)
        End If

        If (vScroll Or hScroll) And invalidate Then
            OuterGrid.Invalidate(True)
            OuterGrid.Update()
        End If

        Return (vScroll Or hScroll)
    End Function
    Private Sub InvalidateRectangle(ByVal r As Rectangle, ByVal track As Boolean)
        Dim bUpdate As Boolean
        ' When tracking scrolled the view, TrackRegion has already repainted the whole grid, so
        ' the local repaint is skipped.
        If track Then bUpdate = Not TrackRegion(r, True) Else bUpdate = True
        If bUpdate Then
            InnerGrid.Invalidate(r)
            InnerGrid.Update()
        End If
    End Sub
    Private Sub InvalidateCell(ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal rowTop As Integer, ByVal track As Boolean)
        ' The rowtop may have known, to prevent some problems.
        InvalidateRectangle(GetCellRectangle(colIndex, rowIndex, rowTop, True), track)
    End Sub
    Private Sub InvalidateRow(ByVal rowIndex As Integer, ByVal rowTop As Integer, ByVal track As Boolean)
        ' The rowtop may have known, to prevent some problems.
        InvalidateRectangle(GetRowRectangle(rowIndex, rowTop, True), track)
    End Sub
    ''' <summary>
    ''' Repaints the focused cell in place without scrolling; with no focused column, the rectangle
    ''' is empty.
    ''' </summary>
    Public Sub RefreshCurrentCell()
        InvalidateCell(m_FocusCol, m_FocusRow, -1, False)
    End Sub

#End Region
#Region " Cell-level Mouse events "
    ''' <summary>
    ''' Clicks that hit no column return before MouseDown is raised. The cell surface takes focus
    ''' before any toggling, so a pending edit elsewhere can lose focus first. A checkbox toggles
    ''' when its column is writable, or is the selection column regardless of read-only, the row
    ''' allows editing and the button is not right. The hit box is the checkbox shifted by the
    ''' scroll offsets and grown 3 pixels on each side. The toggle happens before focus or selection
    ''' moves.
    ''' </summary>
    Private Sub InnerGrid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles InnerGrid.MouseDown
        Dim colIndex As Integer, rowIndex As Integer, rowTop As Integer
        Dim col As TGridColumn
        Dim gea As TGridEventArgs
        Dim rowHeight As Integer, r As Rectangle
        GetCellInfoFromPointInternal(e.X, e.Y, colIndex, rowIndex, rowTop)
        col = m_Columns.GetColumnAtIndex(colIndex)
        If col Is Nothing Then Return

        ' Make sure the Inner Grid has focus before validating events.
        If Not InnerGrid.CanFocus Then Return
        If Not InnerGrid.Focused Then InnerGrid.Focus()

        If rowIndex >= 0 AndAlso m_RowSource IsNot Nothing Then
            ' Detect mouse down on button/checkbox and row selection
            rowHeight = m_RowSource.GetRowHeight(rowIndex)
            If col.Type = TGridColumn.ColumnType.Checkbox AndAlso (Not (m_Readonly Or col.ReadOnly) Or col Is m_SelectionCol) AndAlso m_RowSource.CanEditCell(col, rowIndex) AndAlso e.Button <> MouseButtons.Right Then
                ' Detect mouse down on checkbox.
                r = GetCellCheckboxRectangle(col, col.Left, rowTop, rowHeight)
                ' Adapt the rectangle to clicks within 1 pixel
                r.X -= hsb.Value : r.Y -= vsb.Value : r.Inflate(3, 3)
                If r.Contains(e.X, e.Y) Then ToggleCellCheckbox(col, rowIndex)
            End If

            If IsButtonVisible(col, rowIndex) Then
                r = GetCellButtonRectangle(col, col.Left, rowTop, rowHeight)
                r.X -= hsb.Value : r.Y -= vsb.Value
                ' Only the pressed cell is recorded here; the click itself is decided on mouse up.
                If r.Contains(e.X, e.Y) Then m_PushedButtonCol = colIndex : m_PushedButtonRow = rowIndex
            End If

            ' Full-row mode routes the click to row selection instead of focusing the single cell.
            If m_FullRowSelect AndAlso m_RowSelMode <> TGridRowSelectionMode.NotSelectable Then
                HandleRowSelectionEvent(sender, e)
            Else
                SetFocusCellInternal(colIndex, rowIndex, rowTop)
            End If
        End If

        ' Dispatch the mouse down event.
        gea = GetNewMouseEventArgs(colIndex, rowIndex, InnerGrid, e.X, e.Y, e.Button)
        RaiseEvent MouseDown(Me, gea)
    End Sub
    Private Sub InnerGrid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles InnerGrid.MouseUp
        ' Nothing to do unless a cell button was pressed on mouse down.
        If m_PushedButtonCol < 0 And m_PushedButtonRow < 0 Then Return

        Dim colIndex As Integer, rowIndex As Integer, rowTop As Integer
        Dim col As TGridColumn

        If Not GetCellInfoFromPointInternal(e.X, e.Y, colIndex, rowIndex, rowTop) Then
            colIndex = -1L : rowIndex = -1L : col = Nothing
        End If

        Dim wasCol As Integer = m_PushedButtonCol, wasRow As Integer = m_PushedButtonRow
        m_PushedButtonCol = -1 : m_PushedButtonRow = -1
        ' The pressed state is cleared before repainting so the button redraws as released.
        InvalidateCell(wasCol, wasRow, -1, False)

        ' CellButtonClick needs the release to fall in the same cell and inside its button;
        ' releasing elsewhere cancels the click.
        If colIndex = wasCol And rowIndex = wasRow Then
            col = m_Columns.GetColumnAtIndex(colIndex)
            Dim rowHeight As Integer = m_RowSource.GetRowHeight(rowIndex)
            If IsButtonVisible(col, rowIndex) Then
                Dim r As Rectangle = GetCellButtonRectangle(col, col.Left, rowTop, rowHeight)
                r.X -= hsb.Value : r.Y -= vsb.Value
                If r.Contains(e.X, e.Y) Then
                    r = GetCellRectangle(colIndex, rowIndex, rowTop, True)
                    r.Y += r.Height
                    RaiseEvent CellButtonClick(Me, New TGridEventArgs(colIndex, rowIndex))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' A double-click first tries to start an edit; only when nothing starts is the control's
    ''' DoubleClick raised.
    ''' </summary>
    Private Sub InnerGrid_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles InnerGrid.DoubleClick
        If StartEdit(Nothing, Nothing) Then Return
        OnDoubleClick(e)
    End Sub

#End Region
#Region " Keyboard Events and Navigation "
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' Escape is consumed only when it actually aborts an edit; otherwise it goes on to normal
        ' dialog-key handling.
        If keyData = Keys.Escape AndAlso AbortCurrentEdit() Then Return True
        Return MyBase.ProcessDialogKey(keyData)
    End Function
    Private Sub HandleKeyDownEventInternal(ByVal sender As Object, ByVal e As KeyEventArgs, ByVal bInternal As Boolean)
        ' Keys that come straight from the grid's own surfaces may start an edit first, such as
        ' Space toggling a checkbox. Forwarded keys pass False and skip this.
        If bInternal AndAlso StartEdit(Nothing, e) Then e.Handled = True : Return

        ' Left, Right and Tab move between cells only in cell mode. With full-row selection active
        ' they fall through to OnKeyDown, while Up, Down, PageUp and PageDown move rows in both
        ' modes.
        Dim defaultMove As Boolean = Not (m_RowSelMode <> TGridRowSelectionMode.NotSelectable AndAlso m_FullRowSelect)

        ' And binds tighter than Or, so this reads: Left, or Tab with only Shift held.
        If defaultMove AndAlso (e.KeyCode = Keys.Left Or _
           e.KeyCode = Keys.Tab And ModifierKeys = Keys.Shift) Then
            MoveFocusCell(-1, 0) : e.Handled = True

        ElseIf defaultMove AndAlso (e.KeyCode = Keys.Right Or _
           e.KeyCode = Keys.Tab And ModifierKeys = Keys.None) Then
            MoveFocusCell(1, 0) : e.Handled = True

        ElseIf e.KeyCode = Keys.Up Then
            MoveFocusCell(0, -1) : e.Handled = True

        ElseIf e.KeyCode = Keys.PageUp Then
            MoveFocusCell(0, -10) : e.Handled = True

        ElseIf e.KeyCode = Keys.Down Then
            MoveFocusCell(0, 1) : e.Handled = True

        ElseIf e.KeyCode = Keys.PageDown Then
            MoveFocusCell(0, 10) : e.Handled = True

        Else
            ' Keys not used for navigation are raised as the grid's own KeyDown.
            OnKeyDown(e)
        End If
    End Sub
    Private Sub HandleKeyDownEvent(ByVal sender As Object, ByVal e As KeyEventArgs)
        HandleKeyDownEventInternal(sender, e, True)
    End Sub
    Friend Sub ProcessControlKey(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' The rowgroup can notify the listview of controls keys that made their way
        ' to the group's listview to permit the listview to perform its default key
        ' processing. Forwarded control keys should never start or end an edit operation.
        HandleKeyDownEventInternal(sender, e, False)
    End Sub
    Private Sub HandleKeyPressEvent(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' A typed character is passed as the initial text of a new edit; if an edit starts,
        ' KeyPress is not raised for the grid.
        e.Handled = StartEdit(e.KeyChar, Nothing)
        If e.Handled Then Return
        OnKeyPress(e)
    End Sub
    Private Sub HandleMouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Move the focus by the number of lines scrolled.
        Dim scrollLines As Integer = e.Delta * SystemInformation.MouseWheelScrollLines \ 120
        If scrollLines = 0 Then Exit Sub
        MoveFocusCell(0, -scrollLines)
    End Sub


#End Region
#Region " Checkbox Toggling "
    Private Sub ToggleCellCheckbox(ByVal col As TGridColumn, ByVal rowIndex As Integer)
        ' Check for the selection column.
        If (m_Readonly Or col.ReadOnly) AndAlso col IsNot m_SelectionCol Then Return
        SetCellValueInternal(col, rowIndex, True, Nothing)
    End Sub
#End Region
#Region " Get and set cell values "
    ''' <summary>
    ''' Row -1 or the index equal to RowCount stand for the new-row slot, which shows the column's
    ''' DefaultValue; other rows ask the row source.
    ''' </summary>
    Public Function GetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Object
        If m_RowSource Is Nothing Then Return Nothing
        ' Returns the default value if we're on the new row cell.
        If rowIndex = -1 OrElse rowIndex = m_RowSource.RowCount Then Return col.DefaultValue
        Return m_RowSource.GetCellValue(col, rowIndex)
    End Function
    Public Function GetCellCheckboxState(ByVal col As TGridColumn, ByVal rowIndex As Integer) As TGridRowSource.CheckBoxState
        If m_RowSource Is Nothing Then Return TGridRowSource.CheckBoxState.Unchecked

        ' For the selection column the checkbox reflects row selection. It is hidden on the
        ' new-row slot and on rows the source does not allow to be selected.
        If col Is m_SelectionCol Then
            If rowIndex >= m_RowSource.RowCount Then
                Return TGridRowSource.CheckBoxState.Hidden
            ElseIf Not m_RowSource.CanSelectRow(rowIndex) Then
                Return TGridRowSource.CheckBoxState.Hidden
            ElseIf m_RowSource.IsRowSelected(rowIndex) Then
                Return TGridRowSource.CheckBoxState.Checked
            Else
                Return TGridRowSource.CheckBoxState.Unchecked
            End If
        Else
            Return m_RowSource.GetCellCheckBoxState(col, rowIndex)
        End If
    End Function
    ''' <summary>
    ''' Formats through the row source, so the new-row slot shows the formatted column default.
    ''' </summary>
    Public Function GetCellText(ByVal col As TGridColumn, ByVal rowIndex As Integer) As String
        If m_RowSource IsNot Nothing Then _
           Return m_RowSource.CellValueToString(col, rowIndex, GetCellValue(col, rowIndex))
        Return String.Empty
    End Function
    Public Function GetCellIcon(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Icon
        If m_RowSource Is Nothing Then Return Nothing
        Return m_RowSource.GetCellIcon(col, rowIndex)
    End Function
    ''' <summary>
    ''' The selection column toggles selection through SelectRow, which also moves focus to that row
    ''' with no column. For the new-row slot, an empty value adds no row. A checkbox toggle passes
    ''' Nothing, so toggling in the new-row slot never creates a row. On success the whole row is
    ''' repainted and CellValueChanged is raised with the column's index.
    ''' </summary>
    Private Function SetCellValueInternal(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal toggleCheckox As Boolean, ByVal value As Object) As Boolean
        If m_RowSource Is Nothing Then Return False
        If col Is m_SelectionCol Then
            ' Check for the selection checkbox column.
            If Not m_RowSource.CanSelectRow(rowIndex) Then Return False
            SelectRow(rowIndex, Not m_RowSource.IsRowSelected(rowIndex))
            InvalidateCell(col.Index, rowIndex, -1, False)
            Return True
        End If

        If rowIndex = -1 OrElse rowIndex = m_RowSource.RowCount Then
            ' Check if we have the new row cell.

            ' Don't add a new row if it's being set to null/DBNull/String.Empty.
            If value Is Nothing Or value Is DBNull.Value Or value Is String.Empty Then Return False

            ' Add the new row.
            If Not m_RowSource.AddNewRow(True) Then Return False
        End If

        Dim bRetVal As Boolean

        ' update the new cell and invalidate it.
        If toggleCheckox Then
            bRetVal = m_RowSource.ToggleCheckboxState(col, rowIndex)
        Else
            bRetVal = m_RowSource.SetCellValue(col, rowIndex, value)
        End If


        If bRetVal Then
            InvalidateRow(rowIndex, -1, False)
            OnCellValueChanged(New TGridEventArgs(col.Index, rowIndex))
            Return True
        Else
            Return False
        End If
    End Function
    Public Function SetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As Boolean
        Return SetCellValueInternal(col, rowIndex, False, value)
    End Function
    ''' <summary>
    ''' The row source parses the text into a value, which then follows the same path as
    ''' SetCellValue, including new-row creation.
    ''' </summary>
    Public Function SetCellText(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal text As String) As Boolean
        If m_RowSource IsNot Nothing Then _
           Return SetCellValue(col, rowIndex, m_RowSource.CellValueFromString(col, rowIndex, text))
        Return False
    End Function
#End Region
#Region " Deprecated "
    ''' <summary>
    ''' Works through Rows, so a row source must be attached. Focus then moves to the row with no
    ''' column, which in cell mode commits any edit and raises CurrentCellChanged.
    ''' </summary>
    Public Sub SelectRow(ByVal row As Integer, ByVal bSelect As Boolean)
        ' Deprecated this code appeared everywhere when the checkbox column existed
        ' so I merged it.
        Rows.SelectRow(row, bSelect)
        SetFocusCell(-1, row)
    End Sub
    Public Sub SelectAllRows()
        ' Deprecated this code appeared everywhere when the checkbox column existed
        ' so I merged it.
        'Select all rows and update UI when needed
        Rows.SelectAllRows()
        ' In cell mode, focus at (-1, -1) drops the focus cell without clearing the selection just
        ' made, because the selection clearing in SetFocusCellInternal needs a real focus cell.
        SetFocusCell(-1, -1)
    End Sub
    Public Sub DeleteSelectedRows()
        ' Deprecated this code appeared everywhere when the checkbox column existed
        ' so I merged it.
        Rows.DeleteSelectedRows()
        SetFocusCell(-1, -1)
        ' Refresh repaints only; the row count is not re-read here, so the scroll range is left as
        ' it was.
        Refresh()
    End Sub
#End Region
#Region " Handle enter and leave "
    ''' <summary>
    ''' Keyboard focus is moved to the cell surface. In cell mode with no focus yet, the first cell
    ''' gets focus; in full-row mode no row is focused automatically.
    ''' </summary>
    Private Sub BaseGrid_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Enter
        InnerGrid.Focus()


        If Not m_FullRowSelect AndAlso m_FocusCol < 0 And m_FocusRow < 0 Then
            SetFocusCell(0, 0)
        End If


        ' Refresh the selection and focus rect.
        RefreshCurrentCell()
    End Sub
    ''' <summary>
    ''' Leaving commits the edit but passes False so focus is not pulled back into the grid.
    ''' </summary>
    Private Sub BaseGrid_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Leave
        ' Terminate and commit the current edit when the grid is left.
        TerminateCurrentEdit(False, False)

        ' Refresh the selection and focus rect.
        InnerGrid.Invalidate()
    End Sub
    Private Sub Inner_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles InnerGrid.SizeChanged
        ' ResetGridLayout sets InnerGrid's bounds itself, so this reruns the layout only when that
        ' size actually changes.
        ResetGridLayout(False)
    End Sub
#End Region
#Region " Handle font changes "
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        ' The derived fonts are rebuilt before the base class raises FontChanged, so handlers of
        ' that event see the new ones.
        UpdateGridFonts()
        MyBase.OnFontChanged(e)
    End Sub
#End Region
    ''' <summary>
    ''' Drops WM_SETFOCUS so clicking or dragging the scrollbar does not take keyboard focus from
    ''' the cell surface; every other message is processed normally.
    ''' </summary>
    Private Class GridHScrollbar
        Inherits HScrollBar
        Private Const WM_SETFOCUS As Integer = 7
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            If m.Msg <> WM_SETFOCUS Then MyBase.WndProc(m)
        End Sub
    End Class
    ''' <summary>
    ''' Same focus handling as GridHScrollbar, for the vertical bar.
    ''' </summary>
    Private Class GridVScrollbar
        Inherits VScrollBar
        Private Const WM_SETFOCUS As Integer = 7
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            If m.Msg <> WM_SETFOCUS Then MyBase.WndProc(m)
        End Sub
    End Class
    ''' <summary>
    ''' Buttons draws headers with ControlPaint buttons, which can appear pushed; ActiveCaptions
    ''' fills them with the caption colour and uses highlight text.
    ''' </summary>
    Public Enum ColumnHeaderStyles
        Buttons = 1
        ActiveCaptions = 2
    End Enum
    Public Enum GridLinesDisplayModes
        None = 0
        Horizontal = 1
        Vertical = 2
        ''' <summary>
        ''' Both equals Horizontal plus Vertical numerically (1 + 2 = 3).
        ''' </summary>
        Both = 3
    End Enum

End Class

End Namespace

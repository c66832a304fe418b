' Shows deduplication results in a grid: group rows, the records in each group and a checkbox per
' record that marks it as kept. The toolbar offers a sort order and a filter control. Changing
' either re-runs DblActualiser, which asks the subclass's DblCreateView for a DataView and binds
' it. Record state changes go through the worker in m_pwrk; painting and mouse handlers read the
' bound rows through DblGetRecord. m_init and m_binding gate every handler so that nothing runs
' while the grid is being set up or rebound.
Imports trig, trig.windows
Imports prisarex.ui

Public Class DblDedupGridBase
  Inherits DblDataGridView

  Protected Const IconSpacing As Integer = 3

#Region "Construction"
  ''' <summary>
  ''' Both the click event and the double-click event go to DblHandleCellMouseClick, which uses
  ''' e.Clicks to tell them apart.
  ''' </summary>
  Public Sub New()
    ' This call is required by the Windows Form Designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    dgv.THandleClipboardContextMenu = False
    AddHandler dgv.CellFormatting, AddressOf Me.DblHandleCellFormattting
    AddHandler dgv.RowPostPaint, AddressOf Me.DblHandleRowPostPaint
    AddHandler dgv.CellPainting, AddressOf Me.DblHandleCellPaint
    AddHandler dgv.SelectionChanged, AddressOf Me.DblHandleSelectionChanged
    AddHandler dgv.CellMouseClick, AddressOf Me.DblHandleCellMouseClick
    AddHandler dgv.CellMouseMove, AddressOf Me.DblHandleCellMouseMove
    AddHandler dgv.CellMouseDoubleClick, AddressOf Me.DblHandleCellMouseClick
    AddHandler dgv.KeyPress, AddressOf Me.DblHandleKeyPress
  End Sub
#End Region

#Region "Initialisation"
  ''' <summary>
  ''' Makes sure the toolbar items are added only once, even when DblInitialiser runs again for
  ''' another file.
  ''' </summary>
  Dim m_toolbarInit As Boolean = False

  Public Sub DblInitialiser(ByVal file As DblDatafile, ByVal exfiles As System.Collections.Generic.Dictionary(Of String, DblDatafile))
    ' m_init stays False while columns are rebuilt, so DblActualiser and DblHandleSelectionChanged
    ' do nothing until the grid is consistent. m_file is set again only at the end.
    m_init = False
    m_file = Nothing
    If Not m_toolbarInit Then
      Me.DblSetupToolbar()
      m_toolbarInit = True
    End If

    'Setup themes
    m_stlGrid = DblTheme.Current.GetStyle("/DedupGridView")
    With m_stlGrid
      m_stlGroup = .GetStyle("Group")
      m_stlAltGroup = .GetStyle("AltGroup")
      m_stlRefRow = .GetStyle("RefRow")
      m_stlRefRowId = .GetStyle("RefRowId")
    End With
    m_chkBmp = New DblThemeCheckbox(m_stlGrid.GetStyle("CheckboxIcons"))
    m_ridHeaderFormatString = file.FormatString
    ' When a separate score column exists, the record column shows the plain format. Otherwise the
    ' score is appended to the record text, e.g. "... (87%)".
    If My.Settings.createScoreColumn Then
      m_ridItemFormatString = m_ridHeaderFormatString
    Else
      m_ridItemFormatString = m_ridHeaderFormatString & " ({score_ref}%)"
    End If

    'Setup pens
    If Me.m_ridBottomBorderPen IsNot Nothing Then Me.m_ridBottomBorderPen.Dispose()
    Me.m_ridBottomBorderPen = m_stlGrid.Borders.Bottom.CreatePen()

    If Me.m_ridRightBorderPen IsNot Nothing Then Me.m_ridRightBorderPen.Dispose()
    Me.m_ridRightBorderPen = m_stlGrid.Borders.Right.CreatePen()

    'Initialize grid view
    dgv.AllowUserToAddRows = False
    dgv.AllowUserToDeleteRows = False
    dgv.ReadOnly = False
    dgv.CellBorderStyle = DataGridViewCellBorderStyle.None
    dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    dgv.Columns.Clear()

    ' Ajouter une colonne "enregistrement"
    m_ridCol = New DataGridViewTextBoxColumn
    With m_ridCol
      .Name = "_hdr"
      .HeaderText = My.Resources.ddbl_pnt_recordCol
      .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
      .Width = 250
      .SortMode = DataGridViewColumnSortMode.NotSortable
      .Frozen = True
      .ReadOnly = True
    End With
    dgv.Columns.Add(m_ridCol)
    ' Ajouter une colonne "score"

    If My.Settings.createScoreColumn Then
      m_scoreCol = New DataGridViewTextBoxColumn
      With m_scoreCol
        .Name = "_score"
        .HeaderText = My.Resources.ddbl_pnt_scoreCol
        .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        .DataPropertyName = "score_ref"
        .Width = 50
        .SortMode = DataGridViewColumnSortMode.NotSortable
        .ReadOnly = True
      End With
      dgv.Columns.Add(m_scoreCol)
    End If

    'Setup grid columns
    m_gridStruct = DblDataFileGridStruct.InitialiserGridStandard(dgv, file, exfiles, True, False)

    Dim col As DataGridViewColumn

    'Hide fields used for deduplication and pointing
    col = m_gridStruct.IdColumn   'Should never be displayed
    If col IsNot Nothing Then
      col.Visible = False
    End If

    col = m_gridStruct.GetFieldColumn(file.ChampNom) 'key field
    If col IsNot Nothing Then
      col.Visible = False
    End If

    col = m_gridStruct.GetFieldColumn(file.ChampId(DblFieldId.RefCount)) 'pointage
    If col IsNot Nothing Then
      col.Visible = False
    End If

    m_file = file
    m_init = True
  End Sub

#End Region

#Region "Configuration du menu des filtres"
  Protected Overridable Sub DblSetupToolbar()
    'Add the sorting order selection box
    With Me.DblToolbar.Items
      .Add(New ToolStripLabel("Trier par"))
      Dim sortCombo As New ToolStripComboBox()
      With sortCombo
        .DropDownStyle = ComboBoxStyle.DropDownList
        .FlatStyle = FlatStyle.System
        Dim mg As Padding = .Margin
        mg.Right = IconSpacing
        .Margin = mg
        ' Every sort order except Undefined gets an entry labelled from the resource
        ' "ddbl_pnt_sort_" plus the enum name. MaxScore becomes the default selection.
        For Each so As DblDedupSortOrder In [Enum].GetValues(GetType(DblDedupSortOrder))
          If so <> DblDedupSortOrder.Undefined Then
            Dim nv As New trig.TNamedValue(so, My.Resources.ResourceManager.GetString("ddbl_pnt_sort_" & so.ToString))
            .Items.Add(nv)
            If so = DblDedupSortOrder.MaxScore Then .SelectedIndex = .Items.Count - 1
          End If
        Next
      End With
      ' WithEvents hooks SelectedIndexChanged only from this assignment on, so selecting MaxScore
      ' in the loop above does not trigger a refresh.
      Me.sortOrder = sortCombo
      .Add(sortCombo)
      'Add the drop down list for the deduplication status
      m_filterImg1 = My.Resources.filter.ToBitmap()
      m_filterImg2 = My.Resources.filter_en.ToBitmap()
      m_filterMenu = New ToolStripDropDownButton
      With m_filterMenu
        .Text = My.Resources.cmd_filtrer
        .Image = m_filterImg1
        .DisplayStyle = ToolStripItemDisplayStyle.Image
      End With
      m_filterCtl = New DblDedupRecFilterCtl
      m_filterCtl.BackColor = Color.FromArgb(&HFFF6F5F6)
      Dim m As New ToolStripControlHost(m_filterCtl)
      m.AutoSize = True
      Dim dd As New ToolStripDropDown
      dd.Items.Add(m)
      m_filterMenu.DropDown = dd

      AddHandler Me.m_filterCtl.DblValueChanged, AddressOf Me.DblHandlerFilterChange

      .Add(m_filterMenu)
    End With
  End Sub

  ''' <summary>
  ''' Puts the record filter into the control, then refreshes m_filter and the toolbar icon. It does
  ''' not re-query the data.
  ''' </summary>
  Protected Sub DblSetFilter(ByVal rf As DblDedupRecFilter)
    m_filterCtl.DblValue = rf
    DblUpdateFilter()
  End Sub

  Protected Sub DblUpdateFilter()
    m_filter = m_filterCtl.DblValue
    Dim sf As Integer = m_filterCtl.DblScoreFilter
    ' The filter counts as inactive only when every Tout bit is set and the score limit is outside
    ' 1..99. For example, Tout with a score of 80 shows the active icon.
    If (m_filter And DblDedupRecFilter.Tout) = DblDedupRecFilter.Tout AndAlso (sf <= 0 OrElse sf >= 100) Then
      m_filterMenu.Image = m_filterImg1
    Else
      m_filterMenu.Image = m_filterImg2
    End If
  End Sub
#End Region

#Region "Fields"
  ''' <summary>
  ''' m_init is True once DblInitialiser has finished. m_selecting is True while a right-click
  ''' changes the selection.
  ''' </summary>
  Protected m_init As Boolean = False
  Protected m_selecting As Boolean = False
  Protected m_filterImg1 As Image, m_filterImg2 As Image
  Protected m_filterMenu As ToolStripDropDownButton
  Protected m_filterCtl As DblDedupRecFilterCtl
  ''' <summary>
  ''' m_filter is the record filter as of the last DblUpdateFilter. Record counting and group
  ''' drawing use it, while DblAppliquerFiltre reads the control directly.
  ''' </summary>
  Protected m_filter As DblDedupRecFilter

  Protected WithEvents sortOrder As ToolStripComboBox

  'Themes
  Protected m_stlGrid, m_stlGroup, m_stlAltGroup, m_stlRefRow, m_stlRefRowId As prisarex.ui.DblTheme.Style
  Protected m_chkBmp As TCheckboxBitmap
  Protected m_ridCol, m_scoreCol As DataGridViewTextBoxColumn
  Protected m_ridBottomBorderPen, m_ridRightBorderPen As Pen
  Protected m_ridHeaderFormatString, m_ridItemFormatString As String
  Protected m_gridStruct As prisarex.ui.DblDataFileGridStruct

  ''' <summary>
  ''' Index of the row whose checkbox is under the mouse, or -1 when there is none.
  ''' </summary>
  Protected m_valCurrentRow As Integer = -1

  Protected m_pwrk As DblDedupPointageWorkerBase

  Private m_editDlg As DblRecordEditDlg
#End Region

#Region "Gestion du classement"
  ''' <summary>
  ''' m_init is cleared while values are restored, so that setting the sort combo or the filter does
  ''' not refresh the grid several times. The Finally block restores the old flag and refreshes
  ''' once.
  ''' </summary>
  Public Overridable Overloads Sub DblRestoreSettings()
    Dim oldinit As Boolean = m_init
    Try
      m_init = False
      Dim settingspfx As String = DblSettingsKeyPrefix & ".pnt."
      MyBase.DblRestoreSettings(m_file.Settings, settingspfx & Me.dgv.Name)

      'Order
      Dim value As DblDedupSortOrder = CType(m_file.Settings.GetInteger(settingspfx & "sort_order"), DblDedupSortOrder)
      If value <> DblDedupSortOrder.Undefined Then
        Me.sortOrder.SelectedItem = TNamedValue.FindItemByValue(Me.sortOrder.Items, CInt(value))
      End If

      'Filtering
      Dim key As String = settingspfx & "filter"
      ' A saved filter text is used only if it was changed on or after the file's DdblDate. An
      ' older text is ignored.
      If m_file.Settings.GetChangeDate(key) >= m_file.DdblDate Then
        Me.DblFilterText = m_file.Settings.GetString(key)
      End If
      Dim rf As DblDedupRecFilter = CType(m_file.Settings.GetInteger(settingspfx & "rec_filter"), DblDedupRecFilter)
      If rf <> DblDedupRecFilter.Undefined Then
        DblSetFilter(rf)
      End If
      Dim sf As Integer = m_file.Settings.GetInteger(settingspfx & "score")
      If sf > 0 Then
        m_filterCtl.DblScoreFilter = sf
      End If
      ' This is called again because the score limit may have changed after DblSetFilter updated
      ' the icon.
      DblUpdateFilter()
    Finally
      m_init = oldinit
      DblActualiser(False)
    End Try
  End Sub

  Public Overridable Overloads Sub DblSaveSettings(ByVal write As Boolean)
    Dim settingspfx As String = DblSettingsKeyPrefix & ".pnt."
    With m_file.Settings
      .[Set](settingspfx & "sort_order", CInt(CType(Me.sortOrder.SelectedItem, TNamedValue).Value))
      .[Set](settingspfx & "filter", Me.DblFilterText)
      .[Set](settingspfx & "rec_filter", CInt(Me.m_filterCtl.DblValue))
      Dim sf As Integer = Me.m_filterCtl.DblScoreFilter
      ' The score is stored only when it lies within 1..99, the same range DblUpdateFilter treats
      ' as active. Otherwise the key is removed, so the restore's sf > 0 check keeps the control's
      ' own value.
      If sf > 0 AndAlso sf < 100 Then
        .[Set](settingspfx & "score", sf)
      Else
        .Remove(settingspfx & "score")
      End If
      MyBase.DblSaveSettings(m_file.Settings, settingspfx & Me.dgv.Name)
      If write Then .Save(False)
    End With
  End Sub
#End Region

#Region "Gestion des actions"
  ''' <summary>
  ''' The worker saves first. The grid then refreshes without a reset, so the current filter and
  ''' view are kept, and listeners are told afterwards.
  ''' </summary>
  Public Sub DblSaveChanges()
    m_pwrk.SaveChanges()
    DblActualiser(False)
    OnDblDataChangesSaved(EventArgs.Empty)
  End Sub

  Public Sub DblCancelChanges()
    ' On confirmation the refresh runs with reset True, which calls m_pwrk.Reset before the view
    ' is rebuilt.
    If DblView.DblConfirmCancel() Then
      DblActualiser(True)
      OnDblDataChangesCancelled(EventArgs.Empty)
    End If
  End Sub

  ''' <summary>
  ''' Does nothing before initialisation. The wait cursor is restored in Finally even if the worker
  ''' or the view creation throws.
  ''' </summary>
  Public Sub DblActualiser(ByVal reset As Boolean)
    If Not m_file Is Nothing Then
      If Not m_init Then Exit Sub
      Try
        trig.windows.TCurrentCursor.SetWait()
        If reset Then m_pwrk.Reset()
        DblAppliquerFiltre(DblFilterText)
        DblUpdateCommands()
      Finally
        trig.windows.TCurrentCursor.SetDefault()
      End Try
    End If
  End Sub

  Protected Overrides Sub DblAppliquerFiltre(ByVal text As String)
    Dim flt As DblDedupFilter
    flt.rf = m_filterCtl.DblValue
    ' Both whole-file filters ignore the score limit and always use 100.
    If flt.rf = DblDedupRecFilter.FichierDdbl OrElse flt.rf = DblDedupRecFilter.FichierDoublons Then
      flt.score = 100
    Else
      flt.score = m_filterCtl.DblScoreFilter
    End If
    flt.text = text
    flt.so = CType(CType(Me.sortOrder.SelectedItem, TNamedValue).Value, DblDedupSortOrder)
    Dim dv As DataView
    Try
      ' While m_binding is True, DblGetRecord returns Nothing, so paint handlers skip rows during
      ' the rebind. The worker's data events are also suspended until the Finally block.
      m_binding = True
      m_pwrk.SuspendDataEvents()
      dv = DblCreateView(flt)
      ' Mono's BindingSource puts its own Filter on the view it is given: it gets the view's.
      Me.bindsrc.Filter = dv.RowFilter
      Me.bindsrc.DataSource = dv
      DblUpdateRecordCount()
    Finally
      m_pwrk.ResumeDataEvents()
      m_binding = False
    End Try
  End Sub

  Protected Overrides Sub DblUpdateRecordCount()
    ' With nothing bound, -1 is passed to the base overload.
    If Me.bindsrc.DataSource Is Nothing Then
      DblUpdateRecordCount(-1)
      Exit Sub
    End If
    Dim txt As String
    Dim totalCount As Integer = Me.bindsrc.Count
    Dim grcount As Integer = 0
    Dim recCount As Integer = 0
    ' In both whole-file modes no group or record rows are counted, which forces the plain total
    ' below.
    If m_filter <> DblDedupRecFilter.FichierDdbl AndAlso m_filter <> DblDedupRecFilter.FichierDoublons Then
      Dim drv As DataRowView
      For Each drv In CType(Me.bindsrc.DataSource, System.Data.DataView)
        Select Case trig_lib.NInteger(drv.Item("rtype"))
          Case DblDedupRecType.Groupe : grcount += 1
          Case DblDedupRecType.Record : recCount += 1
        End Select
      Next
    End If
    If recCount > 0 AndAlso grcount > 0 Then
      ' Rows that are neither groups nor records are reported as single records. Example: 10 rows
      ' with 2 groups and 5 records leave 3, formatted with ddblSingleRecCountN. One leftover row
      ' uses ddblSingleRecCount1, and none leaves only the group and record text.
      totalCount -= (recCount + grcount)
      Dim rc As String = DblDataGridViewToolbar.DblFormatRecordCount(recCount, My.Resources.ddblItemCount)
      Dim gc As String = DblDataGridViewToolbar.DblFormatRecordCount(grcount, My.Resources.ddblGroupCount)
      rc = String.Format(My.Resources.ddblRecordCountFmt, rc, gc)
      Dim tc As String
      If totalCount = 1 Then
        tc = My.Resources.ddblSingleRecCount1
      ElseIf totalCount > 1 Then
        tc = String.Format(My.Resources.ddblSingleRecCountN, totalCount)
      Else
        tc = String.Empty
      End If
      If Not String.IsNullOrEmpty(tc) Then
        txt = rc + ", " + tc
      Else
        txt = rc
      End If
    Else
      txt = DblDataGridViewToolbar.DblFormatRecordCount(totalCount)
    End If
    MyBase.DblUpdateRecordCount(txt)
  End Sub

#End Region

#Region "Accès aux données"
  ''' <summary>
  ''' Returns Undefined for an index with no bound record, including one past the last row.
  ''' DblRowIsGroupEnd relies on this.
  ''' </summary>
  Protected Function DblGetRowType(ByVal rowIndex As Integer) As DblDedupRecType
    Dim r As TDataRow = Me.DblGetRecord(rowIndex)
    If r Is Nothing Then Return DblDedupRecType.Undefined
    Return CType(r.Item("rtype"), DblDedupRecType)
  End Function

  Protected Overloads Function DblGetRecord(ByVal row As DataGridViewRow) As TDataRow
    ' Returns Nothing without a file or during rebinding, since the rows may not match the new
    ' view yet.
    If m_file Is Nothing OrElse m_binding Then Return Nothing
    If row Is Nothing Then Return Nothing
    Dim drv As DataRowView = CType(row.DataBoundItem, DataRowView)
    If drv Is Nothing Then Return Nothing
    Return CType(drv.Row, TDataRow)
  End Function

  Protected Overloads Function DblGetRecord(ByVal rowIndex As Integer) As TDataRow
    If m_file Is Nothing OrElse m_binding Then Return Nothing
    If rowIndex < 0 OrElse rowIndex >= dgv.RowCount Then Return Nothing
    Return DblGetRecord(dgv.Rows(rowIndex))
  End Function
#End Region

#Region "Gestion de l'affichage"
  Protected Overridable Sub DblHandleCellPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs)
    Dim state As TCheckboxBitmap.StateBitmaps, c As DataGridViewColumn
    Dim bc1 As Bitmap = Nothing, bc2 As Bitmap = Nothing
    Dim indent As Integer, gu As Graphics
    Dim cb As Boolean = True
    If m_file Is Nothing Then Exit Sub
    If m_binding Then Exit Sub
    Dim r As TDataRow = DblGetRecord(e.RowIndex)
    If r Is Nothing Then Exit Sub
    Dim rt As DblDedupRecType = CType(r.Item("rtype"), DblDedupRecType)

    'ID column
    If e.ColumnIndex = m_ridCol.Index Then
      'RId column including checkbox column
      indent = 0
      If Not m_pwrk.CanChangeRowState(r) Then
        bc1 = Nothing
      Else
        ' Rows whose rstate is Retenu show as checked. The hovered row shows Pressed while the
        ' left button is held and Hot otherwise.
        If r.GetInteger("rstate") = DblDedupRecState.Retenu Then
          state = m_chkBmp.Checked
        Else
          state = m_chkBmp.Unchecked
        End If
        If m_valCurrentRow <> e.RowIndex Then
          bc1 = state.Normal
        Else
          If (Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) <> 0 Then
            bc1 = state.Pressed
          Else
            bc1 = state.Hot
          End If
        End If
      End If
      If bc1 IsNot Nothing OrElse bc2 IsNot Nothing Then
        DblPaintCellIcons(e, indent, bc1, bc2)
        cb = False 'do not paint selection background
      End If
    End If

    ' Dessiner la bordure de droite de l'entrée
    '
    c = Me.m_ridCol
    ' When no icon was drawn, the cell is painted fully here first so the line is not drawn over
    ' by the default painting. The line sits 2 pixels inside the cell's right edge.
    If Not Me.m_ridRightBorderPen Is Nothing AndAlso c.Index = e.ColumnIndex Then
      If cb Then
        e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
        e.Handled = True
      End If
      gu = e.Graphics
      gu.DrawLine(Me.m_ridRightBorderPen, _
      e.CellBounds.Right - 2, e.CellBounds.Y, e.CellBounds.Right - 2, e.CellBounds.Bottom - 1)
    End If
  End Sub

  ''' <summary>
  ''' Paints the whole cell, then draws up to two icons. They start indent + 3 pixels from the left,
  ''' sit 3 pixels apart and are centred vertically inside the padding. Example: height 22 with
  ''' vertical padding 4 leaves 18, so a 13-pixel icon goes (18 - 13) \ 2 = 2 pixels below the top
  ''' padding.
  ''' </summary>
  Protected Sub DblPaintCellIcons(ByVal e As DataGridViewCellPaintingEventArgs, ByVal indent As Integer, ByVal i1 As Bitmap, ByVal i2 As Bitmap)
    e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
    Dim rs As Rectangle = e.CellBounds
    rs.X += (indent + 3)
    rs.Y += e.CellStyle.Padding.Top
    rs.Height -= e.CellStyle.Padding.Vertical
    Dim r As Rectangle = rs
    If Not i1 Is Nothing Then
      r.Y = rs.Y + ((r.Height - i1.Height) \ 2)
      e.Graphics.DrawImage(i1, r.X, r.Y)
      r.X += i1.Width + 3
    End If
    If Not i2 Is Nothing Then
      r.Y = rs.Y + ((r.Height - i2.Height) \ 2)
      e.Graphics.DrawImage(i2, r.X, r.Y)
    End If
    e.Handled = True
  End Sub

  ''' <summary>
  ''' Styles are layered: group or alternate-group first, then the reference-row style, then the
  ''' reference-row id style, each over the previous one.
  ''' </summary>
  Protected Overridable Sub DblSetCellStyle(ByVal e As DataGridViewCellFormattingEventArgs, ByVal refRow As Boolean, ByVal id As Boolean)
    Dim s As prisarex.ui.DblTheme.Style
    If DblRowIsInAlternateGroup(e.RowIndex) Then
      s = Me.m_stlAltGroup
    Else
      s = Me.m_stlGroup
    End If
    prisarex.ui.DblDataGridViewStyle.SetCellStyle(e.CellStyle, s)
    If refRow Then
      prisarex.ui.DblDataGridViewStyle.SetCellStyle(e.CellStyle, m_stlRefRow)
      If id Then
        prisarex.ui.DblDataGridViewStyle.SetCellStyle(e.CellStyle, m_stlRefRowId)
      End If
    End If
  End Sub

  ''' <summary>
  ''' The rectangle is relative to the cell, matching the cell-relative e.Location in
  ''' DblHandleCellMouseMove. Its size comes from the Checked.Normal bitmap for every state.
  ''' </summary>
  Protected Function DblGetRowCheckboxBounds(ByVal rowIndex As Integer) As Rectangle
    If rowIndex < 0 Then Return Rectangle.Empty
    Dim r As Rectangle = dgv.GetCellDisplayRectangle(m_ridCol.Index, rowIndex, True)
    r.X = 3
    Dim b As Bitmap = m_chkBmp.Checked.Normal
    r.Y = (r.Height - b.Height) \ 2
    r.Width = b.Width
    r.Height = b.Height
    Return r
  End Function
#End Region

#Region "Réactions"
  ''' <summary>
  ''' Subclasses must override this and DblCreateView. Settings, filtering and refresh all call them
  ''' and otherwise throw.
  ''' </summary>
  Protected Overridable ReadOnly Property DblSettingsKeyPrefix() As String
    Get
      Throw New NotImplementedException
    End Get
  End Property

  Protected Overridable Function DblCreateView(ByVal flt As DblDedupFilter) As DataView
    Throw New NotImplementedException
  End Function

  ''' <summary>
  ''' A row ends a group, and so gets a bottom border, when it is not a group row and the next row
  ''' has a different type. The last row qualifies because the row after it reads as Undefined.
  ''' Whole-file modes draw no group borders.
  ''' </summary>
  Protected Overridable Function DblRowIsGroupEnd(ByVal rowIndex As Integer) As Boolean
    Dim rt As DblDedupRecType
    rt = DblGetRowType(rowIndex)
    Select Case m_filter
      Case DblDedupRecFilter.FichierDdbl, DblDedupRecFilter.FichierDoublons : Return False
    End Select
    If rt = DblDedupRecType.Groupe OrElse rt = DblGetRowType(rowIndex + 1) Then Return False
    Return True
  End Function

  ''' <summary>
  ''' In whole-file modes, even row indices alternate. Otherwise rows with an odd _seq use the
  ''' alternate style, so rows sharing a _seq value are shaded alike.
  ''' </summary>
  Protected Overridable Function DblRowIsInAlternateGroup(ByVal rowIndex As Integer) As Boolean
    Dim r As TDataRow
    Select Case m_filter
      Case DblDedupRecFilter.FichierDoublons, DblDedupRecFilter.FichierDdbl
        Return 0 = rowIndex Mod 2
      Case Else
        r = DblGetRecord(rowIndex)
        If r Is Nothing Then Return False
        Return 1 = r.GetInteger("_seq") Mod 2
    End Select
  End Function

  Protected Overridable Sub DblHandleCellFormattting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs)

  End Sub

  Protected Overridable Sub DblShowContextMenu()
  End Sub

  Protected Overridable Sub DblUpdateCommands()

  End Sub

  Protected Overridable Sub DblEditRecord(ByVal pfile As DblDatafile, ByVal r As TDataRow)
    Try
      ' One dialog is created on first use and reused for later edits.
      If m_editDlg Is Nothing Then m_editDlg = New DblRecordEditDlg()
      Dim m As String = String.Format(My.Resources.cor_editRecordTitle, TString.FormatDataRecord(m_file.FormatString, r))
      ' A record of the reference file shows in a row of this file: its id there is id_ref.
      m_editDlg.DblRecordIdColumn = If(pfile Is m_file, "id", "id_ref")
      ' Only a confirmed edit accepts the row's changes and repaints. Any exception is logged and
      ' not rethrown.
      If m_editDlg.DblShowEditDlg(Me.ParentForm, pfile, r, m) Then
        r.AcceptChanges()
        Me.Refresh()
      End If
    Catch ex As Exception
      TLog.LogWrite(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Any move outside the checkbox area, including over headers, clears the hover row.
  ''' </summary>
  Protected Sub DblHandleCellMouseMove(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
    If e.RowIndex >= 0 AndAlso e.ColumnIndex = m_ridCol.Index Then
      Dim r As Rectangle = DblGetRowCheckboxBounds(e.RowIndex)
      If r.Contains(e.Location) Then
        DblSetMouseCheckboxRow(e.RowIndex)
        Exit Sub
      End If
    End If
    DblSetMouseCheckboxRow(-1)
  End Sub

  ''' <summary>
  ''' Only the old and new record cells are invalidated, and only when the hover row actually
  ''' changes.
  ''' </summary>
  Protected Sub DblSetMouseCheckboxRow(ByVal i As Integer)
    If m_valCurrentRow <> i Then
      Dim oldRowIndex As Integer = m_valCurrentRow
      m_valCurrentRow = i
      If oldRowIndex >= 0 Then
        dgv.InvalidateCell(m_ridCol.Index, oldRowIndex)
      End If
      If i >= 0 Then
        dgv.InvalidateCell(m_ridCol.Index, i)
      End If
    End If
  End Sub

  Protected Sub DblToggleRowState(ByVal r As System.Windows.Forms.DataGridViewRow, ByVal rs As System.Nullable(Of DblDedupRecState))
    Dim rcd As TDataRow = DblGetRecord(r)
    trig.windows.TCurrentCursor.SetWait()
    Try
      ' An explicit state is applied only when it differs from the current rstate. Otherwise, or
      ' with no state given, the worker's own toggle is used.
      If rs.HasValue AndAlso rs.Value <> rcd.GetInteger("rstate") Then
        m_pwrk.ChangeRowState(rcd, rs.Value)
      Else
        m_pwrk.ChangeRowState(rcd)
      End If
      DblUpdateCommands()
      dgv.Invalidate()
    Finally
      trig.windows.TCurrentCursor.SetDefault()
    End Try
  End Sub

  Protected Sub DblToggleRowState(ByVal r As System.Windows.Forms.DataGridViewRow)
    DblToggleRowState(r, Nothing)
  End Sub

  Protected Sub DblChangeMultipleRows(ByVal re As System.Collections.ICollection, ByVal rs As System.Nullable(Of DblDedupRecState))
    Dim rcd As TDataRow
    ' Rows the worker won't let change are dropped first. If none remain, nothing happens and the
    ' cursor is not changed.
    If re Is Nothing OrElse re.Count = 0 Then Exit Sub
    Dim rows As New Generic.List(Of TDataRow)
    For Each r As DataGridViewRow In re
      rcd = CType(CType(r.DataBoundItem, DataRowView).Row, TDataRow)
      If m_pwrk.CanChangeRowState(rcd) Then rows.Add(rcd)
    Next
    If rows.Count = 0 Then Return
    trig.windows.TCurrentCursor.SetWait()
    Try
      ' A single row goes through the per-row call; several rows are changed in one call to the
      ' worker.
      If rows.Count = 1 Then
        If rs IsNot Nothing Then
          m_pwrk.ChangeRowState(rows(0), rs.Value)
        Else
          m_pwrk.ChangeRowState(rows(0))
        End If
      Else
        If rs IsNot Nothing Then
          m_pwrk.ChangeMultipleRowsState(rows, rs.Value, True)
        Else
          m_pwrk.ChangeMultipleRowsState(rows, Nothing, True)
        End If
      End If
      DblUpdateCommands()
      dgv.Invalidate()
    Finally
      trig.windows.TCurrentCursor.SetDefault()
    End Try
  End Sub

  Private Sub DblHandleKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
    ' The space bar toggles every selected row.
    If e.KeyChar = " "c Then
      DblChangeMultipleRows(Me.dgv.SelectedRows, Nothing)
    End If
  End Sub

  Protected Sub DblChangeSelectedRowsState(ByVal rs As DblDedupRecState)
    DblChangeMultipleRows(Me.dgv.SelectedRows, rs)
  End Sub

  Private Sub DblHandleFilterClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs)
    Dim mi As ToolStripMenuItem = CType(e.ClickedItem, ToolStripMenuItem)
    mi.Checked = Not mi.Checked
    DblActualiser(False)
  End Sub

  ''' <summary>
  ''' Refreshes the icon and m_filter first, since the record count and group drawing use m_filter.
  ''' </summary>
  Private Sub DblHandlerFilterChange(ByVal sender As Object, ByVal e As System.EventArgs)
    DblUpdateFilter()
    DblActualiser(False)
  End Sub

  Private Sub sortorder_TValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles sortOrder.SelectedIndexChanged
    DblActualiser(False)
  End Sub

  Private Sub DblHandleRowPostPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPostPaintEventArgs)
    If m_file Is Nothing Then Exit Sub
    If m_binding Then Exit Sub
    If Me.DblRowIsGroupEnd(e.RowIndex) AndAlso Not Me.m_ridBottomBorderPen Is Nothing Then
      Dim r As Rectangle = e.RowBounds
      ' The line spans the visible columns minus the horizontal scroll offset, from the row header
      ' edge, inset 3 pixels at each end and drawn on the row's last pixel line.
      r = New Rectangle(dgv.RowHeadersWidth, r.Top, dgv.Columns.GetColumnsWidth(DataGridViewElementStates.Visible) - dgv.HorizontalScrollingOffset + 1, r.Height)
      r.X += 3
      r.Width -= 6
      Dim y As Integer = r.Bottom - 1
      e.Graphics.DrawLine(Me.m_ridBottomBorderPen, r.X, y, r.Right, y)
    End If
  End Sub

  Protected Overridable Sub DblHandleCellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs)
    Dim sr As Boolean
    ' A right-click on an unselected row selects it, clearing other rows unless Shift or Control
    ' is held. m_selecting keeps DblHandleSelectionChanged from updating commands meanwhile, and
    ' commands are updated once afterwards.
    If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 AndAlso e.Button = System.Windows.Forms.MouseButtons.Right Then
      m_selecting = True
      Dim r As DataGridViewRow
      Try
        r = dgv.Rows(e.RowIndex)
        If Not r.Selected Then
          If 0 = (Control.ModifierKeys And (Keys.Shift Or Keys.Control)) Then
            dgv.ClearSelection()
          End If
          r.Selected = True
          sr = True
        End If
      Finally
        m_selecting = False
      End Try
      If sr Then DblUpdateCommands()
      DblShowContextMenu()
    End If
    ' The hover row is refreshed first, so a left click toggles only when the pointer is over a
    ' row's checkbox.
    DblHandleCellMouseMove(sender, e)
    If e.Button <> System.Windows.Forms.MouseButtons.Left Then
      Exit Sub
    End If
    If m_valCurrentRow >= 0 Then
      ' The first click of a double-click has already toggled the row. The double-click then asks
      ' for Undefined, which is applied if it differs from the current state.
      If e.Clicks > 1 Then
        DblToggleRowState(dgv.Rows(m_valCurrentRow), DblDedupRecState.Undefined)
      Else
        DblToggleRowState(dgv.Rows(m_valCurrentRow))
      End If
    End If
  End Sub

  Protected Overridable Sub DblHandleSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Skipped before initialisation, during a right-click selection and during rebinding.
    If Not m_init Then Exit Sub
    If m_selecting Then Exit Sub
    If m_binding Then Exit Sub
    DblUpdateCommands()
  End Sub

#End Region

  Public Event DblDataChanged(ByVal sender As Object, ByVal e As EventArgs)
  Public Event DblDataChangesCancelled(ByVal sender As Object, ByVal e As EventArgs)
  Public Event DblDataChangesSaved(ByVal sender As Object, ByVal e As EventArgs)

  Protected Overridable Sub OnDataChanged(ByVal e As EventArgs)
    RaiseEvent DblDataChanged(Me, e)
  End Sub

  Protected Overridable Sub OnDblDataChangesSaved(ByVal e As System.EventArgs)
    RaiseEvent DblDataChangesSaved(Me, e)
  End Sub

  Protected Overridable Sub OnDblDataChangesCancelled(ByVal e As System.EventArgs)
    RaiseEvent DblDataChangesCancelled(Me, e)
  End Sub
End Class

' Shows deduplication records from a DblDatafile and turns the user's row selection into grouping
' commands carried out by a DblDedouPointageWorker. DblInitialiser creates the worker, which then
' supplies the grid's views, performs ungroup, group, set-reference and undo operations, and
' raises DataChanged. DblUpdateCommands snapshots the selected rows into m_cxrows and, from counts
' by record type and state, decides which toolbar buttons and context menu items apply. Every
' command handler works on that snapshot, so DblUpdateCommands must run after the selection
' changes and again after each operation. Handlers set m_binding only around the worker call, then
' invalidate, recount and recompute commands.
Imports trig
Imports trig.windows
Imports prisarex.DblDatafile

Public Class DblDedouGrid

  Const SettingsKeyPrefix As String = "ddbl"

  Private WithEvents m_ddbl As DblDedouPointageWorker

  'Initialiser le control une fois la source de données connue
  Public Overloads Sub DblInitialiser(ByVal file As DblDatafile)

    MyBase.DblInitialiser(file, Nothing)

    m_ddbl = New DblDedouPointageWorker(file)
    ' The same worker instance is stored in the base field, so base-class code and this class act
    ' on one shared worker.
    m_pwrk = m_ddbl

    ' Data events are switched on last, once the worker is fully set up, so DataChanged reaches
    ' m_ddbl_DataRowChanged.
    m_ddbl.EnableDataEvents(True)
  End Sub

  'DblDedupGrid overrides
  '---------------------------------------------------------------------------
  Private m_commandsEnabled As Boolean = False
  Private m_cmdGroupCommandsSep As ToolStripSeparator
  Private WithEvents m_cmdGroup As ToolStripButton
  Private WithEvents m_cmdUngroup As ToolStripButton
  Private WithEvents m_cmdSetReference As ToolStripButton
  Private m_cmdUndoSep As ToolStripSeparator
  Private WithEvents m_cmdUndo As ToolStripButton

  ''' <summary>
  ''' Toolbar order is separator, Ungroup, SetReference, Group, separator, Undo. Button texts are
  ''' copied from the matching menu items so both show the same wording.
  ''' </summary>
  Protected Overrides Sub DblSetupToolbar()
    MyBase.DblSetupToolbar()

    With DblToolbar.Items
      m_cmdGroupCommandsSep = New ToolStripSeparator
      .Add(m_cmdGroupCommandsSep)

      '-----------------------------------------------

      m_cmdUngroup = New ToolStripButton
      m_cmdUngroup.DisplayStyle = ToolStripItemDisplayStyle.Text
      m_cmdUngroup.Text = mnuRemoveFromGroup.Text
      .Add(m_cmdUngroup)

      '-----------------------------------------------
      m_cmdSetReference = New ToolStripButton
      m_cmdSetReference.DisplayStyle = ToolStripItemDisplayStyle.Text
      m_cmdSetReference.Text = mnuSetRef.Text
      .Add(m_cmdSetReference)

      '-----------------------------------------------
      m_cmdGroup = New ToolStripButton
      m_cmdGroup.DisplayStyle = ToolStripItemDisplayStyle.Text
      m_cmdGroup.Text = My.Resources.cmdRéunir
      .Add(m_cmdGroup)

      '-----------------------------------------------

      m_cmdUndoSep = New ToolStripSeparator
      .Add(m_cmdUndoSep)

      m_cmdUndo = New ToolStripButton
      m_cmdUndo.DisplayStyle = ToolStripItemDisplayStyle.Image
      m_cmdUndo.Image = New Icon(My.Resources.undo, 16, 16).ToBitmap
      .Add(m_cmdUndo)

    End With

    'cacher les controles de commande
    '----------------------------------------------------------------------
    m_cmdGroupCommandsSep.Visible = False
    m_cmdUngroup.Visible = False
    m_cmdSetReference.Visible = False
    m_cmdGroup.Visible = False
    m_cmdUndoSep.Visible = False
    m_cmdUndo.Visible = False
  End Sub

  Protected Overrides ReadOnly Property DblSettingsKeyPrefix() As String
    Get
      Return SettingsKeyPrefix
    End Get
  End Property

  Protected Overrides Function DblCreateView(ByVal flt As DblDedupFilter) As System.Data.DataView
    Return m_ddbl.CreateView(flt, False)
  End Function

  ''' <summary>
  ''' Under the two file filters, alternation follows row parity: rows 0, 2 and 4 are alternate and
  ''' 1, 3 are not. Otherwise it comes from the record's "_alt" column, and a row with no record
  ''' counts as not alternate.
  ''' </summary>
  Protected Overrides Function DblRowIsInAlternateGroup(ByVal rowIndex As Integer) As Boolean

    Select Case m_filter
      Case DblDedupRecFilter.FichierDoublons, DblDedupRecFilter.FichierDdbl
        Return (rowIndex Mod 2) = 0
    End Select

    Dim rec As TDataRow
    rec = DblGetRecord(rowIndex)
    If rec Is Nothing Then Return False
    Return rec.GetBoolean("_alt")
  End Function

  Protected Overrides Sub DblHandleCellFormattting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs)
    Dim rec As TDataRow
    Dim formatstring As String
    Dim cellPadding As New Padding
    Dim rowindex As Integer = e.RowIndex

    rec = DblGetRecord(rowindex)
    If rec Is Nothing Then Exit Sub

    '----------------------------------
    Dim rtype As DblDedupRecType = rec("rtype")

    ' Only the rid column gets custom text. Its format string depends on rtype, and an unknown
    ' rtype uses the header format.
    If e.ColumnIndex = m_ridCol.Index Then

      '----------------------------------
      Select Case rtype
        Case DblDedupRecType.Group : formatstring = m_ridHeaderFormatString
        Case DblDedupRecType.DataRec : formatstring = m_ridItemFormatString
        Case Else
          'rtype = 0 -> item inconnu
          formatstring = m_ridHeaderFormatString
          cellPadding.Left = 0
      End Select

      ' Left padding leaves room for the check bitmap. With a 16-pixel-wide bitmap the padding is
      ' 16 + 6 = 22, so it is never empty for this column.
      cellPadding.Left += m_chkBmp.Checked.Normal.Width + 6
      e.Value = TString.FormatDataRecord(formatstring, rec)
      e.FormattingApplied = True
    End If

    'apply padding if any
    '----------------------------------
    If cellPadding <> Padding.Empty Then e.CellStyle.Padding = cellPadding

    MyBase.DblSetCellStyle(e, rtype = DblDedupRecType.Group, e.ColumnIndex = m_ridCol.Index)
  End Sub

  Protected Overrides Sub DblUpdateCommands()
    'grid-based commands
    '------------------------------------------
    Dim rec As TDataRow = Nothing
    Dim rowrec As TDataRow
    Dim state As DblDedupRecState
    Dim nullablestate As New Nullable(Of DblDedupRecState)
    Dim stateMixed As Boolean = False
    Dim rowRetained As New Dictionary(Of Integer, DBNull)
    Dim rtype As DblDedupRecType
    Dim id_ref As Integer

    Dim count_Ddbl As Integer = 0
    Dim count_Doublon As Integer = 0
    Dim count_Ref As Integer = 0

    ' m_cxrows is rebuilt from the current selection; every handler below acts on this snapshot
    ' rather than re-reading the grid.
    m_cxrows.Clear()
    For Each row As DataGridViewRow In dgv.SelectedRows
      m_cxrows.Add(row)
      rowrec = DblGetRecord(row)

      rtype = rowrec("rtype")
      id_ref = rowrec.GetInteger("id_ref")

      ' Ddbl rows and Group rows are counted separately, and the first Group row is kept in rec.
      ' Every other type counts as a doublon, and its id_ref goes into rowRetained, a dictionary
      ' used only as a set of keys.
      If rtype = DblDedupRecType.Ddbl Then
        count_Ddbl += 1
      ElseIf rtype = DblDedupRecType.Group Then
        count_Ref += 1
        If rec Is Nothing Then rec = rowrec
      Else
        count_Doublon += 1
        rowRetained(id_ref) = DBNull.Value
      End If

      ' nullablestate holds the rstate shared by all selected rows. When two states differ it
      ' becomes Nothing, and stateMixed stops it from being set again. For Retained, Retained,
      ' Deleted it ends as Nothing.
      state = rowrec.GetInteger("rstate")
      If Not stateMixed AndAlso Not nullablestate.HasValue Then nullablestate = state
      If nullablestate.HasValue AndAlso nullablestate.Value <> state Then
        nullablestate = Nothing
        stateMixed = True
      End If
    Next

    Dim cmdUngroup As Boolean = False 'dégrouper
    Dim cmdGroupAsNew As Boolean = False 'réunir dans un nouveau groupe
    Dim cmdGroupAsExisting As Boolean = False 'réunir dans un groupe existant
    Dim cmdSetRef As Boolean = False 'définir comme référence
    Dim menuDevDetails As Boolean = False

    ' Under the FichierDdbl and FichierDoublons filters no grouping command is ever offered.
    If m_filter <> DblDedupRecFilter.FichierDdbl AndAlso m_filter <> DblDedupRecFilter.FichierDoublons Then

      If count_Ref > 0 OrElse count_Doublon > 0 Then cmdUngroup = True

      'demande de regroupement
      'on ne peut avoir qu'un seul groupe actif (count_ref)
      'on peut donc en ajouter d'autres s'il n'y en a aucuns
      If count_Ddbl + count_Doublon > 1 AndAlso count_Ref = 0 Then
        cmdGroupAsNew = True
      ElseIf count_Ddbl + count_Doublon > 0 AndAlso count_Ref = 1 AndAlso rec IsNot Nothing Then
        'on peut grouper avec un groupe existant si les gros croix ne sont pas
        'barrées et que le rec est un groupe (ref) et pas un élément (qui n'est pas groupé)
        If Not rowRetained.ContainsKey(rec.GetInteger("id")) Then cmdGroupAsExisting = True
      End If

      ' Set reference requires exactly one doublon and no group or Ddbl rows in the selection.
      If count_Ref + count_Ddbl = 0 Then
        If count_Doublon = 1 Then
          cmdSetRef = True
        End If
      End If

      'détails du facteur de similarité
      If m_file.Projet.Ctrl.DevMode Then

        ' Score details compare exactly two rows and appear only in developer mode.
        menuDevDetails = (m_cxrows.Count = 2)

      End If
    End If

    Dim anyDevMenu As Boolean

    ' If any command applies, each item gets its own state; otherwise everything is disabled or
    ' hidden and the context menu is suppressed.
    If cmdUngroup OrElse cmdGroupAsNew OrElse cmdGroupAsExisting OrElse cmdSetRef _
    OrElse menuDevDetails Then

      m_cmdUngroup.Enabled = cmdUngroup
      mnuRemoveFromGroup.Visible = cmdUngroup

      m_cmdSetReference.Enabled = cmdSetRef
      mnuSetRef.Visible = cmdSetRef

      m_cmdGroup.Enabled = cmdGroupAsNew OrElse cmdGroupAsExisting
      mnuGroupAsNew.Visible = cmdGroupAsNew

      ' The single Group button takes the text of whichever grouping menu item applies, including
      ' the target group's header text.
      If cmdGroupAsExisting Then
        mnuGroupAsExisting.Text = String.Format( _
          My.Resources.ddbl_pnt_cxm_GroupAsExisting, _
          TString.FormatDataRecord(m_ridHeaderFormatString, rec))
        mnuGroupAsExisting.Visible = True
        m_cmdGroup.Text = mnuGroupAsExisting.Text
      Else
        mnuGroupAsExisting.Visible = False
        m_cmdGroup.Text = mnuGroupAsNew.Text
      End If

      ' This flag decides which handler m_cmdGroup_Click calls.
      m_cmdGroupAsNew = cmdGroupAsNew AndAlso Not cmdGroupAsExisting

      ' The developer separator appears only when the details item sits next to at least one other
      ' command.
      anyDevMenu = menuDevDetails AndAlso (cmdUngroup OrElse cmdGroupAsNew OrElse cmdGroupAsExisting _
      OrElse cmdSetRef)
      mnuDevSep.Visible = anyDevMenu
      mnuDevScoreDetails.Visible = menuDevDetails

      m_commandsEnabled = True
      mnuGroupCmdSep.Visible = True
    Else
      m_cmdUngroup.Enabled = False
      mnuRemoveFromGroup.Visible = False
      m_cmdSetReference.Enabled = False
      mnuSetRef.Visible = False
      m_cmdGroup.Enabled = False
      mnuGroupAsExisting.Visible = False
      mnuGroupAsNew.Visible = False
      mnuDevSep.Visible = False
      mnuDevScoreDetails.Visible = False

      m_commandsEnabled = False
      mnuGroupCmdSep.Visible = False
    End If

    ' Retain and Delete appear for any non-empty selection and are checked only when every
    ' selected row shares one state. A selection alone is enough to allow the context menu.
    Dim anyrows As Boolean = m_cxrows.Count > 0
    mnuRetain.Visible = anyrows
    mnuDelete.Visible = anyrows
    If nullablestate.HasValue Then
      mnuRetain.Checked = nullablestate.Value <> DblDedupRecState.Deleted
      mnuDelete.Checked = nullablestate.Value = DblDedupRecState.Deleted
    Else
      mnuRetain.Checked = False
      mnuDelete.Checked = False
    End If
    If anyrows Then m_commandsEnabled = True

    ' Undo availability and its tooltip both come from the worker's LastChange.
    Dim lastChange As DblDedouChange
    lastChange = m_ddbl.LastChange
    If lastChange IsNot Nothing Then
      m_cmdUndo.ToolTipText = String.Format(My.Resources.ddbl_pnt_undo, lastChange.Description)
      m_cmdUndo.Enabled = True
    Else
      m_cmdUndo.ToolTipText = String.Empty
      m_cmdUndo.Enabled = False
    End If
  End Sub

  ''' <summary>
  ''' The menu opens at the mouse position converted to grid coordinates, and only when
  ''' DblUpdateCommands found something to offer.
  ''' </summary>
  Protected Overrides Sub DblShowContextMenu()
    If m_commandsEnabled Then
      cxmenu.Show(dgv, dgv.PointToClient(Control.MousePosition))
    End If
  End Sub

  Private m_cmdGroupAsNew As Boolean = False
  Private m_cxrows As New List(Of DataGridViewRow)
  ''' <summary>
  ''' Handles both the menu item and the toolbar button. Every snapshot row is passed, including
  ''' group rows, and m_binding is reset in Finally even if Ungroup throws.
  ''' </summary>
  Private Sub HandleRemoveFromGroup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveFromGroup.Click, m_cmdUngroup.Click
    Dim recs As New List(Of TDataRow)

    TCurrentCursor.SetWait()
    For Each row As DataGridViewRow In m_cxrows
      recs.Add(DblGetRecord(row))
    Next

    m_binding = True
    Try
      m_ddbl.Ungroup(recs)
    Finally
      m_binding = False
    End Try

    dgv.Invalidate()
    DblUpdateRecordCount()
    DblUpdateCommands()
    TCurrentCursor.SetDefault()

  End Sub

  Private Sub HandleGroup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGroupAsNew.Click

    Dim recs As New List(Of TDataRow)
    TCurrentCursor.SetWait()
    For Each row As DataGridViewRow In m_cxrows
      recs.Add(DblGetRecord(row))
    Next

    m_binding = True
    Try
      m_ddbl.Group(recs)
    Finally
      m_binding = False
    End Try

    dgv.Invalidate()
    DblUpdateRecordCount()
    DblUpdateCommands()
    TCurrentCursor.SetDefault()
  End Sub

  ''' <summary>
  ''' The selected Group row becomes the target and all other rows are added to it. Commands are
  ''' enabled here only when exactly one group row is selected.
  ''' </summary>
  Private Sub HandleGroupAsExisting(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGroupAsExisting.Click

    Dim listRec As New List(Of TDataRow)
    Dim groupRec As TDataRow
    Dim rec As TDataRow
    TCurrentCursor.SetWait()
    groupRec = Nothing
    For Each row As DataGridViewRow In m_cxrows
      rec = DblGetRecord(row)
      If rec.GetInteger("rtype") = DblDedupRecType.Group Then
        'le groupe existant
        groupRec = rec
      Else
        'les records à regrouper
        listRec.Add(DblGetRecord(row))
      End If
    Next

    m_binding = True
    Try
      m_ddbl.Group(listRec, groupRec)
    Finally
      m_binding = False
    End Try

    dgv.Invalidate()
    DblUpdateRecordCount()
    DblUpdateCommands()
    TCurrentCursor.SetDefault()

  End Sub

  Private Sub HandleSetRef(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetRef.Click, m_cmdSetReference.Click
    Dim rec As TDataRow
    TCurrentCursor.SetWait()
    ' Only the first snapshot row is used; the command is enabled only when exactly one doublon is
    ' selected.
    rec = DblGetRecord(m_cxrows.Item(0))

    m_binding = True
    Try
      m_ddbl.SetReference(rec)
    Finally
      m_binding = False
    End Try

    dgv.Invalidate()
    DblUpdateRecordCount()
    DblUpdateCommands()
    TCurrentCursor.SetDefault()
  End Sub

  ''' <summary>
  ''' Dispatches to new or existing grouping according to the flag set in DblUpdateCommands.
  ''' </summary>
  Private Sub m_cmdGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cmdGroup.Click
    If m_cmdGroupAsNew Then
      HandleGroup(sender, e)
    Else
      HandleGroupAsExisting(sender, e)
    End If
  End Sub

  Private Sub m_cmdUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cmdUndo.Click
    TCurrentCursor.SetWait()
    ' Binding is suspended during the undo and resumed before DblActualiser(False) rebuilds the
    ' display.
    bindsrc.SuspendBinding()
    Try
      m_ddbl.UndoLastChange()
      bindsrc.ResumeBinding()
      DblActualiser(False)
      DblUpdateRecordCount()
      DblUpdateCommands()
    Finally
      TCurrentCursor.SetDefault()
    End Try
  End Sub

  Private Sub mnuKeep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRetain.Click
    ' Applies the Retained state to every snapshot row through the base class.
    DblChangeMultipleRows(m_cxrows, DblDedupRecState.Retained)
  End Sub

  Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
    DblChangeMultipleRows(m_cxrows, DblDedupRecState.Deleted)
  End Sub

  Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
    Dim rec As TDataRow
    ' With an empty snapshot or a row without a record, nothing is edited; otherwise only the
    ' first row is opened.
    If m_cxrows Is Nothing Then Exit Sub
    If m_cxrows.Count < 1 Then Exit Sub
    rec = DblGetRecord(m_cxrows(0))
    If rec Is Nothing Then Exit Sub
    DblEditRecord(m_file, rec)
  End Sub

  Private Sub mnuDevScoreDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDevScoreDetails.Click
    ' Compares the two snapshot rows in their selection order.
    If m_cxrows.Count <> 2 Then Exit Sub
    Dim rec1, rec2 As TDataRow
    Dim details As String
    rec1 = DblGetRecord(m_cxrows(0))
    rec2 = DblGetRecord(m_cxrows(1))

    details = m_ddbl.GetScoreDetails(rec1, rec2)

    TMessageWDetailsDlg.ShowMessage( _
      mnuDevScoreDetails.Text, MessageBoxIcon.Information, _
      details, True)
  End Sub

  ''' <summary>
  ''' Forwards the worker's DataChanged as this grid's own event, always with empty arguments.
  ''' </summary>
  Private Sub m_ddbl_DataRowChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_ddbl.DataChanged
    OnDataChanged(EventArgs.Empty)
  End Sub

End Class

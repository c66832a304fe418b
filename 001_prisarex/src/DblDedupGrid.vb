' Shows duplicate-check results in a grid where header rows come from the working file and item
' rows from a reference file, and lets the user mark rows keep, delete or pending. DblInitialiser
' must run first: it hands both files to the base grid, creates the pointage worker that builds
' the view and tracks changes, and shares that worker with the base through m_pwrk. Cell
' formatting and the edit command branch on each row's rtype. DblUpdateCommands decides which menu
' entries show and sets m_commandsEnabled, which DblShowContextMenu then reads. Data changes in
' the worker are re-raised as this grid's DataChanged.
Imports trig

Public Class DblDedupGrid
    Inherits DblDedupGridBase

    Const SettingsKeyPrefix As String = "dedup"

    ''' <summary>
    ''' Declared WithEvents so that assigning it in DblInitialiser attaches m_ddp_DataRowChanged to
    ''' its DataChanged event.
    ''' </summary>
    WithEvents m_ddp As DblDedupPointageWorker

    Private m_refile As DblDatafile
    Private m_cmdUndoSep As ToolStripSeparator
    Private WithEvents m_cmdUndo As ToolStripButton

    Private m_stlLight As ui.DblTheme.Style
    ''' <summary>
    ''' Set by DblUpdateCommands to whether any selected row can change state, and used to allow or
    ''' block the context menu.
    ''' </summary>
    Private m_commandsEnabled As Boolean = False

    Public Sub DblInitialiser(ByVal file As DblDatafile, ByVal refile As DblDatafile)

        Dim a As New Dictionary(Of String, prisarex.DblDatafile)
        ' The reference file goes to the base under the key "_ref", alongside the main file.
        a.Add("_ref", refile)
        MyBase.DblInitialiser(file, a)
        m_refile = refile

        m_ddp = New DblDedupPointageWorker(file, refile)
        ' The base grid reaches the worker through m_pwrk, for example CanChangeRowState in
        ' DblUpdateCommands, so both fields hold the same object.
        m_pwrk = m_ddp

        m_ddp.EnableDataEvents(True)

    End Sub

    Protected Overrides Sub DblSetupToolbar()

        MyBase.DblSetupToolbar()

        With Me.DblToolbar.Items

            m_cmdUndoSep = New System.Windows.Forms.ToolStripSeparator
            .Add(m_cmdUndoSep)

            m_cmdUndo = New System.Windows.Forms.ToolStripButton
            m_cmdUndo.DisplayStyle = ToolStripItemDisplayStyle.Image
            m_cmdUndo.Image = New Icon(My.Resources.undo, 16, 16).ToBitmap
            .Add(m_cmdUndo)

        End With

        ' Both items are added hidden, and afterwards this class only toggles the button's Enabled
        ' state.
        m_cmdUndoSep.Visible = False
        m_cmdUndo.Visible = False

    End Sub

    ' Key used to access/up settings
    Protected Overrides ReadOnly Property DblSettingsKeyPrefix() As String
        Get
            Return SettingsKeyPrefix
        End Get
    End Property

    Protected Overrides Function DblCreateView(ByVal flt As DblDedupFilter) As System.Data.DataView
        Return m_ddp.CreateView(flt)
    End Function

    Protected Overrides Sub DblHandleCellFormattting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs)

        Dim fmtstr As String
        Dim rnum As Integer
        Dim xpad As New Padding

        rnum = e.RowIndex

        Dim rs As Integer
        Dim row As TDataRow = DblGetRecord(rnum)
        ' Rows the base cannot resolve are left unformatted, and they get no base styling either.
        If row Is Nothing Then
            Return
        End If
        rs = CInt(row.Item("rtype"))

        If e.ColumnIndex = m_ridCol.Index Then

            ' Rid
            Select Case rs
                Case DblDedupRecType.Header
                    fmtstr = m_ridHeaderFormatString
                Case DblDedupRecType.Item
                    fmtstr = m_ridItemFormatString
                Case Else
                    fmtstr = m_ridHeaderFormatString

                    xpad.Left = 0
            End Select

            ' Every rid cell, whatever its rtype, is indented by the check bitmap width plus 6, so
            ' a 16-pixel bitmap gives a left padding of 22.
            xpad.Left += m_chkBmp.Checked.Normal.Width + 6

            e.Value = TString.FormatDataRecord(fmtstr, row)
            e.FormattingApplied = True

        ElseIf (e.ColumnIndex = m_gridStruct.IdColumn.Index AndAlso rs = DblDedupRecType.Item) Then
            ' For item rows the id column shows the reference record id instead of the row's own
            ' id.
            e.Value = row.GetInteger("id_ref").ToString
            e.FormattingApplied = True
        End If

        ' Only the rid column sets a padding, so every other cell keeps the padding its style
        ' already has.
        If xpad <> Padding.Empty Then
            e.CellStyle.Padding = xpad
        End If

        MyBase.DblSetCellStyle(e, (rs = DblDedupRecType.Header), (e.ColumnIndex = m_ridCol.Index))

        ' Item rows get the theme's light style on top of the base styling.
        If rs = DblDedupRecType.Item Then
            ui.DblDataGridViewStyle.SetCellStyle(e.CellStyle, ui.DblTheme.Current.DataGridViewStyle.Light)
        End If

    End Sub

    Private Sub DblEditCurrentRecord()
        Dim SelectedRows As DataGridViewSelectedRowCollection = dgv.SelectedRows
        Dim row As TDataRow
        Dim file As DblDatafile
        If Not SelectedRows Is Nothing Then
            If SelectedRows.Count = 0 Then
                Return
            End If

            ' Enregistrement en cours
            row = DblGetRecord(SelectedRows(0))

            If row Is Nothing Then
                Return
            End If

            ' Item rows belong to the reference file, so they are edited there, while header and
            ' other rows are edited in the main file.
            If (row.GetInteger("rtype") = DblDedupRecType.Item) Then
                file = m_refile
            Else
                file = m_file
            End If

            MyBase.DblEditRecord(file, row)
        End If

    End Sub

    Protected Overrides Sub DblUpdateCommands()

        ' This runs before the selection checks, so the undo button stays current even when
        ' nothing is selected.
        m_cmdUndo.Enabled = (Not m_ddp.LastChange Is Nothing)

        Dim row As DataGridViewRow

        Dim SelectedRows As DataGridViewSelectedRowCollection = dgv.SelectedRows
        If SelectedRows Is Nothing OrElse SelectedRows.Count = 0 Then
            m_commandsEnabled = False
            Return
        End If

        Dim lrows As Integer = 0
        Dim rstate As DblDedupRecState
        Dim rec As TDataRow
        For Each row In SelectedRows
            rec = DblGetRecord(row)
            ' Only rows the worker allows to change are counted, and one such row among several is
            ' enough to show Keep and Delete.
            If m_pwrk.CanChangeRowState(rec) Then
                lrows += 1
            End If
        Next

        mnuKeep.Visible = (lrows > 0)
        mnuDelete.Visible = (lrows > 0)
        m_commandsEnabled = (lrows > 0)

        If m_commandsEnabled = False Then
            Return
        End If

        ' With several rows selected the check marks cannot reflect a single state, so both are
        ' cleared and editing is disabled.
        If SelectedRows.Count > 1 Then
            mnuEdit.Enabled = False

            mnuKeep.Checked = False
            mnuDelete.Checked = False

        Else
            rec = DblGetRecord(SelectedRows(0))
            rstate = rec.GetInteger("rstate")

            ' Keep is checked for any state except Delete, so a pending row shows as Keep.
            mnuKeep.Checked = Not (rstate = DblDedupRecState.Delete)
            mnuDelete.Checked = (rstate = DblDedupRecState.Delete)
            mnuEdit.Enabled = True
        End If

    End Sub

    Protected Overrides Sub DblShowContextMenu()
        ' This relies on DblUpdateCommands having already run for the current selection.
        If m_commandsEnabled Then
            cxmenu.Show(dgv, dgv.PointToClient(MousePosition))
        End If
    End Sub

#Region "Operations"

    Private Sub mnuDoublon_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        DblChangeSelectedRowsState(DblDedupRecState.Delete)
    End Sub
    Private Sub mnuIndéterminé_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        DblChangeSelectedRowsState(DblDedupRecState.Pending)
    End Sub
    Private Sub mnuNonDoublon_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        DblChangeSelectedRowsState(DblDedupRecState.Keep)
    End Sub
    Private Sub mnuKeep_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuKeep.Click
        DblChangeSelectedRowsState(DblDedupRecState.Keep)
    End Sub

    Private Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        DblChangeSelectedRowsState(DblDedupRecState.Delete)
    End Sub

#End Region

    Private Sub m_cmdUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cmdUndo.Click
        trig.windows.TCurrentCursor.SetWait()
        Try
            ' The grid is refreshed after the undo, and the Finally block restores the cursor even
            ' if the undo or the refresh throws.
            m_ddp.UndoLastChange()
            DblActualiser(False)
        Finally
            trig.windows.TCurrentCursor.SetDefault()
        End Try
    End Sub

    Private Sub mnuEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.Click
        DblEditCurrentRecord()
    End Sub

    Private Sub m_ddp_DataRowChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ddp.DataChanged
        ' Re-raises the worker's change as this grid's own event, with empty arguments.
        OnDataChanged(System.EventArgs.Empty)
    End Sub
End Class

Namespace trig.windows
''' <summary>
''' DataGridView with a clipboard context menu (Copier/Coller), paste of tab-separated text from the
''' current cell, column auto-width, and the TDataGridViewKeyPressed event, raised for each command
''' key before the grid or its editing control handles it.
''' </summary>
Public Class TDataGridViewCtl
    Inherits System.Windows.Forms.DataGridView

    Private m_HandleClipboardContextMenu As Boolean = True
    Private m_AllowPaste As Boolean = False
    Private WithEvents m_cxm As ContextMenuStrip
    Private WithEvents m_mnuCopy As ToolStripMenuItem
    Private WithEvents m_mnuPaste As ToolStripMenuItem

    Public Event TDataGridViewKeyPressed(ByVal sender As Object, ByVal e As KeyEventArgs)

    ''' <summary>
    ''' When True, a right click on a cell shows the grid's own Copier/Coller menu. Views with a
    ''' menu of their own set it False.
    ''' </summary>
    <System.ComponentModel.Category("TRIG")> _
    <System.ComponentModel.DefaultValue(True)> _
    Public Property THandleClipboardContextMenu() As Boolean
        Get
            Return m_HandleClipboardContextMenu
        End Get
        Set(ByVal value As Boolean)
            m_HandleClipboardContextMenu = value
        End Set
    End Property

    ''' <summary>
    ''' Enables TPaste, Ctrl+V and the Coller menu item.
    ''' </summary>
    <System.ComponentModel.Category("TRIG")> _
    <System.ComponentModel.DefaultValue(False)> _
    Public Property TAllowPaste() As Boolean
        Get
            Return m_AllowPaste
        End Get
        Set(ByVal value As Boolean)
            m_AllowPaste = value
        End Set
    End Property

    ''' <summary>
    ''' Sizes every column to the content of the displayed cells.
    ''' </summary>
    Public Sub TAutoSetWidth()
        Me.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
    End Sub

    Public Sub TCopy()
        TDataGridViewHelper.CopySelectionToClipboard(Me)
    End Sub

    ''' <summary>
    ''' Pastes the clipboard text (lines of tab-separated values) from the current cell to the right
    ''' and downwards, over the visible columns in display order. Existing rows only; read-only
    ''' cells are skipped.
    ''' </summary>
    Public Sub TPaste()
        If Not m_AllowPaste OrElse Me.ReadOnly OrElse Me.CurrentCell Is Nothing Then Return
        Dim s As String = Clipboard.GetText()
        If Len(s) = 0 Then Return
        Dim lines() As String = s.Replace(ControlChars.CrLf, ControlChars.Lf).TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)

        Dim first As Integer = Me.Columns(Me.CurrentCell.ColumnIndex).DisplayIndex
        Dim cols As New List(Of DataGridViewColumn)
        For Each c As DataGridViewColumn In Me.Columns
            If c.Visible AndAlso c.DisplayIndex >= first Then cols.Add(c)
        Next
        cols.Sort(Function(x, y) x.DisplayIndex.CompareTo(y.DisplayIndex))

        Me.EndEdit()
        Dim rowIndex As Integer = Me.CurrentCell.RowIndex
        For Each line As String In lines
            If rowIndex >= Me.Rows.Count OrElse Me.Rows(rowIndex).IsNewRow Then Exit For
            Dim vals() As String = line.Split(ControlChars.Tab)
            For i As Integer = 0 To Math.Min(vals.Length, cols.Count) - 1
                Dim cell As DataGridViewCell = Me.Rows(rowIndex).Cells(cols(i).Index)
                If Not cell.ReadOnly Then cell.Value = vals(i)
            Next
            rowIndex += 1
        Next
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        Dim e As New KeyEventArgs(keyData)
        RaiseEvent TDataGridViewKeyPressed(Me, e)
        If e.Handled Then Return True
        ' In edit mode Ctrl+V stays with the editing control.
        If keyData = (Keys.Control Or Keys.V) AndAlso m_AllowPaste AndAlso Not Me.IsCurrentCellInEditMode Then
            Me.TPaste()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Mono's grid, when a reset of its list (a new filter, a new source) leaves fewer rows than
    ''' the current cell's row, still leaves that cell, which no longer exists.
    ''' </summary>
    Protected Overrides Sub OnCellLeave(ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex >= Me.Rows.Count Then Return
        MyBase.OnCellLeave(e)
    End Sub

    Protected Overrides Sub OnCellMouseClick(ByVal e As DataGridViewCellMouseEventArgs)
        MyBase.OnCellMouseClick(e)
        If Not m_HandleClipboardContextMenu OrElse e.Button <> MouseButtons.Right Then Return
        If m_cxm Is Nothing Then
            m_cxm = New ContextMenuStrip
            m_mnuCopy = New ToolStripMenuItem("Copier")
            m_mnuCopy.ShortcutKeyDisplayString = "Ctrl+C"
            m_mnuPaste = New ToolStripMenuItem("Coller")
            m_mnuPaste.ShortcutKeyDisplayString = "Ctrl+V"
            m_cxm.Items.AddRange(New ToolStripItem() {m_mnuCopy, m_mnuPaste})
        End If
        m_mnuPaste.Enabled = m_AllowPaste AndAlso Not Me.ReadOnly
        m_cxm.Show(Me, Me.PointToClient(Control.MousePosition))
    End Sub

    Private Sub m_mnuCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_mnuCopy.Click
        Me.TCopy()
    End Sub

    Private Sub m_mnuPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_mnuPaste.Click
        Me.TPaste()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso m_cxm IsNot Nothing Then
            m_cxm.Dispose()
            m_cxm = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace

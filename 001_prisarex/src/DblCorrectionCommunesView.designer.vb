<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblCorrectionCommunesView
    Inherits prisarex.ui.DblView

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Forms
    'Elle peut être modifiée à l'aide du Concepteur Windows Forms.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Forms
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Forms
    'Elle peut être modifiée à l'aide du Concepteur Windows Forms.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DblCorrectionCommunesView))
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.dgvFile = New prisarex.ui.DblDataGridViewCtl
        Me.bindsrcFile = New System.Windows.Forms.BindingSource(Me.components)
        Me.dgvRef = New prisarex.ui.DblDataGridViewCtl
        Me.dgcRefDep = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcRefVille = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.bindsrcRef = New System.Windows.Forms.BindingSource(Me.components)
        Me.cxmFile = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuFileFix = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFileSep = New System.Windows.Forms.ToolStripSeparator
        Me.mnuFileCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuFilePaste = New System.Windows.Forms.ToolStripMenuItem
        Me.pcnt = New System.Windows.Forms.Panel
        Me.sidebar = New System.Windows.Forms.Panel
        Me.status = New prisarex.ui.DblLabel
        Me.cedex = New prisarex.ui.DblLabel
        Me.splitter = New prisarex.ui.DblSplitter
        Me.pfile = New System.Windows.Forms.Panel
        Me.chkFiltreInsee = New System.Windows.Forms.CheckBox
        Me.tb = New prisarex.ui.DblDataGridViewToolbar
        Me.cmd = New prisarex.ui.DblApplyCancelCtl
        Me.bgw = New System.ComponentModel.BackgroundWorker
        Me.cxmRef = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRefFix = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRefNext = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRefPrev = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRefSep2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuRefCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.dgcFileDep = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcFileVille = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcFileCP = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcFileCount = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcFileVilleNew = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcFileCpNew = New System.Windows.Forms.DataGridViewTextBoxColumn
        CType(Me.dgvFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bindsrcFile, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvRef, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bindsrcRef, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cxmFile.SuspendLayout()
        Me.pcnt.SuspendLayout()
        Me.sidebar.SuspendLayout()
        Me.pfile.SuspendLayout()
        Me.cxmRef.SuspendLayout()
        Me.SuspendLayout()
        '
        'm_helpSettings
        '
        Me.m_helpSettings.ParentControl = Me.sidebar
        '
        'dgvFile
        '
        Me.dgvFile.AllowUserToAddRows = False
        Me.dgvFile.AllowUserToDeleteRows = False
        Me.dgvFile.AllowUserToOrderColumns = True
        Me.dgvFile.AllowUserToResizeRows = False
        Me.dgvFile.AutoGenerateColumns = False
        Me.dgvFile.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvFile.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvFile.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.dgvFile.ColumnHeadersHeight = 25
        Me.dgvFile.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgcFileDep, Me.dgcFileVille, Me.dgcFileCP, Me.dgcFileCount, Me.dgcFileVilleNew, Me.dgcFileCpNew})
        Me.dgvFile.DataSource = Me.bindsrcFile
        Me.dgvFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvFile.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvFile.Location = New System.Drawing.Point(0, 32)
        Me.dgvFile.Name = "dgvFile"
        Me.dgvFile.RowHeadersWidth = 25
        Me.dgvFile.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvFile.Size = New System.Drawing.Size(680, 560)
        Me.dgvFile.TabIndex = 0
        Me.dgvFile.TAllowPaste = True
        Me.dgvFile.THandleClipboardContextMenu = False
        '
        'dgvRef
        '
        Me.dgvRef.AllowUserToAddRows = False
        Me.dgvRef.AllowUserToDeleteRows = False
        Me.dgvRef.AllowUserToResizeRows = False
        Me.dgvRef.AutoGenerateColumns = False
        Me.dgvRef.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.dgvRef.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvRef.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.dgvRef.ColumnHeadersHeight = 25
        Me.dgvRef.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgcRefDep, Me.dgcRefVille})
        Me.dgvRef.DataSource = Me.bindsrcRef
        Me.dgvRef.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvRef.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvRef.Location = New System.Drawing.Point(0, 97)
        Me.dgvRef.MultiSelect = False
        Me.dgvRef.Name = "dgvRef"
        Me.dgvRef.ReadOnly = True
        Me.dgvRef.RowHeadersVisible = False
        Me.dgvRef.RowHeadersWidth = 25
        Me.dgvRef.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvRef.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvRef.Size = New System.Drawing.Size(379, 495)
        Me.dgvRef.TabIndex = 8
        '
        'bindsrcRef
        '
        Me.bindsrcRef.DataSource = GetType(prisarex.DblVille)
        '
        'dgcRefDep
        '
        Me.dgcRefDep.DataPropertyName = "Dept"
        Me.dgcRefDep.HeaderText = "Dpt"
        Me.dgcRefDep.Name = "dgcRefDep"
        Me.dgcRefDep.ReadOnly = True
        Me.dgcRefDep.Width = 50
        '
        'dgcRefVille
        '
        Me.dgcRefVille.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.dgcRefVille.DataPropertyName = "Nom"
        Me.dgcRefVille.HeaderText = "Ville"
        Me.dgcRefVille.Name = "dgcRefVille"
        Me.dgcRefVille.ReadOnly = True
        '
        'cxmFile
        '
        Me.cxmFile.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileFix, Me.mnuFileSep, Me.mnuFileCopy, Me.mnuFilePaste})
        Me.cxmFile.Name = "ContextMenuStrip1"
        Me.cxmFile.Size = New System.Drawing.Size(189, 76)
        '
        'mnuFileFix
        '
        Me.mnuFileFix.Name = "mnuFileFix"
        Me.mnuFileFix.ShortcutKeyDisplayString = "Ctrl+Entrée"
        Me.mnuFileFix.Size = New System.Drawing.Size(188, 22)
        Me.mnuFileFix.Text = "Corriger"
        '
        'mnuFileSep
        '
        Me.mnuFileSep.Name = "mnuFileSep"
        Me.mnuFileSep.Size = New System.Drawing.Size(185, 6)
        '
        'mnuFileCopy
        '
        Me.mnuFileCopy.Name = "mnuFileCopy"
        Me.mnuFileCopy.ShortcutKeyDisplayString = "Ctrl+C"
        Me.mnuFileCopy.Size = New System.Drawing.Size(188, 22)
        Me.mnuFileCopy.Text = "Copier"
        '
        'mnuFilePaste
        '
        Me.mnuFilePaste.Name = "mnuFilePaste"
        Me.mnuFilePaste.ShortcutKeyDisplayString = "Ctrl+V"
        Me.mnuFilePaste.Size = New System.Drawing.Size(188, 22)
        Me.mnuFilePaste.Text = "Coller"
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.sidebar)
        Me.pcnt.Controls.Add(Me.splitter)
        Me.pcnt.Controls.Add(Me.pfile)
        Me.pcnt.Controls.Add(Me.cmd)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcnt.Location = New System.Drawing.Point(6, 6)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Size = New System.Drawing.Size(1065, 632)
        Me.pcnt.TabIndex = 0
        '
        'sidebar
        '
        Me.sidebar.Controls.Add(Me.dgvRef)
        Me.sidebar.Controls.Add(Me.status)
        Me.sidebar.Controls.Add(Me.cedex)
        Me.sidebar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sidebar.Location = New System.Drawing.Point(686, 0)
        Me.sidebar.Name = "sidebar"
        Me.sidebar.Size = New System.Drawing.Size(379, 592)
        Me.sidebar.TabIndex = 9
        '
        'status
        '
        Me.status.Dock = System.Windows.Forms.DockStyle.Top
        Me.status.Location = New System.Drawing.Point(0, 81)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(379, 16)
        Me.status.TabIndex = 2
        Me.status.Text = "(...)"
        '
        'cedex
        '
        Me.cedex.Dock = System.Windows.Forms.DockStyle.Top
        Me.cedex.Location = New System.Drawing.Point(0, 0)
        Me.cedex.Name = "cedex"
        Me.cedex.Size = New System.Drawing.Size(379, 81)
        Me.cedex.TabIndex = 2
        Me.cedex.Text = resources.GetString("cedex.Text")
        '
        'splitter
        '
        Me.splitter.Cursor = System.Windows.Forms.Cursors.SizeWE
        Me.splitter.DblResizedControl = Me.pfile
        Me.splitter.Dock = System.Windows.Forms.DockStyle.Left
        Me.splitter.Location = New System.Drawing.Point(680, 0)
        Me.splitter.Name = "splitter"
        Me.splitter.Size = New System.Drawing.Size(6, 592)
        Me.splitter.TabIndex = 10
        '
        'pfile
        '
        Me.pfile.Controls.Add(Me.chkFiltreInsee)
        Me.pfile.Controls.Add(Me.dgvFile)
        Me.pfile.Controls.Add(Me.tb)
        Me.pfile.Dock = System.Windows.Forms.DockStyle.Left
        Me.pfile.Location = New System.Drawing.Point(0, 0)
        Me.pfile.Name = "pfile"
        Me.pfile.Size = New System.Drawing.Size(680, 592)
        Me.pfile.TabIndex = 2
        '
        'chkFiltreInsee
        '
        Me.chkFiltreInsee.AutoSize = True
        Me.chkFiltreInsee.Location = New System.Drawing.Point(224, 8)
        Me.chkFiltreInsee.Name = "chkFiltreInsee"
        Me.chkFiltreInsee.Size = New System.Drawing.Size(209, 17)
        Me.chkFiltreInsee.TabIndex = 1
        Me.chkFiltreInsee.Text = "N'afficher que les communes à corriger"
        Me.chkFiltreInsee.UseVisualStyleBackColor = True
        '
        'tb
        '
        Me.tb.Dock = System.Windows.Forms.DockStyle.Top
        Me.tb.Location = New System.Drawing.Point(0, 0)
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(680, 32)
        Me.tb.TabIndex = 2
        '
        'cmd
        '
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(0, 592)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(1065, 40)
        Me.cmd.TabIndex = 2
        '
        'bgw
        '
        Me.bgw.WorkerSupportsCancellation = True
        '
        'cxmRef
        '
        Me.cxmRef.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRefFix, Me.mnuRefNext, Me.mnuRefPrev, Me.mnuRefSep2, Me.mnuRefCopy})
        Me.cxmRef.Name = "ContextMenuStrip1"
        Me.cxmRef.Size = New System.Drawing.Size(189, 98)
        '
        'mnuRefFix
        '
        Me.mnuRefFix.Name = "mnuRefFix"
        Me.mnuRefFix.ShortcutKeyDisplayString = "Ctrl+Entrée"
        Me.mnuRefFix.Size = New System.Drawing.Size(188, 22)
        Me.mnuRefFix.Text = "Corriger"
        '
        'mnuRefNext
        '
        Me.mnuRefNext.Name = "mnuRefNext"
        Me.mnuRefNext.ShortcutKeyDisplayString = "Ctrl+Haut"
        Me.mnuRefNext.Size = New System.Drawing.Size(188, 22)
        Me.mnuRefNext.Text = "Suivant"
        '
        'mnuRefPrev
        '
        Me.mnuRefPrev.Name = "mnuRefPrev"
        Me.mnuRefPrev.ShortcutKeyDisplayString = "Ctrl+Bas"
        Me.mnuRefPrev.Size = New System.Drawing.Size(188, 22)
        Me.mnuRefPrev.Text = "Précédent"
        '
        'mnuRefSep2
        '
        Me.mnuRefSep2.Name = "mnuRefSep2"
        Me.mnuRefSep2.Size = New System.Drawing.Size(185, 6)
        '
        'mnuRefCopy
        '
        Me.mnuRefCopy.Name = "mnuRefCopy"
        Me.mnuRefCopy.ShortcutKeyDisplayString = "Ctrl+C"
        Me.mnuRefCopy.Size = New System.Drawing.Size(188, 22)
        Me.mnuRefCopy.Text = "Copier"
        '
        'dgcFileDep
        '
        Me.dgcFileDep.DataPropertyName = "DEPARTEMENT"
        Me.dgcFileDep.HeaderText = "Dpt"
        Me.dgcFileDep.Name = "dgcFileDep"
        Me.dgcFileDep.ReadOnly = True
        Me.dgcFileDep.ToolTipText = "Département"
        Me.dgcFileDep.Width = 50
        '
        'dgcFileVille
        '
        Me.dgcFileVille.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.dgcFileVille.DataPropertyName = "VILLE"
        Me.dgcFileVille.HeaderText = "Commune"
        Me.dgcFileVille.Name = "dgcFileVille"
        Me.dgcFileVille.ReadOnly = True
        Me.dgcFileVille.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.dgcFileVille.Width = 178
        '
        'dgcFileCP
        '
        Me.dgcFileCP.DataPropertyName = "CP"
        Me.dgcFileCP.HeaderText = "Code postal"
        Me.dgcFileCP.Name = "dgcFileCP"
        Me.dgcFileCP.ReadOnly = True
        Me.dgcFileCP.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'dgcFileCount
        '
        Me.dgcFileCount.DataPropertyName = "NB_VILLE"
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.dgcFileCount.DefaultCellStyle = DataGridViewCellStyle8
        Me.dgcFileCount.HeaderText = "Occurrences"
        Me.dgcFileCount.Name = "dgcFileCount"
        Me.dgcFileCount.ReadOnly = True
        Me.dgcFileCount.Width = 70
        '
        'dgcFileVilleNew
        '
        Me.dgcFileVilleNew.DataPropertyName = "VILLE_NEW"
        Me.dgcFileVilleNew.HeaderText = "Commune initiale"
        Me.dgcFileVilleNew.Name = "dgcFileVilleNew"
        Me.dgcFileVilleNew.Width = 175
        '
        'dgcFileCpNew
        '
        Me.dgcFileCpNew.DataPropertyName = "CP_NEW"
        Me.dgcFileCpNew.HeaderText = "CP initial"
        Me.dgcFileCpNew.Name = "dgcFileCpNew"
        Me.dgcFileCpNew.Width = 80
        '
        'DblCorrectionCommunesView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblCorrectionCommunesView"
        Me.Size = New System.Drawing.Size(1077, 644)
        CType(Me.dgvFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bindsrcFile, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvRef, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bindsrcRef, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cxmFile.ResumeLayout(False)
        Me.pcnt.ResumeLayout(False)
        Me.sidebar.ResumeLayout(False)
        Me.pfile.ResumeLayout(False)
        Me.pfile.PerformLayout()
        Me.cxmRef.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvRef As prisarex.ui.DblDataGridViewCtl
    Friend WithEvents bindsrcRef As System.Windows.Forms.BindingSource
    Friend WithEvents dgvFile As prisarex.ui.DblDataGridViewCtl
    Friend WithEvents bindsrcFile As System.Windows.Forms.BindingSource
    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblApplyCancelCtl
    Friend WithEvents chkFiltreInsee As System.Windows.Forms.CheckBox
    Friend WithEvents tb As prisarex.ui.DblDataGridViewToolbar
    Friend WithEvents bgw As System.ComponentModel.BackgroundWorker
    Friend WithEvents cxmFile As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuFileFix As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFileCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFilePaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cxmRef As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRefFix As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRefSep2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRefCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRefNext As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRefPrev As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents dgcRefDep As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcRefVille As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents sidebar As System.Windows.Forms.Panel
    Friend WithEvents splitter As prisarex.ui.DblSplitter
    Friend WithEvents pfile As System.Windows.Forms.Panel
    Friend WithEvents cedex As prisarex.ui.DblLabel
    Friend WithEvents status As prisarex.ui.DblLabel
    Friend WithEvents dgcFileDep As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcFileVille As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcFileCP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcFileCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcFileVilleNew As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcFileCpNew As System.Windows.Forms.DataGridViewTextBoxColumn

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblFileLoaderView
    Inherits prisarex.ui.DblView

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DblFileLoaderView))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.imgList = New System.Windows.Forms.ImageList(Me.components)
        Me.ofdFichier = New System.Windows.Forms.OpenFileDialog
        Me.lbmappingp1 = New System.Windows.Forms.Label
        Me.pfile = New System.Windows.Forms.Panel
        Me.fsel = New trig.windows.TFileSelectionTextbox
        Me.pmapping = New System.Windows.Forms.Panel
        Me.dg = New prisarex.ui.DblDataGridViewCtl
        Me.dgcColumnName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcSelected = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.dgcFieldId = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.dgcText = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.bindsrc = New System.Windows.Forms.BindingSource(Me.components)
        Me.pmapping1 = New System.Windows.Forms.Panel
        Me.pws = New System.Windows.Forms.Panel
        Me.chkImex = New System.Windows.Forms.CheckBox
        Me.cbws = New System.Windows.Forms.ComboBox
        Me.lbws = New System.Windows.Forms.Label
        Me.cmd = New prisarex.ui.DblCommandsCtl
        Me.pfilewarn = New System.Windows.Forms.Panel
        Me.pbfilewarn = New System.Windows.Forms.PictureBox
        Me.lbfilewarnp1 = New System.Windows.Forms.Label
        Me.pfile.SuspendLayout()
        Me.pmapping.SuspendLayout()
        CType(Me.dg, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bindsrc, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pmapping1.SuspendLayout()
        Me.pws.SuspendLayout()
        Me.pfilewarn.SuspendLayout()
        CType(Me.pbfilewarn, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'imgList
        '
        Me.imgList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgList.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgList.TransparentColor = System.Drawing.Color.Transparent
        '
        'ofdFichier
        '
        Me.ofdFichier.FileName = "OpenFileDialog1"
        Me.ofdFichier.SupportMultiDottedExtensions = True
        '
        'lbmappingp1
        '
        Me.lbmappingp1.AutoSize = True
        Me.lbmappingp1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbmappingp1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbmappingp1.Location = New System.Drawing.Point(3, 6)
        Me.lbmappingp1.Name = "lbmappingp1"
        Me.lbmappingp1.Padding = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.lbmappingp1.Size = New System.Drawing.Size(630, 41)
        Me.lbmappingp1.TabIndex = 28
        Me.lbmappingp1.Text = resources.GetString("lbmappingp1.Text")
        '
        'pfile
        '
        Me.pfile.Controls.Add(Me.fsel)
        Me.pfile.Dock = System.Windows.Forms.DockStyle.Top
        Me.pfile.Location = New System.Drawing.Point(6, 6)
        Me.pfile.Name = "pfile"
        Me.pfile.Size = New System.Drawing.Size(725, 66)
        Me.pfile.TabIndex = 31
        '
        'fsel
        '
        Me.fsel.FsShowOpenLink = True
        Me.fsel.Location = New System.Drawing.Point(8, 8)
        Me.fsel.Name = "fsel"
        Me.fsel.Size = New System.Drawing.Size(648, 56)
        Me.fsel.TabIndex = 34
        Me.fsel.Text = "Indiquez le fichier Excel à charger:"
        '
        'pmapping
        '
        Me.pmapping.Controls.Add(Me.dg)
        Me.pmapping.Controls.Add(Me.pmapping1)
        Me.pmapping.Controls.Add(Me.pws)
        Me.pmapping.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pmapping.Location = New System.Drawing.Point(6, 129)
        Me.pmapping.Name = "pmapping"
        Me.pmapping.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.pmapping.Size = New System.Drawing.Size(725, 528)
        Me.pmapping.TabIndex = 32
        Me.pmapping.Visible = False
        '
        'dg
        '
        Me.dg.AllowUserToAddRows = False
        Me.dg.AllowUserToDeleteRows = False
        Me.dg.AutoGenerateColumns = False
        Me.dg.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dg.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dg.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dg.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgcColumnName, Me.dgcSelected, Me.dgcFieldId, Me.dgcText})
        Me.dg.DataSource = Me.bindsrc
        Me.dg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dg.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dg.Location = New System.Drawing.Point(0, 93)
        Me.dg.Name = "dg"
        Me.dg.RowHeadersWidth = 25
        Me.dg.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dg.Size = New System.Drawing.Size(725, 432)
        Me.dg.TabIndex = 32
        '
        'dgcColumnName
        '
        Me.dgcColumnName.DataPropertyName = "ColumnName"
        Me.dgcColumnName.HeaderText = "Colonne"
        Me.dgcColumnName.Name = "dgcColumnName"
        Me.dgcColumnName.ReadOnly = True
        Me.dgcColumnName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcColumnName.Width = 200
        '
        'dgcSelected
        '
        Me.dgcSelected.DataPropertyName = "Selected"
        Me.dgcSelected.HeaderText = "Importer?"
        Me.dgcSelected.Name = "dgcSelected"
        '
        'dgcFieldId
        '
        Me.dgcFieldId.DataPropertyName = "FieldId"
        Me.dgcFieldId.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.dgcFieldId.DisplayStyleForCurrentCellOnly = True
        Me.dgcFieldId.HeaderText = "Champ associé"
        Me.dgcFieldId.Name = "dgcFieldId"
        Me.dgcFieldId.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgcFieldId.Width = 200
        '
        'dgcText
        '
        Me.dgcText.DataPropertyName = "Text"
        Me.dgcText.HeaderText = "Libellé export"
        Me.dgcText.Name = "dgcText"
        Me.dgcText.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcText.Width = 200
        '
        'pmapping1
        '
        Me.pmapping1.Controls.Add(Me.lbmappingp1)
        Me.pmapping1.Dock = System.Windows.Forms.DockStyle.Top
        Me.pmapping1.Location = New System.Drawing.Point(0, 32)
        Me.pmapping1.Name = "pmapping1"
        Me.pmapping1.Padding = New System.Windows.Forms.Padding(3, 6, 3, 3)
        Me.pmapping1.Size = New System.Drawing.Size(725, 61)
        Me.pmapping1.TabIndex = 31
        '
        'pws
        '
        Me.pws.Controls.Add(Me.chkImex)
        Me.pws.Controls.Add(Me.cbws)
        Me.pws.Controls.Add(Me.lbws)
        Me.pws.Dock = System.Windows.Forms.DockStyle.Top
        Me.pws.Location = New System.Drawing.Point(0, 3)
        Me.pws.Name = "pws"
        Me.pws.Size = New System.Drawing.Size(725, 29)
        Me.pws.TabIndex = 35
        '
        'chkImex
        '
        Me.chkImex.AutoSize = True
        Me.chkImex.Location = New System.Drawing.Point(360, 4)
        Me.chkImex.Name = "chkImex"
        Me.chkImex.Size = New System.Drawing.Size(223, 17)
        Me.chkImex.TabIndex = 2
        Me.chkImex.Text = "Importer tous les champs en tant que texe"
        Me.chkImex.UseVisualStyleBackColor = True
        Me.chkImex.Visible = False
        '
        'cbws
        '
        Me.cbws.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbws.FormattingEnabled = True
        Me.cbws.Location = New System.Drawing.Point(56, 0)
        Me.cbws.Name = "cbws"
        Me.cbws.Size = New System.Drawing.Size(288, 21)
        Me.cbws.TabIndex = 1
        '
        'lbws
        '
        Me.lbws.AutoSize = True
        Me.lbws.Location = New System.Drawing.Point(8, 4)
        Me.lbws.Name = "lbws"
        Me.lbws.Size = New System.Drawing.Size(40, 13)
        Me.lbws.TabIndex = 0
        Me.lbws.Text = "Feuille:"
        '
        'cmd
        '
        Me.cmd.DblAcceptButtonText = "&Charger le fichier"
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(6, 657)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(725, 40)
        Me.cmd.TabIndex = 33
        '
        'pfilewarn
        '
        Me.pfilewarn.Controls.Add(Me.pbfilewarn)
        Me.pfilewarn.Controls.Add(Me.lbfilewarnp1)
        Me.pfilewarn.Dock = System.Windows.Forms.DockStyle.Top
        Me.pfilewarn.Location = New System.Drawing.Point(6, 72)
        Me.pfilewarn.Name = "pfilewarn"
        Me.pfilewarn.Size = New System.Drawing.Size(725, 57)
        Me.pfilewarn.TabIndex = 34
        '
        'pbfilewarn
        '
        Me.pbfilewarn.Location = New System.Drawing.Point(16, 8)
        Me.pbfilewarn.Name = "pbfilewarn"
        Me.pbfilewarn.Size = New System.Drawing.Size(16, 16)
        Me.pbfilewarn.TabIndex = 3
        Me.pbfilewarn.TabStop = False
        Me.pbfilewarn.Visible = False
        '
        'lbfilewarnp1
        '
        Me.lbfilewarnp1.Location = New System.Drawing.Point(40, 8)
        Me.lbfilewarnp1.Name = "lbfilewarnp1"
        Me.lbfilewarnp1.Size = New System.Drawing.Size(536, 48)
        Me.lbfilewarnp1.TabIndex = 0
        Me.lbfilewarnp1.Text = "(...)"
        '
        'DblFileLoaderView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pmapping)
        Me.Controls.Add(Me.pfilewarn)
        Me.Controls.Add(Me.pfile)
        Me.Controls.Add(Me.cmd)
        Me.Name = "DblFileLoaderView"
        Me.Size = New System.Drawing.Size(737, 703)
        Me.pfile.ResumeLayout(False)
        Me.pmapping.ResumeLayout(False)
        CType(Me.dg, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bindsrc, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pmapping1.ResumeLayout(False)
        Me.pmapping1.PerformLayout()
        Me.pws.ResumeLayout(False)
        Me.pws.PerformLayout()
        Me.pfilewarn.ResumeLayout(False)
        CType(Me.pbfilewarn, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ofdFichier As System.Windows.Forms.OpenFileDialog
    Friend WithEvents imgList As System.Windows.Forms.ImageList
    Friend WithEvents lbmappingp1 As System.Windows.Forms.Label
    Friend WithEvents pfile As System.Windows.Forms.Panel
    Friend WithEvents pmapping As System.Windows.Forms.Panel
    Friend WithEvents pmapping1 As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblCommandsCtl
    Friend WithEvents fsel As trig.windows.TFileSelectionTextbox
    Friend WithEvents dg As prisarex.ui.DblDataGridViewCtl
    Friend WithEvents bindsrc As System.Windows.Forms.BindingSource
    Friend WithEvents dgcColumnName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcSelected As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents dgcFieldId As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents dgcText As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pfilewarn As System.Windows.Forms.Panel
    Friend WithEvents lbfilewarnp1 As System.Windows.Forms.Label
    Friend WithEvents pbfilewarn As System.Windows.Forms.PictureBox
    Friend WithEvents pws As System.Windows.Forms.Panel
    Friend WithEvents lbws As System.Windows.Forms.Label
    Friend WithEvents cbws As System.Windows.Forms.ComboBox
    Friend WithEvents chkImex As System.Windows.Forms.CheckBox
End Class

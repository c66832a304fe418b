<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblFileStructCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.dgv = New System.Windows.Forms.DataGridView
        Me.dgcNom = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcChamp = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcType = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcLongueur = New System.Windows.Forms.DataGridViewTextBoxColumn
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.AllowUserToResizeRows = False
        Me.dgv.BackgroundColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgcNom, Me.dgcChamp, Me.dgcType, Me.dgcLongueur})
        Me.dgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv.Location = New System.Drawing.Point(0, 0)
        Me.dgv.Name = "dgv"
        Me.dgv.ReadOnly = True
        Me.dgv.RowHeadersWidth = 25
        Me.dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv.Size = New System.Drawing.Size(592, 422)
        Me.dgv.TabIndex = 0
        '
        'dgcNom
        '
        Me.dgcNom.HeaderText = "Nom"
        Me.dgcNom.Name = "dgcNom"
        Me.dgcNom.ReadOnly = True
        Me.dgcNom.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcNom.Width = 200
        '
        'dgcChamp
        '
        Me.dgcChamp.HeaderText = "Champ identifié"
        Me.dgcChamp.Name = "dgcChamp"
        Me.dgcChamp.ReadOnly = True
        Me.dgcChamp.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcChamp.Width = 175
        '
        'dgcType
        '
        Me.dgcType.HeaderText = "Type"
        Me.dgcType.Name = "dgcType"
        Me.dgcType.ReadOnly = True
        Me.dgcType.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcType.Width = 90
        '
        'dgcLongueur
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.dgcLongueur.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgcLongueur.HeaderText = "Longueur"
        Me.dgcLongueur.Name = "dgcLongueur"
        Me.dgcLongueur.ReadOnly = True
        Me.dgcLongueur.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcLongueur.Width = 70
        '
        'DblFileStructCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dgv)
        Me.Name = "DblFileStructCtl"
        Me.Size = New System.Drawing.Size(592, 422)
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgv As System.Windows.Forms.DataGridView
    Friend WithEvents dgcNom As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcChamp As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcLongueur As System.Windows.Forms.DataGridViewTextBoxColumn

End Class

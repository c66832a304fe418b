<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblFileStatsCtl
    Inherits prisarex.ui.DblView

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.dgv = New prisarex.ui.DblDataGridViewCtl
        Me.dgcName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcAuto = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcUser = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgcTotal = New System.Windows.Forms.DataGridViewTextBoxColumn
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgv
        '
        Me.dgv.AllowUserToAddRows = False
        Me.dgv.AllowUserToDeleteRows = False
        Me.dgv.AllowUserToResizeRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgcName, Me.dgcAuto, Me.dgcUser, Me.dgcTotal})
        Me.dgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv.Location = New System.Drawing.Point(0, 0)
        Me.dgv.Name = "dgv"
        Me.dgv.ReadOnly = True
        Me.dgv.RowHeadersWidth = 25
        Me.dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv.Size = New System.Drawing.Size(594, 232)
        Me.dgv.TabIndex = 2
        '
        'dgcName
        '
        Me.dgcName.DataPropertyName = "StatName"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.dgcName.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgcName.HeaderText = "Stat"
        Me.dgcName.Name = "dgcName"
        Me.dgcName.ReadOnly = True
        Me.dgcName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcName.Width = 175
        '
        'dgcAuto
        '
        Me.dgcAuto.DataPropertyName = "Auto"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.dgcAuto.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgcAuto.HeaderText = "Auto"
        Me.dgcAuto.Name = "dgcAuto"
        Me.dgcAuto.ReadOnly = True
        Me.dgcAuto.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcAuto.Width = 125
        '
        'dgcUser
        '
        Me.dgcUser.DataPropertyName = "Text"
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.dgcUser.DefaultCellStyle = DataGridViewCellStyle4
        Me.dgcUser.HeaderText = "Manuel"
        Me.dgcUser.Name = "dgcUser"
        Me.dgcUser.ReadOnly = True
        Me.dgcUser.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcUser.Width = 125
        '
        'dgcTotal
        '
        Me.dgcTotal.DataPropertyName = "Total"
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.dgcTotal.DefaultCellStyle = DataGridViewCellStyle5
        Me.dgcTotal.HeaderText = "Total"
        Me.dgcTotal.Name = "dgcTotal"
        Me.dgcTotal.ReadOnly = True
        Me.dgcTotal.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgcTotal.Width = 125
        '
        'DblFileStatsCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dgv)
        Me.Name = "DblFileStatsCtl"
        Me.Size = New System.Drawing.Size(594, 232)
        CType(Me.dgv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgv As ui.DblDataGridViewCtl
    Friend WithEvents dgcName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcAuto As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcUser As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgcTotal As System.Windows.Forms.DataGridViewTextBoxColumn

End Class

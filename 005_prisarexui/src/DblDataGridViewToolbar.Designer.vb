<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDataGridViewToolbar
    Inherits System.Windows.Forms.UserControl

#Region "Windows Form Designer generated code "
    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        Try
            If Disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(Disposing)
        End Try
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ts = New System.Windows.Forms.ToolStrip
        Me.tsSelectColumns = New System.Windows.Forms.ToolStripDropDownButton
        Me.tsSelectColumnsSep = New System.Windows.Forms.ToolStripSeparator
        Me.tsFilter = New trig.windows.TToolStripTextBox
        Me.tsFilterBt = New System.Windows.Forms.ToolStripButton
        Me.tsInfo = New System.Windows.Forms.ToolStripLabel
        Me.ts.SuspendLayout()
        Me.SuspendLayout()
        '
        'ts
        '
        Me.ts.BackColor = System.Drawing.Color.Transparent
        Me.ts.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ts.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsSelectColumns, Me.tsSelectColumnsSep, Me.tsFilter, Me.tsFilterBt, Me.tsInfo})
        Me.ts.Location = New System.Drawing.Point(0, 0)
        Me.ts.Name = "ts"
        Me.ts.Padding = New System.Windows.Forms.Padding(3, 3, 3, 6)
        Me.ts.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ts.Size = New System.Drawing.Size(484, 32)
        Me.ts.TabIndex = 4
        Me.ts.Text = "ToolStrip1"
        '
        'tsSelectColumns
        '
        Me.tsSelectColumns.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsSelectColumns.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsSelectColumns.Name = "tsSelectColumns"
        Me.tsSelectColumns.Size = New System.Drawing.Size(29, 20)
        Me.tsSelectColumns.Text = "Afficher les colonnes"
        '
        'tsSelectColumnsSep
        '
        Me.tsSelectColumnsSep.Name = "tsSelectColumnsSep"
        Me.tsSelectColumnsSep.Size = New System.Drawing.Size(6, 23)
        Me.tsSelectColumnsSep.Visible = False
        '
        'tsFilter
        '
        Me.tsFilter.AcceptsReturn = True
        Me.tsFilter.Margin = New System.Windows.Forms.Padding(1, 0, 3, 0)
        Me.tsFilter.Name = "tsFilter"
        Me.tsFilter.Size = New System.Drawing.Size(150, 23)
        '
        'tsFilterBt
        '
        Me.tsFilterBt.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsFilterBt.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsFilterBt.Margin = New System.Windows.Forms.Padding(0, 1, 3, 2)
        Me.tsFilterBt.Name = "tsFilterBt"
        Me.tsFilterBt.Size = New System.Drawing.Size(23, 20)
        Me.tsFilterBt.Text = "Rechercher"
        '
        'tsInfo
        '
        Me.tsInfo.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsInfo.Name = "tsInfo"
        Me.tsInfo.Size = New System.Drawing.Size(27, 20)
        Me.tsInfo.Text = "(...)"
        Me.tsInfo.Visible = False
        '
        'DblDataGridViewToolbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ts)
        Me.Name = "DblDataGridViewToolbar"
        Me.Size = New System.Drawing.Size(484, 32)
        Me.ts.ResumeLayout(False)
        Me.ts.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
    Friend WithEvents tsSelectColumns As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tsSelectColumnsSep As System.Windows.Forms.ToolStripSeparator
    Protected WithEvents tsFilter As trig.windows.TToolStripTextBox
    Protected WithEvents tsFilterBt As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsInfo As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ts As System.Windows.Forms.ToolStrip
End Class

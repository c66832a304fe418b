<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblCorrectionManuelleView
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
        Me.components = New System.ComponentModel.Container()
        Me.mnuctx = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuctxCopier = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuctxColler = New System.Windows.Forms.ToolStripMenuItem()
        Me.fgv = New prisarex.ui.DblDataGridView()
        Me.pcnt = New System.Windows.Forms.Panel()
        Me.cmd = New prisarex.ui.DblApplyCancelCtl()
        Me.mnuctx.SuspendLayout()
        Me.pcnt.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuctx
        '
        Me.mnuctx.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuctxCopier, Me.mnuctxColler})
        Me.mnuctx.Name = "mnuctx"
        Me.mnuctx.Size = New System.Drawing.Size(117, 48)
        '
        'mnuctxCopier
        '
        Me.mnuctxCopier.Name = "mnuctxCopier"
        Me.mnuctxCopier.Size = New System.Drawing.Size(116, 22)
        Me.mnuctxCopier.Text = "Copier"
        '
        'mnuctxColler
        '
        Me.mnuctxColler.Name = "mnuctxColler"
        Me.mnuctxColler.Size = New System.Drawing.Size(116, 22)
        Me.mnuctxColler.Text = "Coller"
        '
        'fgv
        '
        Me.fgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fgv.Location = New System.Drawing.Point(0, 0)
        Me.fgv.Name = "fgv"
        Me.fgv.Size = New System.Drawing.Size(502, 346)
        Me.fgv.TabIndex = 1
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.fgv)
        Me.pcnt.Controls.Add(Me.cmd)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcnt.Location = New System.Drawing.Point(6, 6)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Size = New System.Drawing.Size(502, 386)
        Me.pcnt.TabIndex = 0
        '
        'cmd
        '
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(0, 346)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(502, 40)
        Me.cmd.TabIndex = 1
        '
        'DblCorrectionManuelleView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblCorrectionManuelleView"
        Me.Size = New System.Drawing.Size(514, 398)
        Me.mnuctx.ResumeLayout(False)
        Me.pcnt.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mnuctx As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuctxCopier As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuctxColler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents fgv As prisarex.ui.DblDataGridView

    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblApplyCancelCtl
End Class

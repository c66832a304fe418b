<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblCorrectionPrenomsView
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
        Me.pcnt = New System.Windows.Forms.Panel
        Me.dgv = New prisarex.ui.DblDataGridView
        Me.cmd = New prisarex.ui.DblApplyCancelCtl
        Me.sidebar = New System.Windows.Forms.Panel
        Me.spacer = New System.Windows.Forms.Panel
        Me.pcnt.SuspendLayout()
        Me.SuspendLayout()
        '
        'm_helpSettings
        '
        Me.m_helpSettings.ParentControl = Me.sidebar
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.dgv)
        Me.pcnt.Controls.Add(Me.cmd)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Left
        Me.pcnt.Location = New System.Drawing.Point(6, 6)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.pcnt.Size = New System.Drawing.Size(570, 611)
        Me.pcnt.TabIndex = 0
        '
        'dgv
        '
        Me.dgv.DblAllowPaste = True
        Me.dgv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv.Location = New System.Drawing.Point(0, 3)
        Me.dgv.Name = "dgv"
        Me.dgv.Size = New System.Drawing.Size(570, 568)
        Me.dgv.TabIndex = 2
        '
        'cmd
        '
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(0, 571)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(570, 40)
        Me.cmd.TabIndex = 1
        '
        'sidebar
        '
        Me.sidebar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sidebar.Location = New System.Drawing.Point(582, 6)
        Me.sidebar.Name = "sidebar"
        Me.sidebar.Size = New System.Drawing.Size(128, 611)
        Me.sidebar.TabIndex = 1
        '
        'spacer
        '
        Me.spacer.Dock = System.Windows.Forms.DockStyle.Left
        Me.spacer.Location = New System.Drawing.Point(576, 6)
        Me.spacer.Name = "spacer"
        Me.spacer.Size = New System.Drawing.Size(6, 611)
        Me.spacer.TabIndex = 0
        '
        'DblCorrectionPrenomsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.sidebar)
        Me.Controls.Add(Me.spacer)
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblCorrectionPrenomsView"
        Me.Size = New System.Drawing.Size(716, 623)
        Me.pcnt.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblApplyCancelCtl
    Friend WithEvents dgv As prisarex.ui.DblDataGridView
    Friend WithEvents sidebar As System.Windows.Forms.Panel
    Friend WithEvents spacer As System.Windows.Forms.Panel

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedupPointageView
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
        Me.dctl = New prisarex.DblDedupGrid
        Me.cmd = New prisarex.ui.DblApplyCancelCtl
        Me.SuspendLayout()
        '
        'dctl
        '
        Me.dctl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dctl.Location = New System.Drawing.Point(6, 6)
        Me.dctl.Name = "dctl"
        Me.dctl.Size = New System.Drawing.Size(463, 320)
        Me.dctl.TabIndex = 0
        '
        'cmd
        '
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(6, 326)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(463, 40)
        Me.cmd.TabIndex = 1
        '
        'DblDedupPointageView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dctl)
        Me.Controls.Add(Me.cmd)
        Me.Name = "DblDedupPointageView"
        Me.Size = New System.Drawing.Size(475, 372)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dctl As prisarex.DblDedupGrid
    Friend WithEvents cmd As prisarex.ui.DblApplyCancelCtl

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblPerfIndexConfigCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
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
        Me.tb = New System.Windows.Forms.TrackBar
        Me.lbmin = New System.Windows.Forms.Label
        Me.lbmax = New System.Windows.Forms.Label
        Me.lbprompt = New System.Windows.Forms.Label
        CType(Me.tb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tb
        '
        Me.tb.LargeChange = 1
        Me.tb.Location = New System.Drawing.Point(0, 32)
        Me.tb.Maximum = 4
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(320, 45)
        Me.tb.TabIndex = 0
        Me.tb.Value = 2
        '
        'lbmin
        '
        Me.lbmin.AutoSize = True
        Me.lbmin.Location = New System.Drawing.Point(0, 72)
        Me.lbmin.Name = "lbmin"
        Me.lbmin.Size = New System.Drawing.Size(68, 13)
        Me.lbmin.TabIndex = 1
        Me.lbmin.Text = "Plus efficace"
        '
        'lbmax
        '
        Me.lbmax.AutoSize = True
        Me.lbmax.Location = New System.Drawing.Point(272, 72)
        Me.lbmax.Name = "lbmax"
        Me.lbmax.Size = New System.Drawing.Size(59, 13)
        Me.lbmax.TabIndex = 2
        Me.lbmax.Text = "Plus rapide"
        '
        'lbprompt
        '
        Me.lbprompt.AutoSize = True
        Me.lbprompt.Location = New System.Drawing.Point(8, 8)
        Me.lbprompt.Name = "lbprompt"
        Me.lbprompt.Size = New System.Drawing.Size(98, 13)
        Me.lbprompt.TabIndex = 3
        Me.lbprompt.Text = "Vitesse d'exécution"
        '
        'DblPerfIndexConfigGtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lbprompt)
        Me.Controls.Add(Me.lbmax)
        Me.Controls.Add(Me.lbmin)
        Me.Controls.Add(Me.tb)
        Me.Name = "DblPerfIndexConfigGtl"
        Me.Size = New System.Drawing.Size(340, 123)
        CType(Me.tb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tb As System.Windows.Forms.TrackBar
    Friend WithEvents lbmin As System.Windows.Forms.Label
    Friend WithEvents lbmax As System.Windows.Forms.Label
    Friend WithEvents lbprompt As System.Windows.Forms.Label

End Class

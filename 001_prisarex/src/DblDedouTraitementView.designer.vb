<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedouTraitementView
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
        Me.cmd = New prisarex.ui.DblCommandsCtl
        Me.fsel = New prisarex.ui.DblFieldsSelectorCtl
        Me.fsel_prompt = New System.Windows.Forms.Label
        Me.scc = New prisarex.ui.DblScoreConfigCtl
        Me.pcnt.SuspendLayout()
        Me.SuspendLayout()
        '
        'pcnt
        '
        Me.pcnt.AutoScroll = True
        Me.pcnt.Controls.Add(Me.cmd)
        Me.pcnt.Controls.Add(Me.fsel)
        Me.pcnt.Controls.Add(Me.fsel_prompt)
        Me.pcnt.Controls.Add(Me.scc)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcnt.Location = New System.Drawing.Point(6, 6)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Size = New System.Drawing.Size(598, 391)
        Me.pcnt.TabIndex = 0
        '
        'cmd
        '
        Me.cmd.DblAcceptButtonText = "&Rechercher les doublons"
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmd.Location = New System.Drawing.Point(0, 189)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(598, 39)
        Me.cmd.TabIndex = 1
        '
        'fsel
        '
        Me.fsel.AutoSize = True
        Me.fsel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.fsel.DblIndentWidth = 12
        Me.fsel.Dock = System.Windows.Forms.DockStyle.Top
        Me.fsel.Location = New System.Drawing.Point(0, 139)
        Me.fsel.MinimumSize = New System.Drawing.Size(50, 50)
        Me.fsel.Name = "fsel"
        Me.fsel.Padding = New System.Windows.Forms.Padding(16, 6, 6, 12)
        Me.fsel.Size = New System.Drawing.Size(598, 50)
        Me.fsel.TabIndex = 2
        '
        'fsel_prompt
        '
        Me.fsel_prompt.AutoSize = True
        Me.fsel_prompt.Dock = System.Windows.Forms.DockStyle.Top
        Me.fsel_prompt.Location = New System.Drawing.Point(0, 120)
        Me.fsel_prompt.Name = "fsel_prompt"
        Me.fsel_prompt.Padding = New System.Windows.Forms.Padding(16, 3, 0, 3)
        Me.fsel_prompt.Size = New System.Drawing.Size(214, 19)
        Me.fsel_prompt.TabIndex = 3
        Me.fsel_prompt.Text = "Prendre en compte les champs suivants:"
        '
        'scc
        '
        Me.scc.AutoSize = True
        Me.scc.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.scc.DataBindings.Add(New System.Windows.Forms.Binding("DblValue1Visible", My.MySettings.Default, "ddblEnableScoreFilter", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.scc.DblValue1Visible = My.MySettings.Default.ddblEnableScoreFilter
        Me.scc.Dock = System.Windows.Forms.DockStyle.Top
        Me.scc.Location = New System.Drawing.Point(0, 0)
        Me.scc.Name = "scc"
        Me.scc.Size = New System.Drawing.Size(598, 120)
        Me.scc.TabIndex = 0
        '
        'DblDedouTraitementView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblDedouTraitementView"
        Me.Size = New System.Drawing.Size(610, 403)
        Me.pcnt.ResumeLayout(False)
        Me.pcnt.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblCommandsCtl
    Friend WithEvents scc As prisarex.ui.DblScoreConfigCtl
    Friend WithEvents fsel As prisarex.ui.DblFieldsSelectorCtl
    Friend WithEvents fsel_prompt As System.Windows.Forms.Label
End Class

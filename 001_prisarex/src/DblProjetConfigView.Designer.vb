<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjetConfigView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.cfg = New prisarex.ui.DblScoreConfigCtl
        Me.SuspendLayout()
        '
        'cfg
        '
        Me.cfg.DblValue1Visible = True
        Me.cfg.Dock = System.Windows.Forms.DockStyle.Top
        Me.cfg.Location = New System.Drawing.Point(0, 0)
        Me.cfg.Name = "cfg"
        Me.cfg.Size = New System.Drawing.Size(636, 320)
        Me.cfg.TabIndex = 0
        '
        'DblProjetConfigView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cfg)
        Me.Name = "DblProjetConfigView"
        Me.Size = New System.Drawing.Size(636, 327)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cfg As prisarex.ui.DblScoreConfigCtl

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedouPointageView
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
        Me.dctl = New prisarex.DblDedouGrid()
        Me.cmd = New prisarex.ui.DblApplyCancelCtl()
        Me.SuspendLayout()
        '
        'dctl
        '
        Me.dctl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dctl.Location = New System.Drawing.Point(6, 6)
        Me.dctl.Name = "dctl"
        Me.dctl.Size = New System.Drawing.Size(879, 613)
        Me.dctl.TabIndex = 0
        '
        'cmd
        '
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(6, 619)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(879, 40)
        Me.cmd.TabIndex = 1
        Me.cmd.Visible = False
        '
        'DblDedouPointageView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dctl)
        Me.Controls.Add(Me.cmd)
        Me.Name = "DblDedouPointageView"
        Me.Size = New System.Drawing.Size(891, 665)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dctl As DblDedouGrid
    Friend WithEvents cmd As prisarex.ui.DblApplyCancelCtl

End Class

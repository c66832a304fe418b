<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjetView
    Inherits ui.DblView

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pcnt = New System.Windows.Forms.Panel
        Me.plist = New System.Windows.Forms.Panel
        Me.cmd = New prisarex.ui.DblCommandsCtl
        Me.pcnt.SuspendLayout()
        Me.SuspendLayout()
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.plist)
        Me.pcnt.Controls.Add(Me.cmd)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcnt.Location = New System.Drawing.Point(12, 12)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Size = New System.Drawing.Size(699, 402)
        Me.pcnt.TabIndex = 0
        '
        'plist
        '
        Me.plist.AutoScroll = True
        Me.plist.Dock = System.Windows.Forms.DockStyle.Fill
        Me.plist.Location = New System.Drawing.Point(0, 0)
        Me.plist.Name = "plist"
        Me.plist.Padding = New System.Windows.Forms.Padding(3)
        Me.plist.Size = New System.Drawing.Size(699, 362)
        Me.plist.TabIndex = 1
        '
        'cmd
        '
        Me.cmd.BackColor = System.Drawing.Color.Transparent
        Me.cmd.DblAcceptButtonText = "&Charger un nouveau fichier"
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmd.Location = New System.Drawing.Point(0, 362)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(699, 40)
        Me.cmd.TabIndex = 0
        '
        'DblProjetView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblProjetView"
        Me.Size = New System.Drawing.Size(723, 420)
        Me.pcnt.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblCommandsCtl
    Friend WithEvents plist As System.Windows.Forms.Panel

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedupReportsView
    Inherits DblReportsBaseView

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
        Me.pdbl = New System.Windows.Forms.Panel
        Me.recflt = New prisarex.DblDedupRecFilterCtl
        Me.pcnt.SuspendLayout()
        Me.pdbl.SuspendLayout()
        Me.SuspendLayout()
        '
        'pcols
        '
        Me.pcols.Location = New System.Drawing.Point(0, 294)
        Me.pcols.TabIndex = 0
        Me.pcols.Visible = False
        '
        'pOutfile
        '
        Me.pOutfile.TabIndex = 2
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.pdbl)
        Me.pcnt.MaximumSize = New System.Drawing.Size(800, 600)
        Me.pcnt.Size = New System.Drawing.Size(578, 600)
        Me.pcnt.Controls.SetChildIndex(Me.pOutfile, 0)
        Me.pcnt.Controls.SetChildIndex(Me.pdbl, 0)
        Me.pcnt.Controls.SetChildIndex(Me.pcols, 0)
        Me.pcnt.Controls.SetChildIndex(Me.pcedex, 0)
        Me.pcnt.Controls.SetChildIndex(Me.cmd, 0)
        '
        'cmd
        '
        Me.cmd.Location = New System.Drawing.Point(0, 358)
        Me.cmd.TabIndex = 1
        '
        'pcedex
        '
        Me.pcedex.Location = New System.Drawing.Point(0, 326)
        '
        'pdbl
        '
        Me.pdbl.AutoSize = True
        Me.pdbl.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pdbl.Controls.Add(Me.recflt)
        Me.pdbl.Dock = System.Windows.Forms.DockStyle.Top
        Me.pdbl.Location = New System.Drawing.Point(0, 72)
        Me.pdbl.Name = "pdbl"
        Me.pdbl.Size = New System.Drawing.Size(578, 222)
        Me.pdbl.TabIndex = 3
        '
        'recflt
        '
        Me.recflt.AutoSize = True
        Me.recflt.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.recflt.DblScoreFilterVisible = False
        Me.recflt.DblSortOrderVisible = True
        Me.recflt.Location = New System.Drawing.Point(0, 8)
        Me.recflt.Name = "recflt"
        Me.recflt.Size = New System.Drawing.Size(379, 211)
        Me.recflt.TabIndex = 1
        '
        'DblDedupReportsView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "DblDedupReportsView"
        Me.Size = New System.Drawing.Size(590, 616)
        Me.pcnt.ResumeLayout(False)
        Me.pcnt.PerformLayout()
        Me.pdbl.ResumeLayout(False)
        Me.pdbl.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pdbl As System.Windows.Forms.Panel
    Friend WithEvents recflt As prisarex.DblDedupRecFilterCtl

End Class

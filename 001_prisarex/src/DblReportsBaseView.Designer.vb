<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblReportsBaseView
    Inherits prisarex.ui.DblView

    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pcols = New prisarex.DblReportColumnsOptionsCtl()
        Me.pOutfile = New System.Windows.Forms.Panel()
        Me.fsel = New trig.windows.TFileSelectionTextbox()
        Me.pcnt = New System.Windows.Forms.Panel()
        Me.cmd = New prisarex.ui.DblCommandsCtl()
        Me.pcedex = New System.Windows.Forms.Panel()
        Me.chkCedexMerge = New System.Windows.Forms.CheckBox()
        Me.pOutfile.SuspendLayout()
        Me.pcnt.SuspendLayout()
        Me.pcedex.SuspendLayout()
        Me.SuspendLayout()
        '
        'pcols
        '
        Me.pcols.Dock = System.Windows.Forms.DockStyle.Top
        Me.pcols.Location = New System.Drawing.Point(0, 72)
        Me.pcols.Name = "pcols"
        Me.pcols.Size = New System.Drawing.Size(578, 32)
        Me.pcols.TabIndex = 3
        '
        'pOutfile
        '
        Me.pOutfile.Controls.Add(Me.fsel)
        Me.pOutfile.Dock = System.Windows.Forms.DockStyle.Top
        Me.pOutfile.Location = New System.Drawing.Point(0, 0)
        Me.pOutfile.MaximumSize = New System.Drawing.Size(600, 100)
        Me.pOutfile.Name = "pOutfile"
        Me.pOutfile.Padding = New System.Windows.Forms.Padding(6)
        Me.pOutfile.Size = New System.Drawing.Size(578, 72)
        Me.pOutfile.TabIndex = 6
        '
        'fsel
        '
        Me.fsel.Dock = System.Windows.Forms.DockStyle.Top
        Me.fsel.FsSaveAs = True
        Me.fsel.Location = New System.Drawing.Point(6, 6)
        Me.fsel.Name = "fsel"
        Me.fsel.Size = New System.Drawing.Size(566, 63)
        Me.fsel.TabIndex = 0
        Me.fsel.Text = "Exporter les résultats sous:"
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.cmd)
        Me.pcnt.Controls.Add(Me.pcedex)
        Me.pcnt.Controls.Add(Me.pcols)
        Me.pcnt.Controls.Add(Me.pOutfile)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcnt.Location = New System.Drawing.Point(6, 6)
        Me.pcnt.MaximumSize = New System.Drawing.Size(800, 400)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Size = New System.Drawing.Size(578, 217)
        Me.pcnt.TabIndex = 0
        '
        'cmd
        '
        Me.cmd.DblAcceptButtonText = "&Exporter les résultats"
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmd.Location = New System.Drawing.Point(0, 136)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(578, 40)
        Me.cmd.TabIndex = 7
        '
        'pcedex
        '
        Me.pcedex.Controls.Add(Me.chkCedexMerge)
        Me.pcedex.Dock = System.Windows.Forms.DockStyle.Top
        Me.pcedex.Location = New System.Drawing.Point(0, 104)
        Me.pcedex.Name = "pcedex"
        Me.pcedex.Size = New System.Drawing.Size(578, 32)
        Me.pcedex.TabIndex = 8
        '
        'chkCedexMerge
        '
        Me.chkCedexMerge.AutoSize = True
        Me.chkCedexMerge.Location = New System.Drawing.Point(8, 8)
        Me.chkCedexMerge.Name = "chkCedexMerge"
        Me.chkCedexMerge.Size = New System.Drawing.Size(249, 17)
        Me.chkCedexMerge.TabIndex = 0
        Me.chkCedexMerge.Text = "Fusionner les colonnes ""Commune"" et ""Cedex"""
        Me.chkCedexMerge.UseVisualStyleBackColor = True
        '
        'DblReportsBaseView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblReportsBaseView"
        Me.Size = New System.Drawing.Size(590, 229)
        Me.pOutfile.ResumeLayout(False)
        Me.pcnt.ResumeLayout(False)
        Me.pcedex.ResumeLayout(False)
        Me.pcedex.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Protected WithEvents pcols As DblReportColumnsOptionsCtl
    Protected WithEvents pOutfile As System.Windows.Forms.Panel
    Protected WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents fsel As trig.windows.TFileSelectionTextbox
    Protected WithEvents cmd As prisarex.ui.DblCommandsCtl
    Friend WithEvents chkCedexMerge As System.Windows.Forms.CheckBox
    Protected WithEvents pcedex As System.Windows.Forms.Panel

End Class

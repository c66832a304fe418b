<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblScoreConfigCtl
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
        Me.tb2 = New prisarex.ui.DblTrackbar
        Me.lbp2 = New System.Windows.Forms.Label
        Me.tb1 = New prisarex.ui.DblTrackbar
        Me.lbp1 = New System.Windows.Forms.Label
        Me.lbprompt = New System.Windows.Forms.Label
        Me.psdbl = New System.Windows.Forms.Panel
        Me.pexec = New System.Windows.Forms.Panel
        Me.lbexecp = New System.Windows.Forms.Label
        Me.perfidx = New prisarex.ui.DblPerfIndexConfigCtl
        Me.pconfig = New System.Windows.Forms.Panel
        Me.cbconfig = New System.Windows.Forms.ComboBox
        Me.lbconfigp = New System.Windows.Forms.Label
        Me.psdbl1 = New System.Windows.Forms.Panel
        CType(Me.tb2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tb1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.psdbl.SuspendLayout()
        Me.pexec.SuspendLayout()
        Me.pconfig.SuspendLayout()
        Me.psdbl1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tb2
        '
        Me.tb2.Location = New System.Drawing.Point(8, 72)
        Me.tb2.Name = "tb2"
        Me.tb2.Size = New System.Drawing.Size(520, 45)
        Me.tb2.TabIndex = 2
        Me.tb2.TickFrequency = 2
        '
        'lbp2
        '
        Me.lbp2.AutoSize = True
        Me.lbp2.Location = New System.Drawing.Point(16, 48)
        Me.lbp2.Name = "lbp2"
        Me.lbp2.Size = New System.Drawing.Size(306, 13)
        Me.lbp2.TabIndex = 1
        Me.lbp2.Text = "Valider automatiquement les doublons à partir de % de similarité:"
        '
        'tb1
        '
        Me.tb1.Location = New System.Drawing.Point(8, 32)
        Me.tb1.Name = "tb1"
        Me.tb1.Size = New System.Drawing.Size(520, 45)
        Me.tb1.TabIndex = 5
        Me.tb1.TickFrequency = 2
        '
        'lbp1
        '
        Me.lbp1.AutoSize = True
        Me.lbp1.Location = New System.Drawing.Point(16, 8)
        Me.lbp1.Name = "lbp1"
        Me.lbp1.Size = New System.Drawing.Size(243, 13)
        Me.lbp1.TabIndex = 4
        Me.lbp1.Text = "% de similarité minimum des doublons indéterminés"
        '
        'lbprompt
        '
        Me.lbprompt.AutoSize = True
        Me.lbprompt.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbprompt.Location = New System.Drawing.Point(8, 8)
        Me.lbprompt.Name = "lbprompt"
        Me.lbprompt.Size = New System.Drawing.Size(222, 13)
        Me.lbprompt.TabIndex = 0
        Me.lbprompt.Text = "Paramètres de sélection des doublons"
        '
        'psdbl
        '
        Me.psdbl.Controls.Add(Me.lbprompt)
        Me.psdbl.Controls.Add(Me.lbp2)
        Me.psdbl.Controls.Add(Me.tb2)
        Me.psdbl.Dock = System.Windows.Forms.DockStyle.Top
        Me.psdbl.Location = New System.Drawing.Point(0, 0)
        Me.psdbl.Name = "psdbl"
        Me.psdbl.Size = New System.Drawing.Size(541, 120)
        Me.psdbl.TabIndex = 0
        '
        'pexec
        '
        Me.pexec.Controls.Add(Me.lbexecp)
        Me.pexec.Controls.Add(Me.perfidx)
        Me.pexec.Dock = System.Windows.Forms.DockStyle.Top
        Me.pexec.Location = New System.Drawing.Point(0, 200)
        Me.pexec.Name = "pexec"
        Me.pexec.Size = New System.Drawing.Size(541, 136)
        Me.pexec.TabIndex = 1
        '
        'lbexecp
        '
        Me.lbexecp.AutoSize = True
        Me.lbexecp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbexecp.Location = New System.Drawing.Point(8, 8)
        Me.lbexecp.Name = "lbexecp"
        Me.lbexecp.Size = New System.Drawing.Size(139, 13)
        Me.lbexecp.TabIndex = 0
        Me.lbexecp.Text = "Paramètres d'exécution"
        '
        'perfidx
        '
        Me.perfidx.Location = New System.Drawing.Point(8, 24)
        Me.perfidx.Name = "perfidx"
        Me.perfidx.Size = New System.Drawing.Size(372, 104)
        Me.perfidx.TabIndex = 1
        '
        'pconfig
        '
        Me.pconfig.Controls.Add(Me.cbconfig)
        Me.pconfig.Controls.Add(Me.lbconfigp)
        Me.pconfig.Dock = System.Windows.Forms.DockStyle.Top
        Me.pconfig.Location = New System.Drawing.Point(0, 336)
        Me.pconfig.Name = "pconfig"
        Me.pconfig.Size = New System.Drawing.Size(541, 72)
        Me.pconfig.TabIndex = 2
        Me.pconfig.Visible = False
        '
        'cbconfig
        '
        Me.cbconfig.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbconfig.FormattingEnabled = True
        Me.cbconfig.Location = New System.Drawing.Point(16, 32)
        Me.cbconfig.Name = "cbconfig"
        Me.cbconfig.Size = New System.Drawing.Size(248, 21)
        Me.cbconfig.TabIndex = 1
        '
        'lbconfigp
        '
        Me.lbconfigp.AutoSize = True
        Me.lbconfigp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbconfigp.Location = New System.Drawing.Point(8, 8)
        Me.lbconfigp.Name = "lbconfigp"
        Me.lbconfigp.Size = New System.Drawing.Size(82, 13)
        Me.lbconfigp.TabIndex = 0
        Me.lbconfigp.Text = "Configuration"
        '
        'psdbl1
        '
        Me.psdbl1.Controls.Add(Me.tb1)
        Me.psdbl1.Controls.Add(Me.lbp1)
        Me.psdbl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.psdbl1.Location = New System.Drawing.Point(0, 120)
        Me.psdbl1.Name = "psdbl1"
        Me.psdbl1.Size = New System.Drawing.Size(541, 80)
        Me.psdbl1.TabIndex = 3
        '
        'DblScoreConfigCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pconfig)
        Me.Controls.Add(Me.pexec)
        Me.Controls.Add(Me.psdbl1)
        Me.Controls.Add(Me.psdbl)
        Me.Name = "DblScoreConfigCtl"
        Me.Size = New System.Drawing.Size(541, 416)
        CType(Me.tb2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tb1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.psdbl.ResumeLayout(False)
        Me.psdbl.PerformLayout()
        Me.pexec.ResumeLayout(False)
        Me.pexec.PerformLayout()
        Me.pconfig.ResumeLayout(False)
        Me.pconfig.PerformLayout()
        Me.psdbl1.ResumeLayout(False)
        Me.psdbl1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tb2 As prisarex.ui.DblTrackbar
    Friend WithEvents lbp2 As System.Windows.Forms.Label
    Friend WithEvents tb1 As prisarex.ui.DblTrackbar
    Friend WithEvents lbp1 As System.Windows.Forms.Label
    Friend WithEvents lbprompt As System.Windows.Forms.Label
    Friend WithEvents perfidx As prisarex.ui.DblPerfIndexConfigCtl
    Friend WithEvents psdbl As System.Windows.Forms.Panel
    Friend WithEvents pexec As System.Windows.Forms.Panel
    Friend WithEvents lbexecp As System.Windows.Forms.Label
    Friend WithEvents pconfig As System.Windows.Forms.Panel
    Friend WithEvents lbconfigp As System.Windows.Forms.Label
    Friend WithEvents cbconfig As System.Windows.Forms.ComboBox
    Friend WithEvents psdbl1 As System.Windows.Forms.Panel
End Class

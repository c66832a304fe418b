<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblCorrectionAutoView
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
        Me.lbcaseopt = New System.Windows.Forms.Label
        Me.pcnt = New System.Windows.Forms.Panel
        Me.pCsAdr = New System.Windows.Forms.Panel
        Me.lbcaseoptadr = New System.Windows.Forms.Label
        Me.optCsAdr1 = New System.Windows.Forms.RadioButton
        Me.optCsAdrTout = New System.Windows.Forms.RadioButton
        Me.optCsAdr0 = New System.Windows.Forms.RadioButton
        Me.pCsPrenom = New System.Windows.Forms.Panel
        Me.lbcaseoptpr = New System.Windows.Forms.Label
        Me.optCsPrenomTout = New System.Windows.Forms.RadioButton
        Me.optCsPrenom0 = New System.Windows.Forms.RadioButton
        Me.optCsPrenom1 = New System.Windows.Forms.RadioButton
        Me.chkProtectUserChanges = New System.Windows.Forms.CheckBox
        Me.lbprot = New System.Windows.Forms.Label
        Me.cmd = New prisarex.ui.DblCommandsCtl
        Me.pcnt.SuspendLayout()
        Me.pCsAdr.SuspendLayout()
        Me.pCsPrenom.SuspendLayout()
        Me.SuspendLayout()
        '
        'm_helpSettings
        '
        Me.m_helpSettings.ParentControl = Me
        '
        'lbcaseopt
        '
        Me.lbcaseopt.AutoSize = True
        Me.lbcaseopt.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbcaseopt.Location = New System.Drawing.Point(16, 32)
        Me.lbcaseopt.Name = "lbcaseopt"
        Me.lbcaseopt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbcaseopt.Size = New System.Drawing.Size(105, 13)
        Me.lbcaseopt.TabIndex = 4
        Me.lbcaseopt.Text = "Options de casse"
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.pCsAdr)
        Me.pcnt.Controls.Add(Me.pCsPrenom)
        Me.pcnt.Controls.Add(Me.chkProtectUserChanges)
        Me.pcnt.Controls.Add(Me.lbprot)
        Me.pcnt.Controls.Add(Me.lbcaseopt)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Top
        Me.pcnt.Location = New System.Drawing.Point(6, 6)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Padding = New System.Windows.Forms.Padding(16)
        Me.pcnt.Size = New System.Drawing.Size(663, 218)
        Me.pcnt.TabIndex = 0
        '
        'pCsAdr
        '
        Me.pCsAdr.Controls.Add(Me.lbcaseoptadr)
        Me.pCsAdr.Controls.Add(Me.optCsAdr1)
        Me.pCsAdr.Controls.Add(Me.optCsAdrTout)
        Me.pCsAdr.Controls.Add(Me.optCsAdr0)
        Me.pCsAdr.Location = New System.Drawing.Point(208, 48)
        Me.pCsAdr.Name = "pCsAdr"
        Me.pCsAdr.Size = New System.Drawing.Size(176, 72)
        Me.pCsAdr.TabIndex = 6
        '
        'lbcaseoptadr
        '
        Me.lbcaseoptadr.AutoSize = True
        Me.lbcaseoptadr.Location = New System.Drawing.Point(0, 0)
        Me.lbcaseoptadr.Name = "lbcaseoptadr"
        Me.lbcaseoptadr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbcaseoptadr.Size = New System.Drawing.Size(53, 13)
        Me.lbcaseoptadr.TabIndex = 0
        Me.lbcaseoptadr.Text = "Adresses:"
        '
        'optCsAdr1
        '
        Me.optCsAdr1.AutoSize = True
        Me.optCsAdr1.Location = New System.Drawing.Point(16, 48)
        Me.optCsAdr1.Name = "optCsAdr1"
        Me.optCsAdr1.Size = New System.Drawing.Size(152, 17)
        Me.optCsAdr1.TabIndex = 1
        Me.optCsAdr1.Text = "1ères lettres en majuscules"
        Me.optCsAdr1.UseVisualStyleBackColor = True
        '
        'optCsAdrTout
        '
        Me.optCsAdrTout.AutoSize = True
        Me.optCsAdrTout.Location = New System.Drawing.Point(16, 32)
        Me.optCsAdrTout.Name = "optCsAdrTout"
        Me.optCsAdrTout.Size = New System.Drawing.Size(78, 17)
        Me.optCsAdrTout.TabIndex = 2
        Me.optCsAdrTout.Text = "Majuscules"
        Me.optCsAdrTout.UseVisualStyleBackColor = True
        '
        'optCsAdr0
        '
        Me.optCsAdr0.AutoSize = True
        Me.optCsAdr0.Checked = True
        Me.optCsAdr0.Location = New System.Drawing.Point(16, 16)
        Me.optCsAdr0.Name = "optCsAdr0"
        Me.optCsAdr0.Size = New System.Drawing.Size(81, 17)
        Me.optCsAdr0.TabIndex = 3
        Me.optCsAdr0.TabStop = True
        Me.optCsAdr0.Text = "Inchangées"
        Me.optCsAdr0.UseVisualStyleBackColor = True
        '
        'pCsPrenom
        '
        Me.pCsPrenom.Controls.Add(Me.lbcaseoptpr)
        Me.pCsPrenom.Controls.Add(Me.optCsPrenomTout)
        Me.pCsPrenom.Controls.Add(Me.optCsPrenom0)
        Me.pCsPrenom.Controls.Add(Me.optCsPrenom1)
        Me.pCsPrenom.Location = New System.Drawing.Point(16, 48)
        Me.pCsPrenom.Name = "pCsPrenom"
        Me.pCsPrenom.Size = New System.Drawing.Size(176, 72)
        Me.pCsPrenom.TabIndex = 5
        '
        'lbcaseoptpr
        '
        Me.lbcaseoptpr.AutoSize = True
        Me.lbcaseoptpr.Location = New System.Drawing.Point(0, 0)
        Me.lbcaseoptpr.Name = "lbcaseoptpr"
        Me.lbcaseoptpr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbcaseoptpr.Size = New System.Drawing.Size(51, 13)
        Me.lbcaseoptpr.TabIndex = 0
        Me.lbcaseoptpr.Text = "Prénoms:"
        '
        'optCsPrenomTout
        '
        Me.optCsPrenomTout.AutoSize = True
        Me.optCsPrenomTout.Location = New System.Drawing.Point(16, 32)
        Me.optCsPrenomTout.Name = "optCsPrenomTout"
        Me.optCsPrenomTout.Size = New System.Drawing.Size(78, 17)
        Me.optCsPrenomTout.TabIndex = 2
        Me.optCsPrenomTout.Text = "Majuscules"
        Me.optCsPrenomTout.UseVisualStyleBackColor = True
        '
        'optCsPrenom0
        '
        Me.optCsPrenom0.AutoSize = True
        Me.optCsPrenom0.Checked = True
        Me.optCsPrenom0.Location = New System.Drawing.Point(16, 16)
        Me.optCsPrenom0.Name = "optCsPrenom0"
        Me.optCsPrenom0.Size = New System.Drawing.Size(75, 17)
        Me.optCsPrenom0.TabIndex = 3
        Me.optCsPrenom0.TabStop = True
        Me.optCsPrenom0.Text = "Inchangés"
        Me.optCsPrenom0.UseVisualStyleBackColor = True
        '
        'optCsPrenom1
        '
        Me.optCsPrenom1.AutoSize = True
        Me.optCsPrenom1.Location = New System.Drawing.Point(16, 48)
        Me.optCsPrenom1.Name = "optCsPrenom1"
        Me.optCsPrenom1.Size = New System.Drawing.Size(152, 17)
        Me.optCsPrenom1.TabIndex = 1
        Me.optCsPrenom1.Text = "1ères lettres en majuscules"
        Me.optCsPrenom1.UseVisualStyleBackColor = True
        '
        'chkProtectUserChanges
        '
        Me.chkProtectUserChanges.AutoSize = True
        Me.chkProtectUserChanges.Checked = True
        Me.chkProtectUserChanges.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkProtectUserChanges.Location = New System.Drawing.Point(32, 160)
        Me.chkProtectUserChanges.Name = "chkProtectUserChanges"
        Me.chkProtectUserChanges.Size = New System.Drawing.Size(319, 17)
        Me.chkProtectUserChanges.TabIndex = 8
        Me.chkProtectUserChanges.Text = "Conserver les données modifiées préalablement par l'utilisateur"
        Me.chkProtectUserChanges.UseVisualStyleBackColor = True
        '
        'lbprot
        '
        Me.lbprot.AutoSize = True
        Me.lbprot.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbprot.Location = New System.Drawing.Point(16, 136)
        Me.lbprot.Name = "lbprot"
        Me.lbprot.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lbprot.Size = New System.Drawing.Size(216, 13)
        Me.lbprot.TabIndex = 7
        Me.lbprot.Text = "Protection des corrections manuelles"
        '
        'cmd
        '
        Me.cmd.DblAcceptButtonText = "&Effectuer les corrections"
        Me.cmd.Dock = System.Windows.Forms.DockStyle.Top
        Me.cmd.Location = New System.Drawing.Point(6, 224)
        Me.cmd.Name = "cmd"
        Me.cmd.Size = New System.Drawing.Size(663, 32)
        Me.cmd.TabIndex = 1
        '
        'DblCorrectionAutoView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScroll = True
        Me.Controls.Add(Me.cmd)
        Me.Controls.Add(Me.pcnt)
        Me.Name = "DblCorrectionAutoView"
        Me.Size = New System.Drawing.Size(675, 346)
        Me.pcnt.ResumeLayout(False)
        Me.pcnt.PerformLayout()
        Me.pCsAdr.ResumeLayout(False)
        Me.pCsAdr.PerformLayout()
        Me.pCsPrenom.ResumeLayout(False)
        Me.pCsPrenom.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbcaseopt As System.Windows.Forms.Label
    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents cmd As prisarex.ui.DblCommandsCtl
    Friend WithEvents lbprot As System.Windows.Forms.Label
    Friend WithEvents chkProtectUserChanges As System.Windows.Forms.CheckBox
    Friend WithEvents pCsPrenom As System.Windows.Forms.Panel
    Friend WithEvents optCsPrenom0 As System.Windows.Forms.RadioButton
    Friend WithEvents optCsPrenomTout As System.Windows.Forms.RadioButton
    Friend WithEvents pCsAdr As System.Windows.Forms.Panel
    Friend WithEvents optCsAdr1 As System.Windows.Forms.RadioButton
    Friend WithEvents optCsAdrTout As System.Windows.Forms.RadioButton
    Friend WithEvents optCsAdr0 As System.Windows.Forms.RadioButton
    Friend WithEvents optCsPrenom1 As System.Windows.Forms.RadioButton
    Friend WithEvents lbcaseoptpr As System.Windows.Forms.Label
    Friend WithEvents lbcaseoptadr As System.Windows.Forms.Label

End Class

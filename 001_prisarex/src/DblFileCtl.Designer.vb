<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblFileCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pfile = New System.Windows.Forms.Panel()
        Me.created_on = New System.Windows.Forms.TextBox()
        Me.created_by = New System.Windows.Forms.TextBox()
        Me.f_records = New System.Windows.Forms.TextBox()
        Me.f_source = New System.Windows.Forms.TextBox()
        Me.lbf_records = New System.Windows.Forms.Label()
        Me.lbcreated_by = New System.Windows.Forms.Label()
        Me.lbf_source = New System.Windows.Forms.Label()
        Me.lbcreated_on = New System.Windows.Forms.Label()
        Me.ptabs = New System.Windows.Forms.Panel()
        Me.tc = New System.Windows.Forms.TabControl()
        Me.tpgStruct = New System.Windows.Forms.TabPage()
        Me.struct = New prisarex.DblFileStructCtl()
        Me.tpgStatsCorrections = New System.Windows.Forms.TabPage()
        Me.stcorr = New prisarex.DblFileStatsCorrView()
        Me.tpgStatsDdbl = New System.Windows.Forms.TabPage()
        Me.stddbl = New prisarex.DblFileStatsDdblView()
        Me.tpgStatsDedup = New System.Windows.Forms.TabPage()
        Me.stdedup = New prisarex.DblFileStatsDedupView()
        Me.pfile.SuspendLayout()
        Me.ptabs.SuspendLayout()
        Me.tc.SuspendLayout()
        Me.tpgStruct.SuspendLayout()
        Me.tpgStatsCorrections.SuspendLayout()
        Me.tpgStatsDdbl.SuspendLayout()
        Me.tpgStatsDedup.SuspendLayout()
        Me.SuspendLayout()
        '
        'pfile
        '
        Me.pfile.Controls.Add(Me.created_on)
        Me.pfile.Controls.Add(Me.created_by)
        Me.pfile.Controls.Add(Me.f_records)
        Me.pfile.Controls.Add(Me.f_source)
        Me.pfile.Controls.Add(Me.lbf_records)
        Me.pfile.Controls.Add(Me.lbcreated_by)
        Me.pfile.Controls.Add(Me.lbf_source)
        Me.pfile.Controls.Add(Me.lbcreated_on)
        Me.pfile.Dock = System.Windows.Forms.DockStyle.Top
        Me.pfile.Location = New System.Drawing.Point(0, 0)
        Me.pfile.Name = "pfile"
        Me.pfile.Size = New System.Drawing.Size(751, 72)
        Me.pfile.TabIndex = 5
        '
        'created_on
        '
        Me.created_on.BackColor = System.Drawing.Color.White
        Me.created_on.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.created_on.Location = New System.Drawing.Point(568, 8)
        Me.created_on.Name = "created_on"
        Me.created_on.ReadOnly = True
        Me.created_on.Size = New System.Drawing.Size(160, 20)
        Me.created_on.TabIndex = 8
        Me.created_on.Text = "(...)"
        '
        'created_by
        '
        Me.created_by.BackColor = System.Drawing.Color.White
        Me.created_by.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.created_by.Location = New System.Drawing.Point(568, 40)
        Me.created_by.Name = "created_by"
        Me.created_by.ReadOnly = True
        Me.created_by.Size = New System.Drawing.Size(160, 20)
        Me.created_by.TabIndex = 7
        Me.created_by.Text = "(...)"
        '
        'f_records
        '
        Me.f_records.BackColor = System.Drawing.Color.White
        Me.f_records.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.f_records.Location = New System.Drawing.Point(104, 40)
        Me.f_records.Name = "f_records"
        Me.f_records.ReadOnly = True
        Me.f_records.Size = New System.Drawing.Size(80, 20)
        Me.f_records.TabIndex = 6
        Me.f_records.Text = "(...)"
        Me.f_records.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'f_source
        '
        Me.f_source.BackColor = System.Drawing.Color.White
        Me.f_source.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.f_source.Location = New System.Drawing.Point(104, 8)
        Me.f_source.Name = "f_source"
        Me.f_source.ReadOnly = True
        Me.f_source.Size = New System.Drawing.Size(408, 20)
        Me.f_source.TabIndex = 5
        Me.f_source.Text = "(...)"
        '
        'lbf_records
        '
        Me.lbf_records.AutoSize = True
        Me.lbf_records.Location = New System.Drawing.Point(8, 40)
        Me.lbf_records.Name = "lbf_records"
        Me.lbf_records.Size = New System.Drawing.Size(82, 13)
        Me.lbf_records.TabIndex = 4
        Me.lbf_records.Text = "Enregistrements"
        '
        'lbcreated_by
        '
        Me.lbcreated_by.AutoSize = True
        Me.lbcreated_by.Location = New System.Drawing.Point(537, 40)
        Me.lbcreated_by.Name = "lbcreated_by"
        Me.lbcreated_by.Size = New System.Drawing.Size(22, 13)
        Me.lbcreated_by.TabIndex = 3
        Me.lbcreated_by.Text = "par"
        Me.lbcreated_by.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbf_source
        '
        Me.lbf_source.AutoSize = True
        Me.lbf_source.Location = New System.Drawing.Point(8, 8)
        Me.lbf_source.Name = "lbf_source"
        Me.lbf_source.Size = New System.Drawing.Size(75, 13)
        Me.lbf_source.TabIndex = 1
        Me.lbf_source.Text = "Chargé depuis"
        '
        'lbcreated_on
        '
        Me.lbcreated_on.AutoSize = True
        Me.lbcreated_on.Location = New System.Drawing.Point(544, 8)
        Me.lbcreated_on.Name = "lbcreated_on"
        Me.lbcreated_on.Size = New System.Drawing.Size(15, 13)
        Me.lbcreated_on.TabIndex = 2
        Me.lbcreated_on.Text = "le"
        Me.lbcreated_on.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ptabs
        '
        Me.ptabs.Controls.Add(Me.tc)
        Me.ptabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ptabs.Location = New System.Drawing.Point(0, 72)
        Me.ptabs.Name = "ptabs"
        Me.ptabs.Size = New System.Drawing.Size(751, 469)
        Me.ptabs.TabIndex = 6
        '
        'tc
        '
        Me.tc.Controls.Add(Me.tpgStruct)
        Me.tc.Controls.Add(Me.tpgStatsCorrections)
        Me.tc.Controls.Add(Me.tpgStatsDdbl)
        Me.tc.Controls.Add(Me.tpgStatsDedup)
        Me.tc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tc.Location = New System.Drawing.Point(0, 0)
        Me.tc.Name = "tc"
        Me.tc.SelectedIndex = 0
        Me.tc.Size = New System.Drawing.Size(751, 469)
        Me.tc.TabIndex = 0
        '
        'tpgStruct
        '
        Me.tpgStruct.Controls.Add(Me.struct)
        Me.tpgStruct.Location = New System.Drawing.Point(4, 22)
        Me.tpgStruct.Name = "tpgStruct"
        Me.tpgStruct.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgStruct.Size = New System.Drawing.Size(743, 443)
        Me.tpgStruct.TabIndex = 0
        Me.tpgStruct.Text = "Structure"
        Me.tpgStruct.UseVisualStyleBackColor = True
        '
        'struct
        '
        Me.struct.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.struct.Location = New System.Drawing.Point(8, 8)
        Me.struct.Name = "struct"
        Me.struct.Size = New System.Drawing.Size(592, 422)
        Me.struct.TabIndex = 2
        '
        'tpgStatsCorrections
        '
        Me.tpgStatsCorrections.Controls.Add(Me.stcorr)
        Me.tpgStatsCorrections.Location = New System.Drawing.Point(4, 22)
        Me.tpgStatsCorrections.Name = "tpgStatsCorrections"
        Me.tpgStatsCorrections.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgStatsCorrections.Size = New System.Drawing.Size(743, 395)
        Me.tpgStatsCorrections.TabIndex = 1
        Me.tpgStatsCorrections.Text = "Normaliser et corriger"
        Me.tpgStatsCorrections.UseVisualStyleBackColor = True
        '
        'stcorr
        '
        Me.stcorr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.stcorr.Location = New System.Drawing.Point(8, 8)
        Me.stcorr.Name = "stcorr"
        Me.stcorr.Size = New System.Drawing.Size(594, 376)
        Me.stcorr.TabIndex = 0
        '
        'tpgStatsDdbl
        '
        Me.tpgStatsDdbl.Controls.Add(Me.stddbl)
        Me.tpgStatsDdbl.Location = New System.Drawing.Point(4, 22)
        Me.tpgStatsDdbl.Name = "tpgStatsDdbl"
        Me.tpgStatsDdbl.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgStatsDdbl.Size = New System.Drawing.Size(743, 395)
        Me.tpgStatsDdbl.TabIndex = 2
        Me.tpgStatsDdbl.Text = "Dédoublonner"
        Me.tpgStatsDdbl.UseVisualStyleBackColor = True
        '
        'stddbl
        '
        Me.stddbl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.stddbl.Location = New System.Drawing.Point(8, 8)
        Me.stddbl.Name = "stddbl"
        Me.stddbl.Size = New System.Drawing.Size(594, 376)
        Me.stddbl.TabIndex = 1
        '
        'tpgStatsDedup
        '
        Me.tpgStatsDedup.Controls.Add(Me.stdedup)
        Me.tpgStatsDedup.Location = New System.Drawing.Point(4, 22)
        Me.tpgStatsDedup.Name = "tpgStatsDedup"
        Me.tpgStatsDedup.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgStatsDedup.Size = New System.Drawing.Size(743, 395)
        Me.tpgStatsDedup.TabIndex = 3
        Me.tpgStatsDedup.Text = "Dédupliquer"
        Me.tpgStatsDedup.UseVisualStyleBackColor = True
        '
        'stdedup
        '
        Me.stdedup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.stdedup.Location = New System.Drawing.Point(8, 8)
        Me.stdedup.Name = "stdedup"
        Me.stdedup.Size = New System.Drawing.Size(594, 376)
        Me.stdedup.TabIndex = 1
        '
        'DblFileCtl
        '
        Me.Controls.Add(Me.ptabs)
        Me.Controls.Add(Me.pfile)
        Me.Name = "DblFileCtl"
        Me.Size = New System.Drawing.Size(751, 541)
        Me.pfile.ResumeLayout(False)
        Me.pfile.PerformLayout()
        Me.ptabs.ResumeLayout(False)
        Me.tc.ResumeLayout(False)
        Me.tpgStruct.ResumeLayout(False)
        Me.tpgStatsCorrections.ResumeLayout(False)
        Me.tpgStatsDdbl.ResumeLayout(False)
        Me.tpgStatsDedup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pfile As System.Windows.Forms.Panel
    Friend WithEvents lbf_source As System.Windows.Forms.Label
    Friend WithEvents lbcreated_on As System.Windows.Forms.Label
    Friend WithEvents lbcreated_by As System.Windows.Forms.Label
    Friend WithEvents lbf_records As System.Windows.Forms.Label
    Friend WithEvents ptabs As System.Windows.Forms.Panel
    Friend WithEvents f_source As System.Windows.Forms.TextBox
    Friend WithEvents f_records As System.Windows.Forms.TextBox
    Friend WithEvents created_on As System.Windows.Forms.TextBox
    Friend WithEvents created_by As System.Windows.Forms.TextBox
    Friend WithEvents tc As System.Windows.Forms.TabControl
    Friend WithEvents tpgStruct As System.Windows.Forms.TabPage
    Friend WithEvents struct As prisarex.DblFileStructCtl
    Friend WithEvents tpgStatsCorrections As System.Windows.Forms.TabPage
    Friend WithEvents tpgStatsDdbl As System.Windows.Forms.TabPage
    Friend WithEvents tpgStatsDedup As System.Windows.Forms.TabPage
    Friend WithEvents stcorr As prisarex.DblFileStatsCorrView
    Friend WithEvents stddbl As prisarex.DblFileStatsDdblView
    Friend WithEvents stdedup As prisarex.DblFileStatsDedupView

End Class
